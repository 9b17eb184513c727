' Lets the user replace the picture in the current annotated image box with a file they choose,
' and updates every card layout that pointed at the old picture. OpenFileClick checks the pick and
' releases the old picture and both on-screen cards. It then calls TryImportFile, which copies the
' file into Routines.ImageFolder or scales it through ResizeImage. After that it rewrites the
' matching layouts in a scratch CardCtl and reloads the cards. The picture box's Tag holds the
' current file name, and CardCtl1/CardCtl2.FileName show which layouts are on screen. The last
' handlers cover image acquisition, three tool buttons, Escape-to-undo in text boxes and
' multi-selection in LvSelectedFields, which tracks rows in SelectedItems.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits Form

#Region "  Members  "

#End Region

    ''' <summary>
    ''' Nothing changes when the dialog is cancelled or when the chosen path equals
    ''' Routines.ImageFolder plus the current Tag, so picking the picture already shown is a no-op.
    ''' </summary>
    Friend Sub OpenFileClick(ByVal sender As Object, ByVal e As EventArgs)

#Region "Variable Declaration"
        Dim dlgCreate As OpenFileDialog
        Dim strFullPath As String
        Dim strOldImage As String = Nothing
        Dim strExtension As String
        Dim strCard1File As String
        Dim strCard2File As String
        Dim strNewImage As String
        Dim strDoc As String

        Dim blnUseExisting As Boolean
        Dim blnProgress As Boolean = False
        Dim card1 As WeldeVik.Controls.CardCtl = Nothing

        Dim col As Int32
