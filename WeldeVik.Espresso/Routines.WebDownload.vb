' Downloads a file from a URL into a local folder while a progress popup shows how far it has got.
' Module-level state holds the byte counts, the failure and downloading flags, the popup flag and
' a start time. DownloadFile sets that state, chooses a proxy, wires the downloader's events to
' HandleDownloadProgress and OnDownloadCompleted, runs the transfer, and then judges success from
' the state left behind. ReportProgress turns each byte count into a rate and a percentage for the
' popup. A false return from the popup update sets the failure flag, and the progress handler then
' cancels the transfer. The module also holds a mail sender, a URL reachability check and shared
' enums, structures and state classes.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Partial Friend Module Routines

#Region "Sounds"

  Public Enum BeepType As Integer
    SimpleBeep = -1
    Ok = 0
    [Error] = 16
    Question = 32
    Warning = 48
    Information = 64
  End Enum

#End Region

#Region "File Download"

  ''' <summary>
  ''' Returns the full local path of the downloaded file, or Nothing when the transfer throws, is
  ''' cancelled or ends shorter than expected. lNumBytes is the expected size, and zero or less
  ''' means the size is unknown.
  ''' </summary>
  Public Function DownloadFile(ByVal sSourceUrl As String, ByVal sLocalDirectory As String, ByRef lNumBytes As Integer, _
                               ByVal bShowCompletedMessage As Boolean, _
                               ByVal bShowErrorMessages As Boolean, Optional ByRef frmOwner As System.Windows.Forms.Form = Nothing) As String
    Dim sFileName As String

    ' The trailing backslash lets the file name be appended directly. A newly created folder also
    ' gets its security updated before use.
    If sLocalDirectory.EndsWith("\") = False Then sLocalDirectory = sLocalDirectory & "\"
    If Directory.Exists(sLocalDirectory) = False Then
      Directory.CreateDirectory(sLocalDirectory)
      FileAndFolderSecurity.UpdateFileFolderSecurity(sLocalDirectory, False, False)
    End If

    ' Without an explicit owner, the dialogs and popups are parented to MainForm when it exists.
    If (frmOwner Is Nothing) AndAlso (Not MainForm Is Nothing) Then frmOwner = MainForm

    sFileName = sLocalDirectory & Right(sSourceUrl, Len(sSourceUrl) - InStrRev(sSourceUrl, "/"))
    Dim ffdDownloader As New CodeProject.Downloader.FileDownloader()
    ' A leftover file of the same name is removed, so the size check after the transfer measures
    ' only this download.
    If File.Exists(sFileName) = True Then File.Delete(sFileName)

    Dim sProxyUserID As String, sProxyPW As String
    ' When IsTrialExpired is set, the user is asked for credentials, and a proxy is set only if
    ' either answer is non-empty. Otherwise a configured ProxyAddress gets a proxy with stored
    ' credentials, and failing that the system default proxy is used.
    If IsTrialExpired = True Then
      sProxyUserID = InputBox("Proxy User ID", "Config", LastErrorMessage)
      sProxyPW = InputBox("Proxy Password", "Config", "")
      If Len(sProxyUserID) > 0 OrElse Len(sProxyPW) > 0 Then
        ffdDownloader.Proxy = New System.Net.WebProxy(ProxyAddress, False, Nothing, New System.Net.NetworkCredential(sProxyUserID, sProxyPW))
      End If
    ElseIf ProxyAddress <> Nothing AndAlso Len(ProxyAddress) > 0 Then
      ffdDownloader.Proxy = New System.Net.WebProxy(ProxyAddress, False, Nothing, New System.Net.NetworkCredential(LastErrorMessage, ProxyPassword))
    Else
      ffdDownloader.Proxy = System.Net.WebProxy.GetDefaultProxy()
    End If

    ' A TotalBytes of -1 marks the size as unknown, and any non-empty download then passes the
    ' final check. ReportProgress replaces TotalBytes with the length the server reports.
    If lNumBytes <> 0 AndAlso lNumBytes > 0 Then
      TotalBytes = lNumBytes
    Else
      TotalBytes = -1
    End If
    ' IsUpdateAvailable records whether the marquee popup is showing. ReportProgress updates the
    ' popup only while it is set, and the Finally block closes the popup and clears the flag.
    IsUpdateAvailable = ShowPopup("ProgressDownloadingTitle", "ProgressDownload", 100, PopupProgress.ProgressMode.Marquee, True, frmOwner)
    Try
      AddHandler ffdDownloader.DownloadComplete, AddressOf OnDownloadCompleted
      AddHandler ffdDownloader.ProgressChanged, AddressOf HandleDownloadProgress

      ' LastCheckTime is the start point of the rate in ReportProgress. The flags are reset so
      ' state from an earlier call does not carry into this one.
      LastCheckTime = Now
      DownloadFailed = False
      IsDownloading = True
      ' The checks after this Try read the state the events set during this call, so they rely on
      ' Download returning once the transfer has ended.
      ffdDownloader.Download(sSourceUrl, sLocalDirectory)
    Catch ex As Exception
      DownloadFailed = True
      BytesDownloaded = 0
      ' A message naming a WebException gets no dialog, and a 404 offers to report the missing URL
      ' to the activation service. A message about Ubuntu shows its own notice, and anything else
      ' goes to ShowError.
      If ex.Message.Trim().Contains("(System.Net.WebException)") Then
      ElseIf ex.Message.IndexOf("(404) Not Found") >= 0 Then
        If MessageBox.Show(frmOwner, "ErrorServerDataFile", "InfoTitle", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
          Try
            ShowPopup("ProgressDetectingServerDataTitle", "ProgressDetectingServerData", 0, PopupProgress.ProgressMode.Continuous, False, frmOwner)
            ' The URL becomes the exception message, with the original exception as the inner one,
            ' so BuildErrorReport includes both.
            Dim msgCreateTemplates As New System.Exception(sSourceUrl, ex)
            Dim svcDefault As New ActivationService.EspressoIDLicensingActivationServer
            If MainForm Is Nothing OrElse MainForm.License Is Nothing Then
              svcDefault.CreateTemplates(Nothing, BuildErrorReport(msgCreateTemplates, True, False))
            Else
              svcDefault.CreateTemplates(MainForm.License, BuildErrorReport(msgCreateTemplates, True, False))
            End If
          Catch msgCreateTemplatesUnavailable As Exception
          Finally
            ' The detection popup closes whether or not the report succeeds. Errors from the
            ' service are swallowed by the empty Catch.
            CloseStandardPopup("")
          End Try
        End If
      ElseIf ex.Message.StartsWith("Ubuntu") OrElse ex.Message.Contains("UbuntuUserSetup") Then
        MessageBox.Show(frmOwner, "ErrorDownloadUbuntu", "InfoTitle", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
      Else
        ShowError(ex, True, True, True)
      End If
    Finally
      ' The handlers are detached so the module-level subs keep no link to this downloader after
      ' the call.
      If Not ffdDownloader Is Nothing Then
        RemoveHandler ffdDownloader.DownloadComplete, AddressOf OnDownloadCompleted
        RemoveHandler ffdDownloader.ProgressChanged, AddressOf HandleDownloadProgress
        ffdDownloader = Nothing
      End If

      ' Closing the popup here removes it on success, on failure and after an exception.
      If IsUpdateAvailable = True Then
        CloseStandardPopup("")
        IsUpdateAvailable = False
      End If
    End Try

    If DownloadFailed = False Then
      ' Check to see if the file is fully downloaded or at least at the expected length by this point
      If BytesDownloaded > 0 Then
        ' Success needs at least one byte. With an unknown size that is enough; otherwise both the
        ' reported count and the file length on disk must equal TotalBytes. For example,
        ' TotalBytes 5000 with 4096 bytes read falls through to the cleanup below.
        If (TotalBytes <= 0) OrElse _
           (BytesDownloaded = TotalBytes AndAlso (New FileInfo(sFileName).Length = TotalBytes)) Then
          If bShowCompletedMessage = True Then MessageBox.Show(frmOwner, "InfoDownloadCompleted" & Environment.NewLine & Environment.NewLine & "<b>" & sFileName, "InfoTitle", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Return sFileName
        End If
      End If
    End If

    ' The retry notice appears only for an incomplete transfer that raised no exception, because
    ' the exception paths above have already reported.
    If bShowErrorMessages = True And DownloadFailed = False Then
      MessageBox.Show(frmOwner, "InfoDownloadRetry" & Environment.NewLine & Environment.NewLine & "ContactSupportLine", "InfoTitle", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End If

    ' A partial file is removed. A delete error is ignored, so the method still returns Nothing.
    If File.Exists(sFileName) = True Then
      Try
        File.Delete(sFileName)
      Catch ex As Exception
      End Try
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' ReportProgress may set DownloadFailed when the popup update returns false, and this same event
  ''' then cancels the transfer.
  ''' </summary>
  Private Sub HandleDownloadProgress(ByVal sender As Object, ByVal e As CodeProject.Downloader.DownloadEventArgs)
    IsDownloading = True
    ReportProgress(e.CurrentFileSize, e.TotalFileSize)
    If DownloadFailed = True Then
      CType(sender, CodeProject.Downloader.FileDownloader).Cancel()
    End If
  End Sub

  ''' <summary>
  ''' This only clears the downloading flag; DownloadFile decides success from the byte counts.
  ''' </summary>
  Private Sub OnDownloadCompleted(ByVal sender As Object, ByVal e As EventArgs)
    IsDownloading = False
  End Sub

  ''' <summary>
  ''' The rate is the average since LastCheckTime, and rates above 2048 bytes/s are shown in KB. For
  ''' example, 1,048,576 bytes after 4 s is 262,144 B/s, shown as 256 KB.
  ''' </summary>
  Public Sub ReportProgress(ByVal lBytesRead As Long, ByVal lFileLength As Long)
    Dim sMarqueeText As String

    Dim iDownloadRate As Double

    ' A start time a day or more old is reset to now.
    If Now.Subtract(LastCheckTime).TotalDays >= 1 Then LastCheckTime = Now

    iDownloadRate = lBytesRead / Now.Subtract(LastCheckTime).TotalSeconds

    If iDownloadRate > 2048 Then
      sMarqueeText = String.Format("ProgressComplete", (iDownloadRate / 1024).ToString("QuantityDisplayFormat"), "DataRateKBPerSec")
    Else
      sMarqueeText = String.Format("ProgressComplete", iDownloadRate.ToString("QuantityDisplayFormat"), "DataRateBytesPerSec")
    End If

    BytesDownloaded = lBytesRead

    If lFileLength <> -1 Then
      If TotalBytes <> lFileLength Then TotalBytes = lFileLength
      ' With a known length, the percent is bytes read over the length times 100: 512,000 of
      ' 2,048,000 bytes gives 25.
      If IsUpdateAvailable = True Then DownloadFailed = Not UpdateStandardPopup(CInt(lBytesRead / lFileLength * 100), String.Format("ProgressDownloadRateLength", (lBytesRead / 1024).ToString("QuantityDisplayFormat"), (lFileLength / 1024).ToString("QuantityDisplayFormat"), sMarqueeText), "")
    Else
      ' With an unknown length, the bar wraps every 1,048,576 bytes: 1,572,864 bytes read leaves
      ' 524,288, which gives 50.
      If IsUpdateAvailable = True Then DownloadFailed = Not UpdateStandardPopup((lBytesRead Mod 1048576L) / 1048576.0F * 100.0F, String.Format("ProgressDownloadRate", (lBytesRead / 1024).ToString("QuantityDisplayFormat"), sMarqueeText, Environment.NewLine), "")
    End If
  End Sub

  ''' <summary>
  ''' Sends a plain-text, high-priority message through System.Web.Mail, adding the attachment only
  ''' when a path is given. Any error is shown in a message box rather than thrown.
  ''' </summary>
  Private Sub SendMail(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, Optional ByVal sAttachment As String = Nothing)
    Dim emMessage As System.Web.Mail.MailMessage
    Dim emAttachment As System.Web.Mail.MailAttachment

    Try
      emMessage = New System.Web.Mail.MailMessage
      emMessage.To = sTo
      emMessage.BodyFormat = System.Web.Mail.MailFormat.Text
      emMessage.Priority = System.Web.Mail.MailPriority.High
      emMessage.From = sFrom
      emMessage.Subject = sSubject
      If sAttachment IsNot Nothing Then
        emAttachment = New System.Web.Mail.MailAttachment(sAttachment)
        emMessage.Attachments.Add(emAttachment)
      End If
      System.Web.Mail.SmtpMail.Send(emMessage)
      emMessage = Nothing
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Information, "InfoTitle")
    End Try
  End Sub

  ''' <summary>
  ''' Returns True only when a 200 status arrives within the timeout. Any other status, a timeout or
  ''' any exception gives False. The response is closed in Finally on every path.
  ''' </summary>
  Public Function IsUrlReachable(ByVal sServerURL As String, ByVal iTimeoutSeconds As Integer) As Boolean
    Dim sURL As String
    Dim httpRequest As System.Net.HttpWebRequest
    Dim httpResponse As System.Net.HttpWebResponse

    sURL = sServerURL

    IsUrlReachable = False

    Try
      httpRequest = DirectCast(System.Net.HttpWebRequest.Create(sURL), System.Net.HttpWebRequest)
      httpRequest.Timeout = iTimeoutSeconds * 1000    ' seconds times 1000

      httpResponse = DirectCast(httpRequest.GetResponse(), System.Net.HttpWebResponse)

      If httpResponse.StatusCode = System.Net.HttpStatusCode.OK Then
        ' 200 is success
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      Return False
    Finally
      If httpResponse IsNot Nothing Then httpResponse.Close()
      httpResponse = Nothing
      httpRequest = Nothing
    End Try
  End Function

