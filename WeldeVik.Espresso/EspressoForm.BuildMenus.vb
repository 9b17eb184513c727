' Builds the form's File, Options, Help and Updates menus out of Crownwood Magic MenuCommand
' objects. Each Create*Menu method receives the parent command mc and makes commands from a
' caption constant, usually with OnMenuCommandClick as the click handler. It gives them images and
' tooltips through the Menus and Toolbar helpers, then attaches them in groups with
' Menus.mnuAddRange, where the array order is the order the entries are added. Most commands go
' through Menus.SetMenuMain and are later read back through form fields, so that call must fill
' the field before the next line uses it. Each method runs all its steps in one Try, so a failure
' stops the rest of that menu and is reported through Routines.ShowError.
Option Strict On
Option Explicit On 

#Region " Imported Namespaces "

Imports WeldeVik.EspressoLib

#End Region

Partial Public Class EspressoForm
  Inherits System.Windows.Forms.Form

#Region " System Generated "

  ''' <summary>
  ''' The menu builders below read these command fields after Menus.SetMenuMain has run. WithEvents
  ''' lets other methods of the form attach to their events with Handles clauses.
  ''' </summary>
  Private WithEvents WebForumItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents HelpWebSiteItem As Crownwood.Magic.Menus.MenuCommand
  ''' <summary>
  ''' The format fields are Friend, so other code in the assembly can reach them. CreateOptionsMenu
  ''' expects all five to hold commands before it adds them under ImageFormatItem.
  ''' </summary>
  Friend WithEvents TiffFormatItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents HelpAboutItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents HelpUpdateRegInfoItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents HelpUpdateLicenseItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents HelpUpdateAppItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents ImageFormatItem As Crownwood.Magic.Menus.MenuCommand
  Friend WithEvents JpegFormatItem As Crownwood.Magic.Menus.MenuCommand
  Friend WithEvents GifFormatItem As Crownwood.Magic.Menus.MenuCommand
  Friend WithEvents BmpFormatItem As Crownwood.Magic.Menus.MenuCommand
  Friend WithEvents PngFormatItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents HelpSeparatorItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents ReportBugItem As Crownwood.Magic.Menus.MenuCommand
  Private WithEvents SuggestFeatureItem As Crownwood.Magic.Menus.MenuCommand
  ''' <summary>
  ''' These two are Public fields, filled during CreateUpdatesMenu and then added to mc in that
  ''' order.
  ''' </summary>
  Public WithEvents mcUpdatesUpdate As Crownwood.Magic.Menus.MenuCommand
  Public WithEvents mcUpdatesUpgrade As Crownwood.Magic.Menus.MenuCommand

#End Region

#Region " Framework Generated "

