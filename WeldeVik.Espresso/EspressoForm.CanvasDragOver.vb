' Drag-and-drop handlers for the form. Entering accepts field-descriptor arrays or shapes as a
' copy. Moving allows a copy only while the pointer hits the current card. Leaving hides the drag
' image. While DragActive, a drag image follows the pointer, placed by subtracting the form's Left
' and Top from the event's screen coordinates.
#Region "Imports"

Imports CardCtl = WeldeVik.Controls.CardCtl

#End Region

Partial Public Class EspressoForm
    Inherits Form

#Region "Form events"

    Private Sub HandleDragEnter2(ByVal b As Object, ByVal e As DragEventArgs)
        If DragActive Then
            DragSurface.ShowDragImage(e.X - Left, e.Y - Top)
        End If

        ' handle Dragging blocks from Block Library
        If (e.Data.GetDataPresent(GetType(Routines.FieldDescriptor()))) Then
            ' Masking with AllowedEffect yields None when the source does not permit Copy.
            e.Effect = e.AllowedEffect And DragDropEffects.Copy
        ElseIf (e.Data.GetDataPresent(GetType(Routines.Shapes))) Then ' shapesOver
            e.Effect = e.AllowedEffect And DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub HandleDragOver(ByVal b As Object, ByVal e As DragEventArgs)
        If DragActive Then
            MoveDragCursor(e.X - Left, e.Y - Top)
        End If

        Dim card As CardCtl = CurrentCard
        Dim pt As New Point(e.X, e.Y)
        ' Each move re-decides the effect from this hit test alone, replacing the effect chosen on
        ' enter.
        If Not card.HitTest(pt) Then
            e.Effect = DragDropEffects.None
        Else
            e.Effect = e.AllowedEffect And DragDropEffects.Copy
        End If
    End Sub

    Private Sub HandleDragLeave2(ByVal b As Object, ByVal e As EventArgs)
        If DragActive Then
            DragSurface.HideDragImage()
        End If
    End Sub

#End Region

End Class
