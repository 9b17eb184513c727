''' <summary>
''' A modal dialog wraps a two-list picker (SelectionList) so callers can fill an available list and
''' a selected list, show the dialog, then read back what ended up selected. Items come either as
''' DataTable rows or as ListViewItem arrays, and the object passed to AddAvailable is kept so
''' GetSelected can build a result table with the same columns. The write-only properties at the end
''' are alternate names that forward to Prompt, the two list labels, AddColumns or the Add methods.
''' The Accept and Cancel buttons set DialogResult and then dispose the form.
''' </summary>
Public Class ArchiveRestore

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Icon = New System.Drawing.Icon(Me.GetType().Assembly.GetManifestResourceStream("$this.Icon"))

    End Sub

    ''' <summary>
    ''' Holds whatever was last passed to AddAvailable, either a DataTable or a ListViewItem array;
    ''' only GetSelected(DataTable) reads it back, and only as a DataTable.
    ''' </summary>
    Friend AvailableSource As Object
    Friend SelectedSource As Object

    Public Overloads Function ShowDialog() As System.Windows.Forms.DialogResult
        ' Focus is moved to the picker before the modal loop starts, so keyboard input lands in
        ' the lists.
        SelectionList.Focus()
        Return MyBase.ShowDialog()
    End Function
    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        SelectionList.Focus()
        Return MyBase.ShowDialog(owner)
    End Function

    Public Sub AddAvailable(ByVal dt As DataTable)
        ' Every loader, getter and AddColumns resets the empty-list message to the Selected list,
        ' so a value set through AddMode holds only if no such call comes after it.
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)
        ' Each DataRow itself goes into the picker; the table is stored so GetSelected can copy
        ' its schema later.
        For Each dr As DataRow In dt.Rows
            SelectionList.AddItemToAvailable(dr)
        Next
        Me.AvailableSource = dt
    End Sub

    Public Sub AddSelected(ByVal dt As DataTable)
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)
        For Each dr As DataRow In dt.Rows
            SelectionList.AddItemToSelected(dr)
        Next
        Me.SelectedSource = dt
    End Sub

    Public Sub AddAvailable(ByVal Items() As ListViewItem)
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)
        For Each lvItem As ListViewItem In Items
            SelectionList.AddItemToAvailable(lvItem)
        Next
        Me.AvailableSource = Items
    End Sub

    Public Sub AddSelected(ByVal Items() As ListViewItem)
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)
        For Each lvItem As ListViewItem In Items
            SelectionList.AddItemToSelected(lvItem)
        Next
        Me.SelectedSource = Items
    End Sub

    Public Sub GetSelected(ByRef Selected As DataTable)
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)

        ' AddAvailable(DataTable) must have been called first: a ListViewItem array here fails the
        ' cast, and Nothing fails on Clone. Clone copies columns but no rows.
        Selected = CType(Me.AvailableSource, DataTable).Clone
        Selected.Rows.Clear()

        For Each dr As Object In SelectionList.Selected
            ' ImportRow copies each selected row's values into the new table, so the result does
            ' not share rows with the picker.
            Selected.ImportRow(CType(dr, DataRow))
        Next
    End Sub

    Public Sub GetSelected(ByRef Selected() As ListViewItem)
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)
        ' The array is sized to fit exactly: with 3 selected items the upper bound is 2, and with
        ' none it is -1, giving an empty array.
        ReDim Selected(SelectionList.Selected.Count - 1)
        Dim i As Integer = 0
        For Each lvItem As ListViewItem In SelectionList.Selected
            ' Each item is cloned, so changes the caller makes to the returned items do not reach
            ' the picker's items.
            Selected(i) = CType(lvItem.Clone(), ListViewItem)
            i += 1
        Next
    End Sub

    Public Sub AddColumns(ByVal Columns() As ColumnHeader)
        SelectionList.SetNothingSelectedMessage(DualListbox.eListType.Selected)
        For Each ch As ColumnHeader In Columns
            SelectionList.AddColumnHeading(ch)
        Next
    End Sub

    Private Sub AcceptButton_Click(ByVal s As Object, ByVal e As EventArgs) Handles AcceptButton.Click
        ' ShowDialog returns the result set here to the caller.
        Me.DialogResult = DialogResult.OK
        Me.Dispose()
    End Sub

    Private Sub CancelButton_Click(ByVal s As Object, ByVal e As EventArgs) Handles CancelButton.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Dispose()
    End Sub

    ' A chance to set the Dialog title.
    Public Property Title() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    ' A chance to set a prompt.
    Public Property Prompt() As String
        Get
            Return Me.PromptLabel.Text
        End Get
        Set(ByVal Value As String)
            Me.PromptLabel.Text = Value
        End Set
    End Property

    Public Property AvailableLabel() As String
        Get
            Return Me.SelectionList.AvailableLabel
        End Get
        Set(ByVal Value As String)
            Me.SelectionList.AvailableLabel = Value
        End Set
    End Property

    Public Property SelectedLabel() As String
        Get
            Return Me.SelectionList.SelectedLabel
        End Get
        Set(ByVal Value As String)
            Me.SelectionList.SelectedLabel = Value
        End Set
    End Property

