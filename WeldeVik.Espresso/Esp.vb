Imports System.IO
Imports System.Text

''' <summary>Small helpers of the data-file, state and archive routines of Routines.</summary>
Friend NotInheritable Class Esp

    ''' <summary>String lookup by number: the placeholder "[n]" (the strings stay hidden).</summary>
    Public Shared Function GetMessage(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    Public Shared Function UserName() As String
        Return Environment.UserName
    End Function

    Public Shared Function LoginName() As String
        Return Environment.UserDomainName & "\" & Environment.UserName
    End Function

    Public Shared ReadOnly Property Datafile As String
        Get
            Return Routines.DefaultFilePath & GetMessage(1783)
        End Get
    End Property

    ''' <summary>True when the file is missing or no other process holds it open.</summary>
    Public Shared Function IsUnusedFile(ByVal path As String) As Boolean
        If Not File.Exists(path) Then Return True
        Try
            File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>Rewinds the serialized stream so the encryption reads it from its start.</summary>
    Public Shared Sub RewindStream(ByVal stream As Stream)
        stream.Flush()
        stream.Position = 0
    End Sub

    ''' <summary>The user IDs of the data file's logins table.</summary>
    Public Shared Function FindUser(ByVal data As DataSet) As List(Of String)
        Dim users As New List(Of String)
        If data IsNot Nothing AndAlso data.Tables.Contains(Routines.LoginsTableName) Then
            For Each row As DataRow In data.Tables(Routines.LoginsTableName).Rows
                users.Add(CStr(row(Routines.UserIdColumnName)))
            Next
        End If
        Return users
    End Function

    Public Shared Function ObscureString(ByVal text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(text, "")))
    End Function

    ''' <summary>"name=value" pairs, one a line, of a licence values collection or any dictionary.</summary>
    Public Shared Function ValuesToString(ByVal values As Object) As String
        Dim result As New StringBuilder
        For Each key As Object In values.Keys
            result.Append(key).Append("="c).Append(values(key)).AppendLine()
        Next
        Return result.ToString()
    End Function

    Public Shared Sub UpdateStatus(ByVal message As String, ByVal detail As String)
        PopupProgress.Update(message, detail)
    End Sub

    Public Shared Sub NotifyUser(ByVal message As String)
        PopupProgress.CloseProgress(message)
    End Sub

End Class
