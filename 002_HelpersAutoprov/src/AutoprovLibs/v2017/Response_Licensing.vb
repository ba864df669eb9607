Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' The whole object is serialized only by the obsolete BuildXML variant; the current BuildXML
    ''' reads just the nested License.
    ''' </summary>
    Public Class Response_Licensing

        Public Property RequestType As Enums.RequestType
        Public Property RequestTypeString As String
        Public Property RequestData As IncomingParams.Licensing
        Public Property Exceptions As List(Of Exception)
        Public Property LicenseData As License

        ''' <summary>
        ''' License state that Services fills and Tools.BuildXML turns into name/value params.
        ''' Tools.InitResponseLicense gives every field its starting value, so fields a handler does
        ''' not set keep those defaults.
        ''' </summary>
        Public Class License
            Public Class Enums
                ''' <summary>
                ''' Services compares each phone entry's PhoneStatus against these values to count
                ''' registered phones and to find the caller's own entry.
                ''' </summary>
                Public Enum PhoneStatus
                    Registered = 0
                    Unregistered = 1
                End Enum
            End Class
            Public Enum ActionType
                ActionRegistration = 0
                ActionUnregistration = 1
                ActionLicenseCheck = 2
            End Enum

            Public Property SchemeGUID As String
            Public Property MachineID As String
            Public Property BrandID As Integer
            Public Property IsActive As Boolean
            Public Property IsTrial As Boolean
            Public Property LicenseKey As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            Public Property LicenseDate As Date
            ''' <summary>
            ''' A year of 1899 or earlier means there is no end date. Services and
            ''' Tools.SetExpiryDays skip every date check unless ValidUntil.Year is above 1899.
            ''' </summary>
            Public Property ValidUntil As Date
            Public Property NumberOfLicenses As Integer
            Public Property TrialRequestedOn As Date
            ''' <summary>
            ''' Tools.SetExpiryDays fills these from ValidUntil minus the current time for a trial
            ''' license; for any other license it sets all three to zero.
            ''' </summary>
            Public Property ExpiryDays As Integer
            Public Property ExpiryHours As Integer
            Public Property ExpiryMinutes As Integer
            Public Property Registered As Boolean
            Public Property ActionRegistrationSuccess As Boolean
            Public Property ActionUnregistrationSuccess As Boolean
            Public Property ActionLicenseCheckSuccess As Boolean
            Public Property RegisteredPhones As Integer
            Public Property Params As New List(Of Param)
            Public Property SDKLicensedFunctionality As String

            ''' <summary>
            ''' Skip is either a value taken from the scheme's '\skiplist' parameter or 'ALWAYS'
            ''' when the value comes from the license code itself; see Services.SetPhoneLicense.
            ''' </summary>
            Public Class Param
                Public Property Name As String
                Public Property Value As String
                Public Property Skip As String
            End Class
        End Class
    End Class
End Class
End Namespace
