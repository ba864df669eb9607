Imports System.Web
Imports System.Xml
Imports Xunit
Imports HelpersObnorelPublic
Imports AutoprovLibs.v2017.Cloud

''' <summary>
''' The SDK licensing handler AutoprovLibs.v2017.Cloud.Services.DoTask (?requ=&lt;RequestType&gt;&amp;data=&lt;AES&gt;).
''' No page of this commit calls it, so it runs here in a request context of its own, with the
''' application state its caller's start fills (profiles, and a licence whose trial days the
''' test sets).
''' </summary>
Public Class CloudLicensingTests

    Private Shared ReadOnly Db As String = "autoprov_test_cloud_" & Site.Port
    Private ReadOnly _scheme As String = Common.NewGUID(32)

    Public Sub New()
        ' The handler runs in the test's folder; its data folder needs the XWCG parameter template
        ' that the SDK functionality bits are read from (here one without parameters).
        IO.Directory.CreateDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "C:", "NinjaAutoprovAppData"))
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "C:", "NinjaAutoprovAppData", "base_params.xml"), "<xwcg><xwcg_params /></xwcg>")
        ' The application's virtual path, as an ASP.NET host sets it (the XML serializer reads its
        ' settings through the web configuration, which maps paths under it).
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        TestDb.UseFreshSchema(Db)
        TestDb.Query(Db, String.Format("INSERT INTO ninja_schemes VALUES ('{0}', 'SDK', 1, 1, 0, '', 0, 0, '10', 0, 100, '', 0, '', 5, '1899-12-31', 14, 0, 0, 0, 0, 0, NOW())", _scheme))
    End Sub

    ''' <summary>A request from 127.0.0.1 to services.aspx in the test's folder.</summary>
    Private Class Worker
        Inherits Hosting.SimpleWorkerRequest
        Public Sub New(query As String, output As IO.TextWriter)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "services.aspx", query, output)
        End Sub
        Public Overrides Function MapPath(path As String) As String
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.TrimStart("/"c))
        End Function
    End Class

    Private Class Answer
        Public Codes As New List(Of Integer)
        Public License As New Dictionary(Of String, String)
    End Class

    ''' <summary>Sends a request built by Testing.CreateUri_License (with the request type given) to DoTask.</summary>
    Private Function Ask(type As Integer, machineID As String, Optional key As String = "", Optional customer As String = "", Optional scheme As String = Nothing, Optional langCode As String = "1033") As Answer
        Dim uri As String = Testing.CreateUri_License(If(scheme, _scheme), "100", "12940", machineID, "", langCode, key, customer, False, "1.0", "1", "pc-user", False)
        Dim query As String = uri.Substring(uri.IndexOf("?") + 1).Replace("requ=12051", "requ=" & type)
        Dim writer As New IO.StringWriter
        Dim folder As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        HttpContext.Current = New HttpContext(New Worker(query, writer))
        Dim lic As New HelpersAutoprov.XLicense.Lic
        lic.Licensing.TrialDays = 30
        HttpContext.Current.Application("AppVarName_License") = lic
        HttpContext.Current.Application("AppVarName_Profiles") = HelpersAutoprov.Queries.GlobalQueries.GetAllProfiles()
        Try
            AutoprovLibs.v2017.Cloud.Services.DoTask()
        Finally
            For Each name As String In {"AppVarName_License", "AppVarName_Profiles", "Application_Configuration"}
                HttpContext.Current.Application.Remove(name)
            Next
            HttpContext.Current = Nothing
            Environment.CurrentDirectory = folder
        End Try

        Dim doc As New XmlDocument
        doc.LoadXml(writer.ToString)
        Dim res As New Answer
        For Each c As XmlNode In doc.SelectNodes("//Exceptions/Exception/Code")
            res.Codes.Add(CInt(c.InnerText))
        Next
        Dim enc As New XmlDocument
        enc.LoadXml(AESCrypto.Decryption.String2String(doc.SelectSingleNode("//EncryptedProvisioningData").InnerText, AES_Encryption_SDK_INTERN_KEY))
        For Each p As XmlElement In enc.SelectNodes("//license/param")
            res.License(p.GetAttribute("name")) = p.GetAttribute("value")
        Next
        Return res
    End Function

    Private Function NewKey(counter As Integer) As String
        Dim key As String = New AutoprovLibs.v1.KeysLicense(7, "", "", "", "").GenerateLicenseKey(False, Now, False)
        Assert.True(New AutoprovLibs.v1.KeysLicense.Autoprovisioning().SaveKeyJuggler("", "", "", "", "C-7", "I-7", _scheme, 100, key, counter, 1, False, Now, Nothing, False, "", "", "", ""))
        Return key
    End Function

    <Fact>
    Public Sub PhoneStartupGivesANewPhoneATrialKey()
        Dim first As Answer = Ask(Enums.RequestType.PhoneStartup, "machine-1")
        Assert.Empty(first.Codes)
        Assert.Equal("1", first.License("IsCurrentlyInTrialMode"))
        Dim key As String = first.License("LicenseKey")
        Dim row As DataRow = TestDb.Query(Db, String.Format("SELECT * FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)).Rows(0)
        Assert.True(CBool(row("IsTestKey")))
        Assert.Equal(Today.AddDays(30), CDate(row("ValidUntil")).Date)
        Assert.StartsWith("TRIAL_", CStr(row("CustomerNumber")))
        Assert.Equal(1, TestDb.Query(Db, String.Format("SELECT * FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}' AND PhoneId='machine-1' AND PhoneStatus=0", key)).Rows.Count)

        ' The phone keeps its key at the next start.
        Assert.Equal(key, Ask(Enums.RequestType.PhoneStartup, "machine-1").License("LicenseKey"))
    End Sub

    <Fact>
    Public Sub RegisterPhoneIsRefusedPastTheLicenceCounter()
        Dim key As String = NewKey(1)
        Dim ok As Answer = Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        Assert.Empty(ok.Codes)
        Assert.Equal({"1", "1", "1"}, {ok.License("Registered"), ok.License("ActionRegistrationSuccess"), ok.License("RegisteredPhones")})

        Dim refused As Answer = Ask(Enums.RequestType.RegisterPhone, "machine-B", key, "C-7")
        Assert.Equal({CInt(AutoprovLibs.v2017.Cloud.Exception.ExceptionCode.Max_number_of_licenses_reached)}, refused.Codes)
        Assert.Equal("0", refused.License("Registered"))
    End Sub

    <Fact>
    Public Sub UnregisterPhoneFreesItsSeat()
        Dim key As String = NewKey(2)
        Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        Dim done As Answer = Ask(Enums.RequestType.UnregisterPhone, "machine-A", key, "C-7")
        Assert.Empty(done.Codes)
        Assert.Equal({"1", "0", "0"}, {done.License("ActionUnregistrationSuccess"), done.License("Registered"), done.License("RegisteredPhones")})
        Assert.Equal("1", CStr(TestDb.Query(Db, String.Format("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}' AND PhoneId='machine-A'", key)).Rows(0)(0)))

        ' A phone that the key never had is recorded as unregistered; the registered ones stay counted.
        Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        Assert.Equal("1", Ask(Enums.RequestType.UnregisterPhone, "machine-C", key, "C-7").License("RegisteredPhones"))
    End Sub

    <Fact>
    Public Sub CheckLicenseReportsTheRegisteredPhone()
        Dim key As String = NewKey(3)
        Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        Dim check As Answer = Ask(Enums.RequestType.CheckLicense, "machine-A", key, "7107-C-7")
        Assert.Empty(check.Codes)
        Assert.Equal({"1", "1", "1", "3"}, {check.License("ActionLicenseCheckSuccess"), check.License("Registered"), check.License("RegisteredPhones"), check.License("NumberOfLicenses")})
        Assert.Equal({CInt(AutoprovLibs.v2017.Cloud.Exception.ExceptionCode.Customer_number_does_not_match)}, Ask(Enums.RequestType.CheckLicense, "machine-A", key, "C-8").Codes)
    End Sub

    <Fact>
    Public Sub InputErrorsAreAnswered()
        Assert.Equal({1001}, Ask(999, "machine-A").Codes)
        Assert.Equal({2021, 2051}, Ask(Enums.RequestType.PhoneStartup, "", langCode:="").Codes)
        Assert.Equal({2011, 2061, 2071}, Ask(Enums.RequestType.RegisterPhone, "machine-A", scheme:="").Codes)
        Assert.Equal({3009}, Ask(Enums.RequestType.PhoneStartup, "machine-A", scheme:=Common.NewGUID(32)).Codes)
    End Sub

End Class
