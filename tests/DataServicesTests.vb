Imports System.Net
Imports System.Web
Imports Xunit
Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports Common = HelpersObnorelPublic.Common
Imports SyncTypes = AutoprovLibs.v2.Structures.Sync

''' <summary>
''' The data, sync, log and software services of services.aspx: over HTTP on the started site and
''' on a second instance (SITE2_PORT, default the site's port + 10, database SITE2_DB, default the
''' site's database + "_b"), or run in this process in a request context of the test's own where a
''' job lies behind the server's licence.
''' </summary>
Public Class DataServicesTests

    ''' <summary>
    ''' Environment variables win. Otherwise the peer listens on the site's port plus 10, so 8080
    ''' gives 8090. CInt throws during type initialization if Site.Port is not numeric.
    ''' </summary>
    Private Shared ReadOnly PeerPort As String = If(Environment.GetEnvironmentVariable("SITE2_PORT"), CStr(CInt(Site.Port) + 10))
    ''' <summary>
    ''' The peer's database defaults to the site's database name with _b appended.
    ''' </summary>
    Private Shared ReadOnly PeerDb As String = If(Environment.GetEnvironmentVariable("SITE2_DB"), Site.DbName & "_b")

    Private Shared Function NewScheme(db As String, phoneId As String, isBrand As Boolean) As String
        ' Every scheme here is named h5 and passes 20, the same number Branding gives its only
        ' brand; phoneId lets the services find the scheme from a phone.
        Return TestDb.InsertScheme(db, "h5", isBrand, phoneId, 20)
    End Function

    ''' <summary>POSTs the body; the answer's status line text (the services report counts there).</summary>
    Private Shared Function PostForStatus(url As String, body As Byte()) As String
        ' Returns the status description instead of the body because these services report their
        ' counts there. A non-success status makes GetResponse throw a WebException, which the
        ' dump test relies on.
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        Using s As IO.Stream = req.GetRequestStream()
            s.Write(body, 0, body.Length)
        End Using
        Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            Return resp.StatusDescription
        End Using
    End Function

