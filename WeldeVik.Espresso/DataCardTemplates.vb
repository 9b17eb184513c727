Imports WeldeVik.Controls

''' <summary>Selects card templates (layout files of the export folder) into a card.</summary>
Friend Module DataCardTemplates

    ' Loads template "name" into the card; index gets its file size (0 when missing).
    Friend Sub LoadTemplate(ByVal card As CardCtl, ByVal folder As String, ByVal name As String, ByRef index As Integer)
        Esprit.FileIO.ReadInitializationFile(card, folder, name, index)
    End Sub

    ' Reads the card type and template of the card's loaded template.
    Friend Sub ReadTemplateInfo(ByVal card As CardCtl, ByVal folder As String, ByVal name As String, ByRef kind As CardType, ByRef template As CardTemplate, ByRef pageCount As Integer)
        If name <> card.TemplateName Then LoadTemplate(card, folder, name, pageCount)
        kind = card.CardType
        template = card.CardTemplate
    End Sub

End Module
