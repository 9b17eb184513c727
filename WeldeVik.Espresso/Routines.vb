' Holds the application's shared state as module-level Friend fields: settings with their
' defaults, folder and file paths, license and edition details, download progress, worker-thread
' handles and a DataSet, along with the names used for tables, columns, relations and file dialog
' filters. A module's members are shared, so code anywhere in the assembly reads and writes the
' same single copy, and a value set by one form is seen by every other. Native Windows functions
' for folder lookup, byte-size formatting, beeps, working-set trimming and DEP policy are declared
' at the end.
Option Strict On
Option Explicit On
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices

Imports CodeProject.Downloader
Imports Xceed.FileSystem

Partial Module Routines

#Region "Properties"
    Friend ImageSizeLimit As Integer = 1920
    Friend JpegQuality As Long = 80L
    Friend CompressBackup As Boolean = False
    Friend VerboseLogging As Boolean = False
    Friend ScaleImportedImages As Boolean = True
    Friend IsTrialExpired As Boolean = False
    Friend AlwaysOnTop As Boolean
    Friend ConfirmExit As Boolean = True
    Friend ProxyPassword As String
    Friend ProxyAddress As String
    Friend LastErrorMessage As String
    Friend DetailedErrors As Boolean = False
    Friend HighlightColor As Color = Color.Yellow
    Friend BackgroundColor As Color = Color.White
    Friend Const Printer6UpSettingsKey As String = "esp_6upPrinterSettings"
    ''' <summary>
    ''' File dialog filters are pairs of "label|patterns", with patterns separated by semicolons, so
    ''' this one offers two choices, and the first matches both .csv and .txt files.
    ''' </summary>
    Friend Const CsvFileFilter As String = "CSV Files (*.csv,*.txt)|*.csv;*.txt|All Files|*.*"
    Friend Const Printer8UpSettingsKey As String = "esp_8upPrinterSettings"
    Friend AppVersion As Version = New Version(1, 0, 0, 2)
    Friend TraceListener As ISITraceListeners.ISITraceListener
    Friend TraceLogFile As String
    Friend MainForm As EspressoForm

    Friend Const LicenseKeyPrimary As String = "<LICENSE_SERIAL_PRIMARY>"
    Friend Const LicenseKeySecondary As String = "<LICENSE_SERIAL_SECONDARY>"
    Friend PendingSetupFile As String
    Friend Downloader As FileDownloader
    Friend IsUpdateAvailable As Boolean
    Friend ActiveForm As Form = Nothing
    ''' <summary>
    ''' The instance is created when the module is first used, and WithEvents lets handlers in this
    ''' module attach to its events through Handles clauses.
    ''' </summary>
    Friend WithEvents FileEvents As New FileSystemEvents
    Friend IsInitialized As Boolean = False
    Friend IsDownloading As Boolean
    ''' <summary>
    ''' BytesDownloaded and TotalBytes are Long, so files over about 2 GB can be counted without the
    ''' overflow an Integer would hit.
    ''' </summary>
    Friend BytesDownloaded As Long
    Friend Const AppIdentifier As String = "EspressoID"
    Friend TotalBytes As Long
    Friend LastCheckTime As DateTime
    Friend DownloadFailed As Boolean
    ''' <summary>
    ''' This is the one Private field here, so only this module, including its other partial parts,
    ''' can read or change it.
    ''' </summary>
    Private CurrentState As FormatKind = FormatKind.Binary
    Friend ActiveProfile As String = Nothing
    Friend IsExpired As Boolean = False
    Friend IsLicensed As Boolean = False
    Friend InstallFolder As String
    Friend TempFolder As String
    Friend DaysRemaining As Integer
    ''' <summary>
    ''' WorkerThreadStart holds the delegate that a Thread runs once started, and WorkerThread keeps
    ''' the thread itself.
    ''' </summary>
    Friend WorkerThread As Thread
    Friend WorkerThreadStart As ThreadStart
    Friend AppDataSet As DataSet
    Friend IsDataLoaded As Boolean
    Friend IsSaveRequired As Boolean
    Friend Const AllFilesFilter As String = "All Files (*.*)|*.*"
    Friend TemplateFolder As String
    Friend ImportFilePath As String
    Friend BackupFolder As String
    Friend DefaultFilePath As String
    Friend ImageFolder As String
    Friend StaticImageFolder As String
#End Region

