Partial Class ArchiveRestore
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Components Is Nothing) Then
                Components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend Components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ArchiveRestore))
        Me.SelectionList = New DualListbox
        Me.AcceptButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.PromptLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'SelectionList
        '
        Me.SelectionList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectionList.AvailableLabel = resources.GetString("dlbBeans.AvailableLabel")
        Me.SelectionList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Available)
        Me.SelectionList.Location = New System.Drawing.Point(8, 40)
        Me.SelectionList.Name = "dlbBeans"
        Me.SelectionList.SelectedLabel = resources.GetString("dlbBeans.SelectedLabel")
        Me.SelectionList.Size = New System.Drawing.Size(376, 304)
        Me.SelectionList.TabIndex = 0
        '
        'AcceptButton
        '
        Me.AcceptButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AcceptButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.AcceptButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AcceptButton.Location = New System.Drawing.Point(168, 360)
        Me.AcceptButton.Name = "btnAccept"
        Me.AcceptButton.Size = New System.Drawing.Size(100, 25)
        Me.AcceptButton.TabIndex = 1
        Me.AcceptButton.Text = "&Accept"
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelButton.Location = New System.Drawing.Point(280, 360)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(100, 25)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Text = "&Cancel"
        '
        'PromptLabel
        '
        Me.PromptLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PromptLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PromptLabel.Location = New System.Drawing.Point(8, 0)
        Me.PromptLabel.Name = "lblPrompt"
        Me.PromptLabel.Size = New System.Drawing.Size(376, 32)
        Me.PromptLabel.TabIndex = 3
        Me.PromptLabel.Text = ""
        '
        'ArchiveRestore
        '
        MyBase.AcceptButton = Me.AcceptButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(392, 392)
        Me.Controls.Add(Me.PromptLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.AcceptButton)
        Me.Controls.Add(Me.SelectionList)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(400, 400)
        Me.Name = "ArchiveRestore"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Beans"
        Me.ResumeLayout(False)

    End Sub

    Friend Shadows WithEvents AcceptButton As System.Windows.Forms.Button
    Friend WithEvents PromptLabel As System.Windows.Forms.Label
    Friend WithEvents SelectionList As DualListbox
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button

End Class
