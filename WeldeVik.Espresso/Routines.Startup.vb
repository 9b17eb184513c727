' Main is the application's startup routine. It first removes older installed editions listed
' under an uninstall registry key, then shows a centered splash screen. It exits early when
' another instance is running or when the executable has an unexpected name. Otherwise it wires
' global exception and session handlers, copies parsed command-line settings into module fields,
' opens a trace log, resolves the data folders and validates or copies data files. After license
' checks it runs EspressoForm; a datapath plus backupfile pair instead restores a protected
' document and exits. License and general exceptions get separate reporting paths, and the Finally
' block tears down the trace listener, main form and splash.
Imports System.ComponentModel
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32

Partial Friend Module Routines

    <STAThread()> _
    Public Sub Main()
        ' splash and the two writers are declared outside the outer Try so the Catch and Finally
        ' blocks can reach them on every exit path, including the early Returns.
        Dim splash As SplashScreen = Nothing
        Dim runtimeMatch As String = Nothing
        Dim editions As String() = Nothing
        ' restricted starts False and is only read after CheckVersionLimits(restricted), which
        ' decides whether the restricted-version notice is shown.
        Dim restricted As Boolean
        ' licenseLog is only created in the LicenseException path, and errorLog only in the
        ' general exception path; each is created only when detailed or verbose logging is on and
        ' no TextWriterTraceListener is registered.
        Dim licenseLog As StreamWriter = Nothing
        Dim errorLog As StreamWriter = Nothing

        Thread.CurrentThread.Name = ""

        'Remove older installed editions
        Try
            ' runtimeMatch is set only when the CLR version string has the expected prefix, and
            ' the check at 28 gates the whole cleanup on it; on another runtime, the folder
            ' creation at 75 is skipped too.
            If Environment.Version.ToString().StartsWith("") Then
                runtimeMatch = ""
            End If
            If runtimeMatch IsNot Nothing AndAlso runtimeMatch = "" Then
                ' OpenSubKey returns Nothing for a missing key, so the edition loop runs only when
                ' the uninstall root exists.
                Dim uninstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey("")
                If uninstallKey IsNot Nothing Then
                    ' The running product's name selects which sibling edition subkeys are looked
                    ' for; the first two names share one two-entry list.
                    Dim productName As String = Application.ProductName
                    If productName = "" OrElse productName = "" Then
                        editions = New String() {"", ""}
                    ElseIf productName = "" Then
                        editions = New String() {""}
                    ElseIf productName = "" Then
                        editions = New String() {""}
                    End If
                    For Each editionName As String In editions
                        Dim editionKey As RegistryKey = uninstallKey.OpenSubKey(editionName)
                        If editionKey IsNot Nothing Then
                            ' The value read is used as an uninstall command line; a missing or
                            ' non-string value skips the edition but still closes its key at 70.
                            Dim uninstallValue As Object = editionKey.GetValue("")
                            If TypeOf uninstallValue Is String Then
                                Dim uninstallCommand As String = CStr(uninstallValue)
                                Dim uninstallerPath As String = uninstallCommand.Substring(0, uninstallCommand.IndexOf(" "c)).Trim()
                                Dim uninstallerArgs As String = uninstallCommand.Substring(uninstallerPath.Length + 1).Trim()
                                uninstallerPath = uninstallerPath.Trim(New Char() {""""c})
                                ' An uninstaller outside this executable's folder belongs to
                                ' another install and is run; an entry pointing into this folder
                                ' is this install's own and is handled at 59.
                                If File.Exists(uninstallerPath) AndAlso New FileInfo(uninstallerPath).DirectoryName <> New FileInfo(Application.ExecutablePath).DirectoryName Then
                                    MsgBox("" & editionName & "", MsgBoxStyle.Information, "" & editionName)
                                    Dim startInfo As New ProcessStartInfo(uninstallerPath, uninstallerArgs)
                                    startInfo.Verb = ""
                                    ' UseShellExecute must be True for the Verb set above to take
                                    ' effect.
                                    startInfo.UseShellExecute = True
                                    Dim uninstaller As Process = Process.Start(startInfo)
                                    ' The code polls every 500 ms while pumping window messages,
                                    ' so startup blocks until the uninstaller exits without
                                    ' freezing message processing.
                                    While Not uninstaller.HasExited
                                        Application.DoEvents()
                                        Thread.Sleep(500)
                                    End While
                                    uninstaller.Dispose()
                                ElseIf editionName = "" AndAlso New FileInfo(uninstallerPath).DirectoryName = New FileInfo(Application.ExecutablePath).DirectoryName Then
                                    Try
                                        uninstallKey.DeleteSubKey(editionName, False)
                                        Dim startMenuFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), editionName)
                                        If Directory.Exists(startMenuFolder) Then
                                            ' Directory.Delete without the recursive flag only
                                            ' removes an empty folder; a non-empty one throws into
                                            ' the empty Catch.
                                            Directory.Delete(startMenuFolder)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                            editionKey.Close()
                        End If
                    Next
                    uninstallKey.Close()
                End If
                If Not Directory.Exists(DefaultReplacement) Then
                    Directory.CreateDirectory(DefaultReplacement)
                End If
                FileAndFolderSecurity.UpdateFileFolderSecurity(DefaultReplacement, False, False)
            End If
        Catch ex As Exception
        End Try

        Try
            ' The splash is created hidden, then centered by hand on the primary screen's working
            ' area. Example: with a working area 1080 high and a splash 300 high, Top = 540 - 150
            ' = 390.
            splash = New SplashScreen()
            splash.StartPosition = FormStartPosition.CenterScreen
            splash.Visible = False
            splash.SuspendLayout()
            splash.StartPosition = FormStartPosition.Manual
            splash.Top = Screen.PrimaryScreen.WorkingArea.Height \ 2 - splash.Height \ 2
            splash.Left = Screen.PrimaryScreen.WorkingArea.Width \ 2 - splash.Width \ 2
            splash.ResumeLayout()
            splash.Visible = True

            Try
                ' WaitForOtherInstances(20) returning True means another instance is still
                ' running; this one then shows a notice, activates that instance's window and
                ' exits. Errors here are swallowed and startup continues.
                If WaitForOtherInstances(20) Then
                    splash.Close()
                    ' Version 5.1 or later, such as 6.0 or 10.0, takes the first branch.
                    If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version >= New Version(5, 1) Then
                        ' DefaultDesktopOnly shows the box on the active desktop even though no
                        ' window of this process owns it.
                        MessageBox.Show(String.Format("", Application.ProductName, Environment.NewLine), "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    Else
                        MessageBox.Show(String.Format("", Application.ProductName), "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    End If
                    Dim previousInstance As Process = FindPreviousInstance(GetType(EspressoForm))
                    AppActivate(previousInstance.Id)
                    Application.Exit()
                    Return
                End If
            Catch ex As Exception
            End Try

            ' The lowercased executable path must end with the expected name; otherwise the user
            ' is told and the app exits before any handlers or logs are set up.
            If Not Application.ExecutablePath.ToLower().EndsWith("" & "".ToLower()) Then
                splash.Close()
                splash.Dispose()
                MsgBox("" & New FileInfo(Application.ExecutablePath).Name & "" & Environment.NewLine & Environment.NewLine & "" & Application.ProductName & "", MsgBoxStyle.Critical, Application.ProductName)
                Application.Exit()
                Return
            End If

            'Add handlers to handle exceptions
            AddHandler Application.ThreadException, AddressOf OnThreadException
            ' The handlers are registered before argument parsing and data access, so failures
            ' from here on reach OnThreadException or OnUnhandledException.
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
            AddHandler SystemEvents.SessionEnding, AddressOf OnSessionEnding
            AddHandler SystemEvents.SessionEnded, AddressOf OnSessionEnded
            ' ThreadExit is routed to HandleNoOp.
            AddHandler Application.ThreadExit, AddressOf HandleNoOp

            'Parse the command line arguments
            Dim startupArgs As New EspressoArgs()
            ' GetCommandLineArgs includes the executable path at index 0, hence Length > 1. The
            ' module fields are assigned only when Parse returns True; otherwise they keep their
            ' prior values, while startupArgs is still read below for datapath and backupfile.
            If Environment.GetCommandLineArgs().Length > 1 AndAlso _
            EspressoLib.Utilities.ArgumentParser.Parse(Environment.GetCommandLineArgs(), startupArgs, AddressOf UpdateLicenseFiles) Then
                DetailedErrors = startupArgs.trace
                VerboseLogging = startupArgs.licensedebug
                ScaleImportedImages = Not startupArgs.noscale
                ImageSizeLimit = startupArgs.maxsize
                JpegQuality = startupArgs.jpegquality
                IsTrialExpired = startupArgs.proxyprompt
                ProxyAddress = startupArgs.proxyaddress
                LastErrorMessage = startupArgs.proxyuserid
                ProxyPassword = startupArgs.proxypassword
                TempFolder = startupArgs.cameratype.ToLower()
            End If

            ' A quality outside 0 to 100 becomes 0. Example: 150 and -5 both become 0, while 85 is
            ' kept.
            If JpegQuality < 0 OrElse JpegQuality > 100 Then
                JpegQuality = 0
            End If
            ' In VB, comparing a String to Nothing with = is also true for an empty string, so
            ' these lines turn both cases into String.Empty and later code needs no null checks.
            If ProxyAddress = Nothing Then ProxyAddress = String.Empty
            If LastErrorMessage = Nothing Then LastErrorMessage = String.Empty
            If ProxyPassword = Nothing Then ProxyPassword = String.Empty

            Dim logFolder As String

            ' Holding Ctrl at launch forces detailed errors, just like the trace argument, and
            ' puts the log on the Desktop instead of the per-user local application data folder.
            If DetailedErrors OrElse (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                DetailedErrors = True
                logFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                MsgBox("", MsgBoxStyle.OkOnly)
            Else
                logFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Application.ProductName)
                If Not Directory.Exists(logFolder) Then
                    Directory.CreateDirectory(logFolder)
                End If
            End If

            ' The loop tries the base log name first, then names numbered 0 through 99, for 101
            ' attempts in all. The first file that can be deleted and opened becomes TraceLogFile.
            ' If every attempt fails, no listener is added and startup goes on.
            Dim traceFilePath As String = Path.Combine(logFolder, "")
            Dim index As Integer = 0
            Do
                Try
                    Dim permission As New FileIOPermission(FileIOPermissionAccess.Write, traceFilePath)
                    permission.Assert()
                    If File.Exists(traceFilePath) Then
                        File.Delete(traceFilePath)
                    End If
                    TraceLogFile = traceFilePath
                    TraceListener = New ISITraceListeners.ISITraceListener("", ISITraceListeners.ISITraceListener.TraceStyle.LogFile, traceFilePath, Nothing, Nothing)
                    Trace.Listeners.Add(TraceListener)
                    Exit Do
                Catch ex As Exception
                    ' The write assert is reverted only on failure; a successful attempt leaves it
                    ' in place for the rest of Main.
                    CodeAccessPermission.RevertAssert()
                End Try

                traceFilePath = Path.Combine(logFolder, String.Format("", index))
                index = index + 1
            Loop While index <= 100

            ' The header records product, version, OS, culture and start time; the Flush pushes
            ' the first lines out early.
            Trace.WriteLine("")
            Trace.WriteLine(String.Format("", Application.ProductName, Application.ProductVersion))
            Trace.WriteLine(String.Format("", Environment.OSVersion.Platform, Environment.OSVersion.Version.ToString()))
            Trace.WriteLine(String.Format("", Globalization.CultureInfo.CurrentCulture.ToString()))
            Trace.Flush()
            Trace.WriteLine(String.Format("", DateTime.Now))
            Trace.WriteLine("")

            ' The data folder defaults to common application data\ProductName. On NT 6 or later,
            ' the folder beside the executable is used instead when it already has the marker
            ' subfolder or the common folder lacks it. A datapath argument overrides both.
            DefaultReplacement = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Application.ProductName)
            Dim alternateBasePath As String = Path.Combine(Application.StartupPath, Application.ProductName)
            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso _
            Environment.OSVersion.Version.Major >= 6 Then
                If Directory.Exists(Path.Combine(alternateBasePath, "")) OrElse Not Directory.Exists(Path.Combine(DefaultReplacement, "")) Then
                    DefaultReplacement = alternateBasePath
                End If
            End If

            If Not String.IsNullOrEmpty(startupArgs.datapath) Then
                Trace.WriteLine(String.Format("", startupArgs.datapath))
                DefaultReplacement = startupArgs.datapath
            End If

            ' These paths are built by concatenation from DefaultReplacement and the local
            ' application data folder, so they must come after every change to DefaultReplacement
            ' above.
            SortOrder = DefaultReplacement & ""
            SelectedEdition = SortOrder & ""
            LicenseOwner = ""
            LicenseKey = SortOrder & ""
            DefaultFilePath = SortOrder
            ImageFolder = SelectedEdition
            StaticImageFolder = LicenseOwner
            TemplateFolder = LicenseKey
            ImportFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Application.ProductName)
            BackupFolder = ImportFilePath & ""
            ConnectionString = BackupFolder & ""
            DatabasePath = BackupFolder & ""
            LogFilePath = ImportFilePath

            ' Restore mode needs both datapath and backupfile. It creates the main form only to
            ' open the protected backup into DefaultFilePath, copies a missing file over from
            ' common data, clears state, copies the data files and exits. Application.Run is never
            ' called, and Finally disposes MainForm.
            If (Not String.IsNullOrEmpty(startupArgs.datapath)) AndAlso (Not String.IsNullOrEmpty(startupArgs.backupfile)) Then

                Trace.WriteLine("")
                IsLicensed = True
                MainForm = New EspressoForm(splash)
                Trace.WriteLine("" & startupArgs.backupfile & "" & DefaultFilePath)
                If MainForm.OpenProtectedDocument(startupArgs.backupfile, DefaultFilePath, False) Then
                    Dim commonDataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Application.ProductName)
                    If Not File.Exists(Path.Combine(DefaultReplacement, "")) AndAlso File.Exists(Path.Combine(commonDataPath, "")) Then
                        Trace.WriteLine("" & commonDataPath & "" & DefaultReplacement)
                        File.Copy(Path.Combine(commonDataPath, ""), Path.Combine(DefaultReplacement, ""))
                    End If

                    Try
                        MainForm.ClearState(True)
                        If Directory.Exists(Path.Combine(commonDataPath, "")) Then
                            Trace.WriteLine("Copying the data directory to the proper Vista location.")
                            My.Computer.FileSystem.CopyDirectory(Path.Combine(commonDataPath, ""), Path.Combine(commonDataPath, ""))
                        End If
                    Catch ex As Exception
                    End Try

                    Trace.WriteLine("")
                    CopyDataFiles(True, startupArgs.datapath)
                End If

                Application.Exit()
                Return
            End If

            ' In normal mode, CopyDataFiles copies from the given datapath, or is passed False and
            ' Nothing when none was given; its status decides whether startup continues.
            Dim status As CopyStatus
            If Not String.IsNullOrEmpty(startupArgs.datapath) Then
                Trace.WriteLine(String.Format("", startupArgs.datapath))
                status = CopyDataFiles(True, startupArgs.datapath)
            Else
                status = CopyDataFiles(False, Nothing)
            End If

            Select Case status
                Case CopyStatus.Failed
                    Trace.WriteLine("Failed to read datafile, and cancel clicked.")
                    MessageBox.Show("" & Application.ProductName & "", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Application.Exit()
                    Return
                ' After a cancelled download, the app restarts itself elevated, forwarding
                ' whichever of datapath and backupfile were supplied, and this instance exits.
                Case CopyStatus.DownloadCancelled
                    Trace.WriteLine("User cancelled download of backup datafile.")
                    MessageBox.Show("" & Application.ProductName & "", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Dim details As String = ""
                    If Not String.IsNullOrEmpty(startupArgs.datapath) Then details = String.Format("", startupArgs.datapath)
                    If Not String.IsNullOrEmpty(startupArgs.backupfile) Then details = details & "" & String.Format("", startupArgs.backupfile)
                    StartProcessAsAdmin(Application.ExecutablePath, details)
                    Application.Exit()
                    Return
                Case CopyStatus.Succeeded 'continue as normal
                    Trace.WriteLine("Successfully read the existing datafiles.  Go ahead.")
            End Select

            ' Folder permissions are updated only when this code creates the folder; existing
            ' folders keep their settings.
            If Not Directory.Exists(LogFilePath) Then
                Directory.CreateDirectory(LogFilePath)
                FileAndFolderSecurity.UpdateFileFolderSecurity(LogFilePath, False, False)
            End If
            If Not Directory.Exists(DefaultReplacement) Then
                Directory.CreateDirectory(DefaultReplacement)
                FileAndFolderSecurity.UpdateFileFolderSecurity(DefaultReplacement, False, False)
            End If

            Try
                If DetailedErrors OrElse VerboseLogging Then
                    Trace.TraceInformation("Checking licenses...")
                End If

                ' The empty Catch below also catches a LicenseException thrown by
                ' CheckVersionLimits, CheckForFiles or the ActiveX registration, so the outer
                ' LicenseException handler only sees ones raised outside this block.
                CheckVersionLimits(restricted)
                If DetailedErrors OrElse VerboseLogging Then
                    Trace.TraceInformation("")
                End If

                If restricted Then
                    MsgBox("" & Application.ProductName & "" & Environment.NewLine & Environment.NewLine & "", MsgBoxStyle.Exclamation, Application.ProductName)
                End If

                EspressoLib.Utilities.CheckForFiles()
                EspressoLib.Utilities.EnsureMagicActiveXControlIsRegistered()
            Catch ex As Exception
            End Try

            ' Only the first existing edition folder under common application data is processed,
            ' since both the Try and its Catch exit the loop. When both data files exist, a local
            ' file that is not older, or local data whose storage mode is False, stops the loop
            ' without copying.
            For Each editionFolder As String In New String() {"", ""}
                Dim sourceFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "" & editionFolder & ""

                If Directory.Exists(sourceFolder) Then

                    If File.Exists(SortOrder & "") AndAlso File.Exists(sourceFolder & "") Then

                        Dim localInfo As New FileInfo(SortOrder & "")
                        Dim sourceInfo As New FileInfo(sourceFolder & "")

                        ' CompareTo >= 0 means the local file was written at the same time as the
                        ' source or later.
                        If localInfo.LastWriteTime.CompareTo(sourceInfo.LastWriteTime) >= 0 Then
                            Exit For
                        End If

                        Dim localData As DataSet = LoadEncryptedDataSet(localInfo.FullName, Nothing)
                        If GetStorageMode(localData) = TriState.False Then
                            Exit For
                        End If

                        ' Before migrating, the current SortOrder folder is copied to a sibling
                        ' path, built by dropping SortOrder's final character and appending a
                        ' suffix.
                        My.Computer.FileSystem.CopyDirectory(SortOrder, SortOrder.Substring(0, SortOrder.Length - 1) & "")
                        If localData IsNot Nothing Then
                            localData.Dispose()
                            localData = Nothing
                        End If
                    End If

                    Try
                        If Not Directory.Exists(SortOrder) Then
                            ' The source folder is copied only when SortOrder does not exist yet,
                            ' so an existing data folder is never overwritten here.
                            My.Computer.FileSystem.CopyDirectory(sourceFolder, SortOrder)
                        End If
                        Exit For
                    Catch ex As Exception
                        Exit For
                    End Try

                End If
            Next

            ' Leftover temporary XML files in the data folder are removed on every start.
            If File.Exists(Path.Combine(DefaultReplacement, "temp.xml")) Then
                File.Delete(Path.Combine(DefaultReplacement, "temp.xml"))
            End If
            If File.Exists(Path.Combine(DefaultReplacement, "NSB.tmp.xml")) Then
                File.Delete(Path.Combine(DefaultReplacement, "NSB.tmp.xml"))
            End If
            If File.Exists(Path.Combine(DefaultReplacement, "NSB.xml")) Then
                File.Delete(Path.Combine(DefaultReplacement, "NSB.xml"))
            End If

            ' Holding Shift at launch opens the options editor with no dataset before the main
            ' form is created.
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                Dim ds As DataSet = Nothing
                EditOptions(ds)
            End If

            EspressoLib.isi.ExitApplication(False)
            MainForm = New EspressoForm(splash)
            ' RegisterSessionEvents runs when the main form closes; the LicenseException path
            ' calls it directly at 412 with a fresh CancelEventArgs.
            AddHandler MainForm.Closing, AddressOf RegisterSessionEvents
            Application.Run(MainForm)
            ' Clearing MainForm after Run returns lets the Finally block skip disposing it again.
            MainForm = Nothing

            ' After the main window closes, an existing file named by PendingSetupFile is started
            ' elevated with InstallFolder as its arguments.
            If PendingSetupFile IsNot Nothing AndAlso PendingSetupFile.Length > 0 AndAlso File.Exists(PendingSetupFile) Then
                StartProcessAsAdmin(PendingSetupFile, InstallFolder)
            End If

        Catch lex As LicenseException
            ' The report is built before any dialog. With verbose or detailed logging, the full
            ' error is shown and the file named by the exception message, after environment
            ' variable expansion, is dumped into the trace.
            Dim report As String = BuildErrorReport(lex, True, False)
            If VerboseLogging OrElse DetailedErrors Then
                ShowError(lex, True, True, True)

                Dim licenseFile As String = Environment.ExpandEnvironmentVariables(lex.Message)
                If Not String.IsNullOrEmpty(licenseFile) AndAlso File.Exists(licenseFile) Then
                    Trace.WriteLine("********** ======================================= ********** ")
                    Trace.WriteLine(File.ReadAllText(licenseFile))
                    Trace.WriteLine("********** ======================================= ********** ")
                End If

                ' Choosing OK copies the report to the clipboard; the True argument keeps it there
                ' after the app exits.
                If MsgBox("Would you like to continue processing?", MsgBoxStyle.OkCancel, "Continue with current exception?") = MsgBoxResult.Ok Then
                    Clipboard.SetDataObject(report, True)
                End If
            ElseIf lex.ToString().ToLower().IndexOf("") = -1 Then
                ShowError(lex, True, True, True)
            End If

            Trace.WriteLine("********** ======================================= ********** ")
            Trace.WriteLine(Application.ProductName & "")
            Trace.WriteLine(report)

            ' This fallback file log is written only when no TextWriterTraceListener is
            ' registered; the StreamWriter appends to an existing file.
            Try
                If DetailedErrors OrElse VerboseLogging Then
                    Dim hasTextWriter As Boolean = False
                    For Each listener As Diagnostics.TraceListener In Trace.Listeners
                        If TypeOf listener Is TextWriterTraceListener Then
                            hasTextWriter = True
                            Exit For
                        End If
                    Next

                    If Not hasTextWriter Then
                        licenseLog = New StreamWriter(LogFilePath & "", True)
                        licenseLog.WriteLine("********** ======================================= ********** ")
                        licenseLog.WriteLine(DateTime.Now.ToString())
                        licenseLog.WriteLine(report)
                    End If
                End If
            Catch
            End Try

            ' The session cleanup is called here directly because the main form's Closing event
            ' may never have fired.
            RegisterSessionEvents(MainForm, New CancelEventArgs())

            Try
                ' Both patterns include the current ProductVersion; the whole first match is
                ' shown. Resetting report to empty means no box appears when neither pattern
                ' matches.
                Dim firstPattern As New Regex("" & Application.ProductVersion & "", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim secondPattern As New Regex("" & Application.ProductVersion & "", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                report = ""
                If firstPattern.IsMatch(lex.Message) Then
                    report = firstPattern.Matches(lex.Message)(0).Groups(0).Value.Trim()
                ElseIf secondPattern.IsMatch(lex.Message) Then
                    report = secondPattern.Matches(lex.Message)(0).Groups(0).Value.Trim()
                End If

                If report.Length > 0 Then
                    MsgBox("" & Application.ProductName & "" & Environment.NewLine & report, MsgBoxStyle.Critical, Application.ProductName & " - Pls. check your license!")

                    If DetailedErrors AndAlso licenseLog IsNot Nothing Then
                        licenseLog.WriteLine(DateTime.Now.ToString() & "" & Application.ProductName & "" & Environment.NewLine & report)
                    End If
                End If
            Catch
            End Try

            Try
                ' If the message matches this pattern, the matched text minus a trailing suffix is
                ' shown and the About dialog opens; Exit Try then skips the older-DLL check below.
                Dim versionPattern As New Regex("", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                If versionPattern.IsMatch(lex.Message) Then
                    report = versionPattern.Matches(lex.Message)(0).Groups(0).Value.Trim()
                    If report.EndsWith("") Then
                        report = report.Substring(0, report.Length - "".Length).Trim()
                    End If

                    MsgBox(report, MsgBoxStyle.Critical, Application.ProductName & " - Pls. check your license!")

                    If DetailedErrors AndAlso licenseLog IsNot Nothing Then
                        licenseLog.WriteLine(DateTime.Now.ToString() & "" & report)
                    End If

                    Dim aboutForm As New About()
                    aboutForm.ShowDialog()
                    aboutForm.Dispose()
                    aboutForm = Nothing
                    Exit Try
                End If

                ' The older-DLL branch logs report, which still holds text from the earlier
                ' pattern step.
                versionPattern = New Regex("", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                If versionPattern.IsMatch(lex.Message) Then

                    MsgBox("Sorry, 2-4-2005 Version of the DLL is no longer supported.", MsgBoxStyle.Critical, Application.ProductName & " - Pls. check your license!")

                    If DetailedErrors AndAlso licenseLog IsNot Nothing Then
                        licenseLog.WriteLine(DateTime.Now.ToString() & "" & report)
                    End If

                    Dim oldVersionAbout As New About()
                    oldVersionAbout.ShowDialog()
                    oldVersionAbout.Dispose()
                    oldVersionAbout = Nothing

                End If
            Catch
            End Try

            ' The license log is flushed and closed only when DetailedErrors is set.
            If DetailedErrors AndAlso licenseLog IsNot Nothing Then
                Try
                    licenseLog.Flush()
                    licenseLog.Close()
                Catch
                Finally
                    licenseLog = Nothing
                End Try
            End If

            Try
                Dim userDataPath As String = Application.LocalUserAppDataPath
                If Not String.IsNullOrEmpty(userDataPath) Then
                    userDataPath = Path.GetDirectoryName(userDataPath)
                    Process.Start(userDataPath)
                End If
                Process.Start(Application.CommonAppDataPath)
            Catch ex As Exception
                ' licenseLog is already Nothing here if it was closed at 481.
                If licenseLog IsNot Nothing Then
                    licenseLog.WriteLine("********** ======================================= ********** ")
                    licenseLog.WriteLine(DateTime.Now.ToString())
                    licenseLog.WriteLine(BuildErrorReport(ex, True, False))
                End If
            End Try

        Catch ex As Exception
            ' Any other exception is shown, then written to the error log under the same
            ' conditions as the license log; the Finally block closes that writer whenever it was
            ' opened.
            ShowError(ex, True, True, True)

            Try
                If DetailedErrors OrElse VerboseLogging Then
                    Dim hasTextWriter As Boolean = False
                    For Each listener As Diagnostics.TraceListener In Trace.Listeners
                        If TypeOf listener Is TextWriterTraceListener Then
                            hasTextWriter = True
                            Exit For
                        End If
                    Next

                    If Not hasTextWriter Then
                        errorLog = New StreamWriter(LogFilePath & "", True)
                        errorLog.WriteLine("********** ======================================= ********** ")
                        errorLog.WriteLine(DateTime.Now.ToString())
                        errorLog.WriteLine(BuildErrorReport(ex, True, False))
                    End If
                End If
            Catch
            Finally
                If errorLog IsNot Nothing Then
                    Try
                        errorLog.Flush()
                        errorLog.Close()
                    Catch
                    End Try
                    errorLog = Nothing
                End If
            End Try

        Finally
            ' The trace listener is closed and removed only when DetailedErrors is set.
            If DetailedErrors AndAlso TraceListener IsNot Nothing Then
                TraceListener.Close()
                Trace.Listeners.Remove(TraceListener)
                TraceListener = Nothing
            End If

            ' MainForm is still set here only when Run was never reached, as in restore mode, or
            ' when an exception left it assigned.
            If MainForm IsNot Nothing Then
                MainForm.Dispose()
                MainForm = Nothing
            End If

            If splash IsNot Nothing Then
                splash.Close()
                splash.Dispose()
            End If
        End Try

        Try
            ' ExitThread ends any message loop on this thread; errors from it are ignored.
            Application.ExitThread()
        Catch
        End Try

    End Sub
End Module
