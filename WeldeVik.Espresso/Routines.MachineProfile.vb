' Keeps license values and machine-profile files in step with the local machine, and handles
' application-wide errors. License values are refreshed from user, computer, product and folder
' data, and the license file is saved only when its text changes. The machine profile is restored
' from a backup in the common folder and its placeholder token replaced; GetActiveProfile later
' reads the substituted value and caches it in ActiveProfile. Thread and domain exception handlers
' both pass through one routine that filters known cases, reports and logs the rest, and exits on
' license failures.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Microsoft.Win32
Imports Xheo.Licensing
Imports WeldeVik.Espresso.Host

Partial Module Routines

    ''' <summary>
    ''' Each license value is compared first and written only when it differs, so an unchanged
    ''' license is left untouched. Any exception is swallowed, so assignments made before the
    ''' failure stay applied and the caller gets no signal.
    ''' </summary>
    Public Sub UpdateLicenseValues(ByRef license As ExtendedLicense, ByVal primaryValue As String, ByVal secondaryValue As String)
        Dim folder As String
        Try
            If license.Values(NativeIntFactory.GetString(1872)) <> ModuleHandleSet.GetUserName(AppEnvironment.GetUser()) Then license.Values(NativeIntFactory.GetString(1872)) = ModuleHandleSet.GetUserName(AppEnvironment.GetUser())
            If license.Values(NativeIntFactory.GetString(1873)) <> ModuleHandleSet.GetComputerName(MachineInfo.GetComputer()) Then license.Values(NativeIntFactory.GetString(1873)) = ModuleHandleSet.GetComputerName(MachineInfo.GetComputer())
            If license.Values(NativeIntFactory.GetString(1874)) <> ModuleHandleSet.GetProductName(ProductInfo.GetProduct()) Then license.Values(NativeIntFactory.GetString(1874)) = ModuleHandleSet.GetProductName(ProductInfo.GetProduct())
            folder = AppEnvironment.GetDownloadFolder()
            ' The download folder is written only when it is non-empty, so an unavailable folder
            ' never blanks a stored value.
            If license.Values(NativeIntFactory.GetString(1875)) <> folder AndAlso Not String.IsNullOrEmpty(folder) Then
                license.Values(NativeIntFactory.GetString(1875)) = folder
            End If
            ' In VB a String compared with Nothing is compared as an empty string, so both null
            ' and "" skip the write and keep the stored value.
            If primaryValue <> Nothing AndAlso Len(primaryValue) > 0 AndAlso license.Values(NativeIntFactory.GetString(1432)) <> primaryValue Then
                license.Values(NativeIntFactory.GetString(1432)) = primaryValue
            End If
            If secondaryValue <> Nothing AndAlso Len(secondaryValue) > 0 AndAlso license.Values(NativeIntFactory.GetString(98)) <> secondaryValue Then
                license.Values(NativeIntFactory.GetString(98)) = secondaryValue
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Builds one sorted, joined string of matching entries, read from subkeys of a LocalMachine
    ''' key whose names match a Like pattern. If anything in the registry pass throws, the result
    ''' comes instead from directory names under the Windows folder that match the same pattern.
    ''' With no matches it returns an empty string.
    ''' </summary>
    Private Function CollectInstalledEntries() As String

        Dim entries() As String
        Dim found As New List(Of String)()
        Dim baseKey, subKey As RegistryKey
        Dim hasNamedEntries As Boolean
        Dim entryText As String
        Dim folder As String
        Try
            baseKey = Registry.LocalMachine.OpenSubKey(NativeIntFactory.GetString(1876), False)

            If baseKey IsNot Nothing Then
                For Each keyName As String In baseKey.GetSubKeyNames()
                    If keyName Like NativeIntFactory.GetString(1877) Then
                        subKey = baseKey.OpenSubKey(keyName, False)
                        ' Reset for each subkey and set even when a named child yields no text, so
                        ' the subkey's own values are read only when neither named child exists.
                        hasNamedEntries = False
                        For Each childName As String In subKey.GetSubKeyNames()
                            If childName = NativeIntFactory.GetString(1878) OrElse childName = NativeIntFactory.GetString(1879) Then
                                Using childKey As RegistryKey = subKey.OpenSubKey(childName, False)
                                    entryText = ReadRegistryEntry(childKey)
                                End Using
                                If Not String.IsNullOrEmpty(entryText) Then
                                    ' Each child entry is formatted together with the child key's
                                    ' name, so entries from the two named children stay
                                    ' distinguishable.
                                    found.Add(String.Format(NativeIntFactory.GetString(1880), entryText, childName))
                                End If
                                hasNamedEntries = True
                            End If
                        Next

                        If Not hasNamedEntries Then
                            entryText = ReadRegistryEntry(subKey)
                            If Not String.IsNullOrEmpty(entryText) Then
                                found.Add(NativeIntFactory.GetString(1881) & entryText)
                            End If
                        End If
                        subKey.Close()
                    End If
                Next
                baseKey.Close()
            End If
        Catch ex As Exception
            ' Registry results gathered before the failure are discarded, so the two sources are
            ' never mixed. An exception thrown in this fallback escapes the function.
            found.Clear()
            ' Takes the parent of the System folder, e.g. C:\Windows for C:\Windows\System32, and
            ' appends a looked-up suffix.
            folder = Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.System)).FullName & NativeIntFactory.GetString(1882)

            For Each entry As String In Directory.GetDirectories(folder)
                ' Reduced to the leaf name so the Like pattern is tested against the folder name
                ' alone, as with registry key names.
                entry = New DirectoryInfo(entry).Name
                If entry Like NativeIntFactory.GetString(1877) Then
                    found.Add(entry)
                End If
            Next
        End Try

        entries = found.ToArray()
        ' Sorting with the default comparer makes the joined result independent of registry or
        ' directory enumeration order.
        Array.Sort(entries)

        Return String.Join(NativeIntFactory.GetString(802), entries)

    End Function

    ''' <summary>
    ''' Scans a key's values: one value supplies the text, a second supplies a numeric version, and
    ''' a third equal to 0 makes the result Nothing. The zero flag wins in either value order,
    ''' because it clears any text already read and stops the scan.
    ''' </summary>
    Private Function ReadRegistryEntry(ByVal key As RegistryKey) As String
        Dim versionText As String
        Dim value As Object = Nothing
        versionText = Nothing
        Dim text As String
        For Each valueName As String In key.GetValueNames()
            If valueName = NativeIntFactory.GetString(1883) Then
                value = key.GetValue(valueName)
            ElseIf valueName = NativeIntFactory.GetString(1884) Then
                ' Only positive numbers are kept; 0 or less leaves versionText empty, so the plain
                ' text is returned. A non-numeric value makes CInt throw.
                If CInt(key.GetValue(valueName)) > 0 Then versionText = CInt(key.GetValue(valueName)).ToString()
            ElseIf valueName = NativeIntFactory.GetString(1885) AndAlso CInt(key.GetValue(valueName)) = 0 Then
                value = Nothing
                Exit For
            End If
        Next
        If TypeOf value Is String Then
            ' Keeps the text before the first occurrence of a marker, e.g. "abc" from "abc" +
            ' marker + "def". The marker must be present: IndexOf returns -1 otherwise and
            ' Substring throws.
            text = CStr(value).Substring(0, CStr(value).IndexOf(NativeIntFactory.GetString(260), StringComparison.InvariantCulture))
            If Not String.IsNullOrEmpty(versionText) Then
                ' With a positive version, e.g. 3, the text and "3" are combined through a
                ' looked-up format string.
                Return String.Format(NativeIntFactory.GetString(1886), text, versionText)
            End If
            Return text
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Outputs come only through the ByRef serialNumber and licenseHolder arguments; result is
    ''' never assigned, so the function returns Nothing.
    ''' </summary>
    Public Function ImportPreviousSerial(ByRef serialNumber As String, ByRef licenseHolder As String, Optional ByVal message As String = "If you previously used EspressoID or EspressoID Mocha on this machine you must import your old serial number to keep using the data.", Optional ByVal skipPrompt As Boolean = False) As String
        ' The default message has no {0}-{2} placeholders, so formatting leaves it unchanged; a
        ' caller-supplied message may use all three.
        message = String.Format(message, AppEnvironment.GetProductName(), AppEnvironment.GetProductName(), NativeIntFactory.GetString(1887))
        Dim result As String = Nothing
        ' skipPrompt short-circuits the OrElse, so no message box is shown and the dialog opens
        ' directly.
        If skipPrompt OrElse MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, NativeIntFactory.GetString(1888)) = MsgBoxResult.Yes Then
            Dim transferForm As New TransferDBForm()
            If transferForm.ShowDialog() = DialogResult.OK Then
                If Directory.Exists(transferForm.SelectedPath) Then
                    Dim serialPath As String = transferForm.SelectedPath
                    ' Ensures a trailing separator before the serial file name is appended.
                    If Not serialPath.EndsWith(NativeIntFactory.GetString(735)) Then
                        serialPath = serialPath & NativeIntFactory.GetString(735)
                    End If
                    serialPath = serialPath & NativeIntFactory.GetString(1428)
                    If StringChecks.IsLicenseFile(serialPath) Then
                        ReadLicenseInfo(serialPath, serialNumber, licenseHolder)
                    ElseIf StringChecks.IsLicenseFile(serialPath & NativeIntFactory.GetString(1785)) Then
                        ReadLicenseInfo(serialPath & NativeIntFactory.GetString(1785), serialNumber, licenseHolder)
                    Else
                        Dim folder As String = New FileInfo(serialPath).DirectoryName
                        ' Every matching license file is read in turn, so the last valid one
                        ' overwrites the ByRef outputs.
                        For Each candidate As String In Directory.GetFiles(folder, NativeIntFactory.GetString(96))
                            If StringChecks.IsLicenseFile(candidate) Then
                                ReadLicenseInfo(candidate, serialNumber, licenseHolder)
                            End If
                        Next
                    End If
                ElseIf Len(transferForm.SelectedPath) > 0 Then
                    serialNumber = FormatLicenseKey(transferForm.SelectedPath, New Version(1, 0, 0, 0))
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Saves the license file only when holder or details actually change the license text; a null
    ''' holder is stored as "", while null details leave the stored details as they are.
    ''' </summary>
    Public Sub SetLicenseHolder(ByVal license As ExtendedLicense, ByVal holder As String, ByVal details As String)
        Dim before As String = ModuleHandleSet.GetLicenseText(license)
        If holder IsNot Nothing Then
            license.Values(NativeIntFactory.GetString(1396)) = holder
        Else
            license.Values(NativeIntFactory.GetString(1396)) = ""
        End If
        If details IsNot Nothing Then
            license.Values(NativeIntFactory.GetString(1871)) = details
        End If
        ' Save failures, access denial included, are swallowed, so the in-memory values change
        ' even when the file cannot be written.
        If ModuleHandleSet.GetLicenseText(license) <> before Then
            Try
                ComponentServices.SaveLicenseFile(LicenseFiles.GetLicenseFile(license))
            Catch ex As UnauthorizedAccessException
            Catch ex As Exception
            End Try
        End If
    End Sub

    Friend Function GetConfigFilePath() As String
        ' Plain concatenation, so no separator is inserted between the data folder and the suffix.
        Return AppEnvironment.GetDataFolder() & NativeIntFactory.GetString(1889)
    End Function

    ''' <summary>
    ''' Restores or creates the profile from its backup, then replaces every occurrence of a
    ''' placeholder token with the replacement or DefaultReplacement. Returns Success after
    ''' rewriting, NoChanges when the token is absent, BadCurrentMachineConfig when a restore is
    ''' asked for without a backup, and FatalError on any exception, e.g. when neither profile nor
    ''' backup exists.
    ''' </summary>
    Friend Function UpdateProfileFile(ByVal restoreBackup As Boolean, Optional ByVal replacement As String = Nothing) As CopyStatus
        Try
            Dim profilePath As String = AppEnvironment.GetProfilePath()
            Dim backupPath As String = Path.Combine(AppEnvironment.GetCommonFolder(), Path.GetFileName(profilePath) & NativeIntFactory.GetString(1890))

            If File.Exists(profilePath) Then
                ' The profile is deleted only after the backup is confirmed, so a restore without
                ' a backup leaves the current file in place.
                If restoreBackup Then
                    If Not File.Exists(backupPath) Then
                        Return CopyStatus.BadCurrentMachineConfig
                    End If
                    File.Delete(profilePath)
                End If
            End If
            ' Copies without overwrite, and only when the profile is absent.
            If Not File.Exists(profilePath) AndAlso File.Exists(backupPath) Then File.Copy(backupPath, profilePath)

            Dim reader As StreamReader = New StreamReader(profilePath)
            Dim content As String
            Try
                content = reader.ReadToEnd
                reader.Close()
            Finally
                If Not reader Is Nothing Then
                    CType(reader, IDisposable).Dispose()
                End If
            End Try

            Dim text As String = DefaultReplacement
            If Not String.IsNullOrEmpty(replacement) Then text = replacement

            ' InStr is 1-based and returns 0 when the token is absent, so the file is rewritten
            ' only if the token occurs.
            If InStr(content, NativeIntFactory.GetString(1891)) > 0 Then
                content = Replace(content, NativeIntFactory.GetString(1891), text)

                ' Truncate empties the existing file before writing, and FileShare.None keeps
                ' other openers out during the rewrite.
                Dim profileStream As New FileStream(profilePath, FileMode.Truncate, FileAccess.Write, FileShare.None)
                Try
                    Dim writer As New StreamWriter(CType(profileStream, Stream))
                    Try
                        writer.Write(content)
                    Finally
                        If Not writer Is Nothing Then
                            CType(writer, IDisposable).Dispose()
                        End If
                    End Try
                Finally
                    If Not profileStream Is Nothing Then CType(profileStream, IDisposable).Dispose()
                End Try

                Return CopyStatus.Success
            Else
                Return CopyStatus.NoChanges
            End If
        Catch ex As Exception
            Return CopyStatus.FatalError
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the target, or for a new file its existing parent folder, can be written. It
    ''' fails when the ACL cannot be read, when any rule, inherited ones included, is not an Allow
    ''' rule, or when the FileIOPermission is not granted.
    ''' </summary>
    Friend Function CanWriteTo(ByVal target As String) As Boolean
        If Not File.Exists(target) AndAlso Not Directory.Exists(target) AndAlso Directory.Exists(Path.GetDirectoryName(target)) Then
            target = Path.GetDirectoryName(target)
        End If
        Dim permission As FileIOPermission
        Dim rules As AuthorizationRuleCollection
        Try
            rules = AccessPaths.GetAccessControl(target).GetAccessRules(True, True, GetType(NTAccount))
        Catch ex As Exception
            Return False
        End Try

        For Each rule As FileSystemAccessRule In rules
            ' A single non-Allow rule for any account makes the whole check fail.
            If rule.AccessControlType = AccessControlType.Deny OrElse rule.AccessControlType <> AccessControlType.Allow Then
                Return False
            End If
        Next

        permission = New FileIOPermission(FileIOPermissionAccess.Write, target)
        If Not PermissionChecks.IsGranted(permission) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The SID string test returns True without a role check; otherwise membership of
    ''' BUILTIN\Administrators decides. Under UAC a non-elevated token carries that group as
    ''' deny-only, so IsInRole then returns False.
    ''' </summary>
    Friend Function IsAdministrator() As Boolean
        Dim adminSid As SecurityIdentifier
        Dim userSid As SecurityIdentifier = WindowsIdentity.GetCurrent().User
        If userSid.Value.StartsWith(NativeIntFactory.GetString(1892)) AndAlso userSid.Value.EndsWith(NativeIntFactory.GetString(1893)) Then
            Return True
        End If
        adminSid = New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(adminSid)
    End Function

    ''' <summary>
    ''' Copies the serial file from the common folder when it is missing; otherwise replaces it when
    ''' the running assembly version falls outside the range in its XML. If neither file exists,
    ''' XmlDocument.Load throws.
    ''' </summary>
    Private Sub EnsureSerialFile()
        If DetailedErrors OrElse VerboseLogging Then Trace.TraceInformation(NativeIntFactory.GetString(1894))

        Dim source As String
        Dim folder As String = AppEnvironment.GetSerialFolder()
        Dim target As String = Path.Combine(folder, NativeIntFactory.GetString(1428))
        source = Path.Combine(AppEnvironment.GetCommonFolder(), NativeIntFactory.GetString(1895))

        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)

        If Not File.Exists(target) AndAlso File.Exists(source) Then
            Trace.TraceInformation(NativeIntFactory.GetString(1896))
            File.Copy(source, target)
        Else
            If DetailedErrors OrElse VerboseLogging Then Trace.TraceInformation(NativeIntFactory.GetString(1897))
            Dim document As New XmlDocument
            document.Load(target)
            Dim node As XmlNode = document.SelectSingleNode(NativeIntFactory.GetString(1898))
            ' Kept only when the second attribute is less than or equal to the version and the
            ' version is less than or equal to the first attribute; e.g. with 2.0 and 2.4, version
            ' 2.5 or 1.9 triggers replacement, while 2.2 keeps the file.
            If Assembly.GetExecutingAssembly().GetName().Version.CompareTo(New Version(node.Attributes(NativeIntFactory.GetString(1899)).Value)) > 0 OrElse
               Assembly.GetExecutingAssembly().GetName().Version.CompareTo(New Version(node.Attributes(NativeIntFactory.GetString(1900)).Value)) < 0 Then
                Trace.TraceWarning(NativeIntFactory.GetString(1901))
                File.Copy(source, target, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached ActiveProfile, or reads the profile XML and caches the attribute only
    ''' when it no longer holds the placeholder token that UpdateProfileFile substitutes. Nothing is
    ''' not cached, so failed calls reread the file next time. A missing node or attribute throws.
    ''' </summary>
    Private Function GetActiveProfile() As String
        If String.IsNullOrEmpty(ActiveProfile) Then
            Dim profilePath As String = AppEnvironment.GetProfilePath()
            If File.Exists(profilePath) Then
                Dim document As New XmlDocument
                document.Load(profilePath)
                Dim attribute As XmlAttribute
                Dim node As XmlNode = document.SelectSingleNode(NativeIntFactory.GetString(1902))
                attribute = node.Attributes(NativeIntFactory.GetString(1903))
                If attribute.Value <> NativeIntFactory.GetString(1891) Then
                    Trace.TraceInformation(NativeIntFactory.GetString(1904) & attribute.Value)
                    ActiveProfile = attribute.Value
                    Return attribute.Value
                Else
                    Trace.TraceWarning(NativeIntFactory.GetString(1905))
                End If
            Else
                Trace.TraceWarning(NativeIntFactory.GetString(1906))
            End If
            Return Nothing
        Else
            Return ActiveProfile
        End If
    End Function

    Private Sub ShowMessage(ByVal text As String)
        MsgBox(text)
    End Sub

    ''' <summary>
    ''' Both handlers route to HandleException, so UI-thread and domain-wide failures get the same
    ''' treatment.
    ''' </summary>
    Public Sub OnThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        HandleException(e.Exception)
    End Sub

    Public Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        HandleException(DirectCast(e.ExceptionObject, Exception))
    End Sub

    ''' <summary>
    ''' Known failures show a fixed message or end silently without logging; the rest are shown
    ''' through ShowError, written to Trace when DetailedErrors is set, and end the application on a
    ''' LicenseException.
    ''' </summary>
    Private Sub HandleException(ByVal ex As Exception)
        Dim writer As StreamWriter = Nothing

        If TypeOf ex Is Win32Exception Then
            If ex.Message.StartsWith(NativeIntFactory.GetString(1907)) Then
                MessageBox.Show(NativeIntFactory.GetString(1908), NativeIntFactory.GetString(1909), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            ElseIf DirectCast(ex, Win32Exception).NativeErrorCode = 1223 Then
                Exit Sub
            ElseIf DirectCast(ex, Win32Exception).NativeErrorCode = 1722 Then
                MessageBox.Show(NativeIntFactory.GetString(1910), NativeIntFactory.GetString(1909), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        ElseIf TypeOf ex Is System.Drawing.Printing.InvalidPrinterException Then
            If ex.Message.EndsWith(NativeIntFactory.GetString(1911)) OrElse ex.Message.EndsWith(NativeIntFactory.GetString(1912)) Then
                MessageBox.Show(NativeIntFactory.GetString(1913), NativeIntFactory.GetString(1909), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        ElseIf ex.Message.StartsWith(NativeIntFactory.GetString(1914)) Then
            MessageBox.Show(NativeIntFactory.GetString(1915), NativeIntFactory.GetString(1909), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The third ShowError argument is True only when no usable main form exists.
        If Not MainForm Is Nothing AndAlso Not MainForm.IsDisposed Then
            ShowError(ex, True, False, True)
        Else
            ShowError(ex, True, True, True)
        End If

        Try
            If DetailedErrors Then
                Dim hasTextListener As Boolean = False
                ' A separate log file is written only when no TextWriterTraceListener is
                ' registered, so Trace output alone would not reach a text file.
                For Each listener As TraceListener In Trace.Listeners
                    If TypeOf listener Is TextWriterTraceListener Then
                        hasTextListener = True
                        Exit For
                    End If
                Next
                Trace.WriteLine(NativeIntFactory.GetString(1916))
                With Date.Now
                    Trace.WriteLine(.ToString)
                End With
                Trace.WriteLine(BuildErrorReport(ex, True, False))
                If Not hasTextListener Then
                    ' Opened in append mode, so reports accumulate across failures.
                    writer = New StreamWriter(LogFilePath & NativeIntFactory.GetString(1805), True)
                    writer.WriteLine(NativeIntFactory.GetString(1916))
                    writer.WriteLine(Date.Now.ToString)
                    writer.WriteLine(BuildErrorReport(ex, True, False))
                End If
            End If
        Catch
        Finally
            ' The writer is flushed and closed even when building the report failed, and close
            ' errors are ignored so the handler itself never throws from here.
            If Not writer Is Nothing Then
                With writer
                    Try
                        .Flush()
                        .Close()
                    Catch
                    End Try
                End With
                writer = Nothing
            End If
        End Try

        Try
            ' A license failure closes the main form and exits after it has been shown and logged;
            ' errors raised while closing are swallowed.
            If TypeOf ex Is LicenseException Then
                MainForm.Close()
                Application.Exit()
            End If
        Catch
        End Try

    End Sub

End Module
