' Drives the form's tab changes, help-topic text, saved window state, and the layout and painting
' of its preview images and vertical header. The RefreshDocumentState event handler saves and
' reloads card data and may redirect to tab 2 after a license or administrator check. It then sets
' toolbar and record controls for the selected tab and keeps the tab index in a static local for
' its next call. OnResizeLayout sizes both picture boxes to their areas while keeping the aspect
' ratio. OnPanelPaint shrinks a bold font until vertical text fits and caches it in HeaderFont
' until IsHeaderMeasureDue is set again. HandleMenuCommand looks up a command's Tag in
' StaticFieldValues and writes formatted text into the read-only viewer that InitializeViewer
' places inside htmlTopicPanel.
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports Crownwood.Magic.Menus


Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region "Declarations"


#End Region


    Private Sub OnIdleEvent(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub


    ''' <summary>
    ''' Returns without changes when the command's Tag is Nothing, empty or not a key of
    ''' StaticFieldValues; otherwise the stored topic string is matched with FieldNameRegex to get
    ''' both the panel caption and the body text.
    ''' </summary>
    Private Sub HandleMenuCommand(ByVal command As MenuCommand)
        If command.Tag IsNot Nothing Then
            If Len(CStr(command.Tag)) = 0 Then
                Exit Sub
            End If
            If Not StaticFieldValues.ContainsKey(command.Tag) Then
                Exit Sub
            End If
            Dim sHelpTopic As String = CStr(StaticFieldValues(command.Tag))
            Dim sHelpTopicText As String = ""
            If sHelpTopic IsNot Nothing AndAlso Len(sHelpTopic) > 0 Then
                Dim m As Match = FieldNameRegex.Match(sHelpTopic)
                If m.Groups("").Captures.Count > 0 Then
                    ' The caption uses the named group's text when that group captured something,
                    ' otherwise the literal "<D>".
                    htmlTopicPanel.Caption = m.Groups("").Value
                Else
                    htmlTopicPanel.Caption = "<D>"
                End If
                ' When the panel is collapsed only the caption is updated, and the viewer keeps
                ' its old text until the panel is open on a later command.
                If htmlTopicPanel.Collapsed Then
                    Exit Sub
                End If
                If m.Groups("").Captures.Count > 0 Then
                    sHelpTopicText = m.Groups("").Value
                Else
                    sHelpTopicText = ""
                End If
                ' If the group gave no text, the whole stored topic string is used as the body
                ' instead.
                If Len(sHelpTopicText) = 0 Then
                    If m.Groups("").Captures.Count = 0 Then
                        If m.Groups("").Captures.Count = 0 Then
                            sHelpTopicText = sHelpTopic
                        End If
                    End If
                End If
                ' Regex.Replace treats the search text as a pattern, so this removes each
                ' paragraph element together with its content.
                sHelpTopicText = Regex.Replace(sHelpTopicText, "<P>(.+?)</P>", "")
                ' HelpTopicFormat is the format string here: {0} receives the topic text and {1}
                ' SelectedFilePath. String.Format throws if this format string is Nothing or holds
                ' a placeholder above {1}.
                StaticTextEditor.Text = String.Format(HelpTopicFormat, sHelpTopicText, SelectedFilePath)
            ElseIf Len(StaticTextEditor.Text) > 0 Then
                StaticTextEditor.Text = ""
            End If
        End If

    End Sub


    ''' <summary>
    ''' Creates the viewer only if none exists yet, then docks it into htmlTopicPanel under the
    ''' panel header.
    ''' </summary>
    Private Sub InitializeViewer()
        If StaticTextEditor Is Nothing Then
            StaticTextEditor = New RichTextBoxSupportsXHTML.RichTextBoxSupportsXHTML
        End If
        StaticTextEditor.Name = ""
        Me.htmlTopicPanel.Controls.Add(StaticTextEditor)
        ' Inset 2 pixels on each side (width minus 4) and starting below the header, so it fills
        ' the rest of the panel; the four-way anchor then keeps it sized with the panel.
        StaticTextEditor.Location = New Point(2, htmlTopicPanel.HeaderHeight)
        StaticTextEditor.Size = New Size(htmlTopicPanel.Width - 4, htmlTopicPanel.Height - htmlTopicPanel.HeaderHeight)
        StaticTextEditor.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        StaticTextEditor.BackColor = Color.PaleGoldenrod
        StaticTextEditor.BorderStyle = System.Windows.Forms.BorderStyle.None
        StaticTextEditor.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        StaticTextEditor.DetectUrls = True
        StaticTextEditor.AllowDrop = True
        ' Read-only and disabled, with its panel disabled too, so the viewer only shows text set
        ' by HandleMenuCommand.
        StaticTextEditor.ReadOnly = True
        StaticTextEditor.Enabled = False
        htmlTopicPanel.Enabled = False
        ' Clicks on the viewer hand focus back to the tab control.
        AddHandler StaticTextEditor.MouseClick, AddressOf Me.OnViewerMouseClick

    End Sub

    Private Sub OnViewerMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        tabControl.Focus()
    End Sub


    ''' <summary>
    ''' Exceptions are caught and dropped, so a failure in any step skips the rest, including the
    ''' update of _dragStartY and UpdateMenuStatus at the end.
    ''' </summary>
    Private Sub RefreshDocumentState(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

            ' Holds the previously selected tab index between calls; -1 before the first call. It
            ' is written at the end and read in the tab 1 branch below.
            Static _dragStartY As Integer = -1

            UpdateCaption()
            ' A locked card saves the dataset first, and a failed save is kept in ExportFailed so
            ' the later save step retries it.
            If IsCardLocked Then
                ExportFailed = Not Routines.SaveDataSet(_dataSet, "")
                RebuildColumns(dataCardCtl)
            End If

            If Not _isLoading Then
                ' After edits or while busy, the design card is reloaded from its file. When the
                ' data card shows the same file, the data card is refreshed too and the record
                ' whose index is in recordGrid.Tag is rebound (-1 means none). IsBusy is cleared
                ' only when the combo box has text.
                If IsBusy OrElse designCardCtl.Modified Then
                    If cardFileComboBox.Text IsNot Nothing AndAlso Len(cardFileComboBox.Text) > 0 Then
                        ReloadCard(designCardCtl.FileName, designCardCtl)
                        If designCardCtl.FileName = dataCardCtl.FileName Then
                            CopyCardFile(dataCardCtl.FileName, dataCardCtl)
                            If _dataSet IsNot Nothing Then
                                RefreshCardData(dataCardCtl)
                                If CInt(recordGrid.Tag) > -1 Then
                                    BindCardRecord(dataCardCtl, CInt(recordGrid.Tag))
                                End If
                            End If
                        End If
                        IsBusy = False
                    End If
                End If
            End If

            ' Saves again while an earlier save failed or changes are pending; each attempt
            ' overwrites ExportFailed with its result.
            If ExportFailed OrElse HasUnsavedChanges Then
                ExportFailed = Not Routines.SaveDataSet(_dataSet, "")
            End If

            ' On tabs 0 and 1, a True result from the license check forces tab 2 and exits before
            ' any toolbar state is set.
            If Not IsSplashShown AndAlso Not _isLoading Then
                Select Case tabControl.SelectedIndex
                    Case 0, 1
                        If Routines.CheckLicenseExpiry(License, Routines.LicenseCheckMode.Designer, True) Then
                            tabControl.SelectedIndex = 2
                            Exit Sub
                        End If
                End Select
            End If

            ' On tabs 0 and 1 with IsAdministrator set, a logon prompt is shown, and if the flag
            ' is still set afterwards tab 2 is selected and the method exits.
            If IsAdministrator Then
                If tabControl.SelectedIndex = 0 OrElse tabControl.SelectedIndex = 1 Then
                    PromptAdministratorLogon()
                    If IsAdministrator Then
                        tabControl.SelectedIndex = 2
                        Exit Sub
                    End If
                End If
            End If

            If Not _isLoading Then
                ' Tab 0 disables every card action. Tab 1 enables erase, verify and engine only
                ' when the design card is loaded with a file name. Tab 2 shows the record controls
                ' only when the data card has a file and exactly one grid row is selected.
                Select Case tabControl.SelectedIndex
                    Case 0
                        btnNext.Enabled = False
                        tspEraseCard.Enabled = False
                        tspVerifyCard.Enabled = False
                        tsiVerifyCard.Enabled = False
                        tspCardEngine.Enabled = False
                        tsiCardEngine.Enabled = False
                        tspLastAction.Enabled = False
                        tsiLastAction.Enabled = False
                    Case 1
                        btnNext.Enabled = False
                        If designCardCtl.IsLoaded AndAlso designCardCtl.FileName IsNot Nothing AndAlso Len(designCardCtl.FileName) > 0 Then
                            tspEraseCard.Enabled = True
                            tspVerifyCard.Enabled = True
                            tsiVerifyCard.Enabled = True
                            tspCardEngine.Enabled = True
                        Else
                            tspEraseCard.Enabled = False
                            tspVerifyCard.Enabled = False
                            tsiVerifyCard.Enabled = False
                            tspCardEngine.Enabled = False
                        End If
                        tsiCardEngine.Enabled = False
                        tspLastAction.Enabled = False
                        tsiLastAction.Enabled = False
                    Case 2
                        If dataCardCtl.FileName IsNot Nothing AndAlso Len(dataCardCtl.FileName) > 0 AndAlso dataGrid.SelectedRows.Count = 1 Then
                            ' In design mode the decision is stored in recordPanel.Tag instead of
                            ' showing the panels and enabling the buttons.
                            If IsDesignMode Then
                                recordPanel.Tag = True
                            Else
                                recordGroupBox.Visible = True
                                recordPanel.Visible = True
                                btnNext.Enabled = True
                                tspEraseCard.Enabled = True
                                tspVerifyCard.Enabled = True
                            End If
                        Else
                            If IsDesignMode Then
                                recordPanel.Tag = False
                            End If
                            recordGroupBox.Visible = False
                            recordPanel.Visible = False
                            btnNext.Enabled = False
                            tspEraseCard.Enabled = False
                            tspVerifyCard.Enabled = False
                        End If
                        tsiCardEngine.Enabled = True
                        tspLastAction.Enabled = True
                        tsiLastAction.Enabled = True
                        tsiVerifyCard.Enabled = False
                        tspCardEngine.Enabled = False
                End Select
            End If

            ' This block runs even while loading, unlike the toolbar block above.
            Select Case tabControl.SelectedIndex
                Case 1
                    ' An empty card list on tab 1 turns off dropping on the design card and offers
                    ' to create a new card, but not while loading or while the splash is shown.
                    If cardFileComboBox.Items.Count = 0 AndAlso Not _isLoading AndAlso Not IsSplashShown Then
                        designCardCtl.AllowDrop = False
                        If MsgBox(String.Format("", Application.ProductName, Application.ProductName, ""), MsgBoxStyle.YesNo, Application.ProductName) = MsgBoxResult.Yes Then
                            CreateNewCard()
                        End If
                    ElseIf _dragStartY = 2 AndAlso dataCardCtl.FileName IsNot Nothing AndAlso Len(dataCardCtl.FileName) > 0 Then
                        cardFileComboBox.Text = dataCardCtl.FileName
                    End If
                    FitImageToPanel()
                    ' Releases any mouse capture left on the card control from before the tab
                    ' switch.
                    If designCardCtl.Capture Then
                        designCardCtl.Capture = False
                    End If
                Case 2
                    ' When the data table has no rows, the design card's file is copied into the
                    ' data card so tab 2 has a card to show.
                    If _dataSet IsNot Nothing AndAlso _dataSet.Tables("").Rows.Count = 0 AndAlso Not _isLoading AndAlso Not IsSplashShown _
                       AndAlso designCardCtl.IsLoaded AndAlso Len(designCardCtl.FileName) > 0 Then
                        CopyCardFile(designCardCtl.FileName, dataCardCtl)
                    End If
                    If Len(dataComboBox.Text) = 0 Then
                        dataComboBox.Text = ""
                    End If
                    If dataCardCtl.Capture Then
                        dataCardCtl.Capture = False
                    End If
            End Select

            _dragStartY = tabControl.SelectedIndex
            UpdateMenuStatus()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Records the form's Location in LastMouseLocation only in the Normal state, so minimized or
    ''' maximized positions are never stored.
    ''' </summary>
    Private Sub SaveRestoredLocation(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not _isLoading AndAlso Not IsSplashShown AndAlso WindowState = FormWindowState.Normal Then
            LastMouseLocation = Location
        End If
    End Sub

    ''' <summary>
    ''' CardSize takes the size only in the Normal state. IsCardModified becomes True when maximized
    ''' and False when normal, and is left unchanged when minimized, so the maximized flag survives
    ''' a minimize.
    ''' </summary>
    Private Sub SaveRestoredBounds(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not _isLoading AndAlso Not IsSplashShown Then
            If WindowState = FormWindowState.Normal Then
                CardSize = Size
            End If
            If Not WindowState = FormWindowState.Minimized Then
                IsCardModified = WindowState = FormWindowState.Maximized
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sizes previewPictureBox to the group box while keeping the image's aspect ratio, and centres
    ''' it on the group box in the parent's coordinates. Example: a 400x200 image (ratio 0.5) in a
    ''' 300x300 client area (ratio 1) takes the Else branch, giving height 300*0.5 = 150 and the
    ''' group box's full width.
    ''' </summary>
    Private Sub FitImageToPanel()
        If previewPictureBox.Image Is Nothing Then
            Exit Sub
        End If
        Dim imageHeight As Integer
        Dim img As Image = previewPictureBox.Image
        Dim imageLeft, imageTop, imageWidth As Integer
        ' A taller ratio than the client area means height is the limit, so width is derived from
        ' it; otherwise width is the limit.
        If img.Size.Height / img.Size.Width > previewGroupBox.ClientSize.Height / previewGroupBox.ClientSize.Width Then
            imageHeight = previewGroupBox.Height
            imageWidth = CInt(previewGroupBox.ClientSize.Height / (img.Size.Height / img.Size.Width))
        Else
            imageHeight = CInt(previewGroupBox.ClientSize.Width * (img.Size.Height / img.Size.Width))
            imageWidth = previewGroupBox.Width
        End If
        imageTop = previewGroupBox.Top + previewGroupBox.Height \ 2 - imageHeight \ 2
        imageLeft = previewGroupBox.Left + previewGroupBox.Width \ 2 - imageWidth \ 2
        previewPictureBox.SetBounds(imageLeft, imageTop, imageWidth, imageHeight)
        img = Nothing
    End Sub

    ''' <summary>
    ''' Fits cardPictureBox into the tab page with 10-pixel margins above the navigation panel.
    ''' Example: a 500x400 page with navigationPanel.Top at 350 gives an available area of 480x330.
    ''' A 600x300 image (ratio 0.5 &lt; 0.6875) becomes 480x240 at left 10, top 10+165-120 = 55.
    ''' </summary>
    Private Sub CenterPreviewImage()
        If cardPictureBox.Image Is Nothing Then
            Exit Sub
        End If
        Dim imageHeight As Integer
        Dim img As Image = cardPictureBox.Image
        Dim marginLeft, availableHeight, availableWidth As Integer
        Dim marginTop As Integer = 10
        marginLeft = 10
        availableWidth = previewTabPage.Width - 2 * marginLeft
        ' The page height minus the top margin, the strip from navigationPanel.Top down, and a
        ' 10-pixel gap above that panel.
        availableHeight = previewTabPage.Height - marginTop - (previewTabPage.Height - navigationPanel.Top) - 10
        Dim imageWidth As Integer
        If img.Size.Height / img.Size.Width > availableHeight / availableWidth Then
            imageHeight = availableHeight
            imageWidth = CInt(availableHeight / (img.Size.Height / img.Size.Width))
        Else
            imageHeight = CInt(availableWidth * (img.Size.Height / img.Size.Width))
            imageWidth = availableWidth
        End If
        ' Never enlarges: if either fitted dimension exceeds the image's own size, both fall back
        ' to the image's natural size.
        If imageWidth > img.Width OrElse imageHeight > img.Height Then
            imageWidth = img.Width
            imageHeight = img.Height
        End If
        marginTop = 10 + availableHeight \ 2 - imageHeight \ 2
        marginLeft = 10 + availableWidth \ 2 - imageWidth \ 2
        cardPictureBox.SetBounds(marginLeft, marginTop, imageWidth, imageHeight)
        img = Nothing
    End Sub

    ''' <summary>
    ''' Repositions both preview images and the panels, then widens dropPanel to the tab control in
    ''' design mode with IsDropHintShown set during the change.
    ''' </summary>
    Private Sub OnResizeLayout(ByVal sender As Object, ByVal e As System.EventArgs)
        FitImageToPanel()
        CenterPreviewImage()
        ArrangePanels()
        If IsDesignMode Then
            IsDropHintShown = True
            dropPanel.Width = tabControl.Width
            IsDropHintShown = False
        End If
        ' Forces an immediate repaint so the new layout shows at once.
        tabControl.Refresh()
    End Sub


    ''' <summary>
    ''' The font and text offsets are measured only when IsHeaderMeasureDue is set. Later paints
    ''' reuse HeaderFont and the static offsets, so the shrinking loop runs once per request rather
    ''' than on every paint.
    ''' </summary>
    Private Sub OnPanelPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Static _textOffsetX As Single
        Static _textOffsetY As Single
        Dim leftPanel As Panel
        Dim currentFont As Font
        Dim MaxSize As SizeF
        Try
            leftPanel = CType(sender, Panel)

            If IsHeaderMeasureDue Then

                currentFont = New Font(Me.Font, FontStyle.Bold)
                HeaderFontSize = currentFont.Size

                Using measureFormat As New StringFormat(StringFormatFlags.DirectionVertical)
                    MaxSize = e.Graphics.MeasureString("", currentFont, New PointF(0, 0), measureFormat)
                End Using

                ' Shrinks the bold font by 0.25 pt per pass until the vertically measured text
                ' fits both panel dimensions; each replaced font is disposed as soon as its
                ' successor exists.
                While leftPanel.Height < MaxSize.Height OrElse leftPanel.Width < MaxSize.Width
                    ' Rounding to two decimals keeps the steps exact, e.g. 9 -> 8.75 -> 8.5.
                    HeaderFontSize = CSng(Math.Round(currentFont.Size - 0.25, 2))
                    Dim previousFont As Font = currentFont
                    ' Stops at 1 pt even if the text still does not fit.
                    If HeaderFontSize < 1 Then
                        HeaderFontSize = 1
                        currentFont = New Font(previousFont.Name, HeaderFontSize, FontStyle.Bold)
                        previousFont.Dispose()
                        Exit While
                    End If
                    currentFont = New Font(previousFont.Name, HeaderFontSize, FontStyle.Bold)
                    previousFont.Dispose()

                    Using measureFormat As New StringFormat(StringFormatFlags.DirectionVertical)
                        MaxSize = e.Graphics.MeasureString("", currentFont, New PointF(0, 0), measureFormat)
                    End Using
                End While

                ' A clone is stored so the working font can be disposed while HeaderFont stays
                ' usable for later paints.
                HeaderFont = CType(currentFont.Clone(), Font)
                currentFont.Dispose()
                currentFont = Nothing
                ' Centres the text, e.g. a 30-pixel-wide panel with 14-pixel-wide text gives an X
                ' offset of 8.
                _textOffsetX = (leftPanel.Width - MaxSize.Width) / 2
                _textOffsetY = (leftPanel.Height - MaxSize.Height) / 2

                IsHeaderMeasureDue = False
            End If


            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.CompositingQuality = CompositingQuality.HighQuality

            Using drawFormat As New StringFormat(StringFormatFlags.DirectionVertical)
                e.Graphics.DrawString("", HeaderFont, SystemBrushes.ControlText, _textOffsetX, _textOffsetY, _
                   drawFormat)
            End Using

        Catch ex As System.Exception
            ' Errors during measuring or drawing are reported through Routines.ShowError instead
            ' of ending the paint with an exception.
            Routines.ShowError(ex, True, False, True)
        End Try
    End Sub

End Class
