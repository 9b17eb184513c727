' Part of the main form that prints a two-page calibration job, resets per-job print state, places
' cards on a sheet, picks archive rows and builds the menu bar. OnBeginPrint must run before the
' pages of a job are drawn. It sets Copies to 1 and clears fonts, the current card and the card
' cache. OnPrintPage then reads and advances Copies to choose each page and to end the job.
' CalculateCellPosition turns a card's index into a sheet offset from template margins and cell
' sizes. The two archive functions share one row filter on the same data table; one returns
' entries picked in a dialog, the other entries whose type is not excluded.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Imports Crownwood.Magic.Menus

Imports Xheo.Licensing

Imports WeldeVik.Controls

Partial Public Class EspressoForm
    Inherits Form

#Region "menuitems"

#End Region

#Region "print state"

#End Region

#Region "menus and cache"

#End Region

#Region "Prototypes"
#End Region

    ''' <summary>
    ''' Draws one calibration page per call, asking for another page after page one and stopping
    ''' after page two, so a job started through OnBeginPrint normally prints two pages.
    ''' </summary>
    Private Sub OnPrintPage(ByVal sender As Object, ByVal ppe As System.Drawing.Printing.PrintPageEventArgs)
        Try
            Dim OurGraphics As Graphics
            OurGraphics = ppe.Graphics

            ' Copies numbers the calibration page being drawn in this job, not printer copies.
            ' The page drawn while it is 1 is the inch grid and every other page is the millimeter
            ' grid.
            If Copies = 1 Then
                OurGraphics.PageUnit = GraphicsUnit.Inch
            Else
                OurGraphics.PageUnit = GraphicsUnit.Millimeter
            End If

            Dim W As Integer = 0
            Dim H As Integer = 0
            Dim hDC As IntPtr
            ' GetHdc locks the Graphics for GDI calls, so the handle is released right after the
            ' two device queries and before any drawing on the Graphics.
            hDC = OurGraphics.GetHdc()
            W = GetDeviceCaps(hDC, 112)
            H = GetDeviceCaps(hDC, 113)
            OurGraphics.ReleaseHdc(hDC)

            Dim w1 As Single = CSng(W / OurGraphics.DpiX)
            Dim h1 As Single = CSng(H / OurGraphics.DpiY)

            If Copies = 1 Then
                Dim BluePen As New Pen(Color.Blue)
                BluePen.Width = 1 / 100

                Dim RedPen As New Pen(Color.Red)
                RedPen.Width = 1 / 100

                ' i runs 0, 10, ... 200, so i/100 gives 21 lines from 0 to 2 inches, 0.1 inch
                ' apart. Blue lines run across and red lines run down, forming a 2-inch square
                ' grid drawn with 1/100-inch pens.
                For i = 0 To 2 * 10 * 10 Step 10
                    OurGraphics.DrawLine(BluePen, 0, CSng(i / 100), 2, CSng(i / 100))
                    OurGraphics.DrawLine(RedPen, CSng(i / 100), 0, CSng(i / 100), 2)
                Next
                BluePen.Dispose()
                RedPen.Dispose()
            Else
                Dim GreenPen As New Pen(Color.Green)
                GreenPen.Width = 1 / 10

                Dim Pen2 As New Pen(Color.BurlyWood)
                Pen2.Width = 1 / 10

                For i = 0 To 5 * 10 Step 5
                    OurGraphics.DrawLine(GreenPen, 0.0F, i, 50.0F, i)
                    OurGraphics.DrawLine(Pen2, i, 0.0F, i, 50.0F)
                Next
                GreenPen.Dispose()
                Pen2.Dispose()
            End If

            ' More pages are requested only while page one is drawn; the increment after it makes
            ' the next call draw the millimeter grid and end the job.
            ppe.HasMorePages = (Copies = 1)
            Copies += 1
        Catch ex As Exception
            ' The message names the page number held in Copies, which stays unchanged when the
            ' exception is thrown before the increment. Choosing Cancel aborts the whole job,
            ' while OK just lets the handler return.
            Dim ErrInfo As String = String.Concat(GetResource(1003), Copies.ToString(), Environment.NewLine, ex.Message, Environment.NewLine, Environment.NewLine, GetResource(1004))
            If MsgBox(ErrInfo, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, GetResource(1005)) = MsgBoxResult.Cancel Then
                ppe.Cancel = True
            End If
        End Try
    End Sub

