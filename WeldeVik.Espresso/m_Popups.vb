''' <summary>Asks for the key and photo columns of the export job (EspressoForm.JpegPhotoExport).</summary>
Friend NotInheritable Class m_Popups

    Friend Shared Function AskKeyColumn(ByVal owner As Form, ByRef key As String) As Boolean
        key = InputBox("", owner.Text, key)
        Return Not String.IsNullOrEmpty(key)
    End Function

    Friend Shared Function AskPhotoColumn(ByVal owner As Form, ByRef field As String) As Boolean
        field = InputBox("", owner.Text, field)
        Return Not String.IsNullOrEmpty(field)
    End Function

End Class
