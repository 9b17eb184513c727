Imports Crownwood.Magic.Menus

Partial Public Class EspressoForm

    ' Menu texts: hidden strings looked up by name; a command whose job OnMenuCommandClick (EspressoForm.MenuCommands) runs carries that branch's number.
    Friend Const txtChangeSystemConfiguration As String = "[txtChangeSystemConfiguration]"
    Friend Const txtCloseDatabase As String = "[txtCloseDatabase]"
    Friend Const txtCreateNewIDCardFile As String = "[txtCreateNewIDCardFile]"
    Friend Const txtCreatePlasticCard As String = "[txtCreatePlasticCard]"
    Friend Const txtExitApplication As String = "[txtExitApplication]"
    Friend Const txtFile As String = "[txtFile]"
    Friend Const txtFileArchive As String = "[1081]"
    Friend Const txtFileCloseDataBase As String = "[txtFileCloseDataBase]"
    Friend Const txtFileCloseEspresso As String = "[1041]"
    Friend Const txtFileCreateIDCard As String = "[txtFileCreateIDCard]"
    Friend Const txtFileCreateSample As String = "[txtFileCreateSample]"
    Friend Const txtFileDatabase As String = "[txtFileDatabase]"
    Friend Const txtFileDepository As String = "[txtFileDepository]"
    Friend Const txtFileIDProperties As String = "[txtFileIDProperties]"
    Friend Const txtFileImportFPFiles As String = "[txtFileImportFPFiles]"
    Friend Const txtFileImportFingerPrintDigits As String = "[txtFileImportFingerPrintDigits]"
    Friend Const txtFileImportImages As String = "[1074]"
    Friend Const txtFileNew As String = "[1051]"
    Friend Const txtFileNotes As String = "[txtFileNotes]"
    Friend Const txtFileOpenDB As String = "[1057]"
    Friend Const txtFileOpenImportFolder As String = "[txtFileOpenImportFolder]"
    Friend Const txtFilePrint As String = "[1079]"
    Friend Const txtFilePrintPreview As String = "[txtFilePrintPreview]"
    Friend Const txtFilePrintSetup As String = "[txtFilePrintSetup]"
    Friend Const txtFilePropeties As String = "[txtFilePropeties]"
    Friend Const txtFileReactivate As String = "[txtFileReactivate]"
    Friend Const txtFileRegisterRelease As String = "[txtFileRegisterRelease]"
    Friend Const txtFileSetupIDCardDevices As String = "[txtFileSetupIDCardDevices]"
    Friend Const txtHelpAbout As String = "[66]"
    Friend Const txtHelpDataBase As String = "[txtHelpDataBase]"
    Friend Const txtHelpPoster As String = "[txtHelpPoster]"
    Friend Const txtHelpReportBug As String = "[1092]"
    Friend Const txtHelpSuggestFeature As String = "[1090]"
    Friend Const txtHelpTutorial As String = "[txtHelpTutorial]"
    Friend Const txtHelpUpdateApp As String = "[txtHelpUpdateApp]"
    Friend Const txtHelpUpdateLicense As String = "[txtHelpUpdateLicense]"
    Friend Const txtHelpUpdateRegInfo As String = "[txtHelpUpdateRegInfo]"
    Friend Const txtHelpVideos As String = "[txtHelpVideos]"
    Friend Const txtHelpWebForum As String = "[1102]"
    Friend Const txtHelpWebSite As String = "[1100]"
    Friend Const txtImageFormatBMP As String = "[txtImageFormatBMP]"
    Friend Const txtImageFormatGIF As String = "[txtImageFormatGIF]"
    Friend Const txtImageFormatJPEG As String = "[txtImageFormatJPEG]"
    Friend Const txtImageFormatPNG As String = "[txtImageFormatPNG]"
    Friend Const txtImageFormatTIFF As String = "[txtImageFormatTIFF]"
    Friend Const txtImageFormats As String = "[txtImageFormats]"
    Friend Const txtImportExistingFingerprints As String = "[txtImportExistingFingerprints]"
    Friend Const txtImportExistingPhotos As String = "[txtImportExistingPhotos]"
    Friend Const txtLoadDatabase As String = "[txtLoadDatabase]"
    Friend Const txtOpenImportFolder As String = "[txtOpenImportFolder]"
    Friend Const txtOptions As String = "[1098]"
    Friend Const txtPageSetup As String = "[txtPageSetup]"
    Friend Const txtPreview As String = "[txtPreview]"
    Friend Const txtPrint As String = "[txtPrint]"
    Friend Const txtSystemLanguage As String = "[txtSystemLanguage]"
    Friend Const txtTools As String = "[txtTools]"
    Friend Const txtUpdatesUpdate As String = "[1039]"
    Friend Const txtUpdatesUpgrade As String = "[txtUpdatesUpgrade]"

    ' Menu commands, found by their text where Menus.SetMenuMain registered them.
    Friend Property mcFileArchive As MenuCommand
        Get
            Return Menus.Find(txtFileArchive)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileCloseDatabase As MenuCommand
        Get
            Return Menus.Find(txtFileCloseDataBase)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileCloseEspresso As MenuCommand
        Get
            Return Menus.Find(txtFileCloseEspresso)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileCreateIDCard As MenuCommand
        Get
            Return Menus.Find(txtFileCreateIDCard)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileCreateSample As MenuCommand
        Get
            Return Menus.Find(txtFileCreateSample)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileIDProperties As MenuCommand
        Get
            Return Menus.Find(txtFileIDProperties)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend mcFileImportFPImages As MenuCommand
    Friend Property mcFileImportFingerPrintDigits As MenuCommand
        Get
            Return Menus.Find(txtFileImportFingerPrintDigits)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileImportImages As MenuCommand
        Get
            Return Menus.Find(txtFileImportImages)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileNotes As MenuCommand
        Get
            Return Menus.Find(txtFileNotes)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileOpenDB As MenuCommand
        Get
            Return Menus.Find(txtFileOpenDB)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileOpenImportFolder As MenuCommand
        Get
            Return Menus.Find(txtFileOpenImportFolder)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFilePrintSetup As MenuCommand
        Get
            Return Menus.Find(txtFilePrintSetup)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend mcFileProperties As MenuCommand
    Friend Property mcFileReactivate As MenuCommand
        Get
            Return Menus.Find(txtFileReactivate)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcFileRegisterRelease As MenuCommand
        Get
            Return Menus.Find(txtFileRegisterRelease)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend mcFileSetupIDCardDevice As MenuCommand
    Friend Property mcHelpDataBase As MenuCommand
        Get
            Return Menus.Find(txtHelpDataBase)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcHelpPoster As MenuCommand
        Get
            Return Menus.Find(txtHelpPoster)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcHelpTutorial As MenuCommand
        Get
            Return Menus.Find(txtHelpTutorial)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend Property mcHelpVideos As MenuCommand
        Get
            Return Menus.Find(txtHelpVideos)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend mcOptionSystemLanguage As MenuCommand
    Friend Property mcOptions As MenuCommand
        Get
            Return Menus.Find(txtOptions)
        End Get
        Set(ByVal value As MenuCommand)
            Menus.SetMenuMain(Me, value)
        End Set
    End Property
    Friend mcOptionsLanguage As MenuCommand
    Friend mcResetPrivateLicense As MenuCommand

    ''' <summary>The command fields EspressoForm.BuildMenus names instead of finding them by text: set as their command is registered.</summary>
    Friend Sub SetMenuField(ByVal cmd As MenuCommand)
        Select Case cmd.Text
            Case txtImageFormatBMP : BmpFormatItem = cmd
            Case txtImageFormatJPEG : JpegFormatItem = cmd
            Case txtImageFormatPNG : PngFormatItem = cmd
            Case txtImageFormatGIF : GifFormatItem = cmd
            Case txtImageFormatTIFF : TiffFormatItem = cmd
            Case txtHelpWebForum : WebForumItem = cmd
            Case txtHelpWebSite : HelpWebSiteItem = cmd
            Case txtHelpAbout : HelpAboutItem = cmd
            Case "Reset SUPPORT SPIN 2 to trial mode" : mcResetPrivateLicense = cmd
            Case txtUpdatesUpdate : mcUpdatesUpdate = cmd
            Case txtUpdatesUpgrade : mcUpdatesUpgrade = cmd
            Case txtSystemLanguage : mcOptionSystemLanguage = cmd : mcOptionsLanguage = cmd
        End Select
    End Sub

    Friend ReadOnly Property LicenseMenuItem As MenuCommand
        Get
            Return HelpUpdateLicenseCommand
        End Get
    End Property

    Friend Sub ShowNextRecord()
        MoveRecord(1)
    End Sub

    Friend Sub ShowPreviousRecord()
        MoveRecord(-1)
    End Sub

    ' Selects the record row next to the current one in the record grid.
    Private Sub MoveRecord(ByVal offset As Integer)
        Dim rows = GrdAllCardHolders.DataRows
        If rows.Count = 0 Then Return
        Dim index As Integer = 0
        If GrdAllCardHolders.SelectedRows.Count > 0 Then index = rows.IndexOf(CType(GrdAllCardHolders.SelectedRows(0), Xceed.Grid.DataRow)) + offset
        index = Math.Max(0, Math.Min(rows.Count - 1, index))
        GrdAllCardHolders.SelectedRows.Clear()
        GrdAllCardHolders.SelectedRows.Add(rows(index))
        GrdAllCardHolders.CurrentRow = rows(index)
    End Sub

    Friend Sub SaveCurrentRecord()
        SaveCurrentRow()
    End Sub

    Friend Sub CreateNewCard()
        CreateNewTemplate()
    End Sub

    Friend Sub LoadFields(ByVal data As DataSet)
        LoadFieldsFromDataSet(data)
    End Sub

    Friend Sub LoadRecords(ByVal data As DataSet)
        LoadGridData(data, EventArgs.Empty)
    End Sub

    Friend Sub LoadState(ByVal data As DataSet)
        LoadFields(data)
        LoadRecords(data)
    End Sub

    Friend Function DownloadLicenseUpdate(ByVal current As Xheo.Licensing.ExtendedLicense) As Xheo.Licensing.ExtendedLicense
        Return GetUpdatedLicenseFile(True)
    End Function

    ' The licence commands follow whether a licence is held.
    Friend Sub UpdateLicenseMenu(ByVal sender As Object, ByVal e As EventArgs)
        If HelpUpdateLicenseCommand IsNot Nothing Then HelpUpdateLicenseCommand.Enabled = License IsNot Nothing
        If mcUpdate IsNot Nothing Then mcUpdate.Enabled = License IsNot Nothing
    End Sub

    Friend Sub UpdateMenuStatus()
        Dim loaded As Boolean = _dataSet IsNot Nothing
        For Each cmd As MenuCommand In New MenuCommand() {btnSave, McPrintSetup}
            If cmd IsNot Nothing Then cmd.Enabled = loaded
        Next
    End Sub

End Class
