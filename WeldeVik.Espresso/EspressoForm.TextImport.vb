' Handles two ways of bringing data into the form: TWAIN scanner messages and a CSV import through
' the Import Wizard. PreFilterMessage runs as this form's IMessageFilter, and EndAcquisition
' removes it from the application again. Each message goes through Scanner.PTMMessage, and on a
' transfer the image handles are collected, the source is closed, and the images are converted to
' Bitmaps and passed to ImageAcquiredHandler. RunImportWizard reads the whole chosen file into
' lines, builds one regular expression from the header's column names, and turns every match into
' a new row of a profile table, copying referenced image files when asked. Rows are saved through
' BusinessLogic.SaveDataSet unless the progress splash is cancelled at the end, in which case they
' are rejected.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Text.RegularExpressions

Imports WeldeVik.Controls
Imports WeldeVik.Espresso.EspressoLib
Imports WeldeVik.Espresso.EspressoLib.TwainLib
Imports WeldeVik.Espresso.Routines



Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter '' for TWAIN


    '---------------------------------------------------------
    '---------------------------------------------------------

#Region "TWAIN"

    '' Messaging functions for TWAIN
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Dim tstat As TwainCommand
        Dim Index As Int32
        Dim oImages() As Bitmap
        Dim BmpList As ArrayList

        Try
            '' If the app doesn't have the Twain object yet, quit
            '' +++++++++++++++++++++++++++++++++++++++++++++++++++
            If Scanner Is Nothing Then
                ' Returning False lets the message go on to normal processing, which is the only
                ' choice while no scanner object exists.
                Return False
            End If

            ' PTMMessage classifies the Windows message for the TWAIN session, and the Select
            ' below acts on that result.
            tstat = Scanner.PTMMessage(m)

            ' Only messages addressed to this form's own window are shown in the status bar:
            ' handle, LParam and WParam in hex, then the decimal message id and the command name.
            If m.HWnd.ToInt32 = CType(Handle, IntPtr).ToInt32 Then
                SetStatus(String.Format("Message {0} {1} {2} {3} {4}", m.HWnd.ToInt32.ToString("x"), m.LParam.ToInt32.ToString("x"), m.WParam.ToInt32.ToString("x"), m.Msg, tstat.ToString))
            End If

            Select Case tstat
                ' A close request tears down the hook and the session, then reports the
                ' acquisition as cancelled; returning True consumes the message.
                Case TwainCommand.CloseRequest
                    SetStatus("Close image source")
                    Call UnhookTwainImageEvent()
                    Call closeTwain(Scanner)
                    AcquireCancelHandler.Invoke()
                    Return True

                ' CloseOk closes the same way as a close request but does not invoke the cancel
                ' handler.
                Case TwainCommand.CloseOk
                    SetStatus("Close image source")
                    Call UnhookTwainImageEvent()
                    Call closeTwain(Scanner)
                    Return True

                Case TwainCommand.DeviceEvent
                    Return True

                Case TwainCommand.TransferReady
                    Try
                        ' DoEvents lets the status text repaint before the transfer, which may
                        ' take some time.
                        Application.DoEvents()
                        SetStatus("Saving image to database...")

                        SyncLock ProfileName
                            ' Must acquire the images before the Twain source
                            ' is closed.
                            ' ================================================
                            If AcceptImages AndAlso ImageAcquiredHandler IsNot Nothing Then
                                ' The collection holds one IntPtr device-independent bitmap handle
                                ' per scanned page.
                                BmpList = TwainApi.ImageCollection(Scanner)
                                Call UnhookTwainImageEvent()
                                Call closeTwain(Scanner)

                                ' With zero pages this gives an empty array, so both loops skip
                                ' and the handler receives no images.
                                ReDim oImages(BmpList.Count - 1)

                                For Index = 0 To BmpList.Count - 1
                                    oImages(Index) = Common.BitmapFromDib(CType(BmpList.Item(Index), IntPtr))
                                Next

                                ' The handler gets all pages in one call, after the source has
                                ' already been closed.
                                ImageAcquiredHandler.Invoke(oImages)

                                ' Common.UnlockBitmap runs on every image only after the handler
                                ' has returned.
                                For Index = 0 To oImages.Length - 1
                                    ' Releases the bitmap.
                                    Common.UnlockBitmap(oImages(Index))
                                    oImages(Index) = Nothing
                                Next

                                ' Clearing the handler makes delivery one-shot: a later
                                ' TransferReady collects nothing until a new handler is assigned.
                                ImageAcquiredHandler = Nothing
                            End If
                        End SyncLock

                        ' On success the status is cleared; on an exception its message stays
                        ' shown, and the message is still consumed below.
                        SetStatus("")

                    Catch ex As System.Exception
                        SetStatus(ex.Message)

                    End Try

                    Return True

                ' Not means the message is not a TWAIN message, so it goes on to the window.
                Case TwainCommand.Not
                    Return False

                Case TwainCommand.Null
                    Return True

                Case Else
                    Return False
            End Select

        Catch ex As System.Exception
            ' Each cleanup step has its own Try, so a failure in one still lets the next run, and
            ' the cancel handler is still told.
            SetStatus(ex.Message)
            Try
                Call UnhookTwainImageEvent()
            Catch
            End Try
            Try
                Call closeTwain(Scanner)
            Catch
            End Try

            Try
                AcquireCancelHandler.Invoke()
            Catch
            End Try

            Return False
        End Try

    End Function


    '---------------------------------------------------------
    '---------------------------------------------------------

    Private Sub EndAcquisition()

        ' Turn off the TWAIN interface and stop
        ' receiving its messages.
        ' =============================================
        If AcceptImages Then
            ' The AcceptImages guard makes a second call harmless: it then only resets the cursor.
            CardCtl.TurnTwainOff(Me)
            AcceptImages = False
            ' After removal, PreFilterMessage is no longer called for application messages.
            Application.RemoveMessageFilter(Me)
        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow

    End Sub


