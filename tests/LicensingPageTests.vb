Imports System.Web
Imports Xunit
Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports Common = HelpersObnorelPublic.Common

''' <summary>
''' licensing.aspx (class licenseRequest, served as ASP.licensing_aspx). The started site runs
''' unlicensed, so over HTTP it answers 100; the paths behind the licence check run the page in a
''' request context of the test that holds the test's database and an in-memory licence with
''' licensing enabled.
''' </summary>
Public Class LicensingPageTests

    ''' <summary>
    ''' Adding the site's port to the name gives each started site its own test database.
    ''' </summary>
    Private Shared ReadOnly Db As String = "autoprov_test_licensing_" & Site.Port
    ''' <summary>
    ''' Set in the constructor, so every test gets a new scheme in its fresh schema.
    ''' </summary>
    Private ReadOnly Scheme As String

    Public Sub New()
        ' xUnit runs the constructor for every test, so each test starts with a new schema.
        TestDb.UseFreshSchema(Db)
        Scheme = NewScheme()
    End Sub

    ''' <summary>
    ''' Points SQL2 at the database; with createLicensingTables the licensing tables are made there
    ''' (the unlicensed site's own schema check leaves them out).
    ''' </summary>
    Private Shared Sub UseDb(name As String, Optional createLicensingTables As Boolean = False)
        TestDb.UseDatabase(name)
        ' Only the tests that also use the site's database ask for the licensing tables. They call
        ' UseDb(Site.DbName, True) and then switch back to Db.
        If createLicensingTables Then Queries.CheckDB.CheckDbTables(XLicense.Enums.ServerType.Fallback, True, True)
    End Sub

    ''' <summary>Lets 127.0.0.1 request keys for the scheme.</summary>
    Private Shared Sub Allow(scheme As String)
        ' The entry is saved through the library, so it lands in the database last chosen by
        ' UseDb.
        AutoprovLibs.v2.Queries.Licensing.SaveAPI_IP_Restriction(Common.NewGUID(32), "test", "127.0.0.1", scheme)
    End Sub

    ''' <summary>A scheme (profile) in the database (default the test's) that 127.0.0.1 may request keys for.</summary>
    Private Shared Function NewScheme(Optional active As Integer = 1, Optional validUntil As String = "1899-12-31", Optional brandId As Integer = 20, Optional database As String = Nothing) As String
        ' Only the scheme row honours database. Allow writes to the database currently in use,
        ' which is why AllowListAndServerLicenceAnswerOverHttp selects the site's database before
        ' passing database:=Site.DbName.
        Dim guid As String = TestDb.InsertScheme(If(database, Db), "Keys", False, "", brandId, validUntil, active, 0, 7)
        Allow(guid)
        Return guid
    End Function

    ''' <summary>A stored key of the scheme (invoice I-1, customer C-1).</summary>
    Private Shared Function NewKey(scheme As String) As String
        Dim key As String = New AutoprovLibs.v1.KeysLicense(7, "0000000000000000", "", "", "").GenerateLicenseKey(False, Now, False)
        ' Brand 20 matches NewScheme's default, and the counter of 2 matches NewQuery's qty.
        Assert.True(New AutoprovLibs.v1.KeysLicense.Autoprovisioning().SaveKeyJuggler("", "", "", "", "C-1", "I-1", scheme, 20, key, 2, 1, False, Now, Nothing, False, "Ann", "Lee", "ACME", ""))
        Return key
    End Function

    Private Shared Function B64(s As String) As String
        ' Base64 can contain +, / and =, which would break the query string, so the result is
        ' URL-escaped.
        Return Uri.EscapeDataString(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(s)))
    End Function

    Private Function NewQuery(invoice As String, Optional scheme As String = Nothing, Optional customer As String = "C-1") As String
        ' If() replaces only Nothing with the test's scheme, so passing "" sends an empty sid.
        ' RequestChecksAnswerTheirCodes relies on this for 111.
        Return String.Format("type=new&sid={0}&qty=2&invnr={1}&cunr={2}&firstname={3}&lastname={4}&company={5}", If(scheme, Me.Scheme), B64(invoice), B64(customer), B64("Ann"), B64("Lee"), B64("ACME"))
    End Function

    ''' <summary>
    ''' Runs licensing.aspx as ASP.NET does (ProcessRequest) in a request context of the site's
    ''' folder (SiteRequest) with the test's database, its profiles and a licence with licensing and
    ''' intern requests enabled (changed by setLicence); returns the answer's LicenseKeys or Errors
    ''' element.
    ''' </summary>
    Private Function Run(query As String, Optional setLicence As Action(Of XLicense.LicLicensing) = Nothing, Optional customerGUID As String = "partner-1") As XElement
        ' The defaults are set first and setLicence runs last, so Remote can switch the intern
        ' request off again.
        Dim answer As Byte() = SiteRequest.Run(Sub(lic)
                                                   lic.customerGUID = customerGUID
                                                   lic.Licensing.Enabled = True
                                                   lic.Licensing.UseInternRequest = True
                                                   If setLicence IsNot Nothing Then setLicence(lic.Licensing)
                                               End Sub,
                                               Sub(ctx, lic) CType(New ASP.licensing_aspx, IHttpHandler).ProcessRequest(ctx), "licensing.aspx", query, profiles:=True)
        ' Single throws unless the root holds exactly one child element, so every answer must be
        ' one LicenseKeys or one Errors element.
        Return XDocument.Parse(Text.Encoding.UTF8.GetString(answer)).Root.Elements.Single
    End Function

    Private Function Code(query As String, Optional setLicence As Action(Of XLicense.LicLicensing) = Nothing, Optional customerGUID As String = "partner-1") As Integer
        Dim answer As XElement = Run(query, setLicence, customerGUID)
        ' A successful answer fails here, so Code only suits requests that must be refused.
        Assert.Equal("Errors", answer.Name.LocalName)
        Return CInt(answer.Element("ErrorCode").Value)
    End Function

    Private Shared Function Stored(key As String) As DataRow
        ' This always reads the test's database, whichever one UseDb last selected.
        Return TestDb.Query(Db, String.Format("SELECT * FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)).Rows(0)
    End Function

    Private Shared Function Remote(url As String) As Action(Of XLicense.LicLicensing)
        Return Sub(l)
                   ' Switching off the intern request makes the page send the request to
                   ' RequestURL instead.
                   l.UseInternRequest = False
                   l.RequestURL = url
               End Sub
    End Function

    <Fact>
    Public Sub AllowListAndServerLicenceAnswerOverHttp()
        UseDb(Site.DbName, True)
        Dim scheme As String = NewScheme(database:=Site.DbName)
        ' A random sid has no allow-list entry, so the address is refused with 101.
        Dim answer As XElement = XDocument.Parse(Site.GetString("licensing.aspx?type=new&sid=" & Common.NewGUID(32))).Root.Element("Errors")
        Assert.Equal("101", answer.Element("ErrorCode").Value)
        Assert.Contains("IP ""127.0.0.1"" not authorized", answer.Element("ErrorString").Value)
        ' The sid is allowed, so the request gets past the address check and is refused at the
        ' licence check with 100. This shows that the address check runs first.
        answer = XDocument.Parse(Site.GetString("licensing.aspx?type=new&sid=" & scheme)).Root.Element("Errors")
        Assert.Equal({"100", "Service is disabled", "new"}, {answer.Element("ErrorCode").Value, answer.Element("ErrorString").Value, answer.Element("RequestType").Value})
    End Sub

    <Fact>
    Public Sub NewKeyFromTheInternRequest()
        Dim answer As XElement = Run(NewQuery("I-intern"))
        Dim key As String = answer.Element("LicenseKey").Value
        Assert.Matches("^[0-9A-F]{20}$", key)
        Assert.Equal({"new", Scheme, "I-intern", "C-1", "Ann", "2"}, {"RequestType", "SchemeGUID", "InvoiceNumber", "CustomerNumber", "Firstname", "Quantity"}.Select(Function(n) answer.Element(n).Value).ToArray)
        Assert.Equal(AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode(key), answer.Element("LicenseKeyFormated").Value)
        ' The stored CustomerGUID comes from the licence, partner-1, and BrandID comes from the
        ' scheme's brand 20.
        Assert.Equal({"partner-1", Scheme, "2", "20"}, {"CustomerGUID", "SchemeGUID", "LicenseCounter", "BrandID"}.Select(Function(c) Convert.ToString(Stored(key)(c))).ToArray)
    End Sub

    <Fact>
    Public Sub NewKeyFromTheRemoteRequestIsSavedHere()
        ' The remote service stores keys in the site's database, which therefore needs the
        ' licensing tables. UseDb(Db) then returns to the test's database, where the page itself
        ' saves the key.
        UseDb(Site.DbName, True)
        UseDb(Db)
        ' A fresh invoice avoids a 1014 refusal from the site's database, which keeps keys across
        ' runs.
        Dim invoice As String = Common.NewGUID(32)
        Dim key As String = Run(NewQuery(invoice), Remote(Site.Url("services.aspx?RequestLicense_v2016"))).Element("LicenseKey").Value
        Assert.Matches("^[0-9A-F]{20}$", key)
        Assert.Equal({Scheme, invoice, "2"}, {"SchemeGUID", "InvoiceNumber", "LicenseCounter"}.Select(Function(c) Convert.ToString(Stored(key)(c))).ToArray)
        ' The key is expected in both databases: in the test's one saved by the page, and in the
        ' site's one saved by the remote service.
        Assert.Equal(invoice, CStr(Site.Query(String.Format("SELECT InvoiceNumber FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub UpdateSetsTheQuantityOfAStoredKey()
        Dim key As String = NewKey(Scheme)
        ' The key is passed in its formatted form. The answer takes InvoiceNumber from the stored
        ' row, I-1, and one history row is expected per update.
        Dim answer As XElement = Run(String.Format("type=update&sid={0}&qty=5&aid={1}", Scheme, AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode(key)))
        Assert.Equal({"update", key, "5", "I-1"}, {"RequestType", "LicenseKey", "Quantity", "InvoiceNumber"}.Select(Function(n) answer.Element(n).Value).ToArray)
        Assert.Equal(5, CInt(Stored(key)("LicenseCounter")))
        Assert.Equal(1, Convert.ToInt32(TestDb.Query(Db, "SELECT COUNT(*) FROM ninja_keys_request_license_history WHERE LicenseKey=@p0", key).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DeleteMarksAStoredKeyDeleted()
        Dim key As String = NewKey(Scheme)
        Dim answer As XElement = Run(String.Format("type=delete&sid={0}&aid={1}", Scheme, key))
        Assert.Equal({"delete", key}, {"RequestType", "LicenseKey"}.Select(Function(n) answer.Element(n).Value).ToArray)
        Assert.True(CBool(Stored(key)("Deleted")))
        ' A key that is already deleted cannot be deleted again, and gives 251.
        Assert.Equal(251, Code(String.Format("type=delete&sid={0}&aid={1}", Scheme, key)))
    End Sub

    <Fact>
    Public Sub SDKLicenseCarriesTheKey()
        Dim answer As XElement = Run(NewQuery("I-sdk"))
        ' SDKLicense holds an XML document as text. Its EncryptedProvisioningData decrypts with
        ' the SDK intern key to text that contains the key and the invoice.
        Dim sdk As XDocument = XDocument.Parse(answer.Element("SDKLicense").Value)
        Dim data As String = sdk.Descendants("EncryptedProvisioningData").Single.Value
        Dim plain As String = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(data, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)
        Assert.Contains(answer.Element("LicenseKey").Value, plain)
        Assert.Contains("I-sdk", plain)
    End Sub

    <Fact>
    Public Sub RequestChecksAnswerTheirCodes()
        ' A licence with an empty customerGUID gives 109, and an unknown type gives 102.
        Assert.Equal(109, Code(NewQuery("I-1"), customerGUID:=""))
        Assert.Equal(102, Code("type=renew&sid=" & Scheme))
        ' qty=0 gives 321, update without aid gives 211, a key that is not stored gives 212, and a
        ' key of another scheme gives 213.
        Assert.Equal(321, Code(NewQuery("I-1").Replace("qty=2", "qty=0")))
        Assert.Equal(211, Code("type=update&qty=1&sid=" & Scheme))
        Assert.Equal(212, Code("type=delete&aid=0000-0000-0000-0000-0000&sid=" & Scheme))
        Assert.Equal(213, Code("type=delete&sid=" & Scheme & "&aid=" & NewKey(NewScheme())))
        ' A leading * in each field is refused with its own odd code, from 351 for cunr to 359 for
        ' company.
        For Each p In {("cunr", 351), ("invnr", 353), ("firstname", 355), ("lastname", 357), ("company", 359)}
            Assert.Equal(p.Item2, Code(NewQuery("I-1").Replace(p.Item1 & "=", p.Item1 & "=*")))
        Next
        ' An empty sid is looked up in the allow list as 32 x.
        Allow(New String("x"c, 32))
        ' The entry for the empty sid lets the request reach the later checks: 111 for the empty
        ' sid itself, then 301 for an empty customer and 311 for an empty invoice.
        Assert.Equal(111, Code(NewQuery("I-1", "")))
        Assert.Equal(301, Code(NewQuery("I-1", customer:="")))
        Assert.Equal(311, Code(NewQuery("")))
        Dim noProfile As String = Common.NewGUID(32)
        Allow(noProfile)
        ' An allowed GUID with no scheme gives 501, an inactive scheme 503, one valid only until
        ' today 507, and brand 0 gives 511.
        Assert.Equal(501, Code(NewQuery("I-1", noProfile)))
        Assert.Equal(503, Code(NewQuery("I-1", NewScheme(active:=0))))
        Assert.Equal(507, Code(NewQuery("I-1", NewScheme(validUntil:=Format(Today, "yyyy-MM-dd")))))
        Assert.Equal(511, Code(NewQuery("I-1", NewScheme(brandId:=0))))
        ' The first request for invoice I-601 succeeds, so the same invoice again is refused with
        ' 601.
        Run(NewQuery("I-601"))
        Assert.Equal(601, Code(NewQuery("I-601")))
    End Sub

    <Fact>
    Public Sub RemoteRequestFailuresAnswerTheirCodes()
        UseDb(Site.DbName, True)
        Dim invoice As String = Common.NewGUID(32)
        ' A row with the same invoice, customer and scheme is placed in the site's database, so
        ' the remote service refuses the request with 1014.
        Site.Query(String.Format("INSERT INTO ninja_keys_license_codes (GUID, LicenseKey, InvoiceNumber, CustomerNumber, SchemeGUID, Deleted) VALUES ('{0}', '{0}', '{1}', 'C-1', '{2}', 0)", Common.NewGUID(32), invoice, Scheme))
        UseDb(Db)
        ' The remote server's own answer "ERROR;code;description" is passed on.
        Dim answer As XElement = Run(NewQuery(invoice), Remote(Site.Url("services.aspx?RequestLicense_v2016")))
        Assert.Equal({"1014", "RequestLicense(), a license key has already been requested for this customer, invoice and profile"}, {answer.Element("ErrorCode").Value, answer.Element("ErrorString").Value})
        ' A missing page gives 1500, a service that does not answer a licence reply gives 1521,
        ' and a port where nothing listens in the test gives 1021.
        Assert.Equal(1500, Code(NewQuery("I-1"), Remote(Site.Url("missing.aspx?x"))))
        Assert.Equal(1521, Code(NewQuery("I-1"), Remote(Site.Url("services.aspx?Timestamp"))))
        Assert.Equal(1021, Code(NewQuery("I-1"), Remote("http://127.0.0.1:1/services.aspx?RequestLicense_v2016")))
    End Sub

End Class
