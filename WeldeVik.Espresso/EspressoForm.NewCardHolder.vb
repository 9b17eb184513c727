' Handles image replacement and card rebinding for the form's grids and the CcPrint card control.
' ConfirmAndSaveRows and SaveBitmapsToFile act on the evGrid row at FieldIndex. The first counts
' images already attached to the row's image key and asks whether to clear the row's image cells
' or delete the file. The second saves newly acquired bitmaps and writes the first file's name and
' field bounds into the row. Both hide the acquire UI through SetAcquireVisible(False, ...), and
' ResumeRedraw shows it again. RebindCurrentCard and SelectRowAndBindCard first flush pending
' edits through SaveRecord, retry a failed dataset save, then bind CcPrint to a new or copied
' record and enable or disable the card-editing controls to match.
Partial Public Class EspressoForm
  Inherits System.Windows.Forms.Form

#Region " Member Variables "

#End Region

#Region " Private Methods "

  Private Sub ConfirmAndSaveRows()
    Dim drType As DataRow
    Dim drImagesSubTables, drDocsSubTables As DataTable
    Dim sFileName As String
    Dim iTotalDocumentCount As Integer
    Dim gci As Xceed.Grid.DataRow
    Dim ex As Exception

    Try
      Me.SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
      gci = evGrid.DataRows(FieldIndex)
      Dim sKey As String = gci.Cells(ciEmployeeImage).Value

      ' Returns without prompting when the key is Nothing or empty; only the Cancel answers below
      ' call SetAcquireVisible(True, ...) again.
      If sKey Is Nothing OrElse sKey.Length = 0 Then Exit Sub
      sKey = Trim(sKey)

      drDocsSubTables = _dataSet.Tables(DataNames.TemplateFields)
      drImagesSubTables = _dataSet.Tables(DataNames.Records)
      ' For each template-field row picked by the image-type filter, its SUB_LABEL value and the
      ' key form a filter on Records, and the matches are added to the running total.
      For Each drType In drDocsSubTables.Select("" & Routines.FieldDescriptor.FieldDataTypes.Image & "")
        sFileName = drType.Item(SUB_LABEL)
        iTotalDocumentCount += drImagesSubTables.Select("" & sFileName & "" & sKey & "").Length
      Next
      ' The same count is then taken against a second dataset table, so the total sums matches
      ' from both tables.
      drImagesSubTables = _dataSet.Tables("")
      For Each drType In drDocsSubTables.Select("" & Routines.FieldDescriptor.FieldDataTypes.Image & "")
        sFileName = drType.Item(SUB_LABEL)
        iTotalDocumentCount += drImagesSubTables.Select("" & sFileName & "" & sKey & "").Length
      Next
      ' The message reports the total minus one, so a total of 3 shows 2 existing images; every
      ' answer in this branch ends in Exit Sub without refreshing evGrid.
      If iTotalDocumentCount > 1 Then
        Select Case MsgBox("This display item already has " & CStr(iTotalDocumentCount - 1) & " images attached to it." & vbCrLf & _
                           "Do you want to delete " & _
                           "the existing images from " & sKey & " and replace them with your new image selections?.", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel Or MsgBoxStyle.DefaultButton2, "Espresso2000")
          ' Yes also deletes the image file under Routines.ImageFolder; No only clears the cells
          ' and leaves the file on disk.
          Case MsgBoxResult.Yes
            ' The cells are cleared before Kill runs, so if the file is missing Kill raises an
            ' error that the Catch reports, with the cells already blank.
            HasUnsavedChanges = True
            gci.Cells(ciThumbNails).Value = ""
            gci.Cells(ciEmployeeImage).Value = ""
            Kill(Routines.ImageFolder & sKey)
          Case MsgBoxResult.No
            HasUnsavedChanges = True
            gci.Cells(ciThumbNails).Value = ""
            gci.Cells(ciEmployeeImage).Value = ""
          ' Cancel leaves both cells untouched and only reshows the acquire UI.
          Case MsgBoxResult.Cancel
            Me.SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        End Select

        Exit Sub
      End If
      ' With a total of one or zero the user is still asked; this path matches the branch above
      ' but also refreshes evGrid so the cleared cells redraw.
      Select Case MsgBox("Are you sure you want to delete the existing images from " & sKey & " and replace them with your new image selections?.", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel Or MsgBoxStyle.DefaultButton2, "Espresso2000")
        Case MsgBoxResult.Yes
          HasUnsavedChanges = True
          gci.Cells(ciThumbNails).Value = ""
          gci.Cells(ciEmployeeImage).Value = ""
          Kill(Routines.ImageFolder & sKey)
          evGrid.Refresh()
        Case MsgBoxResult.No
          HasUnsavedChanges = True
          gci.Cells(ciThumbNails).Value = ""
          gci.Cells(ciEmployeeImage).Value = ""
          evGrid.Refresh()
        Case MsgBoxResult.Cancel
          Me.SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
      End Select
    Catch ex
      ' Any error is shown in a message box; the acquire UI visibility is left as it was at the
      ' failure.
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Espresso2000")
    End Try

  End Sub

  Friend Sub SaveBitmapsToFile(ByVal bmImages() As Bitmap)
    Dim sFileNames() As String
    Dim gci As Xceed.Grid.DataRow
    Dim sImage As String
    Dim r As RectangleF
    Dim ex As Exception
    Try
      Cursor.Current = Cursors.WaitCursor
      Me.SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
      gci = evGrid.DataRows(FieldIndex)
      ' Clears the card control's image for this row's key before new files are written; DoEvents
      ' lets the control repaint first.
      CcPrint.SetFieldImage(CStr(gci.Cells(ciKey).Value), "")
      Application.DoEvents()
      ' Only the first returned path is used, and it is reduced to its file name without the
      ' folder.
      sFileNames = SaveImagesNumbered(bmImages, CStr(gci.Cells(ciKey).Value), False)
      If Not (sFileNames Is Nothing) AndAlso sFileNames.Length > 0 Then
        sImage = sFileNames(0)
        If sImage IsNot Nothing AndAlso sImage.Length > 0 Then
          sImage = New IO.FileInfo(sImage).Name
          HasUnsavedChanges = True
          gci.Cells(ciThumbNails).Value = ""
          ' The cell first gets zero bounds, then is overwritten with the field's current bounds
          ' if CcPrint has a field for the key, so a key without a card field keeps the 0,0,0,0
          ' rectangle.
          gci.Cells(ciEmployeeImage).Value = Routines.SerializeBounds(sImage, New RectangleF(0, 0, 0, 0))
          Application.DoEvents()
          If CcPrint.HasField(CStr(gci.Cells(ciKey).Value)) Then
            r = CcPrint.GetFieldBounds(CStr(gci.Cells(ciKey).Value), False)
            gci.Cells(ciEmployeeImage).Value = Routines.SerializeBounds(sImage, r)
          End If
        End If
      End If

      ' FieldIndex is reset to -1 even when no file was saved; an exception earlier in the Try
      ' skips this reset.
      FieldIndex = -1
      evGrid.Refresh()
    Catch ex
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Espresso2000")
    Finally
      ' Restores the cursor on success and failure alike.
      Cursor.Current = Cursors.Default
    End Try
  End Sub

  Friend Sub ResumeRedraw()
    ' Shows the acquire UI again after the save methods hid it.
    Me.SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
  End Sub

  Private Sub RefreshWithoutRedraw()
    Me.SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
    evGrid.Refresh()
  End Sub

