Option Explicit On 

Imports System.Runtime.InteropServices

Imports WeldeVik.Controls

Partial Public Class EspressoForm
    Inherits Form

#Region " Variabile "

    'these are the constants which require the messages that we have to listen to


#End Region

#Region " Functii & Proceduri Form & Controale "

    ''' <summary>
    ''' Re-applies the stored proportions in a fixed order: DesignCardSplitter, then VariableShapesSplitter against what StaticVariableSplitter leaves,
    ''' then StaticVariableSplitter against what VariableShapesSplitter leaves, then VariableShapesSplitter again if either changed. Each limit reads the
    ''' other pane's current GetSplitPosition, so reordering these steps changes the result.
    ''' </summary>
    Friend Sub RefreshPaneLayout()
        ' Nothing is resized while minimized; the first call after restoring does the work.
        If Host.WindowStateGetter.WindowState.Invoke(Me) = FormWindowState.Minimized Then Return
        If SeparatorSettings Is Nothing Then Return
        ' Same gate as SavePaneSizes: proportions are read only while GetItemCount gives 5 for the table.
        If Host.ApiHandleSet.GetItemCount.Invoke(SeparatorSettings) <> 5 Then Return
        If _isLoading Then Return

        Dim frontVisible As Boolean
        Dim backVisible As Boolean
        Dim newSize As Integer
        Dim changed As Boolean

        ' Captured before SetLayoutSuspended forces both sides to True below; the Finally gives these values
        ' back.
        backVisible = Host.ProcessHandleSet.IsLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me))
        frontVisible = Host.ProcessHandleSet.IsLayoutSuspended.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))
        Try
            Host.ComponentServices.SuspendLayout.Invoke(Me)
            Host.WindowHandleSet.SetUseWaitCursor.Invoke(Me, True)
            IsDropHintShown = True
            newSize = Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me))
            newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me)))
            newSize = Host.pt.Min.Invoke(newSize, Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetDesignCardPanel.Invoke(Me)) - Host.ApiHandleSet.GetMinExtra.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me)) - Host.ApiHandleSet.GetControlWidth.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me)))
            ' SetSplitPosition is called only when the value differs, so an unchanged layout triggers no
            ' resize.
            If Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me)) <> newSize Then Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me), newSize)

            Host.ComponentServices.SuspendLayout.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me))
            Host.ComponentServices.SuspendLayout.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me))

            Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), True)

            ' VariableShapesSplitter is stored as an absolute size, so it is read back with ToInteger rather than
            ' multiplied by a container size.
            newSize = Host.EnumConverter.ToInteger.Invoke(Host.DictionaryAccessor.GetItem.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me))))
            newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)))
            newSize = Host.pt.Min.Invoke(newSize, Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me)) - Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) - Host.ApiHandleSet.GetMinExtra.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)))
            If Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)) <> newSize Then
                Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me), newSize)
                changed = True
                ' If po.Abs of VariableShapesSplitter's GetSplitPosition minus newSize still exceeds 10 after SetSplitPosition, GetSelectedFieldsList gets the
                ' remainder through SetHeight and SetSplitPosition is repeated. Example: GetFieldsPanel GetHeight 900, GetSelectedStaticFieldsList 100, StaticVariableSplitter
                ' 200, VariableShapesSplitter 150 and newSize 300 give GetSelectedFieldsList 900 - 100 - 200 - 150 - 300 = 150.
                If Host.po.Abs.Invoke(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)) - newSize) > 10 Then
                    Host.GridRowRemover.SetHeight.Invoke(Host.aej.GetSelectedFieldsList.Invoke(Me), Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.aej.GetSelectedStaticFieldsList.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)) - newSize)
                    Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me), newSize)
                End If
            End If

            ' StaticVariableSplitter is stored as a fraction of GetFieldsPanel's GetHeight. Example: if pl.ToDouble of the stored value
            ' gives 0.4 and GetHeight is 500, the product is 200 before dgh and the pt limits apply.
            newSize = CInt(Host.MathFunctions.dgh.Invoke(CSng(Host.pl.ToDouble.Invoke(Host.DictionaryAccessor.GetItem.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)))) * Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me)))))
            newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)))
            newSize = Host.pt.Min.Invoke(newSize, Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me)) - Host.ApiHandleSet.GetMinExtra.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) - Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)))
            If Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) <> newSize Then
                Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me), newSize)
                changed = True
                ' Same retry as for VariableShapesSplitter, but with 25 as the limit, and GetSelectedStaticFieldsList gets newSize instead of
                ' GetSelectedFieldsList getting a remainder.
                If Host.po.Abs.Invoke(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) - newSize) > 25 Then
                    Host.GridRowRemover.SetHeight.Invoke(Host.aej.GetSelectedStaticFieldsList.Invoke(Me), newSize)
                    Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me), newSize)
                End If
            End If

            ' A change to either pane alters the room left for the other, so VariableShapesSplitter is sized again.
            ' This time only VariableShapesSplitter's own GetMinExtra is subtracted from GetFieldsPanel's GetHeight.
            If changed Then
                newSize = Host.EnumConverter.ToInteger.Invoke(Host.DictionaryAccessor.GetItem.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me))))
                newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)))
                newSize = Host.pt.Min.Invoke(newSize, Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me)) - Host.ApiHandleSet.GetMinExtra.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)))
                If Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)) <> newSize Then
                    Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me), newSize)
                    If Host.po.Abs.Invoke(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)) - newSize) > 10 Then
                        Host.GridRowRemover.SetHeight.Invoke(Host.aej.GetSelectedFieldsList.Invoke(Me), Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.aej.GetSelectedStaticFieldsList.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)) - newSize)
                        Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me), newSize)
                    End If
                End If

                Host.ComponentServices.InvalidateControl.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me))
            End If

            ' In design mode the back panes keep the sizes OnFormLoad gave them.
            If IsDesignMode = False Then
                Host.ComponentServices.SuspendLayout.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me))
                Host.ComponentServices.SuspendLayout.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me))
                Host.ComponentServices.SuspendLayout.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me))
                Host.ComponentServices.SuspendLayout.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))

                Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), True)

                ' AddData1Splitter is a fraction of GetAddDataPanel's GetControlWidth, and AddData2Splitter is a fraction of what AddData1Splitter leaves.
                ' Example: GetControlWidth 800 and 0.25 for AddData1Splitter give 200; 0.5 for AddData2Splitter of the remaining 600
                ' gives 300. AddData1Splitter must be set first because AddData2Splitter's base reads AddData1Splitter's GetSplitPosition.
                newSize = Host.pt.col.Invoke(CInt(Host.MathFunctions.dgh.Invoke(CSng(Host.pl.ToDouble.Invoke(Host.DictionaryAccessor.GetItem.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me)))) * Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetAddDataPanel.Invoke(Me))))), Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me)))
                If Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me)) <> newSize Then Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me), newSize)

                newSize = Host.pt.col.Invoke(CInt(Host.MathFunctions.dgh.Invoke(CSng(Host.pl.ToDouble.Invoke(Host.DictionaryAccessor.GetItem.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me)))) * (Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetAddDataPanel.Invoke(Me)) - Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me)))))), Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me)))
                If Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me)) <> newSize Then Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me), newSize)

            End If
        Catch ex As Exception
        Finally
            ' Runs whether or not sizing threw. StaticVariableSplitter, VariableShapesSplitter and, outside design mode, AddData1Splitter, GetFieldsGrid, AddData2Splitter
            ' and GetRecordsGrid, all passed to SuspendLayout in the Try, are passed to ResumeLayout here. IsDropHintShown drops
            ' back to False so SavePaneSizes works again. An error here goes to
            ' Routines.ShowError.
            Try
                Host.ComponentServices.ResumeLayout.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me))
                Host.ComponentServices.ResumeLayout.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me))
                Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), frontVisible)
                If IsDesignMode = False Then
                    Host.ComponentServices.ResumeLayout.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me))
                    Host.ComponentServices.ResumeLayout.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me))
                    Host.ComponentServices.ResumeLayout.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me))
                    Host.ComponentServices.InvalidateWithChildren.Invoke(Me)
                    Host.ComponentServices.ResumeLayout.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
                    Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), backVisible)
                End If
                Host.WindowHandleSet.ResumeLayout.Invoke(Me, True)
                Host.WindowHandleSet.SetUseWaitCursor.Invoke(Me, False)
                IsDropHintShown = False
            Catch ex As Exception
                Routines.ShowError(ex, True, True, True)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Stores sizes under the same GetControlName keys RefreshPaneLayout reads. Nothing is saved while
    ''' IsDropHintShown is set, in design mode, while loading, or unless GetItemCount gives 5, so sizes set
    ''' by code here are never recorded.
    ''' </summary>
    Private Sub SavePaneSizes()
        If Not IsDropHintShown AndAlso Not IsDesignMode AndAlso SeparatorSettings IsNot Nothing AndAlso Host.ApiHandleSet.GetItemCount.Invoke(SeparatorSettings) = 5 AndAlso Not _isLoading Then
            ' These divisions are Double, so a zero container stores Infinity or NaN instead of
            ' throwing, and RefreshPaneLayout reads that back.
            Host.DictionaryWriter.SetValue.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me)), CDbl(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.DesignCardSplitter.Invoke(Me))) / CDbl(Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetDesignCardPanel.Invoke(Me))))
            Host.DictionaryWriter.SetValue.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me)), CDbl(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.StaticVariableSplitter.Invoke(Me))) / CDbl(Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFieldsPanel.Invoke(Me))))
            Host.DictionaryWriter.SetValue.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)), Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.VariableShapesSplitter.Invoke(Me)))
            If Not IsDesignMode Then
                Host.DictionaryWriter.SetValue.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me)), CDbl(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me))) / CDbl(Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetAddDataPanel.Invoke(Me))))
                ' AddData2Splitter is stored against GetAddDataPanel's GetControlWidth minus AddData1Splitter's GetSplitPosition, the same base RefreshPaneLayout
                ' rebuilds it from.
                Host.DictionaryWriter.SetValue.Invoke(SeparatorSettings, Host.ModuleHandleSet.GetControlName.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me)), CDbl(Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me))) / CDbl(Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetAddDataPanel.Invoke(Me)) - Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me))))
            End If
        End If

        ' Called whether or not anything was saved.
        Host.ComponentServices.InvalidateWithChildren.Invoke(Me)

    End Sub

    ''' <summary>
    ''' Toggles design mode on each call. Entering hides NewCardHolderButton, GetPrintViewBox, PrintButton, GetDeleteButton, GetAcquireButton and GetBrowseButton and gives
    ''' AddData1Splitter the whole GetControlWidth of GetCardTabs; leaving puts back what entering recorded. IsDropHintShown stays
    ''' True in between so SavePaneSizes ignores the sizes set here.
    ''' </summary>
    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs)
        SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        ' 0 means not captured yet, so a real value of 0 is read again on every call.
        If _savedX = 0 Then _savedX = Host.ApiHandleSet.GetMinSize.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me))
        If _pageIndex = 0 Then _pageIndex = Host.ApiHandleSet.GetMinExtra.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me))

        Try

            Host.ComponentServices.SuspendLayout.Invoke(Me)

            IsDropHintShown = True

            If IsDesignMode = False Then

                Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), True)

                ' AddData2Splitter's and AddData1Splitter's current GetSplitPosition go to SetTag here; the Else branch sets their GetSplitPosition from
                ' GetTag through ToInteger.
                Host.GridColumnsSetter.SetTag.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me), Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me)))
                Host.GridColumnsSetter.SetTag.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me), Host.ApiHandleSet.GetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me)))

                Host.GridRowRemover.SetMinSize.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me), 0)
                Host.GridRowRemover.SetMinExtra.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me), 0)
                Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me), 0)
                Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me), Host.ApiHandleSet.GetControlWidth.Invoke(Host.TabControlProvider.GetCardTabs.Invoke(Me)))

                Host.ItemHandleSet.SetText.Invoke(Host.ValueHandleSet.DataViewButton.Invoke(Me), Host.NativeIntFactory.bch.Invoke(713))

                IsDesignMode = True

                Host.WindowHandleSet.SetControlVisible.Invoke(Host.ValueHandleSet.NewCardHolderButton.Invoke(Me), False)
                Host.WindowHandleSet.SetControlVisible.Invoke(Host.GroupBoxProvider.GetPrintViewBox.Invoke(Me), False)
                ' PrintButton's IsOwnVisible goes to SetTag before SetControlVisible gets False for it. Leaving design mode, SetControlVisible
                ' gets ToBoolean of GetTag instead, and GetDeleteButton, GetAcquireButton and GetBrowseButton follow PrintButton's IsOwnVisible.
                Host.GridColumnsSetter.SetTag.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me), Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me)))
                Host.WindowHandleSet.SetControlVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me), False)

                Host.WindowHandleSet.SetObjectVisible.Invoke(Host.ControlRegistry.GetDeleteButton.Invoke(Me), False)
                Host.WindowHandleSet.SetObjectVisible.Invoke(Host.ControlRegistry.GetAcquireButton.Invoke(Me), False)
                Host.WindowHandleSet.SetObjectVisible.Invoke(Host.ControlRegistry.GetBrowseButton.Invoke(Me), False)

            Else

                ' AddData1Splitter and AddData2Splitter get their GetSplitPosition back before SetMinSize and SetMinExtra receive _savedX and
                ' _pageIndex.
                Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me), Host.EnumConverter.ToInteger.Invoke(Host.EnumeratorCurrent.GetTag.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me))))
                Host.GridRowRemover.SetSplitPosition.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me), Host.EnumConverter.ToInteger.Invoke(Host.EnumeratorCurrent.GetTag.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me))))

                Host.GridRowRemover.SetMinSize.Invoke(Host.ViewModelAccessor.AddData2Splitter.Invoke(Me), _savedX)
                Host.GridRowRemover.SetMinExtra.Invoke(Host.ViewModelAccessor.AddData1Splitter.Invoke(Me), _pageIndex)

                Host.ItemHandleSet.SetText.Invoke(Host.ValueHandleSet.DataViewButton.Invoke(Me), Host.NativeIntFactory.bch.Invoke(339))

                IsDesignMode = False

                Host.WindowHandleSet.SetControlVisible.Invoke(Host.ValueHandleSet.NewCardHolderButton.Invoke(Me), True)
                Host.WindowHandleSet.SetControlVisible.Invoke(Host.GroupBoxProvider.GetPrintViewBox.Invoke(Me), True)
                Host.WindowHandleSet.SetControlVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me), Host.DateChecks.ToBoolean.Invoke(Host.EnumeratorCurrent.GetTag.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me))))
                Host.WindowHandleSet.SetObjectVisible.Invoke(Host.ControlRegistry.GetDeleteButton.Invoke(Me), Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me)))
                Host.WindowHandleSet.SetObjectVisible.Invoke(Host.ControlRegistry.GetAcquireButton.Invoke(Me), Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me)))
                Host.WindowHandleSet.SetObjectVisible.Invoke(Host.ControlRegistry.GetBrowseButton.Invoke(Me), Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me)))

                Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), False)

            End If

        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        Finally

            ' Reset in Finally, so a failed toggle does not leave SavePaneSizes blocked.
            IsDropHintShown = False
            Host.WindowHandleSet.ResumeLayout.Invoke(Me, True)
        End Try

    End Sub

    ''' <summary>
    ''' Positions GetFrontBackgroundBox and GetBackBackgroundBox only while GetCardTabs's GetSelectedTabIndex is 1. IsHeaderMeasureDue is set to True here
    ''' and left that way.
    ''' </summary>
    Private Sub ArrangePanels()
        Try
            IsHeaderMeasureDue = True

            If Host.ApiHandleSet.GetSelectedTabIndex.Invoke(Host.TabControlProvider.GetCardTabs.Invoke(Me)) = 1 Then

                ' Map view with too little height splits GetDesignCenterPanel's GetHeight between both boxes, keeping 50
                ' back. Example: GetHeight 350 and AcquireCount 200: 350 < 450, so SetHeight gets (350 - 50) \
                ' 2 = 150 for each box, SetTop gets 10 for GetFrontBackgroundBox and 350 - 150 - 10 = 190 for GetBackBackgroundBox. \
                ' truncates, so an odd remainder loses one pixel.
                If Host.ph.GetViewMode.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = ViewMode.ViewModeMap AndAlso Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetDesignCenterPanel.Invoke(Me)) < AcquireCount + AcquireCount + 50 Then
                    Host.GridRowRemover.SetHeight.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me), (Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetDesignCenterPanel.Invoke(Me)) - 50) \ 2)
                    Host.GridRowRemover.SetTop.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me), 10)

                    Host.GridRowRemover.SetHeight.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me), (Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetDesignCenterPanel.Invoke(Me)) - 50) \ 2)
                    Host.GridRowRemover.SetTop.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me), Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetDesignCenterPanel.Invoke(Me)) - Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me)) - 10)

                ElseIf Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me)) < AcquireCount OrElse Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me)) < AcquireCount Then
                    ' Otherwise both boxes get AcquireCount through SetHeight whenever either one's GetHeight
                    ' is below it.
                    Host.GridRowRemover.SetHeight.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me), AcquireCount)
                    Host.GridRowRemover.SetHeight.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me), AcquireCount)

                End If

                ' Portrait map view ends GetBackBackgroundBox level with GetParent and places GetFrontBackgroundBox 25 above GetBackBackgroundBox. Every
                ' other case ends GetFrontBackgroundBox level with AsControl and GetBackBackgroundBox level with GetParent.
                If Host.LayoutModeProvider.GetCardLayout.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = CardLayout.CardLayoutPortrait AndAlso Host.ph.GetViewMode.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = ViewMode.ViewModeMap Then
                    Host.GridRowRemover.SetTop.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me), Host.ApiHandleSet.GetTop.Invoke(Host.yp.GetParent.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) + Host.ApiHandleSet.GetHeight.Invoke(Host.yp.GetParent.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) - Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me)))
                    Host.GridRowRemover.SetTop.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me), Host.ApiHandleSet.GetTop.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me)) - 25 - Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me)))
                Else
                    Host.GridRowRemover.SetTop.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me), Host.ApiHandleSet.GetTop.Invoke(Host.yp.AsControl.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) + Host.ApiHandleSet.GetHeight.Invoke(Host.yp.AsControl.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) - Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me)))
                    Host.GridRowRemover.SetTop.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me), Host.ApiHandleSet.GetTop.Invoke(Host.yp.GetParent.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) + Host.ApiHandleSet.GetHeight.Invoke(Host.yp.GetParent.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) - Host.ApiHandleSet.GetHeight.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me)))
                End If

                ' AndAlso short-circuits, so ehk is never called on a Nothing GetCardBackground.
                Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me).Visible = Host.ProcessHandleSet.IsVisible.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) AndAlso (Host.ph.GetViewMode.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = ViewMode.ViewModeCardModify OrElse _
                           Host.ph.GetViewMode.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = ViewMode.ViewModeMap) AndAlso (Host.ModuleHandleSet.GetCardBackground.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.ModuleHandleSet.GetCardBackground.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) > 0)
                Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me).Visible = Host.ProcessHandleSet.IsVisible.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) AndAlso (Host.ph.GetViewMode.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = ViewMode.ViewModeCardExpress OrElse _
                           Host.ph.GetViewMode.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) = ViewMode.ViewModeMap) AndAlso (Host.ModuleHandleSet.GetCardBackground.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.ModuleHandleSet.GetCardBackground.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) > 0)


                Host.ComponentServices.InvalidateControl.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me))
                Host.ComponentServices.InvalidateControl.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me))
            End If

        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try

    End Sub

    Private Sub DrawRotatedTitles()
        If Host.ProcessHandleSet.IsVisible.Invoke(Host.GroupBoxProvider.GetFrontBackgroundBox.Invoke(Me)) Then

            Dim title As String = Host.NativeIntFactory.bch.Invoke(714)
            Dim textSize As SizeF
            Dim textFont As Font
            Dim titleGraphics As Graphics = Host.GraphicsGetter.CreateGraphics.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me))
            textFont = New Font(Host.rf.GetFont.Invoke(Me), FontStyle.Bold)
            textSize = Host.TextMeasurer.MeasureString.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            ' The bold font shrinks one point at a time until the measured vertical height fits.
            ' Font rejects a size of zero or less, so a target too short for any size ends in an
            ' exception.
            While Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me)) < textSize.Height
                textFont = New Font(Host.FontFactory.GetFontFamily.Invoke(textFont), Host.FontSizeGetter.GetFontSize.Invoke(textFont) - 1.0F, FontStyle.Bold)
                textSize = Host.TextMeasurer.MeasureString.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            End While
            ' (GetControlWidth - width) / 2 and (GetHeight - height) / 2 are Single, so the offset can be
            ' fractional, and negative when the text is wider than the target.
            Host.TextDrawer.DrawString.Invoke(titleGraphics, title, textFont, Host.LayoutAccessor.ControlTextBrush.Invoke(), (Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me)) - textSize.Width) / 2.0F, (Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me)) - textSize.Height) / 2.0F, New StringFormat(StringFormatFlags.DirectionVertical))
            Host.ComponentServices.DisposeGraphics.Invoke(titleGraphics)
            titleGraphics = Nothing
        End If

        If Host.ProcessHandleSet.IsVisible.Invoke(Host.GroupBoxProvider.GetBackBackgroundBox.Invoke(Me)) Then

            Dim title As String = Host.NativeIntFactory.bch.Invoke(714)
            Dim textSize As SizeF
            Dim textFont As Font
            Dim titleGraphics As Graphics = Host.GraphicsGetter.CreateGraphics.Invoke(Host.ClientAreaGetter.GetBackBackgroundPanel.Invoke(Me))
            textFont = New Font(Host.rf.GetFont.Invoke(Me), FontStyle.Bold)
            textSize = Host.TextMeasurer.MeasureString.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            While Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me)) < textSize.Height
                textFont = New Font(Host.FontFactory.GetFontFamily.Invoke(textFont), Host.FontSizeGetter.GetFontSize.Invoke(textFont) - 1.0F, FontStyle.Bold)
                textSize = Host.TextMeasurer.MeasureString.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            End While
            Host.TextDrawer.DrawString.Invoke(titleGraphics, title, textFont, Host.LayoutAccessor.ControlTextBrush.Invoke(), (Host.ApiHandleSet.GetControlWidth.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me)) - textSize.Width) / 2.0F, (Host.ApiHandleSet.GetHeight.Invoke(Host.ClientAreaGetter.GetFrontBackgroundPanel.Invoke(Me)) - textSize.Height) / 2.0F, New StringFormat(StringFormatFlags.DirectionVertical))
            Host.ComponentServices.DisposeGraphics.Invoke(titleGraphics)
            titleGraphics = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Acts only when a flag changes, although it runs on every idle. With no flag set and neither
    ''' loading nor splash shown, it calls SetLayoutSuspended with True for the current side and sets IsBackSide,
    ''' which WndProc waits for. A pending IsFrontSide is consumed here with a single RefreshPaneLayout.
    ''' </summary>
    Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsBackSide AndAlso Not IsFrontSide AndAlso Not _isLoading AndAlso Not IsSplashShown Then

            ' 1 maps to GetPrimaryCard and 2 to GetSecondaryCard, the same mapping WndProc uses to undo this.
            Select Case Host.ApiHandleSet.GetSelectedTabIndex.Invoke(Host.TabControlProvider.GetCardTabs.Invoke(Me))
                Case 1
                    Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), True)
                Case 2
                    Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), True)
            End Select

            IsBackSide = True

        ElseIf IsFrontSide Then
            IsFrontSide = False
            Host.ComponentServices.RefreshPaneLayout.Invoke(Me)
        End If

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim intWParam As UInteger = Host.ox.ToUInt32.Invoke(m.WParam)

        If m.Msg = WM_EXITSIZEMOVE And IsBackSide Then
            'use exitsizemove only if resize event was triggered
            Host.ErrorReporter.DebugWriteLine.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(715), m.ToString()))

            IsBackSide = False

            Select Case Host.ApiHandleSet.GetSelectedTabIndex.Invoke(Host.TabControlProvider.GetCardTabs.Invoke(Me))
                Case 1
                    Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), False)
                Case 2
                    Host.WindowHandleSet.SetLayoutSuspended.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), False)
            End Select

            Host.ComponentServices.RefreshPaneLayout.Invoke(Me)

        ElseIf m.Msg = WM_SYSCOMMAND And intWParam = &HF020 Then
            ' Minimize, maximize and restore change the size without a modal size loop, so no
            ' WM_EXITSIZEMOVE follows; OnIdle does the follow-up instead.
            IsFrontSide = True

        ElseIf m.Msg = WM_SYSCOMMAND And intWParam = &HF030 Then
            IsFrontSide = True

        ElseIf m.Msg = WM_SYSCOMMAND And intWParam = &HF120 Then
            IsFrontSide = True

        ElseIf m.Msg = WM_NCLBUTTONDBLCLK Then
            ' A double click on the title bar maximizes or restores the window, the same size
            ' change as the commands above.
            IsFrontSide = True

        End If

        ' Every message still reaches the base class; the branches above only set flags and never
        ' consume a message.
        MyBase.WndProc(m)
    End Sub

