Imports Crownwood.Magic.Menus

''' <summary>The menu builders' helpers (EspressoForm.BuildMenus): commands are registered and found again by their text.</summary>
Friend Module Menus

    Friend Const txtSeparator As String = "-"
    Private ReadOnly _byText As New Dictionary(Of String, MenuCommand)

    Friend Sub SetMenuMain(ByVal form As EspressoForm, ByVal cmd As MenuCommand)
        If cmd Is Nothing Then Return
        _byText(cmd.Text) = cmd
        If form IsNot Nothing Then form.SetMenuField(cmd)
    End Sub

    Friend Function Find(ByVal text As String) As MenuCommand
        Dim cmd As MenuCommand = Nothing
        _byText.TryGetValue(text, cmd)
        Return cmd
    End Function

    ''' <summary>A command seen as a path: node(text) is the command registered under that text, else its child of that text.</summary>
    Friend Class MenuNode
        Friend ReadOnly Command As MenuCommand
        Friend Sub New(ByVal cmd As MenuCommand)
            Command = cmd
        End Sub
        Default Friend ReadOnly Property Item(ByVal text As String) As MenuNode
            Get
                Dim cmd As MenuCommand = Find(text)
                If cmd Is Nothing AndAlso Command IsNot Nothing Then cmd = Command(text)
                Return New MenuNode(cmd)
            End Get
        End Property
    End Class

    Friend Function mnuGet(ByVal cmd As MenuCommand) As MenuNode
        Return New MenuNode(cmd)
    End Function

    Friend Function mnuGet(ByVal node As MenuNode) As MenuCommand
        Return node.Command
    End Function

    Friend Sub mnuAddRange(ByVal parent As MenuNode, ByVal cmds As MenuCommand())
        mnuAddRange(parent.Command, cmds)
    End Sub

    Friend Sub mnuAddRange(ByVal parent As MenuCommand, ByVal cmds As MenuCommand())
        For Each cmd As MenuCommand In cmds
            If cmd IsNot Nothing AndAlso Not parent.MenuCommands.Contains(cmd) Then parent.MenuCommands.Add(cmd)
        Next
    End Sub

    Friend Sub SetImage(ByVal cmd As MenuCommand, ByVal img As Image)
        If cmd IsNot Nothing Then cmd.Image = img
    End Sub

End Module
