''' <summary>The drag image over the active window (comctl32 ImageList_Drag*).</summary>
Friend Module DragSurface

    Private ReadOnly Property Owner As IntPtr
        Get
            Return If(Form.ActiveForm Is Nothing, IntPtr.Zero, Form.ActiveForm.Handle)
        End Get
    End Property

    Friend Sub ShowDragImage(ByVal x As Integer, ByVal y As Integer)
        DialogSupport.ImageList_DragEnter(Owner, x, y)
    End Sub

    Friend Sub HideDragImage()
        DialogSupport.ImageList_DragLeave(Owner)
    End Sub

End Module
