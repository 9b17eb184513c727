' Handles the record-index and data-entry grids of the form. It places the editor on the value
' cell according to the selected field's data type, and splits the grid width between the two
' visible columns. It keeps at most one floating image-acquisition window per form, and rebuilds
' the record index from the dataset according to the selector combo's text. The data-entry grid's
' Tag holds either TAG_LOADING or the ID of the record it shows, and LoadGridData compares that ID
' with the selected index row. Most command handlers close the acquisition window before they act.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class EspressoForm
    Inherits Form

#Region " Private Variables "
#End Region

#Region " Public Variables "

#End Region

#Region " Control Event Handlers "
    ''' <summary>
    ''' Reacts to a new selection in the data-entry grid by choosing an editing action from the
    ''' row's data-type cell. Text and BarCode fields go into edit mode, Image fields open image
    ''' selection, and Conditional fields only get the current cell. Any other type does nothing.
    ''' </summary>
    Private Sub HandleRowChanged( _
                ByVal sender As System.Object, _
                ByVal e As System.EventArgs)
        Dim row As Xceed.Grid.DataRow
        Try
            ' Does nothing when no row is selected, in design mode, or while records are loading,
            ' so programmatic selection changes during a load don't start editing.
            If grid_DataEntry_Overview.SelectedRows.Count > 0 AndAlso Not IsDesignMode AndAlso Not _isLoading Then
                ' A Tag of TAG_LOADING marks the grid as being filled, and row changes are ignored
                ' then.
                If grid_DataEntry_Overview.Tag Is Nothing OrElse CStr(grid_DataEntry_Overview.Tag) <> TAG_LOADING Then
                    row = CType(grid_DataEntry_Overview.SelectedRows(0), Xceed.Grid.DataRow)
                    Dim dataType As String = CStr(row.Cells(COLUMN_DATA_TYPE).Value)
                    Select Case dataType
                        Case Routines.FieldDescriptor.FieldDataTypes.Text.ToString(), Routines.FieldDescriptor.FieldDataTypes.BarCode.ToString()
                            SetAcquireVisible(False)
                            If grid_DataEntry_Overview.CurrentCell IsNot row.Cells(COLUMN_VALUE) Then
                                grid_DataEntry_Overview.CurrentCell = row.Cells(COLUMN_VALUE)
                            End If
                            If CStr(row.Cells(COLUMN_EDITOR_TYPE).Value) = EDITOR_TYPE_LIST Then
                                ' For list editors, a value that is Nothing or not one of
                                ' comboCitizenSelector's items is reset to an empty string before
                                ' editing starts.
                                If row.Cells(COLUMN_VALUE).Value Is Nothing OrElse Not comboCitizenSelector.Items.Contains(row.Cells(COLUMN_VALUE).Value) Then
                                    row.Cells(COLUMN_VALUE).Value = ""
                                End If
                            End If
                            If Not row.Cells(COLUMN_VALUE).IsBeingEdited Then
                                row.Cells(COLUMN_VALUE).EnterEdit()
                            End If
                            ' Pumps pending messages after EnterEdit so the cell editor is in
                            ' place before it is focused and dropped down below.
                            System.Windows.Forms.Application.DoEvents()
                            ' The drop-down opens only when the index grid has at most one
                            ' selected row.
                            If CStr(row.Cells(COLUMN_EDITOR_TYPE).Value) = EDITOR_TYPE_LIST AndAlso gridCitizensIndex.SelectedRows.Count <= 1 Then
                                ' The cast expects a WinComboBox editor for list fields; a
                                ' different editor raises a cast error, and the Catch below traces
                                ' it.
                                CType(row.Cells(COLUMN_VALUE).CellEditorControl, Xceed.Editors.WinComboBox).Focus()
                                CType(row.Cells(COLUMN_VALUE).CellEditorControl, Xceed.Editors.WinComboBox).DroppedDown = True
                            End If
                            ' Resets FieldIndex to -1 for text, barcode and conditional fields;
                            ' the image branch leaves it unchanged.
                            FieldIndex = -1
                        Case Routines.FieldDescriptor.FieldDataTypes.Image.ToString()
                            If grid_DataEntry_Overview.CurrentCell IsNot row.Cells(COLUMN_VALUE) Then
                                grid_DataEntry_Overview.CurrentCell = row.Cells(COLUMN_VALUE)
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            ' The field-name cell, not the value cell, is passed as the sender to
                            ' the image selection routine.
                            SelectImage_DataEntry_Overview(row.Cells(COLUMN_FIELD_NAME), New EventArgs)
                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString()
                            SetAcquireVisible(False)
                            If grid_DataEntry_Overview.CurrentCell IsNot row.Cells(COLUMN_VALUE) Then
                                grid_DataEntry_Overview.CurrentCell = row.Cells(COLUMN_VALUE)
                            End If
                            FieldIndex = -1
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Errors are traced and swallowed, so a failing row change never escapes the event
            ' handler.
            Trace.TraceError(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Scans the grid's child controls for the first one whose runtime type name equals
    ''' SCROLLBAR_TYPE_NAME. It returns that control's visibility and passes its width back through
    ''' width even when it is hidden. When there is no match it returns False and leaves width
    ''' unchanged.
    ''' </summary>
    Private Function TryFindControlTag(ByRef g As Xceed.Grid.GridControl, Optional ByRef width As Integer = 0) As Boolean
        For Each c As Control In g.Controls
            If c.GetType().Name = SCROLLBAR_TYPE_NAME Then
                width = c.Width
                Return c.Visible
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Save and Cancel both only close the form here.
    ''' </summary>
    Private Sub OnSaveClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub OnCancelClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Splits the grid width between the editor-type column and the value column, keeping 4 pixels
    ''' and the scrollbar width aside. For example, with width 400 and scrollbar 17: typeWidth =
    ''' Min((400-2-17)\2 = 190, fitted width 120) = 120, and valueWidth = 400-120-4-17 = 259.
    ''' </summary>
    Private Sub FitColumnWidths()
        ' Nothing is resized while the splash is shown.
        If IsSplashShown Then
            Return
        End If

        Dim scrollWidth As Integer
        Try
            ' Lets pending messages run so the scrollbar's visibility and width are current before
            ' they are measured.
            System.Windows.Forms.Application.DoEvents()
            Dim found As Boolean = TryFindControlTag(grid_DataEntry_Overview, scrollWidth)
            ' A hidden scrollbar still reports its width, so on tab 2 the width is forced to 0
            ' when none is visible; on other tabs a hidden scrollbar's width is still subtracted.
            If Not found AndAlso tabMain.SelectedIndex = 2 Then
                scrollWidth = 0
            End If

            Dim typeColumn As Xceed.Grid.Column = grid_DataEntry_Overview.Columns(COLUMN_EDITOR_TYPE)
            Dim valueColumn As Xceed.Grid.Column = grid_DataEntry_Overview.Columns(COLUMN_VALUE)
            ' Widths are only reassigned when their sum differs from the target, so repeated calls
            ' with an unchanged layout do nothing.
            If typeColumn IsNot Nothing AndAlso valueColumn IsNot Nothing AndAlso typeColumn.Width + valueColumn.Width <> grid_DataEntry_Overview.Width - 4 - scrollWidth Then
                Dim typeWidth As Integer = Math.Min((grid_DataEntry_Overview.Width - 2 - scrollWidth) \ 2, typeColumn.GetFittedWidth())
                Dim valueWidth As Integer = grid_DataEntry_Overview.Width - typeWidth - 4 - scrollWidth
                ' If either computed width falls below its column's minimum, both columns keep
                ' their current widths.
                If typeWidth >= typeColumn.MinimumWidth AndAlso valueWidth >= valueColumn.MinimumWidth Then
                    typeColumn.Width = typeWidth
                    valueColumn.Width = valueWidth
                End If
            End If
            Return
        Catch ex As Exception
            ' Only the exception message is traced, and resizing errors never reach the caller.
            Trace.TraceError(FIT_COLUMNS_ERROR_FORMAT, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On Windows NT 5.1 and later, the selected tab page is invalidated before the whole form is
    ''' refreshed; on older systems only the refresh runs.
    ''' </summary>
    Private Sub OnSplitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs)
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version >= New Version(5, 1) Then
            tabMain.SelectedTab.Invalidate()
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Same repaint handling as for a finished splitter move, applied while dragging.
    ''' </summary>
    Private Sub OnSplitterDragged(ByVal sender As Object, ByVal e As SplitterEventArgs)
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version >= New Version(5, 1) Then
            tabMain.SelectedTab.Invalidate()
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' The Refresh button stays disabled while RefreshRecords runs synchronously.
    ''' </summary>
    Private Sub OnRefreshClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        btnRefresh.Enabled = False
        SetAcquireVisible(False)
        RefreshRecords()
        btnRefresh.Enabled = True
    End Sub

    Private Sub OnPrintRequested(ByVal sender As Object, ByVal e As System.EventArgs)
        SetAcquireVisible(False)
        PrintRecords()
    End Sub

    Private Sub OnDeleteRequested(ByVal sender As Object, ByVal e As System.EventArgs)
        SetAcquireVisible(False)
        DeleteRecords()
    End Sub

    ''' <summary>
    ''' Re-evaluates control states each time the form is activated.
    ''' </summary>
    Private Sub OnFormActivated(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateFormState()
    End Sub

#End Region

#Region " CheckEnvironment() "
    ''' <summary>
    ''' Returns False when no assemblies are present, after logging to the event log and showing a
    ''' message box. A Win32Exception is logged, and it returns False only for native error 1722
    ''' when the user picks Cancel. Otherwise it returns True, and any other exception type reaches
    ''' the caller.
    ''' </summary>
    Private Shared Function CheckEnvironment() As Boolean
        Try
            If Assemblies.Count = 0 Then
                MainMenuControl.EventLog.WriteEntry(ASSEMBLIES_NOT_PRESENT)
                MsgBox(ASSEMBLIES_NOT_PRESENT_MESSAGE, MsgBoxStyle.OkOnly, ASSEMBLIES_NOT_PRESENT_TITLE)
                Return False
            End If
        Catch ex As Win32Exception
            MainMenuControl.EventLog.WriteEntry(ex.Message)

            If ex.NativeErrorCode = 1722 AndAlso MsgBox(WMI_SERVICE_RPC & Environment.NewLine & RESTART_COMPUTER & ex.Message, MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, MORE_INFO) = MsgBoxResult.Cancel Then
                Return False
            End If
        End Try
        Return True
    End Function

#End Region

#Region " SetAcquireVisible() "
    ''' <summary>
    ''' Shows or closes the image-acquisition window and sets its Browse, Crop and Delete buttons.
    ''' The Static locals belong to this form instance and keep their values between calls.
    ''' TriState.UseDefault leaves a stored flag as it was. For example, calling it with fCrop set
    ''' to TriState.False keeps Crop disabled on every later show until TriState.True is passed.
    ''' </summary>
    Private Sub SetAcquireVisible(ByVal fShow As Boolean, _
                Optional ByVal fCrop As TriState = TriState.UseDefault, _
                Optional ByVal fDelete As TriState = TriState.UseDefault, _
                Optional ByVal fBrowse As TriState = TriState.UseDefault)

        Static acquireForm As AcquireImage
        Static _browseEnabled As Boolean = True
        Static _cropEnabled As Boolean = True
        Static _deleteEnabled As Boolean = True

        Try
            If fBrowse = TriState.True Then
                _browseEnabled = True
            ElseIf fBrowse = TriState.False Then
                _browseEnabled = False
            End If

            If fCrop = TriState.True Then
                _cropEnabled = True
            ElseIf fCrop = TriState.False Then
                _cropEnabled = False
            End If

            If fDelete = TriState.True Then
                _deleteEnabled = True
            ElseIf fDelete = TriState.False Then
                _deleteEnabled = False
            End If

            If fShow Then
                ' The window is created once and its five events are wired to form methods only at
                ' creation, so repeated shows never attach duplicate handlers.
                If acquireForm Is Nothing Then
                    acquireForm = New AcquireImage()

                    AddHandler acquireForm.OnAcquire, AddressOf StartImageAcquisition

                    AddHandler acquireForm.OnBrowse, AddressOf OpenFile

                    AddHandler acquireForm.OnCrop, AddressOf UpdateCardLayout

                    AddHandler acquireForm.OnDelete, AddressOf ConfirmAndSaveRows

                    AddHandler acquireForm.OnExit, AddressOf RefreshWithoutRedraw

                End If

                ' The stored flags are applied on every show, including when the window is already
                ' open.
                acquireForm.btnBrowse.Enabled = _browseEnabled
                acquireForm.btnCrop.Enabled = _cropEnabled
                acquireForm.btnDelete.Enabled = _deleteEnabled

                ' A hidden window is shown; a visible one is only brought to the front.
                If Not acquireForm.Visible Then
                    acquireForm.Show()
                    Return
                End If
                acquireForm.BringToFront()
                Return
            End If

            ' Hiding closes the window and drops the reference, so the next show builds a new
            ' window with fresh handlers, while the button flags persist.
            If Not acquireForm Is Nothing Then
                acquireForm.Close()
                acquireForm = Nothing
            End If
        Catch ex As Exception
            ' Any failure closes and discards the window, and the exception is swallowed.
            If Not acquireForm Is Nothing Then
                acquireForm.Close()
                acquireForm = Nothing
            End If
        End Try
    End Sub
#End Region

#Region " ApplyCardTypeAction() "
    ''' <summary>
    ''' Closes the acquisition window and stops if CanProceed fails. Otherwise it dispatches on the
    ''' preview's card type: the prefix check runs first, so a type whose name starts with
    ''' CARD_TYPE_PREFIX takes the document path before the Badge, DualBadge or Visitor comparisons.
    ''' An unmatched type only hides the form's control box.
    ''' </summary>
    Private Sub ApplyCardTypeAction()
        SetAcquireVisible(False)
        If Not CanProceed() Then
            Return
        End If

        If cardPreview.CardType.ToString().StartsWith(CARD_TYPE_PREFIX) Then
            ProcessDocumentCard()
        ElseIf cardPreview.CardType = WeldeVik.Controls.CardType.Badge OrElse cardPreview.CardType = WeldeVik.Controls.CardType.DualBadge Then
            ProcessBadgeCard()
        ElseIf cardPreview.CardType = WeldeVik.Controls.CardType.Visitor Then
            ProcessVisitorCard()
        Else
            Me.ControlBox = False
        End If
    End Sub
#End Region

#Region " LoadGridData() "

    ''' <summary>
    ''' Rebuilds the record index from the Records table, but only when a dataset exists, tab 2 is
    ''' selected and the table has rows. The selector text picks a filter, the matching rows are
    ''' imported one by one, and the detail controls are disabled when the selection no longer
    ''' matches the record in the data-entry grid.
    ''' </summary>
    Private Sub LoadGridData(ByVal sender As Object, ByVal e As EventArgs)
        Dim showProgress As Boolean = False
        Try
            If _dataSet Is Nothing Then
                Return
            End If

            If tabMain.SelectedIndex <> 2 OrElse _dataSet.Tables(DataNames.Records).Rows.Count = 0 Then
                Return
            End If

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Dim dtCardInfo As DataTable = _dataSet.Tables(DataNames.Records)
            Dim dtCardInfo_Fields As DataTable = _dataSet.Tables(FIELDS_TABLE)
            ' The filtered and sorted field descriptors are used both to build the image filters
            ' below and by ImportRow for each record.
            Dim dtCardInfo_Rows() As DataRow = dtCardInfo_Fields.Select(FIELDS_FILTER, FIELDS_SORT)

            Dim drv() As DataRow

            Select Case comboCitizenSelector.Text
                Case SELECTOR_ALL
                    drv = dtCardInfo.Select()
                Case SELECTOR_FILTERED
                    drv = dtCardInfo.Select(RECORDS_FILTER)
                Case SELECTOR_WITH_IMAGE
                    Dim sDelimited As New StringBuilder(200)
                    ' Adds one clause per Image-type field, joined with FILTER_JOIN, so two image
                    ' fields give two clauses around one separator.
                    For Each d As DataRow In dtCardInfo_Rows
                        If CStr(d.Item(COLUMN_DataTypes)) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                            If sDelimited.Length > 0 Then
                                sDelimited.Append(FILTER_JOIN)
                            End If
                            sDelimited.Append(IMAGE_FILTER_START & CStr(d.Item(COLUMN_DATABASE_COLUMN_NAME)) & IMAGE_FILTER_MIDDLE & CStr(d.Item(COLUMN_DATABASE_COLUMN_NAME)) & IMAGE_FILTER_END)
                        End If
                    Next
                    drv = dtCardInfo.Select(sDelimited.ToString())
                Case SELECTOR_WITHOUT_IMAGE
                    Dim sDelimited As New StringBuilder(200)
                    For Each d As DataRow In dtCardInfo_Rows
                        If CStr(d.Item(COLUMN_DataTypes)) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                            If sDelimited.Length > 0 Then
                                sDelimited.Append(FILTER_JOIN)
                            End If
                            sDelimited.Append(NO_IMAGE_FILTER_START & CStr(d.Item(COLUMN_DATABASE_COLUMN_NAME)) & NO_IMAGE_FILTER_END)
                        End If
                    Next
                    drv = dtCardInfo.Select(sDelimited.ToString())
                ' Collects every combo item that is not one of the five fixed selectors. For
                ' example, items "A" and "B" give IN_FILTER_START, QUOTE A QUOTE, LIST_SEPARATOR,
                ' QUOTE B QUOTE, IN_FILTER_END and then OTHER_FILTER_SUFFIX. With no such items,
                ' all rows are taken.
                Case SELECTOR_OTHER
                    Dim sCombinedLiterals As String = ""
                    For Each item As Object In comboCitizenSelector.Items
                        Select Case CStr(item)
                            Case SELECTOR_ALL, SELECTOR_FILTERED, SELECTOR_WITH_IMAGE, SELECTOR_WITHOUT_IMAGE, SELECTOR_OTHER
                            Case Else
                                If sCombinedLiterals.Length > 0 Then
                                    sCombinedLiterals = sCombinedLiterals & LIST_SEPARATOR
                                End If
                                sCombinedLiterals = sCombinedLiterals & QUOTE & CStr(item) & QUOTE
                        End Select
                    Next

                    If sCombinedLiterals.Length > 0 Then
                        sCombinedLiterals = IN_FILTER_START & sCombinedLiterals & IN_FILTER_END
                        sCombinedLiterals = sCombinedLiterals & OTHER_FILTER_SUFFIX
                        drv = dtCardInfo.Select(sCombinedLiterals)
                    Else
                        drv = dtCardInfo.Select()
                    End If
                Case Else
                    ' Any other text is matched as a literal value, with single quotes doubled so
                    ' the filter expression stays valid; O'Neil becomes O''Neil.
                    drv = dtCardInfo.Select(SELECTOR_FILTER_START & comboCitizenSelector.Text.Replace("'", "''") & QUOTE)
            End Select

            ' Skips the rebuild when every record was selected and the index already holds that
            ' many rows.
            If drv.Length = dtCardInfo.Rows.Count AndAlso drv.Length = gridCitizensIndex.DataRows.Count Then
                Return
            End If

            ' A progress popup is only offered above 1000 rows, and showProgress records whether
            ' it actually appeared.
            If drv.Length > 1000 Then
                showProgress = PopupProgress.Show(PROGRESS_TITLE, String.Format(PROGRESS_FORMAT, PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Current), PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Maximum)), drv.Length, PopupProgress.ProgressMode.Normal, False, Me)
            End If

            gridCitizensIndex.BeginInit()
            gridCitizensIndex.Tag = TAG_LOADING

            ' Unsaved edits are saved before anything is cleared. The data-entry grid is then
            ' detached from its record, its editors and cell events are released, and only after
            ' that are the index rows removed.
            If gridCitizensIndex.DataRows.Count > 0 Then
                If HasUnsavedChanges Then
                    SaveCurrentRecord()
                End If

                grid_DataEntry_Overview.Tag = Nothing
                RefreshEditors(Nothing)
                grid_DataEntry_Overview.DataRows.Clear()
                HookCellEvents(Nothing)
                gridCitizensIndex.DataRows.Clear()
            End If

            For abc As Int32 = 0 To drv.Length - 1

                ' Messages are pumped for every row; the popup is updated only every 100 rows (0,
                ' 100, 200 and so on).
                System.Windows.Forms.Application.DoEvents()

                If showProgress AndAlso abc Mod 100 = 0 Then
                    PopupProgress.Update(abc, String.Empty)
                End If
                ImportRow(Me, drv(abc), dtCardInfo_Rows)
            Next

            If showProgress Then
                PopupProgress.Done(PROGRESS_DONE, String.Empty)
            End If

            ' The style sheet is applied before EndInit, and the loading tag is cleared only after
            ' initialization ends.
            gridCitizensIndex.ApplyStyleSheet(_gridStyleSheet)
            gridCitizensIndex.EndInit()
            gridCitizensIndex.Tag = Nothing

            ' If no index row is selected, or the data-entry grid is not bound to the selected
            ' row's record ID, the selection is cleared and the preview, edit button, details
            ' group and menus are disabled.
            If gridCitizensIndex.SelectedRows.Count = 0 OrElse grid_DataEntry_Overview.Tag Is Nothing OrElse CStr(CType(gridCitizensIndex.SelectedRows(0), Xceed.Grid.DataRow).Cells(COLUMN_RECORD_ID).Value) <> CStr(grid_DataEntry_Overview.Tag) Then
                gridCitizensIndex.SelectedRows.Clear()
                cardPreview.Clear()
                cardPreview.Record = Nothing
                cardPreview.Enabled = False
                ' The edit button's Tag is set to False only in design mode.
                If IsDesignMode Then
                    btnEditRecord.Tag = False
                End If
                btnEditRecord.Enabled = False
                grpRecordDetails.Enabled = False
                mnuPrint.Enabled = False
                mnuExport.Enabled = False
                mnuDelete.Enabled = False
            End If

            If showProgress Then
                PopupProgress.Hide(String.Empty)
                showProgress = False
            End If
            Return
        Catch ex As Exception
            ' Errors are passed to the caller; the Finally block still runs first.
            Throw ex
        Finally
            ' The status panel shows the loaded row count against the total records on every exit
            ' path. The cursor is reset here, and a popup left open by an error is hidden.
            If _dataSet IsNot Nothing AndAlso _dataSet.Tables.Contains(DataNames.Records) Then
                statusPanelRecords.Text = String.Format(RECORD_COUNT_FORMAT, gridCitizensIndex.DataRows.Count, _dataSet.Tables(DataNames.Records).Rows.Count)
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Default
            If showProgress Then
                PopupProgress.Hide(String.Empty)
                showProgress = False
            End If
        End Try
    End Sub
#End Region
End Class
