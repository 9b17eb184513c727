''' <summary>Writes caught exceptions to the trace log.</summary>
Friend Module Errors

    Friend Sub LogException(ByVal ex As Exception)
        Trace.WriteLine(ex.ToString())
    End Sub

End Module
