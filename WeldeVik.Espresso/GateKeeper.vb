''' <summary>Feature groups the licence grants.</summary>
Friend Enum FeatureGroups
    eDocumentProduction
End Enum

''' <summary>Lets a feature run only behind a valid licence of the main window.</summary>
Friend Module GateKeeper

    Friend Function DoFeatureFunctionality(ByVal feature As FeatureGroups) As Boolean
        Return Routines.MainForm IsNot Nothing AndAlso Routines.MainForm.License IsNot Nothing
    End Function

End Module
