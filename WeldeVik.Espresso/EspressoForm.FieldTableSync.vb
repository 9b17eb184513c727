' Keeps the form's dataset in step with the field lists shown in the two list boxes, and handles
' adding, editing and deleting fields and importing images for them. BuildTables reloads the
' record rows, then prunes and retypes the columns of two tables to match the list items. It
' writes field captions into a single primary row, saves the dataset and, unless the splash is
' shown, reloads the fields and the preview columns. DeleteSelectedField strips a field from each
' card file that holds it before removing it from its list, refreshing the designer and preview
' cards when they show an affected file. ImportImages saves bitmaps for the selected image field
' and shows the first one through LoadPicture, which disposes the picture box's previous image.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Send message to 3rd party component"


#End Region

    ''' <summary>
    ''' Rebuilds dataset b from the current field lists. The duplicate check upper-cases names,
    ''' while the column matching further down compares names with plain equality.
    ''' </summary>
    Private Sub BuildTables(ByVal b As DataSet)
        Dim col As DataColumn
        Dim removeList As ArrayList
        Dim row As DataRow
        Dim secondaryTable As DataTable
        Dim recordTable As DataTable = b.Tables("")
        Dim sourceTable As DataTable
        Dim primaryTable As DataTable = b.Tables("")
        secondaryTable = b.Tables("")
        sourceTable = b.Tables("")
        Dim fld As Routines.FieldDescriptor
        Dim found As Boolean
        Dim names As New Hashtable

        ' BeginLoadData suspends notifications, index upkeep and constraint checks until
        ' EndLoadData, so constraint violations from the fill only surface at the EndLoadData call
        ' inside the Try.
        recordTable.BeginLoadData()
        ' Secondary names are entered first with False, then primary names with True. A name that
        ' repeats, within one list or across both, raises a warning for the later occurrence and
        ' keeps its first flag. For example, "Code" in the secondary list and "CODE" in the
        ' primary list warns on the primary one.
        For Each fld In lstSecondaryFields.Items
            If Not names.ContainsKey(fld.Name.ToUpper()) Then
                names.Add(fld.Name.ToUpper(), False)
            Else
                MsgBox(String.Format("", fld.Name), MsgBoxStyle.Exclamation, "")
            End If
        Next
        For Each fld In lstPrimaryFields.Items
            If Not names.ContainsKey(fld.Name.ToUpper()) Then
                names.Add(fld.Name.ToUpper(), True)
            Else
                MsgBox(String.Format("", fld.Name), MsgBoxStyle.Exclamation, "")
            End If
        Next
        ' Both tables are emptied before filling, so FillRecordTables always starts from no rows.
        sourceTable.Rows.Clear()
        recordTable.Rows.Clear()
        recordTable.BeginLoadData()
        ' The first pass passes True. If it fails with a constraint or duplicate-name error, the
        ' rows are cleared again and refilled with False.
        FillRecordTables(recordTable, sourceTable, True)
        Dim i As Integer
        Try
            recordTable.EndLoadData()
        Catch ex As Exception
            ' Only these two exception types get the retry. Any other exception is reported
            ' through Routines.ShowError, and the method carries on with whatever rows were
            ' loaded.
            If TypeOf ex Is ConstraintException OrElse TypeOf ex Is DuplicateNameException Then
                MsgBox("", MsgBoxStyle.Exclamation, "")
                sourceTable.Rows.Clear()
                recordTable.Rows.Clear()
                FillRecordTables(recordTable, sourceTable, False)
                ' This second EndLoadData sits outside any Try, so an exception from the retry
                ' propagates to the caller.
                recordTable.EndLoadData()
            Else
                Routines.ShowError(ex, True, True, True)
            End If
        End Try

        ' Names are collected first and removed after the loop, because removing columns while
        ' enumerating the collection would invalidate the enumerator.
        removeList = New ArrayList
        For Each col In primaryTable.Columns
            found = False
            If col.ColumnName <> "" Then
                For Each fld In lstPrimaryFields.Items
                    If fld.Name = col.ColumnName Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    removeList.Add(col.ColumnName)
                End If
            End If
        Next
        For i = 0 To removeList.Count - 1
            primaryTable.Columns.Remove(CStr(removeList(i)))
        Next
        ' The list is emptied so it can be reused for the secondary table.
        removeList.Clear()

        ' Applies the same pruning to the secondary table, checked against the secondary list.
        For Each col In secondaryTable.Columns
            found = False
            If col.ColumnName <> "" AndAlso Not col.ColumnName.StartsWith("") Then
                For Each fld In lstSecondaryFields.Items
                    If fld.Name = col.ColumnName Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    removeList.Add(col.ColumnName)
                End If
            End If
        Next
        For i = 0 To removeList.Count - 1
            secondaryTable.Columns.Remove(CStr(removeList(i)))
        Next

        ' Each primary field gets a column of the type its DataType calls for: String for Text,
        ' BarCode and Image, and Boolean for Conditional. An existing column of the wrong type is
        ' dropped and recreated, which discards its values and moves it to the end of the column
        ' order. A field whose type matches none of these cases leaves an existing column as it is
        ' and gets no new one.
        For Each fld In lstPrimaryFields.Items
            If primaryTable.Columns.Contains(fld.Name) Then
                col = primaryTable.Columns(fld.Name)
                Select Case fld.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                        If col.DataType IsNot GetType(String) Then
                            primaryTable.Columns.Remove(col)
                            col = New DataColumn(fld.Name, GetType(String))
                            ' String columns default to DBNull and Boolean columns to False, so
                            ' rows created later always hold a defined value for Conditional
                            ' fields.
                            col.DefaultValue = DBNull.Value
                            primaryTable.Columns.Add(col)
                        End If
                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        If col.DataType IsNot GetType(String) Then
                            primaryTable.Columns.Remove(col)
                            col = New DataColumn(fld.Name, GetType(String))
                            col.DefaultValue = DBNull.Value
                            primaryTable.Columns.Add(col)
                        End If
                    Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                        If col.DataType IsNot GetType(Boolean) Then
                            primaryTable.Columns.Remove(col)
                            col = New DataColumn(fld.Name, GetType(Boolean))
                            col.DefaultValue = False
                            primaryTable.Columns.Add(col)
                        End If
                End Select
            Else
                ' A column built from a name alone is String by default. Its DataType is set here
                ' before Add, while the column holds no data.
                col = New DataColumn(fld.Name)
                Select Case fld.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                        col.DataType = GetType(String)
                        col.DefaultValue = DBNull.Value
                        primaryTable.Columns.Add(col)
                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        col.DataType = GetType(String)
                        col.DefaultValue = DBNull.Value
                        primaryTable.Columns.Add(col)
                    Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                        col.DataType = GetType(Boolean)
                        col.DefaultValue = False
                        primaryTable.Columns.Add(col)
                End Select
            End If
        Next

        ' Same type rules as for the primary table, applied to the secondary table from the
        ' secondary list.
        For Each fld In lstSecondaryFields.Items
            If secondaryTable.Columns.Contains(fld.Name) Then
                col = secondaryTable.Columns(fld.Name)
                Select Case fld.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                        If col.DataType IsNot GetType(String) Then
                            secondaryTable.Columns.Remove(col)
                            col = New DataColumn(fld.Name, GetType(String))
                            col.DefaultValue = DBNull.Value
                            secondaryTable.Columns.Add(col)
                        End If
                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        If col.DataType IsNot GetType(String) Then
                            secondaryTable.Columns.Remove(col)
                            col = New DataColumn(fld.Name, GetType(String))
                            col.DefaultValue = DBNull.Value
                            secondaryTable.Columns.Add(col)
                        End If
                    Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                        If col.DataType IsNot GetType(Boolean) Then
                            secondaryTable.Columns.Remove(col)
                            col = New DataColumn(fld.Name, GetType(Boolean))
                            col.DefaultValue = False
                            secondaryTable.Columns.Add(col)
                        End If
                End Select
            Else
                col = New DataColumn(fld.Name)
                Select Case fld.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                        col.DataType = GetType(String)
                        col.DefaultValue = DBNull.Value
                        secondaryTable.Columns.Add(col)
                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        col.DataType = GetType(String)
                        col.DefaultValue = DBNull.Value
                        secondaryTable.Columns.Add(col)
                    Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                        col.DataType = GetType(Boolean)
                        col.DefaultValue = False
                        secondaryTable.Columns.Add(col)
                End Select
            End If
        Next

        ' The row is created only after the schema is final, so it carries every column assigned
        ' below. It is detached, so clearing the rows does not affect it, and afterwards the
        ' primary table holds exactly this one row. Text, BarCode and Image fields with a
        ' non-empty caption get that caption. Every other column keeps its default, either DBNull
        ' or False.
        row = primaryTable.NewRow()
        For Each fld In lstPrimaryFields.Items
            If fld.Caption IsNot Nothing AndAlso fld.Caption.Length > 0 Then
                Select Case fld.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                        row(fld.Name) = fld.Caption
                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        row(fld.Name) = fld.Caption
                End Select
            End If
        Next
        primaryTable.Rows.Clear()
        primaryTable.Rows.Add(row)
        ' ExportFailed records whether Routines.SaveDataSet reported failure. DataChanged is reset
        ' and _dataSet replaced whatever the save result.
        ExportFailed = Not Routines.SaveDataSet(b, "")
        DataChanged = False
        _dataSet = b
        ' Fields and preview columns are reloaded from the new dataset only when no splash is
        ' shown.
        If Not IsSplashShown Then
            LoadFieldsFromDataSet(_dataSet)
            RebuildColumns(cardPreview)
        End If
    End Sub

    ''' <summary>
    ''' The box is hidden and its old image disposed first. So after every early return (null, empty
    ''' or missing name, a null load or an exception) it stays hidden with no Image and no Tag. Only
    ''' a successful load sets Image and Tag and shows the box again.
    ''' </summary>
    Private Sub LoadPicture(ByRef b As PictureBox, ByVal e As String)
        b.Visible = False
        If b.Image IsNot Nothing Then
            b.Image.Dispose()
        End If
        b.Image = Nothing
        b.Tag = Nothing
        If e IsNot Nothing Then
            If e.Length = 0 Then
                Return
            End If
            ' e is a name relative to Routines.ImageFolder. Tag keeps that relative form, not the
            ' full path.
            If Not File.Exists(Routines.ImageFolder & e) Then
                Return
            End If
            Dim img As Image
            Try
                img = Routines.LoadImage(Routines.ImageFolder & e, True)
                ' A null result gets a message box, while an exception from the load is swallowed
                ' silently in the Catch below.
                If img Is Nothing Then
                    MsgBox("", MsgBoxStyle.OkOnly, "")
                    Return
                End If
                b.Image = img
                b.Tag = e
                Me.Refresh()
                b.Visible = True
                Return
            Catch ex As Exception
                Return
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the field dialog in add mode with FieldIndex -1, passing only the primary list's
    ''' names. TryCommitField handles the dialog's result on OK.
    ''' </summary>
    Private Sub AddField()
        Dim fld As Routines.FieldDescriptor
        Dim frm As New AddEditField
        frm.FieldIndex = -1
        frm.EditMode = False
        ' The capacity is preset to the primary item count, which is exactly how many names get
        ' added.
        Dim names As New ArrayList(lstPrimaryFields.Items.Count)
        For Each fld In lstPrimaryFields.Items
            names.Add(fld.Name)
        Next
        frm.FieldNames = names
        Select Case frm.ShowDialog(Me)
            Case DialogResult.OK
                TryCommitField(frm)
            Case DialogResult.Cancel
                Return
        End Select
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Opens the same dialog in edit mode with FieldIndex -1 and no name list, passing an OK result
    ''' to TryCommitField.
    ''' </summary>
    Private Sub EditField()
        Dim frm As New AddEditField
        frm.FieldIndex = -1
        frm.EditMode = True
        Select Case frm.ShowDialog(Me)
            Case DialogResult.OK
                TryCommitField(frm)
            Case DialogResult.Cancel
                Return
        End Select
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' The primary list wins when both lists have a selection. Only a confirmed primary deletion
    ''' clears the image preview and the value and caption boxes and hides the image group. A
    ''' declined deletion leaves them untouched.
    ''' </summary>
    Private Sub ResetFieldSelection()
        If lstPrimaryFields.SelectedItem IsNot Nothing Then
            If DeleteSelectedField(lstPrimaryFields) Then
                ' The image is disposed before the reference is dropped, which releases its GDI+
                ' resources right away.
                If picFieldImage.Image IsNot Nothing Then
                    picFieldImage.Image.Dispose()
                End If
                picFieldImage.Image = Nothing
                picFieldImage.Tag = Nothing
                txtFieldValue.Text = ""
                txtFieldCaption.Text = ""
                grpFieldImage.Visible = False
            End If
        ElseIf lstSecondaryFields.SelectedItem IsNot Nothing Then
            DeleteSelectedField(lstSecondaryFields)
        End If
    End Sub

    ''' <summary>
    ''' Precondition: b has a selected item, since Items(SelectedIndex) throws for -1. Returns False
    ''' with nothing changed when the user answers No. On Yes, one CardCtl is reused to load every
    ''' card file, and the field is removed from each card that holds it before that card is written
    ''' back through CopyCardFile. Then the field leaves list b and DataChanged is set.
    ''' </summary>
    Private Function DeleteSelectedField(ByVal b As ListBox) As Boolean
        Dim fld As Routines.FieldDescriptor = DirectCast(b.Items(b.SelectedIndex), Routines.FieldDescriptor)
        Dim card As WeldeVik.Controls.CardCtl = Nothing
        Dim showProgress As Boolean = False
        Dim cardFile As String
        Dim index As Integer

        If MsgBox("" & Environment.NewLine & Environment.NewLine & "" & fld.Name & "", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "") = MsgBoxResult.Yes Then
            Try
                ' The return value decides whether UpdateProgress and CloseProgress are called.
                ' The progress range equals the number of card files.
                showProgress = PopupProgress.ShowProgress("" & fld.Name, "" & fld.Name & "", CurrentDocument.CardFiles.Count, PopupProgress.ProgressMode.Normal, False, Me)
                card = New WeldeVik.Controls.CardCtl
                For Each cardFile In CurrentDocument.CardFiles
                    If Not cardFile Like "" Then
                        If showProgress Then
                            PopupProgress.UpdateProgress(-1, "" & fld.Name & "" & cardFile, "")
                        End If
                        ' An error on one card file is reported and the loop moves on, so the
                        ' remaining files are still processed and the field is still removed from
                        ' the list.
                        Try
                            index = 0
                            card.LoadCard(Routines.TemplateFolder, cardFile, index)
                            If card.ContainsField(fld.Name) Then
                                card.RemoveField(fld.Name)
                                CopyCardFile(cardFile, card)
                                ' The designer is rebound with -1. The preview first drops its
                                ' DataRow and is rebound only when ctlCurrentRecord.Tag holds a
                                ' number; a Tag of "3", for example, rebinds it to record 3.
                                If cardDesigner.FileName = cardFile Then
                                    UpdateViewModes(cardFile, cardDesigner)
                                    LoadCardValues(cardDesigner)
                                    BindCardRecord(cardDesigner, -1)
                                End If
                                If cardPreview.FileName = cardFile Then
                                    cardPreview.DataRow = Nothing
                                    UpdateViewModes(cardFile, cardPreview)
                                    LoadCardValues(cardPreview)
                                    If ctlCurrentRecord.Tag IsNot Nothing AndAlso IsNumeric(CStr(ctlCurrentRecord.Tag)) Then
                                        BindCardRecord(cardPreview, CInt(ctlCurrentRecord.Tag))
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Routines.ShowError(ex, True, False, True)
                        End Try
                    End If
                Next
                b.Items.Remove(fld)
            Finally
                ' Runs even if an exception escapes the Try, so the card is disposed and the
                ' progress popup closed. In that case the method exits by exception before
                ' DataChanged is set.
                If card IsNot Nothing Then
                    card.Dispose()
                    card = Nothing
                End If
                If showProgress Then
                    PopupProgress.CloseProgress("")
                    showProgress = False
                End If
            End Try
            DataChanged = True
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Acts only when the selected primary field has the Image type. Otherwise it returns before
    ''' touching the image, and the Finally resets the cursor.
    ''' </summary>
    Private Sub ImportImages(ByVal b As Bitmap())
        Dim files As String()
        Dim fileName As String
        Try
            If lstPrimaryFields.SelectedItems.Count = 0 OrElse DirectCast(lstPrimaryFields.SelectedItem, Routines.FieldDescriptor).DataType <> Routines.FieldDescriptor.FieldDataTypes.Image Then
                Return
            End If
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            If picFieldImage.Image IsNot Nothing Then
                picFieldImage.Image.Dispose()
                picFieldImage.Image = Nothing
            End If
            ' Bitmaps are saved under the selected field's name. Only the first returned path is
            ' shown, reduced to its bare file name by FileInfo.Name before it goes to LoadPicture.
            files = SaveImagesNumbered(b, DirectCast(lstPrimaryFields.SelectedItem, Routines.FieldDescriptor).Name, True)
            If files IsNot Nothing AndAlso files.Length > 0 Then
                fileName = files(0)
                If fileName IsNot Nothing AndAlso fileName.Length > 0 Then
                    fileName = New FileInfo(fileName).Name
                    LoadPicture(picFieldImage, fileName)
                    ImageLoaded = True
                    Me.Invalidate()
                End If
            End If
            Return
        Catch ex As Exception
            ' Any exception is handled by calling the list's SelectedIndexChanged handler directly
            ' with a fresh EventArgs, not by showing an error.
            lstPrimaryFields_SelectedIndexChanged(lstPrimaryFields, New EventArgs())
            Return
        Finally
            ' Runs on every path, including both early returns, so the wait cursor is always
            ' cleared.
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub DoNothing()
    End Sub

    ''' <summary>
    ''' Clears the data bindings of both grids and detaches the designer card from its row, its
    ''' values and the data sources of both sides.
    ''' </summary>
    Private Sub ResetBindings()
        grdPrimaryRecords.DataBindings.Clear()
        grdSecondaryRecords.DataBindings.Clear()
        cardDesigner.DataRow = Nothing
        cardDesigner.ClearValues()
        cardDesigner.FrontSide.DataSource = Nothing
        cardDesigner.BackSide.DataSource = Nothing
    End Sub

End Class
