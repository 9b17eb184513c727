''' <summary>Prepares the data set for saving.</summary>
Friend NotInheritable Class Generate
    ''' <summary>Commits the pending row changes, so the saved file holds the current values.</summary>
    Public Shared Sub LoadGenerateRegistry(ByVal ds As DataSet)
        If ds IsNot Nothing Then ds.AcceptChanges()
    End Sub
End Class
