Partial Class Login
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
    Private Components As System.ComponentModel.IContainer
    Friend WithEvents PasswordBox As System.Windows.Forms.TextBox
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ConfirmBox As System.Windows.Forms.TextBox
    Friend WithEvents UserIdPanel As System.Windows.Forms.Panel
    Friend WithEvents UserIdBox As System.Windows.Forms.TextBox
    Friend WithEvents ConfirmPanel As System.Windows.Forms.Panel
    Friend WithEvents OldPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents OldPasswordPanel As System.Windows.Forms.Panel
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents ConfirmLabel As System.Windows.Forms.Label
    Friend WithEvents UserIdLabel As System.Windows.Forms.Label
    Friend WithEvents LoginErrorProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents FocusTimer As System.Windows.Forms.Timer
    Friend Shadows WithEvents AcceptButton As System.Windows.Forms.Button
    Friend WithEvents PasswordPanel As System.Windows.Forms.Panel
    Friend WithEvents ButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents OldPasswordBox As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Components = New System.ComponentModel.Container
        Me.PasswordLabel = New System.Windows.Forms.Label
        Me.PasswordBox = New System.Windows.Forms.TextBox
        Me.AcceptButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.PasswordPanel = New System.Windows.Forms.Panel
        Me.ConfirmPanel = New System.Windows.Forms.Panel
        Me.ConfirmBox = New System.Windows.Forms.TextBox
        Me.ConfirmLabel = New System.Windows.Forms.Label
        Me.ButtonsPanel = New System.Windows.Forms.Panel
        Me.UserIdPanel = New System.Windows.Forms.Panel
        Me.UserIdBox = New System.Windows.Forms.TextBox
        Me.UserIdLabel = New System.Windows.Forms.Label
        Me.LoginErrorProvider = New System.Windows.Forms.ErrorProvider
        Me.OldPasswordPanel = New System.Windows.Forms.Panel
        Me.OldPasswordBox = New System.Windows.Forms.TextBox
        Me.OldPasswordLabel = New System.Windows.Forms.Label
        Me.FocusTimer = New System.Windows.Forms.Timer(Me.Components)
        Me.PasswordPanel.SuspendLayout()
        Me.ConfirmPanel.SuspendLayout()
        Me.ButtonsPanel.SuspendLayout()
        Me.UserIdPanel.SuspendLayout()
        Me.OldPasswordPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblPassword
        '
        Me.PasswordLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PasswordLabel.Location = New System.Drawing.Point(8, 8)
        Me.PasswordLabel.Name = "lblPassword"
        Me.PasswordLabel.Size = New System.Drawing.Size(72, 23)
        Me.PasswordLabel.TabIndex = 0
        Me.PasswordLabel.Text = "Password:"
        '
        'txtPassword
        '
        Me.PasswordBox.Location = New System.Drawing.Point(104, 8)
        Me.PasswordBox.MaxLength = 12
        Me.PasswordBox.Name = "txtPassword"
        Me.PasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordBox.Size = New System.Drawing.Size(112, 22)
        Me.PasswordBox.TabIndex = 1
        Me.PasswordBox.Text = ""
        Me.PasswordBox.WordWrap = False
        '
        'btnAccept
        '
        Me.AcceptButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.AcceptButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AcceptButton.Location = New System.Drawing.Point(64, 8)
        Me.AcceptButton.Name = "btnAccept"
        Me.AcceptButton.Size = New System.Drawing.Size(72, 23)
        Me.AcceptButton.TabIndex = 0
        Me.AcceptButton.Text = "OK"
        '
        'btnCancel
        '
        Me.CancelButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelButton.Location = New System.Drawing.Point(144, 8)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(72, 23)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = "Cancel"
        '
        'pnlPassword
        '
        Me.PasswordPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.PasswordBox, Me.PasswordLabel})
        Me.PasswordPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.PasswordPanel.Location = New System.Drawing.Point(0, 64)
        Me.PasswordPanel.Name = "pnlPassword"
        Me.PasswordPanel.Size = New System.Drawing.Size(234, 32)
        Me.PasswordPanel.TabIndex = 2
        '
        'pnlConfirm
        '
        Me.ConfirmPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.ConfirmBox, Me.ConfirmLabel})
        Me.ConfirmPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ConfirmPanel.Location = New System.Drawing.Point(0, 96)
        Me.ConfirmPanel.Name = "pnlConfirm"
        Me.ConfirmPanel.Size = New System.Drawing.Size(234, 32)
        Me.ConfirmPanel.TabIndex = 3
        '
        'txtConfirm
        '
        Me.ConfirmBox.Location = New System.Drawing.Point(104, 8)
        Me.ConfirmBox.MaxLength = 12
        Me.ConfirmBox.Name = "txtConfirm"
        Me.ConfirmBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ConfirmBox.Size = New System.Drawing.Size(112, 22)
        Me.ConfirmBox.TabIndex = 1
        Me.ConfirmBox.Text = ""
        Me.ConfirmBox.WordWrap = False
        '
        'lblConfirm
        '
        Me.ConfirmLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ConfirmLabel.Location = New System.Drawing.Point(8, 8)
        Me.ConfirmLabel.Name = "lblConfirm"
        Me.ConfirmLabel.Size = New System.Drawing.Size(72, 23)
        Me.ConfirmLabel.TabIndex = 0
        Me.ConfirmLabel.Text = "Confirm:"
        '
        'pnlButtons
        '
        Me.ButtonsPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.AcceptButton, Me.CancelButton})
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ButtonsPanel.Location = New System.Drawing.Point(0, 128)
        Me.ButtonsPanel.Name = "pnlButtons"
        Me.ButtonsPanel.Size = New System.Drawing.Size(234, 40)
        Me.ButtonsPanel.TabIndex = 4
        '
        'pnlUserID
        '
        Me.UserIdPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.UserIdBox, Me.UserIdLabel})
        Me.UserIdPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.UserIdPanel.Name = "pnlUserID"
        Me.UserIdPanel.Size = New System.Drawing.Size(234, 32)
        Me.UserIdPanel.TabIndex = 0
        '
        'txtUserID
        '
        Me.UserIdBox.Location = New System.Drawing.Point(104, 8)
        Me.UserIdBox.Name = "txtUserID"
        Me.UserIdBox.Size = New System.Drawing.Size(112, 22)
        Me.UserIdBox.TabIndex = 1
        Me.UserIdBox.Text = ""
        '
        'lblUserID
        '
        Me.UserIdLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UserIdLabel.Location = New System.Drawing.Point(8, 8)
        Me.UserIdLabel.Name = "lblUserID"
        Me.UserIdLabel.Size = New System.Drawing.Size(72, 23)
        Me.UserIdLabel.TabIndex = 0
        Me.UserIdLabel.Text = "User ID:"
        '
        'epLogin
        '
        Me.LoginErrorProvider.DataMember = Nothing
        '
        'pnlOldPassword
        '
        Me.OldPasswordPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.OldPasswordBox, Me.OldPasswordLabel})
        Me.OldPasswordPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.OldPasswordPanel.Location = New System.Drawing.Point(0, 32)
        Me.OldPasswordPanel.Name = "pnlOldPassword"
        Me.OldPasswordPanel.Size = New System.Drawing.Size(234, 32)
        Me.OldPasswordPanel.TabIndex = 1
        '
        'txtOldPassword
        '
        Me.OldPasswordBox.Location = New System.Drawing.Point(104, 8)
        Me.OldPasswordBox.MaxLength = 12
        Me.OldPasswordBox.Name = "txtOldPassword"
        Me.OldPasswordBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.OldPasswordBox.Size = New System.Drawing.Size(112, 22)
        Me.OldPasswordBox.TabIndex = 1
        Me.OldPasswordBox.Text = ""
        Me.OldPasswordBox.WordWrap = False
        '
        'lblOldPassword
        '
        Me.OldPasswordLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.OldPasswordLabel.Location = New System.Drawing.Point(8, 8)
        Me.OldPasswordLabel.Name = "lblOldPassword"
        Me.OldPasswordLabel.Size = New System.Drawing.Size(96, 23)
        Me.OldPasswordLabel.TabIndex = 0
        Me.OldPasswordLabel.Text = "Old Password:"
        '
        'tmrFocus
        '
        Me.FocusTimer.Interval = 50
        '
        'Login
        '
        MyBase.AcceptButton = Me.AcceptButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(234, 170)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ButtonsPanel, Me.ConfirmPanel, Me.PasswordPanel, Me.OldPasswordPanel, Me.UserIdPanel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Login"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Login"
        Me.TopMost = True
        Me.PasswordPanel.ResumeLayout(False)
        Me.ConfirmPanel.ResumeLayout(False)
        Me.ButtonsPanel.ResumeLayout(False)
        Me.UserIdPanel.ResumeLayout(False)
        Me.OldPasswordPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
