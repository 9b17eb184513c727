' Shows and edits ID-card records in a Windows Forms window: handlers for the toolbar, the menus,
' the view-mode radio buttons and the grid events all route into the shared `cardEditor` and
' `cardViewer` card controls. `RefreshCardView` loads the template chosen in `cboTemplate` into
' `cardEditor`, while `HandleSelectionChanged` loads the template of the selected grid record into
' `cardViewer` and binds that record. `DrawCardElement` responds to a drawn card element: it
' highlights the element, writes its field name into the first row of `_dataSet`, saves the data
' set and mirrors the name into `lstFields`. The grid-cell handlers keep `FieldIndex` and the
' acquire controls in step with the focused field row, and open combo and checkbox editors on
' entry. `gridFields.Tag` holds the record number last shown in the field editors, or -1 after a
' multiple selection, so a repeated single selection can be skipped.
Imports System.IO
Imports System.Runtime.InteropServices
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region "Members"

#End Region

#Region " WIN32 "


#End Region

#Region " TOOLBAR AND MAIN MENU EVENTS "

    ''' <summary>
    ''' Converts the trackbar's percent value into the back view's zoom factor, so a value of 150
    ''' gives a zoom of 1.5.
    ''' </summary>
    Private Sub ApplyZoom(ByVal sender As Object, ByVal e As System.EventArgs)
        ' In fit-to-page mode the trackbar is refreshed before its value is read.
        If IsFitToPage Then
            trkZoomBack.Refresh()
        End If
        cardEditor.BackView.Zoom = CSng(trkZoomBack.Value / 100)
    End Sub

    ''' <summary>
    ''' Works in two phases: a modified editor with a template is first reloaded from that template
    ''' file, then the template named in `cboTemplate` is applied or, if none is named, the editor
    ''' is hidden and printing is disabled.
    ''' </summary>
    Private Sub RefreshCardView(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim card As CardCtl

        If cardEditor.Modified AndAlso cardEditor.TemplateFile IsNot Nothing AndAlso cardEditor.TemplateFile.Length > 0 Then
            card = cardEditor
            UpdateViewModes(cardEditor.TemplateFile, card)
            LoadCardValues(card)
        End If

        ' Template chosen: copy its card file into the editor, load the values, rebuild the
        ' columns and bind with record number -1, the same sequence `HandleSelectionChanged` uses
        ' for the viewer with a real record number.
        If cboTemplate.Text IsNot Nothing AndAlso cboTemplate.Text.Length > 0 Then
            mnuPrint.Enabled = True
            mnuPrintPreview.Enabled = True
            mnuPrintWizard.Enabled = True
            mnuPageSetup.Enabled = True

            card = cardEditor
            CopyCardFile(cboTemplate.Text, card)
            LoadCardValues(card)
            RebuildColumns(cardEditor)
            BindCardRecord(cardEditor, -1)

            If Not cardEditor.Visible Then
                cardEditor.Visible = True
            End If

            ' Each view mode shows its own pair of zoom groups; a mode not listed here leaves both
            ' groups as they were.
            Select Case cardEditor.ActiveViewMode
                Case ViewMode.ViewModeCells
                    grpFront.Visible = True
                    grpBack.Visible = True
                Case ViewMode.ViewModeLabels
                    grpFront.Visible = True
                    grpBack.Visible = False
                Case ViewMode.ViewModeIDCard
                    grpFront.Visible = False
                    grpBack.Visible = True
            End Select

            ' The trackbars hold percentages, so a zoom of 0.75 sets the value to 75.
            trkZoomFront.Value = CInt(cardEditor.FrontView.Zoom * 100.0F)
            trkZoomBack.Value = CInt(cardEditor.BackView.Zoom * 100.0F)

            RefreshWithoutRedraw()
        Else
            mnuPrint.Enabled = False
            mnuPrintPreview.Enabled = False
            mnuPrintWizard.Enabled = False
            mnuPageSetup.Enabled = False
            cardEditor.Visible = False
        End If

        ' The tag keeps the template text that this refresh last applied.
        cboTemplate.Tag = cboTemplate.Text
        pnlCards.Refresh()
    End Sub

    Private Sub SelectPreviousCard(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowPreviousRecord()
    End Sub

    Private Sub SelectNextCard(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowNextRecord()
    End Sub

    ''' <summary>
    ''' Advances the checked item of the button's context menu to the next one, wrapping around:
    ''' with three items and index 2 checked, item 0 is clicked. If no item is checked, nothing is
    ''' clicked.
    ''' </summary>
    Private Sub CycleMenuItem(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim smChild As MenuItem
        Dim cmdButton As Button = DirectCast(sender, Button)

        For Each smChild In cmdButton.ContextMenu.MenuItems
            If smChild.Checked Then
                If smChild.Index = cmdButton.ContextMenu.MenuItems.Count - 1 Then
                    cmdButton.ContextMenu.MenuItems(0).PerformClick()
                Else
                    cmdButton.ContextMenu.MenuItems(smChild.Index + 1).PerformClick()
                End If
                ' Only the first checked item is acted on, so at most one click is performed per
                ' call.
                Exit For
            End If
        Next

        RefreshWithoutRedraw()

    End Sub

    ''' <summary>
    ''' Runs both when a radio button is checked and when it is unchecked; the back colour marks
    ''' which one is selected.
    ''' </summary>
    Private Sub HandleViewModeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim optCurrent As RadioButton = DirectCast(sender, RadioButton)

        If optCurrent.Checked Then
            optCurrent.BackColor = Color.LightSkyBlue
            ' A view mode is applied only once the editor has a template file; otherwise a message
            ' is shown, except while `_isLoading` is set.
            If cardEditor.TemplateFile IsNot Nothing AndAlso cardEditor.TemplateFile.Length > 0 Then

                If optCurrent Is optGrid Then
                    cardEditor.ActiveViewMode = ViewMode.ViewModeCells

                ElseIf optCurrent Is optMerged Then
                    cardEditor.ActiveViewMode = ViewMode.ViewModeLabels

                ElseIf optCurrent Is optTemplate Then
                    cardEditor.ActiveViewMode = ViewMode.ViewModeIDCard
                End If

                RefreshWithoutRedraw()

                If Not cardEditor.Visible Then
                    cardEditor.Visible = True
                End If

            ElseIf Not _isLoading Then
                MsgBox("", MsgBoxStyle.Information, Application.ProductName)
            End If
        Else
            optCurrent.BackColor = Color.PaleGoldenrod
        End If
    End Sub

    ''' <summary>
    ''' First finds the element and field names for the drawn node and highlights it, then stores
    ''' the field name in the data set and in `lstFields`. Each phase catches and reports its own
    ''' errors, so a failed highlight does not stop the second phase.
    ''' </summary>
    Private Sub DrawCardElement(ByVal sender As Object, ByVal e As IDCardEventArgs)
        Dim fieldName As String = Nothing
        Dim elementName As String = Nothing

        Dim myMultiField As MultiField
        Dim myBarcode As BarcodeRect
        Dim myTextRect As TextRect
        Dim myImage As ImageRect
        Dim myLine As Line
        Dim myOval As Oval
        Dim myRect As Rect

        Dim field As Routines.FieldDescriptor
        Dim index As Integer

        Try
            ' The first `Case` whose `TypeOf` test passes is taken, so a node that matches several
            ' tests is handled by the earliest one.
            Select Case True

                Case TypeOf e.Node Is MultiField
                    myMultiField = CType(e.Node, MultiField)
                    elementName = myMultiField.ElementName
                    fieldName = myMultiField.FieldName
                    HighlightText(myMultiField)

                Case TypeOf e.Node Is BarcodeRect
                    myBarcode = CType(e.Node, BarcodeRect)
                    elementName = myBarcode.ElementName
                    fieldName = myBarcode.ColumnName
                    HighlightBarcode(myBarcode)

                Case TypeOf e.Node Is TextRect
                    myTextRect = CType(e.Node, TextRect)
                    elementName = myTextRect.ElementName
                    fieldName = myTextRect.FieldName
                    HighlightText(myTextRect)

                Case TypeOf e.Node Is ImageRect
                    myImage = CType(e.Node, ImageRect)
                    elementName = myImage.ElementName

                    ' For an image the field name is the file name part of its source, so a path
                    ' ending in `photo.png` gives `photo.png`; if `FileInfo` rejects the path, the
                    ' raw source string is used instead.
                    If myImage.ImgSrc IsNot Nothing AndAlso myImage.ImgSrc.Length > 0 Then
                        Try
                            fieldName = New FileInfo(myImage.ImgSrc).Name
                        Catch
                            fieldName = myImage.ImgSrc
                        End Try
                    End If

                    HighlightImage(myImage)

                ' Lines, ovals and rectangles leave `elementName` as `Nothing`, so the second
                ' phase skips them.
                Case TypeOf e.Node Is Line
                    myLine = CType(e.Node, Line)
                    HighlightLine(myLine)

                Case TypeOf e.Node Is Oval
                    myOval = CType(e.Node, Oval)
                    HighlightOval(myOval)

                Case TypeOf e.Node Is Rect
                    myRect = CType(e.Node, Rect)
                    HighlightRect(myRect)

            End Select

        Catch ex As Exception

            Routines.ShowError(New ApplicationException(String.Format("", ex.GetType.Name, elementName, fieldName, Environment.NewLine, ex.Message), ex), True, True, True)

        End Try

        Try
            ' The name is written only when the element names an existing column and the table has
            ' at least one row; only row 0 is changed.
            If elementName IsNot Nothing AndAlso _dataSet.Tables("").Columns.Contains(elementName) AndAlso _dataSet.Tables("").Rows.Count > 0 Then

                _dataSet.Tables("").Rows(0)(elementName) = fieldName

                ' `ExportFailed` records whether saving the data set failed.
                ExportFailed = Not Routines.SaveDataSet(_dataSet, "")

                ' Only the first list entry whose name equals the element name gets the new
                ' caption, and it is stored back at the same index.
                For index = 0 To lstFields.Items.Count - 1
                    field = CType(lstFields.Items(index), Routines.FieldDescriptor)
                    If field.Name = elementName Then
                        field.Caption = fieldName
                        lstFields.Items(index) = field
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception

            Routines.ShowError(New ApplicationException(String.Format("", ex.GetType.Name, elementName, fieldName, Environment.NewLine, ex.Message), ex), True, True, True)

        End Try

    End Sub

    ''' <summary>
    ''' Empty handler; attaching it to an event makes that event do nothing.
    ''' </summary>
    Private Sub IgnoreEvent(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Saves pending edits, hides the acquire controls and resets `FieldIndex`, then shows either
    ''' one record in `cardViewer` and the field editors or, for several records, clears both. Every
    ''' early `Return` still passes through `Finally`, which restores the cursor and focuses the
    ''' records grid.
    ''' </summary>
    Private Sub HandleSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim row As Xceed.Grid.CellRow
        Dim recordNumber As Integer
        Dim recordRow As DataRow
        Dim changed As Boolean
        Dim card As CardCtl

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

            If HasUnsavedChanges Then
                SaveCurrentRow()
            End If

            FieldIndex = -1

            ' When the records grid's tag equals this marker string, the handler stops before
            ' changing any buttons or editors.
            If gridRecords.Tag IsNot Nothing AndAlso gridRecords.Tag.ToString = "" Then
                Return
            End If

            If gridRecords.SelectedRows.Count = 0 OrElse Not TypeOf gridRecords.SelectedRows(0) Is Xceed.Grid.CellRow Then
                Return
            End If

            row = CType(gridRecords.SelectedRows(0), Xceed.Grid.DataRow)
            recordNumber = CInt(row.Cells("").Value)

            ' If the field editors already show this record and only one row is selected, nothing
            ' needs reloading.
            If gridFields.Tag IsNot Nothing AndAlso IsNumeric(gridFields.Tag) AndAlso gridRecords.SelectedRows.Count = 1 AndAlso CInt(gridFields.Tag) = recordNumber Then
                Return
            End If

            btnDelete.Enabled = True

            If gridRecords.SelectedRows.Count = 1 Then

                btnEdit.Enabled = True
                gridFields.Tag = recordNumber

                ' The data-set row is found by record number and the first match is used; if
                ' nothing matches, the index throws and `Catch` reports the error.
                recordRow = _dataSet.Tables("").Select("" & CStr(recordNumber))(0)

                ' A record whose template is null, empty or not listed in `cboTemplateFiles`
                ' cannot be drawn, so the viewer is cleared and hidden and all printing is
                ' disabled.
                If IsDBNull(recordRow("")) OrElse recordRow("").ToString.Length = 0 OrElse Not cboTemplateFiles.Items.Contains(recordRow("").ToString) Then

                    cardViewer.Visible = False
                    cardViewer.Record = Nothing
                    cardViewer.Clear()

                    ' In design mode the print state is recorded in `btnPrint.Tag`; outside it,
                    ' the `Enabled` flags are set directly.
                    If IsDesignMode Then
                        btnPrint.Tag = False
                    End If

                    btnPrint.Enabled = False
                    mnuEdit.Enabled = False
                    mnuPrint.Enabled = False
                    mnuPrintPreview.Enabled = False
                    grpOptions.Enabled = False
                Else
                    ' The card file is copied only when the template changes, and `IsLoading` is
                    ' held true until the viewer is shown.
                    If cardViewer.TemplateFile <> recordRow("").ToString Then
                        cardViewer.IsLoading = True
                        card = cardViewer
                        CopyCardFile(recordRow("").ToString, card)
                        InitializeCard(card)
                    End If

                    RebuildColumns(cardViewer)
                    BindCardRecord(cardViewer, recordNumber)

                    If IsDesignMode Then
                        btnPrint.Tag = True
                    Else
                        btnPrint.Enabled = True
                        mnuEdit.Enabled = True
                        mnuPrint.Enabled = True
                        mnuPrintPreview.Enabled = True
                        grpOptions.Enabled = True
                    End If

                    cardViewer.Visible = True
                    cardViewer.IsLoading = False
                End If

                ' Both branches build the field editors from the record row before returning.
                BuildRowEditors(recordRow)
                Return
            End If

            ' With two or more records selected, the field editors are emptied. A tag of -1
            ' keeps the next single selection from matching the record-number check. Print is
            ' allowed, but single-card print and preview are not.
            If gridRecords.SelectedRows.Count >= 2 Then

                btnEdit.Enabled = False

                If gridFields.DataRows.Count > 0 Then
                    RefreshEditors(CType(Nothing, Xceed.Grid.DataRow))
                    gridFields.DataRows.Clear()
                End If

                gridFields.Tag = -1

                cardViewer.Visible = False
                cardViewer.Record = Nothing
                cardViewer.Clear()

                If IsDesignMode Then
                    btnPrint.Tag = True
                End If

                btnPrint.Enabled = True
                mnuEdit.Enabled = True
                grpOptions.Enabled = True
                mnuPrint.Enabled = False
                mnuPrintPreview.Enabled = False

                ' The combo column is rebuilt with no row; the `changed` result is not used
                ' afterwards.
                BuildComboColumn(Nothing, changed)
            End If

            Return

        Catch ex As Exception

            Routines.ShowError(ex, True, False, True)
            Return

        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
            gridRecords.Focus()
        End Try
    End Sub

    ''' <summary>
    ''' Records the focused field row in `FieldIndex` and works out three flags for
    ''' `SetAcquireVisible`: whether the row has a value, whether the card has a field of that name,
    ''' and whether the record's file name is composite.
    ''' </summary>
    Private Sub HandleCellEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim row As Xceed.Grid.DataRow
        Dim recordFileName As String
        Dim isComposite As TriState
        Dim isCardField As TriState
        Dim hasValue As TriState

        Try
            row = CType(CType(sender, Xceed.Grid.DataCell).ParentRow, Xceed.Grid.DataRow)
            FieldIndex = row.Index

            If row.Cells("").Value IsNot Nothing AndAlso row.Cells("").Value.ToString.Length > 0 Then
                hasValue = TriState.True
            Else
                hasValue = TriState.False
            End If

            If hasValue = TriState.True AndAlso cardViewer.HasField(row.Cells("").Value.ToString) Then
                isCardField = TriState.True
            Else
                isCardField = TriState.False
            End If

            recordFileName = GetRecordFileName(Convert.ToString(row.Cells("").Value), row.Index)

            ' A file name is composite when splitting on underscores gives three or more parts:
            ' `a_b_c.jpg` counts, but `a_b.jpg` (two parts) does not.
            If recordFileName IsNot Nothing AndAlso recordFileName.Length > 0 AndAlso recordFileName.Split(New Char() {"_"c}).Length >= 3 Then
                isComposite = TriState.True
            Else
                isComposite = TriState.False
            End If

            SetAcquireVisible(True, isCardField, hasValue, isComposite)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the drop-down when a grid cell whose row editor is a `WinComboBox` is entered; a
    ''' sender that is itself the combo box is ignored.
    ''' </summary>
    Private Sub HandleComboBoxEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim row As Xceed.Grid.DataRow = Nothing

        Try
            If TypeOf sender Is Xceed.Grid.DataCell Then
                row = CType(CType(sender, Xceed.Grid.DataCell).ParentRow, Xceed.Grid.DataRow)
            ElseIf TypeOf sender Is Xceed.Editors.WinComboBox Then
                Return
            End If

            If TypeOf row.Cells("").CellEditorControl Is Xceed.Editors.WinComboBox Then
                CType(row.Cells("").CellEditorControl, Xceed.Editors.WinComboBox).DroppedDown = True
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' On leaving the cell, edit mode is entered again if needed and the drop-down is reopened.
    ''' </summary>
    Private Sub HandleComboBoxLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cell As Xceed.Grid.Cell = CType(sender, Xceed.Grid.Cell)

            If Not cell.IsBeingEdited Then
                cell.EnterEdit()
            End If

            ' Pending window messages are processed so that the edit started above has taken
            ' effect before the editor control is used.
            Application.DoEvents()

            CType(cell.CellEditorControl, Xceed.Editors.WinComboBox).DroppedDown = True

            cell = Nothing

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Toggles a checkbox cell with a single click: enters edit, flips the editor's value and
    ''' commits it with `LeaveEdit(True)`.
    ''' </summary>
    Private Sub HandleCheckBoxClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Clicks raised by the checkbox editor itself are ignored, so the value is toggled
            ' only by the cell's own event.
            If TypeOf sender Is Xceed.Editors.WinCheckBox Then
                Return
            End If

            If TypeOf sender Is Xceed.Grid.Cell Then
                Dim cell As Xceed.Grid.Cell = CType(sender, Xceed.Grid.Cell)

                If Not cell.IsBeingEdited Then
                    cell.EnterEdit()
                End If

                Application.DoEvents()

                CType(cell.CellEditorControl, Xceed.Editors.WinCheckBox).Checked = Not CType(cell.CellEditorControl, Xceed.Editors.WinCheckBox).Checked

                If cell.IsBeingEdited Then
                    cell.LeaveEdit(True)
                End If

                cell = Nothing
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
