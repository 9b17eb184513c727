' Prints the grid's records on card designs in two ways: card by card through
' SelectAndPreviewPrintForm, or as a laid-out batch configured in an NUpWizard. PrintCards handles
' one selected record directly. For several, it walks the selection in sorted order, keeps one
' CardCtl per design name and fills it from each record in turn. ShowPrintWizard builds
' CurrentCard from the chosen template and gathers the rows to print. It then sets PrintRows,
' RowCount, CardsPerPage and TotalPages before attaching the BeginPrint and PrintPage handlers and
' calling Print. Both stop unless Config.CheckRegistration passes, and both set Printed and
' PrintDate on the printed Records rows before calling SaveData.
Option Strict On
Option Explicit On 

Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Text

Imports WeldeVik.Controls

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region "Print Functions"


    ''' <summary>
    ''' doPreview only shapes the first print call: in a batch it is switched off after the first
    ''' card succeeds, so the remaining records go out without another dialog.
    ''' </summary>
    Private Sub PrintCards(ByVal doPreview As Boolean)
        ' Records whether the progress popup is open, so the Finally block closes it only when
        ' needed; it is reset after the normal close so the popup is not closed twice.
        Dim popupProgressMade As Boolean
        ' Declared outside the loops because it carries the current design from one record to the
        ' next and is reused by the disposal loop.
        Dim card As CardCtl = Nothing

        If Not Config.CheckRegistration Then
            Trace.TraceWarning("Printing is not available.")
            Return
        End If

        Dim print As PrintDocument = Nothing
        Try
            Dim previewClosed As Nullable(Of Boolean) = Nothing
            ' The single-record path needs exactly one selected row and a current card with a
            ' non-empty design name; any other single selection falls through to the explanatory
            ' Else branch.
            If TableRecords.SelectedRows.Count = 1 AndAlso Me.GetCurrentCard.CardName IsNot Nothing AndAlso Me.GetCurrentCard.CardName.Length > 0 Then
                If SelectAndPreviewPrintForm(Me.GetCurrentCard, Me.ApplicationSettings.ShowCardPanelOnPrintPreview, False, doPreview, previewClosed, print) Then

                    ' After a preview, a clone of the chosen printer settings is stored on the
                    ' card, so disposing print in Finally leaves it intact; Copies is reset to 1
                    ' so the stored settings do not repeat copies.
                    If doPreview AndAlso print IsNot Nothing AndAlso print.PrinterSettings IsNot Nothing Then
                        Me.GetCurrentCard.PrintStyle.PrinterSettings = CType(print.PrinterSettings.Clone(), PrinterSettings)
                        Me.GetCurrentCard.PrintStyle.PrinterSettings.Copies = 1

                        ' The printer name is only recorded when the card is not tied to the
                        ' default printer.
                        If Not Me.GetCurrentCard.UseDefaultPrinter Then
                            Me.GetCurrentCard.PrinterName = print.PrinterSettings.PrinterName
                        End If

                        Dim selectedCard As CardCtl = Me.GetCurrentCard
                        CopyCardFile(selectedCard.CardName, selectedCard)
                        RebuildColumns(selectedCard)
                        If Me.GetEditedCard.CardName = Me.GetCurrentCard.CardName Then
                            Config.SaveCardLayout(Me.GetEditedCard, Routines.TemplateFolder, Me.GetCurrentCard.CardName, 0)
                        End If
                    End If

                    ' The grid row's ID is looked up in the Records table; indexing the first
                    ' match throws if no row has that ID, and the outer Catch reports it.
                    Dim selectedDataRow As Xceed.Grid.DataRow = CType(TableRecords.SelectedRows(0), Xceed.Grid.DataRow)
                    Dim cardRow As System.Data.DataRow = _dataSet.Tables("Records").Select("ID = " & selectedDataRow.Cells("ID").Value.ToString())(0)
                    cardRow("Printed") = True
                    cardRow("PrintDate") = Now
                    ' Marks are only written when SelectAndPreviewPrintForm returned True;
                    ' AcceptChanges leaves the row unchanged before the grid row is refreshed and
                    ' the data set saved.
                    cardRow.AcceptChanges()
                    RefreshRecordRow(cardRow)
                    SaveData(_dataSet)
                End If

            ElseIf TableRecords.SelectedRows.Count > 1 Then
                ' Cache keyed by design name, so records that share a design reuse one CardCtl;
                ' every cached card is disposed after the loop.
                Dim loadedCards As New Hashtable
                Dim currentProgressIndex As Integer = 1
                Dim printed As Boolean = True

                ' Returning here happens before the progress popup exists, so nothing needs
                ' closing.
                If TableRecords.SortedColumns.Contains(TableRecords.Columns("Printed")) AndAlso MessageBox.Show(Me, "The records are sorted by the printed state. Continue?", "Print", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then
                    Return
                End If

                ' Total steps equal the selected row count; when the popup cannot be shown,
                ' popupProgressMade is False and progress updates are skipped.
                popupProgressMade = PopupProgress.ShowProgress(My.Resources.msg_report_batch_main_caption, String.Format(My.Resources.msg_report_batch_sub_caption, PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Current), PopupProgress.GetTokenText(PopupProgress.ExpandableToken.Total)), TableRecords.SelectedRows.Count, PopupProgress.ProgressMode.TASK, True, Me)

                ' Orders the batch. With a sorted column the key is the cell text, a tab and the
                ' zero-padded row index, e.g. "Smith" at row 7 gives "Smith<tab>0000000007", so
                ' equal values keep grid order and keys stay unique. Without sorting the padded
                ' index alone makes "0000000009" precede "0000000010".
                Dim rowOfSortedData As New SortedList(Of String, Xceed.Grid.Row)
                For Each row As Xceed.Grid.DataRow In TableRecords.SelectedRows
                    If TableRecords.SortedColumns.Count > 0 Then
                        rowOfSortedData.Add(row.Cells(TableRecords.SortedColumns(0).FieldName).ToString() & ControlChars.Tab & row.Index.ToString("D10"), row)
                    Else
                        rowOfSortedData.Add(row.Index.ToString("D10"), row)
                    End If
                Next row

                ' Rows without a design name are skipped but still advance currentProgressIndex,
                ' so the progress count stays aligned with the selection.
                For Each sortedRow As Xceed.Grid.DataRow In rowOfSortedData.Values
                    Dim cardForeignKey As String = sortedRow.Cells("CardName").Value.ToString()
                    If cardForeignKey.Length > 0 Then
                        If loadedCards.Contains(cardForeignKey) Then

                            ' The card shown before stays in the cache, which is disposed
                            ' after the batch.
                            If card Is Nothing OrElse card.CardName <> cardForeignKey Then
                                ' Only a different design triggers a swap; consecutive records
                                ' with the same design keep the card already in hand.
                                card = CType(loadedCards(cardForeignKey), CardCtl)
                            End If

                        Else
                            ' A new card gets the design's layout, the current card's view mode
                            ' and its field values before it is cached under the design name.
                            card = New CardCtl
                            card.CardName = cardForeignKey
                            Config.SaveCardLayout(card, Routines.TemplateFolder, cardForeignKey, 0)
                            card.ViewMode = Me.GetCurrentCard.ViewMode
                            LoadCardValues(card)
                            loadedCards.Add(cardForeignKey, card)
                        End If

                        'setup the card to reflect the current record on the dataset
                        Dim currentTableRow As System.Data.DataRow = _dataSet.Tables("Records").Select(String.Format("{0} = {1}", "ID", sortedRow.Cells("ID").Value))(0)
                        ' The card is filled from the record before progress is reported;
                        ' UpdateProgress returning False ends the batch with printed set to False.
                        ApplyRowToCard(card, currentTableRow)
                        If popupProgressMade AndAlso Not PopupProgress.UpdateProgress(currentProgressIndex, "") Then
                            printed = False
                            Exit For
                        End If

                        ' The same previewClosed and print variables are passed for every record.
                        ' Once the first card prints with preview, doPreview turns off and that
                        ' card stores the chosen printer settings the way the single-record path
                        ' does.
                        printed = SelectAndPreviewPrintForm(card, False, True, doPreview, previewClosed, print)
                        If doPreview And printed Then
                            doPreview = False
                            If print IsNot Nothing AndAlso print.PrinterSettings IsNot Nothing Then
                                card.PrintStyle.PrinterSettings = CType(print.PrinterSettings.Clone(), PrinterSettings)
                                card.PrintStyle.PrinterSettings.Copies = 1
                                CopyCardFile(card.CardName, card)
                                If Me.GetEditedCard.CardName = card.CardName Then
                                    Config.SaveCardLayout(Me.GetEditedCard, Routines.TemplateFolder, card.CardName, 0)
                                End If
                            End If
                        End If
                        ' A failed or declined print stops the batch; records already marked stay
                        ' marked and are still saved below.
                        If Not printed Then
                            Exit For
                        End If

                        ' The grid's PrintedOn cell is set directly, because this path does not
                        ' call RefreshRecordRow for each record.
                        currentTableRow("Printed") = True
                        currentTableRow("PrintDate") = Now
                        sortedRow.Cells("PrintedOn").Value = Now.ToString()
                        currentTableRow.AcceptChanges()
                    End If
                    currentProgressIndex += 1
                Next sortedRow

                ' Runs after an early exit too, so the marks made before a cancel are kept; an
                ' exception skips it.
                SaveData(_dataSet)
                ' Reuses the card variable to release every cached CardCtl, including the one last
                ' used.
                For Each card In loadedCards.Values
                    If card IsNot Nothing Then
                        card.Dispose()
                    End If
                Next card

                If popupProgressMade Then
                    PopupProgress.CloseProgress("")
                    popupProgressMade = False
                End If

            Else
                ' Reached with no selection, or with one selected row whose current card has no
                ' design name.
                If TableRecords.SelectedRows.Count = 0 Then
                    'No cards avaiable
                    MsgBox(My.Resources.msg_report_no_card_to_select, MsgBoxStyle.Information, My.Resources.msg_report_no_card_title)
                    Return
                End If
                If TableRecords.SelectedRows.Count = 1 Then
                    If Me.GetCurrentCard.CardName Is Nothing OrElse Me.GetCurrentCard.CardName.Length = 0 Then
                        MsgBox("No card design is assigned to this record." & Environment.NewLine & Environment.NewLine & "Assign a card design and try again.", MsgBoxStyle.Information, My.Resources.msg_report_no_card_title)
                    End If
                End If
            End If
        Catch ex As System.Exception
            ' After logging and showing the error, the Finally block still disposes print and
            ' closes the progress popup.
            Trace.TraceError("Printing failed: " & ex.Message)
            Routines.ShowError(ex, True, False, True)
        Finally
            If print IsNot Nothing Then
                print.Dispose()
            End If
            If popupProgressMade Then
                PopupProgress.CloseProgress("")
                popupProgressMade = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The wizard supplies the template, view mode, print order, background image, sort columns and
    ''' marking options. The method turns these into CurrentCard and the paging fields, prints, and
    ''' marks records only when Cancelled is not set afterwards.
    ''' </summary>
    Private Sub ShowPrintWizard()
        Dim records As System.Data.DataTable
        Dim sortColumns As SortedList
        Dim wizard As NUpWizard = Nothing
        Dim print As PrintDocument
        Try
            If Not Config.CheckRegistration Then
                Return
            End If

            wizard = New NUpWizard
            wizard.CardType = CardType.ImportCard
            ' Image and conditional fields are excluded from the wizard's field list.
            wizard.Fields = GetFieldValuesExcluding(False, True, New Routines.FieldDescriptor.FieldDataTypes() {Routines.FieldDescriptor.FieldDataTypes.Image, Routines.FieldDescriptor.FieldDataTypes.Conditional})
            wizard.DesignTimeControlsVisible = True
            wizard.RuntimeControlsVisible = False
            If wizard.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                Return
            End If

            ' An empty template name ends the method without printing; the Finally block still
            ' disposes the wizard.
            If wizard.TemplateName = Nothing OrElse wizard.TemplateName.Length = 0 Then
                Return
            End If
            TemplateName = wizard.TemplateName

            ' CurrentCard is replaced by a fresh card for the template, loaded with values and
            ' hidden controls, before the paging fields are computed from its page layout.
            CurrentCard = New CardCtl
            CurrentCard.CardName = TemplateName
            Config.SaveCardLayout(CurrentCard, Routines.TemplateFolder, TemplateName, 0)
            CurrentCard.FilePath = Routines.DefaultFilePath
            LoadCardValues(CurrentCard)
            CurrentCard.DisplayControls = False
            CurrentCard.WorkVisible = Me.Visible
            CurrentCard.ViewMode = wizard.ViewMode
            LayoutOrder = wizard.PrintOrder
            BackgroundImagePath = wizard.BackgroundImagePath
            IsTemplateLoaded = wizard.UseTemplate

            ' Chooses the rows. If every row is selected the whole table is used. Otherwise
            ' PrintSelectedOnly takes the selected rows, and a filtered grid takes its visible
            ' rows. Example: 3 of 10 selected with PrintSelectedOnly gives a 3-row copy.
            If TableRecords.SelectedRows.Count < _dataSet.Tables("Records").Rows.Count Then
                If wizard.PrintSelectedOnly Then
                    If TableRecords.SelectedRows.Count = 0 Then
                        MsgBox("No records are selected.", MsgBoxStyle.Exclamation, "Print")
                        Return
                    End If
                    ' Clone copies only the schema; ImportRow then adds copies of the matching
                    ' rows, found by ID through the DataView sorted on ID. IDs not found are
                    ' skipped.
                    records = _dataSet.Tables("Records").Clone()
                    Dim selectedView As New DataView(_dataSet.Tables("Records"))
                    selectedView.Sort = "ID"
                    For Each selectedRow As Xceed.Grid.DataRow In TableRecords.SelectedRows
                        Dim recordID As Integer = CInt(selectedRow.Cells("ID").Value)
                        Dim viewIndex As Integer = selectedView.Find(recordID)
                        If viewIndex >= 0 Then
                            records.ImportRow(selectedView(viewIndex).Row)
                        End If
                    Next selectedRow
                ElseIf TableRecords.DataRows.Count < _dataSet.Tables("Records").Rows.Count Then
                    records = _dataSet.Tables("Records").Clone()
                    Dim visibleView As New DataView(_dataSet.Tables("Records"))
                    visibleView.Sort = "ID"
                    For Each visibleRow As Xceed.Grid.DataRow In TableRecords.DataRows
                        Dim recordID As Integer = CInt(visibleRow.Cells("ID").Value)
                        Dim viewIndex As Integer = visibleView.Find(recordID)
                        If viewIndex >= 0 Then
                            records.ImportRow(visibleView(viewIndex).Row)
                        End If
                    Next visibleRow
                Else
                    records = _dataSet.Tables("Records")
                End If
            Else
                records = _dataSet.Tables("Records")
            End If

            ' Sort columns are read in SortedList key order and bracketed, so Name then City gives
            ' "[Name], [City]"; an empty filter selects every row.
            sortColumns = wizard.SortColumns
            If sortColumns Is Nothing Then
                PrintRows = records.Select("")
            Else
                Dim recordList As New StringBuilder
                For Each sortColumn As Object In sortColumns.Values
                    Dim columnName As String = CStr(sortColumn)
                    If recordList.Length > 0 Then
                        recordList.Append(", ")
                    End If
                    recordList.Append("[")
                    recordList.Append(columnName)
                    recordList.Append("]")
                Next sortColumn
                PrintRows = records.Select("", recordList.ToString())
            End If

            PageIndex = 0
            RowCount = PrintRows.Length
            ' Example: a layout of 2 across by 5 down gives 10 cards per page, so 23 rows need
            ' Ceiling(2.3) = 3 pages. CByte throws above 255, which the outer Catch reports.
            CardsPerPage = CByte(CurrentCard.PageLayout.CardsAcross * CurrentCard.PageLayout.CardsDown)
            Copies = 1
            TotalPages = CInt(Math.Ceiling(RowCount / CardsPerPage))

            ' A Nothing document ends the method; the Return runs the inner Finally and then the
            ' outer one that disposes the wizard.
            print = CurrentCard.CreatePrintDocument(True, False)
            Try
                If print Is Nothing Then
                    Return
                End If

                CopyCardFile(TemplateName, CurrentCard)
                ' Example: 23 rows name the job "Cards (23)".
                print.DocumentName = "Cards (" & RowCount & ")"
                AddHandler print.BeginPrint, AddressOf BeginPrint
                AddHandler print.PrintPage, AddressOf PrintPage
                AddHandler print.EndPrint, AddressOf OnBeginPrint
                ' Print returns once the document's print events have run, so Cancelled is read
                ' only after printing.
                print.Print()
            Finally
                If print IsNot Nothing Then
                    print.Dispose()
                End If
            End Try

            ' Marking repeats the row choice made above, so the records marked match the ones
            ' printed; Rows.Find looks records up by the Records table's primary key.
            If Not Cancelled AndAlso wizard.MarkAsPrinted Then
                If TableRecords.SelectedRows.Count < _dataSet.Tables("Records").Rows.Count Then
                    If wizard.PrintSelectedOnly Then
                        For Each selectedRow As Xceed.Grid.DataRow In TableRecords.SelectedRows
                            Dim recordID As Integer = CInt(selectedRow.Cells("ID").Value)
                            Dim recordRow As System.Data.DataRow = _dataSet.Tables("Records").Rows.Find(recordID)
                            If recordRow IsNot Nothing Then
                                recordRow("Printed") = True
                                recordRow("PrintDate") = Now
                                recordRow.AcceptChanges()
                                selectedRow.Cells("PrintedOn").Value = Now.ToString()
                            End If
                        Next selectedRow
                    ElseIf TableRecords.DataRows.Count < _dataSet.Tables("Records").Rows.Count Then
                        For Each visibleRow As Xceed.Grid.DataRow In TableRecords.DataRows
                            Dim recordID As Integer = CInt(visibleRow.Cells("ID").Value)
                            Dim recordRow As System.Data.DataRow = _dataSet.Tables("Records").Rows.Find(recordID)
                            If recordRow IsNot Nothing Then
                                recordRow("Printed") = True
                                recordRow("PrintDate") = Now
                                recordRow.AcceptChanges()
                                visibleRow.Cells("PrintedOn").Value = Now.ToString()
                            End If
                        Next visibleRow
                    Else
                        ' With no selection or filter narrowing the set, every record in the table
                        ' is marked.
                        For Each recordRow As System.Data.DataRow In _dataSet.Tables("Records").Rows
                            recordRow("Printed") = True
                            recordRow("PrintDate") = Now
                            recordRow.AcceptChanges()
                        Next recordRow
                        ' After every row is marked, this re-runs the RbPrintViewBoth click
                        ' handler.
                        HandleCheckBoxClick(Me.RbPrintViewBoth, New EventArgs())
                    End If
                Else
                    ' Reached when every row is selected, which marks the whole table like the
                    ' branch above.
                    For Each recordRow As System.Data.DataRow In _dataSet.Tables("Records").Rows
                        recordRow("Printed") = True
                        recordRow("PrintDate") = Now
                        recordRow.AcceptChanges()
                    Next recordRow
                    HandleCheckBoxClick(Me.RbPrintViewBoth, New EventArgs())
                End If
                SaveData(_dataSet)
            End If
        Catch ex As System.Exception
            ' The routine attached to EndPrint is called with a Nothing sender before the failure
            ' message is shown.
            OnBeginPrint(Nothing, New PrintEventArgs())
            MsgBox(My.Resources.msg_report_ImportFailed_errtext & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, My.Resources.msg_report_ImportFailed_errtitle)
        Finally
            ' Runs on every path, including the early Returns, so the wizard is always disposed.
            If wizard IsNot Nothing Then
                wizard.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