#Region "end of printing"
    ''' <summary>
    ''' Runs at the start of a print job and clears the per-job state so a new job does not reuse
    ''' fonts, rows, cards or counters from the last one; setting Copies to 1 makes OnPrintPage draw
    ''' the inch grid first.
    ''' </summary>
    Private Sub OnBeginPrint(ByVal sender As Object, ByVal pe As System.Drawing.Printing.PrintEventArgs)
        StatusLabel(GetResource(1006))

        ' The progress text is cleared and the duplex flag dropped only when IsDuplex is set.
        If IsDuplex Then
            SetProgressText("")
            IsDuplex = False
        End If

        PageIndex = 0
        RowCount = 0
        Copies = 1
        TotalPages = 0

        BackgroundImagePath = ""

        ' Fonts and the current card are disposed before their references are dropped, so their
        ' resources are freed now rather than left for finalization.
        If Not (PrintFont Is Nothing) Then
            PrintFont.Dispose()
            PrintFont = Nothing
        End If

        If Not (DesignFont Is Nothing) Then
            DesignFont.Dispose()
            DesignFont = Nothing
        End If

        PrintRows = Nothing

        If Not (CurrentCard Is Nothing) Then
            CurrentCard.Dispose()
            CurrentCard = Nothing
        End If

        ' Only CardCtl entries in the cache are disposed and other values are skipped; the whole
        ' cache is then dropped, so code that uses CardCache afterwards has to create it again.
        If Not (CardCache Is Nothing) AndAlso (CardCache.Count > 0) Then
            Dim oCard As Object
            For Each oCard In CardCache.Values
                If Not (oCard Is Nothing) AndAlso (TypeOf (oCard) Is CardCtl) Then
                    CType(oCard, CardCtl).Dispose()
                    oCard = Nothing
                End If
            Next
        End If

        CardCache = Nothing
    End Sub
#End Region

#Region "card position on the page"
    ''' <summary>
    ''' Returns the offset of a card's cell on the sheet from its index, in the template's units.
    ''' Orientation and print order decide whether BeansWide or BeansTall divides the index.
    ''' Example: landscape, DownThenRight, BeansWide 2, BeansTall 4, index 5 gives row Floor(5/2) =
    ''' 2 and column 5 Mod 2 = 1; with Horizontal False the row becomes 4 - 1 - 2 = 1.
    ''' </summary>
    Private Function CalculateCellPosition(ByVal Template As CardTemplate, ByVal CardIndex As Integer, ByVal PrintOrder As PrintOrder, ByVal LandScape As Boolean, ByVal Horizontal As Boolean, ByVal MarginsFirst As Boolean) As PointF
        'big question one, page is landscape, or portrait...

        If ((Template.BeansWide <= 1) AndAlso (Template.BeansTall <= 1)) Then
            ' A template of at most one cell in each direction returns the origin before any paper
            ' margin is added.
            Return New PointF(0, 0)
        End If

        ' CByte throws OverflowException when a computed row or column falls outside 0 to 255,
        ' including a negative row after the flip below; if PrintOrder matches neither case, both
        ' stay 0.
        Dim CardRow As Byte
        Dim CardColumn As Byte

        If (LandScape = True) Then
            Select Case PrintOrder
                Case PrintOrder.DownThenRight
                    CardRow = CByte(Math.Floor(CardIndex / Template.BeansWide))
                    CardColumn = CByte(CardIndex Mod (Template.BeansWide))
                Case PrintOrder.RightThenDown
                    CardRow = CByte((CardIndex Mod (Template.BeansTall)))
                    CardColumn = CByte(Math.Floor(CardIndex / Template.BeansTall))
            End Select

            If (Horizontal = False) Then
                CardRow = CByte(Template.BeansTall - 1 - (CardRow))
            End If
        Else
            Select Case PrintOrder
                Case PrintOrder.DownThenRight
                    CardRow = CByte(Math.Floor(CardIndex / Template.BeansTall))
                    CardColumn = CByte(CardIndex Mod (Template.BeansTall))
                Case PrintOrder.RightThenDown
                    CardRow = CByte((CardIndex Mod (Template.BeansWide)))
                    CardColumn = CByte(Math.Floor(CardIndex / Template.BeansWide))
            End Select
            ' In portrait the row is mirrored against BeansWide, just as in landscape it is
            ' mirrored against BeansTall.
            If (Horizontal = False) Then
                CardRow = CByte(Template.BeansWide - 1 - CardRow)
            End If
        End If
        Dim t1 As Single
        Dim t2 As Single

        ' MarginsFirst decides which crop margin goes into each step: with it, portrait rows step
        ' by crop bottom plus paper height and columns by crop left plus paper width; without it
        ' the two crop margins trade places. Example: portrait with MarginsFirst, margin left 0.5,
        ' crop bottom 0.1, height 2 and row 2 gives t1 = 0.5 + 2 × 2.1 = 4.7.
        If MarginsFirst Then
            If (LandScape = False) Then
                t1 = (Template.PaperMargins.Left) + (CardRow * (Template.PaperCropMargins.Bottom + Template.PaperSize.Height))
                t2 = (Template.PaperMargins.Bottom) + (CardColumn * (Template.PaperCropMargins.Left + Template.PaperSize.Width))
            Else
                t1 = (Template.PaperMargins.Top) + (CardRow * (Template.PaperCropMargins.Left + Template.PaperSize.Width))
                t2 = (Template.PaperMargins.Left) + (CardColumn * (Template.PaperCropMargins.Bottom + Template.PaperSize.Height))
            End If
        Else
            If (LandScape = False) Then
                t1 = (Template.PaperMargins.Left) + (CardRow * (Template.PaperCropMargins.Left + Template.PaperSize.Height))
                t2 = (Template.PaperMargins.Bottom) + (CardColumn * (Template.PaperCropMargins.Bottom + Template.PaperSize.Width))
            Else
                t1 = (Template.PaperMargins.Top) + (CardRow * (Template.PaperCropMargins.Bottom + Template.PaperSize.Width))
                t2 = (Template.PaperMargins.Left) + (CardColumn * (Template.PaperCropMargins.Left + Template.PaperSize.Height))
            End If
        End If
        Return New PointF(t1, t2)
    End Function
#End Region

#Region "archive selection"
    ''' <summary>
    ''' Lets the user pick archive entries in a dialog and returns their tags. Both flags True
    ''' selects all rows, and exactly one True filters on the value of ChoiceVisible. Both flags
    ''' False, no matching rows, or Cancel in the dialog return Nothing.
    ''' </summary>
    Private Function SelectArchiveRows(ByVal ChoiceVisible As Boolean, ByVal ShowHidden As Boolean, ByVal msgHeader As String, ByVal msgSubHeader As String) As SortedList
        Dim drArchiveInfo As DataRow()
        If (ChoiceVisible = True AndAlso ShowHidden = True) Then
            drArchiveInfo = _dataSet.Tables(GetResource(194)).Select("", GetResource(1007))
        ElseIf ChoiceVisible Xor ShowHidden Then
            drArchiveInfo = _dataSet.Tables(GetResource(194)).Select(String.Concat(GetResource(1008), BoolToLong(ChoiceVisible)), GetResource(1007))
        Else
            Return Nothing
        End If

        If drArchiveInfo.Length = 0 Then Return Nothing

        ' Bind the data rows to list items.
        Dim items(drArchiveInfo.Length - 1) As ListViewItem

        Dim i As Integer = 0
        Do Until i > drArchiveInfo.Length - 1
            ' Each item shows the text of one column and carries another column's value as its
            ' Tag, which becomes the value returned for it.
            items(i) = New ListViewItem(drArchiveInfo(i).Item(GetResource(196)).ToString())
            items(i).Tag = drArchiveInfo(i).Item(GetResource(195))
            i += 1
        Loop

        If Not (items Is Nothing) AndAlso (items.Length > 0) Then
            Dim cols() As ColumnHeader = {New ColumnHeader}
            cols(0).Text = GetResource(136)

            Dim frmArchiveChoice As ArchiveRestore = New ArchiveRestore
            frmArchiveChoice.Header = msgHeader
            frmArchiveChoice.SubHeader = msgSubHeader

            frmArchiveChoice.Columns = cols
            frmArchiveChoice.Items = items
            frmArchiveChoice.Cancel = True
            If (frmArchiveChoice.ShowDialog() = Windows.Forms.DialogResult.Cancel) Then
                ' The dialog is disposed on both exits because closing a form shown with
                ' ShowDialog does not dispose it.
                frmArchiveChoice.Dispose()
                Return Nothing
            End If

            ' The keys are running counters from 0 rather than row values, so the SortedList keeps
            ' the order of the items array and equal tags cannot collide.
            frmArchiveChoice.GetSelectedItems(items)
            Dim iEntry As Integer = 0
            Dim sList As New SortedList(items.Length)
            Dim lvi As ListViewItem
            For Each lvi In items
                sList.Add(iEntry, lvi.Tag)
                iEntry += 1
            Next
            frmArchiveChoice.Dispose()
            Return sList
        End If
    End Function

    ''' <summary>
    ''' Maps each entry's text to its value for rows whose type column is not in notin, using the
    ''' same row filter as SelectArchiveRows. Both flags False or no matching rows give Nothing, but
    ''' rows that are all excluded give an empty list.
    ''' </summary>
    Private Function GetFieldValuesExcluding(ByVal ChoiceVisible As Boolean, ByVal ShowHidden As Boolean, ByVal ParamArray notin() As Routines.FieldDescriptor.FieldDataTypes) As SortedList
        Dim sList As New SortedList

        Dim drArchiveInfo As DataRow()
        If (ChoiceVisible = True AndAlso ShowHidden = True) Then
            drArchiveInfo = _dataSet.Tables(GetResource(194)).Select("", GetResource(1007))
        ElseIf ChoiceVisible Xor ShowHidden Then
            drArchiveInfo = _dataSet.Tables(GetResource(194)).Select(String.Concat(GetResource(1008), BoolToLong(ChoiceVisible)), GetResource(1007))
        Else
            Return Nothing
        End If

        If drArchiveInfo.Length = 0 Then Return Nothing

        ' Excluded types are keyed by their enum names because the type column is compared as
        ' text; a type repeated in notin makes Hashtable.Add throw.
        Dim BannedTypes As Hashtable = New Hashtable


        Dim m_FDT As Routines.FieldDescriptor.FieldDataTypes
        For Each m_FDT In notin
            BannedTypes.Add(m_FDT.ToString(), m_FDT)
        Next

        Dim i As Integer = 0
        Do Until i > drArchiveInfo.Length - 1
            If Not (BannedTypes.ContainsKey(drArchiveInfo(i).Item(GetResource(198)).ToString())) Then
                ' The SortedList is keyed by entry text, so results come back sorted by text, and
                ' two rows with the same text make Add throw ArgumentException.
                sList.Add(drArchiveInfo(i).Item(GetResource(196)).ToString(), drArchiveInfo(i).Item(GetResource(195)))
            End If
            i += 1
        Loop

        Return sList
    End Function
#End Region

#Region "minor menu setup"
    ''' <summary>
    ''' Builds the main menu bar in a fixed order, with a supplier entry under the save command and
    ''' three template commands under the new command; any failure goes to Routines.ShowError
    ''' instead of escaping.
    ''' </summary>
    Protected Sub SetupMenus()
        Try
            McOpenTemplate = New MenuCommand(GetResource(1009))
            McOpenTemplate.Description = GetResource(1010)

            ViewLastMenu = New MenuCommand(GetResource(1011))
            ViewLastMenu.Description = GetResource(1012)

            ViewBeanMenu = New MenuCommand(GetResource(1013))
            ViewBeanMenu.Description = GetResource(1014)

            EditMenuCommand = New MenuCommand(GetResource(1015))
            EditMenuCommand.Description = GetResource(1016)

            McSave = New MenuCommand(GetResource(1017))
            McSave.Description = GetResource(1018)

            ' When the license holds a non-empty value under this key, that value is appended to
            ' the supplier entry's text; otherwise a fixed resource text is used. Both variants
            ' route clicks to OnMenuCommandClick.
            If Not (License.Licensee.Item(GetResource(824)) Is Nothing) AndAlso
                (License.Licensee.Item(GetResource(824)).Length > 0) Then

                mcSupplier = New MenuCommand(String.Concat(GetResource(1019), License.Licensee.Item(GetResource(824))), New EventHandler(AddressOf OnMenuCommandClick))
            Else
                mcSupplier = New MenuCommand(GetResource(1021), New EventHandler(AddressOf OnMenuCommandClick))
            End If

            mcSupplier.Description = GetResource(1021)

            McSave.MenuCommands.Add(mcSupplier)

            McFileNew = New MenuCommand(GetResource(1022))
            McFileNew.Description = GetResource(1023)
            ' These three subcommands get their handlers in the constructor, unlike the top-level
            ' commands created in this method.
            McNewTemplate = New MenuCommand("[McNewTemplate]", AddressOf CreateNewTemplate)
            McTemplateSettings = New MenuCommand("[McTemplateSettings]", AddressOf EditTemplate)
            McFileDeleteTemplate = New MenuCommand("[McFileDeleteTemplate]", AddressOf DeleteTemplate)
            McFileNew.MenuCommands.AddRange(New MenuCommand() {McNewTemplate, McTemplateSettings, McFileDeleteTemplate})

            mcUpdate = New MenuCommand(GetResource(1024))
            mcUpdate.Description = GetResource(1025)

            ' The update command is added to the bar while hidden, so it holds its place there
            ' without being shown.
            mcUpdate.Visible = False

            MainMenu().MenuCommands.AddRange(New MenuCommand() {McOpenTemplate, ViewLastMenu, ViewBeanMenu, EditMenuCommand, McSave, McFileNew, mcUpdate})

            Menus.SetMenuMain(Me, McOpenTemplate)
            Menus.SetMenuMain(Me, McFileNew)
            Menus.SetMenuMain(Me, mcUpdate)

            MainMenu().Dock = DockStyle.Top
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try
    End Sub

