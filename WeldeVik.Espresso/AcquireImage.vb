''' <summary>
''' A small button bar that tells its owner which image action the user picked, through five
''' parameterless events. Owners subscribe through the write-only delegate properties, and each
''' assignment adds another handler. The Acquire, Browse, Crop and Delete buttons set DialogResult
''' to OK, hide the form and then raise their event. The cancel button sets DialogResult to Cancel
''' and raises OnExit without hiding the form. The Friend button properties let code in the same
''' assembly reach three of the buttons directly, for example to enable or disable them.
''' </summary>
Public Class AcquireImage

    Public Delegate Sub AcquireDelegate()
    Public Delegate Sub BrowseDelegate()
    Public Delegate Sub CropDelegate()
    Public Delegate Sub DeleteDelegate()
    Public Delegate Sub ExitDelegate()

    ''' <summary>
    ''' Raising any of these events with no handler attached does nothing, so a button whose
    ''' delegate property was never set only hides the form.
    ''' </summary>
    Public Event OnAcquire As AcquireDelegate
    Public Event OnBrowse As BrowseDelegate
    Public Event OnCrop As CropDelegate
    Public Event OnDelete As DeleteDelegate
    Public Event OnExit As ExitDelegate

    ''' <summary>
    ''' The icon comes from an embedded manifest resource, so the name "App.ico" must match the
    ''' resource name in the assembly exactly.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(Me.GetType().Assembly.GetManifestResourceStream("App.ico"))
    End Sub

    Friend ReadOnly Property btnBrowse() As Button
        Get
            Return BrowseButton
        End Get
    End Property

    Friend ReadOnly Property btnCrop() As Button
        Get
            Return CropButton
        End Get
    End Property

    Friend ReadOnly Property btnDelete() As Button
        Get
            Return DeleteButton
        End Get
    End Property

    ''' <summary>
    ''' Assigning this property twice leaves both delegates attached, and both run on each click; no
    ''' member here removes a handler.
    ''' </summary>
    Public WriteOnly Property ImageAcquireDelegate() As AcquireDelegate
        Set(ByVal Value As AcquireDelegate)
            AddHandler OnAcquire, Value
        End Set
    End Property

    Public WriteOnly Property ImageBrowseDelegate() As BrowseDelegate
        Set(ByVal Value As BrowseDelegate)
            AddHandler OnBrowse, Value
        End Set
    End Property

    Public WriteOnly Property ImageCropDelegate() As CropDelegate
        Set(ByVal Value As CropDelegate)
            AddHandler OnCrop, Value
        End Set
    End Property

    Public WriteOnly Property ImageDeleteDelegate() As DeleteDelegate
        Set(ByVal Value As DeleteDelegate)
            AddHandler OnDelete, Value
        End Set
    End Property

    Public WriteOnly Property CloseDelegate() As ExitDelegate
        Set(ByVal Value As ExitDelegate)
            AddHandler OnExit, Value
        End Set
    End Property

    ''' <summary>
    ''' Hide runs before the callback, so the bar is gone when the caller starts acquiring,
    ''' browsing, cropping or deleting; the caller keeps the form and shows it again.
    ''' </summary>
    Private Sub Acquire(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AcquireButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
        RaiseEvent OnAcquire()
    End Sub

    Private Sub Browse(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
        RaiseEvent OnBrowse()
    End Sub
    Private Sub Crop(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CropButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
        RaiseEvent OnCrop()
    End Sub
    Private Sub Delete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
        RaiseEvent OnDelete()
    End Sub

    ''' <summary>
    ''' Unlike the other four handlers, this one does not hide the form, so any hiding or closing on
    ''' cancel is left to whatever handles OnExit.
    ''' </summary>
    Private Sub Cancel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        RaiseEvent OnExit()
    End Sub

End Class