#Region "In-process request context"

    ''' <summary>
    ''' The trailing slash keeps the web root in folder form when it is passed as appPath.
    ''' </summary>
    Private Shared ReadOnly WebRoot As String = IO.Path.Combine(SiteRequest.RunFolder, "www") & "/"

    ''' <summary>
    ''' Runs the action in a request context (SiteRequest) of the site: a POST of the body to its
    ''' services.aspx in its web root (or appPath), with its database and data folder, whose
    ''' application state holds the licence as the site reads it (it has none: the unlicensed
    ''' defaults) with the fields that setLicence sets.
    ''' </summary>
    Private Shared Function InSite(setLicence As Action(Of XLicense.Lic), action As Action(Of HttpContext, XLicense.Lic), Optional body As Byte() = Nothing, Optional appPath As String = Nothing) As Byte()
        ' The site's web.config settings are not read outside a hosted application.
        Consts.g_WC_ACS_REQUESTS_LOG_FOLDER = "App_Data/acs_logs"
        ' The page's queries in the request context use the test process's current database.
        TestDb.UseDatabase(Site.DbName)
        ' A missing body becomes an empty POST body and a missing appPath becomes the web root.
        ' siteLicence starts the licence from what the site reads, before setLicence changes
        ' fields.
        Return SiteRequest.Run(setLicence, action, body:=If(body, New Byte() {}), appPath:=If(appPath, WebRoot), siteLicence:=True)
    End Function

    ''' <summary>services.aspx as the site runs it, in the request context of InSite.</summary>
    Private Shared Function PostToPage(setLicence As Action(Of XLicense.Lic), body As Byte(), Optional appPath As String = Nothing) As Byte()
        ' ASP.services_aspx is the compiled page class; calling it as an IHttpHandler runs the
        ' whole page on the test's context.
        Return InSite(setLicence, Sub(ctx, lic) CType(New ASP.services_aspx, IHttpHandler).ProcessRequest(ctx), body, appPath)
    End Function

    ''' <summary>Licence fields of the test: branding and signing enabled, one brand (Acme, id 20).</summary>
    Private Shared Sub Branding(lic As XLicense.Lic)
        ' With these flags the ACS tests get past the licence check that answers 505 for the
        ' unlicensed site.
        lic.enableBranding = True : lic.enableSignSoftware = True : lic.isValidLicence = True : lic.isDemoLicense = False
        ' Clearing first leaves exactly one brand, id 20, whose name becomes the file names inside
        ' the package.
        lic.Brands.Clear()
        lic.Brands.Add(New XLicense.LicBrand(True, 20, "Acme", ""))
    End Sub

    ''' <summary>
    ''' A brand scheme; withTemplates gives it compiler parameters that name a setup template (a
    ''' built assembly) and an APR template.
    ''' </summary>
    Private Shared Function NewBrandScheme(phoneId As String, withTemplates As Boolean) As String
        Dim scheme As String = NewScheme(Site.DbName, phoneId, True)
        If withTemplates Then
            ' Every scheme shares this one template file, rewritten on each call. Its
            ' ACSAuth\Username line is empty, so the value the request fills in can be seen.
            Dim aprTemplate As String = IO.Path.Combine(IO.Path.GetTempPath(), "autoprov_brand_template.apr")
            IO.File.WriteAllText(aprTemplate, "\System\Version=1" & vbCrLf & "\ProjectSpecial\ACSAuth\Username=" & vbCrLf)
            ' Two compiler lines joined with the platform newline: AlternativeSetup names the
            ' setup file and AlternativeAPR names the APR template.
            Dim compiler As String = String.Join(Environment.NewLine, "\CompilerValue\AlternativeSetup=" & SetupTemplate, "\CompilerValue\AlternativeAPR=" & aprTemplate)
            TestDb.UseDatabase(Site.DbName)
            ' The row is saved as device params under a fresh 32-character GUID, on the site's
            ' database selected just before.
            SQL2.SaveRow("ninja_params", New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("SchemeGUID", scheme), New SQL2.FieldValue("active", 1), New SQL2.FieldValue("paramsType", CInt(AutoprovConsts.ParamsTypes.PT_DeviceParams)), New SQL2.FieldValue("params", compiler), New SQL2.FieldValue("Deleted", 0)}, "GUID", Common.NewGUID(32), True)
        End If
        Return scheme
    End Function

    ''' <summary>
    ''' The file of the assembly that defines XLicense; its length is what the ACS package test
    ''' expects for the exe entry.
    ''' </summary>
    Private Shared ReadOnly SetupTemplate As String = GetType(XLicense).Assembly.Location

    ''' <summary>The request_param/ninja_param body of an ACS request.</summary>
    Private Shared Function AcsBody(phoneId As String, ParamArray ninjaParams As String()) As Byte()
        ' Values are put in without XML escaping, so callers pass plain text.
        Dim xml As New Text.StringBuilder("<request><request_param><name>phone_id</name><value>" & phoneId & "</value></request_param>")
        ' ninjaParams holds name and value pairs: AcsBody("p", "\X", "1") gives one ninja_param
        ' named \X with value 1. An odd count makes i + 1 run past the array.
        For i As Integer = 0 To ninjaParams.Length - 1 Step 2
            xml.AppendFormat("<ninja_param><name>{0}</name><value>{1}</value></ninja_param>", ninjaParams(i), ninjaParams(i + 1))
        Next
        Return Text.Encoding.UTF8.GetBytes(xml.Append("</request>").ToString())
    End Function

    Private Shared Function ErrorCode(answer As Byte()) As String
        ' Reads Error/ErrorCode under the root. An answer without them throws, so only error
        ' answers may be passed in.
        Return XDocument.Parse(Text.Encoding.UTF8.GetString(answer)).Root.Element("Error").Element("ErrorCode").Value
    End Function

