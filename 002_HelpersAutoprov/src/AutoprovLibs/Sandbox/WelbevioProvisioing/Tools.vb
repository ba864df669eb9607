' Builds two pieces of sandbox provisioning test data. The first method builds a test URL. It
' looks up the profile for a scheme GUID and reads the brand ID and parameter salt from it. It
' then joins name=value pairs with semicolons, encrypts the result with the salt, and appends it
' as the str query value next to the plain scheme GUID. The second method turns a HandlerRequest
' into a provisioning XmlDocument: SIP account values stay in clear, while license, licensing URL,
' autoconfig and polling settings are serialized, encrypted into one string and embedded beside
' the accounts. The two methods share no state and can be called in any order.
Imports System.Web
Imports System.Xml
Imports System.Text

Namespace AutoprovLibs.Sandbox.WelbevioProvisioing
Public Class Tools

    ''' <summary>
    ''' Returns a URL whose str parameter carries the encrypted settings for the given scheme; when
    ''' no usable profile exists, the URL carries a marker suffix and no encrypted data.
    ''' </summary>
    Public Shared Function BuildPartnerProvisioningURL(schemeGUID As String) As String

        Dim sb As New Text.StringBuilder
        ' The base address is fixed to a local test page, so the result only works against the
        ' machine that runs it.
        sb.Append("http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_welbevio_provioning.aspx")

        Dim PProfile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)
        ' A missing profile and a profile whose scheme GUID is null or empty both end here; for
        ' example, GUID "abc" yields the base URL plus "?no_profile_found_for_scheme_guid__abc".
        If PProfile Is Nothing OrElse String.IsNullOrEmpty(PProfile.Scheme.GUID) Then
            sb.Append("?no_profile_found_for_scheme_guid__" & schemeGUID)
            Return sb.ToString
        End If

        Dim phoneid As String = "121ca157-2924-40Dc-a8b5-935b1f23ccd8-a6551cf59dd28e62c31991329f831dc700000000000000000000000000000000"
        Dim _prevphoneid As String = ""
        Dim _adminUserName As String = "ALPHA"
        ' Both lookups match the parameter name exactly, including the leading backslash, and read
        ' Value from whatever Find returns.
        Dim _brandID As Integer = PProfile.AprParams.Find(Function(x) x.Name = "\Brand\BrandID").Value
        ' The salt is the key passed to the encryption below, so anything reading str must use the
        ' same profile value to decrypt it.
        Dim _paramSalt As String = PProfile.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt").Value

        'Params
        Dim _params = New ArrayList From {
            "lang=" & "1031",
            "licensekey=",
            "phoneid=" & phoneid,
            "prevphoneid=" & _prevphoneid,
            "username=" & _adminUserName,
            "brandid=" & _brandID,
            "schemeguid=" & schemeGUID
        }

        ' The pairs are joined with ";" in list order, for example
        ' "lang=1031;licensekey=;phoneid=…". Empty values such as licensekey and prevphoneid still
        ' add a bare "name=" entry. The scheme GUID appears both inside the encrypted string and
        ' in clear in the next parameter.
        sb.AppendFormat("?str={0}", v2017.Cloud.AESCrypto.Encryption.String2String(HelpersObnorelPublic.Common.ArrayToString(_params, ";"), _paramSalt))
        sb.AppendFormat("&schemeguid={0}", schemeGUID)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the configuration xml.
    ''' </summary>
    ''' <param name="incomingData">The incoming data.</param>
    Public Shared Function BuildConfigurationXML(incomingData As HandlerRequest) As XmlDocument

        ' The list holds a single entry, built from the request's one SipAccount; its fixed table
        ' name and prefix identify where the values belong.
        Dim s_SipAccounts As New List(Of Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount)
        s_SipAccounts.Add(New Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount With {
                      .Table = "tblSettingsSIPAccountsValues",
                      .prefix = "attr_SIPAcc_",
                      .UniqueIDOfAccount = incomingData.SipAccount.UniqueIDOfAccount,
                      .Params = (Function()
                                     ' Builds the account's Params by reflection, so adding a
                                     ' public property to HandlerRequest.c_SipAccount
                                     ' automatically adds a Param with that property's name and
                                     ' value.
                                     Dim prms = New List(Of Structures.ResponseXML.Param)
                                     With prms
                                         'dynamic part 
                                         For Each prop As Reflection.PropertyInfo In GetType(HandlerRequest.c_SipAccount).GetProperties.ToList()
                                             ' UniqueIDOfAccount is already set on the account
                                             ' itself, and skipping it here keeps it from
                                             ' appearing twice.
                                             If prop.Name = "UniqueIDOfAccount" Then Continue For

                                             ' Params follow the order GetProperties returns,
                                             ' which .NET does not guarantee to be declaration
                                             ' order.
                                             .Add(New Structures.ResponseXML.Param With {
                                                 .Name = prop.Name,
                                                 .Value = prop.GetValue(incomingData.SipAccount)
                                             })
                                         Next
                                     End With
                                     Return prms
                                 End Function)()})

        ' Every public property of HandlerRequest.c_License is copied without exclusions, read
        ' from incomingData.License.
        Dim s_License As New Structures.ResponseXML.EncryptedProvisioningData.c_License With {
                .Params = (Function()
                               Dim prms = New List(Of Structures.ResponseXML.Param)
                               With prms

                                   'dynamic part 
                                   For Each prop As Reflection.PropertyInfo In GetType(HandlerRequest.c_License).GetProperties.ToList()
                                       .Add(New Structures.ResponseXML.Param With {
                                                 .Name = prop.Name,
                                                 .Value = prop.GetValue(incomingData.License)
                                            })
                                   Next
                               End With
                               Return prms
                           End Function)()}

        Dim s_Licensing As New Structures.ResponseXML.EncryptedProvisioningData.c_Licensing With {
                .WebLicURLs = New Structures.ResponseXML.EncryptedProvisioningData.shared_URLs With {
                    .Params = (Function()
                                   Dim prms = New List(Of Structures.ResponseXML.Param)
                                   With prms
                                       ' Each web licensing URL becomes one Param named WebLicURL;
                                       ' a true SetValue flag becomes 1 and false becomes 0. An
                                       ' empty URL list yields an empty Params list.
                                       For Each licUrl As HandlerRequest.c_Licensing.URL In incomingData.Licensing.WebLicURLs
                                           .Add(New Structures.ResponseXML.Param With {
                                                    .Name = "WebLicURL",
                                                    .SetValue = IIf(licUrl.SetValue, 1, 0),
                                                    .Value = licUrl.URL
                                            })
                                       Next
                                   End With
                                   Return prms
                               End Function)()},
                .LicURLs = New Structures.ResponseXML.EncryptedProvisioningData.shared_URLs With {
                    .Params = (Function()
                                   Dim prms = New List(Of Structures.ResponseXML.Param)
                                   With prms
                                       ' Mirrors the block above for LicURLs, with each entry
                                       ' named LicURL.
                                       For Each licUrl As HandlerRequest.c_Licensing.URL In incomingData.Licensing.LicURLs
                                           .Add(New Structures.ResponseXML.Param With {
                                                    .Name = "LicURL",
                                                    .SetValue = IIf(licUrl.SetValue, 1, 0),
                                                    .Value = licUrl.URL
                                            })
                                       Next
                                   End With
                                   Return prms
                               End Function)()}}

        ' The autoconfig values are constants and do not depend on the request; every entry
        ' carries SetValue "1".
        Dim s_Autoconfig As New Structures.ResponseXML.EncryptedProvisioningData.c_Autoconfig With {
                .Params = (Function()
                               Dim prms = New List(Of Structures.ResponseXML.Param)
                               With prms
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigEnabled", .Value = "1"})
                                   ' 600 seconds is a ten-minute resync interval.
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigResyncTimerSeconds", .Value = "600"})
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigResyncCommandAllowed", .Value = "1"})
                                   ' Two entries share the name AutoConfigURL, so both URLs are
                                   ' kept in the output in this order rather than one replacing
                                   ' the other.
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigURL", .Value = "https://val.host-a.example/NinjaAutoprov/xwcg.aspx"})
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigURL", .Value = "https://val.host-b.example/NinjaAutoprov/xwcg.aspx"})
                               End With
                               Return prms
                           End Function)()}

        Dim s_Polling As New Structures.ResponseXML.EncryptedProvisioningData.c_Polling With {
                .Params = (Function()
                               Dim prms = New List(Of Structures.ResponseXML.Param)
                               With prms
                                   ' The polling settings are also fixed, using the same SetValue
                                   ' "1" convention as the autoconfig block.
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollKeepAliveActivated", .Value = "1"})
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollKeepAliveTimerSeconds", .Value = "300"})
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollIgnoreOfflineResponse", .Value = "1"})
                                   ' These two entries are sent with empty values while still
                                   ' marked SetValue "1".
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollLastActionID", .Value = ""})
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollLastMessageID", .Value = ""})
                                   .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollMaxErrorCount", .Value = "99999"})
                               End With
                               Return prms
                           End Function)(),
                .PollURLs = New Structures.ResponseXML.EncryptedProvisioningData.shared_URLs With {
                    .Params = (Function()
                                   Dim prms = New List(Of Structures.ResponseXML.Param)
                                   With prms
                                       ' Three PollURL entries are emitted in this fixed order,
                                       ' each with SetValue 1.
                                       .Add(New Structures.ResponseXML.Param With {.Name = "PollURL", .SetValue = 1, .Value = "https://val.host-a.example/NinjaAutoprov/poll.aspx"})
                                       .Add(New Structures.ResponseXML.Param With {.Name = "PollURL", .SetValue = 1, .Value = "https://val.host-c.example/NinjaAutoprov/poll.aspx"})
                                       .Add(New Structures.ResponseXML.Param With {.Name = "PollURL", .SetValue = 1, .Value = "https://val.host-d.example/NinjaAutoprov/poll.aspx"})

                                   End With
                                   Return prms
                               End Function)()}}

        ' SIP accounts are deliberately absent from this object, so they stay outside the
        ' encrypted section.
        Dim _root = New Structures.ResponseXML.EncryptedProvisioningData With {
            .License = s_License,
            .Licensing = s_Licensing,
            .Autoconfig = s_Autoconfig,
            .Polling = s_Polling
        }

        ' The inner object is serialized with "root" as its element name, then converted to bytes
        ' for encryption.
        Dim xDoc = HelpersObnorelPublic.Data.GenericToXML(Of Structures.ResponseXML.EncryptedProvisioningData)(_root, "root")
        Dim xDocB = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(xDoc)
        ' The bytes are encrypted with a fixed internal key rather than the profile salt, so the
        ' result does not vary by scheme.
        Dim encryptedB64 = v2017.Cloud.AESCrypto.Encryption.Bytes2String(xDocB, v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)

        ' The outer object pairs the clear SIP accounts with the encrypted string, which sits as
        ' opaque text inside the final document.
        Dim _rootProv = New Structures.ResponseXML.RootProvisioning With {
            .Provisioning = New Structures.ResponseXML.RootProvisioning.c_Provisioning With {
                .SipAccounts = s_SipAccounts,
                .EncryptedProvisioningData = encryptedB64
            }
        }

        ' The returned document also uses "root" as its root element; the encrypted inner XML is
        ' nested only as a string value.
        Return HelpersObnorelPublic.Data.GenericToXML(Of Structures.ResponseXML.RootProvisioning)(_rootProv, "root")
    End Function

End Class
End Namespace
