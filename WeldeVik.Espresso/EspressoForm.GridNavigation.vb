' Keyboard and editor-event handling for GridControl1 moves the current row with Return, Tab and
' Shift+Tab, and opens the editor in the second cell of the new row. BindCellEditor attaches
' handlers to combo box and check box editor controls, and RegisterCellEditor removes the same
' handlers. A combo selection change is written into the current cell through CommitComboBoxValue.
#Region " Imports "

Imports System
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Windows.Forms

Imports EspressoLib

#End Region

Partial Public Class EspressoForm
	Inherits Form

#Region " Methods "


#End Region

#Region " Events "

#Region " Form "

#End Region

#Region " Grids "

	''' <summary>
	''' Moves one data row at a time. Return and Tab go down, and Shift+Tab goes up, so the edit
	''' focus stays in cell index 1 of the row it reaches.
	''' </summary>
	Private Sub HandleNavigationKey(ByVal sender As Object, ByVal e As KeyEventArgs)
		Select Case e.KeyCode
			Case Keys.Return
				Dim row As Xceed.Grid.DataRow = CType(Me.GridControl1.CurrentRow, Xceed.Grid.DataRow)
				' On the last row (index 4 of 5 rows), the method returns before setting Handled,
				' so the key is left to the grid's default handling.
				If row.Index = Me.GridControl1.DataRows.Count - 1 Then
					Return
				End If
				' Ends the pending edit before CurrentRow changes, so the value typed into the old
				' row is committed rather than carried over.
				Me.GridControl1.GridControl.EndEdit()
				Me.GridControl1.GridControl.CurrentRow = Me.GridControl1.DataRows(row.Index + 1)
				' Opens the editor only when the cell can be edited and is not already being
				' edited.
				If Not Me.GridControl1.DataRows(row.Index + 1).Cells(1).ReadOnly AndAlso Not Me.GridControl1.DataRows(row.Index + 1).Cells(1).IsBeingEdited Then
					Me.GridControl1.DataRows(row.Index + 1).Cells(1).EnterEdit()
				End If
				e.Handled = True
			Case Keys.Tab
				Dim current As Xceed.Grid.DataRow = CType(Me.GridControl1.CurrentRow, Xceed.Grid.DataRow)
				' Shift+Tab on row 0 returns unhandled, just as Return and Tab do on the last row.
				If e.Shift Then
					If current.Index = 0 Then
						Return
					End If
					Me.GridControl1.GridControl.EndEdit()
					Me.GridControl1.GridControl.CurrentRow = Me.GridControl1.DataRows(current.Index - 1)
					If Not Me.GridControl1.DataRows(current.Index - 1).Cells(1).ReadOnly AndAlso Not Me.GridControl1.DataRows(current.Index - 1).Cells(1).IsBeingEdited Then
						Me.GridControl1.DataRows(current.Index - 1).Cells(1).EnterEdit()
					End If
				Else
					If current.Index = Me.GridControl1.DataRows.Count - 1 Then
						Return
					End If
					Me.GridControl1.GridControl.EndEdit()
					Me.GridControl1.GridControl.CurrentRow = Me.GridControl1.DataRows(current.Index + 1)
					If Not Me.GridControl1.DataRows(current.Index + 1).Cells(1).ReadOnly AndAlso Not Me.GridControl1.DataRows(current.Index + 1).Cells(1).IsBeingEdited Then
						Me.GridControl1.DataRows(current.Index + 1).Cells(1).EnterEdit()
					End If
				End If
				e.Handled = True
		End Select
	End Sub

	''' <summary>
	''' Return and the key codes from Tab through Clear leave early, and other keys fall through. No
	''' branch sets Handled, and any exception is discarded.
	''' </summary>
	Private Sub SuppressEditorKey(ByVal sender As Object, ByVal e As KeyEventArgs)
		Try
			Select Case e.KeyCode
				Case Keys.Return
					Return
				Case Keys.Tab To Keys.Clear
					Return
			End Select
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Each AddHandler here has a matching RemoveHandler in RegisterCellEditor. Keep the two in
	''' step, or handlers pile up on the editor controls.
	''' </summary>
	Private Sub BindCellEditor(ByVal sender As Object, ByVal e As Xceed.Grid.Editors.CellEditorEventArgs)
		If TypeOf sender Is Xceed.Grid.Editors.ComboBoxEditor Then
			Dim combo As Xceed.Editors.WinComboBox = CType(e.Control, Xceed.Editors.WinComboBox)
			AddHandler combo.SelectedIndexChanged, AddressOf CommitComboBoxValue
			AddHandler combo.KeyDown, AddressOf SuppressEditorKey
			combo = Nothing
		ElseIf TypeOf sender Is Xceed.Grid.Editors.CheckBoxEditor Then
			Dim check As Xceed.Editors.WinCheckBox = CType(e.Control, Xceed.Editors.WinCheckBox)
			AddHandler check.KeyDown, AddressOf SuppressEditorKey
			AddHandler check.Click, AddressOf HandleCheckBoxClick
			check = Nothing
		End If
	End Sub

	''' <summary>
	''' Mirrors BindCellEditor by detaching exactly the handlers it attached for the same editor
	''' type.
	''' </summary>
	Private Sub RegisterCellEditor(ByVal sender As Object, ByVal e As Xceed.Grid.Editors.CellEditorEventArgs)
		If TypeOf sender Is Xceed.Grid.Editors.ComboBoxEditor Then
			Dim combo As Xceed.Editors.WinComboBox = CType(e.Control, Xceed.Editors.WinComboBox)
			RemoveHandler combo.SelectedIndexChanged, AddressOf CommitComboBoxValue
			RemoveHandler combo.KeyDown, AddressOf SuppressEditorKey
			combo = Nothing
		ElseIf TypeOf sender Is Xceed.Grid.Editors.CheckBoxEditor Then
			Dim check As Xceed.Editors.WinCheckBox = CType(e.Control, Xceed.Editors.WinCheckBox)
			RemoveHandler check.KeyDown, AddressOf SuppressEditorKey
			RemoveHandler check.Click, AddressOf HandleCheckBoxClick
			check = Nothing
		End If
	End Sub

	''' <summary>
	''' Copies the combo's selection into the grid's current cell, opening an edit first if needed
	''' and committing it afterwards. Failures are silently discarded.
	''' </summary>
	Private Sub CommitComboBoxValue(ByVal sender As Object, ByVal e As EventArgs)
		Dim combo As Xceed.Editors.WinComboBox
		Try
			combo = CType(sender, Xceed.Editors.WinComboBox)
			' Focus is taken back to the combo before the current cell is read.
			combo.Focus()
			Dim cell As Xceed.Grid.Cell = Me.GridControl1.CurrentCell
			If Not cell.IsBeingEdited Then
				cell.EnterEdit()
			End If
			' The cell must be in edit mode here, which is why EnterEdit runs first.
			' LeaveEdit(True) then commits the value.
			cell.Value = combo.Value
			If cell.IsBeingEdited Then
				cell.LeaveEdit(True)
			End If
			cell = Nothing
		Catch ex As Exception
		End Try
	End Sub

#Region " CodeMaster "

#End Region

#Region " SnomedControl "

#End Region

#Region " SnomedFinding "

#End Region

#End Region

#End Region

End Class
