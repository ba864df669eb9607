' Plain data containers for license checking, with no behaviour of their own.
' XMLMasterLicenseOnlineCheck maps an XML document whose MasterLicenseOnlineCheck element holds a
' list of Customer entries, each with GUID, Enabled and ValidUntil. MasterRequest carries only a
' customer GUID. MasterResponse returns the same customer values plus a found flag. LicenseCode
' gathers a license key with its customer, invoice and validity data, and owns lists of phone IDs
' and name-value parameters.
Namespace AutoprovLibs.v2017
	Public Class Structures

		Public Class MasterXLicenseCheck

			Public Class XMLMasterLicenseOnlineCheck
				''' <summary>
				''' The attribute fixes the element name, so renaming the property does not change
				''' the XML that XmlSerializer reads or writes.
				''' </summary>
				<Xml.Serialization.XmlElementAttribute("MasterLicenseOnlineCheck")>
				Public Property MasterLicenseOnlineCheck As xMasterLicenseOnlineCheck

				Public Class xMasterLicenseOnlineCheck
					''' <summary>
					''' With XmlArray and XmlArrayItem together, XmlSerializer expects one Customers
					''' wrapper element holding a Customer child for each list item.
					''' </summary>
					<Xml.Serialization.XmlArray("Customers")>
					<Xml.Serialization.XmlArrayItem("Customer")>
					Public Property Customers As List(Of xCustomer)

					Public Class xCustomer

						<Xml.Serialization.XmlElementAttribute("GUID")>
						Public Property GUID As String
						<Xml.Serialization.XmlElementAttribute("Enabled")>
						Public Property Enabled As Boolean
						<Xml.Serialization.XmlElementAttribute("ValidUntil")>
						Public Property ValidUntil As DateTime

					End Class
				End Class
			End Class

			<Serializable()>
			Public Class MasterRequest
				Public Property CustomerGUID As String
			End Class

			<Serializable()>
			Public Class MasterResponse
				''' <summary>
				''' When nothing is set, Enabled stays False and ValidUntil stays DateTime.MinValue.
				''' CustomerEntryFound therefore lets a caller tell a missing customer from one that
				''' exists but is disabled.
				''' </summary>
				Public Property CustomerEntryFound As Boolean
				Public Property CustomerGUID As String
				Public Property Enabled As Boolean
				Public Property ValidUntil As DateTime
			End Class
		End Class

		<Serializable()>
		Public Class LicenseCode
			Public Property GUID As String
			Public Property CustomerGUID As String
			Public Property ShopCustomerGUID As String
			Public Property ShopInvoiceGUID As String
			Public Property ShopArticleGUID As String
			Public Property CustomerNumber As String
			Public Property InvoiceNumber As String
			Public Property SchemeGUID As String
			Public Property BrandID As String
			Public Property RequestedOn As DateTime
			Public Property LicenseKey As String
			Public Property LicenseCounter As Integer
			Public Property Factor As Double
			Public Property IsActive As Boolean
			Public Property IsTestKey As Boolean
			Public Property LicenseDate As DateTime
			Public Property ValidUntil As DateTime
			Public Property Firstname As String
			Public Property Lastname As String
			Public Property Company As String
			Public Property CustomerNumber2 As String
			Public Property CreatedDate As DateTime
			Public Property ChangedDate As DateTime
			Public Property RoboTimeStamp As DateTime

			''' <summary>
			''' Both lists are created with New, so a freshly built LicenseCode never holds Nothing
			''' here and items can be added at once.
			''' </summary>
			Public Property LicenseCodePhoneIds As New List(Of LicenseCodePhoneId)
			Public Property LicenseCodeParams As New List(Of LicenseCodeParam)

		End Class

		<Serializable()>
		Public Class LicenseCodePhoneId
			Public Property GUID As String
			Public Property LicenseKey As String
			Public Property PhoneId As String
			Public Property MD5 As String
			Public Property PhoneStatus As Integer
			Public Property SoftwareVersion As String
			Public Property LocalIP As String
			Public Property WinUser As String
			Public Property LastVersionUpdate As DateTime
			Public Property CreatedDate As DateTime
			Public Property RoboTimeStamp As DateTime
		End Class

		<Serializable()>
		Public Class LicenseCodeParams
			Public Property GUID As String
			Public Property LicenseCodeGUID As String
			Public Property Params As String
			Public Property CreatedDate As DateTime
			Public Property RoboTimeStamp As DateTime
		End Class
		''' <summary>
		''' Holds one name-value pair. LicenseCodeParams, by contrast, keeps its parameters as a
		''' single Params string tied to a license code through LicenseCodeGUID.
		''' </summary>
		Public Class LicenseCodeParam
			Public Property Name As String
			Public Property Value As String
		End Class

		<Serializable()>
		Public Class LicenseCheckYoda
			Public Property GUID As String
			Public Property SchemeGUID As String
			Public Property LicenseKey As String
			Public Property LICID As String
			Public Property PreviousLICID As String
			Public Property ValidationDone As Boolean
			Public Property PhoneStatus As Integer
			Public Property ValidateStatus As Integer
			Public Property UnregReason As Integer
			Public Property StrDecrypted As Boolean
			Public Property VersionID As String
			Public Property LocalIP As String
			Public Property WinUser As String
			Public Property User As String
			Public Property CreatedDate As DateTime
			Public Property RoboTimeStamp As DateTime
		End Class
	End Class

End Namespace
