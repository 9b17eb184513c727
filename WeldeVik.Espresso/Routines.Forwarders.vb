Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32
Imports Xheo.Licensing

''' <summary>
''' Members the program calls under other names, joined to the routine that does the job, and the
''' few that no piece held.
''' </summary>
Partial Friend Module Routines

    Friend ReadOnly cPathSeparator As String = Path.DirectorySeparatorChar.ToString()
    Friend ReadOnly vbFileSeparator As String = Path.PathSeparator.ToString()
    Friend ReadOnly RegisteredElements As New List(Of Object)
    Friend ReadOnly RegisteredStaticImages As New List(Of Object)

#Region "Start and session"
    ''' <summary>The Windows session ends: the main window closes as if the user closed it.</summary>
    Public Sub OnSessionEnding(ByVal sender As Object, ByVal e As SessionEndingEventArgs)
        Trace.WriteLine("Session ending: " & e.Reason.ToString())
        If MainForm IsNot Nothing AndAlso Not MainForm.IsDisposed Then MainForm.Close()
    End Sub

    Public Sub OnSessionEnded(ByVal sender As Object, ByVal e As SessionEndedEventArgs)
        Trace.Flush()
        Application.Exit()
    End Sub

    Public Sub HandleNoOp(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>The main window closes: the handlers Main registered are taken off again.</summary>
    Public Sub RegisterSessionEvents(ByVal sender As Object, ByVal e As CancelEventArgs)
        If e.Cancel Then Return
        RemoveHandler SystemEvents.SessionEnding, AddressOf OnSessionEnding
        RemoveHandler SystemEvents.SessionEnded, AddressOf OnSessionEnded
        RemoveHandler Application.ThreadExit, AddressOf HandleNoOp
        Trace.Flush()
    End Sub

    Public Sub StartProcessAsAdmin(ByVal fileName As String, ByVal arguments As String)
        Try
            Process.Start(New ProcessStartInfo(fileName, arguments) With {.Verb = "runas", .UseShellExecute = True})
        Catch ex As Exception
            Trace.TraceError("Start as administrator failed: " & ex.Message)
        End Try
    End Sub

    Public Function CopyDataFiles(ByVal restoreBackup As Boolean, Optional ByVal replacement As String = Nothing) As CopyStatus
        Return UpdateProfileFile(restoreBackup, replacement)
    End Function

    ''' <summary>Edits the data file's settings in a grid; OK saves them.</summary>
    Public Sub EditOptions(ByRef ds As DataSet)
        If ds Is Nothing OrElse Not ds.Tables.Contains("Settings") Then Return
        Using form As New Form With {.Text = Application.ProductName, .ClientSize = New Size(480, 360), .StartPosition = FormStartPosition.CenterScreen}
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = ds.Tables("Settings"), .AllowUserToAddRows = False}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            form.Controls.AddRange(New Control() {grid, ok})
            form.AcceptButton = ok
            If form.ShowDialog() = DialogResult.OK Then SaveDataSet(ds) Else ds.RejectChanges()
        End Using
    End Sub

    Public Function GetAssemblyIcon(ByVal asm As Assembly) As Icon
        Try
            Return Icon.ExtractAssociatedIcon(asm.Location)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub TransferLicenseKey(ByRef license As ExtendedLicense, ByVal primaryValue As String, ByVal secondaryValue As String)
        UpdateLicenseValues(license, primaryValue, secondaryValue)
    End Sub

    Public Sub SaveLicenseKeys(ByVal license As ExtendedLicense, ByVal key As String, ByVal keyId As String)
        UpdateLicenseValues(license, key, keyId)
    End Sub

    Public Function ReadUpdateInfo(ByVal path As String) As LicenseValuesCollection
        Return LoadArchiveLicense(path)
    End Function
#End Region

