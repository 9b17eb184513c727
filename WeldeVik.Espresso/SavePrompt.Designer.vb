Partial Class SavePrompt
  Inherits System.Windows.Forms.Form

  'Required by the Windows Form Designer
  Friend Components As System.ComponentModel.IContainer
  Friend WithEvents NoSaveButton As System.Windows.Forms.Button
  Friend WithEvents CancelButton As System.Windows.Forms.Button
  Friend WithEvents SaveButton As System.Windows.Forms.Button
  Friend WithEvents PromptLabel As System.Windows.Forms.Label

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso Components IsNot Nothing Then Components.Dispose()
    MyBase.Dispose(disposing)
  End Sub

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(SavePrompt))
    Me.PromptLabel = New System.Windows.Forms.Label
    Me.NoSaveButton = New System.Windows.Forms.Button
    Me.CancelButton = New System.Windows.Forms.Button
    Me.SaveButton = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'PromptLabel
    '
    Me.PromptLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.PromptLabel.AutoSize = False
    Me.PromptLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
    Me.PromptLabel.Location = New System.Drawing.Point(8, 8)
    Me.PromptLabel.Name = "lblPrompt"
    Me.PromptLabel.Size = New System.Drawing.Size(392, 56)
    Me.PromptLabel.TabIndex = 1
    Me.PromptLabel.Text = "Reason of ID edit session to be saved"
    '
    'NoSaveButton
    '
    Me.NoSaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.NoSaveButton.BackColor = System.Drawing.Color.PaleGoldenrod
    Me.NoSaveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.NoSaveButton.Location = New System.Drawing.Point(80, 72)
    Me.NoSaveButton.Name = "btnNoSave"
    Me.NoSaveButton.Size = New System.Drawing.Size(100, 25)
    Me.NoSaveButton.TabIndex = 2
    Me.NoSaveButton.Text = "No"
    '
    'CancelButton
    '
    Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.CancelButton.BackColor = System.Drawing.Color.PaleGoldenrod
    Me.CancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.CancelButton.Location = New System.Drawing.Point(192, 72)
    Me.CancelButton.Name = "btnCancel"
    Me.CancelButton.Size = New System.Drawing.Size(100, 25)
    Me.CancelButton.TabIndex = 3
    Me.CancelButton.Text = "Cancel"
    '
    'SaveButton
    '
    Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.SaveButton.BackColor = System.Drawing.Color.PaleGoldenrod
    Me.SaveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.SaveButton.Location = New System.Drawing.Point(304, 72)
    Me.SaveButton.Name = "btnSave"
    Me.SaveButton.Size = New System.Drawing.Size(100, 25)
    Me.SaveButton.TabIndex = 4
    Me.SaveButton.Text = "Yes"
    '
    'SavePrompt
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
    Me.BackColor = System.Drawing.Color.CornflowerBlue
    Me.ClientSize = New System.Drawing.Size(408, 104)
    Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.SaveButton, Me.CancelButton, Me.NoSaveButton, Me.PromptLabel})
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "Save Reason"
    Me.Text = "Save Reason"
    Me.ResumeLayout(False)

  End Sub

End Class
