''' <summary>String lookup by number: the placeholder "[n]" (the strings stay hidden).</summary>
Friend NotInheritable Class Register
    Public Shared Function GetString(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function
End Class
