Imports System.IO

''' <summary>The default card formats kept in the export folder's settings file.</summary>
Friend Module AppSettings

    Friend Const SettingsFile As String = "settings.ini"

    Friend Function DefaultCardFormat(ByVal folder As String, ByVal key As String) As String
        Return ReadSetting(folder, key)
    End Function

    Friend Function DefaultFoldedCardFormat(ByVal folder As String, ByVal key As String) As String
        Return ReadSetting(folder, key)
    End Function

    ' The value of a "key=value" line, or "".
    Friend Function ReadSetting(ByVal folder As String, ByVal key As String) As String
        Dim file As String = Path.Combine(folder, SettingsFile)
        If Not IO.File.Exists(file) Then Return ""
        For Each line As String In IO.File.ReadAllLines(file)
            Dim i As Integer = line.IndexOf("="c)
            If i > 0 AndAlso String.Equals(line.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(i + 1).Trim()
        Next
        Return ""
    End Function

End Module
