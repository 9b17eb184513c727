''' <summary>
''' Runs a Windows Forms dialog that asks for a password, optionally a user ID, and in set or change
''' modes a confirmation and an old password. Assigning Mode picks which panels show, moves focus
''' and resizes the form to end at the buttons, and FocusTimer repeats the focus step once the form
''' is shown. Validating handlers mark bad fields with colours and LoginErrorProvider messages. The
''' accept handler re-runs the confirm check and sets DialogResult to OK only when no field holds an
''' error. Both buttons hide rather than close the form, so callers read UserID, Password and
''' OldPassword afterwards, directly or through the alias members at the end.
''' </summary>
Public Class Login

    Public Enum LoginMode
        Password = 0
        UserIDPassword = 1
        SetPassword = 2
        SetUserIDPassword = 3
        ChangePassword = 4
        ChangeUserIDPassword = 5
    End Enum
    ''' <summary>
    ''' Backing field for Mode, and the value all three validators and the focus timer switch on. It
    ''' starts as Password (0), but panel visibility only follows it once Mode has been assigned.
    ''' </summary>
    Private CurrentMode As LoginMode
    Public Property Mode() As LoginMode
        Get
            Mode = CurrentMode
        End Get
        Set(ByVal Value As LoginMode)
            ' Stored before the panels change, so any Validating handler that runs while focus
            ' moves already sees the new mode.
            Me.CurrentMode = Value
            Select Case Value
                Case LoginMode.Password
                    With UserIdPanel
                        .Visible = False
                    End With
                    With OldPasswordPanel
                        .Visible = False
                    End With
                    With PasswordPanel
                        .Visible = True
                    End With
                    With PasswordBox
                        ' Focus can fail while the form is still hidden, so tmrFocus_Tick repeats
                        ' this choice of box after the form becomes visible.
                        .Focus()
                    End With
                    With ConfirmPanel
                        .Visible = False
                    End With
                    With ButtonsPanel
                        .Visible = True
                    End With
                Case LoginMode.SetPassword
                    With UserIdPanel
                        .Visible = False
                    End With
                    With OldPasswordPanel
                        .Visible = False
                    End With
                    With PasswordPanel
                        .Visible = True
                    End With
                    With PasswordBox
                        .Focus()
                    End With
                    With ConfirmPanel
                        .Visible = True
                    End With
                    With ButtonsPanel
                        .Visible = True
                    End With
                Case LoginMode.ChangePassword
                    With UserIdPanel
                        .Visible = False
                    End With
                    With OldPasswordPanel
                        .Visible = True
                    End With
                    With OldPasswordBox
                        .Focus()
                    End With
                    With PasswordPanel
                        .Visible = True
                    End With
                    With ConfirmPanel
                        .Visible = True
                    End With
                    With ButtonsPanel
                        .Visible = True
                    End With
                Case LoginMode.UserIDPassword
                    With UserIdPanel
                        .Visible = True
                    End With
                    With UserIdBox
                        .Focus()
                    End With
                    With OldPasswordPanel
                        .Visible = False
                    End With
                    With PasswordPanel
                        .Visible = True
                    End With
                    With ConfirmPanel
                        .Visible = False
                    End With
                    With ButtonsPanel
                        .Visible = True
                    End With
                Case LoginMode.SetUserIDPassword
                    With UserIdPanel
                        .Visible = True
                    End With
                    With UserIdBox
                        .Focus()
                    End With
                    With OldPasswordPanel
                        .Visible = False
                    End With
                    With PasswordPanel
                        .Visible = True
                    End With
                    With ConfirmPanel
                        .Visible = True
                    End With
                    With ButtonsPanel
                        .Visible = True
                    End With
                Case LoginMode.ChangeUserIDPassword
                    With UserIdPanel
                        .Visible = True
                    End With
                    With UserIdBox
                        .Focus()
                    End With
                    With OldPasswordPanel
                        .Visible = True
                    End With
                    With PasswordPanel
                        .Visible = True
                    End With
                    With ConfirmPanel
                        .Visible = True
                    End With
                    With ButtonsPanel
                        .Visible = True
                    End With
            End Select
            ' Keeps the width and sets the client height to the bottom edge of ButtonsPanel as it
            ' sits after the visibility changes above, so the form grows or shrinks with the
            ' panels shown.
            Me.ClientSize = New System.Drawing.Size(Me.ClientSize.Width, ButtonsPanel.Top + ButtonsPanel.Height)
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub btnAccept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AcceptButton.Click
        ' Only the confirm check is forced here. The user ID and password marks read below are
        ' whatever their last Validating run left, and a field that never lost focus carries no
        ' error.
        txtConfirm_Validating(Me.ConfirmBox, New System.ComponentModel.CancelEventArgs())
        If Len(Me.LoginErrorProvider.GetError(Me.UserIdBox)) = 0 AndAlso Len(Me.LoginErrorProvider.GetError(Me.PasswordBox)) = 0 AndAlso Len(Me.LoginErrorProvider.GetError(Me.ConfirmBox)) = 0 Then
            Select Case Me.CurrentMode
                ' In set and change modes an entirely empty new password passes validation: both
                ' validators clear their errors when the boxes are empty. The user must therefore
                ' approve it, and Cancel sends them back to the password box.
                Case LoginMode.SetPassword, LoginMode.SetUserIDPassword, LoginMode.ChangePassword, LoginMode.ChangeUserIDPassword
                    If Me.PasswordBox.Text Is Nothing OrElse Len(Me.PasswordBox.Text) = 0 Then
                        If Me.ConfirmBox.Text Is Nothing OrElse Len(Me.ConfirmBox.Text) = 0 Then
                            If MsgBox(Msgs.LoginMsg1, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, Msgs.LoginCaption1) = MsgBoxResult.Cancel Then
                                Me.PasswordBox.Focus()
                                Exit Sub
                            End If
                        End If
                    End If
            End Select
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            ' Hidden rather than closed, so the caller can still read the entered values from the
            ' same instance.
            Me.Hide()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' Cleared so a caller that reads Password after a cancel gets an empty string instead of
        ' what was typed.
        Me.PasswordBox.Text = vbNullString
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    Public Property UserID() As String
        Get
            ' UserName and target also read and write this same text box.
            UserID = Me.UserIdBox.Text
        End Get
        Set(ByVal Value As String)
            Me.UserIdBox.Text = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Password = Me.PasswordBox.Text
        End Get
        Set(ByVal Value As String)
            Me.PasswordBox.Text = Value
        End Set
    End Property

    Public Property OldPassword() As String
        Get
            ' Only shown and meaningful in the two Change modes. In other modes it returns
            ' whatever text the hidden box holds.
            OldPassword = Me.OldPasswordBox.Text
        End Get
        Set(ByVal Value As String)
            Me.OldPasswordBox.Text = Value
        End Set
    End Property

    Private Sub txtUserID_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles UserIdBox.Validating
        ' ChangeUserIDPassword is not checked here, so an empty user ID is accepted in that mode.
        ' e.Cancel is never set, so focus always leaves the box and the error only blocks the
        ' accept handler.
        Select Case Me.CurrentMode
            Case LoginMode.UserIDPassword, LoginMode.SetUserIDPassword
                If Me.UserIdBox.Text Is Nothing OrElse Len(Me.UserIdBox.Text) = 0 Then
                    Me.UserIdBox.BackColor = Color.Yellow
                    Me.UserIdBox.ForeColor = Color.Red
                    Me.LoginErrorProvider.SetError(Me.UserIdBox, Msgs.BadUserID)
                Else
                    Me.UserIdBox.BackColor = Color.White
                    Me.UserIdBox.ForeColor = Color.Black
                    Me.LoginErrorProvider.SetError(Me.UserIdBox, "")
                End If
        End Select
    End Sub

    Private Sub txtPassword_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles PasswordBox.Validating
        Select Case Me.CurrentMode
            ' The plain login modes apply no length rule, so any password, including an empty one,
            ' is left unmarked.
            Case LoginMode.Password, LoginMode.UserIDPassword
            Case Else
                ' An empty password is accepted and cleared. Only 1 to 3 characters are flagged:
                ' for example "abc" gets PasswordLengthMsg, while "abcd" passes.
                If Me.PasswordBox.Text IsNot Nothing AndAlso Len(Me.PasswordBox.Text) <> 0 Then
                    If Me.PasswordBox.Text Is Nothing OrElse Len(Me.PasswordBox.Text) < 4 Then
                        Me.PasswordBox.BackColor = Color.Yellow
                        Me.PasswordBox.ForeColor = Color.Red
                        Me.LoginErrorProvider.SetError(Me.PasswordBox, Msgs.PasswordLengthMsg)
                    Else
                        Me.PasswordBox.BackColor = Color.White
                        Me.PasswordBox.ForeColor = Color.Black
                        Me.LoginErrorProvider.SetError(Me.PasswordBox, "")
                    End If
                Else
                    Me.PasswordBox.BackColor = Color.White
                    Me.PasswordBox.ForeColor = Color.Black
                    Me.LoginErrorProvider.SetError(Me.PasswordBox, "")
                End If
        End Select
    End Sub

    Private Sub txtConfirm_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ConfirmBox.Validating
        Select Case Me.CurrentMode
            Case LoginMode.SetPassword, LoginMode.SetUserIDPassword, LoginMode.ChangePassword, LoginMode.ChangeUserIDPassword
                ' This runs only when the confirm box loses focus. Editing the password afterwards
                ' does not refresh the confirm mark until the confirm box is left again or OK is
                ' clicked.
                If Me.PasswordBox.Text IsNot Nothing AndAlso Len(Me.PasswordBox.Text) <> 0 OrElse Me.ConfirmBox.Text IsNot Nothing AndAlso Len(Me.ConfirmBox.Text) <> 0 Then
                    ' Any difference counts as a mismatch. For example, password "abcd" with an
                    ' empty confirm box enters this branch, because the password is non-empty, and
                    ' gets NoConfirmMsg.
                    If Me.ConfirmBox.Text Is Nothing OrElse Me.ConfirmBox.Text <> Me.PasswordBox.Text Then
                        Me.ConfirmBox.BackColor = Color.Yellow
                        Me.ConfirmBox.ForeColor = Color.Red
                        Me.LoginErrorProvider.SetError(Me.ConfirmBox, Msgs.NoConfirmMsg)
                    Else
                        Me.ConfirmBox.BackColor = Color.White
                        Me.ConfirmBox.ForeColor = Color.Black
                        Me.LoginErrorProvider.SetError(Me.ConfirmBox, "")
                    End If
                Else
                    Me.ConfirmBox.BackColor = Color.White
                    Me.ConfirmBox.ForeColor = Color.Black
                    Me.LoginErrorProvider.SetError(Me.ConfirmBox, "")
                End If
        End Select
    End Sub

    Private Sub Login_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' Checked for Nothing so the handler does nothing if the timer has not been created.
        ' Showing the form starts the one-shot focus retry.
        If Me.Visible AndAlso Me.FocusTimer IsNot Nothing Then Me.FocusTimer.Enabled = True
    End Sub

    Private Sub tmrFocus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusTimer.Tick
        ' Picks the same first box as the Mode setter: the old password in ChangePassword, the
        ' user ID in every user-ID mode, and otherwise the password.
        Select Case Me.CurrentMode
            Case LoginMode.Password, LoginMode.SetPassword
                With PasswordBox
                    .Focus()
                End With
            Case LoginMode.ChangePassword
                With OldPasswordBox
                    .Focus()
                End With
            Case LoginMode.UserIDPassword, LoginMode.SetUserIDPassword, LoginMode.ChangeUserIDPassword
                With UserIdBox
                    .Focus()
                End With
        End Select
        ' Disabled after one tick, so focus is moved once per showing and later clicks are not
        ' overridden.
        Me.FocusTimer.Enabled = False
    End Sub

#Region " Caller names "

    Public Sub SetMode(ByVal Value As LoginMode)
        ' Same effect as assigning the Mode property, including the panel layout and resize.
        Mode = Value
    End Sub

    ''' <summary>The prompt shown in the title bar.</summary>
    Public Sub SetMode(ByVal Caption As String)
        ' Despite its name this overload leaves the mode alone and only sets the form caption.
        Me.Text = Caption
    End Sub

    Public Function GetLoginMode() As LoginMode
        Return Mode
    End Function

    Public Property UserName() As String
        Get
            ' Alias of UserID: reads and writes UserIdBox.
            Return UserID
        End Get
        Set(ByVal Value As String)
            UserID = Value
        End Set
    End Property

    ''' <summary>The user (role) whose password is asked for.</summary>
    Public Property target() As String
        Get
            ' A third alias of UserID, so target, UserName and UserID always hold the same value.
            Return UserID
        End Get
        Set(ByVal Value As String)
            UserID = Value
        End Set
    End Property

#End Region

End Class 'Login
