' Lists card template name prefixes, finds controls by tag text, shows and sends exception
' reports, sorts list views and derives two checksum strings from a serial. ShowError is the entry
' point for exceptions: it shows an ErrorForm, may send a report built by BuildErrorReport plus
' the trace log to an activation server, and then may open ShowReportForm. BuildErrorReport
' recurses into inner exceptions and appends system details only at the top level. The reporting
' routines pass failures to ErrorLogger.bdj and NodeHandleSet.ClearError and swallow them rather
' than throwing. SortListView keeps per-list column state in a static table across calls.
#Region " Imports "
Imports System.Text
Imports System.Runtime.InteropServices
Imports WeldeVik.Espresso.ErrorDialog
Imports WeldeVik.Controls
Imports WeldeVik.Espresso.Host
#End Region

Partial Module Routines

#Region " Api Stuff "

#End Region

#Region " UI Functions "

    ''' <summary>
    ''' Returns one entry per distinct name prefix found under TemplateFolder, optionally
    ''' filtered by card type. A file that fails to load is left out rather than thrown.
    ''' </summary>
    Public Function GetCardFiles(ByVal includeIdCards As Boolean, ByVal includeLargeCards As Boolean) As ArrayList

        ' files holds one name prefix per template. The same list is the duplicate check below,
        ' and it is returned sorted, or empty when the folder check fails.
        Dim files As New ArrayList
        Dim fileInfo As IO.FileInfo
        Dim template As CardTemplate
        Dim cardKind As CardType

        Dim fileName As String = TemplateFolder
        If Not StringChecks.DirectoryExists.Invoke(fileName) Then Return files

        Dim card As CardCtl
        Dim pageCount As Integer
        Dim loadError As Exception
        ' fileName is reused as the loop variable, so TemplateFolder must be passed to the
        ' loader below.
        For Each fileName In Splitter2.bck.Invoke(fileName, NativeIntFactory.bch.Invoke(2059))
            fileInfo = New IO.FileInfo(fileName)
            fileName = ModuleHandleSet.GetFileName.Invoke(fileInfo)
            ' The prefix is cut by aww from position 0 up to the IndexOf result for the first
            ' underscore, so templates sharing that prefix collapse into one entry.
            fileName = StringCutter.aww.Invoke(fileName, 0, ts.IndexOf.Invoke(fileName, "_"c))
            ' This check runs before any template is loaded, so each prefix costs at most one
            ' ReadTemplateInfo call.
            If HashtableAccessor.ListContains.Invoke(files, fileName) Then Continue For
            ' Two string-table names are dropped here whenever bel returns 0, without loading
            ' anything.
            If ComparisonHelper.bel.Invoke(fileName, NativeIntFactory.bch.Invoke(978), False) = 0 Then Continue For
            If ComparisonHelper.bel.Invoke(fileName, NativeIntFactory.bch.Invoke(980), False) = 0 Then Continue For
            ' With both kinds wanted there is nothing to filter, so the jump skips creating a
            ' CardCtl and loading the template and goes straight to the add step.
            If includeIdCards AndAlso includeLargeCards Then GoTo aExitIf
            card = New CardCtl
            ItemHandleSet.SetCardName.Invoke(card, fileName)
            Try
                ' pageCount is reset for each file. cardKind and template are passed too and are
                ' set by ReadTemplateInfo for the filter tests below.
                pageCount = 0
                ahc.ReadTemplateInfo.Invoke(card, TemplateFolder, fileName, cardKind, template, pageCount)
                ' Exclusion works by blanking fileName, because the add step at aExitIf only adds
                ' a name whose ehk value is above 0.
                If Not includeIdCards AndAlso cardKind = CardType.ID_2_0_CARD Then
                    fileName = ""
                ElseIf Not includeLargeCards AndAlso cardKind <> CardType.ID_2_0_CARD AndAlso Not StringMatches.StartsWith.Invoke(ModuleHandleSet.CardTypeToString.Invoke(cardKind), NativeIntFactory.bch.Invoke(816)) Then
                    ' Non-ID cards that don't match the string-table kind name are dropped
                    ' only when GetColumnCount or GetRowCount of the template exceeds 1.
                    If afu.GetColumnCount.Invoke(template) > 1 OrElse afu.GetRowCount.Invoke(template) > 1 Then
                        fileName = ""
                    End If
                End If
            Catch loadError
                ' A template that fails to load is logged and dropped, and the loop goes on to the
                ' next file.
                ErrorLogger.bdj.Invoke(loadError)
                fileName = ""
                NodeHandleSet.ClearError.Invoke()
            Finally
                ' This runs on success and failure alike, so each temporary CardCtl is handed to
                ' aqd and the variable is cleared before the next iteration.
                If card IsNot Nothing Then
                    ComponentServices.aqd.Invoke(card)
                    card = Nothing
                End If
            End Try
aExitIf:
            If ApiHandleSet.ehk.Invoke(fileName) > 0 Then us.Add.Invoke(files, fileName)
        Next fileName
        ' Sorting happens after the loop, so the result doesn't follow the directory listing
        ' order.
        ComponentServices.SortArrayList.Invoke(files)
        Return files

    End Function

#End Region

