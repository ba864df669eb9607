' Defines the XML shapes of a provisioning response and a QueryString class that checks an
' incoming provisioning request. The response types are plain serializable classes: nested classes
' map to elements and attributes, and ShouldSerialize methods drop attributes that have no value.
' QueryString's constructor reads the current HTTP request and looks up a profile by the
' schemeguid parameter. It then decrypts the "str" parameter with that profile's param salt and
' parses the result into qsParams. Each failed check is recorded as a code in Exceptions rather
' than thrown, so callers must inspect that list after construction.
Imports AutoprovLibs.Sandbox.WelbevioProvisioing.QueryString
Imports AutoprovLibs.Sandbox.WelbevioProvisioing.Structures

Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2017
Imports AutoprovLibs.v2


Imports System.Xml
Imports System.Xml.Serialization

Namespace AutoprovLibs.Sandbox.WelbevioProvisioing

    Public Class Structures

        Public Class ResponseXML


            ''' <summary>
            ''' Root object: it wraps a single provisioning element.
            ''' </summary>
            Public Class RootProvisioning

                <XmlElement("provisioning")>
                Public Property Provisioning As c_Provisioning

                Public Class Enums
                    Public Enum SetValue
                        Always = 1
                        Never = 2
                        IfExists = 3
                        IfNotExists = 4
                    End Enum
                End Class

                Public Class c_Provisioning

                    ''' <summary>
                    ''' XmlArray with XmlArrayItem writes a wrapper element &lt;Exceptions&gt;
                    ''' holding &lt;Exception&gt; children. The Params lists below use a bare
                    ''' XmlElement instead, so their &lt;param&gt; elements repeat directly with no
                    ''' wrapper.
                    ''' </summary>
                    <XmlArray("Exceptions")>
                    <XmlArrayItem("Exception")>
                    Public Property Exceptions As List(Of c_Exception)

                    <XmlArray("SIPAccounts")>
                    <XmlArrayItem("SIPAccount")>
                    Public Property SipAccounts As List(Of c_SipAccount)

                    ''' <summary>
                    ''' Serialized as an ordinary string element; the serializer does not parse its
                    ''' content.
                    ''' </summary>
                    <XmlElement("EncryptedProvisioningData")>
                    Public Property EncryptedProvisioningData As String

                    Public Class c_Exception
                        Public Property Code As Integer
                        Public Property Message As String
                        ''' <summary>
                        ''' Self-referencing, so exceptions can nest to any depth; a chain ends
                        ''' where InnerException is Nothing.
                        ''' </summary>
                        Public Property InnerException As c_Exception
                    End Class

                    Public Class c_SipAccount
                        <XmlAttribute("table")>
                        Public Property Table As String

                        <XmlAttribute("prefix")>
                        Public Property prefix As String

                        <XmlAttribute("UniqueIDOfAccount")>
                        Public Property UniqueIDOfAccount As String

                        <XmlElement("param")>
                        Public Property Params As List(Of Param)
                    End Class

                End Class
            End Class

            Public Class Param
                <XmlAttribute("setvalue")>
                Public Property SetValue As String

                ''' <summary>
                ''' XmlSerializer calls ShouldSerialize&lt;Property&gt; to decide whether to write
                ''' that member, so the setvalue attribute is omitted when it is Nothing or "".
                ''' </summary>
                Public Function ShouldSerializeSetValue() As Boolean
                    Return Not String.IsNullOrEmpty(SetValue)
                End Function

                <XmlAttribute("name")>
                Public Property Name As String

                <XmlAttribute("value")>
                Public Property Value As String

                <XmlAttribute("encrypted")>
                Public Property Encrypted As Boolean

                ''' <summary>
                ''' The encrypted attribute is written only when True, so False is expressed by
                ''' leaving the attribute out.
                ''' </summary>
                Public Function ShouldSerializeEncrypted() As Boolean
                    Return Encrypted
                End Function
            End Class

            Public Class EncryptedProvisioningData
                <XmlElement("license")>
                Public Property License As c_License

                <XmlElement("licensing")>
                Public Property Licensing As c_Licensing

                <XmlElement("autoconfig")>
                Public Property Autoconfig As c_Autoconfig

                <XmlElement("polling")>
                Public Property Polling As c_Polling


                Public Class c_License
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)
                End Class

                Public Class c_Licensing
                    <XmlElement("WebLicURLs")>
                    Public Property WebLicURLs As shared_URLs

                    <XmlElement("LicURLs")>
                    Public Property LicURLs As shared_URLs
                End Class

                Public Class c_Autoconfig
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)

                    <XmlElement("AutoConfigURLs")>
                    Public Property AutoConfigURLs As shared_URLs
                End Class

                Public Class c_Polling
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)

                    <XmlElement("PollURLs")>
                    Public Property PollURLs As shared_URLs
                End Class

                Public Class c_Update
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)


                    <XmlElement("UpdateURLs")>
                    Public Property UpdateURLs As shared_URLs
                End Class

                ''' <summary>
                ''' Used by every URL section of the licensing, autoconfig, polling and update
                ''' blocks; each of them is only a list of param elements.
                ''' </summary>
                Public Class shared_URLs
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)
                End Class

                Public Class ParamNames
                    Public Const LicURL As String = "LicURL"
                    Public Const WebLicURL As String = "WebLicURL"

                    Public Const PollURL As String = "PollURL"

                    Public Const AutoConfigURL As String = "AutoConfigURL"

                    Public Const UpdateURL As String = "UpdateURL"
                End Class

            End Class

        End Class

    End Class

    Public Class QueryString
        ''' <summary>
        ''' The constructor records these numeric values in qsException.exCode.
        ''' </summary>
        Public Enum ExceptionCode
            empty_scheme_guid = 2013
            profile_not_found = 2021
            profile_has_no_brand_id_defined = 2211
            profile_defined_brand_id_is_0 = 2213
            profile_has_no_param_salt_defined = 2231
            scheme_guid_not_defined_in_encrypted_data = 3465
            brand_id_not_defined_in_encrypted_data = 3471
            phone_id_not_defined_in_encrypted_data = 3482
            scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581
            brand_id_in_qs_does_not_match_with_encrypted_data = 3583
        End Enum

        Public Property Exceptions As List(Of qsException)
        Public Property Params As qsParams
        Public Property ProfileName As String

        ''' <summary>
        ''' All parsing and validation run here, so a new instance is already fully checked.
        ''' </summary>
        Public Sub New()
            Exceptions = New List(Of qsException)()

            ' The request comes from HttpContext.Current, so this must be constructed while an
            ' ASP.NET request is being handled.
            Dim request = Web.HttpContext.Current.Request

            Dim qs_scheme_guid = request.Params("schemeguid")
            Dim qs_download_params = request.Params("str")

            ' The checks up to the salt lookup return right after adding their code, so at most
            ' one of those codes is recorded and the later fields stay unset.
            If String.IsNullOrEmpty(qs_scheme_guid) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.empty_scheme_guid})
                Return
            End If


            Dim apr As v2.Structures.AutoprovProfile = HelpersAutoprov.Profiles.GetProfile(qs_scheme_guid)

            If apr Is Nothing OrElse String.IsNullOrEmpty(apr.Scheme.GUID) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.profile_not_found})
                Return
            Else
                ProfileName = apr.Scheme.Description
            End If

            Dim _brandIDParam As HelpersAutoprov.PhoneParams.AprParam = apr.AprParams.Find(Function(x) x.Name = "\Brand\BrandID")

            ' The brand ID must be numeric: "12" passes, while a missing param, "" or "abc" all
            ' add code 2211.
            If _brandIDParam Is Nothing OrElse Not IsNumeric(_brandIDParam.Value) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.profile_has_no_brand_id_defined})
                Return
            End If

            ' The salt value is the key handed to the decryption call below.
            Dim _paramSaltParam As HelpersAutoprov.PhoneParams.AprParam = apr.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt")

            If _paramSaltParam Is Nothing OrElse String.IsNullOrEmpty(_paramSaltParam.Value) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.profile_has_no_param_salt_defined})
                Return
            End If

            Dim _paramPartnerID As HelpersAutoprov.PhoneParams.AprParam = apr.AprParams.Find(Function(x) x.Name = "\Brand\PartnerID")

            Try
                ' Query-string decoding turns an unescaped '+' into a space, so spaces are turned
                ' back into '+' before decrypting.
                qs_download_params = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(Replace(qs_download_params, " ", "+"), _paramSaltParam.Value)
            Catch ex As Exception
                ' Any decryption error is swallowed, and the parser then receives Nothing instead
                ' of a decrypted string.
                qs_download_params = Nothing
            End Try

            ' The decrypted text is split on ';' into the named qsParams properties.
            Me.Params = HelpersObnorelPublic.Data.QueryStringToObject(Of qsParams)(qs_download_params, ";")

            ' The profile's PartnerID replaces any partnerID parsed from the decrypted text.
            If _paramPartnerID IsNot Nothing AndAlso Me.Params IsNot Nothing Then
                Me.Params.partnerID = _paramPartnerID.Value
            End If

            ' From here on, no check returns early, so several codes can pile up. For example, an
            ' empty schemeguid adds both 3465 and 3581.
            If String.IsNullOrEmpty(Me.Params.schemeguid) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.scheme_guid_not_defined_in_encrypted_data})
            End If
            If String.IsNullOrEmpty(Me.Params.brandid) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.brand_id_not_defined_in_encrypted_data})
            End If
            If String.IsNullOrEmpty(Me.Params.phoneid) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.phone_id_not_defined_in_encrypted_data})
            End If

            ' String.Equals compares ordinally and is case-sensitive: "abc" in the query against
            ' "ABC" in the decrypted data adds 3581.
            If Not String.Equals(Me.Params.schemeguid, qs_scheme_guid) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.scheme_guid_in_qs_does_not_match_with_encrypted_data})
            End If
            ' The brand IDs are compared as text, not numbers, so a decrypted "07" does not match
            ' a profile value of "7".
            If Not String.Equals(Me.Params.brandid, _brandIDParam.Value) Then
                Exceptions.Add(New qsException() With {.exCode = ExceptionCode.brand_id_in_qs_does_not_match_with_encrypted_data})
            End If

        End Sub

        Public Class qsException
            ''' <summary>
            ''' Only exCode is set by the constructor, and it holds the enum's integer value.
            ''' </summary>
            Public Property ex As ExceptionCode
            Public Property exCode As Integer
            Public Property exMessage As String
        End Class

        ''' <summary>
        ''' Filled from the decrypted "str" text, apart from partnerID, which comes from the
        ''' profile.
        ''' </summary>
        Public Class qsParams
            Public Property lang As String
            Public Property licensekey As String
            Public Property phoneid As String
            Public Property prevphoneid As String
            Public Property username As String
            Public Property brandid As String
            Public Property schemeguid As String
            Public Property partnerID As String
        End Class

    End Class

End Namespace
