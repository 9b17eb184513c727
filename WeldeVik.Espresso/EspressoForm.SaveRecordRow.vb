' Writes the field values edited in gridEdit back into a row of the Records table, then mirrors
' that row into the parent grid gridParent. SaveCurrentRow handles two cases. It updates the
' Records row whose ___cloid equals the id in gridEdit.Tag, or it builds and adds a new row when
' the tag is not a usable id. It then stores the row's id back in the tag, rebuilds and rebinds
' the current card, and calls InsertRowIntoGrid to show and select the row. ApplyRowValues,
' MergeRowIntoGrid and InsertRowIntoGrid each fill one grid row from a Records row, walking
' template field rows whose chdcls value names the column to copy. ApplyRowValues always adds a
' new grid row, while the other two first look for a grid row with the same record id. When the
' copied values hold no text, each of the three deletes the Records row, removes the grid row and
' returns -1.
#Region "Imports Statements"

Imports System.Runtime.InteropServices

Imports EspressoLib

#End Region

Partial Public Class EspressoForm
    Inherits Form


#Region "Public Variables"

#End Region

#Region "Private Methods Parent Grid"



    ''' <summary>
    ''' Returns the grid index of the saved row. It returns -1 when InsertRowIntoGrid drops the
    ''' record as empty, and 0 when a new record has no changes or when the save, refresh or select
    ''' step fails.
    ''' </summary>
    Private Function SaveCurrentRow() As Integer

        Dim currentValue As String
        Dim record As DataRow
        Dim gridRow As Xceed.Grid.DataRow
        Dim items As DataRow()
        Dim changed As Boolean
        Dim fieldValue As String
        Dim rowIndex As Integer

        ' Example: a Tag of "12" passes and selects the Records row with ___cloid=12, while
        ' Nothing, non-numeric text or -1 falls through to the new-record branch.
        If (gridEdit.Tag IsNot Nothing) AndAlso IsNumeric(gridEdit.Tag) AndAlso (CInt(gridEdit.Tag) > -1) Then

            ' Select returns an array, and (0) throws outside any Try here when no Records row has
            ' that id, so the tag must name an existing row.
            record = _dataSet.Tables(DataNames.Records).Select("___cloid=" & CStr(CInt(gridEdit.Tag)))(0)

            ' Each gridEdit row stands for one field: clocurloc holds the Records column name,
            ' clocurhd the text value, and clocurrev the value stored for image fields.
            For Each gridRow In gridEdit.DataRows

                ' The Try sits inside the loop, so a field that fails is reported and the
                ' remaining fields are still written.
                Try

                    ' A grid row whose clocurloc is DataNames.CardNameField maps to the ColumnNames.CardName column, not to a
                    ' column named by clocurloc, so Continue For skips the generic handling
                    ' below.
                    If CStr(gridRow.Cells("clocurloc").Value) = DataNames.CardNameField Then

                        ' Convert.ToString turns a DBNull column into an empty string, so DBNull
                        ' and "" compare equal and only a real difference leads to an assignment.
                        If gridRow.Cells("clocurhd").Value IsNot Nothing AndAlso _
                                    Convert.ToString(record(ColumnNames.CardName)) <> CStr(gridRow.Cells("clocurhd").Value) Then

                            record(ColumnNames.CardName) = CStr(gridRow.Cells("clocurhd").Value)

                        ElseIf gridRow.Cells("clocurhd").Value Is Nothing AndAlso _
                                    Len(Convert.ToString(record(ColumnNames.CardName))) > 0 Then

                            record(ColumnNames.CardName) = ""

                        End If

                        Continue For

                    End If

                    ' The matching TemplateFields row decides whether the field is an image; with
                    ' no match, the field is handled as text.
                    items = _dataSet.Tables(DataNames.TemplateFields).Select(DataNames.FieldNameIs & CStr(gridRow.Cells("clocurloc").Value) & DataNames.Quote)

                    If (items.Length > 0) AndAlso _
                            (CStr(items(0)(ColumnNames.FieldDataType)) = CStr(Routines.FieldDescriptor.FieldDataTypes.Image)) Then

                        ' Image fields take their value from clocurrev rather than from clocurhd.
                        If gridRow.Cells("clocurrev").Value IsNot Nothing Then

                            currentValue = CStr(gridRow.Cells("clocurrev").Value)

                        End If

                        If Convert.ToString(record(CStr(gridRow.Cells("clocurloc").Value))) <> currentValue Then

                            record(CStr(gridRow.Cells("clocurloc").Value)) = currentValue

                        End If

                    ElseIf (gridRow.Cells("clocurhd").Value IsNot Nothing) AndAlso _
                            (Convert.ToString(record(CStr(gridRow.Cells("clocurloc").Value))) <> CStr(gridRow.Cells("clocurhd").Value)) Then

                        ' For a non-image field, a non-null clocurhd that differs from the stored
                        ' text replaces it.
                        record(CStr(gridRow.Cells("clocurloc").Value)) = CStr(gridRow.Cells("clocurhd").Value)

                    ElseIf (gridRow.Cells("clocurhd").Value Is Nothing) AndAlso _
                            (Len(Convert.ToString(record(CStr(gridRow.Cells("clocurloc").Value)))) > 0) Then

                        ' A null clocurhd clears a column that held text, writing an empty string
                        ' rather than DBNull.
                        record(CStr(gridRow.Cells("clocurloc").Value)) = ""

                    End If

                Catch ex As Exception

                    Routines.ShowError(New ApplicationException(String.Concat("Unable to update the field ", gridRow.Cells("clocurloc").Value), ex), True, False, True)

                End Try

            Next

        Else

            ' NewRow gives a Detached row that follows the table's schema; it joins the table only
            ' at the Rows.Add step further down.
            record = _dataSet.Tables(DataNames.Records).NewRow()
            changed = False

            For Each gridRow In gridEdit.DataRows

                Try

                    ' Rows with null or empty clocurhd are skipped, so even an image field is
                    ' written only when its clocurhd has text, although the stored value comes
                    ' from clocurrev.
                    If (gridRow.Cells("clocurhd").Value IsNot Nothing) AndAlso _
                            (Len(CStr(gridRow.Cells("clocurhd").Value)) > 0) Then

                        If CStr(gridRow.Cells("clocurloc").Value) = DataNames.CardNameField Then

                            ' Setting ColumnNames.CardName does not set changed, so a new record holding
                            ' only this value is discarded below.
                            record(ColumnNames.CardName) = CStr(gridRow.Cells("clocurhd").Value)

                        ElseIf CStr(gridRow.Cells("clocurcol").Value) = CStr(Routines.FieldDescriptor.FieldDataTypes.Image) Then

                            ' Here the image type comes from the row's own clocurcol cell, not
                            ' from the TemplateFields lookup that the existing-record branch uses.
                            fieldValue = CStr(gridRow.Cells("clocurrev").Value)

                            If fieldValue <> Convert.ToString(record(CStr(gridRow.Cells("clocurloc").Value))) Then

                                record(CStr(gridRow.Cells("clocurloc").Value)) = fieldValue
                                changed = True

                            End If

                        ElseIf (Len(CStr(gridRow.Cells("clocurhd").Value)) > 0) AndAlso _
                                CStr(gridRow.Cells("clocurhd").Value) <> Convert.ToString(record(CStr(gridRow.Cells("clocurloc").Value))) Then

                            record(CStr(gridRow.Cells("clocurloc").Value)) = CStr(gridRow.Cells("clocurhd").Value)
                            changed = True

                        End If

                    End If

                Catch ex As Exception

                    Routines.ShowError(New ApplicationException(String.Concat("Unable to read the field ", gridRow.Cells("clocurloc").Value), ex), True, False, True)

                End Try

            Next

            ' Example: if only the card name was typed, changed stays False, so the row is
            ' dropped, the unsaved flag is cleared and 0 is returned.
            If Not changed Then

                record.Delete()
                record = Nothing
                HasUnsavedChanges = False
                Return 0

            End If

        End If

        Try

            ExportFailed = True

            ' Only a new record is still Detached; an existing row already belongs to the table
            ' and needs no add.
            If record.RowState = DataRowState.Detached Then

                _dataSet.Tables(DataNames.Records).Rows.Add(record)

            ElseIf record.RowState = DataRowState.Modified Then

            End If

            HasUnsavedChanges = False

        Catch ex As Exception

            Routines.ShowError(New ApplicationException("Unable to save the record.", ex), True, False, True)
            Return 0

        End Try

        Try

            ' With the record's ColumnNames.RecordId in Tag, the next save takes the existing-record branch
            ' whenever that value is numeric and above -1.
            gridEdit.Tag = record(ColumnNames.RecordId)
            ' GetCurrentCard is read for both calls; the columns are rebuilt before the record is
            ' bound by its id.
            RebuildColumns(GetCurrentCard())
            BindCardRecord(GetCurrentCard(), CInt(record(ColumnNames.RecordId)))

        Catch ex As Exception

            Routines.ShowError(New ApplicationException("Unable to refresh the card.", ex), True, False, True)
            Return 0

        End Try

        Try

            ' InsertRowIntoGrid returns -1 when the record has no text in its template columns,
            ' and in that case it also deletes the record, so nothing is selected below.
            rowIndex = InsertRowIntoGrid(record)

            statusRecords.Text = String.Format("util.GetCloId(btn, arw)", gridParent.DataRows.Count, _dataSet.Tables(DataNames.Records).Rows.Count)

            If rowIndex >= 0 Then

                ' The selection is replaced only when the saved row is not already selected, so
                ' saving the selected row leaves the selection and the buttons untouched.
                If (gridParent.SelectedRows.Count = 0) OrElse Not gridParent.SelectedRows.Contains(gridParent.DataRows(rowIndex)) Then

                    gridParent.SelectedRows.Clear()
                    gridParent.SelectedRows.Add(gridParent.DataRows(rowIndex))

                    ' A failure to scroll the row into view is swallowed, so it cannot stop the
                    ' edit and delete buttons from being enabled.
                    Try

                        gridParent.DataRows(rowIndex).BringIntoView()

                    Catch ex As Exception

                    End Try

                    btnEditRecord.Enabled = True
                    btnDeleteRecord.Enabled = True

                End If

            End If

            ' rowIndex may be -1 here, and it is returned without any change to the selection.
            Return rowIndex

        Catch ex As Exception

            Routines.ShowError(New ApplicationException("Unable to select the record.", ex), True, False, True)
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Always adds a new gridParent row for a Records row and fills it from the template field rows
    ''' passed in fields. It returns the new row's index, or -1 after removing the row when no
    ''' copied column has text. Unlike the other two fill methods, it calls Delete without
    ''' AcceptChanges and sets HasUnsavedChanges to True, so the deletion stays pending in the
    ''' table.
    ''' </summary>
    Private Function ApplyRowValues(ByVal record As DataRow, ByVal fields As DataRow()) As Integer

        Dim cell As Xceed.Grid.DataCell
        Dim gridRow As Xceed.Grid.DataRow = gridParent.DataRows.AddNew()
        Dim field As DataRow
        Dim hasValue As Boolean
        Dim recordId As Integer
        Dim columnName As String

        For Each cell In gridRow.Cells
            AddHandler cell.ValueChanged, AddressOf OnCellValueChanged
            AddHandler cell.MouseDown, AddressOf OnGridMouseDown
        Next

        recordId = CInt(record(ColumnNames.RecordId))
        gridRow.Cells(ColumnNames.RecordId).Value = recordId.ToString()

        hasValue = False

        ' BeginEdit and EndEdit bracket every cell write, including the id, card name and key
        ' cells set after the loop.
        gridRow.BeginEdit()

        For Each field In fields

            columnName = CStr(field("chdcls"))

            Select Case columnName

                ' ColumnNames.RecordId falls through without copying, and its cell is filled after the loop.
                ' ColumnNames.CardName and DataNames.CardKey go into the DataNames.CardNameField and DataNames.KeyCell cells instead. None of these
                ' three count toward hasValue here.
                Case ColumnNames.RecordId

                Case ColumnNames.CardName

                    Continue For

                Case DataNames.CardKey

                    Continue For

                Case Else

                    ' Convert.ToString maps DBNull to an empty string, so a null column shows as
                    ' blank text and does not count toward hasValue.
                    gridRow.Cells(columnName).Value = Convert.ToString(record(columnName))

                    If Not hasValue AndAlso (Len(Convert.ToString(record(columnName))) > 0) Then

                        hasValue = True

                    End If

            End Select

        Next

        gridRow.Cells(ColumnNames.RecordId).Value = CStr(record(ColumnNames.RecordId))
        gridRow.Cells(DataNames.CardNameField).Value = Convert.ToString(record(ColumnNames.CardName))
        gridRow.Cells(DataNames.KeyCell).Value = Convert.ToString(record(DataNames.CardKey))

        AddHandler gridRow.MouseDown, AddressOf OnGridMouseDown

        gridRow.EndEdit()

        ' Example: a record whose template columns are all DBNull leaves hasValue False even when
        ' its card name is set, so the record is dropped.
        If hasValue Then

            Return gridRow.Index

        End If

        record.Delete()

        HasUnsavedChanges = True
        gridParent.DataRows.Remove(gridRow)

        Return -1

    End Function

    ''' <summary>
    ''' Updates the gridParent row that has the same record id, or adds a row when none exists,
    ''' writing only the cells whose text differs from the record. Returns that row's index, or -1
    ''' when the record is empty, after deleting the record, committing the deletion and removing
    ''' the grid row.
    ''' </summary>
    Friend Function MergeRowIntoGrid(ByVal record As DataRow, ByVal fields As DataRow()) As Integer

        Dim gridRow As Xceed.Grid.DataRow
        Dim rowIndex As Integer
        Dim recordId As Integer = CInt(record(ColumnNames.RecordId))
        Dim field As DataRow
        Dim hasValue As Boolean
        Dim columnName As String
        Dim cell As Xceed.Grid.DataCell

        hasValue = False

        rowIndex = -1

        ' gridRow is declared outside the loop, so after Exit For it still refers to the matching
        ' row used by BeginEdit below; when nothing matches, AddNew replaces it.
        For Each gridRow In gridParent.DataRows

            If CInt(gridRow.Cells(ColumnNames.RecordId).Value) = recordId Then

                rowIndex = gridRow.Index

                Exit For

            End If

        Next

        If rowIndex < 0 Then

            gridRow = gridParent.DataRows.AddNew()

            rowIndex = gridRow.Index

            For Each cell In gridRow.Cells

                AddHandler cell.ValueChanged, AddressOf OnCellValueChanged

                AddHandler cell.MouseDown, AddressOf OnGridMouseDown

            Next

        End If

        gridRow.BeginEdit()

        For Each field In fields

            columnName = CStr(field("chdcls"))

            ' This check runs before the Select, so ColumnNames.RecordId, ColumnNames.CardName and DataNames.CardKey also count toward
            ' hasValue in this method, unlike in the other two.
            If Len(Convert.ToString(record(columnName))) > 0 Then

                hasValue = True

            End If

            Select Case columnName

                Case ColumnNames.RecordId

                Case ColumnNames.CardName

                    Continue For

                Case DataNames.CardKey

                    Continue For

                Case Else

                    ' CStr of a Nothing cell is an empty string, so the Is Nothing test is what
                    ' still writes an empty record value into a cell that was never set.
                    If (gridRow.Cells(columnName).Value Is Nothing) OrElse _
                            CStr(gridRow.Cells(columnName).Value) <> Convert.ToString(record(columnName)) Then

                        gridRow.Cells(columnName).Value = Convert.ToString(record(columnName))

                    End If

                    If Not hasValue AndAlso (Len(Convert.ToString(record(columnName))) > 0) Then

                        hasValue = True

                    End If

            End Select

        Next

        gridRow.Cells(ColumnNames.RecordId).Value = CStr(record(ColumnNames.RecordId))
        gridRow.Cells(DataNames.CardNameField).Value = Convert.ToString(record(ColumnNames.CardName))
        gridRow.Cells(DataNames.KeyCell).Value = Convert.ToString(record(DataNames.CardKey))

        AddHandler gridRow.MouseDown, AddressOf OnGridMouseDown

        gridRow.EndEdit()

        If hasValue Then

            Return rowIndex

        End If

        ' Delete detaches an Added row at once and marks any other row Deleted; the AcceptChanges
        ' calls then remove a Deleted row from the table. Table.AcceptChanges also commits every
        ' other pending change in the table, not only this row's.
        record.Delete()

        record.AcceptChanges()
        record.Table.AcceptChanges()

        If rowIndex >= 0 Then

            gridParent.DataRows.Remove(gridRow)

        End If

        Return -1

    End Function

    ''' <summary>
    ''' Shows a saved Records row in gridParent. It reuses the grid row that holds the same record
    ''' id or adds a new one, and returns its index, or -1 when the record is dropped as empty.
    ''' Unlike the other two fill methods, it builds its own field list instead of taking one as a
    ''' parameter.
    ''' </summary>
    Private Function InsertRowIntoGrid(ByVal record As DataRow) As Integer

        Dim gridRow As Xceed.Grid.DataRow
        Dim itemTable As DataTable = _dataSet.Tables(DataNames.TemplateFields)
        Dim fields As DataRow()

        ' The rows with ___cloid=0, ordered by DataNames.FieldOrder, list the columns to fill and their
        ' order.
        fields = itemTable.Select("___cloid=0", DataNames.FieldOrder)

        Dim hasValue As Boolean
        Dim rowIndex As Integer
        Dim recordId As Integer
        Dim field As DataRow
        Dim columnName As String
        Dim cell As Xceed.Grid.DataCell

        recordId = CInt(record(ColumnNames.RecordId))

        hasValue = False
        rowIndex = -1

        ' Selected rows are searched first, and all rows are searched only when no selected row
        ' matches; either search leaves gridRow on the match after Exit For.
        If gridParent.SelectedRows.Count > 0 Then

            For Each gridRow In gridParent.SelectedRows

                If CInt(gridRow.Cells(ColumnNames.RecordId).Value) = recordId Then

                    rowIndex = gridRow.Index

                    Exit For

                End If

            Next

        End If

        If rowIndex < 0 Then

            For Each gridRow In gridParent.DataRows

                If CInt(gridRow.Cells(ColumnNames.RecordId).Value) = recordId Then

                    rowIndex = gridRow.Index

                    Exit For

                End If

            Next

        End If

        If rowIndex < 0 Then

            gridRow = gridParent.DataRows.AddNew()

            rowIndex = gridRow.Index

            ' A new row here gets only the ValueChanged handler; neither its cells nor the row get
            ' the MouseDown handler that the other two methods add.
            For Each cell In gridRow.Cells

                AddHandler cell.ValueChanged, AddressOf OnCellValueChanged

            Next

        End If

        gridRow.BeginEdit()

        For Each field In fields

            columnName = CStr(field("chdcls"))

            Select Case columnName

                Case ColumnNames.RecordId

                Case ColumnNames.CardName

                    Continue For

                Case DataNames.CardKey

                    Continue For

                Case Else

                    ' The Is Nothing test matters because CStr of a Nothing cell is "", which
                    ' would otherwise look equal to an empty record value and skip the write.
                    If (gridRow.Cells(columnName).Value Is Nothing) OrElse _
                            CStr(gridRow.Cells(columnName).Value) <> Convert.ToString(record(columnName)) Then

                        gridRow.Cells(columnName).Value = Convert.ToString(record(columnName))

                    End If

                    If Not hasValue AndAlso (Len(Convert.ToString(record(columnName))) > 0) Then

                        hasValue = True

                    End If

            End Select

        Next

        gridRow.Cells(ColumnNames.RecordId).Value = CStr(record(ColumnNames.RecordId))
        gridRow.Cells(DataNames.CardNameField).Value = Convert.ToString(record(ColumnNames.CardName))
        gridRow.Cells(DataNames.KeyCell).Value = Convert.ToString(record(DataNames.CardKey))

        gridRow.EndEdit()

        If hasValue Then

            Return rowIndex

        End If

        ' A row just added by SaveCurrentRow is in the Added state, so Delete detaches it at once;
        ' an edited existing row is marked Deleted, and the AcceptChanges calls remove it.
        record.Delete()

        record.AcceptChanges()
        record.Table.AcceptChanges()

        If rowIndex >= 0 Then

            gridParent.DataRows.Remove(gridRow)

        End If

        ' Returning -1 makes SaveCurrentRow skip selecting the row and pass -1 on to its caller.
        Return -1

    End Function

#End Region

End Class
