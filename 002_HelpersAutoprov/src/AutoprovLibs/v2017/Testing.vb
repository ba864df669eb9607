Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Builds test request URLs. Each body is a ';'-joined list of name=value pairs, encrypted with
    ''' the shared key in the form Services.DoTask decrypts and parses.
    ''' </summary>
    Public Class Testing

        ''' <summary>
        ''' SessionID comes from the current tick count, so each call produces a different URL.
        ''' Booleans are written as 1 or 0, and parentWindow is one of two fixed form names chosen
        ''' by the last argument.
        ''' </summary>
        Public Shared Function CreateUri_License(SchemeGUID As String, BrandID As String, PartnerID As String, MachineID As String, PrevMachinaID As String, LangCode As String, LicenseKey As String, CustomerNumber As String, SDKIsInDemoMode As Boolean, SoftwareVersion As String, BuildNumber As String, LocalPCUsername As String, parentWindowIsSettingEditor As Boolean) As String
            Dim values As New ArrayList
            Dim data As String
            Dim uri As System.Text.StringBuilder
            With values
                .Add("SessionID=" & Now.Ticks)
                .Add("SchemeGUID=" & SchemeGUID)
                .Add("BrandID=" & BrandID)
                .Add("PartnerID=" & PartnerID)
                .Add("MachineID=" & MachineID)
                .Add("PrevMachinaID=" & PrevMachinaID)
                .Add("LangCode=" & LangCode)
                .Add("LicenseKey=" & LicenseKey)
                .Add("CustomerNumber=" & CustomerNumber)
                .Add("PhoneState=")
                .Add("SDKIsInDemoMode=" & IIf(SDKIsInDemoMode, 1, 0))
                .Add("SoftwareVersion=" & SoftwareVersion)
                .Add("BuildNumber=" & BuildNumber)
                .Add("LocalPCUsername=" & LocalPCUsername)
                .Add("parentWindow=" & IIf(parentWindowIsSettingEditor, "TfrmSettingsEditor", "TfrmLicenseSplash"))
            End With
            data = Common.ArrayToString(values, ";")
            ' The Base64 text is appended without URL escaping. Any '+' in it therefore arrives as
            ' a space once URL-decoded, and Services.DoTask turns spaces back into '+'.
            data = AESCrypto.Encryption.String2String(data, AES_Encryption_SDK_INTERN_KEY)

            uri = New System.Text.StringBuilder
            uri.Append("http://localhost/Autoprov2016/Interface/licensing/devWelbevio/license.aspx")
            ' requ carries the numeric code, for example 12051 for FormLicensing, which the
            ' server's enum parse reads back.
            uri.AppendFormat("?requ={0}", CInt(Enums.RequestType.FormLicensing))
            uri.AppendFormat("&data={0}", data)
            Return uri.ToString
        End Function

        ''' <summary>
        ''' Works like CreateUri_License but for Polling. The scheme GUID is also sent unencrypted
        ''' as its own query parameter, and _t adds the current time formatted yyyy-MM-ddTHH-mm-ss.
        ''' </summary>
        Public Shared Function CreateUri_Polling(schemeGUID As String, MachineID As String, PrevMachinaID As String, LangCode As String, AccountGUID As String, LicenseKey As String, AppVersion As String, EncryptResponse As Boolean, ACSUsername As String, ACSPassword As String, IsDemo As Boolean) As String
            Dim values As New ArrayList
            Dim data As String
            Dim uri As System.Text.StringBuilder
            With values
                .Add("SchemeGUID=" & schemeGUID)
                .Add("MachineID=" & MachineID)
                .Add("PrevMachinaID=" & PrevMachinaID)
                .Add("LangCode=" & LangCode)
                .Add("AccountGUID=" & AccountGUID)
                .Add("LicenseKey=" & LicenseKey)
                .Add("AppVersion=" & AppVersion)
                .Add("EncryptResponse=" & IIf(EncryptResponse, 1, 0))
                .Add("ACSUsername=" & ACSUsername)
                .Add("ACSPassword=" & ACSPassword)
                .Add("IsDemo=" & IIf(IsDemo, 1, 0))
                .Add("_t=" & Format(Now, "yyyy-MM-ddTHH-mm-ss"))
            End With
            data = Common.ArrayToString(values, ";")
            data = AESCrypto.Encryption.String2String(data, AES_Encryption_SDK_INTERN_KEY)

            uri = New System.Text.StringBuilder
            uri.Append("http://localhost/Autoprov2016/Interface/poll.aspx")
            uri.AppendFormat("?requ={0}", CInt(Enums.RequestType.Polling))
            uri.AppendFormat("&schemeguid={0}", schemeGUID)
            uri.AppendFormat("&data={0}", data)
            Return uri.ToString
        End Function

    End Class
End Class
End Namespace
