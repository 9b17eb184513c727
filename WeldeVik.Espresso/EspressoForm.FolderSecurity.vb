' Extends the main form with license-driven upgrade processing, species-type lookups in the form's
' data set, a nesting counter that suspends redraw, license-derived read-only properties and a
' pair of print classes, and adds a shared class for checking and changing file and folder
' permissions. ValidateLicense moves itself onto the UI thread, then runs the ID upgrade section
' and the incident response section in separate Try blocks, so a failure in one doesn't skip the
' other. The print controller and the print document share the _printFailed flag: the controller
' sets it when starting the job throws, and the document reads it on each page-settings query.
' UpdateFileFolderSecurity holds FolderSecurityLock for its whole run and calls itself for each
' subfolder.
Imports System.IO
Imports System.Drawing.Printing
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports Crownwood.Magic.Menus
Imports Xheo.Licensing

Imports EspressoLibrary
Imports EspressoControls

Partial Public Class EspressoForm
    Inherits Form

#Region "Declarations"

    Public Delegate Sub AcquireCancelDelegate()
    ''' <summary>
    ''' Has the same signature as ValidateLicense, so ValidateLicense can hand itself to
    ''' Control.Invoke when it is called from a worker thread.
    ''' </summary>
    Public Delegate Function ActionInvoker(ByVal License As ExtendedLicense, ByVal Interactive As Boolean) As Boolean
    Public Delegate Sub ImageAcquiredDelegate(ByVal Images As Bitmap())

    Public Enum PrintOrder
        DownThenRight
        RightThenDown
    End Enum

    Public Enum ImageAcquisition
        TWAIN
        WIA
        DirectShow
    End Enum

    ''' <summary>
    ''' Used only by FreezePainting, which sends WM_SETREDRAW with wParam 0 to stop repainting and 1
    ''' to resume it.
    ''' </summary>
    <DllImport("User32", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Boolean
    End Function

#End Region

    ''' <summary>
    ''' Returns False at once while the splash screen is shown. Otherwise it returns True when any
    ''' of the four upgrade keys holds a non-empty value and its section finishes without an
    ''' exception. In interactive mode it can also return True early from the expiry check. In each
    ''' section the plural key, which carries a table of upgrade scripts, takes precedence over the
    ''' singular key, which carries a message.
    ''' </summary>
    Private Function ValidateLicense(ByVal License As ExtendedLicense, ByVal Interactive As Boolean) As Boolean
        If IsSplashShown Then Return False

        If Me.InvokeRequired Then
            ' Invoke blocks until the UI thread has run this same method, and returns its result
            ' as Object, hence CBool.
            Return CBool(Me.Invoke(New ActionInvoker(AddressOf ValidateLicense), New Object() {License, Interactive}))
        End If

        If Interactive Then
            ' The expiry check runs only for interactive calls; when it returns True, no upgrade
            ' key is examined and no notification is shown.
            If Routines.CheckLicenseExpiry(License, Routines.LicenseCheckMode.Espresso_ID_Upgrade_Table, Interactive) Then
                Return True
            End If
        End If


        mdlUtils.NotifyUser(LoadString(1441))

        Dim oLicenseValues As New LicenseValuesCollection
        Dim bRetVal As Boolean = False

        LockForm(mcUpdate, False)
        LockForm(ToolbarPrimary, False)
        LockForm(ToolbarSecondary, False)

        Try
            ' A key that is present but empty counts as absent, so the singular key is tried next.
            If License.LicenseValues("Espresso_ID_Upgrades") IsNot Nothing AndAlso Len(License.LicenseValues("Espresso_ID_Upgrades")) > 0 Then
                mdlUtils.NotifyUser(LoadString(1443))

                ' acquire upgrade scripts table from license key
                GetLicenseValues(oLicenseValues, CStr(License.LicenseValues("Espresso_ID_Upgrades")))

                ' perform the actual updates
                Routines.CheckForUpdates(oLicenseValues, LoadString(1442), LoadString(1444), _dataSet, License.SerialNumber, Routines.IsExpired, Interactive, Nothing)
                ' Reached only if CheckForUpdates returns normally; if it throws, the Catch below
                ' reports the message and bRetVal keeps its earlier value.
                bRetVal = True

            ElseIf License.LicenseValues("Espresso_ID_Upgrade") IsNot Nothing AndAlso Len(License.LicenseValues("Espresso_ID_Upgrade")) > 0 Then
                Dim strEspressoIDUpgrade As String = CStr(License.LicenseValues("Espresso_ID_Upgrade"))
                mdlUtils.NotifyUser(LoadString(1446, strEspressoIDUpgrade))

                If Interactive Then
                    MsgBox(strEspressoIDUpgrade, MsgBoxStyle.OkOnly, LoadString(1444))
                End If

                bRetVal = True
            End If
        Catch exc As Exception
            ' Reports the failure but lets execution continue into the incident response section.
            mdlUtils.NotifyUserOfFailure(LoadString(1447, exc.Message))
        End Try

        Try
            If License.LicenseValues("Espresso_Incident_Response_Upgrades") IsNot Nothing AndAlso Len(License.LicenseValues("Espresso_Incident_Response_Upgrades")) > 0 Then
                mdlUtils.NotifyUser(LoadString(1449))

                ' acquire upgrade scripts table from license key
                GetLicenseValues(oLicenseValues, CStr(License.LicenseValues("Espresso_Incident_Response_Upgrades")))

                ' perform the actual updates
                Routines.CheckForUpdates(oLicenseValues, LoadString(1448), LoadString(1450), _dataSet, License.SerialNumber, Routines.IsExpired, Interactive, Nothing)
                bRetVal = True

            ElseIf License.LicenseValues("Espresso_Incident_Response_Upgrade") IsNot Nothing AndAlso Len(License.LicenseValues("Espresso_Incident_Response_Upgrade")) > 0 Then
                Dim strEspressoIRUpgrade As String = CStr(License.LicenseValues("Espresso_Incident_Response_Upgrade"))
                mdlUtils.NotifyUser(LoadString(1452, strEspressoIRUpgrade))

                If Interactive Then
                    MsgBox(strEspressoIRUpgrade, MsgBoxStyle.OkOnly, LoadString(1450))
                End If

                bRetVal = True
            End If

            ' If this second block throws, the Catch reports it and control falls through to End
            ' Function, so the caller gets False even when the first section set bRetVal to True.
            Return bRetVal
        Catch exc As Exception
            mdlUtils.NotifyUserOfFailure(LoadString(1453, exc.Message))
        End Try

    End Function

    Private Function GetValuesByKey(ByVal sType As String) As ArrayList
        Return CollectRecordValues(_dataSet, sType)
    End Function

    ''' <summary>
    ''' Finds the first species-type row whose control column equals sType, follows the
    ''' type-to-objects relation, and for each object takes the OBJECT_ID of its first color child
    ''' row as a string. Objects with no color rows are skipped. For example, a type with three
    ''' objects where one has no colors yields two IDs. An unknown type yields an empty list, never
    ''' Nothing.
    ''' </summary>
    Private Function CollectRecordValues(ByVal ods As DataSet, ByVal sType As String) As ArrayList
        Dim drTypes(), drObject As DataRow
        Dim drTypeObjects(), drColorObject() As DataRow
        Dim aryRetVal As ArrayList

        ' get list of object IDs
        drTypes = ods.Tables(SPECIES_TYPES_TABLE).Select(MakeWhereClause(SPECIES_TYPE_CONTROL, sType, DATA_TYPE_STRING))
        If drTypes.Length = 0 Then Return New ArrayList

        ' When several type rows match, only the first returned by Select is used.
        drTypeObjects = drTypes(0).GetChildRows(SPECIES_TYPES_OBJECTS)
        aryRetVal = New ArrayList(drTypeObjects.Length)
        For Each drObject In drTypeObjects
            drColorObject = drObject.GetChildRows(OBJECTS_COLORS)
            If drColorObject.Length > 0 Then
                aryRetVal.Add(CStr(drColorObject(0)(OBJECT_ID)))
            End If
        Next
        Return aryRetVal
    End Function

    Private Function GetCountByKey(ByVal sType As String) As Integer
        Return GetFirstRecordNumber(_dataSet, sType)
    End Function

    ''' <summary>
    ''' Returns the SPECIES_TYPE_INDEX value of the first matching type row, or -1 when sType
    ''' matches no row; it doesn't count rows.
    ''' </summary>
    Private Function GetFirstRecordNumber(ByVal ods As DataSet, ByVal sType As String) As Integer
        Dim drTypes() As DataRow

        drTypes = ods.Tables(SPECIES_TYPES_TABLE).Select(MakeWhereClause(SPECIES_TYPE_CONTROL, sType, DATA_TYPE_STRING))
        If drTypes.Length = 0 Then Return -1

        Return CInt(drTypes(0)(SPECIES_TYPE_INDEX))
    End Function

    ''' <summary>
    ''' Nesting counter for suspended painting. Only the first True sends WM_SETREDRAW 0, and only
    ''' the False that brings the count back to zero sends WM_SETREDRAW 1. For example, True, True,
    ''' False leaves PendingCount at 1 and the form still frozen; the next False turns painting back
    ''' on.
    ''' </summary>
    Public Property FreezePainting() As Boolean
        Get
            Return PendingCount > 0
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                ' A True that arrives while the form isn't a visible MDI child leaves the count
                ' unchanged, yet a later False still decrements it if another freeze is pending.
                If Me.IsMdiChild AndAlso Me.Visible Then
                    If 0 = PendingCount Then
                        PendingCount += 1
                        SendMessage(Me.Handle, WM_SETREDRAW, 0, 0)
                    Else
                        PendingCount += 1
                    End If
                End If
            Else
                ' An extra False at zero is ignored, so the count can't go negative.
                If 0 = PendingCount Then Return
                PendingCount -= 1
                If 0 = PendingCount Then
                    SendMessage(Me.Handle, WM_SETREDRAW, 1, 0)
                    ' Paint requests that arrived while redraw was off are not replayed, so the
                    ' form is refreshed once painting resumes.
                    Me.Refresh()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsLoading() As Boolean
        Get
            Return _isLoading
        End Get
    End Property

    Public Property CancelLoading() As Boolean
        Get
            Return DataEntryCanceled
        End Get
        Set(ByVal Value As Boolean)
            DataEntryCanceled = Value
        End Set
    End Property

    Public ReadOnly Property IsTrial() As Boolean
        Get
            Return IsLocked
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            If Not License Is Nothing Then Return License.SerialNumber
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Looks for Old_License_Key in this license's own values first, then in the base license's
    ''' extended license. Returns Nothing when there is no license or neither set of values has the
    ''' key.
    ''' </summary>
    Public ReadOnly Property OldSerialNumber() As String
        Get
            If Not License Is Nothing Then
                Dim strRetVal As String = Nothing

                If License.LicenseValues.Contains("Old_License_Key") Then
                    strRetVal = CStr(License.LicenseValues("Old_License_Key"))
                ElseIf License.BaseLicense.HasExtendedLicense AndAlso License.BaseLicense.ExtendedLicense.LicenseValues.Contains("Old_License_Key") Then
                    strRetVal = CStr(License.BaseLicense.ExtendedLicense.LicenseValues("Old_License_Key"))
                End If

                Return strRetVal
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TrialStart() As Date
        Get
            If Not License Is Nothing Then Return License.BaseLicense.KeyCreationDate
            ' Date is a value type, so Nothing here returns Date.MinValue rather than a null.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TrialEnd() As Date
        Get
            If Not License Is Nothing Then Return License.BaseLicense.ExpirationDate
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TrialDuration() As Integer
        Get
            If Not License Is Nothing Then Return License.BaseLicense.DurationDays
            ' For an Integer property, Nothing returns 0.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads the Configuration_Lock value, converts it with ToBin and decrypts it in Rijndael mode,
    ''' using two loaded strings as the decryption parameters.
    ''' </summary>
    Public ReadOnly Property Backdoor() As String
        Get
            If Not License Is Nothing Then
                Dim strRetVal As String = License.LicenseValues("Configuration_Lock")
                strRetVal = Decrypt(ToBin(strRetVal), LoadString(1455), LoadString(1456), ISICrypto.CryptoMode.Rijndael)

                Return strRetVal
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Catches any exception from the standard OnStartPrint, logs its message and marks the
    ''' document as failed instead of letting the exception escape. The cast in the Catch block
    ''' means it must be paired with a PageSettingsPrintDocument; any other document type would
    ''' throw InvalidCastException there.
    ''' </summary>
    Private Class SafePrintController
        Inherits StandardPrintController

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub OnStartPrint(ByVal document As System.Drawing.Printing.PrintDocument, ByVal e As System.Drawing.Printing.PrintEventArgs)
            Try
                MyBase.OnStartPrint(document, e)
            Catch exc As Exception
                CType(document, PageSettingsPrintDocument)._printFailed = True
                LogFileError(exc.Message)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' QueryPageSettings is raised before each page is printed, after OnStartPrint has run, so a
    ''' failure flagged at the start is seen on the first page query and ends the job.
    ''' </summary>
    Private Class PageSettingsPrintDocument
        Inherits PrintDocument

        ''' <summary>
        ''' Friend so that SafePrintController, a separate nested class, can set it.
        ''' </summary>
        Friend _printFailed As Boolean = False

        Protected Overrides Sub OnQueryPageSettings(ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs)
            ' this seems to be the only way to cancel a print job
            e.Cancel = _printFailed
            MyBase.OnQueryPageSettings(e)
        End Sub

    End Class

End Class

''' <summary>
''' Contains static members to assist in modifying file and folder permissions.
''' </summary>
Public Class FileAndFolderSecurity
    ''' <summary>
    ''' Demands Write and then Append code-access permission for the path. Either demand can raise
    ''' SecurityException, which gives False and, when DetailedErrors is on, a notice. Other
    ''' exceptions, such as those for a malformed path, are not caught here. The demands check the
    ''' code-access grant, not the file system's access control list.
    ''' </summary>
    Public Shared Function VerifyFileFolderSecurity(ByVal FileOrFolderPath As String) As Boolean
        Try
            Dim fp As FileIOPermission

            ' simulate saving something to the folder
            fp = New FileIOPermission(FileIOPermissionAccess.Write, FileOrFolderPath)
            fp.Demand()

            ' simulate appending something to the folder
            fp = New FileIOPermission(FileIOPermissionAccess.Append, FileOrFolderPath)
            fp.Demand()

            Return True
        Catch exc As SecurityException
            If Routines.DetailedErrors Then
                NotifyUserOfFailure(LoadString(1457, FileOrFolderPath))
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns inheritance back on for the path and deletes every explicit rule, so only inherited
    ''' rules remain. A path that is not an existing folder is treated as a file; if that file is
    ''' missing, GetAccessControl throws, and the Catch reports the error and returns False.
    ''' </summary>
    Public Shared Function ResetFileFolderSecurity(ByVal filename As String) As Boolean
        Try
            Dim diFile As DirectoryInfo = Nothing
            Dim fiFile As FileInfo = Nothing
            Dim fsfsCurrent As FileSystemSecurity

            If IO.Directory.Exists(filename) Then
                diFile = New DirectoryInfo(filename)
                fsfsCurrent = diFile.GetAccessControl()
            Else
                fiFile = New FileInfo(filename)
                fsfsCurrent = fiFile.GetAccessControl()
            End If

            ' let the file or folder inherit its permissions again
            fsfsCurrent.SetAccessRuleProtection(False, False)

            ' GetAccessRules(True, False, ...) returns only explicit rules, as a separate
            ' collection, so removing rules from fsfsCurrent doesn't disturb the loop.
            For Each fsarCurrent As FileSystemAccessRule In fsfsCurrent.GetAccessRules(True, False, GetType(NTAccount))
                fsfsCurrent.RemoveAccessRule(fsarCurrent)
            Next

            ' fiFile is set only in the file branch, so testing it first writes the security back
            ' through the object that read it.
            If Not fiFile Is Nothing Then
                fiFile.SetAccessControl(CType(fsfsCurrent, FileSecurity))
            ElseIf Not diFile Is Nothing Then
                diFile.SetAccessControl(CType(fsfsCurrent, DirectorySecurity))
            End If

            Return True

        Catch exc As Exception
            ReportFileError(LoadString(1458), filename, exc.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks existence and the ReadOnly attribute only; no access control entries are changed. On
    ''' Windows 6.x or later, paths under the common application data folder take a shorter branch.
    ''' Elsewhere, an existing folder is True only if it and every file directly in it carry the
    ''' ReadOnly attribute, and every subfolder also passes. For example, a read-only folder holding
    ''' one read-only file and one writable file gives False. A path that isn't an existing folder,
    ''' or a non-NT platform, gives False.
    ''' </summary>
    Public Shared Function UpdateFileFolderSecurity(ByVal FileOrFolderPath As String, Optional ByVal Recursive As Boolean = False, Optional ByVal ShowProgress As Boolean = False) As Boolean
        Dim bCancelled, bRetVal As Boolean
        Dim di As DirectoryInfo, fi As FileInfo

        Try
            Dim bMigratingPermissions As Boolean

            ' Paired with Release in the outer Finally, which runs on every exit, including the
            ' early returns inside.
            FolderSecurityLock.Acquire()

            Dim strAppData As String = GetCommonAppDataFolder()

            ' on Windows Vista and later the files and folders within the common application data folder are only checked
            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6 AndAlso FileOrFolderPath.ToLower().StartsWith(strAppData.ToLower()) Then
                bMigratingPermissions = File.Exists(FileOrFolderPath) OrElse Directory.Exists(FileOrFolderPath)

                If Recursive AndAlso Directory.Exists(FileOrFolderPath) Then
                    For Each fi In New DirectoryInfo(FileOrFolderPath).GetFiles()
                        ' And does not short-circuit, so after one failure every remaining file is
                        ' still checked and every subfolder is still visited.
                        bMigratingPermissions = bMigratingPermissions And File.Exists(fi.FullName)
                    Next

                    For Each di In New DirectoryInfo(FileOrFolderPath).GetDirectories()
                        bMigratingPermissions = bMigratingPermissions And UpdateFileFolderSecurity(di.FullName, Recursive, ShowProgress)
                    Next
                End If

                Return bMigratingPermissions
            End If


            If Directory.Exists(FileOrFolderPath) AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Try
                    Dim diParent As New DirectoryInfo(FileOrFolderPath)

                    If diParent.Exists Then
                        bRetVal = Directory.Exists(FileOrFolderPath)
                        bRetVal = bRetVal And CBool(CInt(diParent.Attributes) And CInt(FileAttributes.ReadOnly))

                        If Recursive Then
                            Try
                                Dim aryFiles() As FileInfo = diParent.GetFiles()

                                ' The file loop shows progress only when there are more than 100
                                ' files, but the folder loop below shows it for any number of
                                ' subfolders.
                                If ShowProgress AndAlso aryFiles.Length > 100 Then
                                    bCancelled = PopupProgress.ShowProgress(LoadString(1459), LoadString(1460, ItemPath(diParent), Environment.NewLine), aryFiles.Length, PopupProgress.ProgressMode.Indeterminate, True, Nothing)
                                End If

                                For Each fi In aryFiles
                                    ' When the progress dialog is up, each item polls it. A False
                                    ' from UpdateProgress returns False at once; the inner Finally
                                    ' closes the dialog and the outer Finally releases the lock.
                                    If bCancelled AndAlso Not PopupProgress.UpdateProgress(-1, String.Empty) Then
                                        Return False
                                    End If

                                    bRetVal = bRetVal And File.Exists(fi.FullName)
                                    bRetVal = bRetVal And CBool(CInt(fi.Attributes) And CInt(FileAttributes.ReadOnly))
                                Next
                            Finally
                                If bCancelled Then
                                    PopupProgress.CloseProgress("")
                                    ' Reset so that the folder loop's own ShowProgress result
                                    ' decides whether that loop polls a dialog.
                                    bCancelled = False
                                End If
                            End Try

                            Try
                                Dim aryFolders() As DirectoryInfo = diParent.GetDirectories()

                                If ShowProgress Then
                                    bCancelled = PopupProgress.ShowProgress(LoadString(1459), LoadString(1461), aryFolders.Length, PopupProgress.ProgressMode.Indeterminate, True, Nothing)
                                End If

                                For Each di In aryFolders
                                    If bCancelled AndAlso Not PopupProgress.UpdateProgress(-1, LoadString(734, ItemPath(di)), "") Then
                                        Return False
                                    End If

                                    ' Subfolders are always checked recursively and without
                                    ' progress, so only the top-level call can show dialogs. The
                                    ' application data branch instead passes ShowProgress through.
                                    bRetVal = bRetVal And UpdateFileFolderSecurity(di.FullName, True, False)
                                Next

                            Finally
                                If bCancelled Then
                                    PopupProgress.CloseProgress(String.Empty)
                                    bCancelled = False
                                End If
                            End Try
                        End If

                        Return bRetVal
                    Else
                        Dim fiThis As New FileInfo(FileOrFolderPath)

                        If fiThis.Exists Then
                            bRetVal = File.Exists(FileOrFolderPath)
                            Return bRetVal And CBool(CInt(fiThis.Attributes) And CInt(FileAttributes.ReadOnly))
                        Else
                            Return True
                        End If
                    End If
                Catch exc As Exception
                    ' Rethrown to the outer handlers, which report it when DetailedErrors is on
                    ' and return False.
                    Throw exc
                End Try

            Else
                Return False
            End If

        Catch exc As SecurityException
            If Routines.DetailedErrors Then
                NotifyUserOfFailure(LoadString(1462, exc.Message))
            End If
            Return False
        Catch exc As Exception
            If Routines.DetailedErrors Then
                NotifyUserOfFailure(LoadString(1462, exc.Message))
            End If
            Return False
        Finally
            FolderSecurityLock.Release()
        End Try

    End Function

    ''' <summary>
    ''' Grants Modify as an Allow rule to the account named by string 1463, on the file if one
    ''' exists at the path and otherwise on the folder. SetAccessRule replaces any existing Allow
    ''' rules for that account instead of merging with them. Any failure returns False without a
    ''' report.
    ''' </summary>
    Private Shared Function SetDirectorySecurity(ByVal FileName As String) As Boolean
        Dim fi As FileInfo
        Dim di As DirectoryInfo
        Dim fsar As FileSystemAccessRule
        Dim fs As FileSecurity
        Dim ds As DirectorySecurity
        Dim fsar2 As FileSystemAccessRule

        Try
            If IO.File.Exists(FileName) Then
                fi = New FileInfo(FileName)
                fs = fi.GetAccessControl()

                fsar = New FileSystemAccessRule(LoadString(1463), FileSystemRights.Modify, AccessControlType.Allow)
                fs.SetAccessRule(fsar)
                fi.SetAccessControl(fs)
            Else
                di = New DirectoryInfo(FileName)

                ds = di.GetAccessControl()

                fsar2 = New FileSystemAccessRule(LoadString(1463), FileSystemRights.Modify, AccessControlType.Allow)
                ds.SetAccessRule(fsar2)
                di.SetAccessControl(ds)
            End If

            Return True
        Catch exc As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' AddAccessRule merges the new rights with any existing rule for the account. With no
    ''' inheritance flags, the rule applies to the folder itself only, not to its contents.
    ''' Exceptions, for example for a missing folder, reach the caller.
    ''' </summary>
    Public Shared Sub AddDirectorySecurity(ByVal FileName As String, ByVal Account As String, ByVal Rights As FileSystemRights, ByVal ControlType As AccessControlType)
        ' Create a new DirectoryInfo object.
        Dim diFile As New DirectoryInfo(FileName)

        ' Get a DirectorySecurity object that represents the current security settings.
        Dim dsCurrent As DirectorySecurity = diFile.GetAccessControl()
        ' Add the FileSystemAccessRule to the security settings. 
        dsCurrent.AddAccessRule(New FileSystemAccessRule(Account, Rights, ControlType))

        ' Set the new access settings.
        diFile.SetAccessControl(dsCurrent)
    End Sub

    ''' <summary>
    ''' RemoveAccessRule strips only the given rights from a matching rule; its Boolean result is
    ''' discarded, so a rule that wasn't present passes silently.
    ''' </summary>
    Public Shared Sub RemoveDirectorySecurity(ByVal FileName As String, ByVal Account As String, ByVal Rights As FileSystemRights, ByVal ControlType As AccessControlType)
        ' Create a new DirectoryInfo object.
        Dim diFile As New DirectoryInfo(FileName)

        ' Get a DirectorySecurity object that represents the current security settings.
        Dim dsCurrent As DirectorySecurity = diFile.GetAccessControl()
        ' Remove the FileSystemAccessRule from the security settings. 
        dsCurrent.RemoveAccessRule(New FileSystemAccessRule(Account, Rights, ControlType))

        ' Set the new access settings.
        diFile.SetAccessControl(dsCurrent)
    End Sub

    ''' <summary>
    ''' Works like AddDirectorySecurity but through the static File methods; a missing file makes
    ''' GetAccessControl throw to the caller.
    ''' </summary>
    Public Shared Sub AddFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As FileSystemRights, ByVal controlType As AccessControlType)
        ' Get a FileSecurity object that represents the current security settings.
        Dim fileSecurity As FileSecurity = File.GetAccessControl(fileName)

        ' Add the FileSystemAccessRule to the security settings.
        fileSecurity.AddAccessRule(New FileSystemAccessRule(account, rights, controlType))

        ' Set the new access settings.
        File.SetAccessControl(fileName, fileSecurity)
    End Sub

    ''' <summary>
    ''' Removes only the given rights from a matching rule for the account; if no rule matches, the
    ''' file's security is written back unchanged.
    ''' </summary>
    Public Shared Sub RemoveFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As FileSystemRights, ByVal controlType As AccessControlType)
        ' Get a FileSecurity object that represents the current security settings.
        Dim fileSecurity As FileSecurity = File.GetAccessControl(fileName)

        ' Remove the FileSystemAccessRule from the security settings.
        fileSecurity.RemoveAccessRule(New FileSystemAccessRule(account, rights, controlType))

        ' Set the new access settings.
        File.SetAccessControl(fileName, fileSecurity)
    End Sub

End Class
