Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


#Region " EspressoForm Methods "


    ''' <summary>
    ''' Imports an encrypted .espressozip archive into the data folder.
    ''' </summary>
    ''' <param name="impFile">[Optional] The archive to import. If it is missing, the user is asked for it.</param>
    ''' <param name="autoRootPath">[Optional] The data folder to import into. Default is Routines.DefaultFilePath.</param>
    ''' <param name="openWhenDone">[Optional] Opens the imported data when done. Default is True.</param>
    ''' <returns>True if successful.</returns>
    Friend Function ImportArchive(Optional ByVal impFile As String = Nothing, Optional ByVal autoRootPath As String = Nothing, Optional ByVal openWhenDone As Boolean = True) As Boolean
        ' newPath and backupPath live at method scope so the outer Finally can remove the staging
        ' folders that the swap below creates, whichever path the method leaves by.
        Dim newPath As String = Nothing
        Dim showPopup As Boolean = False
        Dim backupPath As String = Nothing
        ' decryptedFile is held at method scope so the inner Finally can delete the decrypted
        ' temporary file on every exit once a name has been assigned.
        Dim decryptedFile As String = Nothing
        ' These five values are filled in by ReadLicenseValues from the decrypted package and
        ' drive the checks and the final OpenDocument call.
        Dim passwordHash As String = Nothing
        Dim ownerName As String = Nothing
        Dim productName As String = Nothing
        Dim fileVersion As String = Nothing
        Dim productId As String = Nothing

        If Routines.DetailedErrors Then Trace.WriteLine("")

        '-- Security Check
        If _dataSet IsNot Nothing AndAlso Routines.HasPassword(_dataSet, Routines.Role.Administrator) Then
            ' The prompt appears only when a data set is loaded and it has an Administrator
            ' password; a failed PromptPassword returns False before any file or folder is
            ' touched.
            MsgBox("Warning: Power Saving.", MsgBoxStyle.Information, "")
            If Not Routines.PromptPassword(_dataSet, Routines.Role.Administrator, "", Me) Then
                MsgBox("CANNOT IMPORT", MsgBoxStyle.Critical)
                If Routines.DetailedErrors Then Trace.WriteLine("")
                Return False
            End If
        End If

        ' Becomes True only after the final Directory.Move puts the imported folder in place, and
        ' goes back to False if opening it fails; the outer Finally uses it to decide whether the
        ' old data's backup may be deleted.
        Dim imported As Boolean = False

        Try
            Try
                ' The dialog is shown only when impFile is empty or names a missing file, so a
                ' caller passing an existing path skips it entirely.
                If String.IsNullOrEmpty(impFile) OrElse Not File.Exists(impFile) Then

                    ' Create an import file dialog.
                    With Routines.CreateOpenFileDialog(Me)
                        .Title = ""
                        .InitialDirectory = LastBackupFolder
                        .FileName = Path.GetFileNameWithoutExtension(Me.GetType().Assembly.Location) & ""
                        .DefaultExt = ""
                        .Filter = "Archive files (*.espressozip)|*.espressozip"
                        .FilterIndex = 1
                        .CheckFileExists = True
                        .CheckPathExists = True
                        .DereferenceLinks = True
                        .ValidateNames = True
                        .RestoreDirectory = True
                        ' Returning here still runs both Finally blocks, which restore the cursor
                        ' and clean up nothing that exists yet.
                        If .ShowDialog(Me) = DialogResult.Cancel Then Return False

                        ' The wait cursor is set only here and is reset to the default in the
                        ' outer Finally on every exit.
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        impFile = .FileName
                        If impFile Is Nothing OrElse impFile.Length = 0 Then Return False

                        ' LastBackupFolder is also refreshed in the inner Finally, so the next
                        ' dialog opens where this archive was.
                        LastBackupFolder = New FileInfo(impFile).DirectoryName
                    End With 'Import File Dialog
                End If

                '
                ' Check the root path
                '
                If String.IsNullOrEmpty(autoRootPath) Then
                    ' A missing autoRootPath falls back to DefaultFilePath without creating it,
                    ' while a supplied path that doesn't exist is created. Later steps drop its
                    ' last character to get the folder name, so it is expected to end in a
                    ' separator, e.g. "C:\Espresso\" gives "C:\Espresso".
                    autoRootPath = Routines.DefaultFilePath
                ElseIf Not Directory.Exists(autoRootPath) Then
                    Directory.CreateDirectory(autoRootPath)
                End If

                ' Any leftover file from an earlier run is removed so that File.Exists after
                ' decryption reflects only this attempt.
                decryptedFile = Routines.ImportFilePath & ".espressozip"
                If File.Exists(decryptedFile) Then File.Delete(decryptedFile)

                ' Check sizes before importing.
                Dim warnSpace As Boolean = True
                ' When the decrypted file and BackupFolder share a leading character (the drive
                ' letter), IsDirectoryLargerThan must pass for BackupFolder at 3.05 times the
                ' archive size; otherwise BackupFolder needs 2.05 times and the decrypted file's
                ' location 1 times. AndAlso binds tighter than OrElse here. For a 100,000,000-byte
                ' archive that means 305,000,000 bytes on one drive, or 205,000,000 and
                ' 100,000,000 across two.
                If decryptedFile.StartsWith(CStr(Routines.BackupFolder.Chars(0))) AndAlso Not Routines.IsDirectoryLargerThan(Routines.BackupFolder, CLng(New FileInfo(impFile).Length * 3.05)) Then
                    ' Not enough space on the same drive.
                ElseIf decryptedFile.StartsWith(CStr(Routines.BackupFolder.Chars(0))) OrElse Routines.IsDirectoryLargerThan(Routines.BackupFolder, CLng(New FileInfo(impFile).Length * 2.05)) AndAlso Routines.IsDirectoryLargerThan(decryptedFile, New FileInfo(impFile).Length) Then
                    '--> If File size OK, Proceed.
                    warnSpace = False
                End If

                ' The warning can be overridden with OK; only Cancel stops the import.
                If warnSpace Then
                    If Routines.DetailedErrors Then Trace.WriteLine("IMPORT SIZE EXCEPTION.")

                    If MsgBox("The file you are attempting to import is " & New FileInfo(impFile).Length.ToString("N0") & " bytes.  There is no enough free space to import this file." & Environment.NewLine & Environment.NewLine & _
                        "It is recommended that you free enough space before proceeding.  To free disk space, go to Windows Explorer and clean your hard drive disk (C:).", _
                        MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, Application.ProductName) = MsgBoxResult.Cancel Then Return False
                End If

                ' Open the PopupProgress Window.
                showPopup = PopupProgress.OpenPopupProgress("", "Performing import operation...", 5, PopupProgress.ProgressMode.ProcessTime, False, Me)
                ' Every later MessagePopup call is guarded by showPopup, and the popup is closed
                ' in the inner Finally.
                If showPopup Then PopupProgress.MessagePopup(-1, "", "")

                If Routines.DetailedErrors Then Routines.LogFolderContents(Routines.DefaultReplacement, "")
                If Routines.DetailedErrors Then Routines.LogFolderContents(autoRootPath, "")
                If Routines.DetailedErrors Then Routines.LogFolderContents(Routines.ImportFilePath, "")

                '
                ' Collect the passwords to try.
                '
                Dim passwords As New ArrayList(5)
                ' The default password is read once here; it may be replaced by keys the user
                ' enters below and is fetched again before the extracted data is opened.
                Dim password As String = Routines.GetDefaultPassword(Me)
                ' Candidates are tried in list order and the first that yields a decrypted file
                ' wins. The name test accepts the three endings, or a name where "Log" occurs
                ' before "Log2" and "Log2" before "Log3". IndexOf returns -1 when a part is
                ' missing, so both later parts must exist: "LogXLog2Log3" gives 0 < 4 < 9 and
                ' passes, while "Log2Log3" fails because "Log" and "Log2" both start at 0.
                If IsLocked Then
                    passwords.Add(String.Empty)
                    If Path.GetFileName(impFile).EndsWith("Struct.xml") OrElse _
                        Path.GetFileName(impFile).EndsWith("IdentityIU.xml") OrElse _
                        Path.GetFileName(impFile).EndsWith("IdentityAS.xml") OrElse _
                        Path.GetFileName(impFile).Contains("Log") AndAlso Path.GetFileName(impFile).IndexOf("Log") < Path.GetFileName(impFile).IndexOf("Log2") AndAlso Path.GetFileName(impFile).IndexOf("Log2") < Path.GetFileName(impFile).IndexOf("Log3") Then
                        passwords.Add("")
                    End If
                Else
                    ' A success with this candidate is the only one that shows no message in the
                    ' loop below.
                    passwords.Add("State.xml")
                    If Path.GetFileName(impFile).EndsWith("Struct.xml") OrElse _
                        Path.GetFileName(impFile).EndsWith("IdentityIU.xml") OrElse _
                        Path.GetFileName(impFile).EndsWith("IdentityAS.xml") OrElse _
                        Path.GetFileName(impFile).Contains("Log") AndAlso Path.GetFileName(impFile).IndexOf("Log") < Path.GetFileName(impFile).IndexOf("Log2") AndAlso Path.GetFileName(impFile).IndexOf("Log2") < Path.GetFileName(impFile).IndexOf("Log3") Then
                        passwords.Add("")
                    End If

                    ' The default password is added only when non-empty, and an empty string is
                    ' always the last candidate when unlocked.
                    If password IsNot Nothing AndAlso password.Length > 0 Then passwords.Add(password)
                    passwords.Add(String.Empty)
                End If

                '
                ' Decrypt the package with each password until one works.
                '
                Dim decrypted As Boolean = False
                ' For each candidate, ReadLicenseInfo is given the candidate with the key and IV
                ' strings, which are turned into 8-byte arrays through UTF-8 and passed to
                ' Decrypt3DESFile. Any exception just moves on to the next candidate.
                For Each candidate As String In passwords
                    Try
                        Dim keyText As String = "YOUR_KEY_HERE"
                        Dim ivText As String = "YOUR_IV_HERE"
                        Routines.ReadLicenseInfo(candidate, keyText, ivText)
                        ISICrypto.Decrypt3DESFile(impFile, decryptedFile, ISICrypto.GetKeyBytes(keyText, 8, New UTF8Encoding()), ISICrypto.GetKeyBytes(ivText, 8, New UTF8Encoding()), ISICrypto.CryptoMode.Base64x2)

                        ' Success is judged only by the output file existing; otherwise its
                        ' partial output is deleted so the next candidate starts clean.
                        decrypted = File.Exists(decryptedFile)
                        If decrypted Then
                            If candidate <> "State.xml" Then
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                MsgBox("", MsgBoxStyle.Information, "")
                            End If
                            Exit For
                        End If

                        Try
                            File.Delete(decryptedFile)
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        ' This password did not work, so try the next one.
                    End Try
                Next

                '
                ' Ask the user for the keys if no password worked.
                '
                If Not IsLocked Then
                    ' The loop runs only if no candidate worked and repeats until decryption
                    ' succeeds: Yes asks for keys, No shows a message and returns False, and
                    ' Cancel or closing the box returns False.
                    Dim message As String = "" & Environment.NewLine & Environment.NewLine & ""

                    While Not decrypted

                        Select Case MsgBox(message, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Information, "")
                            Case MsgBoxResult.Yes

                                Dim keyId As String = Nothing
                                password = Nothing
                                ' RequestKeys fills password and keyId; an empty password is taken
                                ' as the user giving up, which returns False below.
                                Routines.RequestKeys(password, keyId, "", True)
                                If password IsNot Nothing AndAlso password.Length > 0 Then
                                    ' An invalid key only changes the message and loops. A valid
                                    ' key decrypts as the candidate loop does, but outside a Try,
                                    ' so an exception here ends the whole import through the inner
                                    ' Catch.
                                    If Routines.ValidateLicenseKey(password, keyId) Then
                                        Dim keyText As String = "YOUR_KEY_HERE"
                                        Dim ivText As String = "YOUR_IV_HERE"
                                        Routines.ReadLicenseInfo(password, keyText, ivText)
                                        ISICrypto.Decrypt3DESFile(impFile, decryptedFile, ISICrypto.GetKeyBytes(keyText, 8, New UTF8Encoding()), ISICrypto.GetKeyBytes(ivText, 8, New UTF8Encoding()), ISICrypto.CryptoMode.Base64x2)
                                        decrypted = File.Exists(decryptedFile)
                                        If decrypted Then

                                            ' Keep the keys that worked.
                                            Routines.SaveLicenseKeys(License, password, keyId)
                                            If Routines.DetailedErrors Then Trace.WriteLine("NOTIFY PROCEED W/ IMPORT.")
                                            MsgBox("", MsgBoxStyle.Information, "")
                                        Else
                                            If Routines.DetailedErrors Then Trace.WriteLine("")
                                            ' A valid key that still yields no file changes the
                                            ' message, removes any partial output, and the loop
                                            ' asks again.
                                            message = "" & Environment.NewLine & Environment.NewLine & ""

                                            ' Attempt to delete bad file so it doesn't disrupt import.
                                            Try
                                                File.Delete(decryptedFile)
                                            Catch ex As Exception
                                                If Routines.DetailedErrors Then Trace.WriteLine("INIT FAIL [" & ex.Message)
                                            End Try
                                        End If
                                    Else
                                        message = "" & Environment.NewLine & Environment.NewLine & ""
                                    End If
                                Else
                                    Return False
                                End If

                            Case MsgBoxResult.No
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                MsgBox("", MsgBoxStyle.Information, "")
                                Return False

                            Case Else ' MsgBoxResult.Cancel
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                Return False
                        End Select

                    End While

                ElseIf IsLocked And Not decrypted Then
                    ' In locked mode with no working candidate the import is refused whichever
                    ' button is pressed.
                    MsgBox("" & Application.ProductName & "", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "")
                    Return False
                End If

                '
                ' Check the values stored in the package.
                '
                Dim passwordVerified As Boolean = False
                Try
                    ' Errors anywhere in this block are reported by the Catch below but do not
                    ' stop the import; if this read throws, productId stays Nothing and the data
                    ' is later opened without it.
                    Routines.ReadLicenseValues(decryptedFile, productId, productName, fileVersion, passwordHash, ownerName)

                    If IsLocked Then
                        If Path.GetFileName(impFile).EndsWith("Struct.xml") OrElse _
                            Path.GetFileName(impFile).EndsWith("IdentityIU.xml") OrElse _
                            Path.GetFileName(impFile).EndsWith("IdentityAS.xml") Then
                            ' For these file names in locked mode, a productId that fails this
                            ' comparison deletes the decrypted file and refuses the import.
                            If productId <> "" Then
                                File.Delete(decryptedFile)
                                MsgBox("" & Application.ProductName & "" & Replace(McFileImport.Text, "", "") & "" & Replace(McFileNew.Text, "", "") & "", _
                                    MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "")
                                Return False
                            End If
                        End If
                    End If

                    ' With a String, "<> Nothing" compares against the empty string, so Nothing
                    ' and "" both mean the package has no owner password.
                    If passwordHash <> Nothing AndAlso passwordHash.Length > 0 Then
                        MsgBox("" & ownerName & "", MsgBoxStyle.Information)

                        Dim loginForm As New Login()
                        loginForm.Text = ownerName & ""
                        loginForm.Mode = Login.LoginMode.Password
                        If loginForm.ShowDialog(Me) = DialogResult.Cancel Then Return False

                        Dim code As Integer
                        ' The entry counts only if it parses as an Integer; it is halved by
                        ' integer division and hashed, and the hash's text must equal
                        ' passwordHash. Int32.GetHashCode returns the value itself, so entering
                        ' 1234 gives 617. A password accepted by IsMasterPassword also passes, and
                        ' passwordVerified is handed to OpenDocument.
                        Dim isCode As Boolean = Integer.TryParse(loginForm.Password, code)
                        Dim halfCode As Integer = CInt(code.ToString("")) \ 2
                        Dim hashCode As Integer = halfCode.GetHashCode()
                        If (isCode AndAlso hashCode.ToString("") = passwordHash) OrElse Routines.IsMasterPassword(loginForm.Password) Then
                            passwordVerified = True
                        Else
                            MsgBox("", MsgBoxStyle.Critical)
                            Return False
                        End If
                    End If

                    If productId <> License.SerialNumber Then
                    End If

                    If productName <> Application.ProductName Then
                    End If

                    If fileVersion <> Nothing AndAlso fileVersion <> Application.ProductVersion Then
                        ' The Version constructor throws on a malformed string, which lands in the
                        ' Catch below and is only reported.
                        Dim currentVersion As New Version(Application.ProductVersion)
                        Dim importVersion As New Version(fileVersion)
                        If importVersion IsNot Nothing AndAlso importVersion.Major <> currentVersion.Major Then
                        End If
                    End If

                Catch ex As Exception
                    ' Reporting through ShowError lets the import go on to extraction with
                    ' whatever values were read.
                    If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                    Routines.ShowError(ex, True, False, True)
                End Try

                '
                ' Empty the extraction folder.
                '
                If Directory.Exists(Routines.BackupFolder) Then
                    ' BackupFolder is emptied so extraction starts from nothing. If the first
                    ' delete fails, it is retried once after GC.Collect, which can finalize
                    ' leftover objects still holding handles; a second failure ends the import.
                    If Routines.DetailedErrors Then Routines.LogFolderContents(Routines.BackupFolder, "")
                    Try
                        Routines.ResetAttributes(Routines.BackupFolder)
                        Directory.Delete(Routines.BackupFolder, True)
                    Catch ex As Exception
                        If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                        Try
                            GC.Collect()
                            Routines.ResetAttributes(Routines.BackupFolder)
                            Directory.Delete(Routines.BackupFolder, True)
                        Catch ex2 As Exception
                            If Routines.DetailedErrors Then Trace.WriteLine("" & ex2.Message)
                            MsgBox("" & Routines.BackupFolder & "" & Environment.NewLine & Environment.NewLine & ex2.Message, MsgBoxStyle.Critical, "")
                            Return False
                        End Try
                    End Try
                End If

                '-----------------------------------'
                ' Set the final folder protections. '
                '-----------------------------------'
                If Routines.DetailedErrors Then Trace.WriteLine("Beginning Security Protocol for Folder")

                ' The three folders are created before their security is set, since
                ' UpdateFileFolderSecurity is given each path directly.
                Directory.CreateDirectory(Routines.BackupFolder)
                FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.BackupFolder, False, False)
                Directory.CreateDirectory(Routines.ConnectionString)
                FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.ConnectionString, False, False)
                Directory.CreateDirectory(Routines.DatabasePath)
                FileAndFolderSecurity.UpdateFileFolderSecurity(Routines.DatabasePath, False, False)

                If showPopup Then PopupProgress.MessagePopup(-1, "", "")

                If Routines.DetailedErrors Then Trace.WriteLine("Concluding Done")

                ' CreateArchiveWithRetry gets the decrypted file and BackupFolder; when it returns
                ' False the import ends with the last message below, and the decrypted file is
                ' removed by the inner Finally.
                If Routines.CreateArchiveWithRetry(decryptedFile, Routines.BackupFolder, Me) Then
                    If Routines.DetailedErrors Then Routines.LogFolderContents(Routines.BackupFolder, "")
                    If Routines.DetailedErrors Then Routines.LogFolderContents(Routines.ConnectionString, "")
                    If Routines.DetailedErrors Then Routines.LogFolderContents(Routines.DatabasePath, "")

                    Try
                        File.Delete(decryptedFile)
                    Catch ex As Exception
                        If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                    End Try

                    ' When decryption succeeded through a candidate, password still holds the
                    ' earlier default or a key the user entered; an empty one is replaced by the
                    ' default before the test open.
                    If password Is Nothing OrElse password.Length = 0 Then
                        password = Routines.GetDefaultPassword(Me)
                    End If

                    ' The extracted data is test-opened before the live folder is touched;
                    ' anything except TriState.False counts as valid, and the data set is disposed
                    ' at once because it serves only as a check.
                    Dim data As DataSet = Routines.OpenDataSet(License.IsTrial, Routines.BackupFolder, password, Nothing)
                    If data IsNot Nothing AndAlso Routines.IsDataSetValid(data) <> TriState.False Then
                        data.Dispose()
                        data = Nothing
                        If Routines.DetailedErrors Then Trace.WriteLine("")

                        If showPopup Then PopupProgress.MessagePopup(-1, "", "")

                        ' Save the present state before the data is replaced.
                        Dim state As Routines.EspressoState = Routines.GetEspressoState(Me)
                        ' The current state is saved to LogFilePath before ClearState empties the
                        ' form for the folder swap.
                        Routines.SaveState(state, Routines.LogFilePath)
                        state = Nothing
                        If Routines.DetailedErrors Then Trace.WriteLine("")

                        Routines.ResetAttributes(Routines.BackupFolder)
                        If Routines.DetailedErrors Then Trace.WriteLine("")

                        ClearState(True)

                        ' The Finally of this Try opens the data and shows the result message on
                        ' every exit from here, including the Return False paths after a failed
                        ' move, so openWhenDone reopens whatever sits at DefaultFilePath.
                        Try
                            ' Find a free name for the backup of the present data.
                            Dim attempt As Integer = 0
                            ' Each pass builds a name from autoRootPath without its last
                            ' character, adds the attempt number after the first pass, and deletes
                            ' a folder already there. The loop ends only when the name is free, so
                            ' a folder that can't be deleted pushes the search to the next number.
                            Do
                                backupPath = autoRootPath.Substring(0, autoRootPath.Length - 1) & ""
                                If attempt > 0 Then
                                    backupPath = String.Format("", backupPath, attempt)
                                End If
                                attempt = attempt + 1

                                Try
                                    If Directory.Exists(backupPath) Then
                                        If Routines.DetailedErrors Then Trace.WriteLine("")
                                        Routines.ResetAttributes(backupPath)
                                        If Routines.DetailedErrors Then Routines.LogFolderContents(backupPath, "")
                                        Directory.Delete(backupPath, True)
                                    End If
                                Catch ex As Exception
                                    If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                                End Try
                            Loop While Directory.Exists(backupPath)

                            ' Find a free name for the imported data.
                            attempt = 0
                            ' The same search runs for the folder that will hold the imported
                            ' data, pausing five seconds after a successful delete while still
                            ' pumping messages.
                            Do
                                Try
                                    newPath = autoRootPath.Substring(0, autoRootPath.Length - 1) & ""
                                    If attempt > 0 Then
                                        newPath = String.Format("", newPath, attempt)
                                    End If
                                    attempt = attempt + 1

                                    If Directory.Exists(newPath) Then
                                        If Routines.DetailedErrors Then Trace.WriteLine(newPath & "")
                                        Routines.ResetAttributes(newPath)
                                        If Routines.DetailedErrors Then Routines.LogFolderContents(newPath, "")
                                        Directory.Delete(newPath, True)
                                        If Routines.DetailedErrors Then Trace.WriteLine("")
                                        Application.DoEvents()
                                        Thread.Sleep(TimeSpan.FromSeconds(5))
                                    End If
                                Catch ex As Exception
                                    If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                                End Try
                            Loop While Directory.Exists(newPath)

                            If showPopup Then PopupProgress.MessagePopup(-1, "", "")

                            ' Move the imported data beside the present data, and the present data to its backup.
                            Try
                                ' Directory.Move fails if the destination exists and cannot cross
                                ' volumes, which is why free names under the same parent were
                                ' found first. Imported data moves beside the live folder, then
                                ' the live folder moves to backupPath.
                                Directory.Move(Routines.BackupFolder.Substring(0, Routines.BackupFolder.Length - 1), newPath)
                                If Routines.DetailedErrors Then Routines.LogFolderContents(newPath, "")

                                Routines.ResetAttributes(autoRootPath.Substring(0, autoRootPath.Length - 1))
                                Directory.Move(autoRootPath.Substring(0, autoRootPath.Length - 1), backupPath)
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                Application.DoEvents()
                                Thread.Sleep(TimeSpan.FromSeconds(5))
                                If Routines.DetailedErrors Then Routines.LogFolderContents(backupPath, "")
                            Catch ex As Exception
                                If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                                ' Clearing productId makes the Finally open the data without a
                                ' product id.
                                productId = Nothing
                                MsgBox("" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, "")

                                ' Put the present data back.
                                If Directory.Exists(backupPath) Then
                                    ' When the live folder still exists the first move failed and
                                    ' nothing needs restoring; otherwise the backup is moved back
                                    ' to the live path.
                                    If Routines.DetailedErrors Then Trace.WriteLine("")
                                    Try
                                        If Directory.Exists(autoRootPath.Substring(0, autoRootPath.Length - 1)) Then
                                            If Routines.DetailedErrors Then Trace.WriteLine("")
                                        Else
                                            Directory.Move(backupPath, autoRootPath.Substring(0, autoRootPath.Length - 1))
                                        End If
                                    Catch ex2 As Exception
                                        If Routines.DetailedErrors Then Trace.WriteLine("" & ex2.Message)
                                        MsgBox("" & autoRootPath & "" & autoRootPath.Substring(0, autoRootPath.Length - 1) & "" & Environment.NewLine & ex2.Message, MsgBoxStyle.Critical, "")
                                    End Try
                                End If

                                ' The Finally above still runs before this value is returned.
                                Return False
                            End Try

                            If Routines.DetailedErrors Then Trace.WriteLine("")

                            ' Move the imported data into place.
                            Try
                                If Routines.DetailedErrors Then Trace.WriteLine(String.Format("", newPath, autoRootPath.Substring(0, autoRootPath.Length - 1)))
                                ' This move is the commit point: only after it succeeds is
                                ' imported set True.
                                Directory.Move(newPath, autoRootPath.Substring(0, autoRootPath.Length - 1))
                                imported = True
                                If Routines.DetailedErrors Then Routines.LogFolderContents(autoRootPath, "")
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                Application.DoEvents()
                                Thread.Sleep(TimeSpan.FromSeconds(5))
                            Catch ex As Exception
                                ' Rollback deletes whatever sits at the live path and moves the
                                ' backup back; a failure here is only traced, so the old data may
                                ' remain at backupPath.
                                productId = Nothing
                                Try
                                    If Routines.DetailedErrors Then Trace.WriteLine("")
                                    If Directory.Exists(autoRootPath.Substring(0, autoRootPath.Length - 1)) Then
                                        If Routines.DetailedErrors Then Trace.WriteLine("")
                                        Routines.ResetAttributes(autoRootPath.Substring(0, autoRootPath.Length - 1))
                                        Routines.DeleteFolder(autoRootPath.Substring(0, autoRootPath.Length - 1))
                                    End If
                                    If Routines.DetailedErrors Then Trace.WriteLine("")
                                    Directory.Move(backupPath, autoRootPath.Substring(0, autoRootPath.Length - 1))
                                Catch ex2 As Exception
                                    If Routines.DetailedErrors Then Trace.WriteLine("" & ex2.Message)
                                End Try

                                Return False
                            End Try

                            ' Remove the backup of the old data.
                            Try
                                ' If this delete fails, the outer Finally tries again, because
                                ' imported is True by then.
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                Routines.ResetAttributes(backupPath)
                                Directory.Delete(backupPath, True)
                            Catch ex As Exception
                                If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                            End Try

                        Finally
                            ' The splash is first centered by the form, then placed by hand at the
                            ' center of the primary working area; for a 1040-pixel-high area and a
                            ' 300-pixel splash, Top = 520 - 150 = 370.
                            If openWhenDone Then
                                If Routines.DetailedErrors Then Trace.WriteLine("")
                                If showPopup Then PopupProgress.MessagePopup(-1, "", "")

                                Dim splash As New SplashScreen()
                                Try
                                    splash.StartPosition = FormStartPosition.CenterScreen
                                    splash.TopMost = False
                                    splash.Show()
                                    splash.StartPosition = FormStartPosition.Manual
                                    splash.Top = Screen.PrimaryScreen.WorkingArea.Height \ 2 - splash.Height \ 2
                                    splash.Left = Screen.PrimaryScreen.WorkingArea.Width \ 2 - splash.Width \ 2
                                    splash.Refresh()
                                    splash.TopMost = True
                                    splash.Message = ""

                                    ' The global folders follow autoRootPath so that OpenDocument,
                                    ' which is given DefaultFilePath, opens the folder just
                                    ' imported into.
                                    If Routines.DefaultFilePath <> autoRootPath Then
                                        Routines.DefaultFilePath = autoRootPath
                                        Routines.ImageFolder = Path.Combine(autoRootPath, "")
                                        Routines.TemplateFolder = Path.Combine(autoRootPath, "")
                                    End If

                                    ' Open the imported data.
                                    If productId <> Nothing AndAlso productId.Length > 0 Then
                                        ' A productId set to Nothing after a failed move, or never
                                        ' read, falls through to the branch passing Nothing; "<>
                                        ' Nothing" also treats an empty id as absent.
                                        Me.OpenDocument(Routines.DefaultFilePath, productId, splash, passwordVerified)
                                    Else
                                        Me.OpenDocument(Routines.DefaultFilePath, Nothing, splash, passwordVerified)
                                    End If
                                Catch ex As Exception
                                    If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                                    Routines.ShowError(ex, True, False, True)
                                    ' A failure to open makes the result False even though the
                                    ' folders have already been swapped.
                                    imported = False
                                Finally
                                    If splash IsNot Nothing Then
                                        splash.Close()
                                        splash.Dispose()
                                    End If
                                End Try
                            End If

                            ' And evaluates both sides, which is harmless here; LastImported is
                            ' stamped on the data set that is loaded after the open.
                            If imported And _dataSet IsNot Nothing Then
                                Routines.SetDataSetField(_dataSet, Routines.DataSetField.LastImported, Now)
                            End If

                            If imported Then
                                MsgBox("", MsgBoxStyle.Information, "")
                            Else
                                MsgBox("", MsgBoxStyle.Exclamation, "")
                            End If
                        End Try

                        ' Returning from inside the Try still runs the inner and outer Finally
                        ' blocks below.
                        Return imported
                    End If

                    If Routines.DetailedErrors Then Trace.WriteLine("")
                    MsgBox("", MsgBoxStyle.Critical, "")
                    Return False
                End If

                If Routines.DetailedErrors Then Trace.WriteLine("")
                MsgBox("", MsgBoxStyle.Critical, "")
                Return False

            Catch ex As Exception
                ' Exceptions not caught earlier, such as a decryption failure after keys were
                ' entered, end here and fall through to the final Return, where imported is still
                ' False unless the swap had committed.
                If Routines.DetailedErrors Then Trace.WriteLine("" & ex.Message)
                MsgBox("" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, "")
            Finally
                ' The folder is remembered even after a failure, as long as it still exists.
                If impFile IsNot Nothing AndAlso impFile.Length > 0 AndAlso Directory.Exists(New FileInfo(impFile).DirectoryName) Then
                    LastBackupFolder = New FileInfo(impFile).DirectoryName
                End If

                If showPopup Then
                    PopupProgress.ClosePopup("")
                    showPopup = False
                End If

                '
                ' Delete unwanted files
                '
                Try
                    ' The decrypted file is removed whatever the outcome, since it holds the
                    ' package in decrypted form.
                    If File.Exists(decryptedFile) Then File.Delete(decryptedFile)
                Catch ex As Exception
                    If Routines.DetailedErrors Then Trace.WriteLine("FORMIMPORT_DeleteFile: " & decryptedFile)
                End Try

                Try
                    ' BackupFolder without its last character is the extraction folder; after a
                    ' successful swap it has already been moved away, so this only cleans up
                    ' failed runs.
                    If Directory.Exists(Routines.BackupFolder.Substring(0, Routines.BackupFolder.Length - 1)) Then
                        Directory.Delete(Routines.BackupFolder.Substring(0, Routines.BackupFolder.Length - 1), True)
                    End If
                Catch ex As Exception
                    If Routines.DetailedErrors Then Trace.WriteLine("FORMIMPORT_DeleteFile: " & Routines.BackupFolder)
                End Try
            End Try

        Catch ex As Exception
            If Routines.DetailedErrors Then Trace.WriteLine("GREAT IMPORT FAIL [" & ex.Message)
            MsgBox("" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical, "")
        Finally
            Try
                ' The backup is removed only after a committed import, because after a failed
                ' rollback it may hold the only copy of the old data.
                If imported AndAlso Directory.Exists(backupPath) Then Routines.DeleteFolder(backupPath)
            Catch ex As Exception
                If Routines.DetailedErrors Then Trace.WriteLine("FORMIMPORT_DeleteFile: " & backupPath)
            End Try

            Try
                ' After a successful swap newPath has been moved away, so this only removes a
                ' staging folder left by a failure.
                If Directory.Exists(newPath) Then Routines.DeleteFolder(newPath)
            Catch ex As Exception
                If Routines.DetailedErrors Then Trace.WriteLine("FORMIMPORT_DeleteFile: " & newPath)
            End Try

            ' This restores the wait cursor set after the file dialog, on every exit from the
            ' method.
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try

        ' This is reached only after the inner Catch or outer Catch handled an exception, so it
        ' returns whatever imported held at that moment.
        Return imported
    End Function


#End Region
End Class
