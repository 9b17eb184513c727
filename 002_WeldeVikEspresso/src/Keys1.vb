''' <summary>Serialises the folder-security walks (EspressoForm.FolderSecurity): Claim before, Protect after.</summary>
Friend NotInheritable Class Keys1

    Private Shared ReadOnly _lock As New Object

    Friend Shared Sub Claim()
        Threading.Monitor.Enter(_lock)
    End Sub

    Friend Shared Sub Protect()
        If Threading.Monitor.IsEntered(_lock) Then Threading.Monitor.Exit(_lock)
    End Sub

End Class
