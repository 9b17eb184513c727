''' <summary>The card files of the open data folder (CurrentDocument): their names, and the cards by name.</summary>
Friend NotInheritable Class CardFileListing

    Public ReadOnly CardFiles As New List(Of String)
    Public ReadOnly Cards As New Dictionary(Of String, String)

    Public Sub New(ByVal files As IEnumerable)
        For Each name As String In files
            CardFiles.Add(name)
            Cards(name) = name
        Next
    End Sub

End Class
