' Manages the application's license files and their online activation and registration.
' ActivateLicense and RegisterLicense first set proxy credentials. They then pass a license to an
' asynchronous activation object or to a registration form, and return the replacement license,
' the input, or Nothing. FindLicensePath and IsLicenseFile locate an older license file by probing
' fixed names and folders, and ReadLicenseInfo pulls that file's serial number and product.
' UpdateLicenseFiles and CheckVersionLimits walk every .lic file in the parent of the common
' application data folder: the first stamps newer licenses with previous-license details and hands
' them to TransferLicenseKey, the second deletes files whose version limit is below the running
' version. Several routines share module-level settings such as IsTrialExpired, LastErrorMessage
' and ProxyPassword.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Xheo.Licensing

Partial Module Routines

    ''' <summary>
    ''' Null and trial licenses come back at once. An exception yields the input license. A user
    ''' cancel or an activation without a usable result yields Nothing. Success yields the activated
    ''' license after it has been saved into the pack file.
    ''' </summary>
    Public Function ActivateLicense(ByVal license As Xheo.Licensing.ExtendedLicense, Optional ByVal interactive As Boolean = True) As Xheo.Licensing.ExtendedLicense
        Dim progressdialog As Boolean
        Dim trialKey As String = Nothing
        If license Is Nothing Then
            Return license 'Do nothing.
        End If
        If license.IsTrial Then
            Return license
        End If
        Try
            Dim userField As String
            Dim pwdField As String
            ' Prompts for proxy credentials only when IsTrialExpired is set and interactive is
            ' True, prefilling the user name with LastErrorMessage; otherwise the stored
            ' LastErrorMessage and ProxyPassword are used. Credentials on the process-wide default
            ' proxy are replaced only when at least one part is non-empty, so blank input leaves
            ' any earlier setting in place.
            If IsTrialExpired AndAlso interactive Then
                userField = InputBox("Proxy user name:", "Proxy authentication", LastErrorMessage)
                pwdField = InputBox("Proxy password:", "Proxy authentication", "")
                If Len(userField) > 0 OrElse Len(pwdField) > 0 Then
                    WebRequest.DefaultWebProxy.Credentials = New NetworkCredential(userField, pwdField)
                End If
            Else
                If Len(LastErrorMessage) > 0 OrElse Len(ProxyPassword) > 0 Then
                    WebRequest.DefaultWebProxy.Credentials = New NetworkCredential(LastErrorMessage, ProxyPassword)
                End If
            End If
            Dim idx As Integer = -1
            ' Locates the license's own slot by comparing XML, so it can be replaced in place
            ' later. Every trial entry overwrites trialKey, so the last one wins. Example: a pack
            ' of [trial, paid] with the paid license passed in gives idx = 1 and trialKey from
            ' entry 0.
            For xy As Integer = 0 To license.LicensePack.Count - 1
                If license.LicensePack(xy).ToXmlString() = license.ToXmlString() Then
                    idx = xy
                ElseIf license.LicensePack(xy).IsTrial Then
                    trialKey = license.LicensePack(xy).Values("LicenseKey")
                End If
            Next
            TransferLicenseKey(license, trialKey, Nothing)
            Dim activateRegistration As New ActivateLicenseAsync
            activateRegistration.License = license
            ' The keys resource name is the executing assembly's simple name with ".keys"
            ' appended.
            activateRegistration.Keys = Assembly.GetExecutingAssembly().GetName().Name & ".keys"
            activateRegistration.ProfileHash = MachineProfile.Profile.Hash
            ' If the license has no ActivationLimit, the cast yields Nothing and the next line
            ' throws, which the general handler reports before returning the input license.
            Dim activationLimit As Xheo.Licensing.ActivationLimit = CType(license.GetLimit(GetType(Xheo.Licensing.ActivationLimit)), Xheo.Licensing.ActivationLimit)
            If Not activationLimit.IsActivated Then
                Return license
            End If
            Dim controlKey As String = activationLimit.Url
            ' The server address comes from the activation limit and is probed with 30 passed as
            ' the limit. An unreachable server returns the license before any dialog is shown.
            If Not IsUrlReachable(controlKey, 30) Then
                Return license
            End If
            ' progressdialog records whether the popup opened, so Finally closes it only then, on
            ' every exit path including the cancel return.
            progressdialog = PopupProgress.Display("WeldeVik Espresso Activation", "Activating " & Application.ProductName & "...", 0, PopupProgress.ProgressMode.Marquee, True, Nothing)
            Dim starttime As Date = Date.Now
            Dim lastsecs As Integer
            activateRegistration.ReactivateLicense(interactive)
            lastsecs = -1
            ' Polls instead of blocking: DoEvents keeps the popup and its cancel control
            ' responsive, and the 50 ms sleep limits CPU use. The text is refreshed only when the
            ' seconds component changes, about once a second; after 75 seconds it reads "(01:15)".
            Do Until activateRegistration.IsCompleted
                Application.DoEvents()
                Dim timespan As TimeSpan = Date.Now.Subtract(starttime)
                If Not (timespan.Seconds = lastsecs) Then
                    lastsecs = timespan.Seconds
                    If progressdialog Then
                        ' Update returning False is taken as the user cancelling, so the
                        ' activation is cancelled and Nothing is returned to tell a cancel apart
                        ' from an error.
                        If Not PopupProgress.Update("Activating " & Application.ProductName & " (" & timespan.Minutes.ToString("00") & ":" & lastsecs.ToString("00") & ")", "") Then
                            activateRegistration.Cancel()
                            Return Nothing
                        End If
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop
            If activateRegistration.HasResult AndAlso Not activateRegistration.IsCanceled Then
                Dim updated As ExtendedLicense = activateRegistration.Result
                If Not updated Is Nothing Then
                    ' Builds a new pack with the updated license in its original slot and every
                    ' other entry copied in order. If the license was not found in its pack (idx
                    ' stays -1), the saved file holds only the updated license.
                    Dim updatedlicensepack As New Xheo.Licensing.ExtendedLicensePack
                    If idx >= 0 Then
                        For xy As Integer = 0 To license.LicensePack.Count - 1
                            If xy = idx Then
                                updatedlicensepack.Add(updated)
                            Else
                                updatedlicensepack.Add(license.LicensePack(xy))
                            End If
                        Next
                    Else
                        updatedlicensepack.Add(updated)
                    End If
                    ' Saving to the old pack's location overwrites that file; lacking write access
                    ' raises UnauthorizedAccessException, which returns the input license without
                    ' a message.
                    updatedlicensepack.Save(license.LicensePack.Location)
                    Return updated
                End If
            End If
            ' On this path the function value is never assigned, so the caller receives Nothing.
            activateRegistration = Nothing
        Catch ex As UnauthorizedAccessException
            'Nothing can be written to the file
            ActivateLicense = license
        Catch ex As Exception
            ' Unlike the access-denied case, any other error is shown to the user before the input
            ' license is returned.
            ShowError(ex, True, False, True)
            ActivateLicense = license
        Finally
            If progressdialog Then
                PopupProgress.Display("")
                progressdialog = False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the first license of the file produced by a successful registration when it has a
    ''' serial number, and the input license when an exception is caught. In the other cases (null
    ''' input, no RegistrationLimit, dialog not accepted, no usable license) it returns Nothing.
    ''' </summary>
    Public Function RegisterLicense(ByVal license As Xheo.Licensing.ExtendedLicense) As Xheo.Licensing.ExtendedLicense
        Dim rego As Xheo.Licensing.RegistrationLimit = Nothing
        Dim retrydata As Xheo.Licensing.ExtendedLicense = Nothing
        Try
            Dim licenseRegistration As Xheo.Licensing.RegistrationForm
            Dim idx As Integer
            Dim credentialuser As String
            Dim credentialpwd As String
            If license Is Nothing Then
                Return license 'Do nothing.
            End If
            licenseRegistration = New Xheo.Licensing.RegistrationForm
            licenseRegistration.Icon = GetAssemblyIcon(Assembly.GetExecutingAssembly())
            ' Only the first RegistrationLimit in the license's limits is used.
            For idx = 0 To license.Limits.Count - 1
                If TypeOf license.Limits(idx) Is Xheo.Licensing.RegistrationLimit Then
                    rego = CType(license.Limits(idx), Xheo.Licensing.RegistrationLimit)
                    Exit For
                End If
            Next
            If Not (rego Is Nothing) Then
                TransferLicenseKey(license, Nothing, Nothing)
                ' Same credential scheme as ActivateLicense, but the prompt appears whenever
                ' IsTrialExpired is set, since there is no interactive flag here.
                If IsTrialExpired Then
                    credentialuser = InputBox("Proxy user name:", "Proxy authentication", LastErrorMessage)
                    credentialpwd = InputBox("Proxy password:", "Proxy authentication", "")
                    If Len(credentialuser) > 0 OrElse Len(credentialpwd) > 0 Then
                        WebRequest.DefaultWebProxy.Credentials = New NetworkCredential(credentialuser, credentialpwd)
                    End If
                Else
                    If Len(LastErrorMessage) > 0 OrElse Len(ProxyPassword) > 0 Then
                        WebRequest.DefaultWebProxy.Credentials = New NetworkCredential(LastErrorMessage, ProxyPassword)
                    End If
                End If
                licenseRegistration.License = license
                licenseRegistration.ShowLicense = False
                licenseRegistration.SerialNumber = license.SerialNumber
                licenseRegistration.CustomerId = rego.CustomerId
                licenseRegistration.EmailOnly = True
                Try
                    ' The logo's resource name is the text of LogoResource before its first comma.
                    ' Any failure to load it is ignored so the form still opens without a logo.
                    licenseRegistration.PublisherLogo = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream(rego.LogoResource.Split(","c)(0)))
                Catch
                End Try
                ' Form control states from FormDefaults and the prefilled values are applied only
                ' when the license has a non-empty LicenseKey value. That string goes to AddRange
                ' on a new values collection, which becomes the form's Values.
                If Not (license.Values("LicenseKey") Is Nothing) AndAlso
                    Len(license.Values("LicenseKey")) > 0 Then
                    Dim lvc As New Xheo.Licensing.LicenseValuesCollection
                    lvc.AddRange(license.Values("LicenseKey"))
                    If Not (lvc Is Nothing) Then
                        For idx = 0 To rego.FormDefaults.Count - 1
                            licenseRegistration.SetControlState(rego.FormDefaults(idx).Name,
                                rego.FormDefaults(idx).Description,
                                rego.FormDefaults(idx).Enabled)
                        Next
                        licenseRegistration.Values = lvc
                    End If
                End If
                If rego.FormDefaults.Count > 0 Then licenseRegistration.EmailOnly = True
                ' The primary recipient is added first, then each entry of Recipients in
                ' enumeration order.
                licenseRegistration.Recipients.Add(rego.Recipient)
                Dim theemaillist As StringEnumerator = rego.Recipients.GetEnumerator()
                Do Until Not theemaillist.MoveNext
                    Dim theemail As String = theemaillist.Current
                    licenseRegistration.Recipients.Add(theemail)
                Loop
                Try
                    Dim retry As ExtendedLicensePack
                    ' A result is accepted only if the dialog returned OK, the form reports
                    ' registration, and it named a license file that exists. Only entry 0 of that
                    ' pack is examined, because the loop exits after its first pass.
                    If licenseRegistration.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso licenseRegistration.IsRegistered AndAlso
                        Len(licenseRegistration.LicenseFile) > 0 AndAlso File.Exists(licenseRegistration.LicenseFile) Then
                        retry = New Xheo.Licensing.ExtendedLicensePack(licenseRegistration.LicenseFile)
                        For xy As Integer = 0 To retry.Count - 1
                            retrydata = retry(xy)
                            Exit For
                        Next
                        ' An empty pack or a first license without a serial number falls through,
                        ' and the function returns Nothing.
                        If Not (retrydata Is Nothing) AndAlso retrydata.SerialNumber IsNot Nothing AndAlso Len(
                                    retrydata.SerialNumber) > 0 Then
                            Return retrydata
                        End If
                    End If
                Catch ex As Exception
                    ShowError(ex, True, False, True)
                    RegisterLicense = license
                End Try
            End If
        Catch ex As Exception
            ShowError(ex, True, False, True)
            RegisterLicense = license
        Finally
            ' Resets the cursor on every exit, including the early returns.
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Returns the first path that IsLicenseFile accepts, or Nothing when nothing is found or an
    ''' error occurs. The startup folder is tried first, then each search folder name in turn.
    ''' </summary>
    Public Function FindLicensePath(ByVal folderName As String) As String
        Try
            ' Because of the ElseIf, when Espresso.lic exists in the startup folder but is not
            ' accepted, EspressoID.lic there is never checked and the search moves on.
            If File.Exists(Application.StartupPath & "\Espresso.lic") Then
                If IsLicenseFile(Application.StartupPath & "\Espresso.lic") Then
                    FindLicensePath = Application.StartupPath & "\Espresso.lic"
                    Exit Function
                End If
            ElseIf File.Exists(Application.StartupPath & "\EspressoID.lic") AndAlso IsLicenseFile(Application.StartupPath & "\EspressoID.lic") Then
                FindLicensePath = Application.StartupPath & "\EspressoID.lic"
                Exit Function
            End If

            Dim tempApp As String
            Dim tempPath As String
            Dim tempFile As String

            ' folderName is tried first, followed by the fixed names in order.
            Dim licenseSearchFolders() As String = _
                {folderName, _
                "EspressoID", _
                "Espresso", _
                "Espresso ID", _
                "IDCard"}

            ' For each name, the checks run in this order: Espresso.lic, then EspressoID.lic in
            ' the sibling folder beside the startup folder, then the same two files under Program
            ' Files. After that, the code scans any other .lic file in the sibling folder, or in
            ' the Program Files folder only if the sibling does not exist. A sibling that exists
            ' but yields nothing means the Program Files folder of that name is never scanned.
            For Each tempApp In licenseSearchFolders
                If IsLicenseFile(Directory.GetParent(Application.StartupPath).FullName & "\" & tempApp & "\Espresso.lic") Then
                    Return (Directory.GetParent(Application.StartupPath).FullName & "\" & tempApp & "\Espresso.lic")
                ElseIf IsLicenseFile(Directory.GetParent(Application.StartupPath).FullName & "\" & tempApp & "\EspressoID.lic") Then
                    Return (Directory.GetParent(Application.StartupPath).FullName & "\" & tempApp & "\EspressoID.lic")
                ElseIf IsLicenseFile(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\" & tempApp & "\Espresso.lic") Then
                    Return (Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\" & tempApp & "\Espresso.lic")
                ElseIf IsLicenseFile(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\" & tempApp & "\EspressoID.lic") Then
                    Return (Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\" & tempApp & "\EspressoID.lic")
                ElseIf Directory.Exists(Directory.GetParent(Application.StartupPath).FullName & "\" & tempApp) Then
                    tempPath = Directory.GetParent(Application.StartupPath).FullName & "\" & tempApp
                    ' Takes the first acceptable file in the order GetFiles returns. Any name
                    ' ending in "backup.lic" in any letter case is skipped.
                    For Each tempFile In Directory.GetFiles(tempPath, "*.lic")
                        If Not LCase(tempFile).EndsWith("backup.lic") AndAlso IsLicenseFile(tempFile) Then
                            Return (tempFile)
                        End If
                    Next
                ElseIf Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\" & tempApp) Then
                    tempPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\" & tempApp
                    For Each tempFile In Directory.GetFiles(tempPath, "*.lic")
                        If Not LCase(tempFile).EndsWith("backup.lic") AndAlso IsLicenseFile(tempFile) Then
                            Return (tempFile)
                        End If
                    Next
                End If
            Next tempApp
        Catch ex As Exception
            Return (Nothing)
        End Try
    End Function

    ''' <summary>
    ''' True only for an existing file whose full text contains "&lt;License" anywhere, since Like
    ''' wraps the pattern in wildcards. Any read error gives False.
    ''' </summary>
    Public Function IsLicenseFile(ByVal licensePath As String) As Boolean
        Try
            If File.Exists(licensePath) Then
                Dim sr As New StreamReader(licensePath)
                Dim content As String = sr.ReadToEnd()
                sr.Close()
                If content Like "*<License*" Then
                    IsLicenseFile = True
                    Exit Function
                End If
            End If
            IsLicenseFile = False
        Catch ex As Exception
            IsLicenseFile = False
        End Try
    End Function

    ''' <summary>
    ''' Reads the first license in the pack with a major version below 2. It backs the file up to a
    ''' ".bak" beside it, unless the path already ends in ".bak", and reports the serial number and
    ''' "Product" value through the ByRef parameters. If no such license exists or an error occurs,
    ''' the parameters keep their incoming values, and errors are swallowed.
    ''' </summary>
    Public Sub ReadLicenseInfo(ByVal licensePath As String, ByRef serialNumber As String, ByRef productValue As String)
        Dim license As ExtendedLicense = Nothing
        Dim pack As ExtendedLicensePack = Nothing
        Try
            Dim licenseIndex As Integer
            Dim found As Boolean
            pack = New Xheo.Licensing.ExtendedLicensePack(licensePath)
            license = Nothing
            found = False
            For licenseIndex = 0 To pack.Count - 1
                license = pack(licenseIndex)
                If license.Version.Major < 2 Then
                    license.Dispose()
                    ' Any earlier backup is deleted before the copy, so the backup always replaces
                    ' the previous one.
                    If Not licensePath.EndsWith(".bak") Then
                        If File.Exists(licensePath & ".bak") Then
                            File.Delete(licensePath & ".bak")
                        End If
                        FileCopy(licensePath, licensePath & ".bak")
                    End If
                    serialNumber = license.SerialNumber
                    productValue = license.Values("Product")
                    Exit Sub
                End If
            Next licenseIndex
        Catch ex As Exception
        Finally
            ' Disposes the last license examined and the pack on every path, including the early
            ' Exit Sub.
            If Not (license Is Nothing) Then
                license.Dispose()
            End If
            If Not (pack Is Nothing) Then
                pack.Dispose()
            End If
        End Try
    End Sub

    Public Sub CheckVersionLimits(ByRef removed As Boolean)
        Dim license As ExtendedLicense = Nothing
        Dim versionRange As VersionLimit = Nothing
        Dim fileIndex As Integer
        Try
            Dim licenseFolder As String
            Dim licenseFile As String
            Dim pack As ExtendedLicensePack = Nothing
            Dim licenseLimit As Limit
            ' CommonAppDataPath ends in the product version folder, so taking its parent makes
            ' license files shared across versions of the product.
            licenseFolder = Application.CommonAppDataPath
            licenseFolder = Path.GetDirectoryName(licenseFolder)
            If Not Directory.Exists(licenseFolder) Then
                Trace.TraceError("License folder " & licenseFolder & " was not found.")
                Exit Sub
            End If
            Dim files() As String
            fileIndex = 0
            files = Directory.GetFiles(licenseFolder, "*.lic")
            Do While fileIndex < files.Length
                licenseFile = files(fileIndex)
                Try
                    If DetailedErrors OrElse VerboseLogging Then
                        Trace.TraceInformation("Checking license file: " & licenseFile)
                        Trace.TraceInformation(Path.GetFullPath(licenseFile))
                    End If
                    pack = New Xheo.Licensing.ExtendedLicensePack(licenseFile)
                    For licenseIndex As Integer = 0 To pack.Count - 1
                        license = pack(licenseIndex)
                        If license.Version.Major >= 2 And Not (license.IsTrial) Then
                            For Each licenseLimit In license.Limits
                                If TypeOf licenseLimit Is VersionLimit Then
                                    versionRange = CType(licenseLimit, VersionLimit)
                                    If versionRange.MaxVersion.CompareTo(New System.Version(Application.ProductVersion)) < 0 Then
                                        ' License and pack are disposed and set to Nothing before
                                        ' File.Delete, so the file is no longer held by them and
                                        ' Finally does not dispose them twice.
                                        license.Dispose()
                                        license = Nothing
                                        pack.Dispose()
                                        pack = Nothing
                                        Trace.TraceWarning(
                                            String.Format("License file {0} is limited to versions {1} - {2} and was removed for version {3}.", licenseFile, versionRange.MinVersion, versionRange.MaxVersion, Application.ProductVersion))
                                        File.Delete(licenseFile)
                                        removed = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                    ' A failing file is logged and the scan continues with the next file.
                    Trace.TraceError("License file check failed: " & ex.Message)
                Finally
                    If Not (license Is Nothing) Then
                        license.Dispose()
                    End If
                    If Not (pack Is Nothing) Then
                        pack.Dispose()
                    End If
                End Try
                fileIndex += 1
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites license files in the same shared folder. A version 2 or later license with no
    ''' PreviousSerialNumber in its Values or MetaValues gets the serial and product of an older
    ''' license, found through FindLicensePath using its Product value. The file is saved only when
    ''' some license's XML changed, and each file's errors are silently skipped.
    ''' </summary>
    Public Sub UpdateLicenseFiles()
        Try
            Dim files() As String
            Dim licenseFolder As String
            Dim licenseIndex As Integer
            Dim license As Xheo.Licensing.ExtendedLicense = Nothing
            Dim previousXml As String
            Dim pack As ExtendedLicensePack = Nothing
            Dim trialKey As String = Nothing
            Dim changed As Boolean
            Dim serialNumber As String = Nothing
            Dim productValue As String = Nothing
            Dim linkedPath As String
            Dim packInfo As IO.FileInfo
            If DetailedErrors OrElse VerboseLogging Then
                Trace.WriteLine("Updating license files")
            End If
            licenseFolder = Application.CommonAppDataPath
            licenseFolder = Path.GetDirectoryName(licenseFolder)
            If Directory.Exists(licenseFolder) Then
                files = Directory.GetFiles(licenseFolder, "*.lic")
                For Each licenseFile As String In files
                    Try
                        If DetailedErrors OrElse VerboseLogging Then
                            Trace.WriteLine("Updating license file: " & licenseFile)
                            Trace.WriteLine(Path.GetFullPath(licenseFile))
                        End If
                        pack = New ExtendedLicensePack(licenseFile)
                        changed = False
                        For licenseIndex = 0 To pack.Count - 1
                            license = pack(licenseIndex)
                            If license.Version.Major < 2 AndAlso Not (license.IsTrial) Then
                                ' serialNumber and productValue are never reset between licenses
                                ' or files, so a value read from an older license here or in an
                                ' earlier file is what a later version 2 license gets stamped
                                ' with.
                                ReadLicenseInfo(licenseFile, serialNumber, productValue)
                                FileCopy(licenseFile, licenseFile & ".bak")
                            ElseIf license.Version.Major >= 2 Then
                                previousXml = license.ToXmlString()
                                If license.Values("PreviousSerialNumber") Is Nothing AndAlso license.MetaValues("PreviousSerialNumber") Is Nothing Then
                                    linkedPath = FindLicensePath(license.Values("Product"))
                                    If Not (linkedPath Is Nothing) Then
                                        ReadLicenseInfo(linkedPath, serialNumber, productValue)
                                    End If
                                    If Not (serialNumber Is Nothing) Then
                                        license.MetaValues("PreviousSerialNumber") = serialNumber
                                    Else
                                        ' An empty string is stored when no serial was found, so
                                        ' the license counts as stamped and later runs skip the
                                        ' lookup.
                                        license.MetaValues("PreviousSerialNumber") = ""
                                    End If
                                    If Not (productValue Is Nothing) Then
                                        license.MetaValues("PreviousProduct") = productValue
                                    End If
                                End If
                                ' trialKey only comes from trial licenses met earlier in this
                                ' pass, including earlier files. A non-trial license enumerated
                                ' before any trial one is given Nothing.
                                If Not (license.IsTrial) Then
                                    TransferLicenseKey(license, trialKey, Nothing)
                                Else
                                    trialKey = license.Values("LicenseKey")
                                End If
                                ' Comparing XML from before and after detects changes from
                                ' stamping or from TransferLicenseKey; only then is the license
                                ' written back and the pack marked for saving.
                                If Not (license.ToXmlString() = previousXml) Then
                                    pack(licenseIndex) = license
                                    changed = True
                                End If
                            End If
                        Next
                        If changed Then
                            packInfo = New IO.FileInfo(pack.Location)
                            ' Because of the test, the Xor always clears just the read-only bit,
                            ' so Save can overwrite the file.
                            If (packInfo.Attributes And FileAttributes.ReadOnly) <> 0 Then
                                packInfo.Attributes = packInfo.Attributes Xor FileAttributes.ReadOnly
                            End If
                            pack.Save()
                        End If
                    Catch ex1 As Exception
                    Finally
                        ' Disposes on every path; an exception for one file only abandons that
                        ' file.
                        If Not (license Is Nothing) Then
                            license.Dispose()
                        End If
                        If Not (pack Is Nothing) Then
                            pack.Dispose()
                        End If
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

End Module
