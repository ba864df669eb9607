Namespace AutoprovSharedLibs

    ''' <summary>
    ''' Data shared by the licensing server and its clients. LicenseCode and LicenseCodesPhoneID
    ''' are rows of ninja_keys_license_codes and ninja_keys_license_codes_phoneids (the columns of
    ''' HelpersAutoprov MySQL.vb, twins of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes(_phoneids)
    ''' and AutoprovLibs.v2017.Structures.LicenseCode), filled by Data.DataRowToGeneric and
    ''' exchanged serialized (PhoneLicensingX.ResponseActivationKey), hence Serializable.
    ''' Unset dates are 1899-12-31, as in the v2 structures.
    ''' </summary>
    Public Class Structures

        <Serializable>
        Public Class LicenseCode
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property ShopCustomerGUID As String
            Public Property ShopInvoiceGUID As String
            Public Property ShopArticleGUID As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            Public Property SchemeGUID As String
            Public Property BrandID As Integer
            Public Property RequestedOn As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property LicenseKey As String
            Public Property LicenseCounter As Integer
            Public Property Factor As Double
            Public Property IsActive As Boolean
            ''' <summary>
            ''' True for trial keys.
            ''' </summary>
            Public Property IsTestKey As Boolean
            Public Property Billing As Boolean
            Public Property LicenseDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property ValidUntil As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property Firstname As String
            Public Property Lastname As String
            Public Property Company As String
            Public Property CustomerNumber2 As String
            Public Property Deleted As Boolean
            Public Property CreatedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property ChangedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property DeletedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)

            ''' <summary>
            ''' The phone ids registered on this key (rows with the same LicenseKey). Not a column;
            ''' created empty so items can be added without a null check.
            ''' </summary>
            Public Property LicenseCodesPhoneIDs As New List(Of LicenseCodesPhoneID)
        End Class

        <Serializable>
        Public Class LicenseCodesPhoneID
            ''' <summary>
            ''' MD5 of LicenseKey and PhoneId (see Queries.Licensing.UpdatePhoneID).
            ''' </summary>
            Public Property GUID As String
            Public Property Initiated As Boolean
            Public Property LicenseKey As String
            Public Property PhoneId As String
            Public Property MD5 As String
            ''' <summary>
            ''' A HelpersAutoprov.Enums.PhoneStatus value.
            ''' </summary>
            Public Property PhoneStatus As Integer
            Public Property SoftwareVersion As String
            Public Property LocalIP As String
            Public Property WinUser As String
            Public Property LastVersionUpdate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property CreatedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Public Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)
        End Class

        ''' <summary>
        ''' What a client sends to ?ActivationKey (serialized and encrypted with its session id).
        ''' </summary>
        Public Class Request

            Public Enum RequestType
                NotSet = 0
                ''' <summary>
                ''' Compare the client's copy of a key and its phone ids with the server's.
                ''' </summary>
                COMPARE = 1
            End Enum

            <Serializable>
            Public Class LicenseCodeSet
                Public Property RequestType As Request.RequestType = Request.RequestType.NotSet
                Public Property LicenseCode As Structures.LicenseCode
            End Class

        End Class

        ''' <summary>
        ''' The server's answer to ?ActivationKey.
        ''' </summary>
        Public Class Response

            Public Enum ResponseStatus
                NotSet = 0
                ''' <summary>
                ''' The client's copy matches the server's.
                ''' </summary>
                OK = 1
                ''' <summary>
                ''' The copies differ; the client must drop its copy (LicenseCode carries the
                ''' server's).
                ''' </summary>
                DELETE_YOURSELF = 2
            End Enum

            <Serializable>
            Public Class LicenseCodeSet
                Public Property LicenseCode As Structures.LicenseCode
                Public Property TimeStamp As Date
                Public Property Status As Response.ResponseStatus = Response.ResponseStatus.NotSet
            End Class

        End Class

    End Class

End Namespace