#End Region

#Region "Shared Structures"
  ''' <summary>
  ''' The constructor leaves Caption unset and starts Items as an empty list with capacity 1.
  ''' ToString gives a label such as "Photo (Image)".
  ''' </summary>
  Public Structure FieldDescriptor
    Friend Name As String
    Friend DataType As FieldDataTypes
    Friend IsStatic As Boolean
    Friend Caption As String
    Friend IsDefaultSort As Boolean
    Friend Order As Integer
    Friend Items As ArrayList
    Public Sub New(ByVal NewName As String, ByVal NewDataType As FieldDataTypes, ByVal NewStatic As Boolean, ByVal NewDefaultSort As Boolean, ByVal NewOrder As Integer)
      Name = NewName
      DataType = NewDataType
      IsStatic = NewStatic
      IsDefaultSort = NewDefaultSort
      Items = New ArrayList(1)
      Order = NewOrder
    End Sub

    Public Overrides Function ToString() As String
      Return Name & " (" & DataType.ToString() & ")"
    End Function

    Public Enum FieldDataTypes As Integer
      Text = 0
      Image = 1
      BarCode = 2
      Conditional = 3
    End Enum
  End Structure

#End Region

  ''' <summary>
  ''' Option values start at their defaults: maxsize 1920, jpegquality 80, empty strings and false
  ''' flags.
  ''' </summary>
  Private Class EspressoArgs
    Public trace As Boolean = False
    Public licensedebug As Boolean = False
    Public noscale As Boolean = False
    Public maxsize As Integer = 1920
    Public jpegquality As Integer = 80
    Public proxyprompt As Boolean = False
    Public proxyaddress As String = ""
    Public proxyuserid As String = ""
    Public proxypassword As String = ""
    Public firstrun As Boolean = False
    Public datapath As String = ""
    Public backupfile As String = ""
    Public cameratype As String = ""
    Public Sub New()
      MyBase.New()
    End Sub
  End Class

  <Serializable()> _
  Public Class EspressoState
    Public ActiveTab As Integer
    Public QuickHelpPanelOpen As Boolean
    Public FormAnimation As Boolean
    Public Maximized As Boolean
    Public EspressoLocation As Point
    Public EspressoSize As Size
    Public AddDataSeparator1 As Single
    Public AddDataSeparator2 As Single
    Public DesignSeparator1 As Single
    Public DesignCardStaticVariableSeparator As Single
    Public DesignCardVariableShapeSeparator As Single
    Public ShapesColumnWidth As Integer
    Public DefaultImageFormat As String
    Public DesignViewMode As String
    Public PrintViewMode As String
    Public PrintPreview As Boolean
    Public SortedColumns As List(Of String)
    Public SortedAscending As List(Of Boolean)
    Public FixedColumns As List(Of String)
  End Class

  ''' <summary>
  ''' ActiveCardHolder starts at -1 and the column-width table starts empty. Save passes this
  ''' instance to SaveDataState and returns its result.
  ''' </summary>
  <Serializable()> Public Class DataState
    Public ActiveDesignTemplate As String
    Public ActiveCardHolder As Integer = -1
    Public AllCardHoldersColumnsWidths As Hashtable = New Hashtable()
    Public SelectedFieldsColumnWidth As Integer = 150

    Public Function Save(ByVal path As String) As Boolean
      Return SaveDataState(Me, path)
    End Function
  End Class

  Public Enum Role As Integer
    Unauthenticated = 0
    Administrator = 1
    DataEntry = 2
  End Enum

  Public Enum Shapes As Integer
    Rectangle = 0
    Line = 1
    Oval = 2
  End Enum

  ''' <summary>
  ''' AcquisitionMode and ImageAcquisition share the value 26, so no member holds 27 or 46, and
  ''' formatting 26 yields only one of the three names.
  ''' </summary>
  Public Enum DataSetField As Integer
    Slot1 = 1
    Slot2 = 2
    Slot3 = 3
    Slot4 = 4
    Slot5 = 5
    Slot6 = 6
    Slot7 = 7
    Slot8 = 8
    Slot9 = 9
    Slot10 = 10
    Slot11 = 11
    Slot12 = 12
    Slot13 = 13
    Slot14 = 14
    Slot15 = 15
    Slot16 = 16
    Slot17 = 17
    Slot18 = 18
    Slot19 = 19
    Slot20 = 20
    Slot21 = 21
    Slot22 = 22
    Slot23 = 23
    Slot24 = 24
    Slot25 = 25
    AcquireSource = 26
    ' The capture source is one setting: branches 1031/1033 write it as AcquireSource.
    AcquisitionMode = AcquireSource
    AutoUpdate = 28
    BackImagePath = 29
    Body = 30
    Brightness = 31
    CardCount = 32
    CardSize = 33
    ConfirmExit = 34
    Contrast = 35
    ControlLocations = 36
    Created = 37
    CreationDate = 38
    CurrentFilePath = 39
    DataName = 40
    DataOwner = 41
    DefaultPadding = 42
    EspressoVersion = 43
    ExportFolder = 44
    FieldLocations = 45
    ImageAcquisition = AcquireSource
    InstallDate = 47
    IsLocked = 48
    IsTrialExpired = 49
    LastAccessDate = 50
    LastBackup = 51
    LastErrorMessage = 52
    LastImported = 53
    LastPrintDate = 54
    LastRun = 55
    LastSaveDate = 56
    LastSerialNumber = 57
    LicenseeName = 58
    LogLevel = 59
    MaxImageSize = 60
    Modified = 61
    PinSelection = 62
    PrintBackground = 63
    ProxyPassword = 64
    Resolution = 65
    SchemaVersion = 66
    ShowGrid = 67
    ShowSplash = 68
    ShowToolbar = 69
    SnapToGrid = 70
    UpdateFolder = 71
    UseEncryption = 72
    Version = 73
  End Enum

  Public Enum CopyStatus As Integer
    Tier0 = 0
    Tier1 = 1
    Tier2 = 2
    Tier3 = 3
    BadCurrentMachineConfig = 4
    DownloadCancelled = 5
    Failed = 6
    FatalError = 7
    NoChanges = 8
    Succeeded = 9
    Success = 10
  End Enum

  Public Enum LicenseCheckMode As Integer
    Stage0 = 0
    Stage1 = 1
    Stage2 = 2
    Stage3 = 3
    Stage4 = 4
    Stage5 = 5
    Stage6 = 6
    Corporate = 7
    Designer = 8
    Espresso_ID_Upgrade_Table = 9
    Perpetual = 10
    Personal = 11
    Professional = 12
    Site = 13
    Student = 14
    Trial = 15
  End Enum

  ''' <summary>
  ''' Xml, Soap and Binary alias First, Second and Third, so each pair holds the same value.
  ''' </summary>
  Private Enum FormatKind As Integer
    First = 0
    Second = 1
    Third = 2
    Xml = First
    Soap = Second
    Binary = Third
  End Enum

End Module