#Region " Create File Menu "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Creates the file menu.
  ''' </summary>
  ''' <param name="mc">The parent menu command.</param>
  ''' -----------------------------------------------------------------------------
  Protected Sub CreateFileMenu(ByRef mc As Crownwood.Magic.Menus.MenuCommand)
    ' One Try covers every step. An exception stops all later groups, while whatever was already
    ' added to mc stays in place.
    Try

#Region " archive menu "

      ' Menus.SetMenuMain is given only the form and the new command. The next lines work on
      ' mcFileArchive, so that field must hold this command by then.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileArchive, AddressOf OnMenuCommandClick))
      Menus.SetImage(mcFileArchive, My.Resources.Archive_24x24)
      Toolbar.SetToolTip(mcFileArchive, "Archive Record")
      ' Archive is added to mc's items on its own, ahead of every File group below, so it comes
      ' before them.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {mcFileArchive})

#End Region

#Region " new record menu "

      ' The new-record command is only built here; it reaches mc through the caption lookup in the
      ' first group.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileNew, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileNew, "Create New Record")
      Menus.SetImage(mcFileNew, My.Resources.New_CardRecord_16x16)

#End Region

#Region " notes menu "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileNotes, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileNotes, "Record Notes")
      Menus.SetImage(mcFileNotes, My.Resources.Update_16x16)

#End Region

#Region " open db menu "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileOpenDB, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileOpenDB, txtLoadDatabase)
      Menus.SetImage(mcFileOpenDB, My.Resources.Open_DB_16x16)

#End Region

#Region " properties menu "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFilePropeties, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileProperties, "Edit Record Properties")
      Menus.SetImage(mcFileProperties, My.Resources.CardRecord_Properties_16x16)

#End Region

#Region " reactivate menu "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileReactivate, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileReactivate, "Reactivate Record")
      Menus.SetImage(mcFileReactivate, My.Resources.CardRecord_Passive_16x16)

#End Region

#Region " ID Card Properties menu "

      Dim SepID As New Crownwood.Magic.Menus.MenuCommand(txtSeparator)

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileIDProperties, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileIDProperties, "Create ID Card File")
      Menus.SetImage(mcFileIDProperties, My.Resources.IDCardFile_Properties_16x16)

#End Region

#Region " register release menu "

      ' This is assigned straight to the field instead of through SetMenuMain. The explicit
      ' EventHandler wrapper binds the same handler the AddressOf form does elsewhere.
      mcFileRegisterRelease = New Crownwood.Magic.Menus.MenuCommand(txtFileRegisterRelease, New System.EventHandler(AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFileRegisterRelease, "Release Database")
      Menus.SetImage(mcFileRegisterRelease, My.Resources.Settings_16x16)

#End Region

#Region " last db list separator "

      ' A second separator, which the group puts between ID Card Properties and Close Database.
      Dim LastDBList As New Crownwood.Magic.Menus.MenuCommand(txtSeparator)

#End Region

#Region " close database menu "

      ' Close Database reuses the shared txtCloseDatabase text as its tooltip, rather than a
      ' literal.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileCloseDataBase, AddressOf OnMenuCommandClick))
      ' assign close database menu
      Toolbar.SetToolTip(mcFileCloseDatabase, txtCloseDatabase)
      Menus.SetImage(mcFileCloseDatabase, My.Resources.Close_DB_16x16)

#End Region

#Region " close main menu "

      ' Exit is built last, so in the group below it is the final entry.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileCloseEspresso, AddressOf OnMenuCommandClick))
      ' assign close espresso menu
      Toolbar.SetToolTip(mcFileCloseEspresso, txtExitApplication)
      Menus.SetImage(mcFileCloseEspresso, My.Resources.Exit_16x16)

#End Region

#Region " add menu groups "

      ' Each entry is reached by indexing mnuGet(mc) with txtFile and then with the entry's own
      ' caption constant. A caption changed above without the same change here changes what the
      ' lookup returns. The resulting order is Open DB, New, separator, ID Properties, separator,
      ' Close DB, Exit.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileOpenDB)), _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileNew)), _
                                                                                  SepID, _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileIDProperties)), _
                                                                                  LastDBList, _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileCloseDataBase)), _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileCloseEspresso))})

#End Region

#Region " create depository submenu "

      ' Depository gets no image or tooltip. It is attached only through the caption lookup in the
      ' next group.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileDepository, AddressOf OnMenuCommandClick))

#End Region

#Region " create id card submenu "

      ' These three commands are assigned straight to fields and listed in the group directly,
      ' without a caption lookup.
      mcFileCreateIDCard = New Crownwood.Magic.Menus.MenuCommand(txtFileCreateIDCard, AddressOf OnMenuCommandClick)
      Menus.SetImage(mcFileCreateIDCard, My.Resources.CreateID_16x16)
      Toolbar.SetToolTip(mcFileCreateIDCard, txtCreateNewIDCardFile)

      mcFileCreateSample = New Crownwood.Magic.Menus.MenuCommand(txtFileCreateSample, AddressOf OnMenuCommandClick)
      Menus.SetImage(mcFileCreateSample, My.Resources.Sample_16x16)
      Toolbar.SetToolTip(mcFileCreateSample, txtCreatePlasticCard)

      mcFileOpenImportFolder = New Crownwood.Magic.Menus.MenuCommand(txtFileOpenImportFolder, AddressOf OnMenuCommandClick)
      Menus.SetImage(mcFileOpenImportFolder, My.Resources.Folder_Closed_Add_16x16)
      Toolbar.SetToolTip(mcFileOpenImportFolder, txtOpenImportFolder)

#End Region

#Region " setup id card devices "

      ' The field is set directly, yet the group below reaches this command by its caption
      ' txtFileSetupIDCardDevices.
      mcFileSetupIDCardDevice = New Crownwood.Magic.Menus.MenuCommand(txtFileSetupIDCardDevices, AddressOf OnMenuCommandClick)

#End Region

#Region " add menu groups "

      ' The first entry is looked up under the caption txtTools, which no command in this method
      ' is built with. The lookup therefore depends on an entry that already exists under txtFile
      ' when this runs.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtTools)), _
                                                                                  mcFileCreateIDCard, _
                                                                                  mcFileCreateSample, _
                                                                                  mcFileOpenImportFolder, _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileDepository)), _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileSetupIDCardDevices))})

#End Region

#Region " import images menu "

      ' The caption constant is txtFileImportImages, while the image and tooltip go to
      ' mcFileImportImages. The group below looks it up by that caption.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileImportImages, AddressOf OnMenuCommandClick))
      Menus.SetImage(mcFileImportImages, My.Resources.ImportPhoto_16x16)
      Toolbar.SetToolTip(mcFileImportImages, txtImportExistingPhotos)

#End Region

#Region " import fingerprint image menu "

      ' The caption is txtFileImportFPFiles, while the command is read back as
      ' mcFileImportFPImages. The lookup below uses the caption, not the field name.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileImportFPFiles, AddressOf OnMenuCommandClick))
      Menus.SetImage(mcFileImportFPImages, My.Resources.ImportFP_16x16)
      Toolbar.SetToolTip(mcFileImportFPImages, txtImportExistingFingerprints)

#End Region

#Region " add menu groups "
      'add create and import groups to the database menu list
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileDatabase)), _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileImportImages)), _
                                                                                  Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileImportFPFiles))})

#End Region

#Region " import fingerprint digitis "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFileImportFingerPrintDigits, AddressOf OnMenuCommandClick))
      Menus.SetImage(mcFileImportFingerPrintDigits, My.Resources.ImportFP_16x16)
      Toolbar.SetToolTip(mcFileImportFingerPrintDigits, txtImportExistingFingerprints)

      ' Added alone, so it follows the database and import group rather than sitting inside it.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFileImportFingerPrintDigits))})

#End Region

#Region " capture source "

      ' This method creates neither capture-source command. It adds whatever TwainMenuItem and
      ' DirectShowMenuItem hold at this point.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {TwainMenuItem, DirectShowMenuItem})

#End Region

#Region " Print Setup File Menu "

      ' Page setup gets a tooltip but no image.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFilePrintSetup, AddressOf OnMenuCommandClick))
      Toolbar.SetToolTip(mcFilePrintSetup, txtPageSetup)

#End Region

#Region " Print Preview File Menu "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFilePrintPreview, AddressOf OnMenuCommandClick))
      Menus.SetImage(mcFilePrintPreview, My.Resources.Preview_16x16)
      Toolbar.SetToolTip(mcFilePrintPreview, txtPreview)

#End Region

#Region " Print File Menu "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtFilePrint, AddressOf OnMenuCommandClick))
      Menus.SetImage(mcFilePrint, My.Resources.Print_C_16x16)
      Toolbar.SetToolTip(mcFilePrint, txtPrint)
      ' Only the Print command is added here, found through the same txtFile caption lookup as the
      ' earlier groups.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {Menus.mnuGet(Menus.mnuGet(mc)(txtFile)(txtFilePrint))})

#End Region

    Catch ex As Exception

      ' Reached from any step above; the steps after the failing one do not run.
      Routines.ShowError(ex, True, False, True)

    End Try

  End Sub

#End Region

#Region " Create Options Menu "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Creates the options menu.
  ''' </summary>
  ''' <param name="mc">The parent menu command.</param>
  ''' -----------------------------------------------------------------------------
  Protected Sub CreateOptionsMenu(ByRef mc As Crownwood.Magic.Menus.MenuCommand)
    ' As in CreateFileMenu, the first exception ends the whole Options build.
    Try