#End Region

#Region " Functii & Proceduri Form "

    Private Sub Placeholder()
    End Sub

    ''' <summary>
    ''' Active only while GetCardTabs's GetSelectedTabIndex is 2. F, F3 and A pass True to SetHandled; the other shortcuts do not.
    ''' </summary>
    Private Sub HandleShortcuts(ByVal sender As Object, ByVal e As KeyEventArgs)
        If Host.ApiHandleSet.GetSelectedTabIndex.Invoke(Host.TabControlProvider.GetCardTabs.Invoke(Me)) = 2 Then

            If Host.ou.GetKeyCode.Invoke(e) = Keys.F AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                Host.ProcessHandleSet.FocusControl.Invoke(Host.acq.GetFindCardHolderBox.Invoke(Me))

                Host.WindowHandleSet.SetHandled.Invoke(e, True)

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.F3 Then
                Host.ProcessHandleSet.FocusControl.Invoke(Host.acq.GetFindCardHolderBox.Invoke(Me))

                If Host.ComparisonHelper.bel.Invoke(Host.ModuleHandleSet.GetControlText.Invoke(Host.acq.GetFindCardHolderBox.Invoke(Me)), Host.ModuleHandleSet.ToText.Invoke(Host.EnumeratorCurrent.GetTag.Invoke(Host.acq.GetFindCardHolderBox.Invoke(Me))), False) <> 0 Then
                    Host.ComponentServices.ClickButton.Invoke(Host.ValueHandleSet.FindCardHolderButton.Invoke(Me))
                End If

                Host.WindowHandleSet.SetHandled.Invoke(e, True)

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.A AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                Host.ComponentServices.SelectAllRecords.Invoke(Me)
                Host.WindowHandleSet.SetHandled.Invoke(e, True)

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.P AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                If Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.PrintButton.Invoke(Me)) Then Host.ComponentServices.ClickPrint.Invoke(Me)

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.N AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                ' Ctrl+N calls SetAcquireVisible as OnFormLoad does, even when NewCardHolderButton's IsOwnVisible is False
                ' and ClickNewCardHolder is skipped.
                SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                If Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.NewCardHolderButton.Invoke(Me)) Then Host.ComponentServices.ClickNewCardHolder.Invoke(Me)

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.D AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                If Host.ProcessHandleSet.IsOwnVisible.Invoke(Host.ValueHandleSet.DeleteCardHolderButton.Invoke(Me)) Then Host.ComponentServices.CreateRecordFromCopy.Invoke(Me)

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.E AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                Host.ProcessHandleSet.FocusControl.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.T AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                Host.ProcessHandleSet.FocusControl.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
                Host.ComponentServices.ClearSelection.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)))
                Host.GridRowInserter.Add.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), Host.GridRowLocator.GetRow.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), 0))

            ElseIf Host.ou.GetKeyCode.Invoke(e) = Keys.I AndAlso Host.ou.GetModifiers.Invoke(e) = Keys.Control Then
                Host.ComponentServices.RunImportWizard.Invoke(Me)

            End If
        End If
    End Sub

#End Region

End Class
