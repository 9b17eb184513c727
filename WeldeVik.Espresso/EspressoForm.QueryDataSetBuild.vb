' Builds the form's query dataset from the two field lists, saves it, and keeps the form's export
' state in step with the result. BuildExportData creates the dataset's tables, adds one sort row
' per card field and then per record field, links conditional record fields to the card fields
' named in their Items, and derives column layouts and an optional defaults row. Card fields must
' be handled before record fields because the links look up card rows already added.
' FillRecordTables does similar row and link filling into tables passed in by the caller. Both
' read the form's lstCardFields and lstRecordFields.
Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits Form


    ''' <summary>
    ''' Runs each build step in order, recording the step number so an error message can show how
    ''' far the build got. Whatever happens, the Finally block pushes the field lists into _dataSet
    ''' and rebuilds CardCtl1's columns.
    ''' </summary>
    Private Sub BuildExportData()

        ' Reported in both error messages. Steps 16 to 18 are set only inside the Finally block,
        ' so those numbers mean the failure came after the build itself.
        Dim iStep As Integer = 0

        Try

            ' Create a new query dataset
            Dim dsNewQueryDataset As New DataSet(TermResolver.GetResourceString(ResStrID.espresso006))
            iStep = 1
            ' Create the new query main table
            Dim dtMain As DataTable = DataSetUtils.CreateQueryMainDataTable(dsNewQueryDataset)
            iStep = 2
            ' Create the new query filter table
            Dim dtFilter As DataTable = DataSetUtils.CreateQueryFilterDataTable(dsNewQueryDataset)
            iStep = 3
            ' Create the new query sort table
            Dim dtSort As DataTable = DataSetUtils.CreateQuerySortDataTable(dsNewQueryDataset)
            iStep = 4
            ' Create the new query subtable table
            Dim dtSubtable As DataTable = DataSetUtils.CreateQuerySubtableDataTable(dsNewQueryDataset)
            iStep = 5
            ' Create the new query subtable column table
            Dim dtSubtableColumn As DataTable = DataSetUtils.CreateQuerySubtableColumnDataTable(dsNewQueryDataset)
            iStep = 6
            ' Create the new query relation table
            Dim dtSubtableRelation As DataTable = DataSetUtils.CreateQuerySubtableRelationDataTable(dsNewQueryDataset)
            iStep = 7
            ' Get the sort links hash table
            Dim hshSortLinks As New Hashtable(lstCardFields.Items.Count)
            iStep = 8
            ' Load mode is on for the sort table while both field loops add rows. EndLoadData
            ' below ends it.
            dtSort.BeginLoadData()
            Dim intCount As Integer
            ' Card fields become sort rows with whichpassed True and islinkcolumn False. Any item
            ' that is not a FieldDescriptor stops the whole build with an error naming its index
            ' and type.
            For intCount = 0 To lstCardFields.Items.Count - 1
                If TypeOf (lstCardFields.Items(intCount)) Is Routines.FieldDescriptor Then
                    ' Create a new query row
                    Dim qrsTemp As Routines.FieldDescriptor = CType(lstCardFields.Items(intCount), Routines.FieldDescriptor)
                    Try
                        Dim drQueryRow As DataRow = dtSort.NewRow
                        drQueryRow(DsTerms.querymaincolumnname.Value) = qrsTemp.Name
                        drQueryRow(DsTerms.querymaincolumnsortorder.Value) = qrsTemp.Order
                        drQueryRow(DsTerms.querymaincolumnwhichpassed.Value) = True
                        drQueryRow(DsTerms.querymaincolumnfielddatatype.Value) = qrsTemp.DataType.ToString
                        drQueryRow(DsTerms.querymaincolumnislinkcolumn.Value) = False
                        drQueryRow(DsTerms.querymaincolumnisdefaultsort.Value) = qrsTemp.IsDefaultSort
                        ' The uid is read only after the row is added, so the hash table holds
                        ' whatever value the table has in that column once the row is in it.
                        dtSort.Rows.Add(drQueryRow)
                        ' Insert in the hash table
                        hshSortLinks.Add(qrsTemp.Name, drQueryRow(DsTerms.querycolumnuid.Value))
                    Catch expMain As Exception
                        ' Hashtable.Add throws on a name it already holds. Two card fields with
                        ' the same exact name therefore end up here, along with any column write
                        ' failure for this row.
                        Throw (New ApplicationException(String.Format(TermResolver.GetResourceString(ResStrID.espresso178), qrsTemp.Name, TermResolver.GetResourceString(ResStrID.espresso187), qrsTemp.DataType.ToString), expMain))
                    End Try
                Else
                    ' Holds the item's text for the error message, or a resource string when the
                    ' item is Nothing.
                    Dim strRowType As String
                    If lstCardFields.Items(intCount) Is Nothing Then
                        strRowType = TermResolver.GetResourceString(ResStrID.espresso300)
                    Else : strRowType = lstCardFields.Items(intCount).ToString
                    End If
                    Throw New ApplicationException(TermResolver.GetResourceString(ResStrID.espresso184) & intCount & TermResolver.GetResourceString(ResStrID.espresso238) & lstCardFields.Items(intCount).GetType.ToString & TermResolver.GetResourceString(ResStrID.espresso185) & Environment.NewLine & TermResolver.GetResourceString(ResStrID.espresso186) & strRowType)
                End If
            Next
            iStep = 9
            Dim intCount2 As Integer
            ' Record fields get the opposite flags, whichpassed False and islinkcolumn True. They
            ' use the same sort table and the same type check as the card fields.
            For intCount2 = 0 To lstRecordFields.Items.Count - 1
                If TypeOf (lstRecordFields.Items(intCount2)) Is Routines.FieldDescriptor Then
                    ' Create a new query row
                    Dim qrsTemp As Routines.FieldDescriptor = CType(lstRecordFields.Items(intCount2), Routines.FieldDescriptor)

                    Try
                        Dim drQueryRow As DataRow = dtSort.NewRow
                        drQueryRow(DsTerms.querymaincolumnname.Value) = qrsTemp.Name
                        drQueryRow(DsTerms.querymaincolumnsortorder.Value) = qrsTemp.Order
                        drQueryRow(DsTerms.querymaincolumnwhichpassed.Value) = False
                        drQueryRow(DsTerms.querymaincolumnfielddatatype.Value) = qrsTemp.DataType.ToString
                        drQueryRow(DsTerms.querymaincolumnislinkcolumn.Value) = True
                        drQueryRow(DsTerms.querymaincolumnisdefaultsort.Value) = qrsTemp.IsDefaultSort
                        dtSort.Rows.Add(drQueryRow)
                        ' Only conditional fields that list at least one key produce link rows.
                        ' Other record fields are just sort rows.
                        If qrsTemp.DataType = Routines.FieldDescriptor.FieldDataTypes.Conditional AndAlso qrsTemp.Items.Count > 0 Then
                            ' The conditional field's own row uid becomes the match position of
                            ' each link row.
                            Dim intMatchPosition As Integer = CInt(drQueryRow(DsTerms.querycolumnuid.Value))
                            For Each strKey As String In qrsTemp.Items
                                ' Keys that match no card field name exactly are skipped silently.
                                ' For example, Items {"Size", "Colour"} with only "Size" among the
                                ' card fields yields a single relation row.
                                If hshSortLinks.ContainsKey(strKey) Then
                                    Dim drRelationRow As DataRow = dtSubtableRelation.NewRow
                                    drRelationRow(DsTerms.querycolumnvaluematchcolumnposition.Value) = intMatchPosition
                                    ' The value position is the uid of the matching card field's
                                    ' sort row, stored when the card loop ran.
                                    drRelationRow(DsTerms.querycolumnvaluecolumnposition.Value) = CInt(hshSortLinks(strKey))
                                    dtSubtableRelation.Rows.Add(drRelationRow)
                                End If
                            Next
                        End If
                    Catch expMain As Exception
                        ' Wraps any failure in this record field's row or link rows in an error
                        ' that names the field and its data type.
                        Throw (New ApplicationException(String.Format(TermResolver.GetResourceString(ResStrID.espresso180), qrsTemp.Name, TermResolver.GetResourceString(ResStrID.espresso187), qrsTemp.DataType.ToString), expMain))
                    End Try
                Else
                    Dim strRowType As String
                    If lstRecordFields.Items(intCount2) Is Nothing Then
                        strRowType = TermResolver.GetResourceString(ResStrID.espresso300)
                    Else : strRowType = lstRecordFields.Items(intCount2).ToString
                    End If
                    Throw New ApplicationException(TermResolver.GetResourceString(ResStrID.espresso183) & intCount2 & TermResolver.GetResourceString(ResStrID.espresso238) & lstRecordFields.Items(intCount2).GetType.ToString & TermResolver.GetResourceString(ResStrID.espresso185) & Environment.NewLine & TermResolver.GetResourceString(ResStrID.espresso186) & strRowType)
                End If
            Next
            ' The loading of sort and relation rows ends here. Table and column creation follow.
            dtSort.EndLoadData()
            iStep = 10
            ' Create the columns of the main table
            For Each qrsTemp As Routines.FieldDescriptor In lstCardFields.Items
                Try
                    Dim dcNew As New DataColumn(qrsTemp.Name)
                    ' Text, BarCode and Image fields become string columns and Conditional fields
                    ' become Boolean columns. A field of any other data type gets no column in the
                    ' main table.
                    Select Case qrsTemp.DataType
                        Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                            dcNew.DataType = GetType(String)
                            dtMain.Columns.Add(dcNew)
                        Case Routines.FieldDescriptor.FieldDataTypes.Image
                            dcNew.DataType = GetType(String)
                            dtMain.Columns.Add(dcNew)
                        ' A default of False means a new main row has a value in every conditional
                        ' column without it being set.
                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                            dcNew.DataType = GetType(Boolean)
                            dcNew.DefaultValue = False
                            dtMain.Columns.Add(dcNew)
                    End Select
                Catch expMain As Exception
                    Throw (New ApplicationException(String.Format(TermResolver.GetResourceString(ResStrID.espresso179), qrsTemp.Name, TermResolver.GetResourceString(ResStrID.espresso187), qrsTemp.DataType.ToString), expMain))
                End Try
            Next
            iStep = 11
            ' Create the columns of the filter table
            For Each qrsTemp As Routines.FieldDescriptor In lstRecordFields.Items
                Try
                    Dim dcNew As New DataColumn(qrsTemp.Name)
                    Select Case qrsTemp.DataType
                        Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                            dcNew.DataType = GetType(String)
                            dtFilter.Columns.Add(dcNew)
                        Case Routines.FieldDescriptor.FieldDataTypes.Image
                            dcNew.DataType = GetType(String)
                            dtFilter.Columns.Add(dcNew)
                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                            dcNew.DataType = GetType(Boolean)
                            dcNew.DefaultValue = False
                            dtFilter.Columns.Add(dcNew)
                    End Select
                Catch expMain As Exception
                    Throw (New ApplicationException(String.Format(TermResolver.GetResourceString(ResStrID.espresso181), qrsTemp.Name, TermResolver.GetResourceString(ResStrID.espresso187), qrsTemp.DataType.ToString), expMain))
                End Try
            Next
            iStep = 12
            ' Fill the default values row
            Dim blnHasDefaults As Boolean
            ' A single candidate row for the main table, holding the card fields' non-empty
            ' captions as values.
            Dim drDefaults As DataRow = dtMain.NewRow
            For Each qrsTemp As Routines.FieldDescriptor In lstCardFields.Items
                Try
                    ' A Nothing or empty caption leaves that column at its default: DBNull for
                    ' strings, False for conditionals.
                    If qrsTemp.Caption IsNot Nothing AndAlso qrsTemp.Caption.Length > 0 Then
                        Select Case qrsTemp.DataType
                            Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                                drDefaults(qrsTemp.Name) = qrsTemp.Caption
                                blnHasDefaults = True
                            ' An Image caption is written but does not set blnHasDefaults. A row
                            ' whose only captions come from Image fields is never added. For
                            ' example, an Image caption plus an empty Text caption adds no row.
                            Case Routines.FieldDescriptor.FieldDataTypes.Image
                                drDefaults(qrsTemp.Name) = qrsTemp.Caption
                        End Select
                    End If
                Catch expMain As Exception
                    Throw (New ApplicationException(TermResolver.GetResourceString(ResStrID.espresso182) & qrsTemp.Name & TermResolver.GetResourceString(ResStrID.espresso188) & qrsTemp.DataType.ToString & TermResolver.GetResourceString(ResStrID.espresso189) & qrsTemp.Caption, expMain))
                End Try
            Next
            iStep = 13
            ' The defaults row goes into the main table only when at least one Text or BarCode
            ' caption was present.
            If blnHasDefaults Then
                dtMain.Rows.Add(drDefaults)
            End If
            iStep = 14
            ' Save the new dataset
            If Routines.SaveDataSet(dsNewQueryDataset, Routines.DefaultFilePath) Then
                ' DataChanged is cleared only after a successful save. A failed save leaves it as
                ' it was.
                Me.ExportFailed = False
                Me.DataChanged = False
            Else
                ' Inform the user
                MessageBox.Show(TermResolver.GetResourceString(ResStrID.espresso424), TermResolver.GetResourceString(ResStrID.espresso001), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Logging.Log(TermResolver.GetResourceString(ResStrID.espresso425))
                Me.ExportFailed = True
            End If
            ' Assigned whether or not the save worked, so the Finally block syncs against the new
            ' dataset. If an exception came earlier, _dataSet keeps its previous value.
            _dataSet = dsNewQueryDataset
            iStep = 15
            ' Catch any unhandled error
        Catch ex As Exception
            ' A critical error has occured. Do not attempt to recover.
            Me.DataChanged = True
            ' Marks the data as still changed, so the export counts as not done.
            Me.ExportFailed = True
            ' Show the user a message
            Routines.ShowError(New ApplicationException(String.Format(TermResolver.GetResourceString(ResStrID.espresso426), CStr(iStep), TermResolver.GetResourceString(ResStrID.espresso427), ex.Message), ex), True, False, True)
        Finally
            ' Errors here are caught on their own so they cannot hide the outcome of the build.
            ' They are reported with their own message and step number.
            Try
                If _dataSet IsNot Nothing Then
                    iStep = 16
                    ' Runs against the old _dataSet when the build failed before the assignment,
                    ' and is skipped only when there has never been one.
                    WriteFieldsToDataSet(_dataSet)
                    iStep = 17
                    RebuildColumns(CardCtl1)
                    iStep = 18
                End If
            Catch exFinal As Exception
                Routines.ShowError(New ApplicationException(String.Format(TermResolver.GetResourceString(ResStrID.espresso428), CStr(iStep), TermResolver.GetResourceString(ResStrID.espresso427), exFinal.Message), exFinal), True, False, True)
            End Try
        End Try

    End Sub


    ''' <summary>
    ''' Writes a sort row for each record field and then each card field into dtTarget, and writes
    ''' conditional link rows into dtOriginal. The column names used show that dtTarget must have
    ''' the sort columns and dtOriginal the relation columns. The result is always True, so callers
    ''' learn of problems only through exceptions or the message boxes.
    ''' </summary>
    Private Function FillRecordTables(ByRef dtTarget As DataTable, ByVal dtOriginal As DataTable, ByVal blnIncludeCriteriaRows As Boolean) As Boolean

        Dim drNewCopy As DataRow
        ' Hash table to hold the positions of the card fields
        Dim hshColumns As New Hashtable(lstCardFields.Items.Count)
        ' Conditional record field name to its own row uid, filled only for fields that list keys.
        Dim hshConditionalListColumns As New Hashtable(lstRecordFields.Items.Count)
        ' Hash table to hold the added columns
        Dim hshIncludedColumns As New Hashtable()
        ' List to hold the column ids
        Dim lstColumnIds As New List(Of Integer)
        ' Holds the current column value
        Dim iColumnValueCounter As Integer = 1
        ' Record fields go first here, unlike BuildExportData. Links are built only after both
        ' loops, so the order does not matter.
        For Each rsCurrent As Routines.FieldDescriptor In lstRecordFields.Items
            ' Names are compared in lower case. Without criteria rows, a second "Name" or "NAME"
            ' is skipped with a warning. With criteria rows, duplicates are added as further rows.
            If blnIncludeCriteriaRows OrElse (Not hshIncludedColumns.Contains(rsCurrent.Name.ToLower)) Then
                ' Add the key to the hash table
                If Not hshIncludedColumns.Contains(rsCurrent.Name.ToLower) Then hshIncludedColumns.Add(rsCurrent.Name.ToLower, rsCurrent)
                ' Create the new row
                drNewCopy = dtTarget.NewRow
                drNewCopy(DsTerms.querymaincolumnname.Value) = rsCurrent.Name
                ' lstColumnIds is shared by both loops, so sort orders stay unique across record
                ' and card rows. On a clash the field's Order is replaced and checked again.
                While lstColumnIds.Contains(rsCurrent.Order)
                    ' New orders start above the combined field count. For example, with 3 record
                    ' and 2 card fields the first replacement is 3 + 2 + 1 = 6 and the next is 7.
                    ' The loop repeats if an existing order already uses that number.
                    rsCurrent.Order = lstRecordFields.Items.Count + lstCardFields.Items.Count + iColumnValueCounter
                    iColumnValueCounter += 1
                End While
                drNewCopy(DsTerms.querymaincolumnsortorder.Value) = rsCurrent.Order
                lstColumnIds.Add(rsCurrent.Order)
                drNewCopy(DsTerms.querymaincolumnwhichpassed.Value) = False
                drNewCopy(DsTerms.querymaincolumnfielddatatype.Value) = rsCurrent.DataType.ToString
                drNewCopy(DsTerms.querymaincolumnislinkcolumn.Value) = True
                drNewCopy(DsTerms.querymaincolumnisdefaultsort.Value) = rsCurrent.IsDefaultSort
                dtTarget.Rows.Add(drNewCopy)
                ' Only the first conditional field with a given exact name is recorded, so a
                ' duplicate of it gets no links of its own.
                If rsCurrent.DataType = Routines.FieldDescriptor.FieldDataTypes.Conditional AndAlso rsCurrent.Items.Count > 0 AndAlso Not hshConditionalListColumns.Contains(rsCurrent.Name) Then
                    hshConditionalListColumns.Add(rsCurrent.Name, drNewCopy(DsTerms.querycolumnuid.Value))
                End If
            Else
                MsgBox(TermResolver.GetResourceString(ResStrID.espresso429) & rsCurrent.Name, MsgBoxStyle.Exclamation, TermResolver.GetResourceString(ResStrID.espresso430))
            End If
        Next
        ' Card fields use the passed and link flags the other way round from record fields, as in
        ' BuildExportData.
        For Each rsCurrent2 As Routines.FieldDescriptor In lstCardFields.Items
            If blnIncludeCriteriaRows OrElse (Not hshIncludedColumns.Contains(rsCurrent2.Name.ToLower)) Then
                ' Add the key to the hash table
                If Not hshIncludedColumns.Contains(rsCurrent2.Name.ToLower) Then hshIncludedColumns.Add(rsCurrent2.Name.ToLower, rsCurrent2)
                ' Create the new row
                drNewCopy = dtTarget.NewRow
                drNewCopy(DsTerms.querymaincolumnname.Value) = rsCurrent2.Name
                While lstColumnIds.Contains(rsCurrent2.Order)
                    rsCurrent2.Order = lstRecordFields.Items.Count + lstCardFields.Items.Count + iColumnValueCounter
                    iColumnValueCounter += 1
                End While
                drNewCopy(DsTerms.querymaincolumnsortorder.Value) = rsCurrent2.Order
                lstColumnIds.Add(rsCurrent2.Order)
                drNewCopy(DsTerms.querymaincolumnwhichpassed.Value) = True
                drNewCopy(DsTerms.querymaincolumnfielddatatype.Value) = rsCurrent2.DataType.ToString
                drNewCopy(DsTerms.querymaincolumnislinkcolumn.Value) = False
                drNewCopy(DsTerms.querymaincolumnisdefaultsort.Value) = rsCurrent2.IsDefaultSort
                dtTarget.Rows.Add(drNewCopy)
                ' A duplicate card field added under blnIncludeCriteriaRows keeps the uid of the
                ' first row, so links point only at that row.
                If Not hshColumns.Contains(rsCurrent2.Name) Then
                    hshColumns.Add(rsCurrent2.Name, drNewCopy(DsTerms.querycolumnuid.Value))
                End If
            Else
                MsgBox(TermResolver.GetResourceString(ResStrID.espresso429) & rsCurrent2.Name, MsgBoxStyle.Exclamation, TermResolver.GetResourceString(ResStrID.espresso430))
            End If
        Next
        ' Add the links of the conditional fields
        For Each rsCurrent3 As Routines.FieldDescriptor In lstRecordFields.Items
            ' Goes through the record fields again now that both uid maps are complete. A
            ' duplicate conditional field creates its links again, using the first field's
            ' position.
            If rsCurrent3.DataType = Routines.FieldDescriptor.FieldDataTypes.Conditional AndAlso rsCurrent3.Items.Count > 0 AndAlso hshConditionalListColumns.Contains(rsCurrent3.Name) Then
                ' Get the position
                Dim intColumnPosition As Integer = CInt(hshConditionalListColumns(rsCurrent3.Name))
                For Each strKey As String In rsCurrent3.Items
                    ' Keys must match a card field name exactly, case included, even though the
                    ' duplicate check above ignores case.
                    If hshColumns.ContainsKey(strKey) Then
                        ' Create the new row
                        drNewCopy = dtOriginal.NewRow
                        drNewCopy(DsTerms.querycolumnvaluematchcolumnposition.Value) = intColumnPosition
                        drNewCopy(DsTerms.querycolumnvaluecolumnposition.Value) = CInt(hshColumns(strKey))
                        dtOriginal.Rows.Add(drNewCopy)
                    End If
                Next
            End If
        Next
        Return True
    End Function

End Class
