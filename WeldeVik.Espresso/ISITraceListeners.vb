Imports System.IO

Namespace ISITraceListeners

    ''' <summary>Writes trace output, each line time-stamped, to a log file (or the debugger).</summary>
    Public Class ISITraceListener
        Inherits TextWriterTraceListener

        Public Enum TraceStyle
            LogFile
            Debugger
        End Enum

        Private ReadOnly _style As TraceStyle
        Private _atLineStart As Boolean = True

        Public ReadOnly Property FilePath As String

        Public Sub New(ByVal name As String, ByVal style As TraceStyle, ByVal filePath As String, ByVal header As String, ByVal footer As String)
            MyBase.New()
            Me.Name = name
            _style = style
            Dim mode As FileMode = FileMode.Append
            If Directory.Exists(filePath) OrElse (Path.GetExtension(filePath) = "" AndAlso Not File.Exists(filePath)) Then filePath = Path.Combine(Directory.CreateDirectory(filePath).FullName, Application.ProductName & ".log") : mode = FileMode.Create
            Me.FilePath = filePath
            If style = TraceStyle.LogFile Then
                Writer = New StreamWriter(New FileStream(filePath, mode, FileAccess.Write, FileShare.ReadWrite)) With {.AutoFlush = True}
            End If
            If Not String.IsNullOrEmpty(header) Then WriteLine(header)
            _footer = footer
        End Sub

        Private ReadOnly _footer As String

        Public Overrides Sub Write(ByVal message As String)
            If _atLineStart Then message = DateTime.Now.ToString("HH:mm:ss.fff ") & message
            _atLineStart = False
            If _style = TraceStyle.Debugger Then Debugger.Log(0, Name, message) Else MyBase.Write(message)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
            Write(message & Environment.NewLine)
            _atLineStart = True
        End Sub

        ''' <summary>The text written to the log file so far.</summary>
        Public Function ReadLog() As String
            If FilePath Is Nothing OrElse Not File.Exists(FilePath) Then Return String.Empty
            Flush()
            Using reader As New StreamReader(New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Return reader.ReadToEnd()
            End Using
        End Function

        Public Overrides Sub Close()
            If Not String.IsNullOrEmpty(_footer) AndAlso Writer IsNot Nothing Then WriteLine(_footer)
            MyBase.Close()
        End Sub
    End Class

End Namespace
