' Routes the form's menu clicks, view-mode choices, list context-menu popups and field reordering
' to helper services, and keeps menu check marks and enabled states in step with the form's state.
' OnMenuCommandClick reads the clicked command's normalized text and compares it with a chain of
' numbered strings from NativeIntFactory.GetString, so the first match picks the action. Many
' actions work on the current card tab or on the record grid, and the acquire-source actions write
' to the shared _dataSet and save it. The view-mode handlers and SyncFormatMenu keep at most one
' item checked in each group by clearing the others. The move-up handler swaps field Order values
' and sets DataChanged, which ReloadScanData later reads to decide whether to reload.
Imports Crownwood.Magic.Menus
Imports Xheo.Licensing
Imports WeldeVik.Espresso.Host

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region "Variable Declarations for Event Handlers"
#End Region

#Region "Event Handlers"
#Region "Command Events"
    ''' <summary>
    ''' Handles clicks from menu commands; any other sender type falls through without action. Every
    ''' exception raised in any branch goes to Routines.ShowError instead of leaving the event.
    ''' Branches are tested top to bottom, so if two entries held the same text only the first
    ''' branch would run. Text that matches no branch does nothing beyond the first step.
    ''' </summary>
    Private Sub OnMenuCommandClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Runs on every click, before the sender's type is checked, so even an unmatched
            ' command first calls SetAcquireVisible with False and default tristates.
            SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            '
            'Is the command a menu command?
            '
            If TypeOf sender Is MenuCommand Then
                Dim menuCmd As MenuCommand = CType(sender, MenuCommand)
                ' The command's text, passed through NormalizeText, is the only key used to choose
                ' a branch below; the command object itself is never compared.
                Dim cmd As String = ModuleHandleSet.NormalizeText(EnumeratorCurrent.GetMenuText(menuCmd))
                '
                'Handle each command
                '
                If cmd = NativeIntFactory.GetString(1043) Then
                    ' Each new-record path except opening a protected document calls
                    ' PrepareNewRecord on the form before the specific creator. The Boolean passed
                    ' to AcquireNewRecord and ScanNewRecord is the only difference between each
                    ' pair of branches.
                    ComponentServices.PrepareNewRecord(Me)
                    WindowHandleSet.AcquireNewRecord(Me, False)
                ElseIf cmd = NativeIntFactory.GetString(1045) Then
                    ComponentServices.PrepareNewRecord(Me)
                    WindowHandleSet.AcquireNewRecord(Me, True)
                ElseIf cmd = NativeIntFactory.GetString(1047) Then
                    ComponentServices.PrepareNewRecord(Me)
                    WindowHandleSet.ScanNewRecord(Me, False)
                ElseIf cmd = NativeIntFactory.GetString(1049) Then
                    ComponentServices.PrepareNewRecord(Me)
                    WindowHandleSet.ScanNewRecord(Me, True)
                ElseIf cmd = NativeIntFactory.GetString(1051) Then
                    ComponentServices.PrepareNewRecord(Me)
                    ' Creating from a template, a copy, an import or an archive follows the same
                    ' prepare-then-create order; the import goes through ModuleHandleSet instead
                    ' of ComponentServices.
                    ComponentServices.CreateRecordFromTemplate(Me)
                ElseIf cmd = NativeIntFactory.GetString(1053) Then
                    ComponentServices.PrepareNewRecord(Me)
                    ComponentServices.CreateRecordFromCopy(Me)
                ElseIf cmd = NativeIntFactory.GetString(1055) Then
                    ComponentServices.PrepareNewRecord(Me)
                    ModuleHandleSet.CreateRecordFromImport(Me)
                ElseIf cmd = NativeIntFactory.GetString(1057) Then
                    ' Unlike the neighbouring new-record branches, this one skips PrepareNewRecord
                    ' and calls OpenProtectedDocument directly with two Nothing arguments and
                    ' True.
                    OpenProtectedDocument(Nothing, Nothing, True)
                ElseIf cmd = NativeIntFactory.GetString(1059) Then
                    ComponentServices.PrepareNewRecord(Me)
                    ComponentServices.CreateRecordFromArchive(Me)
                ElseIf cmd = NativeIntFactory.GetString(1035) Then
                    ComponentServices.ShowNextView(Me)
                ElseIf cmd = NativeIntFactory.GetString(1037) Then
                    ComponentServices.ShowPreviousView(Me)
                ElseIf cmd = NativeIntFactory.GetString(1031) Then
                    ' If Routines.TempFolder equals the string from entry 238, the switch is
                    ' refused. The folder is logged, a warning box is shown, and the handler
                    ' returns before any check mark or data set value changes.
                    If Routines.TempFolder = NativeIntFactory.GetString(238) Then
                        FileOps.WriteLog(NativeIntFactory.GetString(1108) & Routines.TempFolder, TraceLevel.Verbose.ToString())
                        MessageBox.Show(Me, NativeIntFactory.GetString(1109), NativeIntFactory.GetString(1110), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    FileOps.WriteLog(NativeIntFactory.GetString(1111), TraceLevel.Verbose.ToString())
                    ' The DirectShow and TWAIN commands are set as an opposite pair, so after this
                    ' branch TWAIN is checked and DirectShow is not. The next lines store the
                    ' choice in _dataSet's AcquireSource field.
                    WindowHandleSet.SetCommandChecked(ControlRegistry.GetDirectShowCommand(Me), False)
                    WindowHandleSet.SetCommandChecked(ControlRegistry.GetTwainCommand(Me), True)
                    ScanServices.SetFieldValue(_dataSet, Routines.DataSetField.AcquireSource, ImageAcquisition.TWAIN.ToString())
                    ' Saving right after the field write keeps the stored data set matching the
                    ' checked menu item; an empty string is passed as the second argument.
                    Routines.SaveDataSet(_dataSet, "")
                    ' The logged value is read back from _dataSet instead of reusing the enum, so
                    ' the log shows what the field holds after SetFieldValue.
                    FileOps.WriteLog(LogFormatter.FormatValue(NativeIntFactory.GetString(1112), DataFieldReader.GetFieldValue(_dataSet, Routines.DataSetField.AcquireSource)), TraceLevel.Verbose.ToString())
                ElseIf cmd = NativeIntFactory.GetString(1033) Then
                    ' Mirror of the TWAIN branch, with entry 235 as the refused folder value and
                    ' DirectShow as the chosen source.
                    If Routines.TempFolder = NativeIntFactory.GetString(235) Then
                        FileOps.WriteLog(NativeIntFactory.GetString(1113) & Routines.TempFolder, TraceLevel.Verbose.ToString())
                        MessageBox.Show(Me, NativeIntFactory.GetString(1114), NativeIntFactory.GetString(1115), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    FileOps.WriteLog(NativeIntFactory.GetString(1116), TraceLevel.Verbose.ToString())
                    WindowHandleSet.SetCommandChecked(ControlRegistry.GetDirectShowCommand(Me), True)
                    WindowHandleSet.SetCommandChecked(ControlRegistry.GetTwainCommand(Me), False)
                    ScanServices.SetFieldValue(_dataSet, Routines.DataSetField.AcquireSource, ImageAcquisition.DirectShow.ToString())
                    Routines.SaveDataSet(_dataSet, "")
                    FileOps.WriteLog(LogFormatter.FormatValue(NativeIntFactory.GetString(1112), DataFieldReader.GetFieldValue(_dataSet, Routines.DataSetField.AcquireSource)), TraceLevel.Verbose.ToString())
                ElseIf cmd = NativeIntFactory.GetString(1027) Then
                    ComponentServices.ImportFromFile(Me)
                ElseIf cmd = NativeIntFactory.GetString(901) Then
                    ComponentServices.CaptureScreen(Me)
                ElseIf cmd = NativeIntFactory.GetString(1074) Then
                    ' The value from GetTabCount picks the card: 1 means the front card, 2 means
                    ' the back card, and any other value does nothing. Photos are assigned only
                    ' when that card's photo list exists and holds at least one photo, so a
                    ' Nothing list or a count of 0 is skipped without a message.
                    Select Case ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                        Case 1
                            If ModuleHandleSet.GetPhotoList(CardLocator.GetFrontCard(Me)) IsNot Nothing AndAlso ApiHandleSet.GetPhotoCount(ModuleHandleSet.GetPhotoList(CardLocator.GetFrontCard(Me))) > 0 Then
                                ComponentServices.AssignPhotos(CardLocator.GetFrontCard(Me))
                            End If
                        Case 2
                            If ModuleHandleSet.GetPhotoList(CardLocator.GetBackCard(Me)) IsNot Nothing AndAlso ApiHandleSet.GetPhotoCount(ModuleHandleSet.GetPhotoList(CardLocator.GetBackCard(Me))) > 0 Then
                                ComponentServices.AssignPhotos(CardLocator.GetBackCard(Me))
                            End If
                    End Select
                ElseIf cmd = NativeIntFactory.GetString(1068) Then
                    ' Processing, clearing and editing run only when GetTabCount returns 1 or 2,
                    ' and they act on the form as a whole rather than on a chosen card.
                    Select Case ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                        Case 1, 2
                            ComponentServices.ProcessCardImages(Me)
                    End Select
                ElseIf cmd = NativeIntFactory.GetString(1070) Then
                    Select Case ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                        Case 1, 2
                            ComponentServices.ClearCardImages(Me)
                    End Select
                ElseIf cmd = NativeIntFactory.GetString(1072) Then
                    ' Flips the toggle command's checked state by reading it and writing the
                    ' negation, so two clicks return it to where it started.
                    WindowHandleSet.SetCommandChecked(ControlRegistry.GetToggleCommand(Me), Not ProcessHandleSet.IsChecked(ControlRegistry.GetToggleCommand(Me)))
                ElseIf cmd = NativeIntFactory.GetString(1066) Then
                    Select Case ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                        Case 1, 2
                            WindowHandleSet.EnableImageEditing(Me, True)
                    End Select
                ElseIf cmd = NativeIntFactory.GetString(1077) Then
                    ' Export, print and archive share one pattern: they look at the grid only when
                    ' GetTabCount returns 2. With zero rows they show an information box instead
                    ' of running. For any other tab value they do nothing and show no message.
                    Dim tabCount As Integer = ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                    If tabCount = 2 Then
                        If ApiHandleSet.GetRowCount(GridRowsAccessor.GetRows(ContextAccessor.GetGrid(Me))) > 0 Then
                            ComponentServices.ExportRecords(Me)
                        Else
                            MsgBox(NativeIntFactory.GetString(1117), MsgBoxStyle.Information, NativeIntFactory.GetString(976))
                        End If
                    End If
                ElseIf cmd = NativeIntFactory.GetString(1079) Then
                    Dim tabCount As Integer = ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                    If tabCount = 2 Then
                        If ApiHandleSet.GetRowCount(GridRowsAccessor.GetRows(ContextAccessor.GetGrid(Me))) > 0 Then
                            ComponentServices.PrintRecords(Me)
                        Else
                            MsgBox(NativeIntFactory.GetString(1118), MsgBoxStyle.Information, NativeIntFactory.GetString(1119))
                        End If
                    End If
                ElseIf cmd = NativeIntFactory.GetString(1081) Then
                    Dim tabCount As Integer = ApiHandleSet.GetTabCount(TabControlProvider.GetCardTabs(Me))
                    If tabCount = 2 Then
                        If ApiHandleSet.GetRowCount(GridRowsAccessor.GetRows(ContextAccessor.GetGrid(Me))) > 0 Then
                            ComponentServices.ArchiveRecords(Me)
                        Else
                            MsgBox(NativeIntFactory.GetString(1120), MsgBoxStyle.Information, NativeIntFactory.GetString(988))
                        End If
                    End If
                ElseIf cmd = NativeIntFactory.GetString(1039) Then
                    ' SetAutoUpdate reads Routines.AlwaysOnTop after CheckData has run, so it uses
                    ' whatever value the check leaves.
                    UpdateServices.CheckData(_dataSet)
                    WindowHandleSet.SetAutoUpdate(Me, Routines.AlwaysOnTop)
                ElseIf cmd = NativeIntFactory.GetString(1090) Then
                    ' Both report branches pass the same license value, looked up under entry 98
                    ' in the license's values, and differ only in the report type.
                    Routines.ShowReportForm(ReportBug.ReportTypes.FeatureSuggestion, FileReader.GetValue(LicenseKeys.GetValues(License), NativeIntFactory.GetString(98)), False, Me)
                ElseIf cmd = NativeIntFactory.GetString(1092) Then
                    Routines.ShowReportForm(ReportBug.ReportTypes.BugReport, FileReader.GetValue(LicenseKeys.GetValues(License), NativeIntFactory.GetString(98)), False, Me)
                ElseIf cmd = NativeIntFactory.GetString(1096) Then
                    ComponentServices.ShowSupportItems(Me)
                ElseIf cmd = NativeIntFactory.GetString(1094) Then
                    WindowHandleSet.EnableSelection(Me, True)
                ElseIf cmd = NativeIntFactory.GetString(1098) Then
                    ComponentServices.ShowOptions(Me)
                ElseIf cmd = NativeIntFactory.GetString(1100) Then
                    Try
                        ' The process is built, configured through its StartInfo and started
                        ' inside its own Try, so a launch failure shows a message here and never
                        ' reaches the outer ShowError handler.
                        Dim browserProcess As New Process
                        ItemHandleSet.SetFileName(ProcessInfoAccessor.GetStartInfo(browserProcess), NativeIntFactory.GetString(94))
                        ItemHandleSet.SetArguments(ProcessInfoAccessor.GetStartInfo(browserProcess), NativeIntFactory.GetString(1121))
                        ' Setting UseShellExecute to True makes the Windows shell open the file
                        ' name from entry 94, rather than starting it directly as an executable
                        ' path.
                        WindowHandleSet.SetUseShellExecute(ProcessInfoAccessor.GetStartInfo(browserProcess), True)
                        ProcessHandleSet.StartProcess(browserProcess)
                    Catch ex As Exception
                        ' The message joins a table string, two new lines and the exception's
                        ' message, leaving a blank line between the fixed text and the error
                        ' detail.
                        MsgBox(NativeIntFactory.GetString(1122) & AppEnvironment.GetNewLine() & AppEnvironment.GetNewLine() & ModuleHandleSet.GetMessage(ex), MsgBoxStyle.Exclamation)
                    End Try
                ElseIf cmd = NativeIntFactory.GetString(1102) Then
                    Try
                        Dim supportProcess As New Process
                        ItemHandleSet.SetFileName(ProcessInfoAccessor.GetStartInfo(supportProcess), NativeIntFactory.GetString(94))
                        ' Unlike the browser branch, the argument is built by appending a value
                        ' from the license's fields, read under entry 388, to the string from
                        ' entry 95.
                        ItemHandleSet.SetArguments(ProcessInfoAccessor.GetStartInfo(supportProcess), NativeIntFactory.GetString(95) & FileReader.GetValue(LicenseKeys.GetFields(License), NativeIntFactory.GetString(388)))
                        WindowHandleSet.SetUseShellExecute(ProcessInfoAccessor.GetStartInfo(supportProcess), True)
                        ProcessHandleSet.StartProcess(supportProcess)
                    Catch ex As Exception
                        MsgBox(NativeIntFactory.GetString(1123) & AppEnvironment.GetNewLine() & AppEnvironment.GetNewLine() & ModuleHandleSet.GetMessage(ex), MsgBoxStyle.Exclamation)
                    End Try
                ElseIf cmd = NativeIntFactory.GetString(66) Then
                    ' Holding Shift while clicking changes the command. A Yes/No box built around
                    ' the product name asks first, and only Yes opens the support options. Without
                    ' Shift, the About form opens in Support mode.
                    If (ModifierKeys And Keys.Shift) <> Keys.None Then
                        If MsgBox(NativeIntFactory.GetString(1124) & AppEnvironment.GetProductName() & NativeIntFactory.GetString(1125), MsgBoxStyle.YesNo, NativeIntFactory.GetString(1126)) = MsgBoxResult.Yes Then
                            NodeHandleSet.OpenSupportOptions()
                        End If
                    Else
                        ' The About form receives the license and a mode, is shown modally over
                        ' this form, and is disposed once ShowModal returns, so it is released as
                        ' soon as the dialog closes.
                        Dim aboutForm As New About
                        LicenseSetter.SetLicense(aboutForm, License)
                        AboutModeSetter.SetMode(aboutForm, About.AboutModes.Support)
                        DialogShowers.ShowModal(aboutForm, Me)
                        ComponentServices.DisposeObject(aboutForm)
                        aboutForm = Nothing
                    End If
                ElseIf cmd = NativeIntFactory.GetString(1021) Then
                    Dim aboutForm As New About
                    LicenseSetter.SetLicense(aboutForm, License)
                    AboutModeSetter.SetMode(aboutForm, About.AboutModes.Supplies)
                    DialogShowers.ShowModal(aboutForm, Me)
                    ComponentServices.DisposeObject(aboutForm)
                    aboutForm = Nothing
                ElseIf cmd = NativeIntFactory.GetString(1105) Then
                    ' Both of these commands open the same reorder view with identical arguments.
                    ReorderServices.ShowReorder(Me, License, True)
                ElseIf cmd = NativeIntFactory.GetString(1107) Then
                    ReorderServices.ShowReorder(Me, License, True)
                ElseIf cmd = NativeIntFactory.GetString(1041) Then
                    ComponentServices.CloseMain(Me)
                End If
            End If
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Reloads only when DataChanged is set, which the move-up handler does. With no data set it
    ''' prepares a new record instead of loading. The flag itself is not cleared here.
    ''' </summary>
    Private Sub ReloadScanData()
        If DataChanged Then
            If _dataSet Is Nothing Then
                ComponentServices.PrepareNewRecord(Me)
            Else
                ScanDataLoader.LoadScanData(Me, _dataSet)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless all five format commands exist: the first check gates the rest, and each
    ''' later check returns early if its command is missing.
    ''' </summary>
    Private Sub SyncFormatMenu()
        If ControlRegistry.GetFormatCommand1(Me) IsNot Nothing Then
            If ControlRegistry.GetFormatCommand2(Me) Is Nothing Then
                Exit Sub
            End If
            If ControlRegistry.GetFormatCommand3(Me) Is Nothing Then
                Exit Sub
            End If
            If ControlRegistry.GetFormatCommand4(Me) Is Nothing Then
                Exit Sub
            End If
            If ControlRegistry.GetFormatCommand5(Me) Is Nothing Then
                Exit Sub
            End If
            ' If the command for the current format is already checked, the menu is in step and
            ' the method returns without touching the others. For example, with the second format
            ' active and command 2 checked, nothing changes.
            Dim currentFormat As String = ImageFormat.ToString()
            If currentFormat = ImageFormats.FirstFormat().ToString() Then
                If ProcessHandleSet.IsChecked(ControlRegistry.GetFormatCommand1(Me)) Then
                    Exit Sub
                End If
            ElseIf currentFormat = ImageFormats.SecondFormat().ToString() Then
                If ProcessHandleSet.IsChecked(ControlRegistry.GetFormatCommand2(Me)) Then
                    Exit Sub
                End If
            ElseIf currentFormat = ImageFormats.ThirdFormat().ToString() Then
                If ProcessHandleSet.IsChecked(ControlRegistry.GetFormatCommand3(Me)) Then
                    Exit Sub
                End If
            ElseIf currentFormat = ImageFormats.FourthFormat().ToString() Then
                If ProcessHandleSet.IsChecked(ControlRegistry.GetFormatCommand4(Me)) Then
                    Exit Sub
                End If
            ElseIf currentFormat = ImageFormats.FifthFormat().ToString() Then
                If ProcessHandleSet.IsChecked(ControlRegistry.GetFormatCommand5(Me)) Then
                    Exit Sub
                End If
            End If
            ' Otherwise all five commands are cleared and then the matching one is checked, so at
            ' most one stays checked; a format equal to none of the five leaves all five
            ' unchecked. For instance, with the second format active but command 4 checked, only
            ' command 2 ends up checked.
            WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand1(Me), False)
            WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand2(Me), False)
            WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand3(Me), False)
            WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand4(Me), False)
            WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand5(Me), False)
            Dim selectedFormat As String = ImageFormat.ToString()
            If selectedFormat = ImageFormats.FirstFormat().ToString() Then
                WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand1(Me), True)
            ElseIf selectedFormat = ImageFormats.SecondFormat().ToString() Then
                WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand2(Me), True)
            ElseIf selectedFormat = ImageFormats.ThirdFormat().ToString() Then
                WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand3(Me), True)
            ElseIf selectedFormat = ImageFormats.FourthFormat().ToString() Then
                WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand4(Me), True)
            ElseIf selectedFormat = ImageFormats.FifthFormat().ToString() Then
                WindowHandleSet.SetCommandChecked(ControlRegistry.GetFormatCommand5(Me), True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each of the three front-card view-mode handlers sets the mode and then sets the check on all
    ''' three items, checking only the one clicked, so the group behaves like radio buttons.
    ''' </summary>
    Private Sub OnViewModeOneClick(ByVal sender As Object, ByVal e As EventArgs)
        ViewModeSetter.SetViewMode(CardLocator.GetFrontCard(Me), WeldeVik.Controls.ViewMode.Small)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeThreeItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeTwoItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeOneItem(Me), True)
    End Sub

    Private Sub OnViewModeTwoClick(ByVal sender As Object, ByVal e As EventArgs)
        ViewModeSetter.SetViewMode(CardLocator.GetFrontCard(Me), WeldeVik.Controls.ViewMode.Medium)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeThreeItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeTwoItem(Me), True)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeOneItem(Me), False)
    End Sub

    Private Sub OnViewModeThreeClick(ByVal sender As Object, ByVal e As EventArgs)
        ViewModeSetter.SetViewMode(CardLocator.GetFrontCard(Me), WeldeVik.Controls.ViewMode.Large)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeThreeItem(Me), True)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeTwoItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetViewModeOneItem(Me), False)
    End Sub

    ''' <summary>
    ''' Back-card counterparts of the handlers above. They also refresh the mode label and the mode
    ''' button's tooltip, each built from a table prefix plus the view mode read back from the back
    ''' card after it is set.
    ''' </summary>
    Private Sub OnSecondaryViewModeOneClick(ByVal sender As Object, ByVal e As EventArgs)
        ViewModeSetter.SetViewMode(CardLocator.GetBackCard(Me), WeldeVik.Controls.ViewMode.Small)
        ItemHandleSet.SetText(ValueHandleSet.GetModeLabel(Me), NativeIntFactory.GetString(817) & ViewModeReader.GetViewMode(CardLocator.GetBackCard(Me)).ToString())
        ItemHandleSet.SetToolTip(ControlRegistry.GetModeButton(Me), NativeIntFactory.GetString(818) & ViewModeReader.GetViewMode(CardLocator.GetBackCard(Me)).ToString())
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeThreeItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeTwoItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeOneItem(Me), True)
    End Sub

    Private Sub OnSecondaryViewModeTwoClick(ByVal sender As Object, ByVal e As EventArgs)
        ViewModeSetter.SetViewMode(CardLocator.GetBackCard(Me), WeldeVik.Controls.ViewMode.Medium)
        ItemHandleSet.SetText(ValueHandleSet.GetModeLabel(Me), NativeIntFactory.GetString(817) & ViewModeReader.GetViewMode(CardLocator.GetBackCard(Me)).ToString())
        ItemHandleSet.SetToolTip(ControlRegistry.GetModeButton(Me), NativeIntFactory.GetString(818) & ViewModeReader.GetViewMode(CardLocator.GetBackCard(Me)).ToString())
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeThreeItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeTwoItem(Me), True)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeOneItem(Me), False)
    End Sub

    Private Sub OnSecondaryViewModeThreeClick(ByVal sender As Object, ByVal e As EventArgs)
        ViewModeSetter.SetViewMode(CardLocator.GetBackCard(Me), WeldeVik.Controls.ViewMode.Large)
        ItemHandleSet.SetText(ValueHandleSet.GetModeLabel(Me), NativeIntFactory.GetString(817) & ViewModeReader.GetViewMode(CardLocator.GetBackCard(Me)).ToString())
        ItemHandleSet.SetToolTip(ControlRegistry.GetModeButton(Me), NativeIntFactory.GetString(818) & ViewModeReader.GetViewMode(CardLocator.GetBackCard(Me)).ToString())
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeThreeItem(Me), True)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeTwoItem(Me), False)
        WindowHandleSet.SetItemChecked(MenuItemProvider.GetSecondaryViewModeOneItem(Me), False)
    End Sub

    Private Sub OnMenuPopup(ByVal sender As Object, ByVal e As EventArgs)
        ' Enables the field menu items according to the list the menu was opened on; if it came
        ' from neither list, no item changes.
        If MenuSourceAccessor.GetSourceControl(MenuProvider.GetFieldsMenu(Me)) Is ListBoxProvider.GetFirstList(Me) Then
            ' Move-up needs an index above 0, and move-down needs an index from 0 to count minus
            ' 2. With three items, index 2 disables move-down, index 0 disables move-up, and -1
            ' (no selection) disables both.
            WindowHandleSet.SetItemEnabled(MenuItemProvider.GetMoveUpItem(Me), (ApiHandleSet.GetSelectedIndex(ListBoxProvider.GetFirstList(Me)) > 0))
            WindowHandleSet.SetItemEnabled(MenuItemProvider.GetMoveDownItem(Me), ApiHandleSet.GetSelectedIndex(ListBoxProvider.GetFirstList(Me)) > -1 AndAlso ApiHandleSet.GetSelectedIndex(ListBoxProvider.GetFirstList(Me)) < ApiHandleSet.GetItemCount(ListItemsAccessor.GetItems(ListBoxProvider.GetFirstList(Me))) - 1)
            ' The field item is enabled only when the selected item is a FieldDescriptor, and its
            ' text then becomes a table prefix plus the field's Name. Otherwise the fixed text
            ' from entry 292 is shown and the details item is disabled as well.
            If EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetFirstList(Me)) Is Nothing OrElse Not TypeOf EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetFirstList(Me)) Is Routines.FieldDescriptor Then
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldItem(Me), False)
                ItemHandleSet.SetMenuText(MenuItemProvider.GetFieldItem(Me), NativeIntFactory.GetString(292))
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldDetailsItem(Me), False)
            Else
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldItem(Me), True)
                ItemHandleSet.SetMenuText(MenuItemProvider.GetFieldItem(Me), NativeIntFactory.GetString(870) & CType(EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetFirstList(Me)), Routines.FieldDescriptor).Name)
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldDetailsItem(Me), True)
            End If
        ElseIf MenuSourceAccessor.GetSourceControl(MenuProvider.GetFieldsMenu(Me)) Is ListBoxProvider.GetSecondList(Me) Then
            WindowHandleSet.SetItemEnabled(MenuItemProvider.GetMoveUpItem(Me), (ApiHandleSet.GetSelectedIndex(ListBoxProvider.GetSecondList(Me)) > 0))
            WindowHandleSet.SetItemEnabled(MenuItemProvider.GetMoveDownItem(Me), ApiHandleSet.GetSelectedIndex(ListBoxProvider.GetSecondList(Me)) > -1 AndAlso ApiHandleSet.GetSelectedIndex(ListBoxProvider.GetSecondList(Me)) < ApiHandleSet.GetItemCount(ListItemsAccessor.GetItems(ListBoxProvider.GetSecondList(Me))) - 1)
            If EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetSecondList(Me)) Is Nothing OrElse Not TypeOf EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetSecondList(Me)) Is Routines.FieldDescriptor Then
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldItem(Me), False)
                ItemHandleSet.SetMenuText(MenuItemProvider.GetFieldItem(Me), NativeIntFactory.GetString(292))
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldDetailsItem(Me), False)
            Else
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldItem(Me), True)
                ItemHandleSet.SetMenuText(MenuItemProvider.GetFieldItem(Me), NativeIntFactory.GetString(870) & CType(EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetSecondList(Me)), Routines.FieldDescriptor).Name)
                WindowHandleSet.SetItemEnabled(MenuItemProvider.GetFieldDetailsItem(Me), True)
            End If
        End If
    End Sub

    Private Sub OnToolbarRefresh(ByVal sender As Object, ByVal e As EventArgs)
        ComponentServices.RefreshToolbar(Me)
    End Sub

    ''' <summary>
    ''' The first list takes precedence: if both lists have a selected item, only the first list's
    ''' change event is raised. With neither selected, nothing is raised.
    ''' </summary>
    Private Sub OnListSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetFirstList(Me)) IsNot Nothing Then
            GridEventRaiser.RaiseFirstListChanged(Me, ListBoxProvider.GetFirstList(Me), New EventArgs())
        ElseIf EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetSecondList(Me)) IsNot Nothing Then
            GridEventRaiser.RaiseSecondListChanged(Me, ListBoxProvider.GetSecondList(Me), New EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected field one place up in whichever list has a selection, preferring the
    ''' first list; a selection at index 0 leaves everything unchanged.
    ''' </summary>
    Private Sub OnMoveItemUpClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer
        Dim list As ListBox = Nothing
        If EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetFirstList(Me)) IsNot Nothing Then
            list = ListBoxProvider.GetFirstList(Me)
        ElseIf EnumeratorCurrent.GetSelectedItem(ListBoxProvider.GetSecondList(Me)) IsNot Nothing Then
            list = ListBoxProvider.GetSecondList(Me)
        End If
        If ApiHandleSet.GetSelectedIndex(list) = 0 Then
            Exit Sub
        End If
        index = ApiHandleSet.GetSelectedIndex(list)
        Dim order As Integer
        Dim previousField As Routines.FieldDescriptor
        Dim currentField As Routines.FieldDescriptor = CType(EnumeratorCurrent.GetSelectedItem(list), Routines.FieldDescriptor)
        previousField = CType(ListItems.GetItem(ListItemsAccessor.GetItems(list), index - 1), Routines.FieldDescriptor)
        ' The two fields swap their Order values before the items move, so Order keeps following
        ' position. For example, a field with Order 5 at index 3 and one with Order 4 at index 2
        ' swap, and the moved field arrives at index 2 carrying Order 4.
        order = currentField.Order
        currentField.Order = previousField.Order
        previousField.Order = order
        ListItemsAccessor.GetItems(list)(index - 1) = previousField
        ' Removing at index and inserting at index - 1 moves the current field above the previous
        ' one. With index 3, the field ends at 2 and the previous field shifts to 3.
        GridRowRemover.RemoveAt(ListItemsAccessor.GetItems(list), index)
        ListItemInserter.Insert(ListItemsAccessor.GetItems(list), index - 1, currentField)
        ' The selection follows the moved field to its new index. DataChanged is then set, so
        ' ReloadScanData will act on its next call.
        GridRowRemover.SetSelectedIndex(list, index - 1)
        DataChanged = True
    End Sub

End Class
