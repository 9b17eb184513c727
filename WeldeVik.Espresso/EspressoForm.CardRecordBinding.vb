' Fills card controls from the form's _dataSet and handles page and printer setup for the card
' side being printed. LoadCardValues copies constant-text fields from the first row of the
' templates table. BindCardRecord finds a record by ID and passes it to ApplyRowToCard, which sets
' each back-side field according to its data type: text, barcode, image or conditional. Both setup
' dialogs pick a card to print and an other card through CardToPrint, apply the result and save it
' with UpdateTemplate. When both cards use the same template, the other card is reloaded and
' refilled by calling LoadTemplate, then LoadCardValues, then BindCardRecord, in that order.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports WeldeVik.Controls

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form





    'Loads the values of the first record into the fields of the card
    Friend Sub LoadCardValues(ByVal target As CardCtl)
        ' When IsDesignerAllowed accepts the card, ShowDesigner is called with False before any
        ' field is written. ApplyRowToCard makes the same call first.
        If IsDesignerAllowed(target) Then
            ShowDesigner(target, False)
        End If

        Dim myFrontSideRow As DataRow
        Dim myTplDetailTable As DataTable
        Dim myTemplatesTable As DataTable
        Dim errTable As Exception
        Dim myFieldKey As String = Nothing
        Dim imageValue As String
        Dim imagePath As String = Nothing
        Dim errField As Exception

        Try
            ' Field definitions come from the TemplateFields table, and the values come from the
            ' templates table. Any failure while getting either table ends the sub with no
            ' message, and the exception is kept in errTable.
            myTplDetailTable = _dataSet.Tables(DataNames.TemplateFields)
            myTemplatesTable = _dataSet.Tables(DefDataTableTemplates)

            'if there are no rows in the Template table, there are no values to load
            If myTemplatesTable.Rows.Count = 0 Then Exit Sub

            ' Only row 0 supplies values. Any later rows in the templates table are ignored.
            myFrontSideRow = myTemplatesTable.Rows(0)
        Catch exTables As Exception
            errTable = exTables
            Exit Sub
        End Try

        ' The filter is built as "column=flag" from the extra-column constant and the
        ' constant-text flag, so only constant-text field definitions are visited. The flag's
        ' ToString must form a valid DataTable expression, or Select throws.
        For Each myRow As DataRow In myTplDetailTable.Select(DefDataColumnTPLDetailExtra + "=" + DefDataColumnTPLDetailExtraFlagConstantText.ToString)
            Try
                ' myFieldKey is declared outside the loop so the Catch block can put it in the
                ' error message. If reading the name itself throws, the message shows the key left
                ' over from the previous row.
                myFieldKey = myRow(DefDataColumnTPLDetailName).ToString
                ' Fields whose names KeyColumnNamesMatch rejects for this card are skipped without
                ' any message.
                If KeyColumnNamesMatch(target, myFieldKey) Then
                    ' The stored data type is a string, so it is compared with the enum member
                    ' names produced by ToString, for example "Text". Conditional and any other
                    ' types match no Case here and are left untouched.
                    Select Case myRow(DefDataColumnTPLDetailDataType).ToString
                        Case Routines.FieldDescriptor.FieldDataTypes.Text.ToString
                            ' The value column in the templates row has the same name as the
                            ' field. A missing column throws, which goes to the Catch below and
                            ' shows the per-field message.
                            Espresso.UpdateControl(target, myFieldKey, myFrontSideRow(myFieldKey).ToString)

                        Case Routines.FieldDescriptor.FieldDataTypes.BarCode.ToString
                            ' The raw value goes through GetBarcodeTextFromString before the
                            ' barcode control receives it.
                            Espresso.UpdateBarcodeControl(target, myFieldKey, GetBarcodeTextFromString(myFrontSideRow(myFieldKey).ToString))

                        Case Routines.FieldDescriptor.FieldDataTypes.Image.ToString
                            ' Only the file name of the stored value is used. For example,
                            ' "C:\pics\photo.jpg" becomes "photo.jpg", which is then looked up
                            ' under the Routines.ImageFolder prefix.
                            imageValue = myFrontSideRow(myFieldKey).ToString
                            ' imagePath is reset for each image field, so a path from an earlier
                            ' field cannot carry over.
                            imagePath = ""
                            If imageValue.Length > 0 Then
                                imagePath = Path.GetFileName(imageValue)
                                imagePath = New FileInfo(imagePath).Name
                            End If
                            ' The file's existence is checked under Routines.ImageFolder, but the
                            ' control receives the name under Routines.StaticImageFolder. When the
                            ' file is not found, an empty path is passed on.
                            If File.Exists(Routines.ImageFolder & imagePath) Then
                                imagePath = Routines.StaticImageFolder & imagePath
                            Else
                                imagePath = ""
                            End If

                            Espresso.UpdateImageControl(target, myFieldKey, imagePath)
                    End Select
                End If
            Catch ex As Exception
                ' One failing field shows a message with its key and the loop moves on to the next
                ' field, so the remaining fields still load.
                errField = ex
                MsgBox(resEspressoForm.GetString("TXT_FIELD_LOAD_ERROR") & myFieldKey & resEspressoForm.GetString("TXT_FIELD_ERROR_SUFFIX"), MsgBoxStyle.Information, Application.ProductName)
                Continue For
            Finally
                ' Clearing myRow does not affect the loop, because For Each assigns the next row
                ' at the top of each pass.
                myRow = Nothing
            End Try
        Next

        ' This cleanup runs only after the loop. The early Exit Sub paths above skip it.
        myFrontSideRow = Nothing
        If myTemplatesTable IsNot Nothing Then
            myTemplatesTable.Dispose()
            myTemplatesTable = Nothing
        End If
        If myTplDetailTable IsNot Nothing Then
            myTplDetailTable.Dispose()
            myTplDetailTable = Nothing
        End If

    End Sub


    ''' <summary>
    ''' A tabID of -1 or less means no record. mySelectedRow then stays Nothing, and ApplyRowToCard
    ''' shows placeholders on the left control or clears the fields on any other card. For example,
    ''' tabID 5 builds the filter "&lt;ID column&gt; = 5" and uses the first row found. When no row
    ''' matches, the result is the same as for -1.
    ''' </summary>
    Friend Sub BindCardRecord(ByVal target As CardCtl, ByVal tabID As Integer)

        Dim mySelectedRow As DataRow
        If tabID > -1 Then
            Dim myCardTabs As DataTable
            Dim myFoundRows As DataRow()

            Dim errTab As Exception
            Try
                ' If the records table cannot be read or filtered, the sub exits before the card
                ' is touched.
                myCardTabs = _dataSet.Tables(DataNames.Records)
                myFoundRows = myCardTabs.Select(DefDataColumnID & " = " & tabID.ToString)
            Catch exTable As Exception
                errTab = exTable
                Exit Sub
            End Try

            If myFoundRows.Length > 0 Then
                mySelectedRow = myFoundRows(0)
                ' Only the result array's slots are cleared. The chosen row is still held in
                ' mySelectedRow.
                Array.Clear(myFoundRows, 0, myFoundRows.Length)
                myFoundRows = Nothing
            End If

            ' The records table is disposed only on the branch where tabID is greater than -1.
            If myCardTabs IsNot Nothing Then
                myCardTabs.Dispose()
                myCardTabs = Nothing
            End If

        End If

        ' This call is reached with a row or with Nothing. A Nothing row selects ApplyRowToCard's
        ' placeholder branch or its clearing branch.
        ApplyRowToCard(target, mySelectedRow)

    End Sub


    ''' <summary>
    ''' Sets the back-side fields of a card in one of three ways. For the left control with no row,
    ''' each field shows its own name and images are cleared. With a row, values are copied by field
    ''' name, and conditional fields switch the fields that depend on them. In every other case,
    ''' each field is set to empty so that earlier values are overwritten.
    ''' </summary>
    Private Sub ApplyRowToCard(ByVal target As CardCtl, ByVal sourceRow As DataRow)

        If IsDesignerAllowed(target) Then
            ShowDesigner(target, False)
        End If

        Dim myTplDetailTable As DataTable
        Dim errTable As Exception

        Try
            myTplDetailTable = _dataSet.Tables(DataNames.TemplateFields)
        Catch exTables As Exception
            errTable = exTables
            Exit Sub
        End Try

        Dim errField As Exception

        ' The order of the checks matters. A row given to the left control does not take this
        ' branch; it takes the value-copying branch below.
        If target Is uiPanelEspresso.LeftControl AndAlso sourceRow Is Nothing Then

            Dim myFieldName As String = Nothing
            ' The card-side value is wrapped in DefCHRQuote, so the filter compares it as a string
            ' literal. All three branches use this same filter.
            For Each myRow As DataRow In myTplDetailTable.Select(DefDataColumnTPLDetailCardSide & " = " & DefCHRQuote & DefDataLanguageBack & DefCHRQuote)
                Try
                    myFieldName = myRow(DefDataColumnTPLDetailName).ToString
                    If KeyColumnNamesMatch(target, myFieldName) Then
                        Select Case myRow(DefDataColumnTPLDetailDataType).ToString
                            Case Routines.FieldDescriptor.FieldDataTypes.Text.ToString
                                ' The field's own name is used as its value. For example, a field
                                ' named "Total" shows the text "Total" on the left card.
                                Espresso.UpdateControl(target, myFieldName, myFieldName)

                            Case Routines.FieldDescriptor.FieldDataTypes.BarCode.ToString
                                Espresso.UpdateBarcodeControl(target, myFieldName, GetBarcodeTextFromString(myFieldName))

                            Case Routines.FieldDescriptor.FieldDataTypes.Image.ToString
                                Espresso.UpdateImageControl(target, myFieldName, "")

                            ' Conditional fields match here but are left unchanged in this branch.
                            Case Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString
                        End Select
                    End If

                Catch ex As Exception
                    errField = ex
                    MsgBox(resEspressoForm.GetString("TXT_FIELD_UPDATE_ERROR") & myFieldName & resEspressoForm.GetString("TXT_FIELD_ERROR_SUFFIX"), MsgBoxStyle.Information, Application.ProductName)
                    Continue For
                Finally
                    myRow = Nothing
                End Try

            Next

        ElseIf sourceRow IsNot Nothing Then

            Dim myFieldKey As String = Nothing
            Dim imageValue As String
            Dim imagePath As String = Nothing
            Dim imageBounds As RectangleF
            Dim bIsCondition As Boolean
            Dim targetFieldList As ArrayList

            For Each myRow As DataRow In myTplDetailTable.Select(DefDataColumnTPLDetailCardSide & " = " & DefCHRQuote & DefDataLanguageBack & DefCHRQuote)

                Try
                    myFieldKey = myRow(DefDataColumnTPLDetailName).ToString

                    ' Conditional fields are processed even when KeyColumnNamesMatch rejects their
                    ' name, because they control other fields through GetFieldNameFrom and not
                    ' their own control.
                    If KeyColumnNamesMatch(target, myFieldKey) OrElse myRow(DefDataColumnTPLDetailDataType).ToString = Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString Then
                        Select Case myRow(DefDataColumnTPLDetailDataType).ToString
                            Case Routines.FieldDescriptor.FieldDataTypes.Text.ToString
                                ' If sourceRow has no column named after the field, this throws,
                                ' and the per-field message is shown.
                                Espresso.UpdateControl(target, myFieldKey, sourceRow(myFieldKey).ToString)

                            Case Routines.FieldDescriptor.FieldDataTypes.BarCode.ToString
                                Espresso.UpdateBarcodeControl(target, myFieldKey, GetBarcodeTextFromString(sourceRow(myFieldKey).ToString))

                            Case Routines.FieldDescriptor.FieldDataTypes.Image.ToString
                                imageValue = sourceRow(myFieldKey).ToString
                                imagePath = ""
                                ' The bounds are reset along with the path, so an empty value
                                ' passes RectangleF.Empty.
                                imageBounds = RectangleF.Empty
                                If imageValue.Length > 0 Then
                                    ' ParseBounds receives imagePath and imageBounds, and both are
                                    ' used afterwards as the parsed path and bounds. FileInfo.Name
                                    ' then keeps only the last path segment.
                                    Routines.ParseBounds(imageValue, imagePath, imageBounds)
                                    imagePath = New FileInfo(imagePath).Name
                                End If
                                ' Only the file name is kept. When no such file exists under the
                                ' Routines.ImageFolder prefix, the image gets an empty path, which
                                ' clears it.
                                If Not File.Exists(Routines.ImageFolder & imagePath) Then
                                    imagePath = ""
                                Else
                                    imagePath = Routines.StaticImageFolder & imagePath
                                End If

                                ' This overload also passes the bounds parsed from the stored
                                ' value.
                                Espresso.UpdateImageControl(target, myFieldKey, imagePath, imageBounds)

                            Case Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString
                                ' GetFieldNameFrom supplies the names of the fields that this
                                ' condition controls.
                                targetFieldList = GetFieldNameFrom(Me, myFieldKey)

                                Try
                                    ' Any failure here, including a missing column, is treated as
                                    ' False. Conditional fields therefore do not show the
                                    ' per-field error message for an unreadable value.
                                    bIsCondition = ConditionIsTrue(sourceRow(myFieldKey))
                                Catch
                                    bIsCondition = False
                                End Try

                                For Each sFieldName As String In targetFieldList
                                    ' The left control always shows every dependent field. Only
                                    ' other cards follow the record's condition.
                                    If target Is uiPanelEspresso.LeftControl Then
                                        UpdateConditional(target, sFieldName, True)
                                    Else
                                        UpdateConditional(target, sFieldName, bIsCondition)
                                    End If
                                Next

                        End Select
                    End If

                Catch ex As Exception
                    errField = ex
                    MsgBox(resEspressoForm.GetString("TXT_FIELD_UPDATE_ERROR") & myFieldKey & resEspressoForm.GetString("TXT_FIELD_ERROR_SUFFIX"), MsgBoxStyle.Information, Application.ProductName)
                    Continue For
                Finally
                    myRow = Nothing
                End Try

            Next

        Else
            'no values are on the backside yet:
            'update all the fields on the backside with empty values to cause overwriting
            'of previous field values
            Dim myFieldKey As String = Nothing
            Dim targetFieldList As ArrayList

            For Each myRow As DataRow In myTplDetailTable.Select(DefDataColumnTPLDetailCardSide & " = " & DefCHRQuote & DefDataLanguageBack & DefCHRQuote)
                Try
                    myFieldKey = myRow(DefDataColumnTPLDetailName).ToString

                    If KeyColumnNamesMatch(target, myFieldKey) Then
                        Select Case myRow(DefDataColumnTPLDetailDataType).ToString
                            Case Routines.FieldDescriptor.FieldDataTypes.Text.ToString
                                ' Empty strings replace whatever the previous record left in text,
                                ' barcode and image fields.
                                Espresso.UpdateControl(target, myFieldKey, "")

                            Case Routines.FieldDescriptor.FieldDataTypes.BarCode.ToString
                                Espresso.UpdateBarcodeControl(target, myFieldKey, "")

                            Case Routines.FieldDescriptor.FieldDataTypes.Image.ToString
                                Espresso.UpdateImageControl(target, myFieldKey, "")

                            ' With no record, dependent fields stay visible on the left control
                            ' and are set to False on other cards.
                            Case Routines.FieldDescriptor.FieldDataTypes.Conditional.ToString
                                targetFieldList = GetFieldNameFrom(Me, myFieldKey)

                                For Each sFieldName As String In targetFieldList
                                    If target Is uiPanelEspresso.LeftControl Then
                                        UpdateConditional(target, sFieldName, True)
                                    Else
                                        UpdateConditional(target, sFieldName, False)
                                    End If
                                Next
                        End Select
                    End If

                Catch ex As Exception
                    errField = ex
                    MsgBox(resEspressoForm.GetString("TXT_FIELD_UPDATE_ERROR") & myFieldKey & resEspressoForm.GetString("TXT_FIELD_ERROR_SUFFIX"), MsgBoxStyle.Information, Application.ProductName)
                    Continue For
                Finally
                    myRow = Nothing
                End Try

            Next

        End If

        ' This cleanup is skipped when the table lookup above failed and the sub exited early.
        If myTplDetailTable IsNot Nothing Then
            myTplDetailTable.Dispose()
            myTplDetailTable = Nothing
        End If

    End Sub


    'Page setup for the card side to print
    Private Sub ShowPageSetup()

        ' CardToPrint returns 0 when nothing is to be printed. It returns 1 to print the left
        ' control, with the right control as the other card, and 2 for the reverse.
        Dim printCard As CardCtl
        Dim otherCard As CardCtl
        Select Case CardToPrint(_mnuBtnSide)
            Case 0
                Exit Sub
            Case 1
                printCard = uiPanelEspresso.LeftControl
                otherCard = uiPanelEspresso.RightControl

            Case 2
                printCard = uiPanelEspresso.RightControl
                otherCard = uiPanelEspresso.LeftControl
        End Select

        'if no template is loaded, then exit
        If printCard.TemplateName Is Nothing OrElse printCard.TemplateName.Length = 0 Then
            MsgBox(resEspressoForm.GetString("TXT_VALIDATIONS_NO_IMAGE"), MsgBoxStyle.Information, resEspressoForm.GetString("TXT_VALIDATIONS_ERROR"))
            Exit Sub
        End If

        'check printer existence
        If Not Espresso.PrinterExists() Then
            ' No dialog opens unless Espresso.PrinterExists reports a printer.
            Exit Sub
        End If

        Dim selectIndex As Integer

        Dim errPage As Exception
        Try

            Using pageSettingsDialog As New PageSetupDialog()

                With pageSettingsDialog
                    ' The card's stored settings are given to the dialog only while their printer
                    ' is still installed. Otherwise new settings for the default printer are
                    ' created below.
                    For Each printer As String In PrinterSettings.InstalledPrinters

                        If printer = printCard.PageSettings.PrinterSettings.PrinterName Then

                            .PrinterSettings = printCard.PageSettings.PrinterSettings
                            .PageSettings = printCard.PageSettings
                            Exit For

                        End If

                    Next

                    ' PageSetupDialog.ShowDialog throws unless settings have been assigned, so
                    ' these fallbacks make sure the dialog always has settings.
                    If .PrinterSettings Is Nothing Then
                        .PrinterSettings = New PrinterSettings()
                    End If

                    If .PageSettings Is Nothing Then

                        .PageSettings = New PageSettings()

                    End If


                    ' Only the paper and the printer can be changed. Margins and orientation stay
                    ' locked.
                    .AllowMargins = False
                    .AllowOrientation = False
                    .AllowPaper = True
                    .AllowPrinter = True
                    .ShowHelp = True
                    .EnableMetric = False
                    .ShowNetwork = False

                    Select Case .ShowDialog(Me)

                        Case Windows.Forms.DialogResult.OK
                            printCard.PageSettings = .PageSettings


                            ' UpdateTemplate saves the new settings under the card's template
                            ' name. When the other card shares that template, it is reloaded from
                            ' the template folder so that it picks up the same settings, and its
                            ' values are filled in again.
                            UpdateTemplate(Me, printCard.TemplateName, printCard)


                            If printCard.TemplateName = otherCard.TemplateName Then
                                selectIndex = 0
                                ' selectIndex is set to 0 before it is passed to LoadTemplate.
                                DataCardTemplates.LoadTemplate(otherCard, Routines.TemplateFolder, printCard.TemplateName, selectIndex)
                                LoadCardValues(otherCard)
                                If otherCard Is uiPanelEspresso.RightControl Then
                                    ' The right control is bound to the record whose ID is in
                                    ' SelectedCardTab.Tag. The left control gets -1, which gives
                                    ' placeholders. CInt throws if the Tag cannot be converted,
                                    ' and the Catch below reports it.
                                    BindCardRecord(otherCard, CInt(SelectedCardTab.Tag))
                                Else
                                    BindCardRecord(otherCard, -1)
                                End If

                            End If

                        Case Windows.Forms.DialogResult.Cancel

                            ' Cancel leaves the card's settings unchanged.
                            Exit Sub

                    End Select

                    printCard = Nothing
                    otherCard = Nothing
                End With

            End Using

        Catch exPage As Exception
            errPage = exPage

            ' Any exception in the dialog sequence, including from saving or rebinding, is
            ' reported through Routines.ShowError and not raised to the caller.
            Routines.ShowError(errPage, True, False, True)
        End Try

    End Sub


    'Printer selection for the card side to print
    Private Sub ShowPrintDialog()

        ' The card choice follows the same 0, 1, 2 rule as the page setup.
        Dim printCard As CardCtl
        Dim otherCard As CardCtl
        Dim myCardTemplate As CardTemplate
        Dim myCardType As CardType
        Select Case CardToPrint(_mnuBtnSide)
            Case 0
                Exit Sub
            Case 1
                printCard = uiPanelEspresso.LeftControl
                otherCard = uiPanelEspresso.RightControl
            Case 2
                printCard = uiPanelEspresso.RightControl
                otherCard = uiPanelEspresso.LeftControl
        End Select

        'if no template is loaded, then exit
        If printCard.TemplateName Is Nothing OrElse printCard.TemplateName.Length = 0 Then
            ' This path has its own message texts, but the template check is the same as in the
            ' page setup.
            MsgBox(resEspressoForm.GetString("TXT_VALIDATIONS_NO_IMAGE_DIRECT"), MsgBoxStyle.Information, resEspressoForm.GetString("TXT_VALIDATIONS_DIRECTPRINT_NA"))
            Exit Sub
        End If

        If Not Espresso.PrinterExists() Then
            Exit Sub
        End If

        Dim printerName As String
        Dim myPageSettings As PageSettings
        Dim selectIndex As Integer
        Dim allowOld, disableOld, forceOld, availableOld As Boolean
        Dim currentTemplateName As String
        Dim currentRecno As Integer
        Dim allowNew, disableNew, forceNew, availableNew As Boolean

        Dim errPrint As Exception
        Try
            Using printDialog As New PrintDialog()

                With printDialog

                    ' This guard makes sure the dialog has settings to preselect a printer in.
                    If .PrinterSettings Is Nothing Then
                        .PrinterSettings = New PrinterSettings()
                    End If

                    ' The card's printer name is saved before the dialog opens so that a change of
                    ' printer can be detected afterwards. It is preselected only while that
                    ' printer is still installed.
                    printerName = printCard.PageSettings.PrinterSettings.PrinterName
                    For Each printer As String In PrinterSettings.InstalledPrinters

                        If printer = printerName Then
                            .PrinterSettings.PrinterName = printerName
                            Exit For
                        End If

                    Next

                    ' Only the printer can be chosen. Page ranges, selection and print-to-file are
                    ' turned off.
                    .AllowCurrentPage = False
                    .AllowPrintToFile = False
                    .AllowSelection = False
                    .AllowSomePages = False
                    .ShowHelp = False
                    .ShowNetwork = False
                    .UseEXDialog = True


                    Select Case .ShowDialog(Me)

                        Case Windows.Forms.DialogResult.OK

                            ' The card's page settings take the chosen printer settings and are
                            ' assigned back through the PageSettings property. PrinterName is
                            ' updated to match.
                            myPageSettings = printCard.PageSettings
                            myPageSettings.PrinterSettings = .PrinterSettings
                            printCard.PageSettings = myPageSettings
                            printCard.PrinterName = .PrinterSettings.PrinterName


                            UpdateTemplate(Me, printCard.TemplateName, printCard)

                            If printCard.TemplateName = otherCard.TemplateName Then
                                selectIndex = 0
                                DataCardTemplates.LoadTemplate(otherCard, Routines.TemplateFolder, printCard.TemplateName, selectIndex)
                                LoadCardValues(otherCard)
                                If otherCard Is uiPanelEspresso.RightControl Then
                                    BindCardRecord(otherCard, CInt(SelectedCardTab.Tag))
                                Else
                                    BindCardRecord(otherCard, -1)
                                End If
                            End If

                            ' Only when the chosen printer differs from the one saved earlier is
                            ' the user asked, with No as the default, whether to apply it to the
                            ' other templates.
                            If .PrinterSettings.PrinterName <> printerName Then

                                If MessageBox.Show(resEspressoForm.GetString("TXT_PAGEFLIP_DIRECT_PRINT_MESSAGE"), _
                                    resEspressoForm.GetString("TXT_PAGEFLIP_DIRECT_PRINT_TITLE"), _
                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                                    ' The printed template already has the settings and is
                                    ' skipped below. The left control's own template is
                                    ' remembered, so it can be returned to it after the other
                                    ' templates are updated.
                                    currentTemplateName = printCard.TemplateName
                                    Dim leftTemplateName As String = uiPanelEspresso.LeftControl.TemplateName
                                    currentRecno = 0
                                    ' The reference flags are read from the left control's
                                    ' template, even when the right card is the one being printed.
                                    ' Each flag is True when the card type text contains its
                                    ' page-flip constant.
                                    DataCardTemplates.ReadTemplateInfo(uiPanelEspresso.LeftControl, Routines.TemplateFolder, uiPanelEspresso.LeftControl.TemplateName, myCardType, myCardTemplate, currentRecno)

                                    disableOld = myCardType.ToString.Contains(CardDisablePageFlip)
                                    availableOld = myCardType.ToString.Contains(CardIsAvailablePageFlip)
                                    allowOld = myCardType.ToString.Contains(CardAllowPageFlip)
                                    forceOld = myCardType.ToString.Contains(CardForcePageFlip)

                                    'apply the new printer settings to all templates of the same kind
                                    For Each cardFile As Object In Routines.GetCardFiles(False, False)
                                        ' Each template file except the printed one is loaded into
                                        ' the left control in turn, and its flags are read the
                                        ' same way.
                                        If cardFile.ToString <> currentTemplateName Then
                                            DataCardTemplates.LoadTemplate(uiPanelEspresso.LeftControl, Routines.TemplateFolder, cardFile.ToString, currentRecno)
                                            DataCardTemplates.ReadTemplateInfo(uiPanelEspresso.LeftControl, Routines.TemplateFolder, uiPanelEspresso.LeftControl.TemplateName, myCardType, myCardTemplate, currentRecno)
                                            disableNew = myCardType.ToString.Contains(CardDisablePageFlip)
                                            availableNew = myCardType.ToString.Contains(CardIsAvailablePageFlip)
                                            allowNew = myCardType.ToString.Contains(CardAllowPageFlip)
                                            forceNew = myCardType.ToString.Contains(CardForcePageFlip)

                                            ' A template gets the new printer when it shares at
                                            ' least one page-flip flag with the reference, or when
                                            ' neither has any flag. For example, a reference with
                                            ' only the allow flag matches a template with allow
                                            ' and force, but not a template with no flags.
                                            If (disableNew AndAlso disableOld) _
                                                OrElse (allowNew AndAlso allowOld) _
                                                OrElse (availableNew AndAlso availableOld) _
                                                OrElse (forceNew AndAlso forceOld) _
                                                OrElse (Not (disableNew Or allowNew Or availableNew Or forceNew) And Not (disableOld Or allowOld Or availableOld Or forceOld)) Then
                                                ' Every matching template receives the same
                                                ' myPageSettings object that was assigned to the
                                                ' printed card.
                                                uiPanelEspresso.LeftControl.PageSettings = myPageSettings
                                                uiPanelEspresso.LeftControl.PrinterName = .PrinterSettings.PrinterName
                                                ' Each matching template is saved under its own
                                                ' name, and the left control is then redrawn.
                                                UpdateTemplate(Me, uiPanelEspresso.LeftControl.TemplateName, uiPanelEspresso.LeftControl)
                                                RefreshControl(uiPanelEspresso.LeftControl)
                                            End If
                                        End If
                                    Next

                                    ' The loop leaves the last visited template in the left
                                    ' control, so the left control's own template is loaded back
                                    ' here.
                                    DataCardTemplates.LoadTemplate(uiPanelEspresso.LeftControl, Routines.TemplateFolder, leftTemplateName, currentRecno)
                                End If
                            End If

                        Case Windows.Forms.DialogResult.Cancel

                            Exit Sub
                    End Select

                    printCard = Nothing
                    otherCard = Nothing
                End With

            End Using
        Catch exPrint As Exception
            errPrint = exPrint
            ' Errors from the dialog, the template loop or the rebinding are shown through
            ' Routines.ShowError.
            Routines.ShowError(errPrint, True, False, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs PrintDirect on the right control only when it has a template and a printer exists. An
    ''' exception whose type name equals the TXT_EXCEPTION_TYPE_VALIDATION resource string is
    ''' swallowed, and any other exception is shown.
    ''' </summary>
    Private Sub RefreshBackCard()

        If Not String.IsNullOrEmpty(uiPanelEspresso.RightControl.TemplateName) Then

            If Not Espresso.PrinterExists() Then Exit Sub

            Dim errPrintDirectRight As Exception
            Try
                PrintDirect(uiPanelEspresso.RightControl, True, False, False)
            Catch exPrintDirectRight As Exception
                errPrintDirectRight = exPrintDirectRight
                If TypeName(errPrintDirectRight) <> GetResourceString("TXT_EXCEPTION_TYPE_VALIDATION") Then
                    Routines.ShowError(errPrintDirectRight, True, False, True)
                End If
            End Try
        End If
    End Sub

End Class
