Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Xheo.Licensing

Partial Module Routines

#Region "Private declarations"

#End Region

#Region "Format bytes"

#End Region

#Region "MessageBeep pinvoke"

#End Region


#Region "SetProcessWorkingSetSize"

#End Region

    Public Sub CheckForUpdates(ByVal values As LicenseValuesCollection, ByVal updateType As String, ByVal caption As String, ByRef data As DataSet, ByVal licenseKey As String, ByVal showInMenu As Boolean, ByVal userInitiated As Boolean, Optional ByRef owner As Form = Nothing)
        Dim acceptResult As DialogResult
        Dim rejectResult As DialogResult
        Dim expectedHash As String = Nothing
        Dim stream As FileStream = Nothing
        Dim checkStream As FileStream = Nothing
        Try
            Trace.WriteLine(String.Format("", updateType))
            If owner Is Nothing AndAlso MainForm IsNot Nothing Then
                owner = MainForm
            End If
            If MainForm Is Nothing OrElse MainForm.IsSplashShown Then
                Return
            End If

            If updateType = "" Then
                Try
                    If values("") <> Nothing AndAlso Len(values("")) > 0 Then
                        Dim latestVersion As New Version(values(""))
                        Trace.TraceInformation("", Application.ProductVersion, latestVersion)
                        If showInMenu Then
                            MainForm.mcUpdate.Text = ""
                        End If
                        MainForm.mcNewVersion.Text = "" & latestVersion.ToString()
                        MainForm.mcNewVersion.Visible = True
                        MainForm.mcUpdate.Visible = True
                        If userInitiated Then
                            If New Version(Application.ProductVersion).CompareTo(latestVersion) >= 0 AndAlso (Control.ModifierKeys And Keys.Shift) = Keys.None Then
                                If userInitiated Then
                                    MessageBox.Show(owner, String.Format("", Application.ProductName), caption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                End If
                                Return
                            End If
                        ElseIf Not ConfirmExit Then
                            Return
                        End If
                    End If
                Catch ex As Exception
                    Trace.TraceError("" & ex.Message)
                End Try
            ElseIf updateType = "" Then
                If showInMenu Then
                    MainForm.mcUpdate.Text = ""
                End If
                If values("") <> Nothing AndAlso Len(values("")) > 0 Then
                    Dim latestBeta As New Version(values(""))
                    Trace.TraceInformation("", Application.ProductVersion, latestBeta)
                    MainForm.mcNewBeta.Text = "" & latestBeta.ToString()
                    MainForm.mcNewBeta.Visible = True
                    MainForm.mcUpdate.Visible = True
                    If Not userInitiated AndAlso Not ConfirmExit Then
                        Return
                    End If
                End If
            End If

            If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                Dim message As String = values("")
                If Not userInitiated Then
                    If message.ToLower().Contains("") OrElse message.ToLower().Contains("") OrElse message.ToLower().Contains("") OrElse message.ToLower().Contains("") Then
                        Return
                    End If
                End If

                Dim buttons As MessageBoxButtons = CType([Enum].Parse(GetType(MessageBoxButtons), values("")), MessageBoxButtons)
                Select Case buttons
                    Case MessageBoxButtons.AbortRetryIgnore
                        acceptResult = DialogResult.Retry
                        rejectResult = DialogResult.Abort
                    Case MessageBoxButtons.OK
                        acceptResult = DialogResult.OK
                        rejectResult = DialogResult.None
                    Case MessageBoxButtons.OKCancel
                        acceptResult = DialogResult.OK
                        rejectResult = DialogResult.Cancel
                    Case MessageBoxButtons.RetryCancel
                        acceptResult = DialogResult.Retry
                        rejectResult = DialogResult.Cancel
                    Case MessageBoxButtons.YesNo
                        acceptResult = DialogResult.Yes
                        rejectResult = DialogResult.No
                    Case MessageBoxButtons.YesNoCancel
                        acceptResult = DialogResult.Yes
                        rejectResult = DialogResult.Cancel
                End Select

                Dim result As DialogResult = MessageBox.Show(message, caption, buttons, MessageBoxIcon.Asterisk)
                If values(result.ToString() & "") IsNot Nothing AndAlso Len(values(result.ToString() & "")) > 0 Then
                    message = values(result.ToString() & "")
                    MessageBox.Show(owner, message, caption, MessageBoxButtons.OK)
                End If

                Select Case result
                    Case acceptResult
                        Dim action As String = values("")
                        Dim url As String = values("")
                        If url IsNot Nothing AndAlso Len(url) > 0 Then
                            url = Encoding.UTF8.GetString(ISICrypto.Decrypt(Convert.FromBase64String(url), "", "", ISICrypto.CryptoMode.Rijndael)).Trim()
                        End If
                        If action IsNot Nothing AndAlso Len(action) > 0 Then
                            Select Case action
                                Case ""
                                    If url IsNot Nothing And Len(url) > 0 Then
                                        Trace.WriteLine("" & url)
                                        Try
                                            Dim browser As New Process()
                                            browser.StartInfo.FileName = ""
                                            browser.StartInfo.Arguments = "" & url
                                            browser.StartInfo.UseShellExecute = True
                                            browser.Start()
                                            If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                                                message = values("")
                                                MessageBox.Show(owner, message, caption, MessageBoxButtons.OK)
                                            End If
                                        Catch ex As Exception
                                            ShowError(ex, True, False, True)
                                        End Try
                                    End If
                                Case ""
                                    If url IsNot Nothing And Len(url) > 0 Then
                                        Trace.WriteLine("" & url)
                                        Dim expectedSize As Integer = -1
                                        If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                                            Try
                                                expectedSize = CInt(values(""))
                                            Catch
                                            End Try
                                        End If
                                        If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                                            Try
                                                expectedHash = values("")
                                            Catch
                                            End Try
                                        End If
                                        Dim downloadFolder As String = Path.GetTempPath()
                                        If downloadFolder = Nothing Then
                                            Return
                                        End If
                                        Dim silent As Boolean = values("") Is Nothing OrElse Len(values("")) = 0
                                        Dim downloadedFile As String = DownloadFile(url, downloadFolder, expectedSize, False, silent, Nothing)
                                        If downloadedFile <> Nothing AndAlso Len(downloadedFile) > 0 AndAlso File.Exists(downloadedFile) Then
                                            Trace.WriteLine("")
                                            If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                                                message = values("")
                                                If InStr(message, "") > 0 Then
                                                    message = Replace(message, "", downloadedFile)
                                                End If
                                                MessageBox.Show(owner, message, caption, MessageBoxButtons.OK)
                                            End If
                                            If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                                                message = values("")
                                                Select Case message
                                                    Case "", ""
                                                        Dim updateFile As New FileInfo(downloadedFile)
                                                        If updateFile.Length = expectedSize Then
                                                            Dim hashMatches As Boolean = False
                                                            If expectedHash IsNot Nothing AndAlso Len(expectedHash) > 0 Then
                                                                Try
                                                                    stream = updateFile.OpenRead()
                                                                    Dim hasher As New MD5CryptoServiceProvider()
                                                                    Dim hash As Byte() = hasher.ComputeHash(stream)
                                                                    stream.Close()
                                                                    If expectedHash = Convert.ToBase64String(hash) Then
                                                                        hashMatches = True
                                                                    Else
                                                                        Trace.TraceWarning("")
                                                                    End If
                                                                Catch ex As Exception
                                                                    Trace.TraceError("" & ex.Message)
                                                                    hashMatches = False
                                                                Finally
                                                                    If stream IsNot Nothing Then
                                                                        stream.Close()
                                                                    End If
                                                                End Try
                                                            End If
                                                            If hashMatches Then
                                                                Dim answer As DialogResult = MessageBox.Show(owner, String.Format("", Application.CompanyName, Application.ProductName), "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                                                                Select Case answer
                                                                    Case DialogResult.Yes, DialogResult.No
                                                                        Dim setupFile As String = DownloadUpdate(downloadedFile, data, licenseKey, Nothing)
                                                                        If File.Exists(downloadedFile) AndAlso setupFile <> downloadedFile Then
                                                                            File.Delete(downloadedFile)
                                                                        End If
                                                                        PendingSetupFile = setupFile
                                                                        If answer = DialogResult.No Then
                                                                            MainForm.mcUpdate.Visible = False
                                                                        ElseIf answer = DialogResult.Yes Then
                                                                            MainForm.Close()
                                                                        End If
                                                                    Case DialogResult.Cancel
                                                                        PendingSetupFile = ""
                                                                        If File.Exists(downloadedFile) Then
                                                                            File.Delete(downloadedFile)
                                                                        End If
                                                                    Case DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore
                                                                End Select
                                                            Else
                                                                MessageBox.Show(owner, String.Format("", Application.CompanyName), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                            End If
                                                        Else
                                                            Trace.TraceWarning("", expectedSize, updateFile.Length)
                                                            MessageBox.Show(owner, String.Format("", Application.CompanyName), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                        End If
                                                End Select
                                            Else
                                                Dim checkFile As New FileInfo(downloadedFile)
                                                If checkFile.Length = expectedSize Then
                                                    If expectedHash IsNot Nothing AndAlso Len(expectedHash) > 0 Then
                                                        Try
                                                            checkStream = checkFile.OpenRead()
                                                            Dim checkHasher As New MD5CryptoServiceProvider()
                                                            Dim checkHash As Byte() = checkHasher.ComputeHash(checkStream)
                                                            checkStream.Close()
                                                            If expectedHash <> Convert.ToBase64String(checkHash) Then
                                                                MessageBox.Show(owner, String.Format("", Application.CompanyName), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                            End If
                                                        Catch ex As Exception
                                                        Finally
                                                            If checkStream IsNot Nothing Then
                                                                checkStream.Close()
                                                            End If
                                                        End Try
                                                    End If
                                                Else
                                                    MessageBox.Show(owner, String.Format("", Application.CompanyName), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                End If
                                            End If
                                        ElseIf Not (downloadedFile Is Nothing And BytesDownloaded = 0) Then
                                            Trace.TraceWarning("")
                                            If values("") IsNot Nothing AndAlso Len(values("")) > 0 Then
                                                message = values("")
                                                If InStr(message, "") > 0 Then
                                                    message = Replace(message, "", CStr(TotalBytes))
                                                End If
                                                If InStr(message, "") > 0 Then
                                                    message = Replace(message, "", CStr(BytesDownloaded))
                                                End If
                                                MessageBox.Show(owner, message, caption, MessageBoxButtons.OK)
                                            End If
                                        End If
                                    End If
                            End Select
                        End If
                    Case rejectResult
                End Select
            End If
        Catch ex As Exception
            ShowError(ex, True, False, True)
        End Try
    End Sub

    Private Function DownloadUpdate(ByVal fileName As String, ByRef data As DataSet, ByVal licenseKey As String, Optional ByRef owner As Form = Nothing) As String
        Dim setupFile As String = Nothing
        If fileName.EndsWith("") Then
            Dim updateFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim archiveName As String = New FileInfo(fileName).Name
            archiveName = archiveName.Substring(0, Len(archiveName) - 4)
            updateFolder = String.Concat(updateFolder, archiveName, "")
            If Not Directory.Exists(updateFolder) Then
                Directory.CreateDirectory(updateFolder)
                FileAndFolderSecurity.UpdateFileFolderSecurity(updateFolder, False, False)
            End If

            Dim passwords As String() = {"", String.Concat(Right(licenseKey.GetHashCode().ToString("").PadLeft(7, "F"c), 5), licenseKey.Replace("-"c, "°"c).Replace("0"c, "o"c).Replace("1"c, "i"c), licenseKey.GetHashCode().ToString("").PadRight(4, "F"c).Substring(0, 4))}
            For Each password As String In passwords
                If ExtractArchive(fileName, updateFolder, Nothing, password) Then
                    Dim archiveValues As LicenseValuesCollection = ReadUpdateInfo(fileName)
                    If archiveValues IsNot Nothing Then
                        setupFile = archiveValues("")
                    End If
                    If setupFile Is Nothing OrElse Len(setupFile) = 0 Then
                        Dim folder As New DirectoryInfo(updateFolder)
                        If folder.GetFiles().Length = 1 Then
                            setupFile = folder.GetFiles()(0).FullName
                        End If
                    Else
                        setupFile = updateFolder & setupFile
                    End If
                    Exit For
                End If
            Next

            File.Delete(fileName)
            If Len(setupFile) = 0 Then
                If owner Is Nothing AndAlso MainForm IsNot Nothing Then
                    owner = MainForm
                End If
                MessageBox.Show(owner, String.Format("", Application.CompanyName, Application.CompanyName, ""), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
            SetDataSetValue(data, DataSetField.UpdateFolder, updateFolder)
            SaveDataSet(data, "")
            Return setupFile
        End If
        SetDataSetValue(data, DataSetField.UpdateFolder, fileName)
        SaveDataSet(data, "")
        Return fileName
    End Function

    Private Function GetAppDirectory() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

End Module
