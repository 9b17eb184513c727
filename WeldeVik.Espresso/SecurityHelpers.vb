Imports System.IO

''' <summary>Folder and error helpers of the file security and print jobs (EspressoForm.FolderSecurity).</summary>
Friend Module SecurityHelpers

    Friend Function GetCommonAppDataFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    End Function

    Friend Function ItemPath(ByVal item As FileSystemInfo) As String
        Return item.FullName
    End Function

    ''' <summary>Logs a failed file operation; shows it when detailed errors are on.</summary>
    Friend Sub ReportFileError(ByVal message As String, ByVal fileName As String, ByVal detail As String)
        Trace.TraceError(message & " " & fileName & " " & detail)
        If Routines.DetailedErrors Then mdlUtils.NotifyUserOfFailure(message & " " & fileName & Environment.NewLine & detail)
    End Sub

    Friend Sub LogFileError(ByVal message As String)
        Trace.TraceError(message)
    End Sub

End Module
