Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports Common = HelpersObnorelPublic.Common
Imports System.Text.RegularExpressions
Imports AutoprovLibs.v2
Imports AutoprovLibs.Sandbox.WelbevioProvisioing
Imports WelbevioStructures = AutoprovLibs.Sandbox.WelbevioProvisioing.Structures

Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Shared helpers for the licensing services: request normalisation, default license values,
    ''' expiry computation, exception messages, SDK feature flags and building the XML reply.
    ''' </summary>
    Public Class Tools

        ''' <summary>
        ''' Normalises the decrypted request in place before Services validates it. VB's Trim turns
        ''' Nothing into an empty string, so the later comparisons with "" treat missing fields as
        ''' empty.
        ''' </summary>
        Public Shared Sub ParseRequestData(ByRef data As IncomingParams.Licensing)
            data.MachineID = Trim(data.MachineID)
            data.PrevMachineID = Trim(data.PrevMachineID)
            data.SchemeGUID = Trim(data.SchemeGUID)
            data.CustomerNumber = Trim(data.CustomerNumber)
            data.LicenseKey = Trim(data.LicenseKey)

            ' VB string comparison with "" is true for any non-empty value, so this only skips
            ' empty customer numbers.
            If data.CustomerNumber > "" Then
                If data.CustomerNumber.StartsWith("7107-") Then
                    ' Start 1 with count 1 removes only the first occurrence, which StartsWith has
                    ' placed at the front; for example, '7107-123' becomes '123'.
                    data.CustomerNumber = Replace(data.CustomerNumber, "7107-", "", 1, 1)
                End If
            End If

            ' Keeps only hexadecimal digits, so separators and spaces vanish; for example, 'ab-12
            ' CD' becomes 'ab12CD'.
            data.LicenseKey = Regex.Replace(data.LicenseKey, "[^a-fA-F0-9]", "")

            ' LCID and LangCode fill each other when one is empty. If both are empty they stay
            ' empty, and Services then reports LCID_is_null.
            If String.IsNullOrEmpty(data.LCID) Then
                data.LCID = data.LangCode
            End If
            If String.IsNullOrEmpty(data.LangCode) Then
                data.LangCode = data.LCID
            End If

        End Sub

        ''' <summary>
        ''' Every reply starts from these values. 12/31/1899 marks 'no date', which the Year &gt;
        ''' 1899 checks elsewhere skip. SDKLicensedFunctionality starts as 16 zero hex digits, the
        ''' same form GetSDKFunctionality returns.
        ''' </summary>
        Public Shared Function InitResponseLicense(requestData As IncomingParams.Licensing) As Response_Licensing.License
            Dim licenseResponse As New Response_Licensing.License With {
            .SchemeGUID = requestData.SchemeGUID,
            .BrandID = requestData.BrandID,
            .MachineID = requestData.MachineID,
            .CustomerNumber = "",
            .LicenseKey = "",
            .InvoiceNumber = "",
            .IsTrial = False,
            .IsActive = False,
            .LicenseDate = #12/31/1899#,
            .ValidUntil = #12/31/1899#,
            .TrialRequestedOn = #12/31/1899#,
            .RegisteredPhones = 0,
            .NumberOfLicenses = 0,
            .ExpiryDays = pDefaultTrialDays,
            .ExpiryHours = 0,
            .ExpiryMinutes = 0,
            .Registered = False,
            .ActionRegistrationSuccess = False,
            .ActionUnregistrationSuccess = False,
            .ActionLicenseCheckSuccess = False,
            .SDKLicensedFunctionality = "0x0000000000000000"
            }
            Return licenseResponse
        End Function
        ''' <summary>
        ''' Only a trial license with a real ValidUntil gets a remaining time; every other license
        ''' gets zeros. The value is split into TimeSpan parts, so a ValidUntil 2 days, 5 hours and
        ''' 30 minutes ahead gives 2, 5 and 30, and a past date gives negative parts.
        ''' </summary>
        Public Shared Sub SetExpiryDays(license As Response_Licensing.License)
            license.ExpiryDays = 0
            license.ExpiryHours = 0
            license.ExpiryMinutes = 0
            If license.IsTrial And license.ValidUntil.Year > 1899 Then
                Dim tsp As TimeSpan = license.ValidUntil.Subtract(Now)
                license.ExpiryDays = tsp.Days
                license.ExpiryHours = tsp.Hours
                license.ExpiryMinutes = tsp.Minutes
            End If
        End Sub
        ''' <summary>
        ''' Fills every empty Message in the list and its inner chains. A null list is handled as an
        ''' empty one, so nothing is filled.
        ''' </summary>
        Public Shared Sub SetExceptionsInfo(exceptions As List(Of Exception))
            If exceptions Is Nothing Then
                exceptions = New List(Of Exception)
            End If
            For Each ex As Exception In exceptions
                SetExceptionInfo(ex)
            Next
        End Sub
        Private Shared Sub SetExceptionInfo(ex As Exception)
            If ex IsNot Nothing Then
                If ex.Message = "" Then
                    ' The enum member name becomes the message; for example, code 3081 gets
                    ' 'Max_number_of_licenses_reached'. A Message that already has text is kept.
                    ex.Message = [Enum].GetName(GetType(Exception.ExceptionCode), ex.Code)
                End If
                SetExceptionInfo(ex.InnerException)
            End If
        End Sub

        ''' <summary>
        ''' Loads the scheme's params by GUID and passes them to the overload below.
        ''' </summary>
        Public Shared Function GetSDKFunctionality(ByVal schemeGUID As String, ByVal setDemoMode As Boolean) As String
            Dim schemeParams As libParams = libParams.GetParams(schemeGUID, "")
            Dim res As String = GetSDKFunctionality(schemeParams, setDemoMode)
            Return res
        End Function
        ''' <summary>
        ''' Builds a 64-bit flag word. If the SDK is enabled and an 'SDKSettings' group exists, each
        ''' param in it with a BitPattern adds that hex pattern when the param is true. The
        ''' demo-mode param is the exception: it adds its pattern only when setDemoMode is True.
        ''' MaxLines is then added as a plain number and MaxProxies shifted left 8 bits; otherwise
        ''' the word stays zero.
        ''' </summary>
        Public Shared Function GetSDKFunctionality(ByVal schemeParams As libParams, ByVal setDemoMode As Boolean) As String
            Dim res As String
            Dim result As UInt64 = 0
            Dim welbevio_sdk_enabled As Boolean = schemeParams.ParamValueIsTrue("\CompilerValue\WelbevioSDK\enabled")
            If welbevio_sdk_enabled Then
                Dim grSDKSettings As libParams.Structures.BaseParams.xwcg_group = schemeParams.BaseParams.Params.Groups.Find(Function(x) x.GroupId = "SDKSettings")
                If grSDKSettings IsNot Nothing Then
                    For Each pp In grSDKSettings.Params.FindAll(Function(x) Not String.IsNullOrEmpty(x.BitPattern))
                        Dim ppname As String = pp.ParamName
                        If Common.StringsEqual(ppname, "\CompilerValue\WelbevioSDK\LIC_DEMO_MODE") Then
                            If setDemoMode = True Then
                                Dim v As String = pp.BitPattern
                                ' Patterns are combined by addition, so they must not share bits.
                                ' For example, 0x10 plus 0x10 gives 0x20, not 0x10.
                                result += Convert.ToUInt64(v, 16)
                            End If
                        Else
                            If schemeParams.ParamValueIsTrue(ppname) Then
                                Dim v As String = pp.BitPattern
                                result += Convert.ToUInt64(v, 16)
                            End If
                        End If
                    Next
                    Dim smMaxLines As String = schemeParams.GetParamValue("\CompilerValue\WelbevioSDK\MaxLines")
                    Dim maxLines As Integer = 0
                    ' A missing or non-numeric MaxLines leaves 0 because TryParse fails. The value
                    ' lands in the low bits, so 4 adds 0x4.
                    Integer.TryParse(smMaxLines, maxLines)
                    result += maxLines

                    Dim sMaxProxies As String = schemeParams.GetParamValue("\CompilerValue\WelbevioSDK\MaxProxies")
                    Dim maxProxies As Integer = 0
                    Integer.TryParse(sMaxProxies, maxProxies)
                    ' MaxProxies is moved into bit 8 and above, so 2 becomes 0x200; the hex round
                    ' trip keeps the same number.
                    maxProxies = Convert.ToUInt64((maxProxies << 8).ToString("x16"), 16)
                    result += maxProxies
                End If
            End If
            ' 'x16' pads to 16 lowercase hex digits; for example, 0x205 gives
            ' '0x0000000000000205'.
            res = $"0x{result.ToString("x16")}"
            Return (res)
        End Function
        ''' <summary>
        ''' Older format that serializes the whole Response_Licensing under
        ''' 'EnterpriseCloudResponse' and encrypts the entire document. It returns Nothing for any
        ''' outputFormat other than Bytes or Base64.
        ''' </summary>
        <Obsolete>
        Public Shared Function BuildXML___OLD_FORMAT_____OBSOLETE(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, license As Response_Licensing.License, outputFormat As Enums.XmlOutputFormat)
            SetExceptionsInfo(exceptions)

            Dim outData As New Response_Licensing With {
            .RequestType = requestType,
            .RequestTypeString = [Enum].GetName(GetType(Enums.RequestType), requestType),
            .RequestData = requestData,
            .Exceptions = exceptions,
            .LicenseData = license
            }
            Dim doc As System.Xml.XmlDocument = Data.GenericToXML(outData, "EnterpriseCloudResponse")
            Dim respBuff() As Byte = XML.Converts.XmlDocToBytes(doc)

            Dim res As Object = Nothing

            If outputFormat = Enums.XmlOutputFormat.Bytes Then      'encrypted result/byte array 
                res = AESCrypto.Encryption.Bytes2Bytes(respBuff, AES_Encryption_SDK_INTERN_KEY)
            ElseIf outputFormat = Enums.XmlOutputFormat.Base64 Then 'encrypted result/byte array / base64String 
                res = AESCrypto.Encryption.Bytes2String(respBuff, AES_Encryption_SDK_INTERN_KEY)
            End If

            Return res
        End Function
        ''' <summary>
        ''' Each public overload fills one payload slot and passes Nothing for the others to the
        ''' private BuildXML, so callers choose the overload by the payload they have.
        ''' </summary>
        Public Shared Function BuildXML(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, sipAccount As HandlerRequest.c_SipAccount, license As Response_Licensing.License, outputFormat As Enums.XmlOutputFormat)
            Return BuildXML(exceptions, requestType, requestData, sipAccount, license, Nothing, Nothing, outputFormat)
        End Function
        Public Shared Function BuildXML(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, license As Response_Licensing.License, outputFormat As Enums.XmlOutputFormat)
            Return BuildXML(exceptions, requestType, requestData, Nothing, license, Nothing, Nothing, outputFormat)
        End Function
        Public Shared Function BuildXML(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, polling As Response_Polling.Polling, outputFormat As Enums.XmlOutputFormat)
            Return BuildXML(exceptions, requestType, requestData, Nothing, Nothing, Nothing, polling, outputFormat)
        End Function
        Public Shared Function BuildXML(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, autoConfig As Response_Autoconfig.Autoconfig, outputFormat As Enums.XmlOutputFormat)
            Return BuildXML(exceptions, requestType, requestData, Nothing, Nothing, autoConfig, Nothing, outputFormat)
        End Function
        ''' <summary>
        ''' Builds a 'root' document with a readable part (the exceptions and an optional SIP
        ''' account) and one AES-encrypted Base64 string holding the license, polling or autoconfig
        ''' params. outputFormat then decides how that document is returned.
        ''' </summary>
        Private Shared Function BuildXML(exceptions As List(Of Exception), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, sipAccount As HandlerRequest.c_SipAccount, license As Response_Licensing.License, autoConfig As Response_Autoconfig.Autoconfig, polling As Response_Polling.Polling, outputFormat As Enums.XmlOutputFormat)
            ' Messages are filled before the exceptions are copied, so every exception in the
            ' reply carries text.
            SetExceptionsInfo(exceptions)


            'Start constructing root response objects
            Dim lExceptions As New List(Of WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception)
            If exceptions IsNot Nothing Then
                For Each e In exceptions
                    ' Assigning the enum to an Integer keeps its numeric code, for example 2021.
                    Dim cCode As Integer = e.Code
                    Dim cMessage As String = e.Message
                    Dim cInnerException As WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception = Nothing
                    ' Only one level of InnerException is copied; any deeper ones are dropped from
                    ' the reply.
                    If e.InnerException IsNot Nothing Then
                        cInnerException = New WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception With {
                        .Code = e.InnerException.Code,
                        .Message = e.InnerException.Message
                        }
                    End If
                    lExceptions.Add(New WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception With {
                    .Code = cCode,
                    .Message = cMessage,
                    .InnerException = cInnerException
                    })
                Next
            End If

            Dim lSipAccounts As List(Of WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount) = Nothing
            If sipAccount IsNot Nothing Then
                lSipAccounts = New List(Of WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount)
                Dim pList As New List(Of WelbevioStructures.ResponseXML.Param)
                With pList
                    ' Every public property of the SIP account except UniqueIDOfAccount becomes a
                    ' Name/Value param through reflection; UniqueIDOfAccount is sent as its own
                    ' field instead.
                    For Each pc As Reflection.PropertyInfo In GetType(HandlerRequest.c_SipAccount).GetProperties.ToList
                        If pc.Name <> "UniqueIDOfAccount" Then
                            .Add(New WelbevioStructures.ResponseXML.Param With {
                            .Name = pc.Name,
                            .Value = CStr(pc.GetValue(sipAccount))
                            })
                        End If
                    Next
                End With
                lSipAccounts.Add(New WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount With {
                                  .Table = "tblSettingsSIPAccountsValues",
                                  .prefix = "attr_SIPAcc_",
                                  .UniqueIDOfAccount = sipAccount.UniqueIDOfAccount,
                                  .Params = pList
                })
            End If

            'Start constructing the encrypted part of the response
            Dim encData As New WelbevioStructures.ResponseXML.EncryptedProvisioningData
            If license IsNot Nothing Then
                ' Booleans become '1' or '0' and dates use the yyyy-MM-ddTHH-mm-ss format.
                ' NumberOfLicenses fills three separate fields.
                Dim lc As New HandlerRequest.c_License With {
                    .SDKLicensedFunctionality = license.SDKLicensedFunctionality,
                    .CustomerNumber = license.CustomerNumber,
                    .LicenseKey = license.LicenseKey,
                    .IsCurrentlyInTrialMode = CStr(IIf(license.IsTrial, 1, 0)),
                    .IsLicenseKeyActive = CStr(If(license.IsActive, 1, 0)),
                    .CachedValueAvailableNumOfLicenses = CStr(license.NumberOfLicenses),
                    .CachedValueTotalNumOfLicensesAllowed = CStr(license.NumberOfLicenses),
                    .HasThisInstallationBeenActivated = CStr(IIf(license.Registered, 1, 0)),
                    .InvoiceNumber = license.InvoiceNumber,
                    .LicenseDate = Format(license.LicenseDate, "yyyy-MM-ddTHH-mm-ss"),
                    .ValidUntil = Format(license.ValidUntil, "yyyy-MM-ddTHH-mm-ss"),
                    .Registered = CStr(IIf(license.Registered, 1, 0)),
                    .NumberOfLicenses = CStr(license.NumberOfLicenses),
                    .RegisteredPhones = CStr(license.RegisteredPhones),
                    .ActionLicenseCheckSuccess = CStr(IIf(license.ActionLicenseCheckSuccess, 1, 0)),
                    .ActionRegistrationSuccess = CStr(IIf(license.ActionRegistrationSuccess, 1, 0)),
                    .ActionUnregistrationSuccess = CStr(IIf(license.ActionUnregistrationSuccess, 1, 0))
                }
                Dim pList As New List(Of WelbevioStructures.ResponseXML.Param)
                ' Properties whose text is null or empty are left out; for example, an empty
                ' InvoiceNumber does not appear, while '0' flags are kept.
                For Each pc As Reflection.PropertyInfo In GetType(HandlerRequest.c_License).GetProperties.ToList
                    Dim cv As String = CStr(pc.GetValue(lc))
                    If Not String.IsNullOrEmpty(cv) Then
                        pList.Add(New WelbevioStructures.ResponseXML.Param With {
                        .Name = pc.Name,
                        .Value = cv
                        })
                    End If
                Next

                Dim wLicense As New WelbevioStructures.ResponseXML.EncryptedProvisioningData.c_License With {
                    .Params = pList
                }
                encData.License = wLicense
            End If

            If polling IsNot Nothing Then
                Dim pList As New List(Of WelbevioStructures.ResponseXML.Param)
                ' Uses the same reflection pattern over Polling's properties, again omitting empty
                ' ones.
                For Each pc As Reflection.PropertyInfo In GetType(Response_Polling.Polling).GetProperties.ToList
                    Dim cv As String = CStr(pc.GetValue(polling))
                    If Not String.IsNullOrEmpty(cv) Then
                        pList.Add(New WelbevioStructures.ResponseXML.Param With {
                        .Name = pc.Name,
                        .Value = cv
                        })
                    End If
                Next

                Dim wPolling As New WelbevioStructures.ResponseXML.EncryptedProvisioningData.c_Polling With {
                    .Params = pList
                }
                encData.Polling = wPolling
            End If

            If autoConfig IsNot Nothing Then
                Dim pList As New List(Of WelbevioStructures.ResponseXML.Param)
                ' Autoconfig params are copied as given, empty values included.
                For Each pAutoConfig As Response_Autoconfig.Autoconfig.Param In autoConfig.Params
                    pList.Add(New WelbevioStructures.ResponseXML.Param With {
                    .Name = pAutoConfig.Name,
                    .Value = pAutoConfig.Value
                    })
                Next
                Dim wAutoconfig As New WelbevioStructures.ResponseXML.EncryptedProvisioningData.c_Autoconfig With {
                    .Params = pList
                }
                encData.Autoconfig = wAutoconfig
            End If

            'convert encrypted part of the response in encrypted string with AES
            Dim xRootEncData As System.Xml.XmlDocument = Data.GenericToXML(encData, "root")
            Dim byteEncData() As Byte = XML.Converts.XmlDocToBytes(xRootEncData)
            Dim strEncData As String = AESCrypto.Encryption.Bytes2String(byteEncData, AES_Encryption_SDK_INTERN_KEY)


            'construct the root resposne object with exceptions list, sip accounts list and encrypted provisioning data
            Dim rValue As New WelbevioStructures.ResponseXML.RootProvisioning With {
            .Provisioning = New WelbevioStructures.ResponseXML.RootProvisioning.c_Provisioning With {
            .Exceptions = lExceptions,
            .SipAccounts = lSipAccounts,
            .EncryptedProvisioningData = strEncData
            }
            }


            Dim xOutput As System.Xml.XmlDocument = Data.GenericToXML(rValue, "root")

            Dim res As Object = Nothing

            ' Bytes and XMLString return the whole document with the exceptions readable. Base64
            ' returns that string Base64-encoded as UTF-8. EncryptedString returns only the inner
            ' encrypted part. Any other value returns Nothing.
            If outputFormat = Enums.XmlOutputFormat.Bytes Then      'encrypted result/byte array 
                res = XML.Converts.XmlDocToBytes(xOutput)
            ElseIf outputFormat = Enums.XmlOutputFormat.Base64 Then 'encrypted result/byte array / base64String 
                res = XML.Converts.XmlDocToString(xOutput)
                res = Common.Base64Encode(res, Common.Base64Coding.UTF8)
            ElseIf outputFormat = Enums.XmlOutputFormat.XMLDocument Then
                res = xOutput
            ElseIf outputFormat = Enums.XmlOutputFormat.XMLString Then
                res = XML.Converts.XmlDocToString(xOutput)
            ElseIf outputFormat = Enums.XmlOutputFormat.EncryptedString Then
                res = strEncData
            End If

            Return res

        End Function

    End Class
End Class
End Namespace
