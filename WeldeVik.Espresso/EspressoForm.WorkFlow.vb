' This partial form class attaches images to the rows of the card grid and keeps stored field
' order, capture settings and element layout in step with what the user sees. RefreshRowOrdering
' copies FieldsGrid column positions into a dataset table and into the descriptors of both field
' lists. AcquireImage and ScanImage run a capture dialog, or the TWAIN path, and store its
' settings through Routines.SetDataSetValue. RecordPointHit keeps per-key tallies for those
' capture runs. OpenFile and UpdateCardLayout both work on the CardsGrid row at FieldIndex,
' writing a serialized path-and-bounds value that CardViewer supplies. Errors are reported through
' Routines.ShowError and are not rethrown to callers.
Imports System.Drawing
Imports System.Data
Imports System.Windows.Forms
Imports WeldeVik.Controls
Imports System.IO
Imports System.Net.Mail
Imports System.Collections
Imports System.Collections.Generic

Imports Xceed.Compression
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Xceed.Grid

Imports WeldeVik.Espresso.EspressoLib

Imports WeldeVik



Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region " SendMessage Stuff "


#End Region 'SendMessage Stuff


#Region " RefreshRowOrdering "

    ''' <summary>
    ''' Numbers the order column (field 200) in two passes. Rows matched by filter 790 take the
    ''' VisibleIndex of the FieldsGrid column named in field 196. Rows matched by filter 905 are
    ''' numbered after the grid's column count: with 5 columns, three such rows get 6, 7 and 8. Only
    ''' the first pass sets _Modified, so the commit and grid reload below follow a change in
    ''' visible positions.
    ''' </summary>
    Private Sub RefreshRowOrdering()
        Dim _Modified As Boolean
        Dim _DataRow As System.Data.DataRow
        Dim _BatchTable As System.Data.DataTable
        Dim _FoldersCount As Integer
        Dim _Column As Xceed.Grid.Column
        Dim _Descriptor As Routines.FieldDescriptor
        Dim _HiddenDescriptor As Routines.FieldDescriptor
        Try
            _BatchTable = _dataSet.Tables(dictTableNames(194))
            _Modified = False

            ' BeginLoadData suspends notifications, index upkeep and constraint checks while many
            ' rows are edited; EndLoadData turns them back on once both passes are done.
            _BatchTable.BeginLoadData()

            For Each _DataRow In _BatchTable.Select(dictFieldNames(790))
                ' If no grid column has the name stored in the row, _Column is Nothing, the
                ' VisibleIndex read fails and the whole refresh ends in the Catch.
                _Column = FieldsGrid.Columns(CStr(_DataRow(dictFieldNames(196))))
                If CInt(_DataRow(dictFieldNames(200))) <> _Column.VisibleIndex Then
                    _DataRow(dictFieldNames(200)) = _Column.VisibleIndex
                    For _WalkSplit As Integer = 0 To VisibleFieldsList.Items.Count - 1
                        _Descriptor = DirectCast(VisibleFieldsList.Items(_WalkSplit), Routines.FieldDescriptor)
                        If _Descriptor.Name = CStr(_DataRow(dictFieldNames(196))) Then
                            _Descriptor.Order = _Column.VisibleIndex
                            ' Assigning the descriptor back into Items keeps the changed Order
                            ' even when FieldDescriptor is a structure, and lets the list redraw
                            ' that entry.
                            VisibleFieldsList.Items(_WalkSplit) = _Descriptor
                        End If
                    Next
                    _Modified = True
                End If
            Next

            ' Hidden rows are counted on from the number of grid columns, so their orders always
            ' come after every visible index.
            _FoldersCount = FieldsGrid.Columns.Count
            For Each _DataRow In _BatchTable.Select(dictFieldNames(905))
                _FoldersCount += 1
                If CInt(_DataRow(dictFieldNames(200))) <> _FoldersCount Then
                    _DataRow(dictFieldNames(200)) = _FoldersCount
                    For _WalkSplit As Integer = 0 To HiddenFieldsList.Items.Count - 1
                        _HiddenDescriptor = DirectCast(HiddenFieldsList.Items(_WalkSplit), Routines.FieldDescriptor)
                        If _HiddenDescriptor.Name = CStr(_DataRow(dictFieldNames(196))) Then
                            _HiddenDescriptor.Order = _FoldersCount
                            HiddenFieldsList.Items(_WalkSplit) = _HiddenDescriptor
                        End If
                    Next
                End If
            Next
            _BatchTable.EndLoadData()
            ' AcceptChanges marks the renumbered rows as unchanged, so this reordering does not
            ' show up as pending edits in the dataset.
            If _Modified Then
                _BatchTable.AcceptChanges()
                If CardsGrid.DataRows.Count > 0 AndAlso FieldsGrid.SelectedRows.Count = 1 Then
                    ' The current record is saved before Tag is reset and the rows are cleared,
                    ' because after the clear there is nothing left to save; re-raising the
                    ' selection handler then reloads the cards in the new column order.
                    SaveCurrentRecord()
                    CardsGrid.Tag = -1
                    RefreshEditors(Nothing)
                    CardsGrid.DataRows.Clear()
                    OnSelectionChanged(FieldsGrid, New EventArgs())
                End If
                Routines.RefreshTextOfCounterInfo(_dataSet)

            End If

        Catch _ex As Exception
            Routines.ShowError(_ex, True, False, True)
        End Try
    End Sub

#End Region 'RefreshRowOrdering 

#Region " AcquireImage "

    ''' <summary>
    ''' On capture, the bitmaps go to SaveBitmapsToFile; on cancel or failure, ResumeRedraw runs
    ''' instead.
    ''' </summary>
    Private Sub StartImageAcquisition()
        AcquireImage(AddressOf SaveBitmapsToFile, AddressOf ResumeRedraw)
    End Sub

    ''' <summary>
    ''' Uses the DirectShow dialog only when the stored AcquisitionMode text equals the DirectShow
    ''' enum name; any other value, or no value, goes to the TWAIN path with the same two callbacks.
    ''' </summary>
    Private Sub AcquireImage(ByVal a_DoAfterAcquisition As ImageAcquiredDelegate, ByVal a_DoAfterCancel As AcquireCancelDelegate)
        Try
            Dim _FlagsVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.AcquisitionMode)
            Trace.WriteLine(dictStrings(906) & _FlagsVal, TraceLevel.Verbose.ToString())
            If _FlagsVal IsNot Nothing AndAlso CStr(_FlagsVal) = ImageAcquisition.DirectShow.ToString() Then
                Using _Form As New DSCaptureForm
                    With _Form
                        ' Stored brightness, contrast and maximum size are loaded into the dialog
                        ' first; if loading fails, the error is shown and the dialog still opens
                        ' with its own defaults.
                        Try
                            Dim _BrightnessVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.Brightness)
                            If _BrightnessVal IsNot Nothing Then
                                ._Brightness = CStr(_BrightnessVal)
                            End If
                            Dim _ContrastVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.Contrast)
                            If _ContrastVal IsNot Nothing Then
                                ._Contrast = CStr(_ContrastVal)
                            End If
                            Dim _SizeVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.MaxImageSize)
                            If _SizeVal IsNot Nothing Then
                                ._MaxImageSize = CType(_SizeVal, System.Drawing.Size)
                            End If
                        Catch _Ex As Exception
                            Routines.ShowError(_Ex, True, True, True)
                        End Try
                        .CaptureMode = DSCaptureForm.Modes.ScanImage
                        Try
                            Select Case .ShowDialog()
                                Case Windows.Forms.DialogResult.OK
                                    ' OK with no image runs neither callback.
                                    If ._Image IsNot Nothing Then
                                        Routines.SetDataSetValue(_dataSet, Routines.DataSetField.Brightness, ._Brightness)
                                        Routines.SetDataSetValue(_dataSet, Routines.DataSetField.Contrast, ._Contrast)
                                        Routines.SetDataSetValue(_dataSet, Routines.DataSetField.MaxImageSize, ._MaxImageSize)
                                        Routines.SetDataSetValue(_dataSet, Routines.DataSetField.Resolution, ._Resolution)
                                        ' The callback gets a one-element array, and the image is
                                        ' disposed as soon as the callback returns, so the
                                        ' callback must finish with the bitmap or copy it before
                                        ' returning.
                                        a_DoAfterAcquisition(New Bitmap() {._Image})
                                        ._Image.Dispose()
                                        ' Adds one to X for the key held in ._Brightness, then
                                        ' adds one to Y for each source file the dialog reports.
                                        RecordPointHit(._Brightness, True, ._ImageSourceFiles)
                                    End If
                                Case Else
                                    ' Source files are counted only when the dialog reports any.
                                    ' The cancel callback runs for every non-OK result.
                                    If ._ImageSourceFiles IsNot Nothing AndAlso ._ImageSourceFiles.Count > 0 Then
                                        RecordPointHit("", False, ._ImageSourceFiles)
                                    End If
                                    a_DoAfterCancel()
                            End Select
                        Catch _exAcq As Exception
                            ' A failure in the dialog or in the callback counts as an unsuccessful
                            ' run, and the cancel callback still runs so the caller can resume.
                            RecordPointHit(._Brightness, False, ._ImageSourceFiles)
                            Routines.ShowError(_exAcq, True, False, True)
                            a_DoAfterCancel()
                        End Try
                    End With
                End Using
            Else
                AcquireTwainImage(a_DoAfterAcquisition, a_DoAfterCancel)
            End If
        Catch _Ex As Exception
            Routines.ShowError(_Ex, True, False, True)
            Trace.WriteLine(String.Format(dictStrings(907), Now, _Ex.Message, _Ex.Source, _Ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' FieldLocations maps a string key to a Point used as two counters: X counts calls with
    ''' a_Pointer True, Y counts calls with it False. A new key starts at (0,0); one True call makes
    ''' it (1,0), and a later False call makes it (1,1). The dictionary is loaded from the dataset
    ''' on first use, or created empty, and written back in full after every count.
    ''' </summary>
    Private Sub RecordPointHit(ByVal a_Filename As String, ByVal a_Pointer As Boolean, ByVal a_FilesPick As Hashtable)
        ' A null or empty key skips counting, but the files in a_FilesPick are still counted
        ' below.
        If Not String.IsNullOrEmpty(a_Filename) Then
            'If Dataset not initialized 
            If FieldLocations Is Nothing Then
                FieldLocations = DirectCast(Routines.GetDataSetValue(_dataSet, Routines.DataSetField.FieldLocations), Dictionary(Of String, Point))
                'if dataset has no data create empty
                If FieldLocations Is Nothing Then
                    FieldLocations = New Dictionary(Of String, Point)
                End If
            End If

            If Not FieldLocations.ContainsKey(a_Filename) Then
                FieldLocations.Add(a_Filename, New System.Drawing.Point(0, 0))
            End If

            ' Point is a structure, so this is a copy; it must be stored back into the dictionary
            ' for the increment to take effect.
            Dim _ExtensionPointer As System.Drawing.Point = FieldLocations(a_Filename)

            If a_Pointer Then
                _ExtensionPointer.X = _ExtensionPointer.X + 1
            Else
                _ExtensionPointer.Y = _ExtensionPointer.Y + 1
            End If
            FieldLocations(a_Filename) = _ExtensionPointer
            Routines.SetDataSetValue(_dataSet, Routines.DataSetField.FieldLocations, FieldLocations)
        End If

        ' Each value in the hashtable is counted as its own key with a_Pointer False. The nested
        ' call receives no hashtable, so the recursion goes only one level deep.
        If a_FilesPick IsNot Nothing AndAlso a_FilesPick.Count > 0 Then
            For Each a_Filename In a_FilesPick.Values
                RecordPointHit(a_Filename, False, Nothing)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs the same settings preload as AcquireImage, but in capture mode and with no callbacks.
    ''' On OK it saves the dialog's settings and passes an empty key, so the True flag counts
    ''' nothing and every source file is tallied under Y. The dataset is saved after OK, and after
    ''' any other result only if source files were reported.
    ''' </summary>
    Friend Sub ScanImage()
        Try
            Using _Form As New DSCaptureForm
                With _Form
                    Try
                        Dim _BrightnessVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.Brightness)
                        If _BrightnessVal IsNot Nothing Then
                            ._Brightness = CStr(_BrightnessVal)
                        End If
                        Dim _ContrastVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.Contrast)
                        If _ContrastVal IsNot Nothing Then
                            ._Contrast = CStr(_ContrastVal)
                        End If
                        Dim _SizeVal As Object = Routines.GetDataSetValue(_dataSet, Routines.DataSetField.MaxImageSize)
                        If _SizeVal IsNot Nothing Then
                            ._MaxImageSize = CType(_SizeVal, System.Drawing.Size)
                        End If
                    Catch _Ex As Exception
                        Routines.ShowError(_Ex, True, True, True)
                    End Try
                    .CaptureMode = DSCaptureForm.Modes.CaptureImage

                    Select Case .ShowDialog()
                        Case Windows.Forms.DialogResult.OK

                            Routines.SetDataSetValue(_dataSet, Routines.DataSetField.Brightness, ._Brightness)
                            Routines.SetDataSetValue(_dataSet, Routines.DataSetField.Contrast, ._Contrast)
                            Routines.SetDataSetValue(_dataSet, Routines.DataSetField.MaxImageSize, ._MaxImageSize)
                            Routines.SetDataSetValue(_dataSet, Routines.DataSetField.Resolution, ._Resolution)
                            RecordPointHit("", True, ._ImageSourceFiles)
                            Routines.SaveDataSet(_dataSet, "")
                        Case Else
                            If ._ImageSourceFiles IsNot Nothing AndAlso ._ImageSourceFiles.Count > 0 Then
                                RecordPointHit("", False, ._ImageSourceFiles)
                                Routines.SaveDataSet(_dataSet, "")
                            End If
                    End Select
                End With
            End Using
        Catch _Ex As Exception
            Routines.ShowError(_Ex, True, False, True)
            Trace.WriteLine(String.Format(dictStrings(907), Now, _Ex.Message, _Ex.Source, _Ex.StackTrace))
        End Try
    End Sub

#End Region 'AcquireImage

#Region " OpenFile "

    ''' <summary>
    ''' Lets the user pick an image for the current CardsGrid row. The previously stored image is
    ''' preselected when it still exists, and the file filter is built around the card file. The
    ''' chosen file's extension is checked, and on a successful import the row's layout cell gets
    ''' the serialized path and bounds.
    ''' </summary>
    Private Sub OpenFile()
        Dim _ImagePath As String
        Try
            Dim _LayoutValue As String
            Dim _CardFile As String
            Dim _Row As Xceed.Grid.DataRow
            Dim _Extension As String
            Dim _CardName As String
            Dim _Bounds As RectangleF
            Dim _Card As CardCtl

            ' The wait cursor is restored in Finally on every exit, including the early Return
            ' after a rejected extension.
            Cursor.Current = Cursors.WaitCursor
            ' The acquire controls are hidden while the dialog is open; they are shown again on
            ' cancel or on error.
            SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

            _Row = CardsGrid.DataRows(FieldIndex)
            If _Row.Cells(dictFieldNames(391)).Value IsNot Nothing Then
                _LayoutValue = CStr(_Row.Cells(dictFieldNames(391)).Value)
                _ImagePath = Routines.GetBoundsFileName(_LayoutValue)
            End If
            ' The stored path is relative to Routines.ImageFolder and is pre-selected only if that
            ' file still exists.
            If File.Exists(Routines.ImageFolder & _ImagePath) Then
                _ImagePath = Routines.ImageFolder & _ImagePath
            Else
                _ImagePath = ""
            End If

            OpenDialog.InitialDirectory = LastImageFolder
            If _ImagePath IsNot Nothing AndAlso _ImagePath.Length > 0 Then
                OpenDialog.FileName = New FileInfo(_ImagePath).FullName
            Else
                OpenDialog.FileName = ""
            End If

            ' For the card path C:\Data\Card12_1.dat with Tag "12", IndexOf gives 12, and 12 + 2 +
            ' 1 = 15, so the prefix is C:\Data\Card12_. IndexOf finds the first match anywhere in
            ' the path, folder names included. Any failure in this block is swallowed, which
            ' leaves Filter and FilterIndex unchanged.
            _CardFile = GetCardFilePath(CStr(_Row.Cells(dictFieldNames(390)).Value), 0)
            If _CardFile IsNot Nothing Then
                Try
                    _CardFile = New FileInfo(_CardFile).FullName
                    ' Filter index 1 is chosen when LastImageFolder already holds files matching this
                    ' card's pattern, otherwise 3. Without a card file, index 2 is used.
                    If Directory.GetFiles(LastImageFolder, _CardFile.Substring(0, _CardFile.IndexOf(CStr(CardsGrid.Tag)) + CStr(CardsGrid.Tag).Length + 1) & dictStrings(890)).Length > 0 Then
                        OpenDialog.FilterIndex = 1
                    Else
                        OpenDialog.FilterIndex = 3
                    End If
                    _CardFile = _CardFile.Substring(0, _CardFile.IndexOf(CStr(CardsGrid.Tag)) + CStr(CardsGrid.Tag).Length + 1) & dictStrings(908) & CStr(CardsGrid.Tag) & dictStrings(909)
                    OpenDialog.Filter = dictStrings(910) & _CardFile & dictStrings(911) & CStr(_Row.Cells(dictFieldNames(390)).Value) & dictStrings(912) & CStr(_Row.Cells(dictFieldNames(390)).Value) & dictStrings(913) & CStr(_Row.Cells(dictFieldNames(390)).Value) & dictStrings(914)
                Catch _Ex As Exception
                End Try
            Else
                OpenDialog.Filter = CStr(_Row.Cells(dictFieldNames(390)).Value) & dictStrings(912) & CStr(_Row.Cells(dictFieldNames(390)).Value) & dictStrings(913) & CStr(_Row.Cells(dictFieldNames(390)).Value) & dictStrings(914)
                OpenDialog.FilterIndex = 2
            End If

            If OpenDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' DoEvents lets the area behind the closed dialog repaint before the import work
                ' starts.
                Application.DoEvents()
                _ImagePath = OpenDialog.FileName
                _Extension = New FileInfo(_ImagePath).Extension
                ' Only the listed lower-cased extensions are accepted; their Case has no body and
                ' simply falls through to the import.
                Select Case _Extension.ToLower()
                    Case dictStrings(724), dictStrings(726), dictStrings(717), dictStrings(722), dictStrings(723), dictStrings(725), dictStrings(729)
                    Case Else
                        MsgBox(dictStrings(730), MsgBoxStyle.Critical, Application.ProductName)
                        Return
                End Select

                ' The picked folder becomes LastImageFolder so the next dialog opens there.
                LastImageFolder = New FileInfo(_ImagePath).DirectoryName
                _CardName = CardViewer.CardName
                ' The layout cell is cleared before the import, so a failed import leaves it empty
                ' and not pointing at the old image.
                _Row.Cells(dictFieldNames(391)).Value = Nothing
                If TryImportFile(_ImagePath) Then
                    _ImagePath = New FileInfo(_ImagePath).FullName
                    HasUnsavedChanges = True
                    _Row.Cells(dictFieldNames(208)).Value = dictStrings(143)
                    ' The cell first gets the new path with zero bounds. It is then overwritten
                    ' with the element's rectangle from CardViewer, so the final value pairs the
                    ' imported path with the element's current bounds.
                    _Row.Cells(dictFieldNames(391)).Value = Routines.SerializeBounds(_ImagePath, New RectangleF(0, 0, 0, 0))
                    _Bounds = CardViewer.GetElementBounds(CStr(_Row.Cells(dictFieldNames(390)).Value), False)
                    _Row.Cells(dictFieldNames(391)).Value = Routines.SerializeBounds(_ImagePath, _Bounds)
                    ' Setting FieldIndex to -1 drops the row selection that this method and
                    ' UpdateCardLayout rely on.
                    FieldIndex = -1
                Else
                    Try
                        ' An empty card name, or one not found in CurrentDocument.Cards, skips the
                        ' rebuild. Otherwise the viewer is reloaded from the stored card, and the
                        ' record is rebound only when Tag is a non-negative number.
                        If _CardName <> Nothing AndAlso CurrentDocument.Cards.ContainsKey(_CardName) Then
                            _Card = CardViewer
                            CopyCardFile(_CardName, _Card)
                            LoadCardValues(_Card)
                            RebuildColumns(CardViewer)
                            If CardsGrid.Tag IsNot Nothing Then
                                If IsNumeric(CardsGrid.Tag) AndAlso CInt(CardsGrid.Tag) >= 0 Then
                                    BindCardRecord(CardViewer, CInt(CardsGrid.Tag))
                                End If
                            End If
                        End If
                    Catch _Ex As Exception
                        Routines.ShowError(_Ex, True, False, True)
                    End Try
                End If
                CardsGrid.Refresh()
            Else
                SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            End If

        Catch _Ex As Exception
            Routines.ShowError(_Ex, True, False, True)
            SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

#End Region 'OpenFile

#Region " UpdateCardLayout "

    ''' <summary>
    ''' Compares the bounds stored for the current row's element with the ones CardViewer reports
    ''' now, and rewrites the cell only when they differ. For example, stored (10,10,50,20) against
    ''' current (12,10,50,20) rewrites the cell and marks the row changed; equal bounds just show
    ''' the acquire controls again. If the viewer lacks the element, only a message is shown.
    ''' </summary>
    Private Sub UpdateCardLayout()
        Dim _ElementName As String
        Dim _Row As Xceed.Grid.DataRow
        Dim _NewBounds As RectangleF
        Dim _OldBounds As RectangleF
        Dim _LayoutValue As String
        Dim _ImagePath As String
        Try
            SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            _Row = CardsGrid.DataRows(FieldIndex)
            _ElementName = CStr(_Row.Cells(dictFieldNames(390)).Value)

            If CardViewer.ContainsElement(_ElementName) Then
                _LayoutValue = CStr(_Row.Cells(dictFieldNames(391)).Value)
                _OldBounds = New RectangleF(0, 0, 0, 0)
                ' The path passed here is reused when the new bounds are serialized, so only the
                ' rectangle part of the stored value changes.
                Routines.ParseBounds(_LayoutValue, _ImagePath, _OldBounds)
                _NewBounds = New RectangleF(0, 0, 0, 0)
                _NewBounds = CardViewer.GetElementBounds(_ElementName, False)
                If Not _OldBounds.Equals(_NewBounds) Then
                    _LayoutValue = Routines.SerializeBounds(_ImagePath, _NewBounds)
                    HasUnsavedChanges = True
                    ' The status cell gets the same fixed string that OpenFile writes after an
                    ' import, so both kinds of edit mark the row the same way.
                    _Row.Cells(dictFieldNames(208)).Value = dictStrings(143)
                    _Row.Cells(dictFieldNames(391)).Value = _LayoutValue
                Else
                    SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                End If
            Else
                MsgBox(dictStrings(915), MsgBoxStyle.Information, dictStrings(916))
            End If
            CardsGrid.Refresh()
        Catch _Ex As Exception
            Routines.ShowError(_Ex, True, False, True)
            SetAcquireVisible(True, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        End Try
    End Sub

#End Region 'UpdateCardLayout

End Class