#End Region

    '---------------------------------------------------------
    '---------------------------------------------------------

#Region "Import Wizard"

    '' Calls the Import Wizard
    ' =========================================

    Friend Sub RunImportWizard()

        Dim fields As SortedList
        Dim iw As ImportWizard
        Dim columns() As String
        Dim rowsimported As Int32
        Dim linecount As Int32
        Dim pattern As String
        Dim groupName As String

        Try
            ' A Nothing or empty field list means there are no card types to import into, so the
            ' wizard is never shown.
            fields = BusinessLogic.GetFieldList(Me, False, True)

            If fields Is Nothing OrElse fields.Count = 0 Then
                MsgBox("There are no cards available to import into. Create a new card before importing contacts.", MsgBoxStyle.Exclamation, "Espresso ID Importer")
                Return
            End If

            iw = New ImportWizard
            iw.ShowCards(fields)

            ' On any result other than OK, the wizard and its card are disposed in the Else
            ' branch.
            If iw.ShowDialog = DialogResult.OK Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

                Try

                    Dim csvFile As String = iw.FileName
                    Dim imageoption As Boolean = iw.SendImageData
                    ' Only the file name is kept, so image names are looked up relative to the
                    ' current directory: for "people.csv" and an image value "a.jpg", the source
                    ' path is "people.csv_a.jpg".
                    Dim processed_dir As String = New FileInfo(csvFile).Name & "_"
                    LastSaveFolder = processed_dir

                    ProfileCard1.CardName = Nothing
                    ProfileCard1.Refresh()

                    Dim resizepicture As Boolean = iw.CollectionAskResize
                    Dim keeppropotion As Boolean = iw.CollectionAskKeepProportion
                    Dim sSendtoDirectory As String = iw.SendImageTo

                    ' A zero-sized rectangle means no reference image size has been measured yet;
                    ' the first copied image sets it.
                    Dim spos As RectangleF = New RectangleF(0, 0, 0, 0)

                    ' When no image target is set, OK continues without resizing and Cancel
                    ' returns; the Finally below still disposes the wizard.
                    If imageoption And resizepicture Then
                        If resizepicture AndAlso iw.SendImageTo = Nothing Then
                            If MsgBox("The card type/s selected do not contain an image field." & Environment.NewLine & Environment.NewLine & "Do you wish to continue without attempting to acquire image data?", MsgBoxStyle.OkCancel, "Espresso ID Importer") = MsgBoxResult.Ok Then
                                resizepicture = False
                            Else
                                Return
                            End If
                        Else
                            ' Loading the target card into the wizard's card lets image rectangles
                            ' be measured from its layout later.
                            iw.Card.CardName = iw.SendImageTo
                            LoadCard(iw.SendImageTo, iw.Card)
                        End If
                    End If

                    Dim csvFileInfo As FileInfo = New FileInfo(csvFile)
                    ' If the file is missing, nothing is imported and no message is shown.
                    If csvFileInfo.Exists Then

                        Dim headers() As String

                        Try

                            ' The whole file is read at once, and "headers" ends up holding every
                            ' line, the header line included. A file with only LF line ends is not
                            ' split and stays one element.
                            Using readerold1 As StreamReader = csvFileInfo.OpenText()

                                ' Lines are separated by a lone CR, because CR LF pairs become a
                                ' lone CR before the split.
                                headers = readerold1.ReadToEnd().Replace(vbCrLf, vbCr).Split(ControlChars.Cr)

                                readerold1.Close()

                            End Using

                        Catch ex As System.Exception
                            MsgBox("Error opening import file" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Espresso ID Importer")
                            Return
                        End Try

                        csvFileInfo = Nothing

                        Dim csvHasHeader As Boolean = True
                        Dim profiles As DataTable = _dataSet.Tables("")
                        Dim linetotal As Int32 = headers.Length

                        ' All lines are joined, so a file holding only whitespace and line breaks
                        ' is rejected here.
                        If String.Join("", headers).Trim.Length = 0 Then
                            MsgBox("The import file contains no data.", MsgBoxStyle.Exclamation, "Espresso ID Importer")
                            Return
                        End If

                        ' The splash total is one step per line plus two for saving, matching the
                        ' values linetotal and linetotal + 2 passed later.
                        SplashScreen.CreateNew("Espresso ID Importer", "", linetotal + 2, PopupProgress.ProgressMode.None, True, Me)

                        Dim ostring As String

                        If csvHasHeader Then
                            Dim firstIndex As Int32 = 0
                            ostring = headers(firstIndex)
                            ' Leading blank lines are skipped; the check above ensures a non-blank
                            ' line exists, so the index stays in range.
                            While ostring.Trim.Length = 0
                                firstIndex += 1
                                ostring = headers(firstIndex)
                            End While

                            ' Blanking the header line makes the data loop skip it, because empty
                            ' lines are ignored there.
                            headers(firstIndex) = String.Empty

                            columns = ostring.Replace("", "").Split(","c)

                            Dim namePattern As New Regex("", RegexOptions.ExplicitCapture)
                            Dim columnFound As Boolean = False

                            ' Names that the name pattern accepts are kept, and at least one of
                            ' them must also be a profile table column. Other names are replaced
                            ' by a name built from their position.
                            For i As Int32 = 0 To columns.Length - 1
                                Dim headerName As String = columns(i)
                                If namePattern.IsMatch(headerName) Then
                                    If profiles.Columns.Contains(headerName) Then
                                        columnFound = True
                                    End If
                                Else
                                    columns(i) = "" & CStr(i)
                                End If
                            Next

                            If Not columnFound Then
                                MsgBox("" & Environment.NewLine & Environment.NewLine & "", MsgBoxStyle.Information, "Espresso ID Importer")
                                Return
                            End If
                        Else
                            Dim headerIndex As Int32 = 0
                            ostring = headers(headerIndex)
                            While ostring.Trim.Length = 0
                                headerIndex += 1
                                ostring = headers(headerIndex)
                            End While

                            For headerIndex = 0 To ostring.Split(","c).Length - 1
                                columns(headerIndex) = "Column " & CStr(headerIndex + 1)
                            Next
                        End If

                        ' The hashtable maps each canonical column name to whether its field is of
                        ' the Image type.
                        Dim hashtableBitmapField As New Hashtable(columns.Length)

                        ' create mapping table for original column and modified column.
                        Dim reservedWordsDict As New Hashtable(columns.Length)

                        Dim decoratedColumnName As String
                        Dim cannonicalColumnName As String
                        Dim fieldRows() As DataRow

                        For Each decoratedColumnName In columns

                            ' Spaces and the listed punctuation become underscores, so a name can
                            ' serve as a regex group name: "First Name" gives "First_Name" and
                            ' "e-mail" gives "e_mail".
                            cannonicalColumnName = decoratedColumnName.Replace(" "c, "_"c).Replace("-"c, "_"c).Replace("<"c, "_"c).Replace(">"c, "_"c).Replace("\"c, "_"c).Replace("/"c, "_"c).Replace("."c, "_"c).Replace(","c, "_"c).Replace("*"c, "_"c).Replace("?"c, "_"c).Replace(":"c, "_"c).Replace("'"c, "_"c)

                            If cannonicalColumnName.Length > 0 Then

                                ' A repeated header gets "_column" appended until it is unique, so
                                ' a second "Name" becomes "Name_column" with the group name
                                ' "Name_column".
                                While reservedWordsDict.Contains(decoratedColumnName)
                                    decoratedColumnName = decoratedColumnName & "_column"
                                    cannonicalColumnName = cannonicalColumnName & "_column"
                                End While

                                reservedWordsDict.Add(decoratedColumnName, cannonicalColumnName)

                                ' The last column gets a different closing piece. A renamed
                                ' duplicate is not found in columns, so IndexOf returns -1 and it
                                ' is treated as not last.
                                If Array.IndexOf(columns, decoratedColumnName) < columns.Length - 1 Then
                                    pattern = pattern & "" & cannonicalColumnName & ""
                                Else
                                    pattern = pattern & "" & cannonicalColumnName & ""
                                End If

                                ' Remember which columns hold an image field.
                                If imageoption AndAlso _dataSet.Tables("").Columns.Contains(cannonicalColumnName) Then
                                    ' The descriptor rows for the column are selected, and the
                                    ' first row's dbType is compared with the Image type name.
                                    fieldRows = _dataSet.Tables("").Select("" & cannonicalColumnName & "")
                                    If fieldRows.Length > 0 AndAlso CStr(fieldRows(0)("dbType")) = Routines.FieldDescriptor.FieldDataTypes.Image.ToString Then
                                        hashtableBitmapField.Add(cannonicalColumnName, True)
                                    Else
                                        hashtableBitmapField.Add(cannonicalColumnName, False)
                                    End If
                                End If
                            End If

                        Next

                        pattern = pattern & ""
                        ' ExplicitCapture makes only named groups capture, so each field is read
                        ' by its canonical group name.
                        Dim rowPattern As New Regex(pattern, RegexOptions.ExplicitCapture)

                        ' A False result ends the import before any row is added.
                        If Not SplashScreen.UpdateProgress(-1, String.Format("", SplashScreen.ExpandToken(PopupProgress.ExpandableToken.Current), SplashScreen.ExpandToken(PopupProgress.ExpandableToken.Total)), "") Then
                            Return
                        End If

                        ' BeginLoadData suspends notifications, index upkeep and constraint checks
                        ' until EndLoadData.
                        profiles.BeginLoadData()

                        Dim matches As MatchCollection
                        Dim rowMatch As Match
                        Dim row As DataRow
                        Dim rowHasData As Boolean
                        Dim fieldValue As String

                        For Each ostring In headers
                            Application.DoEvents()

                            linecount += 1
                            ' Progress is updated every 100 lines. Cancelling there stops reading,
                            ' but the rows added so far remain until the final step decides.
                            If linecount Mod 100 = 0 AndAlso Not SplashScreen.UpdateProgress(linecount, "") Then
                                Exit For
                            End If

                            rowHasData = False

                            If ostring.Length > 0 Then
                                matches = rowPattern.Matches(ostring)
                                ' When a line does not match, it is retried with an extra ending
                                ' and then padded with commas: with 5 columns, "a,b,c" splits into
                                ' 3 parts and becomes "a,b,c,,".
                                If matches.Count = 0 Then
                                    matches = rowPattern.Matches(ostring & "")
                                    If matches.Count = 0 Then
                                        If ostring.Split(","c).Length < columns.Length Then
                                            matches = rowPattern.Matches(ostring & New String(","c, columns.Length - ostring.Split(","c).Length))
                                        End If
                                    End If
                                End If

                                ' Each match becomes its own row, so one line can produce several
                                ' rows.
                                For Each rowMatch In matches
                                    row = profiles.NewRow()
                                    ' Every new row gets the wizard's SendImageTo value.
                                    row("") = sSendtoDirectory

                                    For Each columnName As String In columns
                                        ' When a column name is not in the map, groupName keeps
                                        ' the value from the previous column.
                                        If reservedWordsDict.Contains(columnName) Then
                                            groupName = CStr(reservedWordsDict(columnName))
                                        End If

                                        ' A value is used only if its group matched, is non-empty,
                                        ' and the profile table has a column of that name.
                                        If groupName.Length > 0 AndAlso rowMatch.Groups(groupName).Success AndAlso row.Table.Columns.Contains(columnName) AndAlso rowMatch.Groups(groupName).Value.Length > 0 Then
                                            Dim typeName As String = row.Table.Columns(columnName).DataType.ToString

                                            ' The lower-cased, trimmed text is compared with a
                                            ' fixed set of false words, and anything else becomes
                                            ' True. Boolean values never set rowHasData, so a line
                                            ' holding only Boolean values adds no row.
                                            If typeName = GetType(Boolean).ToString Then
                                                Dim boolText As String = rowMatch.Groups(columnName.Replace("", "_column")).Value.ToLower.Trim
                                                Select Case boolText
                                                    Case "", "", "", ""
                                                        row(columnName) = False
                                                    Case Else
                                                        row(columnName) = True
                                                End Select
                                            Else
                                                If row.Table.Columns(columnName).DataType Is GetType(String) Then
                                                    fieldValue = rowMatch.Groups(groupName).Value
                                                    ' When the value starts and ends with the tested
                                                    ' delimiter, one character is dropped from each end.
                                                    If fieldValue.StartsWith("") AndAlso fieldValue.EndsWith("") Then
                                                        fieldValue = fieldValue.Substring(1, fieldValue.Length - 2)
                                                    End If
                                                Else
                                                    fieldValue = rowMatch.Groups(groupName).Value
                                                End If

                                                fieldValue = fieldValue.Trim
                                                ' A value that is blank after trimming leaves the
                                                ' column at its default.
                                                If fieldValue.Length > 0 Then
                                                    rowHasData = True
                                                    row(columnName) = fieldValue.Trim
                                                End If

                                                ' Any failure in copying or measuring is swallowed,
                                                ' so the row keeps the plain file name stored above
                                                ' and the import goes on.
                                                Try
                                                    ' The copy needs an Image-type field, an existing
                                                    ' source file, and a file name that resolves inside
                                                    ' all three folders according to IsUnderFolder.
                                                    If imageoption AndAlso hashtableBitmapField.Contains(columnName) AndAlso CBool(hashtableBitmapField(columnName)) AndAlso File.Exists(processed_dir & fieldValue) AndAlso IsUnderFolder(processed_dir, fieldValue) AndAlso IsUnderFolder(Routines.ImageFolder, fieldValue) AndAlso IsUnderFolder(Routines.StaticImageFolder, fieldValue) Then
                                                        File.Copy(processed_dir & fieldValue, Routines.ImageFolder & fieldValue, True)

                                                        If resizepicture Then
                                                            ' The first image takes its rectangle from the card
                                                            ' layout. Later images are reloaded into that
                                                            ' rectangle and measured again only when proportions
                                                            ' are kept; otherwise they reuse the first
                                                            ' rectangle.
                                                            If spos.Width = 0 OrElse spos.Height = 0 Then
                                                                iw.Card.LoadImage(columnName, Routines.StaticImageFolder & fieldValue)
                                                                spos = iw.Card.GetImageRectangle(columnName, False)
                                                            ElseIf keeppropotion Then
                                                                iw.Card.LoadImage(columnName, Routines.StaticImageFolder & fieldValue, spos)
                                                                spos = iw.Card.GetImageRectangle(columnName, False)
                                                            End If

                                                            If spos.Width > 0 AndAlso spos.Height > 0 Then
                                                                ' The stored value combines the file name with the
                                                                ' rectangle through Routines.ImageFieldValue.
                                                                row(columnName) = Routines.ImageFieldValue(fieldValue.Trim, spos)
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As System.Exception
                                                End Try
                                            End If
                                        End If
                                    Next

                                    ' Only rows with at least one non-empty non-Boolean value are
                                    ' counted and added.
                                    If rowHasData Then
                                        rowsimported += 1
                                        profiles.Rows.Add(row)
                                    End If
                                Next
                            End If
                        Next

                        profiles.EndLoadData()

                        ' Once the final progress step is accepted, changes are accepted and then
                        ' the dataset is saved; ExportFailed records a failed save.
                        If SplashScreen.UpdateProgress(linetotal, "Saving database...", "") Then
                            profiles.AcceptChanges()
                            ExportFailed = Not BusinessLogic.SaveDataSet(_dataSet)
                            DataChanged = True
                            SplashScreen.UpdateProgress(linetotal + 2, "Opening contacts that have been imported", "")
                            ShowSaveToolbar(Me, ProfileCard1)

                            MsgBox("" & CStr(rowsimported) & " have been imported. Select your new contact on the left.", MsgBoxStyle.Information, "Espresso ID Importer")
                        Else
                            ' Cancelling at this last step rejects the changes, which removes
                            ' every row added during this import.
                            profiles.RejectChanges()
                        End If

                    End If

                Catch ex As System.Exception
                    ' The exception is rethrown; only ApplicationException is shown to the user
                    ' below, and other types go on to the caller.
                    Throw ex
                Finally
                    ' The Finally runs on every path, including the early Returns above, so the
                    ' wizard and its card are always disposed.
                    If iw IsNot Nothing Then
                        iw.Card.CardName = Nothing
                        iw.Card.Refresh()
                        iw.Card.Dispose()
                        iw.Dispose()
                    End If

                    BusinessLogic.SetStatus("")
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                End Try
            Else
                iw.Card.Dispose()
                iw.Dispose()
            End If

        Catch ex As ApplicationException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
        End Try

    End Sub

    ''' <summary>
    ''' Both paths are resolved to full paths, and the combined path must start with the base root,
    ''' ignoring case. With base "C:\img\", "a.jpg" gives "C:\img\a.jpg" and passes, while
    ''' "..\x.jpg" gives "C:\x.jpg" and fails.
    ''' </summary>
    Private Shared Function IsUnderFolder(ByVal baseDir As String, ByVal fileName As String) As Boolean
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), ".", baseDir))
        ' An empty base, or one ending in either separator, makes the root end in a directory
        ' separator, so the prefix test only matches entries inside that folder.
        If (String.IsNullOrEmpty(baseDir) OrElse baseDir.EndsWith(Path.DirectorySeparatorChar.ToString) OrElse baseDir.EndsWith(Path.AltDirectorySeparatorChar.ToString)) AndAlso Not root.EndsWith(Path.DirectorySeparatorChar.ToString) Then
            root &= Path.DirectorySeparatorChar.ToString
        End If
        ' The file name is joined to baseDir by plain concatenation, in the same way File.Copy
        ' builds its paths above.
        Return Path.GetFullPath(baseDir & fileName).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

End Class
