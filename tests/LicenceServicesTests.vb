Imports System.Xml
Imports Xunit
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1
Imports Shared_ = AutoprovSharedLibs.Structures

''' <summary>
''' The phone-licence services of services.aspx over HTTP on the started site: the shop's
''' ?RequestLicense_v2016, ?ActivationKey, ?ReadCustomerLicenseKeys, ?DevTemp and the licence API of
''' API_v_1_8. The site runs unlicensed, so its schema check leaves the licensing tables out: the
''' tests create them in the site's database.
''' </summary>
Public Class LicenceServicesTests

    ''' <summary>
    ''' Shared, so the flag outlives each test instance: xUnit builds a new LicenceServicesTests for
    ''' every test, and the constructor runs each time, but only the first run does the schema
    ''' check.
    ''' </summary>
    Private Shared _licensingTables As Boolean

    ''' <summary>
    ''' Runs before every test. It points the library calls made here directly (SaveKeyJuggler,
    ''' RegPhone, SQL2) at the site's own database, so that keys stored by a test are the ones the
    ''' site's services read over HTTP.
    ''' </summary>
    Public Sub New()
        TestDb.UseDatabase(Site.DbName)
        ' Once only: each schema check drops and adds ninja_logs.reqID, and MariaDB counts the
        ' dropped columns in the row size until the table refuses more.
        If Not _licensingTables Then HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, True, True)
        ' Set after the first check whatever it did, so a failing check is not retried by later
        ' tests.
        _licensingTables = True
    End Sub

    ''' <summary>
    ''' Every scheme is inserted into the site's database. The default validUntil is one the API
    ''' tests accept as valid, while LicenceApiErrors passes an early past value and expects 709.
    ''' </summary>
    Private Shared Function NewScheme(Optional validUntil As String = "1899-12-31") As String
        Return TestDb.InsertScheme(Site.DbName, "Licences", validUntil:=validUntil)
    End Function

    ''' <summary>Stores a key of the scheme (as the shop's phone licence request does) and returns it.</summary>
    Private Shared Function NewKey(scheme As String, counter As Integer, Optional isTrial As Boolean = False, Optional customerGUID As String = "") As String
        ' The key is stored raw. Callers that need the grouped form pass it through
        ' JugglerLicenser.Formating.FormatCode.
        Dim key As String = New KeysLicense(7, "0000000000000000", "", "", "").GenerateLicenseKey(True, Now, isTrial)
        ' The customer number is built from the key, so each stored key gets its own, while the
        ' invoice is always I-1 and the brand 100. counter is the seat count: with 1, a second
        ' phone is answered Exhausted.
        Assert.True(New KeysLicense.Autoprovisioning().SaveKeyJuggler(customerGUID, "", "", "", "C-" & key, "I-1", scheme, 100, key, counter, 1, False, Now, Nothing, isTrial, "Ann", "Lee", "ACME", ""))
        Return key
    End Function

    ''' <summary>
    ''' The arguments are spliced into the SQL as text by String.Format, so they must not contain
    ''' quotes. The function returns the first column of the first row and throws if the query
    ''' returns no row.
    ''' </summary>
    Private Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
        Return Site.Query(String.Format(sql, args)).Rows(0)(0)
    End Function

