''' <summary>
''' The progress popup: one at a time, opened, advanced and closed through shared calls. Messages
''' may hold the tokens of GetTokenText, replaced by the current and total counts on each update.
''' </summary>
Public Class PopupProgress

    Public Enum ProgressMode
        Normal
        Marquee
        Indeterminate
        Continuous
        ProcessTime
        TASK
        None
    End Enum

    Public Enum ExpandableToken
        Current
        Total
        Maximum
    End Enum

    Private Shared _form As Form
    Private Shared _title, _message As Label
    Private Shared _bar As ProgressBar
    Private Shared _messageFormat As String
    Private Shared _cancelled As Boolean

    Public Shared ReadOnly Property IsOpen As Boolean
        Get
            Return _form IsNot Nothing
        End Get
    End Property

    Public Shared ReadOnly Property Cancelled As Boolean
        Get
            Return _cancelled
        End Get
    End Property

    Public Shared ReadOnly Property Value As Integer
        Get
            Return If(_bar Is Nothing, 0, _bar.Value)
        End Get
    End Property

    Public Shared ReadOnly Property Message As String
        Get
            Return If(_message Is Nothing, Nothing, _message.Text)
        End Get
    End Property

    Public Shared Function GetTokenText(ByVal token As ExpandableToken) As String
        Return "%" & token.ToString().ToUpperInvariant() & "%"
    End Function

    ''' <summary>Opens the popup (closing one already open). Returns True once it shows.</summary>
    Public Shared Function ShowProgress(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        CloseProgress(Nothing)
        _cancelled = False
        _form = New Form With {.FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = False, .ShowInTaskbar = False,
            .StartPosition = If(owner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent), .ClientSize = New Size(360, 110), .Text = Application.ProductName}
        _title = New Label With {.Text = title, .Bounds = New Rectangle(10, 8, 340, 18), .Font = New Font(Control.DefaultFont, FontStyle.Bold)}
        _message = New Label With {.Bounds = New Rectangle(10, 28, 340, 32)}
        _bar = New ProgressBar With {.Bounds = New Rectangle(10, 62, 340, 16), .Maximum = Math.Max(maximum, 1),
            .Style = If(mode = ProgressMode.Normal OrElse mode = ProgressMode.ProcessTime, ProgressBarStyle.Continuous, If(mode = ProgressMode.Continuous, ProgressBarStyle.Blocks, ProgressBarStyle.Marquee)),
            .Visible = mode <> ProgressMode.None}
        _form.Controls.AddRange(New Control() {_title, _message, _bar})
        If canCancel Then
            Dim cancel As New Button With {.Text = "Cancel", .Bounds = New Rectangle(275, 82, 75, 24)}
            AddHandler cancel.Click, Sub() _cancelled = True
            _form.Controls.Add(cancel)
        End If
        _messageFormat = message
        ShowMessage()
        If owner IsNot Nothing AndAlso owner.Visible Then _form.Show(owner) Else _form.Show()
        Application.DoEvents()
        Return True
    End Function

    ''' <summary>
    ''' Sets the bar to value (-1 advances it by one) and the message (when not empty). Returns False
    ''' once the user has cancelled.
    ''' </summary>
    Public Shared Function UpdateProgress(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        If _form Is Nothing Then Return Not _cancelled
        If value < 0 Then value = _bar.Value + 1
        If value > _bar.Maximum Then _bar.Maximum = value
        _bar.Value = value
        If Not String.IsNullOrEmpty(message) Then _messageFormat = message
        ShowMessage()
        If Not String.IsNullOrEmpty(detail) Then _title.Text = detail
        Application.DoEvents()
        Return Not _cancelled
    End Function

    Private Shared Sub ShowMessage()
        If _messageFormat Is Nothing Then _message.Text = "" : Return
        _message.Text = _messageFormat.Replace(GetTokenText(ExpandableToken.Current), _bar.Value.ToString()) _
            .Replace(GetTokenText(ExpandableToken.Total), _bar.Maximum.ToString()).Replace(GetTokenText(ExpandableToken.Maximum), _bar.Maximum.ToString())
    End Sub

    Public Shared Sub CloseProgress(ByVal message As String)
        If _form Is Nothing Then Return
        _form.Close()
        _form.Dispose()
        _form = Nothing
    End Sub

#Region "Other names callers use"
    Public Shared Function Show(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function
    Public Shared Function Display(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function
    Public Shared Function Start(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function
    Public Shared Function OpenPopupProgress(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function
    Public Shared Function Advance(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return UpdateProgress(value, message, detail)
    End Function
    Public Shared Function StepProgress(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return UpdateProgress(value, message, detail)
    End Function
    Public Shared Function SetProgress(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return UpdateProgress(value, message, detail)
    End Function
    Public Shared Function MessagePopup(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return UpdateProgress(value, message, detail)
    End Function
    Public Shared Function Update(ByVal value As Integer, ByVal message As String) As Boolean
        Return UpdateProgress(value, message)
    End Function
    ''' <summary>Keeps the bar where it is and shows message (and detail as the title).</summary>
    Public Shared Function Update(ByVal message As String, ByVal detail As String) As Boolean
        Return UpdateProgress(If(_bar Is Nothing, 0, _bar.Value), message, detail)
    End Function
    Public Shared Function SetStatus(ByVal message As String, ByVal detail As String) As Boolean
        Return Update(message, detail)
    End Function
    Public Shared Sub Done(ByVal value As Integer, ByVal message As String)
        UpdateProgress(value, message)
        CloseProgress(message)
    End Sub
    Public Shared Sub Display(ByVal message As String)
        CloseProgress(message)
    End Sub
    Public Shared Sub ClosePopup(ByVal message As String)
        CloseProgress(message)
    End Sub
    Public Shared Sub Finish(ByVal message As String)
        CloseProgress(message)
    End Sub
    Public Shared Sub Hide(ByVal message As String)
        CloseProgress(message)
    End Sub
    Public Shared Sub HideProgress(ByVal message As String)
        CloseProgress(message)
    End Sub
#End Region

End Class
