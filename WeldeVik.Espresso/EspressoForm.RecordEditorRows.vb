' Builds and tears down the record editing grid GrdDataEdit, and does two small jobs on the
' separate dataGrid. BuildRowEditors detaches handlers from any existing rows through
' RefreshEditors and clears the grid. It then has BuildComboColumn add the leading key-chooser
' row, and adds one editor row per field description from the tables table, sorted by name. Each
' row's cells are wired to shared handlers for value changes, clicks, key presses and
' double-clicks, and RefreshEditors removes those same handlers before rows are cleared.
' HookCellEvents removes double-click handlers from dataGrid's cells, and SyncRows selects all of
' dataGrid's rows.
#Region "Imports"
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports Xceed.Grid
Imports IDCardCtl
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports Xceed.Compression
Imports EspressoLib.GlobalDefs
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Web
Imports System.Drawing.Printing
Imports WeldeVik.Espresso.Routines
Imports System.Management
Imports Xceed.Editors
Imports System.Runtime.InteropServices

#End Region

#Disable Warning BC40000, BC42016, BC42105, BC42105, IDE1006

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region "Form Designer Variables"

#End Region

#Region "API Declarations and functions"

#End Region


#Region "Fiche"

    ''' <summary>
    ''' Fills GrdDataEdit with one row for the key chooser, then one row per field described in the
    ''' tables table, laid out by the field's type.
    ''' </summary>
    Friend Sub BuildRowEditors(ByVal record As System.Data.DataRow)
        Try
            ' Tag is reset first, so if building fails partway it no longer holds the previous
            ' record's key; it is set again only after every row is built.
            GrdDataEdit.Tag = ""
            If (GrdDataEdit.DataRows.Count > 0) Then
                ' Handlers are detached before Clear so the discarded rows and their editors no
                ' longer call into this form.
                RefreshEditors(Nothing)
                GrdDataEdit.DataRows.Clear()
            End If

            ' The key-chooser row always comes first; the name it shows is read from the record's
            ' fields column.
            BuildComboColumn(CStr(record.Item(fields)), False)

            Dim line As System.Data.DataRow
            ' Descriptions are filtered by sel_Table and sorted ascending on Name__colonne, so
            ' rows appear in that order below the key row; an empty result leaves only the key
            ' row.
            Dim lines As System.Data.DataRow() = _dataSet.Tables(tables).Select(sel_Table, Name__colonne & " ASC")
            For Each line In lines
                Dim linename As String = CStr(line.Item(TableName_colonne))
                Dim retrieveField As Boolean = True
                If (retrieveField) Then
                    Dim gridRow As Xceed.Grid.DataRow = GrdDataEdit.DataRows.AddNew()
                    gridRow.BeginEdit()
                    ' The row keeps the field name and its type code in its own cells, while the
                    ' record column named by linename supplies the value.
                    gridRow.Cells(Name__cell).Value = linename
                    gridRow.Cells(Type_cell).Value = CStr(line.Item(c_Type))
                    ' A type code matching none of the cases still gets a row with name and type,
                    ' but no value and only the key and double-click handlers added below.
                    Select Case CStr(line.Item(c_Type))
                        Case Routines.FieldDescriptor.FieldDataTypes.Text
                            ' Convert.ToString turns DBNull into an empty string, so a missing
                            ' value shows as a blank cell. The ValueChanged handler is added after
                            ' the value is set, so filling the row does not raise
                            ' OnEditorValueChanged.
                            gridRow.Cells(columnCell).Value = Convert.ToString(record.Item(linename))
                            AddHandler gridRow.Cells(columnCell).ValueChanged, AddressOf OnEditorValueChanged
                        Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                            gridRow.Cells(columnCell).Value = Convert.ToString(record.Item(linename))
                            AddHandler gridRow.Cells(columnCell).ValueChanged, AddressOf OnEditorValueChanged
                        Case Routines.FieldDescriptor.FieldDataTypes.Image
                            ' For images the visible cell shows only an empty string or a message
                            ' from LangueManager, while the real value goes to Identifiant_cell.
                            ' For example, a stored value "a.jpg" shows the message and keeps
                            ' "a.jpg" in Identifiant_cell. Changes are therefore watched on
                            ' Identifiant_cell, and the visible cell is read-only, with clicks
                            ' routed to HandleCellEnter.
                            If Convert.ToString(record.Item(linename)).Length = 0 Then
                                gridRow.Cells(columnCell).Value = ""
                                gridRow.Cells(Identifiant_cell).Value = ""
                            Else
                                gridRow.Cells(columnCell).Value = LangueManager.Message(1571)
                                gridRow.Cells(Identifiant_cell).Value = CStr(record.Item(linename))
                            End If

                            gridRow.Cells(columnCell).ReadOnly = True
                            AddHandler gridRow.Cells(Identifiant_cell).ValueChanged, AddressOf OnEditorValueChanged
                            AddHandler gridRow.Cells(Name__cell).Click, AddressOf HandleCellEnter
                            AddHandler gridRow.Cells(columnCell).Click, AddressOf HandleCellEnter
                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                            ' Conditional fields use a check box for both display and editing;
                            ' RefreshEditors later recognises the CheckBoxEditor to detach the
                            ' activation, deactivation and click handlers added here.
                            Dim viewer As New Xceed.Grid.Viewers.CheckBoxViewer
                            gridRow.Cells(columnCell).CellViewerManager = viewer
                            Dim editor As New Xceed.Grid.Editors.CheckBoxEditor
                            gridRow.Cells(columnCell).CellEditorManager = editor
                            gridRow.Cells(columnCell).HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                            gridRow.Cells(columnCell).Value = Convert.ToString(record.Item(linename))
                            AddHandler editor.ActivatingControl, AddressOf BindCellEditor
                            AddHandler editor.DeactivatingControl, AddressOf RegisterCellEditor
                            AddHandler gridRow.Cells(columnCell).ValueChanged, AddressOf OnEditorValueChanged
                            AddHandler gridRow.Cells(columnCell).Click, AddressOf HandleCheckBoxClick
                    End Select

                    ' Every row, whatever its type, gets the key and double-click handlers on its
                    ' name and value cells.
                    AddHandler gridRow.Cells(Name__cell).KeyDown, AddressOf SuppressEditorKey
                    AddHandler gridRow.Cells(columnCell).KeyDown, AddressOf SuppressEditorKey
                    AddHandler gridRow.Cells(Name__cell).DoubleClick, AddressOf OnCellDoubleClick
                    AddHandler gridRow.Cells(columnCell).DoubleClick, AddressOf OnCellDoubleClick
                    gridRow.EndEdit()
                End If
            Next
            ' A detached record belongs to no table yet, so Tag becomes Nothing; otherwise Tag
            ' holds the record's Table__colonne value.
            If (record.RowState = DataRowState.Detached) Then
                GrdDataEdit.Tag = Nothing
            Else
                GrdDataEdit.Tag = record.Item(Table__colonne)
            End If
            Me.Refresh()
        Catch ex As Exception
            ' A failure is reported through Routines.ShowError, and the rows added before it stay
            ' in the grid.
            Routines.ShowError(ex, True, False, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the key-chooser row: a bold reservedFieldName label with a combo box listing the card
    ''' document's field names plus reservedFieldName, showing tableName as its value. verbose
    ''' becomes True when tableName equals one of the field names, including names left out of the
    ''' list; otherwise it is left unchanged.
    ''' </summary>
    Private Sub BuildComboColumn(ByVal tableName As String, ByRef verbose As Boolean)
        Try
            Dim gridRow As Xceed.Grid.DataRow = GrdDataEdit.DataRows.AddNew()
            gridRow.BeginEdit()
            gridRow.Cells(Name__cell).Value = reservedFieldName
            gridRow.Cells(columnCell).Value = tableName

            gridRow.Cells(Type_cell).Value = CStr(Routines.FieldDescriptor.FieldDataTypes.Text)
            Dim ec As Xceed.Grid.Editors.ComboBoxEditor
            ec = New Xceed.Grid.Editors.ComboBoxEditor
            ' With free text off, only listed items can be chosen.
            ec.TemplateControl.AllowFreeText = False

            gridRow.Cells(columnCell).CellEditorManager = ec

            gridRow.Cells(Name__cell).Font = New System.Drawing.Font(gridRow.Cells(Name__cell).Font, FontStyle.Bold)

            Dim i As Object
            For Each i In cardDocument.FieldNames
                Dim columnName As String = CStr(i)

                ' Names that both start with OrigFileNameFieldName and end with
                ' ideCardsFileNameFieldName are left out of the list, but the match test below
                ' still runs for them.
                If Not (columnName.StartsWith(OrigFileNameFieldName) AndAlso columnName.EndsWith(ideCardsFileNameFieldName)) Then
                    ec.Items.Add(CStr(i))
                End If
                If (tableName = columnName) Then
                    verbose = True
                End If
            Next
            ' reservedFieldName is always offered as the last item, after the document's names.
            ec.Items.Add(reservedFieldName)

            gridRow.EndEdit()
            GrdDataEdit.SelectedRows.Clear()
            ' Handlers are attached only after EndEdit, so setting the initial value does not
            ' raise OnEditorValueChanged.
            AddHandler ec.ActivatingControl, AddressOf BindCellEditor
            AddHandler ec.DeactivatingControl, AddressOf RegisterCellEditor
            AddHandler gridRow.Cells(columnCell).ValueChanged, AddressOf OnEditorValueChanged
            AddHandler gridRow.Cells(Name__cell).DoubleClick, AddressOf OnCellDoubleClick
            AddHandler gridRow.Cells(columnCell).DoubleClick, AddressOf OnCellDoubleClick
            AddHandler gridRow.Cells(Name__cell).KeyDown, AddressOf SuppressEditorKey
            AddHandler gridRow.Cells(columnCell).KeyDown, AddressOf SuppressEditorKey
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try
    End Sub

    ''' <summary>
    ''' With no row given, every row of GrdDataEdit is handled in turn. Removing a handler that was
    ''' never attached does nothing, so every row goes through the full set of removals.
    ''' </summary>
    Private Sub RefreshEditors(Optional ByVal gridRow As Xceed.Grid.DataRow = Nothing)
        If (gridRow IsNot Nothing) Then
            ' Any error from a row is swallowed, so the loop in the Else branch goes on to the
            ' next row.
            Try
                ' The editor type tells which handlers BuildRowEditors gave the row: a combo box
                ' marks the key row, a check box a Conditional field, and anything else may be an
                ' image row with an Identifiant_cell handler.
                If (TypeOf (gridRow.Cells(columnCell).CellEditorManager) Is Xceed.Grid.Editors.ComboBoxEditor) Then
                    Dim ed As Xceed.Grid.Editors.ComboBoxEditor = CType(gridRow.Cells(columnCell).CellEditorManager, Xceed.Grid.Editors.ComboBoxEditor)
                    RemoveHandler ed.ActivatingControl, AddressOf BindCellEditor
                    RemoveHandler ed.DeactivatingControl, AddressOf RegisterCellEditor
                    ed = Nothing
                ElseIf (TypeOf (gridRow.Cells(columnCell).CellEditorManager) Is Xceed.Grid.Editors.CheckBoxEditor) Then
                    RemoveHandler gridRow.Cells(columnCell).Click, AddressOf HandleCheckBoxClick
                    Dim ed As Xceed.Grid.Editors.CheckBoxEditor = CType(gridRow.Cells(columnCell).CellEditorManager, Xceed.Grid.Editors.CheckBoxEditor)
                    RemoveHandler ed.ActivatingControl, AddressOf BindCellEditor
                    RemoveHandler ed.DeactivatingControl, AddressOf RegisterCellEditor
                    ed = Nothing
                Else
                    RemoveHandler gridRow.Cells(Identifiant_cell).ValueChanged, AddressOf OnEditorValueChanged
                End If

                ' These removals apply to every row type.
                RemoveHandler gridRow.Cells(Name__cell).Click, AddressOf HandleCellEnter
                RemoveHandler gridRow.Cells(columnCell).Click, AddressOf HandleCellEnter
                RemoveHandler gridRow.Cells(columnCell).ValueChanged, AddressOf OnEditorValueChanged

                RemoveHandler gridRow.Cells(Name__cell).KeyDown, AddressOf SuppressEditorKey
                RemoveHandler gridRow.Cells(columnCell).KeyDown, AddressOf SuppressEditorKey

                RemoveHandler gridRow.DoubleClick, AddressOf OnCellDoubleClick
                RemoveHandler gridRow.Cells(Name__cell).DoubleClick, AddressOf OnCellDoubleClick
                RemoveHandler gridRow.Cells(columnCell).DoubleClick, AddressOf OnCellDoubleClick
            Catch ex As Exception
            End Try
        Else
            Dim item As Xceed.Grid.DataRow
            For Each item In GrdDataEdit.DataRows
                RefreshEditors(item)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Only removes OnCellDoubleClick from the cells of dataGrid, from every row when none is
    ''' passed or from the given row alone; nothing is attached here, and errors are ignored.
    ''' </summary>
    Private Sub HookCellEvents(Optional ByVal gridRow As Xceed.Grid.DataRow = Nothing)
        Try
            If (gridRow Is Nothing) Then
                For Each item As Xceed.Grid.DataRow In dataGrid.DataRows
                    For Each gridCell As Xceed.Grid.Cell In item.Cells
                        RemoveHandler gridCell.DoubleClick, AddressOf OnCellDoubleClick

                    Next gridCell
                Next item
            Else
                For Each gridCell As Xceed.Grid.Cell In gridRow.Cells
                    RemoveHandler gridCell.DoubleClick, AddressOf OnCellDoubleClick
                Next gridCell
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects every data row of dataGrid, with BeginInit and EndInit bracketing the whole loop.
    ''' </summary>
    Private Sub SyncRows()


        dataGrid.BeginInit()
        Dim item As Xceed.Grid.DataRow
        For Each item In dataGrid.DataRows
            ' The Contains check keeps a row that is already selected from being added to
            ' SelectedRows a second time.
            If (Not dataGrid.SelectedRows.Contains(item)) Then
                dataGrid.SelectedRows.Add(item)
            End If

        Next
        dataGrid.EndInit()

    End Sub

#End Region

End Class
