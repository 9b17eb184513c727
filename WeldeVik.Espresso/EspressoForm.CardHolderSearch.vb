' Handles card-holder record browsing on the form: it switches the card view mode through radio
' buttons and a cycling button menu, searches the records grid by free text or by a single
' keystroke, and fills the static and dynamic field list boxes either with a fixed default set or
' from a DataSet. The text search and the keystroke search use the same wrap-around scan. It
' starts one row after the first selected row, steps through DataRows back to 0 after the last
' one, and stops on returning to the start. On a match it clears the selection, scrolls, and
' selects the matched row. The search box keeps its placeholder text in its Tag: ResetSearch
' clears it on entry, RestorePlaceholderIfEmpty writes it back when the box is empty, and FindNext
' ignores text equal to it.
#Region "Imports"

Imports Xceed.Grid

Imports WeldeVik.Controls

#End Region

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Form Code"

    ''' <summary>
    ''' Advances a button's context menu to the item after the first checked one by clicking it,
    ''' wrapping from the last item to the first. For example, with three items and item 2 checked,
    ''' item 0 is clicked. If no item is checked, nothing happens. The sender must be a Button, or
    ''' DirectCast throws.
    ''' </summary>
    Private Sub CycleCheckedMenuItem(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sb As Button = DirectCast(sender, Button)

        Dim mi As MenuItem
        For Each mi In sb.ContextMenu.MenuItems
            If mi.Checked Then
                If mi.Index = (sb.ContextMenu.MenuItems.Count - 1) Then
                    sb.ContextMenu.MenuItems(0).PerformClick()
                    Return
                End If

                sb.ContextMenu.MenuItems(mi.Index + 1).PerformClick()
                Return
            End If
        Next mi
    End Sub

    ''' <summary>
    ''' Shared by the view-mode radio buttons and runs for a button whether it became checked or
    ''' unchecked. Only the checked button changes the view; the unchecked one just gets its normal
    ''' colour back.
    ''' </summary>
    Private Sub OnViewModeChecked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        Dim rb As RadioButton = DirectCast(sender, RadioButton)
        If rb.Checked Then
            rb.BackColor = Color.LightSkyBlue

            ' The view is switched only when the card control has a non-empty FileName or more
            ' than one grid row is selected. Otherwise an information message is shown, unless
            ' _isLoading is set.
            If (cardControl.FileName IsNot Nothing AndAlso cardControl.FileName.Length > 0) OrElse _
                (gridRecords.SelectedRows.Count > 1) Then
                ' With an empty template only the data grid view applies. Setting
                ' radioDataGrid.Checked re-enters this handler for that button, which then
                ' sets the data grid view.
                If cardControl.Template.IsEmpty AndAlso rb IsNot radioDataGrid Then
                    If Not radioDataGrid.Checked Then
                        radioDataGrid.Checked = True
                    End If
                ElseIf rb Is radioText Then
                    cardControl.ViewMode = ViewMode.CardView
                ElseIf rb Is radioDataGrid Then
                    cardControl.ViewMode = ViewMode.DataGridView
                ElseIf rb Is radioImage Then
                    cardControl.ViewMode = ViewMode.ImageView
                End If

                ' Both status captions are refreshed with the card control's RecordIndex after the
                ' view change.
                panelRecordStatus.Text = ResourcesText.GetString(817) & cardControl.RecordIndex.ToString()
                labelRecordStatus.Text = ResourcesText.GetString(818) & cardControl.RecordIndex.ToString()
            ElseIf Not _isLoading Then
                MsgBox(ResourcesText.GetString(773), MsgBoxStyle.Information, Application.ProductName)
            End If
        Else
            ' An unchecked button returns to the default background, so only the active mode stays
            ' highlighted.
            rb.BackColor = Color.PaleGoldenrod
        End If
    End Sub

    ''' <summary>
    ''' Searches every cell of every data row for the text in editSearch, starting after the current
    ''' selection, and selects the first row that matches. With no selection, startIndex keeps its
    ''' default of 0, so the scan starts at the first row.
    ''' </summary>
    Private Sub FindNext(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim startIndex As Integer

        SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        If gridRecords.DataRows.Count = 0 Then Return

        Try
            Dim row As Xceed.Grid.DataRow
            Dim found As Boolean
            Dim index As Integer
            Dim stringToMatch As String
            Dim cell As Cell

            ' Text equal to the Tag is the placeholder and is not searched, and neither is empty
            ' text.
            If editSearch.Text = CStr(editSearch.Tag) OrElse editSearch.Text.Length = 0 Then Return

            ' The uppercased text is wrapped on both sides with resource string 0 and compared
            ' with VB's Like operator. Any *, ?, # or [ the user types therefore acts as a
            ' wildcard rather than a literal character.
            stringToMatch = ResourcesText.GetString(0) & UCase(editSearch.Text) & ResourcesText.GetString(0)
            found = False

            ' The scan starts one row past the first selected row and wraps after the last. With 5
            ' rows, a selection at row 2 starts at 3, and a selection at row 4 starts at 0.
            If gridRecords.SelectedRows.Count > 0 Then
                startIndex = DirectCast(gridRecords.SelectedRows(0), Xceed.Grid.DataRow).Index

                If startIndex < gridRecords.DataRows.Count - 1 Then
                    startIndex += 1
                ElseIf startIndex = gridRecords.DataRows.Count - 1 Then
                    startIndex = 0
                End If
            End If

            Cursor.Current = Cursors.WaitCursor
            index = startIndex
            ' Visits each row once and stops on coming back to startIndex. With 5 rows and
            ' startIndex 3, the order is 3, 4, 0, 1, 2, so the previously selected row is checked
            ' last.
            Do
                row = gridRecords.DataRows(index)

                For Each cell In row.Cells
                    ' Both sides are uppercased, so the match ignores case; a match in any cell of
                    ' the row selects the whole row.
                    If cell.Value IsNot Nothing AndAlso UCase(Convert.ToString(cell.Value)) Like stringToMatch Then
                        gridRecords.SelectedRows.Clear()

                        Try
                            ' Scrolling first to the last data row and then back to the match
                            ' brings the match into view from below. Scrolling exceptions are
                            ' swallowed so the selection still happens.
                            gridRecords.DataRows(gridRecords.DataRows.Count - 1).BringIntoView()
                            row.BringIntoView()
                        Catch myException As Exception
                        End Try

                        gridRecords.SelectedRows.Add(row)
                        found = True
                        Exit Do
                    End If
                Next cell

                If index >= gridRecords.DataRows.Count - 1 Then
                    index = 0
                Else
                    index += 1
                End If
            Loop While index <> startIndex

            ' The not-found message quotes the user's original text, not the uppercased pattern.
            If Not found Then
                MsgBox(ResourcesText.GetString(819) & editSearch.Text & ResourcesText.GetString(820), MsgBoxStyle.Information, ResourcesText.GetString(821))
            End If
        Catch myException As Exception
            ' Any error during the scan is shown as a message rather than raised, and the Finally
            ' block restores the cursor in either case.
            MsgBox(ResourcesText.GetString(822) & myException.Message, MsgBoxStyle.Information, ResourcesText.GetString(823))
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Clears the placeholder so the user can type, or selects the existing search text so typing
    ''' replaces it.
    ''' </summary>
    Private Sub ResetSearch(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        If editSearch.Text = CStr(editSearch.Tag) Then
            editSearch.Text = ""
        Else
            editSearch.SelectAll()
        End If
    End Sub

    Private Sub OnSearchKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Return and F3 both run the search through the search button. SuppressKeyPress keeps the
        ' key from also reaching the text box as a key press.
        If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.F3 Then
            buttonSearchText.PerformClick()
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Puts the placeholder from the Tag back into an empty search box. FindNext and ResetSearch
    ''' recognise the placeholder by comparing the text with the Tag.
    ''' </summary>
    Private Sub RestorePlaceholderIfEmpty(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If editSearch.Text.Length = 0 Then
            editSearch.Text = CStr(editSearch.Tag)
        End If
    End Sub

    Private Sub ApplyGridStyle(ByVal sender As System.Object, ByVal e As System.EventArgs)
        gridRecords.ApplyStyleSheet(_gridStyleSheet)
    End Sub

    Private Sub OnEmptyClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Delete removes the selected rows. An unmodified letter or digit jumps to the next row whose
    ''' first visible column starts with that character, searching with the same wrap-around order
    ''' as FindNext. Any key returns focus to the grid.
    ''' </summary>
    Private Sub OnGridKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim column As Column
        Dim row As Xceed.Grid.DataRow
        Dim startColumnNumber As Integer
        Dim matchFound As Boolean
        Dim index As Integer
        Dim smallestOrderNumber As Integer
        Dim searchValue As String
        Dim startIndex As Integer
        Dim cell As Cell

        If e.KeyCode = Keys.Delete AndAlso gridRecords.SelectedRows.Count > 0 Then
            DeleteSelectedRows()

            e.SuppressKeyPress = True
        ElseIf (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z) OrElse _
                (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) Then
            If e.Modifiers = Keys.None Then
                If gridRecords.DataRows.Count = 0 Then Return

                Cursor.Current = Cursors.WaitCursor

                If gridRecords.SelectedRows.Count > 0 Then
                    startIndex = DirectCast(gridRecords.SelectedRows(0), Xceed.Grid.DataRow).Index

                    If startIndex < gridRecords.DataRows.Count - 1 Then
                        startIndex += 1
                    ElseIf startIndex = gridRecords.DataRows.Count - 1 Then
                        startIndex = 0
                    End If
                End If

                index = startIndex
                ' Finds the visible column with the smallest VisibleIndex, starting from
                ' Columns.Count - 1. With three columns whose VisibleIndex values are 2, 0 and 1,
                ' the second column is chosen. startColumnNumber stays 0 unless some visible
                ' column's VisibleIndex is below Count - 1.
                smallestOrderNumber = gridRecords.Columns.Count - 1

                For Each column In gridRecords.Columns
                    If column.Visible AndAlso smallestOrderNumber > column.VisibleIndex Then
                        smallestOrderNumber = column.VisibleIndex
                        startColumnNumber = column.Index
                    End If
                Next column

                ' For these keys the Keys value equals the character code: Keys.A to Keys.Z are 65
                ' to 90, which are "A" to "Z", and Keys.D0 to Keys.D9 are 48 to 57, which are "0"
                ' to "9". For example, Keys.D7 gives "7".
                searchValue = ChrW(CInt(e.KeyCode)).ToString().ToUpper()
                matchFound = False
                Do
                    row = gridRecords.DataRows(index)
                    cell = row.Cells(startColumnNumber)

                    ' Only the chosen leftmost column is compared, as an uppercase prefix match,
                    ' so a cell "Smith" matches the S key.
                    If cell.Value IsNot Nothing AndAlso Convert.ToString(cell.Value).ToUpper().StartsWith(searchValue) Then
                        gridRecords.SelectedRows.Clear()

                        Try
                            gridRecords.DataRows(gridRecords.DataRows.Count - 1).BringIntoView()
                            row.BringIntoView()
                        Catch myException As Exception
                        End Try

                        gridRecords.SelectedRows.Add(row)
                        matchFound = True
                        Exit Do
                    End If

                    If index >= gridRecords.DataRows.Count - 1 Then
                        index = 0
                    Else
                        index += 1
                    End If
                Loop While index <> startIndex

                Cursor.Current = Cursors.Default

                ' Suppressing the key press stops the grid from handling the letter or digit
                ' itself after the jump.
                e.SuppressKeyPress = True
            End If
        End If

        gridRecords.Focus()
    End Sub

    ''' <summary>
    ''' Giving the grid focus on mouse down routes later keystrokes to OnGridKeyDown.
    ''' </summary>
    Private Sub OnGridMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        gridRecords.Focus()
    End Sub

    ''' <summary>
    ''' Resets the field editor to a fixed default layout. The merge filter and merge combo are
    ''' cleared, with their Tags matching the cleared text. The move and edit menu items are
    ''' disabled until something is chosen. Four static fields and five dynamic fields are listed
    ''' with order numbers 5 to 8 and 0 to 4. ImageLoaded and DataChanged are both cleared.
    ''' </summary>
    Private Sub BuildFieldLayouts()
        editMergeFilter.Text = ""
        comboMerge.Text = ""

        editMergeFilter.Tag = editMergeFilter.Text
        comboMerge.Tag = comboMerge.Text

        MiFieldDefinitionMoveUp.Enabled = False
        MiFieldDefinitionMoveDown.Enabled = False
        menuItemEdit.Enabled = False

        LbStaticFields.Items.Clear()
        ' BeginUpdate and EndUpdate around the adds keep the list box from redrawing after each
        ' item.
        LbStaticFields.BeginUpdate()

        Dim field As Routines.FieldDescriptor = New Routines.FieldDescriptor(ResourcesText.GetString(824), Routines.FieldDescriptor.FieldDataTypes.Text, True, False, 5)
        LbStaticFields.Items.Add(field)
        field = New Routines.FieldDescriptor(ResourcesText.GetString(825), Routines.FieldDescriptor.FieldDataTypes.Image, True, False, 6)
        LbStaticFields.Items.Add(field)
        field = New Routines.FieldDescriptor(ResourcesText.GetString(826), Routines.FieldDescriptor.FieldDataTypes.Image, True, False, 7)
        LbStaticFields.Items.Add(field)
        field = New Routines.FieldDescriptor(ResourcesText.GetString(827), Routines.FieldDescriptor.FieldDataTypes.Text, True, False, 8)
        LbStaticFields.Items.Add(field)

        LbStaticFields.EndUpdate()

        LbDynamicFields.Items.Clear()
        LbDynamicFields.BeginUpdate()

        field = New Routines.FieldDescriptor(ResourcesText.GetString(747), Routines.FieldDescriptor.FieldDataTypes.Text, False, False, 0)
        LbDynamicFields.Items.Add(field)
        ' This is the only default dynamic field created with the fourth constructor argument set
        ' to True.
        field = New Routines.FieldDescriptor(ResourcesText.GetString(746), Routines.FieldDescriptor.FieldDataTypes.Text, False, True, 1)
        LbDynamicFields.Items.Add(field)
        field = New Routines.FieldDescriptor(ResourcesText.GetString(705), Routines.FieldDescriptor.FieldDataTypes.Text, False, False, 2)
        LbDynamicFields.Items.Add(field)
        field = New Routines.FieldDescriptor(ResourcesText.GetString(828), Routines.FieldDescriptor.FieldDataTypes.BarCode, False, False, 3)
        LbDynamicFields.Items.Add(field)
        field = New Routines.FieldDescriptor(ResourcesText.GetString(829), Routines.FieldDescriptor.FieldDataTypes.Image, False, False, 4)
        LbDynamicFields.Items.Add(field)

        LbDynamicFields.EndUpdate()

        ImageLoaded = False
        DataChanged = False
    End Sub

    ''' <summary>
    ''' Rebuilds both field lists from a DataSet. Static fields come from the columns of the merge
    ''' table, and dynamic fields come from the rows of the root table. Errors propagate to the
    ''' caller; the Finally block still disposes the tables it used and resets the flags.
    ''' </summary>
    Private Sub LoadFieldsFromDataSet(ByRef dataSet As DataSet)
        editMergeFilter.Text = ""
        editMergeFilter.Tag = editMergeFilter.Text
        comboMerge.Text = ""
        comboMerge.Tag = comboMerge.Text

        MiFieldDefinitionMoveUp.Enabled = False
        MiFieldDefinitionMoveDown.Enabled = False
        menuItemEdit.Enabled = False

        Dim field As Routines.FieldDescriptor
        Dim column As DataColumn
        Dim layoutTable As DataTable = Nothing
        Dim rootTable As DataTable
        Dim mergeTable As DataTable = Nothing
        Dim itemIndex As Integer
        Dim layoutRow As System.Data.DataRow
        Dim layoutRows As System.Data.DataRow()
        Dim mergeCodeRows As System.Data.DataRow()

        Try
            LbStaticFields.Items.Clear()

            mergeTable = dataSet.Tables(ResourcesText.GetString(202))
            rootTable = dataSet.Tables(ResourcesText.GetString(194))

            LbStaticFields.BeginUpdate()

            ' Every merge-table column except the one named by resource 195 becomes a static
            ' field, but only if the root table has a row for it. That row's type column is parsed
            ' by Enum.Parse, which throws on a name that is not in FieldDataTypes. A type that no
            ' Case matches adds nothing.
            For Each column In mergeTable.Columns
                If column.ColumnName <> ResourcesText.GetString(195) Then
                    mergeCodeRows = rootTable.Select(ResourcesText.GetString(830) & column.ColumnName & ResourcesText.GetString(228))
                    If mergeCodeRows.Length > 0 Then

                        Select Case DirectCast([Enum].Parse(GetType(Routines.FieldDescriptor.FieldDataTypes), CStr(mergeCodeRows(0)(ResourcesText.GetString(198)))), Routines.FieldDescriptor.FieldDataTypes)
                            Case Routines.FieldDescriptor.FieldDataTypes.Text
                                field = New Routines.FieldDescriptor(column.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Text, True, False, 0)

                                ' The caption comes from the first merge-table row when there is
                                ' one and the value is not DBNull. Otherwise the field keeps the
                                ' caption the constructor gave it.
                                If mergeTable.Rows.Count > 0 AndAlso Not IsDBNull(mergeTable.Rows(0)(column.ColumnName)) Then
                                    field.Caption = CStr(mergeTable.Rows(0)(column.ColumnName))
                                End If

                                itemIndex = LbStaticFields.Items.Add(field)
                            Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                                field = New Routines.FieldDescriptor(column.ColumnName, Routines.FieldDescriptor.FieldDataTypes.BarCode, True, False, 0)

                                If mergeTable.Rows.Count > 0 AndAlso Not IsDBNull(mergeTable.Rows(0)(column.ColumnName)) Then
                                    field.Caption = CStr(mergeTable.Rows(0)(column.ColumnName))
                                End If

                                itemIndex = LbStaticFields.Items.Add(field)
                            Case Routines.FieldDescriptor.FieldDataTypes.Image
                                field = New Routines.FieldDescriptor(column.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Image, True, False, 0)

                                If mergeTable.Rows.Count > 0 AndAlso Not IsDBNull(mergeTable.Rows(0)(column.ColumnName)) Then
                                    field.Caption = CStr(mergeTable.Rows(0)(column.ColumnName))
                                End If

                                itemIndex = LbStaticFields.Items.Add(field)
                            Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                                field = New Routines.FieldDescriptor(column.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Conditional, True, False, 0)

                                If mergeTable.Rows.Count > 0 AndAlso Not IsDBNull(mergeTable.Rows(0)(column.ColumnName)) Then
                                    field.Caption = CStr(mergeTable.Rows(0)(column.ColumnName))
                                End If

                                ' Conditional fields also get their selectable items from
                                ' GetMergeValue, looked up by the field name.
                                field.Items = GetMergeValue(field.Name)
                                itemIndex = LbStaticFields.Items.Add(field)
                        End Select

                    End If
                End If
            Next column

            LbStaticFields.EndUpdate()
            column = Nothing

            LbDynamicFields.Items.Clear()
            layoutTable = dataSet.Tables(ResourcesText.GetString(203))
            LbDynamicFields.BeginUpdate()

            ' Root-table rows are taken through a filter and sort order, both from resources, so
            ' dynamic fields are added in that sorted order. Each field takes its name, its
            ' True/False flag and its order number from three columns of the row. A DBNull in the
            ' flag or order column makes CBool or CInt throw.
            layoutRows = rootTable.Select(ResourcesText.GetString(790), ResourcesText.GetString(791))
            For Each layoutRow In layoutRows
                Select Case DirectCast([Enum].Parse(GetType(Routines.FieldDescriptor.FieldDataTypes), CStr(layoutRow(ResourcesText.GetString(198)))), Routines.FieldDescriptor.FieldDataTypes)
                    Case Routines.FieldDescriptor.FieldDataTypes.Text
                        field = New Routines.FieldDescriptor(CStr(layoutRow(ResourcesText.GetString(196))), Routines.FieldDescriptor.FieldDataTypes.Text, False, CBool(layoutRow(ResourcesText.GetString(201))), CInt(layoutRow(ResourcesText.GetString(200))))
                        itemIndex = LbDynamicFields.Items.Add(field)
                    Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                        field = New Routines.FieldDescriptor(CStr(layoutRow(ResourcesText.GetString(196))), Routines.FieldDescriptor.FieldDataTypes.BarCode, False, CBool(layoutRow(ResourcesText.GetString(201))), CInt(layoutRow(ResourcesText.GetString(200))))
                        itemIndex = LbDynamicFields.Items.Add(field)
                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        field = New Routines.FieldDescriptor(CStr(layoutRow(ResourcesText.GetString(196))), Routines.FieldDescriptor.FieldDataTypes.Image, False, CBool(layoutRow(ResourcesText.GetString(201))), CInt(layoutRow(ResourcesText.GetString(200))))
                        itemIndex = LbDynamicFields.Items.Add(field)
                    Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                        field = New Routines.FieldDescriptor(CStr(layoutRow(ResourcesText.GetString(196))), Routines.FieldDescriptor.FieldDataTypes.Conditional, False, CBool(layoutRow(ResourcesText.GetString(201))), CInt(layoutRow(ResourcesText.GetString(200))))
                        field.Items = GetMergeValue(field.Name)
                        itemIndex = LbDynamicFields.Items.Add(field)
                End Select
            Next layoutRow

            LbDynamicFields.EndUpdate()
            layoutRows = Nothing
            layoutRow = Nothing
        Catch myException As Exception
            Throw myException
        Finally
            ' Runs on success and on failure. It disposes the merge and layout tables obtained
            ' from the DataSet, then clears ImageLoaded and DataChanged so the freshly loaded
            ' layout counts as unchanged.
            If mergeTable IsNot Nothing Then
                mergeTable.Dispose()
                mergeTable = Nothing
            End If
            If layoutTable IsNot Nothing Then
                layoutTable.Dispose()
                layoutTable = Nothing
            End If

            ImageLoaded = False
            DataChanged = False
        End Try
    End Sub

#End Region

End Class