#Region "Constants"
    Friend Const PlaceholderText As String = ""
    Friend Const PlaceholderAlternate As String = ""
    Friend Const ProductName As String = "Espresso"
    Friend ConnectionString As String
    Friend DatabasePath As String
    Friend LogFilePath As String
    Friend Const CommonDataFolderToken As String = "%CommonApplicationData%"
    Friend Const ExecutableName As String = "EspressoID.exe"
    Friend Const LicenseBagFileName As String = "EspressoID.bag"
    Friend Const LatteEditionName As String = "EspressoID Latte"
    Friend Const MochaEditionName As String = "EspressoID Mocha"
    Friend Const AdminEditionName As String = "EspressoID Admin"
    Friend SelectedEdition As String
    Friend LicenseOwner As String
    Friend LicenseKey As String
    ''' <summary>
    ''' The lookahead rejects any name that contains two spaces, two hyphens or two underscores in a
    ''' row. The name must start with a letter or digit, then may go on with letters, digits,
    ''' underscores, hyphens or spaces. So "Staff ID" and "Staff-ID_2" pass, while "Staff  ID" and
    ''' "-Staff" fail.
    ''' </summary>
    Friend Const ValidNameRegex As String = "^(?!.*(  |--|__).*)[a-zA-Z0-9]+(\w|-| )*$"
    Friend DefaultReplacement As String
    Friend SortOrder As String

    Friend Const DynamicFieldsElement As String = "DynamicFields"

    Friend Const DYN_VALUE_COLUMN As String = "Value"

    'Table Stuffs
    Friend Const UserIdColumnName As String = "UserID"
    Friend Const PasswordColumnName As String = "Password"
    Friend Const ShowInListColumn As String = "esp_ShowInList"
    Friend Const DataEntryOrderColumn As String = "esp_DataEntryOrder"
    Friend Const DefaultSortColumn As String = "esp_DefaultSort"
    Friend Const ConditionalFieldRelation As String = "relConditionalField"
    Friend Const ConditionalDataRelation As String = "relConditionalData"

    Friend Const ImageFilesFilter As String = "Image Files (*.bmp,*.gif,*.jpg,*.jpeg,*.png,*.tif,*.tiff)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff"
    Friend Const RoleColumnName As String = "Role"
    Friend Const ConditionalIdForeignKey As String = "fk_ConditionalID"
    Friend Const DataIdForeignKey As String = "fk_DataID"

    Friend Const LoginsTableName As String = "Logins"
    Friend Const LinkedFieldsTableName As String = "LinkedFields"
    Friend Const PrimaryKeyColumn As String = "pk_id"
    Friend Const StaticFieldsTableName As String = "StaticFields"
    Friend Const FieldInfoTableName As String = "FieldInfo"
    Friend Const SettingsTableName As String = "Settings"

    Friend Const FieldNameColumn As String = "esp_FieldName"
    Friend Const StaticColumn As String = "esp_Static"
    Friend Const DataTypeColumn As String = "esp_DataType"
    Friend Const TemplateColumn As String = "esp_Template"
    Friend Const PrintedColumn As String = "esp_Printed"
    Friend Const PrintDateColumn As String = "esp_PrintDate"
#End Region

#Region "API declarations"
    ''' <summary>
    ''' nFolder is a CSIDL folder id, and the path is written into pszPath. That StringBuilder must
    ''' already have room for MAX_PATH characters. A return value of 0 means success.
    ''' </summary>
    <DllImport("shell32.dll")>
    Private Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal pszPath As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' The size is a 64-bit Long, so Long counters such as BytesDownloaded are passed as they are.
    ''' pszBuf must already hold cchBuf characters for the result to be written into.
    ''' </summary>
    Public Declare Function StrFormatByteSize64A Lib "Shlwapi.dll" (ByVal qdw As Long, ByVal pszBuf As String, ByVal cchBuf As Integer) As String

    ''' <summary>
    ''' SetLastError makes the Win32 error code available through Marshal.GetLastWin32Error when
    ''' this returns False.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Function MessageBeep(ByVal uType As BeepType) As Boolean
    End Function

    ''' <summary>
    ''' Passing -1 for both sizes asks Windows to move as much of the process's memory as it can out
    ''' of the working set.
    ''' </summary>
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByVal dwMinimumWorkingSetSize As Integer, ByVal dwMaximumWorkingSetSize As Integer) As Integer

    ''' <summary>
    ''' ExactSpelling makes the runtime bind to this exact export name without trying A or W
    ''' suffixes. DEP is turned on when dwFlags carries PROCESS_DEP_ENABLE.
    ''' </summary>
    <DllImport("kernel32.dll", ExactSpelling:=True)>
    Public Function SetProcessDEPPolicy(ByVal dwFlags As Integer) As IntPtr
    End Function
#End Region

End Module