#End Region

        dlgCreate = CreateOpenFileDialog()

        With dlgCreate
            .CheckFileExists = True
            .RestoreDirectory = False
            .Title = "<string 728>"
            .FilterIndex = 1
            ' With an empty Filter the dialog lists every file, so the file type is checked only
            ' after the pick, by extension.
            .Filter = ""
            ' FileName is seeded with the folder remembered from the previous successful pick.
            .FileName = LastImageFolder
        End With

        If dlgCreate.ShowDialog() = DialogResult.OK Then
            ' Tag holds the picture's name relative to Routines.ImageFolder. For example, Tag
            ' "photo1" is skipped only when the dialog returns exactly ImageFolder & "photo1".
            If CurrentAnnotatedImageBox(Me).Tag Is Nothing OrElse Len(CStr(CurrentAnnotatedImageBox(Me).Tag)) = 0 OrElse dlgCreate.FileName <> Routines.ImageFolder & CStr(CurrentAnnotatedImageBox(Me).Tag) Then
                ' DoEvents lets the wait cursor and the closed dialog repaint before the long work
                ' starts.
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Application.DoEvents()
                Try
                    strFullPath = dlgCreate.FileName
                    ' LastImageFolder now holds the folder of the chosen picture and seeds the
                    ' dialog's FileName next time.
                    LastImageFolder = New FileInfo(strFullPath).DirectoryName
                    ' Extension keeps its leading dot, and the Select below lowercases it, so
                    ' letter case in the file name does not matter.
                    strExtension = New FileInfo(strFullPath).Extension

                    ' An unsupported extension returns here, before the old picture is disposed,
                    ' so the box keeps showing it.
                    Select Case LCase(strExtension)
                        Case "<string 724>", "<string 726>", "<string 717>", "<string 722>", "<string 723>", "<string 725>", "<string 729>"
                        Case Else
                            MsgBox("<string 730>", MsgBoxStyle.Critical, Application.ProductName)
                            Return
                    End Select

                    ' Only the old file's name, not its path, is kept in strOldImage, because
                    ' layouts are matched by name ending. Disposing the Image releases the picture
                    ' box's hold on it before the import runs.
                    If CurrentAnnotatedImageBox(Me).Tag IsNot Nothing AndAlso Len(CStr(CurrentAnnotatedImageBox(Me).Tag)) > 0 Then
                        strOldImage = New FileInfo(CStr(CurrentAnnotatedImageBox(Me).Tag)).Name
                        CurrentAnnotatedImageBox(Me).Image.Dispose()
                        CurrentAnnotatedImageBox(Me).Image = Nothing
                        CurrentAnnotatedImageBox(Me).Tag = Nothing
                    End If

                    ' The open cards' file names are kept before clearing, so the loop below
                    ' can tell which rewritten layout is on screen, and a card it leaves cleared
                    ' is loaded again after it. Clearing and collecting first lets finalizers
                    ' release anything still holding the files.
                    strCard2File = CardCtl2.FileName
                    CardCtl2.FileName = Nothing
                    CardCtl2.Clear()
                    strCard1File = CardCtl1.FileName
                    CardCtl1.FileName = Nothing
                    CardCtl1.Clear()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ' When the import fails, the box stays empty, the layout pass is skipped and
                    ' the cleared cards are reloaded unchanged below.
                    If TryImportFile(strFullPath) Then
                        strNewImage = New FileInfo(strFullPath).Name
                        Dim picture As PictureBox = CurrentAnnotatedImageBox(Me)
                        ' LoadPicture gets only the file name, in the same form the Tag uses.
                        LoadPicture(picture, strNewImage)
                        RefreshControl(picture)
                        ImageLoaded = True
                        Me.Refresh()

                        ' The layout pass needs a previous picture name to search for, so a box
                        ' that was empty before has no layouts to rewrite.
                        If strOldImage IsNot Nothing AndAlso Len(strOldImage) > 0 Then
                            Try
                                ' Start reports whether a progress popup is shown, and blnProgress
                                ' then guards each update and the Finish call in the Finally
                                ' block.
                                blnProgress = PopupProgress.Start("<string 731>", "<string 732>", CardFileList.Items.Count, PopupProgress.ProgressMode.Normal, False, Me)
                                ' One scratch CardCtl is reused for every layout in the list and
                                ' is disposed once in the Finally block below.
                                card1 = New WeldeVik.Controls.CardCtl

                                For Each strDoc In CardFileList.Items
                                    If Not strDoc Like "<string 733>" Then
                                        If blnProgress Then
                                            PopupProgress.UpdateProgress(-1, "<string 734>" & strDoc, "")
                                        End If
                                        Try
                                            blnUseExisting = False
                                            ' col is reset for each layout before being passed to
                                            ' LoadFile.
                                            col = 0
                                            card1.LoadFile(Routines.TemplateFolder, strDoc, col)

                                            ' Both image slots are tested on their own, and
                                            ' either match marks the layout for rewriting. The
                                            ' new path is Routines.StaticImageFolder plus the new file
                                            ' name.
                                            If card1.Image1.FileName.EndsWith("<string 735>" & strOldImage) Then
                                                card1.Image1.FileName = Routines.StaticImageFolder & strNewImage
                                                blnUseExisting = True
                                            End If

                                            If card1.Image2.FileName.EndsWith("<string 735>" & strOldImage) Then
                                                card1.Image2.FileName = Routines.StaticImageFolder & strNewImage
                                                blnUseExisting = True
                                            End If

                                            ' Only layouts with a changed image slot are written
                                            ' back through CopyCardFile, and only those that are
                                            ' also on screen are reloaded into CardCtl1 or
                                            ' CardCtl2.
                                            If blnUseExisting Then
                                                CopyCardFile(strDoc, card1)
                                                Dim card As WeldeVik.Controls.CardCtl
                                                ' The names saved before clearing identify the
                                                ' on-screen layouts. The order is view modes, then
                                                ' values, then columns, then the record binding.
                                                If strCard1File = strDoc Then
                                                    card = CardCtl1
                                                    UpdateViewModes(strDoc, card)
                                                    LoadCardValues(card)
                                                    RebuildColumns(CardCtl1)
                                                    BindCardRecord(CardCtl1, -1)
                                                End If
                                                If strCard2File = strDoc Then
                                                    CardCtl2.FileName = Nothing
                                                    card = CardCtl2
                                                    UpdateViewModes(strDoc, card)
                                                    LoadSecondCardValues(card)
                                                    RebuildColumns(CardCtl2)
                                                    ' The second card is rebound only when
                                                    ' GrdDataEdit.Tag holds a number. The first card
                                                    ' always binds with -1.
                                                    If GrdDataEdit.Tag IsNot Nothing AndAlso IsNumeric(CStr(GrdDataEdit.Tag)) Then
                                                        BindCardRecord(CardCtl2, CInt(GrdDataEdit.Tag))
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' A failure on one layout is shown and the loop goes
                                            ' on with the next layout, so one bad file does not
                                            ' stop the rest.
                                            Routines.ShowError(ex, True, False, True)
                                        End Try
                                    End If
                                Next
                            Catch ex As Exception
                                ' Failures outside the per-layout Try, such as starting the
                                ' progress popup, are wrapped and reach the outer Catch. In that
                                ' case the reload block below is skipped.
                                Throw New ApplicationException("<string 736>", ex)
                            Finally
                                ' This cleanup runs on success and on failure, so the scratch card
                                ' and the progress popup never outlive the pass.
                                If card1 IsNot Nothing Then
                                    card1.Dispose()
                                    card1 = Nothing
                                End If
                                If blnProgress Then
                                    PopupProgress.Finish("")
                                    blnProgress = False
                                End If
                            End Try
                        End If
                    End If

                    ' A card that the layout pass did not reload (no previous picture, a failed
                    ' import, or no layout naming the old picture) gets its own layout back.
                    If strCard1File <> Nothing AndAlso CardCtl1.FileName = Nothing Then
                        ReloadCard(strCard1File, CardCtl1)
                        BindCardRecord(CardCtl1, -1)
                    End If
                    If strCard2File <> Nothing AndAlso CardCtl2.FileName = Nothing Then
                        ReloadCard(strCard2File, CardCtl2)
                        If GrdDataEdit.Tag IsNot Nothing AndAlso IsNumeric(CStr(GrdDataEdit.Tag)) Then BindCardRecord(CardCtl2, CInt(GrdDataEdit.Tag))
                    End If

                Catch ex As Exception
                    Routines.ShowError(ex, True, True, True)

                Finally
                    ' This also runs after the early Return for an unsupported extension, because
                    ' Return inside Try still executes Finally.
                    System.Windows.Forms.Cursor.Current = Cursors.Default

                End Try
            End If
        End If

        dlgCreate.Dispose()
        dlgCreate = Nothing

    End Sub

    ''' <summary>
    ''' Copies the chosen image into the image folder, converting it first when that is enabled.
    ''' </summary>
    ''' <param name="Filename">The full path of the chosen image file</param>
    Private Function TryImportFile(ByRef Filename As String) As Boolean
        Dim newImage As Image
        Dim sourceFile As FileInfo
        Dim destFile As FileInfo
        Try
            ' A file already under Routines.ImageFolder is used in place and counts as success.
            ' Otherwise there are three paths. With scaling on, the destination is always
            ' rewritten. With scaling off and the destination present, the file is copied only
            ' when it differs. Otherwise a plain copy is made.
            If Not Filename.StartsWith(Routines.ImageFolder) Then
                ' With ScaleImportedImages on, the picture is decoded, shrunk and re-encoded.
                ' Otherwise the bytes are copied unchanged.
                If Routines.ScaleImportedImages Then
                    newImage = Routines.LoadImage(Filename, False)
                    ' A Nothing from LoadImage means the file could not be decoded, so the user is
                    ' told and the import reports False.
                    If newImage Is Nothing Then
                        MsgBox("<string 737>", MsgBoxStyle.OkOnly, "<string 719>")
                        Return False
                    End If
                    ' ResizeImage may hand back the same object when no shrinking is needed.
                    newImage = ResizeImage(newImage, Routines.ImageSizeLimit)
                    ' An existing copy with the same name has its attributes cleared and is then
                    ' replaced, not kept.
                    If File.Exists(Routines.ImageFolder & New FileInfo(Filename).Name) Then
                        ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                        Try
                            If newImage IsNot Nothing Then
                                File.Delete(Routines.ImageFolder & New FileInfo(Filename).Name)
                                ' Quality-controlled saving applies only when JpegQuality
                                ' is positive and the name ends with one of two extensions. A
                                ' False result falls back to a plain save.
                                If Routines.JpegQuality > 0 AndAlso (LCase(Filename).EndsWith("<string 717>") OrElse LCase(Filename).EndsWith("<string 722>")) Then
                                    If Not Routines.SaveImageWithQuality(newImage, Routines.ImageFolder & New FileInfo(Filename).Name, Routines.JpegQuality) Then
                                        newImage.Save(Routines.ImageFolder & New FileInfo(Filename).Name)
                                    End If
                                Else
                                    newImage.Save(Routines.ImageFolder & New FileInfo(Filename).Name)
                                End If
                            Else
                                ' The True argument lets File.Copy overwrite an existing
                                ' destination.
                                File.Copy(Filename, Routines.ImageFolder & New FileInfo(Filename).Name, True)
                                ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                            End If
                        Catch ex As UnauthorizedAccessException
                            MsgBox("<string 738>", MsgBoxStyle.Critical, Application.ProductName)
                            TryImportFile = False
                            Exit Function
                        Catch exIO As IOException
                            GC.Collect()
                            Try
                                If newImage IsNot Nothing Then
                                    If File.Exists(Routines.ImageFolder & New FileInfo(Filename).Name) Then
                                        File.Delete(Routines.ImageFolder & New FileInfo(Filename).Name)
                                    End If
                                    If Routines.JpegQuality > 0 AndAlso (LCase(Filename).EndsWith("<string 717>") OrElse LCase(Filename).EndsWith("<string 722>")) Then
                                        If Not Routines.SaveImageWithQuality(newImage, Routines.ImageFolder & New FileInfo(Filename).Name, Routines.JpegQuality) Then
                                            newImage.Save(Routines.ImageFolder & New FileInfo(Filename).Name)
                                        End If
                                    Else
                                        newImage.Save(Routines.ImageFolder & New FileInfo(Filename).Name)
                                    End If
                                Else
                                    File.Copy(Filename, Routines.ImageFolder & New FileInfo(Filename).Name, True)
                                    ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                                End If
                            Catch ex As Exception
                                MsgBox("<string 739>", MsgBoxStyle.Critical, Application.ProductName)
                                TryImportFile = False
                                Exit Function
                            End Try
                        Catch ex As Exception
                            MsgBox("<string 739>", MsgBoxStyle.Critical, Application.ProductName)
                            TryImportFile = False
                            Exit Function
                        End Try
                    Else
                        ' The destination is absent on this path, and File.Delete does not throw
                        ' for a missing file, so the same save sequence can be reused.
                        Try
                            If newImage IsNot Nothing Then
                                File.Delete(Routines.ImageFolder & New FileInfo(Filename).Name)
                                If Routines.JpegQuality > 0 AndAlso (LCase(Filename).EndsWith("<string 717>") OrElse LCase(Filename).EndsWith("<string 722>")) Then
                                    If Not Routines.SaveImageWithQuality(newImage, Routines.ImageFolder & New FileInfo(Filename).Name, Routines.JpegQuality) Then
                                        newImage.Save(Routines.ImageFolder & New FileInfo(Filename).Name)
                                    End If
                                Else
                                    newImage.Save(Routines.ImageFolder & New FileInfo(Filename).Name)
                                End If
                            Else
                                File.Copy(Filename, Routines.ImageFolder & New FileInfo(Filename).Name, True)
                                ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                            End If
                        Catch ex As UnauthorizedAccessException
                            MsgBox("<string 738>", MsgBoxStyle.Critical, Application.ProductName)
                            TryImportFile = False
                            Exit Function
                        Catch ex As Exception
                            ' The message includes the image folder path, so the user can see
                            ' where the copy failed.
                            MsgBox("<string 740>" & Routines.ImageFolder & "<string 260>", MsgBoxStyle.Critical, Application.ProductName)
                            TryImportFile = False
                            Exit Function
                        End Try
                    End If
                    ' The scaled image is disposed once saved, so the picture box loads the file
                    ' from disk.
                    If newImage IsNot Nothing Then
                        newImage.Dispose()
                        newImage = Nothing
                    End If

                ElseIf File.Exists(Routines.ImageFolder & New FileInfo(Filename).Name) Then
                    sourceFile = New FileInfo(Filename)
                    destFile = New FileInfo(Routines.ImageFolder & New FileInfo(Filename).Name)
                    If sourceFile.Length <> destFile.Length OrElse sourceFile.LastWriteTime <> destFile.LastWriteTime Then
                        ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                        Try
                            File.Copy(Filename, Routines.ImageFolder & New FileInfo(Filename).Name, True)
                            ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                        Catch exp As UnauthorizedAccessException
                            MsgBox("<string 738>", MsgBoxStyle.Critical, Application.ProductName)
                            TryImportFile = False
                            Exit Function
                        Catch exIO As IOException
                            GC.Collect()
                            Try
                                File.Copy(Filename, Routines.ImageFolder & New FileInfo(Filename).Name, True)
                                ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                            Catch ex As Exception
                                MsgBox("<string 739>", MsgBoxStyle.Critical, Application.ProductName)
                                TryImportFile = False
                                Exit Function
                            End Try
                        Catch ex As Exception
                            MsgBox("<string 739>", MsgBoxStyle.Critical, Application.ProductName)
                            TryImportFile = False
                            Exit Function
                        End Try
                    End If
                    sourceFile = Nothing
                    destFile = Nothing
                Else
                    Try
                        ' The destination does not exist here, so a plain copy is enough. Its
                        ' attributes are cleared afterwards, as on the other copy paths.
                        FileCopy(Filename, Routines.ImageFolder & New FileInfo(Filename).Name)
                        ClearFileAttributes(Routines.ImageFolder & New FileInfo(Filename).Name)
                    Catch ex As Exception
                        MsgBox("<string 740>" & Routines.ImageFolder & "<string 260>", MsgBoxStyle.Critical, Application.ProductName)
                        TryImportFile = False
                        Exit Function
                    End Try
                End If
            End If
            ' True is reached on every path that did not exit early, including the case where the
            ' file already lives in the image folder.
            TryImportFile = True
        Catch ex As Exception
            ' Unexpected errors are wrapped and rethrown, and OpenFileClick's outer Catch shows
            ' them.
            Throw New ApplicationException("<string 741>", ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns b itself when ScaleImportedImages is off or both sides are within e. Otherwise it
    ''' returns a new bitmap that the caller owns, and b is not disposed here. e must be above
    ''' zero.
    ''' </summary>
    Private Function ResizeImage(ByRef b As Image, ByVal e As Integer) As Image
        If Routines.ScaleImportedImages Then
            If b.Width > e OrElse b.Height > e Then
                Dim imgDest As Bitmap
                Dim scaleRatio As Single = 1
                If Routines.ScaleImportedImages Then
                    If b.Width > e OrElse b.Height > e Then
                        ' The ratio scales the longer side down to e. For example, 4000×3000 with
                        ' e = 1000 gives Max(4, 3) = 4, so the result is 1000×750.
                        scaleRatio = Math.Max(b.Width / e, b.Height / e)
                    End If
                End If

                ' CInt rounds each divided side to the nearest integer, so the shorter side can
                ' differ by one pixel from the exact ratio.
                imgDest = New Bitmap(CInt(b.Width / scaleRatio), CInt(b.Height / scaleRatio))

                Using g As Graphics = Graphics.FromImage(imgDest)
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    ' The whole source rectangle is drawn onto the whole destination rectangle
                    ' with bicubic interpolation, which gives the downscaled copy.
                    g.DrawImage(b, New RectangleF(0, 0, imgDest.Width, imgDest.Height), New RectangleF(0, 0, b.Width, b.Height), GraphicsUnit.Pixel)
                End Using

                Return imgDest
            End If
        End If

        Return b
    End Function

    Private Sub StartAcquire(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' ImportImages receives acquired images and DoNothing runs on cancel. Any exception
            ' thrown while starting acquisition is caught here and not shown.
            AcquireImage(New ImageAcquiredDelegate(AddressOf ImportImages), New AcquireCancelDelegate(AddressOf DoNothing))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each of the three tool handlers passes the form itself to a shared image routine and holds
    ''' no logic of its own.
    ''' </summary>
    Private Sub OnFirstToolClick(ByVal sender As Object, ByVal e As EventArgs)
        AppendImage(Me)
    End Sub

    Private Sub OnSecondToolClick(ByVal sender As Object, ByVal e As EventArgs)
        InsertImageAfter(Me)
    End Sub

    Private Sub OnThirdToolClick(ByVal sender As Object, ByVal e As EventArgs)
        AppendImageToLast(Me)
    End Sub

#Region "Special Key Handlers"
    ''' <summary>
    ''' Escape reverts the text box's last edit. The sender must be a TextBox, because DirectCast
    ''' throws for any other control.
    ''' </summary>
    Private Sub OnTextBoxKeyDown(ByVal Sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            DirectCast(Sender, System.Windows.Forms.TextBox).Undo()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' SelectedItems tracks the selected rows in the order they joined. With zero or one row
    ''' selected, the list is reset and then refilled by the loop below. When rows were deselected,
    ''' they are pruned.
    ''' </summary>
    Private Sub OnSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.LvSelectedFields.SelectedItems.Count <= 1 Then
            SelectedItems.Clear()

        ElseIf Me.LvSelectedFields.SelectedItems.Count < SelectedItems.Count Then
            ' Rows no longer selected leave the tracked list, which keeps its order.
            For i As Integer = SelectedItems.Count - 1 To 0 Step -1
                If Not CType(SelectedItems(i), ListViewItem).Selected Then
                    SelectedItems.RemoveAt(i)
                End If
            Next

        End If


        ' The first tracked row decides what may join. Further rows are kept only when both that
        ' row and the new one are Text fields. Any other row is deselected and a notice is shown
        ' in StaticTextEditor.
        For Each lvi As ListViewItem In Me.LvSelectedFields.SelectedItems


            If SelectedItems.Count = 0 Then
                SelectedItems.Add(lvi)


            Else
                ' Each row's Tag must hold a Routines.FieldDescriptor, or the CType throws.
                Dim de As Routines.FieldDescriptor = CType(CType(SelectedItems(0), ListViewItem).Tag, Routines.FieldDescriptor)

                If de.DataType = Routines.FieldDescriptor.FieldDataTypes.Text Then
                    Dim rs As Routines.FieldDescriptor = CType(lvi.Tag, Routines.FieldDescriptor)
                    If rs.DataType = Routines.FieldDescriptor.FieldDataTypes.Text Then
                        ' Rows already tracked reappear in SelectedItems on every event, so
                        ' Contains prevents duplicates.
                        If Not SelectedItems.Contains(lvi) Then
                            SelectedItems.Add(lvi)
                        End If
                        Continue For
                    End If
                End If

                ' For example, if a Text row is tracked first and a non-Text row is added with
                ' Ctrl, the non-Text row is unselected. If the first tracked row is not Text,
                ' every later row is refused.
                Me.StaticTextEditor.Text = "<string 742>"
                lvi.Selected = False

            End If
        Next

    End Sub

End Class