#End Region

  Private Sub RebindCurrentCard()
    Dim drType As DataRow
    Dim ex As Exception
    Try
      If HasUnsavedChanges Then SaveRecord()
      ' ExportFailed stays True only while SaveDataSet keeps returning False, so each call retries
      ' the save.
      If ExportFailed Then ExportFailed = Not Routines.SaveDataSet(_dataSet, "")
      evCardsGrid.SelectedRows.Clear()
      Application.DoEvents()

      ' The new row is not added to Records here; it only feeds BuildRowEditors.
      drType = _dataSet.Tables(DataNames.Records).NewRow()
      ' TextLength is never below zero, so the test turns on whether the text matches the Like
      ' pattern ctCardIDScanTerminator; a match clears the card image and disables editing.
      If TxtFindCardHolder.TextLength > -1 AndAlso Not (TxtFindCardHolder.Text Like ctCardIDScanTerminator) Then
        drType.Item(ColumnNames.CardName) = TxtFindCardHolder.Text
        CopyCardFile(TxtFindCardHolder.Text, CcPrint)
        RebuildColumns(CcPrint)
        BindCardRecord(CcPrint, -1)
        CcPrint.Enabled = True
        ' In design mode the enabled state is kept in pnlCard.Tag rather than on the controls,
        ' while the disabling branch sets the controls in both modes.
        If IsDesignMode Then
          pnlCard.Tag = True
        Else
          sxLayout.Enabled = True
          pnlCard.Enabled = True
          tsPictures.Enabled = True
          tsFiles.Enabled = True
          BtnDataView.Enabled = True
        End If
      Else
        McCardCtl.ImportImage(CcPrint, Nothing)
        BitsBytes.OnRowChanged(CcPrint)
        CcPrint.Enabled = False
        If IsDesignMode Then
          pnlCard.Tag = False
        End If
        sxLayout.Enabled = False
        pnlCard.Enabled = False
        tsPictures.Enabled = False
        tsFiles.Enabled = False
        BtnDataView.Enabled = False
      End If
      BuildRowEditors(drType)
      evGrid.Refresh()
      evGrid.SelectedRows.Clear()
      ' Selecting DataRows(0) raises an error on an empty grid, which the Catch only writes to
      ' Trace.
      evGrid.SelectedRows.Add(evGrid.DataRows(0))
      btnSave.Enabled = False
    Catch ex
      Trace.WriteLine("" & ex.Message)
    Finally
    End Try

  End Sub

  Private Sub SelectRowAndBindCard()
    Dim drSource As DataRow
    Dim drType As DataRow = Nothing
    Dim iRow As Integer
    Dim gci As Xceed.Grid.DataRow
    Dim iRecord As Integer
    Dim ex As Exception
    Try
      If HasUnsavedChanges Then SaveRecord()
      If ExportFailed Then ExportFailed = Not Routines.SaveDataSet(_dataSet, "")
      ' evGrid.Tag holds the record number set further down; when it is a non-negative number, the
      ' matching Records row is copied into a new row and one column is reset to DBNull, so the
      ' new record starts as a copy.
      If evGrid.Tag IsNot Nothing AndAlso IsNumeric(evGrid.Tag) AndAlso CInt(evGrid.Tag) > -1 Then
        ' Indexing (0) raises an error when the filter matches no row, which ends the method
        ' through the Catch.
        drSource = _dataSet.Tables(DataNames.Records).Select(String.Format("", "", CInt(evGrid.Tag)))(0)
        drType = _dataSet.Tables(DataNames.Records).NewRow()
        drType.ItemArray = drSource.ItemArray
        drType.Item("") = DBNull.Value
      Else
        drType = _dataSet.Tables(DataNames.Records).NewRow()
      End If
      evCardsGrid.SelectedRows.Clear()
      Application.DoEvents()

      If TxtFindCardHolder.TextLength > -1 AndAlso Not (TxtFindCardHolder.Text Like ctCardIDScanTerminator) Then
        drType.Item(ColumnNames.CardName) = TxtFindCardHolder.Text
        CopyCardFile(TxtFindCardHolder.Text, CcPrint)
        RebuildColumns(CcPrint)
        BindCardRecord(CcPrint, -1)
        CcPrint.Enabled = True
        If IsDesignMode Then
          pnlCard.Tag = True
        Else
          sxLayout.Enabled = True
          pnlCard.Enabled = True
          tsPictures.Enabled = True
          tsFiles.Enabled = True
          BtnDataView.Enabled = True
        End If
      Else
        McCardCtl.ImportImage(CcPrint, Nothing)
        BitsBytes.OnRowChanged(CcPrint)
        CcPrint.Enabled = False
        If IsDesignMode Then
          pnlCard.Tag = False
        End If
        sxLayout.Enabled = False
        pnlCard.Enabled = False
        tsPictures.Enabled = False
        tsFiles.Enabled = False
        BtnDataView.Enabled = False
      End If
      BuildRowEditors(drType)

      ' SaveRecord runs again with the editors built from drType, and its result is used as an
      ' evCardsGrid row index; a negative value skips the rebinding below.
      iRow = SaveRecord()
      If iRow >= 0 AndAlso TypeOf evCardsGrid.DataRows(iRow) Is Xceed.Grid.DataRow Then
        gci = evCardsGrid.DataRows(iRow)
        iRecord = CInt(gci.Cells("").Value)
        ' Storing the record number in evGrid.Tag makes the next call copy this record.
        evGrid.Tag = iRecord
        If Not evCardsGrid.SelectedRows.Contains(gci) Then
          evCardsGrid.SelectedRows.Clear()
          evCardsGrid.SelectedRows.Add(gci)
        End If
        gci = Nothing
        If Not btnDelete.Enabled Then btnDelete.Enabled = True
        ' The card file is copied again only when CcPrint holds a different file than the record's
        ' card name, with Loading set during the copy and rebind.
        If CcPrint.FileName <> CStr(drType.Item(ColumnNames.CardName)) Then
          CcPrint.Loading = True
          CopyCardFile(CStr(drType.Item(ColumnNames.CardName)), CcPrint)
        End If
        RebuildColumns(CcPrint)
        BindCardRecord(CcPrint, iRecord)
        If IsDesignMode Then
          pnlCard.Tag = True
        Else
          pnlCard.Enabled = True
          tsPictures.Enabled = True
          tsFiles.Enabled = True
          BtnDataView.Enabled = True
          sxLayout.Enabled = True
        End If
        CcPrint.Enabled = True
        CcPrint.Loading = False
      End If

      evGrid.Refresh()
      evGrid.SelectedRows.Clear()
      evGrid.SelectedRows.Add(evGrid.DataRows(0))
    Catch ex
      Trace.WriteLine("" & ex.Message)
    Finally
      ' Clears Loading even when an exception interrupted the bind.
      CcPrint.Loading = False
    End Try

  End Sub

End Class
