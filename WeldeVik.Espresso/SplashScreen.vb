''' <summary>
''' The start's splash window, with a status line. Its shared members run the progress popup for
''' long jobs, as PopupProgress does.
''' </summary>
Public Class SplashScreen
    Inherits Form

    Private ReadOnly _status As Label

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        ClientSize = New Size(400, 240)
        BackColor = Color.White
        Dim title As New Label With {.Text = Application.ProductName, .Font = New Font(Control.DefaultFont.FontFamily, 20, FontStyle.Bold), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        _status = New Label With {.Dock = DockStyle.Bottom, .Height = 24, .TextAlign = ContentAlignment.MiddleLeft}
        Controls.Add(title)
        Controls.Add(_status)
    End Sub

    ''' <summary>The status line.</summary>
    Public Property Message As String
        Get
            Return _status.Text
        End Get
        Set(ByVal value As String)
            _status.Text = value
            _status.Refresh()
        End Set
    End Property

    Public Sub SetStatus(ByVal text As String)
        Message = text
        Application.DoEvents()
    End Sub

    ''' <summary>Closes splash once owner shows (at once when owner is Nothing or already visible).</summary>
    Public Shared Sub CloseForm(ByVal splash As SplashScreen, ByVal owner As Form)
        If splash Is Nothing OrElse splash.IsDisposed Then Return
        If owner Is Nothing OrElse owner.Visible Then
            splash.Close()
        Else
            AddHandler owner.Shown, Sub() If Not splash.IsDisposed Then splash.Close()
        End If
    End Sub

    Public Shared Function CreateNew(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As PopupProgress.ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return PopupProgress.ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function

    Public Shared Function UpdateProgress(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return PopupProgress.UpdateProgress(value, message, detail)
    End Function

    Public Shared Function ExpandToken(ByVal token As PopupProgress.ExpandableToken) As String
        Return PopupProgress.GetTokenText(token)
    End Function

End Class
