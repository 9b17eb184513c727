''' <summary>
''' Shows an about dialog that fills the product, version, runtime and serial labels, then fills the
''' dealer and contact fields from the name/value pairs of a license. The license comes from the
''' License property if it is set before the form loads. Otherwise GetLicense searches the startup
''' folder for a matching license pack. Mode, also set before loading, chooses which keys are read
''' and which buttons and links are enabled. Clicked links pass their link data to the shell, and
''' the two report buttons open a shared report form with license metadata.
''' </summary>
Public Class About

#Region "   Declarations"
	Friend _extendedLicense As Xheo.Licensing.ExtendedLicense
	''' <summary>
	''' Defaults to 0, so the dialog runs in Support mode unless Mode is set before loading.
	''' </summary>
	Friend _mode As AboutModes
#End Region

#Region "   PublicEnums"
	Public Enum AboutModes
		Support = 0
		Supplies = 1
	End Enum
#End Region

#Region "   Constructor"

	Public Sub New()
		InitializeComponent()
	End Sub

#End Region

#Region "   Properties"

	Public WriteOnly Property License() As Xheo.Licensing.ExtendedLicense
		Set(ByVal Value As Xheo.Licensing.ExtendedLicense)
			Me._extendedLicense = Value
		End Set
	End Property

	Public Property Mode() As About.AboutModes
		Get
			Return Me._mode
		End Get
		Set(ByVal Value As About.AboutModes)
			Me._mode = Value
		End Set
	End Property

#End Region

#Region "   Methods"

	''' <summary>
	''' Takes the first license from the first startup-folder file whose name equals the name built
	''' from EspressoForm's assembly name. A file that fails to load as a pack is skipped silently,
	''' so later files are still tried. A failure to list the folder is written to the trace.
	''' Nothing is returned when no license is found.
	''' </summary>
	Private Function GetLicense() As Xheo.Licensing.ExtendedLicense
		Dim sFile As String
		Dim oLicensePack As Xheo.Licensing.ExtendedLicensePack
		Dim i As Integer
		Try
			For Each sFile In System.IO.Directory.GetFiles(Application.StartupPath, "")
				If New System.IO.FileInfo(sFile).Name = GetType(EspressoForm).Assembly.GetName().Name & "" Then
					Try
						oLicensePack = New Xheo.Licensing.ExtendedLicensePack(sFile)
						' The loop returns on its first pass, so only index 0 is used; an empty
						' pack falls through to the next file.
						For i = 0 To oLicensePack.Count - 1
							Return oLicensePack(i)
						Next
					Catch ex As Exception
					End Try
				End If
			Next
		Catch ex As Exception
			Trace.WriteLine(Routines.BuildErrorReport(ex, True, False))
		End Try
		Return Nothing
	End Function

#End Region

#Region "   EventHandlers"

#Region "Public"

	''' <summary>
	''' The defaults are set first, so the dialog still shows the product and version when no
	''' license is found and the method returns early.
	''' </summary>
	Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		Dim lic As Xheo.Licensing.ExtendedLicense, sKey As String
		Dim gSupportExpiration As Date

		Me.TitleLabel.Text = Application.ProductName
		Me.VersionLabel.Text = "common.version" & Application.ProductVersion.ToString
		Me.FrameworkVersionLabel.Text = "help.requiresversion" & Environment.Version.ToString

		Me.LogoPictureBox.Image = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("eId.gif"))
		Me.Icon = New System.Drawing.Icon(Me.GetType().Assembly.GetManifestResourceStream("eId.ico"))

		Me.EspressoIdLink.Text = "www.vendor.example"
		Me.EspressoIdLink.Links.Add(0, Len(Me.EspressoIdLink.Text), "" & Me.EspressoIdLink.Text)

		Me.DealerNameLabel.Text = ""
		Me.PhoneLabel.Text = ""
		Me.ContactLabel.Text = ""

		Me.EmailLink.Enabled = False
		Me.UrlLink.Enabled = False
		Me.UserReportButton.Enabled = True
		Me.SuggestFeatureButton.Enabled = True

		' A license given through the property wins over the disk search; with neither, the dealer
		' section keeps its blank defaults.
		If _extendedLicense Is Nothing Then
			lic = Me.GetLicense()
			If (lic Is Nothing) Then
				Return
			End If
		Else
			lic = _extendedLicense
		End If

		Me.SerialNumberLabel.Text = "help.serialnumber" & lic.SerialNumber


		' For licenses that are not activated, the "gdls" value is parsed as an en-US date assumed
		' to be UTC and compared with the current UTC time. A date before now gives the expired
		' text followed by that date in local short form. If parsing fails, the label is left
		' unchanged.
		If Not (lic.IsActivated) Then
			If Date.TryParse(lic.Values("gdls"), New System.Globalization.CultureInfo("en-US", False), Globalization.DateTimeStyles.AssumeUniversal, gSupportExpiration) Then
				If Date.Compare(Date.UtcNow, gSupportExpiration) > 0 Then
					Me.SupportExpirationLabel.Text = "about.supportexpired"
				Else : Me.SupportExpirationLabel.Text = "about.supportexpiration"
				End If
				With Me.SupportExpirationLabel
					.Text = .Text & gSupportExpiration.ToLocalTime.ToShortDateString
				End With
			End If
		Else
			Me.SupportExpirationLabel.Text = "about.activated"
		End If

		' Each branch resets the labels and enabled states, so the mode, not the defaults above,
		' decides the final layout.
		Select Case Mode
			Case AboutModes.Support
				Me.Text = Application.ProductName & "about.title.esupport"
				Me.DealerGroupBox.Text = "about.dealer"
				Me.DealerNameLabel.Text = "about.awaitingreg"
				Me.PhoneLabel.Text = "about.awaitingreg"
				Me.ContactLabel.Text = ""
				Me.EmailLink.Enabled = False
				Me.UserReportButton.Enabled = True
				Me.SuggestFeatureButton.Enabled = True
				Me.UrlLink.Enabled = False

				Dim sKeys() As String, si As Integer
				sKeys = lic.Values.AllKeys
				For si = 0 To sKeys.Length - 1
					sKey = sKeys(si)
					' Keys are matched case-insensitively and empty values are skipped, so the
					' awaiting-registration placeholders stay until a value replaces them.
					If Len(lic.Values(sKey)) > 0 Then
						Select Case LCase(sKey)
							Case "dealername"
								Me.DealerNameLabel.Text = lic.Values(sKey)

							Case "dealerphone"
								Me.PhoneLabel.Text = lic.Values(sKey)

							Case "contactemail"
								Me.ContactLabel.Text = lic.Values(sKey)

							Case "userreportemail"

							Case "dealeremail"
								Me.UrlLink.Links.Add(0, Len(Me.UrlLink.Text), "" & lic.Values(sKey))
								Me.UrlLink.Enabled = True

						End Select
					End If
				Next

				' Without a dealer email, an empty link is added and enabled; the click handler
				' then does nothing because its data is empty.
				If Me.UrlLink.Links.Count = 0 Then
					Me.UrlLink.Links.Add(0, Len(Me.UrlLink.Text), "")
					Me.UrlLink.Enabled = True
				End If

			Case AboutModes.Supplies
				Me.Text = Application.ProductName & "about.title.eforms"
				Me.DealerGroupBox.Text = "about.dealer"
				Me.DealerNameLabel.Text = ""
				Me.PhoneLabel.Text = ""
				Me.ContactLabel.Text = ""
				Me.EmailLink.Enabled = False
				Me.UserReportButton.Enabled = False
				Me.SuggestFeatureButton.Enabled = False
				Me.UrlLink.Enabled = False

				' In Supplies mode the report buttons stay disabled, and the email link's data
				' combines the support email value with the product name.
				For Each sKey In lic.Values.AllKeys
					If Len(lic.Values(sKey)) > 0 Then
						Select Case LCase(sKey)
							Case "dealerlicensee"
								Me.DealerNameLabel.Text = lic.Values(sKey)

							Case "supportphone"
								Me.PhoneLabel.Text = lic.Values(sKey)

							Case ""
								Me.ContactLabel.Text = lic.Values(sKey)

							Case "supportemail"
								Me.EmailLink.Links.Add(0, Len(Me.EmailLink.Text), "" & lic.Values(sKey) & "" & Application.ProductName & "")
								Me.EmailLink.Enabled = True

							Case "eformspurchaseuri"
								Me.UrlLink.Links.Add(0, Len(Me.UrlLink.Text), "" & lic.Values(sKey))
								Me.UrlLink.Enabled = True

						End Select
					End If
				Next

		End Select
	End Sub

	Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseButton.Click
		Me.Close()
	End Sub

	Private Sub btnUserReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UserReportButton.Click
		' Opens the shared report form as a bug report, owned by this dialog.
		Routines.ShowReportForm(ReportBug.ReportTypes.BugReport, _extendedLicense.MetaValues(""), False, Me)
	End Sub

	Private Sub btnSuggestFeature_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SuggestFeatureButton.Click
		Routines.ShowReportForm(ReportBug.ReportTypes.FeatureSuggestion, _extendedLicense.MetaValues(""), False, Me)
	End Sub

#End Region

#Region "Private"

	''' <summary>
	''' One handler serves all three link labels. It marks the clicked link as visited and starts
	''' explorer with the link data only when that data is non-empty. Any error is shown in a
	''' message box.
	''' </summary>
	Private Sub llContact_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles UrlLink.LinkClicked, EmailLink.LinkClicked, EspressoIdLink.LinkClicked
		Dim ll As LinkLabel
		Dim p As Process
		Dim ex As Exception
		Try
			ll = CType(sender, LinkLabel)
			ll.Links(ll.Links.IndexOf(e.Link)).Visited = True

			If e.Link.LinkData IsNot Nothing AndAlso Len(e.Link.LinkData.ToString) > 0 Then
				p = New Process()
				p.StartInfo.FileName = "explorer"
				p.StartInfo.Arguments = "" & e.Link.LinkData.ToString
				p.StartInfo.UseShellExecute = True
				p.Start()
			End If
		Catch ex
			MsgBox(ex.Message)
		End Try
	End Sub

#End Region

#End Region

End Class
