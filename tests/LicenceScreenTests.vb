Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1

''' <summary>
''' The licence screen a softphone opens (licensing/devWELBEVIO/license.aspx), its ajax handlers
''' (licensing/handlers/*.ashx) and license2.aspx, through the started site. The site runs
''' unlicensed, so its schema check leaves out the licensing tables: the tests create them on the
''' site's database, with a scheme of a 14-day trial. The phone's data go into the encrypted data
''' parameter as the softphone sends it (Cloud.Testing.CreateUri_License).
''' </summary>
Public Class LicenceScreenTests

    Private Const Screen As String = "licensing/devWELBEVIO/license.aspx"
    ''' <summary>
    ''' PrepareScheme runs once, when the class's shared fields are initialized, so every test here
    ''' shares one scheme.
    ''' </summary>
    Private Shared ReadOnly Scheme As String = PrepareScheme()

    Private Shared Function PrepareScheme() As String
        TestDb.UseDatabase(Site.DbName)
        ' The schema check runs on the site database selected just before, so InsertScheme and the
        ' tests find the licensing tables.
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, True, True)
        Return TestDb.InsertScheme(Site.DbName, "Screen", isBrand:=False, maxLicences:=0)
    End Function

    ''' <summary>The query string of the screen for a phone (requ and the encrypted data).</summary>
    Private Shared Function Query(phone As String, Optional schemeGUID As String = Nothing, Optional settingsEditor As Boolean = True) As String
        Dim uri As String = AutoprovLibs.v2017.Cloud.Testing.CreateUri_License(If(schemeGUID, Scheme), "100", "1", phone, "", "1033", "", "", False, "1.0", "1", "user", settingsEditor)
        ' Keeps the part from "?" on, so it can be appended to any page path. A URI without "?"
        ' would make Substring(-1) throw.
        Return uri.Substring(uri.IndexOf("?"))
    End Function

    Private Shared Function NewPhone() As String
        ' Each test gets its own phone id, so registrations in one test do not affect another's.
        Return "phone-" & Common.NewGUID(12)
    End Function

    ''' <summary>A stored licence key of the scheme (not a trial) with counter licences.</summary>
    Private Shared Function NewKey(customer As String, counter As Integer) As String
        TestDb.UseDatabase(Site.DbName)
        Dim key As String = New KeysLicense(7, "3800400887653800", "", "", "").GenerateLicenseKey(False, Now, False)
        ' The key is saved for the shared scheme. counter is the number the screen shows as
        ' licenseCounter.
        Assert.True(New KeysLicense.Autoprovisioning().SaveKeyJuggler("", "", "", "", customer, "INV-1", Scheme, 100, key, counter, 1, False, Now, Nothing, False, "", "", "", ""))
        Return key
    End Function

    ''' <summary>Posts to a handler as the screen's script does; returns the JSON answer.</summary>
    Private Shared Function Handler(name As String, query As String, Optional customer As String = Nothing, Optional key As String = Nothing) As String
        Dim form As New NameValueCollection
        ' Without a customer, no form_data is sent. The JSON is built by formatting, so customer
        ' and key must not contain quotes or backslashes.
        If customer IsNot Nothing Then form("form_data") = String.Format("{{""CustomerNumber"":""{0}"",""LicenseKey"":""{1}""}}", customer, key)
        Using wc As New WebClient
            ' The form goes in the POST body, while requ and data stay in the URL.
            Return Text.Encoding.UTF8.GetString(wc.UploadValues(Site.Url("licensing/handlers/" & name & ".ashx" & query), "POST", form))
        End Using
    End Function

    Private Shared Function Status(json As String) As Integer
        ' Returns the first ResponseStatus number. If there is none, CInt("") throws.
        Return CInt(Regex.Match(json, """ResponseStatus"":(\d+)").Groups(1).Value)
    End Function

    Private Shared Function Counter(html As String, name As String) As String
        ' Returns the text between the element's tag and the next "<", or an empty string when the
        ' id is not found.
        Return Regex.Match(html, String.Format("id=""val_summary_cnt_{0}""[^>]*>([^<]*)<", name)).Groups(1).Value
    End Function

    <Fact>
    Public Sub ScreenOfAPhoneWithoutKeyOffersTrialAndDemo()
        Dim html As String = Site.GetString(Screen & Query(NewPhone(), settingsEditor:=False))
        Assert.Contains(">Try it 14 days for free</a>", html)
        Assert.Contains("id=""lnk_startInDemoMode""", html)
        Assert.Contains("This phone is not registered", html)
        Assert.DoesNotContain("id=""git_license_summary""", html)
        Assert.DoesNotContain("error_overlay", html)
    End Sub

    <Fact>
    Public Sub RequestWithoutSessionIdOrSchemeShowsTheErrorOverlay()
        Dim html As String = Site.GetString(Screen)
        Assert.Contains("error_overlay", html)
        Assert.Contains(".html('The request has no session id')", html)
        Assert.DoesNotContain("id=""git_TfrmLicenseSplash""", html)

        html = Site.GetString(Screen & Query(NewPhone(), "no-such-scheme"))
        Assert.Contains(".html('The scheme of the request was not found')", html)

        html = Site.GetString(Screen & "?requ=12051&data=not-encrypted")
        Assert.Contains(".html('The request data could not be decrypted\u003cbr\u003e[ERROR]", html)
    End Sub

    <Fact>
    Public Sub ActivatingALicenceRegistersThePhoneAndTheScreenCountsIt()
        Dim key As String = NewKey("C-7", 3)
        Dim phone As String = NewPhone()
        ' The handler gets the formatted key, and its answer carries the key unformatted.
        Dim json As String = Handler("license_register_phone", Query(phone), "C-7", JugglerLicenser.Formating.FormatCode(key))
        Assert.Equal(9001, Status(json))
        Assert.Contains("""LicenseKey"":""" & key & """", json)

        Dim html As String = Site.GetString(Screen & Query(phone))
        Assert.Contains("This phone is registered", html)
        Assert.Equal("3", Counter(html, "licenseCounter"))
        Assert.Equal("1", Counter(html, "registeredPhones"))
        ' With a counter of 3 and one registered phone, 3 - 1 = 2 licences remain.
        Assert.Equal("2", Counter(html, "available"))
        Assert.Contains("id=""btn_deactivateLicense""", html)
    End Sub

    <Fact>
    Public Sub RegisteringRefusesWrongInputAndAFullKey()
        Dim key As String = NewKey("C-9", 1)
        Dim first As String = NewPhone()
        ' The order matters: an empty key, an unknown key and the wrong customer are refused
        ' before the real activation. Then the same phone again gets 9003. Then a second phone
        ' gets 3061, because the key's only licence is taken.
        Assert.Equal(1017, Status(Handler("license_register_phone", Query(first), "C-9", "")))
        Assert.Equal(2279, Status(Handler("license_register_phone", Query(first), "C-9", "0000-0000-0000-0000-0000")))
        Assert.Equal(2023, Status(Handler("license_register_phone", Query(first), "C-1", key)))
        Assert.Equal(9001, Status(Handler("license_register_phone", Query(first), "C-9", key)))
        Assert.Equal(9003, Status(Handler("license_register_phone", Query(first), "C-9", key)))
        Assert.Equal(3061, Status(Handler("license_register_phone", Query(NewPhone()), "C-9", key)))
    End Sub

    <Fact>
    Public Sub DeactivatingUnregistersThePhone()
        Dim key As String = NewKey("C-8", 2)
        Dim phone As String = NewPhone()
        Assert.Equal(9001, Status(Handler("license_register_phone", Query(phone), "C-8", key)))

        Assert.Equal(9201, Status(Handler("license_unregister_phone", Query(phone), "C-8", key)))
        ' After unregistering, the row stays, with PhoneStatus 1.
        Assert.Equal(1, CInt(Site.Query(String.Format("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}' AND PhoneId='{1}'", key, phone)).Rows(0)(0)))
        ' A second unregister of the same phone gets a different status, 9203.
        Assert.Equal(9203, Status(Handler("license_unregister_phone", Query(phone), "C-8", key)))

        Dim html As String = Site.GetString(Screen & Query(phone))
        Assert.Contains("This phone is not registered", html)
        Assert.DoesNotContain("id=""git_license_summary""", html)
        ' Activating again registers the phone anew on the same key.
        Assert.Equal(9005, Status(Handler("license_register_phone", Query(phone), "C-8", key)))
    End Sub

    <Fact>
    Public Sub ActivatingANewTrialRegistersTheScreensTrialKey()
        Dim phone As String = NewPhone()
        Dim json As String = Handler("license_activate_new_trial", Query(phone))
        Assert.Equal(9001, Status(json))
        Dim key As String = Regex.Match(json, """LicenseKey"":""([0-9A-F]{20})""").Groups(1).Value
        Dim row As DataRow = Site.Query(String.Format("SELECT IsTestKey, ValidUntil, SchemeGUID FROM ninja_keys_license_codes WHERE LicenseKey='{0}'", key)).Rows(0)
        Assert.True(CBool(row("IsTestKey")))
        ' The stored ValidUntil must equal today plus 14 days, with no time of day.
        Assert.Equal(Today.AddDays(14), CDate(row("ValidUntil")))
        Assert.Equal(Scheme, CStr(row("SchemeGUID")))

        Dim html As String = Site.GetString(Screen & Query(phone))
        Assert.Contains("This phone is registered", html)
        ' The screen shows 13 days while ValidUntil is 14 days ahead.
        Assert.Contains("Trial period: 13 days", html)
        Assert.Contains("value=""" & JugglerLicenser.Formating.FormatCode(key) & """", html)
        ' The phone keeps its trial key.
        Assert.Contains("""LicenseKey"":""" & key & """", Handler("license_activate_new_trial", Query(phone)))
    End Sub

    <Fact>
    Public Sub StartingInDemoModeAnswersTheDemoStatus()
        ' The whole answer is compared, so field order and the empty Error and LicenseKey are
        ' fixed.
        Assert.Equal("{""ResponseStatus"":9999,""Error"":"""",""LicenseKey"":""""}", Handler("license_generate_demo", Query(NewPhone()), "", ""))
        ' With no requ or data in the URL and no form data, the handler answers 1011.
        Assert.Equal(1011, Status(Handler("license_generate_demo", "")))
    End Sub

    <Fact>
    Public Sub License2ShowsItsForm()
        Dim html As String = Site.GetString("license2.aspx")
        For Each id As String In {"form1", "tbox_CustomerNumber", "tbox_LicenseKey", "btn_register", "btn_unregister", "tbl_licInfo"}
            ' Each element is looked up as id="..." in the page's HTML.
            Assert.Contains(String.Format("id=""{0}""", id), html)
        Next
    End Sub

End Class
