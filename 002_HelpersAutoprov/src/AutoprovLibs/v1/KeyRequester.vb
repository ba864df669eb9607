Imports System.Text

Namespace AutoprovLibs.v1

    ''' <summary>
    ''' Answers of the licence-key service (services.aspx?RequestLicense_v2016) for key requests.
    ''' </summary>
    Public Class KeyRequester

        ''' <summary>
        ''' The body returned for a phone licence key request. It has the form of every other answer
        ''' of that service (PhoneLicensing.ResponseRequestLicense): a text encrypted with the
        ''' request's session id by HelpersNinjaTools.EncryptString, here as UTF-8 bytes. The
        ''' requester reads it as the remote path of licensing.aspx does: DecryptString with its
        ''' session id, then a text starting with "ERROR" is "ERROR;code;description", anything
        ''' else is the key (20 hex digits, JugglerLicenser.GetClearCode-clean).
        ''' The key is answered when it was saved; a test request (isTest) gets it in any case,
        ''' since a test does not depend on the key being stored. Otherwise: an empty key gives
        ''' ERROR;1015 and a key that could not be saved ERROR;1014.
        ''' </summary>
        Public Shared Function BuildResponse(ByVal sessionID As String, ByVal requestType As HelpersAutoprov.Enums.ServiceRequestType, ByVal saved As Boolean, ByVal licenseKey As String, ByVal isTest As Boolean) As Byte()
            Dim typeName As String = [Enum].GetName(GetType(HelpersAutoprov.Enums.ServiceRequestType), requestType)
            If typeName Is Nothing Then typeName = CInt(requestType).ToString

            Dim answer As String
            If String.IsNullOrEmpty(licenseKey) Then
                answer = String.Format("ERROR;1015;BuildResponse({0}), no license key", typeName)
            ElseIf saved OrElse isTest Then
                answer = licenseKey
            Else
                answer = String.Format("ERROR;1014;BuildResponse({0}), the license key could not be saved", typeName)
            End If

            Dim encrypted As String = HelpersAutoprov.HelpersNinjaTools.EncryptString(answer, If(sessionID, ""))
            Return Encoding.UTF8.GetBytes(encrypted)
        End Function

    End Class

End Namespace
