Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw
Imports WeldeVik.Espresso.Host

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


    '*************************************************************************************
    '
    '   Routine:        HandleCanvasDrop
    '
    '   Description:    This routine will handle the drop of fields and shapes onto the
    '                   card design.  Each drop adds the matching element to the card.
    '
    '   Parameters:     b -- Object sending the event
    '                   e -- Arguments for the event
    '
    '   Returns:        None
    '
    '*************************************************************************************
    Private Sub HandleCanvasDrop(ByVal b As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim groups As GroupCollection
        Dim conditional As String

        ' This paints regions left invalid by the drag before any element is added.
        If Me.DragActive Then
            Me.FindForm().Update()
        End If

        Dim dropPoint As Point = Me.ActiveCard.PointToClient(New Point(e.X, e.Y))

        Dim fields() As Routines.FieldDescriptor, field As Routines.FieldDescriptor
        Dim textCaption As String

        Dim textElement As TextRect
        Dim textBounds As RectangleF
        Dim barcodeText As String
        Dim barcodeElement As BarcodeRect
        Dim barcodeBounds As RectangleF
        Dim imageElement As ImageRect
        Dim imageBounds As RectangleF
        Dim imagePath As String

        Dim index As Integer
        Dim answer As String

        Dim cleanedAnswer As String
        Dim checkField As Routines.FieldDescriptor

        Dim fieldNames As Hashtable
        Dim pattern As Regex
        Dim patternText As StringBuilder

        Dim singleField As MultiField
        Dim singleBounds As RectangleF
        Dim conditionText, valueText, alternateText As String
        Dim multiField As MultiField
        Dim multiBounds As RectangleF

        Dim shape As Routines.Shapes
        Dim rectElement As Rect
        Dim rectBounds As RectangleF
        Dim lineElement As Line
        Dim lineSize As SizeF
        Dim ovalElement As Oval
        Dim ovalBounds As RectangleF

        ' Field drops carry an array of descriptors. Its length decides between a plain
        ' element and a conditional.
        If e.Data.GetDataPresent(GetType(Routines.FieldDescriptor())) Then
            fields = DirectCast(e.Data.GetData(GetType(Routines.FieldDescriptor())), Routines.FieldDescriptor())

            If fields.Length = 1 Then
                ' Bit 8 of KeyState is the control key. A single non-text field always takes
                ' this branch. A single text field takes it only when the control key is up;
                ' with the key down it falls through and builds a conditional instead.
                If fields(0).DataType <> Routines.FieldDescriptor.FieldDataTypes.Text OrElse (e.KeyState And 8) = 0 Then

                    Select Case fields(0).DataType
                        Case Routines.FieldDescriptor.FieldDataTypes.Text
                            ' Text field
                            If fields(0).IsStatic AndAlso fields(0).Caption IsNot Nothing AndAlso fields(0).Caption.Length > 0 Then
                                textCaption = fields(0).Caption
                            Else
                                textCaption = fields(0).Name
                            End If

                            ' Cards over 2 units along the axis that matters get fixed-size
                            ' elements. Smaller cards scale from that side and keep the same
                            ' 8:1 shape: a 1.5-wide vertical card gives 1.125 by 0.140625.
                            If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                                ' Portrait mode on a pocket size card
                                textBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.25!)
                            ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                                ' Landscape mode on a pocket size card
                                textBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.25!)
                            Else
                                ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                                If Me.ActiveCard.Layout = CardLayout.Vertical Then
                                    ' Height is 0.25 * (w * 0.75 / 2), which is w * 0.75 / 8,
                                    ' so the scaled box keeps the 2 by 0.25 proportion of the
                                    ' fixed size.
                                    textBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.75), CSng(0.25 * (Me.ActiveCard.Template.Size.Width * 0.75 / 2)))
                                Else
                                    textBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.75), CSng(0.25 * (Me.ActiveCard.Template.Size.Height * 0.75 / 2)))
                                End If

                            End If

                            ' The element is created with the display text and then bound to
                            ' the field name, so the binding is the name even when a static
                            ' caption is shown.
                            textElement = Me.ActiveCard.AddText(dropPoint, textBounds, textCaption, Guid.NewGuid(), False)

                            textElement.BindField(fields(0).Name)
                            Routines.RegisterElement(textElement)

                            e.Effect = DragDropEffects.Copy
                            Exit Sub
                        Case Routines.FieldDescriptor.FieldDataTypes.BarCode
                            ' Barcode field
                            If fields(0).IsStatic AndAlso fields(0).Caption IsNot Nothing AndAlso fields(0).Caption.Length > 0 Then
                                ' Barcode captions are upper-cased before being placed on the
                                ' card.
                                barcodeText = UCase(fields(0).Caption)
                            Else
                                barcodeText = UCase(fields(0).Name)
                            End If

                            If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                                ' Portrait mode on a pocket size card
                                barcodeBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.5!)
                            ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                                ' Landscape mode on a pocket size card
                                barcodeBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.5!)
                            Else
                                ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                                If Me.ActiveCard.Layout = CardLayout.Vertical Then
                                    ' Here 0.5 / 2 keeps the 4:1 proportion of the fixed 2 by
                                    ' 0.5 barcode. A 1.5 side gives 1.125 by 0.28125.
                                    barcodeBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.75), CSng(0.5 * (Me.ActiveCard.Template.Size.Width * 0.75 / 2)))
                                Else
                                    barcodeBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.75), CSng(0.5 * (Me.ActiveCard.Template.Size.Height * 0.75 / 2)))
                                End If

                            End If

                            barcodeElement = Me.ActiveCard.AddBarcode(dropPoint, barcodeBounds, barcodeText)

                            barcodeElement.BindField(fields(0).Name)
                            Routines.RegisterElement(barcodeElement)

                            e.Effect = DragDropEffects.Copy
                            ' Leaving here matters when the control key is held on a non-text
                            ' field: without the exit the same drop would also go on to the
                            ' conditional block below.
                            Exit Sub
                        Case Routines.FieldDescriptor.FieldDataTypes.Image
                            ' Image field
                            If fields(0).IsStatic AndAlso fields(0).Caption IsNot Nothing AndAlso fields(0).Caption.Length > 0 Then
                                imagePath = fields(0).Caption

                                ' Only the file name of a static caption is kept, and it is
                                ' prefixed with Routines.StaticImageFolder. Non-static images start
                                ' with an empty path.
                                imagePath = New FileInfo(imagePath).Name
                                imagePath = Routines.StaticImageFolder & imagePath
                            Else
                                imagePath = ""
                            End If

                            If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                                ' Portrait mode on a pocket size card
                                imageBounds = New RectangleF(0.0!, 0.0!, 1.0!, 1.25!)
                            ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                                ' Landscape mode on a pocket size card
                                imageBounds = New RectangleF(0.0!, 0.0!, 1.0!, 1.25!)
                            Else
                                ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                                If Me.ActiveCard.Layout = CardLayout.Vertical Then
                                    ' Width is half the side, and height is 1.25 times that
                                    ' width, matching the fixed 1 by 1.25 image shape. A 1.5
                                    ' side gives 0.75 by 0.9375.
                                    imageBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.5), CSng(1.25 * (Me.ActiveCard.Template.Size.Width * 0.5)))
                                Else
                                    imageBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.5), CSng(1.25 * (Me.ActiveCard.Template.Size.Height * 0.5)))
                                End If

                            End If

                            imageElement = Me.ActiveCard.AddImage(dropPoint, imageBounds, imagePath, False)

                            imageElement.BindField(fields(0).Name)
                            Routines.RegisterElement(imageElement)
                            ' Static images are registered a second time, beyond the normal
                            ' element registration.
                            If fields(0).IsStatic Then
                                Routines.RegisterStaticImage(imageElement)
                            End If

                            e.Effect = DragDropEffects.Copy
                            Exit Sub
                        Case Routines.FieldDescriptor.FieldDataTypes.Conditional
                            ' A field that is already a conditional is refused outright, even
                            ' with the control key held, because the exit skips the
                            ' conditional builder.
                            e.Effect = DragDropEffects.None
                            Exit Sub
                        Case Else
                            e.Effect = DragDropEffects.None
                            Exit Sub
                    End Select
                End If
            End If

            ' A single text field dragged with the control key, or several fields, build a conditional.
            If fields.Length > 1 OrElse (e.KeyState And 8) <> 0 Then

                Select Case fields.Length
                    Case 1
                        conditional = "<#if " & fields(0).Name & ">"
                    Case 2
                        ' Only these exact name orders get a preset. Any other pair falls to
                        ' the per-field default below.
                        If fields(0).Name = "Length" AndAlso fields(1).Name = "Zero" Then
                            conditional = "<#if " & fields(0).Name & " " & fields(1).Name & ">"
                        ElseIf fields(0).Name = "Length" AndAlso fields(1).Name = "NotZero" Then
                            conditional = "<#if " & fields(0).Name & " " & fields(1).Name & ">"
                        End If
                    Case 3
                        If fields(0).Name = "Length" AndAlso fields(1).Name = "NotZero" Then
                            conditional = "<#if " & fields(0).Name & " " & fields(1).Name & " " & fields(2).Name & ">"
                        End If
                End Select

                ' A pair or triple that matches none of the Length/Zero/NotZero presets leaves
                ' conditional as Nothing. It then gets one quoted token per field, e.g. fields
                ' A and B give "<#if A quoted><#if B quoted>".
                If conditional = Nothing OrElse Len(conditional) = 0 Then
                    ' No special condition, so add a code for each field we use to our condition
                    For Each field In fields
                        conditional = conditional & "<#if " & field.Name & " quoted>"
                    Next field

                    conditional = conditional.Trim()
                End If

                ' Extract Conditional from user
