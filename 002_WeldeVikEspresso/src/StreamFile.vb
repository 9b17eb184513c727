''' <summary>Another name for the data-file reading routines of DataSetStorage.</summary>
Module StreamFile

    Public Function FileOpen(ByVal fileName As String, ByVal password As String) As DataSet
        Return LoadEncryptedDataSet(fileName, password)
    End Function

    Public Function IsFileStreamV2(ByVal ds As DataSet) As TriState
        Return GetStorageMode(ds)
    End Function

End Module
