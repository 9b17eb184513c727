Imports System.IO
Imports WeldeVik.Controls

''' <summary>
''' The import dialog: a CSV file, the card whose image field takes the imported pictures, and
''' the picture options. The caller reads the choices after ShowDialog returns OK.
''' </summary>
Public Class ImportWizard
    Inherits System.Windows.Forms.Form

    Friend FileBox As New TextBox() With {.Location = New Point(8, 8), .Width = 264}
    Friend WithEvents BrowseButton As New Button() With {.Location = New Point(280, 6), .Text = "[Browse]"}
    Friend CardList As New ListBox() With {.Location = New Point(8, 36), .Size = New Size(264, 95)}
    Friend SendImageCheck As New CheckBox() With {.Location = New Point(8, 136), .Width = 340, .Text = "[SendImageData]"}
    Friend ResizeCheck As New CheckBox() With {.Location = New Point(8, 160), .Width = 340, .Text = "[CollectionAskResize]"}
    Friend KeepProportionCheck As New CheckBox() With {.Location = New Point(8, 184), .Width = 340, .Text = "[CollectionAskKeepProportion]", .Checked = True}
    Friend WithEvents OkButton As New Button() With {.Location = New Point(192, 212), .Text = "[OK]"}
    Friend CancelImportButton As New Button() With {.Location = New Point(280, 212), .Text = "[Cancel]", .DialogResult = DialogResult.Cancel}
    Friend ImportErrorProvider As New ErrorProvider()
    Private _card As CardCtl

    Public Sub New()
        Me.Text = "[ImportWizard]"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(364, 244)
        Me.Controls.AddRange(New Control() {FileBox, BrowseButton, CardList, SendImageCheck, ResizeCheck, KeepProportionCheck, OkButton, CancelImportButton})
        Me.AcceptButton = OkButton
        Me.CancelButton = CancelImportButton
    End Sub

    ''' <summary>Lists the cards to choose from (the list's values).</summary>
    Public Sub ShowCards(ByVal Cards As SortedList)
        CardList.Items.Clear()
        For Each c As Object In Cards.Values
            CardList.Items.Add(c.ToString())
        Next
        If CardList.Items.Count > 0 Then CardList.SelectedIndex = 0
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return FileBox.Text
        End Get
    End Property

    Public ReadOnly Property SendImageData() As Boolean
        Get
            Return SendImageCheck.Checked
        End Get
    End Property

    Public ReadOnly Property CollectionAskResize() As Boolean
        Get
            Return ResizeCheck.Checked
        End Get
    End Property

    Public ReadOnly Property CollectionAskKeepProportion() As Boolean
        Get
            Return KeepProportionCheck.Checked
        End Get
    End Property

    ''' <summary>The chosen card; Nothing when none is chosen.</summary>
    Public ReadOnly Property SendImageTo() As String
        Get
            Return CStr(CardList.SelectedItem)
        End Get
    End Property

    ''' <summary>The card the caller loads the chosen design into.</summary>
    Public ReadOnly Property Card() As CardCtl
        Get
            If _card Is Nothing Then _card = New CardCtl
            Return _card
        End Get
    End Property

    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseButton.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "*.csv|*.csv|*.*|*.*"
            If dlg.ShowDialog(Me) = DialogResult.OK Then FileBox.Text = dlg.FileName
        End Using
    End Sub

    ''' <summary>OK needs an existing file; otherwise the box is marked and the dialog stays.</summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        If File.Exists(FileBox.Text) Then
            ImportErrorProvider.SetError(FileBox, "")
            Me.DialogResult = DialogResult.OK
        Else
            ImportErrorProvider.SetError(FileBox, "[FileNotFound]")
        End If
    End Sub

End Class
