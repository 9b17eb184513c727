Imports System.IO
Imports System.Text

Partial Module Routines

#Region "Common routines"

    ' Examines the current process, meaning this application, and 
    ' if the running time reached the timeout parameter, and if there're other instances
    ' of this application running, then returns true, else returns false.
    ' This function locks the executing thread while probing for demanded time, 
    ' so it should be executed by an independant backgroundworker.
    Public Function WaitForOtherInstances(ByVal iRunningTime As Integer) As Boolean
        ' Get current process
        Dim thisProcess As Process = Process.GetCurrentProcess()

        ' Start the running time counter.
        Dim Stopper As New Stopwatch()
        Stopper.Start()

Check:  ' get a reference to any other instance of this same process. 
        ' The list is fetched again on every pass because other instances may start or exit
        ' between polls.
        Dim AllRunningInstances As Process() = Process.GetProcessesByName( _
            System.IO.Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.FileName))
        ' Under Mono each copy's module is the runtime: the copies are the processes that map this executable.
        If File.Exists("/proc/self/maps") Then AllRunningInstances = Array.FindAll(Process.GetProcesses(), Function(p) p.Id = thisProcess.Id OrElse (Array.Exists(AllRunningInstances, Function(r) r.Id = p.Id) AndAlso File.ReadAllText("/proc/" & p.Id & "/maps").Contains(Application.ExecutablePath)))

        ' If there're 2 or more instances, then check the other processes...
        If AllRunningInstances.Length > 1 Then
            ' Default to false
            Dim ProcessFound As Boolean = False

            Dim runningInstance As Process
            For Each runningInstance In AllRunningInstances
                If File.Exists("/proc/self/maps") AndAlso thisProcess.Id <> runningInstance.Id Then ProcessFound = True
                ' Another instance executing the same file
                If String.Compare(runningInstance.MainModule.FileName, Application.ExecutablePath, False) = 0 AndAlso thisProcess.Id <> runningInstance.Id Then
                    ProcessFound = True
                End If

                ' This also counts a process whose module path, compared case-insensitively,
                ' contains this executable's path followed by vbFileSeparator.
                If runningInstance.MainModule.FileName.ToLower().Contains(Application.ExecutablePath.ToLower() & vbFileSeparator) Then
                    ProcessFound = True
                End If
            Next

            ' If no process was found, then don't stop running, return false ...
            If ProcessFound = False Then Return False
        Else
            ' If there is just one pocess, it could be because all other processes were killed... 
            Return False
        End If

        ' The check runs about once a second. True comes back only if another instance was seen on
        ' every pass until the timeout, so a single pass without one ends the wait with False.
        Threading.Thread.Sleep(1000)

        Dim timeElapsed As TimeSpan = Stopper.Elapsed
        ' Because the test is <=, the loop takes about iRunningTime + 1 passes. For example, with
        ' iRunningTime = 3 it probes roughly at 0, 1, 2 and 3 seconds before it gives up.
        If timeElapsed.TotalSeconds <= iRunningTime Then GoTo Check

        Return True

    End Function

    ''' <summary>
    ''' Returns the first other running instance of this executable,
    ''' or nothing if no other instance was found.
    ''' </summary>
    ''' <returns></returns>
    Public Function FindPreviousInstance(ByVal AppType As Type) As System.Diagnostics.Process

        Dim thisProcess As Process = Process.GetCurrentProcess()
        ' get a reference to any other instance of this same process.
        Dim AllRunningInstances() As Process = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(thisProcess.MainModule.FileName))

        Dim runningInstance As Process
        For Each runningInstance In AllRunningInstances
            ' Ignore this process
            If runningInstance.Id <> thisProcess.Id Then
                If String.Compare(Replace(Reflection.Assembly.GetExecutingAssembly().Location, "", cPathSeparator), runningInstance.MainModule.FileName, False) = 0 Then
                    Return runningInstance
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first process that was found on the system
    ''' that has the path that contains the parameter <paramref name="SearchedPath"/>.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="SearchedPath">String: Partial path to search sample: "c:\application\bin" </param>
    ''' <returns>Process: if a match is found, returns the first process found that contains that path,
    ''' else returns nothing.</returns>
    Public Function FindProcessByFileName(ByVal SearchedPath As String) As System.Diagnostics.Process

        Dim thisProcess As Process = Process.GetCurrentProcess()

        ' Get a reference to all running processes.
        Dim AllRunningInstances() As Process = Process.GetProcesses()

        If AllRunningInstances.Length > 1 Then
            Dim runningInstance As Process
            For Each runningInstance In AllRunningInstances
                ' IndexOf here is case-sensitive, so the searched path must match the casing of
                ' the module path. The first match in enumeration order is returned.
                Try
                    If runningInstance.MainModule.FileName.IndexOf(SearchedPath) >= 0 AndAlso thisProcess.Id <> runningInstance.Id Then
                        Return runningInstance
                    End If
                Catch ex As System.ComponentModel.Win32Exception
                    ' The modules of this process cannot be read; skip it.
                End Try
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Completes the text of the combo box with the first item that starts
    ''' with the typed text and selects the completed part.
    ''' Navigation, caps lock, back and delete keys are ignored.
    ''' </summary>
    ''' <param name="CB"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub HandleAutoCompleteKeyDown(ByVal CB As ComboBox, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Delete, Keys.Up, Keys.Down, Keys.Right, Keys.Left, Keys.Capital, Keys.Back
                Exit Sub
            Case Else
                Dim Chr As String
                Dim Idx As Integer
                Dim objIDX As Object

                Dim Text As String = CB.Text

                ' FindString does a case-insensitive prefix match and returns -1 when no item
                ' matches. In that case the text is left as typed.
                Idx = CB.FindString(Text)
                If Idx >= 0 Then
                    objIDX = CB.Items(Idx)

                    Chr = CB.GetItemText(objIDX)

                    Dim SelText As String
                    ' The typed part keeps the user's casing and only the rest comes from the
                    ' item. For example, typed "ca" with item "Card" gives "ca" + "rd" = "card".
                    SelText = Chr.Substring(Text.Length)

                    CB.Text = Text & SelText
                    CB.Text = Text & SelText

                    ' Selecting the completed tail (start 2, length 2 in the example) lets the
                    ' next keystroke replace it.
                    CB.SelectionStart = Text.Length
                    CB.SelectionLength = SelText.Length
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Reselects the item whose text matches exactly the text of the combo box.
    ''' </summary>
    ''' <param name="CB"></param>
    ''' <remarks></remarks>
    Public Sub ReselectItem(ByVal CB As ComboBox)
        Dim Idx As Integer
        Dim Txt As String = CB.Text

        Idx = CB.FindStringExact(Txt)
        ' Resetting to -1 first makes the assignment below take effect even when Idx equals the
        ' current index. If there is no exact case-insensitive match, Idx is -1 and nothing stays
        ' selected.
        CB.SelectedIndex = -1
        CB.SelectedIndex = Idx

    End Sub

    ''' <summary>
    ''' Keeps letters, digits, space, dot, underscore and hyphen, and drops every other character.
    ''' Nothing or an empty string is returned unchanged. With SanitizePath, the folder part up to
    ''' the last backslash is kept as is: "C:\tmp\a:b?.jpg" becomes "C:\tmp\ab.jpg". Without it the
    ''' whole string is filtered, so separators and colons are removed too.
    ''' </summary>
    Public Function SanitizeFileName(ByVal sFullPath As String, ByVal SanitizePath As Boolean) As String
        Dim sFilePath As String = ""
        Dim sFileName As String

        If sFullPath Is Nothing OrElse sFullPath.Length = 0 Then Return sFullPath

        If SanitizePath AndAlso sFullPath.LastIndexOf("\"c) >= 0 Then
            sFilePath = sFullPath.Substring(0, sFullPath.LastIndexOf("\"c) + 1)
            sFileName = sFullPath.Substring(sFullPath.LastIndexOf("\"c) + 1)

        Else
            sFilePath = ""
            sFileName = sFullPath
        End If

        Dim sClean As New System.Text.StringBuilder(sFileName.Length)
        Dim intPos As Integer

        For intPos = 0 To sFileName.Length - 1
            Select Case sFileName.Chars(intPos)

                Case " "c, "."c, "_"c, "-"c
                    sClean.Append(sFileName.Chars(intPos))

                Case Else
                    If Not Char.IsLetterOrDigit(sFileName.Chars(intPos)) Then Continue For
                    sClean.Append(sFileName.Chars(intPos))
            End Select
        Next

        sFileName = sClean.ToString()
        sClean = Nothing

        Return String.Concat(sFilePath, sFileName)

    End Function

    ''' <summary>
    ''' Returns the folder of the running assembly
    ''' </summary>
    ''' <returns></returns>
    Public Function GetTrimmedPathTail() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().CodeBase.Substring(Reflection.Assembly.GetExecutingAssembly().CodeBase.IndexOf("") + 3))
    End Function

    Public Function LoadImage(ByVal FileName As String, Optional ByVal Direct As Boolean = True) As System.Drawing.Image

        Try
            If Direct Then
                ' Reading the bytes first means the image does not hold the file open the way
                ' FromFile does.
                ' The stream stays open for the lifetime of the image, as FromStream requires.
                Dim ms As New System.IO.MemoryStream(File.ReadAllBytes(FileName))
                LoadImage = System.Drawing.Image.FromStream(ms)
            Else
                LoadImage = System.Drawing.Image.FromFile(FileName)
            End If
        Catch ex As System.OutOfMemoryException
            LoadImage = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Clears the read-only attribute on a file, or on a folder and everything beneath it. Only
    ''' attributes are changed here.
    ''' </summary>
    Public Sub DeleteFileOrFolder(ByVal FileName As String)

        FileName = Trim(FileName)
        ' The trailing separator is removed so that the Exists checks below test the name itself.
        If FileName.EndsWith(cPathSeparator) Then FileName = FileName.Substring(0, FileName.Length - 1)

        If File.Exists(FileName) Then
            If (File.GetAttributes(FileName) And System.IO.FileAttributes.ReadOnly) <> System.IO.FileAttributes.ReadOnly Then

            Else
                ' In this branch the ReadOnly bit is set, so Xor clears it and leaves the other
                ' attributes as they are.
                File.SetAttributes(FileName, (File.GetAttributes(FileName) Xor System.IO.FileAttributes.ReadOnly))
            End If

        ElseIf Directory.Exists(FileName) Then

            Dim diDir As New System.IO.DirectoryInfo(FileName)
            If (diDir.Attributes And System.IO.FileAttributes.ReadOnly) <> System.IO.FileAttributes.ReadOnly Then

            Else
                diDir.Attributes = (diDir.Attributes Xor System.IO.FileAttributes.ReadOnly)
            End If
            diDir = Nothing

            Dim Dir As String
            ' The folder's own flag is cleared before its subfolders, then its files, are handled
            ' recursively.
            For Each Dir In Directory.GetDirectories(FileName)
                DeleteFileOrFolder(Dir)
            Next

            Dim sNewFile As String
            For Each sNewFile In Directory.GetFiles(FileName)
                DeleteFileOrFolder(sNewFile)
            Next

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Flush working sets. http://msdn.microsoft.com/en-us/library/ms686234(VS.85).aspx
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReleaseMemory()

        GC.Collect()
        ' Waiting for finalizers lets them release their resources before the working set is
        ' trimmed.
        GC.WaitForPendingFinalizers()

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ' Passing -1 for both sizes asks Windows to remove as many pages as possible from the
            ' process working set.
            SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
        End If

    End Sub

#Region "API Declares"
#Region "Speeker"
#End Region

#End Region

End Module
