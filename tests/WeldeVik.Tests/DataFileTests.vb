Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Windows.Forms
Imports WeldeVik.Espresso
Imports Xheo.Licensing

Public Class DataFileTests
    Implements IClassFixture(Of DataFileTests.Window)

    ''' <summary>The real main window, opened once behind a test-supplied licence: the data-file jobs read it as Routines.MainForm.</summary>
    Public Class Window
        Implements IDisposable
        Public Sub New()
            Routines.MainForm = MainWindowTests.OpenWindow()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Routines.MainForm.Dispose()
            Routines.MainForm = Nothing
        End Sub
    End Class

    Private Shared Function NewFolder() As String
        Dim f As String = Path.Combine(Path.GetTempPath(), "r3df" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(f)
        Return f
    End Function

    Private Shared Function NewData(Optional ByVal current As Boolean = True) As DataSet
        Dim ds As New DataSet("[220]")
        Routines.AddFieldsTable(ds)
        Routines.AddDocumentsTable(ds)
        Routines.AddPinSourceTable(ds)
        Routines.AddSettingsTable(ds)
        If current Then
            Routines.AddUsersTable(ds)
            Routines.AddFieldLinksTable(ds)
        End If
        Dim r As DataRow = ds.Tables("Fields").NewRow()
        r("Name") = "Name"
        r("Order") = 1
        ds.Tables("Fields").Rows.Add(r)
        Return ds
    End Function

    <Fact> Public Sub DataFile_SavesAndReadsBack()
        Dim folder As String = NewFolder()
        Dim ds As DataSet = NewData()
        Assert.True(Routines.SaveDataSet(ds, folder))
        Dim back As DataSet = Routines.ReadDataSet(folder & "[1783]", "[1946]")
        Assert.Equal(TriState.True, Routines.GetDataSetState(back))
        Assert.Equal("Name", back.Tables("Fields").Rows(0)("Name"))
    End Sub

    <Fact> Public Sub ReadDataSet_RefusesAWrongPasswordWithAMessage()
        Dim folder As String = NewFolder()
        Routines.SaveDataSet(NewData(), folder)
        Dim seen As New List(Of String), back As DataSet
        Using t As Timer = MainWindowTests.Watch(seen)
            back = Routines.ReadDataSet(folder & "[1783]", "wrong")
        End Using
        Assert.Equal(TriState.False, Routines.GetDataSetState(back))
        Assert.Equal({"MessageBoxForm:"}, seen)
    End Sub

    ' Each of the three passwords fails with a message, the backup-password question and the recovery prompt are closed
    ' unanswered: recovery is cancelled (ending the program only once the window is created) and the file stays.
    <Fact> Public Sub OpenDataSet_RefusesADamagedFileAndKeepsIt()
        Dim folder As String = NewFolder()
        File.WriteAllBytes(folder & "[1783]", New Byte(999) {})
        Dim seen As New List(Of String), back As DataSet
        Assert.False(Routines.MainForm.Created)
        Using t As Timer = MainWindowTests.Watch(seen)
            back = Open(folder)
        End Using
        Assert.Null(back)
        Assert.Equal({"MessageBoxForm:", "MessageBoxForm:", "MessageBoxForm:", "MessageBoxForm:[1731]", "MessageBoxForm:[1984]"}, seen)
        Assert.True(File.Exists(folder & "[1783]"))
    End Sub

    Private Shared Function Open(ByVal folder As String) As DataSet
        Return Routines.OpenDataSet(False, folder)
    End Function

    <Fact> Public Sub OpenDataSet_OpensTheSavedFileAndRotatesItsBackups()
        Dim folder As String = NewFolder()
        Routines.SaveDataSet(NewData(), folder)
        Assert.Equal(TriState.True, Routines.GetDataSetState(Open(folder)))
        Assert.True(File.Exists(folder & "[1783][1961]"))
        Assert.False(File.Exists(folder & "[1783][1960]"))
        Dim ds As DataSet = Open(folder)
        Assert.Equal("Name", ds.Tables("Fields").Rows(0)("Name"))
        Assert.True(File.Exists(folder & "[1783][1960]"))
        Assert.True(File.Exists(folder & "[1783][1961]"))
        Assert.Null(Open(NewFolder()))
    End Sub
    <Fact> Public Sub OpenDataSet_UpgradesAnOldFileWithTheUsersAndLinksTables()
        Dim folder As String = NewFolder()
        Routines.SaveDataSet(NewData(False), folder)
        Dim ds As DataSet = Open(folder)
        Assert.True(ds.Tables.Contains("Users"))
        Assert.True(ds.Tables.Contains("FieldLinks"))
        Assert.True(Routines.ReadDataSet(folder & "[1783]", "[1946]").Tables.Contains("Users"))
    End Sub

    <Fact> Public Sub Settings_AreKeptInTheDataFile()
        Dim folder As String = NewFolder()
        Dim ds As DataSet = NewData()
        Dim day As New Date(2024, 5, 6)
        Routines.SetDataSetValue(ds, Routines.DataSetField.InstallDate, day)
        Routines.SaveDataSet(ds, folder)
        ds = Routines.ReadDataSet(folder & "[1783]", "[1946]")
        Assert.Equal(day, CDate(Routines.GetDataSetValue(ds, Routines.DataSetField.InstallDate)))
        Assert.NotEqual(Date.MinValue, CDate(Routines.GetDataSetValue(ds, Routines.DataSetField.Created)))
    End Sub

    <Fact> Public Sub Passwords_AsPromptPasswordAndManagePasswordCheckThem()
        Dim ds As DataSet = NewData()
        Assert.True(Routines.PromptPassword(ds, Routines.Role.Administrator))
        Assert.True(Routines.ManagePassword(ds, Routines.Role.Administrator))
        Assert.False(Routines.ManagePassword(Nothing, Routines.Role.Administrator))
        Routines.ChangePwd(ds, "Administrator", "s3cret", Routines.Role.Administrator)
        Assert.True(Routines.IsPassword(ds, Routines.Role.Administrator))
        Assert.Equal(Routines.Role.Administrator, Routines.UsrTarget(ds, "Administrator", "s3cret"))
        Assert.Equal(Routines.Role.Unauthenticated, Routines.UsrTarget(ds, "Administrator", "wrong"))
        Assert.False(Routines.IsPassword(ds, Routines.Role.DataEntry))
        ' A user saved without a password keeps the role stored for them.
        Routines.ChangePwd(ds, "Clerk", "", Routines.Role.DataEntry)
        Assert.Equal(Routines.Role.DataEntry, Routines.UsrTarget(ds, "Clerk", ""))
        Dim seen As New List(Of String)
        Using t As Timer = MainWindowTests.Watch(seen)
            Assert.Equal(Routines.Role.Unauthenticated, Routines.UsrTarget(ds, "nobody", "s3cret"))
        End Using
        Assert.Equal({"MessageBoxForm:Login"}, seen)
    End Sub

    <Fact> Public Sub WindowState_SavesAndLoadsBack()
        Dim folder As String = NewFolder()
        Dim e As New Routines.EspressoState With {.ActiveTab = 2, .EspressoSize = New Size(640, 480)}
        Assert.True(Routines.SaveState(e, folder))
        Dim back As Routines.EspressoState = Nothing
        Routines.LoadState(back, folder)
        Assert.Equal(2, back.ActiveTab)
        Assert.Equal(New Size(640, 480), back.EspressoSize)
    End Sub

    <Fact> Public Sub Licence_NothingIsFoundHereAndKeysAreChecked()
        Assert.Null(Routines.FindLicensePath("WeldeVik"))
        Dim removed As Boolean = False
        Routines.CheckVersionLimits(removed)
        Assert.False(removed)
        Assert.False(Routines.CheckLicenseExpiry(New ExtendedLicense(), Routines.LicenseCheckMode.Trial, False))
        For Each key As String In New String() {"ABCDE-12345-FGHIJ-67890", "12"}
            Assert.False(Routines.ValidateLicenseKey(key, "[1731]"))
        Next
    End Sub
    <Fact> Public Sub Archive_BacksUpAFolderAndRestoresIt()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(folder & "[735]")
        File.WriteAllText(folder & "[735]/[890]", "card data")
        Dim zip As String = NewFolder() & "backup.zip"
        Assert.True(Routines.CreateProtectedArchive(folder, zip, "note", "pw", "[220]"))
        Dim target As String = NewFolder()
        Assert.True(Routines.ExtractArchive(zip, target))
        Assert.Equal("card data", File.ReadAllText(target & "[890]"))
        Assert.True(Routines.CreateArchiveWithRetry(zip, NewFolder()))
    End Sub

    <Fact> Public Sub Archive_TheHiddenFilterLeavesOtherFilesOut()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(folder & "[735]")
        File.WriteAllText(folder & "[735]/[1783]", "data file")
        Dim zip As String = NewFolder() & "backup.zip"
        Assert.False(Routines.CreateProtectedArchive(folder, zip, "note", "pw", "[220]"))
        Dim target As String = NewFolder()
        Assert.True(Routines.ExtractArchive(zip, target))
        Assert.Empty(Directory.GetFiles(target))
    End Sub
    <Fact> Public Sub Update_DownloadsAFileFromALocalUrl()
        Dim source As String = NewFolder() & "update.zip"
        File.WriteAllBytes(source, New Byte(9999) {})
        Dim target As String = NewFolder()
        Dim size As Integer = 10000
        Dim saved As String = Routines.DownloadFile(New Uri(source).AbsoluteUri, target, size, False, False)
        Assert.Equal(10000L, New FileInfo(saved).Length)
    End Sub
    Friend Shared Function Logged(ByVal job As Action) As String
        Dim log As New StringWriter()
        Dim listener As New TextWriterTraceListener(log)
        Trace.Listeners.Add(listener)
        Try
            job()
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Return log.ToString()
    End Function

    <Fact> Public Sub ActivateLicense_IsRefusedByTheServerAndGivesNoLicence()
        Dim trial As New ExtendedLicense() With {.IsTrial = True}
        Assert.Same(trial, Routines.ActivateLicense(trial, False))
        Using listener As New Net.HttpListener()
            Dim url As String = "http://127.0.0.1:" & (20000 + New Random().Next(20000)) & "/"
            listener.Prefixes.Add(url)
            listener.Start()
            listener.BeginGetContext(Sub(ar) listener.EndGetContext(ar).Response.Close(), Nothing)
            Dim license As New ExtendedLicense()
            license.Limits.Add(New ActivationLimit() With {.IsActivated = True, .Url = url})
            Call New ExtendedLicensePack().Add(license)
            Dim result As ExtendedLicense = license
            Assert.Contains("refused", Logged(Sub() result = Routines.ActivateLicense(license, False)))
            Assert.Null(result)
        End Using
    End Sub

    <Fact> Public Sub Reports_AreBuiltAndTheirSendingIsRefused()
        Dim report As String = Routines.BuildErrorReport(New InvalidOperationException("disk full"), True)
        Assert.Contains("disk full", report)
        Assert.Contains("InvalidOperationException", report)
        Assert.Contains("refused", Logged(Sub() Routines.SendReport(ReportBug.ReportTypes.BugReport, "Ann", "ann@example.org", "", "", "Crash", "It broke", report)))
    End Sub
End Class
