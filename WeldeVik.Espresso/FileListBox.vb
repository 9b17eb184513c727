Imports System.IO

''' <summary>A list of the file names in a folder (Path), as the data and card file lists use it.</summary>
Public Class FileListBox
    Inherits ListBox

    Private _path As String = ""
    Public Property Pattern As String = "*.*"

    Public Property Path As String
        Get
            Return _path
        End Get
        Set(ByVal value As String)
            _path = value
            Refresh()
        End Set
    End Property

    Public Overrides Sub Refresh()
        Items.Clear()
        If Directory.Exists(_path) Then
            For Each f As String In Directory.GetFiles(_path, Pattern)
                Items.Add(IO.Path.GetFileName(f))
            Next
        End If
        MyBase.Refresh()
    End Sub

End Class
