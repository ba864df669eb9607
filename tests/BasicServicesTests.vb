Imports System.Web
Imports Xunit
Imports HelpersObnorelPublic
Imports AutoprovLibs.v2017.Cloud
Imports AutoprovLibs.v2017.Structures.MasterXLicenseCheck

''' <summary>The basic services of services.aspx over HTTP on the started site.</summary>
Public Class BasicServicesTests

    <Fact>
    Public Sub TimestampAppVersionAndTestServicesAnswer()
        ' Timestamp answers the server's clock as fourteen digits in yyyyMMddHHmmss form;
        ' ParseExact throws on any other shape, which fails the test before the range check.
        Dim stamp As Date = Date.ParseExact(Site.GetString("services.aspx?Timestamp"), "yyyyMMddHHmmss", Nothing)
        ' A tolerance of one minute either way covers the round trip. The site and the test must
        ' share a clock and time zone, or the difference is off by whole hours.
        Assert.InRange((Now - stamp).TotalMinutes, -1, 1)
        ' The anchored pattern wants three dotted numbers after "v.", a build number and a
        ' parenthesised two-two-four digit group, with nothing before or after.
        Assert.Matches("^v\.\d+\.\d+\.\d+ build \d+ \(\d\d-\d\d-\d{4}\)$", Site.GetString("services.aspx?AppVersion"))
        ' Test_Services and ReloadLicense report success as the single character "1", with no
        ' markup around it.
        Assert.Equal("1", Site.GetString("services.aspx?Test_Services"))
        Assert.Equal("1", Site.GetString("services.aspx?ReloadLicense"))
    End Sub

    <Fact>
    Public Sub ServerVariablesListTheRequest()
        Dim html As String = Site.GetString("services.aspx?ServerVariables")
        ' The answer is a bare HTML table, one row per server variable, with name, colon and value
        ' cells.
        Assert.StartsWith("<table>", html)
        Assert.Contains("<td>REQUEST_METHOD</td><td>:</td><td>GET</td>", html)
        ' A query value named like a variable neither replaces it nor reaches the page as markup.
        html = Site.GetString("services.aspx?ServerVariables&REQUEST_METHOD=<b>PUT</b>")
        ' The row is matched exactly, so an extra row holding the query value would still pass
        ' here; the next assertion is what catches injected markup.
        Assert.Contains("<td>REQUEST_METHOD</td><td>:</td><td>GET</td>", html)
        ' No raw <b> may appear anywhere, so any place where the page echoes the query has to come
        ' out HTML-encoded.
        Assert.DoesNotContain("<b>", html)
    End Sub

    <Fact>
    Public Sub NoServiceGivesAnEmptyAnswer()
        ' An unknown service name and a request without any query both get an empty body rather
        ' than an error page.
        Assert.Equal("", Site.GetString("services.aspx?NoSuchService"))
        Assert.Equal("", Site.GetString("services.aspx"))
    End Sub

    <Fact>
    Public Sub ProfilesAndBrandSaltsComeFromTheDatabase()
        ' The scheme name carries angle brackets so the profile table below can show that names
        ' are HTML-encoded; brand id 101 reappears there as its own cell.
        Dim scheme As String = TestDb.InsertScheme(Site.DbName, "Brand <A>", brandId:=101)
        ' A paramsType 9 row with a \WebApp\ParamSalt line. The doubled backslashes are MySQL
        ' string escapes and reach the table as single ones, as the check on \Phone\Volume=7
        ' shows. {0} is the scheme and {1} a fresh 32-character row GUID.
        Site.Query(String.Format("INSERT INTO ninja_params (GUID, SchemeGUID, active, paramsType, params, Deleted) VALUES ('{1}', '{0}', 1, 9, '\\WebApp\\ParamSalt=salt-{0}', 0)", scheme, Common.NewGUID(32)))
        ' An ordinary paramsType 0 row, used to tell the profile listing with and without
        ' showparams apart.
        Site.Query(String.Format("INSERT INTO ninja_params (GUID, SchemeGUID, active, paramsType, params, Deleted) VALUES ('{1}', '{0}', 1, 0, '\\Phone\\Volume=7', 0)", scheme, Common.NewGUID(32)))

        ' The application keeps the profiles it loaded until ?ReloadProfiles.
        Assert.DoesNotContain(scheme, Site.GetString("services.aspx?CheckProfiles&loadfrom=AppVar"))
        ' Reading from the database sees the new scheme at once, unlike the application copy just
        ' checked.
        Assert.Contains(scheme, Site.GetString("services.aspx?CheckProfiles&loadfrom=Database"))
        Assert.Equal("1", Site.GetString("services.aspx?ReloadProfiles"))
        ' After the reload, showparams=true adds each profile's parameter text to the table.
        Dim table As String = Site.GetString("services.aspx?CheckProfiles&loadfrom=AppVar&showparams=true")
        ' Expected cells: scheme GUID, encoded name, brand id 101 and a True cell, adjacent and in
        ' that order.
        Assert.Contains(String.Format("<td>{0}</td><td>Brand &lt;A&gt;</td><td>101</td><td>True</td>", scheme), table)
        Assert.Contains("\Phone\Volume=7", table)
        ' Without showparams no parameter text is listed, so "Volume" appears nowhere.
        Assert.DoesNotContain("Volume", Site.GetString("services.aspx?CheckProfiles&loadfrom=AppVar"))

        ' ?ReloadBrandParamSalts reloads what GlobalQueries.GetBrandsParamSalts reads from these rows.
        Assert.Equal("1", Site.GetString("services.aspx?ReloadBrandParamSalts"))
        ' GetBrandsParamSalts runs in the test process on its current database, so that database
        ' is switched to the site's first.
        TestDb.UseDatabase(Site.DbName)
        Dim salts As List(Of AutoprovLibs.v2.Structures.BrandParamSalt) = HelpersAutoprov.Queries.GlobalQueries.GetBrandsParamSalts()
        ' SaltKey is the text after ParamSalt=. If the scheme has no salt entry, Find returns
        ' Nothing and the property access throws, which fails the test.
        Assert.Equal("salt-" & scheme, salts.Find(Function(x) x.SchemeGUID = scheme).SaltKey)
    End Sub

    <Fact>
    Public Sub AReloadThatFailsLeavesApplicationStateUsable()
        ' ?ReloadProfiles while the database cannot be reached.
        SQL2.FallbackConnections = New List(Of SQL2.DB_Connection) From {New SQL2.DB_Connection(0, "none", SQL2.dbTypes.MySql, "Server=127.0.0.1;Port=1;Database=none;Uid=none;Pwd=none")}
        Try
            ' The first action leaves the licence as the request context sets it; the second runs
            ' the page and then probes the application state.
            SiteRequest.Run(Sub(lic)
                            End Sub,
                Sub(ctx, lic)
                    ' Whatever the failed reload throws is ignored, because only the state it
                    ' leaves behind is tested.
                    Try
                        CType(New ASP.services_aspx, IHttpHandler).ProcessRequest(ctx)
                    Catch
                    End Try
                    Dim app As HttpApplicationState = ctx.Application
                    ' Lock and UnLock run on another thread because the thread holding the
                    ' application lock can enter it again. If the page had left the lock held, the
                    ' task would block and Wait(5000) would return False.
                    Assert.True(Threading.Tasks.Task.Run(Sub()
                                                             app.Lock()
                                                             app.UnLock()
                                                         End Sub).Wait(5000))
                End Sub, query:="ReloadProfiles")
        Finally
            ' The test process goes back to the site's database even when the request fails.
            TestDb.UseDatabase(Site.DbName)
        End Try
    End Sub

    <Fact>
    Public Sub CheckLicenseV2016SendsTheEncryptedCustomerTable()
        ' The service answers a serialized DataSet, which is read with True and the given key. A
        ' different key or plain data fails here.
        Dim ds As DataSet = Data.DeserializeDataset(Site.GetBytes("services.aspx?CheckLicenseV2016"), True, "YOUR_DATASET_ENCRYPTION_KEY")
        Dim t As DataTable = ds.Tables("Customer")
        ' Only the column names and their order are checked, not any rows.
        Assert.Equal({"GUID", "Action", "Value"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
    End Sub

    ''' <summary>
    ''' Serializes the request, encrypts it with the internal SDK key, posts it to
    ''' CheckLicenseV2017, then decrypts and deserializes the answer with the same key. Both
    ''' directions must use that key.
    ''' </summary>
    Private Shared Function AskMaster(customerGUID As String) As MasterResponse
        Dim body As Byte() = AESCrypto.Encryption.Bytes2Bytes(Data.SerializeObject(New MasterRequest With {.CustomerGUID = customerGUID}, False, ""), AES_Encryption_SDK_INTERN_KEY)
        Dim answer As Byte() = AESCrypto.Decryption.Bytes2Bytes(Site.Post("services.aspx?CheckLicenseV2017", body), AES_Encryption_SDK_INTERN_KEY)
        Return Data.DeserializeObject(Of MasterResponse)(answer, False, "")
    End Function

    <Fact>
    Public Sub CheckLicenseV2017AnswersTheRequestingCustomer()
        ' Four customers in the master check file, one per case: open, the special ValidUntil of
        ' cust-forever, expired, and disabled.
        IO.File.WriteAllText(IO.Path.Combine(Site.DataFolder(), "MasterLicenseOnlineCheck.xml"),
            "<NinjaAutoprov><MasterLicenseOnlineCheck><Customers>" &
            "<Customer><GUID>cust-open</GUID><Enabled>true</Enabled><ValidUntil>2099-01-01T00:00:00</ValidUntil></Customer>" &
            "<Customer><GUID>cust-forever</GUID><Enabled>true</Enabled><ValidUntil>1899-12-31T00:00:00</ValidUntil></Customer>" &
            "<Customer><GUID>cust-expired</GUID><Enabled>true</Enabled><ValidUntil>2001-01-01T00:00:00</ValidUntil></Customer>" &
            "<Customer><GUID>cust-off</GUID><Enabled>false</Enabled><ValidUntil>2099-01-01T00:00:00</ValidUntil></Customer>" &
            "</Customers></MasterLicenseOnlineCheck></NinjaAutoprov>")

        Dim open As MasterResponse = AskMaster("cust-open")
        Assert.True(open.CustomerEntryFound)
        Assert.Equal("cust-open", open.CustomerGUID)
        Assert.True(open.Enabled)
        ' cust-forever's ValidUntil lies before cust-expired's, yet that customer stays enabled,
        ' so this value is read as having no end.
        Assert.True(AskMaster("cust-forever").Enabled)
        ' A past ValidUntil or Enabled=false each leave the customer disabled.
        Assert.False(AskMaster("cust-expired").Enabled)
        Assert.False(AskMaster("cust-off").Enabled)
        ' A GUID that is not in the file answers CustomerEntryFound=False and Enabled=False rather
        ' than an error.
        Dim unknown As MasterResponse = AskMaster("cust-unknown")
        Assert.False(unknown.CustomerEntryFound)
        Assert.False(unknown.Enabled)
    End Sub

End Class