#Region " Options Menu "

      ' After this call mcOptions must hold the Options command, since it is added to mc's items
      ' on the next line.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtOptions, AddressOf OnMenuCommandClick))
      ' assign options menu
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {mcOptions})

#End Region

#Region " Option Sub Menus "

#Region " System Language "

      ' Only the tooltip is set for the language command; it gets no image.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtSystemLanguage, AddressOf OnMenuCommandClick))
      ' assign system language menu
      Toolbar.SetToolTip(mcOptionSystemLanguage, txtChangeSystemConfiguration)

#End Region

#Region " Image Format sub menues "

      ' add the submenues for image formats
      ImageFormatItem = New Crownwood.Magic.Menus.MenuCommand(txtImageFormats)
      ' ImageFormatItem has no handler, so it serves only as the parent of the format entries. It
      ' is attached under the entry found by indexing mnuGet(mc) with txtOptions.
      Menus.mnuAddRange(Menus.mnuGet(Menus.mnuGet(mc)(txtOptions)), New Crownwood.Magic.Menus.MenuCommand() {ImageFormatItem})
      ' SetMenuMain is called for the formats in the order BMP, PNG, JPEG, GIF, TIFF. The submenu
      ' is filled from the array that follows, so it shows BMP, JPEG, PNG, GIF, TIFF.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtImageFormatBMP, AddressOf OnMenuCommandClick))
      ' assign image formats 
      ' BMP menu setup

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtImageFormatPNG, AddressOf OnMenuCommandClick))
      ' PNG menu setup

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtImageFormatJPEG, AddressOf OnMenuCommandClick))
      ' JPEG menu setup

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtImageFormatGIF, AddressOf OnMenuCommandClick))
      ' GIF menu setup

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtImageFormatTIFF, AddressOf OnMenuCommandClick))
      ' TIFF menu setup

      Menus.mnuAddRange(Menus.mnuGet(ImageFormatItem), New Crownwood.Magic.Menus.MenuCommand() {BmpFormatItem, JpegFormatItem, PngFormatItem, GifFormatItem, TiffFormatItem})
