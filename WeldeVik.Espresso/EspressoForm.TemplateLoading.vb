' Fills the form's two field lists and the desktop card from a template data set, and saves, loads
' and shows card files in the template folder. PopulateFromDataSet sends each template field row
' to the desktop list when it is a layout field and to the layout list otherwise, with a
' FieldDescriptor in each item's Tag. If State names a card file, it then loads that file through
' UpdateViewModes, RebuildColumns, LoadCardValues and BindCardRecord. SelectCard saves through
' CopyCardFile and then rebuilds the card's columns. FillComboBox and FillEditorItems copy card
' file names into a combo box and from there into the grid's format editor.
Imports WeldeVik.Espresso.Routines
Imports WeldeVik.Controls
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region " Methods "

#Region " Load and Setup Templates "


    ''' <summary>
    ''' Clears both field lists and the desktop card, rebuilds the lists from the three template
    ''' tables, then reloads the card file recorded in State. Every failure is shown to the user and
    ''' then rethrown, so the caller must handle the exception.
    ''' </summary>
    Private Sub PopulateFromDataSet(ByRef data As DataSet)
        ' These are declared outside the Try blocks so that the setup Catch can report which of
        ' them is still Nothing and the Finally can dispose them.
        Dim rows As DataRow() = Nothing
        Dim dtData As DataTable = Nothing, dtFields As DataTable = Nothing, dtLayout As DataTable = Nothing
        Try
            Dim field As Routines.FieldDescriptor
            Dim col As DataColumn
            ' stepNo holds the last setup step reached, so the error names where setup stopped.
            ' For example, if the data set has no "Template_Composer_Fields" table, Tables returns
            ' Nothing, the Select at step 9 throws, and the message says step 9 and "The fields
            ' table is not defined."
            Dim stepNo As Integer
            Try
                stepNo = 0
                Try
                    lv_compListLayout.Items.Clear()
                    stepNo = 1
                    lv_compListDesktop.Items.Clear()
                    stepNo = 2
                    ' The card's data sources are detached before the lists are refilled, so the
                    ' card shows no data from the previous template while the fields are rebuilt.
                    CardCtl_Dtop.DataSource = Nothing
                    stepNo = 3
                    CardCtl_Dtop.Refresh()
                    stepNo = 4
                    CardCtl_Dtop.FrontSide.DataSource = Nothing
                    stepNo = 5
                    CardCtl_Dtop.BackSide.DataSource = Nothing
                    stepNo = 6
                    dtFields = data.Tables("Template_Composer_Fields")
                    stepNo = 7
                    dtLayout = data.Tables("Template_Layout")
                    stepNo = 8
                    dtData = data.Tables("Template_Data")
                    stepNo = 9
                    ' An empty filter returns every field row, sorted by FieldOrder. The result is
                    ' an array, so rows removed from dtFields later do not disturb the loop over
                    ' it.
                    rows = dtFields.Select("", "FieldOrder")
                    stepNo = 10
                    lv_compListLayout.BeginUpdate()
                    stepNo = 11
                    lv_compListDesktop.BeginUpdate()
                Catch loadEx As Exception
                    ' Each missing piece adds its own line to the message, so several can be
                    ' reported at once.
                    Dim missing As String = ""
                    If data Is Nothing Then
                        missing = missing & Environment.NewLine & "The template data set is not defined."
                    End If
                    If lv_compListLayout Is Nothing Then
                        missing = missing & Environment.NewLine & "The layout field list is not defined."
                    End If
                    If lv_compListDesktop Is Nothing Then
                        missing = missing & Environment.NewLine & "The database field list is not defined."
                    End If
                    If CardCtl_Dtop Is Nothing Then
                        missing = missing & Environment.NewLine & "The desktop card is not defined."
                    End If
                    If dtFields Is Nothing Then
                        missing = missing & Environment.NewLine & "The fields table is not defined."
                    End If
                    If dtLayout Is Nothing Then
                        missing = missing & Environment.NewLine & "The layout table is not defined."
                    End If
                    If dtData Is Nothing Then
                        missing = missing & Environment.NewLine & "The data table is not defined."
                    End If
                    If rows Is Nothing Then
                        missing = missing & Environment.NewLine & "The field rows are not defined."
                    End If
                    ' EndUpdate is called before rethrowing so that neither list stays frozen
                    ' after a failed setup.
                    lv_compListLayout.EndUpdate()
                    lv_compListDesktop.EndUpdate()
                    Throw New ApplicationException("Cannot load template composer fields at step " & CStr(stepNo) & missing, loadEx)
                End Try
                For Each row As DataRow In rows
                    Try
                        If CBool(row("IsLayoutField")) Then 'only add Composer Layout compatible fields to the desktop list
                            Try
                                ' A layout field with no matching column in the layout table is
                                ' dropped from the fields table, and no item is created for it.
                                If Not dtLayout.Columns.Contains(CStr(row("FieldName"))) Then
                                    dtFields.Rows.Remove(row)
                                Else
                                    col = dtLayout.Columns(CStr(row("FieldName")))
                                    ' The data type is read again from the fields table by name,
                                    ' using the first match, and parsed into the enum. An unknown
                                    ' type name makes Enum.Parse throw, and the Catch below wraps
                                    ' that error with the field's name.
                                    Select Case CType([Enum].Parse(GetType(Routines.FieldDescriptor.FieldDataTypes), CStr(dtFields.Select("FieldName = '" & col.ColumnName & "'")(0)("FieldDataType"))), Routines.FieldDescriptor.FieldDataTypes)
                                        Case Routines.FieldDescriptor.FieldDataTypes.Text
                                            ' Layout fields are built with True, False and 0,
                                            ' while the database branch passes False with the
                                            ' row's IsRequired and MaxLength values.
                                            field = New Routines.FieldDescriptor(col.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Text, True, False, 0)
                                            ' The caption comes from the first layout row, and
                                            ' only when that row exists and holds a value for this
                                            ' column.
                                            If dtLayout.Rows.Count > 0 AndAlso Not IsDBNull(dtLayout.Rows(0)(col.ColumnName)) Then
                                                field.Caption = CStr(dtLayout.Rows(0)(col.ColumnName))
                                            End If
                                            ' The image index follows the data type in both
                                            ' branches: 2 for text, 1 for bar code and 0 for
                                            ' image.
                                            Dim textItem As New ListViewItem(field.Name, 2)
                                            textItem.Tag = field
                                            lv_compListDesktop.Items.Add(textItem)
                                        Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                                            field = New Routines.FieldDescriptor(col.ColumnName, Routines.FieldDescriptor.FieldDataTypes.BarCode, True, False, 0)
                                            If dtLayout.Rows.Count > 0 AndAlso Not IsDBNull(dtLayout.Rows(0)(col.ColumnName)) Then
                                                field.Caption = CStr(dtLayout.Rows(0)(col.ColumnName))
                                            End If
                                            Dim barCodeItem As New ListViewItem(field.Name, 1)
                                            barCodeItem.Tag = field
                                            lv_compListDesktop.Items.Add(barCodeItem)
                                        Case Routines.FieldDescriptor.FieldDataTypes.Image
                                            field = New Routines.FieldDescriptor(col.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Image, True, False, 0)
                                            If dtLayout.Rows.Count > 0 AndAlso Not IsDBNull(dtLayout.Rows(0)(col.ColumnName)) Then
                                                field.Caption = CStr(dtLayout.Rows(0)(col.ColumnName))
                                            End If
                                            Dim imageItem As New ListViewItem(field.Name, 0)
                                            imageItem.Tag = field
                                            lv_compListDesktop.Items.Add(imageItem)
                                        ' A Conditional field matches this case but adds nothing
                                        ' to either list.
                                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                                    End Select
                                End If
                            Catch layoutEx As Exception
                                Throw New ApplicationException(String.Format("Cannot add the layout field {0}.", row("FieldName")), layoutEx)
                            Finally
                                lv_compListLayout.EndUpdate()
                                lv_compListDesktop.EndUpdate()
                            End Try
                        Else 'this template-field is not composer-layout compatible
                            Try
                                ' A database field must exist as a column in the data table, or it
                                ' is removed from the fields table.
                                If Not dtData.Columns.Contains(CStr(row("FieldName"))) Then
                                    dtFields.Rows.Remove(row)
                                Else
                                    col = dtData.Columns(CStr(row("FieldName")))
                                    Select Case CType([Enum].Parse(GetType(Routines.FieldDescriptor.FieldDataTypes), CStr(dtFields.Select("FieldName = '" & col.ColumnName & "'")(0)("FieldDataType"))), Routines.FieldDescriptor.FieldDataTypes)
                                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                                        Case Routines.FieldDescriptor.FieldDataTypes.Text
                                            ' A DBNull in IsRequired or MaxLength makes CBool or
                                            ' CInt throw, and that error is wrapped as a database
                                            ' field error.
                                            field = New Routines.FieldDescriptor(col.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Text, False, CBool(row("IsRequired")), CInt(row("MaxLength")))
                                            Dim textItem As New ListViewItem(field.Name, 2)
                                            textItem.Tag = field
                                            lv_compListLayout.Items.Add(textItem)
                                        Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                                            field = New Routines.FieldDescriptor(col.ColumnName, Routines.FieldDescriptor.FieldDataTypes.BarCode, False, CBool(row("IsRequired")), CInt(row("MaxLength")))
                                            Dim barCodeItem As New ListViewItem(field.Name, 1)
                                            barCodeItem.Tag = field
                                            lv_compListLayout.Items.Add(barCodeItem)
                                        Case Routines.FieldDescriptor.FieldDataTypes.Image
                                            field = New Routines.FieldDescriptor(col.ColumnName, Routines.FieldDescriptor.FieldDataTypes.Image, False, CBool(row("IsRequired")), CInt(row("MaxLength")))
                                            Dim imageItem As New ListViewItem(field.Name, 0)
                                            imageItem.Tag = field
                                            lv_compListLayout.Items.Add(imageItem)
                                    End Select
                                End If
                                col = Nothing
                            Catch dataEx As Exception
                                Throw New ApplicationException(String.Format("Cannot add the database field {0}.", row("FieldName")), dataEx)
                            Finally
                                lv_compListLayout.EndUpdate()
                                lv_compListDesktop.EndUpdate()
                            End Try
                        End If
                    Catch rowEx As Exception
                        ' A failure inside one row is wrapped up to three times: as a layout or
                        ' database field error, then here, then by the outer Catch.
                        Throw New ApplicationException(String.Format("Can not add Template-Composer Field {0} to the field lists.", row("FieldName")), rowEx)
                    Finally
                        lv_compListLayout.EndUpdate()
                        lv_compListDesktop.EndUpdate()
                    End Try
                Next
                lv_compListDesktop.EndUpdate()
                lv_compListLayout.EndUpdate()
                Try
                    ' The card is reloaded only when State holds a non-empty card file name.
                    If State.CardFile IsNot Nothing AndAlso Len(State.CardFile) > 0 Then
                        ' The view modes and columns are rebuilt only when the desktop card has no
                        ' file name yet. The values are loaded and the record bound in either
                        ' case.
                        If CardCtl_Dtop.FileName Is Nothing OrElse Len(CardCtl_Dtop.FileName) = 0 Then
                            Dim card As CardCtl = CardCtl_Dtop
                            UpdateViewModes(State.CardFile, card)
                            RebuildColumns(card)
                        End If
                        LoadCardValues(CardCtl_Dtop)
                        BindCardRecord(CardCtl_Dtop, -1)
                    End If
                    ' Exit Sub here still runs the outer Finally, so the tables are disposed on
                    ' success as well.
                    Exit Sub
                Catch cardEx As Exception
                    Throw New ApplicationException("Cannot load the card file.", cardEx)
                End Try
            Catch ex As Exception
                ' The error is shown first and then rethrown as a plain Exception, so the caller
                ' sees it again.
                Routines.ShowError(ex, True, False, True)
                Throw New Exception("Cannot Load Template Composer Fields.", ex)
            End Try
        Finally
            ' Only the layout and data tables are disposed. The fields table, which may have lost
            ' rows in the loop, is left as is.
            If dtLayout IsNot Nothing Then
                dtLayout.Dispose()
                dtLayout = Nothing
            End If
            If dtData IsNot Nothing Then
                dtData.Dispose()
                dtData = Nothing
            End If
        End Try
    End Sub

    ''<summary>Loads the given card file into the desktop card</summary>
    ''<param name="fileName">String - the card file to load</param>
    Private Sub SelectCard(ByVal fileName As String)
        ' Len of Nothing is 0, so a Nothing name also returns here.
        If Len(fileName) = 0 Then Exit Sub
        Dim card As CardCtl = CardCtl_Dtop
        ' The card is saved to the template folder first, and its columns are rebuilt only after
        ' that.
        CopyCardFile(fileName, card)
        RebuildColumns(card)
        IsBusy = False
        If IsCardLocked Then
            Me.Refresh()
        End If
    End Sub

    ''<summary>Writes the card data of the given file into the export folder</summary>
    ''<param name="fileName">String - the card file</param>
    ''<param name="card">CardCtl - the card that holds the data</param>
    Friend Sub CopyCardFile(ByVal fileName As String, ByRef card As CardCtl)
        If Len(fileName) = 0 Then Exit Sub
        ' Folder security is updated only when the folder is created here, not when it already
        ' exists.
        If Not Directory.Exists(Routines.TemplateFolder) Then
            Directory.CreateDirectory(Routines.TemplateFolder)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.TemplateFolder, False, False)
        End If
        Try
            Xml_SaveDataQueryResultToFile(card, Routines.TemplateFolder, fileName)
        Catch appEx As ApplicationException
            If Routines.DetailedErrors Then
                Try
                    ' Starting a process on a folder path opens that folder in the shell.
                    Process.Start(Routines.TemplateFolder, "")
                Catch openEx As Exception
                    MessageBox.Show("Cannot open the file: " & openEx.Message)
                End Try
                ' The pattern matches every file whose name begins with the card's file name. For
                ' FileName "Members", both "Members.xml" and "Members_old.xml" match. If FileName
                ' is Nothing, the pattern is just "*" and matches every file.
                Dim files As String() = Directory.GetFiles(Routines.TemplateFolder, card.FileName & "*")
                For Each cardFile As String In files
                    Try
                        Process.Start(cardFile, "")
                    Catch fileEx As Exception
                        MessageBox.Show("Cannot open the file: " & fileEx.Message)
                    End Try
                Next
            End If
            ' The error message is shown whether or not detailed errors are on.
            MessageBox.Show(appEx.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try
    End Sub

    ''<summary>Loads the data of the given file into a card and sets the matching view mode</summary>
    ''<param name="fileName">String - the card file to load</param>
    ''<param name="card">CardCtl - target CardCtl to load the XML data into</param>
    Private Sub UpdateViewModes(ByVal fileName As String, ByRef card As CardCtl)
        Dim loadedCount As Integer
        Dim folder As String = Routines.TemplateFolder
        ' In Visual Basic, comparing a string with Nothing treats Nothing as an empty string, so
        ' this test is false for both Nothing and "".
        If fileName <> Nothing Then
            ' "Cancel" is treated as no file chosen, and nothing is loaded.
            If fileName = "Cancel" Then Exit Sub
            If fileName = String.Empty Then Exit Sub
            If Not Directory.Exists(folder) Then Exit Sub
            ' loadedCount is reset before it is passed to the loader on the next line.
            loadedCount = 0
            CardEvents.LoadXMLDataFromFiles(card, folder, fileName, loadedCount)
            If card Is CardCtl_Dtop Then
                ' A card with no data source after loading offers only the layout-only view, so
                ' the other two options are disabled.
                If IsNothing(card.DataSource) Then
                    rb_Dtop_ListView.Enabled = False
                    rb_Dtop_Composer.Enabled = False
                    rb_Dtop_LayoutOnly.Checked = True
                Else
                    rb_Dtop_ListView.Enabled = True
                    rb_Dtop_Composer.Enabled = True
                    If rb_Dtop_Composer.Checked Then
                        CardCtl_Dtop.ViewMode = WeldeVik.Controls.ViewMode.CardView_Composer
                    ElseIf rb_Dtop_LayoutOnly.Checked Then
                        CardCtl_Dtop.ViewMode = WeldeVik.Controls.ViewMode.CardView_LayoutOnly
                    ElseIf rb_Dtop_ListView.Checked Then
                        CardCtl_Dtop.ViewMode = WeldeVik.Controls.ViewMode.ListView
                    Else
                        rb_Dtop_Composer.Checked = True
                        CardCtl_Dtop.ViewMode = WeldeVik.Controls.ViewMode.CardView_Composer
                    End If
                End If
            ElseIf card Is CardCtl_Layout Then
                If IsNothing(card.DataSource) Then
                    rb_Layout_ListView.Enabled = False
                    rb_Layout_Composer.Enabled = False
                    rb_Layout_LayoutOnly.Checked = True
                Else
                    rb_Layout_ListView.Enabled = True
                    rb_Layout_Composer.Enabled = True
                    If rb_Layout_Composer.Checked Then
                        CardCtl_Layout.ViewMode = WeldeVik.Controls.ViewMode.CardView_Composer
                    ElseIf rb_Layout_LayoutOnly.Checked Then
                        CardCtl_Layout.ViewMode = WeldeVik.Controls.ViewMode.CardView_LayoutOnly
                    ElseIf rb_Layout_ListView.Checked Then
                        CardCtl_Layout.ViewMode = WeldeVik.Controls.ViewMode.ListView
                    Else
                        rb_Layout_Composer.Checked = True
                        CardCtl_Layout.ViewMode = WeldeVik.Controls.ViewMode.CardView_Composer
                    End If
                End If
                LblCardHolderCount.Text = "Records: " & CStr(card.RecordCount)
                lp_CharCount.Text = "Cards: " & CStr(card.RecordCount)
            End If
            ' The card is made visible and its Modified flag cleared, so a fresh load does not
            ' count as an unsaved change.
            card.Visible = True
            If card.Modified Then
                card.Modified = False
            End If
        End If
    End Sub

    Private Sub FillComboBox(ByVal combo As ComboBox, ByVal allFiles As Boolean, ByVal fullPaths As Boolean)
        ' The DataSource is cleared first, because a WinForms ComboBox does not allow its Items to
        ' be changed while a data source is bound.
        combo.DataSource = Nothing
        combo.Items.Clear()
        combo.BeginUpdate()
        ' Each returned value is stored as a string. The two flags are passed through to
        ' GetCardFiles unchanged.
        For Each value As Object In Routines.GetCardFiles(allFiles, fullPaths)
            combo.Items.Add(CStr(value))
        Next
        combo.EndUpdate()
    End Sub

    Private Sub FillEditorItems(ByVal combo As ComboBox)
        ' The method does nothing unless there is at least one tab page, the grid has a row, and
        ' that row's FieldDataFormat cell uses a ComboBoxEditor.
        If LayoutTabs.TabPages.Count >= 1 AndAlso CardDataGrid.DataRows.Count > 0 _
            AndAlso TypeOf CardDataGrid.DataRows(0).Cells("FieldDataFormat").CellEditor Is Xceed.Grid.Editors.ComboBoxEditor Then
            Dim editor As Xceed.Grid.Editors.ComboBoxEditor = DirectCast(CardDataGrid.DataRows(0).Cells("FieldDataFormat").CellEditor, Xceed.Grid.Editors.ComboBoxEditor)
            editor.Items.Clear()
            Dim itemText As String
            For Each item As Object In combo.Items
                itemText = CStr(item)
                ' Entries wrapped in [[ ]] are skipped, so "[[Composite]]" appears only once, as
                ' the last item. For example, combo items "A.xml" and "[[Composite]]" give the
                ' editor "A.xml" followed by "[[Composite]]".
                If Not (itemText.StartsWith("[[") AndAlso itemText.EndsWith("]]")) Then
                    editor.Items.Add(CStr(item))
                End If
            Next
            editor.Items.Add("[[Composite]]")
        End If
    End Sub

#End Region

#End Region
End Class
