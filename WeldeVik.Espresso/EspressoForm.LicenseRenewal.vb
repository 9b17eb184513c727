' Saves and restores the form's layout and data-view state, finds per-control values and tab pages
' by walking up the parent chain, switches administrator mode, and keeps the product license
' current. The capture methods copy grids, splitters, view-mode radio buttons and window bounds
' into state objects, and ApplyDataState later pushes the data state back into the controls.
' License work runs through GetUpdatedLicenseFile for blocking activation, and through
' UpdateLicenseAsync with its OnLicenseActivated callback for background activation. Both skip
' activation while a stored time plus an hours allowance is still ahead of the current UTC time.
' License, IsLocked and FieldCount are shared across these paths, and an activated license with an
' empty serial number sets IsLocked and locks both card controls.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Xheo.Licensing
Imports WeldeVik.Controls
Imports WeldeVik.Espresso.Host

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Restores the saved data view: the template selection, the selected card holder, the card
    ''' holder column widths and the list view column widths. The whole body sits in one Try with an
    ''' empty Catch, so the first failure silently skips every later step.
    ''' </summary>
    Private Sub ApplyDataState(ByVal state As Routines.DataState)

        Try

            ' A non-empty template name is applied only when the list contains it, and an unknown
            ' name leaves DesignCard as it is. An empty or missing name disables DesignCard.
            If Not state.ActiveDesignTemplate Is Nothing AndAlso Len(state.ActiveDesignTemplate) > 0 Then
                If DesignTemplateList.Items.Contains(state.ActiveDesignTemplate) Then
                    DesignTemplateList.SelectedItem = state.ActiveDesignTemplate
                    LoadDesignTemplate()
                End If
            Else
                DesignCard.Enabled = False
            End If

            'Set which person is selected.
            If state.ActiveCardHolder = -1 AndAlso CardHoldersGrid.DataRows.Count > 0 Then
                ' -1 means no holder was saved, so the id from the first grid row is used instead.
                ' With no rows the value stays -1 and PrintCard is disabled below.
                state.ActiveCardHolder = CInt(CardHoldersGrid.DataRows(0).Cells(NativeIntFactory.GetString(195)).Value)
            End If

            If state.ActiveCardHolder >= 0 Then
                ' Rows are matched by the id column. The selection is cleared first so exactly one
                ' row ends up selected, and Exit For stops at the first match.
                For Each row As Xceed.Grid.DataRow In CardHoldersGrid.DataRows
                    If state.ActiveCardHolder = CInt(row.Cells(NativeIntFactory.GetString(195)).Value) Then
                        CardHoldersGrid.SelectedRows.Clear()
                        CardHoldersGrid.SelectedRows.Add(row)

                        ' Scrolling failures are swallowed here so they don't abort the rest of
                        ' the restoration in the outer Try.
                        Try
                            row.BringIntoView()
                        Catch
                        End Try
                        Exit For
                    End If
                Next
            Else
                PrintCard.Enabled = False
            End If

            ' Widths are restored only for names listed in the filtered rows of the field table
            ' whose grid column exists. Saved entries for any other names are ignored.
            If state.AllCardHoldersColumnsWidths Is Nothing = False AndAlso state.AllCardHoldersColumnsWidths.Count > 0 Then
                If Not _dataSet Is Nothing AndAlso _dataSet.Tables.Contains(NativeIntFactory.GetString(194)) Then
                    Dim dr As DataRow

                    For Each dr In _dataSet.Tables(NativeIntFactory.GetString(194)).Select(NativeIntFactory.GetString(790))
                        Dim m As String = CStr(dr(NativeIntFactory.GetString(196)))
                        If state.AllCardHoldersColumnsWidths.ContainsKey(m) Then
                            If Not CardHoldersGrid.Columns(m) Is Nothing Then
                                CardHoldersGrid.Columns(m).Width = CInt(state.AllCardHoldersColumnsWidths(m))
                            End If
                        End If
                    Next
                End If
            End If

            'Set the column widths for the selected fields grid.
            If SelectedFieldsListView.Columns.Count > 0 Then SelectedFieldsListView.Columns(0).Width = state.SelectedFieldsColumnWidth
            ' Both list views take the same saved width, which CaptureDataState reads from
            ' FieldsListView alone.
            If FieldsListView.Columns.Count > 0 Then FieldsListView.Columns(0).Width = state.SelectedFieldsColumnWidth
        Catch g As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a snapshot of tabs, splitters, view modes, window bounds, sorting and fixed columns.
    ''' On any exception the partly filled object is dropped and a fresh default EspressoState is
    ''' returned, for example when FieldsListView has no columns.
    ''' </summary>
    Private Function CaptureEspressoState() As Routines.EspressoState
        Try
            Dim strState As New Routines.EspressoState

            strState.ActiveTab = MainTabControl.SelectedIndex
            strState.ShapesColumnWidth = FieldsListView.Columns(0).Width

            strState.QuickHelpPanelOpen = QuickHelpPanel.Expanded
            strState.FormAnimation = False

            ' Each separator position is looked up in SeparatorSettings by the splitter's Name, so
            ' renaming a splitter changes which key is read.
            strState.DesignSeparator1 = CInt(SeparatorSettings(DesignSplitter.Name))
            strState.AddDataSeparator1 = CInt(SeparatorSettings(AddDataSplitter1.Name))
            strState.AddDataSeparator2 = CInt(SeparatorSettings(AddDataSplitter2.Name))
            strState.DesignCardStaticVariableSeparator = CInt(SeparatorSettings(DesignCardStaticVariableSplitter.Name))
            strState.DesignCardVariableShapeSeparator = CInt(SeparatorSettings(DesignCardVariableShapeSplitter.Name))

            strState.DefaultImageFormat = ImageFormat.ToString()

            'This code determines whether the design image should show the front or back of the card.
            If DesignFrontRadioButton.Checked Then
                ' If none of the three design radio buttons is checked, DesignViewMode keeps
                ' whatever default the new EspressoState has.
                strState.DesignViewMode = ViewMode.FrontOfCard.ToString()
            ElseIf DesignCutterRadioButton.Checked Then
                strState.DesignViewMode = ViewMode.PrintCutterInterface.ToString()
            ElseIf DesignBackRadioButton.Checked Then
                strState.DesignViewMode = ViewMode.BackOfCard.ToString()
            End If

            'This code determines whether the print image should show the front or back of the card.
            If PrintFrontRadioButton.Checked Then
                strState.PrintViewMode = ViewMode.FrontOfCard.ToString()
            ElseIf PrintCutterRadioButton.Checked Then
                strState.PrintViewMode = ViewMode.PrintCutterInterface.ToString()
            ElseIf PrintBackRadioButton.Checked Then
                strState.PrintViewMode = ViewMode.BackOfCard.ToString()
            End If

            ' Only Normal and Minimized windows record bounds, so a maximized window leaves
            ' location and size at their defaults. When minimized, LastMouseLocation and CardSize
            ' are stored in place of the window bounds.
            If WindowState = FormWindowState.Normal Then
                strState.EspressoLocation = Location
                strState.EspressoSize = Size
            ElseIf WindowState = FormWindowState.Minimized Then
                strState.EspressoLocation = LastMouseLocation
                strState.EspressoSize = CardSize
            End If
            ' Maximized takes the value of IsCardModified, not of WindowState.
            strState.Maximized = IsCardModified
            strState.PrintPreview = PrintPreviewCheckBox.Checked

            ' SortedColumns and SortedAscending are parallel lists: entry i of one belongs to
            ' entry i of the other. Columns with no sort direction are left out of both.
            strState.SortedColumns = New List(Of String)
            strState.SortedAscending = New List(Of Boolean)
            For intCount As Integer = 0 To CardHoldersGrid.SortedColumns.Count - 1
                If CardHoldersGrid.SortedColumns(intCount).SortDirection <> Xceed.Grid.SortDirection.None Then
                    strState.SortedColumns.Add(CardHoldersGrid.SortedColumns(intCount).FieldName)
                    strState.SortedAscending.Add(CardHoldersGrid.SortedColumns(intCount).SortDirection = Xceed.Grid.SortDirection.Ascending)
                End If
            Next

            ' Collects the field names of every fixed column in grid order.
            strState.FixedColumns = New List(Of String)
            For intCount As Integer = 0 To CardHoldersGrid.Columns.Count - 1
                If CardHoldersGrid.Columns(intCount).Fixed Then strState.FixedColumns.Add(CardHoldersGrid.Columns(intCount).FieldName)
            Next

            Return strState
        Catch g As Exception
            Return New Routines.EspressoState
        End Try
    End Function

    'This function returns a representation of the state of the data information.
    Private Function CaptureDataState() As Routines.DataState
        ' Any failure returns a fresh default DataState instead of a partial one. Examples are
        ' _dataSet being Nothing, or a selected row that is not a DataRow.
        Try
            Dim strState As New Routines.DataState

            strState.ActiveDesignTemplate = DesignTemplateList.Text
            ' Only the first selected row counts. With nothing selected, ActiveCardHolder keeps
            ' its default.
            If CardHoldersGrid.SelectedRows.Count > 0 Then strState.ActiveCardHolder = CInt(CType(CardHoldersGrid.SelectedRows(0), Xceed.Grid.DataRow).Cells(NativeIntFactory.GetString(195)).Value)

            'Get the column widths for the entire card holder grid.
            For Each dr As DataRow In _dataSet.Tables(NativeIntFactory.GetString(194)).Select(NativeIntFactory.GetString(790))
                Dim m As String = CStr(dr(NativeIntFactory.GetString(196)))
                ' Uses the same table, filter and name column as ApplyDataState, so the stored
                ' keys line up with what it later restores.
                If Not CardHoldersGrid.Columns(m) Is Nothing Then strState.AllCardHoldersColumnsWidths.Add(m, CardHoldersGrid.Columns(m).Width)
            Next

            'Set the column widths for the selected fields grid.
            strState.SelectedFieldsColumnWidth = FieldsListView.Columns(0).Width
            Return strState
        Catch g As Exception
            Return New Routines.DataState
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-empty value stored under the control's Name, or else under the nearest
    ''' ancestor's Name. For example, if values holds nothing for a button but has a value for its
    ''' panel, the panel's value is returned. Nothing comes back when no level matches, or when the
    ''' control has no parent, since o.Name then throws and the Catch returns Nothing.
    ''' </summary>
    Private Function FindControlValue(ByVal control As System.Windows.Forms.Control, ByVal values As Hashtable) As String
        Try
            Dim x As String
            If values.ContainsKey(control.Name) Then
                x = CStr(values(control.Name))
                If x Is Nothing = False AndAlso Len(x) > 0 Then Return x
            End If

            Dim o As Control = control.Parent

            ' 1 = 0 is never true, so the loop ends only by Return or by Exit Do at the top of the
            ' parent chain.
            Do
                If values.ContainsKey(o.Name) Then
                    x = CStr(values(o.Name))
                    If x Is Nothing = False AndAlso Len(x) > 0 Then
                        Return x
                    End If
                End If
                If o.Parent Is Nothing Then Exit Do
                o = o.Parent
            Loop Until 1 = 0
        Catch g As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks from the control itself up through its parents and returns the Text of the first of
    ''' the three main tab pages it finds. Other TabPage instances along the way are passed over,
    ''' and reaching the top with no match returns Nothing.
    ''' </summary>
    Private Function FindTabPageName(ByVal control As Control) As String
        Try
            Dim m As Control = control
            Do
                If TypeOf (m) Is TabPage Then
                    If m Is DesignTabPage OrElse m Is AddDataTabPage OrElse m Is PrintTabPage Then Return m.Text
                End If
                If m.Parent Is Nothing Then Exit Do
                m = m.Parent
            Loop Until 1 = 0
        Catch g As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Toggles administrator mode. With a password set, a non-admin enters admin mode directly, and
    ''' an admin leaves it only if ConfirmLeaveAdminMode agrees. With no password, ManagePassword
    ''' must succeed before admin mode is granted.
    ''' </summary>
    Private Sub UpdateAdminMode()
        Dim intResult As Boolean = HasPassword(_dataSet, Routines.Role.Administrator)

        If intResult AndAlso IsAdministrator = False Then
            IsAdministrator = True
        ElseIf intResult Then
            If ConfirmLeaveAdminMode() Then IsAdministrator = False
        ElseIf intResult = False Then
            If Routines.ManagePassword(_dataSet, Routines.Role.Administrator, Me) Then IsAdministrator = True
        End If

        If IsAdministrator Then
            AdminModeButton.Text = NativeIntFactory.GetString(1026)
            ' Admin mode moves the tab control to index 2 whenever it is on tab 0 or 1.
            If MainTabControl.SelectedIndex < 2 Then MainTabControl.SelectedIndex = 2
        Else
            ' When not in admin mode and no password exists, the button text is left unchanged.
            If HasPassword(_dataSet, Routines.Role.Administrator) Then AdminModeButton.Text = NativeIntFactory.GetString(1408)
        End If
    End Sub

    ''' <summary>
    ''' Returns True at once when no administrator password exists, so callers go ahead without a
    ''' login. Otherwise Authenticate must map the entered credentials to Administrator. Cancelling
    ''' the dialog, a DataEntry role or any other result returns False, and the last two show a
    ''' message first.
    ''' </summary>
    Private Function RequestAdminLogin() As Boolean
        'Checks whether an administrator password is set.
        If HasPassword(_dataSet, Routines.Role.Administrator) Then
            Using strLogin As New Login

                strLogin.SetMode(Login.LoginMode.Password)
                If strLogin.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    Select Case Authenticate(_dataSet, strLogin.UserName, strLogin.Password)
                        Case Routines.Role.Administrator
                            Return True
                            'case role was found but was not admin
                        Case Routines.Role.DataEntry
                            MsgBox(NativeIntFactory.GetString(1422), MsgBoxStyle.Information, NativeIntFactory.GetString(1423))
                            Return False
                        Case Else
                            MsgBox(NativeIntFactory.GetString(1261), MsgBoxStyle.Information, NativeIntFactory.GetString(1423))
                            Return False
                    End Select
                Else
                    Return False
                End If
            End Using
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fetches an updated license, stores it in License, saves its pack and validates it. The
    ''' Interactive flag only controls whether messages are shown.
    ''' </summary>
    Private Sub RefreshLicense(ByVal Interactive As Boolean)

        ' The Finally block restores the cursor on every exit, including the early Returns.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Try
            If IsLocked Then
                If Interactive Then MsgBox(NativeIntFactory.GetString(1424), MsgBoxStyle.OkOnly)
                Return
            End If

            'Retrieves the updated license file.
            Dim strLicense As Xheo.Licensing.ExtendedLicense = GetUpdatedLicenseFile(Interactive)

            'Check to see if the license file was retrieved.
            If strLicense Is Nothing Then Return

            ' License is replaced before the save, so the in-memory license stays updated even if
            ' writing the pack is denied.
            License = strLicense

            Try
                'Saves the license file to the disk.
                strLicense.LicensePack.Save()

                If Not ValidateLicense(License, Interactive) Then
                    If Interactive Then MsgBox(NativeIntFactory.GetString(1425), MsgBoxStyle.Information, NativeIntFactory.GetString(1426))
                End If

                Return
            Catch accessEx As System.UnauthorizedAccessException
                ' Only access-denied errors are handled here. Any other exception from saving or
                ' validation falls through to the outer Catch and ShowError.
                If Interactive Then MsgBox(NativeIntFactory.GetString(1427), MsgBoxStyle.Information, NativeIntFactory.GetString(1426))

                Return
            End Try

        Catch e As Exception
            Routines.ShowError(e, True, False, True)
        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Always runs interactively. It stores the activated license as License and writes it as the
    ''' only entry of a new pack, at a fixed file name under Routines.SortOrder. A locked license
    ''' returns early without touching the menu; otherwise UpdateLicenseMenu runs whether or not
    ''' activation returned a license.
    ''' </summary>
    Private Sub RequestLicenseActivation()
        If IsLocked Then
            MsgBox(NativeIntFactory.GetString(1424), MsgBoxStyle.OkOnly)
            Return
        End If

        Dim updated As Xheo.Licensing.ExtendedLicense = GetUpdatedLicenseFile(True)
        If Not updated Is Nothing Then
            Dim pack As New Xheo.Licensing.ExtendedLicensePack
            pack.Add(updated)
            License = updated

            Try
                pack.Save(Path.Combine(Routines.SortOrder, NativeIntFactory.GetString(1428)), False)
            Catch ex As System.UnauthorizedAccessException
                ' A denied write is reported, but License has already been replaced in memory.
                MsgBox(NativeIntFactory.GetString(1429), MsgBoxStyle.Information, NativeIntFactory.GetString(1430))
            End Try
        End If

        UpdateLicenseMenu(LicenseMenuItem, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Replaces License with the result of DownloadLicenseUpdate when it returns one. Nothing is
    ''' written to disk here.
    ''' </summary>
    Private Sub RenewLicense()
        If License Is Nothing Then Return

        If IsLocked Then
            MsgBox(NativeIntFactory.GetString(1424), MsgBoxStyle.OkOnly)
            Return
        End If

        Dim renewed As Xheo.Licensing.ExtendedLicense = DownloadLicenseUpdate(License)
        If Not renewed Is Nothing Then License = renewed
    End Sub

    ''' <summary>
    ''' Returns Nothing only when there is no License, and a locked license is returned unchanged.
    ''' Otherwise activation is skipped while the stored time plus the allowed hours is still ahead
    ''' of the current UTC time, and an activated result replaces License.
    ''' </summary>
    Public Function GetUpdatedLicenseFile(Optional ByVal Interactive As Boolean = True) As Xheo.Licensing.ExtendedLicense

        If License Is Nothing Then Return Nothing

        If IsLocked Then
            If Interactive Then
                MsgBox(NativeIntFactory.GetString(1424), MsgBoxStyle.OkOnly)
            End If
            Return License
        End If

        Dim strReturn As Xheo.Licensing.ExtendedLicense
        Dim maxHours As Double
        If License.ExtendedProperties.Item(NativeIntFactory.GetString(395)) IsNot Nothing AndAlso Len(License.ExtendedProperties.Item(NativeIntFactory.GetString(395))) > 0 Then
            ' The date is parsed with a fixed culture and user overrides turned off, so the
            ' machine's regional settings don't change how it is read.
            Dim expDate As Date = Date.Parse(License.ExtendedProperties.Item(NativeIntFactory.GetString(395)), New CultureInfo(NativeIntFactory.GetString(74), False))

            If License.ExtendedProperties.Item(NativeIntFactory.GetString(1431)) IsNot Nothing AndAlso Len(License.ExtendedProperties.Item(NativeIntFactory.GetString(1431))) > 0 AndAlso IsNumeric(License.ExtendedProperties.Item(NativeIntFactory.GetString(1431))) Then
                maxHours = Integer.Parse(License.ExtendedProperties.Item(NativeIntFactory.GetString(1431)))
            Else
                ' A missing, empty or non-numeric hours property falls back to 6 hours.
                maxHours = 6
            End If
            If maxHours > 0 Then
                ' Example: a stored time of 08:00 with the default 6 hours returns the current
                ' License until 14:00 UTC, and activates after that. A maxHours of 0 or less
                ' always activates.
                If expDate.AddHours(maxHours).CompareTo(Now.ToUniversalTime) > 0 Then
                    Return License
                End If
            End If
        End If

        ' A Nothing result keeps the current License, and that is what gets returned.
        strReturn = Routines.ActivateLicense(License, Interactive)

        If Not strReturn Is Nothing Then
            License = strReturn

            ' An activated license with an empty serial number locks both card controls and
            ' redraws them.
            If Len(License.SerialNumber) = 0 Then
                IsLocked = True
                DesignCard.Locked = IsLocked
                PrintCard.Locked = IsLocked
                DesignCard.Refresh()
                PrintCard.Refresh()
            End If
        End If

        Return License
    End Function

    ''' <summary>
    ''' Starts a background activation for a non-trial license once the same hours window as in
    ''' GetUpdatedLicenseFile has passed. The result arrives in OnLicenseActivated, and every
    ''' exception here is swallowed, so failures show no message.
    ''' </summary>
    Public Sub UpdateLicenseAsync()
        Dim holder As ActivationHolder
        Dim sReliability As String = Nothing

        If License Is Nothing Then Return
        If License.IsTrial Then Return

        Try
            holder = New ActivationHolder

            Dim maxHours As Double
            If License.ExtendedProperties.Item(NativeIntFactory.GetString(395)) IsNot Nothing AndAlso Len(License.ExtendedProperties.Item(NativeIntFactory.GetString(395))) > 0 Then
                Dim expDate As Date = Date.Parse(License.ExtendedProperties.Item(NativeIntFactory.GetString(395)), New CultureInfo(NativeIntFactory.GetString(74), False))

                If License.ExtendedProperties.Item(NativeIntFactory.GetString(1431)) IsNot Nothing AndAlso Len(License.ExtendedProperties.Item(NativeIntFactory.GetString(1431))) > 0 AndAlso IsNumeric(License.ExtendedProperties.Item(NativeIntFactory.GetString(1431))) Then
                    maxHours = Integer.Parse(License.ExtendedProperties.Item(NativeIntFactory.GetString(1431)))
                Else
                    maxHours = 6
                End If
                If maxHours > 0 Then
                    If expDate.AddHours(maxHours).CompareTo(Now.ToUniversalTime) > 0 Then
                        Return
                    End If
                End If
            End If

            Dim iTemp As Integer
            ' When either value is non-empty, sets credentials on the process-wide default proxy,
            ' with Routines.LastErrorMessage as the user name and Routines.ProxyPassword as the
            ' password. This affects later web requests that use that proxy.
            If Len(Routines.LastErrorMessage) > 0 OrElse Len(Routines.ProxyPassword) > 0 Then WebRequest.DefaultWebProxy.Credentials = New NetworkCredential(Routines.LastErrorMessage, Routines.ProxyPassword)

            ' FieldCount gets the index of the pack entry whose Type matches License.Type
            ' case-sensitively, with later matches overwriting earlier ones. It is not reset
            ' first, so with no match the previous value remains. The Reliability property is
            ' taken from a trial entry, and the last one wins.
            For iTemp = 0 To License.LicensePack.Count - 1
                If String.Compare(License.LicensePack(iTemp).Type, License.Type, False) = 0 Then
                    FieldCount = iTemp
                ElseIf License.LicensePack(iTemp).IsTrial Then
                    sReliability = License.LicensePack(iTemp).ExtendedProperties.Item("Reliability")
                End If
            Next

            PrepareActivation(License, sReliability, GetDataSetValue(_dataSet, Routines.DataSetField.LicenseeName))

            ' OnLicenseActivated is the completion callback. It reads FieldCount to decide where
            ' the activated license goes in the rewritten pack.
            holder._activation = New ActivateLicenseAsync(Nothing, AddressOf OnLicenseActivated)
            holder._activation.License = License
            holder._activation.Keys = GetMachineProfile().Hash.ToString() & NativeIntFactory.GetString(1433)
            holder._activation.ProfileHash = GetProfileHash().ToString()
            Trace.TraceInformation(NativeIntFactory.GetString(1434))
            ' The activation runs on a thread-pool thread, so this method returns before any
            ' result exists.
            ThreadPool.QueueUserWorkItem(AddressOf holder.InvokeActivation, False)
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles the end of background activation, possibly off the UI thread. On success it rewrites
    ''' the license pack at its existing location, with the activated license in place of the entry
    ''' at FieldCount, and replaces License. It then either locks the cards for an empty serial
    ''' number or revalidates silently.
    ''' </summary>
    Private Sub OnLicenseActivated(ByVal Sender As Object, ByVal Result As Xheo.Licensing.ExtendedLicense)
        Trace.TraceInformation(NativeIntFactory.GetString(1435))
        Dim ar As Xheo.Licensing.ActivateLicenseAsync
        Dim Success As Boolean = True
        ar = DirectCast(Sender, Xheo.Licensing.ActivateLicenseAsync)

        'Check to see if the call is done and that there were no exceptions
        If ar.Done AndAlso ar.AnyExceptions = False Then
            Trace.TraceInformation(NativeIntFactory.GetString(1436))
            Dim l As Xheo.Licensing.ExtendedLicense = ar.Result

            'Write out the license file formerly loaded
            If Not l Is Nothing AndAlso Not License Is Nothing Then
                Dim ep As New ExtendedLicensePack
                Dim F As Integer

                ' Example: with three pack entries and FieldCount = 1, the new pack holds entry 0,
                ' then the activated license, then entry 2. A negative FieldCount writes a pack
                ' containing only Result.
                If FieldCount >= 0 Then
                    For F = 0 To License.LicensePack.Count - 1
                        If F = FieldCount Then
                            ep.Add(l)
                        Else
                            ep.Add(License.LicensePack(F))
                        End If
                    Next
                Else
                    ep.Add(Result)
                End If

                Try
                    ep.Save(License.LicensePack.Location)
                Catch ex As System.UnauthorizedAccessException
                    ' A denied write is only traced. Success becomes False so validation is
                    ' skipped, though License is still replaced below.
                    Trace.TraceWarning(NativeIntFactory.GetString(1437) & ex.Message)
                    Success = False
                End Try

                License = l

                If Len(License.SerialNumber) = 0 Then
                    Trace.TraceInformation(NativeIntFactory.GetString(1438))

                    IsLocked = True
                    DesignCard.Locked = IsLocked

                    ' Off the UI thread the work goes through Invoke; on it, the card is redrawn
                    ' directly.
                    If DesignCard.InvokeRequired Then
                        DesignCard.Invoke(New MethodInvoker(AddressOf SubscribeEvents))
                    Else
                        DesignCard.Refresh()
                    End If

                    PrintCard.Locked = IsLocked

                    If PrintCard.InvokeRequired Then
                        PrintCard.Invoke(New MethodInvoker(AddressOf UnsubscribeEvents))
                    Else
                        PrintCard.Refresh()
                    End If
                    ' Returning here skips the final ValidateLicense call for a locked license.
                    Return
                End If
            End If
        Else
            ' Unfinished or failed activation leaves License unchanged. Success stays True, so the
            ' existing license is still validated below.
            Trace.TraceError(NativeIntFactory.GetString(1439))
        End If

        If Success Then
            Trace.TraceInformation(NativeIntFactory.GetString(1440))
            ValidateLicense(License, False)
        End If

    End Sub

    ''' <summary>
    ''' Refreshes the given control synchronously and always reports True.
    ''' </summary>
    Private Function RefreshControl(ByVal control As System.Windows.Forms.Control) As Boolean
        control.Refresh()
        Return True
    End Function

End Class
