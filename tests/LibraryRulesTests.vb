Imports Xunit
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1

''' <summary>Rules of the helper library that the jobs rest on.</summary>
Public Class LibraryRulesTests

    Private Const Db As String = "autoprov_test_lib"

    <Fact>
    Public Sub SchemaCheckCreatesEveryTableAndAddsAMissingColumn()
        TestDb.UseFreshSchema(Db)
        Dim tables As New List(Of String)
        For Each r As DataRow In TestDb.Query(Db, "SHOW TABLES").Rows
            tables.Add(CStr(r(0)).ToLower())
        Next
        ' The check handles every table of dbTables up to logs_poll_force_demo but the two XWCG ones.
        For Each t As AutoprovConsts.dbTables In [Enum].GetValues(GetType(AutoprovConsts.dbTables))
            If t > AutoprovConsts.dbTables.logs_poll_force_demo OrElse t = AutoprovConsts.dbTables.ninja_xwcg_params OrElse t = AutoprovConsts.dbTables.ninja_xwcg_modules Then Continue For
            Assert.Contains(t.ToString().ToLower(), tables)
        Next

        TestDb.Query(Db, "ALTER TABLE ninja_keys_license_codes DROP COLUMN ValidUntil")
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, True, True)
        Assert.Equal(1, TestDb.Query(Db, "SHOW COLUMNS FROM ninja_keys_license_codes LIKE 'ValidUntil'").Rows.Count)

        ' Every start drops ninja_logs.reqID and the check adds it again: many starts must not wear the table out.
        For i As Integer = 1 To 30
            HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, False, False)
        Next
        Assert.Equal(1, TestDb.Query(Db, "SHOW COLUMNS FROM ninja_logs LIKE 'reqID'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveRowThenSelectGivesTheRowBack()
        TestDb.UseFreshSchema(Db)
        Dim guid As String = Common.NewGUID(32)
        Dim fields As New List(Of SQL2.FieldValue) From {
            New SQL2.FieldValue("LicenseKey", "ABCD0123456789ABCDEF"),
            New SQL2.FieldValue("CustomerNumber", "C-'1"),
            New SQL2.FieldValue("LicenseCounter", 5)}
        Assert.True(SQL2.SaveRow("ninja_keys_license_codes", fields, "GUID", guid, True))

        Dim dt As DataTable = SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes", String.Format("GUID='{0}'", guid), "")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("C-'1", CStr(dt.Rows(0)("CustomerNumber")))
        Assert.Equal(5, CInt(dt.Rows(0)("LicenseCounter")))

        ' Saving again under the same key updates the row instead of adding one.
        Assert.True(SQL2.SaveRow("ninja_keys_license_codes", New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("LicenseCounter", 7)}, "GUID", guid, False))
        dt = SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes", String.Format("GUID='{0}'", guid), "")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(7, CInt(dt.Rows(0)("LicenseCounter")))
    End Sub

    <Serializable>
    Public Class Payload
        Public Name As String
        Public Count As Integer
    End Class

    <Fact>
    Public Sub SerializedObjectsOpenOnlyWithTheirKey()
        Dim bytes As Byte() = Data.SerializeObject(New Payload With {.Name = "phone", .Count = 3}, True, "session-1")
        Dim back As Payload = Data.DeserializeObject(Of Payload)(bytes, True, "session-1")
        Assert.Equal("phone", back.Name)
        Assert.Equal(3, back.Count)
        Assert.ThrowsAny(Of Exception)(Function() Data.DeserializeObject(Of Payload)(bytes, True, "session-2"))
    End Sub

    <Fact>
    Public Sub LicenseCodeRoundTripsAndAChangedCodeIsRejected()
        Dim modules As UInt32 = (1UI << JugglerLicenser.LicModules.Juggler) Or (1UI << JugglerLicenser.LicModules.TAPI)
        Dim code As String = JugglerLicenser.GenerateLicenseCode(modules, "0123456789ABCDEF")
        Assert.Equal(20, code.Length)

        Dim read As List(Of JugglerLicenser.LicValues) = JugglerLicenser.ReadLicenseModules("0123456789ABCDEF", JugglerLicenser.Formating.FormatCode(code), JugglerLicenser.CheckSum.License)
        Assert.True(read.Find(Function(x) x.HCModule = JugglerLicenser.LicModules.Juggler).Enabled)
        Assert.True(read.Find(Function(x) x.HCModule = JugglerLicenser.LicModules.TAPI).Enabled)
        Assert.False(read.Find(Function(x) x.HCModule = JugglerLicenser.LicModules.Pro).Enabled)

        ' A changed digit never reads back as the same licence; most changes are refused outright.
        Dim refused As Integer = 0
        For i As Integer = 0 To 19
            Dim changed As String = code.Substring(0, i) & If(code(i) = "0"c, "1", "0") & code.Substring(i + 1)
            Dim other As List(Of JugglerLicenser.LicValues) = JugglerLicenser.ReadLicenseModules("0123456789ABCDEF", changed, JugglerLicenser.CheckSum.License)
            If other.Count = 0 Then
                refused += 1
            Else
                Assert.NotEqual(Of UInt32)(modules, ModuleBits(other))
            End If
        Next
        Assert.True(refused >= 10, refused.ToString())
        Assert.Empty(JugglerLicenser.ReadLicenseModules("FEDCBA9876543210", code, JugglerLicenser.CheckSum.License))
    End Sub

    Private Shared Function ModuleBits(values As List(Of JugglerLicenser.LicValues)) As UInt32
        Dim bits As UInt32 = 0
        For Each v As JugglerLicenser.LicValues In values
            If v.Enabled Then bits = bits Or (1UI << CInt(v.HCModule))
        Next
        Return bits
    End Function

    <Fact>
    Public Sub GeneratedKeysAreStoredAndFoundAgain()
        TestDb.UseFreshSchema(Db)
        Dim kl As New KeysLicense(14, "0000000000000000", "tb_phone_licenses", "tb_shop_licenses_log", "tb_click_to_load_configuration")
        Dim key As String = kl.GenerateLicenseKey(True, New Date(2026, 1, 5), False)
        Assert.Matches("^[0-9A-F]{20}$", key)
        Assert.NotEqual(key, kl.GenerateLicenseKey(True, New Date(2026, 1, 5), False))

        ' The caller PhoneLicensing stores it with SaveKeyJuggler and finds it again by the shop's ids.
        Dim ap As New KeysLicense.Autoprovisioning()
        Assert.True(ap.SaveKeyJuggler("cust", "shopcust", "inv", "art", "C100", "I200", "scheme1", 100, key, 3, 1, True,
                                      New Date(2026, 1, 5), New Date(2027, 1, 5), False, "Ann", "Lee", "ACME", ""))
        Assert.Equal(key, ap.GetExistingLicenseKey("cust", "shopcust", "inv", "art", "C100", "I200"))
        Dim jk As KeysLicense.Autoprovisioning.JugglerKey = ap.GetJugglerKey(JugglerLicenser.Formating.FormatCode(key), "", "", "")
        Assert.Equal(key, jk.LicenseKey)
        Assert.Equal("C100", jk.CustomerNumber)
    End Sub

End Class
