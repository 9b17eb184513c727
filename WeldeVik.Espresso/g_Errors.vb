''' <summary>The debug log of the print run.</summary>
Friend Module g_Errors

    Friend Sub WriteDebug(ByVal format As String, ByVal ParamArray args() As Object)
        Trace.WriteLine(If(args.Length = 0, format, String.Format(format, args)))
    End Sub

End Module
