Imports System.IO
Imports Crownwood.Magic.Menus
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw

Partial Public Class EspressoForm

    ' Hidden strings and keys of the field-list, editor-value and data-entry-grid pieces (looked up by name); those naming a field-grid cell carry its name.
    Friend Const CI_CONTROL As String = columnCell
    Friend Const CI_NMCTADRHID As String = Name__cell
    Friend Const CI_FNAME As String = "[CI_FNAME]"
    Friend Const gDBTBLURL As String = Type_cell
    Friend Const COLUMN_VALUE As String = columnCell
    Friend Const COLUMN_DATA_TYPE As String = Type_cell
    Friend Const COLUMN_EDITOR_TYPE As String = "[COLUMN_EDITOR_TYPE]"
    Friend Const COLUMN_FIELD_NAME As String = Name__cell
    Friend Const COLUMN_RECORD_ID As String = "[COLUMN_RECORD_ID]"
    Friend Const EDITOR_TYPE_LIST As String = "[EDITOR_TYPE_LIST]"
    Friend Const TAG_LOADING As String = "[TAG_LOADING]"
    Friend Const SCROLLBAR_TYPE_NAME As String = "VScrollBar"
    Friend Const FIT_COLUMNS_ERROR_FORMAT As String = "[FIT_COLUMNS_ERROR_FORMAT] {0}"
    Friend Const RECORD_COUNT_FORMAT As String = "[RECORD_COUNT_FORMAT] {0} / {1}"
    Friend Const PROGRESS_TITLE As String = "[PROGRESS_TITLE]"
    Friend Const PROGRESS_FORMAT As String = "[PROGRESS_FORMAT] {0} / {1}"
    Friend Const PROGRESS_DONE As String = "[PROGRESS_DONE]"
    Friend Const CARD_TYPE_PREFIX As String = "[CARD_TYPE_PREFIX]"
    Friend Const ASSEMBLIES_NOT_PRESENT As String = "[ASSEMBLIES_NOT_PRESENT]"
    Friend Const ASSEMBLIES_NOT_PRESENT_MESSAGE As String = "[ASSEMBLIES_NOT_PRESENT_MESSAGE]"
    Friend Const ASSEMBLIES_NOT_PRESENT_TITLE As String = "[ASSEMBLIES_NOT_PRESENT_TITLE]"
    Friend Const WMI_SERVICE_RPC As String = "[WMI_SERVICE_RPC]"
    Friend Const RESTART_COMPUTER As String = "[RESTART_COMPUTER]"
    Friend Const MORE_INFO As String = "[MORE_INFO]"
    Friend Const DB_MSG_SAVEIMAGEFILTER As String = "DB_MSG_SAVEIMAGEFILTER"
    Friend Const DB_MSG_OPEN_STATUS As String = "DB_MSG_OPEN_STATUS"
    Friend Const DB_MSG_SAVE_STATUS As String = "DB_MSG_SAVE_STATUS"
    Friend Const DB_MSG_OF_STATUS As String = "DB_MSG_OF_STATUS"
    Friend Const DB_MSG_SAVERIGHTS As String = "DB_MSG_SAVERIGHTS"
    ' Extensions, upper case as the save code compares them (it appends "PNG" the same way).
    Friend Const SAVE_TIFF As String = "TIFF"
    Friend Const SAVE_TIF As String = "TIF"
    Friend Const SAVE_GIF As String = "GIF"
    Friend Const SAVE_BMP As String = "BMP"
    Friend Const SAVE_EMF As String = "EMF"
    ' The field definitions' table; all rows in their stored order.
    Friend Const FIELDS_TABLE As String = Routines.FieldInfoTableName
    Friend Const FIELDS_FILTER As String = ""
    Friend Const FIELDS_SORT As String = ""
    ' The record selector of the data page (EspressoForm.DataEntryGrid): its entries, and the filter expressions they make.
    Friend Const SELECTOR_ALL As String = "[SELECTOR_ALL]"
    Friend Const SELECTOR_FILTERED As String = "[SELECTOR_FILTERED]"
    Friend Const SELECTOR_WITH_IMAGE As String = "[SELECTOR_WITH_IMAGE]"
    Friend Const SELECTOR_WITHOUT_IMAGE As String = "[SELECTOR_WITHOUT_IMAGE]"
    Friend Const SELECTOR_OTHER As String = "[SELECTOR_OTHER]"
    Friend Const RECORDS_FILTER As String = ""
    Friend Const COLUMN_DataTypes As String = Routines.DataTypeColumn
    Friend Const COLUMN_DATABASE_COLUMN_NAME As String = Routines.FieldNameColumn
    Friend Const FILTER_JOIN As String = " OR "
    Friend Const IMAGE_FILTER_START As String = "(["
    Friend Const IMAGE_FILTER_MIDDLE As String = "] IS NOT NULL AND ["
    Friend Const IMAGE_FILTER_END As String = "] <> '')"
    Friend Const NO_IMAGE_FILTER_START As String = "(ISNULL(["
    Friend Const NO_IMAGE_FILTER_END As String = "], '') = '')"
    Friend Const LIST_SEPARATOR As String = ","
    Friend Const QUOTE As String = "'"
    Friend Const IN_FILTER_START As String = "[Template] IN ("
    Friend Const IN_FILTER_END As String = ")"
    Friend Const OTHER_FILTER_SUFFIX As String = ""
    Friend Const SELECTOR_FILTER_START As String = "[Template] = '"

    ''' <summary>The card files of the data folder (set by EspressoForm.OpenDocument).</summary>
    Friend ReadOnly CardFileList As New FileListBox

    ''' <summary>The card files now in CardFileList's folder.</summary>
    Friend ReadOnly Property CurrentDocument As CardFileListing
        Get
            CardFileList.Refresh()
            Return New CardFileListing(CardFileList.Items)
        End Get
    End Property

    Private Function Message(ByVal key As String) As String
        Return "[" & key & "]"
    End Function

    Private Function GetDictMsg(ByVal id As DictReod) As String
        Return "[" & id.ToString() & "]"
    End Function

    Private Function ReadDictVariable(ByVal id As DictReod) As String
        Return GetDictMsg(id)
    End Function

    ' Other names of the window's controls.
    Friend ReadOnly Property tabControl As Crownwood.Magic.Controls.TabControl
        Get
            Return TabMain
        End Get
    End Property
    Friend ReadOnly Property cardFileComboBox As ComboBox
        Get
            Return CboDesignTemplate
        End Get
    End Property
    Friend ReadOnly Property previewPictureBox As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property
    Friend ReadOnly Property cardPictureBox As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property
    Friend ReadOnly Property previewGroupBox As Panel
        Get
            Return PnlEditStaticImage
        End Get
    End Property
    Friend ReadOnly Property grpImage As Panel
        Get
            Return PnlEditStaticImage
        End Get
    End Property
    Friend ReadOnly Property splitImageBoxes As Panel
        Get
            Return PnlEditStaticImage
        End Get
    End Property
    Friend ReadOnly Property splitImageText As Panel
        Get
            Return PnlEditStaticText
        End Get
    End Property
    Friend ReadOnly Property navigationPanel As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property
    Friend ReadOnly Property statusPanelRecords As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property
    Friend ReadOnly Property panelRecordStatus As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property
    Friend ReadOnly Property labelRecordStatus As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property
    Friend ReadOnly Property FieldsPanel As Panel
        Get
            Return PnlFieldLists
        End Get
    End Property
    Friend ReadOnly Property PropertiesPanel As GroupBox
        Get
            Return GbEditStaticData
        End Get
    End Property
    Friend ReadOnly Property trkZoomFront As TrackBar
        Get
            Return TbFrontBackground
        End Get
    End Property
    Friend ReadOnly Property trkZoomBack As TrackBar
        Get
            Return TbBackBackground
        End Get
    End Property
    Friend ReadOnly Property grpFront As GroupBox
        Get
            Return GbFrontBackground
        End Get
    End Property
    Friend ReadOnly Property grpBack As GroupBox
        Get
            Return GbBackBackground
        End Get
    End Property
    Friend ReadOnly Property pnlCards As Panel
        Get
            Return PnlDesignCardCenter
        End Get
    End Property
    Friend ReadOnly Property optGrid As RadioButton
        Get
            Return RbDesignViewBoth
        End Get
    End Property
    Friend ReadOnly Property optMerged As RadioButton
        Get
            Return RbDesignViewFront
        End Get
    End Property
    Friend ReadOnly Property optTemplate As RadioButton
        Get
            Return RbDesignViewBack
        End Get
    End Property
    Friend ReadOnly Property radioDataGrid As RadioButton
        Get
            Return RbPrintViewBoth
        End Get
    End Property
    Friend ReadOnly Property radioText As RadioButton
        Get
            Return RbPrintViewFront
        End Get
    End Property
    Friend ReadOnly Property radioImage As RadioButton
        Get
            Return RbPrintViewBack
        End Get
    End Property
    ' The print page's selected-record edit button, which the window does not build: a detached one takes its state.
    Private ReadOnly NoEditButton As New Button
    Friend ReadOnly Property btnEdit As Button
        Get
            Return NoEditButton
        End Get
    End Property
    Friend ReadOnly Property btnEditRecord As Button
        Get
            Return NoEditButton
        End Get
    End Property
    ' The window has no cancel button: a detached one takes the state the field lists give it.
    Private ReadOnly NoCancelButton As New Button
    Friend ReadOnly Property btnCancel As Button
        Get
            Return NoCancelButton
        End Get
    End Property
    Friend ReadOnly Property btnPrevRecord As Button
        Get
            Return PreviousRecordButton
        End Get
    End Property
    Friend ReadOnly Property btnNextRecord As Button
        Get
            Return NextRecordButton
        End Get
    End Property
    ' The window has no refresh button: a detached one takes its state.
    Private ReadOnly NoRefreshButton As New Button
    Friend ReadOnly Property btnRefresh As Button
        Get
            Return NoRefreshButton
        End Get
    End Property
    Friend ReadOnly Property buttonSearchText As Button
        Get
            Return BtnFindCardHolder
        End Get
    End Property
    Friend ReadOnly Property grpOptions As GroupBox
        Get
            Return GbPrintView
        End Get
    End Property
    Friend ReadOnly Property grpCardOptions As GroupBox
        Get
            Return GbPrintView
        End Get
    End Property
    Friend ReadOnly Property tsbPreview As GroupBox
        Get
            Return GbPrintView
        End Get
    End Property
    Friend ReadOnly Property grpRecordDetails As Panel
        Get
            Return recordGroupBox
        End Get
    End Property
    Friend ReadOnly Property txtPrimary As TextBox
        Get
            Return TxtStaticText
        End Get
    End Property
    Friend ReadOnly Property txtSecondary As TextBox
        Get
            Return TxtStaticBarcode
        End Get
    End Property
    Friend ReadOnly Property editMergeFilter As TextBox
        Get
            Return TxtFindCardHolder
        End Get
    End Property
    Friend ReadOnly Property comboCitizenSelector As ComboBox
        Get
            Return CboDataEntryTemplate
        End Get
    End Property
    Friend ReadOnly Property comboMerge As ComboBox
        Get
            Return CboDataEntryTemplate
        End Get
    End Property
    Friend ReadOnly Property menuItemEdit As MenuItem
        Get
            Return MiFieldDefinitionProperties
        End Get
    End Property
    ' A record Delete command of the menu bar, which the window does not build (the grid's own Delete item is not it).
    Friend ReadOnly Property mnuDelete As MenuCommand
        Get
            Return MenuOf("[mnuDelete]")
        End Get
    End Property
    Friend ReadOnly Property dataComboBox As ComboBox
        Get
            Return CboDataEntryTemplate
        End Get
    End Property
    ' The print page's controls for one selected record, which the window does not build: detached ones take their state.
    Private ReadOnly NoRecordPanel As New Panel, NoRecordGroupBox As New Panel
    Friend ReadOnly Property recordPanel As Panel
        Get
            Return NoRecordPanel
        End Get
    End Property
    Friend ReadOnly Property recordGroupBox As Panel
        Get
            Return NoRecordGroupBox
        End Get
    End Property
    Friend ReadOnly Property btnNext As Button
        Get
            Return NextRecordButton
        End Get
    End Property

    ' Menu commands by their text; a command not (yet) built gives a detached one, so callers can set its state.
    Private Function MenuOf(ByVal text As String) As MenuCommand
        Return If(Menus.Find(text), New MenuCommand(text))
    End Function
    Friend ReadOnly Property mnuPrint As MenuCommand
        Get
            Return MenuOf(txtFilePrint)
        End Get
    End Property
    Friend ReadOnly Property mnuPrintWizard As MenuCommand
        Get
            Return MenuOf(txtFilePrint)
        End Get
    End Property
    Friend ReadOnly Property mnuPrintPreview As MenuCommand
        Get
            Return MenuOf(txtFilePrintPreview)
        End Get
    End Property
    Friend ReadOnly Property mnuPageSetup As MenuCommand
        Get
            Return MenuOf(txtFilePrintSetup)
        End Get
    End Property
    ' The export command (branch 1077 of OnMenuCommandClick), not the archive command.
    Friend ReadOnly Property mnuExport As MenuCommand
        Get
            Return MenuOf("[1077]")
        End Get
    End Property
    ' The card device commands (erase, verify, engine, last action) sit under the device setup command.
    Friend ReadOnly Property tspEraseCard As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property tspVerifyCard As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property tsiVerifyCard As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property tspCardEngine As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property tsiCardEngine As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property tspLastAction As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property tsiLastAction As MenuCommand
        Get
            Return MenuOf(txtFileSetupIDCardDevices)
        End Get
    End Property
    Friend ReadOnly Property mnuEdit As MenuCommand
        Get
            Return If(EditMenuCommand, MenuOf(txtOptions))
        End Get
    End Property

    ' The grids and card that the record-edit handlers (EspressoForm.EditorValueChange) work on.
    Private Shared Function djDtaGrdCol(ByVal f As EspressoForm) As Xceed.Grid.GridControl
        Return f.GrdDataEdit
    End Function
    Private Shared Function djDtaGrdRow(ByVal f As EspressoForm) As Xceed.Grid.GridControl
        Return f.GrdAllCardHolders
    End Function
    Private Shared Function cdCrdCtl(ByVal f As EspressoForm) As CardCtl
        Return f.CcPrint
    End Function
    Private Shared Function CurrentAnnotatedImageBox(ByVal f As EspressoForm) As PictureBox
        Return f.PbStaticImage
    End Function

    ''' <summary>Index of the selected record row in the record grid, -1 when none.</summary>
    Private Shared Function GetCurrentRecordIndex(ByVal f As EspressoForm) As Integer
        If f.GrdAllCardHolders.SelectedRows.Count = 0 Then Return -1
        Return f.GrdAllCardHolders.DataRows.IndexOf(CType(f.GrdAllCardHolders.SelectedRows(0), Xceed.Grid.DataRow))
    End Function

    ''' <summary>A record's card file changed: load that card file into the card.</summary>
    Private Sub AfterExchange(ByVal f As EspressoForm, ByVal cardFile As String, ByRef card As CardCtl)
        f.CopyCardFile(cardFile, card)
        f.LoadCardValues(card)
    End Sub

    Private Sub ManageCheckedSoftLink(ByVal f As EspressoForm, ByVal card As CardCtl)
        f.RebuildColumns(card)
    End Sub

    Private Sub RefreshCardView(ByVal f As EspressoForm, ByVal card As CardCtl)
        card.Refresh()
    End Sub

    Private Sub SelectCardRecord(ByVal f As EspressoForm, ByVal card As CardCtl, ByVal recordId As Integer)
        f.BindCardRecord(card, recordId)
    End Sub

    ''' <summary>Commits one record row edited from the field grid; the data set is saved by the caller.</summary>
    Private Shared Sub SaveFieldRecord(ByVal f As EspressoForm, ByVal record As DataRow)
        record.EndEdit()
        f.DataChanged = True
    End Sub

    ''' <summary>The fields a conditional field shows or hides (its Items), from the field lists.</summary>
    Private Function GetConditionalFields(ByVal f As EspressoForm, ByVal fieldName As String) As ArrayList
        For Each list As ListBox In New ListBox() {f.LbDynamicFields, f.LbStaticFields}
            For Each item As Object In list.Items
                If TypeOf item Is Routines.FieldDescriptor AndAlso CType(item, Routines.FieldDescriptor).Name = fieldName Then
                    Return If(CType(item, Routines.FieldDescriptor).Items, New ArrayList)
                End If
            Next
        Next
        Return New ArrayList
    End Function

    ''' <summary>The value list of a merged conditional field: its Items in the field lists.</summary>
    Private Function GetMergeValue(ByVal fieldName As String) As ArrayList
        Return GetConditionalFields(Me, fieldName)
    End Function

    Private Sub ParseImageInfo(ByVal info As String, ByRef imageFile As String, ByRef bounds As RectangleF)
        Routines.ParseBounds(info, imageFile, bounds)
    End Sub

    Private Function GetRecordFileName(ByVal fieldName As String, ByVal index As Integer) As String
        Return GetImageFilename(fieldName, index)
    End Function

    Private Sub UpdateCaption()
        RefreshTemplateTitle()
    End Sub

    Private Sub PromptAdministratorLogon()
        UpdateAdminMode()
    End Sub

    Private Sub ArrangeControls()
        RefreshPaneLayout()
    End Sub

    Private Sub UpdatePreview()
        RefreshWithoutRedraw()
    End Sub

    Private Sub UpdateFormState()
        UpdateMenuStatus()
    End Sub

    Private Sub ReloadCard(ByVal fileName As String, ByVal card As CardCtl)
        UpdateViewModes(fileName, card)
        LoadCardValues(card)
    End Sub

    Private Sub RefreshCardData(ByVal card As CardCtl)
        LoadCardValues(card)
        RebuildColumns(card)
    End Sub

    Private Sub InitializeCard(ByVal card As CardCtl)
        LoadCardValues(card)
    End Sub

    Private Sub LoadSecondCardValues(ByVal card As CardCtl)
        LoadCardValues(card)
    End Sub

    Private Function CreateOpenFileDialog() As OpenFileDialog
        Return Routines.CreateOpenFileDialog(Me)
    End Function

    Private Shared Sub ClearFileAttributes(ByVal path As String)
        If File.Exists(path) Then File.SetAttributes(path, FileAttributes.Normal)
    End Sub

    ''' <summary>Drops the preview picture of the selected field.</summary>
    Private Sub DestoryPreviewImage()
        If PbStaticImage.Image IsNot Nothing Then PbStaticImage.Image.Dispose()
        PbStaticImage.Image = Nothing
        PbStaticImage.Tag = Nothing
        ImageLoaded = False
    End Sub

    Private Function IsDragImageSupported() As Boolean
        Return DragImages.IsSupported()
    End Function

    Private Sub MoveDragCursor(ByVal x As Integer, ByVal y As Integer)
        DialogSupport.ImageList_DragMove(x, y)
    End Sub

    ' The photo tool buttons all take a picture from a file into the photo box.
    Private Shared Sub AppendImage(ByVal f As EspressoForm)
        f.OpenFileClick(f, EventArgs.Empty)
    End Sub
    Private Shared Sub InsertImageAfter(ByVal f As EspressoForm)
        f.OpenFileClick(f, EventArgs.Empty)
    End Sub
    Private Shared Sub AppendImageToLast(ByVal f As EspressoForm)
        f.OpenFileClick(f, EventArgs.Empty)
    End Sub
    Private Sub SelectImage_DataEntry_Overview(ByVal sender As Object, ByVal e As EventArgs)
        OpenFileClick(sender, e)
    End Sub

    ' A drawn element is shown selected in the list that holds it.
    Private Sub HighlightItem(ByVal list As ListView, ByVal text As String)
        For Each item As ListViewItem In list.Items
            item.Selected = String.Equals(item.Text, text, StringComparison.OrdinalIgnoreCase)
        Next
    End Sub
    Private Sub HighlightText(ByVal item As TextRect)
        HighlightItem(LvSelectedFields, item.FieldName)
    End Sub
    Private Sub HighlightBarcode(ByVal item As BarcodeRect)
        HighlightItem(LvSelectedFields, item.ColumnName)
    End Sub
    Private Sub HighlightImage(ByVal item As ImageRect)
        HighlightItem(LvSelectedStaticFields, item.ElementName)
    End Sub
    Private Sub HighlightLine(ByVal item As Line)
        HighlightItem(LvShapes, item.GetType().Name)
    End Sub
    Private Sub HighlightOval(ByVal item As Oval)
        HighlightItem(LvShapes, item.GetType().Name)
    End Sub
    Private Sub HighlightRect(ByVal item As Rect)
        HighlightItem(LvShapes, item.GetType().Name)
    End Sub

    ' Record jobs of the print page.
    Private Sub RefreshRecords()
        LoadGridData(Me, EventArgs.Empty)
    End Sub

    Friend Sub PrintRecords()
        PrintCards()
    End Sub

    Private Sub DeleteRecords()
        DeleteSelectedRows()
    End Sub

    ''' <summary>Deletes the selected card holders (after a Yes) from the records table and the grid.</summary>
    Private Sub DeleteSelectedRows()
        If _dataSet Is Nothing OrElse Not _dataSet.Tables.Contains(DataNames.Records) OrElse GrdAllCardHolders.SelectedRows.Count = 0 Then Return
        If MsgBox(LoadString(1700, GrdAllCardHolders.SelectedRows.Count), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Application.ProductName) <> MsgBoxResult.Yes Then Return
        Dim table As DataTable = _dataSet.Tables(DataNames.Records)
        For Each row As Xceed.Grid.DataRow In New ArrayList(GrdAllCardHolders.SelectedRows)
            ' The grid may be sorted or filtered: the record is found by its key, not by the row's place.
            For Each record As DataRow In table.Rows
                If record.RowState <> DataRowState.Deleted AndAlso CStr(record(ColumnNames.RecordId)) = CStr(row.Cells(ColumnNames.RecordId).Value) Then record.Delete() : Exit For
            Next
            GrdAllCardHolders.DataRows.Remove(row)
        Next
        table.AcceptChanges()
        HasUnsavedChanges = True
        statusPanelRecords.Text = String.Format(RECORD_COUNT_FORMAT, GrdAllCardHolders.DataRows.Count, table.Rows.Count)
    End Sub

    ' The card-type actions of the print page: the card of each type is printed.
    Private Function CanProceed() As Boolean
        Return _dataSet IsNot Nothing AndAlso cardPreview.FileName IsNot Nothing AndAlso cardPreview.FileName.Length > 0
    End Function
    Private Sub ProcessDocumentCard()
        PrintRecords()
    End Sub
    Private Sub ProcessBadgeCard()
        PrintRecords()
    End Sub
    Private Sub ProcessVisitorCard()
        PrintRecords()
    End Sub

    ''' <summary>One row of the records table into the record grid, its cells by column name.</summary>
    Private Shared Sub ImportRow(ByVal f As EspressoForm, ByVal record As DataRow, ByVal fields As DataRow())
        Dim row As Xceed.Grid.DataRow = f.GrdAllCardHolders.DataRows.AddNew()
        For Each column As DataColumn In record.Table.Columns
            If f.GrdAllCardHolders.Columns(column.ColumnName) Is Nothing Then f.GrdAllCardHolders.Columns.Add(New Xceed.Grid.Column(column.ColumnName))
            row.Cells(column.ColumnName).Value = record(column)
        Next
        row.EndEdit()
    End Sub

    ' The framework assemblies that CheckEnvironment needs loaded, and its event log.
    Private Shared ReadOnly Property Assemblies As ICollection
        Get
            Return AppDomain.CurrentDomain.GetAssemblies()
        End Get
    End Property

    Private NotInheritable Class MainMenuControl
        Friend Shared ReadOnly EventLog As New Microsoft.VisualBasic.Logging.Log()
    End Class

End Class
