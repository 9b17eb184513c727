''' <summary>String lookups and progress history of the export job (EspressoForm.JpegPhotoExport).</summary>
Friend NotInheritable Class g

    Friend Shared Function GetString(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    ''' <summary>Notes a step on the open progress popup; False once the user cancels.</summary>
    Friend Shared Function AddHistory(ByVal message As String, ByVal detail As String) As Boolean
        Trace.WriteLine(message & " " & detail)
        Return PopupProgress.UpdateProgress(-1, message, detail)
    End Function

End Class
