' Collects either a folder path or a five-group serial code in a dialog, and exposes the chosen
' value through SerialNumber. The browse button, the typed path box, the key filter and the paste
' button fill the controls. AcceptButton_Click checks them, then sets DialogResult and hides the
' form. The caller reads SerialNumber or SelectedPath afterwards. The serial boxes are handled
' everywhere in the order 1, 3, 4, 2, 5, for joining, focus moves and pasting.
Imports System.Windows.Forms
Imports System.IO
Public Class TransferDBForm

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub TransferDBForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Four resource strings are stacked with line breaks, with an extra blank line after the
        ' first.
        SerialNumberLabel.Text = String.Concat(My.Resources.NEED_PASSCODE, Environment.NewLine, Environment.NewLine, My.Resources.AT_LEAST, Environment.NewLine, My.Resources.ONE_NUM, Environment.NewLine, My.Resources.NO_ONE_NUM)
    End Sub

    Private Sub BrowseForBeanButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BrowseForBeanButton.Click
        ' A chosen folder is kept only when it holds a BEANS_1 or BEANS_2 subfolder. Otherwise the
        ' box gets the UNSELECTED_SERIAL_PATH text, which AcceptButton_Click then has to judge as
        ' a path. Cancel clears the box, and other results leave it unchanged.
        Dim Browsing As New FolderBrowserDialog()
        Browsing.ShowNewFolderButton = False
        Browsing.ShowNewFolderButton = False
        Browsing.Description = My.Resources.SELECT_SERIAL_PATH
        Select Case Browsing.ShowDialog()
            Case DialogResult.OK
                If Directory.Exists(Path.Combine(Browsing.SelectedPath, My.Resources.BEANS_1)) OrElse Directory.Exists(Path.Combine(Browsing.SelectedPath, My.Resources.BEANS_2)) Then
                    BeanPathBox.Text = Browsing.SelectedPath
                Else
                    BeanPathBox.Text = My.Resources.UNSELECTED_SERIAL_PATH
                End If
            Case DialogResult.Cancel
                BeanPathBox.Text = ""
        End Select


    End Sub
    ''' <summary>
    ''' A non-empty path that passes PathIsValid wins over the serial boxes. Otherwise five boxes of
    ''' exactly five characters are joined with sDash in box order 1, 3, 4, 2, 5, for example AAAAA,
    ''' BBBBB, CCCCC, DDDDD, EEEEE from boxes 1, 3, 4, 2, 5. If neither case holds, the getter ends
    ''' without a Return and yields Nothing. An exception is logged and also yields Nothing.
    ''' </summary>
    Public ReadOnly Property SerialNumber() As String
        Get
            Try
                If BeanPathBox.Text.Length > 0 AndAlso StringRegExBuilder.PathIsValid(BeanPathBox.Text) Then
                    Return BeanPathBox.Text
                ElseIf SerialNumber1Box.Text.Length = 5 AndAlso SerialNumber3Box.Text.Length = 5 AndAlso SerialNumber4Box.Text.Length = 5 AndAlso SerialNumber2Box.Text.Length = 5 AndAlso SerialNumber5Box.Text.Length = 5 Then
                    Return String.Concat(SerialNumber1Box.Text, My.Resources.sDash, SerialNumber3Box.Text, My.Resources.sDash, SerialNumber4Box.Text, My.Resources.sDash, SerialNumber2Box.Text, My.Resources.sDash, SerialNumber5Box.Text)
                End If
            Catch exc As Exception
                ErrorLogger.Log(exc)
                Return Nothing
            End Try
        End Get

    End Property

    Public ReadOnly Property SelectedPath() As String
        Get
            Return SerialNumber
        End Get
    End Property

    Private Sub AcceptButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AcceptButton.Click
        ' When the path box is non-empty, it must end in a backslash before the subfolder names
        ' are appended by plain concatenation, so "C:\Data" becomes "C:\Data\" followed by
        ' BEANS_1.
        BeanPathBox.Text = PMTextMan.ReporterString(BeanPathBox.Text)
        If BeanPathBox.Text.Length > 0 Then
            If Not BeanPathBox.Text.EndsWith("\") Then
                BeanPathBox.Text &= "\"
            End If

            If StringRegExBuilder.PathIsValid(BeanPathBox.Text) Then
                ' A folder holding only BEANS_2 passes this test but is rejected just below, so
                ' acceptance needs BEANS_1.
                If Directory.Exists(BeanPathBox.Text & My.Resources.BEANS_1) OrElse Directory.Exists(BeanPathBox.Text & My.Resources.BEANS_2) Then
                    If Not Directory.Exists(BeanPathBox.Text & My.Resources.BEANS_1) Then
                        MsgBox(My.Resources.NO_CONFIG_INFO, MsgBoxStyle.Exclamation, BrowseForBeanButton.Text)
                        BeanPathBox.Focus()
                        BeanPathBox.SelectAll()
                        Exit Sub
                    End If
                Else
                    MsgBox(My.Resources.PATH_NOT_FOUND, MsgBoxStyle.Exclamation, BrowseForBeanButton.Text)
                    BeanPathBox.Focus()
                    BeanPathBox.SelectAll()
                    Exit Sub
                End If
            Else
                MsgBox(My.Resources.INVALID_PATH, MsgBoxStyle.Exclamation, BrowseForBeanButton.Text)
                BeanPathBox.Focus()
                BeanPathBox.SelectAll()
                Exit Sub
            End If
        ElseIf SerialNumber1Box.Text.Length < 5 OrElse SerialNumber3Box.Text.Length < 5 OrElse SerialNumber4Box.Text.Length < 5 OrElse SerialNumber2Box.Text.Length < 5 OrElse SerialNumber5Box.Text.Length < 5 Then
            MsgBox(My.Resources.FIVE_LONG, MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If

        ' Hiding instead of closing ends the modal display but keeps the controls readable for
        ' SerialNumber.
        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub JustLetters(ByVal s As Object, ByVal e As KeyPressEventArgs) Handles SerialNumber5Box.KeyPress, SerialNumber4Box.KeyPress, SerialNumber3Box.KeyPress, SerialNumber2Box.KeyPress, SerialNumber1Box.KeyPress
        With CType(s, TextBox)
            ' Letters, digits and control characters are mutually exclusive, so the Xor is true
            ' exactly when one of them holds. Anything else, including "-", is swallowed.
            If Not (Char.IsLetter(e.KeyChar) Xor Char.IsDigit(e.KeyChar) Xor Char.IsControl(e.KeyChar)) Then e.Handled = True
            ' Focus moves on when this keystroke brings the length to MaxLength - 1 or more, or
            ' when a dash is typed into a non-empty box. The dash itself was already suppressed
            ' above.
            If (.Text.Length + 1 >= .MaxLength AndAlso Not Char.IsControl(e.KeyChar)) OrElse (e.KeyChar = "-"c AndAlso .Text.Length > 0) Then
                Dim Leaving As String = .Name

                ' The chain 1, 3, 4, 2, 5, then Accept follows the same order used when joining
                ' the code.
                If String.Compare(Leaving, SerialNumber1Box.Name, False) = 0 Then
                    SerialNumber3Box.Focus()
                ElseIf String.Compare(Leaving, SerialNumber3Box.Name, False) = 0 Then
                    SerialNumber4Box.Focus()
                ElseIf String.Compare(Leaving, SerialNumber4Box.Name, False) = 0 Then
                    SerialNumber2Box.Focus()
                ElseIf String.Compare(Leaving, SerialNumber2Box.Name, False) = 0 Then
                    SerialNumber5Box.Focus()
                ElseIf String.Compare(Leaving, SerialNumber5Box.Name, False) = 0 Then
                    AcceptButton.Focus()
                End If

            End If
        End With
    End Sub

    Private Sub PasteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PasteButton.Click
        ' Twenty-five characters are cut into five plain groups. Twenty-nine characters are read
        ' as groups with one separator character between them, at offsets 0, 6, 12, 18 and 24. Any
        ' other length changes nothing.
        Dim DataObject As IDataObject = Clipboard.GetDataObject
        If DataObject.GetDataPresent(DataFormats.Text) Then
            Dim Text As String = CStr(DataObject.GetData(DataFormats.Text))
            If Text.Length > 0 Then
                If Text.Length = 25 Then
                    SerialNumber1Box.Text = Text.Substring(0, 5)
                    SerialNumber3Box.Text = Text.Substring(5, 5)
                    SerialNumber4Box.Text = Text.Substring(10, 5)
                    SerialNumber2Box.Text = Text.Substring(15, 5)
                    SerialNumber5Box.Text = Text.Substring(20, 5)
                ElseIf Text.Length = 29 Then
                    SerialNumber1Box.Text = Text.Substring(0, 5)
                    SerialNumber3Box.Text = Text.Substring(6, 5)
                    SerialNumber4Box.Text = Text.Substring(12, 5)
                    SerialNumber2Box.Text = Text.Substring(18, 5)
                    SerialNumber5Box.Text = Text.Substring(24, 5)
                End If
            End If
        Else
            ' Only clipboard content without a text format reaches this message.
            MsgBox(My.Resources.PASTE_TEXT_ONLY, MsgBoxStyle.Critical, My.Resources.PasteFromClipboard)
        End If
    End Sub
End Class
