''' <summary>User notices of the update and licence jobs (EspressoForm.FolderSecurity).</summary>
Friend Module mdlUtils

    Friend Sub NotifyUser(ByVal message As String)
        MsgBox(message, MsgBoxStyle.Information, Application.ProductName)
    End Sub

    Friend Sub NotifyUserOfFailure(ByVal message As String)
        MsgBox(message, MsgBoxStyle.Exclamation, Application.ProductName)
    End Sub

End Module