#Region "RequestLicense_v2016"

    ''' <summary>Posts the DataSet "Data" of one row (name/value pairs) encrypted with the session id.</summary>
    Private Shared Function RequestLicense(sessionID As String, ParamArray nameValues() As Object) As Byte()
        ' nameValues is a flat name, value, name, value list. Each value's runtime type becomes
        ' its column type, so 3 makes an Integer column and a Date makes a DateTime column. A
        ' trailing unpaired name is skipped because the loop stops at Length - 2, and a Nothing
        ' value would throw at GetType.
        Dim dt As New DataTable("Data")
        Dim row As New List(Of Object)
        For i As Integer = 0 To nameValues.Length - 2 Step 2
            dt.Columns.Add(CStr(nameValues(i)), nameValues(i + 1).GetType)
            row.Add(nameValues(i + 1))
        Next
        ' The request always carries exactly one row. RequestLicenseAnswersErrors shows that a
        ' table with no row is refused with 1011.
        dt.Rows.Add(row.ToArray)
        Dim ds As New DataSet("Licensing")
        ds.Tables.Add(dt)
        ' The session id appears twice: in the query string and as the encryption key of the body.
        ' Answer must decrypt with the same id.
        Return Site.Post("services.aspx?RequestLicense_v2016&sessionid=" & sessionID, Data.SerializeDataset(ds, True, sessionID))
    End Function

    Private Shared Function Answer(bytes As Byte(), sessionID As String) As String
        ' The reply is UTF-8 text encrypted with the session id, so a wrong id gives no readable
        ' answer.
        Return HelpersAutoprov.HelpersNinjaTools.DecryptString(Text.Encoding.UTF8.GetString(bytes), sessionID)
    End Function

    <Fact>
    Public Sub RequestLicenseMakesUpdatesAndRemovesAShopKey()
        Dim scheme As String = NewScheme()
        Dim order As Object() = {"CustomerGUID", "cust-1", "SchemeGUID", scheme, "BrandID", 100, "InvoiceNumber", "INV-1", "CustomerNumber", "C-1", "Quantity", 3, "IsTest", 0}
        ' The pairs are built as one Object() with Concat, so the ParamArray receives them as its
        ' array. Prefixing RequestType lets the same order pairs serve several request types.
        Dim key As String = Answer(RequestLicense("s-new", {"RequestType", 1}.Concat(order).ToArray), "s-new")
        Assert.Matches("^[0-9A-F]{20}$", key)
        ' RequestType 1 stores Quantity as LicenseCounter, so Quantity 3 is expected to read back
        ' as 3.
        Assert.Equal(3, CInt(Scalar("SELECT LicenseCounter FROM ninja_keys_license_codes WHERE LicenseKey='{0}' AND SchemeGUID='{1}'", key, scheme)))
        ' The identical order sent again must be refused with 1014, which stops a second key for
        ' the same customer, invoice and profile.
        Assert.StartsWith("ERROR;1014;", Answer(RequestLicense("s-new", {"RequestType", 1}.Concat(order).ToArray), "s-new"))

        ' The key is sent in its formatted form, so the service is expected to accept that form
        ' for update and delete.
        Dim change As Object() = {"CustomerGUID", "cust-1", "SchemeGUID", scheme, "InvoiceNumber", "INV-1", "CustomerNumber", "C-1", "LicenseKey", JugglerLicenser.Formating.FormatCode(key)}
        Assert.Equal("1", Answer(RequestLicense("s-upd", {"RequestType", 2, "Quantity", 5}.Concat(change).ToArray), "s-upd"))
        Assert.Equal(5, CInt(Scalar("SELECT LicenseCounter FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)))
        Assert.Equal("1", Answer(RequestLicense("s-del", {"RequestType", 3}.Concat(change).ToArray), "s-del"))
        Assert.True(CBool(Scalar("SELECT Deleted FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)))
        ' Once the key is marked Deleted, an update answers an empty string instead of "1", and
        ' the counter is not checked further.
        Assert.Equal("", Answer(RequestLicense("s-upd", {"RequestType", 2, "Quantity", 6}.Concat(change).ToArray), "s-upd"))
    End Sub

    <Fact>
    Public Sub RequestLicenseGivesAPhoneKeyOnceThenDecreasesAndListsIt()
        Dim scheme As String = NewScheme()
        ' A fresh shop GUID keeps the customer, invoice and shop identifiers unique on every run.
        ' This is why the list requested later can hold only this test's key.
        Dim shop As String = Common.NewGUID(32)
        Dim line As Object() = {"CustomerGUID", "cust-" & shop, "ShopCustomerGUID", shop, "ShopInvoiceGUID", "inv-" & shop, "ShopArticleGUID", "art-1",
                                "CustomerNumber", "C-2", "InvoiceNumber", "INV-2", "SchemeGUID", scheme, "BrandID", 100, "Quantity", 4, "IsTrialKey", 0, "IsTest", 0,
                                "LicenseDate", New Date(2026, 1, 5), "ValidUntil", New Date(2099, 1, 1), "ShopFirstname", "Ann", "ShopLastname", "Lee", "ShopCompany", "ACME"}
        Dim key As String = Answer(RequestLicense("s-phone", {"RequestType", 5}.Concat(line).ToArray), "s-phone")
        Assert.Matches("^[0-9A-F]{20}$", key)
        Dim row As DataRow = Site.Query(String.Format("SELECT * FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)).Rows(0)
        ' The values are formatted with the invariant culture so that the decimal Factor reads
        ' 1.125 whatever the machine's culture. Quantity 4 is expected as LicenseCounter 4.
        Assert.Equal({shop, "art-1", "4", "1.125"}, {row("ShopCustomerGUID"), row("ShopArticleGUID"), row("LicenseCounter"), row("Factor")}.Select(Function(x) String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", x)))
        ' Unlike RequestType 1, repeating a RequestType 5 line gives back the same key instead of
        ' an error.
        Assert.Equal(key, Answer(RequestLicense("s-again", {"RequestType", 5}.Concat(line).ToArray), "s-again"))

        ' RequestType 6 finds the key by the shop's customer, invoice and article. It lowers the
        ' counter by DecreaseQuantity, so 4 - 1 = 3.
        Assert.Equal("1", Answer(RequestLicense("s-dec", "RequestType", 6, "CustomerGUID", "cust-" & shop, "ShopCustomerGUID", shop, "ShopInvoiceGUID", "inv-" & shop, "ShopArticleGUID", "art-1", "DecreaseQuantity", 1), "s-dec"))
        Assert.Equal(3, CInt(Scalar("SELECT LicenseCounter FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)))

        ' RequestType 4 answers with an encrypted serialized DataTable rather than a string, so it
        ' is deserialized with the same session id.
        Dim codes As DataTable = Data.DeserializeObject(Of DataTable)(RequestLicense("s-codes", "RequestType", 4, "CustomerGUID", "cust-" & shop, "ShopCustomerGUID", shop), True, "s-codes")
        Assert.Equal({key}, codes.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LicenseKey"))).ToArray)
    End Sub

    <Fact>
    Public Sub RequestLicenseAnswersErrors()
        ' An empty body cannot be decrypted or read, and is answered with 1013.
        Assert.StartsWith("ERROR;1013;", Answer(Site.Post("services.aspx?RequestLicense_v2016&sessionid=s-empty", New Byte() {}), "s-empty"))
        ' A "Data" table without a row cannot be read.
        Dim ds As New DataSet("Licensing")
        ds.Tables.Add(New DataTable("Data"))
        ds.Tables(0).Columns.Add("RequestType", GetType(Integer))
        Assert.StartsWith("ERROR;1011;", Answer(Site.Post("services.aspx?RequestLicense_v2016&sessionid=s-bad", Data.SerializeDataset(ds, True, "s-bad")), "s-bad"))
    End Sub

#End Region

#Region "ActivationKey, ReadCustomerLicenseKeys, DevTemp"

    Private Shared Function CompareActivationKey(code As Shared_.LicenseCode) As Shared_.Response.LicenseCodeSet
        ' COMPARE sends the client's copy of a licence code. The server answers with a status and
        ' its own copy.
        Dim request As New Shared_.Request.LicenseCodeSet With {.RequestType = Shared_.Request.RequestType.COMPARE, .LicenseCode = code}
        Dim answer As Byte() = Site.Post("services.aspx?ActivationKey&sessionid=s-act", Data.SerializeObject(request, True, "s-act"))
        Return Data.DeserializeObject(Of Shared_.Response.LicenseCodeSet)(answer, True, "s-act")
    End Function

    <Fact>
    Public Sub ActivationKeyComparesTheStoredCodeAndPhones()
        Dim key As String = NewKey(NewScheme(), 2)
        Dim ap As New KeysLicense.Autoprovisioning
        Assert.True(ap.RegPhone("", key, "phone-1", True))
        ' The client copy is a snapshot of the stored row and its phone ids, taken after phone-1
        ' is registered. It is not refreshed later in the test.
        Dim code As Shared_.LicenseCode = Data.DataRowToGeneric(Of Shared_.LicenseCode)(SQL2.SELECT_ROW_FROM_TABLE("ninja_keys_license_codes", key, "LicenseKey", ""))
        code.LicenseCodesPhoneIDs = Data.DataTableToList(Of Shared_.LicenseCodesPhoneID)(SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes_phoneids", key, "LicenseKey", ""))

        ' The copy matches the server, so the status is OK and the answer echoes the key and its
        ' single phone.
        Dim same As Shared_.Response.LicenseCodeSet = CompareActivationKey(code)
        Assert.Equal(Shared_.Response.ResponseStatus.OK, same.Status)
        Assert.Equal(key, same.LicenseCode.LicenseKey)
        Assert.Equal("phone-1", same.LicenseCode.LicenseCodesPhoneIDs.Single.PhoneId)

        ' The server has a phone that the client's copy lacks.
        Assert.True(ap.RegPhone("", key, "phone-2", True))
        ' The same stale snapshot, which still lists only phone-1, is now answered
        ' DELETE_YOURSELF.
        Assert.Equal(Shared_.Response.ResponseStatus.DELETE_YOURSELF, CompareActivationKey(code).Status)
    End Sub

    <Fact>
    Public Sub CustomerKeysAndShopLicensesAreListed()
        ' A fresh customer GUID means ReadCustomerLicenseKeys returns only this key, so the first
        ' LicenseKey node is enough.
        Dim customer As String = Common.NewGUID(32)
        Dim key As String = NewKey(NewScheme(), 1, False, customer)
        Dim keys As New XmlDocument
        keys.LoadXml(Site.GetString("services.aspx?ReadCustomerLicenseKeys&customerguid=" & customer))
        Assert.Equal(key, keys.SelectSingleNode("//LicenseKey").InnerText)

        ' DevTemp is expected to list keys from ninja_keys_request_license, so the test links the
        ' customer and the key there by a direct insert.
        Site.Query(String.Format("INSERT INTO ninja_keys_request_license (GUID, CustomerGUID, LicenseKey) VALUES ('{0}', '{1}', '{2}')", Common.NewGUID(32), customer, key))
        Assert.Contains(key, Site.GetString("services.aspx?DevTemp"))
    End Sub

#End Region

#Region "API_v_1_8"

    ''' <summary>Lets 127.0.0.1 use the licence API for the scheme.</summary>
    Private Shared Sub AllowLocalhost(scheme As String, Optional ip As String = "127.0.0.1")
        ' The allowed address is listed after another one in the semicolon-separated IPAddresses.
        ' A call passes only if the server finds the address inside the list, not just as the
        ' whole field.
        Site.Query(String.Format("INSERT INTO ninja_keys_license_api_ip_restrictions (GUID, Description, IPAddresses, SchemeGUIDs) VALUES ('{0}', 0, '192.0.2.7;{1}', '{2}')", Common.NewGUID(32), ip, scheme))
    End Sub

    ''' <summary>A new scheme whose licence API the address may use.</summary>
    Private Shared Function AllowedScheme(Optional validUntil As String = "1899-12-31", Optional ip As String = "127.0.0.1") As String
        ' Passing another ip gives a scheme that the test client may not call. LicenceApiErrors
        ' uses this to get 505.
        Dim scheme As String = NewScheme(validUntil)
        AllowLocalhost(scheme, ip)
        Return scheme
    End Function

    Private Shared Function Api(query As String) As XmlDocument
        Dim doc As New XmlDocument
        ' The answer must be XML, or LoadXml throws.
        doc.LoadXml(Site.GetString("services.aspx?" & query))
        Return doc
    End Function

    Private Shared Function Value(doc As XmlDocument, xpath As String) As String
        ' SelectSingleNode returns Nothing when the path matches no node, so a missing element
        ' fails the test with a NullReferenceException.
        Return doc.SelectSingleNode(xpath).InnerText
    End Function

    Private Shared Function PhoneStatus(key As String, phone As String) As Integer
        ' In these tests a registered phone reads 0 and an unregistered phone reads 1.
        Return CInt(Scalar("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}' AND PhoneId='{1}'", key, phone))
    End Function

    <Fact>
    Public Sub ActivatePreparingLicenseRegistersPhonesUpToTheSeats()
        Dim key As String = NewKey(AllowedScheme(), 1)
        ' The first request uses the formatted key and an extra oid parameter. It registers
        ' phone-A in the key's only seat and returns a non-empty Data element.
        Dim first As XmlDocument = Api(String.Format("ActivatePreparingLicense&sessionid=s1&aid={0}&licid=phone-A&oid=x", JugglerLicenser.Formating.FormatCode(key)))
        Assert.Equal("Registered", Value(first, "//PreparingActivateLicense/LicenseStatusStr"))
        Assert.Equal("1", Value(first, "//PreparingActivateLicense/RegisteredItems"))
        Assert.NotEmpty(Value(first, "/NinjaAutoprov/Data"))
        Assert.Equal(0, PhoneStatus(key, "phone-A"))

        ' The raw key is accepted too. With the one seat taken, phone-B is refused as Exhausted.
        Dim second As XmlDocument = Api(String.Format("ActivatePreparingLicense&sessionid=s1&aid={0}&licid=phone-B", key))
        Assert.Equal("Exhausted", Value(second, "//PreparingActivateLicense/LicenseStatusStr"))
        Assert.Equal("False", Value(second, "//PreparingActivateLicense/Registered"))
    End Sub

    <Fact>
    Public Sub ActivateAndDeactivateLicenseSwitchTheKey()
        Dim key As String = NewKey(AllowedScheme(), 1)
        ' The answer element is named DesactivateLicense, which differs from the request name.
        ' IsActive is then read from the database.
        Assert.Equal("True", Value(Api("DeactivateLicense&aid=" & key), "//DesactivateLicense/DeactivateLicense"))
        Assert.False(CBool(Scalar("SELECT IsActive FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)))
        Assert.Equal("True", Value(Api("ActivateLicense&aid=" & key), "//ActivateLicense/ActivateLicense"))
        Assert.True(CBool(Scalar("SELECT IsActive FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)))
    End Sub

    <Fact>
    Public Sub UnregisterLicenseAndPhoneIDUnregisterPhones()
        ' Five seats leave room for all three phones.
        Dim key As String = NewKey(AllowedScheme(), 5)
        Dim ap As New KeysLicense.Autoprovisioning
        For Each phone As String In {"p1", "p2", "p3"}
            Assert.True(ap.RegPhone("", key, phone, True))
        Next

        Assert.Equal("True", Value(Api(String.Format("UnregisterPhoneID&aid={0}&licid=p1", key)), "//UnregisterPhone"))
        Assert.Equal(1, PhoneStatus(key, "p1"))
        ' Exactly one log row is expected, so the three RegPhone calls are not logged in
        ' ninja_keys_license_codes_logs and only the unregistration is.
        Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_logs WHERE LicenseKey='{0}'", key)))

        ' The phone's own form: aid and licid encrypted with its session id.
        Dim str As String = HelpersAutoprov.HelpersNinjaTools.EncryptString(String.Format("aid={0};licid=p2-0000", JugglerLicenser.Formating.FormatCode(key)), "s-unreg")
        Assert.Equal("True", Value(Api("unregister_phoneid&sessionid=s-unreg&str=" & str), "//UnregisterPhone"))
        Assert.Equal(1, PhoneStatus(key, "p2"))

        ' UnregisterLicense unregisters every remaining phone of the key, here p3.
        Assert.Equal("True", Value(Api("UnregisterLicense&aid=" & key), "//UnregisterPhones"))
        Assert.Equal(1, PhoneStatus(key, "p3"))
    End Sub

    <Fact>
    Public Sub LicensePhoneIdListAndLicenseKeyListShowTheKeys()
        Dim scheme As String = AllowedScheme()
        Dim key As String = NewKey(scheme, 2)
        Dim trial As String = NewKey(scheme, 1, True)
        Dim ap As New KeysLicense.Autoprovisioning
        Assert.True(ap.RegPhone("", key, "p1", True))
        ' Unregistering a phone that was never registered still succeeds, and the phone is then
        ' listed as Unregistered.
        Assert.True(ap.UnregPhone("", key, "p2", True))

        Dim phones As XmlDocument = Api("LicensePhoneIdList&aid=" & key)
        ' The phones are sorted before comparing, because the order of the nodes is not fixed.
        Assert.Equal({"p1:Registered", "p2:Unregistered"}, phones.SelectNodes("//LicensePhone").Cast(Of XmlElement).Select(Function(x) x.GetAttribute("PhoneID") & ":" & x.GetAttribute("PhoneStatus")).OrderBy(Function(x) x))

        ' Deactivating the trial key makes the active filter return only the other key.
        Site.Query(String.Format("UPDATE ninja_keys_license_codes SET IsActive=0 WHERE LicenseKey='{0}'", trial))
        ' display_license_keys=1 asks for keys in clear, and the filter text is appended to the
        ' query.
        Dim list As Func(Of String, String()) = Function(filter) Api("LicenseKeyList&display_license_keys=1&sid=" & scheme & filter).SelectNodes("//LicenseKeys/LicenseKey").Cast(Of XmlElement).Select(Function(x) x.GetAttribute("LicenseKey")).ToArray
        Assert.Equal({key, trial}.OrderBy(Function(x) x), list("").OrderBy(Function(x) x))
        Assert.Equal({trial}, list("&trial_keys=Trial"))
        Assert.Equal({key}, list("&active_keys=1"))
        Assert.Empty(list("&deleted_keys=Deleted"))
        ' Without display_license_keys, the first 16 characters come back as stars and the last
        ' four in clear. With trial_keys=0 the test expects the non-trial key as the first node.
        Assert.Equal("****************" & key.Substring(16), Api("LicenseKeyList&sid=" & scheme & "&trial_keys=0").SelectSingleNode("//LicenseKeys/LicenseKey").Attributes("LicenseKey").Value)
    End Sub

    <Fact>
    Public Sub LicenceApiErrors()
        Dim code As Func(Of String, String) = Function(query) Value(Api(query), "//Errors/ErrorCode")
        Dim key As String = NewKey(AllowedScheme(), 1)
        ' An empty aid gives 701, while a well-formed key that is not stored gives 705.
        Assert.Equal("701", code("ActivateLicense&aid="))
        Assert.Equal("705", code("ActivateLicense&aid=0123456789ABCDEF0123"))
        ' Both phone calls need a licid, and without one they give 703.
        Assert.Equal("703", code("ActivatePreparingLicense&aid=" & key))
        Assert.Equal("703", code("UnregisterPhoneID&aid=" & key))
        Assert.Equal("697", code("LicenseKeyList&sid="))

        ' Only the addresses listed for the key's scheme may call.
        Dim other As String = AllowedScheme(ip:="127.0.0.2")
        ' Each call is checked against the addresses of the key's or sid's own scheme, so a scheme
        ' allowed only for another address gives 505.
        Assert.Equal("505", code("ActivateLicense&aid=" & NewKey(other, 1)))
        Assert.Equal("505", code("LicenseKeyList&sid=" & other))

        ' The key's profile must exist and be valid.
        Dim gone As String = Common.NewGUID(32)
        AllowLocalhost(gone)
        Assert.Equal("707", code(String.Format("ActivatePreparingLicense&aid={0}&licid=p", NewKey(gone, 1))))
        Dim expired As String = AllowedScheme("2001-01-01")
        ' A key of a scheme whose validUntil has passed gives 709.
        Assert.Equal("709", code(String.Format("ActivatePreparingLicense&aid={0}&licid=p", NewKey(expired, 1))))
    End Sub

#End Region

End Class
