''' <summary>Resource texts looked up by name (hidden strings: "[Name]").</summary>
Friend NotInheritable Class NamedResources

    Public Function GetString(ByVal name As String) As String
        Return "[" & name & "]"
    End Function

End Class
