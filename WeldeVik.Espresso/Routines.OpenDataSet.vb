' Opens the application's data file as a DataSet by trying several passwords, keeps two rotating
' backup copies beside it, upgrades older schemas, and stops the background worker thread.
' OpenDataSet is the entry point. It reads through ReadDataSet and judges each result with
' GetDataSetState: True means the read worked, False means try the next password, and UseDefault
' ends the search without rotating backups. Any state other than True passes the file to
' ResolveDataSet, which asks the user through message boxes and may end the process through
' MainForm. Both routines build backup paths from the data file's full name plus fixed suffixes,
' so those suffixes must stay in step.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Resources
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Security.Cryptography
Imports System.Threading.Thread

Partial Module Routines

#Region "Common variables"

#End Region

#Region "Settings routines"


#End Region

#Region "Common Error Handling Routines"

#End Region

#Region "Common messaging routines"


#End Region

#Region "Database Files Related Routines"
#End Region

#Region "Custom Class Definitions"

#End Region

#Region "Other Common Routines"

#End Region

#Region "Parameters class"
#End Region

#Region "Settings save & load"

#End Region

#Region "Startup & Exit tasks"

    Public Sub OnApplicationIdle(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

#End Region

#Region "Background updates thread support"

    ''' <summary>
    ''' Waits for WorkerThread to finish and then releases it. Whenever the field is set, it ends as
    ''' Nothing, however the thread was left.
    ''' </summary>
    Public Sub StopWorker()
        If WorkerThread IsNot Nothing Then
            Dim state As System.Threading.ThreadState = WorkerThread.ThreadState
            ' Stopped, Suspended and Unstarted threads are not joined; they skip straight to
            ' clearing the field.
            If state <> System.Threading.ThreadState.Stopped AndAlso state <> System.Threading.ThreadState.StopRequested AndAlso state <> System.Threading.ThreadState.Suspended AndAlso state <> System.Threading.ThreadState.Unstarted Then
                Select Case state
                    Case System.Threading.ThreadState.StopRequested, System.Threading.ThreadState.AbortRequested, System.Threading.ThreadState.SuspendRequested
                        ' A thread that already has a pending request gets a shorter 5 second
                        ' wait.
                        WorkerThread.Join(5000)
                    Case System.Threading.ThreadState.Running, System.Threading.ThreadState.Background, System.Threading.ThreadState.WaitSleepJoin
                        ' A live thread gets 10 seconds to finish on its own. It is aborted, with
                        ' a further 10 second wait, only if it still reports a live state after
                        ' that.
                        WorkerThread.Join(10000)
                        Select Case WorkerThread.ThreadState
                            Case System.Threading.ThreadState.Running, System.Threading.ThreadState.Background, System.Threading.ThreadState.WaitSleepJoin
                                WorkerThread.Abort()
                                WorkerThread.Join(10000)
                        End Select
                End Select
            End If
            WorkerThread = Nothing
        End If
    End Sub

#End Region

#Region "Preview window support"

#End Region

#Region "Searching and filtering"

#End Region

#Region "Serialization / Deserialization"

#End Region

#Region "Database open & configure"

    ''' <summary>
    ''' Returns the loaded DataSet, a freshly built one, a restored backup, or Nothing when the data
    ''' file is missing, not readable and writable, or set aside by ResolveDataSet. allowCreate only
    ''' matters when reading ends in the False state.
    ''' </summary>
    Public Function OpenDataSet(ByVal allowCreate As Boolean, Optional ByVal folder As String = "", Optional ByVal password As String = Nothing, Optional ByVal backupPassword As String = Nothing) As DataSet
        Dim ds As DataSet = Nothing
        Dim dataFile As FileInfo = Nothing
        Dim hint As String = Nothing

        ' An empty folder falls back to DefaultFilePath. The data file name is then appended
        ' directly, so folder must already end with a separator.
        If Len(folder) = 0 Then
            folder = DefaultFilePath
        End If

        Try
            ' The order of this list is the order in which passwords are tried. The fixed entry
            ' comes first, then the caller's password or MainForm.DataPassword, then the caller's
            ' backup password or MainForm.BackupPassword. For example, password "abc" with no
            ' backup password gives [fixed, "abc", MainForm.BackupPassword].
            Dim passwords As New ArrayList(3)
            passwords.Add("[1946]")
            If password = Nothing OrElse Len(password) = 0 Then
                ' The local password is overwritten too, so later code sees the effective value
                ' and not the caller's empty one.
                password = MainForm.DataPassword
                passwords.Add(MainForm.DataPassword)
            Else
                passwords.Add(password)
            End If
            If backupPassword = Nothing OrElse Len(backupPassword) = 0 Then
                backupPassword = MainForm.BackupPassword
                passwords.Add(MainForm.BackupPassword)
            Else
                passwords.Add(backupPassword)
            End If

            Dim filePath As String = folder & "[1783]"
            dataFile = New FileInfo(filePath)
            If dataFile.Exists Then
                Dim rights As New EspressoLib.UserFileAccessRights(filePath)
                Trace.WriteLine(String.Format("[1957]", filePath))
                Trace.WriteLine(rights.ToString())
                ' Both read and write access are needed, because a successful open rewrites the
                ' backup files next to the data file.
                If Not rights.CanRead OrElse Not rights.CanWrite Then
                    MessageBox.Show(String.Format("[1958]", Environment.NewLine, filePath), "[1959]", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ' The process is ended only once the main form exists. Before that, the caller
                    ' just receives Nothing.
                    If MainForm.Created Then
                        MainForm.IsExiting = True
                        End
                    End If
                    Return Nothing
                End If

                For Each pwd As String In passwords
                    ds = ReadDataSet(filePath, pwd)
                    ' The first password that reads the file wins. False moves on to the next
                    ' password, while UseDefault stops the loop with ds as read and without
                    ' touching the backups.
                    Select Case GetDataSetState(ds)
                        Case TriState.True
                            Try
                                ' Backup rotation on a good read: the older copy is deleted, the
                                ' newer copy becomes the older one, and the current file is copied
                                ' as the new newer copy. This leaves at most two generations.
                                ' Failures are ignored, so a locked backup never blocks opening
                                ' the data.
                                If File.Exists(dataFile.FullName & "[1960]") Then
                                    File.Delete(dataFile.FullName & "[1960]")
                                End If
                                If File.Exists(dataFile.FullName & "[1961]") Then
                                    File.Move(dataFile.FullName & "[1961]", dataFile.FullName & "[1960]")
                                End If
                            Catch ex As Exception
                            End Try
                            Try
                                dataFile.CopyTo(dataFile.FullName & "[1961]")
                            Catch ex As Exception
                            End Try
                            Exit For
                        Case TriState.False
                        Case TriState.UseDefault
                            Exit For
                    End Select
                Next
            Else
                Return Nothing
            End If

            ' If every password gave False, this manual prompt only appears when backupPassword is
            ' still empty, which means neither the caller nor MainForm.BackupPassword supplied
            ' one. The user must answer Yes to two questions before being asked for a password.
            If GetDataSetState(ds) = TriState.False Then
                If backupPassword Is Nothing OrElse Len(backupPassword) = 0 Then
                    If MsgBox("[1962]", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "[1731]") = MsgBoxResult.Yes AndAlso MsgBox("[1963]", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "[1731]") = MsgBoxResult.Yes Then
                        RequestPassword(backupPassword, hint, "[1964]", False)
                        ' The file is read again only if backupPassword is non-empty after the
                        ' prompt. Otherwise ds keeps its False state.
                        If backupPassword IsNot Nothing AndAlso Len(backupPassword) > 0 Then
                            ds = ReadDataSet(filePath, backupPassword)
                        End If
                    End If
                End If
            End If

            ' Recovery runs for False and also for UseDefault, using the same fixed entry that
            ' heads the password list.
            If GetDataSetState(ds) <> TriState.True Then
                ds = ResolveDataSet(dataFile.FullName, "[1946]", backupPassword)
            End If

            If GetDataSetState(ds) <> TriState.False Then
                Dim dataVersion As Version = GetDataSetVersion(ds)
                If dataVersion Is Nothing OrElse dataVersion.CompareTo(New Version(1, 0, 0, 1)) < 0 Then
                    If Not ds.Tables.Contains("[207]") Then
                        AddSettingsTable(ds)
                        ' Each table added in this block is saved at once through SaveDataSet. The
                        ' field links table added below is not saved here.
                        SaveDataSet(ds, folder)
                    End If
                    If Not ds.Tables.Contains("[209]") Then
                        AddUsersTable(ds)
                        SaveDataSet(ds, folder)
                    End If
                End If
                If dataVersion Is Nothing OrElse dataVersion.CompareTo(New Version(1, 0, 0, 2)) < 0 Then
                    AddFieldLinksTable(ds)
                End If
            ElseIf allowCreate Then
                Dim lastAccess As Date = CDate(GetDataSetValue(ds, DataSetField.LastAccessDate))
                Dim installDate As Date = CDate(GetDataSetValue(ds, DataSetField.InstallDate))

                ' The stored last access date is rejected when it is unset or more than 13 hours
                ' in the future. For example, a value of Now plus 14 hours triggers the prompt,
                ' and Now plus 12 hours does not.
                If lastAccess = Date.MinValue OrElse lastAccess > Now.AddHours(13) Then
                    If MsgBox("[1965]" & Application.ProductName & "[1966]" & Environment.NewLine & Environment.NewLine & "[1967]", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "[1968]") = MsgBoxResult.Cancel Then
                        If MainForm.Created Then
                            MainForm.IsExiting = True
                            End
                        End If
                    Else
                        ' OK replaces the data with an empty DataSet holding all six tables. The
                        ' install date comes from MainForm and the last access time is stamped as
                        ' Now.
                        ds = New DataSet("[220]")
                        AddFieldsTable(ds)
                        AddDocumentsTable(ds)
                        AddPinSourceTable(ds)
                        AddSettingsTable(ds)
                        AddUsersTable(ds)
                        AddFieldLinksTable(ds)
                        SetDataSetValue(ds, DataSetField.InstallDate, MainForm.InstallDate)
                        SetDataSetValue(ds, DataSetField.LastAccessDate, Now)
                    End If
                End If

                ' A second check on the stored install date: it is rejected when unset or later
                ' than Now. This check still runs after the block above, even if that block
                ' already built a new DataSet.
                If installDate = Date.MinValue OrElse installDate > Now Then
                    If MsgBox("[1965]" & Application.ProductName & "[1966]" & Environment.NewLine & Environment.NewLine & "[1967]", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "[1968]") = MsgBoxResult.Cancel Then
                        If MainForm.Created Then
                            MainForm.IsExiting = True
                            End
                        End If
                    Else
                        Dim firstRun As Date = MainForm.InstallDate
                        Dim lastRun As Date = MainForm.LastRunDate
                        ' The comparisons use MainForm's install date plus TrialDays and its last
                        ' run date against Now. When any of them holds, the About dialog is shown
                        ' and the process ends unconditionally. Otherwise a new DataSet is built
                        ' exactly as above.
                        If firstRun >= Now OrElse firstRun.AddDays(MainForm.TrialDays) >= Now OrElse lastRun > Now Then
                            MsgBox("[1969]", MsgBoxStyle.Critical, "[1970]")
                            Dim aboutForm As New About()
                            aboutForm.ShowDialog(MainForm)
                            aboutForm.Dispose()
                            aboutForm = Nothing
                            MainForm.IsExiting = True
                            End
                        Else
                            ds = New DataSet("[220]")
                            AddFieldsTable(ds)
                            AddDocumentsTable(ds)
                            AddPinSourceTable(ds)
                            AddSettingsTable(ds)
                            AddUsersTable(ds)
                            AddFieldLinksTable(ds)
                            SetDataSetValue(ds, DataSetField.InstallDate, MainForm.InstallDate)
                            SetDataSetValue(ds, DataSetField.LastAccessDate, Now)
                        End If
                    End If
                End If
            End If

            Return ds
        Catch ex As Exception
            ' Any exception is traced with the method name, message and stack. Recovery then runs
            ' with no passwords, so ResolveDataSet falls back to MainForm's passwords.
            Trace.WriteLine("" & (New StackFrame()).GetMethod().Name & "[222]" & ex.Message & "[222]" & ex.StackTrace)
            Return ResolveDataSet(dataFile.FullName, Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Recovers a data file that could not be read. Yes tries the backups; No sets all files aside
    ''' after confirmation; Cancel ends the process. It returns the restored DataSet or Nothing.
    ''' </summary>
    Private Function ResolveDataSet(ByVal filePath As String, Optional ByVal password As String = Nothing, Optional ByVal backupPassword As String = Nothing) As DataSet
        Dim restored As DataSet = Nothing
        Dim newerBackup As FileInfo = Nothing
        Dim olderBackup As FileInfo = Nothing
        Dim backupDate As Date = Nothing

        Try
            ' Empty arguments fall back to MainForm's passwords, the same defaults OpenDataSet
            ' uses.
            If password = Nothing OrElse Len(password) = 0 Then
                password = MainForm.DataPassword
            End If
            If backupPassword = Nothing OrElse Len(backupPassword) = 0 Then
                backupPassword = MainForm.BackupPassword
            End If

            Dim dataFile As New FileInfo(filePath)
            If File.Exists(dataFile.FullName & "[1961]") Then
                newerBackup = New FileInfo(dataFile.FullName & "[1961]")
            End If
            If File.Exists(dataFile.FullName & "[1960]") Then
                olderBackup = New FileInfo(dataFile.FullName & "[1960]")
            End If

            Select Case MsgBox("[1983]", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Critical, "[1984]")
                Case MsgBoxResult.Ok, MsgBoxResult.Yes
                    ' The newer backup is tried first, with the data password and then the backup
                    ' password. The older backup is used only if the newer one still fails, tried
                    ' the same way. backupDate reports the last write time of whichever file was
                    ' read last.
                    If newerBackup IsNot Nothing Then
                        restored = ReadDataSet(newerBackup.FullName, password)
                        If GetDataSetState(restored) = TriState.False AndAlso backupPassword IsNot Nothing AndAlso Len(backupPassword) > 0 Then
                            restored = ReadDataSet(newerBackup.FullName, backupPassword)
                        End If
                        If GetDataSetState(restored) <> TriState.True AndAlso olderBackup IsNot Nothing Then
                            restored = ReadDataSet(olderBackup.FullName, password)
                            If GetDataSetState(restored) = TriState.False AndAlso backupPassword IsNot Nothing AndAlso Len(backupPassword) > 0 Then
                                restored = ReadDataSet(olderBackup.FullName, backupPassword)
                            End If
                            backupDate = olderBackup.LastWriteTime
                        Else
                            backupDate = newerBackup.LastWriteTime
                        End If
                    ElseIf olderBackup IsNot Nothing Then
                        restored = ReadDataSet(olderBackup.FullName, password)
                        If GetDataSetState(restored) = TriState.False AndAlso backupPassword IsNot Nothing AndAlso Len(backupPassword) > 0 Then
                            restored = ReadDataSet(olderBackup.FullName, backupPassword)
                        End If
                        backupDate = olderBackup.LastWriteTime
                    End If

                    If GetDataSetState(restored) = TriState.True Then
                        MsgBox("[1985]" & Environment.NewLine & "[1986]" & backupDate.ToString(), MsgBoxStyle.Information, "[1987]")
                        Return restored
                    End If
                    ' UseDefault is also returned to the caller, with a different message from a
                    ' clean restore.
                    If GetDataSetState(restored) = TriState.UseDefault Then
                        MsgBox("[1988]" & Environment.NewLine & "[1986]" & backupDate.ToString(), MsgBoxStyle.Information, "[1987]")
                        Return restored
                    End If

                    ' When no backup reads, answering Yes ends the process, but only if the main
                    ' form exists. Any other path falls through and renames the files.
                    If MsgBox("[1989]" & Environment.NewLine & Environment.NewLine & "[1990]" & Application.ProductName & "[1991]" & Environment.NewLine & "[1992]", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "[1987]") = MsgBoxResult.Yes AndAlso MainForm.Created Then
                        MainForm.IsExiting = True
                        End
                    End If

                    ' The data file and both backups are renamed to their own fixed suffixes,
                    ' replacing any earlier renamed copies. Once the data file is gone, the next
                    ' OpenDataSet call returns Nothing because the file no longer exists.
                    If File.Exists(dataFile.FullName) Then
                        If File.Exists(dataFile.FullName & "[1993]") Then
                            File.Delete(dataFile.FullName & "[1993]")
                        End If
                        Rename(dataFile.FullName, dataFile.FullName & "[1993]")
                    End If
                    If newerBackup IsNot Nothing Then
                        If File.Exists(dataFile.FullName & "[1994]") Then
                            File.Delete(dataFile.FullName & "[1994]")
                        End If
                        Rename(dataFile.FullName & "[1961]", dataFile.FullName & "[1994]")
                    End If
                    If olderBackup IsNot Nothing Then
                        If File.Exists(dataFile.FullName & "[1995]") Then
                            File.Delete(dataFile.FullName & "[1995]")
                        End If
                        Rename(dataFile.FullName & "[1960]", dataFile.FullName & "[1995]")
                    End If
                    Return Nothing

                Case MsgBoxResult.No
                    ' Cancel ends the process, or returns Nothing before the main form exists. OK
                    ' sets the files aside just like the failed restore path.
                    If MsgBox("[1996]" & Environment.NewLine & Environment.NewLine & "[1997]" & Environment.NewLine & Environment.NewLine & "[1990]" & Application.ProductName & "[1991]", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "[1987]") = MsgBoxResult.Cancel Then
                        If MainForm.Created Then
                            MainForm.IsExiting = True
                            End
                        End If
                        Return Nothing
                    End If

                    If File.Exists(dataFile.FullName) Then
                        If File.Exists(dataFile.FullName & "[1993]") Then
                            File.Delete(dataFile.FullName & "[1993]")
                        End If
                        Rename(dataFile.FullName, dataFile.FullName & "[1993]")
                    End If
                    If newerBackup IsNot Nothing Then
                        If File.Exists(dataFile.FullName & "[1994]") Then
                            File.Delete(dataFile.FullName & "[1994]")
                        End If
                        Rename(dataFile.FullName & "[1961]", dataFile.FullName & "[1994]")
                    End If
                    If olderBackup IsNot Nothing Then
                        If File.Exists(dataFile.FullName & "[1995]") Then
                            File.Delete(dataFile.FullName & "[1995]")
                        End If
                        Rename(dataFile.FullName & "[1960]", dataFile.FullName & "[1995]")
                    End If
                    Return Nothing

                Case MsgBoxResult.Cancel
                    If MainForm.Created Then
                        MainForm.IsExiting = True
                        End
                    End If
                    Return Nothing
            End Select
        Catch ex As Exception
            Trace.WriteLine("" & (New StackFrame()).GetMethod().Name & "[222]" & ex.Message & "[222]" & ex.StackTrace)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Database help functions"

    ''' <summary>
    ''' Returns whatever SaveDataSet reports when asked to save ds with an empty folder.
    ''' </summary>
    Public Function OpenQuietly(ByRef ds As DataSet) As Boolean
        Return SaveDataSet(ds, "")
    End Function

#End Region

#Region "Groups functions"
#End Region

#Region "UI update routines"

#End Region

#Region "Initialization and parameters"

#End Region

#Region "General helper functions"

#End Region

#Region "Data encryption and decryption"

#End Region

#Region "Utility functions"


#End Region

#Region "Assembly and file properties"

#End Region

#Region "Database backup and restore"
#End Region

#Region "Windows API Declaratios"

#End Region

End Module
