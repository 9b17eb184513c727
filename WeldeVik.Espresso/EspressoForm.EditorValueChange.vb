' Applies an edit made in the field grid (djDtaGrdCol) either to the card control or to the stored
' records. A checkbox or combo-box editor is first traced back to its grid cell. The row holding
' that cell then picks the path. A row with no CI_NMCTADRHID value passes its value to
' AfterExchange for the card and then applies it to one, none or several selected record rows. A
' named row updates that field on the card and then either keeps the current record selected or
' removes it when every field is blank. The grid's Tag carries the current record id between these
' paths, and HasUnsavedChanges tracks unsaved edits.
Imports System.IO
Imports Xceed.Editors
Imports Xceed.Grid
Imports Xceed.Grid.Editors
Imports Xceed.Grid.Viewers
Imports WeldeVik.Controls
Imports WeldeVik.Espresso.Routines

Partial Public Class EspressoForm
    Inherits Form

#Region "ComboBox"

    ''' <summary>
    ''' Handles value changes from checkbox and combo-box editors hosted in the column grid, and
    ''' from grid cells passed in directly. An exception in a bulk apply or clear is shown; any
    ''' other is swallowed by the Catch at the end.
    ''' </summary>
    Private Sub OnEditorValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lcCell As DataCell, fieldRecord As System.Data.DataRow, progressShown As Boolean
        Dim recordRow As Xceed.Grid.DataRow, lcGrpcmb As Xceed.Grid.DataRow, lcValue As CardCtl
        Dim recordId As Integer, currentIndex As Integer, counter As Integer
        Dim hasValues As Boolean, imageRect As RectangleF, imageInfo As String, imageFile As String
        Dim isChecked As Boolean, conditionalFields As ArrayList
        Dim selectedIndex As Integer, currentRow As Xceed.Grid.DataRow, currentId As Integer
        Dim deletedRows As System.Data.DataRow(), selectedId As Integer
        Try
            ' The checkbox case copies Checked into the cell itself. The loop finds the field row
            ' whose editor control is the sender and stops at the first match.
            If TypeOf sender Is WinCheckBox Then
                With CType(sender, WinCheckBox)
                    For Each dr As Xceed.Grid.DataRow In djDtaGrdCol(Me).DataRows
                        If dr.Cells(CI_CONTROL).CellEditorControl Is sender Then
                            lcCell = DirectCast(dr.Cells(CI_CONTROL), DataCell)
                            lcCell.Value = .Checked
                            ' Setting the viewer's template control as well makes the cell draw
                            ' the new state, so display and value agree.
                            CType(dr.Cells(CI_CONTROL).CellViewerManager, CheckBoxViewer).TemplateControl.Checked = .Checked
                            Exit For
                        End If
                    Next
                End With
            ElseIf TypeOf sender Is WinComboBox Then
                ' For a combo box the cell is only located here. Its value is read from the cell
                ' later.
                For Each drDtaGrdCol As Xceed.Grid.DataRow In djDtaGrdCol(Me).DataRows
                    If drDtaGrdCol.Cells(CI_CONTROL).CellEditorControl Is sender Then
                        lcCell = DirectCast(drDtaGrdCol.Cells(CI_CONTROL), DataCell)
                        Exit For
                    End If
                Next
            ElseIf TypeOf sender Is DataCell Then
                ' A cell passed in directly needs no lookup.
                lcCell = CType(sender, DataCell)
            End If

            ' Everything below reads the row that owns the changed cell.
            With CType(lcCell.ParentRow, Xceed.Grid.DataRow)

                ' The form is marked dirty first. Several branches below reset the flag once the
                ' change has been written or found empty.
                HasUnsavedChanges = True
                ' Rows with an empty CI_NMCTADRHID take this branch, where the CI_CONTROL value
                ' goes to AfterExchange for the card control. Named rows go to the Else branch far
                ' below.
                If CStr(.Cells(CI_NMCTADRHID).Value) = "" Then
                    ' The outcome depends on how many record rows are selected: exactly one, none,
                    ' or several.
                    If djDtaGrdRow(Me).SelectedRows.Count = 1 Then

                        ' The single selected row is kept so it can be put back into the selection
                        ' after the card is rebuilt. Its CI_FNAME cell gives the record id.
                        lcGrpcmb = CType(djDtaGrdRow(Me).SelectedRows(0), Xceed.Grid.DataRow)
                        recordId = CInt(lcGrpcmb.Cells(CI_FNAME).Value)
                        ' Nothing happens to the card when the cell already equals the card's
                        ' FieldText, so choosing the same entry again does not rebuild it.
                        If .Cells(CI_CONTROL).Value Is Nothing _
                        OrElse cdCrdCtl(Me).FieldText <> CStr(.Cells(CI_CONTROL).Value) _
                        Then
                            ' A non-empty value other than the wrnerexprdel dictionary message
                            ' loads the card. Nothing, an empty value or that message clears it
                            ' instead.
                            If .Cells(CI_CONTROL).Value IsNot Nothing AndAlso Len(CStr(.Cells(CI_CONTROL).Value)) > 0 _
                            AndAlso CStr(.Cells(CI_CONTROL).Value) <> GetDictMsg(DictReod.wrnerexprdel) Then

                                ' The calls run in order: exchange with the new value, soft-link
                                ' handling, view refresh, then selection of recordId. The
                                ' selection comes last so it acts on the refreshed view.
                                cdCrdCtl(Me).ChkSoftLinkOnEdit = True
                                lcValue = cdCrdCtl(Me)
                                AfterExchange(Me, CStr(.Cells(CI_CONTROL).Value), lcValue)
                                ManageCheckedSoftLink(Me, lcValue)
                                RefreshCardView(Me, cdCrdCtl(Me))
                                SelectCardRecord(Me, cdCrdCtl(Me), recordId)

                                ' In design mode only the print button's Tag records that printing
                                ' is available. Outside it, the options group, print, preview and
                                ' both background buttons are enabled and shown.
                                If IsDesignMode Then
                                    btnPrintCard.Tag = True
                                Else
                                    grpCardOptions.Enabled = True
                                    btnPrintCard.Enabled = True
                                    tsbPreview.Visible = True
                                    TbFrontBackground.Visible = True
                                    TbBackBackground.Visible = True
                                End If
                            Else
                                ' Clearing drops the card's document and repaints. The cell is
                                ' then blanked, so choosing the wrnerexprdel entry leaves an empty
                                ' cell rather than that message.
                                cdCrdCtl(Me).ChkSoftLinkOnEdit = False
                                cdCrdCtl(Me).Document = Nothing
                                cdCrdCtl(Me).Refresh()
                                lcCell.Value = ""
                                ' Design mode only adds the Tag flag here. The controls below are
                                ' disabled and hidden in both modes.
                                If IsDesignMode Then
                                    btnPrintCard.Tag = False
                                End If
                                grpCardOptions.Enabled = False
                                btnPrintCard.Enabled = False
                                tsbPreview.Visible = False
                                TbFrontBackground.Visible = False
                                TbBackBackground.Visible = False
                            End If
                        End If
                        ' Whichever path ran, the grid's Tag is set to the current record's id.
                        ' The blank-record removal at the end of the method reads this value.
                        currentIndex = GetCurrentRecordIndex(Me)
                        djDtaGrdCol(Me).Tag = djDtaGrdRow(Me).DataRows(currentIndex).Cells(CI_FNAME).Value
                        ' The saved row is re-added only if the rebuild left it out of the
                        ' selection, so it is never added twice.
                        If Not djDtaGrdRow(Me).SelectedRows.Contains(lcGrpcmb) Then
                            djDtaGrdRow(Me).SelectedRows.Add(lcGrpcmb)
                        End If

                    ElseIf djDtaGrdRow(Me).SelectedRows.Count = 0 Then
                        ' With no record selected the same test applies, but the record id passed
                        ' is -1 and the cell is not blanked on clearing.
                        If .Cells(CI_CONTROL).Value IsNot Nothing AndAlso Len(CStr(.Cells(CI_CONTROL).Value)) > 0 _
                        AndAlso CStr(.Cells(CI_CONTROL).Value) <> GetDictMsg(DictReod.wrnerexprdel) Then

                            cdCrdCtl(Me).ChkSoftLinkOnEdit = True
                            lcValue = cdCrdCtl(Me)
                            AfterExchange(Me, CStr(.Cells(CI_CONTROL).Value), lcValue)
                            ManageCheckedSoftLink(Me, lcValue)
                            RefreshCardView(Me, cdCrdCtl(Me))
                            SelectCardRecord(Me, cdCrdCtl(Me), -1)

                            If IsDesignMode Then
                                btnPrintCard.Tag = True
                            Else
                                grpCardOptions.Enabled = True
                                btnPrintCard.Enabled = True
                                tsbPreview.Visible = True
                                TbFrontBackground.Visible = True
                                TbBackBackground.Visible = True
                            End If
                        Else
                            cdCrdCtl(Me).ChkSoftLinkOnEdit = False
                            cdCrdCtl(Me).Document = Nothing
                            cdCrdCtl(Me).Refresh()
                            If IsDesignMode Then
                                btnPrintCard.Tag = False
                            End If
                            grpCardOptions.Enabled = False
                            btnPrintCard.Enabled = False
                            tsbPreview.Visible = False
                            TbFrontBackground.Visible = False
                            TbBackBackground.Visible = False
                        End If

                    Else
                        ' With several records selected the change is applied to all of them after
                        ' confirmation. This inner Try shows errors, and its Finally restores the
                        ' popup and cursor.
                        Try
                            ' A missing or empty value has nothing to apply, so the dirty flag is
                            ' reset and nothing is written.
                            If .Cells(CI_CONTROL).Value Is Nothing Then
                                HasUnsavedChanges = False
                            Else
                                Select Case CStr(.Cells(CI_CONTROL).Value)
                                    Case "", ""
                                        HasUnsavedChanges = False

                                    ' Choosing the wrnerexprdel entry clears the combo-box fields
                                    ' of every selected record. The prompt includes the number of
                                    ' selected records.
                                    Case GetDictMsg(DictReod.wrnerexprdel)
                                        If MsgBox(ReadDictVariable(DictReod.msgdefnmcnfmdelete) & CStr(djDtaGrdRow(Me).SelectedRows.Count) & ReadDictVariable(DictReod.lblDefwdRctn), _
                                        MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, ReadDictVariable(DictReod.msgCaption)) = MsgBoxResult.Ok Then

                                            Cursor.Current = Cursors.WaitCursor
                                            ' Over 1000 records get a bar whose maximum is the
                                            ' selection count. Smaller batches get a marquee with
                                            ' the count in its text. For example, 2500 rows give a
                                            ' 2500-step bar, while 300 rows give a marquee.
                                            If djDtaGrdRow(Me).SelectedRows.Count > 1000 Then
                                                progressShown = PopupProgress.ShowProgress("", String.Format("", PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Current), PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Total)), _
                                                djDtaGrdRow(Me).SelectedRows.Count, PopupProgress.ProgressMode.Normal, False, Me)
                                            Else
                                                progressShown = PopupProgress.ShowProgress("", "" & CStr(djDtaGrdRow(Me).SelectedRows.Count) & "", _
                                                0, PopupProgress.ProgressMode.Marquee, False, Me)
                                            End If

                                            counter = 0
                                            For Each selRow As Xceed.Grid.DataRow In djDtaGrdRow(Me).SelectedRows
                                                ' DoEvents lets the popup repaint during the loop,
                                                ' and also lets other queued events run between
                                                ' records.
                                                Application.DoEvents()
                                                ' The counter rises once per field row for each
                                                ' record. With 10 field rows it reaches 100 after 10
                                                ' records, so the popup updates every 10 records.
                                                If progressShown AndAlso djDtaGrdRow(Me).SelectedRows.Count > 1000 AndAlso counter Mod 100 = 0 Then
                                                    PopupProgress.UpdateProgress(counter, "")
                                                End If

                                                For Each fieldRow As Xceed.Grid.DataRow In djDtaGrdCol(Me).DataRows
                                                    ' Index (0) throws when no table row matches the id.
                                                    ' Rows saved before that stay saved, UpdateDataSet
                                                    ' is skipped, the error is shown, and the Finally
                                                    ' below still hides the popup.
                                                    fieldRecord = _dataSet.Tables(DataNames.Records).Select("" & CStr(selRow.Cells(CI_FNAME).Value))(0)
                                                    ' Only fields edited through a ComboBoxEditor are
                                                    ' cleared, and only when they are not already
                                                    ' DBNull, so unchanged rows get no redundant write.
                                                    If TypeOf fieldRow.Cells(CI_CONTROL).CellEditorManager Is ComboBoxEditor AndAlso Not IsDBNull(fieldRecord("")) Then
                                                        fieldRecord("") = System.DBNull.Value
                                                    End If
                                                    counter += 1
                                                Next

                                                ' Each record is saved once, after all of its field
                                                ' rows have been processed.
                                                SaveFieldRecord(Me, fieldRecord)
                                            Next
                                            ' The dirty flag is reset before the dataset is
                                            ' written through UpdateDataSet. Because progressShown
                                            ' is reset after hiding, the Finally block does not
                                            ' hide the popup a second time.
                                            HasUnsavedChanges = False
                                            UpdateDataSet(_dataSet)
                                            If progressShown Then
                                                PopupProgress.HideProgress("")
                                                progressShown = False
                                            End If
                                            Cursor.Current = Cursors.Default
                                        End If

                                    ' Any other value copies each combo field's current cell value
                                    ' into every selected record after confirmation.
                                    Case Else
                                        If MsgBox("" & CStr(djDtaGrdRow(Me).SelectedRows.Count) & ReadDictVariable(DictReod.lblDefwdRctn), _
                                        MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "") = MsgBoxResult.Ok Then

                                            Cursor.Current = Cursors.WaitCursor
                                            If djDtaGrdRow(Me).SelectedRows.Count > 1000 Then
                                                progressShown = PopupProgress.ShowProgress("", String.Format("", PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Current), PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Total)), _
                                                djDtaGrdRow(Me).SelectedRows.Count, PopupProgress.ProgressMode.Normal, False, Me)
                                            Else
                                                progressShown = PopupProgress.ShowProgress("", "" & CStr(djDtaGrdRow(Me).SelectedRows.Count) & "", _
                                                0, PopupProgress.ProgressMode.Marquee, False, Me)
                                            End If

                                            counter = 0
                                            For Each selRow As Xceed.Grid.DataRow In djDtaGrdRow(Me).SelectedRows
                                                Application.DoEvents()
                                                If progressShown AndAlso djDtaGrdRow(Me).SelectedRows.Count > 1000 AndAlso counter Mod 100 = 0 Then
                                                    PopupProgress.UpdateProgress(counter, "")
                                                End If

                                                For Each fieldRow As Xceed.Grid.DataRow In djDtaGrdCol(Me).DataRows
                                                    ' The record is looked up by the selected row's
                                                    ' CI_FNAME id. Every pass of this inner loop looks
                                                    ' up the same row.
                                                    fieldRecord = _dataSet.Tables(DataNames.Records).Select("" & CStr(selRow.Cells(CI_FNAME).Value))(0)
                                                    ' This branch tests the editor control type
                                                    ' (WinComboBox), while the clearing branch tests the
                                                    ' editor manager. Convert.ToString lets a DBNull
                                                    ' field be compared without an exception, and only
                                                    ' differing values are written.
                                                    If TypeOf fieldRow.Cells(CI_CONTROL).CellEditorControl Is WinComboBox _
                                                    AndAlso Convert.ToString(fieldRecord("")) <> CStr(fieldRow.Cells(CI_CONTROL).Value) Then
                                                        fieldRecord("") = fieldRow.Cells(CI_CONTROL).Value
                                                    End If
                                                    counter += 1
                                                Next

                                                SaveFieldRecord(Me, fieldRecord)
                                            Next
                                            HasUnsavedChanges = False
                                            UpdateDataSet(_dataSet)
                                            If progressShown Then
                                                PopupProgress.HideProgress("")
                                                progressShown = False
                                            End If
                                            Cursor.Current = Cursors.Default
                                        End If
                                End Select
                            End If
                        Catch ex As Exception
                            ' The error is shown, and the Finally block still runs afterwards.
                            Routines.ShowError(ex, True, False, True)
                        Finally
                            ' The popup is hidden here only if the success path did not already
                            ' hide it. The cursor is restored even when the user cancelled the
                            ' prompt.
                            If progressShown Then
                                PopupProgress.HideProgress("")
                                progressShown = False
                            End If
                            Cursor.Current = Cursors.Default
                        End Try
                    End If

                Else
                    ' A named row updates the matching field on the card, using the row's
                    ' data-type cell to choose the setter.
                    hasValues = False
                    HasUnsavedChanges = True
                    ' The data-type cell is compared with enum member names through ToString, so a
                    ' cell holding "Text" matches FieldDataTypes.Text.
                    Select Case CStr(.Cells("").Value)
                        Case Routines.FieldDescriptor.FieldDataTypes.Text.ToString()
                            cdCrdCtl(Me).SetFieldText(CStr(.Cells(CI_NMCTADRHID).Value), CStr(.Cells(CI_CONTROL).Value))

                        Case Routines.FieldDescriptor.FieldDataTypes.BarCode.ToString()
                            cdCrdCtl(Me).SetFieldBarCode(CStr(.Cells(CI_NMCTADRHID).Value), CStr(.Cells(CI_CONTROL).Value))

                        Case Routines.FieldDescriptor.FieldDataTypes.Image.ToString()
                            ' The image cell holds an info string that ParseImageInfo splits into
                            ' a file name and a rectangle. An empty cell leaves both at their
                            ' defaults.
                            imageInfo = String.Empty
                            If .Cells("").Value IsNot Nothing Then
                                imageInfo = CStr(.Cells("").Value)
                            End If
                            imageFile = String.Empty
                            imageRect = New RectangleF
                            If Not String.IsNullOrEmpty(imageInfo) Then
                                ParseImageInfo(imageInfo, imageFile, imageRect)
                                ' Existence is checked under ImageFolder. A missing file yields an
                                ' empty path, and an existing one is passed prefixed with
                                ' StaticImageFolder.
                                If Not File.Exists(Routines.ImageFolder & imageFile) Then
                                    imageFile = ""
                                Else
                                    imageFile = Routines.StaticImageFolder & imageFile
                                End If
                            End If
                            cdCrdCtl(Me).SetFieldImage(CStr(.Cells(CI_NMCTADRHID).Value), imageFile, imageRect)

                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString()
                            ' For a conditional row the checkbox value sets the visibility of each
                            ' field GetConditionalFields returns for this name.
                            conditionalFields = GetConditionalFields(Me, CStr(.Cells(CI_NMCTADRHID).Value))
                            isChecked = CBool(.Cells(CI_CONTROL).Value)
                            For Each fieldName As String In conditionalFields
                                cdCrdCtl(Me).SetFieldVisible(fieldName, isChecked)
                            Next
                    End Select

                    ' Every field row is scanned for a value that is not blank after trimming, so
                    ' whitespace-only counts as empty. Rows matching the first Case label are
                    ' skipped, and the first hit ends the scan.
                    For Each fieldRow As Xceed.Grid.DataRow In djDtaGrdCol(Me).DataRows
                        Select Case CStr(fieldRow.Cells(CI_NMCTADRHID).Value)
                            Case ""
                            Case Else
                                If fieldRow.Cells(CI_CONTROL).Value IsNot Nothing AndAlso Len(Trim(CStr(fieldRow.Cells(CI_CONTROL).Value))) > 0 Then
                                    hasValues = True
                                    Exit For
                                End If
                        End Select
                    Next

                    ' If any field has a value, the current record becomes the selection and its
                    ' id is stored in the Tag. The previous and next buttons are enabled only if
                    ' currently disabled.
                    If hasValues Then
                        selectedIndex = GetCurrentRecordIndex(Me)
                        ' A negative index means there is no current record, so the selection and
                        ' Tag are left unchanged.
                        If selectedIndex >= 0 AndAlso TypeOf djDtaGrdRow(Me).DataRows(selectedIndex) Is Xceed.Grid.DataRow Then
                            currentRow = djDtaGrdRow(Me).DataRows(selectedIndex)
                            currentId = CInt(currentRow.Cells(CI_FNAME).Value)
                            djDtaGrdCol(Me).Tag = currentId
                            ' The selection is replaced only when the current row is not already
                            ' in it, so an existing multi-row selection that includes it is kept.
                            If Not djDtaGrdRow(Me).SelectedRows.Contains(currentRow) Then
                                djDtaGrdRow(Me).SelectedRows.Clear()
                                djDtaGrdRow(Me).SelectedRows.Add(currentRow)
                            End If
                            currentRow = Nothing
                            If Not btnPrevRecord.Enabled Then
                                btnPrevRecord.Enabled = True
                            End If
                            If Not btnNextRecord.Enabled Then
                                btnNextRecord.Enabled = True
                            End If
                        End If
                    ElseIf djDtaGrdCol(Me).Tag IsNot Nothing AndAlso IsNumeric(djDtaGrdCol(Me).Tag) AndAlso CInt(djDtaGrdCol(Me).Tag) > -1 Then
                        ' Select returns an array, and only its first match is removed. An empty
                        ' result skips table removal.
                        deletedRows = _dataSet.Tables(DataNames.Records).Select("" & CStr(CInt(djDtaGrdCol(Me).Tag)))
                        If deletedRows.Length > 0 Then
                            _dataSet.Tables(DataNames.Records).Rows.Remove(deletedRows(0))
                        End If
                        selectedId = CInt(djDtaGrdCol(Me).Tag)
                        For Each candidate As Xceed.Grid.DataRow In djDtaGrdRow(Me).DataRows
                            If CInt(candidate.Cells(CI_FNAME).Value) = selectedId Then
                                recordRow = candidate
                                Exit For
                            End If
                        Next
                        ' Resetting the Tag to -1 means another all-blank edit does not try to
                        ' remove the same record again.
                        djDtaGrdCol(Me).Tag = -1
                        ' The grid row is removed only if the search found a row with that id.
                        If recordRow IsNot Nothing Then
                            djDtaGrdRow(Me).DataRows.Remove(recordRow)
                        End If
                    End If
                End If
            End With

        Catch ex As Exception
        End Try

    End Sub
#End Region

End Class
