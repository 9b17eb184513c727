<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TransferDBForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _components IsNot Nothing Then
            _components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend _components As System.ComponentModel.IContainer

    Friend WithEvents BeanPathBox As System.Windows.Forms.TextBox
    Friend WithEvents PromptLabel As System.Windows.Forms.Label
    Friend WithEvents SerialNumber1Box As System.Windows.Forms.TextBox
    Friend WithEvents SerialNumber3Box As System.Windows.Forms.TextBox
    Friend WithEvents SerialNumber4Box As System.Windows.Forms.TextBox
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents Hyphen2Label As System.Windows.Forms.Label
    Friend WithEvents Hyphen4Label As System.Windows.Forms.Label
    Friend WithEvents BeanPathLabel As System.Windows.Forms.Label
    Friend WithEvents SerialNumberLabel As System.Windows.Forms.Label
    Friend WithEvents SerialNumber5Box As System.Windows.Forms.TextBox
    Friend WithEvents Hyphen1Label As System.Windows.Forms.Label
    Friend WithEvents PasteButton As System.Windows.Forms.Button
    Friend WithEvents BrowseForBeanButton As System.Windows.Forms.Button
    Friend Shadows WithEvents AcceptButton As System.Windows.Forms.Button
    Friend WithEvents SerialNumber2Box As System.Windows.Forms.TextBox
    Friend WithEvents Hyphen3Label As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim res As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(TransferDBForm))
        Me.PromptLabel = New System.Windows.Forms.Label()
        Me.BeanPathBox = New System.Windows.Forms.TextBox()
        Me.BrowseForBeanButton = New System.Windows.Forms.Button()
        Me.SerialNumberLabel = New System.Windows.Forms.Label()
        Me.BeanPathLabel = New System.Windows.Forms.Label()
        Me.SerialNumber1Box = New System.Windows.Forms.TextBox()
        Me.SerialNumber3Box = New System.Windows.Forms.TextBox()
        Me.SerialNumber4Box = New System.Windows.Forms.TextBox()
        Me.SerialNumber5Box = New System.Windows.Forms.TextBox()
        Me.SerialNumber2Box = New System.Windows.Forms.TextBox()
        Me.AcceptButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.Hyphen1Label = New System.Windows.Forms.Label()
        Me.Hyphen2Label = New System.Windows.Forms.Label()
        Me.Hyphen4Label = New System.Windows.Forms.Label()
        Me.Hyphen3Label = New System.Windows.Forms.Label()
        Me.PasteButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        With Me
            .PromptLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
            .PromptLabel.Location = New System.Drawing.Point(7, 111)
            .PromptLabel.Name = "PromptLabel"
            .PromptLabel.Size = New System.Drawing.Size(83, 20)
            .PromptLabel.TabIndex = 1
            .PromptLabel.Text = res.GetString("BrowseForSecurityBean")
            .BeanPathBox.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
            .BeanPathBox.Location = New System.Drawing.Point(93, 111)
            .BeanPathBox.Name = "BeanPathBox"
            .BeanPathBox.Size = New System.Drawing.Size(180, 20)
            .BeanPathBox.TabIndex = 2
            .BeanPathBox.Text = ""
            .BrowseForBeanButton.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
            .BrowseForBeanButton.FlatStyle = System.Windows.Forms.FlatStyle.System
            .BrowseForBeanButton.Location = New System.Drawing.Point(280, 111)
            .BrowseForBeanButton.Name = "BrowseForBeanButton"
            .BrowseForBeanButton.Size = New System.Drawing.Size(73, 20)
            .BrowseForBeanButton.TabIndex = 3
            .BrowseForBeanButton.Text = res.GetString("Browse5")
            .SerialNumberLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
            .SerialNumberLabel.Location = New System.Drawing.Point(13, 0)
            .SerialNumberLabel.Name = "SerialNumberLabel"
            .SerialNumberLabel.Size = New System.Drawing.Size(347, 104)
            .SerialNumberLabel.TabIndex = 0
            .SerialNumberLabel.Text = res.GetString("lblSerialNumber.Text")
            .BeanPathLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
            .BeanPathLabel.Location = New System.Drawing.Point(7, 139)
            .BeanPathLabel.Name = "BeanPathLabel"
            .BeanPathLabel.Size = New System.Drawing.Size(83, 20)
            .BeanPathLabel.TabIndex = 4
            .BeanPathLabel.Text = res.GetString("Or")
            .SerialNumber1Box.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            .SerialNumber1Box.Location = New System.Drawing.Point(93, 139)
            .SerialNumber1Box.MaxLength = 5
            .SerialNumber1Box.Name = "SerialNumber1Box"
            .SerialNumber1Box.Size = New System.Drawing.Size(47, 20)
            .SerialNumber1Box.TabIndex = 5
            .SerialNumber1Box.Text = ""
            .SerialNumber3Box.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            .SerialNumber3Box.Location = New System.Drawing.Point(147, 139)
            .SerialNumber3Box.MaxLength = 5
            .SerialNumber3Box.Name = "SerialNumber3Box"
            .SerialNumber3Box.Size = New System.Drawing.Size(46, 20)
            .SerialNumber3Box.TabIndex = 6
            .SerialNumber3Box.Text = ""
            .SerialNumber4Box.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            .SerialNumber4Box.Location = New System.Drawing.Point(200, 139)
            .SerialNumber4Box.MaxLength = 5
            .SerialNumber4Box.Name = "SerialNumber4Box"
            .SerialNumber4Box.Size = New System.Drawing.Size(47, 20)
            .SerialNumber4Box.TabIndex = 7
            .SerialNumber4Box.Text = ""
            .SerialNumber5Box.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            .SerialNumber5Box.Location = New System.Drawing.Point(307, 139)
            .SerialNumber5Box.MaxLength = 5
            .SerialNumber5Box.Name = "SerialNumber5Box"
            .SerialNumber5Box.Size = New System.Drawing.Size(46, 20)
            .SerialNumber5Box.TabIndex = 9
            .SerialNumber5Box.Text = ""
            .SerialNumber2Box.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
            .SerialNumber2Box.Location = New System.Drawing.Point(253, 139)
            .SerialNumber2Box.MaxLength = 5
            .SerialNumber2Box.Name = "SerialNumber2Box"
            .SerialNumber2Box.Size = New System.Drawing.Size(47, 20)
            .SerialNumber2Box.TabIndex = 8
            .SerialNumber2Box.Text = ""
            .AcceptButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
            .AcceptButton.FlatStyle = System.Windows.Forms.FlatStyle.System
            .AcceptButton.Location = New System.Drawing.Point(220, 166)
            .AcceptButton.Name = "AcceptButton"
            .AcceptButton.Size = New System.Drawing.Size(62, 20)
            .AcceptButton.TabIndex = 10
            .AcceptButton.Text = res.GetString("Accept")
            .CancelButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
            .CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
            .CancelButton.FlatStyle = System.Windows.Forms.FlatStyle.System
            .CancelButton.Location = New System.Drawing.Point(293, 166)
            .CancelButton.Name = "CancelButton"
            .CancelButton.Size = New System.Drawing.Size(63, 20)
            .CancelButton.TabIndex = 11
            .CancelButton.Text = res.GetString("Cancel2")
            .Hyphen1Label.FlatStyle = System.Windows.Forms.FlatStyle.System
            .Hyphen1Label.Location = New System.Drawing.Point(142, 141)
            .Hyphen1Label.Name = "Hyphen1Label"
            .Hyphen1Label.Size = New System.Drawing.Size(5, 12)
            .Hyphen1Label.TabIndex = 12
            .Hyphen1Label.Text = res.GetString("sDash")
            .Hyphen2Label.FlatStyle = System.Windows.Forms.FlatStyle.System
            .Hyphen2Label.Location = New System.Drawing.Point(195, 141)
            .Hyphen2Label.Name = "Hyphen2Label"
            .Hyphen2Label.Size = New System.Drawing.Size(6, 12)
            .Hyphen2Label.TabIndex = 13
            .Hyphen2Label.Text = res.GetString("sDash")
            .Hyphen4Label.FlatStyle = System.Windows.Forms.FlatStyle.System
            .Hyphen4Label.Location = New System.Drawing.Point(248, 141)
            .Hyphen4Label.Name = "Hyphen4Label"
            .Hyphen4Label.Size = New System.Drawing.Size(6, 12)
            .Hyphen4Label.TabIndex = 14
            .Hyphen4Label.Text = res.GetString("sDash")
            .Hyphen3Label.FlatStyle = System.Windows.Forms.FlatStyle.System
            .Hyphen3Label.Location = New System.Drawing.Point(302, 141)
            .Hyphen3Label.Name = "Hyphen3Label"
            .Hyphen3Label.Size = New System.Drawing.Size(5, 12)
            .Hyphen3Label.TabIndex = 15
            .Hyphen3Label.Text = res.GetString("sDash")
            .PasteButton.Location = New System.Drawing.Point(80, 166)
            .PasteButton.Name = "PasteButton"
            .PasteButton.Size = New System.Drawing.Size(128, 20)
            .PasteButton.TabIndex = 16
            .PasteButton.Text = res.GetString("PasteFromClipboard")
            MyBase.AcceptButton = .AcceptButton
            .AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            MyBase.CancelButton = .CancelButton
            .ClientSize = New System.Drawing.Size(366, 187)
            .ControlBox = False
            .Controls.Add(.PasteButton)
            .Controls.Add(.CancelButton)
            .Controls.Add(.AcceptButton)
            .Controls.Add(.SerialNumber5Box)
            .Controls.Add(.SerialNumber2Box)
            .Controls.Add(.SerialNumber4Box)
            .Controls.Add(.SerialNumber3Box)
            .Controls.Add(.SerialNumber1Box)
            .Controls.Add(.BeanPathLabel)
            .Controls.Add(.SerialNumberLabel)
            .Controls.Add(.BrowseForBeanButton)
            .Controls.Add(.BeanPathBox)
            .Controls.Add(.PromptLabel)
            .Controls.Add(.Hyphen3Label)
            .Controls.Add(.Hyphen4Label)
            .Controls.Add(.Hyphen2Label)
            .Controls.Add(.Hyphen1Label)
            .FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            .Icon = CType(res.GetObject("$this.Icon"), System.Drawing.Icon)
            .MaximizeBox = False
            .MinimizeBox = False
            .Name = "TransferDBForm"
            .SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
            .StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            .Text = res.GetString("TransferDB")
            .TopMost = True
        End With
        Me.ResumeLayout(False)
    End Sub
End Class
