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

    ''' <summary>
    ''' The schema name includes the site's port, so runs against different ports use different
    ''' schemas.
    ''' </summary>
    Private Shared ReadOnly Db As String = "autoprov_test_cloud_" & Site.Port
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own scheme from the
    ''' constructor.
    ''' </summary>
    Private ReadOnly _scheme As String

    Public Sub New()
        ' The handler runs in the test's folder; its data folder needs the XWCG parameter template
        ' that the SDK functionality bits are read from (here one without parameters).
        IO.Directory.CreateDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "C:", "NinjaAutoprovAppData"))
        ' A template with an empty xwcg_params element gives the handler no functionality
        ' parameters to read.
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "C:", "NinjaAutoprovAppData", "base_params.xml"), "<xwcg><xwcg_params /></xwcg>")
        ' The schema is prepared before the scheme goes into it; the tests then count license-code
        ' and phone-id rows of this schema.
        TestDb.UseFreshSchema(Db)
        _scheme = TestDb.InsertScheme(Db, "SDK", validUntil:="1899-12-31")
    End Sub

    ''' <summary>
    ''' Holds exception codes in document order and licence params by name; a repeated name keeps
    ''' its last value.
    ''' </summary>
    Private Class Answer
        Public Codes As New List(Of Integer)
        Public License As New Dictionary(Of String, String)
    End Class

    ''' <summary>Sends a request built by Testing.CreateUri_License (with the request type given) to DoTask.</summary>
    Private Function Ask(type As Integer, machineID As String, Optional key As String = "", Optional customer As String = "", Optional scheme As String = Nothing, Optional langCode As String = "1033") As Answer
        ' When scheme is Nothing, the test's scheme is used. An empty string is passed on as it
        ' is, which is how InputErrorsAreAnswered sends an empty scheme.
        Dim uri As String = Testing.CreateUri_License(If(scheme, _scheme), "100", "12940", machineID, "", langCode, key, customer, False, "1.0", "1", "pc-user", False)
        ' The built query carries requ=12051, which is swapped for the wanted type: type 999 gives
        ' requ=999.
        Dim query As String = uri.Substring(uri.IndexOf("?") + 1).Replace("requ=12051", "requ=" & type)
        ' Every request runs with TrialDays 30 in the licence and with profiles loaded; the
        ' handler's answer comes back as the returned bytes.
        Dim output As Byte() = SiteRequest.Run(Sub(lic) lic.Licensing.TrialDays = 30, Sub(ctx, lic) AutoprovLibs.v2017.Cloud.Services.DoTask(), query:=query,
                                               folder:=AppDomain.CurrentDomain.BaseDirectory, profiles:=True)

        Dim doc As New XmlDocument
        doc.LoadXml(Text.Encoding.UTF8.GetString(output))
        Dim res As New Answer
        For Each c As XmlNode In doc.SelectNodes("//Exceptions/Exception/Code")
            res.Codes.Add(CInt(c.InnerText))
        Next
        Dim enc As New XmlDocument
        ' The licence params sit in a second XML document, AES-encrypted with the internal SDK key
        ' inside EncryptedProvisioningData. An answer without that node makes SelectSingleNode
        ' return Nothing and this line throw, so refused requests must carry it too.
        enc.LoadXml(AESCrypto.Decryption.String2String(doc.SelectSingleNode("//EncryptedProvisioningData").InnerText, AES_Encryption_SDK_INTERN_KEY))
        ' Each param element gives its name and value as attributes.
        For Each p As XmlElement In enc.SelectNodes("//license/param")
            res.License(p.GetAttribute("name")) = p.GetAttribute("value")
        Next
        Return res
    End Function

    ''' <summary>Asserts that the request raised no exception and answered the licence params with the values.</summary>
    Private Shared Sub AssertDone(reply As Answer, values As String(), ParamArray params As String())
        ' Values are compared by position with the param names; a name missing from the answer
        ' throws KeyNotFoundException.
        Assert.Empty(reply.Codes)
        Assert.Equal(values, params.Select(Function(p) reply.License(p)).ToArray())
    End Sub

    Private Function NewKey(counter As Integer) As String
        ' The key is saved for customer C-7 on the test's scheme. counter becomes the number of
        ' phones the key admits, as NumberOfLicenses 3 for NewKey(3) shows.
        Dim key As String = New AutoprovLibs.v1.KeysLicense(7, "", "", "", "").GenerateLicenseKey(False, Now, False)
        ' SaveKeyJuggler must report success, or the test stops here.
        Assert.True(New AutoprovLibs.v1.KeysLicense.Autoprovisioning().SaveKeyJuggler("", "", "", "", "C-7", "I-7", _scheme, 100, key, counter, 1, False, Now, Nothing, False, "", "", "", ""))
        Return key
    End Function

    <Fact>
    Public Sub PhoneStartupGivesANewPhoneATrialKey()
        Dim first As Answer = Ask(Enums.RequestType.PhoneStartup, "machine-1")
        Assert.Empty(first.Codes)
        ' A machine that is unknown to the schema gets a trial key.
        Assert.Equal("1", first.License("IsCurrentlyInTrialMode"))
        Dim key As String = first.License("LicenseKey")
        Dim row As DataRow = TestDb.Query(Db, String.Format("SELECT * FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)).Rows(0)
        Assert.True(CBool(row("IsTestKey")))
        ' ValidUntil is today plus the 30 TrialDays that Ask puts in the licence.
        Assert.Equal(Today.AddDays(30), CDate(row("ValidUntil")).Date)
        Assert.StartsWith("TRIAL_", CStr(row("CustomerNumber")))
        ' Exactly one phone-id row with status 0 ties the machine to the key.
        Assert.Equal(1, TestDb.Query(Db, String.Format("SELECT * FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}' AND PhoneId='machine-1' AND PhoneStatus=0", key)).Rows.Count)

        ' The phone keeps its key at the next start.
        Assert.Equal(key, Ask(Enums.RequestType.PhoneStartup, "machine-1").License("LicenseKey"))
    End Sub

    <Fact>
    Public Sub RegisterPhoneIsRefusedPastTheLicenceCounter()
        Dim key As String = NewKey(1)
        ' With a counter of 1, the first phone takes the only seat: Registered, success and one
        ' registered phone.
        AssertDone(Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7"), {"1", "1", "1"}, "Registered", "ActionRegistrationSuccess", "RegisteredPhones")

        Dim refused As Answer = Ask(Enums.RequestType.RegisterPhone, "machine-B", key, "C-7")
        ' The second phone is refused with exactly that one code, and Registered comes back as 0.
        Assert.Equal({CInt(AutoprovLibs.v2017.Cloud.Exception.ExceptionCode.Max_number_of_licenses_reached)}, refused.Codes)
        Assert.Equal("0", refused.License("Registered"))
    End Sub

    <Fact>
    Public Sub UnregisterPhoneFreesItsSeat()
        Dim key As String = NewKey(2)
        Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        AssertDone(Ask(Enums.RequestType.UnregisterPhone, "machine-A", key, "C-7"), {"1", "0", "0"}, "ActionUnregistrationSuccess", "Registered", "RegisteredPhones")
        ' Unregistering keeps the phone-id row and sets PhoneStatus to 1, against 0 while the
        ' phone is registered.
        Assert.Equal("1", CStr(TestDb.Query(Db, String.Format("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}' AND PhoneId='machine-A'", key)).Rows(0)(0)))

        ' A phone that the key never had is recorded as unregistered; the registered ones stay counted.
        Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        ' machine-A was registered again just before, so a count of 1 shows that unregistering the
        ' unknown machine-C freed no seat.
        Assert.Equal("1", Ask(Enums.RequestType.UnregisterPhone, "machine-C", key, "C-7").License("RegisteredPhones"))
    End Sub

    <Fact>
    Public Sub CheckLicenseReportsTheRegisteredPhone()
        Dim key As String = NewKey(3)
        Ask(Enums.RequestType.RegisterPhone, "machine-A", key, "C-7")
        ' The customer number sent in prefixed form still matches C-7, and the key's counter of 3
        ' comes back as NumberOfLicenses.
        AssertDone(Ask(Enums.RequestType.CheckLicense, "machine-A", key, "7107-C-7"), {"1", "1", "1", "3"}, "ActionLicenseCheckSuccess", "Registered", "RegisteredPhones", "NumberOfLicenses")
        Assert.Equal({CInt(AutoprovLibs.v2017.Cloud.Exception.ExceptionCode.Customer_number_does_not_match)}, Ask(Enums.RequestType.CheckLicense, "machine-A", key, "C-8").Codes)
    End Sub

    <Fact>
    Public Sub InputErrorsAreAnswered()
        ' Each bad input adds its own codes, and the lists are compared in order: an unknown
        ' request type, an empty machine id and language, an empty scheme, and an unknown
        ' 32-character scheme.
        Assert.Equal({1001}, Ask(999, "machine-A").Codes)
        Assert.Equal({2021, 2051}, Ask(Enums.RequestType.PhoneStartup, "", langCode:="").Codes)
        Assert.Equal({2011, 2061, 2071}, Ask(Enums.RequestType.RegisterPhone, "machine-A", scheme:="").Codes)
        Assert.Equal({3009}, Ask(Enums.RequestType.PhoneStartup, "machine-A", scheme:=Common.NewGUID(32)).Codes)
    End Sub

End Class
