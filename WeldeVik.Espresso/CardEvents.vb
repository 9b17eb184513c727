Imports System.IO
Imports WeldeVik.Controls

''' <summary>Loads a card file and its record data (XML) from the export folder.</summary>
Friend Module CardEvents

    ' count gets the number of records loaded.
    Friend Sub LoadXMLDataFromFiles(ByVal card As CardCtl, ByVal folder As String, ByVal fileName As String, ByRef count As Integer)
        Dim size As Integer
        If File.Exists(Path.Combine(folder, fileName)) Then card.LoadCard(folder, fileName, size)
        Dim xml As String = Path.Combine(folder, fileName & ".xml")
        If Not File.Exists(xml) Then Return
        Dim data As New DataSet
        data.ReadXml(xml, XmlReadMode.ReadSchema)
        If data.Tables.Count = 0 Then Return
        card.DataSource = data.Tables(0)
        count = data.Tables(0).Rows.Count
        If count > 0 Then card.DataRow = data.Tables(0).Rows(0)
    End Sub

End Module
