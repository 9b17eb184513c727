Public Class SupportReminder
    Friend _supportReminderTitle As String = "Support Is About To Expire"
    Friend _supportReminderBody As String = "To continue getting full product support, updates and upgrades, simply click the ENTER label below to renew your support for another [SupportTimeLimit] days."
    Friend _supportExpiredTitle As String = "Support Has Expired"
    Friend _supportExpiredBody As String = "To continue getting full product support, updates and upgrades, simply click the ENTER label below to renew your support for another [SupportTimeLimit] days."
    Friend _supportRenewalUrl As String

    ''' <summary>
    ''' The sign picks the text at load: zero or more shows the reminder title and body, and a
    ''' negative value shows the expired ones.
    ''' </summary>
    Friend _supportDaysLeft As Integer

    Property SupportReminderTitle() As String
        Get
            Return _supportReminderTitle
        End Get
        Set(ByVal Value As String)
            _supportReminderTitle = Value
        End Set
    End Property
    Property SupportReminderBody() As String
        Get
            Return _supportReminderBody
        End Get
        Set(ByVal Value As String)
            _supportReminderBody = Value
        End Set
    End Property
    Property SupportExpiredTitle() As String
        Get
            Return _supportExpiredTitle
        End Get
        Set(ByVal Value As String)
            _supportExpiredTitle = Value
        End Set
    End Property
    Property SupportExpiredBody() As String
        Get
            Return _supportExpiredBody
        End Get
        Set(ByVal Value As String)
            _supportExpiredBody = Value
        End Set
    End Property
    Property SupportRenewalURL() As String
        Get
            Return _supportRenewalUrl
        End Get
        Set(ByVal Value As String)
            _supportRenewalUrl = Value
        End Set
    End Property
    Property SupportDaysLeft() As Integer
        Get
            Return _supportDaysLeft
        End Get
        Set(ByVal Value As Integer)
            _supportDaysLeft = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the fields once, so the properties must be set before the form is shown; later changes
    ''' do not update the labels.
    ''' </summary>
    Private Sub SupportReminder_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both images come from resources embedded in this form's assembly, looked up by name.
        Me.LogoPictureBox.Image = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Espresso_Logo_small.jpg"))
        Me.Icon = New Icon(Me.GetType().Assembly.GetManifestResourceStream(Espresso16x16Icon))

        ' For example, 3 puts "3" in place of [SupportTimeLimit] in the reminder texts. For -5,
        ' the expired texts get "5", the days since expiry.
        If _supportDaysLeft >= 0 Then
            Me.TitleLabel.Text = Replace(_supportReminderTitle, "[SupportTimeLimit]", _supportDaysLeft.ToString)
            Me.MessageLabel.Text = Replace(_supportReminderBody, "[SupportTimeLimit]", _supportDaysLeft.ToString)
        Else
            Me.TitleLabel.Text = Replace(_supportExpiredTitle, "[SupportTimeLimit]", Math.Abs(_supportDaysLeft).ToString)
            Me.MessageLabel.Text = Replace(_supportExpiredBody, "[SupportTimeLimit]", Math.Abs(_supportDaysLeft).ToString)
        End If
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        ' Cancel lets the caller tell a plain close apart from a renewal request.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub UpdateButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpdateButton.Click
        ' A null or empty URL skips opening a page, but the dialog still closes with OK below.
        If _supportRenewalUrl IsNot Nothing AndAlso _supportRenewalUrl.Length > 0 Then
            Dim oProcess As New System.Diagnostics.Process()
            oProcess.StartInfo.FileName = "explorer.exe"
            ' The inner doubled quotes wrap the address in quotes, so explorer.exe gets it as a
            ' single argument.
            oProcess.StartInfo.Arguments = String.Format("""http://{0}""", _supportRenewalUrl)
            oProcess.StartInfo.UseShellExecute = True
            oProcess.Start()
        End If
        ' OK is returned whether or not a page was opened.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