#Region " Caller names "

    ''' <summary>
    ''' Message and SubHeader both write the prompt text.
    ''' </summary>
    Public WriteOnly Property Message() As String
        Set(ByVal Value As String)
            Prompt = Value
        End Set
    End Property

    Public WriteOnly Property SubHeader() As String
        Set(ByVal Value As String)
            Prompt = Value
        End Set
    End Property

    ''' <summary>
    ''' Header sets the Available list's label, while Label sets the Selected list's label.
    ''' </summary>
    Public WriteOnly Property Header() As String
        Set(ByVal Value As String)
            AvailableLabel = Value
        End Set
    End Property

    Public WriteOnly Property Label() As String
        Set(ByVal Value As String)
            SelectedLabel = Value
        End Set
    End Property

    ''' <summary>
    ''' headers and Columns both pass straight to AddColumns.
    ''' </summary>
    Public WriteOnly Property headers() As ColumnHeader()
        Set(ByVal Value As ColumnHeader())
            AddColumns(Value)
        End Set
    End Property

    Public WriteOnly Property Columns() As ColumnHeader()
        Set(ByVal Value As ColumnHeader())
            AddColumns(Value)
        End Set
    End Property

    ''' <summary>
    ''' itemsHi and Items fill the Available list, while itemsLeft fills the Selected list.
    ''' </summary>
    Public WriteOnly Property itemsHi() As ListViewItem()
        Set(ByVal Value As ListViewItem())
            AddAvailable(Value)
        End Set
    End Property

    Public WriteOnly Property Items() As ListViewItem()
        Set(ByVal Value As ListViewItem())
            AddAvailable(Value)
        End Set
    End Property

    Public WriteOnly Property itemsLeft() As ListViewItem()
        Set(ByVal Value As ListViewItem())
            AddSelected(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same as the ListViewItem overload of GetSelected.
    ''' </summary>
    Public Sub GetSelectedItems(ByRef Selected() As ListViewItem)
        GetSelected(Selected)
    End Sub

    ''' <summary>True: the Selected list is marked while empty; False: the Available list.</summary>
    Public WriteOnly Property AddMode() As Boolean
        Set(ByVal Value As Boolean)
            SelectionList.SetNothingSelectedMessage(If(Value, DualListbox.eListType.Selected, DualListbox.eListType.Available))
        End Set
    End Property

    ''' <summary>Whether the dialog offers its Cancel button.</summary>
    Public WriteOnly Property Cancel() As Boolean
        Set(ByVal Value As Boolean)
            CancelButton.Visible = Value
        End Set
    End Property

#End Region

End Class
