Imports AutoprovLibs
Imports AutoprovLibs.v2
Imports HelpersAutoprov.HelpersNinjaTools
Imports HelpersObnorelPublic.Crypt.MD5
Imports System.Xml
Imports System.Net
Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports System.Web
Imports System.Array
Imports AutoprovLibs.v1
Imports HelpersAutoprov.XLicense
Imports AutoprovLibs.v2.Structures
Imports HelpersObnorelPublic.XML.XmlBuilder
Imports HelpersObnorelPublic.XML
Imports AutoprovLibs.v2.Enums
Imports Common = HelpersObnorelPublic.Common
Imports DB = AutoprovLibs.v2.Structures.DB
Imports Queries = AutoprovLibs.v2.Queries
Imports Queries2 = HelpersAutoprov.Queries.Queries2

Friend Class API_v_1_8
   ''' <summary>
   ''' Keys that can appear in the decrypted "name=value;..." payload of ResponseUnregisterPhoneID.
   ''' GetQsParamValue compares each lowercased key with these member names as text, so the names
   ''' must stay lowercase: a member spelled "Aid" would never match.
   ''' </summary>
   Private Enum qsParamName
      aid
      licid
      computerid
      lcid
      tagstr
      vid
      winusr
      localip
      user
   End Enum

#Region "XmlResponseError"
   ''' <summary>
   ''' Scans the split pairs and returns the value of the pair whose key equals the enum name,
   ''' ignoring case in the key. It returns "" when nothing matches. Pairs without "=" or with
   ''' nothing after the split are skipped. If a key repeats, the last one wins because the loop
   ''' keeps going after a match. Example: {"aid=K1", "LICID=P7"} with licid returns "P7". Only the
   ''' text between the first and second "=" is kept, so "aid=a=b" returns "a".
   ''' </summary>
   Private Shared Function GetQsParamValue(strParams() As String, qsParam As qsParamName) As String
      GetQsParamValue = ""

      For Each param In strParams
         ' The check `param > ""` is an ordinal string comparison, so it is True for any non-empty
         ' element and skips empty ones left by trailing ";" separators.
         If param > "" AndAlso param.IndexOf("=") > -1 Then
            Dim q_s = Split(param, "=")
            If q_s.Length > 1 Then
               If q_s(0).ToLower = System.Enum.GetName(GetType(qsParamName), qsParam) Then
                  GetQsParamValue = q_s(1)
               End If
            End If
         End If
      Next
   End Function

   ''' <summary>
   ''' Gatekeeper called by every public response before any data is touched. It writes its own XML
   ''' error and returns False, so callers just exit. With mustSetLicenseKey the scheme is taken
   ''' from the license record and the schemeGUID argument is overwritten. Otherwise the supplied
   ''' schemeGUID is used as is. The caller's remote address must then equal one of the IPs
   ''' configured for that scheme's API restrictions, or one of the addresses a configured host name
   ''' resolves to.
   ''' </summary>
   Private Shared Function IsAllowedToUseThisService(licenseKey As String, mustSetLicenseKey As Boolean, schemeGUID As String, mustSetSchemeGUID As Boolean) As Boolean
      Dim ret As Boolean = False
      '-----------------------------------------
      Dim _request As HttpRequest = HttpContext.Current.Request
      ' REMOTE_ADDR is the direct peer of the connection, compared as plain text against each
      ' configured entry, so any textual difference in the address prevents a match.
      Dim _remoteAddr As String = _request.ServerVariables("REMOTE_ADDR")
      '-----------------------------------------
      Dim apiIpRestrictions As List(Of DB.ninja_keys_license_API_IP_restrictions)
      '-----------------------------------------
      If mustSetLicenseKey And String.IsNullOrEmpty(licenseKey) Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "Empty license key")
         Return False
      End If
      If mustSetSchemeGUID And String.IsNullOrEmpty(schemeGUID) Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_scheme_guid, "Empty Scheme GUID")
         Return False
      End If
      '-----------------------------------------
      If mustSetLicenseKey Then
         ' The key lookup serves two purposes: it proves the key exists (an empty LicenseKey on
         ' the result means not found) and it supplies the scheme whose IP list applies.
         Dim NinjaAutoprovKey As New v1.KeysLicense.Autoprovisioning
         Dim LicKey As v1.KeysLicense.Autoprovisioning.JugglerKey = NinjaAutoprovKey.GetJugglerKey(licenseKey, "", "", "")
         If LicKey.LicenseKey = "" Then
            XmlResponseError(705, "License key not found")
            Return False
         End If
         schemeGUID = LicKey.SchemeGUID
      End If
      '-----------------------------------------
      apiIpRestrictions = Queries.Licensing.Get_API_IP_Restrictions(False, schemeGUID)
      '-----------------------------------------


      For Each item In apiIpRestrictions
         ' Exit For leaves only this inner loop, so scanning continues with the next restriction
         ' row. ret stays True once set, so the result is unaffected.
         For Each ip_byStr In item.IPs
            If Not IsNumeric(Replace(ip_byStr, ".", "")) Then
               '--------------------------
               Dim ips As IPAddress() = Dns.GetHostAddresses(ip_byStr)
               For Each ip In ips
                  If ip.ToString() = _remoteAddr Then
                     ret = True
                     Exit For
                  End If
               Next
               '--------------------------
            Else
               If ip_byStr = _remoteAddr Then
                  ret = True
                  Exit For
               End If
            End If
         Next
      Next

      ' The error text echoes the caller's address, so the rejected client can see which IP has to
      ' be added to the scheme's list.
      If Not ret Then
         XmlResponseError(Global.services.ResponseErrorType.You_are_not_allowed_to_use_this_service, String.Format("Not allowed to use this service. IP ""{0}"" not authorized!", _remoteAddr))
      End If
      Return ret
   End Function

   ''' <summary>
   ''' Builds the common error envelope shared by all responses: Errors with TimeStamp, RequestType,
   ''' ErrorCode and ErrorString, written straight to the page. Callers exit right after calling it
   ''' so that no second document is written. Some callers pass raw codes such as 701, 705 or 709
   ''' instead of ResponseErrorType members.
   ''' </summary>
   Private Shared Sub XmlResponseError(errorCode As Integer, errorString As String)
      Dim request_type As String = ""
      '-----------------------------------------
      Dim _request As HttpRequest = HttpContext.Current.Request
      ' RequestType is the value of the first query-string parameter, not its name. It is left
      ' empty when the request has no query string.
      If _request.QueryString.Count > 0 Then
         request_type = _request.QueryString.Item(0)
      End If
      '-----------------------------------------
      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      ' Index 1 of the document's child nodes is used as the parent of the top-level element, as
      ' in every response builder below.
      Dim _ErrList = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "Errors", "")
      XmlBuilder.XmlAppendNode(_xmlDoc, _ErrList, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
      XmlBuilder.XmlAppendNode(_xmlDoc, _ErrList, "RequestType", request_type)
      XmlBuilder.XmlAppendNode(_xmlDoc, _ErrList, "ErrorCode", errorCode)
      XmlBuilder.XmlAppendNode(_xmlDoc, _ErrList, "ErrorString", errorString)
      '--------------------------------------------------------------
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub
#End Region


   ''' <summary>
   ''' Answers a phone's request to prepare activation. It checks the caller and inputs, asks the
   ''' licensing store for the key's state for this PhoneID/OfficeID and validates the scheme's
   ''' profile. It then returns the plain license summary plus a Data element. Data holds an
   ''' encrypted block that only a client knowing the brand partner ID, the salt and the same
   ''' sessionid can decrypt.
   ''' </summary>
   Friend Shared Sub ResponseActivatePreparingLicense(licLicensing As LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim sessionid As String = _request.QueryString.Item("sessionid")
      ' The "aid" value is passed through GetClearCode before any use, so all checks and queries
      ' see the converted key, not the raw query-string text.
      Dim LicenseKey As String = v1.JugglerLicenser.GetClearCode(_request.QueryString.Item("aid"))
      Dim PhoneID As String = _request.QueryString.Item("licid")
      Dim OfficeID As String = _request.QueryString.Item("oid")
      If Not IsAllowedToUseThisService(LicenseKey, True, "", False) Then
         Exit Sub
      End If
      '-----------------------------------------
      If LicenseKey = "" Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "License key ""aid"" is empty")
         Exit Sub
      End If
      '-----------------------------------------
      If PhoneID = "" Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_phone_id, "Phone ID ""licid"" is empty")
         Exit Sub
      End If
      '-----------------------------------------
      Dim paOut As API_Licensing.ResponseObjects.ActivatePreparingLicense
      ' The result carries both the license figures and the SchemeGUID, which drives the profile
      ' and parameter lookups below.
      paOut = Queries2.NinjaLicensing.ActivatePreparingLicense(LicenseKey, PhoneID, OfficeID)
      '----------------------------------------- 28.11.2018
      Dim autoprovProfile As Structures.AutoprovProfile = Profiles.GetProfile(paOut.SchemeGUID)
      ' A missing profile, missing scheme or scheme without GUID all give the same ProfileNotFound
      ' error. The OrElse order keeps later members from being read on Nothing.
      If autoprovProfile Is Nothing OrElse autoprovProfile.Scheme Is Nothing OrElse autoprovProfile.Scheme.GUID = "" Then
         XmlResponseError(Global.services.ResponseErrorType.ProfileNotFound, "Profile not found")
         Exit Sub
      End If
      ' A validUntil in year 1899 or earlier counts as "no expiry date", so only real dates in the
      ' past give error 709. Example: a date one day before Today is rejected, while a 1899 value
      ' passes.
      If autoprovProfile.Scheme.validUntil.Year > 1899 And autoprovProfile.Scheme.validUntil < Today Then
         XmlResponseError(709, "Profile expired")
         Exit Sub
      End If
      '-----------------------------------------
      Dim phoneParam_SetCreatedFieldNow As Boolean
      ' The flag is True only when the parameter's value is exactly "1". Any other value, or an
      ' absent parameter, keeps the stored license date in CreatedAt.
      phoneParam_SetCreatedFieldNow = "1" = PhoneParams.GetAprParamValue(autoprovProfile.AprParams, "\CompilerValue\License\SetLicCreatedAtAlwaysToNOW")
      '-----------------------------------------
      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      Dim _LicDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "PreparingActivateLicense", "")
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseKey", LicenseKey)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LICID", PhoneID)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseCount", paOut.LicenseCount)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "RegisteredItems", paOut.RegisteredItems)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseStatus", paOut.LicenseStatus)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseStatusStr", System.Enum.GetName(GetType(LicenseStatus), paOut.LicenseStatus))
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "Registered", paOut.Registered.ToString)
      '------------------------------------------
      Dim dataInfo As New Text.StringBuilder
      dataInfo.Append("<TimeBomb value=""1899-12-31-T-00-00-00""/>")
      dataInfo.AppendFormat("<SessionID value=""{0}""/>", sessionid)
      ' ActivateLicense and IsDemoVersion are always opposite: a registered result gives 1/0, an
      ' unregistered result gives 0/1.
      dataInfo.AppendFormat("<ActivateLicense value=""{0}""/>", IIf(paOut.Registered, 1, 0))
      dataInfo.AppendFormat("<IsDemoVersion value=""{0}""/>", IIf(paOut.Registered, 0, 1))
      dataInfo.AppendFormat("<ActivationID value=""{0}""/>", LicenseKey)
      dataInfo.AppendFormat("<CustomerNumber value=""{0}""/>", paOut.CustomerNumber)
      ' IIf evaluates both branches and returns Object. The format pattern is applied to whichever
      ' date was chosen.
      dataInfo.AppendFormat("<CreatedAt value=""{0:yyyy-MM-dd-T-HH-mm-ss}""/>", IIf(phoneParam_SetCreatedFieldNow, Now, paOut.LicenseDate))
      '------------------------------------------
      Dim schemeBySchemeGUID As DB.Scheme
      ' The scheme is reloaded by the GUID from the licensing result, and its CompilerValue
      ' parameters are read to get the branding values used to derive the key.
      schemeBySchemeGUID = Queries.Scheme.GetScheme(paOut.SchemeGUID, False, False)
      Dim strParams = Queries.Params.GetParams(schemeBySchemeGUID.GUID, "", AutoprovConsts.ParamsTypes.CompilerValue, -1)
      Dim libParam As New libParams(strParams)

      Dim brand_PartnerID As String = libParams.GetParamValue(libParam.AprParams, "\Brand\PartnerID")
      Dim brand_ParamSalt As String = libParams.GetParamValue(libParam.AprParams, "\WebApp\ParamSalt")
      ' The AES key is the MD5 hash string of partner ID + sessionid + salt, and the IV is the
      ' first 16 characters of the MD5 hash string of sessionid. Both sides need the same three
      ' inputs, so a different sessionid, partner ID or salt makes Data undecryptable for the
      ' client.
      Dim key1 As String = MD5Hash(brand_PartnerID & sessionid & brand_ParamSalt, MD5Format.md5H32)
      Dim iv1 As String = MD5Hash(sessionid, MD5Format.md5H32).Substring(0, 16)
      Dim aes As New Crypt.AES(key1, iv1, 256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
      Dim data As String = aes.EncryptData(dataInfo.ToString)
      ' Data is appended beside PreparingActivateLicense under the root, not inside it.
      XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "Data", data)
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub

   ''' <summary>
   ''' Activates the license for the given key after the caller and key checks, and reports the
   ''' Boolean store result. A False result still produces a normal (non-error) response.
   ''' </summary>
   Friend Shared Sub ResponseActivateLicense(licLicensing As HelpersAutoprov.XLicense.LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim LicenseKey As String = v1.JugglerLicenser.GetClearCode(_request.QueryString.Item("aid"))
      If Not IsAllowedToUseThisService(LicenseKey, True, "", False) Then
         Exit Sub
      End If
      '-----------------------------------------
      If LicenseKey = "" Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "License key ""aid"" is empty")
         Exit Sub
      End If
      '-----------------------------------------
      Dim ActivateLicense As Boolean = Queries2.NinjaLicensing.ActivateLicense(LicenseKey)
      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      Dim _LicDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "ActivateLicense", "")
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseKey", LicenseKey)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "ActivateLicense", ActivateLicense.ToString)
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub


   ''' <summary>
   ''' Same flow as ResponseActivateLicense but deactivates. The wrapper element is named
   ''' "DesactivateLicense" while its result child is "DeactivateLicense", and clients read these
   ''' names as they stand.
   ''' </summary>
   Friend Shared Sub ResponseDeactivateLicense(licLicensing As HelpersAutoprov.XLicense.LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim LicenseKey As String = v1.JugglerLicenser.GetClearCode(_request.QueryString.Item("aid"))
      If Not IsAllowedToUseThisService(LicenseKey, True, "", False) Then
         Exit Sub
      End If
      '-----------------------------------------
      If LicenseKey = "" Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "License key ""aid"" is empty")
         Exit Sub
      End If
      '-----------------------------------------
      Dim DeactivateLicense As Boolean
      DeactivateLicense = Queries2.NinjaLicensing.DeactivateLicense(LicenseKey)
      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      Dim _LicDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "DesactivateLicense", "")
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseKey", LicenseKey)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "DeactivateLicense", DeactivateLicense.ToString)
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub

   ''' <summary>
   ''' Unregisters the phones of the given license key and reports the store's Boolean result under
   ''' UnregisterPhones. The log entry that ResponseUnregisterPhoneID writes is not added here.
   ''' </summary>
   Friend Shared Sub ResponseUnregisterLicense(licLicensing As HelpersAutoprov.XLicense.LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim LicenseKey As String = v1.JugglerLicenser.GetClearCode(_request.QueryString.Item("aid"))
      If Not IsAllowedToUseThisService(LicenseKey, True, "", False) Then
         Exit Sub
      End If
      '-----------------------------------------
      If LicenseKey = "" Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "License key ""aid"" is empty")
         Exit Sub
      End If

      '-----------------------------------------
      Dim UnregisterPhones As Boolean
      UnregisterPhones = Queries2.NinjaLicensing.UnregisterPhones(LicenseKey)
      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      Dim _LicDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "UnregisterLicense", "")
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseKey", LicenseKey)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "UnregisterPhones", UnregisterPhones.ToString)
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub

   ''' <summary>
   ''' Unregisters one phone from a license. The key and phone either come encrypted in "str"
   ''' (decrypted with the sessionid) or as plain "aid"/"licid" parameters. Only the encrypted form
   ''' fills LICID. The IP check runs after the input is decoded, so it always sees the cleared key.
   ''' </summary>
   Friend Shared Sub ResponseUnregisterPhoneID(licLicensing As HelpersAutoprov.XLicense.LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim str As String = _request.QueryString.Item("str")
      Dim sessionid As String = _request.QueryString.Item("sessionid")
      '-----------------------------------------
      Dim LicenseKey As String
      Dim PhoneID As String
      Dim LICID As String
      '-----------------------------------------
      LicenseKey = _request.QueryString.Item("aid")
      PhoneID = _request.QueryString.Item("licid")
      LICID = ""
      '-----------------------------------------
      If str > "" And sessionid > "" Then
         ' URL decoding of the query string turns "+" into spaces, so they are put back before
         ' decryption.
         str = Replace(str, " ", "+")
         Dim sPlain As String = DecryptString(str, sessionid)
         ' The plain text is expected as "aid=...;licid=..." pairs. Keys that are missing yield ""
         ' through GetQsParamValue.
         Dim s() = Split(sPlain, ";")

         LicenseKey = GetQsParamValue(s, qsParamName.aid)
         PhoneID = GetQsParamValue(s, qsParamName.licid)
         ' LICID is handed to ParseLICID together with PhoneID. In the plain-parameter branch
         ' LICID stays empty.
         HelpersAutoprov.LICID.ParseLICID(PhoneID, LICID)
      Else
         If LicenseKey = "" Then
            XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "License key ""aid"" is empty")
            Exit Sub
         End If
         '-----------------------------------------
         If PhoneID = "" Then
            XmlResponseError(Global.services.ResponseErrorType.Empty_phone_id, "Phone ID ""licid"" is empty")
            Exit Sub
         End If
      End If
      '-----------------------------------------
      LicenseKey = v1.JugglerLicenser.GetClearCode(LicenseKey)
      If Not IsAllowedToUseThisService(LicenseKey, True, "", False) Then
         Exit Sub
      End If
      Dim UnregisterPhone As Boolean
      UnregisterPhone = Queries2.NinjaLicensing.UnregisterPhone(LicenseKey, PhoneID, LICID)
      ' A log row is written only for a successful unregistration, with the api_unreg reason, so
      ' failed attempts leave no license log trace.
      If UnregisterPhone Then
         Queries2.NinjaLicensing.AddLicenseLog(LicenseKey, PhoneID, "", HelpersAutoprov.Enums.PhoneStatus.Unregistered, HelpersAutoprov.Enums.RegUnregReason.api_unreg)
      End If


      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      ' The wrapper name equals the one used by ResponseUnregisterLicense. The PhoneID and
      ' UnregisterPhone children are what set this response apart.
      Dim _LicDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "UnregisterLicense", "")
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseKey", LicenseKey)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "PhoneID", PhoneID)
      XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "UnregisterPhone", UnregisterPhone.ToString)
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub

   ''' <summary>
   ''' Lists one license key's state and its phones as attributes. The license was already found by
   ''' IsAllowedToUseThisService, so the repeated GetJugglerKey lookup is expected to succeed for
   ''' the same key.
   ''' </summary>
   Friend Shared Sub ResponseLicensePhoneIdList(licLicensing As HelpersAutoprov.XLicense.LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim LicenseKey As String = v1.JugglerLicenser.GetClearCode(_request.QueryString.Item("aid"))
      If Not IsAllowedToUseThisService(LicenseKey, True, "", False) Then
         Exit Sub
      End If
      '-----------------------------------------
      If LicenseKey = "" Then
         XmlResponseError(Global.services.ResponseErrorType.Empty_license_key, "License key ""aid"" is empty")
         Exit Sub
      End If
      '-----------------------------------------
      Dim NinjaAutoprovKey As New v1.KeysLicense.Autoprovisioning
      Dim LicKey As v1.KeysLicense.Autoprovisioning.JugglerKey = NinjaAutoprovKey.GetJugglerKey(LicenseKey, "", "", "")
      '-----------------------------------------
      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      Dim _lic_nodeAttributes As New List(Of XmlNodeAttribute)
      With _lic_nodeAttributes
         .Add(New XmlNodeAttribute("LicenseKey", LicenseKey))
         .Add(New XmlNodeAttribute("IsActive", LicKey.IsActive))
         .Add(New XmlNodeAttribute("LicenseCounter", LicKey.LicenseCounter))
         .Add(New XmlNodeAttribute("LicenseDate", LicKey.LicenseDate))
         .Add(New XmlNodeAttribute("Deleted", LicKey.Deleted))
         ' A DeletedDate in year 1899 marks "not deleted" and is sent as an empty attribute. Any
         ' other value is formatted through MySqlDate.
         .Add(New XmlNodeAttribute("DeletedDate", IIf(LicKey.DeletedDate.Year = 1899, "", Common.MySqlDate(LicKey.DeletedDate, True))))
      End With
      Dim _lpsDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "LicensePhones", _lic_nodeAttributes, "")
      '-----------------------------------------
      For Each lkpid In LicKey.PhoneIDs
         Dim _lp_nodeAttributes As New List(Of XmlNodeAttribute)
         _lp_nodeAttributes.Add(New XmlNodeAttribute("PhoneID", lkpid.PhoneId))
         '-----------------------------------
         _lp_nodeAttributes.Add(New XmlNodeAttribute("PhoneStatus", System.Enum.GetName(GetType(HelpersAutoprov.Enums.PhoneStatus), lkpid.PhoneStatus)))
         _lp_nodeAttributes.Add(New XmlNodeAttribute("PhoneIP", lkpid.LocalIP))
         ' The Windows user name is HTML-encoded before it goes into the attribute, as are the
         ' name fields in ResponseLicenseKeyList.
         _lp_nodeAttributes.Add(New XmlNodeAttribute("PhoneADName", HttpUtility.HtmlEncode(lkpid.WinUser)))
         XmlBuilder.XmlAppendNode(_xmlDoc, _lpsDoc, "LicensePhone", _lp_nodeAttributes, "")
      Next
      '-----------------------------------------
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub

   ''' <summary>
   ''' Lists license keys of one scheme, filtered by optional request values. Access is checked
   ''' against the scheme given in "sid" directly, since no license key is involved.
   ''' </summary>
   Friend Shared Sub ResponseLicenseKeyList(licLicensing As HelpersAutoprov.XLicense.LicLicensing)
      Dim _request As HttpRequest = HttpContext.Current.Request
      '-----------------------------------------
      Dim SchemeGUID As String = _request.QueryString.Item("sid")

      ' With mustSetSchemeGUID True an empty sid is already rejected there as Empty_scheme_guid,
      ' before the IP check.
      If Not IsAllowedToUseThisService("", False, SchemeGUID, True) Then
         Exit Sub
      End If
      '-----------------------------------------
      If SchemeGUID = "" Then
         XmlResponseError(701, "SchemeGUID ""sid"" is empty")
         Exit Sub
      End If
      '-----------------------------------------
      Dim displayDeletedKeys As v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.DeletedKeys
      ' Request.Params covers query string, form, cookies and server variables. Parsing ignores
      ' case. A missing or unparsable value falls back to All. A numeric text such as "7" parses
      ' even when no member has that value.
      If Not System.Enum.TryParse(Of v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.DeletedKeys)(_request.Params.Item("deleted_keys"), True, displayDeletedKeys) Then
         displayDeletedKeys = v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.DeletedKeys.All
      End If
      '-----------------------------------------
      Dim displayActiveKeys As v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.ActiveKeys
      If Not System.Enum.TryParse(Of v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.ActiveKeys)(_request.Params.Item("active_keys"), True, displayActiveKeys) Then
         displayActiveKeys = v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.ActiveKeys.All
      End If

      Dim displayTrialKeys As v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.TrialKeys
      If Not System.Enum.TryParse(Of v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.TrialKeys)(_request.Params.Item("trial_keys"), True, displayTrialKeys) Then
         displayTrialKeys = v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter.TrialKeys.All
      End If

      ' DisplayLicenseKeys is True only for the exact value "1". Dashes are stripped from
      ' license_key, so "AB-CD" filters as "ABCD".
      Dim autoprovFilter As New v1.KeysLicense.Autoprovisioning.LicenseKeyListFilter With {
         .SchemeGUID = SchemeGUID,
         .DisplayLicenseKeys = _request.Params.Item("display_license_keys") = "1",
         .DisplayDeletedKeys = displayDeletedKeys,
         .DisplayActiveKeys = displayActiveKeys,
         .DisplayTrialKeys = displayTrialKeys,
         .LicenseKey = Replace(_request.Params.Item("license_key"), "-", "")
        }
      Dim NinjaAutoprovLicenseKeys As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
      Dim licenseKeyList As List(Of DB.ninja_keys_license_codes) = NinjaAutoprovLicenseKeys.GetLicenseKeyList(autoprovFilter)

      Dim _xmlDoc As XmlDocument = XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
      ' Count is the number of keys returned after filtering, and it equals the number of
      ' LicenseKey children written below.
      Dim _LicDoc = XmlBuilder.XmlAppendNode(_xmlDoc, _xmlDoc.ChildNodes(1), "LicenseKeys", New List(Of XmlNodeAttribute) From {
                                                         New XmlNodeAttribute("Count", licenseKeyList.Count)
                                                         }, "")
      '-----------------------------------------
      For Each lic In licenseKeyList
         ' All dates go through MySqlDate except DeletedDate, which uses the same 1899 convention
         ' as in ResponseLicensePhoneIdList. Free-text name fields are HTML-encoded.
         Dim _lic_nodeAttributes = New List(Of XmlNodeAttribute) From {
            New XmlNodeAttribute("CustomerNumber", lic.CustomerNumber),
            New XmlNodeAttribute("LicenseKey", lic.LicenseKey),
            New XmlNodeAttribute("IsActive", lic.IsActive),
            New XmlNodeAttribute("LicenseCounter", lic.LicenseCounter),
            New XmlNodeAttribute("LicenseDate", Common.MySqlDate(lic.LicenseDate, True)),
            New XmlNodeAttribute("RequestedOn", Common.MySqlDate(lic.RequestedOn, True)),
            New XmlNodeAttribute("CreatedDate", Common.MySqlDate(lic.CreatedDate, True)),
            New XmlNodeAttribute("IsTrial", lic.IsTestKey),
            New XmlNodeAttribute("ValidUntil", Common.MySqlDate(lic.ValidUntil, True)),
            New XmlNodeAttribute("InvoiceNumber", lic.InvoiceNumber),
            New XmlNodeAttribute("Firstname", HttpUtility.HtmlEncode(lic.Firstname)),
            New XmlNodeAttribute("Lastname", HttpUtility.HtmlEncode(lic.Lastname)),
            New XmlNodeAttribute("Company", HttpUtility.HtmlEncode(lic.Company)),
            New XmlNodeAttribute("Deleted", lic.Deleted),
            New XmlNodeAttribute("DeletedDate", IIf(lic.DeletedDate.Year = 1899, "", Common.MySqlDate(lic.DeletedDate, True)))
         }

         XmlBuilder.XmlAppendNode(_xmlDoc, _LicDoc, "LicenseKey", _lic_nodeAttributes, "")
      Next
      '-----------------------------------------
      XmlBuilder.XmlResponseToPage(_xmlDoc, True)
   End Sub

End Class
