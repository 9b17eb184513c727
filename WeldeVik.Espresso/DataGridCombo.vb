''' <summary>
''' Keeps one ComboBox hosted inside the grid and moves it over the current cell while that cell is
''' in the watched column. The combo's text is written back to the cell when the combo loses focus.
''' </summary>
Public Class DataGridCombo
	Inherits System.Object

	'/ <summary>
	'Members
	'</summary>
	Friend Grid As DataGrid
	Friend ComboEditor As ComboBox
	Friend ColumnIndex As Integer

	'/ <summary>
	'Constructor
	'</summary>
	'/ <param name="Grid">Grid Control</param>
	'/ <param name="ColumnIndex">Column Number</param>
	Public Sub New(ByRef Grid As DataGrid, ByVal ColumnIndex As Integer)
		Me.Grid = Grid
		Me.ColumnIndex = ColumnIndex

		ComboEditor = New ComboBox

		Grid.Controls.Add(ComboEditor)
		' The combo is parked off-screen with zero size until a cell in the watched column becomes
		' current.
		ComboEditor.SetBounds(-200, -200, 0, 0)

		AddHandler ComboEditor.LostFocus, _
			New EventHandler(AddressOf CurrentCell_LostFocus)
		AddHandler Grid.Paint, _
			New PaintEventHandler(AddressOf Column_Paint)
		AddHandler Grid.CurrentCellChanged, _
			New EventHandler(AddressOf GridCombo_CurrentCellChanged)
		AddHandler Grid.LostFocus, _
			New EventHandler(AddressOf GridCombo_LostFocus)
		AddHandler Grid.Scroll, _
			New EventHandler(AddressOf GridCombo_Scroll)
	End Sub

	'/ <summary>
	'Returns the combobox
	'</summary>
	Public ReadOnly Property Combo() As ComboBox
		Get
			Return ComboEditor
		End Get
	End Property

	'/ <summary>
	'Resizes the combobox after column resizing or any other reason
	'</summary>
	Private Sub Column_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
		If Grid.CurrentCell.ColumnNumber = ColumnIndex Then
			' The width comes from the row 0 cell, which assumes every row shares the column
			' width.
			ComboEditor.Width = Grid.GetCellBounds(0, ColumnIndex).Width
		End If
	End Sub

	'/ <summary>
	'Updates DataGrid Cell value with the combo box value.
	'</summary>
	Private Sub CurrentCell_LostFocus(ByVal sender As Object, _
		ByVal e As System.EventArgs)
		If Grid.CurrentCell.ColumnNumber = ColumnIndex Then
			ComboEditor.Visible = False
			' This check reads the combo text that the write below stores, and the prompt does not
			' stop that write.
			If ComboEditor.Text = "" Then
				MsgBox("Please select a value.")
			End If
			Grid.Item(Grid.CurrentCell) = ComboEditor.Text
		End If
	End Sub

	'/ <summary>
	'Repositions combobox and populates the text with the current cell value
	'</summary>
	Private Sub GridCombo_CurrentCellChanged(ByVal sender As Object, _
		ByVal e As System.EventArgs)
		If Grid.CurrentCell.ColumnNumber = ColumnIndex Then
			ComboEditor.Visible = False
			' The width is zeroed on every move. The next paint restores it to the column width.
			ComboEditor.Width = 0
			ComboEditor.Left = Grid.GetCurrentCellBounds().Left
			ComboEditor.Top = Grid.GetCurrentCellBounds().Top
			ComboEditor.Text = Grid.Item(Grid.CurrentCell) & ""
			ComboEditor.Visible = True
		Else
			ComboEditor.Visible = False
			ComboEditor.Width = 0
		End If
	End Sub

	Private Sub GridCombo_LostFocus(ByVal sender As Object, _
		ByVal e As System.EventArgs)
		ComboEditor.Visible = False
		ComboEditor.Width = 0
	End Sub

	Private Sub GridCombo_Scroll(ByVal sender As Object, _
		ByVal e As System.EventArgs)
		ComboEditor.Visible = False
		ComboEditor.Width = 0
	End Sub

End Class
