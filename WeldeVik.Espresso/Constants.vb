Namespace Constants

    ''' <summary>Field names shown in lists: "Name (caption)" gives back "Name".</summary>
    Friend NotInheritable Class Fields

        Public Shared Function GetFieldNameFromDisplayString(ByVal display As Object) As String
            Dim text As String = Convert.ToString(display)
            Dim open As Integer = text.IndexOf(" (")
            Return If(open > 0, text.Substring(0, open), text).Trim()
        End Function

    End Class

End Namespace
