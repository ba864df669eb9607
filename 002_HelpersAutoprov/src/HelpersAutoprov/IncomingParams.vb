Imports System.Web
Imports System.Collections.Specialized
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2017.Cloud
Imports AutoprovLibs.v2017.Cloud.Enums

Imports HelpersAutoprov.HelpersNinjaTools
Imports HelpersObnorelPublic
Imports AutoprovLibs


Namespace HelpersAutoprov
Public Class IncomingParams

#Region "poll params"
	Public Class Poll

		Public Enum ExceptionCode
			empty_scheme_guid = 2013										'2013; Missing brand id.
			profile_not_found = 2021										'2021;Profile not found; Profile with defined ID was not found.
			profile_has_no_brand_id_defined = 2211							'2211;Empty schema (BrandID) in profile; Defined profile does not contain schema (BrandID).
			profile_defined_brand_id_is_0 = 2213							'2213;Default schema (BrandID) in profile; In the defined profile 0 is defined as brand id.
			profile_has_no_param_salt_defined = 2231						'2231;No param salt defined; Requested salt for brand does not exists.

			scheme_guid_not_defined_in_encrypted_data = 3465				'3465;Scheme id is not defined; Scheme id is not defined in encrypted data.
			brand_id_not_defined_in_encrypted_data = 3471					'3471;Brand id is not defined; Brand id is not defined in encrypted data.
			phone_id_not_defined_in_encrypted_data = 3482					'3482;Phone id is not defined; Phone id is not defined in encrypted data.

			scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581		'3581;Scheme id in qs does not match with encrypted data; Scheme id in qs does not match with encrypted data.
			brand_id_in_qs_does_not_match_with_encrypted_data = 3581		'3581;Brand id in qs does not match with encrypted data; Brand id in qs does not match with encrypted data.
		End Enum

		Public Class qsException
			Public Property ex As ExceptionCode
			Public Property exCode As Integer
			Public Property exMessage As String
		End Class
		Public Class qsParams
			Public Property SchemeGUID As String
			Public Property MachineID As String
			Public Property PrevMachineID As String
			Public Property LangCode As String

			Public Property AccountGUID As String
			Public Property LicenseKey As String
			Public Property ACSUsername As String
			Public Property ACSPassword As String

			Public Property AppVersion As String

			Public Property EncryptResponse As String
			Public Property IsDemo As String
		End Class

		Public SaltKey As String

		Public LICID As String
		Public LICID_Left As String
		Public LCID As Integer

		Public SchemeGUID As String
		Public AccountGUID As String
		Public LicenseKey As String
		Public SecureCrypt As Boolean
		Public IsDemo As Boolean

		Public ACSUsername As String
		Public ACSPassword As String

		Public Profile As Structures.AutoprovProfile

		Public IsWELBEVIOEngine As Boolean
		Public Property Exceptions As New List(Of qsException)

		Public Sub New(ByVal queryString As NameValueCollection, ByVal LicenseSaltKey As String)
			Dim r as RequestType = RequestType.NotSet
			[Enum].TryParse(queryString("requ"), r)

			If r = RequestType.Polling Then
				Dim qsData As String = queryString("data")
				Try
					qsData = AESCrypto.Decryption.String2String(Replace(qsData, " ", "+"), AES_Encryption_SDK_INTERN_KEY)
				Catch ex As System.Exception
					qsData = String.Empty

				End Try

				Dim q As qsParams = HelpersObnorelPublic.Data.QueryStringToObject(Of qsParams)(qsData, ";")

				If String.IsNullOrEmpty(q.SchemeGUID) Then Exceptions.Add(New qsException() With {.exCode = ExceptionCode.scheme_guid_not_defined_in_encrypted_data})
				If String.IsNullOrEmpty(q.MachineID) Then Exceptions.Add(New qsException() With {.exCode = ExceptionCode.phone_id_not_defined_in_encrypted_data})

				If Exceptions.Count = 0  Then
					Profile = Profiles.GetProfile(q.SchemeGUID)
				End If

				If Exceptions.Count = 0 Then
					SaltKey = AES_Encryption_SDK_INTERN_KEY

					LICID = q.MachineID
					LICID_Left = ""
					LCID = 1033
					SchemeGUID = q.SchemeGUID
					AccountGUID = q.AccountGUID
					LicenseKey = q.LicenseKey
					SecureCrypt = q.EncryptResponse = "1"
					IsDemo = q.IsDemo = "1"
					ACSUsername = q.ACSUsername
					ACSPassword = q.ACSPassword

					IsWELBEVIOEngine = True
				End If
			Else
				SaltKey = LicenseSaltKey

				LICID = queryString("lic")

				SchemeGUID = queryString("sch")
				AccountGUID = queryString("acc")
				LicenseKey = queryString("aid")
				LCID = 1033

				SecureCrypt = queryString("sc") = "1"
				IsDemo = queryString("isdemo") = "1"

				ACSUsername = queryString("acs_username")
				ACSPassword = queryString("acs_password")

				If IsNumeric(queryString("lcid")) Then LCID = CInt(queryString("lcid"))

				Dim brandParamSalts As List(Of AutoprovLibs.v2.Structures.BrandParamSalt) = CType(HttpContext.Current.Application("AppVarName_BrandParamSalts"), List(Of AutoprovLibs.v2.Structures.BrandParamSalt))
				Dim brandParamSalt As AutoprovLibs.v2.Structures.BrandParamSalt = brandParamSalts.Find(Function(x) x.SchemeGUID = SchemeGUID)

				If brandParamSalt IsNot Nothing Then SaltKey = brandParamSalt.SaltKey

				If LICID > "" Then
					If Not HelpersObnorelPublic.Common.CheckInput(LICID, HelpersObnorelPublic.Enums.CheckInputType.MD5) Then
						LICID = DecryptString(Replace(LICID, " ", "+"), SaltKey)
						If Not HelpersObnorelPublic.Common.CheckInput(LICID, HelpersObnorelPublic.Enums.CheckInputType.MD5) Then LICID = ""
					End If
					HelpersAutoprov.LICID.ParseLICID(LICID, LICID_Left)
				End If

				Profile = Profiles.GetProfile(SchemeGUID)
				LicenseKey = DecryptString(LicenseKey, SaltKey)
				LicenseKey = Replace(LicenseKey, "-", "")
				LicenseKey = Trim(LicenseKey)
			End If

			
		End Sub

	End Class