#Region "Data file"
    Public Function ReadDataSet(ByVal fileName As String, ByVal password As String) As DataSet
        Return LoadEncryptedDataSet(fileName, password)
    End Function

    Public Function GetDataSetState(ByVal ds As DataSet) As TriState
        Return GetStorageMode(ds)
    End Function

    Public Function IsDataSetValid(ByVal ds As DataSet) As TriState
        Return GetStorageMode(ds)
    End Function

    Public Function GetDataSetVersion(ByVal ds As DataSet) As Version
        Return GetSchemaVersion(ds)
    End Function

    Public Sub CommitDataSet(ByVal ds As DataSet)
        SaveDataSet(ds)
    End Sub

    Public Sub PersistDataSet(ByVal ds As DataSet)
        SaveDataSet(ds)
    End Sub

    Public Function AddFieldsTable(ByVal ds As DataSet) As DataTable
        Return CreateFieldTable(ds)
    End Function

    Public Function AddDocumentsTable(ByVal ds As DataSet) As DataTable
        Return CreateDocumentsTable(ds)
    End Function

    Public Function AddPinSourceTable(ByVal ds As DataSet) As DataTable
        Return CreatePinSourceTable(ds)
    End Function

    Public Function AddSettingsTable(ByVal ds As DataSet) As DataTable
        Return If(ds.Tables.Contains("Settings"), ds.Tables("Settings"), CreateSettingsTable(ds))
    End Function

    Public Function AddUsersTable(ByVal ds As DataSet) As DataTable
        Return If(ds.Tables.Contains("Users"), ds.Tables("Users"), CreateUsersTable(ds))
    End Function

    Public Function AddFieldLinksTable(ByVal ds As DataSet) As DataTable
        Return If(ds.Tables.Contains("FieldLinks"), ds.Tables("FieldLinks"), CreateFieldLinksTable(ds))
    End Function

    Public Function GetDataSetValue(ByVal ds As DataSet, ByVal field As DataSetField) As Object
        Return GetTypedSettingValue(ds, field)
    End Function

    Public Function GetDataSetField(ByVal ds As DataSet, ByVal field As DataSetField) As Object
        Return GetTypedSettingValue(ds, field)
    End Function

    Public Function GetOptionValue(ByVal ds As DataSet, ByVal field As DataSetField) As Object
        Return GetTypedSettingValue(ds, field)
    End Function

    Public Function ReadSetting(ByVal ds As DataSet, Optional ByVal field As DataSetField = DataSetField.EspressoVersion) As Object
        Return GetTypedSettingValue(ds, field)
    End Function

    Public Function SetDataSetValue(ByVal ds As DataSet, ByVal field As DataSetField, ByVal value As Object) As Boolean
        Return SetSettingValue(ds, field, value)
    End Function

    Public Function SetDataSetField(ByVal ds As DataSet, ByVal field As DataSetField, ByVal value As Object) As Boolean
        Return SetSettingValue(ds, field, value)
    End Function

    Public Function WriteSetting(ByVal ds As DataSet, ByVal field As DataSetField, ByVal value As Object) As Boolean
        Return SetSettingValue(ds, field, value)
    End Function

    Public Function ImageFieldValue(ByVal fileName As String, ByVal bounds As RectangleF) As String
        Return SerializeBounds(fileName, bounds)
    End Function

    Public Function GetBoundsFileName(ByVal text As String) As String
        Return ExtractTitle(text)
    End Function

    Public Function GetTemplateNames(ByVal includeIdCards As Boolean, ByVal includeLargeCards As Boolean) As ArrayList
        Return GetCardFiles(includeIdCards, includeLargeCards)
    End Function

    Public Sub RegisterElement(ByVal element As Object)
        RegisteredElements.Add(element)
    End Sub

    Public Sub RegisterStaticImage(ByVal element As Object)
        RegisteredStaticImages.Add(element)
    End Sub
#End Region

#Region "Users and passwords"
    Public Function IsPassword(ByVal ds As DataSet, ByVal target As Role) As Boolean
        Return HasRoleAccess(ds, target)
    End Function

    Public Function HasPassword(ByVal ds As DataSet, ByVal target As Role) As Boolean
        Return HasRoleAccess(ds, target)
    End Function

    Public Function HasRole(ByVal ds As DataSet, ByVal target As Role) As Boolean
        Return HasRoleAccess(ds, target)
    End Function

    Public Function UsrTarget(ByVal ds As DataSet, ByVal userName As String, ByVal password As String) As Role
        Return GetUserRole(ds, userName, password)
    End Function

    Public Function ChangePwd(ByVal ds As DataSet, ByVal userName As String, ByVal password As String, ByVal userRole As Role) As Boolean
        Return SaveUserRecord(ds, userName, password, userRole)
    End Function

    Public Function GetPassword(ByVal ds As DataSet, ByVal userName As String) As String
        Return GetUserIdentity(ds, userName)
    End Function

    Public Function GetRolePassword(ByVal ds As DataSet, ByVal userName As String) As String
        Return GetUserIdentity(ds, userName)
    End Function

    Public Function IsSupervisorPassword(ByVal password As String) As Boolean
        Return MatchesStoredHash(password)
    End Function

    Public Function IsMasterPassword(ByVal password As String) As Boolean
        Return MatchesStoredHash(password)
    End Function

    Public Function GetDefaultPassword(ByVal form As EspressoForm) As String
        Return form.DataPassword
    End Function

    ''' <summary>Asks for a password (twice when confirm is set); value stays Nothing on cancel or mismatch.</summary>
    Public Sub RequestPassword(ByRef value As String, ByRef hint As String, ByVal prompt As String, ByVal confirm As Boolean)
        Dim first As String = InputBox(prompt, Application.ProductName)
        If first.Length = 0 OrElse (confirm AndAlso InputBox(prompt, Application.ProductName) <> first) Then
            value = Nothing
        Else
            value = first
        End If
    End Sub

    Public Sub RequestKeys(ByRef key As String, ByRef keyId As String, ByVal prompt As String, ByVal confirm As Boolean)
        RequestPassword(key, keyId, prompt, confirm)
    End Sub
#End Region

#Region "Crypto"
    ''' <summary>Derives the data file's key and IV texts from a password; Nothing or "" keeps the defaults.</summary>
    Public Sub GetEncryptionKeys(ByVal password As String, ByRef key As String, ByRef iv As String)
        If String.IsNullOrEmpty(password) Then Return
        Dim crypto As New ISICrypto()
        key = crypto.Create256bitKeyFromPassword(password)
        iv = crypto.Create256bitKeyFromPassword(key)
    End Sub

    Public Sub EncryptFile(ByVal password As String, ByRef key As String, ByRef iv As String)
        GetEncryptionKeys(password, key, iv)
    End Sub

    Friend Function DeriveKeyBytes(ByVal text As String, ByVal length As Integer, ByVal encoding As Encoding) As Byte()
        Return ISICrypto.FitBytesToLength(text, length, encoding)
    End Function

    Friend Function ObscureString(ByVal text As String, ByVal length As Integer, ByVal encoding As Encoding) As Byte()
        Return ISICrypto.FitBytesToLength(text, length, encoding)
    End Function

    Friend Sub CryptFile(ByVal input As Stream, ByVal output As Stream, ByVal key As Byte(), ByVal iv As Byte(), ByVal mode As ISICrypto.CryptoMode)
        ISICrypto.ProcessStreams(input, output, key, iv, mode)
    End Sub

    Friend Sub CryptStream(ByVal input As Stream, ByVal output As Stream, ByVal key As Byte(), ByVal iv As Byte(), ByVal mode As ISICrypto.CryptoMode)
        ISICrypto.ProcessStreams(input, output, key, iv, mode)
    End Sub
