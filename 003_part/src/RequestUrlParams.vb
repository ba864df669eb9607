Imports HelpersAutoprov
Imports AutoprovLibs.v2017

Namespace HelpersLicensing_2015

''' <summary>
''' The window of the softphone that opened the licence screen (the parentWindow value of the
''' request data).
''' </summary>
Public Enum ParentWindow
    NotSet = 0
    ''' <summary>TfrmSettingsEditor: the licence page of the softphone's settings.</summary>
    SETTINGS_EDITOR = 1
    ''' <summary>TfrmLicenseSplash: the activation window that an unlicensed softphone shows.</summary>
    ACTIVATOR = 2
End Enum

''' <summary>
''' The parameters of a licence screen request (and of its ajax handlers, which get the same
''' query string). The softphone sends requ=12051 (Cloud.Enums.RequestType.FormLicensing) and
''' data, the AES-encrypted (Cloud.AESCrypto, Cloud.AES_Encryption_SDK_INTERN_KEY) list of
''' "Name=Value" pairs joined by ";" that Cloud.Testing.CreateUri_License builds: SessionID,
''' SchemeGUID, BrandID, PartnerID, MachineID, PrevMachinaID, LangCode, LicenseKey,
''' CustomerNumber, PhoneState, SDKIsInDemoMode, SoftwareVersion, BuildNumber, LocalPCUsername,
''' parentWindow (names without regard to case). The Base64 text is not URL-encoded, so a "+"
''' arrives as a space and is put back. Another requ leaves every value empty. A failed decryption
''' is not thrown: AESDecryptionException holds its message.
''' </summary>
Public Class RequestUrlParams

    Public RequestType As Cloud.Enums.RequestType = Cloud.Enums.RequestType.NotSet
    Public AESDecryptionException As String = ""

    Public SessionID As String = ""
    Public SchemeGUID As String = ""
    Public BrandID As Integer
    Public PartnerID As Integer
    ''' <summary>The phone id (MachineID); LicID_Left is its left part (LICID.ParseLICID).</summary>
    Public LicID As String = ""
    Public LicID_Left As String = ""
    ''' <summary>The phone's previous id (PrevMachinaID), as sent; OldLicID(_Left) parsed as LicID.</summary>
    Public PreviousLicID As String = ""
    Public OldLicID As String = ""
    Public OldLicID_Left As String = ""
    Public LangCode As Integer
    Public LicenseKey As String = ""
    Public CuNr As String = ""
    Public PhoneState As String = ""
    Public SDKIsInDemoMode As Boolean
    Public isDemo As Boolean
    Public SoftwareVersion As String = ""
    Public LocalPCUsername As String = ""
    Public EnableTraces As String = ""
    Public Window As ParentWindow = ParentWindow.NotSet

    ''' <summary>
    ''' The scheme of SchemeGUID from the profiles (HelpersAutoprov.Profiles.GetProfile); a new
    ''' Scheme with GUID "" when there is none. schemeParams are its parameters.
    ''' </summary>
    Public scheme As New AutoprovLibs.v2.Structures.DB.Scheme
    Public schemeParams As New List(Of PhoneParams.AprParam)

    ''' <summary>
    ''' defaultLcid is the language when the request names none.
    ''' </summary>
    Public Sub New(ByVal request As HttpRequest, ByVal defaultLcid As Integer)
        LangCode = defaultLcid
        Integer.TryParse(request.QueryString("requ"), RequestType)
        If RequestType = Cloud.Enums.RequestType.FormLicensing Then ReadData(Replace(request.QueryString("data"), " ", "+"))
        If LangCode <= 0 Then LangCode = defaultLcid

        If SchemeGUID > "" Then
            Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = Profiles.GetProfile(SchemeGUID)
            If profile IsNot Nothing AndAlso profile.Scheme.GUID > "" Then
                scheme = profile.Scheme
                schemeParams = profile.AprParams
            End If
        End If
    End Sub

    Private Sub ReadData(ByVal encrypted As String)
        If String.IsNullOrEmpty(encrypted) Then Return
        Dim plain As String = Cloud.AESCrypto.Decryption.String2String(encrypted, Cloud.AES_Encryption_SDK_INTERN_KEY)
        If plain.StartsWith("[ERROR]") Then
            AESDecryptionException = plain
            Return
        End If

        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In plain.Split(";"c)
            Dim pos As Integer = pair.IndexOf("="c)
            If pos > 0 Then values(pair.Substring(0, pos).Trim) = pair.Substring(pos + 1)
        Next
        Dim value = Function(name As String) If(values.ContainsKey(name), values(name), "")

        SessionID = value("SessionID")
        SchemeGUID = value("SchemeGUID")
        Integer.TryParse(value("BrandID"), BrandID)
        Integer.TryParse(value("PartnerID"), PartnerID)
        Integer.TryParse(value("LangCode"), LangCode)
        LicenseKey = value("LicenseKey")
        CuNr = value("CustomerNumber")
        PhoneState = value("PhoneState")
        SDKIsInDemoMode = value("SDKIsInDemoMode") = "1"
        isDemo = SDKIsInDemoMode
        SoftwareVersion = value("SoftwareVersion")
        LocalPCUsername = value("LocalPCUsername")
        EnableTraces = value("EnableTraces")
        Select Case value("parentWindow")
            Case "TfrmSettingsEditor"
                Window = ParentWindow.SETTINGS_EDITOR
            Case "TfrmLicenseSplash"
                Window = ParentWindow.ACTIVATOR
        End Select

        LicID = value("MachineID")
        HelpersAutoprov.LICID.ParseLICID(LicID, LicID_Left)
        PreviousLicID = value("PrevMachinaID")
        OldLicID = PreviousLicID
        HelpersAutoprov.LICID.ParseLICID(OldLicID, OldLicID_Left)
    End Sub

End Class

End Namespace
