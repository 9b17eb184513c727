''' <summary>The bug-report / feature-suggestion form: who sends it, a subject and the text.</summary>
Public Class ReportBug
    Inherits Form

    Public Enum ReportTypes
        BugReport
        FeatureSuggestion
    End Enum

    Private _reportType As ReportTypes
    Private ReadOnly _fields As New Dictionary(Of String, TextBox)
    Public ReadOnly OptionsGroup As New GroupBox With {.Dock = DockStyle.Top, .Height = 130}
    Private ReadOnly _message As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}

    Public Sub New()
        ClientSize = New Size(420, 380)
        StartPosition = FormStartPosition.CenterParent
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        buttons.Controls.AddRange(New Control() {cancel, ok})
        AcceptButton = ok : CancelButton = cancel
        Dim names As String() = {"Name", "Email", "Company", "Phone"}
        For i As Integer = 0 To names.Length - 1
            OptionsGroup.Controls.Add(New Label With {.Text = names(i), .Bounds = New Rectangle(8, 18 + i * 27, 80, 20)})
            _fields(names(i)) = New TextBox With {.Bounds = New Rectangle(90, 16 + i * 27, 310, 20)}
            OptionsGroup.Controls.Add(_fields(names(i)))
        Next
        Dim subjectPanel As New Panel With {.Dock = DockStyle.Top, .Height = 28}
        subjectPanel.Controls.Add(New Label With {.Text = "Subject", .Bounds = New Rectangle(8, 6, 80, 20)})
        _fields("Subject") = New TextBox With {.Bounds = New Rectangle(90, 4, 310, 20)}
        subjectPanel.Controls.Add(_fields("Subject"))
        Controls.AddRange(New Control() {_message, subjectPanel, OptionsGroup, buttons})
        ReportType = ReportTypes.BugReport
    End Sub

    Public Property ReportType As ReportTypes
        Get
            Return _reportType
        End Get
        Set(ByVal value As ReportTypes)
            _reportType = value
            Text = "[" & value.ToString() & "]"
        End Set
    End Property

    Public Property SenderName As String
        Get
            Return _fields("Name").Text
        End Get
        Set(ByVal value As String)
            _fields("Name").Text = value
        End Set
    End Property

    Public Property SenderEmail As String
        Get
            Return _fields("Email").Text
        End Get
        Set(ByVal value As String)
            _fields("Email").Text = value
        End Set
    End Property

    Public Property SenderCompany As String
        Get
            Return _fields("Company").Text
        End Get
        Set(ByVal value As String)
            _fields("Company").Text = value
        End Set
    End Property

    Public Property SenderPhone As String
        Get
            Return _fields("Phone").Text
        End Get
        Set(ByVal value As String)
            _fields("Phone").Text = value
        End Set
    End Property

    Public Property Subject As String
        Get
            Return _fields("Subject").Text
        End Get
        Set(ByVal value As String)
            _fields("Subject").Text = value
        End Set
    End Property

    Public Property Message As String
        Get
            Return _message.Text
        End Get
        Set(ByVal value As String)
            _message.Text = value
        End Set
    End Property

End Class
