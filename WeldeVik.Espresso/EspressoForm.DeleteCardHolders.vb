' Deletes cards held in the form's data set and shown in GridCards. One method asks the user, then
' deletes the image files stored for each selected card but keeps the card rows. The other removes
' the selected rows from GridCards and from the cards table, selects a neighbouring card and saves
' the data set through Routines.SaveDataSet. Both methods read the selection in GridCards and
' clear GridDetails. Both report errors through Routines.ShowError.
Option Explicit On

Imports System.IO

Partial Public Class EspressoForm
    Inherits Form

#Region "Fields"

#End Region

#Region "Method - HandleViewModeChanged - Deletes the image files of the selected cards"

    ''' <summary>
    ''' Asks for confirmation, then deletes the image files that belong to the selected cards.
    ''' </summary>
    Private Sub HandleViewModeChanged()

        Try
            Dim gridRow As Xceed.Grid.DataRow
            Dim cardRow, fieldRow As DataRow
            Dim fieldRows As DataRow()
            Dim fieldName, imagePath As String
            Dim hasImage As Boolean
            Dim displayName As String
            Dim imageFile As FileInfo

            ' With no selected card the method returns before any password prompt or question.
            If GridCards.SelectedRows.Count = 0 Then Return

            ' When IsAdministrator is set, the method goes on only if Routines.PromptPassword
            ' returns True for the DataEntry role.
            If IsAdministrator AndAlso Not Routines.PromptPassword(_dataSet, Routines.Role.DataEntry, "", Me) Then Return

            ' The selected count is added to the question only when more than one row is selected.
            If MsgBox("" & CStr(IIf(GridCards.SelectedRows.Count > 1, GridCards.SelectedRows.Count.ToString & "", "")) & "", _
                    MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then

                Cursor.Current = Cursors.WaitCursor
                ' The card editor and details grid are emptied first, and HasUnsavedChanges is
                ' reset, so pending edits of the shown card are dropped rather than kept as
                ' unsaved.
                CardControl.Clear()
                CardControl.Tag = Nothing
                CardControl.Enabled = False
                GridDetails.DataRows.Clear()
                GridDetails.Tag = Nothing
                HasUnsavedChanges = False

                For Each gridRow In GridCards.SelectedRows
                    ' Select(...)(0) throws when no card matches. The outer Catch then ends
                    ' the whole loop and shows the error.
                    cardRow = _dataSet.Tables("").Select("" & CStr(gridRow.Cells("").Value))(0)
                    ' Each row in fieldRows describes one card field by its name and data type;
                    ' the three loops below read the same array.
                    fieldRows = _dataSet.Tables("").Select("", "")

                    ' Does the card have an image at all?
                    hasImage = False
                    ' This loop only decides whether any image field of the card has a non-empty
                    ' value; cards without one skip name building and file deletion.
                    For Each fieldRow In fieldRows
                        fieldName = CStr(fieldRow(""))
                        If CStr(fieldRow("")) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString AndAlso _
                                Not IsDBNull(cardRow(fieldName)) AndAlso CStr(cardRow(fieldName)).Length > 0 Then
                            hasImage = True
                            Exit For
                        End If
                    Next

                    If hasImage Then

                        ' Build the card holder's name
                        displayName = ""
                        ' Values from the first name group are put in front and values from the
                        ' second group go after a separator. The loop stops once two such values
                        ' are joined, or at the first value from the third group. Example: a
                        ' second-group value "B" seen first gives separator & "B", and a later
                        ' first-group value "A" gives "A" & separator & "B".
                        For Each fieldRow In fieldRows
                            fieldName = CStr(fieldRow(""))
                            If CStr(fieldRow("")) = Routines.FieldDescriptor.FieldDataTypes.Text.ToString AndAlso _
                                    Not IsDBNull(cardRow(fieldName)) AndAlso CStr(cardRow(fieldName)).Length > 0 Then
                                If fieldName.ToUpper = "" OrElse fieldName.ToUpper = "" OrElse fieldName.ToUpper = "" Then
                                    If displayName.Length = 0 Then
                                        displayName = CStr(cardRow(fieldName))
                                    Else
                                        displayName = CStr(cardRow(fieldName)) & displayName
                                        Exit For
                                    End If
                                ElseIf fieldName.ToUpper = "" OrElse fieldName.ToUpper = "" OrElse fieldName.ToUpper = "" Then
                                    If displayName.Length = 0 Then
                                        displayName = "" & CStr(cardRow(fieldName))
                                    Else
                                        displayName = displayName & "" & CStr(cardRow(fieldName))
                                        Exit For
                                    End If
                                ElseIf fieldName.ToUpper = "" OrElse fieldName.ToUpper = "" Then
                                    displayName = CStr(cardRow(fieldName))
                                    Exit For
                                End If
                            End If
                        Next
                        ' Fallback when no name field of the card has a value.
                        If displayName.Length = 0 Then
                            displayName = ""
                        End If

                        ' Delete the image files
                        For Each fieldRow In fieldRows
                            fieldName = CStr(fieldRow(""))
                            ' Unlike the first loop, empty values pass here; they are caught by
                            ' the length check after GetFileName.
                            If CStr(fieldRow("")) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString AndAlso _
                                    Not IsDBNull(cardRow(fieldName)) Then
                                ' Only the file name is kept, so any directory stored with the
                                ' card is ignored. Example: "C:\x\a.jpg" gives "a.jpg", looked
                                ' up under Routines.ImageFolder.
                                imagePath = Path.GetFileName(CStr(cardRow(fieldName)))
                                If imagePath IsNot Nothing AndAlso imagePath.Length > 0 Then
                                    ' Routines.ImageFolder is joined by plain concatenation, so
                                    ' the path is right only if the folder ends with a separator.
                                    imagePath = Routines.ImageFolder & imagePath
                                    If File.Exists(imagePath) Then
                                        imageFile = New FileInfo(imagePath)
                                        ' FileInfo.Delete fails on read-only files; the bit is
                                        ' known to be set here, so Xor clears it.
                                        If (imageFile.Attributes And FileAttributes.ReadOnly) <> 0 Then
                                            imageFile.Attributes = imageFile.Attributes Xor FileAttributes.ReadOnly
                                        End If
                                        ' A failed delete is only traced, so the other images and
                                        ' cards are still processed.
                                        Try
                                            imageFile.Delete()
                                        Catch deleteError As Exception
                                            Trace.WriteLine("" & deleteError.Message)
                                        Finally
                                            imageFile = Nothing
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                    End If

                    gridRow = Nothing
                    cardRow = Nothing
                    fieldRow = Nothing
                    fieldRows = Nothing
                Next

                ' Redraws the form after the editor and details grid were emptied.
                Me.Refresh()
            End If

        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        Finally
            ' The cursor is restored even when the outer Catch handles an error.
            Cursor.Current = Cursors.Default
        End Try

    End Sub

#End Region

#Region "Method - IgnoreEvent - Deletes the selected cards"

    ''' <summary>
    ''' Removes the selected cards from the grid and the data, selects the next card and saves the data.
    ''' </summary>
    Private Sub IgnoreEvent()

        Try
            Dim selectedIndexes As SortedList
            Dim cardsTable As DataTable
            Dim i, rowIndex, nextIndex, firstUnselectedIndex As Integer
            Dim gridRow As Xceed.Grid.DataRow
            Dim cardRow As DataRow
            Dim removedRow As DataRow

            ' The SortedList is keyed by grid row index, so GetByIndex yields indexes in ascending
            ' order.
            selectedIndexes = New SortedList(GridCards.SelectedRows.Count)
            firstUnselectedIndex = -1
            nextIndex = -1

            ' Collect the selected rows and find the row to select afterwards
            For Each gridRow In GridCards.GetSortedDataRows(True)
                If gridRow.IsSelected Then
                    selectedIndexes.Add(gridRow.Index, gridRow.Index)
                End If
                If firstUnselectedIndex = -1 AndAlso Not gridRow.IsSelected AndAlso selectedIndexes.Count = 0 Then
                    firstUnselectedIndex = gridRow.Index
                End If
                If nextIndex = -1 AndAlso Not gridRow.IsSelected AndAlso selectedIndexes.Count > 0 Then
                    nextIndex = gridRow.Index
                End If
                If selectedIndexes.Count = GridCards.SelectedRows.Count AndAlso nextIndex > -1 Then
                    Exit For
                End If
            Next

            If nextIndex = -1 Then
                nextIndex = firstUnselectedIndex
            End If

            ' BeginInit is paired with EndInit in the Finally block, so the grid leaves init mode
            ' even after an error.
            GridCards.BeginInit()
            GridCards.SelectedRows.Clear()

            If GridDetails.DataRows.Count > 0 Then
                RefreshEditors(Nothing)
                GridDetails.DataRows.Clear()
            End If
            GridDetails.Tag = Nothing

            ' The next card is selected while the old indexes are still valid. The selection
            ' handler is called directly to load that card before the other rows are removed.
            If nextIndex > -1 AndAlso Not GridCards.SelectedRows.Contains(GridCards.DataRows(nextIndex)) Then
                GridCards.SelectedRows.Add(GridCards.DataRows(nextIndex))
                GridCards.CurrentRow = GridCards.DataRows(nextIndex)
                GridCards_SelectedRowsChanged(GridCards, New EventArgs())
            End If

            cardsTable = _dataSet.Tables("")
            ' Fewer selected than shown rows means rows are removed one by one; otherwise the
            ' whole grid is cleared.
            If selectedIndexes.Count < GridCards.DataRows.Count Then
                ' Removing from the highest index down keeps the lower indexes still to be removed
                ' valid. Example: with 1 and 3, row 3 goes first; ascending order would shift the
                ' old row 3 to 2.
                For i = selectedIndexes.Count - 1 To 0 Step -1
                    ' A row that fails, for example when no card matches, is skipped silently and
                    ' the rest are still removed.
                    Try
                        rowIndex = CInt(selectedIndexes.GetByIndex(i))
                        gridRow = GridCards.DataRows(rowIndex)
                        cardRow = cardsTable.Select("" & CStr(gridRow.Cells("").Value))(0)
                        cardsTable.Rows.Remove(cardRow)
                        HookCellEvents(gridRow)
                        gridRow = Nothing
                        GridCards.DataRows.RemoveAt(rowIndex)
                    Catch removeError As Exception
                    End Try
                Next
                ' The style sheet is applied again after the rows are removed.
                GridCards.ApplyStyleSheet(_gridStyleSheet)
            Else
                ' All the cards are removed
                For i = selectedIndexes.Count - 1 To 0 Step -1
                    Try
                        rowIndex = CInt(selectedIndexes.GetByIndex(i))
                        gridRow = GridCards.DataRows(rowIndex)
                        removedRow = cardsTable.Select("" & CStr(gridRow.Cells("").Value))(0)
                        cardsTable.Rows.Remove(removedRow)
                        gridRow = Nothing
                    Catch clearError As Exception
                    End Try
                Next
                ' Every row goes, so the grid is cleared at once instead of row by row.
                HookCellEvents(Nothing)
                GridCards.DataRows.Clear()
            End If

            HasUnsavedChanges = True
            ' AcceptChanges marks all remaining rows of the table as unchanged before the data set
            ' is saved.
            cardsTable.AcceptChanges()
            cardsTable = Nothing
            ' ExportFailed becomes True when Routines.SaveDataSet returns False.
            ExportFailed = Not Routines.SaveDataSet(_dataSet, Routines.DefaultFilePath)

        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        Finally
            GridCards.EndInit()
            ' The status line is rewritten from the grid and table row counts even when an error
            ' was shown.
            StatusPanel.Text = String.Format("", GridCards.DataRows.Count, _dataSet.Tables("").Rows.Count)
        End Try

    End Sub

#End Region

End Class
