Imports Xceed.FileSystem

''' <summary>The file-system events the archive routines report progress and errors through.</summary>
Friend NotInheritable Class ZipCtl
    Public Shared ReadOnly Property FsEvents As FileSystemEvents
        Get
            Return Routines.FileEvents
        End Get
    End Property
End Class