#End Region
#Region "AutoConfiguration params"
	Public Class AutoConfiguration

		Public Enum ExceptionCode
			empty_scheme_guid = 2013										'2013; Missing brand id.
			profile_not_found = 2021										'2021;Profile not found; Profile with defined ID was not found.
			profile_has_no_brand_id_defined = 2211							'2211;Empty schema (BrandID) in profile; Defined profile does not contain schema (BrandID).
			profile_defined_brand_id_is_0 = 2213							'2213;Default schema (BrandID) in profile; In the defined profile 0 is defined as brand id.
			profile_has_no_param_salt_defined = 2231						'2231;No param salt defined; Requested salt for brand does not exists.

			scheme_guid_not_defined_in_encrypted_data = 3465				'3465;Scheme id is not defined; Scheme id is not defined in encrypted data.
			brand_id_not_defined_in_encrypted_data = 3471					'3471;Brand id is not defined; Brand id is not defined in encrypted data.
			phone_id_not_defined_in_encrypted_data = 3482					'3482;Phone id is not defined; Phone id is not defined in encrypted data.

			scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581		'3581;Scheme id in qs does not match with encrypted data; Scheme id in qs does not match with encrypted data.
			brand_id_in_qs_does_not_match_with_encrypted_data = 3581		'3581;Brand id in qs does not match with encrypted data; Brand id in qs does not match with encrypted data.
		End Enum

		Public Class qsException
			Public Property ex As ExceptionCode
			Public Property exCode As Integer
			Public Property exMessage As String
		End Class
		Public Class qsParams
			Public Property SchemeGUID As String
			Public Property MachineID As String
			Public Property PrevMachineID As String
			Public Property LangCode As String
			Public Property SipUsername As String
			Public Property SipAuthUser As String
			Public Property SipDisplayName As String
			Public Property SipPassword As String
			Public Property InternalUsername As String
			Public Property InternalPassword As String
			Public Property LocalPCUsername As String
			Public Property WorkGroup As String
			Public Property DomainName As String
			Public Property IPAddress As String
			Public Property ComputerName As String
			Public Property ACSUsername As String
			Public Property ACSPassword As String
			Public Property AKTicketID As String
		End Class

		Public _reqID As String
		Public _reqLIC As String
		Public _reqPreviousLIC As String
		Public _reqLCID As String
		Public _reqUSER As String
		Public _reqAUTH As String
		Public _reqDISPLAY As String
		Public _reqPASSWORD As String
		Public _reqINTUSERNAME As String
		Public _reqINTPASSWORD As String
		Public _reqWINUSER As String
		Public _reqWORKGROUP As String
		Public _reqDOMAIN As String
		Public _reqCOMNAME As String
		Public _reqPCIP As String
		Public _reqACSUsername As String
		Public _reqACSPassword As String
		Public _reqAKTicketID

		Public IsWelbevioEngine As Boolean
		Public Property Exceptions As New List(Of qsException)

		Public Sub New(ByVal queryString As NameValueCollection)
			Dim r as RequestType = RequestType.NotSet
			[Enum].TryParse(queryString("requ"), r)
			If r = RequestType.AutoConfiguration Then
				Dim qsData As String = queryString("data")
				Try
					qsData = AESCrypto.Decryption.String2String(Replace(qsData, " ", "+"), AES_Encryption_SDK_INTERN_KEY)
				Catch ex As System.Exception
					qsData = String.Empty

				End Try

				Dim q As qsParams = HelpersObnorelPublic.Data.QueryStringToObject(Of qsParams)(qsData, ";")


				If String.IsNullOrEmpty(q.SchemeGUID) Then Exceptions.Add(New qsException() With {.exCode = ExceptionCode.scheme_guid_not_defined_in_encrypted_data})
				If String.IsNullOrEmpty(q.MachineID) Then Exceptions.Add(New qsException() With {.exCode = ExceptionCode.phone_id_not_defined_in_encrypted_data})

				If Exceptions.Count = 0 Then
					IsWelbevioEngine = True

					_reqID = q.SchemeGUID
					_reqLIC = q.MachineID
					_reqPreviousLIC = q.PrevMachineID
					_reqLCID = q.LangCode
					_reqUSER = q.SipUsername
					_reqAUTH = q.SipAuthUser
					_reqDISPLAY = q.SipDisplayName
					_reqPASSWORD = q.SipPassword
					_reqINTUSERNAME = q.InternalUsername
					_reqINTPASSWORD = q.InternalPassword
					_reqWINUSER = q.LocalPCUsername
					_reqWORKGROUP = q.WorkGroup
					_reqDOMAIN = q.DomainName
					_reqCOMNAME = q.ComputerName
					_reqPCIP = q.IPAddress
					_reqACSUsername = q.ACSUsername
					_reqACSPassword = q.ACSPassword
					_reqAKTicketID = q.AKTicketID
				End If
			Else
				_reqID = Replace(queryString("id"), " ", "+")																			' Scheme GUID
				_reqLIC = Replace(queryString("lic"), " ", "+")																			' Machine ID / LicID
				_reqPreviousLIC = Replace(queryString("prevlicid"), " ", "+")																' LicID history
				_reqLCID = Replace(queryString("lcid"), " ", "+")																		' Initial language id & active language id
				_reqUSER = Replace(queryString("user"), " ", "+")																		' SIP user
				_reqAUTH = Replace(queryString("auth"), " ", "+")																		' Authlogin
				_reqDISPLAY = Replace(queryString("display"), " ", "+")
				_reqPASSWORD = Replace(queryString("password"), " ", "+")
				_reqINTUSERNAME = Replace(queryString("intusername"), " ", "+")															' Internal username; we will collect; Password setter
				_reqINTPASSWORD = Replace(queryString("intpassword"), " ", "+")															' Internal password; we will collect; Password setter
				_reqWINUSER = Replace(queryString("winuser"), " ", "+")																	' pc_windows_username
				_reqWORKGROUP = Replace(queryString("workgroup"), " ", "+")																' pc_workgroup
				_reqDOMAIN = Replace(queryString("domain"), " ", "+")																	' pc_domain
				_reqCOMNAME = Replace(queryString("ComName"), " ", "+")																	' pc_computer_name
				_reqPCIP = Replace(queryString("PCIP"), " ", "+")
				_reqACSUsername = Replace(queryString("acsusername"), " ", "+")
				_reqACSPassword = Replace(queryString("acspassword"), " ", "+")
				_reqAKTicketID = Replace(queryString("akticketid"), " ", "+")
			End If
			
		End Sub

	End Class
#End Region

End Class
End Namespace
