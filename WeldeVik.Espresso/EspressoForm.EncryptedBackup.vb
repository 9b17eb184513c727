Imports System.IO
Imports System.Text
Imports System.Globalization

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

    Friend Sub ExportTextFile()
        Dim X As Integer = 0
        Dim lvi As ListViewItem
        Dim arrSelected() As ListViewItem
        Dim fnExportFilename As String
        Dim clmn As DataColumn
        Dim sFieldList As String
        Dim drFields As DataRow
        Dim tbl As DataTable
        Dim arrFields() As String
        Dim sw As StreamWriter
        Dim shtId As Hashtable
        Dim arrSearchResults() As DataRow
        Dim sFName As String
        Dim sfd As SaveFileDialog
        Dim sType As String
        Try
            If lvRecordList.Items.Count = 0 Then
                MsgBox("", MsgBoxStyle.Information, "")
                Exit Sub
            End If

            If Not ExportCardHolders(arrSelected, "", "", "", "") Then
                Exit Sub
            End If

            Try
                sfd = SaveFileDialog1
                sfd.Title = ""
                sfd.InitialDirectory = LastSaveFolder
                sfd.FileName = Me.GetType().Assembly.GetName().Name & ""
                sfd.DefaultExt = ""
                sfd.Filter = ""
                sfd.FilterIndex = 1
                sfd.AddExtension = True
                sfd.CheckPathExists = True
                sfd.OverwritePrompt = True
                sfd.ValidateNames = True
                sfd.RestoreDirectory = True
                If sfd.ShowDialog(Me) = DialogResult.Cancel Then
                    Exit Sub
                End If
                LastSaveFolder = New FileInfo(sfd.FileName).DirectoryName
                sfd = Nothing
                If Not IsLocked Then
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    fnExportFilename = SaveFileDialog1.FileName
                    If fnExportFilename Is Nothing OrElse fnExportFilename.Length = 0 Then
                        Exit Sub
                    End If
                    If File.Exists(fnExportFilename) Then
                        Try
                            If (File.GetAttributes(fnExportFilename) And FileAttributes.ReadOnly) <> 0 Then
                                File.SetAttributes(fnExportFilename, FileAttributes.Normal)
                            End If
                            File.Delete(fnExportFilename)
                        Catch ex As Exception
                            MsgBox("" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, "")
                            Exit Sub
                        End Try
                    End If
                    tbl = _dataSet.Tables("")
                    Try
                        sw = New StreamWriter(fnExportFilename)
                        shtId = New Hashtable(tbl.Columns.Count)
                        ReDim arrFields(tbl.Columns.Count - 1)
                        X = 0
                        For Each clmn In tbl.Columns
                            If clmn.ColumnName <> "" AndAlso Not clmn.ColumnName.StartsWith("") Then
                                arrFields(X) = clmn.ColumnName
                                X += 1
                                ' Is it an image
                                sType = _dataSet.Tables("").Select("" & clmn.ColumnName & "")(0)("").ToString()
                                If sType = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                                    shtId.Add(clmn.ColumnName, True)
                                Else
                                    shtId.Add(clmn.ColumnName, False)
                                End If
                            End If
                        Next clmn

                        ReDim Preserve arrFields(X - 1)
                        sFieldList = String.Join("", arrFields)
                        sw.WriteLine(sFieldList)
                        For Each lvi In arrSelected
                            arrSearchResults = tbl.Select("" & lvi.Tag.ToString())
                            For Each drFields In arrSearchResults
                                X = 0
                                For Each clmn In tbl.Columns
                                    If clmn.ColumnName <> "" AndAlso Not clmn.ColumnName.StartsWith("") Then
                                        If drFields(clmn) IsNot Nothing Then
                                            If clmn.DataType Is GetType(String) Then
                                                If shtId.Contains(clmn.ColumnName) AndAlso CBool(shtId(clmn.ColumnName)) Then
                                                    sFName = Path.GetFileName(drFields(clmn).ToString())
                                                    arrFields(X) = "" & sFName & ""
                                                Else
                                                    arrFields(X) = "" & drFields(clmn).ToString() & ""
                                                End If
                                            Else
                                                arrFields(X) = drFields(clmn).ToString()
                                            End If
                                        End If
                                        X += 1
                                    End If
                                Next clmn
                                sFieldList = String.Join("", arrFields)
                                sw.WriteLine(sFieldList)
                            Next drFields
                        Next lvi
                        MsgBox("" & arrSelected.Length & "", MsgBoxStyle.OkOnly, Nothing)
                    Catch ex As Exception
                        Routines.ShowError(ex, True, False, True)
                        If File.Exists(fnExportFilename) Then
                            Try
                                If sw IsNot Nothing Then
                                    sw.Flush()
                                    sw.Close()
                                    sw = Nothing
                                End If
                                File.Delete(fnExportFilename)
                            Catch ex1 As Exception
                                MsgBox("" & Environment.NewLine & Environment.NewLine & ex1.Message, MsgBoxStyle.Critical, "")
                                Exit Sub
                            End Try
                        End If
                        Exit Sub
                    Finally
                        If sw IsNot Nothing Then
                            sw.Flush()
                            sw.Close()
                            sw = Nothing
                        End If
                    End Try
                Else
                    MsgBox("", MsgBoxStyle.Exclamation, "")
                End If
            Catch ex As Exception
                Routines.ShowError(ex, True, False, True)
                Exit Sub
            Finally
            End Try
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    Friend Function SaveEncryptedDatabase() As String
        Dim bProgress As Boolean
        Dim sTempFile As String

        Try
            Dim sFileName As String
            Dim lTempSize, lOutSize As Long
            Dim sKey2 As String
            Dim sPassword As String
            Dim sRole As String
            Dim sKey1 As String
            Dim sComment As String
            Dim sTargetRoot As String
            Dim lDataSize As Long
            Dim sSourceRoot As String
            Dim sFrontFile, sBackFile As String
            Dim lRequired As Long

            Try
                Dim sfd As SaveFileDialog = SaveFileDialog1
                sfd.Title = ""
                sfd.InitialDirectory = LastBackupFolder
                sfd.FileName = Me.GetType().Assembly.GetName().Name & "" & Now.ToString("") & ""
                sfd.DefaultExt = ""
                sfd.Filter = ""
                sfd.FilterIndex = 1
                sfd.AddExtension = True
                sfd.CheckPathExists = True
                sfd.OverwritePrompt = True
                sfd.ValidateNames = True
                sfd.RestoreDirectory = True
                If sfd.ShowDialog(Me) = DialogResult.Cancel Then
                    Return Nothing
                End If

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                sFileName = sfd.FileName
                If sFileName Is Nothing OrElse sFileName.Length = 0 Then
                    Return Nothing
                End If
                LastBackupFolder = New FileInfo(sFileName).DirectoryName
                sfd = Nothing

                If File.Exists(sFileName) Then
                    Try
                        File.Delete(sFileName)
                    Catch ex As Exception
                        MsgBox("" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, "")
                        Return Nothing
                    End Try
                End If

                Try
                    lDataSize = Routines.GetDirectorySize(Routines.DefaultFilePath, True)
                    sTargetRoot = New FileInfo(sFileName).Directory.Root.FullName
                    sSourceRoot = New FileInfo(Routines.ImportFilePath).Directory.Root.FullName
                    If sTargetRoot = sSourceRoot Then
                        If Not Routines.IsDirectoryLargerThan(sTargetRoot, CLng(lDataSize * 2.05)) Then
                            If MsgBox("" & Environment.NewLine & Environment.NewLine & "" & Routines.FormatSize(CLng(lDataSize * 2.05)) & "", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, Application.ProductName) = MsgBoxResult.Cancel Then
                                Return Nothing
                            End If
                        End If
                    Else
                        If Not Routines.IsDirectoryLargerThan(sTargetRoot, CLng(lDataSize * 1.05)) Then
                            If MsgBox("" & Environment.NewLine & Environment.NewLine & "" & Routines.FormatSize(CLng(lDataSize * 1.05)) & "", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, Application.ProductName) = MsgBoxResult.Cancel Then
                                Return Nothing
                            End If
                        End If
                        If Not Routines.IsDirectoryLargerThan(sSourceRoot, CLng(lDataSize * 1.05)) Then
                            If MsgBox("" & Environment.NewLine & Environment.NewLine & "" & Routines.FormatSize(CLng(lDataSize * 1.05)) & "", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, Application.ProductName) = MsgBoxResult.Cancel Then
                                Return Nothing
                            End If
                        End If
                    End If
                Finally
                End Try

                bProgress = PopupProgress.Start("", "", 4, PopupProgress.ProgressMode.Normal, False, Me)
                If bProgress Then
                    PopupProgress.Advance(-1, "", "")
                End If
                ExportFailed = Not Routines.SaveDataSet(_dataSet, Routines.DefaultFilePath)
                If bProgress Then
                    PopupProgress.Advance(-1, "", "")
                End If
                Routines.SaveDataState(GetDataState(), Routines.DefaultFilePath)
                sTempFile = Routines.ImportFilePath & ""
                If File.Exists(sTempFile) Then
                    Trace.WriteLine(sTempFile)
                    File.Delete(sTempFile)
                End If
                Trace.WriteLine(Routines.DefaultFilePath)

                Try
                    sBackFile = CardBack.FileName
                    CardBack.Clear()
                    sFrontFile = CardFront.FileName
                    CardFront.Clear()
                    cboRecords.SelectedIndex = -1
                    If picPhoto.Image IsNot Nothing Then
                        picPhoto.Image.Dispose()
                    End If
                    picPhoto.Image = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch ex As Exception
                End Try

                If bProgress Then
                    PopupProgress.Advance(-1, "", "")
                End If

                sPassword = Routines.GetPassword(_dataSet, Routines.Role.Administrator.ToString())
                sRole = ""
                If sPassword Is Nothing OrElse sPassword.Length = 0 Then
                    sPassword = Routines.GetPassword(_dataSet, Routines.Role.DataEntry.ToString())
                    sRole = ""
                End If
                If sPassword IsNot Nothing Then
                    sPassword = (CInt(sPassword) \ 2).GetHashCode().ToString("")
                Else
                    sRole = Nothing
                End If

                sComment = Me.Text
                If sFileName.ToLower().EndsWith("") OrElse sFileName.ToLower().EndsWith("") OrElse sFileName.ToLower().EndsWith("") Then
                    If CultureInfo.CurrentCulture.Name = "" OrElse CultureInfo.CurrentCulture.Name = "" Then
                        sComment = ""
                    End If
                End If

                If Not Routines.CreateProtectedArchive(Routines.DefaultFilePath, sTempFile, sComment, sPassword, sRole, Me, Routines.CompressBackup) Then
                    MsgBox("", MsgBoxStyle.Critical, "")
                    Return Nothing
                End If

                If Not IsSplashShown Then
                    CopyCardFile(CardFront.FileName, CardFront)
                    RebuildColumns(CardFront)
                    BindCardRecord(CardFront, -1)
                    CopyCardFile(CardBack.FileName, CardBack)
                    RebuildColumns(CardBack)
                    If lvCardList.Tag IsNot Nothing AndAlso IsNumeric(lvCardList.Tag.ToString()) Then
                        BindCardRecord(CardBack, CInt(lvCardList.Tag))
                    End If
                End If

                If bProgress Then
                    PopupProgress.Advance(-1, "", "")
                End If

                sKey1 = ""
                sKey2 = ""
                Routines.ReadLicenseInfo("", sKey1, sKey2)

                Try
                    lRequired = New FileInfo(sTempFile).Length
                    If Not Routines.IsDirectoryLargerThan(sFileName, lRequired) Then
                        MsgBox("" & lRequired & "", MsgBoxStyle.Critical, Application.ProductName)
                        Return Nothing
                    End If
                Finally
                End Try

                ISICrypto.EncryptFile(sTempFile, sFileName, ISICrypto.DeriveKey(sKey1, 8, New UTF8Encoding()), ISICrypto.DeriveKey(sKey2, 8, New UTF8Encoding()), ISICrypto.CryptoMode.Encrypt)

                If bProgress Then
                    PopupProgress.Finish("")
                    bProgress = False
                End If

                lTempSize = New FileInfo(sTempFile).Length
                lOutSize = New FileInfo(sFileName).Length
                Try
                    File.Delete(sTempFile)
                Catch ex As Exception
                End Try

                If lOutSize < lTempSize Then
                    MsgBox("", MsgBoxStyle.Critical, "")
                    Trace.TraceError(String.Format("", lTempSize, lOutSize))
                    Try
                        File.Delete(sFileName)
                    Catch ex As Exception
                    End Try
                    Return Nothing
                End If

                Routines.SetDataSetValue(_dataSet, Routines.DataSetField.LastBackup, Now)
                ExportFailed = Not Routines.SaveDataSet(_dataSet, Routines.DefaultFilePath)
                MessageBox.Show(Me, "" & _dataSet.Tables("").Rows.Count & "", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                Return sFileName
            Catch ex As Exception
                MsgBox("" & ex.Message, MsgBoxStyle.Critical, "")
                Return Nothing
            Finally
                If bProgress Then
                    PopupProgress.Finish("")
                    bProgress = False
                End If
                Try
                    If File.Exists(sTempFile) Then
                        Trace.WriteLine(sTempFile)
                        File.Delete(sTempFile)
                    End If
                Catch ex As Exception
                End Try
            End Try
        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
            Return Nothing
        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Function

End Class
