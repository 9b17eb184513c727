Imports WeldeVik.Controls

''' <summary>Prepares the hidden cards the export job fills (EspressoForm.JpegPhotoExport).</summary>
Friend NotInheritable Class setup

    Friend Shared Sub PrepareHiddenCard(ByVal card As CardCtl, ByVal workSession As String)
        card.Visible = False
        card.WorkSession = workSession
    End Sub

    Friend Shared Sub FillCardFromRow(ByVal form As EspressoForm, ByVal card As CardCtl, ByVal row As DataRow)
        form.ApplyRow(card, row)
    End Sub

End Class