#Region " Advanced Online Support Form Functions "

    Public Function IsDisabled() As Boolean
        Dim disabled As Boolean
        Return disabled
    End Function

#End Region

#Region " Control Functions "

    ''' <summary>
    ''' Returns parent itself when its name matches, else the first non-Nothing result of mw.FindControlByName
    ''' over its children in order, or Nothing when none matches.
    ''' </summary>
    Public Function FindControlByName(ByVal parent As Control, ByVal name As String) As Control
        ' The match uses the ToText of the control's GetTag value, not its Name, with a bel result
        ' of 0 meaning equal. The parent is tested before its children, which makes this a
        ' depth-first, pre-order search.
        If ComparisonHelper.bel.Invoke(ModuleHandleSet.ToText.Invoke(EnumeratorCurrent.GetTag.Invoke(parent)), name, False) = 0 Then Return parent
        Dim children As IEnumerator = Nothing
        Try
            children = Enumerables.GetEnumerator.Invoke(ContentAccessor.GetControls.Invoke(parent))
            While ProcessHandleSet.MoveNext.Invoke(children)
                Dim child As Control = EnumeratorCurrent.GetCurrentControl.Invoke(children)
                ' Recursion goes through mw.FindControlByName, so a child's whole subtree is
                ' searched before its next sibling.
                Dim found As Control = mw.FindControlByName.Invoke(child, name)
                If Not found Is Nothing Then Return found
            End While
        Finally
            ' Finally also runs on the early Return inside the loop, so the enumerator is disposed
            ' when a match ends the search.
            If TypeOf children Is IDisposable Then
                ComponentServices.DisposeObject.Invoke(TryCast(children, IDisposable))
            End If
        End Try
        Return Nothing
    End Function

#End Region

