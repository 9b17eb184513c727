Imports Crownwood.Magic.Menus

''' <summary>Registers the main menu's top commands once they are on the menu bar (forms.espresso).</summary>
Friend NotInheritable Class Settings

    Friend Shared Sub SetFile(ByVal form As EspressoForm, ByVal cmd As MenuCommand)
        Menus.SetMenuMain(form, cmd)
    End Sub

    Friend Shared Sub SetTemplateSetup(ByVal form As EspressoForm, ByVal cmd As MenuCommand)
        Menus.SetMenuMain(form, cmd)
    End Sub

    Friend Shared Sub SetCheckUpdate(ByVal form As EspressoForm, ByVal cmd As MenuCommand)
        Menus.SetMenuMain(form, cmd)
    End Sub

End Class
