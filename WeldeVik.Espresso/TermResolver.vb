''' <summary>String lookup by id: the strings stay hidden, each gives its placeholder "[name]".</summary>
Friend NotInheritable Class TermResolver

    Public Shared Function GetResourceString(ByVal id As ResStrID) As String
        Return "[" & id.ToString() & "]"
    End Function

End Class
