' Exports the photo and key column of each selected card holder into a folder next to a
' user-chosen save path, and writes one text line per exported row into a file under a second
' derived folder. After a user check, three prompts (holders, key column, photo column) and a save
' dialog, it prepares both folders, removes any old output file, then walks the selected list
' items. Each item's rows are rendered through a hidden card control cached per work session, or
' their stored image file is copied. bSuspend records whether the progress popup is open; it gates
' history entries and progress updates, and the outer Finally closes the popup.
Option Explicit On

Imports System.Drawing.Imaging
Imports System.IO
Imports WeldeVik.Controls
Imports WeldeVik.Drawing

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

    Private Sub ExportCardsToFile(ByVal b As Boolean)

        Dim lvi() As ListViewItem
        Dim sKey As String
        Dim sFilePath, sPath As String
        Dim spath_folder, sHistory, sFile As String
        Dim bSuspend As Boolean
        Dim sw As StreamWriter
        Dim ScannedCard As CardCtl
        Dim dr As DirectoryInfo
        Dim iProgress As Integer = 0
        Dim i, j, iItems As Integer

        Try

            ' A user ID of 0 stops the export with a message before any prompt is shown.
            If mng_User.m_User.ID = 0 Then
                MsgBox(g.GetString(1192), MsgBoxStyle.Information, g.GetString(1193))
                Exit Sub
            End If

            ' ExportCardHolders fills lvi with the chosen list items; a False result cancels the
            ' whole export.
            If Not Me.ExportCardHolders(lvi, g.GetString(1193), g.GetString(1194), g.GetString(1195), g.GetString(1196)) Then Exit Sub

            If Not m_Popups.AskKeyColumn(Me, sKey) Then Exit Sub
            If Not m_Popups.AskPhotoColumn(Me, sPath) Then Exit Sub
            Try

                ' The lock check comes after the save dialog, so a locked form is reported only
                ' once a path has been chosen.
                If cCommonDialog.ShowSave(Me, g.GetString(1216), sFilePath) = DialogResult.Cancel Then Exit Sub

                If IsLocked Then
                    MsgBox(g.GetString(1201), MsgBoxStyle.Exclamation, g.GetString(1202))
                    Exit Sub
                End If

                ' bSuspend becomes True when the popup is shown, with lvi.Length as its range;
                ' every later exit relies on the outer Finally to close it.
                bSuspend = ShowPopupProgress(g.GetString(1217), g.GetString(1204), lvi.Length, PopupProgress.ProgressMode.Normal, True, Me)
                Cursor.Current = Cursors.WaitCursor

                ' All three paths are built by appending fixed strings to the chosen path; sFile
                ' is built on top of sHistory, so the output file sits inside that folder.
                spath_folder = sFilePath & g.GetString(1218)

                sHistory = sFilePath & g.GetString(1219)
                sFile = sHistory & g.GetString(1220)

                If sFile Is Nothing OrElse sFile.Length = 0 Then Exit Sub


                ' Each folder is created only when missing, and its security is updated only right
                ' after creation.
                If Directory.Exists(spath_folder) Then

                Else
                    dr = Directory.CreateDirectory(spath_folder)
                    FileAndFolderSecurity.UpdateFileFolderSecurity(spath_folder, False, False)

                End If
                If Directory.Exists(sHistory) Then

                Else
                    dr = Directory.CreateDirectory(sHistory)
                    FileAndFolderSecurity.UpdateFileFolderSecurity(sHistory, False, False)

                End If

                ' A read-only flag is cleared before deleting the old output file; if deletion
                ' fails, the export stops before anything is written.
                If File.Exists(sFile) Then
                    Try
                        If (File.GetAttributes(sFile) And FileAttributes.ReadOnly) <> 0 Then
                            File.SetAttributes(sFile, FileAttributes.Normal)
                        End If
                        File.Delete(sFile)
                    Catch ex As Exception
                        MsgBox(g.GetString(1206) & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, g.GetString(1207))
                        Exit Sub
                    End Try
                End If

                If bSuspend Then
                    g.AddHistory(g.GetString(1208), "")
                End If

                Dim dt As DataTable = _dataSet.Tables(g.GetString(203))

                ' indices holds at most the key and photo column positions; for example, if only
                ' the photo column exists, j ends at 1 and the array shrinks to one element.
                Dim indices(2) As Integer
                j = 0
                If dt.Columns.Contains(sKey) Then indices(j) = dt.Columns.IndexOf(sKey) : j += 1
                If dt.Columns.Contains(sPath) Then indices(j) = dt.Columns.IndexOf(sPath) : j += 1
                ReDim Preserve indices(j - 1)
                Try
                    ' A False result from AddHistory ends the export before the writer is opened.
                    If bSuspend Then If Not g.AddHistory(g.GetString(1209), "") Then Exit Sub
                    sw = New StreamWriter(sFile)

                    ' htHtml maps each exported column name to whether the field descriptor table
                    ' marks it as an image type; the row pass uses it to choose how to write a
                    ' string value.
                    Dim htHtml As New Hashtable(dt.Columns.Count)
                    Dim s2(dt.Columns.Count - 1) As String
                    i = 0
                    For Each ind As Integer In indices
                        Dim dc As DataColumn = dt.Columns(ind)
                        ' Columns with this exact name, or containing the second string, are
                        ' skipped; the row pass applies the same filter so that positions in s2
                        ' stay aligned.
                        If dc.ColumnName <> g.GetString(195) AndAlso Not dc.ColumnName.Contains(g.GetString(865)) Then
                            s2(i) = dc.ColumnName : i += 1
                            ' The descriptor lookup takes the first matching row, so a column
                            ' without a descriptor raises an error here that the surrounding Catch
                            ' reports.
                            Dim sDataType As String = CStr(_dataSet.Tables(g.GetString(194)).Select(g.GetString(830) & dc.ColumnName & g.GetString(228))(0)(g.GetString(198)))
                            If sDataType = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                                htHtml.Add(dc.ColumnName, True)
                            Else
                                htHtml.Add(dc.ColumnName, False)
                            End If
                        End If
                    Next
                    ' s2 is trimmed to the count of kept columns and then reused as the buffer for
                    ' each output line.
                    ReDim Preserve s2(i - 1)

                    Dim iAutoNumb As Integer = 1
                    iItems = lvi.Length
                    ' The step between progress updates grows with the item count: 30 items give
                    ' 2, 50 give 5, and 200 give 10.
                    Select Case iItems
                        Case Is <= 30
                            iAutoNumb = 2
                        Case Is <= 75
                            iAutoNumb = 5
                        Case Else
                            iAutoNumb = 10
                    End Select

                    Dim htCards As New Hashtable
                    Dim ReadOnlyCount As Integer = 0
                    Dim ExportedCount As Integer = 0

                    iProgress = 0
                    For Each lvi2 As ListViewItem In lvi
                        If bSuspend Then
                            ' With 50 items and a step of 5, the popup updates at 0, 5, …, 45 and
                            ' at 49, the last item; a False result from UpdateProgress stops the
                            ' item loop.
                            If iProgress Mod iAutoNumb = 0 OrElse iProgress >= lvi.Length - 1 Then If Not PopupProgress.UpdateProgress(iProgress, "") Then Exit For
                        End If
                        ' The filter is built from the item's Tag, so one list item can match
                        ' several rows, and each matching row is processed.
                        For Each dr2 As DataRow In dt.Select(g.GetString(776) & CStr(lvi2.Tag))
                            Try
                                ' A row is exported only if its key and photo values are non-empty
                                ' and a file with the photo's file name exists in the image
                                ' folder; any other row goes to the skipped count.
                                If Not IsDBNull(dr2(sKey)) AndAlso CStr(dr2(sKey)).Length > 0 AndAlso Not IsDBNull(dr2(sPath)) AndAlso CStr(dr2(sPath)).Length > 0 AndAlso File.Exists(Routines.ImageFolder & Path.GetFileName(CStr(dr2(sPath)))) Then
                                    Dim sWorksession As String = CStr(dr2(g.GetString(204)))
                                    If sWorksession.Length > 0 Then
                                        If htCards.ContainsKey(sWorksession) Then
                                            ' A cached card is fetched again only when the current
                                            ' card belongs to a different work session, so
                                            ' consecutive rows from one session reuse it directly.
                                            If ScannedCard Is Nothing OrElse ScannedCard.WorkSession <> sWorksession Then

                                                ScannedCard = CType(htCards(sWorksession), CardCtl)
                                            End If
                                        Else
                                            ' A new work session gets a hidden card that is loaded
                                            ' from the template folder, given the active card's
                                            ' version and added to the form, then cached under its
                                            ' session key.
                                            ScannedCard = New CardCtl
                                            setup.PrepareHiddenCard(ScannedCard, sWorksession)
                                            ScannedCard.LoadCard(Routines.TemplateFolder, sWorksession, 0)
                                            ScannedCard.Version = Me.ActiveCard.Version

                                            Me.Controls.Add(ScannedCard)
                                            htCards.Add(sWorksession, ScannedCard)
                                        End If

                                        ' If the card has no field with the photo column's name,
                                        ' the stored image file is copied instead of being
                                        ' rendered.
                                        If ScannedCard.HasField(sPath) Then


                                            ' The card is filled from this row before its draw
                                            ' objects are searched, so the rendered image reflects
                                            ' this row's photo.
                                            setup.FillCardFromRow(Me, ScannedCard, dr2)
                                            Dim imgflag As Boolean = False
                                            For Each g1 As IsiDraw.IsiObject In collections.Grids(ScannedCard.DrawControl)
                                                If g1.ObjectName = sPath Then

                                                    ' b selects between the two SaveShapeImage calls;
                                                    ' the numeric arguments are passed as they stand.
                                                    ' The output name is numbered with the item position
                                                    ' iProgress.
                                                    If b Then
                                                        ImageIO.SaveShapeImage(DirectCast(g1, IsiDraw.ImageRect), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), ImageFormat.Jpeg, 96, 134)
                                                    Else
                                                        ImageIO.SaveShapeImage(DirectCast(g1, IsiDraw.ImageRect), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), ImageFormat.Jpeg, 0.0!)
                                                    End If

                                                    imgflag = True
                                                    Exit For
                                                End If
                                            Next

                                            If imgflag = False Then
                                                For Each g1 As IsiDraw.IsiObject In collections.Grids(ScannedCard.DrawControl)
                                                    If g1.ObjectName = sPath Then

                                                        If b Then
                                                            ImageIO.SaveShapeImage(DirectCast(g1, IsiDraw.ImageRect), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), ImageFormat.Jpeg, 96, 134)
                                                        Else
                                                            ImageIO.SaveShapeImage(DirectCast(g1, IsiDraw.ImageRect), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), ImageFormat.Jpeg, 0.0!)
                                                        End If

                                                        imgflag = True
                                                        Exit For
                                                    End If

                                                Next

                                            End If


                                            ' When no draw object carries the photo field's name,
                                            ' the stored file is copied under the same numbered
                                            ' name, overwriting any existing file.
                                            If imgflag = False Then
                                                File.Copy(Routines.ImageFolder & Path.GetFileName(CStr(dr2(sPath))), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), True)
                                            End If

                                        Else
                                            File.Copy(Routines.ImageFolder & Path.GetFileName(CStr(dr2(sPath))), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), True)

                                        End If
                                    Else
                                        ' A row without a work session has no card to render
                                        ' through, so its stored photo is copied as-is.
                                        File.Copy(Routines.ImageFolder & Path.GetFileName(CStr(dr2(sPath))), spath_folder & g.GetString(1210) & Format(iProgress, g.GetString(1211)) & g.GetString(717), True)
                                    End If

                                    ' The line is built in the same column order as the header
                                    ' pass; for string columns that htHtml marks as image, it
                                    ' writes a reference made from the picture number rather than
                                    ' the cell value.
                                    i = 0
                                    For Each ind As Integer In indices
                                        Dim dc As DataColumn = dt.Columns(ind)
                                        If dc.ColumnName <> g.GetString(195) AndAlso Not dc.ColumnName.Contains(g.GetString(865)) Then

                                            If dr2(dc) IsNot Nothing Then
                                                If dc.DataType Is GetType(String) Then
                                                    If htHtml.ContainsKey(dc.ColumnName) AndAlso CBool(htHtml(dc.ColumnName)) Then
                                                        s2(i) = g.GetString(1221) & Format(iProgress, g.GetString(1211)) & g.GetString(1222)
                                                    Else
                                                        ' All other values are wrapped on both sides with
                                                        ' the same delimiter string.
                                                        s2(i) = g.GetString(1164) & CStr(dr2(dc)) & g.GetString(1164)
                                                    End If
                                                Else
                                                    s2(i) = g.GetString(1164) & CStr(dr2(dc)) & g.GetString(1164)
                                                End If
                                            End If
                                            i += 1
                                        End If
                                    Next
                                    ' Fields are joined with a single separator string; only rows
                                    ' that reach this point count as exported.
                                    sw.WriteLine(String.Join(g.GetString(802), s2))
                                    ExportedCount += 1
                                Else
                                    ReadOnlyCount += 1
                                End If
                            Catch ex As Exception
                                ' An error on one row is reported and the loop moves to the next
                                ' row, without counting the failed row either way.
                                Routines.ShowError(ex, True, False, True)

                            End Try
                        Next
                        ' The counter advances once per list item, not per row, so it matches the
                        ' popup's range.
                        iProgress = iProgress + 1
                    Next

                    If bSuspend Then PopupProgress.CloseProgress("") : bSuspend = False
                    ' The summary always gives the exported count and adds the skipped count only
                    ' when it is above zero.
                    MsgBox(g.GetString(1212) & CStr(ExportedCount) & g.GetString(1213) & CStr(IIf(ReadOnlyCount > 0, g.GetString(1214) & CStr(ReadOnlyCount) & g.GetString(1213), "")), MsgBoxStyle.OkOnly)


                Catch ex As Exception
                    ' After a failure, the writer is closed before the partial output file is
                    ' deleted, because an open writer would block the delete.
                    Routines.ShowError(ex, True, False, True)
                    If File.Exists(sFile) Then
                        Try
                            If Not sw Is Nothing Then
                                sw.Close()
                                sw.Dispose()
                                sw = Nothing
                            End If
                            File.Delete(sFile)
                        Catch ex2 As Exception
                            MsgBox(g.GetString(1215) & Environment.NewLine & Environment.NewLine & ex2.Message, MsgBoxStyle.Critical, g.GetString(1207))
                            Exit Sub
                        End Try
                    End If
                Finally
                    ' The writer is closed here on both success and failure.
                    If Not sw Is Nothing Then
                        sw.Close()
                        sw.Dispose()
                        sw = Nothing
                    End If
                End Try
            Catch ex As Exception
                Routines.ShowError(ex, True, False, True)
            Finally
            End Try
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        Finally
            ' The popup is closed here if it is still open, which covers the early exits taken
            ' after it was shown.
            If bSuspend Then
                PopupProgress.CloseProgress("") : bSuspend = False
            End If
            Cursor.Current = Cursors.Default
        End Try
    End Sub

End Class
