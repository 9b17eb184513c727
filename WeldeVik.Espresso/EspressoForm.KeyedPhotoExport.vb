' Exports the selected card holders as text lines, one per matching data row, and saves an image
' for each of those rows into the folder of the chosen output file. The single method prompts in a
' fixed order for the holders, the key field, the image field and the save path, then walks each
' selected list item's data rows. A row's image is rendered from its card template's image shape
' when the template has that field, and otherwise copied from the image folder. Templates are
' loaded once into a hashtable keyed by card file name, then disposed in the outermost Finally
' along with the progress popup and cursor.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Management
Imports System.Web.Mail
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports WeldeVik.Controls
Imports WeldeVik.Drawing
Imports WeldeVik.Drawing.IsiDraw
Imports WeldeVik.Drawing.IsiDraw.IsiDrawUtils
Imports WeldeVik.Drawing.IsiDraw.IsiDrawPrinting
Imports WeldeVik.Drawing.IsiDraw.IsiShapes
Imports WeldeVik.Drawing.GeometryUtils
Imports WeldeVik.IDCard.IDCardGlobals
Imports WeldeVik.Printers.PrinterRoutines

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' With useKeyNames True each image is named from the row's key field value; with False it is
    ''' named from the list item's position through Format(index, ...).
    ''' </summary>
    Private Sub ExportCardsToFile2(ByVal useKeyNames As Boolean)
        ' Tracks whether the progress popup is open; both places that close it reset this to False
        ' so CloseProgress is not called a second time by the outer Finally.
        Dim showProgress As Boolean
        Dim items() As ListViewItem = Nothing
        Dim writer As StreamWriter = Nothing
        Dim card As CardCtl = Nothing
        Dim fieldIndex As Integer
        Dim index As Integer
        Dim keyField, imageField, fileName As String
        Dim columnIndexes() As Integer
        Dim line As String
        Dim table As DataTable
        Dim exportFolder As String
        Dim values() As String
        Dim imageColumns As Hashtable
        Dim cards As Hashtable
        Dim stepSize As Integer
        Dim skipped As Integer
        Dim exported As Integer
        Dim imageFile As String
        Dim cardFile As String
        Dim loadResult As Integer
        Dim found As Boolean
        ' Each nested Try reports its failure through Routines.ShowError and leaves, while the
        ' outer Finally always releases the popup, cached cards and cursor.
        Try
            Try
                If Me.lvwCardHolders.SelectedItems.Count = 0 Then
                    MsgBox("", MsgBoxStyle.Information, "")
                    Exit Sub
                End If
                ' ExportCardHolders fills items with the list view items to export; a False result
                ' ends the export before any further prompt.
                If Not ExportCardHolders(items, "", "", "", "") Then
                    Exit Sub
                End If
                keyField = ""
                ' TryImportFile sets keyField by reference; the key value later feeds the image
                ' name and the row filter test.
                If Not TryImportFile(keyField) Then
                    Exit Sub
                End If
                imageField = ""
                If Not ChooseImageFieldWithConditionals(imageField) Then
                    Exit Sub
                End If
                Try
                    With Me.dlgSave
                        .Title = ""
                        .InitialDirectory = LastSaveFolder
                        .Filter = ""
                        .DefaultExt = ""
                        .FileName = ""
                        .FilterIndex = 1
                        .AddExtension = True
                        .CheckPathExists = True
                        .OverwritePrompt = True
                        .RestoreDirectory = True
                        .ValidateNames = True
                        If .ShowDialog(Me) = DialogResult.Cancel Then
                            Exit Sub
                        End If
                        ' LastSaveFolder keeps the chosen folder so the next save dialog opens there.
                        LastSaveFolder = New FileInfo(.FileName).DirectoryName
                    End With
                    ' The lock is checked only after the path is chosen, so a locked state stops
                    ' the export before any folder is created or file is deleted.
                    If IsLocked Then
                        MsgBox("", MsgBoxStyle.Exclamation, "")
                        Exit Sub
                    End If
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    ' The popup's range is items.Length, so SetProgress(index) below counts list
                    ' items, not data rows.
                    showProgress = PopupProgress.ShowProgress("", "", items.Length, PopupProgress.ProgressMode.Normal, True, Me)
                    fileName = Me.dlgSave.FileName
                    If fileName Is Nothing OrElse Len(fileName) = 0 Then
                        Exit Sub
                    End If
                    ' Every image is saved or copied to exportFolder concatenated with its image
                    ' name, so this value must be the directory part of the chosen file.
                    exportFolder = New FileInfo(fileName).DirectoryName & ""
                    If Not Directory.Exists(exportFolder) Then
                        ' A newly created export folder has its security updated before anything
                        ' is written into it.
                        Directory.CreateDirectory(exportFolder)
                        FileAndFolderSecurity.UpdateFileFolderSecurity(exportFolder, False, False)
                    End If
                    ' The old file is removed up front, clearing read-only first so Delete does
                    ' not fail; if that fails the export stops before anything is written.
                    If File.Exists(fileName) Then
                        Try
                            If (File.GetAttributes(fileName) And FileAttributes.ReadOnly) <> 0 Then
                                File.SetAttributes(fileName, FileAttributes.Normal)
                            End If
                            File.Delete(fileName)
                        Catch ex As Exception
                            MsgBox(String.Format("", Environment.NewLine, Environment.NewLine, ex.Message), MsgBoxStyle.Critical, "")
                            Exit Sub
                        End Try
                    End If
                    If showProgress Then
                        PopupProgress.SetStatus("", "")
                    End If
                    table = _dataSet.Tables("")
                    ' Holds up to two column positions, the key column first and then the image
                    ' column, and that order fixes the field order of every written line.
                    columnIndexes = New Integer(1) {}
                    index = 0
                    If table.Columns.Contains(keyField) Then
                        columnIndexes(index) = table.Columns.IndexOf(keyField)
                        index += 1
                    End If
                    If table.Columns.Contains(imageField) Then
                        columnIndexes(index) = table.Columns.IndexOf(imageField)
                        index += 1
                    End If
                    Try
                        ' A False return from SetStatus ends the export before the output file is
                        ' created.
                        If showProgress AndAlso Not PopupProgress.SetStatus("", "") Then
                            Exit Sub
                        End If
                        writer = New StreamWriter(fileName)
                        ' Maps each exported column name to whether its field descriptor marks it
                        ' as an image field; the data loop uses this to put the exported image
                        ' name in place of the stored value.
                        imageColumns = New Hashtable(table.Columns.Count)
                        values = New String(table.Columns.Count - 1) {}
                        fieldIndex = 0
                        For Each columnIndex As Integer In columnIndexes
                            Dim column As DataColumn = table.Columns(columnIndex)
                            If column.ColumnName <> "" AndAlso Not column.ColumnName.Contains("") Then
                                values(fieldIndex) = column.ColumnName
                                fieldIndex += 1
                                ' Reads the column's descriptor row from the descriptor table and
                                ' compares its data type text with the Image member name of
                                ' FieldDataTypes.
                                Dim dataType As String = CStr(_dataSet.Tables("").Select("" & column.ColumnName & "")(0)(""))
                                If dataType = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                                    imageColumns.Add(column.ColumnName, True)
                                Else
                                    imageColumns.Add(column.ColumnName, False)
                                End If
                            End If
                        Next
                        ' Trims values to the number of accepted columns so every data line later
                        ' has the same field count.
                        ReDim Preserve values(fieldIndex - 1)
                        line = String.Join("", values)
                        ' Sets how often progress is redrawn: 30 or fewer items step by 2, up to
                        ' 75 by 5, more by 10. For 50 items the bar updates at indexes 0, 5, ...,
                        ' 45 and at the last index 49.
                        stepSize = 1
                        Select Case items.Length
                            Case Is <= 30
                                stepSize = 2
                            Case Is <= 75
                                stepSize = 5
                            Case Else
                                stepSize = 10
                        End Select
                        ' Cache of loaded card templates keyed by card file name, so each template
                        ' is loaded once per export.
                        cards = New Hashtable
                        skipped = 0
                        exported = 0
                        index = 0
                        ' index counts list items, not data rows; every row selected for one item
                        ' sees the same index.
                        For Each item As ListViewItem In items
                            ' An error on one item is reported and the loop carries on with the
                            ' next item.
                            Try
                                If showProgress Then
                                    If index Mod stepSize = 0 OrElse index >= items.Length - 1 Then
                                        ' A False return from SetProgress stops the loop; lines
                                        ' already written stay in the file and the summary is
                                        ' still shown.
                                        If Not PopupProgress.SetProgress(index, "") Then
                                            Exit For
                                        End If
                                    End If
                                End If
                                ' Rows belonging to this card holder are selected by a filter
                                ' built from the item's Tag.
                                For Each row As DataRow In table.Select("" & CStr(item.Tag))
                                    ' A row is exported only when both key and image values are
                                    ' present and non-empty and the image file, taken by its file
                                    ' name alone, exists in Routines.ImageFolder; any other row
                                    ' only raises the skipped count.
                                    If Not IsDBNull(row(keyField)) AndAlso Len(CStr(row(keyField))) > 0 AndAlso Not IsDBNull(row(imageField)) AndAlso Len(CStr(row(imageField))) > 0 AndAlso File.Exists(Routines.ImageFolder & Path.GetFileName(CStr(row(imageField)))) Then
                                        If useKeyNames Then
                                            imageFile = CStr(row(keyField)) & ""
                                        Else
                                            imageFile = "" & Format(index, "") & ""
                                        End If
                                        ' The row names its card template here; with an empty name
                                        ' no image is saved, yet the row's text line is still
                                        ' written below.
                                        cardFile = CStr(row(""))
                                        If Len(cardFile) > 0 Then
                                            If cards.Contains(cardFile) Then
                                                ' The current card is swapped only when it is not
                                                ' already the cached template for this card file.
                                                If card Is Nothing OrElse card.Name <> cardFile Then
                                                    card = CType(cards(cardFile), CardCtl)
                                                End If
                                            Else
                                                ' A new template is loaded from
                                                ' Routines.TemplateFolder, given the main card
                                                ' control's Fields, filled through LoadCardValues
                                                ' and then cached.
                                                card = New CardCtl
                                                card.Name = cardFile
                                                loadResult = 0
                                                card.LoadCard(Routines.TemplateFolder, cardFile, loadResult)
                                                card.Fields = Me.ctlCard.Fields
                                                LoadCardValues(card)
                                                cards.Add(cardFile, card)
                                            End If
                                            ' When the template holds the image field, the row's
                                            ' values are applied so its image shape shows this
                                            ' holder's picture; the front side is searched first,
                                            ' then the back, and the first shape with that name is
                                            ' saved as JPEG.
                                            If card.Contains(imageField) Then
                                                ApplyRowToCard(card, row)
                                                found = False
                                                For Each obj As IsiObject In card.FrontSide.Objects
                                                    If obj.Name = imageField Then
                                                        Dim imageShape As ImageRect = CType(obj, ImageRect)
                                                        imageShape.SaveImage(exportFolder & imageFile, System.Drawing.Imaging.ImageFormat.Jpeg, 0.0F)
                                                        found = True
                                                        Exit For
                                                    End If
                                                Next
                                                If Not found Then
                                                    For Each obj As IsiObject In card.BackSide.Objects
                                                        If obj.Name = imageField Then
                                                            Dim imageShape As ImageRect = CType(obj, ImageRect)
                                                            imageShape.SaveImage(exportFolder & imageFile, System.Drawing.Imaging.ImageFormat.Jpeg, 0.0F)
                                                            found = True
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                ' When neither side has a shape of that name, the
                                                ' stored image file is copied instead, overwriting
                                                ' any file of the same name.
                                                If Not found Then
                                                    File.Copy(Routines.ImageFolder & Path.GetFileName(CStr(row(imageField))), exportFolder & imageFile, True)
                                                End If
                                            Else
                                                File.Copy(Routines.ImageFolder & Path.GetFileName(CStr(row(imageField))), exportFolder & imageFile, True)
                                            End If
                                        End If
                                        ' Builds the data line in the same column order as the
                                        ' header; string columns flagged as image fields carry the
                                        ' exported image name rather than the stored path.
                                        fieldIndex = 0
                                        For Each columnIndex As Integer In columnIndexes
                                            Dim valueColumn As DataColumn = table.Columns(columnIndex)
                                            If valueColumn.ColumnName <> "" AndAlso Not valueColumn.ColumnName.Contains("") Then
                                                If row(valueColumn) IsNot Nothing Then
                                                    If valueColumn.DataType Is GetType(String) Then
                                                        If imageColumns.Contains(valueColumn.ColumnName) AndAlso CBool(imageColumns(valueColumn.ColumnName)) Then
                                                            values(fieldIndex) = imageFile
                                                        Else
                                                            values(fieldIndex) = CStr(row(valueColumn))
                                                        End If
                                                    Else
                                                        values(fieldIndex) = CStr(row(valueColumn))
                                                    End If
                                                End If
                                                fieldIndex += 1
                                            End If
                                        Next
                                        line = String.Join("", values)
                                        writer.WriteLine(line)
                                        ' exported counts written rows, so one list item can add
                                        ' several.
                                        exported += 1
                                    Else
                                        skipped += 1
                                    End If
                                Next
                            Catch ex As Exception
                                Routines.ShowError(ex, True, False, True)
                            End Try
                            index += 1
                        Next
                        ' The popup is closed before the summary box and the flag reset so the
                        ' outer Finally does not close it again.
                        If showProgress Then
                            PopupProgress.CloseProgress("")
                            showProgress = False
                        End If
                        ' The summary shows the exported count, and adds the skipped count only
                        ' when at least one row was skipped.
                        MsgBox(String.Format("", CStr(exported), "", CStr(IIf(skipped > 0, "" & CStr(skipped) & "", ""))), MsgBoxStyle.OkOnly)
                        Exit Sub
                    Catch ex As Exception
                        ' After a failure the partial output file is removed; the writer is
                        ' flushed and closed first because an open StreamWriter keeps the file in
                        ' use and would block the delete.
                        Routines.ShowError(ex, True, False, True)
                        If File.Exists(fileName) Then
                            Try
                                If writer IsNot Nothing Then
                                    writer.Flush()
                                    writer.Close()
                                    writer = Nothing
                                End If
                                File.Delete(fileName)
                            Catch ex2 As Exception
                                MsgBox(String.Format("", Environment.NewLine, Environment.NewLine, ex2.Message), MsgBoxStyle.Critical, "")
                                Exit Sub
                            End Try
                        End If
                        Exit Sub
                    Finally
                        ' Closes the writer on every path out of the export block, including the
                        ' normal exit after the summary.
                        If writer IsNot Nothing Then
                            writer.Flush()
                            writer.Close()
                            writer = Nothing
                        End If
                    End Try
                Catch ex As Exception
                    Routines.ShowError(ex, True, False, True)
                    Exit Sub
                End Try
            Catch ex As Exception
                Routines.ShowError(ex, True, False, True)
                Exit Sub
            End Try
        Finally
            ' Runs on every exit, including the early ones, so the popup never stays open.
            If showProgress Then
                PopupProgress.CloseProgress("")
                showProgress = False
            End If
            If cards IsNot Nothing Then
                ' Cached templates are disposed here, so a CardCtl taken from the cache must not
                ' be used after this method returns.
                For Each cachedCard As CardCtl In cards.Values
                    cachedCard.Dispose()
                Next
                cards = Nothing
            End If
            ' Restores the cursor set to WaitCursor once the save path was confirmed.
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub
End Class
