' Licensing helper that supplies support details for a license. It turns off the serial number and
' turns on support info. It builds that info from the application's product name and from
' whichever of four contact details the license holds.
Imports Xheo.Licensing

Public Class EspressoLicenseHelper
	Inherits LicenseHelper


	Overrides ReadOnly Property ProvidesSerialNumber() As Boolean
		Get
			Return False
		End Get
	End Property

	Overrides ReadOnly Property ProvidesSupportInfo() As Boolean
		Get
			Return True
		End Get
	End Property

	Overrides Function GetSupportInfo(ByVal license As ExtendedLicense) As SupportInfo

		Dim result As New SupportInfo

		result.IncludeAssemblies = False
		result.IncludeDetails = True
		result.IncludeSystemInfo = True

		result.ShowWindow = True

		result.Product = Application.ProductName
		Dim detail As String
		' Details whose values are empty are skipped. Names are lower-cased with a fixed culture,
		' so "Company" and "COMPANY" both fill Company, and unrecognised names are ignored.
		For Each detail In license.GetDetailNames()
			If license.GetDetailValue(detail).Length > 0 Then
				Select Case detail.ToLower(New System.Globalization.CultureInfo("en-US", False))
					Case "company"
						result.Company = license.GetDetailValue(detail)
					Case "phone"
						result.Phone = license.GetDetailValue(detail)
					Case "email"
						result.Email = license.GetDetailValue(detail)
					Case "url"
						result.Url = license.GetDetailValue(detail)
				End Select
			End If
		Next
		Return result
	End Function

End Class
