' Handles zip archives, image saving, disk-space checks, size text and file operations with retry.
' ExtractArchive shares the module fields ActiveForm and IsInitialized with the FileEvents
' handlers. The extraction stores the caller's form in ActiveForm, and OnItemProgression opens the
' progress dialog on its first event and sets IsInitialized. Whichever of the handler,
' OnItemException or the extraction's Finally runs first closes the dialog and clears the flag.
' ImportArchive checks paths before handing off to CopyZipEntries, and the copy, move and delete
' routines share one pattern: a single attempt, then repeated attempts with short sleeps on
' IOException until the timeout is spent.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Management
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports Xheo.Licensing
Imports EspressoLib
Imports CardCtl

Partial Friend Module Routines

#Region "Variables"

#End Region

#Region "Native"

#End Region

#Region "Routines"

    ''' <summary>
    ''' Returns True once the copy between BeginArchiveUpdate and EndArchiveUpdate completes. It
    ''' returns False on Cancel at the space prompt or on any exception caught here. owner is stored
    ''' in ActiveForm so the progress dialog opened by OnItemProgression is shown with it.
    ''' </summary>
    Public Function ExtractArchive(ByVal archivePath As String, ByVal targetPath As String, Optional ByRef owner As Form = Nothing, Optional ByVal password As String = Nothing) As Boolean
        Dim zipFile As DiskFile = Nothing
        Host.ErrorReporter.ayc.Invoke(Host.NativeIntFactory.bch.Invoke(2013))
        Try
            Try
                ActiveForm = owner
                zipFile = New DiskFile(archivePath)
                Dim archive As New ZipArchive(zipFile)
                If password IsNot Nothing Then
                    Host.ItemHandleSet.SetDecryptionPassword.Invoke(archive, password)
                End If
                Dim folder As New DiskFolder(targetPath)
                If Not Host.ProcessHandleSet.ItemExists.Invoke(folder) Then
                    Host.ComponentServices.CreateFolder.Invoke(folder)
                End If
                ' Required space is the archive file size times 2.1, passed through
                ' MathFunctions.dgh and truncated by Fix: a 4,000,000-byte archive asks for
                ' 8,400,000 bytes. When space is short the user chooses: OK continues the
                ' extraction anyway, and only Cancel returns False.
                If Not Host.aby.HasFreeSpace.Invoke(targetPath, CLng(Fix(Host.MathFunctions.dgh.Invoke(Host.StreamInfo.GetFileSize.Invoke(Host.ny.GetZipFile.Invoke(archive)) * 2.1)))) AndAlso Host.MessageBoxes.MsgBoxDefault.Invoke(Host.NativeIntFactory.bch.Invoke(2016), MsgBoxStyle.OkCancel, Host.AppEnvironment.ekc.Invoke()) = MsgBoxResult.Cancel Then
                    Return False
                End If
                ' Archives under 10,000,000 bytes get a new MemoryFolder passed with them to
                ' SetTempFolder; larger ones are left as they are.
                If Host.StreamInfo.GetFileSize.Invoke(Host.ny.GetZipFile.Invoke(archive)) < 10000000L Then
                    Dim memoryFolder As New MemoryFolder()
                    Host.oh.SetTempFolder.Invoke(archive, memoryFolder)
                End If
                ' If the copy throws, EndArchiveUpdate is skipped and the Catch below returns
                ' False.
                Host.ComponentServices.BeginArchiveUpdate.Invoke(archive)
                Host.ob.CopyFilesTo.Invoke(archive, Host.oa.NewFileSystemEvents.Invoke(), Host.NativeIntFactory.bch.Invoke(2030), folder, True, True, New Object() {Host.NativeIntFactory.bch.Invoke(890)})
                Host.ComponentServices.EndArchiveUpdate.Invoke(archive)
                folder = Nothing
                archive = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        Finally
            If zipFile IsNot Nothing Then
                zipFile = Nothing
            End If
            ' Closes the dialog only if OnItemProgression left it open, for example when an
            ' exception stopped the copy before the last item.
            If IsInitialized Then
                Host.StringChecks.CloseProgress.Invoke("")
                IsInitialized = False
            End If
            ActiveForm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when archive or folder is missing, or when the array returned for the archive
    ''' differs in length from the one returned for the folder. Otherwise it reads every archive
    ''' entry to its end and discards the bytes, so a failure while reading surfaces as an
    ''' exception. That exception is shown in a message box and gives False. A cancel in the
    ''' progress dialog returns True.
    ''' </summary>
    Public Function CopyZipEntries(ByRef folder As DiskFolder, ByRef archive As ZipArchive, Optional ByRef owner As Form = Nothing) As Boolean
        Dim progressShown As Boolean
        Dim count As Integer
        Host.ErrorReporter.ayc.Invoke(Host.NativeIntFactory.bch.Invoke(2013))
        Try
            Try
                ActiveForm = owner
                If Not Host.ProcessHandleSet.ItemExists.Invoke(archive) Then
                    Return False
                End If
                If Not Host.ProcessHandleSet.ItemExists.Invoke(folder) Then
                    Return False
                End If
                Dim files As AbstractFile() = Host.nx.GetFiles.Invoke(archive, True, New Object() {})
                If files.Length <> Host.nx.GetFiles.Invoke(folder, True, New Object() {}).Length Then
                    Return False
                End If
                progressShown = Host.ProgressDialog.ShowProgress.Invoke(Host.NativeIntFactory.bch.Invoke(2031), Host.NativeIntFactory.bch.Invoke(2032), files.Length, PopupProgress.ProgressMode.Normal, True, ActiveForm)
                Dim total As Integer = files.Length
                Dim stepSize As Integer
                ' The dialog is updated only every stepSize entries and on the last one: 250
                ' entries give step 5, so updates happen at 5, 10, ..., 250.
                If total < 100 Then
                    stepSize = 2
                ElseIf total < 500 Then
                    stepSize = 5
                Else
                    stepSize = 10
                End If
                ' New Byte(32768) holds 32,769 bytes; the same buffer is reused for every entry.
                Dim buffer As Byte() = New Byte(32768) {}
                For Each entry As ZippedFile In files
                    count += 1
                    If progressShown Then
                        If count Mod stepSize = 0 OrElse count = files.Length Then
                            If Not Host.ProgressCanceller.UpdateProgress.Invoke(count, "") Then
                                Return True
                            End If
                        End If
                    End If
                    Dim entryStream As Stream = Host.he.OpenRead.Invoke(entry)
                    ' Empty loop body: the condition itself reads the next block, and the loop
                    ' ends when Read returns 0.
                    Do
                    Loop While Host.StreamReader2.Read.Invoke(entryStream, buffer, 0, buffer.Length) > 0
                    Host.ComponentServices.aqk.Invoke(entryStream)
                    entryStream = Nothing
                Next
                Return True
            Catch ex As Exception
                Host.MessageBoxes.MsgBoxDefault.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(2033), Host.ModuleHandleSet.bmd.Invoke(ex)), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End Try
        Finally
            If progressShown Then
                Host.StringChecks.CloseProgress.Invoke("")
                progressShown = False
            End If
            ActiveForm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the archive path, the archive file and the target folder in that order, returning
    ''' False at the first that fails, then returns the CopyZipEntries result. Exceptions raised
    ''' before the hand-off are shown in a message box.
    ''' </summary>
    Public Function ImportArchive(ByVal folderPath As String, ByVal archivePath As String, Optional ByRef owner As Form = Nothing) As Boolean
        Dim zipFile As DiskFile = Nothing
        Host.ErrorReporter.ayc.Invoke(Host.NativeIntFactory.bch.Invoke(2013))
        Try
            Try
                If Not Host.StringChecks.PathExists.Invoke(archivePath) Then
                    Return False
                End If
                zipFile = New DiskFile(archivePath)
                If Not Host.ProcessHandleSet.ItemExists.Invoke(zipFile) Then
                    Return False
                End If
                Dim archive As New ZipArchive(zipFile)
                Dim folder As New DiskFolder(folderPath)
                If Not Host.ProcessHandleSet.ItemExists.Invoke(folder) Then
                    Return False
                End If
                Return CopyZipEntries(folder, archive, owner)
            Catch ex As Exception
                Host.MessageBoxes.MsgBoxDefault.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(2033), Host.ModuleHandleSet.bmd.Invoke(ex)), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End Try
        Finally
            If zipFile IsNot Nothing Then
                zipFile = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Two-stage test: the first two header bytes must read as 'P' and 'K', and then the archive
    ''' must yield a non-empty array. Any exception at either stage, such as a file that cannot be
    ''' opened, returns False.
    ''' </summary>
    Public Function IsZipFile(ByVal path As String) As Boolean
        Dim zipFile As DiskFile = Nothing
        Dim fileStream As FileStream = Nothing
        Host.ErrorReporter.ayc.Invoke(Host.NativeIntFactory.bch.Invoke(2013))
        Try
            Try
                Try
                    fileStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim header As Byte() = New Byte(2) {}
                    Host.StreamReader2.Read.Invoke(fileStream, header, 0, 3)
                    If Host.no.cgi.Invoke(header(0)) <> "P"c OrElse Host.no.cgi.Invoke(header(1)) <> "K"c Then
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                Finally
                    ' Also runs on the early Return False, so the stream is closed before the
                    ' method leaves.
                    If fileStream IsNot Nothing Then
                        Host.ComponentServices.aqk.Invoke(fileStream)
                        fileStream = Nothing
                    End If
                End Try
                zipFile = New DiskFile(path)
                If Not Host.ProcessHandleSet.ItemExists.Invoke(zipFile) Then
                    Return False
                End If
                Dim archive As New ZipArchive(zipFile)
                Dim files As AbstractFile() = Host.nx.GetFiles.Invoke(archive, True, New Object() {})
                Return files.Length > 0
            Catch ex As Exception
                Return False
            End Try
        Finally
            If zipFile IsNot Nothing Then
                zipFile = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The outputs are assigned only when the collection is not Nothing; otherwise the caller's
    ''' values stay unchanged. Exceptions are swallowed, so a failure part way through leaves the
    ''' earlier outputs set and the later ones untouched.
    ''' </summary>
    Public Sub ReadLicenseValues(ByVal path As String, ByRef value1 As String, ByRef value2 As String, ByRef value3 As String, ByRef value4 As String, ByRef value5 As String)
        Dim values As LicenseValuesCollection
        Try
            Try
                values = Host.nn.cgh.Invoke(path)
                If values IsNot Nothing Then
                    value1 = Host.FileReader.dtv.Invoke(values, Host.NativeIntFactory.bch.Invoke(2018))
                    value2 = Host.FileReader.dtv.Invoke(values, Host.NativeIntFactory.bch.Invoke(2017))
                    value3 = Host.FileReader.dtv.Invoke(values, Host.NativeIntFactory.bch.Invoke(1872))
                    value4 = Host.FileReader.dtv.Invoke(values, Host.NativeIntFactory.bch.Invoke(2019))
                    value5 = Host.FileReader.dtv.Invoke(values, Host.NativeIntFactory.bch.Invoke(2020))
                End If
            Catch ex As Exception
            End Try
        Finally
            values = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new collection when the value read from the archive through ModuleHandleSet.bpq
    ''' passes both checks, and Nothing otherwise. An exception while loading that value into the
    ''' collection is swallowed, and the collection is still returned. Any other exception yields
    ''' Nothing.
    ''' </summary>
    Public Function LoadArchiveLicense(ByVal path As String) As LicenseValuesCollection
        Dim zipFile As DiskFile = Nothing
        Dim result As LicenseValuesCollection = Nothing
        Host.ErrorReporter.ayc.Invoke(Host.NativeIntFactory.bch.Invoke(2013))
        Try
            Try
                zipFile = New DiskFile(path)
                Dim archive As New ZipArchive(zipFile)
                If Host.ComparisonHelper.bel.Invoke(Host.ModuleHandleSet.bpq.Invoke(archive), Nothing, False) <> 0 AndAlso Host.ApiHandleSet.ehk.Invoke(Host.ModuleHandleSet.bpq.Invoke(archive)) > 0 Then
                    Dim values As New LicenseValuesCollection()
                    Try
                        Host.ItemHandleSet.epl.Invoke(values, Host.ModuleHandleSet.bpq.Invoke(archive))
                    Catch
                    End Try
                    result = values
                    Return result
                End If
                archive = Nothing
            Catch ex As Exception
            End Try
        Finally
            If zipFile IsNot Nothing Then
                zipFile = Nothing
            End If
        End Try
        Return result
    End Function

    Public Sub OnScanningFolder(ByVal sender As Object, ByVal e As ScanningFolderEventArgs) Handles FileEvents.ScanningFolder
    End Sub

    ''' <summary>
    ''' The first event while IsInitialized is False opens the dialog and picks the step: totals
    ''' under 200 give 2, under 500 give 5, and larger totals give 10. Because StaticInitCount is
    ''' Static, it keeps that step across calls. Later events update the dialog when the current
    ''' count is a multiple of the step or one less than the total, passing current + 1. With a
    ''' total of 300 the step is 5, so updates come at current 5, 10, ..., 295 and 299.
    ''' </summary>
    Public Sub OnItemProgression(ByVal sender As Object, ByVal e As ItemProgressionEventArgs) Handles FileEvents.ItemProgression
        Static StaticInitCount As Integer
        If Not IsInitialized Then
            IsInitialized = Host.ProgressDialog.ShowProgress.Invoke(Host.ModuleHandleSet.ToText.Invoke(Host.EnumeratorCurrent.GetUserData.Invoke(e)), Host.StringOps.bhu.Invoke(Host.ModuleHandleSet.ToText.Invoke(Host.EnumeratorCurrent.GetUserData.Invoke(e)), Host.NativeIntFactory.bch.Invoke(2034)), Host.StreamInfo.GetProgressTotal.Invoke(Host.nl.GetAllItems.Invoke(e)), PopupProgress.ProgressMode.Normal, True, ActiveForm)
            Dim total As Long = Host.StreamInfo.GetProgressTotal.Invoke(Host.nl.GetAllItems.Invoke(e))
            If total < 200L Then
                StaticInitCount = 2
            ElseIf total < 500L Then
                StaticInitCount = 5
            Else
                StaticInitCount = 10
            End If
        ElseIf Host.StreamInfo.GetProgressCurrent.Invoke(Host.nl.GetAllItems.Invoke(e)) < Host.StreamInfo.GetProgressTotal.Invoke(Host.nl.GetAllItems.Invoke(e)) Then
            If Host.StreamInfo.GetProgressCurrent.Invoke(Host.nl.GetAllItems.Invoke(e)) Mod StaticInitCount = 0L OrElse Host.StreamInfo.GetProgressCurrent.Invoke(Host.nl.GetAllItems.Invoke(e)) = Host.StreamInfo.GetProgressTotal.Invoke(Host.nl.GetAllItems.Invoke(e)) - 1L Then
                ' UpdateProgress returning False is taken as a cancel request. If the user
                ' confirms with Yes, the dialog is closed, the flag is cleared and a ZipException
                ' is thrown out of the handler. No lets the operation continue.
                If Not Host.ProgressCanceller.UpdateProgress.Invoke(Host.StreamInfo.GetProgressCurrent.Invoke(Host.nl.GetAllItems.Invoke(e)) + 1L, "") Then
                    If Host.MessageBoxes.MsgBoxDefault.Invoke(Host.NativeIntFactory.bch.Invoke(2035), MsgBoxStyle.YesNo, Host.FilterBuilder.Concat.Invoke(Host.NativeIntFactory.bch.Invoke(2036), Host.ModuleHandleSet.ToText.Invoke(Host.EnumeratorCurrent.GetUserData.Invoke(e)), Host.NativeIntFactory.bch.Invoke(2034))) = MsgBoxResult.Yes Then
                        Host.StringChecks.CloseProgress.Invoke("")
                        IsInitialized = False
                        Throw New ZipException(Host.NativeIntFactory.bch.Invoke(2037))
                    End If
                    Host.ErrorReporter.TraceWrite.Invoke("")
                End If
            End If
        ElseIf Host.StreamInfo.GetProgressCurrent.Invoke(Host.nl.GetAllItems.Invoke(e)) = Host.StreamInfo.GetProgressTotal.Invoke(Host.nl.GetAllItems.Invoke(e)) Then
            Host.StringChecks.CloseProgress.Invoke("")
            IsInitialized = False
        End If
    End Sub

    ''' <summary>
    ''' An exception whose ModuleHandleSet.bmd text contains a fixed string is ignored without a
    ''' prompt. For any other exception an Abort/Retry/Ignore prompt is shown, and the answer
    ''' becomes the item's action. Abort also closes an open progress dialog and clears
    ''' IsInitialized.
    ''' </summary>
    Public Sub OnItemException(ByVal sender As Object, ByVal e As ItemExceptionEventArgs) Handles FileEvents.ItemException
        If Host.StringMatches.Contains.Invoke(Host.ModuleHandleSet.bmd.Invoke(Host.ExceptionArgs.GetItemException.Invoke(e)), Host.NativeIntFactory.bch.Invoke(2038)) Then
            Host.nk.SetAction.Invoke(e, ItemExceptionAction.Ignore)
        Else
            ' Fifteen parts, interleaved with AppEnvironment.ekg values and joined by
            ' ArrayConverter.bhx into one message; the item's full name appears at index 1 and
            ' again at index 14.
            Dim parts As String() = New String(14) {}
            parts(0) = Host.NativeIntFactory.bch.Invoke(2039)
            parts(1) = Host.ModuleHandleSet.GetItemFullName.Invoke(Host.nh.GetCurrentItem.Invoke(e))
            parts(2) = Host.AppEnvironment.ekg.Invoke()
            parts(3) = Host.NativeIntFactory.bch.Invoke(2040)
            parts(4) = Host.ModuleHandleSet.bmd.Invoke(Host.ExceptionArgs.GetItemException.Invoke(e))
            parts(5) = Host.AppEnvironment.ekg.Invoke()
            parts(6) = Host.AppEnvironment.ekg.Invoke()
            parts(7) = Host.NativeIntFactory.bch.Invoke(2041)
            parts(8) = Host.AppEnvironment.ekg.Invoke()
            parts(9) = Host.NativeIntFactory.bch.Invoke(2042)
            parts(10) = Host.AppEnvironment.ekg.Invoke()
            parts(11) = Host.NativeIntFactory.bch.Invoke(2043)
            parts(12) = Host.AppEnvironment.ekg.Invoke()
            parts(13) = Host.NativeIntFactory.bch.Invoke(2044)
            parts(14) = Host.ModuleHandleSet.GetItemFullName.Invoke(Host.nh.GetCurrentItem.Invoke(e))
            Select Case Host.MessageBoxes.MsgBoxDefault.Invoke(Host.ArrayConverter.bhx.Invoke(parts), MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, Host.StringOps.bhu.Invoke(Host.ModuleHandleSet.ToText.Invoke(Host.EnumeratorCurrent.GetUserData.Invoke(e)), Host.NativeIntFactory.bch.Invoke(2045)))
                Case MsgBoxResult.Abort
                    Host.nk.SetAction.Invoke(e, ItemExceptionAction.Abort)
                    If IsInitialized Then
                        Host.StringChecks.CloseProgress.Invoke("")
                        IsInitialized = False
                    End If
                Case MsgBoxResult.Retry
                    Host.nk.SetAction.Invoke(e, ItemExceptionAction.Retry)
                Case MsgBoxResult.Ignore
                    Host.nk.SetAction.Invoke(e, ItemExceptionAction.Ignore)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Linear scan over the encoder array that returns the first codec whose mime type compares
    ''' equal to mimeType through ComparisonHelper.bel, or Nothing when none matches.
    ''' </summary>
    Private Function FindImageCodec(ByVal mimeType As String) As ImageCodecInfo
        Dim codecs As ImageCodecInfo() = Host.ng.GetImageEncoders.Invoke()
        For index As Integer = 0 To codecs.Length - 1
            If Host.ComparisonHelper.bel.Invoke(Host.ModuleHandleSet.GetMimeType.Invoke(codecs(index)), mimeType, False) = 0 Then
                Return codecs(index)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a one-slot EncoderParameters holding the Quality value, looks up an encoder by a
    ''' fixed mime string and saves with it. Returns False when no encoder is found or when anything
    ''' throws. quality is passed on as given, with no range check here.
    ''' </summary>
    Public Function SaveImageWithQuality(ByVal picture As Image, ByVal path As String, ByVal quality As Long) As Boolean
        Try
            Dim parameters As New EncoderParameters(1)
            Host.ne.GetParams.Invoke(parameters)(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, quality)
            Dim codec As ImageCodecInfo = Host.nd.FindImageEncoder.Invoke(Host.NativeIntFactory.bch.Invoke(2046))
            If codec IsNot Nothing Then
                Host.mz.SaveImage.Invoke(picture, path, codec, parameters)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes targetPath, together with the size computed for sourcePath with recursion on, to
    ''' HasFreeSpace and returns its answer; the two paths are never compared with each other.
    ''' </summary>
    Public Function ArePathsEqual(ByVal targetPath As String, ByVal sourcePath As String) As Boolean
        Return Host.aby.HasFreeSpace.Invoke(targetPath, Host.abz.GetDirectorySize.Invoke(sourcePath, True))
    End Function

    ''' <summary>
    ''' Compares the free space reported for the volume root of path against size and returns True
    ''' only when it is strictly greater. If the root ends with a fixed suffix, its last character
    ''' is removed first. Any exception leaves result at False.
    ''' </summary>
    Public Function IsDirectoryLargerThan(ByVal path As String, ByVal size As Long) As Boolean
        Dim result As Boolean
        Try
            Dim root As String = Host.ModuleHandleSet.GetFullPath.Invoke(Host.fq.GetRoot.Invoke(New DirectoryInfo(path)))
            If Host.StringMatches.EndsWith.Invoke(root, Host.NativeIntFactory.bch.Invoke(735)) Then
                root = Host.StringCutter.aww.Invoke(root, 0, Host.ApiHandleSet.ehk.Invoke(root) - 1)
            End If
            result = Host.my.GetVolumeFreeSpace.Invoke(root) > size
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads a property of a WMI ManagementObject whose path is formatted from path, and parses it
    ''' as a Long. Paths starting with a fixed prefix get Long.MaxValue, as does any failure in
    ''' building, loading or parsing, and that value passes any free-space comparison.
    ''' </summary>
    Public Function GetVolumeFreeSpace(ByVal path As String) As Long
        Dim disk As ManagementObject = Nothing
        Try
            Try
                If Host.StringMatches.StartsWith.Invoke(path, Host.NativeIntFactory.bch.Invoke(2047)) Then
                    Return Long.MaxValue
                End If
                disk = New ManagementObject(Host.afe.Format.Invoke(Host.NativeIntFactory.bch.Invoke(2048), path))
                Host.ComponentServices.LoadManagementObject.Invoke(disk)
                Return Long.Parse(Host.ModuleHandleSet.ToText.Invoke(Host.CellValueReader.ReadProperty.Invoke(disk, Host.NativeIntFactory.bch.Invoke(2049))))
            Catch ex As Exception
                If Host.gb.GetPlatform.Invoke(Host.ProductInfo.GetOSVersion.Invoke()) = PlatformID.Win32Windows Then
                    Return Long.MaxValue
                End If
                Return Long.MaxValue
            End Try
        Finally
            ' Runs on every return path, so the management object is disposed whether the property
            ' was read or not.
            If disk IsNot Nothing Then
                Host.ComponentServices.DisposeManagementObject.Invoke(disk)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sums the file lengths in the folder, then adds the size returned by
    ''' Host.abz.GetDirectorySize for each subfolder's full path, passing the same recursive flag. A
    ''' folder with no files or subfolders gives 0.
    ''' </summary>
    Public Function GetDirectorySize(ByVal path As String, ByVal recursive As Boolean) As Long
        Dim folder As New DirectoryInfo(path)
        Dim size As Long
        If folder IsNot Nothing Then
            For Each fileItem As FileInfo In Host.ya.GetFiles.Invoke(folder)
                size += Host.StreamInfo.GetFileLength.Invoke(fileItem)
            Next
            For Each subFolder As DirectoryInfo In Host.xr.GetDirectories.Invoke(folder)
                size += Host.abz.GetDirectorySize.Invoke(Host.ModuleHandleSet.GetFullPath.Invoke(subFolder), recursive)
            Next
        End If
        Return size
    End Function

    ''' <summary>
    ''' Returns the size in kilobytes rounded up, formatted with a fixed format string: 1,500 bytes
    ''' gives 1500 / 1024 ≈ 1.46, rounded up to 2.
    ''' </summary>
    Public Function FormatSize(ByVal size As Long) As String
        Dim buffer As String = Nothing
        ' The 64-bit call takes sizes above 2,147,483,647 as they are.
        StrFormatByteSize64A(size, buffer, 20)
        Return Host.MathFunctions.Ceiling.Invoke(size / 1024).ToString(Host.NativeIntFactory.bch.Invoke(2050))
    End Function

    ''' <summary>
    ''' Picks the largest unit the size reaches, with thresholds of 1,073,741,824, 1,048,576 and
    ''' 1,024 bytes; for example, 1,572,864 bytes falls in the second band and formats as 1.5. When
    ''' the formatted text ends with a fixed suffix, its last three characters are cut off before
    ''' the unit text is appended.
    ''' </summary>
    Public Function FormatByteCount(ByVal size As Long) As String
        Dim text As String
        If size >= 1073741824L Then
            text = Host.acm.FormatDouble.Invoke(size / 1024 / 1024 / 1024, Host.NativeIntFactory.bch.Invoke(2051))
            If Host.StringMatches.EndsWith.Invoke(text, Host.NativeIntFactory.bch.Invoke(2052)) Then
                text = Host.StringCutter.aww.Invoke(text, 0, Host.ApiHandleSet.ehk.Invoke(text) - 3)
            End If
            Return Host.StringOps.bhu.Invoke(text, Host.NativeIntFactory.bch.Invoke(2053))
        End If
        If size >= 1048576L Then
            text = Host.acm.FormatDouble.Invoke(size / 1024 / 1024, Host.NativeIntFactory.bch.Invoke(2051))
            If Host.StringMatches.EndsWith.Invoke(text, Host.NativeIntFactory.bch.Invoke(2052)) Then
                text = Host.StringCutter.aww.Invoke(text, 0, Host.ApiHandleSet.ehk.Invoke(text) - 3)
            End If
            Return Host.StringOps.bhu.Invoke(text, Host.NativeIntFactory.bch.Invoke(2054))
        End If
        If size >= 1024L Then
            text = Host.acm.FormatDouble.Invoke(size / 1024, Host.NativeIntFactory.bch.Invoke(2051))
            If Host.StringMatches.EndsWith.Invoke(text, Host.NativeIntFactory.bch.Invoke(2052)) Then
                text = Host.StringCutter.aww.Invoke(text, 0, Host.ApiHandleSet.ehk.Invoke(text) - 3)
            End If
            Return Host.StringOps.bhu.Invoke(text, Host.NativeIntFactory.bch.Invoke(2055))
        End If
        ' Below 1,024 the raw byte count uses its own format string; zero and negative sizes fall
        ' through to a fixed string.
        If size > 0L Then
            text = Host.acm.FormatDouble.Invoke(size, Host.NativeIntFactory.bch.Invoke(2056))
            Return Host.StringOps.bhu.Invoke(text, Host.NativeIntFactory.bch.Invoke(2057))
        End If
        Return Host.NativeIntFactory.bch.Invoke(2058)
    End Function

    ''' <summary>
    ''' Returns False without trying when the bvf check fails for sourcePath, or when overwrite is
    ''' off and the check passes for targetPath. Otherwise it makes one copy attempt, and on
    ''' IOException it keeps retrying until the timeout is used up, then returns False. The timeout
    ''' is measured from startTime, taken before the first attempt. Any other exception, whether
    ''' from the first attempt or a retry, is rethrown.
    ''' </summary>
    Public Function CopyFileWithRetry(ByVal sourcePath As String, ByVal targetPath As String, ByVal overwrite As Boolean, ByVal timeout As TimeSpan) As Boolean
        If Not Host.StringChecks.bvf.Invoke(sourcePath) Then
            Return False
        End If
        If Not overwrite AndAlso Host.StringChecks.bvf.Invoke(targetPath) Then
            Return False
        End If
        Dim startTime As DateTime = Host.Clock.dqm.Invoke()
        Dim remaining As TimeSpan
        Try
            Host.FileCopier.CopyFile.Invoke(sourcePath, targetPath, overwrite)
            Return True
        Catch ex As IOException
            ' Say timeout is 250 ms and the first copy fails after 20 ms: 230 ms remain. Retries
            ' then follow two 100 ms sleeps, then 10 ms sleeps, and the last attempts run without
            ' sleeping.
            remaining = timeout.Subtract(Host.Clock.dqm.Invoke().Subtract(startTime))
            Do While remaining.TotalMilliseconds > 0
                Try
                    ' Calls Sleep with 100 while more than 100 ms remain, and with 10 while more
                    ' than 10 remain. In the last 10 ms no call is made before retrying.
                    If remaining.TotalMilliseconds > 100 Then
                        Host.ExitCodeSet.Sleep.Invoke(100)
                    ElseIf remaining.TotalMilliseconds > 10 Then
                        Host.ExitCodeSet.Sleep.Invoke(10)
                    End If
                    Host.FileCopier.CopyFile.Invoke(sourcePath, targetPath, overwrite)
                    Return True
                Catch retryEx As IOException
                Catch otherEx As Exception
                    Throw
                End Try
                remaining = timeout.Subtract(Host.Clock.dqm.Invoke().Subtract(startTime))
            Loop
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same preconditions, timing and exception handling as CopyFileWithRetry. Before each move
    ''' attempt, ErrorReporter.axv is called on targetPath when overwrite is on and the bvf check
    ''' passes for it. And evaluates both operands, so the check runs even when overwrite is False.
    ''' </summary>
    Public Function MoveFileWithRetry(ByVal sourcePath As String, ByVal targetPath As String, ByVal overwrite As Boolean, ByVal timeout As TimeSpan) As Boolean
        If Not Host.StringChecks.bvf.Invoke(sourcePath) Then
            Return False
        End If
        If Not overwrite AndAlso Host.StringChecks.bvf.Invoke(targetPath) Then
            Return False
        End If
        Dim startTime As DateTime = Host.Clock.dqm.Invoke()
        Dim remaining As TimeSpan
        Try
            If Host.StringChecks.bvf.Invoke(targetPath) And overwrite Then
                Host.ErrorReporter.axv.Invoke(targetPath)
            End If
            Host.FileOps.ccr.Invoke(sourcePath, targetPath)
            Return True
        Catch ex As IOException
            remaining = timeout.Subtract(Host.Clock.dqm.Invoke().Subtract(startTime))
            Do While remaining.TotalMilliseconds > 0
                Try
                    If remaining.TotalMilliseconds > 100 Then
                        Host.ExitCodeSet.Sleep.Invoke(100)
                    ElseIf remaining.TotalMilliseconds > 10 Then
                        Host.ExitCodeSet.Sleep.Invoke(10)
                    End If
                    If Host.StringChecks.bvf.Invoke(targetPath) And overwrite Then
                        Host.ErrorReporter.axv.Invoke(targetPath)
                    End If
                    Host.FileOps.ccr.Invoke(sourcePath, targetPath)
                    Return True
                Catch retryEx As IOException
                Catch otherEx As Exception
                    Throw
                End Try
                remaining = timeout.Subtract(Host.Clock.dqm.Invoke().Subtract(startTime))
            Loop
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True at once when the bvf check fails for path. UnauthorizedAccessException returns
    ''' False straight away, on the first attempt or on any retry. Only IOException leads to
    ''' retries, and any other exception is rethrown.
    ''' </summary>
    Public Function DeleteFileWithRetry(ByVal path As String, ByVal timeout As TimeSpan) As Boolean
        If Not Host.StringChecks.bvf.Invoke(path) Then
            Return True
        End If
        Dim remaining As Long
        Dim watch As Stopwatch
        Try
            Host.ErrorReporter.axv.Invoke(path)
            Return True
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As IOException
            ' The Stopwatch starts only after the first failure, so unlike the copy and move
            ' routines, the time of the first attempt does not count against timeout.
            watch = New Stopwatch()
            Host.ComponentServices.StartStopwatch.Invoke(watch)
            remaining = CLng(timeout.TotalMilliseconds) - Host.StreamInfo.GetElapsedMilliseconds.Invoke(watch)
            Do While remaining > 0L
                Try
                    If remaining > 100L Then
                        Host.ExitCodeSet.Sleep.Invoke(100)
                    ElseIf remaining > 10L Then
                        Host.ExitCodeSet.Sleep.Invoke(10)
                    End If
                    Host.ErrorReporter.axv.Invoke(path)
                    Return True
                Catch accessEx As UnauthorizedAccessException
                    Return False
                Catch retryEx As IOException
                Catch otherEx As Exception
                    Throw
                End Try
                remaining = CLng(timeout.TotalMilliseconds) - Host.StreamInfo.GetElapsedMilliseconds.Invoke(watch)
            Loop
            Host.ComponentServices.StopStopwatch.Invoke(watch)
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Module