PromptForConditional:
                If fields.Length = 1 Then
                    answer = InputBox("What is the conditional that will be used with this single input field?" & Environment.NewLine & Environment.NewLine & "Conditional", "Condition", conditional, -1, -1)
                Else
                    answer = InputBox("What is the conditional that will be used with these input fields?" & Environment.NewLine & Environment.NewLine & "Conditionals", "Conditionals", conditional, -1, -1)
                End If

                ' InputBox returns an empty string on Cancel, so an empty entry is treated the
                ' same as cancelling.
                If Len(answer) = 0 Then
                    ' User cancelled
                    e.Effect = DragDropEffects.None

                    Exit Sub
                Else
                    ' Create local duplicate checking hashtable, and build cleaned text
                    fieldNames = New Hashtable(fields.Length)

                    cleanedAnswer = answer
                    For Each checkField In fields
                        If checkField.IsStatic AndAlso checkField.Caption IsNot Nothing AndAlso Len(checkField.Caption) > 0 Then
                            ' Replace variable with correct value.
                            cleanedAnswer = cleanedAnswer.Replace("<#if " & checkField.Name & ">", checkField.Caption)
                        End If

                        ' This applies always
                        fieldNames(checkField.Name) = checkField.Name
                    Next checkField

                    ' Build RegEx List
                    patternText = New StringBuilder
                    index = 0
                    ' The pattern starts with one piece for index 0, then adds two pieces for
                    ' each field from 1 to fields.Length.
                    patternText.Append(NativeIntFactory.GetString(759) & index & NativeIntFactory.GetString(760))

                    For index = 1 To fields.Length
                        patternText.Append(NativeIntFactory.GetString(761) & index & NativeIntFactory.GetString(762))
                        If index <= fields.Length Then
                            patternText.Append(NativeIntFactory.GetString(759) & index & NativeIntFactory.GetString(760))
                        End If

                    Next index

                    pattern = New Regex(patternText.ToString(), RegexOptions.ExplicitCapture)

                    ' Attempt to extract result from created regex
                    If Not pattern.Match(answer).Success Then
                        MsgBox(NativeIntFactory.GetString(763), MsgBoxStyle.Critical, NativeIntFactory.GetString(764))
                        groups = Nothing
                        answer = ""
                    Else
                        groups = pattern.Match(answer).Groups
                        ' If result is bad size, then show an error, otherwise, verify all field names
                        If groups.Count - 1 <> fields.Length * 2 + 1 Then
                            MsgBox(NativeIntFactory.GetString(763), MsgBoxStyle.Critical, NativeIntFactory.GetString(764))
                            groups = Nothing
                            answer = ""
                        Else
                            For index = 1 To fields.Length
                                ' Is the name correct for this location?
                                If Not fieldNames.ContainsKey(Trim(groups(NativeIntFactory.GetString(765) & index).ToString())) Then
                                    MsgBox(NativeIntFactory.GetString(766), MsgBoxStyle.Critical, NativeIntFactory.GetString(764))
                                    groups = Nothing
                                    answer = ""
                                    Exit For
                                End If
                            Next index
                        End If
                    End If
                    ' Loop if still an empty string
                    If Len(answer) <= 0 Then GoTo PromptForConditional

                End If

                If Len(answer) > 0 Then
                    Select Case fields.Length
                        Case 1
                            ' Single Field
                            conditionText = groups(NativeIntFactory.GetString(767)).Value
                            valueText = groups(NativeIntFactory.GetString(768)).Value
                            alternateText = groups(NativeIntFactory.GetString(769)).Value

                            'Single Field Conditional
                            If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                                ' Portrait mode on a pocket size card
                                singleBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.25!)
                            ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                                ' Landscape mode on a pocket size card
                                singleBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.25!)
                            Else
                                ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                                If Me.ActiveCard.Layout = CardLayout.Vertical Then
                                    singleBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.75), CSng(0.25 * (Me.ActiveCard.Template.Size.Width * 0.75 / 2)))
                                Else
                                    singleBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.75), CSng(0.25 * (Me.ActiveCard.Template.Size.Height * 0.75 / 2)))
                                End If

                            End If

                            singleField = Me.ActiveCard.AddConditional(dropPoint, singleBounds, Guid.NewGuid(), "", conditionText, valueText, alternateText, "")

                            Routines.RegisterElement(singleField)

                            ' Static captions are also stored on the card under the field
                            ' name, so the conditional can resolve them.
                            If fields(0).IsStatic AndAlso fields(0).Caption IsNot Nothing AndAlso Len(fields(0).Caption) > 0 Then
                                Me.ActiveCard.SetStaticValue(fields(0).Name, fields(0).Caption)
                            End If

                            e.Effect = DragDropEffects.Copy
                        Case Is >= 2
                            ' Multi Field
                            If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                                ' Portrait mode on a pocket size card
                                multiBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.25!)
                            ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                                ' Landscape mode on a pocket size card
                                multiBounds = New RectangleF(0.0!, 0.0!, 2.0!, 0.25!)
                            Else
                                ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                                If Me.ActiveCard.Layout = CardLayout.Vertical Then
                                    multiBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.75), CSng(0.25 * (Me.ActiveCard.Template.Size.Width * 0.75 / 2)))
                                Else
                                    multiBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.75), CSng(0.25 * (Me.ActiveCard.Template.Size.Height * 0.75 / 2)))
                                End If

                            End If

                            multiField = Me.ActiveCard.AddMultiField(dropPoint, multiBounds, Guid.NewGuid(), "", groups(NativeIntFactory.GetString(767)).Value, groups(NativeIntFactory.GetString(768)).Value)

                            ' Visual Basic leaves a For counter at one past its end value, so
                            ' after this loop index equals fields.Length + 1. With 3 fields
                            ' the loop adds conditions from suffix pairs (1,2) and (2,3). The
                            ' line below then uses suffix 3 with an empty value, so the
                            ' multi-field always ends up with fields.Length conditions.
                            For index = 2 To fields.Length
                                multiField.AddCondition(groups(NativeIntFactory.GetString(770) & (index - 1).ToString()).Value, groups(NativeIntFactory.GetString(765) & index.ToString()).Value)
                            Next index
                            multiField.AddCondition(groups(NativeIntFactory.GetString(770) & (index - 1).ToString()).Value, "")
                            Routines.RegisterElement(multiField)

                            For index = 0 To fields.Length - 1
                                ' Every static field with a caption gets its value stored, not
                                ' just the first one.
                                If fields(index).IsStatic AndAlso fields(index).Caption IsNot Nothing AndAlso Len(fields(index).Caption) > 0 Then
                                    Me.ActiveCard.SetStaticValue(fields(index).Name, fields(index).Caption)
                                End If
                            Next index

                            e.Effect = DragDropEffects.Copy
                        ' Reached only by an empty field array, which can enter the
                        ' conditional path only with the control key held. Such a drop raises
                        ' this exception after the prompt succeeds.
                        Case Else
                            e.Effect = DragDropEffects.None
                            Throw New Exception(Application.ProductName & "Problems with the multi-field conditional. Length returned not as Expected. Length=" & fields.Length & ".")
                    End Select

                End If

            End If
        ElseIf e.Data.GetDataPresent(GetType(Routines.Shapes)) Then
            shape = CType(e.Data.GetData(GetType(Routines.Shapes)), Routines.Shapes)

            ' Any shape other than these three adds nothing and leaves the drop effect
            ' unchanged.
            Select Case shape
                Case Routines.Shapes.Rectangle
                    ' Rectangle
                    If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                        ' Portrait mode on a pocket size card
                        rectBounds = New RectangleF(0.0!, 0.0!, 1.0!, 1.0!)
                    ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                        ' Landscape mode on a pocket size card
                        rectBounds = New RectangleF(0.0!, 0.0!, 1.0!, 1.0!)
                    Else
                        ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                        If Me.ActiveCard.Layout = CardLayout.Vertical Then
                            ' Rectangles and ovals stay square: half the side in both
                            ' directions, e.g. 1.5 gives 0.75 by 0.75.
                            rectBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.5), CSng(Me.ActiveCard.Template.Size.Width * 0.5))
                        Else
                            rectBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.5), CSng(Me.ActiveCard.Template.Size.Height * 0.5))
                        End If
                    End If

                    ' New shapes start black with a width of 1.
                    rectElement = Me.ActiveCard.AddRectangle(dropPoint, rectBounds, Color.Black, 1)

                    Routines.RegisterElement(rectElement)

                    e.Effect = DragDropEffects.Copy

                Case Routines.Shapes.Line
                    ' Line
                    If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                        ' Portrait mode on a pocket size card
                        lineSize = New SizeF(2.0!, 0.0!)
                    ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                        ' Landscape mode on a pocket size card
                        lineSize = New SizeF(2.0!, 0.0!)
                    Else
                        ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                        If Me.ActiveCard.Layout = CardLayout.Vertical Then
                            ' Lines are always horizontal with zero height; only the length
                            ' scales.
                            lineSize = New SizeF(CSng(Me.ActiveCard.Template.Size.Width * 0.5), 0.0!)
                        Else
                            lineSize = New SizeF(CSng(Me.ActiveCard.Template.Size.Height * 0.5), 0.0!)
                        End If
                    End If

                    lineElement = Me.ActiveCard.AddLine(dropPoint, lineSize, Color.Black, 1)

                    Routines.RegisterElement(lineElement)

                    e.Effect = DragDropEffects.Copy

                Case Routines.Shapes.Oval
                    ' Oval
                    If Me.ActiveCard.Layout = CardLayout.Vertical AndAlso Me.ActiveCard.Template.Size.Width > 2.0! Then
                        ' Portrait mode on a pocket size card
                        ovalBounds = New RectangleF(0.0!, 0.0!, 1.0!, 1.0!)
                    ElseIf Me.ActiveCard.Layout = CardLayout.Horizontal AndAlso Me.ActiveCard.Template.Size.Height > 2.0! Then
                        ' Landscape mode on a pocket size card
                        ovalBounds = New RectangleF(0.0!, 0.0!, 1.0!, 1.0!)
                    Else
                        ' Card is not 2" on one side OR in the right orientation for smaller then display in CR80 mode
                        If Me.ActiveCard.Layout = CardLayout.Vertical Then
                            ovalBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Width * 0.5), CSng(Me.ActiveCard.Template.Size.Width * 0.5))
                        Else
                            ovalBounds = New RectangleF(0.0!, 0.0!, CSng(Me.ActiveCard.Template.Size.Height * 0.5), CSng(Me.ActiveCard.Template.Size.Height * 0.5))
                        End If
                    End If

                    ovalElement = Me.ActiveCard.AddOval(dropPoint, ovalBounds, Color.Black, 1, False)

                    Routines.RegisterElement(ovalElement)

                    e.Effect = DragDropEffects.Copy
            End Select
        End If
    End Sub 'HandleCanvasDrop

    '*************************************************************************************
    '
    '   Routine:        HandleSplitterMoved
    '
    '   Description:    Refreshes the design area, the control positions and the preview
    '                   after the splitter bar has been moved.
    '
    '   Parameters:     b -- Object sending the event
    '                   e -- Arguments for the event
    '
    '   Returns:        None
    '
    '   Notes:          None
    '
    '*************************************************************************************
    Private Sub HandleSplitterMoved(ByVal b As Object, ByVal e As System.Windows.Forms.SplitterEventArgs)

        ' Refresh image for changes due to resize
        Me.DesignCanvas.Refresh()

        ' Fix up the locations of the controls
        Me.ArrangeControls()
        ' The selected data tab is redrawn only once a preview has loaded. The preview update
        ' below runs in every case.
        If Me.IsPreviewLoaded Then
            ' Refresh Image to Force Control and Canvas to Refresh
            Me.DataTabs.SelectedTab.Refresh()
        End If
        Me.UpdatePreview()

    End Sub 'HandleSplitterMoved

    ''' <summary>
    ''' This redraws the preview without redrawing the design canvas or rearranging controls.
    ''' </summary>
    Private Sub RefreshAfterSplitterMoved(ByVal b As Object, ByVal e As System.Windows.Forms.SplitterEventArgs)

        If Me.IsPreviewLoaded Then
            ' Refresh Image to Force Control and Canvas to Refresh
            Me.DataTabs.SelectedTab.Refresh()
        End If
        ' Preview may have not been updated -- this fixes that.
        Me.UpdatePreview()
    End Sub

    ''' <summary>
    ''' Like the handler above, this leaves the design canvas and control layout untouched.
    ''' </summary>
    Private Sub SyncAfterSplitterMoved(ByVal b As Object, ByVal e As System.Windows.Forms.SplitterEventArgs)
        If Me.IsPreviewLoaded Then
            ' Refresh Image to Force Control and Canvas to Refresh
            Me.DataTabs.SelectedTab.Refresh()
        End If
        ' Preview may have not been updated -- this fixes that.
        Me.UpdatePreview()
    End Sub

    '*************************************************************************************
    '
    '   Routine:        HandleResizeZoom
    '
    '   Description:    Applies the selected zoom value to the card viewer.
    '
    '   Parameters:     b -- Object sending the event
    '                   e -- Arguments for the event
    '
    '   Returns:        None
    '
    '*************************************************************************************
    Private Sub HandleResizeZoom(ByVal b As Object, ByVal e As System.EventArgs)

        ' The zoom bar is redrawn only in fit-to-page mode. The zoom is applied to the viewer
        ' either way.
        If Me.IsFitToPage Then
            ' Refresh image for changes due to resize
            Me.ZoomBar.Refresh()
        End If

        ' Dividing two Integers with / gives a Double in Visual Basic, so 75 gives 0.75 rather
        ' than 0.
        Me.ActiveCard.Viewer.Zoom = CSng(Me.ZoomBar.Value / 100)

    End Sub 'HandleResizeZoom

End Class  ' EspressoForm
