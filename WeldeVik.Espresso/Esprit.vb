Imports WeldeVik.Controls

Namespace Esprit

    ''' <summary>Reads card layouts from the export folder.</summary>
    Friend Module FileIO

        ' Loads layout "name" into the card; size gets the file's length (0 when it is missing).
        Friend Function ReadInitializationFile(ByVal card As CardCtl, ByVal folder As String, ByVal name As String, ByRef size As Integer) As Boolean
            size = 0
            If Not IO.File.Exists(IO.Path.Combine(folder, name)) Then Return False
            Return card.LoadCard(folder, name, size)
        End Function

    End Module

    ''' <summary>Resets the card cache and the data of a print run.</summary>
    Friend Module Utilities

        Friend Sub ResetCardCollection()
            If Routines.MainForm IsNot Nothing AndAlso Routines.MainForm.CardCache IsNot Nothing Then Routines.MainForm.CardCache.Clear()
        End Sub

        Friend Sub AppReset(ByVal data As DataSet)
            data.RejectChanges()
            ResetCardCollection()
        End Sub

    End Module

End Namespace
