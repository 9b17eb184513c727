''' <summary>Steps and closes the progress popup of the export job (EspressoForm.JpegPhotoExport).</summary>
Friend NotInheritable Class m_History

    Friend Shared Function StepPopupProgress(ByVal value As Integer, ByVal message As String) As Boolean
        Return PopupProgress.UpdateProgress(value, message)
    End Function

    Friend Shared Sub ClosePopupProgress(ByVal message As String)
        PopupProgress.CloseProgress(message)
    End Sub

End Class
