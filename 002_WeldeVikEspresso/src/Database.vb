''' <summary>Checks on values read from settings.</summary>
Friend Module Database

    ' True when the value holds text other than blanks.
    Friend Function CleanString(ByVal value As String) As Boolean
        Return value IsNot Nothing AndAlso value.Trim().Length > 0
    End Function

End Module
