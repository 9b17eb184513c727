' Builds pick lists from the form's grid or data set and shows them in an ArchiveRestore dialog so
' the user can choose card holders or a folio. ExportCardHolders turns each grid column into a
' header and each data row into a ListViewItem. It splits the rows between the dialog's itemsHi
' and itemsLeft lists by the current selection, and the chosen items come back through its ByRef
' array. The two ChooseImageField functions filter the PQ.aqk table, list column 7 of each row
' with column 6 as Tag, and return the first chosen item's text through sHolder. Each function
' returns False when its dialog is cancelled.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
   Inherits Form


#Region " Export CARD HOLDERS "
   ''' <summary>
   ''' Returns True only when the dialog closes with something other than Cancel and no exception
   ''' occurs. The result travels back through itemsLstView, which is reused as scratch space while
   ''' the dialog's lists are built.
   ''' </summary>
   Private Function ExportCardHolders(ByRef itemsLstView() As System.Windows.Forms.ListViewItem, _
         Optional ByVal title As String = "Export Card Holders", _
         Optional ByVal msg As String = "Select the Card Holders you want to export", _
         Optional ByVal header As String = "Available Card Holders", _
         Optional ByVal lbl As String = "Export these Card Holders") As Boolean
      Dim lView As ArchiveRestore = Nothing
      Dim lItems As System.Windows.Forms.ListViewItem = Nothing
      Dim lDidit As Boolean = False

      Try
         Dim headerCols() As System.Windows.Forms.ColumnHeader
         Dim countS As Integer
         Dim countS1 As Integer
         Dim itemCell As Xceed.Grid.Cell
         Dim itemCol As Xceed.Grid.Column
         Dim myRow As Xceed.Grid.DataRow
         Dim lvitm As String
         Dim lvitmSel As String

         lView = New ArchiveRestore
         lView.Text() = title
         lView.Message = msg
         lView.Header = header
         lView.Label = lbl

         'add headers to archiverestore's listview
         countS = 0
         ' One header per grid column, in grid order, so subitem positions built from row cells
         ' line up with these headers.
         ReDim headerCols(Me.fgrid.Columns.Count - 1)
         For Each itemCol In Me.fgrid.Columns
            headerCols(countS) = New System.Windows.Forms.ColumnHeader
            headerCols(countS).Text() = itemCol.Title
            ' Hidden grid columns still get a header, only with zero width, so column indexes stay
            ' aligned with the cell values.
            If Not (itemCol.Visible) Then
               headerCols(countS).Width() = 0
            End If
            countS = countS + 1
         Next
         lView.headers() = headerCols

         'add the card holders that are not selected
         If Me.fgrid.DataRows.Count > Me.fgrid.SelectedRows.Count Then
            ' With more than one row selected, the left-hand list gets only the unselected rows.
            ' With zero or one selected, every row is listed here, and the array is sized for all
            ' rows. Example: 10 rows with 3 selected gives 7 items here and 3 in itemsLeft. 10
            ' rows with 1 selected gives 10 items here and no itemsLeft.
            If Me.fgrid.SelectedRows.Count > 1 Then
               ReDim itemsLstView(Me.fgrid.DataRows.Count - Me.fgrid.SelectedRows.Count - 1)
            Else
               ReDim itemsLstView(Me.fgrid.DataRows.Count - 1)
            End If
            countS = 0
            For Each myRow In Me.fgrid.DataRows
               If Not Me.fgrid.SelectedRows.Contains(myRow) OrElse Me.fgrid.SelectedRows.Count <= 1 Then
                  countS1 = 0
                  ' The first cell becomes the item text and every later cell a subitem, with
                  ' Nothing shown as an empty string.
                  For Each itemCell In myRow.Cells
                     If itemCell.Value Is Nothing Then
                        lvitm = ""
                     Else
                        lvitm = CStr(itemCell.Value)
                     End If
                     If countS1 = 0 Then
                        lItems = New System.Windows.Forms.ListViewItem( _
                           lvitm _
                        )
                     Else
                        lItems.SubItems.Add( _
                           lvitm _
                        )
                     End If

                     countS1 = countS1 + 1
                  Next
                  'Get the hidden field of the datarow
                  lItems.Tag = CStr(myRow.Cells(20).Value)

                  itemsLstView(countS) = lItems
                  countS = countS + 1
               End If
            Next
            ' The next ReDim allocates a fresh array, so itemsHi keeps this one intact.
            lView.itemsHi() = itemsLstView
         End If

         'add the selected card holders
         If Me.fgrid.SelectedRows.Count > 1 OrElse Me.fgrid.DataRows.Count = 1 Then
            ReDim itemsLstView(Me.fgrid.SelectedRows.Count - 1)
            countS = 0
            For Each myRow In Me.fgrid.SelectedRows
               countS1 = 0
               For Each itemCell In myRow.Cells
                  If itemCell.Value Is Nothing Then
                     lvitmSel = ""
                  Else
                     lvitmSel = CStr(itemCell.Value)
                  End If
                  If countS1 = 0 Then
                     lItems = New System.Windows.Forms.ListViewItem( _
                        lvitmSel _
                     )
                  Else
                     lItems.SubItems.Add( _
                        lvitmSel _
                     )
                  End If

                  countS1 = countS1 + 1
               Next
               'Get the hidden field of the datarow
               lItems.Tag = CStr(myRow.Cells(20).Value)

               itemsLstView(countS) = lItems
               countS = countS + 1
            Next
            lView.itemsLeft = itemsLstView
         End If

         If lView.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
            Return lDidit
         End If

         ' Because itemsLstView is ByRef, whatever array it holds after this call is what the
         ' caller receives.
         lView.GetSelectedItems(itemsLstView)
         lView.Dispose()
         ' Clearing the reference keeps the Finally block from disposing the dialog a second time.
         ' On the Cancel return path, Finally does the disposing.
         lView = Nothing
         lDidit = True

      Catch ex As Exception
         ' Errors are reported here and not rethrown, so the caller just sees False.
         Routines.ShowError(ex, True, False, True)
      Finally
         If lView IsNot Nothing Then
            lView.Dispose()
            lView = Nothing
         End If
         Cursor.Current = Cursors.Default
      End Try

      Return lDidit

   End Function
#End Region

#Region " Choose Image Field "

   Private Function ChooseImageField( _
ByRef sHolder As String) As Boolean
      Dim rows() As DataRow
      Dim itemsLstView() As System.Windows.Forms.ListViewItem
      Dim headerCols() As System.Windows.Forms.ColumnHeader
      Dim archRest As ArchiveRestore
      Dim i As Int32
      Dim ans As System.Windows.Forms.ListViewItem

      ' The filter string is concatenated from PQ members and the Image field type name, and
      ' PQ.aqc also serves as the sort expression.
      rows = _dataSet.Tables(PQ.aqk).Select( _
         PQ.apy & Routines.FieldDescriptor.FieldDataTypes.Image.ToString() & PQ.aqc,  _
         PQ.aqc _
      )

      If rows.Length = 0 Then
         MsgBox( _
            "There are no Folios available.",  _
            MsgBoxStyle.OkOnly,  _
            Nothing  _
         )

         Return False
      End If

      ' A single match is returned directly without showing the dialog.
      If rows.Length = 1 Then
         sHolder = CStr(rows(0).Item(7))

         Return True
      End If

      ReDim itemsLstView(rows.Length - 1)

      For i = 0 To rows.Length - 1

         itemsLstView(i) = _
          New System.Windows.Forms.ListViewItem(CStr(rows(i).Item(7)))
         ' Column 7 is displayed while column 6 rides along in Tag; only the displayed text is
         ' returned.
         itemsLstView(i).Tag = rows(i).Item(6)
      Next

      If itemsLstView IsNot Nothing AndAlso itemsLstView.Length > 0 Then
         headerCols = New System.Windows.Forms.ColumnHeader() {New System.Windows.Forms.ColumnHeader}
         headerCols(0).Text = "Card Holder's Code"

         archRest = New ArchiveRestore
         archRest.Text() = "Export Folios"

         archRest.Message() = "Select the Folio you want to export"
         archRest.Header() = "Available Folios"
         archRest.Label() = "Export these Folios"
         archRest.headers() = headerCols

         archRest.itemsHi() = itemsLstView

         archRest.AddMode() = True

         If archRest.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            Return False
         End If

         archRest.GetSelectedItems(itemsLstView)

         ' Only the first selected item matters; the function returns as soon as it has read its
         ' text.
         For Each ans In itemsLstView
            sHolder = ans.Text

            Return True
         Next
      End If

   End Function
#End Region

#Region " Choose Image Field with Conditionals "

   ''' <summary>
   ''' Works like ChooseImageField, but the filter also takes in the Conditional field type, and a
   ''' dialog is shown even when only one row matches.
   ''' </summary>
   Private Function ChooseImageFieldWithConditionals( _
ByRef sHolder As String) As Boolean
      Dim CardHFields As DataTable = _dataSet.Tables(PQ.aqk)
      Dim i As Int32
      Dim itemsLstView() As System.Windows.Forms.ListViewItem
      Dim rows() As DataRow
      Dim titleslHi() As System.Windows.Forms.ColumnHeader
      Dim itemsLstView1 As System.Windows.Forms.ListViewItem
      Dim archRest As ArchiveRestore
      ' The five filter pieces are joined in index order by String.Concat, so their order in the
      ' array is the order of the filter text.
      Dim MyArray(4) As String

      MyArray(0) = PQ.apy
      MyArray(1) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString()
      MyArray(2) = PQ.apz
      MyArray(3) = Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString()
      MyArray(4) = PQ.aqc

      rows = CardHFields.Select( _
         String.Concat(MyArray),  _
         PQ.aqc _
      )

      If rows.Length = 0 Then
         MsgBox( _
            "There are no folios to add.",  _
            MsgBoxStyle.OkOnly,  _
            Nothing  _
         )

         Return False
      End If

      ReDim itemsLstView(rows.Length - 1)

      For i = 0 To rows.Length - 1
         itemsLstView(i) = _
            New System.Windows.Forms.ListViewItem( _
               CStr( _
                  rows(i).Item( _
                     7 _
                  ) _
               ) _
            )
         itemsLstView(i).Tag() = rows(i).Item(6)
      Next

      ' After the ReDim above with at least one row, this test always holds.
      If itemsLstView IsNot Nothing AndAlso itemsLstView.Length > 0 Then
         titleslHi = New System.Windows.Forms.ColumnHeader() {New System.Windows.Forms.ColumnHeader}
         titleslHi(0).Text() = "Card Holder's Code"

         archRest = New ArchiveRestore
         archRest.Text() = "Export a Folio to Excel."

         archRest.Message() = _
            "Select the Folio you want to export to Excel."
         archRest.Header() = "Available Folios"
         archRest.Label() = "Export this Folio."
         archRest.headers() = titleslHi
         archRest.itemsHi() = itemsLstView
         archRest.AddMode() = True

         If archRest.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            Return False
         End If

         archRest.GetSelectedItems(itemsLstView)

         ' Returns the text of the first selected item, the same way as ChooseImageField.
         For Each itemsLstView1 In itemsLstView
            sHolder = itemsLstView1.Text

            Return True
         Next
      End If

   End Function

#End Region

End Class
