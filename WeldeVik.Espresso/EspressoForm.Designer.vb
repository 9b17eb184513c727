Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Builds the whole control tree of the main window in a fixed order: create every object,
    ''' suspend layout and begin init on each container, set properties and add children, then end
    ''' init and resume layout together at the end. DebuggerStepThrough makes the debugger step over
    ''' this method instead of into it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub BuildLayout()
        ' Must exist before the image lists and the tool tip are constructed, because their
        ' constructors add them to this container.
        Me.Components = New System.ComponentModel.Container
        ' Reads this form's resources. Every key passed to GetObject below must exist there; a
        ' missing key gives Nothing, not an error.
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EspressoForm))
        Me.cmButtonsTasks = New System.Windows.Forms.ContextMenu
        Me.bcmGridShowAllTasks = New System.Windows.Forms.MenuItem
        Me.bcmGridMarkTaskAsCompleted = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.btnTaskNewGrid = New System.Windows.Forms.Button
        Me.btnTaskDeleteGrid = New System.Windows.Forms.Button
        Me.pictLogoGrid = New System.Windows.Forms.PictureBox
        Me.gbxPrintMarginMeasuringUnit = New System.Windows.Forms.GroupBox
        Me.pnlWebsiteViewAndBrowse = New System.Windows.Forms.Panel
        Me.btnNewIdeasDatabase = New System.Windows.Forms.Button
        Me.pictIDeasLogoGrid = New System.Windows.Forms.PictureBox
        Me.btnTaskEditGrid = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.txtGridLine2 = New System.Windows.Forms.TextBox
        Me.txtGridLine1 = New System.Windows.Forms.TextBox
        Me.lblGridLine2 = New System.Windows.Forms.Label
        Me.lblGridLine1 = New System.Windows.Forms.Label
        Me.lstViewFilters = New System.Windows.Forms.ListBox
        Me.cmButtonFilters = New System.Windows.Forms.ContextMenu
        Me.bcmApplyFilter = New System.Windows.Forms.MenuItem
        Me.bcmSelectAll = New System.Windows.Forms.MenuItem
        Me.bcmClearAll = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.bcmAddNewFilter = New System.Windows.Forms.MenuItem
        Me.bcmDeleteFilter = New System.Windows.Forms.MenuItem
        Me.lstViewViews = New System.Windows.Forms.ListBox
        Me.btnGoToContacts = New System.Windows.Forms.Button
        Me.btnGoToOrganizations = New System.Windows.Forms.Button
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.gbxTasksHistoryCheckboxes = New System.Windows.Forms.GroupBox
        Me.Panel12 = New System.Windows.Forms.Panel
        Me.tbrHistoricTransparency = New System.Windows.Forms.TrackBar
        Me.gbxTasksFilterCheckboxes = New System.Windows.Forms.GroupBox
        Me.Panel13 = New System.Windows.Forms.Panel
        Me.tbrTaskEditorsTransparency = New System.Windows.Forms.TrackBar
        Me.Splitter4 = New System.Windows.Forms.Splitter
        Me.Panel15 = New System.Windows.Forms.Panel
        Me.Splitter5 = New System.Windows.Forms.Splitter
        Me.lstViewTasks = New System.Windows.Forms.ListView
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.Components)
        Me.lstViewTasksHistoric = New System.Windows.Forms.ListView
        Me.ColumnHeader22 = New System.Windows.Forms.ColumnHeader
        Me.Splitter7 = New System.Windows.Forms.Splitter
        Me.lstViewReminders = New System.Windows.Forms.ListView
        Me.ColumnHeader25 = New System.Windows.Forms.ColumnHeader
        Me.Label16 = New System.Windows.Forms.Label
        Me.cbxSearch = New System.Windows.Forms.ComboBox
        Me.cmButtonsOrganizations = New System.Windows.Forms.ContextMenu
        Me.bcmOrganizationsNew = New System.Windows.Forms.MenuItem
        Me.bcmOrganizationsDelete = New System.Windows.Forms.MenuItem
        Me.bcmOrganizationsEdit = New System.Windows.Forms.MenuItem
        Me.btnOrganizationNew = New System.Windows.Forms.Button
        Me.btnOrganizationDelete = New System.Windows.Forms.Button
        Me.btnOrganizationEdit = New System.Windows.Forms.Button
        Me.Panel6 = New System.Windows.Forms.Panel
        Me.Splitter2 = New System.Windows.Forms.Splitter
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.GridControl1 = New Xceed.Grid.GridControl
        Me.dataRowTemplate1 = New Xceed.Grid.DataRow
        Me.groupByRow1 = New Xceed.Grid.GroupByRow
        Me.columnManagerRow1 = New Xceed.Grid.ColumnManagerRow
        Me.Panel5 = New System.Windows.Forms.Panel
        Me.Splitter3 = New System.Windows.Forms.Splitter
        Me.Panel7 = New System.Windows.Forms.Panel
        Me.GridControl2 = New Xceed.Grid.GridControl
        Me.cmGridList = New System.Windows.Forms.ContextMenu
        Me.bcmGridListOption = New System.Windows.Forms.MenuItem
        Me.dataRowTemplate2 = New Xceed.Grid.DataRow
        Me.visualGridElementStyle1 = New Xceed.Grid.VisualGridElementStyle
        Me.groupByRow2 = New Xceed.Grid.GroupByRow
        Me.columnManagerRow2 = New Xceed.Grid.ColumnManagerRow
        Me.Panel9 = New System.Windows.Forms.Panel
        Me.lblSearchFor = New System.Windows.Forms.Label
        Me.btnSearch = New System.Windows.Forms.Button
        Me.txtSearchFor = New System.Windows.Forms.TextBox
        Me.btnSearchIcon = New System.Windows.Forms.Button
        Me.Label17 = New System.Windows.Forms.Label
        Me.cbxResultView = New System.Windows.Forms.ComboBox
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.Components)
        Me.toolTipTT = New System.Windows.Forms.ToolTip(Me.Components)
        Me.btnNewView = New System.Windows.Forms.Button
        Me.TabPage1 = New Crownwood.Magic.Controls.TabPage
        Me.Panel8 = New System.Windows.Forms.Panel
        Me.pictLogo2 = New System.Windows.Forms.PictureBox
        Me.TabPage11 = New Crownwood.Magic.Controls.TabPage
        Me.GroupBox8 = New System.Windows.Forms.GroupBox
        Me.rbutPrintMargins_CentimetersMeasuringUnit = New System.Windows.Forms.RadioButton
        Me.rbutPrintMargins_InchesMeasuringUnit = New System.Windows.Forms.RadioButton
        Me.rbutPrintMargins_MillimetersMeasuringUnit = New System.Windows.Forms.RadioButton
        Me.TabPage13 = New Crownwood.Magic.Controls.TabPage
        Me.GroupBox9 = New System.Windows.Forms.GroupBox
        Me.rbutContactsHistory_OrganizationalView = New System.Windows.Forms.RadioButton
        Me.rbutContactsHistory_IndividualView = New System.Windows.Forms.RadioButton
        Me.rbutContactsHistory_BothOrgAndInd = New System.Windows.Forms.RadioButton
        Me.openSelectCaseFilterDialog = New System.Windows.Forms.OpenFileDialog
        Me.saveSaveCaseFilterDialog = New System.Windows.Forms.SaveFileDialog
        Me.tcMainFormTabControl = New Crownwood.Magic.Controls.TabControl
        Me.mnuMainMenu = New Crownwood.Magic.Menus.MenuControl
        Me.cpnlStatusMessage = New CollapsiblePanel
        Me.StaticTextEditor = New RichTextBoxSupportsXHTML.RichTextBoxSupportsXHTML
        ' Each BeginInit and SuspendLayout in this block must be matched by an EndInit or
        ' ResumeLayout in the closing block. Otherwise the control stays with layout suspended or
        ' with initialisation unfinished.
        CType(Me.pictLogoGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxPrintMarginMeasuringUnit.SuspendLayout()
        Me.pnlWebsiteViewAndBrowse.SuspendLayout()
        CType(Me.pictIDeasLogoGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.gbxTasksHistoryCheckboxes.SuspendLayout()
        CType(Me.tbrHistoricTransparency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxTasksFilterCheckboxes.SuspendLayout()
        CType(Me.tbrTaskEditorsTransparency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel15.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel4.SuspendLayout()
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataRowTemplate1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.groupByRow1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel5.SuspendLayout()
        Me.Panel7.SuspendLayout()
        CType(Me.GridControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dataRowTemplate2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.groupByRow2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel9.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel8.SuspendLayout()
        CType(Me.pictLogo2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage11.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.TabPage13.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.tcMainFormTabControl.SuspendLayout()
        ' The form's own layout is suspended last and resumed last, so it is laid out only after
        ' every child has been configured.
        Me.SuspendLayout()
        '
        'cmButtonsTasks
        '
        Me.cmButtonsTasks.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.bcmGridShowAllTasks, Me.bcmGridMarkTaskAsCompleted, Me.MenuItem1})
        '
        'bcmGridShowAllTasks
        '
        Me.bcmGridShowAllTasks.Index = 0
        Me.bcmGridShowAllTasks.Text = "New"
        '
        'bcmGridMarkTaskAsCompleted
        '
        Me.bcmGridMarkTaskAsCompleted.Index = 1
        Me.bcmGridMarkTaskAsCompleted.Text = "Delete"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 2
        Me.MenuItem1.Text = "Edit"
        '
        'btnTaskNewGrid
        '
        Me.btnTaskNewGrid.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnTaskNewGrid.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        ' The ! suffix makes 7.5 a Single literal, the type the Font constructor takes for the
        ' size in points.
        Me.btnTaskNewGrid.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnTaskNewGrid.Location = New System.Drawing.Point(293, 7)
        Me.btnTaskNewGrid.Name = "btnTaskNewGrid"
        Me.btnTaskNewGrid.Size = New System.Drawing.Size(104, 25)
        Me.btnTaskNewGrid.TabIndex = 4
        Me.btnTaskNewGrid.Text = "New Category"
        ' With visual styles on, the theme paints over BackColor unless UseVisualStyleBackColor is
        ' False. Together with the Flat style, this lets PaleGoldenrod show.
        Me.btnTaskNewGrid.UseVisualStyleBackColor = False
        '
        'btnTaskDeleteGrid
        '
        Me.btnTaskDeleteGrid.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnTaskDeleteGrid.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTaskDeleteGrid.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnTaskDeleteGrid.Location = New System.Drawing.Point(93, 7)
        Me.btnTaskDeleteGrid.Name = "btnTaskDeleteGrid"
        Me.btnTaskDeleteGrid.Size = New System.Drawing.Size(106, 25)
        Me.btnTaskDeleteGrid.TabIndex = 1
        Me.btnTaskDeleteGrid.Text = "Delete Category"
        Me.btnTaskDeleteGrid.UseVisualStyleBackColor = False
        '
        'pictLogoGrid
        '
        Me.pictLogoGrid.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        ' The resource key is separate from the control's Name. Renaming the control does not
        ' change the key, which must still match an entry in the form's resources.
        Me.pictLogoGrid.Image = CType(resources.GetObject("pictIsiLogoGrid.Image"), System.Drawing.Image)
        Me.pictLogoGrid.Location = New System.Drawing.Point(405, 397)
        Me.pictLogoGrid.Name = "pictLogoGrid"
        Me.pictLogoGrid.Size = New System.Drawing.Size(48, 46)
        ' AutoSize makes the box take the loaded image's size, so the 48x46 set above is replaced
        ' by the image dimensions. The bottom-left anchor keeps it a fixed distance above the
        ' page's lower edge.
        Me.pictLogoGrid.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pictLogoGrid.TabIndex = 33
        Me.pictLogoGrid.TabStop = False
        '
        'gbxPrintMarginMeasuringUnit
        '
        Me.gbxPrintMarginMeasuringUnit.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbxPrintMarginMeasuringUnit.Controls.Add(Me.pnlWebsiteViewAndBrowse)
        Me.gbxPrintMarginMeasuringUnit.Controls.Add(Me.Panel3)
        Me.gbxPrintMarginMeasuringUnit.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbxPrintMarginMeasuringUnit.Location = New System.Drawing.Point(407, 42)
        Me.gbxPrintMarginMeasuringUnit.Name = "gbxPrintMarginMeasuringUnit"
        Me.gbxPrintMarginMeasuringUnit.Size = New System.Drawing.Size(385, 351)
        Me.gbxPrintMarginMeasuringUnit.TabIndex = 6
        Me.gbxPrintMarginMeasuringUnit.TabStop = False
        Me.gbxPrintMarginMeasuringUnit.Text = "Website Views:"
        ' Hidden at start. The group and everything in it stays invisible until code sets Visible.
        Me.gbxPrintMarginMeasuringUnit.Visible = False
        '
        'pnlWebsiteViewAndBrowse
        '
        Me.pnlWebsiteViewAndBrowse.Controls.Add(Me.btnNewIdeasDatabase)
        Me.pnlWebsiteViewAndBrowse.Controls.Add(Me.pictIDeasLogoGrid)
        Me.pnlWebsiteViewAndBrowse.Controls.Add(Me.btnTaskEditGrid)
        Me.pnlWebsiteViewAndBrowse.Location = New System.Drawing.Point(7, 205)
        Me.pnlWebsiteViewAndBrowse.Name = "pnlWebsiteViewAndBrowse"
        Me.pnlWebsiteViewAndBrowse.Size = New System.Drawing.Size(360, 131)
        Me.pnlWebsiteViewAndBrowse.TabIndex = 0
        '
        'btnNewIdeasDatabase
        '
        Me.btnNewIdeasDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNewIdeasDatabase.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnNewIdeasDatabase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNewIdeasDatabase.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnNewIdeasDatabase.Location = New System.Drawing.Point(256, 100)
        Me.btnNewIdeasDatabase.Name = "btnNewIdeasDatabase"
        Me.btnNewIdeasDatabase.Size = New System.Drawing.Size(98, 26)
        Me.btnNewIdeasDatabase.TabIndex = 1
        Me.btnNewIdeasDatabase.Text = "Browse..."
        Me.btnNewIdeasDatabase.UseVisualStyleBackColor = False
        '
        'pictIDeasLogoGrid
        '
        Me.pictIDeasLogoGrid.Location = New System.Drawing.Point(12, 12)
        Me.pictIDeasLogoGrid.Name = "pictIDeasLogoGrid"
        Me.pictIDeasLogoGrid.Size = New System.Drawing.Size(341, 82)
        ' StretchImage scales any image to 341x82 whatever its aspect ratio.
        Me.pictIDeasLogoGrid.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictIDeasLogoGrid.TabIndex = 1
        Me.pictIDeasLogoGrid.TabStop = False
        '
        'btnTaskEditGrid
        '
        Me.btnTaskEditGrid.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTaskEditGrid.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnTaskEditGrid.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTaskEditGrid.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnTaskEditGrid.Location = New System.Drawing.Point(152, 100)
        Me.btnTaskEditGrid.Name = "btnTaskEditGrid"
        Me.btnTaskEditGrid.Size = New System.Drawing.Size(99, 26)
        Me.btnTaskEditGrid.TabIndex = 0
        Me.btnTaskEditGrid.Text = "Edit Layout"
        Me.btnTaskEditGrid.UseVisualStyleBackColor = False
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.txtGridLine2)
        Me.Panel3.Controls.Add(Me.txtGridLine1)
        Me.Panel3.Location = New System.Drawing.Point(7, 24)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(356, 177)
        Me.Panel3.TabIndex = 0
        '
        'txtGridLine2
        '
        Me.txtGridLine2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ' The final argument is the GDI character set. 0 is the ANSI set.
        Me.txtGridLine2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGridLine2.Location = New System.Drawing.Point(180, 14)
        Me.txtGridLine2.Multiline = True
        Me.txtGridLine2.Name = "txtGridLine2"
        Me.txtGridLine2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtGridLine2.Size = New System.Drawing.Size(170, 153)
        Me.txtGridLine2.TabIndex = 1
        ' ChrW(13) & ChrW(10) is a CR LF line break, so the text shows as two lines. This works
        ' only because Multiline is True.
        Me.txtGridLine2.Text = "Address" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Line 2"
        '
        'txtGridLine1
        '
        Me.txtGridLine1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtGridLine1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGridLine1.Location = New System.Drawing.Point(7, 12)
        Me.txtGridLine1.Multiline = True
        Me.txtGridLine1.Name = "txtGridLine1"
        Me.txtGridLine1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtGridLine1.Size = New System.Drawing.Size(170, 154)
        Me.txtGridLine1.TabIndex = 0
        Me.txtGridLine1.Text = "Name, Rank, Serial Number, Title"
        '
        'lblGridLine2
        '
        Me.lblGridLine2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblGridLine2.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblGridLine2.Location = New System.Drawing.Point(213, 14)
        Me.lblGridLine2.Name = "lblGridLine2"
        Me.lblGridLine2.Size = New System.Drawing.Size(102, 17)
        Me.lblGridLine2.TabIndex = 3
        Me.lblGridLine2.Text = "Address Line 2"
        ' toolTipTT is an extender: the text is attached to this label and appears when the
        ' pointer rests on it.
        Me.toolTipTT.SetToolTip(Me.lblGridLine2, "Text shown on the second line of each grid entry")
        '
        'lblGridLine1
        '
        Me.lblGridLine1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblGridLine1.Location = New System.Drawing.Point(13, 14)
        Me.lblGridLine1.Name = "lblGridLine1"
        Me.lblGridLine1.Size = New System.Drawing.Size(99, 17)
        Me.lblGridLine1.TabIndex = 0
        Me.lblGridLine1.Text = "Name"
        Me.toolTipTT.SetToolTip(Me.lblGridLine1, "Text shown on the first line of each grid entry")
        '
        'lstViewFilters
        '
        Me.lstViewFilters.AllowDrop = True
        ' The same context menu serves lstViewFilters and lstViewViews. A handler must read
        ' cmButtonFilters.SourceControl to tell which list opened it.
        Me.lstViewFilters.ContextMenu = Me.cmButtonFilters
        ' Panel8 is 393 wide. Two 194-px lists docked left and right leave a 5-px gap between them
        ' (x 194 to 199).
        Me.lstViewFilters.Dock = System.Windows.Forms.DockStyle.Left
        Me.lstViewFilters.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        ' 15-px rows. The 409-px height is 27 rows of 15 plus 4 px of border.
        Me.lstViewFilters.ItemHeight = 15
        Me.lstViewFilters.Location = New System.Drawing.Point(0, 0)
        Me.lstViewFilters.Name = "lstViewFilters"
        Me.lstViewFilters.Size = New System.Drawing.Size(194, 409)
        Me.lstViewFilters.TabIndex = 2
        '
        'cmButtonFilters
        '
        Me.cmButtonFilters.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.bcmApplyFilter, Me.bcmSelectAll, Me.bcmClearAll, Me.MenuItem13, Me.bcmAddNewFilter, Me.bcmDeleteFilter})
        '
        'bcmApplyFilter
        '
        Me.bcmApplyFilter.Index = 0
        Me.bcmApplyFilter.Text = "Apply Filter"
        '
        'bcmSelectAll
        '
        Me.bcmSelectAll.Index = 1
        Me.bcmSelectAll.Text = "Select All"
        '
        'bcmClearAll
        '
        Me.bcmClearAll.Index = 2
        Me.bcmClearAll.Text = "Clear All"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 3
        ' A caption of "-" turns the item into a separator line that cannot be chosen.
        Me.MenuItem13.Text = "-"
        '
        'bcmAddNewFilter
        '
        Me.bcmAddNewFilter.Index = 4
        Me.bcmAddNewFilter.Text = "Add New Filter"
        '
        'bcmDeleteFilter
        '
        Me.bcmDeleteFilter.Checked = True
        Me.bcmDeleteFilter.Index = 5
        Me.bcmDeleteFilter.Text = "Delete Filter"
        '
        'lstViewViews
        '
        Me.lstViewViews.AllowDrop = True
        Me.lstViewViews.ContextMenu = Me.cmButtonFilters
        Me.lstViewViews.Dock = System.Windows.Forms.DockStyle.Right
        Me.lstViewViews.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstViewViews.ItemHeight = 15
        Me.lstViewViews.Location = New System.Drawing.Point(199, 0)
        Me.lstViewViews.Name = "lstViewViews"
        Me.lstViewViews.Size = New System.Drawing.Size(194, 409)
        Me.lstViewViews.TabIndex = 5
        '
        'btnGoToContacts
        '
        Me.btnGoToContacts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGoToContacts.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnGoToContacts.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnGoToContacts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGoToContacts.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnGoToContacts.Location = New System.Drawing.Point(212, 9)
        Me.btnGoToContacts.Name = "btnGoToContacts"
        Me.btnGoToContacts.Size = New System.Drawing.Size(98, 24)
        Me.btnGoToContacts.TabIndex = 1
        Me.btnGoToContacts.Text = "Browse Tasks"
        Me.btnGoToContacts.UseVisualStyleBackColor = False
        '
        'btnGoToOrganizations
        '
        Me.btnGoToOrganizations.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGoToOrganizations.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnGoToOrganizations.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnGoToOrganizations.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGoToOrganizations.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnGoToOrganizations.Location = New System.Drawing.Point(105, 9)
        Me.btnGoToOrganizations.Name = "btnGoToOrganizations"
        Me.btnGoToOrganizations.Size = New System.Drawing.Size(97, 24)
        Me.btnGoToOrganizations.TabIndex = 0
        Me.btnGoToOrganizations.Text = "Browse Ideas"
        Me.btnGoToOrganizations.UseVisualStyleBackColor = False
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ' Layout runs from the last added upward. Panel15 takes the left 175, Splitter4 (default
        ' Left dock) takes x 175 to 179 beside it, and Panel1 takes the right 85 (x 684 to 769).
        Me.Panel2.Controls.Add(Me.Panel1)
        Me.Panel2.Controls.Add(Me.Splitter4)
        Me.Panel2.Controls.Add(Me.Panel15)
        Me.Panel2.Location = New System.Drawing.Point(12, 42)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(769, 400)
        Me.Panel2.TabIndex = 40
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.CornflowerBlue
        Me.Panel1.Controls.Add(Me.gbxTasksHistoryCheckboxes)
        Me.Panel1.Controls.Add(Me.gbxTasksFilterCheckboxes)
        ' Docked right at 85 wide, so it starts at 769 - 85 = 684.
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(684, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(85, 400)
        Me.Panel1.TabIndex = 1
        '
        'gbxTasksHistoryCheckboxes
        '
        Me.gbxTasksHistoryCheckboxes.BackColor = System.Drawing.Color.CornflowerBlue
        Me.gbxTasksHistoryCheckboxes.Controls.Add(Me.Panel12)
        Me.gbxTasksHistoryCheckboxes.Controls.Add(Me.tbrHistoricTransparency)
        Me.gbxTasksHistoryCheckboxes.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbxTasksHistoryCheckboxes.Location = New System.Drawing.Point(7, 7)
        Me.gbxTasksHistoryCheckboxes.Name = "gbxTasksHistoryCheckboxes"
        Me.gbxTasksHistoryCheckboxes.Size = New System.Drawing.Size(73, 227)
        Me.gbxTasksHistoryCheckboxes.TabIndex = 0
        Me.gbxTasksHistoryCheckboxes.TabStop = False
        Me.gbxTasksHistoryCheckboxes.Text = "New"
        '
        'Panel12
        '
        Me.Panel12.AllowDrop = True
        Me.Panel12.BackColor = System.Drawing.Color.CornflowerBlue
        ' The track bar, added after Panel12, is docked first and takes the right 52 px. Panel12
        ' fills what is left inside the group's 3-px padding: 73 - 3 - 3 - 52 = 15 wide.
        Me.Panel12.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel12.Location = New System.Drawing.Point(3, 17)
        Me.Panel12.Name = "Panel12"
        Me.Panel12.Size = New System.Drawing.Size(15, 207)
        Me.Panel12.TabIndex = 0
        '
        'tbrHistoricTransparency
        '
        Me.tbrHistoricTransparency.AutoSize = False
        Me.tbrHistoricTransparency.BackColor = System.Drawing.Color.CornflowerBlue
        Me.tbrHistoricTransparency.Dock = System.Windows.Forms.DockStyle.Right
        ' The range runs from the default Minimum of 0 to 100, and Value starts at the maximum.
        ' Arrow keys step by 10 and PageUp/PageDown by 25. TickFrequency 10 draws 11 tick marks.
        Me.tbrHistoricTransparency.LargeChange = 25
        Me.tbrHistoricTransparency.Location = New System.Drawing.Point(18, 17)
        Me.tbrHistoricTransparency.Maximum = 100
        Me.tbrHistoricTransparency.Name = "tbrHistoricTransparency"
        Me.tbrHistoricTransparency.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.tbrHistoricTransparency.Size = New System.Drawing.Size(52, 207)
        Me.tbrHistoricTransparency.SmallChange = 10
        Me.tbrHistoricTransparency.TabIndex = 1
        Me.tbrHistoricTransparency.TickFrequency = 10
        Me.tbrHistoricTransparency.Value = 100
        '
        'gbxTasksFilterCheckboxes
        '
        Me.gbxTasksFilterCheckboxes.BackColor = System.Drawing.Color.CornflowerBlue
        Me.gbxTasksFilterCheckboxes.Controls.Add(Me.Panel13)
        Me.gbxTasksFilterCheckboxes.Controls.Add(Me.tbrTaskEditorsTransparency)
        Me.gbxTasksFilterCheckboxes.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbxTasksFilterCheckboxes.Location = New System.Drawing.Point(7, 243)
        Me.gbxTasksFilterCheckboxes.Name = "gbxTasksFilterCheckboxes"
        Me.gbxTasksFilterCheckboxes.Size = New System.Drawing.Size(73, 226)
        Me.gbxTasksFilterCheckboxes.TabIndex = 1
        Me.gbxTasksFilterCheckboxes.TabStop = False
        Me.gbxTasksFilterCheckboxes.Text = "Delete"
        '
        'Panel13
        '
        Me.Panel13.AllowDrop = True
        Me.Panel13.BackColor = System.Drawing.Color.CornflowerBlue
        Me.Panel13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel13.Location = New System.Drawing.Point(3, 17)
        Me.Panel13.Name = "Panel13"
        Me.Panel13.Size = New System.Drawing.Size(15, 206)
        Me.Panel13.TabIndex = 0
        '
        'tbrTaskEditorsTransparency
        '
        Me.tbrTaskEditorsTransparency.AutoSize = False
        Me.tbrTaskEditorsTransparency.BackColor = System.Drawing.Color.CornflowerBlue
        Me.tbrTaskEditorsTransparency.Dock = System.Windows.Forms.DockStyle.Right
        Me.tbrTaskEditorsTransparency.LargeChange = 25
        Me.tbrTaskEditorsTransparency.Location = New System.Drawing.Point(18, 17)
        Me.tbrTaskEditorsTransparency.Maximum = 100
        Me.tbrTaskEditorsTransparency.Name = "tbrTaskEditorsTransparency"
        Me.tbrTaskEditorsTransparency.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.tbrTaskEditorsTransparency.Size = New System.Drawing.Size(52, 206)
        Me.tbrTaskEditorsTransparency.SmallChange = 10
        Me.tbrTaskEditorsTransparency.TabIndex = 1
        Me.tbrTaskEditorsTransparency.TickFrequency = 10
        Me.tbrTaskEditorsTransparency.Value = 100
        '
        'Splitter4
        '
        Me.Splitter4.Location = New System.Drawing.Point(175, 0)
        Me.Splitter4.MinExtra = 400
        Me.Splitter4.MinSize = 150
        Me.Splitter4.Name = "Splitter4"
        Me.Splitter4.Size = New System.Drawing.Size(4, 400)
        Me.Splitter4.TabIndex = 27
        Me.Splitter4.TabStop = False
        '
        'Panel15
        '
        Me.Panel15.Controls.Add(Me.Splitter5)
        Me.Panel15.Controls.Add(Me.lstViewTasks)
        Me.Panel15.Controls.Add(Me.lstViewTasksHistoric)
        Me.Panel15.Controls.Add(Me.Splitter7)
        Me.Panel15.Controls.Add(Me.lstViewReminders)
        Me.Panel15.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel15.Location = New System.Drawing.Point(0, 0)
        Me.Panel15.Name = "Panel15"
        Me.Panel15.Size = New System.Drawing.Size(175, 400)
        Me.Panel15.TabIndex = 29
        '
        'Splitter5
        '
        Me.Splitter5.BackColor = System.Drawing.Color.CornflowerBlue
        ' Resizes the historic list above it, whose bottom edge is at y 219. That list stays at
        ' least 100 high, and at least 150 px must remain below the splitter.
        Me.Splitter5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter5.Location = New System.Drawing.Point(0, 219)
        Me.Splitter5.MinExtra = 150
        Me.Splitter5.MinSize = 100
        Me.Splitter5.Name = "Splitter5"
        Me.Splitter5.Size = New System.Drawing.Size(175, 5)
        Me.Splitter5.TabIndex = 1
        Me.Splitter5.TabStop = False
        '
        'lstViewTasks
        '
        Me.lstViewTasks.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4})
        Me.lstViewTasks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstViewTasks.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstViewTasks.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        ' HideSelection False keeps the selected row highlighted after focus moves to another
        ' control.
        Me.lstViewTasks.HideSelection = False
        Me.lstViewTasks.LabelWrap = False
        Me.lstViewTasks.Location = New System.Drawing.Point(0, 219)
        Me.lstViewTasks.Name = "lstViewTasks"
        Me.lstViewTasks.Size = New System.Drawing.Size(175, 77)
        Me.lstViewTasks.SmallImageList = Me.ImageList1
        Me.lstViewTasks.TabIndex = 2
        Me.lstViewTasks.UseCompatibleStateImageBehavior = False
        ' Columns and headers show only in Details view; the other views ignore the Columns
        ' collection.
        Me.lstViewTasks.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Address Line 2"
        ' 150 of the list's 175 px leaves 25 for the border and the vertical scroll bar.
        Me.ColumnHeader4.Width = 150
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        Me.ImageList1.Images.SetKeyName(3, "")
        Me.ImageList1.Images.SetKeyName(4, "")
        Me.ImageList1.Images.SetKeyName(5, "")
        Me.ImageList1.Images.SetKeyName(6, "")
        '
        'lstViewTasksHistoric
        '
        Me.lstViewTasksHistoric.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader22})
        Me.lstViewTasksHistoric.Dock = System.Windows.Forms.DockStyle.Top
        Me.lstViewTasksHistoric.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstViewTasksHistoric.HideSelection = False
        Me.lstViewTasksHistoric.LabelWrap = False
        Me.lstViewTasksHistoric.Location = New System.Drawing.Point(0, 0)
        ' MultiSelect False: SelectedItems holds at most one item.
        Me.lstViewTasksHistoric.MultiSelect = False
        Me.lstViewTasksHistoric.Name = "lstViewTasksHistoric"
        Me.lstViewTasksHistoric.Size = New System.Drawing.Size(175, 219)
        Me.lstViewTasksHistoric.SmallImageList = Me.ImageList1
        Me.lstViewTasksHistoric.TabIndex = 0
        Me.lstViewTasksHistoric.UseCompatibleStateImageBehavior = False
        Me.lstViewTasksHistoric.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader22
        '
        Me.ColumnHeader22.Text = "Name"
        Me.ColumnHeader22.Width = 150
        '
        'Splitter7
        '
        Me.Splitter7.BackColor = System.Drawing.Color.CornflowerBlue
        ' Resizes the reminders list below it. MinSize is left at its default, and at least 150 px
        ' must stay above the splitter.
        Me.Splitter7.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter7.Location = New System.Drawing.Point(0, 296)
        Me.Splitter7.MinExtra = 150
        Me.Splitter7.Name = "Splitter7"
        Me.Splitter7.Size = New System.Drawing.Size(175, 4)
        Me.Splitter7.TabIndex = 3
        Me.Splitter7.TabStop = False
        '
        'lstViewReminders
        '
        Me.lstViewReminders.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader25})
        Me.lstViewReminders.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lstViewReminders.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstViewReminders.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstViewReminders.HideSelection = False
        Me.lstViewReminders.LabelWrap = False
        Me.lstViewReminders.Location = New System.Drawing.Point(0, 300)
        Me.lstViewReminders.MultiSelect = False
        Me.lstViewReminders.Name = "lstViewReminders"
        Me.lstViewReminders.Size = New System.Drawing.Size(175, 100)
        Me.lstViewReminders.SmallImageList = Me.ImageList1
        Me.lstViewReminders.TabIndex = 2
        Me.lstViewReminders.UseCompatibleStateImageBehavior = False
        Me.lstViewReminders.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader25
        '
        Me.ColumnHeader25.Text = "namefirstvalue"
        Me.ColumnHeader25.Width = 150
        '
        'Label16
        '
        Me.Label16.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label16.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label16.Location = New System.Drawing.Point(319, 14)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(64, 14)
        Me.Label16.TabIndex = 2
        Me.Label16.Text = "Search by:"
        '
        'cbxSearch
        '
        Me.cbxSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ' DropDownList allows only listed items; nothing can be typed. SelectedIndex stays -1
        ' until an item is added and chosen.
        Me.cbxSearch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxSearch.Location = New System.Drawing.Point(385, 7)
        Me.cbxSearch.Name = "cbxSearch"
        Me.cbxSearch.Size = New System.Drawing.Size(258, 23)
        Me.cbxSearch.TabIndex = 3
        '
        'cmButtonsOrganizations
        '
        Me.cmButtonsOrganizations.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.bcmOrganizationsNew, Me.bcmOrganizationsDelete, Me.bcmOrganizationsEdit})
        '
        'bcmOrganizationsNew
        '
        Me.bcmOrganizationsNew.Index = 0
        Me.bcmOrganizationsNew.Text = "New"
        '
        'bcmOrganizationsDelete
        '
        Me.bcmOrganizationsDelete.Index = 1
        Me.bcmOrganizationsDelete.Text = "Delete"
        '
        'bcmOrganizationsEdit
        '
        Me.bcmOrganizationsEdit.Index = 2
        Me.bcmOrganizationsEdit.Text = "Edit"
        '
        'btnOrganizationNew
        '
        Me.btnOrganizationNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOrganizationNew.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnOrganizationNew.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOrganizationNew.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnOrganizationNew.Location = New System.Drawing.Point(719, 9)
        Me.btnOrganizationNew.Name = "btnOrganizationNew"
        Me.btnOrganizationNew.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.btnOrganizationNew.Size = New System.Drawing.Size(73, 24)
        Me.btnOrganizationNew.TabIndex = 9
        Me.btnOrganizationNew.Text = "New Grid"
        Me.toolTipTT.SetToolTip(Me.btnOrganizationNew, "Create a new grid")
        Me.btnOrganizationNew.UseVisualStyleBackColor = False
        '
        'btnOrganizationDelete
        '
        Me.btnOrganizationDelete.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnOrganizationDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOrganizationDelete.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnOrganizationDelete.Location = New System.Drawing.Point(333, 9)
        Me.btnOrganizationDelete.Name = "btnOrganizationDelete"
        Me.btnOrganizationDelete.Size = New System.Drawing.Size(94, 24)
        Me.btnOrganizationDelete.TabIndex = 3
        Me.btnOrganizationDelete.Text = "Delete Gird"
        Me.toolTipTT.SetToolTip(Me.btnOrganizationDelete, "Delete the selected grid")
        Me.btnOrganizationDelete.UseVisualStyleBackColor = False
        '
        'btnOrganizationEdit
        '
        Me.btnOrganizationEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOrganizationEdit.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnOrganizationEdit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOrganizationEdit.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnOrganizationEdit.Location = New System.Drawing.Point(133, 18)
        Me.btnOrganizationEdit.Name = "btnOrganizationEdit"
        Me.btnOrganizationEdit.Size = New System.Drawing.Size(107, 24)
        Me.btnOrganizationEdit.TabIndex = 4
        Me.btnOrganizationEdit.Text = "Edit Grid"
        Me.btnOrganizationEdit.UseVisualStyleBackColor = False
        '
        'Panel6
        '
        Me.Panel6.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ' Layout runs from the last added upward. Panel7 takes x 0 to 204, Splitter3 204 to 208,
        ' Panel4 208 to 454 and Splitter2 454 to 459. Panel6 is 780 wide, so the 321 px to the
        ' right of Splitter2 hold no docked control.
        Me.Panel6.Controls.Add(Me.Splitter2)
        Me.Panel6.Controls.Add(Me.Panel4)
        Me.Panel6.Controls.Add(Me.Splitter3)
        Me.Panel6.Controls.Add(Me.Panel7)
        Me.Panel6.Location = New System.Drawing.Point(12, 42)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(780, 399)
        Me.Panel6.TabIndex = 0
        '
        'Splitter2
        '
        Me.Splitter2.Location = New System.Drawing.Point(454, 0)
        Me.Splitter2.MinExtra = 200
        Me.Splitter2.MinSize = 100
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(5, 399)
        Me.Splitter2.TabIndex = 7
        Me.Splitter2.TabStop = False
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.GridControl1)
        Me.Panel4.Controls.Add(Me.Panel5)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel4.Location = New System.Drawing.Point(208, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(246, 399)
        Me.Panel4.TabIndex = 9
        '
        'GridControl1
        '
        Me.GridControl1.DataRowTemplate = Me.dataRowTemplate1
        Me.GridControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridControl1.FixedColumnSplitter.Visible = False
        Me.GridControl1.FixedHeaderRows.Add(Me.columnManagerRow1)
        Me.GridControl1.FixedHeaderRows.Add(Me.groupByRow1)
        Me.GridControl1.Location = New System.Drawing.Point(0, 0)
        Me.GridControl1.Name = "GridControl1"
        Me.GridControl1.RowSelectorPane.BackColor = System.Drawing.Color.CornflowerBlue
        Me.GridControl1.RowSelectorPane.Visible = False
        ' SelectionMode One: at most one row can be selected at a time.
        Me.GridControl1.SelectionMode = System.Windows.Forms.SelectionMode.One
        Me.GridControl1.Size = New System.Drawing.Size(246, 354)
        Me.GridControl1.TabIndex = 1
        '
        'columnManagerRow1
        '
        Me.columnManagerRow1.Visible = False
        '
        'groupByRow1
        '
        Me.groupByRow1.BackColor = System.Drawing.Color.CornflowerBlue
        Me.groupByRow1.Visible = False
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.btnOrganizationEdit)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel5.Location = New System.Drawing.Point(0, 354)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(246, 45)
        Me.Panel5.TabIndex = 2
        '
        'Splitter3
        '
        Me.Splitter3.Location = New System.Drawing.Point(204, 0)
        Me.Splitter3.MinExtra = 200
        Me.Splitter3.MinSize = 100
        Me.Splitter3.Name = "Splitter3"
        Me.Splitter3.Size = New System.Drawing.Size(4, 399)
        Me.Splitter3.TabIndex = 5
        Me.Splitter3.TabStop = False
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.GridControl2)
        Me.Panel7.Controls.Add(Me.Panel9)
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel7.Location = New System.Drawing.Point(0, 0)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(204, 399)
        Me.Panel7.TabIndex = 8
        '
        'GridControl2
        '
        Me.GridControl2.AllowCellNavigation = False
        Me.GridControl2.ContextMenu = Me.cmGridList
        Me.GridControl2.DataRowTemplate = Me.dataRowTemplate2
        Me.GridControl2.DataRowTemplateStyles.Add(Me.visualGridElementStyle1)
        Me.GridControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridControl2.FixedHeaderRows.Add(Me.columnManagerRow2)
        Me.GridControl2.FixedHeaderRows.Add(Me.groupByRow2)
        Me.GridControl2.ForeColor = System.Drawing.Color.Black
        ' The inactive selection uses the same colours as the active one, so the chosen row looks
        ' the same with or without focus.
        Me.GridControl2.InactiveSelectionBackColor = System.Drawing.Color.CornflowerBlue
        Me.GridControl2.InactiveSelectionForeColor = System.Drawing.Color.White
        Me.GridControl2.Location = New System.Drawing.Point(0, 0)
        Me.GridControl2.Name = "GridControl2"
        Me.GridControl2.ReadOnly = True
        Me.GridControl2.RowSelectorPane.BackColor = System.Drawing.Color.CornflowerBlue
        Me.GridControl2.RowSelectorPane.Visible = False
        Me.GridControl2.SelectionBackColor = System.Drawing.Color.CornflowerBlue
        Me.GridControl2.SelectionForeColor = System.Drawing.Color.White
        Me.GridControl2.Size = New System.Drawing.Size(204, 354)
        Me.GridControl2.TabIndex = 0
        '
        'cmGridList
        '
        Me.cmGridList.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.bcmGridListOption})
        '
        'bcmGridListOption
        '
        Me.bcmGridListOption.Checked = True
        Me.bcmGridListOption.Index = 0
        Me.bcmGridListOption.Text = "-"
        '
        'dataRowTemplate2
        '
        Me.dataRowTemplate2.BackColor = System.Drawing.SystemColors.Window
        Me.dataRowTemplate2.RowSelector.BackColor = System.Drawing.Color.CornflowerBlue
        Me.dataRowTemplate2.RowSelector.Visible = False
        '
        'visualGridElementStyle1
        '
        Me.visualGridElementStyle1.BackColor = System.Drawing.SystemColors.Window
        '
        'columnManagerRow2
        '
        Me.columnManagerRow2.RowSelector.Visible = False
        Me.columnManagerRow2.Visible = False
        '
        'groupByRow2
        '
        Me.groupByRow2.BackColor = System.Drawing.Color.CornflowerBlue
        Me.groupByRow2.RowSelector.BackColor = System.Drawing.Color.CornflowerBlue
        Me.groupByRow2.RowSelector.Visible = False
        '
        'Panel9
        '
        Me.Panel9.Controls.Add(Me.lblSearchFor)
        Me.Panel9.Controls.Add(Me.btnSearch)
        Me.Panel9.Controls.Add(Me.txtSearchFor)
        Me.Panel9.Controls.Add(Me.btnSearchIcon)
        ' Docked to the bottom of Panel7 (y 354 to 399), so GridControl2, added before it, fills
        ' the 354 px above.
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel9.Location = New System.Drawing.Point(0, 354)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(204, 45)
        Me.Panel9.TabIndex = 2
        '
        'lblSearchFor
        '
        Me.lblSearchFor.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblSearchFor.Location = New System.Drawing.Point(7, 0)
        Me.lblSearchFor.Name = "lblSearchFor"
        Me.lblSearchFor.Size = New System.Drawing.Size(197, 14)
        Me.lblSearchFor.TabIndex = 0
        Me.lblSearchFor.Text = "Search for:"
        '
        'btnSearch
        '
        Me.btnSearch.AllowDrop = True
        Me.btnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearch.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSearch.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.btnSearch.Location = New System.Drawing.Point(174, 17)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(28, 25)
        Me.btnSearch.TabIndex = 3
        ' The & makes Alt+G click this button.
        Me.btnSearch.Text = "&Go"
        Me.btnSearch.UseVisualStyleBackColor = False
        '
        'txtSearchFor
        '
        Me.txtSearchFor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        ' Anchored left and right, so the text box widens with Panel7 while the two right-anchored
        ' buttons move with its right edge. Design layout: box 7 to 136, icon button 143 to 171,
        ' Go button 174 to 202 of 204.
        Me.txtSearchFor.Location = New System.Drawing.Point(7, 17)
        Me.txtSearchFor.Name = "txtSearchFor"
        Me.txtSearchFor.Size = New System.Drawing.Size(129, 19)
        Me.txtSearchFor.TabIndex = 1
        ' Tag holds the same prompt as Text; keep the two equal if the prompt changes.
        Me.txtSearchFor.Tag = "Enter search text"
        Me.txtSearchFor.Text = "Enter search text"
        '
        'btnSearchIcon
        '
        Me.btnSearchIcon.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearchIcon.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnSearchIcon.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSearchIcon.Image = CType(resources.GetObject("btnSearchIcon.Image"), System.Drawing.Image)
        Me.btnSearchIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSearchIcon.Location = New System.Drawing.Point(143, 17)
        Me.btnSearchIcon.Name = "btnSearchIcon"
        Me.btnSearchIcon.Size = New System.Drawing.Size(28, 25)
        Me.btnSearchIcon.TabIndex = 2
        Me.btnSearchIcon.UseVisualStyleBackColor = False
        '
        'Label17
        '
        Me.Label17.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label17.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(7, 14)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(57, 14)
        Me.Label17.TabIndex = 1
        ' The & makes Alt+S focus the next control in tab order after this label: cbxResultView
        ' (TabIndex 2) on the same page. Keep their TabIndex values adjacent.
        Me.Label17.Text = "&Search:"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbxResultView
        '
        Me.cbxResultView.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxResultView.Location = New System.Drawing.Point(72, 9)
        Me.cbxResultView.Name = "cbxResultView"
        Me.cbxResultView.Size = New System.Drawing.Size(252, 21)
        Me.cbxResultView.TabIndex = 2
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "")
        Me.ImageList2.Images.SetKeyName(1, "")
        Me.ImageList2.Images.SetKeyName(2, "")
        '
        'btnNewView
        '
        Me.btnNewView.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.btnNewView.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnNewView.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.btnNewView.Location = New System.Drawing.Point(433, 9)
        Me.btnNewView.Name = "btnNewView"
        Me.btnNewView.Size = New System.Drawing.Size(122, 24)
        Me.btnNewView.TabIndex = 10
        Me.btnNewView.Text = "Create New Idea"
        Me.toolTipTT.SetToolTip(Me.btnNewView, "Create a new idea")
        Me.btnNewView.UseVisualStyleBackColor = False
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Panel8)
        Me.TabPage1.Controls.Add(Me.btnTaskDeleteGrid)
        Me.TabPage1.Controls.Add(Me.lblGridLine1)
        Me.TabPage1.Controls.Add(Me.btnTaskNewGrid)
        Me.TabPage1.Controls.Add(Me.pictLogoGrid)
        Me.TabPage1.Controls.Add(Me.gbxPrintMarginMeasuringUnit)
        Me.TabPage1.Controls.Add(Me.lblGridLine2)
        Me.TabPage1.Controls.Add(Me.pictLogo2)
        Me.TabPage1.Icon = CType(resources.GetObject("TabPage1.Icon"), System.Drawing.Icon)
        ' The tab control is 476 high: 25 for the tab strip plus 451 for the page.
        Me.TabPage1.Location = New System.Drawing.Point(0, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(799, 451)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Title = "Ideas"
        '
        'Panel8
        '
        Me.Panel8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Panel8.Controls.Add(Me.lstViewFilters)
        Me.Panel8.Controls.Add(Me.lstViewViews)
        Me.Panel8.Location = New System.Drawing.Point(7, 35)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(393, 413)
        Me.Panel8.TabIndex = 34
        '
        'pictLogo2
        '
        Me.pictLogo2.Location = New System.Drawing.Point(407, 35)
        Me.pictLogo2.Name = "pictLogo2"
        Me.pictLogo2.Size = New System.Drawing.Size(253, 201)
        Me.pictLogo2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictLogo2.TabIndex = 35
        Me.pictLogo2.TabStop = False
        Me.pictLogo2.Visible = False
        '
        'TabPage11
        '
        Me.TabPage11.BackColor = System.Drawing.Color.CornflowerBlue
        Me.TabPage11.Controls.Add(Me.GroupBox8)
        Me.TabPage11.Controls.Add(Me.Panel2)
        Me.TabPage11.Controls.Add(Me.btnGoToOrganizations)
        Me.TabPage11.Controls.Add(Me.Label16)
        Me.TabPage11.Controls.Add(Me.btnGoToContacts)
        Me.TabPage11.Controls.Add(Me.cbxSearch)
        Me.TabPage11.Icon = CType(resources.GetObject("TabPage11.Icon"), System.Drawing.Icon)
        Me.TabPage11.Location = New System.Drawing.Point(0, 25)
        Me.TabPage11.Name = "TabPage11"
        ' Only TabPage1 starts selected.
        Me.TabPage11.Selected = False
        Me.TabPage11.Size = New System.Drawing.Size(799, 451)
        Me.TabPage11.TabIndex = 0
        Me.TabPage11.Title = "Webportal"
        '
        'GroupBox8
        '
        Me.GroupBox8.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox8.Controls.Add(Me.rbutPrintMargins_CentimetersMeasuringUnit)
        Me.GroupBox8.Controls.Add(Me.rbutPrintMargins_InchesMeasuringUnit)
        Me.GroupBox8.Controls.Add(Me.rbutPrintMargins_MillimetersMeasuringUnit)
        Me.GroupBox8.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox8.Location = New System.Drawing.Point(652, -4)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(125, 40)
        Me.GroupBox8.TabIndex = 4
        Me.GroupBox8.TabStop = False
        '
        'rbutPrintMargins_CentimetersMeasuringUnit
        '
        Me.rbutPrintMargins_CentimetersMeasuringUnit.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbutPrintMargins_CentimetersMeasuringUnit.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.rbutPrintMargins_CentimetersMeasuringUnit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.rbutPrintMargins_CentimetersMeasuringUnit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbutPrintMargins_CentimetersMeasuringUnit.Image = CType(resources.GetObject("rbutPrintMargins_CentimetersMeasuringUnit.Image"), System.Drawing.Image)
        ' Positions run left to right as TabIndex 0, 1, 2 (x 10, 47, 85), so Tab moves across in
        ' screen order.
        Me.rbutPrintMargins_CentimetersMeasuringUnit.Location = New System.Drawing.Point(85, 12)
        Me.rbutPrintMargins_CentimetersMeasuringUnit.Name = "rbutPrintMargins_CentimetersMeasuringUnit"
        Me.rbutPrintMargins_CentimetersMeasuringUnit.Size = New System.Drawing.Size(32, 25)
        Me.rbutPrintMargins_CentimetersMeasuringUnit.TabIndex = 2
        Me.rbutPrintMargins_CentimetersMeasuringUnit.UseVisualStyleBackColor = False
        '
        'rbutPrintMargins_InchesMeasuringUnit
        '
        Me.rbutPrintMargins_InchesMeasuringUnit.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbutPrintMargins_InchesMeasuringUnit.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.rbutPrintMargins_InchesMeasuringUnit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.rbutPrintMargins_InchesMeasuringUnit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbutPrintMargins_InchesMeasuringUnit.Image = CType(resources.GetObject("rbutPrintMargins_InchesMeasuringUnit.Image"), System.Drawing.Image)
        Me.rbutPrintMargins_InchesMeasuringUnit.Location = New System.Drawing.Point(47, 12)
        Me.rbutPrintMargins_InchesMeasuringUnit.Name = "rbutPrintMargins_InchesMeasuringUnit"
        Me.rbutPrintMargins_InchesMeasuringUnit.Size = New System.Drawing.Size(30, 25)
        Me.rbutPrintMargins_InchesMeasuringUnit.TabIndex = 1
        Me.rbutPrintMargins_InchesMeasuringUnit.UseVisualStyleBackColor = False
        '
        'rbutPrintMargins_MillimetersMeasuringUnit
        '
        Me.rbutPrintMargins_MillimetersMeasuringUnit.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbutPrintMargins_MillimetersMeasuringUnit.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.rbutPrintMargins_MillimetersMeasuringUnit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.rbutPrintMargins_MillimetersMeasuringUnit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbutPrintMargins_MillimetersMeasuringUnit.Image = CType(resources.GetObject("rbutPrintMargins_MillimetersMeasuringUnit.Image"), System.Drawing.Image)
        Me.rbutPrintMargins_MillimetersMeasuringUnit.Location = New System.Drawing.Point(10, 12)
        Me.rbutPrintMargins_MillimetersMeasuringUnit.Name = "rbutPrintMargins_MillimetersMeasuringUnit"
        Me.rbutPrintMargins_MillimetersMeasuringUnit.Size = New System.Drawing.Size(31, 25)
        Me.rbutPrintMargins_MillimetersMeasuringUnit.TabIndex = 0
        Me.rbutPrintMargins_MillimetersMeasuringUnit.UseVisualStyleBackColor = False
        '
        'TabPage13
        '
        Me.TabPage13.Controls.Add(Me.btnNewView)
        Me.TabPage13.Controls.Add(Me.GroupBox9)
        Me.TabPage13.Controls.Add(Me.Panel6)
        Me.TabPage13.Controls.Add(Me.Label17)
        Me.TabPage13.Controls.Add(Me.btnOrganizationNew)
        Me.TabPage13.Controls.Add(Me.cbxResultView)
        Me.TabPage13.Controls.Add(Me.btnOrganizationDelete)
        ' Children without their own font inherit this 7.5-pt Arial. Combo box height follows the
        ' font, which is why cbxResultView is 21 px high and cbxSearch on a 9-pt page is 23.
        Me.TabPage13.Font = New System.Drawing.Font("Arial", 7.5!)
        Me.TabPage13.Icon = CType(resources.GetObject("TabPage13.Icon"), System.Drawing.Icon)
        Me.TabPage13.Location = New System.Drawing.Point(0, 25)
        Me.TabPage13.Name = "TabPage13"
        Me.TabPage13.Selected = False
        Me.TabPage13.Size = New System.Drawing.Size(799, 451)
        Me.TabPage13.TabIndex = 0
        Me.TabPage13.Title = "Categories"
        '
        'GroupBox9
        '
        Me.GroupBox9.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox9.Controls.Add(Me.rbutContactsHistory_OrganizationalView)
        Me.GroupBox9.Controls.Add(Me.rbutContactsHistory_IndividualView)
        Me.GroupBox9.Controls.Add(Me.rbutContactsHistory_BothOrgAndInd)
        Me.GroupBox9.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox9.Location = New System.Drawing.Point(585, -4)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(125, 40)
        Me.GroupBox9.TabIndex = 5
        Me.GroupBox9.TabStop = False
        '
        'rbutContactsHistory_OrganizationalView
        '
        Me.rbutContactsHistory_OrganizationalView.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbutContactsHistory_OrganizationalView.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.rbutContactsHistory_OrganizationalView.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbutContactsHistory_OrganizationalView.Image = CType(resources.GetObject("rbutContactsHistory_OrganizationalView.Image"), System.Drawing.Image)
        Me.rbutContactsHistory_OrganizationalView.Location = New System.Drawing.Point(85, 12)
        Me.rbutContactsHistory_OrganizationalView.Name = "rbutContactsHistory_OrganizationalView"
        Me.rbutContactsHistory_OrganizationalView.Size = New System.Drawing.Size(32, 25)
        Me.rbutContactsHistory_OrganizationalView.TabIndex = 8
        Me.rbutContactsHistory_OrganizationalView.UseVisualStyleBackColor = False
        '
        'rbutContactsHistory_IndividualView
        '
        Me.rbutContactsHistory_IndividualView.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbutContactsHistory_IndividualView.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.rbutContactsHistory_IndividualView.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbutContactsHistory_IndividualView.Image = CType(resources.GetObject("rbutContactsHistory_IndividualView.Image"), System.Drawing.Image)
        Me.rbutContactsHistory_IndividualView.Location = New System.Drawing.Point(47, 12)
        Me.rbutContactsHistory_IndividualView.Name = "rbutContactsHistory_IndividualView"
        Me.rbutContactsHistory_IndividualView.Size = New System.Drawing.Size(30, 25)
        Me.rbutContactsHistory_IndividualView.TabIndex = 7
        Me.rbutContactsHistory_IndividualView.UseVisualStyleBackColor = False
        '
        'rbutContactsHistory_BothOrgAndInd
        '
        Me.rbutContactsHistory_BothOrgAndInd.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbutContactsHistory_BothOrgAndInd.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.rbutContactsHistory_BothOrgAndInd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbutContactsHistory_BothOrgAndInd.Image = CType(resources.GetObject("rbutContactsHistory_BothOrgAndInd.Image"), System.Drawing.Image)
        Me.rbutContactsHistory_BothOrgAndInd.Location = New System.Drawing.Point(7, 12)
        Me.rbutContactsHistory_BothOrgAndInd.Name = "rbutContactsHistory_BothOrgAndInd"
        Me.rbutContactsHistory_BothOrgAndInd.Size = New System.Drawing.Size(32, 25)
        Me.rbutContactsHistory_BothOrgAndInd.TabIndex = 6
        Me.rbutContactsHistory_BothOrgAndInd.UseVisualStyleBackColor = False
        '
        'tcMainFormTabControl
        '
        Me.tcMainFormTabControl.BackColor = System.Drawing.Color.CornflowerBlue
        Me.tcMainFormTabControl.ButtonActiveColor = System.Drawing.Color.CornflowerBlue
        Me.tcMainFormTabControl.ButtonInactiveColor = System.Drawing.Color.LightSkyBlue
        Me.tcMainFormTabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcMainFormTabControl.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tcMainFormTabControl.HotTrack = True
        Me.tcMainFormTabControl.Location = New System.Drawing.Point(0, 24)
        Me.tcMainFormTabControl.Name = "tcMainFormTabControl"
        Me.tcMainFormTabControl.PositionTop = True
        ' Both properties name the first page, and they are set before the pages are added; keep
        ' them in agreement.
        Me.tcMainFormTabControl.SelectedIndex = 0
        Me.tcMainFormTabControl.SelectedTab = Me.TabPage1
        Me.tcMainFormTabControl.ShowClose = False
        Me.tcMainFormTabControl.Size = New System.Drawing.Size(799, 476)
        Me.tcMainFormTabControl.TabIndex = 1
        ' Order in this array is the order of the tabs: Ideas, Webportal, Categories.
        Me.tcMainFormTabControl.TabPages.AddRange(New Crownwood.Magic.Controls.TabPage() {Me.TabPage1, Me.TabPage11, Me.TabPage13})
        '
        'mnuMainMenu
        '
        Me.mnuMainMenu.Animate = Crownwood.Magic.Menus.Animate.No
        Me.mnuMainMenu.AnimateStyle = Crownwood.Magic.Menus.Animation.System
        Me.mnuMainMenu.AnimateTime = 0
        Me.mnuMainMenu.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.mnuMainMenu.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.mnuMainMenu.Direction = Crownwood.Magic.Common.Direction.Horizontal
        Me.mnuMainMenu.Dock = System.Windows.Forms.DockStyle.Top
        ' World units: with no transform, 11 means pixels, not points.
        Me.mnuMainMenu.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.World)
        Me.mnuMainMenu.HighlightBackColor = System.Drawing.Color.PaleGoldenrod
        Me.mnuMainMenu.HighlightTextColor = System.Drawing.SystemColors.HighlightText
        Me.mnuMainMenu.Location = New System.Drawing.Point(0, 0)
        Me.mnuMainMenu.Name = "mnuMainMenu"
        Me.mnuMainMenu.SelectedBackColor = System.Drawing.Color.PaleGoldenrod
        Me.mnuMainMenu.SelectedTextColor = System.Drawing.Color.Black
        Me.mnuMainMenu.Size = New System.Drawing.Size(799, 24)
        Me.mnuMainMenu.Style = Crownwood.Magic.Common.VisualStyle.IDE
        Me.mnuMainMenu.TabIndex = 0
        Me.mnuMainMenu.TabStop = False
        Me.mnuMainMenu.Text = "Main Menu"
        '
        'cpnlStatusMessage
        '
        Me.cpnlStatusMessage.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.cpnlStatusMessage.Caption = "Status Message:"
        ' Docked to the bottom at 89 high, so it begins at y 589 - 89 = 500, where the tab control
        ' ends.
        Me.cpnlStatusMessage.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cpnlStatusMessage.DockSide = True
        Me.cpnlStatusMessage.Font = New System.Drawing.Font("Arial", 7.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cpnlStatusMessage.GradientEndColor = System.Drawing.Color.PaleGoldenrod
        Me.cpnlStatusMessage.GradientStartColor = System.Drawing.Color.CornflowerBlue
        Me.cpnlStatusMessage.HeaderHeight = 20
        Me.cpnlStatusMessage.HeaderTextColor = System.Drawing.Color.Black
        Me.cpnlStatusMessage.Location = New System.Drawing.Point(0, 500)
        Me.cpnlStatusMessage.Name = "cpnlStatusMessage"
        Me.cpnlStatusMessage.OutlineColor = System.Drawing.Color.Black
        Me.cpnlStatusMessage.Size = New System.Drawing.Size(799, 89)
        Me.cpnlStatusMessage.TabIndex = 2
        Me.cpnlStatusMessage.TabStop = False
        '
        'StaticTextEditor
        '
        Me.StaticTextEditor.Location = New System.Drawing.Point(0, 0)
        ' The Name differs from the field name; lookups by Name, such as Controls.Find, must use
        ' "txtStatusMessage".
        Me.StaticTextEditor.Name = "txtStatusMessage"
        Me.StaticTextEditor.ReadOnly = True
        Me.StaticTextEditor.Size = New System.Drawing.Size(100, 96)
        Me.StaticTextEditor.TabIndex = 0
        Me.StaticTextEditor.Text = ""
        '
        'EspressoForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        ' 589 = 24 for the menu + 476 for the tab control + 89 for the status panel.
        Me.ClientSize = New System.Drawing.Size(799, 589)
        ' Docked controls are laid out from the last added to the first. The status panel takes
        ' the bottom edge first, then the menu takes the top, and the tab control, added first,
        ' fills what is left. If the Fill control were added later, it would be laid out before
        ' the edges were taken and would sit under them.
        Me.Controls.Add(Me.tcMainFormTabControl)
        Me.Controls.Add(Me.mnuMainMenu)
        Me.Controls.Add(Me.cpnlStatusMessage)
        ' "$this" is the resource prefix for the form itself.
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        ' KeyPreview makes the form receive key events before the focused control does.
        Me.KeyPreview = True
        ' MinimumSize covers the whole window including its borders, while ClientSize excludes
        ' them. The 799x589 client area therefore needs an outer size of at least 800x600.
        Me.MinimumSize = New System.Drawing.Size(800, 600)
        Me.Name = "EspressoForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        ' Ends every init and layout suspension begun above, children first and the form itself
        ' last.
        CType(Me.pictLogoGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxPrintMarginMeasuringUnit.ResumeLayout(False)
        Me.pnlWebsiteViewAndBrowse.ResumeLayout(False)
        CType(Me.pictIDeasLogoGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        ' ResumeLayout(False) skips the pending layout pass. Panel3, Panel9 and TabPage1 then run
        ' one explicitly.
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.gbxTasksHistoryCheckboxes.ResumeLayout(False)
        CType(Me.tbrHistoricTransparency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxTasksFilterCheckboxes.ResumeLayout(False)
        CType(Me.tbrTaskEditorsTransparency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel15.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataRowTemplate1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.groupByRow1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel5.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        CType(Me.GridControl2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dataRowTemplate2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.groupByRow2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        CType(Me.pictLogo2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage11.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.TabPage13.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.tcMainFormTabControl.ResumeLayout(False)
        ' False skips an immediate layout; the form is laid out when it is first shown.
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
