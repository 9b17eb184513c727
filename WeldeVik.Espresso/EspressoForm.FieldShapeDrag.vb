' Runs drag and drop from the form's list views. Field items and shape items are packed into a
' DataObject, and an optional preview bitmap is drawn into ThumbnailImages. While DoDragDrop
' blocks, the ImageList_ drag-image functions show that bitmap. The drag starters set DragActive,
' and each handler here calls an ImageList_ function only while it is True, so a drag without a
' preview still works. AllowDrop is switched on for the three list views only for the length of a
' drag. The image boxes accept a single static image field, and a drop writes its file name into
' CardDesigner's front or back image.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

#Region " Internal Variables "

#End Region

#Region " Private Methods "


#End Region

    ''' <summary>
    ''' Starts a drag of one or more fields taken from the list items' Tags. The caption and the
    ''' preview are built from the first field only, apart from the joined caption text.
    ''' </summary>
    Private Sub StartItemDrag(ByVal b As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)

        ' All drawing objects are declared up front so the Finally blocks can release whichever of
        ' them were created before a failure.
        Dim fields As Routines.FieldDescriptor() = Nothing
        Dim caption As String = Nothing
        Dim dragBitmap As Bitmap = Nothing
        Dim captionFont As Font = Nothing
        Dim dragGraphics As Graphics = Nothing
        Dim dragSize As Size = Nothing
        Dim borderPen As Pen = Nothing
        Dim item As ListViewItem = Nothing

        If b Is Me.FieldsListView Then
            ' From the fields list, each entry of Me.SelectedItems goes into the array in order,
            ' and the names are joined with line feeds. Two fields named A and B give the caption
            ' "A" & Lf & "B".
            ReDim fields(Me.SelectedItems.Count - 1)
            Dim index As Integer = 0

            For Each item In Me.SelectedItems
                fields(index) = CType(item.Tag, Routines.FieldDescriptor)
                If index > 0 Then
                    caption = caption & ControlChars.Lf
                End If
                caption = caption & fields(index).Name
                index = index + 1
            Next
        ElseIf b Is Me.CardFieldsListView Then

            ' From the card fields list only the first selected item is dragged, so the array has
            ' length one here.
            ReDim fields(0)
            Dim selectedItem As ListViewItem = Me.CardFieldsListView.SelectedItems(0)
            fields(0) = CType(selectedItem.Tag, Routines.FieldDescriptor)

            caption = fields(0).Name

        End If

        ' Create the data object and populate it
        Dim data As New DataObject()

        ' The payload is keyed by the FieldDescriptor array type, which is the key
        ' AllowImageDragOver and HandleDroppedImage look for.
        data.SetData(GetType(Routines.FieldDescriptor()), fields)

        Try
            ' A preview is attempted only when DragImages reports support; an exception from that
            ' check counts as unsupported.
            Me.CanRenderPreview = DragImages.IsSupported()
        Catch ex As Exception
            Me.CanRenderPreview = False
        End Try


        If Me.CanRenderPreview Then

            Try
                ' dragSize depends on the first field's type. Text and bar code previews take the
                ' list's width and row height, each capped at 245, and a bar code is three rows
                ' tall. A 300-wide list with 17-pixel rows gives 245 by 17 for text and 245 by 51
                ' for a bar code.
                Select Case fields(0).DataType

                    Case Routines.FieldDescriptor.FieldDataTypes.Text
                        dragSize = New Size(Math.Min(Me.FieldsListView.Width, 245), Math.Min(Me.FieldsListView.Items(0).Bounds.Height, 245))

                    Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                        dragSize = New Size(Math.Min(Me.FieldsListView.Width, 245), Math.Min(Me.FieldsListView.Items(0).Bounds.Height * 3, 245))

                    Case Routines.FieldDescriptor.FieldDataTypes.Image

                        ' A static image whose file exists under ImageFolder is scaled so its
                        ' longer side is 100, using integer division. 640 by 480 gives 100 by 75,
                        ' and 300 by 600 gives 50 by 100. Any other image field gets a 100 by 125
                        ' placeholder.
                        If fields(0).IsStatic Then
                            If (Not (fields(0).Caption Is Nothing)) AndAlso fields(0).Caption.Length > 0 Then
                                If IO.File.Exists(Routines.ImageFolder & fields(0).Caption) Then

                                    ' The file is opened here only to read its dimensions and is
                                    ' disposed at once; it is opened again when the preview is
                                    ' drawn.
                                    Dim picture As New Bitmap(Routines.ImageFolder & fields(0).Caption)

                                    If picture.Width > picture.Height Then
                                        dragSize = New Size(100, (100 * picture.Height) \ picture.Width)
                                    Else
                                        dragSize = New Size((100 * picture.Width) \ picture.Height, 100)
                                    End If

                                    picture.Dispose()
                                    picture = Nothing

                                Else
                                    dragSize = New Size(100, 125)
                                End If
                            Else
                                dragSize = New Size(100, 125)
                            End If
                        Else
                            dragSize = New Size(100, 125)
                        End If

                    Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                        ' Conditional fields have no preview, so the drag runs without one.
                        Me.DragActive = False
                        ' Exit Try leaves the outer Try, so no bitmap is built and
                        ' ImageList_BeginDrag is not called; the DoDragDrop below still runs.
                        Exit Try

                End Select

                Try
                    ' The drawing repeats the sizing step's branch order. A found static image is
                    ' stretched to fill dragSize, and an image field without a usable file gets a
                    ' red placeholder. Every other type gets a royal blue block with the caption.
                    dragBitmap = New Bitmap(dragSize.Width, dragSize.Height)
                    dragGraphics = Graphics.FromImage(dragBitmap)

                    If fields(0).DataType = Routines.FieldDescriptor.FieldDataTypes.Image Then
                        If fields(0).IsStatic Then
                            If (Not (fields(0).Caption Is Nothing)) AndAlso fields(0).Caption.Length > 0 Then

                                If IO.File.Exists(Routines.ImageFolder & fields(0).Caption) Then

                                    Dim picture As Bitmap = New Bitmap(Routines.ImageFolder & fields(0).Caption)
                                    dragGraphics.DrawImage(picture, New Rectangle(0, 0, dragSize.Width, dragSize.Height))
                                    picture.Dispose()
                                    picture = Nothing

                                Else

                                    captionFont = New Font(Me.Font, FontStyle.Bold)

                                    borderPen = New Pen(Color.Red, 3)
                                    ' The placeholder frame is inset by the 3-pixel pen width. On
                                    ' the 100 by 125 bitmap, the rectangle and ellipse span 94 by
                                    ' 119 starting at (3, 3). The second ellipse is a 3-pixel-wide
                                    ' strip at the right edge.
                                    dragGraphics.DrawRectangle(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                    dragGraphics.DrawEllipse(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                    dragGraphics.DrawEllipse(borderPen, dragSize.Width - borderPen.Width, borderPen.Width, borderPen.Width, dragSize.Height - borderPen.Width)

                                    dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)

                                End If
                            Else
                                captionFont = New Font(Me.Font, FontStyle.Bold)

                                borderPen = New Pen(Color.Red, 3)
                                dragGraphics.DrawRectangle(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                dragGraphics.DrawEllipse(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                dragGraphics.DrawEllipse(borderPen, dragSize.Width - borderPen.Width, borderPen.Width, borderPen.Width, dragSize.Height - borderPen.Width)

                                dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)
                            End If
                        Else
                            captionFont = New Font(Me.Font, FontStyle.Bold)

                            borderPen = New Pen(Color.Red, 3)
                            dragGraphics.DrawRectangle(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                            dragGraphics.DrawEllipse(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                            dragGraphics.DrawEllipse(borderPen, dragSize.Width - borderPen.Width, borderPen.Width, borderPen.Width, dragSize.Height - borderPen.Width)

                            dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)

                        End If
                    Else
                        captionFont = New Font(Me.Font, FontStyle.Bold)

                        dragGraphics.FillRectangle(Brushes.RoyalBlue, 0, 0, dragSize.Width, dragSize.Height)
                        dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)
                    End If

                    ' The Graphics is released before the bitmap goes into ThumbnailImages. Any
                    ' old image is cleared first, so the new bitmap sits at index 0, the index
                    ' passed to ImageList_BeginDrag.
                    dragGraphics.Dispose()

                    If Me.ThumbnailImages.Images.Count > 0 Then
                        Me.ThumbnailImages.Images.Clear()
                    End If

                    ' ImageSize is set to the preview's own size so the list holds it at the
                    ' dimensions chosen above.
                    Me.ThumbnailImages.ImageSize = dragSize
                    Me.ThumbnailImages.Images.Add(dragBitmap)
                Catch drawEx As Exception
                Finally
                    If Not borderPen Is Nothing Then
                        borderPen.Dispose()
                        borderPen = Nothing
                    End If

                    If Not captionFont Is Nothing Then
                        captionFont.Dispose()
                        captionFont = Nothing
                    End If

                    If Not dragGraphics Is Nothing Then
                        dragGraphics.Dispose()
                        dragGraphics = Nothing
                    End If

                    If Not dragBitmap Is Nothing Then
                        dragBitmap.Dispose()
                        dragBitmap = Nothing
                    End If
                End Try


                Try
                    ' Image 0 is passed with a hotspot of (0, 0), so the preview's top-left corner
                    ' follows the cursor. The result decides whether the drag handlers move the
                    ' image and whether ImageList_EndDrag runs later.
                    Me.DragActive = ImageList_BeginDrag(Me.ThumbnailImages.Handle, 0, 0, 0)
                Catch argEx As ArgumentException

                    ' An ArgumentException from ImageList_BeginDrag leads to one rebuild of the
                    ' same bitmap and one more ImageList_BeginDrag call.
                    Try
                        Try
                            dragBitmap = New Bitmap(dragSize.Width, dragSize.Height)
                            dragGraphics = Graphics.FromImage(dragBitmap)

                            If fields(0).DataType = Routines.FieldDescriptor.FieldDataTypes.Image Then
                                If fields(0).IsStatic Then
                                    If (Not (fields(0).Caption Is Nothing)) AndAlso fields(0).Caption.Length > 0 Then
                                        If IO.File.Exists(Routines.ImageFolder & fields(0).Caption) Then

                                            Dim picture As Bitmap = New Bitmap(Routines.ImageFolder & fields(0).Caption)
                                            dragGraphics.DrawImage(picture, New Rectangle(0, 0, dragSize.Width, dragSize.Height))
                                            picture.Dispose()
                                            picture = Nothing

                                        Else

                                            captionFont = New Font(Me.Font, FontStyle.Bold)

                                            borderPen = New Pen(Color.Red, 3)
                                            dragGraphics.DrawRectangle(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                            dragGraphics.DrawEllipse(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                            dragGraphics.DrawEllipse(borderPen, dragSize.Width - borderPen.Width, borderPen.Width, borderPen.Width, dragSize.Height - borderPen.Width)

                                            ' On this path the pen is disposed right after the
                                            ' frame is drawn, so the Finally's null check skips
                                            ' it.
                                            borderPen.Dispose()
                                            borderPen = Nothing

                                            dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)


                                        End If
                                    Else
                                        captionFont = New Font(Me.Font, FontStyle.Bold)

                                        borderPen = New Pen(Color.Red, 3)
                                        dragGraphics.DrawRectangle(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                        dragGraphics.DrawEllipse(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                        dragGraphics.DrawEllipse(borderPen, dragSize.Width - borderPen.Width, borderPen.Width, borderPen.Width, dragSize.Height - borderPen.Width)

                                        borderPen.Dispose()
                                        borderPen = Nothing

                                        dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)

                                    End If
                                Else
                                    captionFont = New Font(Me.Font, FontStyle.Bold)

                                    borderPen = New Pen(Color.Red, 3)
                                    dragGraphics.DrawRectangle(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                    dragGraphics.DrawEllipse(borderPen, borderPen.Width, borderPen.Width, dragSize.Width - (borderPen.Width * 2), dragSize.Height - (borderPen.Width * 2))
                                    dragGraphics.DrawEllipse(borderPen, dragSize.Width - borderPen.Width, borderPen.Width, borderPen.Width, dragSize.Height - borderPen.Width)

                                    borderPen.Dispose()
                                    borderPen = Nothing

                                    dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)

                                End If
                            Else
                                dragGraphics.FillRectangle(Brushes.RoyalBlue, 0, 0, dragSize.Width, dragSize.Height)

                                captionFont = New Font(Me.Font, FontStyle.Bold)
                                dragGraphics.DrawString(caption, captionFont, Brushes.Black, 0, 0)

                            End If

                            dragGraphics.Dispose()

                            If Me.ThumbnailImages.Images.Count > 0 Then
                                Me.ThumbnailImages.Images.Clear()
                            End If

                            Me.ThumbnailImages.ImageSize = dragSize
                            Me.ThumbnailImages.Images.Add(dragBitmap)

                            Me.DragActive = ImageList_BeginDrag(Me.ThumbnailImages.Handle, 0, 0, 0)
                        Catch retryEx As Exception
                        Finally
                            ' The Finally releases the rebuilt drawing objects whether or not the
                            ' retry succeeded.
                            If Not borderPen Is Nothing Then
                                borderPen.Dispose()
                                borderPen = Nothing
                            End If

                            If Not captionFont Is Nothing Then
                                captionFont.Dispose()
                                captionFont = Nothing
                            End If

                            If Not dragGraphics Is Nothing Then
                                dragGraphics.Dispose()
                                dragGraphics = Nothing
                            End If

                            If Not dragBitmap Is Nothing Then
                                dragBitmap.Dispose()
                                dragBitmap = Nothing
                            End If
                        End Try
                    Catch fallbackEx As Exception
                        Me.CanRenderPreview = False
                        Me.DragActive = False
                    End Try


                Catch dragEx As Exception
                    ' Any other exception from ImageList_BeginDrag turns off both flags, so the
                    ' drag runs without a preview and ImageList_EndDrag is not called after it.
                    Me.CanRenderPreview = False
                    Me.DragActive = False
                End Try
            Catch previewEx As Exception
                ' Failures while sizing end up here and disable the preview for this drag.
                ' Examples are an unreadable image file, or an empty FieldsListView, where
                ' Items(0) throws.
                Me.CanRenderPreview = False
                Me.DragActive = False
            End Try
        Else
            Me.DragActive = False
        End If


        ' The three lists accept drops only while DoDragDrop runs, which blocks until the user
        ' drops or cancels. They are switched back off right after it returns.
        Dim effect As DragDropEffects = DragDropEffects.Copy
        Me.FieldsListView.AllowDrop = True
        Me.CardFieldsListView.AllowDrop = True
        Me.ShapesListView.AllowDrop = True
        effect = CType(b, ListView).DoDragDrop(data, effect)
        ' ImageList_EndDrag pairs with a successful ImageList_BeginDrag, so it runs only when
        ' DragActive is True. DragActive is then cleared so the handlers stop touching the drag
        ' image.
        If Me.DragActive Then
            ImageList_EndDrag()
        End If

        Me.DragActive = False

        Me.FieldsListView.AllowDrop = False
        Me.CardFieldsListView.AllowDrop = False
        Me.ShapesListView.AllowDrop = False

        ' The effect chosen by the drop target decides the follow-up: Copy sets IsBusy, Move sets
        ' IsCardLocked, and None or any other value changes nothing.
        Select Case effect

            Case DragDropEffects.Copy
                Me.IsBusy = True
            Case DragDropEffects.Move
                Me.IsCardLocked = True
            Case DragDropEffects.None

        End Select
    End Sub

    ''' <summary>
    ''' Refuses any drop while keeping the drag image shown. e.X and e.Y are screen coordinates, so
    ''' subtracting the form's Left and Top gives a form-relative position. A cursor at (500, 300)
    ''' over a form at (100, 50) gives (400, 250).
    ''' </summary>
    Private Sub RejectDragOverDefault(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If Me.DragActive Then
            ImageList_DragEnter(Me.Handle, e.X - Me.Left, e.Y - Me.Top)
        End If
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' Cancelling on Escape makes DoDragDrop return None, so the starting method takes its
    ''' no-effect branch.
    ''' </summary>
    Private Sub CancelDragOnEscape(ByVal b As Object, ByVal e As System.Windows.Forms.QueryContinueDragEventArgs)
        If e.EscapePressed Then
            e.Action = DragAction.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Keeps the drag image under the cursor, using the same screen-to-form offset as the enter
    ''' handlers.
    ''' </summary>
    Private Sub UpdateDragPreview(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If Me.DragActive Then
            ImageList_DragMove(e.X - Me.Left, e.Y - Me.Top)
        End If
    End Sub

    ''' <summary>
    ''' Hides the drag image when the cursor leaves; ImageList_DragEnter shows it again on the next
    ''' enter.
    ''' </summary>
    Private Sub HideDragFeedback(ByVal b As Object, ByVal e As System.EventArgs)
        If Me.DragActive Then
            ImageList_DragLeave(Me.Handle)
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag of one shape. The item's text must be the exact name of a Routines.Shapes
    ''' member, or Enum.Parse throws before any Try is reached. The payload is keyed by the Shapes
    ''' type, so AllowImageDragOver, which looks only for the field array key, refuses it.
    ''' </summary>
    Private Sub StartShapeDrag(ByVal b As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)

        Dim dragBitmap As Bitmap = Nothing
        Dim captionFont As Font = Nothing
        Dim dragGraphics As Graphics = Nothing
        Dim dragSize As Size = Nothing

        Dim shape As Routines.Shapes = CType([Enum].Parse(GetType(Routines.Shapes), _
            CType(e.Item, ListViewItem).Text), Routines.Shapes)
        Dim data As New DataObject()
        data.SetData(GetType(Routines.Shapes), shape)

        Try
            Me.CanRenderPreview = DragImages.IsSupported()
        Catch ex As Exception
            Me.CanRenderPreview = False
        End Try

        If Me.CanRenderPreview Then

            Try
                Select Case shape
                    Case Routines.Shapes.Line
                        ' A line preview is one list row tall and as wide as the fields list, each
                        ' capped at 255. A 300-wide list with 17-pixel rows gives 255 by 17, and
                        ' the line is drawn at y = 17 \ 2 = 8. Rectangle and oval previews are 100
                        ' by 100.
                        dragSize = New Size(Math.Min(Me.FieldsListView.Width, 255), Math.Min(Me.FieldsListView.Items(0).Bounds.Height, 255))

                    Case Routines.Shapes.Rectangle
                        dragSize = New Size(100, 100)

                    Case Routines.Shapes.Oval
                        dragSize = New Size(100, 100)

                End Select

                Try
                    dragBitmap = New Bitmap(dragSize.Width, dragSize.Height)
                    dragGraphics = Graphics.FromImage(dragBitmap)

                    captionFont = New System.Drawing.Font(Me.Font, FontStyle.Bold)
                    Using shapePen As New Pen(Color.Black, 2)
                        Select Case shape
                            Case Routines.Shapes.Line
                                dragGraphics.DrawLine(shapePen, 0, dragSize.Height \ 2, dragSize.Width, dragSize.Height \ 2)
                            Case Routines.Shapes.Rectangle
                                ' Outlines are inset by 2 pixels on each side, so on 100 by 100
                                ' they span 96 by 96 from (2, 2).
                                dragGraphics.DrawRectangle(shapePen, 2, 2, dragSize.Width - 4, dragSize.Height - 4)
                            Case Routines.Shapes.Oval
                                dragGraphics.DrawEllipse(shapePen, 2, 2, dragSize.Width - 4, dragSize.Height - 4)
                        End Select
                    End Using

                    Using textBrush As New SolidBrush(Color.Black)
                        ' The shape's enum name is written in bold at the top-left, over the
                        ' outline.
                        dragGraphics.DrawString(shape.ToString(), captionFont, textBrush, 0, 0)
                    End Using
                    dragGraphics.Dispose()

                    If Me.ThumbnailImages.Images.Count > 0 Then
                        Me.ThumbnailImages.Images.Clear()
                    End If

                    Me.ThumbnailImages.ImageSize = dragSize
                    Me.ThumbnailImages.Images.Add(dragBitmap)
                Catch drawEx As Exception
                Finally
                    If Not captionFont Is Nothing Then
                        captionFont.Dispose()
                        captionFont = Nothing
                    End If

                    If Not dragGraphics Is Nothing Then
                        dragGraphics.Dispose()
                        dragGraphics = Nothing
                    End If

                    If Not dragBitmap Is Nothing Then
                        dragBitmap.Dispose()
                        dragBitmap = Nothing
                    End If
                End Try

                ' As in StartItemDrag, an ArgumentException from ImageList_BeginDrag triggers one
                ' rebuild and retry. Here a failed retry turns the preview off.
                Try
                    Me.DragActive = ImageList_BeginDrag(Me.ThumbnailImages.Handle, 0, 0, 0)
                Catch argEx As ArgumentException
                    Try
                        dragBitmap = New Bitmap(dragSize.Width, dragSize.Height)
                        dragGraphics = Graphics.FromImage(dragBitmap)

                        captionFont = New System.Drawing.Font(Me.Font, FontStyle.Bold)
                        Select Case shape
                            Case Routines.Shapes.Line
                                dragGraphics.DrawLine(New Pen(Color.Black, 2), 0, dragSize.Height \ 2, dragSize.Width, dragSize.Height \ 2)
                            Case Routines.Shapes.Rectangle
                                dragGraphics.DrawRectangle(New Pen(Color.Black, 2), 2, 2, dragSize.Width - 4, dragSize.Height - 4)
                            Case Routines.Shapes.Oval
                                dragGraphics.DrawEllipse(New Pen(Color.Black, 2), 2, 2, dragSize.Width - 4, dragSize.Height - 4)
                        End Select

                        dragGraphics.DrawString(shape.ToString(), captionFont, Brushes.Black, 0, 0)
                        dragGraphics.Dispose()

                        If Me.ThumbnailImages.Images.Count > 0 Then
                            Me.ThumbnailImages.Images.Clear()
                        End If

                        Me.ThumbnailImages.ImageSize = dragSize
                        Me.ThumbnailImages.Images.Add(dragBitmap)

                        Me.DragActive = ImageList_BeginDrag(Me.ThumbnailImages.Handle, 0, 0, 0)
                    Catch retryEx As Exception
                        Me.CanRenderPreview = False
                        Me.DragActive = False
                    Finally
                        If Not captionFont Is Nothing Then
                            captionFont.Dispose()
                            captionFont = Nothing
                        End If

                        If Not dragGraphics Is Nothing Then
                            dragGraphics.Dispose()
                            dragGraphics = Nothing
                        End If

                        If Not dragBitmap Is Nothing Then
                            dragBitmap.Dispose()
                            dragBitmap = Nothing
                        End If
                    End Try

                Catch dragEx As Exception
                    Me.CanRenderPreview = False
                    Me.DragActive = False
                End Try
            Catch previewEx As Exception
                Me.CanRenderPreview = False
                Me.DragActive = False
            End Try
        Else
            Me.DragActive = False
        End If

        ' The three lists accept drops only while this DoDragDrop runs; the order of these lines
        ' does not matter.
        Me.ShapesListView.AllowDrop = True
        Me.FieldsListView.AllowDrop = True
        Me.CardFieldsListView.AllowDrop = True

        Dim effect As DragDropEffects = DragDropEffects.Copy
        ' The drag always starts from ShapesListView, whichever control raised the event, and only
        ' Copy is offered.
        effect = Me.ShapesListView.DoDragDrop(data, effect)

        If Me.DragActive Then
            ImageList_EndDrag()
        End If

        Me.DragActive = False

        Me.ShapesListView.AllowDrop = False
        Me.FieldsListView.AllowDrop = False
        Me.CardFieldsListView.AllowDrop = False

        ' Unlike field drags, both Copy and Move set IsBusy here; None leaves the state unchanged.
        Select Case effect

            Case DragDropEffects.Copy
                Me.IsBusy = True
            Case DragDropEffects.Move
                Me.IsBusy = True
            Case DragDropEffects.None

        End Select

    End Sub

    ''' <summary>
    ''' Behaves like RejectDragOverDefault: shows the drag image at the form-relative position and
    ''' refuses the drop.
    ''' </summary>
    Private Sub RejectDragOverOnTarget(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If Me.DragActive Then
            ImageList_DragEnter(Me.Handle, e.X - Me.Left, e.Y - Me.Top)
        End If
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' Moves the drag image with the cursor only when a drag image was started.
    ''' </summary>
    Private Sub UpdateDragPreviewPosition(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If Me.DragActive Then
            ImageList_DragMove(e.X - Me.Left, e.Y - Me.Top)
        End If

    End Sub

    ''' <summary>
    ''' Escape cancels the drag, so DoDragDrop returns None.
    ''' </summary>
    Private Sub CancelDragOnEscapeKey(ByVal b As Object, ByVal e As System.Windows.Forms.QueryContinueDragEventArgs)
        If e.EscapePressed Then
            e.Action = DragAction.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Hides the drag image when the cursor leaves this control.
    ''' </summary>
    Private Sub ResetDragFeedback(ByVal b As Object, ByVal e As System.EventArgs)
        If Me.DragActive Then
            ImageList_DragLeave(Me.Handle)
        End If
    End Sub

    ''' <summary>
    ''' Accepts only a single static image field. Two or more fields, any other field type, a
    ''' non-static image, or data without the field array key give None.
    ''' </summary>
    Private Sub AllowImageDragOver(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)

        If Me.DragActive Then
            ImageList_DragEnter(Me.Handle, e.X - Me.Left, e.Y - Me.Top)
        End If

        If e.Data.GetDataPresent(GetType(Routines.FieldDescriptor())) Then
            Dim fields() As Routines.FieldDescriptor = CType(e.Data.GetData(GetType(Routines.FieldDescriptor())), Routines.FieldDescriptor())
            ' Only the first field is inspected after the length check, so a one-element array is
            ' required for Copy.
            If fields.Length > 1 Then
                e.Effect = DragDropEffects.None
            ElseIf fields(0).DataType = Routines.FieldDescriptor.FieldDataTypes.Image And fields(0).IsStatic Then

                ' AllowedEffect masked with Copy yields Copy when the source offers copying and
                ' None otherwise; field drags offer Copy, so the result here is Copy.
                e.Effect = e.AllowedEffect And DragDropEffects.Copy
            Else
                ' The caption is not checked on this path, so an image field without a file name
                ' shows as droppable, but HandleDroppedImage ignores it.
                e.Effect = DragDropEffects.None
            End If
        Else

            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Moves the drag image with the cursor only while DragActive is True.
    ''' </summary>
    Private Sub MoveDragPreview(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If Me.DragActive Then
            ImageList_DragMove(e.X - Me.Left, e.Y - Me.Top)
        End If
    End Sub

    ''' <summary>
    ''' Hides the drag image when the cursor leaves the control.
    ''' </summary>
    Private Sub ClearDragPreview(ByVal b As Object, ByVal e As System.EventArgs)
        If Me.DragActive Then
            ImageList_DragLeave(Me.Handle)
        End If
    End Sub

    ''' <summary>
    ''' Applies a dropped static image field to the front or back image box. The effect becomes Copy
    ''' only when the field is a static image with a non-empty caption and the sender is one of the
    ''' two boxes. Any other drop makes DoDragDrop return None.
    ''' </summary>
    Private Sub HandleDroppedImage(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        e.Effect = DragDropEffects.None

        If Me.DragActive Then
            ' The drag image is hidden before the drop is applied, since no DragLeave follows a
            ' drop.
            ImageList_DragLeave(Me.Handle)
        End If


        If e.Data.GetDataPresent(GetType(Routines.FieldDescriptor())) Then
            Dim fields() As Routines.FieldDescriptor = CType(e.Data.GetData(GetType(Routines.FieldDescriptor())), Routines.FieldDescriptor())
            If fields(0).DataType = Routines.FieldDescriptor.FieldDataTypes.Image AndAlso fields(0).IsStatic AndAlso Not fields(0).Caption Is Nothing AndAlso fields(0).Caption.Length > 0 Then
                Dim fileName As String = fields(0).Caption
                If b Is Me.FrontImageBox Then
                    ' The path is built from StaticImageFolder and the caption, while the preview
                    ' in StartItemDrag reads the same caption from ImageFolder.
                    Me.CardDesigner.FrontImage.FileName = Routines.StaticImageFolder & fileName
                    ' Scale is raised to at least 0.1, so 0 or 0.05 becomes 0.1 and any value of
                    ' 0.1 or more is kept.
                    If Me.CardDesigner.FrontImage.Scale < 0.1 Then
                        Me.CardDesigner.FrontImage.Scale = 0.1F
                    End If

                    e.Effect = DragDropEffects.Copy
                ElseIf b Is Me.BackImageBox Then
                    ' The back image gets the same path rule and the same 0.1 minimum scale as the
                    ' front image.
                    Me.CardDesigner.BackImage.FileName = Routines.StaticImageFolder & fileName
                    If Me.CardDesigner.BackImage.Scale < 0.1 Then
                        Me.CardDesigner.BackImage.Scale = 0.1F
                    End If

                    e.Effect = DragDropEffects.Copy
                End If
            End If
        End If


    End Sub

End Class
