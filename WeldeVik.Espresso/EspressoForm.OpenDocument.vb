' Loads a card data set into the form and restores the saved window and data settings.
' OpenDocument adds the path suffix to the base path and creates any missing folders. It resets
' the workspace tabs, opens the data set with a connection value taken from the license, and asks
' for the data-entry password unless the caller says it was already checked. It then loads fields,
' records and stored options into the shared Routines settings and rebuilds the shape list. Last,
' it hands the saved states to ApplyState and then to ApplyDataState. ApplyState maps a saved
' EspressoState onto the controls and falls back to defaults for values that are out of range.
#Region "Imports Statements"

Imports System.IO
Imports System.Runtime.InteropServices
Imports Xceed.Grid
Imports WeldeVik.Controls
Imports Xheo.Licensing

#End Region

Partial Public Class EspressoForm
    Inherits Form

#Region "Shared State"

#End Region

#Region "Win 32 DLLs"


#End Region

#Region "Global Methods"

    ''' <summary>
    ''' Opens the card data under path, asks for the data-entry password unless passwordVerified is set,
    ''' loads the stored options, rebuilds the shape list, and then restores window and data
    ''' state. The splash screen s may be Nothing.
    ''' </summary>
    Private Sub OpenDocument(ByVal path As String, Optional ByVal profiler As String = Nothing, Optional ByVal s As SplashScreen = Nothing, Optional ByVal passwordVerified As Boolean = False)

        LogThis(ActivityLogMessages.LoadConfig)
        ' The suffix is added only when it is missing, so calling this again with an already
        ' normalized path leaves it unchanged. A path without the suffix becomes that path
        ' followed by PathSuffix.
        If Not path.EndsWith(ActivityLogMessages.PathSuffix) Then
            path = path & ActivityLogMessages.PathSuffix
        End If
        ' Printer and export folders are derived from the base path and recomputed only when
        ' it changes. For a base path P, ImageFolder becomes P followed by PrinterPathSuffix.
        If Routines.DefaultFilePath <> path Then
            Routines.DefaultFilePath = path
            Routines.ImageFolder = path & ActivityLogMessages.PrinterPathSuffix
            Routines.TemplateFolder = path & ActivityLogMessages.ExportPathSuffix
        End If
        ' Both file lists are pointed at the normalized base path on every call, even when the
        ' derived folders were not recomputed.
        CardFileList.Path = Routines.DefaultFilePath
        DataFileList.Path = Routines.DefaultFilePath
        ' Add Directory Security to Cards and DataBase
        If Not Directory.Exists(Routines.DefaultFilePath) Then
            Directory.CreateDirectory(Routines.DefaultFilePath)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.DefaultFilePath, False, False)
        End If
        If Not Directory.Exists(Routines.ImageFolder) Then
            Directory.CreateDirectory(Routines.ImageFolder)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.ImageFolder, False, False)
        End If
        If Not Directory.Exists(Routines.TemplateFolder) Then
            Directory.CreateDirectory(Routines.TemplateFolder)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.TemplateFolder, False, False)
        End If
        If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.UpdateName)
        LogThis(ActivityLogMessages.PrepareWorkspace)
        ' The ribbon is enabled and the workspace tabs are disabled before the five workspace
        ' pages are removed by key. RemoveByKey does nothing for a key that is not present, so
        ' this is harmless when the pages are already gone.
        Enable(Me, Ribbon, True, True)
        Enable(Me, WorkspaceTabs, False, False)
        WorkspaceTabs.TabPages.RemoveByKey(ActivityLogMessages.DataEntryTabKey)
        WorkspaceTabs.TabPages.RemoveByKey(ActivityLogMessages.ArchiveTabKey)
        WorkspaceTabs.TabPages.RemoveByKey(ActivityLogMessages.ReportTabKey)
        WorkspaceTabs.TabPages.RemoveByKey(ActivityLogMessages.ExportTabKey)
        WorkspaceTabs.TabPages.RemoveByKey(ActivityLogMessages.ImportTabKey)
        If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.LoadConfigFile & Now.ToString)
        LogThis(ActivityLogMessages.OpeningData)
        Dim espDataSet As DataSet
        Dim dState As Routines.DataState = Nothing
        Dim r As Routines.EspressoState = Nothing
        Dim lvi As ListViewItem
        Dim connectionValue As String = Nothing
        ' License.Values is checked first and License.MetaValues second. When neither holds the
        ' key, connectionValue stays Nothing and is passed that way to OpenDataSet.
        If License.Values.HasKeys() AndAlso License.Values(ActivityLogMessages.ConnectionValueKey) IsNot Nothing Then
            connectionValue = License.Values(ActivityLogMessages.ConnectionValueKey)
        ElseIf License.MetaValues.HasKeys() AndAlso License.MetaValues(ActivityLogMessages.ConnectionValueKey) IsNot Nothing Then
            connectionValue = License.MetaValues(ActivityLogMessages.ConnectionValueKey)
        End If

        espDataSet = Routines.OpenDataSet(License.IsTrial, "", profiler, connectionValue)
        ' A refused or canceled prompt sets DataEntryCanceled and returns before _dataSet is
        ' replaced. The previous data set stays in place, and the tabs removed above stay removed.
        If Not passwordVerified AndAlso Not Routines.PromptPassword(espDataSet, Routines.Role.DataEntry, ActivityLogMessages.DataEntryPasswordPrompt, Me) Then
            DataEntryCanceled = True
            Exit Sub
        End If
        ' During loading, a cancellation flagged earlier also stops the open here, even when the
        ' prompt was skipped because passwordVerified was set.
        If _isLoading AndAlso DataEntryCanceled Then Exit Sub
        _dataSet = espDataSet
        Dim dt As String
        Dim rValue As Object
        ' A data set that loaded is read from storage. When OpenDataSet returns Nothing, default
        ' fields, records and layout are built instead, and the data is flagged as changed.
        If _dataSet IsNot Nothing Then
            LogThis(ActivityLogMessages.LoadingDataFile)
            ' The status text reads the row count of RecordsTable, so that table must exist in any
            ' data set returned by OpenDataSet.
            If s IsNot Nothing Then s.SetStatus(CStr(_dataSet.Tables(ActivityLogMessages.RecordsTable).Rows.Count) & ActivityLogMessages.RecordsLoaded & Now.ToString)
            If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.FieldsStatus)
            LogThis(ActivityLogMessages.FieldsLog)
            ' Fields are loaded before records, and the field panels are refreshed only after
            ' both. The defaults branch below follows the same order.
            LoadFields(_dataSet)
            If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.RecordsStatus)
            LogThis(ActivityLogMessages.RecordsLog)
            LoadRecords(_dataSet)
            If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.PanelsStatus)
            LogThis(ActivityLogMessages.PanelsLog)
            RefreshFieldPanels(DataFileList)
            ' IsAdministrator is only ever raised here, never cleared. Its value from an earlier
            ' open carries over when the role is absent.
            If Routines.HasRole(_dataSet, Routines.Role.Administrator) Then
                IsAdministrator = True
            End If
            ' Each folder option is applied only when it is non-empty and names a directory that
            ' exists now. Otherwise the current value is kept.
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.DataName)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso Directory.Exists(CStr(rValue)) Then
                LastImageFolder = CStr(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.BackImagePath)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso Directory.Exists(CStr(rValue)) Then
                LastBackupFolder = CStr(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.Body)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso Directory.Exists(CStr(rValue)) Then
                LastSaveFolder = CStr(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.DataOwner)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso Directory.Exists(CStr(rValue)) Then
                LastArchiveFile = CStr(rValue)
            End If
            ' Boolean options are applied only when the stored value is a boxed Boolean. A stored
            ' string such as "True" passes the length check but fails the type check, so it is
            ' ignored.
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.ShowToolbar)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Boolean Then
                Routines.ScaleImportedImages = CBool(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.LogLevel)
            ' Only a boxed Integer is applied; a Long or a numeric string leaves ImageSizeLimit
            ' unchanged.
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Integer Then
                Routines.ImageSizeLimit = CInt(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.DefaultPadding)
            ' Only a boxed Long is applied; an Integer value leaves JpegQuality unchanged.
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Long Then
                Routines.JpegQuality = CLng(rValue)
            End If
            ' These settings are read only for the default profile, meaning no profiler or one
            ' equal to the license serial number. In Visual Basic, comparing a string to Nothing
            ' is also true for an empty string.
            If profiler = Nothing OrElse Len(profiler) = 0 OrElse profiler = License.SerialNumber Then
                rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.CurrentFilePath)
                If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 Then
                    Routines.ProxyAddress = CStr(rValue)
                End If
                rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.LastErrorMessage)
                If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 Then
                    Routines.LastErrorMessage = CStr(rValue)
                End If
                rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.ProxyPassword)
                If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 Then
                    Routines.ProxyPassword = CStr(rValue)
                End If
                rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.IsTrialExpired)
                If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Boolean Then
                    Routines.IsTrialExpired = CBool(rValue)
                End If
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.AutoUpdate)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Boolean Then
                Routines.AlwaysOnTop = CBool(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.ConfirmExit)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Boolean Then
                Routines.ConfirmExit = CBool(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.ShowSplash)
            If rValue IsNot Nothing AndAlso Len(CStr(rValue)) > 0 AndAlso TypeOf rValue Is Boolean Then
                Routines.CompressBackup = CBool(rValue)
            End If
            rValue = Routines.GetOptionValue(_dataSet, Routines.DataSetField.ImageAcquisition)
            Trace.WriteLine(ActivityLogMessages.ImageAcquisitionSetting & rValue, TraceLevel.Verbose.ToString)
            ' DirectShow is chosen only when the value is a string that exactly matches the enum
            ' name. Any other value, including a missing one, selects TWAIN.
            If rValue IsNot Nothing AndAlso TypeOf rValue Is String AndAlso Not String.IsNullOrEmpty(CStr(rValue)) AndAlso rValue.Equals(EspressoForm.ImageAcquisition.DirectShow.ToString) Then
                TwainMenuItem.Checked = False
                DirectShowMenuItem.Checked = True
            Else
                TwainMenuItem.Checked = True
                DirectShowMenuItem.Checked = False
            End If
        Else
            LogThis(ActivityLogMessages.NoDataFound)
            If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.FieldsStatus)
            LogThis(ActivityLogMessages.FieldsLog)
            CreateDefaultFields()
            If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.RecordsStatus)
            LogThis(ActivityLogMessages.RecordsLog)
            CreateDefaultRecords()
            If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.PanelsStatus)
            LogThis(ActivityLogMessages.PanelsLog)
            BuildLayout()
            DataChanged = True
            TwainMenuItem.Checked = True
            DirectShowMenuItem.Checked = False
        End If
        ' The data-entry page is selected by key after the data is in place, whichever branch ran
        ' above.
        WorkspaceTabs.SelectTab(ActivityLogMessages.DataEntryTabKey)
        If IsAdministrator Then
            RibbonCaption.Text = ActivityLogMessages.AdminRibbonModeTitle
        Else
            RibbonCaption.Text = ActivityLogMessages.RibbonTitle
        End If
        ' TopMost follows AlwaysOnTop. That is either the stored option read above or, when the
        ' option was absent or not a Boolean, the value already held.
        Me.TopMost = Routines.AlwaysOnTop

        LogThis(ActivityLogMessages.DesignTabProperties)
        ' The shape list is rebuilt from every name in the Shapes enum, and each item is tagged
        ' with its enum value. Oval, Rectangle and Line get image indexes 3, 4 and 5. Any other
        ' member keeps the ListViewItem default of -1, so it shows no image.
        If ShapeList.Items.Count > 0 Then ShapeList.Items.Clear()
        Dim sp As Routines.Shapes
        For Each dt In [Enum].GetNames(GetType(Routines.Shapes))
            sp = CType([Enum].Parse(GetType(Routines.Shapes), dt), Routines.Shapes)
            lvi = New ListViewItem(sp.ToString)
            lvi.Tag = sp
            Select Case dt
                Case sp.Oval.ToString
                    lvi.ImageIndex = 3
                Case sp.Rectangle.ToString
                    lvi.ImageIndex = 4
                Case sp.Line.ToString
                    lvi.ImageIndex = 5
            End Select
            ShapeList.Items.Add(lvi)
        Next
        If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.PropertiesDesignTab)
        LogThis(ActivityLogMessages.PropertiesDesignTab)
        ' Both r and dState start as Nothing and are expected to come back from LoadStates filled
        ' before they are used below.
        Routines.LoadStates(r, dState)
        ' Administrators always open on tab 2. ApplyState then enables the delete, copy, paste,
        ' undo and record navigation buttons for that tab.
        If IsAdministrator And Not (r.ActiveTab = 2) Then r.ActiveTab = 2
        If s IsNot Nothing Then s.SetStatus(ActivityLogMessages.StateLoaded)
        LogThis(ActivityLogMessages.ApplyingState)
        ' The window state is applied before the data state.
        ApplyState(r)
        LogThis(ActivityLogMessages.DisplayData)
        ApplyDataState(dState)
        ' Acquisition mode is switched off when the OS reports no layered-window support.
        ' GetVersionPresent returns Nothing when a feature is missing.
        If IsAcquiring AndAlso OSFeature.Feature.GetVersionPresent(OSFeature.LayeredWindows) Is Nothing Then
            LogThis(Now.ToString & ActivityLogMessages.LayeredWindowsUnavailable)
            IsAcquiring = False
        End If

    End Sub

    ''' <summary>
    ''' Shows or hides the four print panels together, so they never differ in visibility.
    ''' </summary>
    Private Sub SetPanelVisibility(ByVal rv As Boolean)
        PrintLayoutPanel.Visible = rv
        PrintOrderPanel.Visible = rv
        PrintOptionsPanel.Visible = rv
        PrintButtonsPanel.Visible = rv
    End Sub

    ''' <summary>
    ''' Applies a saved EspressoState to the form. All steps sit in one Try with an empty Catch, so
    ''' an exception at any step silently skips every step after it.
    ''' </summary>
    Private Sub ApplyState(ByVal b As Routines.EspressoState)
        Dim defaults As Routines.EspressoState
        Dim index, columnIndex As Integer
        Dim gridColumn As Column
        Try
            LogThis(ActivityLogMessages.ActiveTab & CStr(b.ActiveTab))
            MainTabControl.SelectedIndex = b.ActiveTab
            ' Button enablement follows the selected tab. Tab 0 disables editing and navigation,
            ' and tab 1 enables editing and shape adding. Tab 2 enables delete and record
            ' navigation but not shape adding. Any other index leaves the buttons as they were.
            Select Case MainTabControl.SelectedIndex
                Case 0
                    DeleteRecordButton.Enabled = False
                    CopyButton.Enabled = False
                    PasteButton.Enabled = False
                    UndoButton.Enabled = False
                    AddShapeButton.Enabled = False
                    FirstRecordButton.Enabled = False
                    PreviousRecordButton.Enabled = False
                    NextRecordButton.Enabled = False
                Case 1
                    DeleteRecordButton.Enabled = False
                    CopyButton.Enabled = True
                    PasteButton.Enabled = True
                    UndoButton.Enabled = True
                    AddShapeButton.Enabled = True
                    FirstRecordButton.Enabled = False
                    PreviousRecordButton.Enabled = False
                    NextRecordButton.Enabled = False
                Case 2
                    DeleteRecordButton.Enabled = True
                    CopyButton.Enabled = True
                    PasteButton.Enabled = True
                    UndoButton.Enabled = True
                    AddShapeButton.Enabled = False
                    FirstRecordButton.Enabled = True
                    PreviousRecordButton.Enabled = True
                    NextRecordButton.Enabled = True
            End Select
            ' The field lists are checked for a first column, but ShapeList is not. If ShapeList
            ' has no columns, the exception ends ApplyState at this point.
            If VariableFieldsList.Columns.Count > 0 Then
                VariableFieldsList.Columns(0).Width = b.ShapesColumnWidth
            End If
            If StaticFieldsList.Columns.Count > 0 Then
                StaticFieldsList.Columns(0).Width = b.ShapesColumnWidth
            End If
            ShapeList.Columns(0).Width = b.ShapesColumnWidth
            LogThis(ActivityLogMessages.QuickHelp)
            QuickHelpPanel.Expanded = b.QuickHelpPanelOpen
            IsAcquiring = False
            LogThis(ActivityLogMessages.ImageFormatLog)
            Dim formatName, designMode, printMode As String
            ' A format name that matches no case, or a failure while reading it, falls back to
            ' Jpeg. For example, a stored "Png" matches ImageFormat.Png.ToString and selects Png,
            ' while an unknown name selects Jpeg.
            Try
                formatName = b.DefaultImageFormat
                Select Case formatName
                    Case Imaging.ImageFormat.Bmp.ToString
                        ImageFormat = Imaging.ImageFormat.Bmp
                    Case Imaging.ImageFormat.Gif.ToString
                        ImageFormat = Imaging.ImageFormat.Gif
                    Case Imaging.ImageFormat.Jpeg.ToString
                        ImageFormat = Imaging.ImageFormat.Jpeg
                    Case Imaging.ImageFormat.Png.ToString
                        ImageFormat = Imaging.ImageFormat.Png
                    Case Imaging.ImageFormat.Tiff.ToString
                        ImageFormat = Imaging.ImageFormat.Tiff
                    Case Else
                        ImageFormat = Imaging.ImageFormat.Jpeg
                End Select
            Catch ex As Exception
                ImageFormat = Imaging.ImageFormat.Jpeg
            End Try
            ' Runs only after ImageFormat has its final value, so it works from the chosen format.
            SyncFormatMenu()
            ' A fresh EspressoState supplies the fallback for each separator value that is out of
            ' range.
            defaults = New Routines.EspressoState()
            LogThis(ActivityLogMessages.Separators)
            ' Clearing first means only the five container names below are present afterward, so
            ' no stale entry from an earlier state remains. Each key is the Name of a split
            ' container.
            SeparatorSettings.Clear()
            ' A saved ratio is kept only when it lies strictly between 0 and 1. For example, 0.35
            ' is kept, while 0 or 1.2 is replaced by the default.
            If b.DesignSeparator1 > 0.0F AndAlso b.DesignSeparator1 < 1.0F Then
                SeparatorSettings(DesignSplitContainer.Name) = b.DesignSeparator1
            Else
                SeparatorSettings(DesignSplitContainer.Name) = defaults.DesignSeparator1
            End If
            If b.DesignCardStaticVariableSeparator > 0.0F AndAlso b.DesignCardStaticVariableSeparator < 1.0F Then
                SeparatorSettings(CardSplitContainer.Name) = b.DesignCardStaticVariableSeparator
            Else
                SeparatorSettings(CardSplitContainer.Name) = defaults.DesignCardStaticVariableSeparator
            End If
            ' This separator is checked only for being above 0, so a value such as 1.2 is kept
            ' here, unlike the other four.
            If b.DesignCardVariableShapeSeparator > 0.0F Then
                SeparatorSettings(ShapeSplitContainer.Name) = b.DesignCardVariableShapeSeparator
            Else
                SeparatorSettings(ShapeSplitContainer.Name) = defaults.DesignCardVariableShapeSeparator
            End If
            If b.AddDataSeparator1 > 0.0F AndAlso b.AddDataSeparator1 < 1.0F Then
                SeparatorSettings(DataEntrySplitContainer.Name) = b.AddDataSeparator1
            Else
                SeparatorSettings(DataEntrySplitContainer.Name) = defaults.AddDataSeparator1
            End If
            If b.AddDataSeparator2 > 0.0F AndAlso b.AddDataSeparator2 < 1.0F Then
                SeparatorSettings(DataEntryDetailSplitContainer.Name) = b.AddDataSeparator2
            Else
                SeparatorSettings(DataEntryDetailSplitContainer.Name) = defaults.AddDataSeparator2
            End If
            LogThis(ActivityLogMessages.ViewModes)
            ' A view-mode name that matches no case leaves the buttons unchanged, and any
            ' exception while reading the modes is ignored so the later steps still run.
            Try
                designMode = b.DesignViewMode
                Select Case designMode
                    Case ViewMode.FitPage.ToString
                        DesignFitPageButton.Checked = True
                    Case ViewMode.ActualSize.ToString
                        DesignActualSizeButton.Checked = True
                    Case ViewMode.FitWidth.ToString
                        DesignFitWidthButton.Checked = True
                End Select
                printMode = b.PrintViewMode
                Select Case printMode
                    Case ViewMode.FitPage.ToString
                        PrintFitPageButton.Checked = True
                    Case ViewMode.ActualSize.ToString
                        PrintActualSizeButton.Checked = True
                    Case ViewMode.FitWidth.ToString
                        PrintFitWidthButton.Checked = True
                End Select
            Catch ex As Exception
            End Try
            LogThis(ActivityLogMessages.WindowPosition)
            ' A saved location is used only if both coordinates are at least 0 and stay 50 pixels
            ' short of the primary working area's width and height. On a 1920-wide area, X = 1869
            ' is accepted and X = 1870 falls back to a centered start position.
            If b.EspressoLocation.X > -1 AndAlso b.EspressoLocation.Y > -1 AndAlso b.EspressoLocation.X < Screen.PrimaryScreen.WorkingArea.Width - 50 AndAlso b.EspressoLocation.Y < Screen.PrimaryScreen.WorkingArea.Height - 50 Then
                LastMouseLocation = b.EspressoLocation
                Me.Location = b.EspressoLocation
            Else
                Me.StartPosition = FormStartPosition.CenterScreen
            End If
            ' CardSize and the form size both take the saved size. The window is then maximized
            ' only when the saved state says so.
            CardSize = b.EspressoSize
            Me.Size = b.EspressoSize
            If b.Maximized Then
                Me.WindowState = FormWindowState.Maximized
            End If
            IsCardModified = b.Maximized
            PrintPreviewMenuItem.Checked = b.PrintPreview
            LogThis(ActivityLogMessages.GridColumns)
            ' The sorted-column names and their sort directions are parallel lists matched by
            ' index. FieldVisibility therefore needs at least as many entries as FieldTypeNames.
            FieldTypeNames = b.SortedColumns
            FieldVisibility = b.SortedAscending
            FieldNames = b.FixedColumns
            ' Sorting is cleared and rebuilt in the saved order, so the first saved column becomes
            ' the primary sort.
            RecordGrid.SortedColumns.Clear()
            For index = 0 To FieldTypeNames.Count - 1
                RecordGrid.SortedColumns.Add(FieldTypeNames(index), FieldVisibility(index))
            Next
            ' A grid column is fixed exactly when its FieldName is in the saved list, and every
            ' other column is unfixed.
            For columnIndex = 0 To RecordGrid.Columns.Count - 1
                gridColumn = RecordGrid.Columns(columnIndex)
                gridColumn.Fixed = FieldNames.Contains(gridColumn.FieldName)
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
