Imports System.Text
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports WeldeVik.Controls
Imports WeldeVik.Espresso.EspressoLib

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region "PrintLabels"

    Private Sub PrintCards2()
        Dim sourceTable As DataTable
        Dim myPrintDoc As PrintDocument
        Dim selpos As Integer
        Dim sortList As SortedList
        Dim dlg As NUpWizard
        Dim sortText As StringBuilder
        Dim Jobdate As DateTime
        Try
            ' Must be user with permission "CardPrinting"
            If Not g_Functions.Permission_CardPrinting() Then
                Exit Sub
            End If

            ' Open dialog to select Card & Output Printer
            dlg = New NUpWizard

            If ActiveCard.CardType.ToString().StartsWith("Custom") Then
                dlg.SelectedTemplateName = ActiveCard.LayoutName
                dlg.MultipleSelectCards(ActiveCard.CardType)
            Else
                dlg.MultipleSelectCards(CardType.ICard)
            End If

            dlg.SetFieldName(GetFieldValuesExcluding(False, True, New Routines.FieldDescriptor.FieldDataTypes() {Routines.FieldDescriptor.FieldDataTypes.Image, Routines.FieldDescriptor.FieldDataTypes.Conditional}))

            dlg.SetIncludeInactiveFaces(True)
            dlg.SetLockTemplates(True)

            If dlg.ShowDialog(Me) = DialogResult.Cancel Then
                Exit Sub
            End If

            If dlg.SelectedTemplateName = "" OrElse dlg.SelectedTemplateName.Length = 0 Then
                Exit Sub
            End If

            TemplateName = dlg.SelectedTemplateName

            ' Create new control for Card layout
            CurrentCard = New CardCtl
            CurrentCard.LayoutName = TemplateName

            selpos = 0

            g_Functions.InitInputCard(CurrentCard, Routines.TemplateFolder, TemplateName, selpos)
            CurrentCard.ImagePath = Routines.DefaultFilePath
            LoadCardValues(CurrentCard)

            ' Make sure Card is shown NOT in Edit mode
            CurrentCard.EditMode = False
            CurrentCard.HighQuality = HighQualityPrinting
            CurrentCard.ViewMode = dlg.ViewMode

            LayoutOrder = dlg.Layout
            BackgroundImagePath = dlg.HeaderText
            IsTemplateLoaded = dlg.PrintPageNumbers

            ' Filtering only applies when the grid selection is smaller than the whole table.
            ' Otherwise every row of "query" is printed.
            If gridRecords.SelectedRows.Count < _dataSet.Tables("query").Rows.Count Then
                If dlg.PrintSelectedOnly Then
                    If gridRecords.SelectedRows.Count = 0 Then
                        MsgBox("No records are selected.", MsgBoxStyle.Exclamation, "Print Cards")
                        Exit Sub
                    End If
                    ' Clone copies the schema only; matching rows are then imported by
                    ' QueryItemID. IDs not found are skipped.
                    sourceTable = _dataSet.Tables("query").Clone()
                    Dim view As New DataView(_dataSet.Tables("query"))
                    view.Sort = "QueryItemID"
                    For Each row As Xceed.Grid.DataRow In gridRecords.SelectedRows
                        Dim id As Integer = CInt(row.Cells("QueryItemID").Value)
                        Dim pos As Integer = view.Find(id)
                        If pos >= 0 Then
                            sourceTable.ImportRow(view(pos).Row)
                        End If
                    Next
                ElseIf gridRecords.DataRows.Count < _dataSet.Tables("query").Rows.Count Then
                    sourceTable = _dataSet.Tables("query").Clone()
                    Dim filteredView As New DataView(_dataSet.Tables("query"))
                    filteredView.Sort = "QueryItemID"
                    For Each row As Xceed.Grid.DataRow In gridRecords.DataRows
                        Dim id As Integer = CInt(row.Cells("QueryItemID").Value)
                        Dim pos As Integer = filteredView.Find(id)
                        If pos >= 0 Then
                            sourceTable.ImportRow(filteredView(pos).Row)
                        End If
                    Next
                Else
                    sourceTable = _dataSet.Tables("query")
                End If
            Else
                sourceTable = _dataSet.Tables("query")
            End If

            sortList = dlg.SortOrder
            If sortList Is Nothing OrElse sortList.Count = 0 Then
                ' With no sort chosen, every row is returned in table order.
                PrintRows = sourceTable.Select("")
            Else
                sortText = New StringBuilder
                For Each item As Object In sortList.Values
                    Dim columnName As String = item.ToString()
                    If sortText.Length > 0 Then
                        sortText.Append(", ")
                    End If
                    ' Brackets allow column names with spaces. The SortedList key order sets
                    ' priority, e.g. "[LastName], [FirstName]".
                    sortText.Append("[")
                    sortText.Append(columnName)
                    sortText.Append("]")
                Next
                PrintRows = sourceTable.Select("", sortText.ToString())
            End If

            myPrintDoc = g_Functions.InitPrintDoc(CurrentCard, True, True)

            If myPrintDoc Is Nothing Then
                Exit Sub
            End If

            ' Get total number of Cards to print
            PageIndex = 0
            RowCount = PrintRows.Length
            ' For example, a 3 x 2 template gives 6 cards per sheet, and 10 records give
            ' TotalPages = Ceiling(10 / 6) = 2. Records skipped later are not taken off this
            ' count.
            CardsPerPage = CurrentCard.Template.Rows * CurrentCard.Template.Columns
            Copies = 1
            TotalPages = CInt(Math.Ceiling(RowCount / CardsPerPage))

            myPrintDoc.DocumentName = "Print Cards " & CStr(RowCount) & " Labels"

            AddHandler myPrintDoc.BeginPrint, AddressOf BeginPrint
            AddHandler myPrintDoc.PrintPage, AddressOf PrintPage
            ' EndPrint uses OnBeginPrint, the same handler the Catch below calls, so it also runs
            ' when printing fails.
            AddHandler myPrintDoc.EndPrint, AddressOf OnBeginPrint

            ' Reset before Print(); PrintPage sets it when the user cancels from the progress
            ' window.
            Cancelled = False

            ' Print() returns only after all PrintPage calls, so Cancelled is final here.
            myPrintDoc.Print()

            ' Stamps the rows as they are selected or filtered now, not the PrintRows list. Rows
            ' that were skipped are stamped too.
            If Not Cancelled AndAlso dlg.UpdatePrintStatus Then
                Jobdate = Now
                If gridRecords.SelectedRows.Count < _dataSet.Tables("query").Rows.Count Then
                    If dlg.PrintSelectedOnly Then
                        For Each row As Xceed.Grid.DataRow In gridRecords.SelectedRows
                            Dim id As Integer = CInt(row.Cells("QueryItemID").Value)
                            ' Rows.Find needs a primary key on the "query" table; it throws
                            ' without one.
                            Dim drm As DataRow = _dataSet.Tables("query").Rows.Find(id)
                            If Not drm Is Nothing Then
                                drm("PrintStatus") = True
                                drm("PrintStatusDT") = Jobdate
                                drm.AcceptChanges()
                                row.Cells("PrintDT").Value = Jobdate.ToString
                            End If
                        Next
                    ElseIf gridRecords.DataRows.Count < _dataSet.Tables("query").Rows.Count Then
                        For Each row As Xceed.Grid.DataRow In gridRecords.DataRows
                            Dim id As Integer = CInt(row.Cells("QueryItemID").Value)
                            Dim drm As DataRow = _dataSet.Tables("query").Rows.Find(id)
                            If Not drm Is Nothing Then
                                drm("PrintStatus") = True
                                drm("PrintStatusDT") = Jobdate
                                drm.AcceptChanges()
                                row.Cells("PrintDT").Value = Jobdate.ToString
                            End If
                        Next
                    Else
                        For Each row As DataRow In _dataSet.Tables("query").Rows
                            row("PrintStatus") = True
                            row("PrintStatusDT") = Jobdate
                            row.AcceptChanges()
                        Next
                        ' When the whole table was stamped, the template list handler runs again,
                        ' so the grid shows the new status.
                        lstTemplates_SelectedIndexChanged(lstTemplates, New EventArgs())
                    End If
                Else
                    For Each row As DataRow In _dataSet.Tables("query").Rows
                        row("PrintStatus") = True
                        row("PrintStatusDT") = Jobdate
                        row.AcceptChanges()
                    Next
                    lstTemplates_SelectedIndexChanged(lstTemplates, New EventArgs())
                End If

                g_Functions.UpdateDataSet(_dataSet)
            End If

        Catch ex As Exception
            OnBeginPrint(Nothing, New System.Drawing.Printing.PrintEventArgs)
            MsgBox(Localization.Message(2427) & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, Localization.Message(2442))
        End Try
    End Sub

    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        g_Errors.WriteDebug(Localization.Message(2443))
        IsDuplex = g_Functions.ShowProgress(Localization.Message(1495), Localization.Message(2232) & CStr(RowCount) & " Labels", RowCount, PopupProgress.ProgressMode.Normal, True, Me)

        ' Only these types read CardCache in PrintPage, so the cache is created only for them.
        If CurrentCard.CardType = CardType.PCard OrElse CurrentCard.CardType = CardType.IDCard Then
            CardCache = New Hashtable(4)
        End If
    End Sub

    ''' <summary>
    ''' Called once per sheet; PageIndex, Copies and _dragStartX carry over between calls, so one
    ''' card job is spread across several PrintPage calls.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Try
            g_Errors.WriteDebug(Localization.Message(2444))
            Dim graph As Graphics = e.Graphics
            graph.PageUnit = GraphicsUnit.Inch
            Dim cardY As Single
            Dim cardX As Single
            Dim cardCount As Integer = 0
            Dim drLocal As DataRow
            Dim cardTemp As CardCtl = Nothing

            Dim physicalOffsetX As Integer = 0
            Dim physicalOffsetY As Integer = 0

            ' The HDC must be released before any drawing through graph, because the Graphics
            ' cannot be used while its device context is held.
            Dim newIntPtr As IntPtr = graph.GetHdc()

            physicalOffsetX = g_Functions.GetDeviceCaps(newIntPtr, 112)
            physicalOffsetY = g_Functions.GetDeviceCaps(newIntPtr, 113)

            graph.ReleaseHdc(newIntPtr)

            ' Device pixels divided by DPI give inches to match PageUnit. Every draw subtracts
            ' cardX/cardY so template positions are measured from the paper edge, not the
            ' printable area.
            cardX = CSng(physicalOffsetX / graph.DpiX)
            cardY = CSng(physicalOffsetY / graph.DpiY)

            g_Errors.WriteDebug(Localization.Message(2445), physicalOffsetX, physicalOffsetY, cardX, cardY)

            ' Print header text if specified
            If BackgroundImagePath <> "" AndAlso BackgroundImagePath.Length > 0 Then
                If PrintFont Is Nothing Then
                    ' Created once and kept for later sheets and jobs; the size is in inches
                    ' because PageUnit is Inch.
                    PrintFont = New Font(Localization.Message(2446), 0.25F, FontStyle.Bold, GraphicsUnit.Inch)
                End If

                Dim n As SizeF = graph.MeasureString(BackgroundImagePath, PrintFont)
                Dim x As Single
                Dim y As Single
                Dim r As RectangleF
                If CurrentCard.Layout = CardLayout.Portrait Then
                    r = CurrentCard.Template.Bounds
                    ' Header is centred across the template width but kept right of the printable
                    ' edge. For example, 8.5 in wide with 3 in of text gives x = 2.75.
                    x = Math.Max((r.Width / 2) - (n.Width / 2), cardX)
                    ' Placed 0.25 in above the paper bottom, but never less than 0.1 in below the
                    ' printable top.
                    y = Math.Max(CSng(CurrentCard.Template.PaperHeight - 0.25 - n.Height), CSng(cardY + 0.1))
                Else
                    ' In landscape the template width and height and the X and Y offsets are used
                    ' swapped.
                    r = CurrentCard.Template.Bounds
                    x = Math.Max((r.Height / 2) - (n.Width / 2), cardY)
                    y = Math.Max(CSng(CurrentCard.Template.PaperWidth - 0.25 - n.Height), CSng(cardX + 0.1))
                End If

                graph.DrawString(BackgroundImagePath, PrintFont, Brushes.Black, x - cardX, y - cardY)
            End If

            ' Print page numbers if specified
            If IsTemplateLoaded Then
                If DesignFont Is Nothing Then
                    DesignFont = New Font(Localization.Message(2446), 0.1F, FontStyle.Regular, GraphicsUnit.Inch)
                End If

                Dim str As String = String.Format(Localization.Message(1496), Copies, TotalPages)
                Dim n As SizeF = graph.MeasureString(str, DesignFont)
                Dim x As Single
                Dim y As Single
                If CurrentCard.Layout = CardLayout.Portrait Then
                    x = (CurrentCard.Template.Bounds.Width - cardX - n.Width)
                    y = (CurrentCard.Template.Bounds.Height - cardY - n.Height)
                Else
                    x = (CurrentCard.Template.Bounds.Height - cardY - n.Width)
                    y = (CurrentCard.Template.Bounds.Width - cardX - n.Height)
                End If

                ' The page number text sits near the bottom right corner, moved a further 1/2 in
                ' left and 1/4 in up.
                graph.DrawString(str, DesignFont, Brushes.Black, CSng(x - cardX - 1 / 2), CSng(y - cardY - 1 / 4))
            End If

            ' A new job starts at record 0, so the skip counter and the once-per-job layout
            ' message flag are reset.
            If PageIndex = 0 Then
                _dragStartX = 0
                _isResizing = False
            End If

            ' Runs at least once; each pass takes the next record. The loop stops when the sheet
            ' has CardsPerPage cards or the records run out. Skipped records do not fill a cell.
            Do
                drLocal = PrintRows(PageIndex)

                ' IsDuplex holds the result of ShowProgress in BeginPrint; progress is only
                ' updated when that returned True.
                If IsDuplex Then
                    If Not g_Functions.UpdateProgress(PageIndex + 1, "Page " & CStr(Copies) & " / " & CStr(TotalPages) & ", card " & CStr(PageIndex + 1) & " / " & CStr(RowCount) & CStr(IIf(_dragStartX > 0, " (" & CStr(_dragStartX) & " skipped)", "")), "") Then
                        ' Cancelled is also set so PrintCards2 skips the print status update after
                        ' Print() returns.
                        e.Cancel = True
                        Cancelled = True
                        Exit Sub
                    End If
                End If

                Try
                    Select Case CurrentCard.CardType
                        Case CardType.PCard, CardType.IDCard
                            ' For these types each record names its own face template in "Layout".
                            ' A record with an empty layout, or one not listed in lstTemplates, is
                            ' skipped and counted in _dragStartX.
                            If CStr(drLocal("Layout")) <> "" AndAlso CStr(drLocal("Layout")).Length > 0 AndAlso lstTemplates.Items.Contains(CStr(drLocal("Layout"))) Then
                                If CardCache.Contains(CStr(drLocal("Layout"))) = False Then
                                    cardTemp = New CardCtl
                                    Dim selpos As Integer = 0

                                    g_Functions.InitInputCard(cardTemp, Routines.TemplateFolder, CStr(drLocal("Layout")), selpos)
                                    If cardTemp.CardType = CardType.PCardFace OrElse cardTemp.CardType = CardType.IDCardFace Then
                                        LoadCardValues(cardTemp)
                                        cardTemp.ImagePath = Routines.DefaultFilePath
                                        cardTemp.ViewMode = CurrentCard.ViewMode
                                    Else
                                        cardTemp = Nothing
                                    End If

                                    ' Templates that are not a face type are cached as Nothing, so
                                    ' later records with that layout are skipped without loading
                                    ' it again.
                                    CardCache.Add(CStr(drLocal("Layout")), cardTemp)
                                Else
                                    ' cardTemp is local to PrintPage, so reuse only spans one
                                    ' sheet; it is swapped from the cache when the record's layout
                                    ' differs.
                                    If Not cardTemp Is Nothing Then
                                        If cardTemp.LayoutName = "" Then
                                            cardTemp = CType(CardCache.Item(CStr(drLocal("Layout"))), CardCtl)
                                        ElseIf cardTemp.LayoutName <> CStr(drLocal("Layout")) Then
                                            cardTemp = CType(CardCache.Item(CStr(drLocal("Layout"))), CardCtl)
                                        End If
                                    Else
                                        cardTemp = CType(CardCache.Item(CStr(drLocal("Layout"))), CardCtl)
                                    End If
                                End If

                                ' A face whose orientation differs from the job card is never
                                ' printed. The message appears once per job and the record is
                                ' counted as skipped.
                                If Not cardTemp Is Nothing AndAlso CurrentCard.Layout <> cardTemp.Layout Then
                                    If Not _isResizing Then
                                        ' Job has different label layouts
                                        MsgBox(Localization.Message(2447) & CurrentCard.Layout.ToString() & ".", MsgBoxStyle.Information, Localization.Message(2377))
                                        _isResizing = True
                                    End If

                                    cardTemp = Nothing
                                End If

                                If Not cardTemp Is Nothing Then
                                    ' Determine paper origin for current Card
                                    Dim page As PointF = CalculateCellPosition(CurrentCard.Template, cardCount, LayoutOrder, CurrentCard.Layout = CardLayout.Landscape, CurrentCard.ViewMode = ViewMode.Front, False)

                                    ApplyRowToCard(cardTemp, drLocal)
                                    ' Each card is drawn at its cell origin; ResetTransform before
                                    ' the next card keeps the offsets from adding up.
                                    graph.TranslateTransform(page.X - cardX, page.Y - cardY)
                                    If CurrentCard.ViewMode = ViewMode.Front Then
                                        g_Functions.DrawCard(cardTemp.FrontCard, graph, False, False)
                                    Else
                                        g_Functions.DrawCard(cardTemp.BackCard, graph, False, False)
                                    End If
                                    graph.ResetTransform()
                                    cardCount += 1
                                    ' Update print status of the record
                                    Dim printedRows As DataRow() = _dataSet.Tables("query").Select("QueryItemID = " & CStr(drLocal("QueryItemID")))

                                    If printedRows.Length > 0 Then
                                        With printedRows(0)
                                            .Item("PrintStatus") = True
                                            .Item("PrintStatusDT") = Now
                                            ' AcceptChanges leaves the row Unchanged after the
                                            ' edit.
                                            .AcceptChanges()
                                        End With
                                    End If
                                Else
                                    _dragStartX += 1
                                End If
                            Else
                                _dragStartX += 1
                            End If

                        Case Else
                            Dim page As PointF = CalculateCellPosition(CurrentCard.Template, cardCount, LayoutOrder, CurrentCard.Layout = CardLayout.Landscape, CurrentCard.ViewMode = ViewMode.Front, CurrentCard.CardType.ToString().StartsWith("Custom"))

                            ApplyRowToCard(CurrentCard, drLocal)
                            graph.TranslateTransform(page.X - cardX, page.Y - cardY)
                            If CurrentCard.ViewMode = ViewMode.Front Then
                                g_Functions.DrawCard(CurrentCard.FrontCard, graph, False, False)
                            Else
                                g_Functions.DrawCard(CurrentCard.BackCard, graph, False, False)
                            End If
                            graph.ResetTransform()

                            ' An exception on a record is ignored by the empty Catch. PageIndex
                            ' still advances, but no cell is used.
                            cardCount += 1
                    End Select
                Catch ex As Exception
                End Try

                PageIndex += 1
            Loop While cardCount < CardsPerPage AndAlso PageIndex < RowCount

            ' Determine whether to print another page
            e.HasMorePages = (PageIndex < RowCount)

            If e.HasMorePages Then
                ' Copies is raised only when another sheet follows, so it always holds the number
                ' of the sheet being printed, used in the page number and error text.
                Copies += 1
            End If

        Catch ex As Exception
            ' estimate where in batch an exception occured
            If MsgBox(Localization.Message(2448) & CStr(Copies) & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & Localization.Message(2383), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, Localization.Message(2449)) = MsgBoxResult.Cancel Then
                ' Cancel stops the whole document. OK leaves HasMorePages as it was when the
                ' exception happened.
                e.Cancel = True
            End If

        End Try
    End Sub

#End Region

End Class
