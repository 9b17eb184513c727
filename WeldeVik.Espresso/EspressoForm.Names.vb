Partial Public Class EspressoForm

    ' The controls EspressoForm.Designer's BuildLayout creates.

    Friend WithEvents ColumnHeader22 As ColumnHeader
    Friend WithEvents ColumnHeader25 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents GridControl1 As Xceed.Grid.GridControl
    Friend WithEvents GridControl2 As Xceed.Grid.GridControl
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents GroupBox9 As GroupBox
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents ImageList2 As ImageList
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents MenuItem1 As MenuItem
    Friend WithEvents MenuItem13 As MenuItem
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel12 As Panel
    Friend WithEvents Panel13 As Panel
    Friend WithEvents Panel15 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents Panel8 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents Splitter2 As Splitter
    Friend WithEvents Splitter3 As Splitter
    Friend WithEvents Splitter4 As Splitter
    Friend WithEvents Splitter5 As Splitter
    Friend WithEvents Splitter7 As Splitter
    Friend WithEvents TabPage1 As Crownwood.Magic.Controls.TabPage
    Friend WithEvents TabPage11 As Crownwood.Magic.Controls.TabPage
    Friend WithEvents TabPage13 As Crownwood.Magic.Controls.TabPage
    Friend WithEvents bcmAddNewFilter As MenuItem
    Friend WithEvents bcmApplyFilter As MenuItem
    Friend WithEvents bcmClearAll As MenuItem
    Friend WithEvents bcmDeleteFilter As MenuItem
    Friend WithEvents bcmGridListOption As MenuItem
    Friend WithEvents bcmGridMarkTaskAsCompleted As MenuItem
    Friend WithEvents bcmGridShowAllTasks As MenuItem
    Friend WithEvents bcmOrganizationsDelete As MenuItem
    Friend WithEvents bcmOrganizationsEdit As MenuItem
    Friend WithEvents bcmOrganizationsNew As MenuItem
    Friend WithEvents bcmSelectAll As MenuItem
    Friend WithEvents btnGoToContacts As Button
    Friend WithEvents btnGoToOrganizations As Button
    Friend WithEvents btnNewIdeasDatabase As Button
    Friend WithEvents btnNewView As Button
    Friend WithEvents btnOrganizationDelete As Button
    Friend WithEvents btnOrganizationEdit As Button
    Friend WithEvents btnOrganizationNew As Button
    Friend WithEvents btnSearch As Button
    Friend WithEvents btnSearchIcon As Button
    Friend WithEvents btnTaskDeleteGrid As Button
    Friend WithEvents btnTaskEditGrid As Button
    Friend WithEvents btnTaskNewGrid As Button
    Friend WithEvents cbxResultView As ComboBox
    Friend WithEvents cbxSearch As ComboBox
    Friend WithEvents cmButtonFilters As ContextMenu
    Friend WithEvents cmButtonsOrganizations As ContextMenu
    Friend WithEvents cmButtonsTasks As ContextMenu
    Friend WithEvents cmGridList As ContextMenu
    Friend WithEvents columnManagerRow1 As Xceed.Grid.ColumnManagerRow
    Friend WithEvents columnManagerRow2 As Xceed.Grid.ColumnManagerRow
    Friend WithEvents cpnlStatusMessage As CollapsiblePanel
    Friend WithEvents dataRowTemplate1 As Xceed.Grid.DataRow
    Friend WithEvents dataRowTemplate2 As Xceed.Grid.DataRow
    Friend WithEvents gbxPrintMarginMeasuringUnit As GroupBox
    Friend WithEvents gbxTasksFilterCheckboxes As GroupBox
    Friend WithEvents gbxTasksHistoryCheckboxes As GroupBox
    Friend WithEvents groupByRow1 As Xceed.Grid.GroupByRow
    Friend WithEvents groupByRow2 As Xceed.Grid.GroupByRow
    Friend WithEvents lblGridLine1 As Label
    Friend WithEvents lblGridLine2 As Label
    Friend WithEvents lblSearchFor As Label
    Friend WithEvents lstViewFilters As ListBox
    Friend WithEvents lstViewReminders As ListView
    Friend WithEvents lstViewTasks As ListView
    Friend WithEvents lstViewTasksHistoric As ListView
    Friend WithEvents lstViewViews As ListBox
    Friend WithEvents openSelectCaseFilterDialog As OpenFileDialog
    Friend WithEvents pictIDeasLogoGrid As PictureBox
    Friend WithEvents pictLogo2 As PictureBox
    Friend WithEvents pictLogoGrid As PictureBox
    Friend WithEvents pnlWebsiteViewAndBrowse As Panel
    Friend WithEvents rbutContactsHistory_BothOrgAndInd As RadioButton
    Friend WithEvents rbutContactsHistory_IndividualView As RadioButton
    Friend WithEvents rbutContactsHistory_OrganizationalView As RadioButton
    Friend WithEvents rbutPrintMargins_CentimetersMeasuringUnit As RadioButton
    Friend WithEvents rbutPrintMargins_InchesMeasuringUnit As RadioButton
    Friend WithEvents rbutPrintMargins_MillimetersMeasuringUnit As RadioButton
    Friend WithEvents saveSaveCaseFilterDialog As SaveFileDialog
    Friend WithEvents tbrHistoricTransparency As TrackBar
    Friend WithEvents tbrTaskEditorsTransparency As TrackBar
    Friend WithEvents toolTipTT As ToolTip
    Friend WithEvents txtGridLine1 As TextBox
    Friend WithEvents txtGridLine2 As TextBox
    Friend WithEvents txtSearchFor As TextBox
    Friend WithEvents visualGridElementStyle1 As Xceed.Grid.VisualGridElementStyle

    ' Other names the pieces use for the window's controls.

    Friend Property tcMainFormTabControl As Crownwood.Magic.Controls.TabControl
        Get
            Return TabMain
        End Get
        Set(ByVal value As Crownwood.Magic.Controls.TabControl)
            TabMain = value
        End Set
    End Property

    Friend Property mnuMainMenu As Crownwood.Magic.Menus.MenuControl
        Get
            Return MnuMain
        End Get
        Set(ByVal value As Crownwood.Magic.Menus.MenuControl)
            MnuMain = value
        End Set
    End Property

    Friend ReadOnly Property gridRecords As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property GridCards As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property evCardsGrid As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property gridCitizensIndex As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property TableRecords As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property CardHoldersGrid As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property gridParent As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property cardviewFindResults As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property RecordGrid As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property fgrid As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property FieldsGrid As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property grdPrimaryRecords As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property ctlCurrentRecord As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property gridEdit As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property

    Friend ReadOnly Property evGrid As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property


    Friend ReadOnly Property gridFields As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property

    Friend ReadOnly Property grid_DataEntry_Overview As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property

    Friend ReadOnly Property CardsGrid As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property

    Friend ReadOnly Property GridDetails As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property


    Friend ReadOnly Property CardDataGrid As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property

    Friend ReadOnly Property grdSecondaryRecords As Xceed.Grid.GridControl
        Get
            Return GrdDataEdit
        End Get
    End Property

    Friend ReadOnly Property ActiveCard As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property cardEditor As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property cardDesigner As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property CardCtl_Dtop As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property designCardCtl As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property DesignCard As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property CardCtl1 As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property CardFront As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property DesignCanvas As WeldeVik.Controls.CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property cardViewer As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property cardPreview As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property cardControl As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property


    Friend ReadOnly Property dataCardCtl As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property PrintCard As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property CardCtl2 As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property CardCtl_Layout As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property CardBack As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property ProfileCard1 As WeldeVik.Controls.CardCtl
        Get
            Return CcPrint
        End Get
    End Property

    Friend ReadOnly Property WorkspaceTabs As Crownwood.Magic.Controls.TabControl
        Get
            Return TabMain
        End Get
    End Property

    Friend ReadOnly Property MainTabControl As Crownwood.Magic.Controls.TabControl
        Get
            Return TabMain
        End Get
    End Property

    Friend ReadOnly Property DataTabs As Crownwood.Magic.Controls.TabControl
        Get
            Return TabMain
        End Get
    End Property

    Friend ReadOnly Property LayoutTabs As Crownwood.Magic.Controls.TabControl
        Get
            Return TabMain
        End Get
    End Property

    Friend ReadOnly Property DesignTabPage As Crownwood.Magic.Controls.TabPage
        Get
            Return PgDesign
        End Get
    End Property

    Friend ReadOnly Property PrintTabPage As Crownwood.Magic.Controls.TabPage
        Get
            Return PgPrint
        End Get
    End Property

    Friend ReadOnly Property previewTabPage As Crownwood.Magic.Controls.TabPage
        Get
            Return PgPrint
        End Get
    End Property

    Friend ReadOnly Property AddDataTabPage As Crownwood.Magic.Controls.TabPage
        Get
            Return PgData
        End Get
    End Property

    Friend ReadOnly Property dlgSave As SaveFileDialog
        Get
            Return DlgSaveFile
        End Get
    End Property

    Friend ReadOnly Property SaveFileDialog1 As SaveFileDialog
        Get
            Return DlgSaveFile
        End Get
    End Property

    Friend ReadOnly Property sfdArchive As SaveFileDialog
        Get
            Return DlgSaveFile
        End Get
    End Property

    Friend ReadOnly Property FieldsListView As ListView
        Get
            Return LvSelectedFields
        End Get
    End Property

    Friend ReadOnly Property SelectedFieldsListView As ListView
        Get
            Return LvSelectedFields
        End Get
    End Property

    Friend ReadOnly Property CardFieldsListView As ListView
        Get
            Return LvSelectedStaticFields
        End Get
    End Property

    Friend ReadOnly Property ShapesListView As ListView
        Get
            Return LvShapes
        End Get
    End Property

    Friend ReadOnly Property ShapeList As ListView
        Get
            Return LvShapes
        End Get
    End Property

    Friend ReadOnly Property lbAssignedNonCode As ListBox
        Get
            Return LbStaticFields
        End Get
    End Property

    Friend ReadOnly Property StaticFieldsList As ListView
        Get
            Return LvSelectedStaticFields
        End Get
    End Property

    Friend ReadOnly Property lstSecondaryFields As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property


    Friend ReadOnly Property lstMergedFields As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property

    Friend ReadOnly Property lbUnassigned As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property

    Friend ReadOnly Property VariableFieldsList As ListView
        Get
            Return LvSelectedFields
        End Get
    End Property

    Friend ReadOnly Property lstPrimaryFields As ListBox
        Get
            Return LbStaticFields
        End Get
    End Property


    Friend ReadOnly Property lstFields As ListBox
        Get
            Return LbStaticFields
        End Get
    End Property

    Friend ReadOnly Property lstCardFields As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property

    Friend ReadOnly Property lstRecordFields As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property

    Friend ReadOnly Property textBoxEditText As TextBox
        Get
            Return TxtStaticText
        End Get
    End Property

    Friend ReadOnly Property barcodeEditText As TextBox
        Get
            Return TxtStaticBarcode
        End Get
    End Property

    Friend ReadOnly Property sbImage As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property

    Friend ReadOnly Property picFieldImage As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property

    Friend ReadOnly Property picImage As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property

    Friend ReadOnly Property grpFieldEdit As GroupBox
        Get
            Return GbEditStaticData
        End Get
    End Property

    Friend ReadOnly Property cboTemplate As ComboBox
        Get
            Return CboDesignTemplate
        End Get
    End Property

    Friend ReadOnly Property DesignTemplateList As ComboBox
        Get
            Return CboDesignTemplate
        End Get
    End Property

    Friend ReadOnly Property cboTemplateFiles As ComboBox
        Get
            Return CboDesignTemplate
        End Get
    End Property

    Friend ReadOnly Property editSearch As TextBox
        Get
            Return TxtFindCardHolder
        End Get
    End Property

    Friend ReadOnly Property htmlTopicPanel As CollapsiblePanel
        Get
            Return CpnlHelp
        End Get
    End Property

    Friend ReadOnly Property QuickHelpPanel As CollapsiblePanel
        Get
            Return CpnlHelp
        End Get
    End Property

    Friend ReadOnly Property btnPrintCard As Button
        Get
            Return BtnPrint
        End Get
    End Property

    Friend ReadOnly Property btnDelete As Button
        Get
            Return BtnDeleteCardHolder
        End Get
    End Property

    Friend ReadOnly Property btnDeleteRecord As Button
        Get
            Return BtnDeleteCardHolder
        End Get
    End Property

    Friend ReadOnly Property btnBrowseImage As Button
        Get
            Return BtnBrowse
        End Get
    End Property

    Friend ReadOnly Property DesignFrontRadioButton As RadioButton
        Get
            Return RbDesignViewFront
        End Get
    End Property

    Friend ReadOnly Property DesignBackRadioButton As RadioButton
        Get
            Return RbDesignViewBack
        End Get
    End Property

    Friend ReadOnly Property PrintFrontRadioButton As RadioButton
        Get
            Return RbPrintViewFront
        End Get
    End Property

    Friend ReadOnly Property PrintBackRadioButton As RadioButton
        Get
            Return RbPrintViewBack
        End Get
    End Property

    Friend ReadOnly Property AddDataSplitter1 As Splitter
        Get
            Return SplAddData1
        End Get
    End Property

    Friend ReadOnly Property AddDataSplitter2 As Splitter
        Get
            Return SplAddData2
        End Get
    End Property

    Friend ReadOnly Property DesignCardVariableShapeSplitter As Splitter
        Get
            Return SplVariableFieldsShapes
        End Get
    End Property

    Friend ReadOnly Property DesignCardStaticVariableSplitter As Splitter
        Get
            Return SplStaticVariableFields
        End Get
    End Property

    Friend ReadOnly Property DesignSplitter As Splitter
        Get
            Return SplDesignCard1
        End Get
    End Property

    Friend ReadOnly Property FrontImageBox As Panel
        Get
            Return PnlFrontBackground
        End Get
    End Property

    Friend ReadOnly Property BackImageBox As Panel
        Get
            Return PnlBackBackground
        End Get
    End Property

End Class
