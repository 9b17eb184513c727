''' <summary>Whether drag images (the comctl32 ImageList_Drag* calls) can be drawn here.</summary>
Friend Module DragImages

    Friend Function IsSupported() As Boolean
        Return Environment.OSVersion.Platform = PlatformID.Win32NT
    End Function

End Module
