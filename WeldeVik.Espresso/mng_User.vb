''' <summary>The signed-in user of the export job (EspressoForm.JpegPhotoExport): the Windows account, ID 0 when none.</summary>
Friend NotInheritable Class mng_User

    Friend Class User
        Public ID As Integer
        Public Name As String
    End Class

    Friend Shared ReadOnly Property m_User As User
        Get
            Dim u As New User
            u.Name = Environment.UserName
            u.ID = If(String.IsNullOrEmpty(u.Name), 0, Math.Abs(u.Name.GetHashCode()) Or 1)
            Return u
        End Get
    End Property

End Class
