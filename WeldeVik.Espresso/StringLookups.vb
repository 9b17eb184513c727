''' <summary>
''' The program's string lookups by number. The strings stay hidden: each returns the placeholder
''' "[n]"; LoadString appends the values it is given.
''' </summary>
Friend Module StringLookups

    Public Function LoadString(ByVal id As Integer, ByVal ParamArray values As Object()) As String
        Dim text As String = "[" & id & "]"
        For Each value As Object In values
            text &= " " & Convert.ToString(value)
        Next
        Return text
    End Function

    Public Function dictStrings(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    Public Function GetResource(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    Public Function GetString(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

End Module

Friend NotInheritable Class Localization
    Public Shared Function GetString(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    Public Shared Function Message(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function
End Class

Friend NotInheritable Class ResourcesText
    Public Shared Function GetString(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function
End Class
