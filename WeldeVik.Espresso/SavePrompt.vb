''' <summary>
''' Modal dialog that asks whether to save. Its Save, No-save and Cancel buttons set DialogResult to
''' Yes, No or Cancel and close the form. ShowSavePrompt fills in default title and prompt text when
''' these are empty, copies the owner's colours when an owner is given, and disposes the form once
''' ShowDialog returns.
''' </summary>
Public Class SavePrompt

  Public Sub New()
    MyBase.New()
    InitializeComponent()
    ' The icon is read from the "IconEspressoX" resource, located through this form's own type.
    Me.Icon = New Icon(Type.GetType(Me.GetType().FullName), "IconEspressoX")
  End Sub

  Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Yes
    Me.Close()
  End Sub

  Private Sub NoSaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoSaveButton.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.No
    Me.Close()
  End Sub

  Public Shared Function ShowSavePrompt(ByVal Owner As System.Windows.Forms.Form, ByVal Prompt As String, ByVal Title As String) As System.Windows.Forms.DialogResult
    Using frmPrompt As New SavePrompt
      If Not Title Is Nothing AndAlso Len(Title) > 0 Then
        frmPrompt.Text = Title
      Else
        frmPrompt.Text = "PromptSave"
      End If
      If Not Prompt Is Nothing AndAlso Len(Prompt) > 0 Then
        frmPrompt.PromptLabel.Text = Prompt
      Else
        frmPrompt.PromptLabel.Text = "PromptSaveDetail"
      End If
      If Not Owner Is Nothing Then
        frmPrompt.BackColor = Owner.BackColor
        frmPrompt.ForeColor = Owner.ForeColor
        Return frmPrompt.ShowDialog(Owner)
      Else
        Return frmPrompt.ShowDialog()
      End If
    End Using
  End Function

End Class
