''' <summary>
''' Dialog that reports the user's choice back to the caller through one callback per button, not
''' through a return value.
''' </summary>
Public Class AcquireImage

    Public Delegate Sub AcquireDelegate()
    Public Delegate Sub BrowseDelegate()
    Public Delegate Sub CropDelegate()
    Public Delegate Sub DeleteDelegate()
    Public Delegate Sub ExitDelegate()

    Friend AcquireCallback As AcquireDelegate
    Friend BrowseCallback As BrowseDelegate
    Friend CropCallback As CropDelegate
    Friend DeleteCallback As DeleteDelegate
    Friend ExitCallback As ExitDelegate

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(Me.GetType().Assembly.GetManifestResourceStream("App.ico"))
    End Sub

    ''' <summary>
    ''' All five callbacks must be set before the dialog is shown, because each button invokes its
    ''' own callback without checking it first.
    ''' </summary>
    Public WriteOnly Property ImageAcquireDelegate() As AcquireDelegate
        Set(ByVal Value As AcquireDelegate)
            AcquireCallback = Value
        End Set
    End Property

    Public WriteOnly Property ImageBrowseDelegate() As BrowseDelegate
        Set(ByVal Value As BrowseDelegate)
            BrowseCallback = Value
        End Set
    End Property

    Public WriteOnly Property ImageCropDelegate() As CropDelegate
        Set(ByVal Value As CropDelegate)
            CropCallback = Value
        End Set
    End Property

    Public WriteOnly Property ImageDeleteDelegate() As DeleteDelegate
        Set(ByVal Value As DeleteDelegate)
            DeleteCallback = Value
        End Set
    End Property

    Public WriteOnly Property CloseDelegate() As ExitDelegate
        Set(ByVal Value As ExitDelegate)
            ExitCallback = Value
        End Set
    End Property

    ''' <summary>
    ''' Close runs before the callback, so the dialog is already closing when the caller starts
    ''' acquiring, browsing, cropping or deleting.
    ''' </summary>
    Private Sub Acquire(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AcquireButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        AcquireCallback.Invoke()
    End Sub

    Private Sub Browse(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        BrowseCallback.Invoke()
    End Sub
    Private Sub Crop(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CropButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        CropCallback.Invoke()
    End Sub
    Private Sub Delete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        DeleteCallback.Invoke()
    End Sub

    ''' <summary>
    ''' Close is not called here. Setting DialogResult closes the form only when it was opened with
    ''' ShowDialog, and the exit callback runs while the form is still up.
    ''' </summary>
    Private Sub Cancel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        ExitCallback.Invoke()
    End Sub

End Class
