Partial Class AddTemplate

    'Metoda Dispose prisilno izvrsava ciscenje za listu komponenata.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (ComponentContainer Is Nothing) Then
                ComponentContainer.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend ComponentContainer As System.ComponentModel.IContainer

    'Zahtijevana od strane Windows Form Designer-a.
    'Ne dodavati ili brisati bilo koji kod nakon ove linije
    'koristeci code editor-a.
    Friend WithEvents LandscapeOption As System.Windows.Forms.RadioButton
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents TemplateNameBox As System.Windows.Forms.TextBox
    Friend WithEvents CardTypeBox As System.Windows.Forms.ComboBox
    Friend WithEvents FocusTimer As System.Windows.Forms.Timer
    Friend WithEvents CardLayoutGroup As System.Windows.Forms.GroupBox
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents CardTypeLabel As System.Windows.Forms.Label
    Friend WithEvents PortraitOption As System.Windows.Forms.RadioButton
    Friend WithEvents TemplateErrorProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents TemplateNameLabel As System.Windows.Forms.Label

#Region "Windows Form Designer generated code"
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComponentContainer = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AddTemplate))
        Me.CardLayoutGroup = New System.Windows.Forms.GroupBox
        Me.LandscapeOption = New System.Windows.Forms.RadioButton
        Me.PortraitOption = New System.Windows.Forms.RadioButton
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.TemplateNameBox = New System.Windows.Forms.TextBox
        Me.CardTypeLabel = New System.Windows.Forms.Label
        Me.CardTypeBox = New System.Windows.Forms.ComboBox
        Me.TemplateNameLabel = New System.Windows.Forms.Label
        Me.FocusTimer = New System.Windows.Forms.Timer(Me.ComponentContainer)
        Me.TemplateErrorProvider = New System.Windows.Forms.ErrorProvider
        Me.CardLayoutGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'CardLayoutGroup
        '
        Me.CardLayoutGroup.Controls.Add(Me.LandscapeOption)
        Me.CardLayoutGroup.Controls.Add(Me.PortraitOption)
        Me.CardLayoutGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CardLayoutGroup.Location = New System.Drawing.Point(104, 83)
        Me.CardLayoutGroup.Name = "CardLayoutGroup"
        Me.CardLayoutGroup.Size = New System.Drawing.Size(153, 42)
        Me.CardLayoutGroup.TabIndex = 4
        Me.CardLayoutGroup.TabStop = False
        Me.CardLayoutGroup.Text = "Aspect"
        '
        'LandscapeOption
        '
        Me.LandscapeOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.LandscapeOption.Location = New System.Drawing.Point(73, 14)
        Me.LandscapeOption.Name = "LandscapeOption"
        Me.LandscapeOption.Size = New System.Drawing.Size(74, 21)
        Me.LandscapeOption.TabIndex = 1
        Me.LandscapeOption.Text = "Landscape:"
        '
        'PortraitOption
        '
        Me.PortraitOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PortraitOption.Location = New System.Drawing.Point(7, 14)
        Me.PortraitOption.Name = "PortraitOption"
        Me.PortraitOption.Size = New System.Drawing.Size(53, 21)
        Me.PortraitOption.TabIndex = 0
        Me.PortraitOption.Text = "Portrait:"
        '
        'OkButton
        '
        Me.OkButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.OkButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.OkButton.Font = New System.Drawing.Font("Tahoma", 7.5!)
        Me.OkButton.Location = New System.Drawing.Point(184, 136)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(84, 21)
        Me.OkButton.TabIndex = 6
        Me.OkButton.Text = "Aceptar"
        '
        'CancelButton
        '
        Me.CancelButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.CancelButton.Font = New System.Drawing.Font("Tahoma", 7.5!)
        Me.CancelButton.Location = New System.Drawing.Point(280, 136)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(83, 21)
        Me.CancelButton.TabIndex = 7
        Me.CancelButton.Text = "Cancel"
        '
        'TemplateNameBox
        '
        Me.TemplateNameBox.Location = New System.Drawing.Point(100, 14)
        Me.TemplateNameBox.MaxLength = 250
        Me.TemplateNameBox.Name = "TemplateNameBox"
        Me.TemplateNameBox.Size = New System.Drawing.Size(268, 20)
        Me.TemplateNameBox.TabIndex = 1
        Me.TemplateNameBox.Text = ""
        Me.TemplateNameBox.WordWrap = False
        '
        'CardTypeLabel
        '
        Me.CardTypeLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CardTypeLabel.Location = New System.Drawing.Point(7, 14)
        Me.CardTypeLabel.Name = "CardTypeLabel"
        Me.CardTypeLabel.Size = New System.Drawing.Size(83, 20)
        Me.CardTypeLabel.TabIndex = 0
        Me.CardTypeLabel.Text = "Template Name:"
        '
        'CardTypeBox
        '
        Me.CardTypeBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CardTypeBox.Location = New System.Drawing.Point(100, 49)
        Me.CardTypeBox.MaxDropDownItems = 20
        Me.CardTypeBox.Name = "CardTypeBox"
        Me.CardTypeBox.Size = New System.Drawing.Size(268, 21)
        Me.CardTypeBox.TabIndex = 3
        '
        'TemplateNameLabel
        '
        Me.TemplateNameLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.TemplateNameLabel.Location = New System.Drawing.Point(8, 49)
        Me.TemplateNameLabel.Name = "TemplateNameLabel"
        Me.TemplateNameLabel.Size = New System.Drawing.Size(88, 19)
        Me.TemplateNameLabel.TabIndex = 2
        Me.TemplateNameLabel.Text = "Default Card Type:"
        '
        'FocusTimer
        '
        Me.FocusTimer.Interval = 50
        '
        'TemplateErrorProvider
        '
        Me.TemplateErrorProvider.ContainerControl = Me
        '
        'AddTemplate
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(378, 168)
        Me.ControlBox = False
        Me.Controls.Add(Me.TemplateNameLabel)
        Me.Controls.Add(Me.CardTypeBox)
        Me.Controls.Add(Me.CardTypeLabel)
        Me.Controls.Add(Me.TemplateNameBox)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.CardLayoutGroup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AddTemplate"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Template"
        Me.CardLayoutGroup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
