' Answers licensing requests made through the query string with an XML document that issues,
' updates or removes a license key. Page_Init checks the caller's address against the scheme's IP
' restrictions, reads the licensing settings from application state and then calls
' RequestLicenseKey. The nested QueryString class parses and validates the parameters. Its error
' value decides whether ResponseXML writes a LicenseKeys node or an Errors node. The key comes
' either from in-process shop licensing or from a remote server, reached by a POST whose body is a
' serialized one-row DataSet and whose reply is decrypted with the salt key.
Imports System.Web
Imports System.Xml
Imports HelpersObnorelPublic
Imports AutoprovLibs
Imports HelpersAutoprov
Imports HelpersAutoprov.Queries.Queries2
Imports Common = HelpersObnorelPublic.Common
Imports System.Threading
Imports System.Web.Configuration

Partial Public Class licenseRequest
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Licensing settings read from application state in Page_Init. RequestLicenseKey and both key
    ''' sources read this field, so they can only run after Page_Init has assigned it.
    ''' </summary>
    Dim _lic As HelpersAutoprov.XLicense.Lic

    ''' <summary>
    ''' Handles the whole request during Init in this order: the IP check, the license lookup, the
    ''' enabled flag, then the key request. Each failing step has already written its own answer and
    ''' simply leaves.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' The sid parameter selects which IP restriction records apply. IsAllowedToUseThisService
        ' writes the refusal itself, so this line only has to stop.
        If Not IsAllowedToUseThisService(Request.QueryString("sid")) Then Exit Sub

        Try
            ' CType throws when the application variable holds another type, and the Catch reports
            ' that as Cannot_read_application_license.
            _lic = CType(Application("AppVarName_License"), HelpersAutoprov.XLicense.Lic)
        Catch exLic As Exception
            ResponseXML(New QueryString("") With {.QueryStringError = QueryString.Error.Cannot_read_application_license})
            Exit Sub
        End Try

        If Not _lic.Licensing.Enabled Then
            ResponseXML(New QueryString("") With {.QueryStringError = QueryString.Error.Service_is_disabled})
            Exit Sub
        End If

        If Not IsPostBack Then
            Try
                RequestLicenseKey()
            Catch ex As Exception
                ' Flattens the exception chain: the message of the exception and of each inner
                ' exception are joined with " ////// " and sent as the error text of a
                ' Try_catch_error.
                Dim ex_data As Collections.ArrayList
                ex_data = New Collections.ArrayList
                Do Until ex Is Nothing
                    ex_data.Add(ex.Message)
                    ex = ex.InnerException
                Loop
                ResponseXML(New QueryString(Common.ArrayToString(ex_data, " ////// ")) With {.QueryStringError = QueryString.Error.Try_catch_error})
                Exit Sub
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Grants access when the caller's REMOTE_ADDR equals any address listed for the scheme. When
    ''' there are no restriction records or no entry matches, it writes the refusal naming the
    ''' caller's address and returns False.
    ''' </summary>
    Private Function IsAllowedToUseThisService(schemeGUID As String) As Boolean

        Dim rv As Boolean = False

        Dim req As HttpRequest = HttpContext.Current.Request
        Dim remoteHost As String = req.ServerVariables.Item("REMOTE_ADDR")

        Dim data As List(Of v2.Structures.DB.ninja_keys_license_API_IP_restrictions)
        data = v2.Queries.Licensing.Get_API_IP_Restrictions(False, schemeGUID)

        For Each d In data

            For Each ip In d.IPs
                ' For a dotted IPv4 entry, removing the dots leaves only digits, and the entry is
                ' compared as text. Host names, and entries with colons, fail IsNumeric and go
                ' through the DNS lookup, where each resolved address is compared.
                If Not IsNumeric(Replace(ip, ".", "")) Then
                    Dim ips As Net.IPAddress() = Net.Dns.GetHostAddresses(ip)
                    For Each ip_val In ips
                        If ip_val.ToString = remoteHost Then
                            rv = True
                            ' Exit For leaves only the loop over resolved addresses and the outer
                            ' loops keep running, but rv is never reset, so one match is enough.
                            Exit For
                        End If
                    Next
                Else
                    If ip = remoteHost Then
                        rv = True
                        Exit For
                    End If
                End If
            Next

        Next

        If Not rv Then
            Dim qs As New QueryString("") With {.QueryStringError = QueryString.Error.Remote_host_not_allowed_to_use_this_service, .QueryStringErrorString = $"Not allowed to use this service. IP ""{remoteHost}"" not authorized! Please check the SID-param in the uri!"}
            ResponseXML(qs)
        End If

        Return rv

    End Function

    ''' <summary>
    ''' Builds the parsed request, gets a key from the configured source and answers. For new, it
    ''' turns the returned key into clear code, checks its length, may store it, and answers with it
    ''' and the current time. For update and delete, the key source has already acted; this method
    ''' then updates or removes the local record and answers with the stored key and its date.
    ''' </summary>
    Private Sub RequestLicenseKey()
        Dim QS As New QueryString(_lic.customerGUID, _lic.saltKey, Request.QueryString)
        ' A validation failure in the constructor leaves QueryStringError set and the other fields
        ' only partly filled, so nothing further may run.
        If QS.QueryStringError <> QueryString.Error.NotSet Then
            ResponseXML(QS)
            Exit Sub
        End If

        Dim LicenseKey As String = ""
        ' UseInternRequest chooses in-process shop licensing over the remote call. It also
        ' suppresses the local SaveLicense below and is passed on to the shop calls.
        If _lic.Licensing.UseInternRequest Then
            LicenseKey = RequestKeyFromIntern(QS)
        Else
            LicenseKey = RequestKeyFromServer(QS)
        End If

        ' A source signals failure with a text starting with "error" in any letter case.
        ' ResponseXML reads its second and third semicolon-separated fields as code and
        ' description, so "error;42;Key_not__found" becomes code 42 and "Key not-found".
        If LicenseKey > "" AndAlso LicenseKey.ToLower.StartsWith("error") Then
            ResponseXML(New QueryString("") With {.QueryStringError = QueryString.Error.Remote_server_error_response, .QueryStringErrorString = LicenseKey})
            Exit Sub
        End If

        If QS.RequestType = Enums.ServiceRequestType.NEW Then

            LicenseKey = v1.JugglerLicenser.GetClearCode(LicenseKey)

            ' One timestamp serves as the license date and the validity start in SaveLicense and
            ' is also echoed in the answer, so the stored and reported dates agree.
            Dim _licenseDate As Date = Now
            ' A key shorter than 16 or longer than 32 characters after GetClearCode is treated
            ' like an empty key.
            If LicenseKey = "" OrElse LicenseKey.Length < 16 OrElse LicenseKey.Length > 32 Then
                LicenseKey = ""
            End If

            If LicenseKey = "" Then
                ResponseXML(New QueryString("") With {.QueryStringError = QueryString.Error.Remote_server_returns_wrong_key_format})
                Exit Sub
            End If

            'Only those how really getting a request are saved in the database
            'ALSO save the data in the local LICENSE table even if requesting from remote
            If Not QS.IsTestRequest And Not _lic.Licensing.UseInternRequest Then
                ' 1899-12-31 is the date this file uses for "no date". The answer also uses it for
                ' TrialRequestedOn and ValidUntil, and a profile validUntil in year 1899 counts as
                ' unlimited.
                Dim _defaultExpiryDate As New Date(1899, 12, 31)
                NinjaLicensing.SaveLicense(_lic.Licensing.UseInternRequest, QS.CustomerGUID, "", "", "", QS.InvoiceNumber, QS.CustomerNumber, QS.SchemeGUID, QS.BrandID, _licenseDate, LicenseKey, QS.Quantity, Enums.LicenseTypes.Licensing, False, _licenseDate, _defaultExpiryDate, QS.Firstname, QS.Lastname, QS.Company)
            End If

            ResponseXML(QS, LicenseKey, _licenseDate)

        ElseIf QS.RequestType = Enums.ServiceRequestType.UPDATE Then
            ' For update and delete, the key comes from the database record the constructor found,
            ' not from the query string.
            NinjaLicensing.UpdateLicense(QS.JugglerKey.LicenseKey, QS.Quantity)
            ResponseXML(QS, QS.JugglerKey.LicenseKey, QS.JugglerKey.LicenseDate)
        ElseIf QS.RequestType = Enums.ServiceRequestType.DELETE Then
            NinjaLicensing.RemoveLicense(QS.SchemeGUID, QS.JugglerKey.LicenseKey)
            ResponseXML(QS, QS.JugglerKey.LicenseKey, QS.JugglerKey.LicenseDate)
        End If

    End Sub

    ''' <summary>
    ''' Calls in-process shop licensing for the request type. Only a new request yields a key;
    ''' update and delete return an empty string, which RequestLicenseKey does not check further for
    ''' those types. A PartnerID from the profile, which only the new path sets, replaces
    ''' CustomerGUID on the shared QueryString object before the call.
    ''' </summary>
    Private Function RequestKeyFromIntern(QS As QueryString) As String
        Dim rv As String = ""

        If Not String.IsNullOrEmpty(QS.PartnerID) Then QS.CustomerGUID = QS.PartnerID
        Select Case QS.RequestType
            Case Enums.ServiceRequestType.NEW
                rv = ShopLicenses.RequestLicense(_lic.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, _lic.saltKey, QS.BrandID, QS.InvoiceNumber, QS.CustomerNumber, QS.Quantity, Enums.LicenseTypes.Licensing, QS.Firstname, QS.Lastname, QS.Company, False, False, QS.IsTestRequest)
            Case Enums.ServiceRequestType.UPDATE
                ShopLicenses.UpdateLicense(_lic.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, QS.CustomerNumber, QS.InvoiceNumber, QS.JugglerKey.LicenseKey, QS.Quantity)
            Case Enums.ServiceRequestType.DELETE
                ShopLicenses.RemoveLicense(_lic.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, QS.CustomerNumber, QS.InvoiceNumber, QS.JugglerKey.LicenseKey)
            Case Else
                'Do nothing
        End Select

        Return rv

    End Function

    ''' <summary>
    ''' Sends the request to RequestURL and returns the reply body after DecryptString with the salt
    ''' key. A WebException while reading the response is answered with
    ''' Remote_server_not_accessible_500 carrying the joined messages, and the result stays empty. A
    ''' response that is not OK also leaves the result empty.
    ''' </summary>
    Private Function RequestKeyFromServer(QS As QueryString) As String
        Dim rv As String = ""
        Dim req As Net.HttpWebRequest
        Dim resp As Net.HttpWebResponse

        Dim reqData As Byte() = BuildRequestData(_lic.saltKey, QS)

        ' The session id is appended with "&", so RequestURL must already contain a query string.
        Dim _Url As String = $"{_lic.Licensing.RequestURL}&sessionid={_lic.saltKey}"

        ' This assignment changes the protocol setting for the whole application domain, not only
        ' for this request.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
        req = Net.WebRequest.Create(_Url)
        req.Method = "POST"
        req.ContentType = "Application/Octet-Stream"
        req.ContentLength = reqData.Length
        ' Both timeouts are in milliseconds, 30 seconds each.
        req.Timeout = 30000
        req.ReadWriteTimeout = 30000

        Dim ServerStream As IO.Stream
        ' Opening and writing the request stream sits outside the Try, so a connection failure
        ' here propagates to Page_Init and is reported as Try_catch_error.
        ServerStream = req.GetRequestStream
        ServerStream.Write(reqData, 0, reqData.Length)
        ServerStream.Flush()
        ServerStream.Close()

        Dim PageReader As IO.StreamReader


        Try
            resp = req.GetResponse()
            If Not resp Is Nothing AndAlso resp.StatusCode = Net.HttpStatusCode.OK Then
                PageReader = New IO.StreamReader(resp.GetResponseStream)
                rv = PageReader.ReadToEnd
                rv = HelpersAutoprov.HelpersNinjaTools.DecryptString(rv, _lic.saltKey)
                PageReader.Close()
                resp.Close()
            End If
        Catch ex As Net.WebException
            Dim ex_data As Collections.ArrayList
            ex_data = New Collections.ArrayList
            Dim exItem As Exception = ex
            Do Until exItem Is Nothing
                ex_data.Add(exItem.Message)
                exItem = exItem.InnerException
            Loop
            ResponseXML(New QueryString(Common.ArrayToString(ex_data, " ////// ")) With {.QueryStringError = QueryString.Error.Remote_server_not_accessible_500})
        End Try

        Return rv

    End Function

    ''' <summary>
    ''' Packs the request into a DataSet named Licensing holding one table Data with a single row,
    ''' which Data.SerializeDataset turns into bytes using the salt key. IsTest is sent as 1 or 0.
    ''' For a new request, LicenseKey is whatever the default JugglerKey holds, since the
    ''' constructor only looks up a key for update and delete.
    ''' </summary>
    Private Function BuildRequestData(saltKey As String, QS As QueryString) As Byte()

        Dim ds As New DataSet("Licensing")

        Dim dt As New DataTable("Data")
        With dt
            .Columns.Add(New DataColumn("RequestType", GetType(Integer)))
            .Columns.Add(New DataColumn("LicenseKey", GetType(String)))
            .Columns.Add(New DataColumn("SaltKey", GetType(String)))
            .Columns.Add(New DataColumn("CustomerGUID", GetType(String)))
            .Columns.Add(New DataColumn("SchemeGUID", GetType(String)))
            .Columns.Add(New DataColumn("BrandID", GetType(Integer)))
            .Columns.Add(New DataColumn("InvoiceNumber", GetType(String)))
            .Columns.Add(New DataColumn("CustomerNumber", GetType(String)))
            .Columns.Add(New DataColumn("Quantity", GetType(Integer)))
            .Columns.Add(New DataColumn("IsTest", GetType(Integer)))
        End With
        Dim dr As DataRow = dt.NewRow
        dr.Item("RequestType") = CInt(QS.RequestType)
        dr.Item("LicenseKey") = QS.JugglerKey.LicenseKey
        dr.Item("SaltKey") = saltKey
        dr.Item("CustomerGUID") = QS.CustomerGUID
        dr.Item("SchemeGUID") = QS.SchemeGUID
        dr.Item("BrandID") = QS.BrandID
        dr.Item("InvoiceNumber") = QS.InvoiceNumber
        dr.Item("CustomerNumber") = QS.CustomerNumber
        dr.Item("Quantity") = QS.Quantity
        dr.Item("IsTest") = IIf(QS.IsTestRequest, 1, 0)
        dt.Rows.Add(dr)

        ds.Tables.Add(dt)

        Return Data.SerializeDataset(ds, True, saltKey)

    End Function

    ''' <summary>
    ''' Writes the page's single XML answer. Without an error, it adds a LicenseKeys node echoing
    ''' the request, the key in plain and formatted form, and an SDKLicense node holding the XML
    ''' string from BuildXML. With an error, it adds an Errors node with a numeric code and a
    ''' readable description. The default licenseDate Nothing is the minimum Date value.
    ''' </summary>
    Private Sub ResponseXML(QS As QueryString, Optional licenseKey As String = "", Optional licenseDate As Date = Nothing)

        Dim xmlDoc As XmlDocument = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        If QS.QueryStringError = QueryString.Error.NotSet Then

            Dim xDataNode As XmlNode
            ' The data node goes under the document's second child node as created by
            ' XmlInitXmlDoc, and the error node below uses the same parent.
            xDataNode = XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "LicenseKeys", "")
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "RequestType", System.Enum.GetName(GetType(Enums.ServiceRequestType), QS.RequestType))
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "SchemeGUID", QS.SchemeGUID)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "InvoiceNumber", QS.InvoiceNumber)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "CustomerNumber", QS.CustomerNumber)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "Firstname", QS.Firstname)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "Lastname", QS.Lastname)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "Company", QS.Company)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "Quantity", QS.Quantity)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "LicenseKey", licenseKey)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "LicenseKeyFormated", v1.JugglerLicenser.Formating.FormatCode(licenseKey))

            ' The SDK license is always reported as active, registered, not a trial and without
            ' expiry. 1899-12-31 fills the dates that do not apply, and the license count is the
            ' requested quantity.
            Dim lic As New v2017.Cloud.Response_Licensing.License With {.BrandID = QS.BrandID, .CustomerNumber = QS.CustomerNumber, .InvoiceNumber = QS.InvoiceNumber, .IsActive = True, .LicenseKey = licenseKey, .IsTrial = False, .LicenseDate = licenseDate, .ExpiryDays = 0, .ExpiryHours = 0, .ExpiryMinutes = 0, .MachineID = "", .SchemeGUID = QS.SchemeGUID, .TrialRequestedOn = New Date(1899, 12, 31), .ValidUntil = New Date(1899, 12, 31), .Registered = True, .RegisteredPhones = 0, .NumberOfLicenses = QS.Quantity, .SDKLicensedFunctionality = v2017.Cloud.Tools.GetSDKFunctionality(QS.SchemeGUID, False), .ActionLicenseCheckSuccess = True}
            Dim inP As New v2017.Cloud.IncomingParams.Licensing With {.BrandID = QS.BrandID, .SchemeGUID = QS.SchemeGUID, .CustomerNumber = QS.CustomerNumber}

            Dim exs As New List(Of v2017.Cloud.Exception)
            Dim resp As String = CStr(v2017.Cloud.Tools.BuildXML(exs, v2017.Cloud.Enums.RequestType.FormLicensing, inP, lic, v2017.Cloud.Enums.XmlOutputFormat.XmlString))
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "SDKLicense", resp)

            If QS.IsTestRequest Then XML.XmlBuilder.XmlAppendNode(xmlDoc, xDataNode, "TestRequest", QS.IsTestRequest.ToString)

        Else
            ' The code defaults to the enum's number, for example 601 for a previous request.
            Dim errorCode As Integer = QS.QueryStringError
            Dim errorDescription As String = QS.QueryStringErrorString
            If QS.QueryStringError = QueryString.Error.Remote_server_error_response Then
                Dim remoteServerError() As String = Split(QS.QueryStringErrorString, ";")
                If remoteServerError.Length > 1 AndAlso IsNumeric(remoteServerError(1)) Then errorCode = CInt(remoteServerError(1))
                If remoteServerError.Length > 2 Then errorDescription = remoteServerError(2)
                errorDescription = Replace(errorDescription, "__", "-")
                errorDescription = Replace(errorDescription, "_", " ")
            End If
            ' With no text given, the enum name becomes the description: double underscores turn
            ' into dashes and single ones into spaces. So
            ' Found_a_previous_request_for_these_customer__invoice__profile_in_the_database reads
            ' "Found a previous request for these customer-invoice-profile in the database".
            If errorDescription = "" Then
                errorDescription = System.Enum.GetName(GetType(QueryString.Error), QS.QueryStringError)
                errorDescription = Replace(errorDescription, "__", "-")
                errorDescription = Replace(errorDescription, "_", " ")
            End If

            Dim xErrorNode As XmlNode = XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "Errors", "")
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xErrorNode, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xErrorNode, "RequestType", System.Enum.GetName(GetType(Enums.ServiceRequestType), QS.RequestType))
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xErrorNode, "ErrorCode", errorCode)
            XML.XmlBuilder.XmlAppendNode(xmlDoc, xErrorNode, "ErrorString", errorDescription)

        End If

        XML.XmlBuilder.XmlResponseToPage(xmlDoc, True)

    End Sub

    ''' <summary>
    ''' Holds one request's parameters and the first validation error found. The parsing constructor
    ''' checks the parameters in a fixed order and stops at the first failure, so later fields keep
    ''' their defaults.
    ''' </summary>
    Private Class QueryString
        Public QueryStringError As [Error] = [Error].NotSet
        Public QueryStringErrorString As String = ""
        ''' <summary>
        ''' The values are sent to the caller as ErrorCode and the names serve as the default
        ''' ErrorString, so renaming or renumbering a member changes the answer.
        ''' </summary>
        Public Enum [Error]
            NotSet = 0
            Service_is_disabled = 100
            Remote_host_not_allowed_to_use_this_service = 101
            No_request_type_defined = 102
            Partner_GUID_not_found_or_empty_in_the_autoprovisioning_license = 109
            Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID = 111
            License_key_is_empty_in_the_request_url_please_check_parameter_named_AID = 211
            License_key_cannot_be_found_in_the_database = 212
            No_matching_between_license_key_and_request_scheme_GUID = 213
            License_key_has_already_been_deleted = 251
            Customer_number_is_empty_in_the_request_url_please_check_parameter_named_CUNR = 301
            Invoice_number_is_empty_in_the_request_url_please_check_parameter_named_INVNR = 311
            Quantity_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_QTY = 321
            Cannot_decrypt_parameter_CUNR_please_use_BASE64_UTF8_encoding = 351
            Cannot_decrypt_parameter_INVNR_please_use_BASE64_UTF8_encoding = 353
            Cannot_decrypt_parameter_FIRSTNAME_please_use_BASE64_UTF8_encoding = 355
            Cannot_decrypt_parameter_LASTNAME_please_use_BASE64_UTF8_encoding = 357
            Cannot_decrypt_parameter_COMPANY_please_use_BASE64_UTF8_encoding = 359
            Profile_not_found = 501
            Profile_is_not_active = 503
            Profile_is_flagged_as_brand = 505
            Profile_validation_date_expired = 507
            Brand_ID_is_0_or_not_defined = 511
            Found_a_previous_request_for_these_customer__invoice__profile_in_the_database = 601
            Cannot_read_application_license = 1011
            Try_catch_error = 1021
            Remote_server_not_accessible_500 = 1500
            Remote_server_error_response = 1511
            Remote_server_returns_wrong_key_format = 1521
        End Enum


        Public RequestType As Enums.ServiceRequestType = Enums.ServiceRequestType.NOTSET
        Public JugglerKey As New v1.KeysLicense.Autoprovisioning.JugglerKey
        Public CustomerGUID As String = ""
        Public PartnerID As String = ""
        Public SchemeGUID As String = ""
        Public BrandID As Integer = 0
        Public InvoiceNumber As String = ""
        Public CustomerNumber As String = ""
        Public Firstname As String = ""
        Public Lastname As String = ""
        Public Company As String = ""
        Public Quantity As Integer = 0
        Public IsTestRequest As Boolean = False

        ''' <summary>
        ''' Builds an error carrier: the argument becomes the error text, and the type parameter is
        ''' read again so the Errors node can name the request type. Callers set QueryStringError in
        ''' an object initializer, which runs after this constructor, so the NotSet assigned here is
        ''' overwritten.
        ''' </summary>
        Public Sub New(_queryStringErrorString As String)
            Dim req As HttpRequest = HttpContext.Current.Request
            RequestType = GetRequestType(req.QueryString("type"))
            QueryStringError = [Error].NotSet
            QueryStringErrorString = _queryStringErrorString
        End Sub

        Public Sub New(_customerGUID As String, saltKey As String, requQueryString As Specialized.NameValueCollection)
            QueryStringError = [Error].NotSet

            CustomerGUID = _customerGUID
            SchemeGUID = requQueryString("sid")
            ' Only test=1 marks a test request. The If yields 1 or 0, which is converted to True
            ' or False.
            IsTestRequest = If(requQueryString("test") > "" AndAlso IsNumeric(requQueryString("test")) AndAlso CInt(requQueryString("test")) = 1, 1, 0)

            ' The customer GUID comes from the application license, not from the request. When it
            ' is missing, the type is never read, so the error answer names NOTSET.
            If String.IsNullOrEmpty(CustomerGUID) Then
                QueryStringError = [Error].Partner_GUID_not_found_or_empty_in_the_autoprovisioning_license
                Exit Sub
            End If

            Try
                RequestType = GetRequestType(requQueryString("type"))
                If RequestType = Enums.ServiceRequestType.NOTSET Then
                    QueryStringError = [Error].No_request_type_defined
                    Exit Sub
                End If
            Catch ex As Exception
                QueryStringError = [Error].No_request_type_defined
                Exit Sub
            End Try

            If RequestType = Enums.ServiceRequestType.NEW Or RequestType = Enums.ServiceRequestType.UPDATE Then
                ' The comparison with 1 converts the text to a number, and CInt then rounds. For
                ' example, "0" fails, "3" gives 3, and "2.5" passes and gives 2 by banker's
                ' rounding.
                If requQueryString("qty") = "" OrElse Not IsNumeric(requQueryString("qty")) OrElse requQueryString("qty") < 1 Then
                    QueryStringError = [Error].Quantity_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_QTY
                    Exit Sub
                Else
                    Quantity = CInt(requQueryString("qty"))
                End If
            End If

            If RequestType = Enums.ServiceRequestType.UPDATE Or RequestType = Enums.ServiceRequestType.DELETE Then

                ' Dashes and spaces are stripped, so a key written with such separators is looked
                ' up by its remaining characters.
                Dim licenseId As String = requQueryString("aid")
                licenseId = Replace(licenseId, "-", "")
                licenseId = Replace(licenseId, " ", "")
                If licenseId = "" Then
                    QueryStringError = [Error].License_key_is_empty_in_the_request_url_please_check_parameter_named_AID
                    Exit Sub
                End If

                Dim _table_NinjaLicense As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
                Dim _table_NinjaLicenseActivation As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_activation)
                Dim _table_NinjaKI As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_instances)

                Dim licenseKeys As v1.KeysLicense = New v1.KeysLicense(v1.XLicense.LicenseTyp.Autoprovisioning, saltKey, _table_NinjaLicense, _table_NinjaLicenseActivation, _table_NinjaKI)
                Dim autopov As New v1.KeysLicense.Autoprovisioning
                JugglerKey = autopov.GetJugglerKey(licenseId, SchemeGUID, "", "", "", "")

                ' A record without a GUID means the lookup found nothing. The checks that follow
                ' require the stored scheme to equal sid exactly, letter case included, and the
                ' key not to be deleted.
                If String.IsNullOrEmpty(CType(JugglerKey, v2.Structures.DB.ninja_keys_license_codes).GUID) Then
                    QueryStringError = [Error].License_key_cannot_be_found_in_the_database
                    Exit Sub
                End If

                If Not String.Equals(CType(JugglerKey, v2.Structures.DB.ninja_keys_license_codes).SchemeGUID, SchemeGUID) Then
                    QueryStringError = [Error].No_matching_between_license_key_and_request_scheme_GUID
                    Exit Sub
                End If

                If CType(JugglerKey, v2.Structures.DB.ninja_keys_license_codes).Deleted Then
                    QueryStringError = [Error].License_key_has_already_been_deleted
                    Exit Sub
                End If

                ' For update and delete, the identity fields come from the stored record, so invnr
                ' and cunr in the URL play no part for these types.
                SchemeGUID = CType(JugglerKey, v2.Structures.DB.ninja_keys_license_codes).SchemeGUID
                InvoiceNumber = CType(JugglerKey, v2.Structures.DB.ninja_keys_license_codes).InvoiceNumber
                CustomerNumber = CType(JugglerKey, v2.Structures.DB.ninja_keys_license_codes).CustomerNumber
            Else

                Try
                    ' A "+" in a query string arrives as a space, so spaces are turned back into
                    ' "+" before Base64 decoding. Each field that fails to decode has its own
                    ' error.
                    InvoiceNumber = Replace(requQueryString("invnr"), " ", "+")
                    InvoiceNumber = Common.Base64Decode(InvoiceNumber, Common.Base64Coding.UTF8)
                Catch bde As Exception
                    QueryStringError = [Error].Cannot_decrypt_parameter_INVNR_please_use_BASE64_UTF8_encoding
                    Exit Sub
                End Try

                Try
                    CustomerNumber = Replace(requQueryString("cunr"), " ", "+")
                    CustomerNumber = Common.Base64Decode(CustomerNumber, Common.Base64Coding.UTF8)
                Catch bde As Exception
                    QueryStringError = [Error].Cannot_decrypt_parameter_CUNR_please_use_BASE64_UTF8_encoding
                    Exit Sub
                End Try

                Try
                    Firstname = Replace(requQueryString("firstname"), " ", "+")
                    Firstname = Common.Base64Decode(Firstname, Common.Base64Coding.UTF8)
                Catch bde As Exception
                    QueryStringError = [Error].Cannot_decrypt_parameter_FIRSTNAME_please_use_BASE64_UTF8_encoding
                    Exit Sub
                End Try

                Try
                    Lastname = Replace(requQueryString("lastname"), " ", "+")
                    Lastname = Common.Base64Decode(Lastname, Common.Base64Coding.UTF8)
                Catch bde As Exception
                    QueryStringError = [Error].Cannot_decrypt_parameter_LASTNAME_please_use_BASE64_UTF8_encoding
                    Exit Sub
                End Try

                Try
                    Company = Replace(requQueryString("company"), " ", "+")
                    Company = Common.Base64Decode(Company, Common.Base64Coding.UTF8)
                Catch bde As Exception
                    QueryStringError = [Error].Cannot_decrypt_parameter_COMPANY_please_use_BASE64_UTF8_encoding
                    Exit Sub
                End Try

                ' Emptiness is checked after decoding, so a Base64 value that decodes to an empty
                ' text also fails here.
                If SchemeGUID = "" Then
                    QueryStringError = [Error].Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID
                    Exit Sub
                End If

                If CustomerNumber = "" Then
                    QueryStringError = [Error].Customer_number_is_empty_in_the_request_url_please_check_parameter_named_CUNR
                    Exit Sub
                End If

                If InvoiceNumber = "" Then
                    QueryStringError = [Error].Invoice_number_is_empty_in_the_request_url_please_check_parameter_named_INVNR
                    Exit Sub
                End If

                ' The same invoice, customer and scheme may be licensed only once.
                If NinjaLicensing.HasAlreadyRequested(InvoiceNumber, CustomerNumber, SchemeGUID) Then
                    QueryStringError = [Error].Found_a_previous_request_for_these_customer__invoice__profile_in_the_database
                    Exit Sub
                End If

                Dim ninjaProfile As v2.Structures.AutoprovProfile = Profiles.GetProfile(SchemeGUID)
                If ninjaProfile Is Nothing OrElse ninjaProfile.Scheme Is Nothing OrElse ninjaProfile.Scheme.GUID = "" Then
                    QueryStringError = [Error].Profile_not_found
                    Exit Sub
                End If

                If Not ninjaProfile.Scheme.active Then
                    QueryStringError = [Error].Profile_is_not_active
                    Exit Sub
                End If

                ' A year of 1899 means no end date. Otherwise the profile counts as expired when
                ' validUntil falls before tomorrow's midnight, so a profile valid until today is
                ' already refused.
                If ninjaProfile.Scheme.validUntil.Year > 1899 AndAlso ninjaProfile.Scheme.validUntil < Today.AddDays(1) Then
                    QueryStringError = [Error].Profile_validation_date_expired
                    Exit Sub
                End If

                Try
                    ' Brand profiles take the ID from the parameter \Brand\BrandID and other
                    ' profiles from the scheme. A value that cannot be converted is swallowed and
                    ' leaves 0, which the next check rejects.
                    BrandID = If(ninjaProfile.Scheme.isBrand, CInt(PhoneParams.GetAprParamValue(ninjaProfile.AprParams, "\Brand\BrandID")), ninjaProfile.Scheme.brandId)
                Catch ex As Exception

                End Try
                If BrandID = 0 Then
                    QueryStringError = [Error].Brand_ID_is_0_or_not_defined
                    Exit Sub
                End If

                ' Only the new path sets PartnerID, and RequestKeyFromIntern uses it in place of
                ' CustomerGUID.
                PartnerID = PhoneParams.GetAprParamValue(ninjaProfile.AprParams, "\Brand\PartnerID")

            End If

        End Sub

        ''' <summary>
        ''' Compares the lower-cased text with the lower-case member names, so the type parameter is
        ''' case-insensitive. Anything else, including an empty or missing value, gives NOTSET. It
        ''' also assigns the RequestType field as a side effect.
        ''' </summary>
        Private Function GetRequestType(strRequestType As String) As Enums.ServiceRequestType
            RequestType = Enums.ServiceRequestType.NOTSET
            If strRequestType > "" Then
                strRequestType = strRequestType.ToLower
                If strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.NEW) Then
                    RequestType = Enums.ServiceRequestType.NEW
                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.UPDATE) Then
                    RequestType = Enums.ServiceRequestType.UPDATE
                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.DELETE) Then
                    RequestType = Enums.ServiceRequestType.DELETE
                End If
            End If
            Return RequestType
        End Function

    End Class

    ' The request types of this page: their names are the type parameter's values (compared with
    ' the lower-cased parameter) and the answer's RequestType, their numbers the RequestType of
    ' the remote request (services.aspx?RequestLicense_v2016: 1 new, 2 update, 3 delete). Every
    ' other Enums member is HelpersAutoprov.Enums's.
    Private Class Enums
        Inherits HelpersAutoprov.Enums
        Public Shadows Enum ServiceRequestType
            NOTSET
            ''' <summary>
            ''' The brackets only escape the keyword New, so Enum.GetName returns "new".
            ''' </summary>
            [new]
            update
            delete
        End Enum
    End Class

End Class
