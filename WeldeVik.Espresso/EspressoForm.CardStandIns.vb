Imports System.IO
Imports WeldeVik.Controls
Imports Crownwood.Magic.Menus

Partial Public Class EspressoForm

    ' Other names the field-table, template, record, print, menu and image-file pieces use for the window's controls.

    Friend ReadOnly Property lv_compListLayout As ListView
        Get
            Return LvSelectedFields
        End Get
    End Property

    Friend ReadOnly Property lv_compListDesktop As ListView
        Get
            Return LvSelectedStaticFields
        End Get
    End Property

    Friend ReadOnly Property rb_Dtop_ListView As RadioButton
        Get
            Return RbDesignViewBoth
        End Get
    End Property

    Friend ReadOnly Property rb_Dtop_LayoutOnly As RadioButton
        Get
            Return RbDesignViewFront
        End Get
    End Property

    Friend ReadOnly Property rb_Dtop_Composer As RadioButton
        Get
            Return RbDesignViewBack
        End Get
    End Property

    Friend ReadOnly Property rb_Layout_ListView As RadioButton
        Get
            Return RbPrintViewFront
        End Get
    End Property

    Friend ReadOnly Property rb_Layout_LayoutOnly As RadioButton
        Get
            Return RbPrintViewBack
        End Get
    End Property

    Friend ReadOnly Property rb_Layout_Composer As RadioButton
        Get
            Return RbPrintViewBoth
        End Get
    End Property



    Friend ReadOnly Property lp_CharCount As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property

    Friend ReadOnly Property StatusPanel As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property

    Friend ReadOnly Property statusRecords As Label
        Get
            Return LblCardHolderCount
        End Get
    End Property

    Friend ReadOnly Property txtFieldValue As TextBox
        Get
            Return TxtStaticText
        End Get
    End Property

    Friend ReadOnly Property txtFieldCaption As TextBox
        Get
            Return TxtStaticBarcode
        End Get
    End Property

    Friend ReadOnly Property grpFieldImage As Panel
        Get
            Return PnlEditStaticImage
        End Get
    End Property


    Friend ReadOnly Property pnlCard As Panel
        Get
            Return PnlDesignCard
        End Get
    End Property

    Friend ReadOnly Property sxLayout As Splitter
        Get
            Return SplDesignCard1
        End Get
    End Property

    Friend ReadOnly Property tsPictures As Button
        Get
            Return BtnAcquire
        End Get
    End Property

    Friend ReadOnly Property tsFiles As Button
        Get
            Return BtnBrowse
        End Get
    End Property


    ' The window builds no save command (McSave is the Help menu, forms.espresso): a detached one.
    Friend ReadOnly Property btnSave As MenuCommand
        Get
            Return MenuOf("[btnSave]")
        End Get
    End Property

    Friend ReadOnly Property lstViewFields As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property

    Friend ReadOnly Property lstPrintFields As ListBox
        Get
            Return LbStaticFields
        End Get
    End Property

    Friend ReadOnly Property lstTemplates As ComboBox
        Get
            Return CboDesignTemplate
        End Get
    End Property

    Friend ReadOnly Property RichTextBox1 As RichTextBoxSupportsXHTML.RichTextBoxSupportsXHTML
        Get
            Return StaticTextEditor
        End Get
    End Property

    Friend ReadOnly Property cmdCopy As Button
        Get
            Return BtnCopyTemplate
        End Get
    End Property

    Friend ReadOnly Property SelectedCardTab As Crownwood.Magic.Controls.TabPage
        Get
            Return TabMain.SelectedTab
        End Get
    End Property

    ' The two card sides of the window: design (left) and print (right).
    Friend ReadOnly Property uiPanelEspresso As EspressoForm
        Get
            Return Me
        End Get
    End Property

    Friend ReadOnly Property LeftControl As CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property RightControl As CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property State As EspressoForm
        Get
            Return Me
        End Get
    End Property

    Friend Property CardFile As String

    Friend ReadOnly Property McCardCtl As EspressoForm
        Get
            Return Me
        End Get
    End Property

    Friend ReadOnly Property BitsBytes As EspressoForm
        Get
            Return Me
        End Get
    End Property

    Friend ReadOnly Property cardDocument As CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property mCards As EspressoForm
        Get
            Return Me
        End Get
    End Property

    ' Card files by name, from the export folder.
    Friend ReadOnly Property CardList As Dictionary(Of String, String)
        Get
            Dim list As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If Directory.Exists(Routines.TemplateFolder) Then
                For Each f As String In Directory.GetFiles(Routines.TemplateFolder)
                    list(Path.GetFileNameWithoutExtension(f)) = f
                Next
            End If
            Return list
        End Get
    End Property

    Friend ReadOnly Property ApplicationSettings As EspressoForm
        Get
            Return Me
        End Get
    End Property

    Friend ShowCardPanelOnPrintPreview As Boolean = True
    Friend HighQualityPrinting As Boolean = True
    Private _mnuBtnSide As Integer

    ' Field-grid cells (the names SaveCurrentRow reads) and data names.
    Friend Const Name__cell As String = "clocurloc"
    Friend Const Type_cell As String = "clocurcol"
    Friend Const columnCell As String = "clocurhd"
    Friend Const Identifiant_cell As String = "clocurrev"
    Friend Const ciKey As String = Name__cell
    Friend Const ciThumbNails As String = columnCell
    Friend Const ciEmployeeImage As String = Identifiant_cell
    Friend Const reservedFieldName As String = "[None]"
    Friend Const tables As String = "Template_Composer_Fields"
    Friend Const sel_Table As String = ""
    Friend Const Name__colonne As String = "FieldName"
    Friend Const TableName_colonne As String = "FieldName"
    Friend Const c_Type As String = "FieldDataType"
    Friend Const Table__colonne As String = ColumnNames.RecordId
    Friend Const fields As String = "CardName"
    Friend Const OrigFileNameFieldName As String = "Orig"
    Friend Const ideCardsFileNameFieldName As String = "FileName"
    Friend Const SUB_LABEL As String = "FieldName"
    Friend Const ctCardIDScanTerminator As String = "*[?]"
    Friend Const startupPrimaryKey As String = "ID"
    Friend Const StartupColumnPrinted As String = "Printed"
    Friend Const GridColumnPrintDate As String = "PrintDate"
    Friend Const StartupCardName As String = "Card"
    Friend Const StartupCardNameFolded As String = "FoldedCard"
    Friend Const StartupCardFormatKey As String = "CardFormat"
    Friend Const StartupFoldedCardFormatKey As String = "FoldedCardFormat"
    Friend Const DefDataTableTemplates As String = "Template_Layout"
    Friend Const DefDataColumnID As String = ColumnNames.RecordId
    Friend Const DefCHRQuote As String = "'"
    Friend Const DefDataColumnTPLDetailName As String = "FieldName"
    Friend Const DefDataColumnTPLDetailDataType As String = "FieldDataType"
    Friend Const DefDataColumnTPLDetailCardSide As String = "CardSide"
    Friend Const DefDataColumnTPLDetailExtra As String = "Extra"
    Friend Const DefDataColumnTPLDetailExtraFlagConstantText As Integer = 1
    Friend Const DefDataLanguageBack As String = "Back"
    Friend Const CardDisablePageFlip As String = "Disable"
    Friend Const CardIsAvailablePageFlip As String = "Available"
    Friend Const CardAllowPageFlip As String = "Allow"
    Friend Const CardForcePageFlip As String = "Force"

    ' Table and column names of the record data set.
    Friend NotInheritable Class DataNames
        Friend Const Records As String = "Records", TemplateFields As String = "Template_Composer_Fields", FieldOrder As String = "FieldOrder"
        Friend Const FieldNameIs As String = "FieldName='", Quote As String = "'", CardNameField As String = reservedFieldName, KeyCell As String = "Key", CardKey As String = "CardKey"
    End Class

    Friend NotInheritable Class ColumnNames
        Friend Const RecordId As String = "___cloid", CardName As String = fields, FieldDataType As String = "FieldDataType"
    End Class

    Friend ReadOnly resEspressoForm As New NamedResources

    Private Function GetResourceString(ByVal name As String) As String
        Return resEspressoForm.GetString(name)
    End Function

    Friend Function GetCurrentCard() As CardCtl
        Return If(CurrentCard, CcPrint)
    End Function

    Friend Function GetEditedCard() As CardCtl
        Return CcDesign
    End Function

    Private Function CardToPrint(ByVal side As Integer) As Integer
        If side = 1 OrElse side = 2 Then Return side
        Return If(TabMain.SelectedTab Is PgPrint, 2, 1)
    End Function

    Friend Function SaveRecord() As Integer
        Return SaveCurrentRow()
    End Function

    Private Sub SaveData(ByVal data As DataSet)
        ExportFailed = Not Routines.SaveDataSet(data, "")
    End Sub

    Private Sub OnCellValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        HasUnsavedChanges = True
        DataChanged = True
    End Sub

    Private Sub OnCellDoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        HandleCellEnter(sender, e)
    End Sub

    Private Sub lstPrimaryFields_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        RefreshCardView(sender, e)
    End Sub

    Private Sub lstTemplates_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If CboDesignTemplate.SelectedItem IsNot Nothing Then TemplateName = CStr(CboDesignTemplate.SelectedItem)
        RefreshCardView(sender, e)
    End Sub

    Private Sub GridCards_SelectedRowsChanged(ByVal sender As Object, ByVal e As EventArgs)
        HandleSelectionChanged(sender, e)
    End Sub

    ' McCardCtl/BitsBytes: the card loses its image and is redrawn for the new row.
    Friend Sub ImportImage(ByVal card As CardCtl, ByVal file As String)
        If card.Image1 IsNot Nothing Then card.SetFieldImage(card.Image1.FieldName, If(file, ""))
        card.Invalidate()
    End Sub

    Friend Sub OnRowChanged(ByVal card As CardCtl)
        card.ClearValues()
        card.Refresh()
    End Sub

    Private Sub EnableCopyCommands()
        cmdCopy.Enabled = True
    End Sub

    Private Sub EndingScan()
        Acquiring = False
        IsAcquiring = False
        System.Windows.Forms.Cursor.Current = Cursors.Default
        SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
    End Sub

    Private Shared Function GetAvailableMemoryMB() As Long
        Return CLng(New Devices.ComputerInfo().AvailablePhysicalMemory \ (1024UL * 1024UL))
    End Function

    ' Scales an image down so its longer side is at most maxSize pixels (0: unchanged).
    Private Shared Function CompressImage(ByVal img As Image, ByVal maxSize As Integer) As Image
        If img Is Nothing OrElse maxSize <= 0 OrElse Math.Max(img.Width, img.Height) <= maxSize Then Return img
        Return CardCtl.ResizeRotateImage(img, True, maxSize)
    End Function

    Private Shared Function MakeValidFileName(ByVal name As String, ByVal allowPath As Boolean) As String
        Dim bad As New List(Of Char)(Path.GetInvalidFileNameChars())
        If allowPath Then bad.Remove(Path.DirectorySeparatorChar)
        For Each c As Char In bad
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

    Private Function IsDesignerAllowed(ByVal target As CardCtl) As Boolean
        Return target IsNot Nothing AndAlso target Is CcDesign AndAlso Not IsCardLocked
    End Function

    ' Hiding the designer leaves the card enabled: CreateNewTemplate enables the design card just before its values load.
    Private Sub ShowDesigner(ByVal target As CardCtl, ByVal show As Boolean)
        If Not show Then Return
        target.EditMode = True
        TabMain.SelectedTab = PgDesign
    End Sub

    Private Function KeyColumnNamesMatch(ByVal target As CardCtl, ByVal fieldKey As String) As Boolean
        Return target.HasField(fieldKey)
    End Function

    Friend ReadOnly Property AppContext As CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    ' Writes the card's layout and its record data (XML) into the folder.
    Friend Sub Xml_SaveDataQueryResultToFile(ByVal card As CardCtl, ByVal folder As String, ByVal fileName As String)
        card.SerializeCards(Path.Combine(folder, fileName))
        Dim table As DataTable = TryCast(card.DataSource, DataTable)
        If table IsNot Nothing Then table.WriteXml(Path.Combine(folder, fileName & ".xml"), XmlWriteMode.WriteSchema)
    End Sub

    Private Sub UpdateTemplate(ByVal owner As EspressoForm, ByVal name As String, ByVal card As CardCtl)
        Config.SaveCardLayout(card, Routines.TemplateFolder, name, 0)
    End Sub

    Private Sub MainformLoadCardPointer(ByVal owner As EspressoForm, ByVal name As String, ByVal card As CardCtl)
        Dim size As Integer
        Esprit.FileIO.ReadInitializationFile(card, Routines.TemplateFolder, name, size)
        owner.CurrentCard = card
    End Sub

    Private Sub TriggerPaint(ByVal sender As Object, ByVal cards As EspressoForm, ByVal e As EventArgs)
        CcDesign.Invalidate()
        CcPrint.Invalidate()
        GrdAllCardHolders.Refresh()
    End Sub

    Private Sub PrintMergeCancelEventHandler(ByVal sender As Object, ByVal card As CardCtl, ByVal e As System.Drawing.Printing.PrintEventArgs)
        Cancelled = True
        e.Cancel = True
        PopupProgress.CloseProgress("")
    End Sub

    Private Function DrawPaper(ByVal card As CardCtl, ByVal useCardPrinter As Boolean, ByVal usePageSettings As Boolean) As System.Drawing.Printing.PrintDocument
        Return g_Functions.InitPrintDoc(card, useCardPrinter, usePageSettings)
    End Function

    Private Function AppIncludeUnmergedCardsInView(ByVal wizard As NUpWizard) As Boolean
        Return WizardControls.PrintsSelectedOnly(wizard)
    End Function

    ' Prints the card (preview first when asked); False when no printer or the user cancels.
    Private Function SelectAndPreviewPrintForm(ByVal card As CardCtl, ByVal showPanel As Boolean, ByVal silent As Boolean, ByVal doPreview As Boolean, ByRef previewClosed As Boolean?, ByRef print As System.Drawing.Printing.PrintDocument) As Boolean
        print = DrawPaper(card, True, True)
        If print Is Nothing Then Return False
        AddHandler print.PrintPage, Sub(s, e) card.PrintCard(e.Graphics, False)
        If doPreview AndAlso Not silent Then
            Using dlg As New PrintPreviewDialog With {.Document = print}
                dlg.ShowDialog(Me)
            End Using
            previewClosed = True
        End If
        If Not silent Then
            Using dlg As New PrintDialog With {.Document = print}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
            End Using
        End If
        print.Print()
        Return True
    End Function

    Private Sub PrintDirect(ByVal card As CardCtl, ByVal useCardPrinter As Boolean, ByVal doPreview As Boolean, ByVal silent As Boolean)
        Dim closed As Boolean?
        Dim doc As System.Drawing.Printing.PrintDocument = Nothing
        SelectAndPreviewPrintForm(card, False, True, False, closed, doc)
    End Sub

    Private Sub UpdateConditional(ByVal card As CardCtl, ByVal fieldName As String, ByVal visible As Boolean)
        If card.HasField(fieldName) Then card.SetVisible(fieldName, visible)
    End Sub

    ' A barcode text keeps only the characters between the start/stop markers "*".
    Private Shared Function GetBarcodeTextFromString(ByVal text As String) As String
        Return If(text, "").Trim("*"c)
    End Function

    ' The card fields a conditional field controls: those named "<key>" or "<key>.<n>".
    Private Function GetFieldNameFrom(ByVal owner As EspressoForm, ByVal key As String) As ArrayList
        Dim list As New ArrayList
        For Each o As WeldeVik.Drawing.IsiDraw.IsiObject In owner.CcDesign.Fields
            If o.FieldName = key OrElse (o.FieldName IsNot Nothing AndAlso o.FieldName.StartsWith(key & ".")) Then list.Add(o.FieldName)
        Next
        Return list
    End Function

    Private Shared Function ConditionIsTrue(ByVal value As Object) As Boolean
        If value Is Nothing OrElse IsDBNull(value) Then Return False
        Dim b As Boolean
        If Boolean.TryParse(CStr(value), b) Then Return b
        Return Val(value) <> 0
    End Function

    ' Decrypts a backup (as SaveEncryptedDatabase writes it) and unpacks it into the data folder.
    Friend Function OpenProtectedDocument(ByVal fileName As String, ByVal folder As String, ByVal interactive As Boolean) As Boolean
        If String.IsNullOrEmpty(fileName) Then
            If Not interactive OrElse DlgOpenFile.ShowDialog(Me) <> DialogResult.OK Then Return False
            fileName = DlgOpenFile.FileName
        End If
        If String.IsNullOrEmpty(folder) Then folder = Routines.DefaultFilePath
        Dim temp As String = Path.GetTempFileName()
        Try
            Dim enc As New System.Text.UTF8Encoding(), key As String = Localization.GetString(1381), iv As String = Localization.GetString(1382)
            ' The keys of the backup archive that EspressoForm.ProjectArchive writes.
            ISICrypto.LoadKeys(Localization.GetString(1383), key, iv)
            ISICrypto.EncryptFile(fileName, temp, ISICrypto.GetKeyBytes(key, 8, enc), ISICrypto.GetKeyBytes(iv, 8, enc), ISICrypto.CryptoMode.Decrypt)
            Return Routines.ExtractArchive(temp, folder, Me)
        Finally
            File.Delete(temp)
        End Try
    End Function

    ' Shows the record's saved values in its row of the record grid.
    Private Sub RefreshRecordRow(ByVal record As System.Data.DataRow)
        For Each row As Xceed.Grid.DataRow In GrdAllCardHolders.DataRows
            If CStr(row.Cells("ID").Value) <> CStr(record("ID")) Then Continue For
            For Each col As DataColumn In record.Table.Columns
                If GrdAllCardHolders.Columns(col.ColumnName) IsNot Nothing Then row.Cells(col.ColumnName).Value = record(col)
            Next
        Next
    End Sub

End Class
