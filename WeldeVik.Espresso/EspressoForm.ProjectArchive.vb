Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports WeldeVik.Controls
Imports Xheo.Licensing

Partial Public Class EspressoForm
  Inherits Form


  Friend Sub SaveDatabase()

    Dim dsArchivedFilesAndFolders As DataSet
    Dim bProgress As Boolean

    Dim sTempArchiveFilePath As String

    Dim oListViewProjectsItems() As ListViewItem

    Dim oPreIDFileData As CardCtl
    Dim sFileName As String

    Dim bProjectsProgress As Boolean
    Dim bDocumentsProgress As Boolean
    Dim bPreIDProgress As Boolean

    Try
      Dim bRemovePassword As Boolean
      Dim strSelectedArchiveFile As String
      Dim lTempFileSize As Long
      Dim lArchiveFileSize As Long
      Dim dtProjects As DataTable
      Dim dtProjectsSecurity As DataTable
      Dim dtProjectDocumentsSecurity As DataTable
      Dim htCardFields As Hashtable
      Dim htPreIDFiles As Hashtable
      Dim strCryptoKey As String
      Dim strCryptoIV As String
      Dim sPassword As String
      Dim sPasswordField As String
      Dim objRecord() As Object
      Dim drSource As DataRow
      Dim drsSource() As DataRow
      Dim i As Integer
      Dim iFileSize As Integer

      Try
        If Me.dsgProjects.DataRows.Count = 0 Then
          MsgBox(Localization.GetString(1192), MsgBoxStyle.Information, Me.TopLevelControl.Text)
          Return
        End If

        'Allow the user to select the projects that will be archived
        If ExportCardHolders(oListViewProjectsItems,
                             Localization.GetString(1359),
                             Localization.GetString(1360),
                             Localization.GetString(1195),
                             Localization.GetString(1196)) = False Then
          Return
        End If

        Try
          Dim dlg As SaveFileDialog = Me.sfdArchive
          dlg.Title = Localization.GetString(1361)
          dlg.DefaultExt = Localization.GetString(1362)
          dlg.Filter = Localization.GetString(1363)
          dlg.InitialDirectory = Localization.GetString(1364)
          dlg.FileName = LastArchiveFile
          dlg.FilterIndex = 1
          dlg.AddExtension = True
          dlg.CheckPathExists = True
          dlg.OverwritePrompt = True
          dlg.ValidateNames = True
          dlg.RestoreDirectory = True
          If dlg.ShowDialog(Me) = DialogResult.Cancel Then
            Return
          End If
          dlg = Nothing

          bRemovePassword = False

          If MsgBox(Localization.GetString(1365) & Environment.NewLine & Environment.NewLine & Localization.GetString(1366) & Environment.NewLine & Localization.GetString(1367), MsgBoxStyle.YesNo, Localization.GetString(1368)) = MsgBoxResult.Yes Then
            bRemovePassword = True
          End If

          If Not Me.IsLocked Then
            Cursor.Current = Cursors.WaitCursor
            bProgress = PopupProgress.ShowProgress(Me.TopLevelControl.Text, Me.TopLevelControl.Text, 7, PopupProgress.ProgressMode.Marquee,
                                                   False, Me)

            strSelectedArchiveFile = Me.sfdArchive.FileName

            If strSelectedArchiveFile Is Nothing OrElse Len(strSelectedArchiveFile) = 0 Then
              Return
            End If

            LastArchiveFile = New FileInfo(strSelectedArchiveFile).FullName

            If File.Exists(strSelectedArchiveFile) Then
              Try
                File.Delete(strSelectedArchiveFile)
              Catch ex As Exception
                MsgBox(String.Format(Localization.GetString(1225), Environment.NewLine, Environment.NewLine, ex.Message), MsgBoxStyle.Critical, Me.TopLevelControl.Text)
                Return
              End Try
            End If
            If Directory.Exists(Routines.BackupFolder) Then
              Try
                File.Decrypt(Routines.BackupFolder)
                Directory.Delete(Routines.BackupFolder, True)
              Catch ex As Exception
                MsgBox(String.Format(Localization.GetString(1369), Environment.NewLine, Environment.NewLine, ex.Message), MsgBoxStyle.Critical, Localization.GetString(1304))
                Return
              End Try
            End If

            Directory.CreateDirectory(Routines.BackupFolder)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.BackupFolder, False, False)

            Directory.CreateDirectory(Routines.ConnectionString)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.ConnectionString, False, False)

            Directory.CreateDirectory(Routines.DatabasePath)
            FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.DatabasePath, False, False)

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1370), "")
            End If

            dsArchivedFilesAndFolders = _dataSet.Copy()
            dtProjects = dsArchivedFilesAndFolders.Tables(Localization.GetString(194))

            dtProjectsSecurity = dsArchivedFilesAndFolders.Tables(Localization.GetString(202))
            dtProjectDocumentsSecurity = dsArchivedFilesAndFolders.Tables(Localization.GetString(203))

            htCardFields = New Hashtable

            For Each dr As DataRow In _dataSet.Tables(Localization.GetString(194)).Rows
              If CStr(dr(Localization.GetString(198))) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString() Then
                htCardFields.Add(CStr(dr(Localization.GetString(196))), dr(Localization.GetString(197)))
              End If
            Next dr

            For Each drProjectSecurity As DataRow In _dataSet.Tables(Localization.GetString(202)).Rows

              For Each sCardFieldName As String In htCardFields.Keys
                If CBool(htCardFields(sCardFieldName)) AndAlso drProjectSecurity(sCardFieldName) IsNot Nothing AndAlso Not IsDBNull(drProjectSecurity(sCardFieldName)) AndAlso Len(CStr(drProjectSecurity(sCardFieldName))) > 0 Then
                  sFileName = Path.GetFileName(CStr(drProjectSecurity(sCardFieldName)))

                  If File.Exists(Routines.ImageFolder & sFileName) AndAlso Not File.Exists(Routines.ConnectionString & sFileName) Then
                    File.Copy(Routines.ImageFolder & sFileName, Routines.ConnectionString & sFileName, True)
                    File.Decrypt(Routines.ConnectionString & sFileName)
                  End If

                End If
              Next
            Next drProjectSecurity

            htPreIDFiles = New Hashtable

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1371), "")
            End If

            dtProjectDocumentsSecurity.BeginLoadData()
            dtProjectDocumentsSecurity.Rows.Clear()

            objRecord = New Object(dtProjectDocumentsSecurity.Columns.Count - 1) {}

            Try
              bProjectsProgress = PopupProgress.ShowProgress(Me.TopLevelControl.Text, Localization.GetString(1371), oListViewProjectsItems.Length, PopupProgress.ProgressMode.Marquee, False, Me)

              For Each lvi As ListViewItem In oListViewProjectsItems
                If bProjectsProgress Then
                  PopupProgress.StepProgress(-1, "")
                End If

                drsSource = _dataSet.Tables(Localization.GetString(203)).Select(Localization.GetString(776) & CStr(lvi.Tag))

                If drsSource.Length > 0 Then
                  i = 0

                  drSource = drsSource(0)
                  For Each dc As DataColumn In drSource.Table.Columns
                    objRecord(i) = drSource(dc)
                    i = i + 1
                  Next dc
                  dtProjectDocumentsSecurity.LoadDataRow(objRecord, True)
                  drSource = Nothing
                End If
              Next lvi

              dtProjectDocumentsSecurity.EndLoadData()

            Finally
              If bProjectsProgress Then
                PopupProgress.CloseProgress("")
                bProjectsProgress = False
              End If
            End Try

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1372), "")
            End If

            Try
              bDocumentsProgress = PopupProgress.ShowProgress(Me.TopLevelControl.Text, Localization.GetString(1372), dtProjectDocumentsSecurity.Rows.Count, PopupProgress.ProgressMode.Marquee, False, Me)

              For Each dr As DataRow In dtProjectDocumentsSecurity.Rows
                If bDocumentsProgress Then
                  PopupProgress.StepProgress(-1, "")
                End If

                If dr(Localization.GetString(204)) IsNot Nothing AndAlso Not IsDBNull(dr(Localization.GetString(204))) AndAlso Len(CStr(dr(Localization.GetString(204)))) > 0 AndAlso Not htPreIDFiles.ContainsKey(CStr(dr(Localization.GetString(204)))) Then
                  htPreIDFiles.Add(CStr(dr(Localization.GetString(204))), 1)
                End If

                For Each sCardFieldName As String In htCardFields.Keys
                  If Not CBool(htCardFields(sCardFieldName)) AndAlso dr(sCardFieldName) IsNot Nothing AndAlso Not IsDBNull(dr(sCardFieldName)) AndAlso Len(CStr(dr(sCardFieldName))) > 0 Then
                    sFileName = Path.GetFileName(CStr(dr(sCardFieldName)))

                    If File.Exists(Routines.ImageFolder & sFileName) AndAlso Not File.Exists(Routines.ConnectionString & sFileName) Then
                      File.Copy(Routines.ImageFolder & sFileName, Routines.ConnectionString & sFileName, True)
                      File.Decrypt(Routines.ConnectionString & sFileName)
                    End If

                  End If
                Next

              Next dr
            Finally
              If bDocumentsProgress Then
                PopupProgress.CloseProgress("")
                bDocumentsProgress = False
              End If
            End Try

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1373), "")
            End If

            Try
              bPreIDProgress = PopupProgress.ShowProgress(Me.TopLevelControl.Text, Localization.GetString(1373), htPreIDFiles.Count, PopupProgress.ProgressMode.Marquee, False, Me)

              oPreIDFileData = New CardCtl

              For Each k As String In htPreIDFiles.Keys
                If bPreIDProgress Then
                  PopupProgress.UpdateProgress(-1, Localization.GetString(1374) & k, "")
                End If

                Try
                  iFileSize = 0

                  oPreIDFileData.LoadCard(Routines.TemplateFolder, k, iFileSize)

                  sFileName = Trim(oPreIDFileData.PhotoPath)

                  If sFileName IsNot Nothing AndAlso Len(sFileName) > 0 Then
                    sFileName = New FileInfo(sFileName).Name

                    If File.Exists(Routines.ImageFolder & sFileName) AndAlso Not File.Exists(Routines.ConnectionString & sFileName) Then
                      File.Copy(Routines.ImageFolder & sFileName, Routines.ConnectionString & sFileName, True)
                      File.Decrypt(Routines.ConnectionString & sFileName)
                    End If
                  End If

                  sFileName = Trim(oPreIDFileData.SignaturePath)

                  If sFileName IsNot Nothing AndAlso Len(sFileName) > 0 Then
                    sFileName = New FileInfo(sFileName).Name

                    If File.Exists(Routines.ImageFolder & sFileName) AndAlso Not File.Exists(Routines.ConnectionString & sFileName) Then
                      File.Copy(Routines.ImageFolder & sFileName, Routines.ConnectionString & sFileName, True)
                      File.Decrypt(Routines.ConnectionString & sFileName)
                    End If
                  End If

                  oPreIDFileData.SaveCard(Routines.DatabasePath, k)

                Catch ex As Exception
                  If MsgBox(Localization.GetString(1375) & sFileName & Localization.GetString(260) & Environment.NewLine & Environment.NewLine & Localization.GetString(1376), MsgBoxStyle.OkCancel, Localization.GetString(1304)) = MsgBoxResult.Cancel Then
                    Return
                  End If
                End Try
              Next k
            Catch ex As Exception
            Finally
              If oPreIDFileData IsNot Nothing Then
                oPreIDFileData.Dispose()
                oPreIDFileData = Nothing
              End If

              If bPreIDProgress Then
                PopupProgress.CloseProgress("")
                bPreIDProgress = False
              End If
            End Try

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1377), "")
            End If

            Routines.SaveDataSet(dsArchivedFilesAndFolders, Routines.BackupFolder)

            Me.CurrentDataState.Save(Routines.BackupFolder)

            sTempArchiveFilePath = Routines.ImportFilePath & Localization.GetString(1236)

            If File.Exists(sTempArchiveFilePath) Then
              File.Delete(sTempArchiveFilePath)
            End If

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1378), "")
            End If

            sPassword = Routines.GetRolePassword(_dataSet, Routines.Role.Administrator.ToString())

            sPasswordField = Localization.GetString(229)

            If sPassword Is Nothing OrElse Len(sPassword) = 0 Then
              sPassword = Routines.GetRolePassword(_dataSet, Routines.Role.DataEntry.ToString())
              sPasswordField = Localization.GetString(1238)
            End If

            If sPassword IsNot Nothing Then
              Dim iPasswordHash As Integer = sPassword.GetHashCode() \ 2

              sPassword = iPasswordHash.GetHashCode().ToString(Localization.GetString(232))
            Else
              sPasswordField = Nothing
            End If

            If Routines.CreateProtectedArchive(Routines.BackupFolder, sTempArchiveFilePath, License.SerialNumber,
                                               sPassword, sPasswordField, Me, bRemovePassword) = False Then
              MsgBox(Localization.GetString(1379), MsgBoxStyle.Critical, Localization.GetString(1359))
              Return
            End If

            If bProgress Then
              PopupProgress.UpdateProgress(-1, Localization.GetString(1380), "")
            End If

            strCryptoKey = Localization.GetString(1381)
            strCryptoIV = Localization.GetString(1382)

            ISICrypto.LoadKeys(Localization.GetString(1383), strCryptoKey, strCryptoIV)

            ISICrypto.EncryptFile(sTempArchiveFilePath, strSelectedArchiveFile,
                                  ISICrypto.GetKeyBytes(strCryptoKey, 8, New UTF8Encoding),
                                  ISICrypto.GetKeyBytes(strCryptoIV, 8, New UTF8Encoding),
                                  ISICrypto.CryptoMode.Encrypt)

            lTempFileSize = New FileInfo(sTempArchiveFilePath).Length
            lArchiveFileSize = New FileInfo(strSelectedArchiveFile).Length

            File.Delete(sTempArchiveFilePath)

            If bProgress Then
              PopupProgress.CloseProgress("")
              bProgress = False
            End If

            If lArchiveFileSize < lTempFileSize Then
              MsgBox(Localization.GetString(1384), MsgBoxStyle.Critical, Localization.GetString(1385))
              Trace.WriteLine(String.Format(Localization.GetString(1386), lTempFileSize, lArchiveFileSize))
              File.Delete(strSelectedArchiveFile)
              Return
            End If

            MsgBox(Localization.GetString(1387) & CStr(oListViewProjectsItems.Length) & Localization.GetString(1213), MsgBoxStyle.OkOnly)
            Return
          End If

          MsgBox(Localization.GetString(1388), MsgBoxStyle.OkOnly)
          Return

        Catch ex As Exception
          Routines.ShowError(ex, True, False, True)
          Return

        Finally
          Try
            If Directory.Exists(Routines.BackupFolder) Then
              Try
                File.Decrypt(Routines.BackupFolder)
                Directory.Delete(Routines.BackupFolder, True)
              Catch ex As Exception
              End Try
            End If

            If File.Exists(sTempArchiveFilePath) Then
              File.Delete(sTempArchiveFilePath)
            End If

          Catch ex As Exception
          End Try
        End Try

      Catch ex As Exception
        Routines.ShowError(ex, True, False, True)
        Return
      End Try

    Finally
      If dsArchivedFilesAndFolders IsNot Nothing Then
        dsArchivedFilesAndFolders.Dispose()
        dsArchivedFilesAndFolders = Nothing
      End If

      Cursor.Current = Cursors.Default

      If bProgress Then
        PopupProgress.CloseProgress("")
        bProgress = False
      End If
    End Try

  End Sub

  Friend Sub ClearState(Optional ByVal bClearDataSet As Boolean = True)
    If bClearDataSet Then
      _dataSet = Nothing
    End If

    Me.rdgSearchResults.Items.Clear()
    Me.rdgProjects.Items.Clear()

    Me.cmuProject.MenuItems.Clear()
    Me.cmuProjectField.MenuItems.Clear()
    Me.cbpGeneral.MenuItems.Clear()

    HookCellEvents(CType(Nothing, Xceed.Grid.DataRow))
    Me.dsgProjects.DataRows.Clear()
    RefreshEditors(CType(Nothing, Xceed.Grid.DataRow))
    Me.dsgSearchResults.DataRows.Clear()

    Me.cboProjectEntries.Items.Clear()
    Me.cboProjectEntries.DataSource = Nothing
    Me.cboProjectFields.Items.Clear()
    Me.cboProjectFields.DataSource = Nothing

    Me.lvwThumbnails.LargeImageList = Nothing
    Me.lvwThumbnails.Refresh()
    Me.lvwCardImages.LargeImageList = Nothing
    Me.lvwCardImages.Refresh()

    If Me.picPreview.Image IsNot Nothing Then
      Me.picPreview.Image.Dispose()
      Me.picPreview.Image = Nothing
    End If

    If ThumbnailImages IsNot Nothing AndAlso ThumbnailImages.Images.Count > 0 Then
      ThumbnailImages.Images.Clear()
    End If

    GC.Collect()
    GC.WaitForPendingFinalizers()
  End Sub

End Class