#End Region


      ' add fonts and language commands all types
      Menus.mnuAddRange(Menus.mnuGet(Menus.mnuGet(mc)(txtOptions)), New Crownwood.Magic.Menus.MenuCommand() {mcOptionsLanguage})
      ' A click on Options only opens its submenus: a leaf beside them runs the Options branch.
      Menus.mnuAddRange(mcOptions, New Crownwood.Magic.Menus.MenuCommand() {New Crownwood.Magic.Menus.MenuCommand(txtOptions, AddressOf OnMenuCommandClick)})

#End Region

    Catch ex As Exception

      ' A failure here leaves the Options branch with whatever was attached before it.
      Routines.ShowError(ex, True, False, True)

    End Try

  End Sub

#End Region

#Region " Create View Menu "

  Protected Sub CreateViewMenu(ByRef mc As Crownwood.Magic.Menus.MenuCommand)
    Try

    Catch ex As Exception

      Routines.ShowError(ex, True, False, True)

    End Try

  End Sub

#End Region

#Region " Create Help Menu "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Creates the help menu.
  ''' </summary>
  ''' <param name="mc">The parent menu command.</param>
  ''' -----------------------------------------------------------------------------
  Protected Sub CreateHelpMenu(ByRef mc As Crownwood.Magic.Menus.MenuCommand)
    ' Everything up to the single mnuAddRange call only builds commands. An exception before that
    ' call leaves none of them attached to mc.
    Try

#Region " menu items "

#Region " help database "

      ' The database help command uses its own caption constant as its tooltip.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpDataBase, AddressOf OnMenuCommandClick))
      ' assign help menu
      Toolbar.SetToolTip(mcHelpDataBase, txtHelpDataBase)
      Menus.SetImage(mcHelpDataBase, My.Resources.Help_DB_16x16)

#End Region

#Region " help post "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpPoster, AddressOf OnMenuCommandClick))
      ' assign help menu
      Menus.SetImage(mcHelpPoster, My.Resources.Help_Poster_16x16)

#End Region

#Region " Help Video "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpVideos, AddressOf OnMenuCommandClick))

      Menus.SetImage(mcHelpVideos, My.Resources.Help_Training_16x16)

#End Region

#Region " Help Web Form "

      ' The image goes to WebForumItem, so SetMenuMain must place this command in that field.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpWebForum, AddressOf OnMenuCommandClick))
      ' web form
      Menus.SetImage(WebForumItem, My.Resources.Help_Forum_16x16)

#End Region

#Region " help tutorial "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpTutorial, AddressOf OnMenuCommandClick))
      ' help tutorial
      Menus.SetImage(mcHelpTutorial, My.Resources.Help_Welcome_16x16)

#End Region

#Region " Help Web Site "

      ' As with the forum command, the image is applied through the field HelpWebSiteItem.
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpWebSite, AddressOf OnMenuCommandClick))
      ' web site
      Menus.SetImage(HelpWebSiteItem, My.Resources.Help_Web_16x16)

#End Region

#Region " rest license "
      ' The caption is a literal string here rather than a shared text constant like the other
      ' entries use.
      Dim _txt As String = "Reset SUPPORT SPIN 2 to trial mode"
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(_txt, AddressOf OnMenuCommandClick))
      ' The command built from that caption is read back as mcResetPrivateLicense.
      Menus.SetImage(mcResetPrivateLicense, My.Resources.remove_16x16)

#End Region

#Region " Help About "

      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtHelpAbout, AddressOf OnMenuCommandClick))
      ' The About command is read back through the HelpAboutItem field.
      Menus.SetImage(HelpAboutItem, My.Resources.About_16x16)

#End Region

#Region " licence and report menus "

      ' The licence commands run the routine each name names; report bug and suggest feature
      ' carry the numbers of their OnMenuCommandClick branches.
      HelpUpdateRegInfoCommand = New Crownwood.Magic.Menus.MenuCommand(txtHelpUpdateRegInfo, Sub(s, e) License = If(Routines.RegisterLicense(License), License))
      ' These commands run lambdas instead of OnMenuCommandClick. For registration, the
      ' two-argument If keeps the current License when RegisterLicense returns Nothing. When it
      ' returns an object, that object becomes the new License.
      HelpUpdateLicenseCommand = New Crownwood.Magic.Menus.MenuCommand(txtHelpUpdateLicense, Sub(s, e) RenewLicense())
      ' RefreshLicense is passed True here.
      HelpUpdateAppCommand = New Crownwood.Magic.Menus.MenuCommand(txtHelpUpdateApp, Sub(s, e) RefreshLicense(True))
      ' These two are assigned straight to fields and go back to the shared OnMenuCommandClick
      ' handler.
      McHelpReportBug = New Crownwood.Magic.Menus.MenuCommand(txtHelpReportBug, AddressOf OnMenuCommandClick)
      McHelpSuggestFeature = New Crownwood.Magic.Menus.MenuCommand(txtHelpSuggestFeature, AddressOf OnMenuCommandClick)

#End Region

#Region " add menu group "

      ' All thirteen help commands are added through their fields in one call, with no separators
      ' and no caption lookups. The array order shown is the order of the Help menu.
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {mcHelpDataBase, _
                                                                                      mcHelpPoster, _
                                                                                      mcHelpVideos, _
                                                                                      WebForumItem, _
                                                                                      mcHelpTutorial, _
                                                                                      HelpWebSiteItem, _
                                                                                      mcResetPrivateLicense, _
                                                                                      HelpAboutItem, _
                                                                                      HelpUpdateRegInfoCommand, _
                                                                                      HelpUpdateLicenseCommand, _
                                                                                      HelpUpdateAppCommand, _
                                                                                      McHelpReportBug, _
                                                                                      McHelpSuggestFeature})

#End Region

#End Region

    Catch ex As Exception

      Routines.ShowError(ex, True, False, True)

    End Try

  End Sub

#End Region

#End Region

#Region " Updates Modified "

#Region " Create Updates Menu "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Creates the updates menu.
  ''' </summary>
  ''' <param name="mc">The parent menu command.</param>
  ''' -----------------------------------------------------------------------------
  Protected Sub CreateUpdatesMenu(ByRef mc As Crownwood.Magic.Menus.MenuCommand)
    ' As in the other builders, one failure skips the remaining steps.
    Try

#Region " menu items "

#Region " updates "

      ' updates menu
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtUpdatesUpdate, AddressOf OnMenuCommandClick))

      ' SetImage runs on the Public field mcUpdatesUpdate, so SetMenuMain must have stored the new
      ' command there.
      Menus.SetImage(mcUpdatesUpdate, My.Resources.console_16x16)

#End Region

#Region " update components "

      ' upgrade menu
      Menus.SetMenuMain(Me, New Crownwood.Magic.Menus.MenuCommand(txtUpdatesUpgrade, AddressOf OnMenuCommandClick))

      ' update components
      Menus.SetImage(mcUpdatesUpgrade, My.Resources.Update_16x16)
#End Region

#End Region

      ' add to the main menu
      Menus.mnuAddRange(Menus.mnuGet(mc), New Crownwood.Magic.Menus.MenuCommand() {mcUpdatesUpdate, mcUpdatesUpgrade})

    Catch ex As Exception

      ' If either SetMenuMain call fails, the final mnuAddRange is skipped and neither command
      ' reaches mc.
      Routines.ShowError(ex, True, False, True)

    End Try

  End Sub

#End Region

#End Region

End Class
