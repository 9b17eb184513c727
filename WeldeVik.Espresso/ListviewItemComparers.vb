Namespace ListviewItemComparers

    ''' <summary>Compares two ListViewItems by one column's text; the sub-classes read it as a date or a Boolean.</summary>
    Public Class ListViewStringComparer
        Implements IComparer

        Protected ReadOnly Column As Integer
        Protected ReadOnly Order As Windows.Forms.SortOrder

        Public Sub New(ByVal column As Integer, ByVal order As Windows.Forms.SortOrder)
            Me.Column = column
            Me.Order = order
        End Sub

        Protected Shared Function CellText(ByVal item As Object, ByVal column As Integer) As String
            Dim lvi As ListViewItem = CType(item, ListViewItem)
            Return If(column < lvi.SubItems.Count, lvi.SubItems(column).Text, String.Empty)
        End Function

        Protected Overridable Function CompareText(ByVal x As String, ByVal y As String) As Integer
            Return String.Compare(x, y, StringComparison.CurrentCultureIgnoreCase)
        End Function

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim result As Integer = CompareText(CellText(x, Column), CellText(y, Column))
            Return If(Order = Windows.Forms.SortOrder.Descending, -result, result)
        End Function
    End Class

    Public Class ListViewDateComparer
        Inherits ListViewStringComparer

        Public Sub New(ByVal column As Integer, ByVal order As Windows.Forms.SortOrder)
            MyBase.New(column, order)
        End Sub

        Protected Overrides Function CompareText(ByVal x As String, ByVal y As String) As Integer
            Dim dx, dy As Date
            If Date.TryParse(x, dx) AndAlso Date.TryParse(y, dy) Then Return Date.Compare(dx, dy)
            Return MyBase.CompareText(x, y)
        End Function
    End Class

    Public Class ListViewBooleanComparer
        Inherits ListViewStringComparer

        Public Sub New(ByVal column As Integer, ByVal order As Windows.Forms.SortOrder)
            MyBase.New(column, order)
        End Sub

        Protected Overrides Function CompareText(ByVal x As String, ByVal y As String) As Integer
            Dim bx, by As Boolean
            If Boolean.TryParse(x, bx) AndAlso Boolean.TryParse(y, by) Then Return bx.CompareTo(by)
            Return MyBase.CompareText(x, y)
        End Function
    End Class

End Namespace
