' Handles the field-list side of the main form: image acquisition from the menu and toolbar,
' saving each acquired bitmap to a file the user picks, dragging field entries out of a list box
' with a drawn preview, opening the field editor, and keeping the two field lists and the primary
' and secondary text boxes in step. Acquisition passes callbacks to AcquireImage, which later
' hands the scanned bitmaps to SaveImages or SaveBitmapsToFile. Drag state is shared through
' PreviewPage, PreviewOffset, DragActive and CanRenderPreview. A mouse press records it, the
' mouse-move handler starts the drag, the drag-event handlers read it, and the end of the drag
' resets it. The _isRefreshing and IsPreviewing flags stop handlers from reacting to their own
' programmatic changes.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports EspressoLib
Imports WeldeVik.Espresso.Constants.Tables
Imports WeldeVik.Espresso.Constants.ErrorMessages
Imports WeldeVik.Espresso.Constants.StringLiterals

Partial Public Class EspressoForm
    Inherits Form

#Region " Member variables "

#Region " Member variables: State flags "
#End Region

#Region " Member variables: Image lists "
#End Region

#Region " Member variables: more state flags "
#End Region

#End Region

#Region " API declarations "
#End Region

#Region " Methods "

#Region " Methods: Acquire menu and toolbarbutton handlers "
    ''' <summary>
    ''' Walks the grid rows whose URL cell holds the Image data-type name, makes that cell current,
    ''' and starts one acquisition per such row. Results go to SaveBitmapsToFile and cancellation
    ''' goes to ResumeRedraw. Nothing happens while the form is loading or when the grid's Tag
    ''' carries the unreadable marker. Any exception ends the loop without a message, so rows after
    ''' the failing one are not acquired.
    ''' </summary>
    Friend Sub AcquireImages()
        Dim oRow As Xceed.Grid.DataRow
        Try
            If _isLoading OrElse CStr(GrdDataEdit.Tag) = "UNREADABLE" Then Return

            For Each oRow In GrdDataEdit.DataRows
                If CStr(oRow.Cells(gDBTBLURL).Value) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                    If GrdDataEdit.CurrentCell IsNot oRow.Cells(gDBTBLURL) Then _
                       GrdDataEdit.CurrentCell = oRow.Cells(gDBTBLURL)

                    ' Lets pending window messages, such as the repaint caused by changing the
                    ' current cell, run before the acquisition starts.
                    Application.DoEvents()
                    '' ACQUIRE IMAGE NOW
                    AcquireImage(New ImageAcquiredDelegate(AddressOf SaveBitmapsToFile), New AcquireCancelDelegate(AddressOf ResumeRedraw))
                End If
            Next

            Return
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes the form; the sender and arguments are not used.
    ''' </summary>
    Private Sub CloseForm(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Starts a single acquisition whose bitmaps go to SaveImages, where the user picks a file for
    ''' each one; cancellation goes to OnAcquireCancelled. If the acquisition fails to start, the
    ''' error is reported through Routines.ShowError instead of reaching the menu or toolbar.
    ''' </summary>
    Friend Sub HandleStartAcquire(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Try
            AcquireImage(New ImageAcquiredDelegate(AddressOf SaveImages), New AcquireCancelDelegate(AddressOf OnAcquireCancelled))
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try

    End Sub
#End Region

#Region " Methods: Delegates "
    ''' <summary>
    ''' Shows the save dialog once per bitmap, in array order, and writes each bitmap in the format
    ''' set by the typed extension. When the name has none of the known extensions, the selected
    ''' filter sets the format. Cancelling a dialog skips only that bitmap. The dialog is set up
    ''' once before the loop, so the filter, overwrite prompt and path checks apply to every image
    ''' in the batch.
    ''' </summary>
    Private Overloads Sub SaveImages(ByVal bmpScans() As Bitmap)
        Dim i As Integer
        Dim bmp As System.Drawing.Bitmap
        Dim strFullPath As String

        Try
            With dlgSave
                .CheckPathExists = True
                .AddExtension = True
                .ValidateNames = True
                .DefaultExt = SAVE_TIFF
                .Filter = Message(DB_MSG_SAVEIMAGEFILTER)
                .FilterIndex = 1
                .InitialDirectory = Routines.ImageFolder
                .RestoreDirectory = True
                .OverwritePrompt = True
                .Title = Message(DB_MSG_OPEN_STATUS)
            End With

            For Each bmp In bmpScans
                i = i + 1
                ' The title counts through the batch: with three scans, the second dialog shows
                ' the save-status text, 2, the "of" text and 3.
                dlgSave.Title = Message(DB_MSG_SAVE_STATUS) & i & Message(DB_MSG_OF_STATUS) & bmpScans.Length
                ' Cleared so that a cancelled dialog leaves no path behind, which keeps the folder
                ' update at the end of the loop from reusing the previous image's file.
                strFullPath = Nothing
                If dlgSave.ShowDialog(Me) = DialogResult.OK Then
                    strFullPath = dlgSave.FileName
                    If strFullPath.ToUpper().EndsWith(SAVE_TIFF) OrElse strFullPath.ToUpper().EndsWith(SAVE_TIF) Then
                        ' With JpegQuality above zero, a compressed save is tried first. A
                        ' plain TIFF save happens only when SaveCompressedTiff returns False.
                        If Routines.JpegQuality > 0 Then
                            If bmp.SaveCompressedTiff(strFullPath, Routines.JpegQuality) = False Then
                                bmp.Save(strFullPath, ImageFormat.Tiff)
                            End If
                        Else
                            bmp.Save(strFullPath, ImageFormat.Tiff)
                        End If
                    ElseIf strFullPath.EndsWith(SAVE_GIF) Then
                        bmp.Save(strFullPath, ImageFormat.Gif)
                    ElseIf strFullPath.EndsWith(SAVE_BMP) Then
                        bmp.Save(strFullPath, ImageFormat.Bmp)
                    ElseIf strFullPath.EndsWith(SAVE_EMF) Then
                        bmp.Save(strFullPath, ImageFormat.Emf)
                    ElseIf strFullPath.EndsWith("PNG") Then
                        bmp.Save(strFullPath, ImageFormat.Png)
                    Else
                        ''We must add the extension to the filename.
                        Select Case dlgSave.FilterIndex
                            ' Filter positions map 2 to GIF, 3 to BMP, 4 to EMF and 5 to PNG, and
                            ' position 1 or any other falls through to TIFF. For example, a name
                            ' typed with no extension while filter 3 is selected gets SAVE_BMP
                            ' appended and is written as a bitmap.
                            Case 2
                                strFullPath = strFullPath & SAVE_GIF
                                bmp.Save(strFullPath, ImageFormat.Gif)
                            Case 3
                                strFullPath = strFullPath & SAVE_BMP
                                bmp.Save(strFullPath, ImageFormat.Bmp)
                            Case 4
                                strFullPath = strFullPath & SAVE_EMF
                                bmp.Save(strFullPath, ImageFormat.Emf)
                            Case 5
                                strFullPath = strFullPath & "PNG"
                                bmp.Save(strFullPath, ImageFormat.Png)
                            Case Else
                                strFullPath = strFullPath & SAVE_TIFF
                                ' Same compressed-first rule as the TIFF branch above: if the
                                ' compressed save fails, a plain TIFF is written to the same path.
                                If Routines.JpegQuality > 0 Then
                                    If bmp.SaveCompressedTiff(strFullPath, Routines.JpegQuality) = False Then
                                        bmp.Save(strFullPath, ImageFormat.Tiff)
                                    End If
                                Else
                                    bmp.Save(strFullPath, ImageFormat.Tiff)
                                End If
                        End Select
                    End If

                End If

                ' Points the next dialog at the folder just used, so later images in the batch
                ' open where the previous one was saved; a cancelled image leaves the folder
                ' unchanged.
                If strFullPath IsNot Nothing AndAlso Len(strFullPath) <> 0 Then dlgSave.InitialDirectory = New FileInfo(strFullPath).Directory.FullName
            Next
            ' LastImageFolder keeps the last folder used, or the starting folder if every dialog was
            ' cancelled.
            LastImageFolder = dlgSave.InitialDirectory

        Catch unau As UnauthorizedAccessException
            ' A denied write gets its own rights message. After either kind of failure, the rest
            ' of the batch is not offered and LastImageFolder is not updated.
            MsgBox(Message(DB_MSG_SAVERIGHTS), MsgBoxStyle.Critical, Application.ProductName)
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try

    End Sub

    ''' <summary>
    ''' Cancel callback passed by HandleStartAcquire; it takes no action.
    ''' </summary>
    Private Sub OnAcquireCancelled()
    End Sub

#End Region

#Region " Methods: Image frame drag and drop handlers "

    ' A press on a field list records the entry under the pointer and the press point; the release clears them.
    Private Sub RecordDragPress(ByVal eventSender As Object, ByVal eventArgs As MouseEventArgs)
        ' IndexFromPoint gives -1 when the press lands below the last entry, and the move handler
        ' then abandons the drag.
        Me.PreviewPage = CType(eventSender, ListBox).IndexFromPoint(eventArgs.Location)
        PreviewOffset = eventArgs.Location
    End Sub
    Private Sub ClearDragPress(ByVal eventSender As Object, ByVal eventArgs As MouseEventArgs)
        ' The (-1, -1) point is the marker the move handler checks to know that no press is in
        ' progress.
        Me.PreviewPage = -1
        PreviewOffset = New Point(-1, -1)
    End Sub

    ''' <summary>
    ''' Starts a drag of the pressed entry once the left button has moved far enough from the press
    ''' point. When the check allows it, the handler draws a preview of the entry text for the
    ''' image-list drag feedback. It then runs DoDragDrop, which blocks until the drag ends. If the
    ''' drop reports Move, the entry is removed from its list and the image panel is cleared.
    ''' PreviewPage and DragActive are reset afterwards so the drag-event handlers stop treating
    ''' later events as part of this drag.
    ''' </summary>
    Private Sub HandleMouseMoveForDrag(ByVal eventSender As Object, ByVal eventArgs As MouseEventArgs)
        Dim locBmp As Bitmap = Nothing
        Dim locGraphics As Graphics = Nothing
        If eventArgs.Button <> MouseButtons.Left Then Return
        If (PreviewOffset.X = -1 AndAlso PreviewOffset.Y = -1) Then Return
        ' Ten-pixel dead zone on each axis: after a press at (50, 20), a move to (55, 28) is
        ' ignored, while a move to (61, 20) differs by 11 in X and starts the drag.
        If (Math.Abs(PreviewOffset.X - eventArgs.X) < 10 AndAlso _
               Math.Abs(PreviewOffset.Y - eventArgs.Y) < 10) Then Return

        Dim drEffect As DragDropEffects
        Dim theItemIndex As Integer
        Dim locListBox As ListBox = CType(eventSender, ListBox)
        ''Check if there is anything in the listbox
        If locListBox.Items.Count = 0 Then Return

        theItemIndex = locListBox.IndexFromPoint(eventArgs.X, eventArgs.Y)
        ' The entry recorded at press time wins over the one now under the pointer. A drag that
        ' begins after sliding onto a neighbour still carries the pressed entry, and the selection
        ' is moved back to it.
        If Me.PreviewPage <> theItemIndex Then
            theItemIndex = Me.PreviewPage
            locListBox.SelectedIndex = Me.PreviewPage
        End If
        ' A press below the last entry recorded -1, so there is nothing to drag.
        If theItemIndex = -1 Then Return
        Dim theImageFrameText As String = locListBox.Items(theItemIndex).ToString()
        Dim locFont As Font
        Dim numSize As Size

        Try
            ' A failing support check counts as no support, and the drag then goes ahead without a
            ' preview image.
            CanRenderPreview = IsDragImageSupported()
        Catch exSupport As Exception
            CanRenderPreview = False
        End Try

        If CanRenderPreview Then
            Try
                ' The preview is the list box size capped at 255 on each side: a 300 by 120 list
                ' gives a 255 by 120 image.
                numSize = New Size(Math.Min(locListBox.Width, 255), Math.Min(locListBox.Height, 255))
                Try
                    locBmp = New Bitmap(numSize.Width, numSize.Height)
                    locGraphics = Graphics.FromImage(locBmp)
                    locGraphics.FillRectangle(New SolidBrush(Color.RoyalBlue), 0, 0, numSize.Width, numSize.Height)
                    locFont = New Font(Me.Font, FontStyle.Bold)
                    locGraphics.DrawString(theImageFrameText, locFont, New SolidBrush(Color.Black), 0.0F, 0.0F)
                    locFont.Dispose()
                    locFont = Nothing
                    locGraphics.Flush()

                    ' Only one preview is kept, at index 0, which is the index passed to
                    ' ImageList_BeginDrag below.
                    If ThumbnailImages.Images.Count > 0 Then ThumbnailImages.Images.Clear()
                    ThumbnailImages.ImageSize = numSize

                    ThumbnailImages.Images.Add(locBmp)
                Catch exDraw As Exception
                Finally
                    ' The graphics and bitmap are released whether or not drawing succeeded.
                    If locGraphics IsNot Nothing Then
                        locGraphics.Dispose()
                        locGraphics = Nothing
                    End If
                    If locBmp IsNot Nothing Then
                        locBmp.Dispose()
                        locBmp = Nothing
                    End If
                End Try

                ''Setup drag cursor
                Try
                    ' The hotspot is the press X and half the preview height: for a 120-pixel-high
                    ' preview pressed at X 40, the image is held at (40, 60).
                    DragActive = ImageList_BeginDrag(ThumbnailImages.Handle, 0, PreviewOffset.X, numSize.Height \ 2)
                Catch exArg As System.ArgumentException
                    ' On an ArgumentException, the preview is redrawn from scratch and
                    ' ImageList_BeginDrag is tried once more; if that also fails, the drag goes
                    ' ahead with no preview.
                    Try
                        locBmp = New Bitmap(numSize.Width, numSize.Height)
                        locGraphics = Graphics.FromImage(locBmp)
                        locGraphics.FillRectangle(New SolidBrush(Color.RoyalBlue), 0, 0, numSize.Width, numSize.Height)
                        locFont = New Font(Me.Font, FontStyle.Bold)
                        locGraphics.DrawString(theImageFrameText, locFont, New SolidBrush(Color.Black), 0.0F, 0.0F)
                        locFont.Dispose()
                        locFont = Nothing
                        locGraphics.Flush()

                        If ThumbnailImages.Images.Count > 0 Then ThumbnailImages.Images.Clear()
                        ThumbnailImages.ImageSize = numSize

                        ThumbnailImages.Images.Add(locBmp)
                        locGraphics.Dispose()
                        locGraphics = Nothing
                        locBmp.Dispose()
                        locBmp = Nothing
                        DragActive = ImageList_BeginDrag(ThumbnailImages.Handle, 0, PreviewOffset.X, numSize.Height \ 2)
                    Catch exRetry As Exception
                        CanRenderPreview = False
                        DragActive = False
                    End Try
                Catch exBegin As Exception
                    CanRenderPreview = False
                    DragActive = False
                End Try
            Catch exSize As Exception
                CanRenderPreview = False
                DragActive = False
            End Try
        Else
            DragActive = False
        End If

        drEffect = DragDropEffects.Move
        ' Only Move is offered to drop targets, and the effect they settle on decides below
        ' whether the entry is deleted.
        drEffect = locListBox.DoDragDrop(theImageFrameText, drEffect)
        ' Mono's list follows the pointer with the selection during the drag; the dragged entry is the one removed.
        locListBox.SelectedIndex = theItemIndex

        ' The image-list feedback is ended only if ImageList_BeginDrag succeeded.
        If DragActive Then ImageList_EndDrag()

        DragActive = False
        Me.PreviewPage = -1
        ' On Move, the dragged entry, which is still selected, is deleted, and the preview picture
        ' is disposed and cleared along with both text boxes. None and Copy leave the list as it
        ' was.
        Select Case drEffect
            Case DragDropEffects.Move
                DeleteSelectedField(locListBox)
                If picImage.Image IsNot Nothing Then picImage.Image.Dispose()
                picImage.Image = Nothing
                picImage.Tag = Nothing
                txtPrimary.Text = ""
                txtSecondary.Text = ""
                grpImage.Enabled = False
            Case DragDropEffects.None
            Case DragDropEffects.Copy
        End Select

    End Sub
    ''' <summary>
    ''' Shows the drag image over this form while an entry drag is in progress, but reports no
    ''' effect, so this area refuses the drop. The event's screen coordinates are shifted by the
    ''' form's Left and Top.
    ''' </summary>
    Private Sub HandleDragEnter(ByVal eventSender As Object, ByVal eventArgs As DragEventArgs)
        If (Me.PreviewPage > -1 AndAlso eventArgs.Data.GetDataPresent(GetType(String))) Then
            If DragActive Then ImageList_DragEnter(Me.Handle, eventArgs.X - Me.Left, eventArgs.Y - Me.Top)

            eventArgs.Effect = DragDropEffects.None
        End If

    End Sub
    ''' <summary>
    ''' Moves the drag image with the pointer and keeps refusing the drop.
    ''' </summary>
    Private Sub HandleDragOverMove(ByVal eventSender As Object, ByVal eventArgs As DragEventArgs)
        If (Me.PreviewPage > -1 AndAlso eventArgs.Data.GetDataPresent(GetType(String))) Then
            If DragActive Then ImageList_DragMove(eventArgs.X - Me.Left, eventArgs.Y - Me.Top)
            eventArgs.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Hides the drag image when the pointer leaves this target.
    ''' </summary>
    Private Sub HandleDragLeave(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If DragActive Then ImageList_DragLeave(Me.Handle)

    End Sub

    ''' <summary>
    ''' Escape cancels the drag, so DoDragDrop returns None and the move handler deletes nothing.
    ''' </summary>
    Private Sub HandleQueryContinueDrag(ByVal eventSender As Object, ByVal eventArgs As QueryContinueDragEventArgs)
        If eventArgs.EscapePressed Then
            eventArgs.Action = DragAction.Cancel
        End If
    End Sub

    ''' <summary>
    ''' A drop here hides the drag image and reports None, so the source list keeps its entry.
    ''' </summary>
    Private Sub HandleAcquireImageDrop(ByVal eventSender As Object, ByVal eventArgs As DragEventArgs)
        If DragActive Then ImageList_DragLeave(Me.Handle)
        eventArgs.Effect = DragDropEffects.None
    End Sub
    ''' <summary>
    ''' Accepts non-empty dragged text only as a Move: AllowedEffect And Move gives Move when the
    ''' source offers it and None otherwise. Empty text, or no recorded press, refuses the drop.
    ''' </summary>
    Private Sub HandleDragOverCopy(ByVal eventSender As Object, ByVal eventArgs As DragEventArgs)
        If (Me.PreviewPage > -1 AndAlso eventArgs.Data.GetDataPresent(GetType(String))) Then
            If DragActive Then ImageList_DragEnter(Me.Handle, eventArgs.X - Me.Left, eventArgs.Y - Me.Top)
            Dim strImageFile As String = DirectCast(eventArgs.Data.GetData(GetType(String)), String)
            If strImageFile = Nothing OrElse Len(strImageFile) = 0 Then
                eventArgs.Effect = DragDropEffects.None
            Else
                eventArgs.Effect = eventArgs.AllowedEffect And DragDropEffects.Move
            End If
        Else
            eventArgs.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Hides the drag image when the pointer leaves this target.
    ''' </summary>
    Private Sub OnDragLeaveRefresh(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If DragActive Then ImageList_DragLeave(Me.Handle)
    End Sub
    ''' <summary>
    ''' Only tracks the drag image while an entry drag is active and leaves the drop effect
    ''' unchanged.
    ''' </summary>
    Private Sub HandleDragOverPosition(ByVal eventSender As Object, ByVal eventArgs As DragEventArgs)
        If Me.PreviewPage > -1 AndAlso DragActive Then
            ImageList_DragMove(eventArgs.X - Me.Left, eventArgs.Y - Me.Top)
        End If
    End Sub
    ''' <summary>
    ''' Hides the drag image on entering this target and accepts non-empty dragged text as a Move.
    ''' Empty text, or no recorded press, refuses the drop.
    ''' </summary>
    Private Sub HandleDragEnterEffect(ByVal eventSender As Object, ByVal eventArgs As DragEventArgs)
        If DragActive Then ImageList_DragLeave(Me.Handle)
        If (Me.PreviewPage > -1 AndAlso eventArgs.Data.GetDataPresent(GetType(String))) Then
            Dim strImageFile As String = DirectCast(eventArgs.Data.GetData(GetType(String)), String)
            If strImageFile = Nothing OrElse Len(strImageFile) = 0 Then
                eventArgs.Effect = DragDropEffects.None
            Else
                eventArgs.Effect = DragDropEffects.Move
            End If
        Else
            eventArgs.Effect = DragDropEffects.None
        End If
    End Sub

#End Region

#Region " Methods: Edit Field Master New and Edit "

    ''' <summary>
    ''' Opens the field editor in edit mode for the selected lstFields entry, passing its index,
    ''' name and data type. If the first commit fails, the dialog is shown once more, and the result
    ''' of that second commit is not checked.
    ''' </summary>
    Private Sub EditField(ByVal eventSender As Object, ByVal eventArgs As EventArgs)

        If lstFields.SelectedItem Is Nothing Then Return
        Dim locNewDF As Routines.FieldDescriptor
        Dim locField As New AddEditField

        locNewDF = CType(lstFields.SelectedItem, Routines.FieldDescriptor)

        locField.FieldIndex = lstFields.SelectedIndex
        locField.FieldName = locNewDF.Name
        locField.FieldDataType = locNewDF.DataType.ToString()
        locField.EditingField = True

        Select Case locField.ShowDialog(Me)
            Case DialogResult.OK
                If Not TryCommitField(locField) Then
                    Select Case locField.ShowDialog(Me)
                        Case DialogResult.OK
                            TryCommitField(locField)
                        Case DialogResult.Cancel
                            Return
                    End Select
                End If
            Case DialogResult.Cancel
                Return
        End Select

        locField.Dispose()
        locField = Nothing

    End Sub
    ''' <summary>
    ''' Opens the field editor, not in edit mode, for the selected merged field, preloaded with that
    ''' field's items as default values. The names it may offer are the lstFields names that no
    ''' conditional merged field refers to. For example, if a conditional field lists A and B and
    ''' lstFields holds A, C and D, only C and D are passed.
    ''' </summary>
    Private Sub EditMergedFields(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If lstMergedFields.SelectedItem Is Nothing Then Return

        Dim locDF, locNewDF As Routines.FieldDescriptor
        Dim locField As New AddEditField

        locNewDF = CType(lstMergedFields.SelectedItem, Routines.FieldDescriptor)

        locField.FieldIndex = lstMergedFields.SelectedIndex
        locField.FieldName = locNewDF.Name
        locField.FieldDataType = locNewDF.DataType.ToString()
        locField.EditingField = False

        Dim locListOfFieldsAdded As ArrayList
        Dim locFieldNames As New System.Collections.Hashtable

        Dim strFieldName As String
        ' The Hashtable serves as a set of names taken from conditional fields' display strings;
        ' checking Contains before Add keeps a repeated name from throwing on Add.
        For Each locDF In lstMergedFields.Items
            If locDF.DataType = Routines.FieldDescriptor.FieldDataTypes.Conditional AndAlso locDF.Items IsNot Nothing Then
                For Each condItem As Object In locDF.Items
                    strFieldName = WeldeVik.Espresso.Constants.Fields.GetFieldNameFromDisplayString(condItem)
                    If Not locFieldNames.Contains(strFieldName) Then _
                       locFieldNames.Add(strFieldName, strFieldName)
                Next
            End If
        Next

        locListOfFieldsAdded = New ArrayList(lstFields.Items.Count)
        For Each locDF In lstFields.Items
            If Not locFieldNames.Contains(locDF.Name) Then locListOfFieldsAdded.Add(locDF.Name)

        Next

        locField.FieldNames = locListOfFieldsAdded


        locField.FieldValueDefault = locNewDF.Items

        Select Case locField.ShowDialog(Me)
            Case DialogResult.OK
                TryCommitField(locField)
            Case DialogResult.Cancel
                Return
        End Select

        locField.Dispose()
        locField = Nothing
    End Sub

#End Region

#Region " Methods: Field list selection handlers "

    ''' <summary>
    ''' A selection in the merged list clears the selection in lstFields, so only one list holds a
    ''' selection at a time. _isRefreshing is raised around ClearSelected so the other list's
    ''' handler, fired by that change, returns at once. The handler also discards a loaded preview,
    ''' disables the image panel and enables Cancel.
    ''' </summary>
    Friend Sub OnSourceSelectionChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If _isRefreshing Then Return

        If ImageLoaded AndAlso grpImage.Enabled Then
            DestoryPreviewImage()
        End If

        _isRefreshing = True
        lstFields.ClearSelected()
        _isRefreshing = False

        If grpImage.Enabled Then grpImage.Enabled = False

        If Not btnCancel.Enabled Then
            btnCancel.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Counterpart of the merged-list handler, for lstFields. With an image loaded and the panel
    ''' active, the preview is discarded and the form is marked changed. Otherwise Cancel is
    ''' disabled and the field panels are refreshed from lstFields.
    ''' </summary>
    Friend Sub OnTargetSelectionChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If _isRefreshing Then Return

        _isRefreshing = True
        lstMergedFields.ClearSelected()
        _isRefreshing = False

        If ImageLoaded AndAlso grpImage.Enabled Then
            DestoryPreviewImage()
            DataChanged = True
        Else
            If btnCancel.Enabled Then btnCancel.Enabled = False
            RefreshFieldPanels(lstFields)
        End If
    End Sub

#End Region

#Region " Methods: Text box handlers "
    ''' <summary>
    ''' When the primary box is left empty, its Tag is set to that empty text. The text is then
    ''' rewritten with IsPreviewing raised, so the change handler skips its restore step.
    ''' </summary>
    Private Sub OnPrimaryTextLeave(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If Me.txtPrimary.Text = "" Then
            Me.txtPrimary.Tag = Me.txtPrimary.Text
            IsPreviewing = True
            Me.txtPrimary.Text = ""
            IsPreviewing = False
        End If
    End Sub
    ''' <summary>
    ''' Any text change discards a loaded preview. When the user empties the box, the text saved in
    ''' Tag is put back, and IsPreviewing is raised so this handler ignores its own assignment.
    ''' </summary>
    Private Sub OnPrimaryTextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If ImageLoaded Then DestoryPreviewImage()
        If Me.txtPrimary.Text = "" AndAlso Not IsPreviewing Then
            IsPreviewing = True
            Me.txtPrimary.Text = CStr(Me.txtPrimary.Tag)
            IsPreviewing = False
        End If

    End Sub

    ''' <summary>
    ''' A user edit sets ImageLoaded, except during programmatic rewrites, while the form is
    ''' loading, or while the splash is shown.
    ''' </summary>
    Private Sub OnPrimaryTextEdited(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If (Not IsPreviewing AndAlso Not Me._isLoading AndAlso Not Me.IsSplashShown) Then
            ImageLoaded = True
        End If
    End Sub
    ''' <summary>
    ''' Same rule as the primary box's leave handler, applied to txtSecondary.
    ''' </summary>
    Private Sub OnSecondaryTextLeave(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If Me.txtSecondary.Text = "" Then
            Me.txtSecondary.Tag = Me.txtSecondary.Text
            IsPreviewing = True
            Me.txtSecondary.Text = ""
            IsPreviewing = False
        End If
    End Sub
    ''' <summary>
    ''' Same discard-and-restore rule as the primary box's change handler, applied to txtSecondary.
    ''' </summary>
    Private Sub OnSecondaryTextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        If ImageLoaded Then DestoryPreviewImage()
        If Me.txtSecondary.Text = "" AndAlso Not IsPreviewing Then
            IsPreviewing = True
            Me.txtSecondary.Text = CStr(Me.txtSecondary.Tag)
            IsPreviewing = False
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the primary box's edit handler: only genuine user edits set ImageLoaded.
    ''' </summary>
    Private Sub OnSecondaryTextEdited(ByVal eventSender As Object, ByVal eventArgs As EventArgs)

        If (Not IsPreviewing AndAlso Not Me._isLoading AndAlso Not Me.IsSplashShown) Then
            ImageLoaded = True
        End If
    End Sub

#End Region


#End Region

End Class