#End Region

#Region "Files, log and popup"
    Public Sub EraseFile(ByVal fileName As String)
        DeleteFileOrFolder(fileName)
    End Sub

    Public Sub DeleteFolder(ByVal folder As String)
        DeleteFileOrFolder(folder)
    End Sub

    Public Function MoveFiles(ByVal sourcePath As String, ByVal targetPath As String) As Boolean
        Return MoveFileWithRetry(sourcePath, targetPath, True, TimeSpan.FromSeconds(5))
    End Function

    ''' <summary>Clears read-only and other attributes below folder so it can be deleted.</summary>
    Public Sub ResetAttributes(ByVal folder As String)
        For Each fileName As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
            File.SetAttributes(fileName, FileAttributes.Normal)
        Next
    End Sub

    Public Sub LogFolderContents(ByVal folder As String, ByVal prefix As String)
        If Not Directory.Exists(folder) Then Return
        For Each fileName As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
            Trace.WriteLine(prefix & fileName)
        Next
    End Sub

    Public Sub Ml(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    Public Sub LogStart(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    Public Function CreateOpenFileDialog(ByVal owner As Form) As OpenFileDialog
        Return New OpenFileDialog With {.CheckFileExists = True, .RestoreDirectory = True}
    End Function

    Public Function OpenPopup(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As PopupProgress.ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return PopupProgress.ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function

    Public Function ShowPopup(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As PopupProgress.ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return PopupProgress.ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function

    Public Function UpdateStandardPopup(ByVal value As Integer, ByVal message As String, Optional ByVal detail As String = "") As Boolean
        Return PopupProgress.UpdateProgress(value, message, detail)
    End Function

    Public Sub CloseStandardPopup(ByVal message As String)
        PopupProgress.CloseProgress(message)
    End Sub
#End Region

#Region "Main window"
    ''' <summary>The window's place and size, as SaveState keeps them.</summary>
    Public Function GetEspressoState(ByVal form As Form) As EspressoState
        Dim state As New EspressoState()
        state.Maximized = form.WindowState = FormWindowState.Maximized
        Dim bounds As Rectangle = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
        state.EspressoLocation = bounds.Location
        state.EspressoSize = bounds.Size
        Return state
    End Function

    ''' <summary>Card type descriptions are looked up by name: the placeholder "[name]".</summary>
    Public Function GetCardTypeDescription(ByVal type As WeldeVik.Controls.CardType) As String
        Return "[" & type.ToString() & "]"
    End Function

    ''' <summary>The main window's record counter: rows in the record grid and rows in the card-holder table of ds.</summary>
    Public Sub RefreshTextOfCounterInfo(ByVal ds As DataSet)
        If MainForm Is Nothing OrElse ds Is Nothing OrElse Not ds.Tables.Contains(Host.NativeIntFactory.GetString(203)) Then Return
        MainForm.LblCardHolderCount.Text = String.Format(Host.NativeIntFactory.GetString(809), MainForm.GrdAllCardHolders.DataRows.Count, ds.Tables(Host.NativeIntFactory.GetString(203)).Rows.Count)
    End Sub
#End Region

End Module