#End Region

    <Fact>
    Public Sub DatabaseDumpOfOneSiteImportsIntoTheOther()
        ' A random suffix on the phone id keeps this scheme apart from other rows in the shared
        ' databases.
        Dim scheme As String = NewScheme(Site.DbName, "dump-" & Common.NewGUID(8), False)
        Site.Query(String.Format("INSERT INTO ninja_groups (GUID, SchemeGUID, active, description, Deleted) VALUES ('{0}', '{1}', 1, 'dumped', 0)", Common.NewGUID(32), scheme))
        ' The dump is taken over HTTP as raw bytes and posted unchanged to the peer.
        Dim dump As Byte() = Site.GetBytes("services.aspx?DatabaseDump")

        Dim peer As String = String.Format("http://127.0.0.1:{0}/services.aspx?DataSyncIncoming", PeerPort)
        ' The status text reports table and insert counts. These vary with what the site's
        ' database holds, so only their form and the zero skip errors are fixed.
        Assert.Matches("^\d+ tables affected<br>\d+ inserts done\.<br>0 skip errors\.$", PostForStatus(peer, dump))
        Assert.Equal("dumped", CStr(TestDb.Query(PeerDb, String.Format("SELECT description FROM ninja_groups WHERE SchemeGUID='{0}'", scheme)).Rows(0)(0)))

        ' A second import replaces the rows; data that is no dump imports nothing and is answered as an error.
        PostForStatus(peer, dump)
        ' After a second import of the same dump the scheme still has one row, so existing rows
        ' are replaced, not duplicated.
        Assert.Equal(1, TestDb.Query(PeerDb, String.Format("SELECT * FROM ninja_schemes WHERE GUID='{0}'", scheme)).Rows.Count)
        ' Bytes that are no dump make the peer answer 500, which GetResponse turns into the
        ' WebException caught here.
        Dim refused As WebException = Assert.Throws(Of WebException)(Sub() PostForStatus(peer, Text.Encoding.UTF8.GetBytes("no dump")))
        Assert.Equal(HttpStatusCode.InternalServerError, CType(refused.Response, HttpWebResponse).StatusCode)
    End Sub

    <Fact>
    Public Sub DownloadFileSendsTheFileOfThePhonesScheme()
        Dim phoneId As String = "file-" & Common.NewGUID(8)
        Dim scheme As String = NewScheme(Site.DbName, phoneId, False)
        ' The file name contains a space, which the requests below send URL-encoded as %20.
        Site.Query(String.Format("INSERT INTO ninja_files (GUID, SchemeGUID, FileName, FileBytes, CreatedDate) VALUES ('{0}', '{1}', 'logo 1.png', 'PNG-BYTES', NOW())", Common.NewGUID(32), scheme))

        ' The phone id leads to the scheme, and the stored bytes come back unchanged.
        Assert.Equal("PNG-BYTES", Text.Encoding.ASCII.GetString(Site.GetBytes(String.Format("services.aspx?DownloadFile&phone_id={0}&file_name=logo%201.png", phoneId))))
        ' The scheme GUID itself is accepted as phone_id as well.
        Assert.Equal("PNG-BYTES", Text.Encoding.ASCII.GetString(Site.GetBytes(String.Format("services.aspx?DownloadFile&phone_id={0}&file_name=logo%201.png", scheme))))
        ' A name the scheme has no file for gives an empty body.
        Assert.Empty(Site.GetBytes(String.Format("services.aspx?DownloadFile&phone_id={0}&file_name=other.png", phoneId)))
        ' An empty file_name or an empty phone_id also gives an empty answer.
        Assert.Equal("", Site.GetString(String.Format("services.aspx?DownloadFile&phone_id={0}&file_name=", phoneId)))
        Assert.Equal("", Site.GetString("services.aspx?DownloadFile&phone_id=&file_name=logo%201.png"))
    End Sub

    <Fact>
    Public Sub ImportAccountsV2016WritesAccountsWithCredentialsAndPcInfo()
        Dim scheme As String = NewScheme(Site.DbName, "acc-" & Common.NewGUID(8), False)
        Dim group As String = Common.NewGUID(32)
        Site.Query(String.Format("INSERT INTO ninja_groups (GUID, SchemeGUID, active, description, Deleted) VALUES ('{0}', '{1}', 1, 'g', 0)", group, scheme))
        ' remove goes into RemoveExistingAccounts and agent into CRMAgentGUID; the body holds one
        ' account with two credential sets.
        Dim body As Func(Of String, String, String) = Function(remove, agent) String.Format(
            "<Import><AccountsImport><SchemeGUID>{0}</SchemeGUID><GroupGUID>{1}</GroupGUID><RemoveExistingAccounts>{2}</RemoveExistingAccounts><Accounts>" &
            "<Account><CRMAgentGUID>{3}</CRMAgentGUID><Firstname>Ann</Firstname><Lastname>Lee</Lastname><PcInfo><Type>1</Type><Value>ANN-PC</Value></PcInfo>" &
            "<Credentials><DisplayName>Ann</DisplayName><Username>100</Username><AuthUsername>a100</AuthUsername><Password>pw</Password></Credentials>" &
            "<Credentials><DisplayName>Ann 2</DisplayName><Username>101</Username><AuthUsername>a101</AuthUsername><Password>pw2</Password></Credentials>" &
            "</Account></Accounts></AccountsImport></Import>", scheme, group, remove, agent)

        ' The status reports one insert for the single account, although two credential rows are
        ' written as well.
        Assert.Equal("1 inserts done.", PostForStatus(Site.Url("services.aspx?ImportAccounts_v2016"), Text.Encoding.UTF8.GetBytes(body("0", "crm-a"))))
        Dim acc As DataRow = Site.Query(String.Format("SELECT * FROM ninja_accounts WHERE GroupGUID='{0}'", group)).Rows(0)
        ' description joins first and last name; pcInfo joins the PcInfo Type and Value with a
        ' bar.
        Assert.Equal({"crm-a", "Ann Lee", "1|ANN-PC"}, {acc("CRMAgentGUID"), acc("description"), acc("pcInfo")})
        Dim creds As DataTable = Site.Query(String.Format("SELECT CredentialsIndex, Username FROM ninja_account_credentials WHERE AccountGUID='{0}' ORDER BY CredentialsIndex", acc("GUID")))
        ' Credentials are read back by CredentialsIndex and come out in the order they were sent.
        Assert.Equal({"100", "101"}, creds.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Username"))).ToArray())

        ' RemoveExistingAccounts=1 replaces the group's accounts; an unknown group imports nothing.
        PostForStatus(Site.Url("services.aspx?ImportAccounts_v2016"), Text.Encoding.UTF8.GetBytes(body("1", "crm-b")))
        ' Only the account of the second import remains in the group.
        Assert.Equal({"crm-b"}, Site.Query(String.Format("SELECT CRMAgentGUID FROM ninja_accounts WHERE GroupGUID='{0}'", group)).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' With a group GUID that is not in the database, nothing is imported and the status is
        ' just OK.
        Assert.Equal("OK", PostForStatus(Site.Url("services.aspx?ImportAccounts_v2016"), Text.Encoding.UTF8.GetBytes(body("0", "crm-c").Replace(group, Common.NewGUID(32)))))
    End Sub

    Private Shared Function CrmAgent(scheme As String, group As String, crmGUID As String, lastModified As String, Optional firstName As String = "Bo", Optional index As Integer = 0) As String
        ' One agent with one SIP account. index sets that account's Index, which the service
        ' accepts only from 0 to 9, and lastModified decides whether a stored agent is updated.
        Return String.Format("<Agent><SipAccounts><SipAccount><Index>{5}</Index><DisplayName>Bo</DisplayName><Username>200</Username><AuthUsername>b200</AuthUsername><Password>x</Password></SipAccount></SipAccounts>" &
            "<IntUsername>bo</IntUsername><IntPassword>p</IntPassword><CostUnit>CU</CostUnit><LastModified>{3}</LastModified><SchemeGUID>{0}</SchemeGUID><GroupGUID>{1}</GroupGUID>" &
            "<Active>true</Active><CRMAgentGUID>{2}</CRMAgentGUID><CRMSecurityToken>tok</CRMSecurityToken><FirstName>{4}</FirstName><LastName>Ek</LastName>" &
            "<PCProvisioningCriteria>3</PCProvisioningCriteria><PCProvisioningAuth>DOM</PCProvisioningAuth></Agent>", scheme, group, crmGUID, lastModified, firstName, index)
    End Function

    Private Shared Function ImportCrm(ParamArray agents As String()) As XElement
        ' Wraps the agents in one task of a provisioning document and parses the XML the service
        ' answers.
        Dim body As String = "<Provisioning><Tasks><Task Type=""3011"" Description=""t""><Agents>" & String.Concat(agents) & "</Agents></Task></Tasks></Provisioning>"
        Return XElement.Parse(Text.Encoding.UTF8.GetString(Site.Post("services.aspx?ImportCRMAccounts_v2017", Text.Encoding.UTF8.GetBytes(body))))
    End Function

    <Fact>
    Public Sub ImportCrmAccountsV2017WritesAgentsIntoTheSchemesDefaultGroup()
        Dim scheme As String = NewScheme(Site.DbName, "crm-" & Common.NewGUID(8), False)
        Dim crm As String = Common.NewGUID(32)
        ' An empty GroupGUID puts the agent into the scheme's default group; the counts show that
        ' group inserted together with one account and one credential.
        Dim answer As XElement = ImportCrm(CrmAgent(scheme, "", crm, "2099-01-01T00:00:00"))
        Assert.Equal({"1", "1", "1"}, {answer.Element("CountInsertsGroups").Value, answer.Element("CountInsertsAccounts").Value, answer.Element("CountInsertsAccountCredentials").Value})
        Dim acc As DataRow = Site.Query(String.Format("SELECT a.*, g.description AS grp FROM ninja_accounts a JOIN ninja_groups g ON g.GUID=a.GroupGUID WHERE a.CRMAgentGUID='{0}'", crm)).Rows(0)
        ' description joins FirstName and LastName; pcInfo joins PCProvisioningCriteria and
        ' PCProvisioningAuth with a bar.
        Assert.Equal({"Bo Ek", "3|DOM", "default", scheme}, {acc("description"), acc("pcInfo"), acc("grp"), acc("SchemeGUID")})
        ' The SIP account's AuthUsername lands in the credentials table.
        Assert.Equal("b200", CStr(Site.Query(String.Format("SELECT AuthUsername FROM ninja_account_credentials WHERE AccountGUID='{0}'", acc("GUID"))).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ImportCrmAccountsV2017ChecksItsInputAndUpdatesOnlyNewerAgents()
        Dim scheme As String = NewScheme(Site.DbName, "crm-" & Common.NewGUID(8), False)
        Dim crm As String = Common.NewGUID(32)
        ' The agent is stored with a far-off LastModified, so the updating import below has to be
        ' later still.
        ImportCrm(CrmAgent(scheme, "", crm, "2099-01-01T00:00:00"))
        Dim description As Func(Of String) = Function() CStr(Site.Query(String.Format("SELECT description FROM ninja_accounts WHERE CRMAgentGUID='{0}'", crm)).Rows(0)(0))

        ' Older data than the stored agent is skipped (2011); newer data updates it.
        Dim answer As XElement = ImportCrm(CrmAgent(scheme, "", crm, "2000-01-01T00:00:00", "Old"))
        ' An older LastModified is reported as a skip with the reason TimeStampSkip.
        Assert.Equal("TimeStampSkip", answer.Element("Skips").Element("Skip").Element("Reason").Value)
        Assert.Equal("Bo Ek", description())
        ImportCrm(CrmAgent(scheme, "", crm, "2099-06-01T00:00:00", "New"))
        ' A newer LastModified overwrites the stored agent, name included.
        Assert.Equal("New Ek", description())

        ' Values too long or out of range are reported and that agent is not written, the others are.
        Dim tooLong As String = Common.NewGUID(33), badIndex As String = Common.NewGUID(32), good As String = Common.NewGUID(32)
        answer = ImportCrm(CrmAgent(scheme, "", tooLong, "2099-01-01T00:00:00"), CrmAgent(scheme, "", badIndex, "2099-01-01T00:00:00", index:=12), CrmAgent(scheme, "", good, "2099-01-01T00:00:00"))
        ' Skips are listed in the order the agents were sent.
        Assert.Equal({"CRMAgentGUID_ValueTooLong", "SipAccountIndex_Value_shoul_be_between_0_and_9"}, answer.Element("Skips").Elements("Skip").Select(Function(s) s.Element("Reason").Value).ToArray())
        ' Of the three GUIDs, only the valid agent has a row.
        Assert.Equal(1, Site.Query(String.Format("SELECT * FROM ninja_accounts WHERE CRMAgentGUID IN ('{0}', '{1}', '{2}')", badIndex, good, tooLong)).Rows.Count)

        ' Unknown schemes (3011) and groups (3013) are listed; unreadable XML gives 1011.
        answer = ImportCrm(CrmAgent("no-such-scheme", "", crm, "2099-01-01T00:00:00"), CrmAgent(scheme, "no-such-group", crm, "2099-01-01T00:00:00"))
        ' Each exception names its type and the GUID it failed on, which the test joins as
        ' type:GUID.
        Assert.Equal({"SchemeNotFound:no-such-scheme", "GroupNotFound:no-such-group"}, answer.Element("Exceptions").Elements("Exception").Select(Function(e) e.Element("ExceptionType").Value & ":" & e.Element("GUIDs").Value).ToArray())
        ' A truncated document cannot be read, so the answer is a ReadXmlException instead of any
        ' agent processing.
        Dim broken As XElement = XElement.Parse(Text.Encoding.UTF8.GetString(Site.Post("services.aspx?ImportCRMAccounts_v2017", Text.Encoding.UTF8.GetBytes("<Provisioning><Tasks>"))))
        Assert.Equal("ReadXmlException", broken.Element("Exceptions").Element("Exception").Element("ExceptionType").Value)
    End Sub

    ''' <summary>A one-mail SMTP sink on 127.0.0.1:port; the DATA of the mail that arrives while send runs.</summary>
    Private Shared Function CatchOneMail(port As Integer, send As Action) As String
        ' The sink listens on the loopback address only and serves a single connection.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Try
            Dim mail As Task(Of String) = Task.Run(
                Function()
                    ' The writer ends lines with CRLF and flushes after each reply, since an SMTP
                    ' client waits for every reply before its next command.
                    Using client As Sockets.TcpClient = listener.AcceptTcpClient(), stream As IO.Stream = client.GetStream(), reader As New IO.StreamReader(stream), writer As New IO.StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        Dim data As New Text.StringBuilder, inData As Boolean = False
                        ' Greets with 220, then answers 354 to DATA and 250 to every other
                        ' command; the lines between DATA and the lone dot are kept as the mail.
                        writer.WriteLine("220 sink")
                        Do
                            Dim line As String = reader.ReadLine()
                            ' The loop ends on QUIT or when the client closes the connection.
                            If line Is Nothing OrElse line.StartsWith("QUIT") Then Exit Do
                            If inData AndAlso line = "." Then
                                inData = False : writer.WriteLine("250 ok")
                            ElseIf inData Then
                                data.AppendLine(line)
                            Else
                                inData = line.StartsWith("DATA") : writer.WriteLine(If(inData, "354 go", "250 ok"))
                            End If
                        Loop
                        Return data.ToString()
                    End Using
                End Function)
            ' send runs on this thread while the task serves the client; the mail must arrive
            ' within 20 seconds.
            send()
            Assert.True(mail.Wait(20000), "no mail arrived")
            Return mail.Result
        Finally
            ' The listener is stopped even when send or the wait fails, which frees the port.
            listener.Stop()
        End Try
    End Function

    <Fact>
    Public Sub GetLogMailsTheDaysLogNewestEntryFirst()
        ' The site's SMTP settings (site/web.config) name the sink.
        Dim settings As XElement = XElement.Load(IO.Path.Combine(WebRoot, "web.config")).Element("appSettings")
        ' Reads the same SMTP_PORT the site uses; First throws if the key is missing.
        Dim port As Integer = CInt(settings.Elements("add").First(Function(a) a.@key = "SMTP_PORT").@value)
        Dim logDate As New Date(2001, 2, 3)
        ' The date and type parts of the file name match log_date and log_type of the request; a
        ' line of ### separates the two entries.
        IO.File.WriteAllText(IO.Path.Combine(Site.DataFolder(), "logs", "20010203_2301_incoming.log"), "first <b>entry</b>" & Environment.NewLine & "###" & Environment.NewLine & "second entry")

        ' GetLog answers an empty body and sends the log as a mail instead.
        Dim mail As String = CatchOneMail(port, Sub() Assert.Equal("", Site.GetString("services.aspx?GetLog&log_type=2301&log_date=2001-02-03")))
        ' Splits the headers from the body at the first empty line.
        Dim parts As String() = mail.Split(New String() {vbLf & vbLf}, 2, StringSplitOptions.None)
        Assert.Contains("Subject: provisioning.example logging, log_type 2301 (License_service_incoming_data)", parts(0))
        ' The body is base64 text spread over lines; the line breaks are removed before the HTML
        ' is decoded.
        Dim html As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(1).Replace(vbLf, "")))
        ' The later entry must come first, and the markup in the first entry appears as written
        ' inside its pre element.
        Assert.True(html.IndexOf(">second entry</pre>") < html.IndexOf(">first <b>entry</b></pre>"), html)
    End Sub

    <Fact>
    Public Sub DownloadSoftwarePackSendsTheNewestPackageOfTheScheme()
        Dim scheme As String = NewScheme(Site.DbName, "pack-" & Common.NewGUID(8), False)
        Dim folder As String = IO.Path.Combine(Site.DataFolder(), "Setups", scheme)
        IO.Directory.CreateDirectory(folder)
        ' File names follow version___1___brand.extension, with write times set. Among the
        ' matching exe files 6.2 is newer than 6.1, while Other.exe is the newest of all but
        ' carries another brand.
        For Each f As String() In {({"6.1___1___NinjaE.exe", "old", "2020-01-01"}), ({"6.2___1___NinjaE.exe", "new", "2021-01-01"}), ({"6.3___1___NinjaE.msi", "msi", "2022-01-01"}), ({"6.4___1___Other.exe", "other", "2023-01-01"})}
            IO.File.WriteAllText(IO.Path.Combine(folder, f(0)), f(1))
            IO.File.SetLastWriteTime(IO.Path.Combine(folder, f(0)), Date.Parse(f(2)))
        Next
        ' The query is encrypted with EncryptString and URL-encoded, then appended after
        ' svc=DownloadSoftwarePack&.
        Dim ask As Func(Of String, String) = Function(q) Site.GetString("services.aspx?svc=DownloadSoftwarePack&" & HttpUtility.UrlEncode(HelpersNinjaTools.EncryptString(q, "")))

        ' The brand of the scheme (the unlicensed server's NinjaE) names the package.
        Assert.Equal("new", ask(scheme & "&.exe"))
        ' Without an extension, .exe is used, so the newest matching exe is sent again; .msi picks
        ' the msi file instead.
        Assert.Equal("new", ask(scheme))
        Assert.Equal("msi", ask(scheme & "&.msi"))
        ' Both a missing extension and an unknown scheme are answered with a message naming the
        ' extension.
        Assert.Equal("No .zip file found for selected scheme!", ask(scheme & "&.zip"))
        Assert.Equal("No .exe file found for selected scheme!", ask(Common.NewGUID(32)))
    End Sub

    <Fact>
    Public Sub LicenceSyncBringsTheOtherServersCodesAndPhoneIds()
        ' code and phone are row GUIDs; key is a 20-character upper-case licence key.
        Dim code As String = Common.NewGUID(32), phone As String = Common.NewGUID(32), key As String = Common.NewGUID(20).ToUpper()
        ' The unlicensed sites have no licensing tables: the test makes them (once: every schema
        ' check drops and adds a column of ninja_logs, which MariaDB counts towards its row limit).
        For Each db As String In {Site.DbName, PeerDb}
            TestDb.UseDatabase(db)
            ' CheckDbTables with ServerType.Fallback creates the licensing tables in the database
            ' that is current, when the check shows them missing.
            If TestDb.Query(db, "SHOW TABLES LIKE 'ninja_keys_license_codes'").Rows.Count = 0 Then Queries.CheckDB.CheckDbTables(XLicense.Enums.ServerType.Fallback, True, True)
        Next
        ' The rows exist only on the peer, so finding them on the site shows they were synced.
        TestDb.Query(PeerDb, String.Format("INSERT INTO ninja_keys_license_codes (GUID, LicenseKey, SchemeGUID, BrandID, LicenseCounter, Factor, IsActive, IsTestKey, Deleted, CreatedDate) VALUES ('{0}', '{1}', 's', 20, 3, 1, 1, 0, 0, NOW())", code, key))
        TestDb.Query(PeerDb, String.Format("INSERT INTO ninja_keys_license_codes_phoneids (GUID, Initiated, LicenseKey, PhoneId, PhoneStatus, CreatedDate) VALUES ('{0}', 1, '{1}', 'PC-7', '1', NOW())", phone, key))

        ' The peer runs unlicensed: no server GUID and the empty salt key, which this primary shares.
        Dim peer As String = String.Format("http://127.0.0.1:{0}/", PeerPort), target As String = "", fallback As Boolean = True
        Dim sync As Func(Of List(Of SyncTypes.SyncResult)) =
            Function()
                Dim results As List(Of SyncTypes.SyncResult) = Nothing
                ' InSite runs SyncLicenses in the site's request context, and the results come out
                ' through the captured variable.
                InSite(Sub(lic)
                           ' Both licence fields are empty, as the unlicensed site reads them,
                           ' before the fallback fields are set.
                           Assert.Equal({"", ""}, {lic.saltKey, lic.serverGUID})
                           lic.enableFallback = fallback : lic.fallbackAutoprovURL = peer : lic.fallbackServerGUID = target
                       End Sub,
                       Sub(ctx, lic) results = dbSync.PhoneLicensing.SyncLicenses(lic, AutoprovLibs.v2.Config.GetConfig(True), 30, HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, ""))
                Return results
            End Function
        ' The first sync returns one result for the fallback peer.
        Dim result As SyncTypes.SyncResult = sync()(0)
        Assert.Empty(result.Errors)
        ' The rows keep their GUIDs on the site.
        Assert.Equal(key, CStr(Site.Query(String.Format("SELECT LicenseKey FROM ninja_keys_license_codes WHERE GUID='{0}'", code)).Rows(0)(0)))
        Assert.Equal("PC-7", CStr(Site.Query(String.Format("SELECT PhoneId FROM ninja_keys_license_codes_phoneids WHERE GUID='{0}'", phone)).Rows(0)(0)))
        ' TimeStampUpdatedTo is the time of this sync, within the last minute.
        Assert.InRange(result.TimeStampUpdatedTo, Now.AddMinutes(-1), Now)
        ' The same time stamp is written, to the second, into config.ini in the site's data
        ' folder.
        Assert.Contains(String.Format("<time_stamp>{0:yyyy-MM-ddTHH:mm:ss}", result.TimeStampUpdatedTo), IO.File.ReadAllText(IO.Path.Combine(Site.DataFolder(), "config.ini")))

        ' The peer refuses a request for another server; a primary without fallback asks nobody.
        target = "another-server"
        ' A fallback server GUID the peer does not have is refused with
        ' Target_server_does_not_match.
        Assert.Equal(SyncTypes.ErrorType.Target_server_does_not_match, sync()(0).Errors.Single().ErrorType)
        fallback = False
        ' With fallback off, SyncLicenses returns an empty list and sends no request.
        Assert.Empty(sync())

        ' One sync sends one request.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Binding port 0 lets the system pick a free port; the probe is stopped so that
        ' HttpListener can take that port.
        peer = String.Format("http://127.0.0.1:{0}/", CType(probe.LocalEndpoint, IPEndPoint).Port)
        probe.Stop()
        Dim counter As New HttpListener, requests As Integer = 0
        counter.Prefixes.Add(peer)
        counter.Start()
        ' Each request is counted and answered with an empty response. Stop makes GetContext
        ' throw, which ends the loop.
        Task.Run(Sub()
                     Try
                         Do
                             Dim c As HttpListenerContext = counter.GetContext()
                             requests += 1
                             c.Response.Close()
                         Loop
                     Catch
                     End Try
                 End Sub)
        fallback = True : target = ""
        ' The empty response gives No_data_received.
        Assert.Equal(SyncTypes.ErrorType.No_data_received, sync()(0).Errors.Single().ErrorType)
        counter.Stop()
        ' Exactly one request reached the counter, so the sync does not retry.
        Assert.Equal(1, requests)
    End Sub

    <Fact>
    Public Sub AcsRequestBuildsTheBrandPackageBehindTheLicence()
        Dim phoneId As String = "acs-" & Common.NewGUID(8)
        ' The scheme's compiler params name the setup and APR templates, so a package can be
        ' built.
        NewBrandScheme(phoneId, True)

        ' Signing is on, but signtool (like verpatch) cannot be started here: the package goes out unsigned.
        Dim package As Byte() = PostToPage(AddressOf Branding, AcsBody(phoneId, "\ProjectSpecial\ACSAuth\Username", "agent7", "\Phone\Secret", "s3"))
        Using zip As New IO.Compression.ZipArchive(New IO.MemoryStream(package))
            ' The exe entry is named after the brand and is as long as the setup template, so it
            ' was copied unchanged.
            Assert.Equal(New IO.FileInfo(SetupTemplate).Length, zip.GetEntry("Acme.exe").Length)
            Dim apr As New IO.MemoryStream
            zip.GetEntry("Acme.apr").Open().CopyTo(apr)
            ' The APR entry is Blowfish-encrypted; the test decrypts it to read its lines.
            Dim aprText As String = Text.Encoding.UTF8.GetString(HelpersNinjaTools.DecryptBuffer(apr.ToArray(), "", NinjaTools.BufferCryptType.bctBlowFish))
            Assert.Contains("\ProjectSpecial\ACSAuth\Username=agent7", aprText)
            ' Secret was in the request but not in the template, and it must not appear in the
            ' package's APR.
            Assert.DoesNotContain("Secret", aprText)
        End Using
    End Sub

    <Fact>
    Public Sub AcsRequestAnswersItsErrorCodes()
        Dim phoneId As String = "acs-" & Common.NewGUID(8)
        NewBrandScheme(phoneId, False)
        Dim body As Byte() = AcsBody(phoneId, "\ProjectSpecial\ACSAuth\Username", "agent7")

        ' Unlicensed, as the site runs: 505.
        Assert.Equal("505", ErrorCode(Site.Post("services.aspx", body)))
        Dim lic As Action(Of XLicense.Lic) = AddressOf Branding
        ' 611: the body is not XML.
        Assert.Equal("611", ErrorCode(PostToPage(lic, Text.Encoding.UTF8.GetBytes("no xml"))))
        ' 703: the phone_id is empty.
        Assert.Equal("703", ErrorCode(PostToPage(lic, AcsBody("", "\X", "1"))))
        ' 711: no scheme has this phone id.
        Assert.Equal("711", ErrorCode(PostToPage(lic, AcsBody("no-such-phone", "\X", "1"))))
        ' 721: the temp folder is the application path instead of the web root.
        Assert.Equal("721", ErrorCode(PostToPage(lic, body, IO.Path.GetTempPath())))

        ' No APR template (801): the error goes to the editor log, which is set aside in its
        ' folder once it outgrows 2 MiB.
        Dim editorLog As String = IO.Path.Combine(Site.DataFolder(), "NinjaAutoprovEditor.log")
        ' New Byte(2097152) holds 2097153 bytes, one more than 2 MiB, so the next write finds the
        ' log too large.
        IO.File.WriteAllBytes(editorLog, New Byte(2097152) {})
        Assert.Equal("801", ErrorCode(PostToPage(lic, body)))
        ' The 801 error is logged, naming Software.GenerateAPR, in the new editor log.
        Assert.Contains("Software.GenerateAPR", IO.File.ReadAllText(editorLog))
        Dim setAside As String() = IO.Directory.GetFiles(Site.DataFolder(), "*_NinjaAutoprovEditor.log")
        ' The set-aside copy keeps the old 2097153 bytes; deleting it lets the next run start
        ' without it.
        Assert.Contains(setAside, Function(f) New IO.FileInfo(f).Length = 2097153)
        Array.ForEach(setAside, AddressOf IO.File.Delete)

        ' A build that cannot make its temp folder: 811.
        Dim buildable As String = "acs-" & Common.NewGUID(8)
        NewBrandScheme(buildable, True)
        ' The test removes any folder at the Setups\Temp path and puts a file there, so the build
        ' cannot create its temp folder.
        Dim blocker As String = IO.Path.Combine(Site.DataFolder(), "Setups", "Temp\")
        If IO.Directory.Exists(blocker) Then IO.Directory.Delete(blocker, True)
        IO.File.WriteAllText(blocker, "")
        Try
            Assert.Equal("811", ErrorCode(PostToPage(lic, AcsBody(buildable, "\X", "1"))))
        Finally
            ' The blocking file is removed even when the assertion fails.
            IO.File.Delete(blocker)
        End Try
    End Sub

End Class