#Region " Exception Handling "

    ''' <summary>
    ''' With showDialog, the exception goes to an ErrorForm and then, if the user agrees, to the
    ''' server and the bug report form. Without it, the report is traced and shown in a plain
    ''' message box. modal and offerSend only matter on the dialog path.
    ''' </summary>
    Public Sub ShowError(ByVal ex As Exception, Optional ByVal showDialog As Boolean = True, _
    Optional ByVal modal As Boolean = False, Optional ByVal offerSend As Boolean = True)
        If showDialog Then
            Dim shown As Boolean = False
            Try
                ' If construction fails here, the Catch runs with shown still False, which
                ' triggers the message-box fallback.
                Dim errorDialog As New ErrorForm(ex, True, True, NativeIntFactory.bch.Invoke(2060), NativeIntFactory.bch.Invoke(2061))
                ' modal only picks which of the two calls displays the form. Both paths set shown
                ' afterwards.
                If modal Then
                    DialogRunner.bts.Invoke(errorDialog)
                Else
                    ComponentServices.ShowForm.Invoke(errorDialog)
                End If
                ' After this point, errors are no longer reported through a fallback message box.
                shown = True
                If offerSend AndAlso MessageBoxes.MsgBoxDefault.Invoke(NativeIntFactory.bch.Invoke(2062), MsgBoxStyle.YesNo, NativeIntFactory.bch.Invoke(2060)) = MsgBoxResult.Yes Then
                    Dim server As ActivationService.EspressoIDLicensingActivationServer
                    Dim sendError As Exception
                    Try
                        ' This call sits inside the Try, so the Finally that closes the progress
                        ' popup runs even if showing it fails.
                        ProgressDialog.ShowProgress.Invoke(NativeIntFactory.bch.Invoke(2063), NativeIntFactory.bch.Invoke(2064), 0, PopupProgress.ProgressMode.Marquee, False, Nothing)
                        server = New ActivationService.EspressoIDLicensingActivationServer
                        Try
                            ' Built with the stack trace and as top level, so the sent report
                            ' carries the system details, followed by the trace listener's ReadTraceLog
                            ' value.
                            If MainForm Is Nothing OrElse ModuleHandleSet.GetLicense.Invoke(MainForm) Is Nothing Then
                                ' Without a main form or its license, Nothing goes in the license
                                ' slot. The report text is identical in both branches.
                                FieldMapper.ReportServerError.Invoke(server, Nothing, StringFormatter2.Concat.Invoke(BuildErrorReport(ex, True, False), AppEnvironment.ekg.Invoke, AppEnvironment.ekg.Invoke, ModuleHandleSet.ReadTraceLog.Invoke(TraceListener)))
                            Else
                                FieldMapper.ReportServerError.Invoke(server, ModuleHandleSet.GetLicense.Invoke(MainForm), StringFormatter2.Concat.Invoke(BuildErrorReport(ex, True, False), AppEnvironment.ekg.Invoke, AppEnvironment.ekg.Invoke, ModuleHandleSet.ReadTraceLog.Invoke(TraceListener)))
                            End If
                        Finally
                            ' The server is disposed whether or not ReportServerError succeeds,
                            ' before the outer Catch logs any failure.
                            If server IsNot Nothing Then
                                ComponentServices.DisposeObject.Invoke(server)
                            End If
                        End Try
                    Catch sendError
                        ' A failed send is logged and cleared with no message to the user, and the
                        ' bug report prompt below is still offered.
                        ErrorLogger.bdj.Invoke(sendError)
                        NodeHandleSet.ClearError.Invoke()
                    Finally
                        ' Runs whether or not sending succeeded, pairing with the ShowProgress call at
                        ' the start.
                        StringChecks.CloseProgress.Invoke("")
                    End Try
                    Dim reportError As Exception
                    ' This prompt follows whether or not the send succeeded, since both outcomes
                    ' leave the send Try normally.
                    If MessageBoxes.MsgBoxDefault.Invoke(StringFormatter2.Concat.Invoke(NativeIntFactory.bch.Invoke(2065), AppEnvironment.ekg.Invoke, AppEnvironment.ekg.Invoke, NativeIntFactory.bch.Invoke(2066)), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, NativeIntFactory.bch.Invoke(2060)) = MsgBoxResult.Yes Then
                        Try
                            ' hideOptions is True here, so the report form's first group box is
                            ' hidden.
                            ShowReportForm(ReportBug.ReportTypes.BugReport, Nothing, True, Nothing)
                        Catch reportError
                            ErrorLogger.bdj.Invoke(reportError)
                            NodeHandleSet.ClearError.Invoke()
                        End Try
                    End If
                End If
            Catch
                ' If the dialog was already shown, a failure in the later steps is only passed
                ' to ClearError and nothing more is displayed.
                If Not shown Then
                    Dim caption As String
                    If DetailedErrors Then
                        ' StackFrame(1) is the frame of ShowError's caller, so the caption names
                        ' the method that reported the error. DetailedErrors also adds the stack
                        ' trace to the text.
                        caption = FilterBuilder.Concat.Invoke(AppEnvironment.ekc.Invoke(), NativeIntFactory.bch.Invoke(2067), ModuleHandleSet.GetMemberName.Invoke(nv.GetFrameMethod.Invoke(New StackFrame(1))))
                        MessageBoxes.MsgBoxDefault.Invoke(BuildErrorReport(ex, True), MsgBoxStyle.Exclamation, caption)
                    Else
                        caption = AppEnvironment.ekc.Invoke()
                        MessageBoxes.MsgBoxDefault.Invoke(BuildErrorReport(ex, False), MsgBoxStyle.Exclamation, caption)
                    End If
                End If
                ' ClearError is called whether or not the fallback box was shown.
                NodeHandleSet.ClearError.Invoke()
            End Try
        Else
            ' On the non-dialog path, the same caption and report are traced through a
            ' string-table format and then shown. The stack trace and caller name are included
            ' only when DetailedErrors is set.
            Dim caption As String = AppEnvironment.ekc.Invoke()
            Dim report As String = BuildErrorReport(ex, DetailedErrors)
            If DetailedErrors Then caption = FilterBuilder.Concat.Invoke(caption, NativeIntFactory.bch.Invoke(2067), ModuleHandleSet.GetMemberName.Invoke(nv.GetFrameMethod.Invoke(New StackFrame(1))))
            ErrorReporter2.TraceErrorFormat.Invoke(NativeIntFactory.bch.Invoke(2068), New Object() {caption, report})
            MessageBoxes.MsgBoxDefault.Invoke(report, MsgBoxStyle.Exclamation, caption)
        End If
    End Sub

    ''' <summary>
    ''' Builds a text report for ex and, recursively, for the exception GetInnerException returns. Never
    ''' throws: on failure it returns a fixed prefix plus the failure's bmd text.
    ''' </summary>
    Public Function BuildErrorReport(ByVal ex As Exception, Optional ByVal includeStackTrace As Boolean = False, Optional ByVal nested As Boolean = False) As String
        ' Sections are appended in a fixed order: indent, source, type name, bmd text, target-site
        ' name, extra properties, stack trace, inner report, then system details for the top level
        ' only.
        Try
            Dim indent As String = NativeIntFactory.bch.Invoke(2069)
            Dim builder As New StringBuilder
            ' ChooseValue picks the indent when nested, else an empty string. This gives a nested
            ' report's first line the same indent that the replace at the end gives its other
            ' lines.
            gp.bll.Invoke(builder, ModuleHandleSet.ToText.Invoke(PromptFactory.ChooseValue.Invoke(nested, indent, "")))
            ' The source appears only when bel finds it different from Nothing and its ehk value
            ' is above 0. Both the source and the type name are followed by the same string-table
            ' separator.
            If Not ComparisonHelper.bel.Invoke(ModuleHandleSet.GetExceptionSource.Invoke(ex), Nothing, False) = 0 AndAlso ApiHandleSet.ehk.Invoke(ModuleHandleSet.GetExceptionSource.Invoke(ex)) > 0 Then
                gp.bll.Invoke(builder, ModuleHandleSet.GetExceptionSource.Invoke(ex))
                gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(222))
            End If
            gp.bll.Invoke(builder, ModuleHandleSet.GetMemberName.Invoke(TypeNameProvider.GetExceptionType.Invoke(ex)))
            gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(222))
            gp.bll.Invoke(builder, ModuleHandleSet.bmd.Invoke(ex))
            gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            Dim summary As String = mv.GetTargetSiteName.Invoke(ex)
            ' Same guard as for the source: a summary that is Nothing or empty adds nothing, not
            ' even the blank lines.
            If Not ComparisonHelper.bel.Invoke(summary, Nothing, False) = 0 AndAlso ApiHandleSet.ehk.Invoke(summary) > 0 Then
                gp.bll.Invoke(builder, summary)
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            End If
            Dim properties As Hashtable = Host.ms.GetExceptionProperties.Invoke(ex)
            If ApiHandleSet.GetItemCount.Invoke(properties) > 0 Then
                Dim entries As IDictionaryEnumerator = mr.GetEnumerator.Invoke(properties)
                While ProcessHandleSet.MoveNext.Invoke(entries)
                    ' Each property becomes one line: the key, then a string-table separator and
                    ' the value text only when the value isn't Nothing. A blank line closes the
                    ' block.
                    gp.bll.Invoke(builder, ModuleHandleSet.ToText.Invoke(EnumeratorCurrent.GetEntryKey.Invoke(entries)))
                    If EnumeratorCurrent.GetEntryValue.Invoke(entries) IsNot Nothing Then
                        gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(1152))
                        gp.bll.Invoke(builder, ModuleHandleSet.ToText.Invoke(EnumeratorCurrent.GetEntryValue.Invoke(entries)))
                    End If
                    gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                End While
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            End If
            If includeStackTrace Then
                ' includeStackTrace is passed unchanged to the inner reports, so every level of
                ' the chain gets its trace or none does.
                gp.bll.Invoke(builder, ModuleHandleSet.GetStackTrace.Invoke(ex))
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            End If
            If Not ExceptionArgs.GetInnerException.Invoke(ex) Is Nothing Then
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                ' The inner report is built with nested True, so it carries no system details and
                ' comes back with its lines already indented.
                gp.bll.Invoke(builder, BuildErrorReport(ExceptionArgs.GetInnerException.Invoke(ex), includeStackTrace, True))
            End If
            If Not nested Then
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                gp.bll.Invoke(builder, AppEnvironment.ekc.Invoke())
                gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2070))
                ' The product version, runtime version and OS version each go on their own line
                ' behind a string-table label.
                gp.bll.Invoke(builder, ModuleHandleSet.bme.Invoke(AppEnvironment.GetProductVersion.Invoke()))
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2071))
                gp.bll.Invoke(builder, ModuleHandleSet.FormatVersion.Invoke(MachineInfo.GetRuntimeVersion.Invoke()))
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2072))
                gp.bll.Invoke(builder, ModuleHandleSet.GetOSVersionText.Invoke(ProductInfo.GetOSVersion.Invoke()))
                Dim versions As String
                ' This inner Try means a failure while reading the framework folders drops only
                ' the versions line. The rest of the report is kept.
                Try
                    versions = ""
                    ' The folder searched is the full path of the System folder's parent with a
                    ' string-table suffix appended.
                    Dim frameworkFolder As String = StringOps.bhu.Invoke(ModuleHandleSet.GetFullPath.Invoke(FolderOps.GetParentDirectory.Invoke(SpecialFolders.GetFolderPath.Invoke(Environment.SpecialFolder.System))), NativeIntFactory.bch.Invoke(1882))
                    For Each folderName As String In DirectoryQuery.GetDirectories.Invoke(frameworkFolder)
                        folderName = ModuleHandleSet.GetFolderName.Invoke(New IO.DirectoryInfo(folderName))
                        If TextSearch.MatchesPattern.Invoke(folderName, NativeIntFactory.bch.Invoke(1877), CompareMethod.Binary) Then
                            ' The separator is added only once versions has text. For matching
                            ' folders A and B this gives A, separator, B, with no leading
                            ' separator.
                            If ApiHandleSet.ehk.Invoke(versions) > 0 Then versions = StringOps.bhu.Invoke(versions, NativeIntFactory.bch.Invoke(802))
                            versions = StringOps.bhu.Invoke(versions, folderName)
                        End If
                    Next folderName
                    gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                    gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2073))
                    gp.bll.Invoke(builder, versions)
                Catch
                    NodeHandleSet.ClearError.Invoke()
                End Try
            End If
            Dim report As String = ModuleHandleSet.bnp.Invoke(builder)
            ' Every line break gains the indent. Each nested level runs this on text that already
            ' holds deeper reports, so an inner exception's own inner exception ends up indented
            ' twice.
            If nested Then report = StringReplacer.Replace.Invoke(report, AppEnvironment.ekg.Invoke, StringOps.bhu.Invoke(AppEnvironment.ekg.Invoke, indent))
            ' axq receives each level's report. A chain of three exceptions makes three calls, the
            ' nested ones before the outer one.
            ErrorReporter.axq.Invoke(report)
            Return report
        Catch reportError As Exception
            ErrorLogger.bdj.Invoke(reportError)
            ' The fallback is a string-table prefix plus the failure's bmd text. For a nested
            ' call, this text is embedded in the parent report.
            Dim failure As String = StringOps.bhu.Invoke(NativeIntFactory.bch.Invoke(2074), ModuleHandleSet.bmd.Invoke(reportError))
            NodeHandleSet.ClearError.Invoke()
            Return failure
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when GetTargetSite yields Nothing, since the function value is then never set, and
    ''' an empty string when building the text fails.
    ''' </summary>
    Private Function GetExceptionSummary(ByVal ex As Exception) As String
        Try
            If Not nv.GetTargetSite.Invoke(ex) Is Nothing Then
                ' bhx joins seven pieces: four string-table literals interleaved with the assembly
                ' name, the declaring type's name and the target method's name.
                Return ArrayConverter.bhx.Invoke(New String() {NativeIntFactory.bch.Invoke(744), ModuleHandleSet.ToText.Invoke(cw.GetAssemblyName.Invoke(adr.GetAssembly.Invoke(TypeNameProvider.GetDeclaringType.Invoke(nv.GetTargetSite.Invoke(ex))))), NativeIntFactory.bch.Invoke(745), ModuleHandleSet.GetMemberName.Invoke(TypeNameProvider.GetDeclaringType.Invoke(nv.GetTargetSite.Invoke(ex))), NativeIntFactory.bch.Invoke(2067), ModuleHandleSet.GetMemberName.Invoke(nv.GetTargetSite.Invoke(ex)), NativeIntFactory.bch.Invoke(2075)})
            End If
        Catch
            GetExceptionSummary = ""
            NodeHandleSet.ClearError.Invoke()
        End Try
    End Function

    ''' <summary>
    ''' Keeps only properties for which mo.GetProperty finds nothing on System.Exception, so base
    ''' members already in the report are not repeated. Keys are property names.
    ''' </summary>
    Private Function GetExceptionProperties(ByVal ex As Exception) As Hashtable
        Dim properties As New Hashtable
        ' Properties come from the runtime type of ex through GetExceptionType, so properties
        ' declared on derived exception types are included.
        For Each prop As System.Reflection.PropertyInfo In mp.GetProperties.Invoke(TypeNameProvider.GetExceptionType.Invoke(ex))
            Dim baseType As Type = ResourceLocator.eca.Invoke(GetType(Exception).TypeHandle)
            ' Values are read with a Nothing index argument. There is no Try here, so a getter
            ' that throws ends the call and its exception reaches the caller.
            If mo.GetProperty.Invoke(baseType, ModuleHandleSet.GetMemberName.Invoke(prop)) Is Nothing Then DictionaryWriter.Add.Invoke(properties, ModuleHandleSet.GetMemberName.Invoke(prop), mj.GetPropertyValue.Invoke(prop, ex, Nothing))
        Next prop
        Return properties
    End Function

    ''' <summary>
    ''' Each character becomes one byte, converted by ToAsciiByte from the one-character slice at
    ''' its index. With an ehk value of 0 the upper bound is -1, which VB makes an empty array, and
    ''' the loop doesn't run.
    ''' </summary>
    Public Function ToAsciiBytes(ByVal text As String) As Byte()
        Dim bytes(ApiHandleSet.ehk.Invoke(text) - 1) As Byte
        For index As Integer = 0 To ApiHandleSet.ehk.Invoke(text) - 1
            bytes(index) = NumberConverter.ToAsciiByte.Invoke(StringCutter.aww.Invoke(text, index, 1))
        Next index
        Return bytes
    End Function

    ''' <summary>
    ''' The form is shown as a dialog over owner, and only an OK result sends anything. Close and
    ''' aqd run after both OK and Cancel, but not when ShowDialog or the send throws.
    ''' </summary>
    Public Function ShowReportForm(ByVal reportType As ReportBug.ReportTypes, ByVal extraInfo As String, _
    Optional ByVal hideOptions As Boolean = False, Optional ByVal owner As Form = Nothing) As Boolean
        Dim reportForm As New ReportBug
        mh.SetReportType.Invoke(reportForm, reportType)
        If hideOptions Then WindowHandleSet.SetControlVisible.Invoke(GroupBoxProvider.GetFirstGroupBox.Invoke(reportForm), False)
        ' The report type sent is read back from the form through ua.GetReportType, not taken from
        ' the reportType parameter. extraInfo is passed through unchanged.
        If DialogShowers.ShowDialog.Invoke(reportForm, owner) = DialogResult.OK Then mf.SendReport.Invoke(ua.GetReportType.Invoke(reportForm), ModuleHandleSet.GetSenderName.Invoke(reportForm), ModuleHandleSet.GetSenderEmail.Invoke(reportForm), ModuleHandleSet.GetSenderCompany.Invoke(reportForm), ModuleHandleSet.GetSenderPhone.Invoke(reportForm), ModuleHandleSet.GetSubject.Invoke(reportForm), ModuleHandleSet.GetReportMessage.Invoke(reportForm), extraInfo)
        ComponentServices.CloseForm.Invoke(reportForm)
        ComponentServices.aqd.Invoke(reportForm)
    End Function

    ''' <summary>
    ''' Failures, including a failed send, are logged and cleared rather than thrown, so a caller
    ''' can't tell whether the report arrived.
    ''' </summary>
    Public Sub SendReport(ByVal reportType As ReportBug.ReportTypes, ByVal senderName As String, ByVal senderEmail As String, ByVal senderCompany As String, ByVal senderPhone As String, _
    ByVal subject As String, ByVal message As String, ByVal extraInfo As String)
        Try
            Dim isSuggestion As Boolean
            ' The progress popup opens inside the outer Try, so the outer Finally closes it on
            ' every path.
            ProgressDialog.ShowProgress.Invoke(NativeIntFactory.bch.Invoke(2076), NativeIntFactory.bch.Invoke(2077), 0, PopupProgress.ProgressMode.Marquee, False, Nothing)
            Select Case reportType
                ' Only FeatureSuggestion sets the flag passed to cce. Every other type is sent as
                ' a non-suggestion.
                Case ReportBug.ReportTypes.FeatureSuggestion : isSuggestion = True
                Case Else : isSuggestion = False
            End Select
            Dim server As New ActivationService.EspressoIDLicensingActivationServer
            Try
                ' The ekg separator goes in only when the user typed something; GetVersionLine is
                ' appended in every case.
                If Not ComparisonHelper.bel.Invoke(message, Nothing, False) = 0 AndAlso ApiHandleSet.ehk.Invoke(message) > 0 Then message = StringOps.bhu.Invoke(message, AppEnvironment.ekg.Invoke())
                ' A typed message "Hi" becomes "Hi", then an ekg separator, then the version line.
                ' An empty message becomes the version line alone.
                message = StringOps.bhu.Invoke(message, AppEnvironment.GetVersionLine.Invoke())
                Select Case reportType
                    Case ReportBug.ReportTypes.BugReport
                        ' extraInfo is added only when the IsNullOrEmpty check on the string-table entry
                        ' fails; the trace listener's ReadTraceLog value is added to every bug report.
                        If Not StringChecks.IsNullOrEmpty.Invoke(NativeIntFactory.bch.Invoke(98)) Then
                            message = StringFormatter2.Concat.Invoke(message, extraInfo, AppEnvironment.ekg.Invoke(), AppEnvironment.ekg.Invoke())
                        End If
                        message = StringFormatter2.Concat.Invoke(message, AppEnvironment.ekg.Invoke, AppEnvironment.ekg.Invoke, ModuleHandleSet.ReadTraceLog.Invoke(TraceListener))
                End Select
                ' The license slot is Nothing without a main form or its license, as in ShowError.
                If MainForm Is Nothing OrElse ModuleHandleSet.GetLicense.Invoke(MainForm) Is Nothing Then
                    [me].cce.Invoke(server, Nothing, isSuggestion, senderName, senderEmail, senderCompany, senderPhone, subject, message)
                Else
                    [me].cce.Invoke(server, ModuleHandleSet.GetLicense.Invoke(MainForm), isSuggestion, senderName, senderEmail, senderCompany, senderPhone, subject, message)
                End If
            Finally
                ' The server is disposed before the outer Catch and Finally run.
                If Not server Is Nothing Then
                    ComponentServices.DisposeObject.Invoke(server)
                End If
            End Try
        Catch sendError As Exception
            ErrorLogger.bdj.Invoke(sendError)
            NodeHandleSet.ClearError.Invoke()
        Finally
            StringChecks.CloseProgress.Invoke("")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same system section as the top level of BuildErrorReport, but every value passes
    ''' through bmn first. The builder is declared outside the Try, so a failure midway returns the
    ''' text gathered so far instead of an empty string.
    ''' </summary>
    Private Function GetSystemInfoReport() As String
        Dim builder As New StringBuilder
        Try
            gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            gp.bll.Invoke(builder, AppEnvironment.ekc.Invoke())
            gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2070))
            gp.bll.Invoke(builder, ModuleHandleSet.bmn.Invoke(ModuleHandleSet.bme.Invoke(AppEnvironment.GetProductVersion.Invoke())))
            gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2071))
            gp.bll.Invoke(builder, ModuleHandleSet.bmn.Invoke(ModuleHandleSet.FormatVersion.Invoke(MachineInfo.GetRuntimeVersion.Invoke())))
            gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
            gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2072))
            gp.bll.Invoke(builder, ModuleHandleSet.bmn.Invoke(ModuleHandleSet.GetOSVersionText.Invoke(ProductInfo.GetOSVersion.Invoke())))
            Dim versions As String
            ' This inner Try means a folder-listing failure drops only the versions line.
            Try
                versions = ""
                Dim frameworkFolder As String = StringOps.bhu.Invoke(ModuleHandleSet.GetFullPath.Invoke(FolderOps.GetParentDirectory.Invoke(SpecialFolders.GetFolderPath.Invoke(Environment.SpecialFolder.System))), NativeIntFactory.bch.Invoke(1882))
                For Each folderName As String In DirectoryQuery.GetDirectories.Invoke(frameworkFolder)
                    folderName = ModuleHandleSet.GetFolderName.Invoke(New IO.DirectoryInfo(folderName))
                    If TextSearch.MatchesPattern.Invoke(folderName, NativeIntFactory.bch.Invoke(1877), CompareMethod.Binary) Then
                        ' Same joining rule as in BuildErrorReport: the separator is added only
                        ' between names, never before the first one.
                        If ApiHandleSet.ehk.Invoke(versions) > 0 Then versions = StringOps.bhu.Invoke(versions, NativeIntFactory.bch.Invoke(802))
                        versions = StringOps.bhu.Invoke(versions, folderName)
                    End If
                Next folderName
                gp.bll.Invoke(builder, AppEnvironment.ekg.Invoke())
                gp.bll.Invoke(builder, NativeIntFactory.bch.Invoke(2073))
                gp.bll.Invoke(builder, ModuleHandleSet.bmn.Invoke(versions))
            Catch
                NodeHandleSet.ClearError.Invoke()
            End Try
        Catch
            NodeHandleSet.ClearError.Invoke()
        End Try
        Return ModuleHandleSet.bnp.Invoke(builder)
    End Function

#End Region

#Region " Listview Sorting Functions "

    ''' <summary>
    ''' Clicking a new column sorts ascending, and clicking the same column again flips the current
    ''' order. For example, clicks on columns 2, 2 and 3 give ascending, descending, ascending.
    ''' keepOrder leaves Sorting unchanged but still records the column.
    ''' </summary>
    Public Sub SortListView(ByVal list As ListView, ByVal column As Int32, Optional ByVal keepOrder As Boolean = False)
        ' Static, so it lives for the whole process and remembers the last sorted column per
        ' list, keyed by the list's GetControlName value. Lists sharing that value share one entry.
        Static LocalCache As New Hashtable
        ' A list seen for the first time gets -1, which no column index equals, so its first sort
        ' is ascending.
        If Not HashtableAccessor.ContainsKey.Invoke(LocalCache, ModuleHandleSet.GetControlName.Invoke(list)) Then DictionaryWriter.Add.Invoke(LocalCache, ModuleHandleSet.GetControlName.Invoke(list), -1)
        Dim previousColumn As Int32 = EnumConverter.ToInteger.Invoke(DictionaryAccessor.GetItem.Invoke(LocalCache, ModuleHandleSet.GetControlName.Invoke(list)))
        ' The new column is stored before the direction is decided, and it is stored even when
        ' keepOrder is True.
        DictionaryWriter.SetValue.Invoke(LocalCache, ModuleHandleSet.GetControlName.Invoke(list), column)
        If Not keepOrder Then
            If Not column = previousColumn Then
                xa.SetSorting.Invoke(list, Windows.Forms.SortOrder.Ascending)
            Else
                ' The flip reads the list's current Sorting, so a list whose order is neither
                ' Ascending nor Descending becomes Ascending.
                If wy.GetSorting.Invoke(list) = Windows.Forms.SortOrder.Ascending Then
                    xa.SetSorting.Invoke(list, Windows.Forms.SortOrder.Descending)
                Else
                    xa.SetSorting.Invoke(list, Windows.Forms.SortOrder.Ascending)
                End If
            End If
        End If
        ' The comparer follows the list's GetControlName value, not the column, so a date or Boolean list
        ' compares every column that way.
        Select Case ModuleHandleSet.GetControlName.Invoke(list)
            Case NativeIntFactory.bch.Invoke(902)
                wx.SetSorter.Invoke(list, New ListviewItemComparers.ListViewDateComparer(column, wy.GetSorting.Invoke(list)))
            Case NativeIntFactory.bch.Invoke(1515)
                wx.SetSorter.Invoke(list, New ListviewItemComparers.ListViewBooleanComparer(column, wy.GetSorting.Invoke(list)))
            Case Else
                wx.SetSorter.Invoke(list, New ListviewItemComparers.ListViewStringComparer(column, wy.GetSorting.Invoke(list)))
        End Select
        ' The sorter is built with the direction just chosen, so the sort runs in that order.
        ComponentServices.SortListView.Invoke(list)
    End Sub

