Imports WeldeVik.Controls

''' <summary>The registration check and the saving of card layouts for printing.</summary>
Friend Module Config

    Friend Function CheckRegistration() As Boolean
        Return GateKeeper.DoFeatureFunctionality(FeatureGroups.eDocumentProduction)
    End Function

    ' Saves the card's layout as "name" in the folder.
    Friend Sub SaveCardLayout(ByVal card As CardCtl, ByVal folder As String, ByVal name As String, ByVal index As Integer)
        If String.IsNullOrEmpty(name) Then Return
        card.SerializeCards(IO.Path.Combine(folder, name))
        card.Modified = False
    End Sub

End Module
