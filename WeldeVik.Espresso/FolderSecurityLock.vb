''' <summary>Serialises the folder-security walks (EspressoForm.FolderSecurity): Acquire before, Release after.</summary>
Friend NotInheritable Class FolderSecurityLock

    Private Shared ReadOnly _lock As New Object

    Friend Shared Sub Acquire()
        Threading.Monitor.Enter(_lock)
    End Sub

    Friend Shared Sub Release()
        If Threading.Monitor.IsEntered(_lock) Then Threading.Monitor.Exit(_lock)
    End Sub

End Class
