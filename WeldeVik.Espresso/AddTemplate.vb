' A dialog form that collects a template name, a card type and a layout. On load it fills the card
' type list from the CardType enum. It marks the name field while the user types, using
' NamePattern. OK checks the fields again before it sets DialogResult.OK. OK and Cancel both hide
' the form rather than close it, so its properties can still be read after it returns.
Imports WeldeVik.Controls
Imports System.Text.RegularExpressions

Partial Public Class AddTemplate
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Kad nasljedjujete od ove forme , neophodno je dodati liniju koda MyBase.New() u konstruktor,
    'nakon poziva metode InitializeComponent.
    Public Sub New()
        MyBase.New()

        'Ovaj poziv je neophodan za Windows Form Designer.
        InitializeComponent()

        'Dodati bilo koji konstruktorski kod poslje poziva InitializeComponent

        'Aplikaciona ikona
        Dim iconFile As String = IO.Path.Combine(Application.StartupPath, "studio4.ico")
        ' The icon is only replaced when the file sits beside the executable; otherwise the form
        ' keeps its default icon.
        If IO.File.Exists(iconFile) Then Me.Icon = New Icon(iconFile)


    End Sub

#End Region

    Private Sub AddTemplate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cds As New SortedList
        'ComboboxType se puni kao moguc izbor svih tipova
        Dim c As Integer
        Dim ct As String

        ' Each CardType value except None and Opaque is keyed by its numeric name. The SortedList
        ' therefore orders the combo items by that key, and two values with the same numeric name
        ' would make Add throw.
        For Each c In System.Enum.GetValues(GetType(CardType))
            Select Case c
                Case CardType.None
                Case CardType.Opaque
                Case Else
                    cds.Add(GetCardTypeNumericName(c), GetCardTypeName(c))
            End Select
        Next

        For Each ct In cds.Values
            CardTypeBox.Items.Add(ct)
        Next
    End Sub

    ''' <summary>
    ''' The tick disables the timer, so focus moves to the name box once for each time the timer is
    ''' enabled.
    ''' </summary>
    Private Sub FocusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusTimer.Tick
        TemplateNameBox.Focus()
        FocusTimer.Enabled = False
    End Sub


    Private Sub AddTemplate_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' VisibleChanged fires both when the form is shown and when it is hidden, so the timer is
        ' armed in either case.
        If Not (FocusTimer) Is Nothing Then
            FocusTimer.Enabled = True
        End If

    End Sub

    Public Property TemplateName() As String
        Get
            ' Whitespace-only text reads back as an empty string; any other text is returned
            ' untrimmed.
            If TemplateNameBox.Text Is Nothing OrElse TemplateNameBox.Text.Trim.Length = 0 Then
                Return ""
            Else
                Return TemplateNameBox.Text
            End If
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing OrElse Value.Trim.Length = 0 Then
                TemplateNameBox.Text = ""
            Else
                TemplateNameBox.Text = Value
            End If

        End Set
    End Property

    Public Property CardType() As WeldeVik.Controls.CardType
        Get
            'Try to
            Try
                'get the cardtype from the combo box
                Return CardTypeFromName(CardTypeBox.Text)
            Catch ex As Exception
                'Just reset if there was an error
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As WeldeVik.Controls.CardType)
            CardTypeBox.Text = GetCardTypeName(Value)
        End Set
    End Property

    Public Property CardLayout() As WeldeVik.Controls.CardLayout
        Get
            ' The layout is read from the radio buttons; the setter checks one of them and leaves
            ' both alone for any other value.
            If LandscapeOption.Checked Then
                Return WeldeVik.Controls.CardLayout.Landscape
            ElseIf PortraitOption.Checked Then
                Return WeldeVik.Controls.CardLayout.Portrait
            End If
        End Get
        Set(ByVal Value As WeldeVik.Controls.CardLayout)
            Select Case Value
                Case WeldeVik.Controls.CardLayout.Landscape
                    LandscapeOption.Checked = True
                Case WeldeVik.Controls.CardLayout.Portrait
                    PortraitOption.Checked = True
            End Select
        End Set
    End Property

    'Used to ensure that the card name is valid
    Friend NamePattern As New Regex("^\s*" & _
                                   "[a-zA-Z]+" & _
                                   "(" & _
                                       "([\-']|\.+\s*|\s+)" & _
                                           "[a-zA-Z]+" & _
                                       ")*" & _
                                   "[\.]*\s*$" _
                                   , RegexOptions.ExplicitCapture)

    Private Sub TemplateNameBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TemplateNameBox.KeyUp

        'Change the background color of the textbox based whether the value meets
        'the criteria or not
        If TemplateNameBox.Text Is Nothing OrElse TemplateNameBox.Text.Trim.Length = 0 OrElse NamePattern.IsMatch(TemplateNameBox.Text) Then

            TemplateNameBox.BackColor = Color.White
            TemplateNameBox.ForeColor = Color.Black
            TemplateErrorProvider.SetError(TemplateNameBox, "")
        Else
            TemplateNameBox.BackColor = Color.Yellow
            TemplateNameBox.ForeColor = Color.Red
            TemplateErrorProvider.SetError(TemplateNameBox, ID.Resources.GetResString("BadCardTemplateName"))
        End If
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' The checks run in order: name present, card type present, then name pattern. Each
        ' failure focuses the field that needs fixing and leaves the dialog open.
        If TemplateNameBox.Text Is Nothing OrElse TemplateNameBox.Text.Trim.Length = 0 Then
            MsgBox(ID.Resources.GetResString("MustSetTemplateName"), MsgBoxStyle.OkOnly)
            TemplateNameBox.Focus()
        ElseIf CardTypeBox.Text Is Nothing OrElse CardTypeBox.Text.Trim.Length = 0 Then
            MsgBox(ID.Resources.GetResString("MustSetTemplateCardType"), MsgBoxStyle.OkOnly)
            CardTypeBox.Focus()
        ElseIf NamePattern.IsMatch(TemplateNameBox.Text) Then
            Me.DialogResult = DialogResult.OK
            Me.Hide()
        Else
            MsgBox(ID.Resources.GetResString("BadCardTemplateName"), MsgBoxStyle.OkOnly)
            TemplateNameBox.Focus()
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

End Class
