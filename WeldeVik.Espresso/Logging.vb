''' <summary>The program's log: entries go to the trace listeners (the log file).</summary>
Friend Module Logging

    Friend Sub Log(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

End Module
