Imports System.ComponentModel
Imports Xheo.Licensing
Imports Crownwood.Magic.Menus

Partial Public Class EspressoForm
    Inherits Form

    ''' <summary>
    ''' Builds the window, then runs the licence check the class attribute names (it throws
    ''' LicenseException when no licence is found), then builds the menus, which read the licence,
    ''' and joins the handlers to their controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        LayOutWindow()
        License = CType(LicenseManager.Validate(GetType(EspressoForm), Me), ExtendedLicense)
        SetupMenus()
        CreateFileMenu(McOpenTemplate)
        CreateOptionsMenu(EditMenuCommand)
        CreateHelpMenu(McSave)
        CreateUpdatesMenu(mcUpdate)
        WireHandlers()
    End Sub

    Private Shared Sub Place(ByVal parent As Control, ByVal c As Control, ByVal d As DockStyle, Optional ByVal extent As Integer = 0, Optional ByVal text As String = Nothing)
        c.Dock = d
        If extent > 0 Then
            If d = DockStyle.Left OrElse d = DockStyle.Right Then c.Width = extent Else c.Height = extent
        End If
        If text IsNot Nothing Then c.Text = text
        parent.Controls.Add(c)
    End Sub

    ''' <summary>
    ''' The window's control tree: menu bar on top, help panel on the right, and the tab control
    ''' with the design, data and print pages filling the rest. Fill controls are added first so
    ''' the docked edges take their room before them.
    ''' </summary>
    Private Sub LayOutWindow()
        Components = New System.ComponentModel.Container
        TtMain = New ToolTip(Components)
        IlFieldTypes16 = New ImageList(Components)
        IlTabImages = New ImageList(Components)
        DlgOpenFile = New OpenFileDialog
        DlgSaveFile = New SaveFileDialog
        MnuMain = New MenuControl : MainMenu = MnuMain
        CpnlHelp = New CollapsiblePanel
        PbLogo = New PictureBox
        TabMain = New Crownwood.Magic.Controls.TabControl
        PgDesign = New Crownwood.Magic.Controls.TabPage
        PgData = New Crownwood.Magic.Controls.TabPage
        PgPrint = New Crownwood.Magic.Controls.TabPage
        PnlDesignCard = New Panel : PnlDesignCardCenter = New Panel : CcDesign = New WeldeVik.Controls.CardCtl
        SplDesignCard1 = New Splitter : PnlFieldsAndShapes = New Panel : PnlFieldLists = New Panel
        LblStaticFields = New Label : LbStaticFields = New ListBox : BtnAddFieldStatic = New Button
        SplStaticVariableFields = New Splitter : LblDynamicFields = New Label : LbDynamicFields = New ListBox
        BtnAddFieldVariable = New Button : PbDeleteField = New PictureBox : SplVariableFieldsShapes = New Splitter
        LvShapes = New ListView : ChShapes = New ColumnHeader
        LvSelectedFields = New ListView : ChVariableFields = New ColumnHeader
        LvSelectedStaticFields = New ListView : ChStaticFields = New ColumnHeader
        GbDesignView = New GroupBox : LblDesignTemplate = New Label : CboDesignTemplate = New ComboBox
        BtnNewTemplate = New Button : BtnCopyTemplate = New Button
        RbDesignViewFront = New RadioButton : RbDesignViewBack = New RadioButton : RbDesignViewBoth = New RadioButton
        GbFrontBackground = New GroupBox : PnlFrontBackground = New Panel : TbFrontBackground = New TrackBar
        ZoomBar = TbFrontBackground
        GbBackBackground = New GroupBox : PnlBackBackground = New Panel : TbBackBackground = New TrackBar
        GbEditStaticData = New GroupBox : PnlEditStaticText = New Panel : TxtStaticText = New TextBox
        TxtStaticBarcode = New TextBox : PnlEditStaticImage = New Panel : PbStaticImage = New PictureBox
        PnlAddData = New Panel : LblDataEntryTemplate = New Label : CboDataEntryTemplate = New ComboBox
        GrdDataEdit = New Xceed.Grid.GridControl : SplAddData1 = New Splitter : PnlEditCenter = New Panel
        PnlEditCenterBottom = New Panel : BtnAcquire = New Button : BtnBrowse = New Button
        BtnDataView = New Button : BtnDuplicate = New Button : SplAddData2 = New Splitter
        PnlCardHolders = New Panel : PnlFindCardHolder = New Panel : TxtFindCardHolder = New TextBox
        BtnFindCardHolder = New Button : GrdAllCardHolders = New Xceed.Grid.GridControl
        LblCardHolderCount = New Label : BtnNewCardHolder = New Button : BtnDeleteCardHolder = New Button
        BtnPrint = New Button : GbPrintView = New GroupBox : CcPrint = New WeldeVik.Controls.CardCtl
        RbPrintViewFront = New RadioButton : RbPrintViewBack = New RadioButton : RbPrintViewBoth = New RadioButton
        DataEditRow = New Xceed.Grid.DataRow : DataEditColumnRow = New Xceed.Grid.ColumnManagerRow
        DataEditGroupRow = New Xceed.Grid.GroupByRow : AllCardHoldersRow = New Xceed.Grid.DataRow
        AllCardHoldersColumnRow = New Xceed.Grid.ColumnManagerRow : AllCardHoldersGroupRow = New Xceed.Grid.GroupByRow
        AllCardHoldersStyle = New Xceed.Grid.VisualGridElementStyle
        MiFieldDefinitionMoveUp = New MenuItem("[MiFieldDefinitionMoveUp]") : MiFieldDefinitionMoveDown = New MenuItem("[MiFieldDefinitionMoveDown]") : MiSeparator = New MenuItem("-")
        MiFieldDefinitionDelete = New MenuItem("[MiFieldDefinitionDelete]") : MiFieldDefinitionProperties = New MenuItem("[MiFieldDefinitionProperties]")
        CtxFieldDefinition = New ContextMenu(New MenuItem() {MiFieldDefinitionMoveUp, MiFieldDefinitionMoveDown, MiSeparator, MiFieldDefinitionDelete, MiFieldDefinitionProperties})
        MiAllCardHoldersDelete = New MenuItem("[MiAllCardHoldersDelete]") : MenuItem3 = New MenuItem("-")
        CtxAllCardHolders = New ContextMenu(New MenuItem() {MiAllCardHoldersDelete, MenuItem3})
        MnuCardViewModeDesignFront = New MenuItem("[MnuCardViewModeDesignFront]") : MnuCardViewModeDesignBack = New MenuItem("[MnuCardViewModeDesignBack]") : MnuCardViewModeDesignBoth = New MenuItem("[MnuCardViewModeDesignBoth]")
        CtxCardViewModeDesign = New ContextMenu(New MenuItem() {MnuCardViewModeDesignFront, MnuCardViewModeDesignBack, MnuCardViewModeDesignBoth})
        MnuCardViewModePrintFront = New MenuItem("[MnuCardViewModePrintFront]") : MnuCardViewModePrintBack = New MenuItem("[MnuCardViewModePrintBack]") : MnuCardViewModePrintBoth = New MenuItem("[MnuCardViewModePrintBoth]")
        CtxCardViewModePrint = New ContextMenu(New MenuItem() {MnuCardViewModePrintFront, MnuCardViewModePrintBack, MnuCardViewModePrintBoth})

        SuspendLayout()
        ' Design page: card in the middle, field lists and shapes on the right, static values below.
        Place(PnlDesignCardCenter, CcDesign, DockStyle.Fill)
        CcDesign.ImagePath = Routines.DefaultFilePath
        Place(PnlDesignCard, PnlDesignCardCenter, DockStyle.Fill)
        ' A zoomed card keeps its size and scrolls in its panel.
        PnlDesignCardCenter.AutoScroll = True
        Place(GbDesignView, RbDesignViewBoth, DockStyle.Left, 55, "[RbDesignViewBoth]")
        Place(GbDesignView, RbDesignViewBack, DockStyle.Left, 55, "[RbDesignViewBack]")
        Place(GbDesignView, RbDesignViewFront, DockStyle.Left, 55, "[RbDesignViewFront]")
        Place(GbDesignView, BtnCopyTemplate, DockStyle.Left, 80, "[BtnCopyTemplate]")
        Place(GbDesignView, BtnNewTemplate, DockStyle.Left, 80, "[BtnNewTemplate]")
        Place(GbDesignView, CboDesignTemplate, DockStyle.Left, 120)
        Place(GbDesignView, LblDesignTemplate, DockStyle.Left, 60, "[LblDesignTemplate]")
        Place(PnlDesignCard, GbDesignView, DockStyle.Top, 48, "[GbDesignView]")
        Place(PnlEditStaticText, TxtStaticBarcode, DockStyle.Top)
        Place(PnlEditStaticText, TxtStaticText, DockStyle.Top)
        Place(PnlEditStaticImage, PbStaticImage, DockStyle.Fill)
        Place(GbEditStaticData, PnlEditStaticText, DockStyle.Fill)
        Place(GbEditStaticData, PnlEditStaticImage, DockStyle.Right, 120)
        Place(PnlDesignCard, GbEditStaticData, DockStyle.Bottom, 100, "[GbEditStaticData]")
        Place(PgDesign, PnlDesignCard, DockStyle.Fill)
        Place(PgDesign, SplDesignCard1, DockStyle.Right)
        LvShapes.Columns.Add(ChShapes) : LvSelectedFields.Columns.Add(ChVariableFields) : LvSelectedStaticFields.Columns.Add(ChStaticFields)
        For Each lv As ListView In New ListView() {LvShapes, LvSelectedFields, LvSelectedStaticFields}
            lv.View = View.Details
            lv.SmallImageList = IlFieldTypes16
            lv.Columns(0).Width = 220
        Next
        Place(PnlFieldsAndShapes, LvShapes, DockStyle.Fill)
        Place(PnlFieldsAndShapes, SplVariableFieldsShapes, DockStyle.Top)
        Place(PnlFieldLists, LbDynamicFields, DockStyle.Fill)
        Place(PnlFieldLists, LvSelectedFields, DockStyle.Bottom, 80)
        Place(PnlFieldLists, BtnAddFieldVariable, DockStyle.Bottom, 0, "[BtnAddFieldVariable]")
        Place(PnlFieldLists, LblDynamicFields, DockStyle.Top, 0, "[LblDynamicFields]")
        Place(PnlFieldLists, SplStaticVariableFields, DockStyle.Top)
        Place(PnlFieldLists, LvSelectedStaticFields, DockStyle.Top, 80)
        Place(PnlFieldLists, BtnAddFieldStatic, DockStyle.Top, 0, "[BtnAddFieldStatic]")
        Place(PnlFieldLists, LbStaticFields, DockStyle.Top, 80)
        Place(PnlFieldLists, LblStaticFields, DockStyle.Top, 0, "[LblStaticFields]")
        Place(PnlFieldLists, PbDeleteField, DockStyle.Top, 32)
        Place(PnlFieldsAndShapes, PnlFieldLists, DockStyle.Top, 400)
        Place(GbFrontBackground, PnlFrontBackground, DockStyle.Fill)
        Place(GbFrontBackground, TbFrontBackground, DockStyle.Right, 110)
        Place(GbBackBackground, PnlBackBackground, DockStyle.Fill)
        Place(GbBackBackground, TbBackBackground, DockStyle.Right, 110)
        ' The two zoom bars, in percent of the card's actual size.
        For Each tb As TrackBar In New TrackBar() {TbFrontBackground, TbBackBackground}
            tb.SetRange(10, 400) : tb.TickFrequency = 50 : tb.Value = 100
        Next
        Place(PnlFieldsAndShapes, GbBackBackground, DockStyle.Bottom, 64, "[GbBackBackground]")
        Place(PnlFieldsAndShapes, GbFrontBackground, DockStyle.Bottom, 64, "[GbFrontBackground]")
        Place(PgDesign, PnlFieldsAndShapes, DockStyle.Right, 260)
        ' Data page: the field-entry grid with its template, the photo buttons below.
        Place(PnlAddData, GrdDataEdit, DockStyle.Fill)
        Place(PnlAddData, CboDataEntryTemplate, DockStyle.Top)
        Place(PnlAddData, LblDataEntryTemplate, DockStyle.Top, 0, "[LblDataEntryTemplate]")
        Place(PnlEditCenterBottom, BtnDataView, DockStyle.Left, 90, "[BtnDataView]")
        Place(PnlEditCenterBottom, BtnBrowse, DockStyle.Left, 90, "[BtnBrowse]")
        Place(PnlEditCenterBottom, BtnAcquire, DockStyle.Left, 90, "[BtnAcquire]")
        Place(PnlEditCenter, PnlEditCenterBottom, DockStyle.Bottom, 30)
        Place(PgData, PnlAddData, DockStyle.Fill)
        Place(PgData, SplAddData1, DockStyle.Right)
        Place(PgData, PnlEditCenter, DockStyle.Right, 380)
        ' Print page: card holders, find box and buttons on the left, the print card on the right.
        Place(PnlFindCardHolder, TxtFindCardHolder, DockStyle.Fill)
        Place(PnlFindCardHolder, BtnFindCardHolder, DockStyle.Right, 70, "[BtnFindCardHolder]")
        Place(PnlCardHolders, GrdAllCardHolders, DockStyle.Fill)
        Place(PnlCardHolders, PnlFindCardHolder, DockStyle.Top, 24)
        Place(PnlCardHolders, LblCardHolderCount, DockStyle.Bottom, 0, "[LblCardHolderCount]")
        Place(PnlCardHolders, BtnPrint, DockStyle.Bottom, 0, "[BtnPrint]")
        Place(PnlCardHolders, BtnDeleteCardHolder, DockStyle.Bottom, 0, "[BtnDeleteCardHolder]")
        Place(PnlCardHolders, BtnNewCardHolder, DockStyle.Bottom, 0, "[BtnNewCardHolder]")
        ' Duplicate sits with the record buttons its shortcut (Ctrl+D, print page only) checks and clicks.
        Place(PnlCardHolders, BtnDuplicate, DockStyle.Bottom, 0, "[BtnDuplicate]")
        Place(GbPrintView, RbPrintViewBoth, DockStyle.Left, 70, "[RbPrintViewBoth]")
        Place(GbPrintView, RbPrintViewBack, DockStyle.Left, 70, "[RbPrintViewBack]")
        Place(GbPrintView, RbPrintViewFront, DockStyle.Left, 70, "[RbPrintViewFront]")
        Place(PgPrint, CcPrint, DockStyle.Fill)
        Place(PgPrint, GbPrintView, DockStyle.Top, 48, "[GbPrintView]")
        Place(PgPrint, SplAddData2, DockStyle.Left)
        Place(PgPrint, PnlCardHolders, DockStyle.Left, 420)
        GrdDataEdit.DataRowTemplate = DataEditRow
        For Each cell As String In New String() {Name__cell, columnCell, Type_cell, Identifiant_cell}
            GrdDataEdit.Columns.Add(New Xceed.Grid.Column(cell))
        Next
        GrdDataEdit.Columns(Type_cell).Visible = False : GrdDataEdit.Columns(Identifiant_cell).Visible = False
        GrdDataEdit.FixedHeaderRows.Add(DataEditGroupRow) : GrdDataEdit.FixedHeaderRows.Add(DataEditColumnRow)
        GrdAllCardHolders.DataRowTemplate = AllCardHoldersRow
        For Each cell As String In New String() {ColumnNames.RecordId, DataNames.CardNameField, DataNames.KeyCell}
            GrdAllCardHolders.Columns.Add(New Xceed.Grid.Column(cell))
        Next
        GrdAllCardHolders.Columns(ColumnNames.RecordId).Visible = False
        GrdAllCardHolders.FixedHeaderRows.Add(AllCardHoldersGroupRow) : GrdAllCardHolders.FixedHeaderRows.Add(AllCardHoldersColumnRow)
        GrdAllCardHolders.DataRowTemplateStyles.Add(AllCardHoldersStyle)
        GrdAllCardHolders.ContextMenu = CtxAllCardHolders
        LbStaticFields.ContextMenu = CtxFieldDefinition : LbDynamicFields.ContextMenu = CtxFieldDefinition
        ' The cards replace their own context menus, so the view-mode menus sit on the groups that hold the view radios.
        GbDesignView.ContextMenu = CtxCardViewModeDesign : GbPrintView.ContextMenu = CtxCardViewModePrint
        For Each c As Control In New Control() {CcDesign, PbDeleteField, PnlFrontBackground, PnlBackBackground, LvShapes, LvSelectedFields, LvSelectedStaticFields, PbStaticImage}
            c.AllowDrop = True
        Next
        PgDesign.Title = "[PgDesign]" : PgData.Title = "[PgData]" : PgPrint.Title = "[PgPrint]"
        TabMain.TabPages.AddRange(New Crownwood.Magic.Controls.TabPage() {PgDesign, PgData, PgPrint})
        TabMain.ImageList = IlTabImages
        CpnlHelp.Caption = "[CpnlHelp]"
        Place(CpnlHelp, PbLogo, DockStyle.Bottom, 48)
        Place(Me, TabMain, DockStyle.Fill)
        Place(Me, CpnlHelp, DockStyle.Right, 200)
        Place(Me, MnuMain, DockStyle.Top)
        InitializeViewer()
        ' The header text is measured on the first paint of the panels.
        IsHeaderMeasureDue = True
        KeyPreview = True
        Name = "EspressoForm"
        ClientSize = New Size(1000, 700)
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Joins the handlers that no Handles clause names to the controls and events they serve.
    ''' Grid cells, editors, print documents and menu commands are joined where they are made.
    ''' </summary>
    Private Sub WireHandlers()
        AddHandler Load, AddressOf HandleFormLoad
        AddHandler Activated, AddressOf OnFormActivated
        AddHandler Move, AddressOf SaveRestoredLocation
        AddHandler Resize, AddressOf SaveRestoredBounds
        AddHandler Resize, AddressOf OnResizeLayout
        AddHandler KeyDown, AddressOf HandleShortcuts
        AddHandler SystemColorsChanged, AddressOf ApplyGridStyle
        AddHandler Application.Idle, AddressOf OnIdle
        AddHandler Application.Idle, AddressOf OnIdleEvent
        AddHandler FormClosed, AddressOf ReleaseIdle
        AddHandler TabMain.SelectedIndexChanged, AddressOf RefreshDocumentState
        AddHandler TabMain.SelectedIndexChanged, AddressOf LoadGridData
        AddHandler PbLogo.Click, AddressOf OnEmptyClick
        ' Design page: drag sources, the card as drop target, the trash and the background boxes.
        AddHandler LvSelectedFields.ItemDrag, AddressOf StartItemDrag
        AddHandler LvSelectedStaticFields.ItemDrag, AddressOf StartItemDrag
        AddHandler LvSelectedFields.SelectedIndexChanged, AddressOf OnSelectionChanged
        AddHandler LvSelectedFields.QueryContinueDrag, AddressOf CancelDragOnEscape
        AddHandler LvSelectedFields.DragEnter, AddressOf RejectDragOverDefault
        AddHandler LvSelectedFields.DragOver, AddressOf UpdateDragPreview
        AddHandler LvSelectedFields.DragLeave, AddressOf HideDragFeedback
        AddHandler LvShapes.ItemDrag, AddressOf StartShapeDrag
        For Each lv As ListView In New ListView() {LvShapes, LvSelectedStaticFields}
            AddHandler lv.QueryContinueDrag, AddressOf CancelDragOnEscapeKey
            AddHandler lv.DragEnter, AddressOf RejectDragOverOnTarget
            AddHandler lv.DragOver, AddressOf UpdateDragPreviewPosition
            AddHandler lv.DragLeave, AddressOf ResetDragFeedback
        Next
        AddHandler CcDesign.DragEnter, AddressOf HandleDragEnter2
        AddHandler CcDesign.DragOver, AddressOf HandleDragOver
        AddHandler CcDesign.DragLeave, AddressOf HandleDragLeave2
        AddHandler CcDesign.DragDrop, AddressOf HandleCanvasDrop
        AddHandler CcDesign.IsiObjChanged, AddressOf DrawCardElement
        AddHandler CcPrint.TemplateProperties, AddressOf IgnoreEvent
        For Each p As Panel In New Panel() {PnlFrontBackground, PnlBackBackground}
            AddHandler p.DragEnter, AddressOf AllowImageDragOver
            AddHandler p.DragOver, AddressOf MoveDragPreview
            AddHandler p.DragLeave, AddressOf ClearDragPreview
            AddHandler p.DragDrop, AddressOf HandleDroppedImage
            AddHandler p.Paint, AddressOf OnPanelPaint
        Next
        For Each lb As ListBox In New ListBox() {LbStaticFields, LbDynamicFields}
            AddHandler lb.MouseDown, AddressOf RecordDragPress
            AddHandler lb.MouseUp, AddressOf ClearDragPress
            AddHandler lb.MouseMove, AddressOf HandleMouseMoveForDrag
            AddHandler lb.QueryContinueDrag, AddressOf HandleQueryContinueDrag
            AddHandler lb.DragOver, AddressOf HandleDragOverPosition
        Next
        AddHandler LbStaticFields.SelectedIndexChanged, AddressOf OnTargetSelectionChanged
        AddHandler LbDynamicFields.SelectedIndexChanged, AddressOf OnSourceSelectionChanged
        AddHandler LbStaticFields.DoubleClick, AddressOf EditField
        AddHandler LbDynamicFields.DoubleClick, AddressOf EditMergedFields
        AddHandler BtnAddFieldStatic.Click, Sub() EditField()
        AddHandler BtnAddFieldVariable.Click, AddressOf AddField
        AddHandler MiFieldDefinitionDelete.Click, AddressOf ResetFieldSelection
        AddHandler BtnNewTemplate.Click, AddressOf CreateNewTemplate
        AddHandler CcDesign.TemplateProperties, AddressOf EditTemplate
        AddHandler GbEditStaticData.Leave, AddressOf SaveFieldValue
        AddHandler PbDeleteField.DragEnter, AddressOf HandleDragEnterEffect
        AddHandler PbDeleteField.DragOver, AddressOf HandleDragOverCopy
        AddHandler PbDeleteField.DragLeave, AddressOf OnDragLeaveRefresh
        AddHandler PbStaticImage.DragEnter, AddressOf HandleDragEnter
        AddHandler PbStaticImage.DragOver, AddressOf HandleDragOverMove
        AddHandler PbStaticImage.DragLeave, AddressOf HandleDragLeave
        AddHandler PbStaticImage.DragDrop, AddressOf HandleAcquireImageDrop
        AddHandler PbStaticImage.DoubleClick, AddressOf HandleStartAcquire
        AddHandler CtxFieldDefinition.Popup, AddressOf OnMenuPopup
        AddHandler MiFieldDefinitionMoveUp.Click, AddressOf OnMoveItemUpClick
        AddHandler MiFieldDefinitionMoveDown.Click, AddressOf cmdListMoveDown_MouseUp
        AddHandler MiFieldDefinitionProperties.Click, AddressOf EditField
        AddHandler TxtStaticText.Leave, AddressOf OnPrimaryTextLeave
        AddHandler TxtStaticText.TextChanged, AddressOf OnPrimaryTextChanged
        AddHandler TxtStaticText.TextChanged, AddressOf OnPrimaryTextEdited
        AddHandler TxtStaticBarcode.Leave, AddressOf OnSecondaryTextLeave
        AddHandler TxtStaticBarcode.TextChanged, AddressOf OnSecondaryTextChanged
        AddHandler TxtStaticBarcode.TextChanged, AddressOf OnSecondaryTextEdited
        AddHandler TxtStaticText.KeyDown, AddressOf OnTextBoxKeyDown
        AddHandler TxtStaticBarcode.KeyDown, AddressOf OnTextBoxKeyDown
        AddHandler RbDesignViewFront.CheckedChanged, AddressOf HandleViewModeChanged
        AddHandler RbDesignViewBack.CheckedChanged, AddressOf HandleViewModeChanged
        AddHandler RbDesignViewBoth.CheckedChanged, AddressOf HandleViewModeChanged
        AddHandler MnuCardViewModeDesignFront.Click, AddressOf OnViewModeOneClick
        AddHandler MnuCardViewModeDesignBack.Click, AddressOf OnViewModeTwoClick
        AddHandler MnuCardViewModeDesignBoth.Click, AddressOf OnViewModeThreeClick
        AddHandler CboDesignTemplate.SelectedIndexChanged, AddressOf RefreshCardView
        AddHandler TbFrontBackground.ValueChanged, AddressOf HandleResizeZoom
        AddHandler TbBackBackground.ValueChanged, AddressOf ApplyZoom
        AddHandler SplDesignCard1.SplitterMoved, AddressOf HandleSplitterMoved
        AddHandler SplStaticVariableFields.SplitterMoved, AddressOf RefreshAfterSplitterMoved
        AddHandler SplVariableFieldsShapes.SplitterMoved, AddressOf SyncAfterSplitterMoved
        If StaticTextEditor IsNot Nothing Then
            AddHandler StaticTextEditor.SelectionChanged, AddressOf OnUpdateEnabledState
            AddHandler StaticTextEditor.GotFocus, AddressOf OnValidateSelection
        End If
        ' Data page.
        AddHandler GrdDataEdit.SelectedRowsChanged, AddressOf HandleRowChanged
        AddHandler GrdDataEdit.KeyDown, AddressOf HandleNavigationKey
        AddHandler BtnAcquire.Click, AddressOf StartAcquire
        AddHandler BtnBrowse.Click, AddressOf OpenFileClick
        AddHandler BtnDataView.Click, AddressOf OnFormLoad
        AddHandler SplAddData1.SplitterMoved, AddressOf OnSplitterMoved
        AddHandler SplAddData1.SplitterMoving, AddressOf OnSplitterDragged
        ' Print page.
        AddHandler GrdAllCardHolders.SelectedRowsChanged, AddressOf HandleSelectionChanged
        AddHandler GrdAllCardHolders.KeyDown, AddressOf OnGridKeyDown
        AddHandler GrdAllCardHolders.MouseDown, AddressOf OnGridMouseDown
        AddHandler BtnFindCardHolder.Click, AddressOf FindNext
        AddHandler TxtFindCardHolder.Enter, AddressOf ResetSearch
        AddHandler TxtFindCardHolder.Leave, AddressOf RestorePlaceholderIfEmpty
        AddHandler TxtFindCardHolder.KeyDown, AddressOf OnSearchKeyDown
        AddHandler BtnPrint.Click, AddressOf OnPrintRequested
        AddHandler BtnNewCardHolder.Click, AddressOf RebindCurrentCard
        AddHandler BtnDuplicate.Click, AddressOf SelectRowAndBindCard
        AddHandler BtnDeleteCardHolder.Click, AddressOf OnDeleteRequested
        AddHandler MiAllCardHoldersDelete.Click, AddressOf OnDeleteRequested
        AddHandler RbPrintViewFront.CheckedChanged, AddressOf OnViewModeChecked
        AddHandler RbPrintViewBack.CheckedChanged, AddressOf OnViewModeChecked
        AddHandler RbPrintViewBoth.CheckedChanged, AddressOf OnViewModeChecked
        AddHandler MnuCardViewModePrintFront.Click, AddressOf OnSecondaryViewModeOneClick
        AddHandler MnuCardViewModePrintBack.Click, AddressOf OnSecondaryViewModeTwoClick
        AddHandler MnuCardViewModePrintBoth.Click, AddressOf OnSecondaryViewModeThreeClick
        AddHandler SplAddData2.SplitterMoved, AddressOf OnSplitterMoved
    End Sub

    Private Sub ReleaseIdle(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        RemoveHandler Application.Idle, AddressOf OnIdle
        RemoveHandler Application.Idle, AddressOf OnIdleEvent
    End Sub

End Class
