' Creates, edits and deletes the template shown on the primary card, and rebuilds the records grid
' columns from the data set. Each command runs through the delegates on Host and reads and writes
' four objects: the primary and secondary cards and the main and preview document cards. Create,
' edit and delete all end with the same refresh steps. Those steps load the main card fields, load
' the preview card fields, bind the preview card and remove five named fields from it, so the five
' names must stay the same in all three commands. RebuildColumns clears the secondary card,
' rebuilds the records grid columns, refills its rows from a data table and reselects the record
' that was selected before. ColumnPositionChanged is attached to every rebuilt column and marks
' the form changed only when no two columns share a position.
Imports System.Runtime.InteropServices
Imports WeldeVik.Controls

Partial Public Class EspressoForm
    Inherits Form


    ''' <summary>
    ''' Asks for a new template in an AddTemplate dialog and, on OK, makes it the primary card's
    ''' template. After OK the name is checked against existing files and the old template is
    ''' reopened. The card is then cleared and renamed, the new template is opened, and both
    ''' document cards are refilled.
    ''' </summary>
    Private Sub CreateNewTemplate()

        ' Variabila pentru aflare rezultat dialg
        Dim DgRez As DialogResult

        ' The dialog is read after ShowDialog returns, so it must stay alive until its name and
        ' layout have been copied to the primary card.
        Dim ADt As New AddTemplate

        ' The dialog opens with an empty name and the Primary layout, whatever the primary card
        ' currently holds.
        Host.ItemHandleSet.SetNameText.Invoke(ADt, "")

        ' Setam tipul fisei ca fiind primar
        Host.CardLayoutSetters.SetLayout.Invoke(ADt, CardLayout.Primary)

        ' Focus goes to the name text box before the dialog is shown, so typing starts in the name
        ' field.
        Host.ProcessHandleSet.FocusControl.Invoke(Host.TemplateDialogControls.GetNameTextBox.Invoke(ADt))

        ' incepem afisarea
        DgRez = Host.DialogShowers.ShowDialog.Invoke(ADt, Me)

        ' Afisam dialogul
        Select Case DgRez
            ' Only OK and Cancel are handled; any other result skips every card change and goes
            ' straight to disposal of the dialog.
            Case DialogResult.OK

                ' Stops before any card is touched when a file for the new name already exists
                ' under TemplateFolder, so an existing template is never overwritten.
                If Host.StringChecks.PathExists.Invoke(Host.FilterBuilder.Concat.Invoke(Routines.TemplateFolder, Host.ModuleHandleSet.GetTemplateName.Invoke(ADt), Host.NativeIntFactory.GetString.Invoke(895))) Then
                    ' The caption here uses string 298, while EditTemplate shows the same message
                    ' 896 under caption 296.
                    Host.MessageBoxes.MsgBoxDefault.Invoke(Host.NativeIntFactory.GetString.Invoke(896), MsgBoxStyle.Information, Host.NativeIntFactory.GetString.Invoke(298))
                    Exit Sub
                End If

                ' The wait cursor set here is reset to the default only at the end of this OK
                ' branch, after the preview fields are removed.
                Host.ContextRestorers.SetCurrentCursor.Invoke(Host.ContextProviders.GetWaitCursor.Invoke())

                ' AndAlso keeps GetLength from running on a Nothing name. The old template is
                ' reopened only when the primary card reports it loaded and its name is non-empty,
                ' and this happens before ClearCard empties the card.
                If Host.ProcessHandleSet.IsTemplateLoaded.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) AndAlso Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) IsNot Nothing AndAlso Host.ApiHandleSet.GetLength.Invoke(Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) > 0 Then
                    Host.ItemHandleSet.OpenTemplate.Invoke(Me, Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)))
                End If

                ' Clearing first means the name and layout set next start from an empty card
                ' instead of being added to the previous template's contents.
                Host.ComponentServices.ClearCard.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))
                ' setam numele fisei
                Host.TextSetters.SetCardName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), Host.TextGetters.GetName.Invoke(ADt))
                ' setam tipul fisei
                Host.CardLayoutSetters.SetCardLayout.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), Host.LayoutModeProvider.GetLayout.Invoke(ADt))

                ' With valid layout info the edit and delete items are hidden and the new item is
                ' checked; otherwise edit and delete are shown and the new item's check state is
                ' left unchanged.
                If Host.ProcessHandleSet.IsValid.Invoke(Host.LayoutInfoAccessor.GetLayoutInfo.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) Then
                    Host.WindowHandleSet.SetVisible.Invoke(Host.FormControls.GetEditTemplateItem.Invoke(Me), False)
                    Host.WindowHandleSet.SetVisible.Invoke(Host.FormControls.GetDeleteTemplateItem.Invoke(Me), False)
                    Host.WindowHandleSet.SetChecked.Invoke(Host.FormControls.GetNewTemplateItem.Invoke(Me), True)
                Else
                    Host.WindowHandleSet.SetVisible.Invoke(Host.FormControls.GetEditTemplateItem.Invoke(Me), True)
                    Host.WindowHandleSet.SetVisible.Invoke(Host.FormControls.GetDeleteTemplateItem.Invoke(Me), True)
                End If

                ' A card disabled by DeleteTemplate is enabled again here, so a new template can
                ' follow a deletion.
                If Not Host.ProcessHandleSet.IsEnabled.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) Then
                    Host.WindowHandleSet.SetEnabled.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), True)
                End If

                ' ResetForm runs before OpenTemplate, so the new template name is opened on a
                ' reset form.
                Host.ComponentServices.ResetForm.Invoke(Me)
                Host.ItemHandleSet.OpenTemplate.Invoke(Me, Host.ModuleHandleSet.GetTemplateName.Invoke(ADt))

                Try
                    ' An exception from loading the main card fields is swallowed. The Finally
                    ' still assigns the new template name to the main card, so the preview steps
                    ' below always run with that name in place.
                    Host.CardBuilder.LoadCardFields.Invoke(Me, Host.DocumentAccessor.GetMainCard.Invoke(Me), True, True)

                Catch
                Finally
                    Host.ItemHandleSet.SetControlTemplate.Invoke(Host.DocumentAccessor.GetMainCard.Invoke(Me), Host.ModuleHandleSet.GetTemplateName.Invoke(ADt))
                End Try

                ' The preview card loads with both flags False and the main card with True, True;
                ' EditTemplate and DeleteTemplate use the same pair.
                Host.CardBuilder.LoadCardFields.Invoke(Me, Host.DocumentAccessor.GetPreviewCard.Invoke(Me), False, False)

                Host.ComboBoxFactory.BindCard.Invoke(Me, Host.DocumentAccessor.GetPreviewCard.Invoke(Me))
                ' The five fields named by strings 711, 792, 794, 798 and 801 are removed from the
                ' preview card after binding. EditTemplate and DeleteTemplate remove the same
                ' five, so a change to this list belongs in all three.
                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(711))
                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(792))
                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(794))
                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(798))
                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(801))

                Host.ContextRestorers.SetCurrentCursor.Invoke(Host.ContextProviders.GetDefaultCursor.Invoke())

            Case DialogResult.Cancel
                ' Cancel returns at once and leaves every card as it was.
                Exit Sub

        End Select

        ' eliberam memoria
        Host.ComponentServices.DisposeObject.Invoke(ADt)
        ' Reached after OK, or after any result other than OK and Cancel.
        ADt = Nothing

    End Sub

    ''' <summary>
    ''' Edits the primary card's template. When the dialog returns OK with a non-empty name that
    ''' differs from the current one, the card is renamed and reloaded under that name. Otherwise
    ''' only message 898 is shown. Exceptions are passed to Routines.ShowError.
    ''' </summary>
    Private Sub EditTemplate()

        ' Daca nu sunt fise modele iesim
        If Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) Is Nothing OrElse Host.ApiHandleSet.GetLength.Invoke(Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))) = 0 Then
            ' With no template name on the primary card there is nothing to edit, so the method
            ' returns before any dialog is created; the caption is the product name.
            Host.MessageBoxes.MsgBoxDefault.Invoke(Host.NativeIntFactory.GetString.Invoke(897), MsgBoxStyle.Information, Host.AppEnvironment.GetProductName.Invoke())
            Exit Sub
        End If

        ' Variabila pentru aflare rezultat dialg
        Dim DgRez As DialogResult

        Dim ADt As New AddTemplate

        Try
            ' Setam titlul formei
            Host.ItemHandleSet.SetCaption.Invoke(ADt, Host.NativeIntFactory.GetString.Invoke(296))

            ' Only the file name text is cleared. Layout and description are filled from the
            ' primary card, so the dialog opens on the current values.
            Host.ItemHandleSet.SetFileNameText.Invoke(ADt, "")

            Host.CardLayoutSetters.SetLayout.Invoke(ADt, Host.LayoutModeProvider.GetCardLayout.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)))

            Host.TextSetters.SetTemplateDescription.Invoke(ADt, Host.TextGetters.GetDescription.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)))
            ' incepem afisarea
            DgRez = Host.DialogShowers.ShowDialog.Invoke(ADt, Me)

            ' Afisam dialogul
            Select Case DgRez
                Case DialogResult.OK

                    ' The rename block runs only for a non-empty name that differs from the card's
                    ' current template name. Example: current "A", dialog "A" skips the block and
                    ' shows 898; dialog "B" renames.
                    Dim TemFnFil As String = Host.ModuleHandleSet.GetTemplateName.Invoke(ADt)

                    If Host.ApiHandleSet.GetLength.Invoke(TemFnFil) > 0 AndAlso TemFnFil <> Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) Then

                        ' The new name is checked with the same path rule as CreateNewTemplate.
                        ' Leaving here still runs the outer Finally, which disposes the dialog.
                        If Host.StringChecks.PathExists.Invoke(Host.FilterBuilder.Concat.Invoke(Routines.TemplateFolder, TemFnFil, Host.NativeIntFactory.GetString.Invoke(895))) Then
                            Host.MessageBoxes.MsgBoxDefault.Invoke(Host.NativeIntFactory.GetString.Invoke(896), MsgBoxStyle.Information, Host.NativeIntFactory.GetString.Invoke(296))
                            Exit Sub
                        End If

                        ' The Exit Sub at the end of this Try still runs the Finally below. So the
                        ' main and preview cards are refreshed after a successful rename, and also
                        ' when loading throws, before the exception reaches the outer Catch.
                        Try
                            Host.ContextRestorers.SetCurrentCursor.Invoke(Host.ContextProviders.GetWaitCursor.Invoke())

                            Dim card As CardCtl
                            Dim cardName As String

                            ' A loaded template is first reloaded and refreshed under its current
                            ' name, before the card is renamed.
                            If Host.ProcessHandleSet.IsTemplateLoaded.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) Then
                                cardName = Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))
                                card = Host.CardLocator.GetPrimaryCard.Invoke(Me)
                                Host.CardLoader.LoadCard.Invoke(Me, cardName, card)
                                Host.FormRefresher.RefreshCard.Invoke(Me, card)
                            End If

                            ' Name and layout come from the dialog and are set before the template
                            ' switch, so the second load runs with both already in place.
                            Host.TextSetters.SetCardName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), Host.TextGetters.GetName.Invoke(ADt))
                            ' setam tipul fisei
                            Host.CardLayoutSetters.SetCardLayout.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), Host.LayoutModeProvider.GetLayout.Invoke(ADt))

                            ' The card's template is switched to TemFnFil before the second
                            ' LoadCard, so that load reads the card under the new name.
                            Host.ItemHandleSet.SetCardTemplate.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), TemFnFil)

                            cardName = TemFnFil
                            card = Host.CardLocator.GetPrimaryCard.Invoke(Me)
                            Host.CardLoader.LoadCard.Invoke(Me, cardName, card)
                            Host.FormRefresher.RefreshCard.Invoke(Me, card)

                            ' Returning here skips the message 898 below, so that message appears
                            ' only when the rename block was not entered.
                            Exit Sub
                        Finally
                            Try
                                Host.CardBuilder.LoadCardFields.Invoke(Me, Host.DocumentAccessor.GetMainCard.Invoke(Me), True, True)

                                Host.CardBuilder.LoadCardFields.Invoke(Me, Host.DocumentAccessor.GetPreviewCard.Invoke(Me), False, False)

                                Host.ComboBoxFactory.BindCard.Invoke(Me, Host.DocumentAccessor.GetPreviewCard.Invoke(Me))
                                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(711))
                                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(792))
                                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(794))
                                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(798))
                                Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(801))

                                ' The main card gets the new name only after the preview card is
                                ' refreshed. In CreateNewTemplate it is set before the preview
                                ' load.
                                Host.ItemHandleSet.SetControlTemplate.Invoke(Host.DocumentAccessor.GetMainCard.Invoke(Me), TemFnFil)
                            Finally
                                ' The inner Finally restores the default cursor even when a field
                                ' reload throws.
                                Host.ContextRestorers.SetCurrentCursor.Invoke(Host.ContextProviders.GetDefaultCursor.Invoke())
                            End Try
                        End Try

                    End If

                    ' Reached after OK only when the name was empty or unchanged.
                    Host.MessageBoxes.MsgBoxDefault.Invoke(Host.NativeIntFactory.GetString.Invoke(898), MsgBoxStyle.Information, Host.NativeIntFactory.GetString.Invoke(296))
            End Select


        Catch exc As System.Exception
            Routines.ShowError(exc, True, False, True)
        Finally
            ' The dialog is disposed on every path, including Exit Sub and shown exceptions.
            If ADt IsNot Nothing Then
                Host.ComponentServices.DisposeObject.Invoke(ADt)
                ADt = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' stergerea unei fise
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub DeleteTemplate()

        ' Deletes only when the main card has a non-empty control template name and the user
        ' answers Yes; AndAlso skips the question when that name is empty. The test reads the main
        ' card's control template name. The question text and the file path use the primary card's
        ' template name, built from string 899, that name and string 900.
        If Host.ApiHandleSet.GetLength.Invoke(Host.ModuleHandleSet.GetControlTemplateName.Invoke(Host.DocumentAccessor.GetMainCard.Invoke(Me))) > 0 _
            AndAlso Host.MessageBoxes.MsgBoxDefault.Invoke(Host.FilterBuilder.Concat.Invoke(Host.NativeIntFactory.GetString.Invoke(899), Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(900)), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Host.NativeIntFactory.GetString.Invoke(901)) = MsgBoxResult.Yes Then

            Dim fn As String = Routines.TemplateFolder

            ' The file to remove is TemplateFolder combined with the primary card's template name.
            fn = Host.StringOps.CombinePath.Invoke(fn, Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)))

            ' RemoveTemplate runs while the primary card still has its template name, which the
            ' comparison below needs before that name is set to Nothing.
            Host.ItemHandleSet.RemoveTemplate.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), fn)

            ' The secondary card is cleared, detached and disabled only when it shows the same
            ' template as the primary card.
            If Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me)) = Host.ModuleHandleSet.GetCardTemplateName.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me)) Then
                Host.ComponentServices.ClearCard.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me))
                Host.ItemHandleSet.SetCardTemplate.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), Nothing)
                Host.WindowHandleSet.SetEnabled.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), False)
            End If

            ' The primary card loses its template and is cleared and disabled, along with the
            ' fields and attributes group boxes. CreateNewTemplate enables the card again.
            Host.ItemHandleSet.SetCardTemplate.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), Nothing)
            Host.ComponentServices.ClearCard.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me))
            Host.WindowHandleSet.SetEnabled.Invoke(Host.CardLocator.GetPrimaryCard.Invoke(Me), False)
            Host.WindowHandleSet.SetEnabled.Invoke(Host.GroupBoxProvider.GetFieldsGroupBox.Invoke(Me), False)
            Host.WindowHandleSet.SetEnabled.Invoke(Host.GroupBoxProvider.GetAttributesGroupBox.Invoke(Me), False)

            ' This comparison must come before the main card's control template is emptied; after
            ' that it would test the preview name against an empty string.
            If Host.ModuleHandleSet.GetControlTemplateName.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)) = Host.ModuleHandleSet.GetControlTemplateName.Invoke(Host.DocumentAccessor.GetMainCard.Invoke(Me)) Then
                Host.ItemHandleSet.SetControlTemplate.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me), "")
            End If

            Host.ItemHandleSet.SetControlTemplate.Invoke(Host.DocumentAccessor.GetMainCard.Invoke(Me), "")

            ' reimprospatam 
            Host.CardBuilder.LoadCardFields.Invoke(Me, Host.DocumentAccessor.GetMainCard.Invoke(Me), True, True)
            ' The refresh runs with the main card's control template name already empty.
            Host.CardBuilder.LoadCardFields.Invoke(Me, Host.DocumentAccessor.GetPreviewCard.Invoke(Me), False, False)

            Host.ComboBoxFactory.BindCard.Invoke(Me, Host.DocumentAccessor.GetPreviewCard.Invoke(Me))
            Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(711))
            Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(792))
            Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(794))
            Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(798))
            Host.FieldRemover.RemoveField.Invoke(Host.DataAccessor.GetFields.Invoke(Host.DocumentAccessor.GetPreviewCard.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(801))
        End If

    End Sub

    ''' <summary>
    ''' Reopens, through OpenTemplate, the template named by the main card's control template name.
    ''' </summary>
    Private Sub RefreshTemplateTitle()
        Host.ItemHandleSet.OpenTemplate.Invoke(Me, Host.ModuleHandleSet.GetControlTemplateName.Invoke(Host.DocumentAccessor.GetMainCard.Invoke(Me)))
    End Sub

    ''' <summary>
    ''' Empties the fields grid and the records grid, then detaches the secondary card from its
    ''' template, clearing it and the values of its two grids. RefreshEditors(Nothing) and
    ''' HookCellEvents(Nothing) each run before their grid's rows are cleared, and only when that
    ''' grid has rows.
    ''' </summary>
    Friend Sub ClearEditors()

        If Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me))) > 0 Then
            RefreshEditors(Nothing)
            Host.ComponentServices.ClearItems.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me)))
        End If

        If Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) > 0 Then
            HookCellEvents(Nothing)
            Host.ComponentServices.ClearItems.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)))
        End If

        ' The template is set to Nothing before ClearCard, the same order RebuildColumns uses.
        Host.ItemHandleSet.SetCardTemplate.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), Nothing)
        Host.ComponentServices.ClearCard.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me))

        Host.ItemHandleSet.SetValue.Invoke(Host.CardGrids.GetFirstGrid.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me)), Nothing)
        Host.ItemHandleSet.SetValue.Invoke(Host.CardGrids.GetSecondGrid.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me)), Nothing)

    End Sub

    ''' <summary>
    ''' refacem proprietatile gridului
    ''' </summary>
    ''' <param name="CdSet"></param>
    ''' <remarks></remarks>
    Friend Sub RebuildColumns(ByVal CdSet As CardCtl)

        ' Rebuilds the records grid: it saves the column widths by name and recreates the columns,
        ' then refills the rows from a data table and restores the earlier selection. dtI and
        ' showProgress are declared outside the Try so the Finally can dispose the table and close
        ' a progress popup that is still open.
        Dim dtI As DataTable = Nothing
        Dim colName As String = Nothing
        Dim dr As DataRow
        Dim dRw() As DataRow
        Dim TbDt As DataTable
        Dim showProgress As Boolean = False
        Try
            Dim widths As Hashtable
            Dim rowIndex As Integer
            Dim selectedIndex As Integer
            Dim selectedId As Integer
            Dim col As Xceed.Grid.Column
            Dim newCol As Xceed.Grid.Column
            Dim addedIndex As Integer

            ' The secondary card and its grids are cleared and the records and find items shown
            ' before any data is read, so this happens even when the method returns early.
            Host.ItemHandleSet.SetCardTemplate.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me), Nothing)
            Host.ComponentServices.ClearCard.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me))
            Host.ItemHandleSet.SetValue.Invoke(Host.CardGrids.GetFirstGrid.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me)), Nothing)
            Host.ItemHandleSet.SetValue.Invoke(Host.CardGrids.GetSecondGrid.Invoke(Host.CardLocator.GetSecondaryCard.Invoke(Me)), Nothing)
            Host.WindowHandleSet.SetVisible.Invoke(Host.FormControls.GetRecordsItem.Invoke(Me), True)
            Host.WindowHandleSet.SetVisible.Invoke(Host.FormControls.GetFindItem.Invoke(Me), True)

            ' dtI supplies the rows that fill the grid. dRw are the rows of table 194 chosen by
            ' SelectRows with strings 790 and 791, and each of them names one grid column.
            dtI = Host.DataSetAccessor.GetTable.Invoke(Host.DataSetAccessor2.GetTables.Invoke(_dataSet), Host.NativeIntFactory.GetString.Invoke(203))

            TbDt = Host.DataSetAccessor.GetTable.Invoke(Host.DataSetAccessor2.GetTables.Invoke(_dataSet), Host.NativeIntFactory.GetString.Invoke(194))

            dRw = Host.DataRowSelector.SelectRows.Invoke(TbDt, Host.NativeIntFactory.GetString.Invoke(790), Host.NativeIntFactory.GetString.Invoke(791))

            ' With no such rows the method returns before the grid's columns or rows are touched.
            If dRw.Length = 0 Then
                Exit Sub
            End If

            ' Widths are keyed by column name, so a column that has the same name after the
            ' rebuild keeps its width. The position handler is detached from each old column, so
            ' clearing and re-adding columns does not run ColumnPositionChanged.
            If Host.ApiHandleSet.GetItemCount.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) > 0 Then
                widths = New Hashtable(Host.ApiHandleSet.GetItemCount.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) - 1)
                For Each col In Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
                    Host.DictionaryWriter.Add.Invoke(widths, Host.ModuleHandleSet.GetColumnName.Invoke(col), Host.ApiHandleSet.GetWidth.Invoke(col))
                    Host.ColumnEvents.RemovePositionChanged.Invoke(col, New EventHandler(AddressOf ColumnPositionChanged))
                Next
            Else
                widths = New Hashtable(0)
            End If

            ' The fields grid is emptied the same way ClearEditors empties it, with its selection
            ' cleared first.
            If Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me))) > 0 Then
                RefreshEditors(Nothing)
                Host.ComponentServices.ClearSelection.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me)))
                Host.ComponentServices.ClearItems.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me)))
            End If

            Host.GridColumnsSetter.SetDataMember.Invoke(Host.ContextAccessor.GetFieldsGrid.Invoke(Me), Nothing)

            ' The selection is kept both as a grid row index and as the value of column 195 in
            ' that row; -1 in both means nothing was selected.
            If Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) >= 1 Then
                selectedIndex = Host.ApiHandleSet.GetRowIndex.Invoke(Host.ListItems.GetItem.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), 0))
                selectedId = Host.EnumConverter.ToInteger.Invoke(Host.EnumeratorCurrent.GetCellValue.Invoke(Host.CellLookups.GetCell.Invoke(Host.GridRowCells.GetCells.Invoke(Host.GridRowLocator.GetRow.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), selectedIndex)), Host.NativeIntFactory.GetString.Invoke(195))))
            Else
                selectedIndex = -1
                selectedId = -1
            End If

            ' Setting the data member and calling BeginInit wraps the column rebuild, which ends
            ' with EndInit and a Nothing data member.
            Host.GridColumnsSetter.SetDataMember.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me), Host.NativeIntFactory.GetString.Invoke(716))
            Host.ComponentServices.BeginInit.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))

            If Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) > 0 Then
                HookCellEvents(Nothing)
                Host.ComponentServices.ClearSelection.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)))
                Host.ComponentServices.ClearItems.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)))
            End If

            ' Column 195 is added first and made hidden and not groupable; the rows' values in it
            ' are matched against selectedId when the grid is refilled.
            Host.ComponentServices.ClearColumns.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)))
            Host.ColumnAdder.Add.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), New Xceed.Grid.Column(Host.NativeIntFactory.GetString.Invoke(195)))
            Host.WindowHandleSet.SetCanBeGrouped.Invoke(Host.ColumnFinder.GetColumn.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(195)), False)
            Host.WindowHandleSet.SetColumnVisible.Invoke(Host.ColumnFinder.GetColumn.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), Host.NativeIntFactory.GetString.Invoke(195)), False)

            ' The loop runs dRw.Length + 2 times. Example: with 3 schema rows, rowIndex 0 to 2
            ' reads column names from the rows, 3 gives 3 - 2 = 1 and takes string 777, and 4
            ' gives 2 and takes string 902.
            For rowIndex = 0 To dRw.Length + 1
                If rowIndex > dRw.Length - 1 Then
                    Select Case rowIndex - (dRw.Length - 1)
                        Case 1
                            colName = Host.NativeIntFactory.GetString.Invoke(777)
                        Case 2
                            colName = Host.NativeIntFactory.GetString.Invoke(902)
                    End Select
                Else
                    dr = dRw(rowIndex)
                    colName = Host.ModuleHandleSet.ToText.Invoke(Host.CellValueReader.ReadValue.Invoke(dr, Host.NativeIntFactory.GetString.Invoke(196)))
                End If

                Host.ColumnAdder.Add.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), New Xceed.Grid.Column(colName))
                newCol = Host.ColumnFinder.GetColumn.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), colName)
                Host.WindowHandleSet.SetCanBeGrouped.Invoke(newCol, False)

                ' A saved width is restored by name. A new name whose width is 0 gets its fitted
                ' width, and any other new column keeps its default.
                If Host.HashtableAccessor.ContainsKey.Invoke(widths, colName) Then
                    Host.GridRowRemover.SetWidth.Invoke(newCol, Host.EnumConverter.ToInteger.Invoke(Host.DictionaryAccessor.GetItem.Invoke(widths, colName)))
                ElseIf Host.ApiHandleSet.GetWidth.Invoke(newCol) = 0 Then
                    Host.GridRowRemover.SetWidth.Invoke(newCol, Host.ApiHandleSet.GetFittedWidth.Invoke(newCol))
                End If
            Next

            widths = Nothing

            Host.ComponentServices.EndInit.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
            Host.GridColumnsSetter.SetDataMember.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me), Nothing)

            ' Handlers are attached again only after the rebuild has ended, one per column,
            ' including the hidden column.
            For Each col In Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
                Host.ColumnEvents.AddPositionChanged.Invoke(col, New EventHandler(AddressOf ColumnPositionChanged))
            Next

            rowIndex = 0

            If Host.ApiHandleSet.GetRowCount.Invoke(Host.CountAccessor.GetRows.Invoke(dtI)) > 0 Then

                ' A progress popup is offered only above 1000 rows, and its position is updated
                ' every 100 rows. Example: 2500 rows give 25 updates, at 0, 100, up to 2400.
                If Host.ApiHandleSet.GetRowCount.Invoke(Host.CountAccessor.GetRows.Invoke(dtI)) > 1000 Then
                    showProgress = Host.ProgressDialog.ShowProgress.Invoke(Host.NativeIntFactory.GetString.Invoke(903), Host.ExpressionBuilder.Format.Invoke(Host.NativeIntFactory.GetString.Invoke(807), Host.ExpandableTokenProvider.GetToken.Invoke(PopupProgress.ExpandableToken.Current), Host.ExpandableTokenProvider.GetToken.Invoke(PopupProgress.ExpandableToken.Total)), Host.ApiHandleSet.GetRowCount.Invoke(Host.CountAccessor.GetRows.Invoke(dtI)), PopupProgress.ProgressMode.Normal, False, Me)
                End If

                Host.GridColumnsSetter.SetDataMember.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me), Host.NativeIntFactory.GetString.Invoke(716))
                Host.ComponentServices.BeginInit.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))

                For rowIndex = 0 To Host.ApiHandleSet.GetRowCount.Invoke(Host.CountAccessor.GetRows.Invoke(dtI)) - 1
                    Host.NodeHandleSet.DoEvents.Invoke()

                    If showProgress AndAlso rowIndex Mod 100 = 0 Then
                        Host.ProgressCanceller.UpdateProgress.Invoke(rowIndex, "")
                    End If

                    dr = Host.RowItems.GetRow.Invoke(Host.CountAccessor.GetRows.Invoke(dtI), rowIndex)
                    ' An addedIndex of -1 never becomes the selection.
                    addedIndex = Host.RowMerger.AddRow.Invoke(Me, dr, dRw)

                    ' The saved selection moves to the row whose column 195 value equals
                    ' selectedId; deleted and detached rows are skipped. A matching row that is
                    ' not Unchanged has its changes accepted.
                    If selectedId <> -1 AndAlso addedIndex <> -1 AndAlso Host.RowStates.GetRowState.Invoke(dr) <> DataRowState.Deleted AndAlso Host.RowStates.GetRowState.Invoke(dr) <> DataRowState.Detached AndAlso Host.EnumConverter.ToInteger.Invoke(Host.CellValueReader.ReadValue.Invoke(dr, Host.NativeIntFactory.GetString.Invoke(195))) = selectedId Then
                        selectedIndex = addedIndex
                        If Host.RowStates.GetRowState.Invoke(dr) <> DataRowState.Unchanged Then
                            Host.ComponentServices.AcceptChanges.Invoke(dr)
                        End If
                    End If
                Next

                Host.GridStyleApplier.ApplyStyleSheet.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me), _gridStyleSheet)
                Host.ComponentServices.EndInit.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
                Host.GridColumnsSetter.SetDataMember.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me), Nothing)

                If showProgress Then
                    Host.StringComparer.SetProgressText.Invoke(Host.NativeIntFactory.GetString.Invoke(904), "")
                End If

                ' Changes in dtI are accepted after the fill, once every row has been added.
                Host.ComponentServices.AcceptTableChanges.Invoke(dtI)

                ' Saving happens only with unsaved changes. A failed save sets ExportFailed and
                ' keeps HasUnsavedChanges True; a successful one clears both.
                If HasUnsavedChanges Then
                    ExportFailed = Not Host.DataSetClearer.Save.Invoke(_dataSet)
                    HasUnsavedChanges = ExportFailed
                End If

                If showProgress Then
                    Host.StringChecks.CloseProgress.Invoke("")
                    showProgress = False
                End If
            End If

            ' The status panel shows the grid row count and the table row count through format
            ' 809, and is set even when the table is empty.
            Host.ItemHandleSet.SetStatusText.Invoke(Host.StatusBarAccessor.GetStatusPanel.Invoke(Me), Host.ExpressionBuilder.Format.Invoke(Host.NativeIntFactory.GetString.Invoke(809), Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))), Host.ApiHandleSet.GetRowCount.Invoke(Host.CountAccessor.GetRows.Invoke(dtI))))

            Try
                ' The row is reselected only when the saved index still lies within the grid rows.
                ' It is left alone when it is already selected and the grid Tag is a number equal
                ' to that index. An exception while selecting is swallowed, so it cannot end the
                ' rebuild.
                If selectedIndex > -1 AndAlso Host.ApiHandleSet.GetItemCount.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) > selectedIndex Then
                    If Not (Host.GridRowContainsCheck.Contains.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), Host.GridRowLocator.GetRow.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), selectedIndex)) _
                        AndAlso Host.EnumeratorCurrent.GetTag.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)) IsNot Nothing _
                        AndAlso Host.DateChecks.IsNumber.Invoke(Host.EnumeratorCurrent.GetTag.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) _
                        AndAlso Host.EnumConverter.ToInteger.Invoke(Host.EnumeratorCurrent.GetTag.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))) = selectedIndex) Then

                        Host.ComponentServices.ClearSelection.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)))
                        Host.GridRowInserter.Add.Invoke(Host.GridRowsAccessor2.GetSelectedRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), Host.GridRowLocator.GetRow.Invoke(Host.GridRowsAccessor.GetDataRows.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me)), selectedIndex))
                    End If
                End If
            Catch exc As System.Exception
            End Try

        Catch lerc As System.Exception
            Throw lerc

        Finally

            ' The table is disposed and an open popup closed on every path, including an exception
            ' during the fill.
            If dtI IsNot Nothing Then
                Host.ComponentServices.DisposeTable.Invoke(dtI)
                dtI = Nothing
            End If

            If showProgress Then
                Host.StringChecks.CloseProgress.Invoke("")
                showProgress = False
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Collects the position of every records grid column and returns at the first repeated
    ''' position without marking anything. The form is marked changed only when all positions are
    ''' distinct. Example: positions 0, 1, 1, 2 stop at the third column.
    ''' </summary>
    Private Sub ColumnPositionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim positions As New Hashtable(Host.ApiHandleSet.GetItemCount.Invoke(Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))))
        Dim col As Xceed.Grid.Column

        For Each col In Host.GridColumnsAccessor.GetColumns.Invoke(Host.ContextAccessor.GetRecordsGrid.Invoke(Me))
            If Host.HashtableAccessor.ContainsKey.Invoke(positions, Host.ApiHandleSet.GetColumnPosition.Invoke(col)) Then
                positions = Nothing
                Exit Sub
            End If
            Host.DictionaryWriter.Add.Invoke(positions, Host.ApiHandleSet.GetColumnPosition.Invoke(col), Host.ApiHandleSet.GetColumnPosition.Invoke(col))
        Next

        positions = Nothing
        Host.ComponentServices.MarkFormChanged.Invoke(Me)

    End Sub

End Class
