Imports WeldeVik.Controls

''' <summary>Prepares the n-up print wizard and fresh cards for it.</summary>
Friend Module WizardFactory

    Friend Sub SetWizardFields(ByVal wizard As NUpWizard, ByVal fields As SortedList)
        wizard.Fields = fields
    End Sub

    Friend Sub BuildNewCard(ByVal card As CardCtl, ByVal kind As CardType)
        card.Clear()
        card.CardType = kind
        card.InitCardTemplates()
    End Sub

End Module