#End Region

#Region "the poorly named menu items: I Hate Menus"
    ''' <summary>
    ''' WithEvents lets Handles clauses in the class bind to these commands' events;
    ''' McTemplateSettings and McFileDeleteTemplate are Friend and are the two in this group that
    ''' SetupMenus assigns.
    ''' </summary>
    Private WithEvents McFileImportExport As MenuCommand
    Private WithEvents McFileImport As MenuCommand
    Private WithEvents McFileExport As MenuCommand
    Private WithEvents McFileBackup As MenuCommand
    Private WithEvents McFileRestore As MenuCommand
    Private WithEvents McFilePrintMugbook As MenuCommand
    Private WithEvents McFilePrint8Up As MenuCommand
    Private WithEvents McFilePrintAvery As MenuCommand
    Private WithEvents McFileLockTabs As MenuCommand
    Private WithEvents McFilePageSetup As MenuCommand
    Private WithEvents McFilePrinterSetup As MenuCommand
    Private WithEvents McFilePrintPreview As MenuCommand
    Private WithEvents McFileExit As MenuCommand
    Private WithEvents McFileUseTwain As MenuCommand
    Private WithEvents McFileUseDirectShow As MenuCommand
    Friend WithEvents McTemplateSettings As MenuCommand
    Private WithEvents McFilePrint As MenuCommand
    Private WithEvents McFileShowTemplateSettings As MenuCommand
    Friend WithEvents McFileDeleteTemplate As MenuCommand
    Private WithEvents McFileMakeBean As MenuCommand
    Private WithEvents McFileGrindBean As MenuCommand
    Private WithEvents McFileMergeBean As MenuCommand
    Private WithEvents McFileRemoveBean As MenuCommand
    Private WithEvents McFileExportEagle As MenuCommand
    Private WithEvents McFileExportEagleId As MenuCommand
    Private WithEvents McFileExportSasi As MenuCommand
    Private WithEvents McFileExportSasiXp As MenuCommand
    Private WithEvents McFileAcquireSelect As MenuCommand
    Private WithEvents McFileTwainSelect As MenuCommand
    Private WithEvents McFileDirectShowSelect As MenuCommand
#End Region

#Region "Card"

#End Region



End Class
