' Manages the scanner and image files behind this form: reordering field lists, enabling the copy
' button, setting up and running TWAIN acquisition, and saving acquired bitmaps into the image
' folder. TwainAcquire creates the scanner through InitializeTwain only when Scanner is Nothing,
' registers the form as a message filter, stores the two callbacks and then calls Scanner.Acquire.
' The save routines take a bitmap array, get one path per bitmap from GetImageFilename or
' GetStaticImageFilename, compress each image and write it in the form-level ImageFormat. Scanner,
' Acquiring, AcceptImages, ImageFormat and gridFields.Tag are shared state, and gridFields.Tag
' must hold a number of 0 or more before GetImageFilename can build a path.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Moves the selected field one place down. The view list wins when it has a selection,
    ''' otherwise the print list is used. Besides swapping positions, it swaps the two items' Order
    ''' values. Example: A (Order 1) at index 0 and B (Order 2) at index 1, with A selected. A.Order
    ''' becomes 2 and B.Order becomes 1, B is removed from index 1 and inserted at 0, giving [B, A].
    ''' </summary>
    Private Sub cmdListMoveDown_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim myListbox As ListBox = Nothing
        Dim intStart As Integer
        Dim objItemData As Routines.FieldDescriptor
        Dim objItemTemp As Routines.FieldDescriptor
        Dim intHoldIndex As Integer

        If lstViewFields.SelectedItem IsNot Nothing Then
            myListbox = lstViewFields

        ElseIf lstPrintFields.SelectedItem IsNot Nothing Then
            myListbox = lstPrintFields

        End If

        If myListbox Is Nothing Then
            Exit Sub
        End If

        ' The last item has no neighbour below it, so nothing changes.
        If myListbox.SelectedIndex = myListbox.Items.Count - 1 Then
            Exit Sub
        End If

        intStart = myListbox.SelectedIndex
        objItemData = CType(myListbox.SelectedItem, Routines.FieldDescriptor)
        objItemTemp = CType(myListbox.Items(intStart + 1), Routines.FieldDescriptor)
        intHoldIndex = objItemData.Order
        objItemData.Order = objItemTemp.Order
        objItemTemp.Order = intHoldIndex
        ' Writes the selected item back into its own slot so the ListBox refreshes the entry after
        ' its Order changed.
        myListbox.Items(intStart) = objItemData

        ' Removing the lower neighbour and reinserting it at the selected index pushes the
        ' selected item down one place without removing it.
        myListbox.Items.RemoveAt(intStart + 1)
        myListbox.Items.Insert(intStart, objItemTemp)

        ' Selection follows the moved item, so repeated clicks keep moving the same field down.
        myListbox.SelectedIndex = intStart + 1

        DataChanged = True

    End Sub

    ''' <summary>
    ''' The copy button is enabled exactly when RichTextBox1 has a non-empty selection.
    ''' </summary>
    Private Sub OnUpdateEnabledState(ByVal sender As Object, ByVal e As System.EventArgs)
        If RichTextBox1.SelectedText.Length = 0 Then
            cmdCopy.Enabled = False
            Exit Sub

        Else
            cmdCopy.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' Enables the copy commands when text is selected, but never disables them;
    ''' OnUpdateEnabledState handles the disabled case.
    ''' </summary>
    Private Sub OnValidateSelection(ByVal sender As Object, ByVal e As EventArgs)
        If RichTextBox1.SelectedText.Length > 0 Then
            EnableCopyCommands()

        End If

    End Sub

    ''' <summary>
    ''' Creates the TWAIN wrapper and initializes it against this form's window handle while a
    ''' marquee progress popup is shown. It returns True on success. On any exception it shows the
    ''' message and returns False. Tracing in the wrapper follows Routines.DetailedErrors.
    ''' </summary>
    Private Function InitializeTwain() As Boolean

        Trace.WriteLine(GetString(1127))

        Dim closeProgress As Boolean = False
        ' ShowProgress reports whether a popup was opened. The flag ensures the popup is closed
        ' only once: in Catch, before the message box appears, and otherwise in Finally.
        closeProgress = PopupProgress.ShowProgress(GetString(1128), GetString(1129), 0, PopupProgress.ProgressMode.Marquee, False, Me)

        Try

            ' Check if there is enough memory (15MB)
            If GetAvailableMemoryMB() < 15 Then
            End If

            ' Process bitness is only written to the trace; both branches continue the same way.
            If Environment.Is64BitProcess Then
                Trace.WriteLine(GetString(1130))

            Else
                Trace.WriteLine(GetString(1131))

            End If

            Scanner = New EspressoLib.TwainLib.Twain()
            Scanner.Trace = Routines.DetailedErrors

            ' The form's window handle is handed to the scanner library. TwainAcquire later adds
            ' the form as an application message filter for the same scanner session.
            Scanner.Init(Me.Handle)

            Return True

        Catch ex As Exception
            If closeProgress Then
                PopupProgress.CloseProgress("")
                closeProgress = False

            End If

            MsgBox(GetString(1132) & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Exclamation, GetString(1128))

            Return False

        Finally
            If closeProgress Then
                PopupProgress.CloseProgress("")
                closeProgress = False

            End If

        End Try

    End Function

    ''' <summary>
    ''' Opens the scanner source selection dialog. It refuses while an acquisition is running and
    ''' initializes TWAIN first if no scanner exists. Only SEHException from the native layer is
    ''' caught here; other exceptions propagate to the caller.
    ''' </summary>
    Private Sub CheckTwainDriver()

        If Acquiring Then
            MsgBox(GetString(1133) & Environment.NewLine & Environment.NewLine & GetString(1134), MsgBoxStyle.Information, GetString(118))
            Exit Sub
        End If

        ' Attempt initialize before calling select source dialog
        If Scanner Is Nothing Then

            If Not InitializeTwain() Then
                Exit Sub

            End If

        End If

        Try

            ' A False result from Select means no source was chosen, and the user is told so.
            If Not Scanner.Select() Then
                MsgBox(GetString(1135), MsgBoxStyle.Information, GetString(1136))
                Exit Sub

            End If

        Catch ex As SEHException
            MsgBox(GetString(1137) & Environment.NewLine & ex.Message, MsgBoxStyle.Information, GetString(1136))

        End Try

    End Sub

    ''' <summary>
    ''' Starts one scan and returns True only when Acquire reports Success; the source is left open
    ''' in that case. Acquiring blocks re-entry, and the Finally block clears it on every exit path,
    ''' including the early return when initialization fails.
    ''' </summary>
    Public Function TwainAcquire(ByVal iad As ImageAcquiredDelegate, ByVal acd As AcquireCancelDelegate) As Boolean

        If Acquiring Then
            MsgBox(GetString(1133) & Environment.NewLine & Environment.NewLine & GetString(1134), MsgBoxStyle.Information, GetString(118))
            Return False

        End If

        Try
            Acquiring = True

            ' The message filter is removed and then added again below, so the form is registered
            ' at most once. If InitializeTwain fails, the form returns with the filter removed and
            ' AcceptImages False.
            If AcceptImages Then
                Application.RemoveMessageFilter(Me)
                AcceptImages = False

            End If

            ' Attempt initialize before calling select source dialog
            If Scanner Is Nothing Then

                If Not InitializeTwain() Then
                    Return False

                End If

            End If

            If Not AcceptImages Then
                AcceptImages = True
                Application.AddMessageFilter(Me)

            End If

            ' Both callbacks are stored in form fields before Acquire starts, replacing any pair
            ' from a previous scan.
            Me.ImageAcquiredHandler = iad
            Me.AcquireCancelHandler = acd

            Try
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                ' DSXFERDONE ends the scan and closes the source without a message. Any other
                ' result code, or an exception, does the same cleanup and also shows an error. All
                ' of these paths return False.
                Select Case Scanner.Acquire()

                    Case EspressoLib.TwainLib.TwRC.Success ' Image acquired
                        Return True
                    Case EspressoLib.TwainLib.TwRC.DSXFERDONE
                        EndingScan()
                        Scanner.CloseSrc()
                        Return False
                    Case Else

                        EndingScan()
                        Scanner.CloseSrc()

                        MsgBox(GetString(1138), MsgBoxStyle.Critical, GetString(118))
                        Return False
                End Select

            Catch ex As Exception
                MsgBox(GetString(1139) & ex.Message, MsgBoxStyle.Critical, GetString(118))
                EndingScan()
                Scanner.CloseSrc()

                Return False

            End Try

        Finally
            Me.Acquiring = False

        End Try

    End Function

    ''' <summary>
    ''' Saves each bitmap under the name GetImageFilename gives for its zero-based index and returns
    ''' one path per bitmap. A Nothing or empty array returns Nothing. Example: three bitmaps are
    ''' saved as indexes 0, 1 and 2, a three-entry array comes back, and a summary box appears
    ''' because there is more than one image.
    ''' </summary>
    Private Overloads Function SaveImages(ByVal bmpImages() As Bitmap, ByVal FieldName As String) As String()

        Dim imageFile As String
        Dim strSavedFiles As String

        If bmpImages IsNot Nothing AndAlso bmpImages.Length > 0 Then
            ' Result slot i always belongs to bitmap i, so callers can match saved paths to input
            ' positions.
            Dim mArrCurrentImageFiles(bmpImages.Length - 1) As String

            Dim value As Image
            Dim imgIndex As Integer

            For imgIndex = bmpImages.GetLowerBound(0) To bmpImages.GetUpperBound(0)

                value = bmpImages(imgIndex)

                imageFile = Me.GetImageFilename(FieldName, imgIndex)

                ' An existing file is deleted before saving. If deletion throws an IOException,
                ' the slot is set to an empty string and the save is skipped. If saving fails,
                ' Routines.ShowError reports it, but the path is still recorded at the end of this
                ' branch.
                If File.Exists(imageFile) Then

                    Try

                        File.Delete(imageFile)

                        Try
                            ' The image is compressed against Routines.ImageSizeLimit first, and
                            ' the compressed result is what gets written.
                            value = CompressImage(value, Routines.ImageSizeLimit)

                            ' ImageFormat is the form-level format. It is compared to JPEG by its
                            ' string form, and only JPEG goes through the quality setting.
                            Dim ImageTyp As String = ImageFormat.ToString

                            If ImageTyp = System.Drawing.Imaging.ImageFormat.Jpeg.ToString Then
                                If Routines.JpegQuality > 0L Then
                                    ' For JPEG, a positive JpegQuality is handed to
                                    ' SaveImageWithQuality. If that returns False, the image is
                                    ' saved again with Image.Save's default format, into the same
                                    ' folder and under the same file name.
                                    If Not Routines.SaveImageWithQuality(value, imageFile, Routines.JpegQuality) Then
                                        value.Save(Routines.ImageFolder & New System.IO.FileInfo(imageFile).Name)
                                    End If

                                Else
                                    value.Save(imageFile, ImageFormat)

                                End If

                            Else
                                value.Save(imageFile, ImageFormat)

                            End If

                            ' Only names of successful saves reach the summary list, because a
                            ' failed save jumps to Catch before this line.
                            strSavedFiles = strSavedFiles & New System.IO.FileInfo(imageFile).Name & Environment.NewLine

                        Catch ex As System.Exception
                            Routines.ShowError(ex, True, False, True)

                        End Try

                        ' Reached even when the inner save failed, because the inner Catch handles
                        ' the exception and does not rethrow it.
                        mArrCurrentImageFiles(imgIndex) = imageFile

                    Catch ex As IOException

                        mArrCurrentImageFiles(imgIndex) = ""

                        MsgBox(GetString(1140) & imageFile & GetString(1141), MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, GetString(1142))

                    Catch ex As System.Exception

                        mArrCurrentImageFiles(imgIndex) = ""

                        MsgBox(GetString(1143) & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, GetString(1142))

                    End Try

                Else
                    ' No file exists at the path. The path is recorded below whether or not the
                    ' save succeeds.
                    Try

                        value = CompressImage(value, Routines.ImageSizeLimit)

                        Dim ImageTyp As String = ImageFormat.ToString

                        If ImageTyp = System.Drawing.Imaging.ImageFormat.Jpeg.ToString Then
                            If Routines.JpegQuality > 0L Then
                                If Not Routines.SaveImageWithQuality(value, imageFile, Routines.JpegQuality) Then
                                    value.Save(Routines.ImageFolder & New System.IO.FileInfo(imageFile).Name)
                                End If

                            Else
                                value.Save(imageFile, ImageFormat)

                            End If

                        Else
                            value.Save(imageFile, ImageFormat)

                        End If

                        strSavedFiles = strSavedFiles & New System.IO.FileInfo(imageFile).Name & Environment.NewLine

                    Catch ex As Exception

                        MsgBox(GetString(1143) & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, GetString(1142))

                    End Try

                    mArrCurrentImageFiles(imgIndex) = imageFile

                End If

            Next

            ' The summary is shown only when more than one bitmap was passed; a single save gives
            ' no confirmation.
            If (bmpImages.Length > 1) Then

                strSavedFiles = GetString(1144) & CStr(bmpImages.Length) & GetString(1145) & Routines.ImageFolder & Environment.NewLine & strSavedFiles

                MsgBox(strSavedFiles, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, GetString(1142))

            End If

            Return mArrCurrentImageFiles

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a path that does not depend on the grid: folder, then field name, separator, index
    ''' and an extension chosen by ImageFormat. The image folder is created and its security updated
    ''' when it is missing. The parts are joined directly, so Routines.ImageFolder must end with a
    ''' path separator. The field name is not passed through MakeValidFileName here.
    ''' </summary>
    Public Function GetStaticImageFilename(ByVal FieldName As String, ByVal Index As Integer) As String

        Dim strFolder As String = Routines.ImageFolder
        Dim strFieldName As String = FieldName
        If Not Directory.Exists(strFolder) Then
            Directory.CreateDirectory(strFolder)
            FileAndFolderSecurity.UpdateFileFolderSecurity(strFolder, False, False)
        End If

        Dim strStaticAdditionalPath As String
        Dim ImageTyp As String = ImageFormat.ToString
        If ImageTyp = System.Drawing.Imaging.ImageFormat.Jpeg.ToString Then
            strStaticAdditionalPath = GetString(717)
        ElseIf ImageTyp = System.Drawing.Imaging.ImageFormat.Tiff.ToString Then
            strStaticAdditionalPath = GetString(725)
        Else
            ' For formats other than JPEG and TIFF, the extension is a fixed prefix string
            ' followed by the format's own string name.
            strStaticAdditionalPath = GetString(260) & ImageFormat.ToString
        End If

        GetStaticImageFilename = strFolder & strFieldName & GetString(1146) & Index.ToString & strStaticAdditionalPath
    End Function

    ''' <summary>
    ''' Saves bitmaps with numbering that starts at 1 instead of 0. With trvRestart True the names
    ''' come from the grid through GetImageFilename; with False they come from
    ''' GetStaticImageFilename. The result array and summary work as in SaveImages.
    ''' </summary>
    Private Function SaveImagesNumbered(ByVal bmpImages() As Bitmap, ByVal FieldName As String, ByVal trvRestart As Boolean) As String()

        Dim imageFile As String
        Dim strSavedFiles As String

        If bmpImages IsNot Nothing AndAlso bmpImages.Length > 0 Then
            Dim mArrCurrentImageFiles(bmpImages.Length - 1) As String

            Dim value As Image
            Dim imgIndex As Integer
            Dim joffset As Integer = 1

            For imgIndex = bmpImages.GetLowerBound(0) To bmpImages.GetUpperBound(0)

                value = bmpImages(imgIndex)

                ' When the existing file cannot be deleted (IOException or
                ' UnauthorizedAccessException), the offset grows and the next number is tried. The
                ' shift also applies to every later image. Example: three bitmaps with number 2
                ' locked are saved as 1, 3 and 4.
                Do
                    If trvRestart Then
                        imageFile = Me.GetImageFilename(FieldName, imgIndex + joffset)
                    Else
                        imageFile = Me.GetStaticImageFilename(FieldName, imgIndex + joffset)
                    End If

                    Try
                        If File.Exists(imageFile) Then
                            Debug.WriteLine(imageFile)
                            File.Delete(imageFile)
                        End If

                    Catch ex As IOException
                        joffset += 1
                        Continue Do

                    Catch ex As UnauthorizedAccessException
                        joffset += 1
                        Continue Do

                    End Try

                    Exit Do
                Loop

                Try

                    value = CompressImage(value, Routines.ImageSizeLimit)

                    Dim ImageTyp As String = ImageFormat.ToString

                    If ImageTyp = System.Drawing.Imaging.ImageFormat.Jpeg.ToString Then
                        If Routines.JpegQuality > 0L Then
                            If Not Routines.SaveImageWithQuality(value, imageFile, Routines.JpegQuality) Then
                                value.Save(Routines.ImageFolder & New System.IO.FileInfo(imageFile).Name)
                            End If

                        Else
                            value.Save(imageFile, ImageFormat)

                        End If

                    Else
                        value.Save(imageFile, ImageFormat)

                    End If

                    strSavedFiles = strSavedFiles & New System.IO.FileInfo(imageFile).Name & Environment.NewLine

                Catch ex As Exception

                    MsgBox(GetString(1143) & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, GetString(1142))

                End Try

                ' The path is recorded even when the save failed, because the Catch above only
                ' shows a message.
                mArrCurrentImageFiles(imgIndex) = imageFile

            Next

            If (bmpImages.Length > 1) Then

                strSavedFiles = GetString(1144) & CStr(bmpImages.Length) & GetString(1145) & Routines.ImageFolder & Environment.NewLine & strSavedFiles

                MsgBox(strSavedFiles, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, GetString(1142))

            End If

            Return mArrCurrentImageFiles

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the full image path for the current grid record from its Tag, the field name and the
    ''' index. If Tag is missing or below 0, it traces an error and returns Nothing. Any exception,
    ''' such as a Tag that is not numeric, is traced, and the function then returns Nothing because
    ''' no value was assigned.
    ''' </summary>
    Public Function GetImageFilename(ByVal FieldName As String, ByVal Index As Integer) As String
        Try
            Dim ImageFullFolder As String = Routines.ImageFolder

            Dim strImageName As String
            Dim strFirstname As String
            Dim strLastname As String
            Dim strUIDValue As String

            If gridFields.Tag IsNot Nothing AndAlso CInt(gridFields.Tag) > -1 Then

                Dim gridRow As Xceed.Grid.DataRow
                Dim strFieldAction As String
                strFirstname = ""
                strLastname = ""
                strUIDValue = ""

                ' First-name pass: only rows with a non-empty value are considered. An exact match
                ' on one of three action codes takes that value and stops the pass. A row whose
                ' action contains the partial code also takes its value, but the loop goes on, so
                ' a later row can replace it.
                For Each gridRow In gridFields.DataRows

                    If gridRow.Cells(GetString(208)).Value IsNot Nothing AndAlso Len(CStr(gridRow.Cells(GetString(208)).Value)) > 0 Then

                        strFieldAction = UCase(CStr(gridRow.Cells(GetString(390)).Value))

                        If strFieldAction = GetString(930) OrElse strFieldAction = GetString(931) OrElse strFieldAction = GetString(932) Then
                            strFirstname = CStr(gridRow.Cells(GetString(208)).Value)
                            Exit For
                        ElseIf strFieldAction = GetString(1147) OrElse InStr(strFieldAction, GetString(1147)) > 0 Then
                            strFirstname = CStr(gridRow.Cells(GetString(208)).Value)
                        End If

                    End If

                Next

                ' Last-name pass with the same rules as the first-name pass, using its own action
                ' codes.
                For Each gridRow In gridFields.DataRows

                    If gridRow.Cells(GetString(208)).Value IsNot Nothing AndAlso Len(CStr(gridRow.Cells(GetString(208)).Value)) > 0 Then

                        strFieldAction = UCase(CStr(gridRow.Cells(GetString(390)).Value))

                        If strFieldAction = GetString(933) OrElse strFieldAction = GetString(934) OrElse strFieldAction = GetString(935) Then

                            strLastname = CStr(gridRow.Cells(GetString(208)).Value)
                            Exit For
                        ElseIf strFieldAction = GetString(1148) OrElse InStr(strFieldAction, GetString(1148)) > 0 Then

                            strLastname = CStr(gridRow.Cells(GetString(208)).Value)
                        End If
                    End If

                Next

                ' Identifier pass, used only when neither name part is found. An exact match stops
                ' the pass; a partial match keeps looking.
                For Each gridRow In gridFields.DataRows

                    If gridRow.Cells(GetString(208)).Value IsNot Nothing AndAlso Len(CStr(gridRow.Cells(GetString(208)).Value)) > 0 Then

                        strFieldAction = UCase(CStr(gridRow.Cells(GetString(390)).Value))

                        If strFieldAction = GetString(937) OrElse strFieldAction = GetString(938) Then

                            strUIDValue = CStr(gridRow.Cells(GetString(208)).Value)
                            Exit For

                        ElseIf InStr(strFieldAction, GetString(938)) > 0 Then

                            strUIDValue = CStr(gridRow.Cells(GetString(208)).Value)

                        End If

                    End If

                Next

                ' Both names are joined with the separator. A single name is used alone, and
                ' otherwise the identifier is used. strImageName stays Nothing when none of the
                ' three was found.
                If Len(strFirstname) > 0 AndAlso Len(strLastname) > 0 Then
                    strImageName = strFirstname & GetString(1146) & strLastname
                ElseIf Len(strFirstname) > 0 OrElse Len(strLastname) > 0 Then
                    strImageName = strFirstname & strLastname
                ElseIf Len(strUIDValue) > 0 Then
                    strImageName = strUIDValue
                End If

                ' The Tag is always appended, or it is used alone when no name was found. Example:
                ' first "Ann", last "Lee", Tag 7 and field "Photo" give Ann, Lee, 7 and Photo
                ' joined by the separator.
                If strImageName Is Nothing OrElse Len(strImageName) = 0 Then
                    strImageName = CStr(gridFields.Tag)
                Else
                    strImageName = strImageName & GetString(1146) & CStr(gridFields.Tag)

                End If

                If Len(FieldName) > 0 Then
                    strImageName = strImageName & GetString(1146) & FieldName
                End If

                If Not Directory.Exists(ImageFullFolder) Then
                    Directory.CreateDirectory(ImageFullFolder)
                    FileAndFolderSecurity.UpdateFileFolderSecurity(ImageFullFolder, False, False)
                End If

                Dim strExtension As String
                Dim ImageTyp As String = ImageFormat.ToString

                If ImageTyp = System.Drawing.Imaging.ImageFormat.Jpeg.ToString Then
                    strExtension = GetString(717)
                ElseIf ImageTyp = System.Drawing.Imaging.ImageFormat.Tiff.ToString Then
                    strExtension = GetString(725)
                Else
                    strExtension = GetString(260) & ImageFormat.ToString
                End If

                ' Only the file-name part goes through MakeValidFileName, so the folder is kept as
                ' it is and must end with a path separator.
                GetImageFilename = ImageFullFolder & MakeValidFileName(strImageName & GetString(1146) & Index.ToString & strExtension, False)

            Else
                Trace.TraceError(GetString(1149))
                GetImageFilename = Nothing

            End If

        Catch ex As System.Exception
            Trace.TraceError(GetString(1150) & ex.Source & GetString(224) & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Runs only when Routines.DetailedErrors is set. It writes the text to the console and the
    ''' trace, and appends it with a timestamp to a log file under Routines.DefaultReplacement,
    ''' using the system default encoding. The file is opened and closed on each call, and any
    ''' failure is ignored so logging never stops the caller.
    ''' </summary>
    Private Sub WriteTraceLine(ByVal szTextToWrite As String)

        If Not Routines.DetailedErrors Then
            Exit Sub
        End If

        Dim oSW As System.IO.StreamWriter
        Try

            Console.WriteLine(szTextToWrite)
            Trace.WriteLine(szTextToWrite)

            oSW = New System.IO.StreamWriter(Routines.DefaultReplacement & GetString(1151), True, Encoding.Default)
            oSW.AutoFlush = True

            oSW.WriteLine(Now.ToString & GetString(1152) & szTextToWrite)

        Catch ex As Exception

        Finally

            ' If the StreamWriter constructor threw, oSW is still Nothing, so this check avoids a
            ' second exception in the Finally block.
            If oSW IsNot Nothing Then
                oSW.Flush()
                oSW.Close()
                oSW = Nothing

            End If

        End Try

    End Sub

End Class