#End Region

#Region " XOR Functions "

    ''' <summary>
    ''' Two numbers are taken from the serial, or from a fallback when the serial is unusable. Each
    ''' number is formatted into a key and combined character by character with first and second,
    ''' which are replaced by the results.
    ''' </summary>
    Public Sub ComputeSerialChecksums(ByVal serial As String, ByRef first As String, ByRef second As String)

        Dim firstNumber As Integer
        Dim secondNumber As Integer
        ' The fallback is used when the serial is Nothing, has an ehk value of 0 or below 21, or
        ' when its bmb form equals a string-table entry under bel.
        If serial Is Nothing OrElse ApiHandleSet.ehk.Invoke(serial) = 0 OrElse ComparisonHelper.bel.Invoke(ModuleHandleSet.bmb.Invoke(serial), NativeIntFactory.bch.Invoke(2078), False) = 0 OrElse ApiHandleSet.ehk.Invoke(serial) < 21 Then
            Dim fallback As String = ModuleHandleSet.bor.Invoke(zo.dqn.Invoke())
            ' The fallback is split on dashes and parts 3 and 10 are used, so it needs at least
            ' eleven dash-separated parts or the index throws.
            firstNumber = NumberConverter.cbb.Invoke(StringSplitter.eld.Invoke(fallback, New Char() {"-"c})(3))
            secondNumber = NumberConverter.cbb.Invoke(StringSplitter.eld.Invoke(fallback, New Char() {"-"c})(10))
        Else
            ' The 12-character slice starts 2 past a value derived through dgh from the first
            ' character's numeric value Mod 7.
            firstNumber = NumberConverter.cbb.Invoke(StringCutter.aww.Invoke(serial, CInt(Fix(MathFunctions.dgh.Invoke(Char.GetNumericValue(abm.dtq.Invoke(serial, 0)) Mod 7))) + 2, 12))
            Dim start As Integer = CInt(Fix(MathFunctions.dgh.Invoke(Char.GetNumericValue(abm.dtq.Invoke(serial, ApiHandleSet.ehk.Invoke(serial) - 5)) Mod 5))) + 9
            ' The clamp keeps the 11-character slice inside the serial. A computed start of 13
            ' with an ehk value of 21 gives 13 + 11 = 24, which is above 21, so the start becomes
            ' 10.
            If start + 11 > ApiHandleSet.ehk.Invoke(serial) Then start = ApiHandleSet.ehk.Invoke(serial) - 11
            secondNumber = NumberConverter.cbb.Invoke(StringCutter.aww.Invoke(serial, start, 11))
        End If

        ' Both numbers are formatted with the same string-table format, so the keys share one
        ' shape.
        Dim firstKey As String = firstNumber.ToString(NativeIntFactory.bch.Invoke(1531))
        Dim secondKey As String = secondNumber.ToString(NativeIntFactory.bch.Invoke(1531))
        Dim firstCode As Int32
        Dim secondCode As Int32
        Dim index As Int32

        ' The capacity is the pt.col result of the two ehk values, the same count that bounds the
        ' loop below.
        Dim firstBuilder As StringBuilder = New StringBuilder(pt.col.Invoke(ApiHandleSet.ehk.Invoke(first), ApiHandleSet.ehk.Invoke(firstKey)))
        Dim secondBuilder As StringBuilder = New StringBuilder(pt.col.Invoke(ApiHandleSet.ehk.Invoke(second), ApiHandleSet.ehk.Invoke(secondKey)))
        Dim character As Char
        For index = 0 To pt.col.Invoke(ApiHandleSet.ehk.Invoke(first), ApiHandleSet.ehk.Invoke(firstKey)) - 1
            ' Whichever of first and firstKey has the larger ehk value drives the loop, and first
            ' wins ties. Each of its characters is added to the other string's character code at
            ' the same index, or to the other string's ehk value once the index passes its end.
            If ApiHandleSet.ehk.Invoke(first) >= ApiHandleSet.ehk.Invoke(firstKey) Then
                character = abm.dtq.Invoke(first, index)
                If index < ApiHandleSet.ehk.Invoke(firstKey) Then
                    firstCode = ma.ccb.Invoke(character) + ma.ccb.Invoke(abm.dtq.Invoke(firstKey, index))
                Else
                    firstCode = ma.ccb.Invoke(character) + ApiHandleSet.ehk.Invoke(firstKey)
                End If
            Else
                character = abm.dtq.Invoke(firstKey, index)
                If index < ApiHandleSet.ehk.Invoke(first) Then
                    firstCode = ma.ccb.Invoke(character) + ma.ccb.Invoke(abm.dtq.Invoke(first, index))
                Else
                    firstCode = ma.ccb.Invoke(character) + ApiHandleSet.ehk.Invoke(first)
                End If
            End If
            ' The wrap subtracts 255, not 256, and only once: 200 + 100 = 300 becomes 45. A code
            ' of 0 becomes 128, so no character is produced from code 0.
            If firstCode > 255 Then firstCode = firstCode - 255
            If firstCode = 0 Then firstCode = 128
            character = no.cgi.Invoke(firstCode)
            gp.bll.Invoke(firstBuilder, character.ToString)
        Next index
        ' The second loop applies the same rules to second and secondKey, independently of the
        ' first result.
        For index = 0 To pt.col.Invoke(ApiHandleSet.ehk.Invoke(second), ApiHandleSet.ehk.Invoke(secondKey)) - 1
            If ApiHandleSet.ehk.Invoke(second) >= ApiHandleSet.ehk.Invoke(secondKey) Then
                character = abm.dtq.Invoke(second, index)
                If index < ApiHandleSet.ehk.Invoke(secondKey) Then
                    secondCode = ma.ccb.Invoke(character) + ma.ccb.Invoke(abm.dtq.Invoke(secondKey, index))
                Else
                    secondCode = ma.ccb.Invoke(character) + ApiHandleSet.ehk.Invoke(secondKey)
                End If
            Else
                character = abm.dtq.Invoke(secondKey, index)
                If index < ApiHandleSet.ehk.Invoke(second) Then
                    secondCode = ma.ccb.Invoke(character) + ma.ccb.Invoke(abm.dtq.Invoke(second, index))
                Else
                    secondCode = ma.ccb.Invoke(character) + ApiHandleSet.ehk.Invoke(second)
                End If
            End If
            If secondCode > 255 Then secondCode = secondCode - 255
            If secondCode = 0 Then secondCode = 128
            character = no.cgi.Invoke(secondCode)
            gp.bll.Invoke(secondBuilder, character.ToString)
        Next index
        ' The results are written back through ByRef, replacing the strings the caller passed in.
        first = ModuleHandleSet.bnp.Invoke(firstBuilder)
        second = ModuleHandleSet.bnp.Invoke(secondBuilder)
        firstBuilder = Nothing
        secondBuilder = Nothing
    End Sub

#End Region

End Module
