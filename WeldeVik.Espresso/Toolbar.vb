''' <summary>The tool tip of a menu command, shown as its description (EspressoForm.BuildMenus).</summary>
Friend Module Toolbar

    Friend Sub SetToolTip(ByVal cmd As Crownwood.Magic.Menus.MenuCommand, ByVal text As String)
        If cmd IsNot Nothing Then cmd.Description = text
    End Sub

End Module
