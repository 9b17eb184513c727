''' <summary>The progress popup under the names the folder-security walk uses (EspressoForm.FolderSecurity).</summary>
Friend NotInheritable Class mdlThreading

    Friend Shared Function PopupProgress(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As Global.WeldeVik.Espresso.PopupProgress.ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return Global.WeldeVik.Espresso.PopupProgress.ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function

    Friend Shared Function PopupProgress(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return Global.WeldeVik.Espresso.PopupProgress.UpdateProgress(value, message, detail)
    End Function

    Friend Shared Sub PopupProgress(ByVal message As String)
        Global.WeldeVik.Espresso.PopupProgress.CloseProgress(message)
    End Sub

End Class
