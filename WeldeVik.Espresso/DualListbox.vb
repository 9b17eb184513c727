''' <summary>
''' The two-list chooser of AddEditField and ArchiveRestore: items move between the Available
''' list and the Selected list. Each list item keeps its source (a DataRow or a string) in Tag.
''' </summary>
Public Class DualListbox
    Inherits UserControl

    Public Enum eListType
        ListItem
        Available
        Selected
    End Enum

    Private ReadOnly AvailableList As New ListView()
    Private ReadOnly SelectedList As New ListView()
    Private ReadOnly AvailableCaption As New Label()
    Private ReadOnly SelectedCaption As New Label()
    Private ReadOnly MoveButtons As New FlowLayoutPanel()
    Private _listType As eListType = eListType.Available
    Private _emptyList As eListType = eListType.Selected

    Public Sub New()
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        For Each lv As ListView In New ListView() {AvailableList, SelectedList}
            lv.View = View.Details
            lv.FullRowSelect = True
            lv.HideSelection = False
            lv.Dock = DockStyle.Fill
            lv.HeaderStyle = ColumnHeaderStyle.Nonclickable
        Next
        MoveButtons.FlowDirection = FlowDirection.TopDown
        MoveButtons.Dock = DockStyle.Fill
        AddMoveButton(">", Sub() MoveItems(AvailableList, SelectedList, False))
        AddMoveButton(">>", Sub() MoveItems(AvailableList, SelectedList, True))
        AddMoveButton("<", Sub() MoveItems(SelectedList, AvailableList, False))
        AddMoveButton("<<", Sub() MoveItems(SelectedList, AvailableList, True))
        AddHandler AvailableList.DoubleClick, Sub() MoveItems(AvailableList, SelectedList, False)
        AddHandler SelectedList.DoubleClick, Sub() MoveItems(SelectedList, AvailableList, False)
        grid.Controls.Add(AvailableCaption, 0, 0)
        grid.Controls.Add(SelectedCaption, 2, 0)
        grid.Controls.Add(AvailableList, 0, 1)
        grid.Controls.Add(MoveButtons, 1, 1)
        grid.Controls.Add(SelectedList, 2, 1)
        Controls.Add(grid)
        AddColumnHeading(New ColumnHeader())
    End Sub

    Private Sub AddMoveButton(ByVal caption As String, ByVal onClick As Action)
        Dim btn As New Button() With {.Text = caption, .Width = 32, .Height = 24}
        AddHandler btn.Click, Sub() onClick()
        MoveButtons.Controls.Add(btn)
    End Sub

    Private Sub MoveItems(ByVal source As ListView, ByVal target As ListView, ByVal all As Boolean)
        Dim moving As New List(Of ListViewItem)()
        For Each item As ListViewItem In If(all, source.Items, CType(source.SelectedItems, IEnumerable))
            moving.Add(item)
        Next
        For Each item As ListViewItem In moving
            source.Items.Remove(item)
            target.Items.Add(item)
        Next
        ShowEmptyState()
    End Sub

    Private Sub ShowEmptyState()
        AvailableList.BackColor = If(_emptyList = eListType.Available AndAlso AvailableList.Items.Count = 0, SystemColors.Control, SystemColors.Window)
        SelectedList.BackColor = If(_emptyList = eListType.Selected AndAlso SelectedList.Items.Count = 0, SystemColors.Control, SystemColors.Window)
    End Sub

    ''' <summary>ListItem: plain strings (StaticItems and ChosenItems); otherwise rows or list items.</summary>
    Public Property DualListboxType() As eListType
        Get
            Return _listType
        End Get
        Set(ByVal Value As eListType)
            _listType = Value
        End Set
    End Property

    ''' <summary>The list that is marked while it is empty.</summary>
    Public Sub SetNothingSelectedMessage(ByVal list As eListType)
        _emptyList = list
        ShowEmptyState()
    End Sub

    Public Property AvailableLabel() As String
        Get
            Return AvailableCaption.Text
        End Get
        Set(ByVal Value As String)
            AvailableCaption.Text = Value
        End Set
    End Property

    Public Property SelectedLabel() As String
        Get
            Return SelectedCaption.Text
        End Get
        Set(ByVal Value As String)
            SelectedCaption.Text = Value
        End Set
    End Property

    Public Property SelectionMode() As SelectionMode
        Get
            Return If(AvailableList.MultiSelect, SelectionMode.MultiExtended, SelectionMode.One)
        End Get
        Set(ByVal Value As SelectionMode)
            AvailableList.MultiSelect = Value = SelectionMode.MultiExtended OrElse Value = SelectionMode.MultiSimple
            SelectedList.MultiSelect = AvailableList.MultiSelect
        End Set
    End Property

    Public Property AvailableSelectionMode() As SelectionMode
        Get
            Return SelectionMode
        End Get
        Set(ByVal Value As SelectionMode)
            SelectionMode = Value
        End Set
    End Property

    Public Sub AddColumnHeading(ByVal heading As ColumnHeader)
        If AvailableList.Columns.Count = 1 AndAlso AvailableList.Columns(0).Text = "" Then
            AvailableList.Columns.Clear()
            SelectedList.Columns.Clear()
        End If
        For Each lv As ListView In New ListView() {AvailableList, SelectedList}
            Dim copy As ColumnHeader = CType(heading.Clone(), ColumnHeader)
            copy.Width = If(heading.Width > 0, heading.Width, 150)
            lv.Columns.Add(copy)
        Next
    End Sub

    Public Sub AddItemToAvailable(ByVal item As Object)
        AvailableList.Items.Add(ToListItem(item))
        ShowEmptyState()
    End Sub

    Public Sub AddItemToSelected(ByVal item As Object)
        SelectedList.Items.Add(ToListItem(item))
        ShowEmptyState()
    End Sub

    ' The list items made here for rows and strings; the others are the callers' own ListViewItems.
    Private ReadOnly Made As New HashSet(Of ListViewItem)()

    Private Function ToListItem(ByVal item As Object) As ListViewItem
        If TypeOf item Is ListViewItem Then Return CType(item, ListViewItem)
        Dim lvItem As ListViewItem
        If TypeOf item Is DataRow Then
            Dim cells As Object() = CType(item, DataRow).ItemArray
            lvItem = New ListViewItem(Array.ConvertAll(cells, Function(c) Convert.ToString(c)))
        Else
            lvItem = New ListViewItem(Convert.ToString(item))
        End If
        lvItem.Tag = item
        Made.Add(lvItem)
        Return lvItem
    End Function

    ''' <summary>The sources of the items in the Selected list: DataRows, strings or the list items themselves.</summary>
    Public ReadOnly Property Selected() As ArrayList
        Get
            Return ListSources(SelectedList)
        End Get
    End Property

    Private Function ListSources(ByVal lv As ListView) As ArrayList
        Dim sources As New ArrayList()
        For Each item As ListViewItem In lv.Items
            sources.Add(If(Made.Contains(item), item.Tag, item))
        Next
        Return sources
    End Function

    ''' <summary>The strings to choose from; those already chosen stay in the Selected list.</summary>
    Public Property StaticItems() As ArrayList
        Get
            Dim all As ArrayList = ListSources(AvailableList)
            all.AddRange(ListSources(SelectedList))
            Return all
        End Get
        Set(ByVal Value As ArrayList)
            Dim chosen As ArrayList = ChosenItems
            AvailableList.Items.Clear()
            If Value Is Nothing Then Return
            For Each item As Object In Value
                If Not chosen.Contains(item) Then AddItemToAvailable(item)
            Next
        End Set
    End Property

    Public Property ChosenItems() As ArrayList
        Get
            Return ListSources(SelectedList)
        End Get
        Set(ByVal Value As ArrayList)
            SelectedList.Items.Clear()
            If Value Is Nothing Then Return
            For Each item As Object In Value
                For Each lvItem As ListViewItem In AvailableList.Items
                    If Object.Equals(lvItem.Tag, item) Then
                        AvailableList.Items.Remove(lvItem)
                        Exit For
                    End If
                Next
                AddItemToSelected(item)
            Next
        End Set
    End Property

End Class
