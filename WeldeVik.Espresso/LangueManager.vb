''' <summary>The message lookup under its other name (hidden strings: "[n]").</summary>
Friend NotInheritable Class LangueManager

    Public Shared Function Message(ByVal id As Integer) As String
        Return Localization.Message(id)
    End Function

End Class
