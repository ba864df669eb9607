' Holds one request as a plain object graph with no logic or validation: a SIP account, a license
' record and a licensing section holding two URL lists.
Namespace AutoprovLibs.Sandbox.WelbevioProvisioing
Public Class HandlerRequest
    ''' <summary>
    ''' SipAccount, License and Licensing have no initializer, so each is Nothing on a new
    ''' HandlerRequest until a caller assigns it; check for that before reading their members.
    ''' </summary>
    Public Property SipAccount As c_SipAccount
    Public Property License As c_License
    Public Property Licensing As c_Licensing

    Public Class c_SipAccount
        Public Property UniqueIDOfAccount As String
        Public Property Registrar As String
        Public Property Realm As String
        Public Property UserName As String
        Public Property Password As String
        Public Property AuthUSer As String
        Public Property INTEGERUsername As String
        Public Property INTEGERPassword As String
        Public Property INTEGERArchiveURL As String
        ''' <summary>
        ''' Switches, ports and timeouts are kept as String, so conversion to numbers or flags, and
        ''' handling of empty or malformed text, falls to the code that reads this object.
        ''' </summary>
        Public Property DisableVideo As String
        Public Property SocketType As String
        Public Property SIPPort As String
        Public Property RegisterExpires As String
        Public Property DNSServer As String
        Public Property Anonymous As String
        Public Property DTMFInbandOutband As String
        Public Property UseExternalIP As String
    End Class

    Public Class c_License
        Public Property SchemeGUID As String
        Public Property LanguageID As String
        Public Property SymmetricEncryptionCapabilities As String
        Public Property AsymmetricEncryptionCapabilities As String
        ''' <summary>
        ''' Dates, day counts and license counts in this class are strings too; nothing here parses
        ''' or compares them, so their format is whatever the producer supplied.
        ''' </summary>
        Public Property LastSuccessfulLicCheck As String
        Public Property LastTryToCheckLic As String
        Public Property NumOfDaysSinceLastSuccessfulLicCheck As String
        Public Property PartnerID As String
        Public Property BrandID As String
        Public Property SDKLicensedFunctionality As String
        Public Property CustomerNumber As String
        Public Property LicenseKey As String
        Public Property IsCurrentlyInTrialMode As String
        Public Property IsLicenseKeyActive As String
        Public Property HasThisInstallationBeenActivated As String
        Public Property CachedValueTotalNumOfLicensesAllowed As String
        Public Property CachedValueAvailableNumOfLicenses As String
        Public Property TrialExpiryDays As String
        Public Property WaitingPeriodDaysSinceLastSuccessfulLicCheck As String
        Public Property InvoiceNumber As String
        Public Property LicenseDate As String
        Public Property ValidUntil As String
        Public Property Registered As String
        Public Property NumberOfLicenses As String
        Public Property RegisteredPhones As String

        Public Property ActionRegistrationSuccess As String
        Public Property ActionUnregistrationSuccess As String
        Public Property ActionLicenseCheckSuccess As String

    End Class

    Public Class c_Licensing
        ''' <summary>
        ''' Both lists are created with New, so a fresh c_Licensing starts with empty lists, not
        ''' Nothing, and items can be added directly; assigning the property can still replace them.
        ''' </summary>
        Public Property WebLicURLs As New List(Of URL)
        Public Property LicURLs As New List(Of URL)

        Public Class URL
            Public Property URL As String
            ''' <summary>
            ''' SetValue is the file's only non-string member and defaults to 0 when not set.
            ''' </summary>
            Public Property SetValue As Integer
        End Class
    End Class


End Class
End Namespace
