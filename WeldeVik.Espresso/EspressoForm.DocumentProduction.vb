' Prints the records in the form's data set as cards, several to a page, after the user picks
' options in the N-up wizard. PrintCards first loads or builds a card template of the chosen card
' type, then picks the rows to print: the selected rows, the rows the grid shows, or the whole
' table. It sorts those rows by the wizard's field list, builds a PrintDocument through DrawPaper
' and prints it through the BeginPrint and PrintPage handlers. The paging fields PageIndex,
' RowCount, CardsPerPage, Copies, TotalPages and Cancelled are set on the form before Print is
' called. Unless the run is cancelled, the printed rows are then marked with the printed flag and
' the print date.
Imports System.Runtime.InteropServices

Imports WeldeVik.Components
Imports WeldeVik.Controls
Imports WeldeVik.Defaults
Imports WeldeVik.Esprit

Imports Xceed.Grid

Partial Public Class EspressoForm : Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Any exception raised after the feature check ends in the outer Catch, which logs it, runs
    ''' the cancel handler and resets the card collection.
    ''' </summary>
    Private Sub PrintCards()

        ' Each chosen field is wrapped in these markers, and fields are separated by a comma.
        ' For fields A and B the sort string becomes Cr A Cr, Cr B Cr.
        Dim sValueStartChar As String = ControlChars.Cr
        Dim sValueEndChar As String = ControlChars.Cr

        ' Holds either a schema-only clone filled with imported rows or the live records table
        ' itself, so in the whole-table cases PrintRows point at live rows.
        Dim results As DataTable

        Try
            ' Returns quietly, with no message, when the document production feature is not
            ' available.
            If Not GateKeeper.DoFeatureFunctionality(FeatureGroups.eDocumentProduction) Then
                Exit Sub
            End If

            Dim wizard As New NUpWizard
            ' The wizard starts with IXC_X10 as its card type; the user may change it in the
            ' wizard.
            CType(wizard, WeldeVik.Controls.ISmartCtlHost).SmartInitialize(CardType.IXC_X10)

            ' Image and conditional fields are left out of the fields the wizard offers.
            WizardFactory.SetWizardFields(wizard,
                                    GetFieldValuesExcluding(False, True, New Routines.FieldDescriptor.FieldDataTypes() {Routines.FieldDescriptor.FieldDataTypes.Image, Routines.FieldDescriptor.FieldDataTypes.Conditional}))
            ' Remembering the template comes before restoring it, so the wizard opens with the
            ' last template already set.
            WizardControls.RememberTemplate(wizard, True)
            WizardControls.RestoreLastTemplate(wizard, True)

            ' A cancelled wizard returns before CurrentCard or any other form state is changed.
            If NUpWizard.AppShowWizard(wizard, Me) = DialogResult.Cancel Then
                Exit Sub
            End If

            Try
                ' A card type other than IXC_X10 or FOLDED_TAG matches neither branch, so
                ' CurrentCard stays as it was before the call.
                If NUpWizard.AppDesiredCardType(wizard) = CardType.IXC_X10 Then

                    ' When a default format is stored, the card is read from the initialization
                    ' file. Otherwise a new card of that type is built from scratch, and both
                    ' paths then load the base template.
                    If Not String.IsNullOrWhiteSpace(AppSettings.DefaultCardFormat(Routines.TemplateFolder, StartupCardFormatKey)) Then

                        Me.CurrentCard = New WeldeVik.Controls.CardCtl
                        Dim nIniLine As Integer = 0
                        Esprit.FileIO.ReadInitializationFile(Me.CurrentCard, Routines.TemplateFolder, StartupCardName, nIniLine)

                        SmartUtils.LoadBaseTemplate(Me.CurrentCard, StartupCardName)

                        ' A stored card whose type differs from the wizard's choice is dropped,
                        ' which leads to the template-not-available message below.
                        If NUpWizard.AppDesiredCardType(Me.CurrentCard) <> CardType.IXC_X10 Then

                            Me.CurrentCard = Nothing

                        End If

                    Else

                        'build the new default format card so we can get one if it is not saved anywhere
                        'in the initialization file.

                        Me.CurrentCard = New WeldeVik.Controls.CardCtl
                        WizardFactory.BuildNewCard(Me.CurrentCard, CardType.IXC_X10)
                        SmartUtils.LoadBaseTemplate(Me.CurrentCard, StartupCardName)
                    End If
                Else

                    ' Same steps as the IXC_X10 branch, using the folded card name and the folded
                    ' format key.
                    If NUpWizard.AppDesiredCardType(wizard) = CardType.FOLDED_TAG Then
                        If Not String.IsNullOrWhiteSpace(AppSettings.DefaultFoldedCardFormat(Routines.TemplateFolder, StartupFoldedCardFormatKey)) Then
                            Me.CurrentCard = New WeldeVik.Controls.CardCtl
                            Dim nTemp As Integer = 0
                            Esprit.FileIO.ReadInitializationFile(Me.CurrentCard, Routines.TemplateFolder, StartupCardNameFolded, nTemp)

                            SmartUtils.LoadBaseTemplate(Me.CurrentCard, StartupCardNameFolded)

                            If NUpWizard.AppDesiredCardType(Me.CurrentCard) <> CardType.FOLDED_TAG Then

                                Me.CurrentCard = Nothing

                            End If
                        Else

                            'build the new default format card so we can get one if it is not saved anywhere
                            'in the initialization file.

                            Me.CurrentCard = New WeldeVik.Controls.CardCtl
                            WizardFactory.BuildNewCard(Me.CurrentCard, CardType.FOLDED_TAG)
                            SmartUtils.LoadBaseTemplate(Me.CurrentCard, StartupCardNameFolded)
                        End If
                    End If
                End If

            Catch ex As System.Exception

                ' A failed load leaves CurrentCard as Nothing, so the check below stops with a
                ' message rather than printing.
                Errors.LogException(ex)
                Me.CurrentCard = Nothing

                Esprit.Utilities.ResetCardCollection()

            End Try

            If Me.CurrentCard Is Nothing Then

                MsgBox(Defaults.Text.CardTemplateNotAvailable, MsgBoxStyle.Exclamation, Defaults.Text.ApplicationName)
                Exit Sub

            End If

            ' The page size is set before properties are inherited by all objects on the card.
            SmartUtils.SetPageSizeFromProperty(Me.CurrentCard, Routines.DefaultFilePath)
            SmartUtils.InheritPropertiesForAllObjects(Me.CurrentCard, AppContext)

            Me.CurrentCard.Paragon = WizardControls.SortColumnList(wizard)
            Me.LayoutOrder = WizardControls.PrintLayout(wizard)
            Me.BackgroundImagePath = WizardControls.WizardBackgroundImage(wizard)
            Me.IsTemplateLoaded = WizardControls.UsesTemplate(wizard)

            ' Picks the rows to print. With 100 records and 5 selected, the selected-only option
            ' gives 5 rows. If all 100 are selected, the outer test fails and the whole table is
            ' used, even with selected-only set.
            If Me.cardviewFindResults.SelectedRows.Count < Me._dataSet.Tables(DataNames.Records).Rows.Count Then

                If WizardControls.PrintsSelectedOnly(wizard) Then

                    ' Selected-only with nothing selected stops here, before any printing.
                    If Me.cardviewFindResults.SelectedRows.Count = 0 Then

                        MsgBox(Defaults.Text.NoUnreadCardsDisplayedInView, MsgBoxStyle.Exclamation, Defaults.Text.ApplicationName)
                        Exit Sub

                    End If

                    ' Clone copies only the schema, so rows are added one at a time with
                    ' ImportRow.
                    results = Me._dataSet.Tables(DataNames.Records).Clone()

                    Dim sort As New DataView(Me._dataSet.Tables(DataNames.Records))
                    ' The view is sorted on the primary key so that Find can look rows up by card
                    ' ID; Find returns -1 for an ID it does not hold.
                    sort.Sort = startupPrimaryKey

                    For Each cardRow As Xceed.Grid.DataRow In Me.cardviewFindResults.SelectedRows

                        Dim currentCardID As Integer = CInt(cardRow.Cells(startupPrimaryKey).Value)
                        Dim resultsI As Integer = sort.Find(currentCardID)

                        If resultsI >= 0 Then

                            results.ImportRow(sort(resultsI).Row)

                        End If

                    Next

                ElseIf Me.cardviewFindResults.DataRows.Count < Me._dataSet.Tables(DataNames.Records).Rows.Count Then

                    results = Me._dataSet.Tables(DataNames.Records).Clone()

                    Dim goodLastNames As New DataView(Me._dataSet.Tables(DataNames.Records))
                    goodLastNames.Sort = startupPrimaryKey

                    For Each cardRow As Xceed.Grid.DataRow In Me.cardviewFindResults.DataRows

                        Dim currentCardID As Integer = CInt(cardRow.Cells(startupPrimaryKey).Value)
                        Dim resultsI As Integer = goodLastNames.Find(currentCardID)

                        If resultsI >= 0 Then
                            results.ImportRow(goodLastNames(resultsI).Row)
                        End If

                    Next

                Else

                    results = Me._dataSet.Tables(DataNames.Records)

                End If
            Else

                results = Me._dataSet.Tables(DataNames.Records)

            End If

            Dim buildfields As System.Collections.SortedList = WizardControls.FieldList(wizard)

            ' With no sort fields, Select("") returns every row in the table's own order.
            If buildfields Is Nothing OrElse buildfields.Count = 0 Then

                Me.PrintRows = results.Select("")

            Else

                Dim cardinfo As New System.Text.StringBuilder

                ' SortedList yields its values in key order, so the order of the keys sets the
                ' precedence of the sort fields.
                For Each entry As String In buildfields.Values

                    If cardinfo.Length > 0 Then

                        cardinfo.Append(", ")

                    End If

                    cardinfo.Append(sValueStartChar) : cardinfo.Append(entry) : cardinfo.Append(sValueEndChar)

                Next

                Me.PrintRows = results.Select("", cardinfo.ToString())
            End If

            Dim cardmap As New CardCtl

            ' Finds the first printed row whose card name is in mCards.CardList and whose stored
            ' card is a map front or back. That card's LayoutMode is copied onto CurrentCard and
            ' the loop stops. Every temporary card is cleared and disposed whether or not it
            ' matches.
            For Each row As System.Data.DataRow In Me.PrintRows

                ' A name comparing equal to Nothing is the same as an empty string in VB, so rows
                ' with a blank card name are skipped.
                If CStr(row(ColumnNames.CardName)) <> Nothing AndAlso CStr(row(ColumnNames.CardName)).Length > 0 AndAlso Me.mCards.CardList.ContainsKey(CStr(row(ColumnNames.CardName))) Then

                    cardmap = New CardCtl
                    Dim frontmapi As Integer = 0

                    Esprit.FileIO.ReadInitializationFile(cardmap, Routines.TemplateFolder, CStr(row(ColumnNames.CardName)), frontmapi)

                    If NUpWizard.AppDesiredCardType(cardmap) = CardType.MAP_BACK OrElse NUpWizard.AppDesiredCardType(cardmap) = CardType.MAP_FRONT Then

                        Me.CurrentCard.LayoutMode = cardmap.LayoutMode
                        cardmap.Clear()
                        cardmap.Dispose()
                        cardmap = Nothing
                        Exit For

                    End If

                    cardmap.Clear()
                    cardmap.Dispose()
                    cardmap = Nothing

                End If

            Next

            Dim prdoc As System.Drawing.Printing.PrintDocument = DrawPaper(Me.CurrentCard, True, True)

            ' A Nothing result from DrawPaper ends the method with no message and no rows marked
            ' as printed.
            If prdoc Is Nothing Then
                Exit Sub
            End If

            ' The card is registered under the startup name that matches its type; other types are
            ' not registered.
            If NUpWizard.AppDesiredCardType(Me.CurrentCard) = CardType.IXC_X10 Then

                MainformLoadCardPointer(Me, StartupCardName, Me.CurrentCard)

            ElseIf NUpWizard.AppDesiredCardType(Me.CurrentCard) = CardType.FOLDED_TAG Then

                MainformLoadCardPointer(Me, StartupCardNameFolded, Me.CurrentCard)

            End If

            AddHandler prdoc.BeginPrint, AddressOf BeginPrint
            AddHandler prdoc.PrintPage, AddressOf PrintPage
            AddHandler prdoc.EndPrint, AddressOf OnBeginPrint

            Me.PageIndex = 0
            Me.RowCount = Me.PrintRows.Length

            ' CByte overflows when the layout holds more than 255 cards, and that exception lands
            ' in the outer Catch.
            Me.CardsPerPage = CByte(Me.CurrentCard.PageLayout.Columns * Me.CurrentCard.PageLayout.Rows)
            Me.Copies = 1

            ' For example, 23 rows on a 3 by 2 layout give 6 cards per page and Ceiling(23 / 6) =
            ' 4 pages.
            Me.TotalPages = CInt(Math.Ceiling(Me.RowCount / Me.CardsPerPage))

            prdoc.DocumentName = Defaults.Text.PrintingCardsPrefix & CStr(Me.RowCount) & Defaults.Text.PrintingCardsSuffix

            ' Cancelled is cleared before Print, so the test after Print reads only what this
            ' print run left in it.
            Me.Cancelled = False
            prdoc.Print()

            ' The marking below repeats the row choice made before printing, so the rows that were
            ' printed are the ones that get the printed flag and the date.
            If Not Me.Cancelled AndAlso AppIncludeUnmergedCardsInView(wizard) Then

                If Me.cardviewFindResults.SelectedRows.Count < Me._dataSet.Tables(DataNames.Records).Rows.Count Then

                    If WizardControls.PrintsSelectedOnly(wizard) Then

                        'add the current datetime to the selected card rows

                        For Each cardRow As Xceed.Grid.DataRow In Me.cardviewFindResults.SelectedRows

                            Dim currentCardID As Integer = CInt(cardRow.Cells(startupPrimaryKey).Value)
                            ' Rows.Find looks up the card ID by the table's primary key and
                            ' returns Nothing for an ID the table does not hold.
                            Dim selectedcard As System.Data.DataRow = Me._dataSet.Tables(DataNames.Records).Rows.Find(currentCardID)

                            If selectedcard IsNot Nothing Then

                                selectedcard(StartupColumnPrinted) = True
                                selectedcard(GridColumnPrintDate) = Date.Now
                                ' AcceptChanges commits the new values, so the marks do not show
                                ' as pending edits in the data set.
                                selectedcard.AcceptChanges()
                                ' The grid cell is set directly, so the visible row shows the
                                ' print date at once.
                                cardRow.Cells(GridColumnPrintDate).Value = Date.Now.ToString()

                            End If

                        Next

                    ElseIf Me.cardviewFindResults.DataRows.Count < Me._dataSet.Tables(DataNames.Records).Rows.Count Then

                        For Each cardRow As Xceed.Grid.DataRow In Me.cardviewFindResults.DataRows

                            Dim currentCardID As Integer = CInt(cardRow.Cells(startupPrimaryKey).Value)
                            Dim selectedcard As System.Data.DataRow = Me._dataSet.Tables(DataNames.Records).Rows.Find(currentCardID)

                            If selectedcard IsNot Nothing Then

                                selectedcard(StartupColumnPrinted) = True
                                selectedcard(GridColumnPrintDate) = Date.Now
                                selectedcard.AcceptChanges()
                                cardRow.Cells(GridColumnPrintDate).Value = Date.Now.ToString()

                            End If

                        Next

                    Else

                        For Each selectedcard As System.Data.DataRow In Me._dataSet.Tables(DataNames.Records).Rows

                            selectedcard(StartupColumnPrinted) = True
                            selectedcard(GridColumnPrintDate) = Date.Now
                            selectedcard.AcceptChanges()

                        Next

                        ' In the whole-table cases no grid cells are touched; the card view is
                        ' repainted instead.
                        TriggerPaint(Me, Me.mCards, New EventArgs)

                    End If

                Else

                    For Each selectedcard As System.Data.DataRow In Me._dataSet.Tables(DataNames.Records).Rows

                        selectedcard(StartupColumnPrinted) = True
                        selectedcard(GridColumnPrintDate) = Date.Now
                        selectedcard.AcceptChanges()

                    Next

                    TriggerPaint(Me, Me.mCards, New EventArgs)

                End If

                ' The data set is reset only after every printed row has been marked.
                Esprit.Utilities.AppReset(Me._dataSet)

            End If

        Catch ex As System.Exception

            Errors.LogException(ex)
            ' The cancel handler runs before the error message, so print state left over from a
            ' failed run is unwound first.
            PrintMergeCancelEventHandler(Me, Nothing, New System.Drawing.Printing.PrintEventArgs())
            MsgBox(String.Format(Defaults.Text.SmartMapCreationFailed, Environment.NewLine, Environment.NewLine, ex.ToString()), MsgBoxStyle.Critical, Defaults.Text.ApplicationName)
            Esprit.Utilities.ResetCardCollection()

        End Try

    End Sub
End Class
