Imports WeldeVik.Controls

''' <summary>Loads base templates and page sizes for cards the print wizard builds.</summary>
Friend Module SmartUtils

    ' Loads the stored layout "name" from the export folder when the card has none yet.
    Friend Sub LoadBaseTemplate(ByVal card As CardCtl, ByVal name As String)
        Dim size As Integer
        If card.Fields.Count = 0 Then Esprit.FileIO.ReadInitializationFile(card, Routines.TemplateFolder, name, size)
        card.TemplateName = name
    End Sub

    ' Takes the page settings of the default printer when the card has none.
    Friend Sub SetPageSizeFromProperty(ByVal card As CardCtl, ByVal folder As String)
        If card.PageSettings Is Nothing Then card.PageSettings = New System.Drawing.Printing.PageSettings()
        card.FilePath = folder
    End Sub

    ' The card takes the look (font, colours, grid) of the source card.
    Friend Sub InheritPropertiesForAllObjects(ByVal card As CardCtl, ByVal source As CardCtl)
        If source Is Nothing OrElse source Is card Then Return
        card.Font = source.Font
        card.BackGroundColor = source.BackGroundColor
        card.Grid = source.Grid
        card.Invalidate()
    End Sub

End Module
