Imports System.Drawing.Printing
Imports WeldeVik.Controls

''' <summary>Writes record values into the fields of a card (called as Espresso.X).</summary>
Friend Module CardUpdates

    Friend Sub UpdateControl(ByVal card As CardCtl, ByVal fieldName As String, ByVal text As String)
        If card.HasField(fieldName) Then card.SetFieldText(fieldName, text)
    End Sub

    Friend Sub UpdateBarcodeControl(ByVal card As CardCtl, ByVal fieldName As String, ByVal text As String)
        UpdateControl(card, fieldName, text)
    End Sub

    Friend Sub UpdateImageControl(ByVal card As CardCtl, ByVal fieldName As String, ByVal imageFile As String, Optional ByVal bounds As RectangleF = Nothing)
        If card.HasField(fieldName) Then card.SetFieldImage(fieldName, imageFile)
    End Sub

    Friend Function PrinterExists() As Boolean
        Return PrinterSettings.InstalledPrinters.Count > 0
    End Function

End Module
