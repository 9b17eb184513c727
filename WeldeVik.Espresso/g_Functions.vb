Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports WeldeVik.Controls

''' <summary>Card printing helpers of the main window's print run.</summary>
Friend Module g_Functions

    <DllImport("gdi32.dll")> _
    Friend Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal index As Integer) As Integer
    End Function

    ' Printing needs a licensed main window.
    Friend Function Permission_CardPrinting() As Boolean
        Return Routines.MainForm IsNot Nothing AndAlso Routines.MainForm.License IsNot Nothing
    End Function

    ' Loads the card file "name" of the folder into the card; selpos gets its size.
    Friend Sub InitInputCard(ByVal card As CardCtl, ByVal folder As String, ByVal name As String, ByRef selpos As Integer)
        card.LoadCard(folder, name, selpos)
    End Sub

    ' A print document on the card's page settings and printer (Nothing without a printer).
    Friend Function InitPrintDoc(ByVal card As CardCtl, ByVal useCardPrinter As Boolean, ByVal usePageSettings As Boolean) As PrintDocument
        If PrinterSettings.InstalledPrinters.Count = 0 Then Return Nothing
        Dim doc As New PrintDocument
        If useCardPrinter AndAlso Not card.UseDefaultPrinter AndAlso Not String.IsNullOrEmpty(card.PrinterName) Then doc.PrinterSettings.PrinterName = card.PrinterName
        If usePageSettings AndAlso card.PageSettings IsNot Nothing Then doc.DefaultPageSettings = CType(card.PageSettings.Clone(), PageSettings)
        Return doc
    End Function

    Friend Sub UpdateDataSet(ByVal data As DataSet)
        Routines.SaveDataSet(data, "")
    End Sub

    Friend Function ShowProgress(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As PopupProgress.ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return PopupProgress.ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function

    Friend Function UpdateProgress(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return PopupProgress.UpdateProgress(value, message, detail)
    End Function

    Friend Sub DrawCard(ByVal card As CardCtl, ByVal g As Graphics, ByVal preview As Boolean, ByVal roundedCorners As Boolean)
        If roundedCorners Then card.PrintCardMulti(g, preview, True) Else card.PrintCard(g, preview)
    End Sub

End Module
