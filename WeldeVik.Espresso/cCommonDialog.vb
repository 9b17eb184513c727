''' <summary>The save dialog of the export job (EspressoForm.JpegPhotoExport).</summary>
Friend NotInheritable Class cCommonDialog

    Friend Shared Function ShowSave(ByVal owner As Form, ByVal filter As String, ByRef path As String) As DialogResult
        Using dlg As New SaveFileDialog
            If filter IsNot Nothing AndAlso filter.Contains("|") Then dlg.Filter = filter Else dlg.Title = filter
            dlg.FileName = path
            ShowSave = dlg.ShowDialog(owner)
            If ShowSave <> DialogResult.Cancel Then path = dlg.FileName
        End Using
    End Function

End Class
