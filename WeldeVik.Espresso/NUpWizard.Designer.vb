Partial Class NUpWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (ComponentsField Is Nothing) Then
                ComponentsField.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend ComponentsField As System.ComponentModel.IContainer

    Friend WithEvents PrintWizardTabs As Crownwood.Magic.Controls.TabControl
    Friend WithEvents DownOverRadio As System.Windows.Forms.RadioButton
    Friend WithEvents NextButton As System.Windows.Forms.Button
    Friend WithEvents TemplateList As System.Windows.Forms.ListBox
    Friend WithEvents BothSidesRadio As System.Windows.Forms.RadioButton
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents GeneralPage As Crownwood.Magic.Controls.TabPage
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderTextLabel As System.Windows.Forms.Label
    Friend WithEvents UpdatePrintDateCheck As System.Windows.Forms.CheckBox
    Friend WithEvents AvailableLabel As System.Windows.Forms.Label
    Friend WithEvents EightUpRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ControlsPanel As System.Windows.Forms.Panel
    Friend WithEvents SelectedList As System.Windows.Forms.ListView
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents SortOrderPage As Crownwood.Magic.Controls.TabPage
    Friend WithEvents TemplatePage As Crownwood.Magic.Controls.TabPage
    Friend WithEvents SelectedLabel As System.Windows.Forms.Label
    Friend WithEvents PrintSidesGroup As System.Windows.Forms.GroupBox
    Friend WithEvents PageNumbersCheck As System.Windows.Forms.CheckBox
    Friend WithEvents BackRadio As System.Windows.Forms.RadioButton
    Friend WithEvents OverDownRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SelectedOnlyCheck As System.Windows.Forms.CheckBox
    Friend WithEvents FrontRadio As System.Windows.Forms.RadioButton
    Friend WithEvents HeaderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PrintOrderGroup As System.Windows.Forms.GroupBox
    Friend WithEvents AddButton As System.Windows.Forms.Button
    Friend WithEvents AvailableList As System.Windows.Forms.ListView
    Friend WithEvents CardTypeDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents BackButton As System.Windows.Forms.Button
    Friend WithEvents TemplateCard As WeldeVik.Controls.CardCtl
    Friend WithEvents ButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents SixUpRadio As System.Windows.Forms.RadioButton
    Friend WithEvents NUpGroup As System.Windows.Forms.GroupBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NUpWizard))
        Me.PrintOrderGroup = New System.Windows.Forms.GroupBox
        Me.DownOverRadio = New System.Windows.Forms.RadioButton
        Me.OverDownRadio = New System.Windows.Forms.RadioButton
        Me.SelectedOnlyCheck = New System.Windows.Forms.CheckBox
        Me.PrintSidesGroup = New System.Windows.Forms.GroupBox
        Me.BackRadio = New System.Windows.Forms.RadioButton
        Me.FrontRadio = New System.Windows.Forms.RadioButton
        Me.BothSidesRadio = New System.Windows.Forms.RadioButton
        Me.HeaderTextLabel = New System.Windows.Forms.Label
        Me.PageNumbersCheck = New System.Windows.Forms.CheckBox
        Me.HeaderTextBox = New System.Windows.Forms.TextBox
        Me.AvailableLabel = New System.Windows.Forms.Label
        Me.SelectedLabel = New System.Windows.Forms.Label
        Me.AvailableList = New System.Windows.Forms.ListView
        Me.SelectedList = New System.Windows.Forms.ListView
        Me.ControlsPanel = New System.Windows.Forms.Panel
        Me.AddButton = New System.Windows.Forms.Button
        Me.RemoveButton = New System.Windows.Forms.Button
        Me.PrintWizardTabs = New Crownwood.Magic.Controls.TabControl
        Me.GeneralPage = New Crownwood.Magic.Controls.TabPage
        Me.UpdatePrintDateCheck = New System.Windows.Forms.CheckBox
        Me.NUpGroup = New System.Windows.Forms.GroupBox
        Me.EightUpRadio = New System.Windows.Forms.RadioButton
        Me.SixUpRadio = New System.Windows.Forms.RadioButton
        Me.TemplatePage = New Crownwood.Magic.Controls.TabPage
        Me.CardTypeDescriptionLabel = New System.Windows.Forms.Label
        Me.TemplateCard = New WeldeVik.Controls.CardCtl
        Me.TemplateList = New System.Windows.Forms.ListBox
        Me.SortOrderPage = New Crownwood.Magic.Controls.TabPage
        Me.MainPanel = New System.Windows.Forms.Panel
        Me.NextButton = New System.Windows.Forms.Button
        Me.BackButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.ButtonsPanel = New System.Windows.Forms.Panel
        Me.PrintOrderGroup.SuspendLayout()
        Me.PrintSidesGroup.SuspendLayout()
        Me.ControlsPanel.SuspendLayout()
        Me.PrintWizardTabs.SuspendLayout()
        Me.GeneralPage.SuspendLayout()
        Me.NUpGroup.SuspendLayout()
        Me.TemplatePage.SuspendLayout()
        Me.SortOrderPage.SuspendLayout()
        Me.MainPanel.SuspendLayout()
        Me.ButtonsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'PrintOrderGroup
        '
        Me.PrintOrderGroup.Controls.Add(Me.DownOverRadio)
        Me.PrintOrderGroup.Controls.Add(Me.OverDownRadio)
        Me.PrintOrderGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PrintOrderGroup.Location = New System.Drawing.Point(7, 42)
        Me.PrintOrderGroup.Name = "PrintOrderGroup"
        Me.PrintOrderGroup.Size = New System.Drawing.Size(143, 62)
        Me.PrintOrderGroup.TabIndex = 1
        Me.PrintOrderGroup.TabStop = False
        Me.PrintOrderGroup.Text = "mloPrintOrder"
        '
        'DownOverRadio
        '
        Me.DownOverRadio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DownOverRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.DownOverRadio.Location = New System.Drawing.Point(13, 35)
        Me.DownOverRadio.Name = "DownOverRadio"
        Me.DownOverRadio.Size = New System.Drawing.Size(124, 20)
        Me.DownOverRadio.TabIndex = 1
        Me.DownOverRadio.Text = "mloDown"
        '
        'OverDownRadio
        '
        Me.OverDownRadio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OverDownRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.OverDownRadio.Location = New System.Drawing.Point(13, 14)
        Me.OverDownRadio.Name = "OverDownRadio"
        Me.OverDownRadio.Size = New System.Drawing.Size(124, 21)
        Me.OverDownRadio.TabIndex = 0
        Me.OverDownRadio.Text = "mloRight"
        '
        'SelectedOnlyCheck
        '
        Me.SelectedOnlyCheck.Checked = True
        Me.SelectedOnlyCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.SelectedOnlyCheck.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SelectedOnlyCheck.Location = New System.Drawing.Point(7, 14)
        Me.SelectedOnlyCheck.Name = "SelectedOnlyCheck"
        Me.SelectedOnlyCheck.Size = New System.Drawing.Size(255, 21)
        Me.SelectedOnlyCheck.TabIndex = 0
        Me.SelectedOnlyCheck.Text = "mlsSelectedOnly"
        '
        'PrintSidesGroup
        '
        Me.PrintSidesGroup.Controls.Add(Me.BackRadio)
        Me.PrintSidesGroup.Controls.Add(Me.FrontRadio)
        Me.PrintSidesGroup.Controls.Add(Me.BothSidesRadio)
        Me.PrintSidesGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PrintSidesGroup.Location = New System.Drawing.Point(156, 42)
        Me.PrintSidesGroup.Name = "PrintSidesGroup"
        Me.PrintSidesGroup.Size = New System.Drawing.Size(166, 41)
        Me.PrintSidesGroup.TabIndex = 2
        Me.PrintSidesGroup.TabStop = False
        Me.PrintSidesGroup.Text = "mlsPrintView"
        '
        'BackRadio
        '
        Me.BackRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.BackRadio.Location = New System.Drawing.Point(113, 14)
        Me.BackRadio.Name = "BackRadio"
        Me.BackRadio.Size = New System.Drawing.Size(47, 21)
        Me.BackRadio.TabIndex = 2
        Me.BackRadio.Text = "mlsBackOnly"
        '
        'FrontRadio
        '
        Me.FrontRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.FrontRadio.Location = New System.Drawing.Point(67, 14)
        Me.FrontRadio.Name = "FrontRadio"
        Me.FrontRadio.Size = New System.Drawing.Size(46, 21)
        Me.FrontRadio.TabIndex = 1
        Me.FrontRadio.Text = "mlsFrontOnly"
        '
        'BothSidesRadio
        '
        Me.BothSidesRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.BothSidesRadio.Location = New System.Drawing.Point(13, 14)
        Me.BothSidesRadio.Name = "BothSidesRadio"
        Me.BothSidesRadio.Size = New System.Drawing.Size(47, 21)
        Me.BothSidesRadio.TabIndex = 0
        Me.BothSidesRadio.Text = "mlsBoth"
        '
        'HeaderTextLabel
        '
        Me.HeaderTextLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.HeaderTextLabel.Location = New System.Drawing.Point(7, 116)
        Me.HeaderTextLabel.Name = "HeaderTextLabel"
        Me.HeaderTextLabel.Size = New System.Drawing.Size(104, 14)
        Me.HeaderTextLabel.TabIndex = 3
        Me.HeaderTextLabel.Text = "mluAlignment"
        Me.HeaderTextLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'PageNumbersCheck
        '
        Me.PageNumbersCheck.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PageNumbersCheck.Location = New System.Drawing.Point(7, 159)
        Me.PageNumbersCheck.Name = "PageNumbersCheck"
        Me.PageNumbersCheck.Size = New System.Drawing.Size(157, 21)
        Me.PageNumbersCheck.TabIndex = 5
        Me.PageNumbersCheck.Text = "cmsPageNumbers"
        '
        'HeaderTextBox
        '
        Me.HeaderTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HeaderTextBox.Location = New System.Drawing.Point(7, 132)
        Me.HeaderTextBox.Name = "HeaderTextBox"
        Me.HeaderTextBox.Size = New System.Drawing.Size(314, 23)
        Me.HeaderTextBox.TabIndex = 4
        '
        'AvailableLabel
        '
        Me.AvailableLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AvailableLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.AvailableLabel.Location = New System.Drawing.Point(0, 0)
        Me.AvailableLabel.Name = "AvailableLabel"
        Me.AvailableLabel.Size = New System.Drawing.Size(129, 20)
        Me.AvailableLabel.TabIndex = 0
        Me.AvailableLabel.Text = "mluAvailable"
        '
        'SelectedLabel
        '
        Me.SelectedLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectedLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SelectedLabel.Location = New System.Drawing.Point(202, 0)
        Me.SelectedLabel.Name = "SelectedLabel"
        Me.SelectedLabel.Size = New System.Drawing.Size(122, 20)
        Me.SelectedLabel.TabIndex = 1
        Me.SelectedLabel.Text = "mluSelected"
        '
        'AvailableList
        '
        Me.AvailableList.Dock = System.Windows.Forms.DockStyle.Left
        Me.AvailableList.FullRowSelect = True
        Me.AvailableList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.AvailableList.Location = New System.Drawing.Point(0, 21)
        Me.AvailableList.Name = "AvailableList"
        Me.AvailableList.Size = New System.Drawing.Size(140, 225)
        Me.AvailableList.TabIndex = 2
        Me.AvailableList.UseCompatibleStateImageBehavior = False
        Me.AvailableList.View = System.Windows.Forms.View.Details
        '
        'SelectedList
        '
        Me.SelectedList.Dock = System.Windows.Forms.DockStyle.Right
        Me.SelectedList.FullRowSelect = True
        Me.SelectedList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.SelectedList.Location = New System.Drawing.Point(186, 21)
        Me.SelectedList.Name = "SelectedList"
        Me.SelectedList.Size = New System.Drawing.Size(140, 225)
        Me.SelectedList.TabIndex = 3
        Me.SelectedList.UseCompatibleStateImageBehavior = False
        Me.SelectedList.View = System.Windows.Forms.View.Details
        '
        'ControlsPanel
        '
        Me.ControlsPanel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ControlsPanel.Controls.Add(Me.AddButton)
        Me.ControlsPanel.Controls.Add(Me.RemoveButton)
        Me.ControlsPanel.Location = New System.Drawing.Point(142, 90)
        Me.ControlsPanel.Name = "ControlsPanel"
        Me.ControlsPanel.Size = New System.Drawing.Size(40, 83)
        Me.ControlsPanel.TabIndex = 4
        '
        'AddButton
        '
        Me.AddButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.AddButton.Location = New System.Drawing.Point(7, 14)
        Me.AddButton.Name = "AddButton"
        Me.AddButton.Size = New System.Drawing.Size(26, 20)
        Me.AddButton.TabIndex = 5
        Me.AddButton.Text = ">>"
        '
        'RemoveButton
        '
        Me.RemoveButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.RemoveButton.Location = New System.Drawing.Point(7, 53)
        Me.RemoveButton.Name = "RemoveButton"
        Me.RemoveButton.Size = New System.Drawing.Size(26, 20)
        Me.RemoveButton.TabIndex = 7
        Me.RemoveButton.Text = "<<"
        '
        'PrintWizardTabs
        '
        Me.PrintWizardTabs.DragFromControl = False
        Me.PrintWizardTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintWizardTabs.IDEPixelBorder = True
        Me.PrintWizardTabs.Location = New System.Drawing.Point(0, 0)
        Me.PrintWizardTabs.Name = "PrintWizardTabs"
        Me.PrintWizardTabs.SelectedIndex = 0
        Me.PrintWizardTabs.SelectedTab = Me.GeneralPage
        Me.PrintWizardTabs.Size = New System.Drawing.Size(326, 271)
        Me.PrintWizardTabs.TabIndex = 1
        Me.PrintWizardTabs.TabPages.AddRange(New Crownwood.Magic.Controls.TabPage() {Me.GeneralPage, Me.TemplatePage, Me.SortOrderPage})
        '
        'GeneralPage
        '
        Me.GeneralPage.Controls.Add(Me.UpdatePrintDateCheck)
        Me.GeneralPage.Controls.Add(Me.NUpGroup)
        Me.GeneralPage.Controls.Add(Me.PageNumbersCheck)
        Me.GeneralPage.Controls.Add(Me.HeaderTextBox)
        Me.GeneralPage.Controls.Add(Me.SelectedOnlyCheck)
        Me.GeneralPage.Controls.Add(Me.PrintSidesGroup)
        Me.GeneralPage.Controls.Add(Me.PrintOrderGroup)
        Me.GeneralPage.Controls.Add(Me.HeaderTextLabel)
        Me.GeneralPage.Location = New System.Drawing.Point(0, 0)
        Me.GeneralPage.Name = "GeneralPage"
        Me.GeneralPage.Size = New System.Drawing.Size(326, 246)
        Me.GeneralPage.TabIndex = 4
        Me.GeneralPage.Title = "mluGeneral"
        '
        'UpdatePrintDateCheck
        '
        Me.UpdatePrintDateCheck.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UpdatePrintDateCheck.Location = New System.Drawing.Point(8, 184)
        Me.UpdatePrintDateCheck.Name = "UpdatePrintDateCheck"
        Me.UpdatePrintDateCheck.Size = New System.Drawing.Size(156, 24)
        Me.UpdatePrintDateCheck.TabIndex = 7
        Me.UpdatePrintDateCheck.Text = "mauUpdatePrintLastPrinted"
        '
        'NUpGroup
        '
        Me.NUpGroup.Controls.Add(Me.EightUpRadio)
        Me.NUpGroup.Controls.Add(Me.SixUpRadio)
        Me.NUpGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.NUpGroup.Location = New System.Drawing.Point(170, 161)
        Me.NUpGroup.Name = "NUpGroup"
        Me.NUpGroup.Size = New System.Drawing.Size(126, 62)
        Me.NUpGroup.TabIndex = 6
        Me.NUpGroup.TabStop = False
        Me.NUpGroup.Text = "mup"
        '
        'EightUpRadio
        '
        Me.EightUpRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.EightUpRadio.Location = New System.Drawing.Point(13, 35)
        Me.EightUpRadio.Name = "EightUpRadio"
        Me.EightUpRadio.Size = New System.Drawing.Size(107, 20)
        Me.EightUpRadio.TabIndex = 1
        Me.EightUpRadio.Text = "mupEightCards"
        '
        'SixUpRadio
        '
        Me.SixUpRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SixUpRadio.Location = New System.Drawing.Point(13, 14)
        Me.SixUpRadio.Name = "SixUpRadio"
        Me.SixUpRadio.Size = New System.Drawing.Size(107, 21)
        Me.SixUpRadio.TabIndex = 0
        Me.SixUpRadio.Text = "mupSixCards"
        '
        'TemplatePage
        '
        Me.TemplatePage.Controls.Add(Me.CardTypeDescriptionLabel)
        Me.TemplatePage.Controls.Add(Me.TemplateCard)
        Me.TemplatePage.Controls.Add(Me.TemplateList)
        Me.TemplatePage.Location = New System.Drawing.Point(0, 0)
        Me.TemplatePage.Name = "TemplatePage"
        Me.TemplatePage.Selected = False
        Me.TemplatePage.Size = New System.Drawing.Size(326, 246)
        Me.TemplatePage.TabIndex = 3
        Me.TemplatePage.Title = "mluTemplate"
        '
        'CardTypeDescriptionLabel
        '
        Me.CardTypeDescriptionLabel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CardTypeDescriptionLabel.Location = New System.Drawing.Point(122, 223)
        Me.CardTypeDescriptionLabel.Name = "CardTypeDescriptionLabel"
        Me.CardTypeDescriptionLabel.Size = New System.Drawing.Size(204, 23)
        Me.CardTypeDescriptionLabel.TabIndex = 2
        '
        'TemplateCard
        '
        Me.TemplateCard.BackColor = System.Drawing.Color.Transparent
        Me.TemplateCard.CardLayout = WeldeVik.Controls.CardLayout.CenteredCards
        Me.TemplateCard.CardSettings = CType(resources.GetObject("ccTemplate.CardSettings"), System.Drawing.Printing.PageSettings)
        Me.TemplateCard.CardType = WeldeVik.Controls.CardType.CustomAddress
        Me.TemplateCard.CustomView = Nothing
        Me.TemplateCard.DisplayRulers = False
        Me.TemplateCard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TemplateCard.ExtendedFont = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TemplateCard.ForceToQuarterLevel = True
        Me.TemplateCard.GridSize = 0.125!
        Me.TemplateCard.GridVisible = False
        Me.TemplateCard.Location = New System.Drawing.Point(122, 0)
        Me.TemplateCard.Locked = False
        Me.TemplateCard.MeasurementUnit = ""
        Me.TemplateCard.MeasurementUnits = New String() {"", "", ""}
        Me.TemplateCard.Name = "TemplateCard"
        Me.TemplateCard.RedrawCard = True
        Me.TemplateCard.Size = New System.Drawing.Size(204, 246)
        Me.TemplateCard.SnapToGrid = True
        Me.TemplateCard.TabIndex = 1
        Me.TemplateCard.TemplateName = Nothing
        Me.TemplateCard.UpdateLastPrinted = False
        Me.TemplateCard.ViewMode = WeldeVik.Controls.ViewMode.PreviewPane
        Me.TemplateCard.ZoomToFit = True
        '
        'TemplateList
        '
        Me.TemplateList.Dock = System.Windows.Forms.DockStyle.Left
        Me.TemplateList.ItemHeight = 15
        Me.TemplateList.Location = New System.Drawing.Point(0, 0)
        Me.TemplateList.Name = "TemplateList"
        Me.TemplateList.Size = New System.Drawing.Size(122, 244)
        Me.TemplateList.TabIndex = 0
        '
        'SortOrderPage
        '
        Me.SortOrderPage.Controls.Add(Me.SelectedList)
        Me.SortOrderPage.Controls.Add(Me.AvailableList)
        Me.SortOrderPage.Controls.Add(Me.MainPanel)
        Me.SortOrderPage.Controls.Add(Me.ControlsPanel)
        Me.SortOrderPage.Location = New System.Drawing.Point(0, 0)
        Me.SortOrderPage.Name = "SortOrderPage"
        Me.SortOrderPage.Selected = False
        Me.SortOrderPage.Size = New System.Drawing.Size(326, 246)
        Me.SortOrderPage.TabIndex = 5
        Me.SortOrderPage.Title = "mluSortOrder"
        '
        'MainPanel
        '
        Me.MainPanel.Controls.Add(Me.AvailableLabel)
        Me.MainPanel.Controls.Add(Me.SelectedLabel)
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(326, 21)
        Me.MainPanel.TabIndex = 5
        '
        'NextButton
        '
        Me.NextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NextButton.Location = New System.Drawing.Point(252, 6)
        Me.NextButton.Name = "NextButton"
        Me.NextButton.Size = New System.Drawing.Size(62, 20)
        Me.NextButton.TabIndex = 8
        Me.NextButton.Text = "mluNext"
        '
        'BackButton
        '
        Me.BackButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BackButton.Location = New System.Drawing.Point(185, 6)
        Me.BackButton.Name = "BackButton"
        Me.BackButton.Size = New System.Drawing.Size(62, 20)
        Me.BackButton.TabIndex = 7
        Me.BackButton.Text = "mluBack"
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.Location = New System.Drawing.Point(105, 6)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(62, 20)
        Me.CancelButton.TabIndex = 6
        Me.CancelButton.Text = "msgCancel"
        '
        'ButtonsPanel
        '
        Me.ButtonsPanel.Controls.Add(Me.NextButton)
        Me.ButtonsPanel.Controls.Add(Me.BackButton)
        Me.ButtonsPanel.Controls.Add(Me.CancelButton)
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonsPanel.Location = New System.Drawing.Point(0, 271)
        Me.ButtonsPanel.Name = "ButtonsPanel"
        Me.ButtonsPanel.Size = New System.Drawing.Size(326, 35)
        Me.ButtonsPanel.TabIndex = 2
        '
        'NUpWizard
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(326, 306)
        Me.ControlBox = False
        Me.Controls.Add(Me.PrintWizardTabs)
        Me.Controls.Add(Me.ButtonsPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "NUpWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "mupTitle"
        Me.PrintOrderGroup.ResumeLayout(False)
        Me.PrintSidesGroup.ResumeLayout(False)
        Me.ControlsPanel.ResumeLayout(False)
        Me.PrintWizardTabs.ResumeLayout(False)
        Me.GeneralPage.ResumeLayout(False)
        Me.GeneralPage.PerformLayout()
        Me.NUpGroup.ResumeLayout(False)
        Me.TemplatePage.ResumeLayout(False)
        Me.SortOrderPage.ResumeLayout(False)
        Me.MainPanel.ResumeLayout(False)
        Me.ButtonsPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
