Imports Xunit
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1

''' <summary>Rules of the helper library that the jobs rest on.</summary>
Public Class LibraryRulesTests

    ''' <summary>
    ''' Each database test begins by calling UseFreshSchema with this schema name, so rows written
    ''' by one test are not seen by the next.
    ''' </summary>
    Private Const Db As String = "autoprov_test_lib"

    <Fact>
    Public Sub SchemaCheckCreatesEveryTableAndAddsAMissingColumn()
        TestDb.UseFreshSchema(Db)
        Dim tables As New List(Of String)
        ' SHOW TABLES returns one row per table, with the table name in its only column, so r(0)
        ' is the name.
        For Each r As DataRow In TestDb.Query(Db, "SHOW TABLES").Rows
            ' Names are lowered here, and the enum names below are lowered too, so a difference in
            ' letter case between the server and the enum does not fail the check.
            tables.Add(CStr(r(0)).ToLower())
        Next
        ' The check handles every table of dbTables up to logs_poll_force_demo but the two XWCG ones.
        For Each t As AutoprovConsts.dbTables In [Enum].GetValues(GetType(AutoprovConsts.dbTables))
            ' The comparison uses the enum's numeric values, so every member whose value is
            ' greater than logs_poll_force_demo is skipped.
            If t > AutoprovConsts.dbTables.logs_poll_force_demo OrElse t = AutoprovConsts.dbTables.ninja_xwcg_params OrElse t = AutoprovConsts.dbTables.ninja_xwcg_modules Then Continue For
            Assert.Contains(t.ToString().ToLower(), tables)
        Next

        ' Dropping one column from a table that already exists checks that the schema check also
        ' repairs existing tables, not only missing ones.
        TestDb.Query(Db, "ALTER TABLE ninja_keys_license_codes DROP COLUMN ValidUntil")
        ' This call passes True, True, and the loop below passes False, False, so the test runs
        ' the check both ways.
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, True, True)
        Assert.Equal(1, TestDb.Query(Db, "SHOW COLUMNS FROM ninja_keys_license_codes LIKE 'ValidUntil'").Rows.Count)

        ' Starts drop ninja_logs.reqID and the check does not add it again; many starts must not wear the table out.
        For i As Integer = 1 To 30
            ' Each of the thirty runs passes False, False, and reqID must still be absent after
            ' the last one, so none of them adds the column back.
            HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, False, False)
        Next
        ' SHOW COLUMNS with LIKE returns one row per matching column, so 0 rows means the column
        ' is absent and 1 row means it exists.
        Assert.Equal(0, TestDb.Query(Db, "SHOW COLUMNS FROM ninja_logs LIKE 'reqID'").Rows.Count)
    End Sub

    ''' <summary>
    ''' Returns the name of the column stored just before the given one, matched without regard to
    ''' case. If the column is missing, FindIndex gives -1 and the index -2 throws. If the column is
    ''' the first one, the index -1 also throws. Callers must name a column that exists and is not
    ''' first.
    ''' </summary>
    Private Shared Function ColumnBefore(table As String, column As String) As String
        Dim names As List(Of String) = TestDb.Query(Db, "SHOW COLUMNS FROM " & table).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
        Return names(names.FindIndex(Function(n) String.Equals(n, column, StringComparison.OrdinalIgnoreCase)) - 1)
    End Function

    <Fact>
    Public Sub SchemaCheckPutsMissingColumnsInPlaceAndStoresTheirValues()
        TestDb.UseFreshSchema(Db)
        ' The three ALTER statements go to the server in one call, separated by semicolons.
        TestDb.Query(Db, "ALTER TABLE ninja_accounts DROP COLUMN intUsername; ALTER TABLE ninja_groups DROP COLUMN params; ALTER TABLE ninja_params DROP COLUMN Deleted")
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, False, False)
        ' All three columns are checked at once against their expected neighbours. intUsername and
        ' params must each come back right after pollIndex, and Deleted right after params, rather
        ' than at the end of their tables.
        Assert.Equal({"pollIndex", "pollIndex", "params"}, {ColumnBefore("ninja_accounts", "intUsername"), ColumnBefore("ninja_groups", "params"), ColumnBefore("ninja_params", "Deleted")})

        ' A German locale id and a postal code with a leading zero are stored as they are.
        TestDb.Query(Db, "INSERT INTO ninja_poll_requests (LICID, LCID, SchemeGUID) VALUES ('lic', 1031, 's'); INSERT INTO ninja_contacts (GUID, Zip) VALUES ('c', '01067')")
        Assert.Equal(1031, CInt(TestDb.Query(Db, "SELECT LCID FROM ninja_poll_requests").Rows(0)(0)))
        ' Zip is read back as text. If the column were numeric, the leading zero would be lost and
        ' the value would read 1067.
        Assert.Equal("01067", CStr(TestDb.Query(Db, "SELECT Zip FROM ninja_contacts").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SchemeReloadAndPollDataLookupsKeepToTheirFilters()
        TestDb.UseFreshSchema(Db)
        ' The scheme is stored with active:=0, and its GUID serves both lookups below.
        Dim inactive As String = TestDb.InsertScheme(Db, "off", active:=0)
        Assert.Equal("", If(AutoprovLibs.v2.Queries.Scheme.GetScheme(inactive, True, False).GUID, ""))
        Assert.Equal(inactive, AutoprovLibs.v2.Queries.Scheme.GetScheme(inactive, False, False).GUID)

        ' A reload set for one account is not the reload of another account of its group or scheme.
        Dim scheme As String = TestDb.InsertScheme(Db, "on")
        AutoprovLibs.v2.Queries.PollReload.SetReloadPoll(scheme, "g1", "acc1", 60)
        ' The reload set just before is found under its own scheme, group and account.
        Assert.Equal("acc1", AutoprovLibs.v2.Queries.PollReload.GetPollReload(scheme, "g1", "acc1").AccountGUID)
        ' acc2 shares acc1's scheme and group, yet no reload is returned for it before the
        ' scheme-wide one exists.
        Assert.Equal("", If(AutoprovLibs.v2.Queries.PollReload.GetPollReload(scheme, "g1", "acc2").GUID, ""))
        ' Empty group and account make a reload for the whole scheme.
        AutoprovLibs.v2.Queries.PollReload.SetReloadPoll(scheme, "", "", 60)
        ' The lookup runs twice, once for each field compared. acc2 now gets the scheme's reload,
        ' which has no account GUID.
        Assert.Equal({scheme, ""}, {AutoprovLibs.v2.Queries.PollReload.GetPollReload(scheme, "g1", "acc2").SchemeGUID, AutoprovLibs.v2.Queries.PollReload.GetPollReload(scheme, "g1", "acc2").AccountGUID})

        ' The poll snapshot holds the reloads of the polled (active) schemes only.
        AutoprovLibs.v2.Queries.PollReload.SetReloadPoll(inactive, "", "", 60)
        ' GetPollData returns a DataSet, and the reloads are its fourth table, at index 3.
        Dim reloads As DataTable = HelpersAutoprov.Queries.GlobalQueries.GetPollData().Tables(3)
        ' Exactly two rows are expected, both for the active scheme: acc1's reload and the
        ' scheme-wide one. The reload set for the inactive scheme must not appear.
        Assert.Equal({scheme, scheme}, reloads.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SchemeGUID"))).ToArray())
    End Sub

    ''' <summary>Runs the action in a fresh working folder whose C:/NinjaAutoprovAppData (passed in) holds base_params.xml with the xml.</summary>
    Private Shared Sub InDataFolder(baseParamsXml As String, action As Action(Of String))
        ' The current directory is process-wide, so it is saved here and put back in Finally.
        Dim cwd As String = Environment.CurrentDirectory
        ' NewGUID(8) gives each call its own folder name under the temp folder.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "autoprov_lib_" & Common.NewGUID(8))
        ' Templates is created along with the data folder, so tests can copy template files into
        ' it.
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "C:", "NinjaAutoprovAppData", "Templates"))
        IO.File.WriteAllText(IO.Path.Combine(folder, "C:", "NinjaAutoprovAppData", "base_params.xml"), baseParamsXml)
        Environment.CurrentDirectory = folder
        Try
            ' The action receives the data folder path, so it can add files such as Templates
            ' entries or system.config.
            action(IO.Path.Combine(folder, "C:", "NinjaAutoprovAppData"))
        Finally
            ' The directory is restored and the folder is deleted with all its contents, even when
            ' an assertion inside the action throws.
            Environment.CurrentDirectory = cwd
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ParameterTemplatesAreReadByWholeNames()
        ' The two parameters share the prefix \A\Name. Asking for \A\Name must return the first
        ' one's value, not the value of the longer name that merely starts with it.
        InDataFolder("<xwcg><xwcg_param><enabled>1</enabled><value>\A\Name=short</value></xwcg_param><xwcg_param><enabled>1</enabled><value>\A\Name_2=long</value></xwcg_param></xwcg>",
            Sub(data)
                Assert.Equal("short", HelpersAutoprov.XmlParams2.getParamValue("\A\Name"))

                ' A skip list as SetSkipValue writes it, ending in "::".
                Assert.Contains("\SkipList=\A\B=ALWAYS", HelpersAutoprov.Params.getParams("", "\A\B=1" & Environment.NewLine & "\SkipList=\A\B=ALWAYS::", ""))

                ' A template without version information is passed over for one that has it.
                IO.File.Copy(GetType(HelpersAutoprov.XLicense).Assembly.Location, IO.Path.Combine(data, "Templates", "Zeta1.exe"))
                IO.File.WriteAllText(IO.Path.Combine(data, "Templates", "Zeta2.exe"), "no version")
                ' Both files match the name Zeta, and the one with version information must be
                ' chosen.
                Assert.EndsWith("Zeta1.exe", HelpersAutoprov.SoftwareNEW.GetVersionInfo("Zeta", "", "", "").FilePath)
            End Sub)
    End Sub

    <Fact>
    Public Sub DownloadQueryStringTakesThePartnerOfTheProfile()
        Dim profile As New AutoprovLibs.v2.Structures.AutoprovProfile
        profile.Scheme.GUID = "scheme1"
        ' BrandID and ParamSalt match the values inside the encrypted string. PartnerID appears
        ' only in the profile.
        profile.AprParams.AddRange({New HelpersAutoprov.PhoneParams.AprParam("\Brand\BrandID", "7"), New HelpersAutoprov.PhoneParams.AprParam("\WebApp\ParamSalt", "salt"), New HelpersAutoprov.PhoneParams.AprParam("\Brand\PartnerID", "P-9")})
        ' The string is encrypted with the profile's ParamSalt value, so the query string can
        ' decrypt it once the profile is found by its scheme GUID.
        Dim str As String = AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.String2String("schemeguid=scheme1;brandid=7;phoneid=ph1", "salt")
        SiteRequest.Run(Sub(lic)
                        End Sub,
            Sub(ctx, lic)
                ' QueryString finds the profile through this application variable. The phone id
                ' comes from the decrypted str, and the partner id from the profile's
                ' \Brand\PartnerID, since the encrypted text has none.
                ctx.Application("AppVarName_Profiles") = New List(Of AutoprovLibs.v2.Structures.AutoprovProfile) From {profile}
                Dim qs As New AutoprovLibs.Sandbox.WelbevioProvisioing.QueryString()
                Assert.Equal({"ph1", "P-9"}, {qs.Params.phoneid, qs.Params.partnerID})
            End Sub, query:="schemeguid=scheme1&str=" & Web.HttpUtility.UrlEncode(str))
    End Sub

    <Fact>
    Public Sub PackageBuildMakesOnePackageTypeAtATime()
        TestDb.UseFreshSchema(Db)
        Dim setups As String = IO.Path.Combine(IO.Path.GetTempPath(), "autoprov_setups_" & Common.NewGUID(8))
        ' The template is the helper assembly's own file, with MSIEnabled set.
        Dim template As New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo With {.FilePath = GetType(HelpersAutoprov.XLicense).Assembly.Location, .MSIEnabled = True}
        Dim bytes As Byte() = Nothing
        ' Builds one package of the given type inside a site request into a byte buffer and
        ' returns whether the build succeeded.
        Dim build As Func(Of AutoprovLibs.v2.Setup.SoftwarePackageType, Boolean) =
            Function(type)
                Dim done As Boolean
                ' bytes is cleared before each build, so a later call cannot show the previous
                ' call's buffer.
                bytes = Nothing
                SiteRequest.Run(Sub(lic)
                                End Sub,
                    Sub(ctx, lic)
                        Dim name As String = Nothing, ex As Exception = Nothing
                        done = AutoprovLibs.v2.Setup.BuildSoftwarePackage(type, Common.NewGUID(32), True, "Acme", "Acme", "Acme", setups, template, {1, 2, 3}, "", False,
                                                                                         AutoprovLibs.v2.Setup.OutputType.BytesBuffer, name, bytes, ex)
                        ' Success and a returned exception must exclude each other: True goes only
                        ' with no exception, and False only with one.
                        Assert.Equal(done, ex Is Nothing)
                    End Sub)
                Return done
            End Function
        Assert.True(build(AutoprovLibs.v2.Setup.SoftwarePackageType.EXE))
        Assert.NotEmpty(bytes)
        ' Asking for EXE and MSI in one call is refused, so a package type is built one call at a
        ' time.
        Assert.False(build(AutoprovLibs.v2.Setup.SoftwarePackageType.BothEXEandMSI))
    End Sub

    <Fact>
    Public Sub ConfigurationCountsReachTheCaller()
        InDataFolder("<xwcg />",
            Sub(data)
                ' system.config is written into the data folder next to base_params.xml, with one
                ' folder path and a group count of 25.
                IO.File.WriteAllText(IO.Path.Combine(data, "system.config"), "<NinjaAutoprov><field><id>software_folder_path</id><value>C:/NinjaAutoprovAppData/Setups/</value></field>" &
                                     "<field><id>recordset_count_groups</id><value>25</value></field></NinjaAutoprov>")
                Dim folder As String = "", title As String = "", accounts, agents, allLogs, groups, logs, schemes As Integer
                ' The counts come back through the arguments. Only groups is checked, and it must
                ' carry the 25 from recordset_count_groups.
                Assert.True(HelpersAutoprov.Config.GetAppConfiguration(folder, title, accounts, agents, allLogs, groups, logs, schemes))
                Assert.Equal(25, groups)
            End Sub)
    End Sub

    <Fact>
    Public Sub ApplicationListsAreKeptOnFirstUse()
        SiteRequest.Run(Sub(lic)
                        End Sub,
            Sub(ctx, lic)
                Dim tokens As List(Of AutoprovLibs.v2.Structures.Application.Token) = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_TokenList")
                tokens.Add(New AutoprovLibs.v2.Structures.Application.Token)
                ' The second call must return the same list the first call returned, now holding
                ' the one added token. Assert.Single also requires the list to have been empty
                ' before.
                Assert.Single(HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_TokenList"))
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveRowThenSelectGivesTheRowBack()
        TestDb.UseFreshSchema(Db)
        Dim guid As String = Common.NewGUID(32)
        Dim fields As New List(Of SQL2.FieldValue) From {
            New SQL2.FieldValue("LicenseKey", "ABCD0123456789ABCDEF"),
            New SQL2.FieldValue("CustomerNumber", "C-'1"),
            New SQL2.FieldValue("LicenseCounter", 5)}
        ' The row is keyed by the new GUID in column GUID, and the same key is used for the update
        ' below.
        Assert.True(SQL2.SaveRow("ninja_keys_license_codes", fields, "GUID", guid, True))

        Dim dt As DataTable = SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes", String.Format("GUID='{0}'", guid), "")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("C-'1", CStr(dt.Rows(0)("CustomerNumber")))
        Assert.Equal(5, CInt(dt.Rows(0)("LicenseCounter")))

        ' Saving again under the same key updates the row instead of adding one.
        Assert.True(SQL2.SaveRow("ninja_keys_license_codes", New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("LicenseCounter", 7)}, "GUID", guid, False))
        dt = SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes", String.Format("GUID='{0}'", guid), "")
        ' The count stays 1, so the second save changed the existing row.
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
        ' The object is serialized with True and the key "session-1", and reading it back needs
        ' the same key.
        Dim bytes As Byte() = Data.SerializeObject(New Payload With {.Name = "phone", .Count = 3}, True, "session-1")
        Dim back As Payload = Data.DeserializeObject(Of Payload)(bytes, True, "session-1")
        Assert.Equal("phone", back.Name)
        Assert.Equal(3, back.Count)
        ' Any exception type is accepted, since only the refusal of a different key is fixed.
        Assert.ThrowsAny(Of Exception)(Function() Data.DeserializeObject(Of Payload)(bytes, True, "session-2"))
    End Sub

    <Fact>
    Public Sub LicenseCodeRoundTripsAndAChangedCodeIsRejected()
        ' Each enabled module sets the bit at its enum value. ModuleBits rebuilds a mask the same
        ' way, for comparison.
        Dim modules As UInt32 = (1UI << JugglerLicenser.LicModules.Juggler) Or (1UI << JugglerLicenser.LicModules.TAPI)
        Dim code As String = JugglerLicenser.GenerateLicenseCode(modules, "0123456789ABCDEF")
        Assert.Equal(20, code.Length)

        ' The code is passed in its formatted form, read with the same 16-character key that
        ' generated it.
        Dim read As List(Of JugglerLicenser.LicValues) = JugglerLicenser.ReadLicenseModules("0123456789ABCDEF", JugglerLicenser.Formating.FormatCode(code), JugglerLicenser.CheckSum.License)
        Assert.True(read.Find(Function(x) x.HCModule = JugglerLicenser.LicModules.Juggler).Enabled)
        Assert.True(read.Find(Function(x) x.HCModule = JugglerLicenser.LicModules.TAPI).Enabled)
        Assert.False(read.Find(Function(x) x.HCModule = JugglerLicenser.LicModules.Pro).Enabled)

        ' A changed digit never reads back as the same licence; most changes are refused outright.
        Dim refused As Integer = 0
        For i As Integer = 0 To 19
            ' Changes one character: "0" becomes "1" and any other character becomes "0", so
            ' position i changes every time. For example, "A3..." at i = 0 gives "03...".
            Dim changed As String = code.Substring(0, i) & If(code(i) = "0"c, "1", "0") & code.Substring(i + 1)
            Dim other As List(Of JugglerLicenser.LicValues) = JugglerLicenser.ReadLicenseModules("0123456789ABCDEF", changed, JugglerLicenser.CheckSum.License)
            ' An empty list counts as a refused code. Any other answer must give a module mask
            ' different from the original.
            If other.Count = 0 Then
                refused += 1
            Else
                Assert.NotEqual(Of UInt32)(modules, ModuleBits(other))
            End If
        Next
        ' At least 10 of the 20 one-character changes must be refused, and the actual count
        ' appears in the failure message.
        Assert.True(refused >= 10, refused.ToString())
        ' The unchanged code read with a different key yields an empty list.
        Assert.Empty(JugglerLicenser.ReadLicenseModules("FEDCBA9876543210", code, JugglerLicenser.CheckSum.License))
    End Sub

    ''' <summary>
    ''' Only enabled entries set a bit, so an empty list or a list with nothing enabled gives 0.
    ''' </summary>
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
        ' The key is 20 upper-case hexadecimal characters.
        Assert.Matches("^[0-9A-F]{20}$", key)
        ' A second call with the same arguments gives a different key, so the key does not follow
        ' from the arguments alone.
        Assert.NotEqual(key, kl.GenerateLicenseKey(True, New Date(2026, 1, 5), False))

        ' The caller PhoneLicensing stores it with SaveKeyJuggler and finds it again by the shop's ids.
        Dim ap As New KeysLicense.Autoprovisioning()
        Assert.True(ap.SaveKeyJuggler("cust", "shopcust", "inv", "art", "C100", "I200", "scheme1", 100, key, 3, 1, True,
                                      New Date(2026, 1, 5), New Date(2027, 1, 5), False, "Ann", "Lee", "ACME", ""))
        ' The key is found again by the same six ids it was saved under.
        Assert.Equal(key, ap.GetExistingLicenseKey("cust", "shopcust", "inv", "art", "C100", "I200"))
        ' GetJugglerKey is given the key in formatted form, and it returns the stored key with its
        ' customer number.
        Dim jk As KeysLicense.Autoprovisioning.JugglerKey = ap.GetJugglerKey(JugglerLicenser.Formating.FormatCode(key), "", "", "")
        Assert.Equal(key, jk.LicenseKey)
        Assert.Equal("C100", jk.CustomerNumber)
    End Sub

End Class
