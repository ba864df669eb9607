Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports Common = HelpersObnorelPublic.Common
Imports AutoprovLibs.v2

Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Implements the licensing endpoint. DoTask decodes and validates the request, checks the
    ''' scheme profile, and dispatches by request type to SetPhoneLicense, RegisterPhone,
    ''' UnregisterPhone or CheckLicense. Every path finishes with exactly one Response_XML call. The
    ''' handlers report errors by adding to a shared exceptions list rather than throwing.
    ''' </summary>
    Public Class Services
        ''' <summary>
        ''' Validation runs in three stages: request type, required fields, then scheme. Any stage
        ''' that records an error answers at once with the collected exceptions and no license data,
        ''' so only a request that passes all three reaches the Select Case.
        ''' </summary>
        Public Shared Sub DoTask()
            ' Shared by every stage and handler; whatever it holds when Response_XML runs becomes
            ' the reply's exception list.
            Dim exceptions As New List(Of Exception)

            ' Maps the raw URL query onto Request properties by name, using '&' as the pair
            ' separator.
            Dim outerRequest As Request = Data.QueryStringToObject(Of Request)(Web.HttpContext.Current.Request.Url.Query, "&")
            Dim requestType As Enums.RequestType = Enums.RequestType.NotSet
            ' The parsed value is converted to text and parsed back. If parsing fails, TryParse
            ' leaves 0, which is NotSet. A number that parses but matches no member, such as 42,
            ' fails IsDefined and is also reset to NotSet.
            If [Enum].TryParse(CStr(outerRequest.requ), False, requestType) Then
                If Not [Enum].IsDefined(GetType(Enums.RequestType), requestType) Then
                    requestType = Enums.RequestType.NotSet
                End If
            End If
            Dim requestDataEncr As String = outerRequest.Data
            ' Base64 text can contain '+', which URL decoding turns into a space. Putting the '+'
            ' back restores the original Base64 before it is decoded.
            Dim requestDataEncr2 As String = Replace(requestDataEncr, " ", "+")
            ' A payload that cannot be decrypted does not throw. AESDecrypt returns its '[ERROR]'
            ' text, and that text is what gets parsed on the next line.
            Dim requestDataDecr As String = AESCrypto.Decryption.String2String(requestDataEncr2, AES_Encryption_SDK_INTERN_KEY)
            ' The decrypted body is a list of name=value pairs separated by ';', the same form
            ' that AESCrypto.DoTask and the Testing class build.
            Dim requestData As IncomingParams.Licensing = Data.QueryStringToObject(Of IncomingParams.Licensing)(requestDataDecr, ";")

            ' Trimming and key clean-up happen before any check, so the empty-string tests below
            ' see normalised values. For example, a customer number of only spaces counts as
            ' empty.
            Tools.ParseRequestData(requestData)

            'Check if the server should return an error
            If requestType = Enums.RequestType.NotSet Then
                ' An unknown type is answered on its own, before the field checks, so the reply
                ' carries only code 1001.
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Unknown_request_type})
                Response_XML(exceptions, requestType, requestData, Nothing)
                Exit Sub
            End If

            'Check the input data
            If requestData.SchemeGUID = "" Then exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Empty_scheme_guid})
            ' Each missing field adds its own exception, so one reply can list several. For
            ' example, an empty MachineID together with PartnerID 0 gives codes 2021 and 2041.
            If requestData.MachineID = "" Then exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Empty_machine_ID})
            If requestData.PartnerID = 0 Then exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.PID_is_null})
            If requestData.LCID = "" Then exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.LCID_is_null})
            ' License key and customer number are required only for the three types that look up
            ' one specific license. PhoneStartup finds licenses by scheme and machine alone.
            If requestType = Enums.RequestType.RegisterPhone Or requestType = Enums.RequestType.UnregisterPhone Or requestType = Enums.RequestType.CheckLicense Then
                If requestData.LicenseKey = "" Then exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.License_key_is_null})
                If requestData.CustomerNumber = "" Then exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Customer_number_is_null})
            End If
            If exceptions.Count > 0 Then
                Response_XML(exceptions, requestType, requestData, Nothing)
                Exit Sub
            End If


            'Get the Scheme
            Dim appProfile As v2.Structures.AutoprovProfile = HelpersAutoprov.Profiles.GetProfile(requestData.SchemeGUID)
            ' Three failure cases: no profile loaded for the GUID (3009), a profile whose scheme
            ' GUID is empty (3011), or a scheme that is inactive (3013) or past its end date
            ' (3015). The first two wrap an inner exception whose message quotes the requested
            ' GUID.
            If appProfile Is Nothing Then
                Dim ex As New Exception With {
                    .Code = Exception.ExceptionCode.NotSet,
                    .Message = $"Please evaluate scheme id transmitted, id: ""{requestData.SchemeGUID}"""
                }
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Scheme_not_found_in_profiles_list__reload_profiles, .InnerException = ex})
            ElseIf appProfile.Scheme.GUID = "" Then
                Dim ex As New Exception With {
                    .Code = Exception.ExceptionCode.NotSet,
                    .Message = $"Please evaluate scheme id transmitted, id: ""{requestData.SchemeGUID}"""
                }
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Scheme_not_found_in_db, .InnerException = ex})
            Else
                If Not appProfile.Scheme.active Then
                    exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Scheme_not_active})
                Else
                    ' A validUntil year of 1899 or earlier means the scheme has no end date.
                    ' Otherwise a date before today marks it expired, so a scheme ending today
                    ' still passes.
                    If appProfile.Scheme.validUntil.Year > 1899 And appProfile.Scheme.validUntil < Today Then
                        exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Scheme_no_more_active})
                    End If
                End If
            End If

            If exceptions.Count > 0 Then
                Response_XML(exceptions, requestType, requestData, Nothing)
                Exit Sub
            End If

            ' Default license for the reply. Each handler below replaces it with its own result,
            ' so a type without a handler would return these defaults.
            Dim outLicense As Response_Licensing.License = Tools.InitResponseLicense(requestData)

            Select Case requestType
                Case Enums.RequestType.NotSet
                    exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Unknown_request_type})
                Case Enums.RequestType.PhoneStartup
                    Dim ex As System.Exception = Nothing
                    ' When ex comes back set, the license list is ignored and the reply carries
                    ' code 9999 with that exception's message and the default license.
                    Dim phoneLicenses As List(Of Structures.LicenseCode) = Queries.PhoneLicensing.GetPhoneLicenses(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, ex)
                    If ex IsNot Nothing Then
                        exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.External_exception, .Message = ex.Message})
                    Else
                        ' PhoneStartup adds no exceptions of its own; if no license is found, the
                        ' reply simply contains the default license with no params.
                        outLicense = SetPhoneLicense(requestData, phoneLicenses, appProfile.AprParams)
                    End If
                Case Enums.RequestType.RegisterPhone
                    ' The handlers add their errors to the shared exceptions list and still return
                    ' license data, so one reply can carry both.
                    outLicense = RegisterPhone(requestData, appProfile.AprParams, exceptions)
                Case Enums.RequestType.UnregisterPhone
                    outLicense = UnregisterPhone(requestData, appProfile.AprParams, exceptions)
                Case Enums.RequestType.CheckLicense
                    outLicense = CheckLicense(requestData, appProfile.AprParams, exceptions)
            End Select
            Response_XML(exceptions, requestType, requestData, outLicense)
        End Sub

        ''' <summary>
        ''' Builds the whole reply as UTF-8 XML bytes and sends it as 'data.xml'. Inside it,
        ''' BuildXML leaves the exceptions readable and AES-encrypts only the license part.
        ''' </summary>
        Private Shared Sub Response_XML(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, license As Response_Licensing.License)
            Dim res() As Byte = Tools.BuildXML(exceptions, requestType, requestData, license, Enums.XmlOutputFormat.Bytes)
            HTTP.ResponseBYTE(res, "data.xml", HTTP.ResponseType.Xml, System.Text.Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Chooses which of the phone's license codes to report. RL is the first non-test key and
        ''' TL the first test key. Within this method, isRegistered means RL was chosen and
        ''' isUnregistered means TL was chosen; neither flag describes this machine's own status.
        ''' </summary>
        Private Shared Function SetPhoneLicense(requestData As IncomingParams.Licensing, phoneLicenses As List(Of Structures.LicenseCode), params As List(Of PhoneParams.AprParam)) As Response_Licensing.License
            Dim licData As IncomingParams.Licensing = requestData
            Dim foundLicense As Response_Licensing.License = Tools.InitResponseLicense(licData)
            Dim success As Boolean = False
            Dim foundLicenseCodeParams As New List(Of Structures.LicenseCodeParam)

            ' With no licenses, success stays False and the InitResponseLicense defaults are
            ' returned with an empty Params list.
            If phoneLicenses IsNot Nothing AndAlso phoneLicenses.Count > 0 Then
                Dim isRegistered As Boolean = False
                Dim isUnregistered As Boolean = False

                ' Find returns only the first match, so if several non-test or several test keys
                ' exist, the earlier ones in the list win.
                Dim allKeysForPhone_RL = phoneLicenses.Find(Function(x) Not x.IsTestKey)
                Dim allKeysForPhone_TL = phoneLicenses.Find(Function(x) x.IsTestKey)
                ' Order of preference: an active RL with any Registered phone, then an active TL
                ' with any Registered phone. The phone does not have to be this machine.
                If (allKeysForPhone_RL IsNot Nothing AndAlso allKeysForPhone_RL.IsActive AndAlso allKeysForPhone_RL.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered) IsNot Nothing) Then
                    isRegistered = True
                ElseIf (allKeysForPhone_TL IsNot Nothing AndAlso allKeysForPhone_TL.IsActive AndAlso allKeysForPhone_TL.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered) IsNot Nothing) Then
                    isUnregistered = True
                End If
                ' If neither of those applies: an active RL with any Unregistered phone, otherwise
                ' an active TL with any Unregistered phone.
                If Not isRegistered And Not isUnregistered Then
                    isRegistered = allKeysForPhone_RL IsNot Nothing AndAlso allKeysForPhone_RL.IsActive AndAlso allKeysForPhone_RL.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Unregistered) IsNot Nothing
                    If Not isRegistered Then isUnregistered = Not isUnregistered AndAlso allKeysForPhone_TL IsNot Nothing AndAlso allKeysForPhone_TL.IsActive AndAlso allKeysForPhone_TL.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Unregistered) IsNot Nothing
                End If
                ' Last resort: whichever key exists, active or not, with RL preferred over TL.
                If Not isRegistered And Not isUnregistered Then
                    If allKeysForPhone_RL IsNot Nothing Then
                        isRegistered = True
                    ElseIf allKeysForPhone_TL IsNot Nothing Then
                        isUnregistered = True
                    End If
                End If

                ' Fields come from the non-test key. This branch does not call SetExpiryDays, so
                ' ExpiryDays keeps the pDefaultTrialDays value set by InitResponseLicense.
                If isRegistered Then
                    foundLicense.BrandID = allKeysForPhone_RL.BrandID
                    foundLicense.CustomerNumber = allKeysForPhone_RL.CustomerNumber
                    foundLicense.IsTrial = allKeysForPhone_RL.IsTestKey
                    foundLicense.IsActive = allKeysForPhone_RL.IsActive
                    foundLicense.InvoiceNumber = allKeysForPhone_RL.InvoiceNumber
                    foundLicense.LicenseDate = allKeysForPhone_RL.LicenseDate
                    foundLicense.ValidUntil = allKeysForPhone_RL.ValidUntil
                    foundLicense.LicenseKey = allKeysForPhone_RL.LicenseKey
                    foundLicense.RegisteredPhones = allKeysForPhone_RL.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered).Count
                    foundLicense.NumberOfLicenses = allKeysForPhone_RL.LicenseCounter
                    foundLicense.TrialRequestedOn = #12/31/1899#
                    ' True only when this machine's own entry on the chosen key is Registered;
                    ' other phones on the key do not count.
                    foundLicense.Registered = allKeysForPhone_RL.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = licData.MachineID).PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered
                    success = True
                    foundLicenseCodeParams = allKeysForPhone_RL.LicenseCodeParams
                ElseIf isUnregistered Then
                    foundLicense.BrandID = allKeysForPhone_TL.BrandID
                    foundLicense.CustomerNumber = allKeysForPhone_TL.CustomerNumber
                    foundLicense.IsTrial = allKeysForPhone_TL.IsTestKey
                    foundLicense.IsActive = allKeysForPhone_TL.IsActive
                    foundLicense.InvoiceNumber = allKeysForPhone_TL.InvoiceNumber
                    foundLicense.LicenseDate = allKeysForPhone_TL.LicenseDate
                    foundLicense.ValidUntil = allKeysForPhone_TL.ValidUntil
                    foundLicense.LicenseKey = allKeysForPhone_TL.LicenseKey
                    foundLicense.RegisteredPhones = allKeysForPhone_TL.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered).Count
                    foundLicense.NumberOfLicenses = 1
                    foundLicense.TrialRequestedOn = allKeysForPhone_TL.RequestedOn
                    foundLicense.Registered = allKeysForPhone_TL.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = licData.MachineID).PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered
                    Tools.SetExpiryDays(foundLicense)
                    success = True
                    foundLicenseCodeParams = allKeysForPhone_TL.LicenseCodeParams
                End If
            End If

            ' The scheme's AprParams list is read only when a license was found, so a reply
            ' without a license has no params at all.
            If success Then 'Return only the parameters known to the SDK
                'Load the Lcid skip list values
                Dim ffParams As New List(Of Response_Licensing.License.Param)
                ' The '\skiplist' value holds entries separated by '::', each in name=value form.
                ' For example, 'a=1::b=2' gives skip value '1' for a and '2' for b. Entries
                ' without '=' are ignored, and 'a=x=y' keeps only 'x'.
                Dim psSkipList = params.Find(Function(x) Common.StringsEqual(x.Name, "\skiplist"))
                If psSkipList IsNot Nothing Then
                    Dim apSkipList() As String = Split(psSkipList.Value, "::")
                    For Each p As String In apSkipList
                        Dim parts() As String = Split(p, "=")
                        If parts.Length > 1 Then
                            ffParams.Add(New Response_Licensing.License.Param With {.Name = parts(0), .Value = parts(1)})
                        End If
                    Next
                End If

                'Add the simple parameters - and the lcid skipped key if needed
                For Each parm As PhoneParams.AprParam In params.FindAll(Function(x) Not Common.StringsEqual(x.Name, "\skiplist"))
                    Dim kskip As String = ""
                    ' Object.Equals compares names exactly, case included. A scheme param with no
                    ' matching skiplist entry gets an empty Skip.
                    Dim kskiplist As Response_Licensing.License.Param = ffParams.Find(Function(x) Object.Equals(x.Name, parm.Name))
                    If kskiplist IsNot Nothing Then
                        kskip = kskiplist.Value
                    End If
                    ' Every scheme param except '\skiplist' itself is copied with its value and
                    ' the skip value found above.
                    foundLicense.Params.Add(New Response_Licensing.License.Param With {.Name = parm.Name, .Value = parm.Value, .Skip = kskip})
                Next

                ' License-code params win over scheme params of the same name, matched with
                ' Common.StringsEqual; names not found are appended. Either way Skip becomes
                ' 'ALWAYS'.
                If foundLicenseCodeParams IsNot Nothing Then
                    For Each licParam As Structures.LicenseCodeParam In foundLicenseCodeParams
                        Dim fParam As Response_Licensing.License.Param = foundLicense.Params.Find(Function(x) Common.StringsEqual(x.Name, licParam.Name))
                        If fParam Is Nothing Then
                            foundLicense.Params.Add(New Response_Licensing.License.Param With {.Name = licParam.Name, .Value = licParam.Value, .Skip = "ALWAYS"})
                        Else
                            fParam.Value = licParam.Value
                            fParam.Skip = "ALWAYS"
                        End If
                    Next
                End If

                ' Sorted by name so the output order does not depend on the order of the scheme
                ' list or the license list.
                foundLicense.Params.Sort(Function(x, y) x.Name.CompareTo(y.Name))
            End If
            Return foundLicense
        End Function
        ''' <summary>
        ''' Looks up the license for this key and machine, fills the reply, then rejects in this
        ''' order: key not found, customer number mismatch, inactive, expired. Each rejection
        ''' returns demo-mode SDK flags (GetSDKFunctionality with True). Only a phone that ends up
        ''' registered gets flags with demo mode off.
        ''' </summary>
        Private Shared Function RegisterPhone(requestData As IncomingParams.Licensing, params As List(Of PhoneParams.AprParam), ByRef exceptions As List(Of Exception)) As Response_Licensing.License
            Dim ReqData As IncomingParams.Licensing = requestData
            Dim lCodeAndMachineID As Structures.LicenseCode = Queries.PhoneLicensing.GetPhoneLicense(ReqData.SchemeGUID, ReqData.MachineID, ReqData.PrevMachineID, ReqData.BrandID, ReqData.LicenseKey)
            Dim foundLicense As Response_Licensing.License = Tools.InitResponseLicense(ReqData)
            With foundLicense
                .CustomerNumber = lCodeAndMachineID.CustomerNumber
                .LicenseKey = lCodeAndMachineID.LicenseKey
                .IsTrial = lCodeAndMachineID.IsTestKey
                .IsActive = lCodeAndMachineID.IsActive
                .InvoiceNumber = lCodeAndMachineID.InvoiceNumber
                ' IIf evaluates both branches and returns Object. Date.MinValue, meaning no date,
                ' is shown as 12/31/1899, the value the rest of this code treats as 'no date'.
                .LicenseDate = IIf(lCodeAndMachineID.LicenseDate = Date.MinValue, #12/31/1899#, lCodeAndMachineID.LicenseDate)
                .LicenseKey = lCodeAndMachineID.LicenseKey
                ' For a test key the trial start is the license date; for any other key it is the
                ' no-date value.
                .TrialRequestedOn = IIf(lCodeAndMachineID.IsTestKey, lCodeAndMachineID.LicenseDate, #12/31/1899#)
            End With
            Tools.SetExpiryDays(foundLicense)

            ' An empty license key from the lookup means no license matched the request.
            If lCodeAndMachineID.LicenseKey = "" Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.License_not_found})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If
            If lCodeAndMachineID.CustomerNumber <> ReqData.CustomerNumber Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Customer_number_does_not_match})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If
            If Not lCodeAndMachineID.IsActive Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.license_not_active})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If
            ' The date part is compared with today, so a license valid until today still passes. A
            ' year of 1899 or earlier is treated as unlimited.
            If lCodeAndMachineID.ValidUntil.Year > 1899 AndAlso lCodeAndMachineID.ValidUntil.Date < Today Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.license_exipred})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If

            ' Set only after all rejections pass, so a rejected reply reports zero licenses.
            foundLicense.NumberOfLicenses = lCodeAndMachineID.LicenseCounter
            Dim AllRegisteredPhoneIDs = lCodeAndMachineID.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered)
            ' CurrentPhone is this machine's entry, but only if that entry is already Registered.
            Dim CurrentPhone = lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = ReqData.MachineID And x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered)

            ' Already registered: success is reported without a database write, so repeating the
            ' request gives the same reply.
            If CurrentPhone IsNot Nothing Then
                'The phone is registered, reset the license status
                foundLicense.RegisteredPhones = AllRegisteredPhoneIDs.Count
                foundLicense.Registered = True
                foundLicense.ActionRegistrationSuccess = True
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, False)
                Return foundLicense
            End If

            ' Only Registered entries count against LicenseCounter. For example, a counter of 3
            ' with 3 registered phones refuses a fourth, while Unregistered entries use no slot.
            If AllRegisteredPhoneIDs.Count >= lCodeAndMachineID.LicenseCounter Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Max_number_of_licenses_reached})
                foundLicense.RegisteredPhones = AllRegisteredPhoneIDs.Count
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If

            'Try to register a new phone
            Dim lCodePID As String = ""
            ' The GUID of this machine's existing entry, which here can only be Unregistered, is
            ' passed so the query can reuse it. An empty string is passed when the machine has no
            ' entry on this key.
            Dim phId As Structures.LicenseCodePhoneId = lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = ReqData.MachineID)
            If phId IsNot Nothing Then lCodePID = phId.GUID
            Dim success As Boolean = Queries.PhoneLicensing.RegisterPhone(lCodePID, ReqData.LicenseKey, ReqData.MachineID, True)
            If success Then
                ' The count is computed locally as the earlier registered count plus this phone;
                ' it is not re-read from the database.
                foundLicense.RegisteredPhones = AllRegisteredPhoneIDs.Count + 1
                foundLicense.Registered = True
                foundLicense.ActionRegistrationSuccess = True
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, False)
            Else
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Could_not_save_registration_in_db})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
            End If

            Return foundLicense
        End Function
        ''' <summary>
        ''' Same lookup and reply filling as RegisterPhone, with two differences. Demo-mode SDK
        ''' flags are set up front and kept on every path. Only the not-found and customer-number
        ''' checks apply, so an inactive or expired key can still be unregistered.
        ''' </summary>
        Private Shared Function UnregisterPhone(requestData As IncomingParams.Licensing, params As List(Of PhoneParams.AprParam), ByRef exceptions As List(Of Exception)) As Response_Licensing.License
            Dim ReqData As IncomingParams.Licensing = requestData
            Dim lCodeAndMachineID As Structures.LicenseCode = Queries.PhoneLicensing.GetPhoneLicense(ReqData.SchemeGUID, ReqData.MachineID, ReqData.PrevMachineID, ReqData.BrandID, ReqData.LicenseKey)
            Dim foundLicense As Response_Licensing.License = Tools.InitResponseLicense(ReqData)
            With foundLicense
                .CustomerNumber = lCodeAndMachineID.CustomerNumber
                .LicenseKey = lCodeAndMachineID.LicenseKey
                .IsTrial = lCodeAndMachineID.IsTestKey
                .IsActive = lCodeAndMachineID.IsActive
                .InvoiceNumber = lCodeAndMachineID.InvoiceNumber
                .LicenseDate = IIf(lCodeAndMachineID.LicenseDate = Date.MinValue, #12/31/1899#, lCodeAndMachineID.LicenseDate)
                .LicenseKey = lCodeAndMachineID.LicenseKey
                .TrialRequestedOn = IIf(lCodeAndMachineID.IsTestKey, lCodeAndMachineID.LicenseDate, #12/31/1899#)
            End With
            Tools.SetExpiryDays(foundLicense)
            foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)


            If lCodeAndMachineID.LicenseKey = "" Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.License_not_found})
                Return foundLicense
            End If
            If lCodeAndMachineID.CustomerNumber <> ReqData.CustomerNumber Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Customer_number_does_not_match})
                Return foundLicense
            End If

            foundLicense.NumberOfLicenses = lCodeAndMachineID.LicenseCounter
            Dim AllRegisteredPhoneIDs = lCodeAndMachineID.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered)
            ' An entry that is already Unregistered means there is nothing to do: success is
            ' reported without a database write.
            Dim CurrentPhone = lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = ReqData.MachineID And x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Unregistered)

            If CurrentPhone IsNot Nothing Then
                'The phone is unregistered, reset the license status
                foundLicense.RegisteredPhones = AllRegisteredPhoneIDs.Count
                foundLicense.Registered = False
                foundLicense.ActionUnregistrationSuccess = True
                Return foundLicense
            End If

            Dim canunregister As Boolean = False
            Dim ID As String = ""
            ' A Registered entry for this machine supplies its GUID, so the query unregisters that
            ' exact entry.
            If lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = ReqData.MachineID And x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered) IsNot Nothing Then
                'The phone license is registered - unregister it
                ID = lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = ReqData.MachineID).GUID
                canunregister = True
            End If

            ' No entry at all for this machine: if the key's entries, counted regardless of
            ' status, already reach LicenseCounter, the reply is
            ' Phone_has_not_been_yet_registered. Otherwise the unregister query runs with an empty
            ' ID.
            If lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = ReqData.MachineID) Is Nothing Then
                'the current model id is not registered - check if we can register it
                If lCodeAndMachineID.LicenseCodePhoneIds.Count >= lCodeAndMachineID.LicenseCounter Then
                    'the maximum number of licenses is reached
                    exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Phone_has_not_been_yet_registered})
                    Return foundLicense
                End If
                'the current phone can be registered
                ID = ""
                canunregister = True
            End If

            If canunregister Then
                Dim success As Boolean = Queries.PhoneLicensing.UnregisterPhone(ID, ReqData.LicenseKey, ReqData.MachineID, True)
                If success Then
                    ' The registered count drops by one only when an existing Registered entry was
                    ' unregistered, that is, when ID is not empty. For example, 3 registered with
                    ' a known ID gives 2, while an empty ID leaves 3.
                    foundLicense.RegisteredPhones = AllRegisteredPhoneIDs.Count - If(ID = "", 0, 1)
                    foundLicense.Registered = False
                    foundLicense.ActionUnregistrationSuccess = True
                Else
                    exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Could_not_save_unregistration_in_db})
                End If
            End If

            Return foundLicense

        End Function
        ''' <summary>
        ''' Looks up the license; if it is missing, or this machine has no Registered entry on it, a
        ''' sync of that one license key is tried once. The same four rejections as RegisterPhone
        ''' then apply. The reply states whether this machine is registered, and demo-mode SDK flags
        ''' are requested whenever it is not.
        ''' </summary>
        Private Shared Function CheckLicense(requestData As IncomingParams.Licensing, params As List(Of PhoneParams.AprParam), ByRef exceptions As List(Of Exception)) As Response_Licensing.License
            Dim ReqData As IncomingParams.Licensing = requestData

            'Check if there was any sync at start and try to sync schemes
            Dim triedsync As Boolean = False
            Dim lCodeAndMachineID As Structures.LicenseCode
            ' triedsync caps the loop at two lookups. Continue Do repeats only after the first
            ' sync, and Exit Do ends every other pass.
            Do
                'Try to get the license
                lCodeAndMachineID = Queries.PhoneLicensing.GetPhoneLicense(ReqData.SchemeGUID, ReqData.MachineID, ReqData.PrevMachineID, ReqData.BrandID, ReqData.LicenseKey)
                If String.IsNullOrEmpty(lCodeAndMachineID.GUID) OrElse lCodeAndMachineID.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered And x.PhoneId = ReqData.MachineID) Is Nothing Then
                    'The license was not found - try one sync
                    If (Not triedsync) Then
                        triedsync = True
                        Dim appConfig As v2.Structures.Config = v2.Config.GetConfig(False, 0)
                        Dim CacheIsFoundInCache As Integer = 5
                        ' Reads the cached license object from application state under
                        ' 'AppVarName_License'. DirectCast requires that entry to be an
                        ' XLicense.Lic or Nothing.
                        Dim licCache As XLicense.Lic = DirectCast(Web.HttpContext.Current.Application("AppVarName_License"), XLicense.Lic)
                        Dim res As List(Of v2.Structures.Sync.SyncResult) = dbSync.PhoneLicensing.SyncLicenses(licCache, appConfig, CacheIsFoundInCache, HelpersAutoprov.Enums.Sync.RequestType.SendOneLicenseSyncRequest, ReqData.LicenseKey)
                        ' The lookup is retried only when the first sync result reports at least
                        ' one phone ID. An empty result list or a zero count keeps the first
                        ' lookup's result.
                        If res.Count > 0 AndAlso res(0).CountLicenseCodesPhoneIDs > 0 Then
                            Continue Do
                        End If
                    End If
                End If
                Exit Do
            Loop
            Dim foundLicense As Response_Licensing.License = Tools.InitResponseLicense(ReqData)
            With foundLicense
                .CustomerNumber = lCodeAndMachineID.CustomerNumber
                .LicenseKey = lCodeAndMachineID.LicenseKey
                .IsTrial = lCodeAndMachineID.IsTestKey
                .IsActive = lCodeAndMachineID.IsActive
                ' ValidUntil is copied before SetExpiryDays runs, which needs it to compute a
                ' trial's remaining time.
                .ValidUntil = lCodeAndMachineID.ValidUntil
                .InvoiceNumber = lCodeAndMachineID.InvoiceNumber
                .LicenseDate = IIf(lCodeAndMachineID.LicenseDate = Date.MinValue, #12/31/1899#, lCodeAndMachineID.LicenseDate)
                .LicenseKey = lCodeAndMachineID.LicenseKey
                .TrialRequestedOn = IIf(lCodeAndMachineID.IsTestKey, lCodeAndMachineID.LicenseDate, #12/31/1899#)
                ' Set before the checks below, so it reads 1 in the reply on every path out of
                ' this method; rejections appear only in the exceptions list.
                .ActionLicenseCheckSuccess = True
            End With
            Tools.SetExpiryDays(foundLicense)

            If lCodeAndMachineID.LicenseKey = "" Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.License_not_found})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If
            If lCodeAndMachineID.CustomerNumber <> ReqData.CustomerNumber Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.Customer_number_does_not_match})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If
            If Not lCodeAndMachineID.IsActive Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.license_not_active})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If
            If lCodeAndMachineID.ValidUntil.Year > 1899 AndAlso lCodeAndMachineID.ValidUntil.Date < Today Then
                exceptions.Add(New Exception With {.Code = Exception.ExceptionCode.license_exipred})
                foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, True)
                Return foundLicense
            End If

            ' Only Registered entries count toward RegisteredPhones and toward this machine's
            ' Registered flag.
            Dim AllRegisteredPhoneIDs = lCodeAndMachineID.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Response_Licensing.License.Enums.PhoneStatus.Registered)
            foundLicense.NumberOfLicenses = lCodeAndMachineID.LicenseCounter
            foundLicense.RegisteredPhones = AllRegisteredPhoneIDs.Count
            foundLicense.Registered = AllRegisteredPhoneIDs.Find(Function(x) x.PhoneId = ReqData.MachineID) IsNot Nothing
            ' Demo mode is requested exactly when this machine is not among the Registered
            ' entries.
            foundLicense.SDKLicensedFunctionality = Tools.GetSDKFunctionality(foundLicense.SchemeGUID, Not foundLicense.Registered)
            Return foundLicense

        End Function

    End Class
End Class
End Namespace
