' Serves many administrative, licensing, sync, import and provisioning requests from a single
' ASP.NET page. Page_Load loads the application configuration, takes the license object from
' application state and dispatches on Service.GetServiceType() to one handler, and most handlers
' write the whole response themselves. After the dispatch, any request with a non-empty body that
' was not stopped by an Exit Sub goes through ManageRequestInputStream. That method reads XML
' parameters, looks up the phone's scheme, filters parameters through a whitelist and builds a
' software package, answering every failure with an XML error document from ResponseErrorXML. The
' license, brand parameter salts and profiles live in application variables that the handlers read
' and the Reload* handlers replace while holding Application.Lock.
Imports System.Web
Imports System.Web.SessionState
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic
Imports HelpersAutoprov.XLicense
Imports System.IO
Imports System.Xml
Imports AutoprovLibs.v2017.Cloud
Imports AutoprovLibs.v2017.Structures
Imports AutoprovLibs.v2017.Structures.MasterXLicenseCheck
Imports HelpersObnorelPublic.Data
Imports HelpersAutoprov.Queries
Imports AutoprovConsts
Imports HelpersAutoprov.Params
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2.Setup
Imports HelpersAutoprov
Imports HelpersAutoprov.Queries.Queries2
Imports DB = AutoprovLibs.v2.Structures.DB
Imports Params = HelpersAutoprov.Params
Imports Log = HelpersObnorelPublic.Log
Imports Exception = System.Exception

Partial Public Class services
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Root folder of the per-scheme software files. It is passed to Config.GetAppConfiguration on
    ''' every load. DownloadSoftwarePack combines it with a scheme GUID, and
    ''' ManageRequestInputStream refuses to build a package while it is empty.
    ''' </summary>
    Private _softwareFolder As String
    ''' <summary>
    ''' License object copied from the application variable AppVarName_License at the start of each
    ''' request. Every handler that reads Licensing, Brands or the enable flags depends on it.
    ''' </summary>
    Friend _license As Lic

    ''' <summary>
    ''' Must run before the dispatch in Page_Load, because the handlers read _softwareFolder after
    ''' this call.
    ''' </summary>
    Private Sub LoadAppConfiguration()

        HelpersAutoprov.Config.GetAppConfiguration(_softwareFolder)

    End Sub

    ''' <summary>
    ''' Builds 51 poll.aspx URLs with random lic segments and writes them as one string with
    ''' "&lt;br&gt;" between them, so a browser shows one URL per line.
    ''' </summary>
    Private Sub CreatePollURLs()

        Dim pollURLs As ArrayList = New ArrayList
        ' Placeholders {0} to {4} form the dash-separated lic groups. {5} is followed directly by
        ' a fixed run of zeros, so the random part and the zeros together make the last segment.
        Const baseURL As String = "/Autoprov2016/Interface/poll.aspx?lic={0}-{1}-{2}-{3}-{4}-{5}00000000000000000000000000000000&lcid=1031&sch=734a719e45d7425db377cec59d3ff79b&acc=&aid="

        Dim part1, part2, part3, part4, part5, part6 As String
        ' 0 To 50 is inclusive, giving 51 iterations.
        For i As Integer = 0 To 50

            ' The requested lengths 8, 4, 4, 4 and 12 follow the grouping of a GUID's dashed form,
            ' and part6 requests 32.
            part1 = NewGUID(8)
            part2 = NewGUID(4)
            part3 = NewGUID(4)
            part4 = NewGUID(4)
            part5 = NewGUID(12)
            part6 = NewGUID(32)

            pollURLs.Add(String.Format(baseURL, part1, part2, part3, part4, part5, part6))

        Next

        ' The list is joined with "<br>" as the separator.
        Dim respStr As String = ArrayToString(pollURLs, "<br>")

        HTTP.ResponseString(respStr)
    End Sub

    ''' <summary>
    ''' Dispatches one request by service type. Handlers that end with Exit Sub stop here. Every
    ''' other case, including RequestCFU (which writes nothing) and any type that matches no Case,
    ''' continues to the body check below.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Call LoadAppConfiguration()
        ' DirectCast throws if the variable holds another type. If the variable was never set,
        ' _license is Nothing and any handler that dereferences it throws.
        _license = DirectCast(Application("AppVarName_License"), Lic)

        Dim requestedService As AutoprovSharedLibs.Enums.Services.ServiceType = Service.GetServiceType()

        Select Case requestedService
            Case AutoprovSharedLibs.Enums.Services.ServiceType.Timestamp

                ResponseTimestamp()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.AppVersion

                ResponseAppVersion()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.CheckLicenseV2016

                ResponseCheckMasterLicense()
                ' Exit Sub keeps the request body from also reaching ManageRequestInputStream
                ' after this response is written.
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.CheckLicenseV2017

                ' This handler reads the request body itself, so returning here stops the body
                ' from being parsed a second time as XML.
                ResponseCheckMasterLicense_V2017()
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ServerVariables

                Call ResponseServerVariables()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DownloadSoftwarePack

                Call DownloadSoftwarePack()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ReloadLicense

                Call ReloadLicense()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DatabaseDump

                Call ResponseDbDump()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.Test_Services

                ' Answers with "1" and does no other work, so callers can use it to check that the
                ' page responds.
                HTTP.ResponseString(1)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DataSyncIncoming

                ' ReceiveData reads the body as a serialized dataset, so it must not fall through
                ' to the XML handling below.
                Call ReceiveData()
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DataSyncManage

                ' The raw body stream and its declared length are handed over unread.
                Call Sync.ManageSync(_license, Request.InputStream, Request.ContentLength)
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DownloadFile

                Call DownloadFile()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ImportAccounts_v2016

                ' Both import handlers read the body as XML, and Exit Sub keeps
                ' ManageRequestInputStream from trying to read it again.
                Call ImportAccounts()
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ImportCRMAccounts_v2017

                Call ImportCRMAccounts()
                Exit Sub


            Case AutoprovSharedLibs.Enums.Services.ServiceType.RequestLicense_v2016

                ' Both arguments come from the licensing section of the current license object.
                PhoneLicensing.ResponseRequestLicense(_license.Licensing.UseInternRequest, _license.Licensing.TrialDays)
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ReadCustomerLicenseKeys

                Global_services_licensing.Response.ResponseCustomerLicenseKeys()
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ActivationKey

                PhoneLicensingX.ResponseActivationKey(_license.Licensing.UseInternRequest)
                Exit Sub

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ActivatePreparingLicense

                ' The API_v_1_8 handlers in this block have no Exit Sub, so a request to them that
                ' carries a body also runs the package build below.
                API_v_1_8.ResponseActivatePreparingLicense(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ActivateLicense

                API_v_1_8.ResponseActivateLicense(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DeactivateLicense

                API_v_1_8.ResponseDeactivateLicense(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.UnregisterLicense

                API_v_1_8.ResponseUnregisterLicense(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.UnregisterPhoneID

                API_v_1_8.ResponseUnregisterPhoneID(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.LicensePhoneIdList

                API_v_1_8.ResponseLicensePhoneIdList(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.LicenseKeyList

                API_v_1_8.ResponseLicenseKeyList(_license.Licensing)

            Case AutoprovSharedLibs.Enums.Services.ServiceType.GetLog

                Logging.GetLog()

            ' This case is matched but nothing is done for it, so only the body check below can
            ' produce output.
            Case AutoprovSharedLibs.Enums.Services.ServiceType.RequestCFU

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ReloadBrandParamSalts

                Call ReloadBrandParamSalts()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.ReloadProfiles

                Call ReloadProfiles()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.CheckProfiles

                Call ResponseProfiles()

            Case AutoprovSharedLibs.Enums.Services.ServiceType.DevTemp

                Global_services_licensing.Response.DevTemp.ResponseAllShopLicenses()
        End Select

        ' Runs for every case that did not exit. A non-empty body is treated as an XML
        ' provisioning request.
        If Request.InputStream.Length > 0 Then

            Call ManageRequestInputStream()

            Return

        End If

    End Sub

    ''' <summary>
    ''' Lists every server variable in an HTML table. Both the name and the value are HTML-encoded,
    ''' so markup inside header values is shown as text and not rendered.
    ''' </summary>
    Private Sub ResponseServerVariables()

        Dim b As New Text.StringBuilder

        b.Append("<table>")

        For Each p As String In Request.ServerVariables
            b.AppendFormat("<tr><td>{0}</td><td>:</td><td>{1}</td></tr>", HttpUtility.HtmlEncode(p), HttpUtility.HtmlEncode(Request.ServerVariables(p)))
        Next

        b.Append("</table>")

        HTTP.ResponseString(b.ToString)

    End Sub

    ''' <summary>
    ''' Replaces the shared license with a freshly built Lic. The _license field of the current
    ''' request still points at the old instance; later requests pick up the new one in Page_Load.
    ''' </summary>
    Private Sub ReloadLicense()

        Application.Lock()
        Application("AppVarName_License") = New Lic(False, True, "")
        Application.UnLock()

        HTTP.ResponseString("1")

    End Sub

    Private Sub ReloadBrandParamSalts()

        ' Try/Finally releases the application lock even when the query throws. In that case the
        ' old value stays in place and "1" is not sent.
        Application.Lock()
        Try
            Application("AppVarName_BrandParamSalts") = GlobalQueries.GetBrandsParamSalts()
        Finally
            Application.UnLock()
        End Try

        HTTP.ResponseString("1")

    End Sub

    ''' <summary>
    ''' Reloads all profiles into the application variable with the same lock pattern, so readers
    ''' never see a half-written value.
    ''' </summary>
    Private Sub ReloadProfiles()

        Application.Lock()
        Try
            Application("AppVarName_Profiles") = GlobalQueries.GetAllProfiles()
        Finally
            Application.UnLock()
        End Try

        HTTP.ResponseString("1")

    End Sub

    ''' <summary>
    ''' Writes profiles as an HTML table. The loadfrom query value is parsed as a LoadFrom member
    ''' name and showparams as a Boolean; a missing or invalid showparams leaves it False.
    ''' </summary>
    Private Sub ResponseProfiles()

        Dim profilesSource As ProfilesHtml.LoadFrom = ProfilesHtml.LoadFrom.AppVar
        ' Enum.TryParse without ignoreCase matches member names case-sensitively and also accepts
        ' numeric strings.
        [Enum].TryParse(Request.QueryString.Item("loadfrom"), profilesSource)

        Dim showparams As Boolean = False
        Boolean.TryParse(Request.QueryString.Item("showparams"), showparams)

        Response.Write(ProfilesHtml.ProfilesToHtmlTable(profilesSource, showparams))

    End Sub

    ''' <summary>
    ''' Shows scheme GUID and salt key pairs in an HTML table. With db=1 they are read fresh from
    ''' the database; otherwise the cached application variable is used.
    ''' </summary>
    Private Sub ResponseBrandParamSalts()

        Dim bps As New List(Of AutoprovLibs.v2.Structures.BrandParamSalt)

        If Request.QueryString.Item("db") = "1" Then

            bps = GlobalQueries.GetBrandsParamSalts()

        Else

            ' The DirectCast gives Nothing when the variable was never loaded, and the For Each
            ' below would then throw.
            bps = DirectCast(Application("AppVarName_BrandParamSalts"), List(Of AutoprovLibs.v2.Structures.BrandParamSalt))

        End If

        Dim b As New Text.StringBuilder
        b.Append("<table>")
        b.Append("<tr><td>SchemeGUID</td><td>SaltKey</td></tr>")
        For Each bp As AutoprovLibs.v2.Structures.BrandParamSalt In bps
            ' The String() array binds to AppendFormat's ParamArray Object() parameter, so {0} and
            ' {1} take its two elements.
            b.AppendFormat("<tr><td>{0}</td><td>{1}</td></tr>", New String() {bp.SchemeGUID, bp.SaltKey})
        Next
        b.Append("</table>")

        ' Response.Write(Object) writes the builder's ToString text.
        Response.Write(b)


    End Sub

    ''' <summary>
    ''' Writes the single value returned by GetFirstAgentGUID.
    ''' </summary>
    Private Sub ResponseDbAnything()

        Dim s As String = GlobalQueries.GetFirstAgentGUID()
        Response.Write(s)


    End Sub

    ''' <summary>
    ''' Local server time as 14 digits, year through second, with 24-hour hours and no separators.
    ''' </summary>
    Private Sub ResponseTimestamp()

        HTTP.ResponseString(Format(Now, "yyyyMMddHHmmss"))

    End Sub

    ''' <summary>
    ''' Produces text of the form "v.Major.Minor.Build build Revision (dd-MM-yyyy)". The assembly
    ''' date is the last part.
    ''' </summary>
    Private Sub ResponseAppVersion()

        Dim version As New HelpersObnorelPublic.Common.AssemblyVersion

        ' The numeric version parts are converted to String implicitly when the array is built.
        Dim versionParts() As String = {version.Major, version.Minor, version.Build, version.Revision, Format(version.AssemblyDate, "dd-MM-yyyy")}

        HTTP.ResponseString(String.Format("v.{0}.{1}.{2} build {3} ({4})", versionParts))

    End Sub

    ''' <summary>
    ''' Answers the older license check with a DataSet that holds one empty "Customer" table with
    ''' GUID, Action and Value columns and no rows. The set is serialized with encryption enabled
    ''' and sent as data.bin, so a caller always receives the same empty structure.
    ''' </summary>
    Private Sub ResponseCheckMasterLicense()

        Dim data As New DataSet
        Dim TABLE_Customer As DataTable

        '/ CUSTOMER
        Dim dt As New DataTable
        dt.TableName = "Customer"
        TABLE_Customer = dt
        data.Tables.Add(TABLE_Customer)

        With TABLE_Customer.Columns
            ' A DataColumn whose DataType is not set defaults to String, so all three columns are
            ' strings.
            Dim col As New DataColumn
            col.ColumnName = "GUID"
            .Add(col)
        End With

        With TABLE_Customer.Columns
            Dim col As New DataColumn
            col.ColumnName = "Action"
            .Add(col)
        End With

        With TABLE_Customer.Columns
            Dim col As New DataColumn
            col.ColumnName = "Value"
            .Add(col)
        End With

        ' The True argument and the key select the encrypted form of serialization, which the
        ' receiver must undo with the same key.
        Dim dataserial() As Byte = HelpersObnorelPublic.Data.SerializeDataset(data, True, "YOUR_DATASET_ENCRYPTION_KEY")

        Call HTTP.ResponseBYTE(dataserial, "data.bin", 2)

    End Sub

    ''' <summary>
    ''' Decrypts an AES request body into a MasterRequest and looks up its CustomerGUID in an XML
    ''' file on disk. It answers with a MasterResponse that is serialized, AES-encrypted with the
    ''' same key and sent as data.bin. When no customer matches, the response is sent exactly as New
    ''' MasterResponse built it.
    ''' </summary>
    Private Sub ResponseCheckMasterLicense_V2017()

        Dim strError As Exception = Nothing

        '/ RICEVI BYTE CRITTOGRAFATO
        Dim byteEncrypted() As Byte = InOut.StreamToByteArray(System.Web.HttpContext.Current.Request.InputStream, System.Web.HttpContext.Current.Request.ContentLength)

        '/ DECRITTA
        Dim byteDecrypted() As Byte = AESCrypto.Decryption.Bytes2Bytes(byteEncrypted, AES_Encryption_SDK_INTERN_KEY)

        '/ DESERIALIZZA
        Dim masterReq As MasterRequest = Data.DeserializeObject(Of MasterRequest)(byteDecrypted, False, "")

        '/ RECUPERA IL FILE XML DI ABILITAZIONE
        Dim strFolderCompleteName As String

        ' Path.Combine with a folder that already ends in "/" appends the file name without adding
        ' another separator.
        strFolderCompleteName = System.IO.Path.Combine("C:/NinjaAutoprovAppData/", "MasterLicenseOnlineCheck.xml")
        Dim xmlStr As String = InOut.ReadTextData(strFolderCompleteName, strError)
        Dim xMasterLicense As XMLMasterLicenseOnlineCheck = Data.XMLtoGeneric(Of XMLMasterLicenseOnlineCheck)(xmlStr, "NinjaAutoprov", strError)

        ' The match uses string equality on GUID, so the request must carry the GUID exactly as it
        ' is written in the file.
        Dim customer As XMLMasterLicenseOnlineCheck.xMasterLicenseOnlineCheck.xCustomer = xMasterLicense.MasterLicenseOnlineCheck.Customers.Find(Function(x) x.GUID = masterReq.CustomerGUID)

        Dim masterResp As New MasterResponse
        If customer IsNot Nothing Then
            masterResp.CustomerEntryFound = True
            masterResp.CustomerGUID = customer.GUID
            ' A customer counts as enabled only when its flag is set and its ValidUntil either has
            ' year 1899, which is treated as no expiry, or is still in the future. For example,
            ' Enabled True with a ValidUntil from yesterday gives False.
            masterResp.Enabled = customer.Enabled And (customer.ValidUntil.Year = 1899 Or customer.ValidUntil > Now)
            masterResp.ValidUntil = customer.ValidUntil
        End If

        '/ SERIALIZZA
        Dim byteResponseSerialized() As Byte = Data.SerializeObject(masterResp, False, "")

        '/ CRITTOGRAFA
        Dim byteResponseEncrypted() As Byte = AESCrypto.Encryption.Bytes2Bytes(byteResponseSerialized, AES_Encryption_SDK_INTERN_KEY)

        '/ INVIA
        HTTP.ResponseBYTE(byteResponseEncrypted, "data.bin", 2)


    End Sub

    ''' <summary>
    ''' Sends the newest matching installer file for a scheme. The part of the query after the first
    ''' "&amp;" is URL-decoded, decrypted and split on "&amp;" into the scheme GUID and an optional
    ''' extension. The file name comes from the ArchiveName parameter or, failing that, from the
    ''' brand name. Any miss ends in the plain-text "No ... file found" message.
    ''' </summary>
    Private Sub DownloadSoftwarePack()

        '/ Recupera l'lp, legge la query string per selezionare il processore voluto
        '/ e invia il file relativo come risposta

        Dim fileExtension As String

        '/ estrai i parametri
        '/ the service is named first (?svc=DownloadSoftwarePack&...), the encrypted parameters follow it
        Dim qrStrDecoded As String = Request.Url.Query.Substring(Request.Url.Query.IndexOf("&") + 1)
        ' If the query has no "&", IndexOf returns -1, so Substring(0) keeps the whole query,
        ' including its leading "?", and passes it to decryption.
        qrStrDecoded = System.Web.HttpUtility.UrlDecode(qrStrDecoded)
        qrStrDecoded = HelpersNinjaTools.DecryptString(qrStrDecoded)
        ' Split always returns at least one element, so qrParams(0) exists even for an empty
        ' string.
        Dim qrParams() As String = Split(qrStrDecoded, "&")

        '/ posizione 0, scheme_guid
        Dim schemeGUID As String = qrParams(0)

        '/ posizione 1, fileExtension
        fileExtension = ".exe"
        ' The extension defaults to ".exe" unless a second non-empty value is present. It must
        ' include its leading dot, because it is compared with FileInfo.Extension below.
        If qrParams.Length > 1 Then

            If qrParams(1) > "" Then

                fileExtension = qrParams(1)

            End If

        End If

        ' This reads the same application variable that Page_Load copied into _license.
        Dim licence As Lic = DirectCast(Application("AppVarName_License"), HelpersAutoprov.XLicense.Lic)

        Dim downloaded As Boolean = False

        ' Both the scheme GUID and the first license brand's name must be non-empty. Brands must
        ' hold at least one element, or Brands(0) throws.
        If schemeGUID > "" And licence.Brands(0).BrandName > "" Then

            '/ GUID esiste?
            Dim accountSchemeDR As DataRow = Queries2.Common.GetDataRow(dbTables.ninja_schemes, schemeGUID)
            If accountSchemeDR IsNot Nothing Then

                '/ il brand è valido?
                Dim archiveName As String = ""

                '/ LEGGI E RESTITUISCI IL PARAMETRO LOOKASIDEFILE
                '/ Legge il parametro \CompilerValue\ArchiveName dal database e usa quello come file name di ritorno.
                '/ se il parametro non è trovato o è vuoto, usare il nome del file trovato per scheme guid
                Dim dr As DataRow = Queries2.XWCG.getParams(schemeGUID, "", ParamsTypes.PT_DeviceParams, MessageTypes.MT_NotSet)
                ' A missing device-params row or an empty params string leaves archiveName empty,
                ' so the brand name is used instead.
                If dr IsNot Nothing Then

                    Dim paramsStr As String = dr.Item("params")
                    If paramsStr > "" Then

                        archiveName = Params.GetParamValue(paramsStr, "\CompilerValue\ArchiveName")

                    End If

                End If

                ' Starts with the first license brand and replaces it with the first enabled brand
                ' whose positive BrandID equals the scheme row's brandId.
                Dim brandname As String = licence.Brands(0).BrandName

                For Each brand As LicBrand In licence.Brands

                    If brand.Enabled And brand.BrandID > 0 And brand.BrandID = accountSchemeDR.Item("brandId") Then

                        brandname = brand.BrandName

                        Exit For

                    End If

                Next

                ' Example: no ArchiveName and brand "Phone" with the default extension gives
                ' "Phone.exe". That value is both the search key and the name the download is sent
                ' under.
                If archiveName = "" Then

                    archiveName = brandname

                End If

                '/ appendi l'estensione
                archiveName &= fileExtension

                Dim schemeFolder As String = System.IO.Path.Combine(_softwareFolder, schemeGUID)

                Dim dI As New DirectoryInfo(schemeFolder)

                '/ Cerca il file con l'estensione ed il nome specfiici, in modo da prendere l'ultimo elemento(aggiornato più recente)
                Dim fileName As String = ""
                ' Starts the newest-file search from a floor date that every real LastWriteTime
                ' exceeds.
                Dim timeStamp As New Date(1899, 12, 31)

                If dI.Exists Then

                    For Each f As FileInfo In dI.GetFiles

                        '/ il nome e il tipo coincidono?
                        If f.Name.ToLower.IndexOf(archiveName.ToLower) > -1 And f.Extension.ToLower = fileExtension.ToLower Then

                            ' The comparison is strict, so when two files have the same write
                            ' time, the first one enumerated is kept.
                            If f.LastWriteTime > timeStamp Then

                                fileName = f.FullName

                                timeStamp = f.LastWriteTime

                            End If

                        End If

                    Next

                End If

                If fileName > "" Then

                    Dim readError As String = ""
                    Dim outFile() As Byte
                    ' Read failures come back as text in readError, not as an exception. Only an
                    ' empty readError lets the file be sent.
                    outFile = InOut.FileToByteArray(readError, fileName)

                    If readError = "" Then

                        downloaded = True

                        ' The client receives the file under archiveName, not under the file's
                        ' name on disk.
                        Call HTTP.ResponseBYTE(outFile, archiveName, HTTP.ResponseType.Binary)

                    End If

                End If

            End If

        End If

        '/ se non ho trovato nessun file compatibile, invia un errore
        If Not downloaded Then

            HTTP.ResponseString(String.Format("No {0} file found for selected scheme!", fileExtension))

        End If

    End Sub

    ''' <summary>
    ''' Exports the 12 listed tables as one byte array produced by ExportDatabase and sends it as
    ''' data.bin. The table order is the order given to the export.
    ''' </summary>
    Private Sub ResponseDbDump()

        '/ Analizza il flag e costruisce l'oggetto da inviare in Response,
        '/ recuperando i dati dal database

        '/ costruisce e invia il file

        '/ selezionare tabelle da esportare
        Dim t As dbTables() = New dbTables() {dbTables.ninja_brands, dbTables.ninja_profiles, dbTables.ninja_accounts, dbTables.ninja_groups, dbTables.ninja_account_credentials _
                                             , dbTables.ninja_schemes, dbTables.ninja_scripts, dbTables.ninja_translations, dbTables.GUI_ImportExportSQL, dbTables.GUI_ImportExport _
                                             , dbTables.GUI_ImportExportXSQL _
                                             , dbTables.ninja_xml_profiles_system}

        '/ restituisce tutto il dump come array di byte
        Dim b() As Byte = Queries.Queries2.ImportExport.ExportDatabase(t)

        Call HTTP.ResponseBYTE(b, "data.bin", HTTP.ResponseType.Binary)

    End Sub

    ''' <summary>
    ''' Appends p1 and p2 to App_Data\log.txt under the application root, but only when the
    ''' configuration flag equals "1".
    ''' </summary>
    Private Sub WriteLog(p1 As String, p2 As String)

        '/ check write log enable
        If Consts.g_WC_LOG_REQUESTS = "1" Then

            Dim fName As String = System.IO.Path.Combine(Request.PhysicalApplicationPath, "App_Data\log.txt")
            Log.WriteLine(fName, p1, p2)

        End If

    End Sub

    ''' <summary>
    ''' Handles the XML provisioning body. It requires request_param and ninja_param tables, a known
    ''' phone_id, and branding or the ACS module in the license. Only whitelisted ninja parameters
    ''' are kept, and they go into an APR buffer together with the scheme's device and lookaside
    ''' parameters. That buffer is built into an EXE package sent as binary. Each failure ends in
    ''' ResponseErrorXML, and the outer Catch turns any other exception into the generic Exception
    ''' code.
    ''' </summary>
    Private Sub ManageRequestInputStream()

        '/ PARSE INCOMING DATA
        Dim logResponse As Boolean = (Consts.g_WC_ACS_REQUESTS_LOG_EXTERNAL = "1")

        Dim ds As DataSet = Nothing

        Dim tblRequestParams As DataTable = Nothing
        Dim tblNinjaParams As DataTable = Nothing

        ' Relative to the application's physical path. Both the request log and the error log use
        ' this folder.
        Dim logFolder As String = System.IO.Path.Combine(Request.PhysicalApplicationPath, Consts.g_WC_ACS_REQUESTS_LOG_FOLDER)

        Try

            Try

                Dim reader As New XmlTextReader(Me.Request.InputStream)

                ds = New DataSet
                ' ReadXml infers the tables from the element structure, so the request must use
                ' request_param and ninja_param elements with name and value children for the
                ' checks below to pass.
                ds.ReadXml(reader)

                If logResponse Then

                    Try

                        ' logFolder is already rooted, so Path.Combine returns the formatted path
                        ' unchanged. The name has one-second resolution, so two requests in the
                        ' same second write to the same file.
                        Dim logFileName As String = System.IO.Path.Combine(Request.PhysicalApplicationPath, String.Format("{0}\{1}_REQUEST_external.xml", logFolder, Format(Now, "yyyyMMdd_HHmmss")))
                        ' Failures while logging are swallowed, so logging can never stop the
                        ' request from being processed.
                        ds.WriteXml(logFileName, XmlWriteMode.IgnoreSchema)

                    Catch ex As Exception
                    End Try

                End If

            Catch ex As Exception

                ' Any failure while reading or parsing the body is reported as Empty_input_stream,
                ' with the exception text attached.
                Call ResponseErrorXML(ResponseErrorType.Empty_input_stream, logResponse, logFolder, ex.Message)
                Exit Sub

            End Try

            If ds IsNot Nothing Then

                ' A table is accepted only when it has both name and value columns; otherwise its
                ' variable stays Nothing.
                If ds.Tables.Contains("request_param") AndAlso ds.Tables("request_param").Columns.Contains("name") And ds.Tables("request_param").Columns.Contains("value") Then

                    tblRequestParams = ds.Tables("request_param")

                End If

                If ds.Tables.Contains("ninja_param") AndAlso ds.Tables("ninja_param").Columns.Contains("name") And ds.Tables("ninja_param").Columns.Contains("value") Then

                    tblNinjaParams = ds.Tables("ninja_param")

                End If

            End If

            ' If either table is missing, the method returns without writing anything, so the
            ' client gets an empty reply rather than an error document.
            If tblRequestParams Is Nothing Or tblNinjaParams Is Nothing Then
                Exit Sub
            End If

            '/ recupera il phone_id
            Dim phoneID As String = ""
            ' Only the first row named phone_id is used.
            Dim rowsPhoneID As DataRow() = tblRequestParams.Select("name='phone_id'")
            If rowsPhoneID.Length > 0 Then

                phoneID = rowsPhoneID(0).Item("value")

            End If

            If phoneID = "" Then

                '/ errore
                Call ResponseErrorXML(ResponseErrorType.Empty_phone_id, logResponse, logFolder)
                Exit Sub

            End If

            ' GetScheme signals that no scheme was found by returning an empty GUID, not Nothing.
            Dim phoneScheme As DB.Scheme = AutoprovLibs.v2.Queries.Scheme.GetScheme(phoneID, False, False)
            If phoneScheme.GUID = "" Then

                '/ errore
                Call ResponseErrorXML(ResponseErrorType.Wrong_phone_id, logResponse, logFolder)
                Exit Sub

            End If

            '/ il phone ID esiste, carichiamo i parametri inviati via http
            Dim enableBrand As Boolean = phoneScheme.isBrand And _license.enableBranding
            ' The ACS module flag is read from the same license object as the branding flag.
            Dim enableACSPlugin As Boolean = ModuleIsEnabled(_license, XLicense.Enums.Modules.ACS_Provisioning)

            ' The request is refused only when neither branding nor ACS provisioning is available.
            If Not enableBrand And Not enableACSPlugin Then
                '/ ACS request On non abilitate
                Call ResponseErrorXML(ResponseErrorType.You_are_not_allowed_to_use_this_service, logResponse, logFolder)
                Exit Sub
            End If
            '/ carica la white list per il phone id

            Dim paramFile As String = System.IO.Path.Combine(Request.PhysicalApplicationPath, "App_Data/white_list_params.xml")

            ' Clone copies only the schema, so the whitelist table starts with no rows and
            ' receives only the accepted parameters.
            Dim tblNinjaParamsWhiteList As DataTable = tblNinjaParams.Clone
            Try

                Dim dsWL As New DataSet
                dsWL.ReadXml(paramFile)

                ' If the whitelist file has no ninja_param table, no parameter passes. A missing
                ' or unreadable file throws and ends in Parsing_white_list.
                If dsWL.Tables.Contains("ninja_param") Then
                    For Each rw As DataRow In tblNinjaParams.Rows
                        ' Single quotes are doubled for the Select filter expression, so a name
                        ' such as O'Neil becomes 'O''Neil'.
                        If dsWL.Tables.Item("ninja_param").Select(String.Format("name='{0}'", rw.Item("name").ToString.Replace("'", "''"))).Length > 0 Then
                            tblNinjaParamsWhiteList.ImportRow(rw)
                        End If
                    Next
                End If

            Catch
                '/ errore
                Call ResponseErrorXML(ResponseErrorType.Parsing_white_list, logResponse, logFolder)
                Exit Sub
            End Try

            Dim contains_authentication As Boolean = False
            Dim username As String = ""
            Dim password As String = ""

            Dim acs_log As New Text.StringBuilder

            ' Reads the three ACS authentication parameters, comparing names without regard to
            ' case. Every whitelisted pair is also written into acs_log as a name=value line, and
            ' that text goes into GenerateAPR.
            For Each p As DataRow In tblNinjaParamsWhiteList.Rows

                If p.Item("name") > "" AndAlso p.Item("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Enabled".ToLower Then

                    ' The comparison with 1 converts the value, so "1" gives True.
                    contains_authentication = p.Item("value") = 1

                End If

                If p.Item("name") > "" AndAlso p.Item("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Username".ToLower Then

                    username = p.Item("value")

                End If

                If p.Item("name") > "" AndAlso p.Item("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Password".ToLower Then

                    password = p.Item("value")

                End If

                ' Each line ends with Environment.NewLine, so the log holds one parameter per
                ' line.
                acs_log.AppendFormat("{0}={1}{2}", p.Item("name"), p.Item("value"), Environment.NewLine)

            Next

            ' Authentication stays on only when the ACS module is licensed.
            contains_authentication = contains_authentication And enableACSPlugin

            ' If a parameter row is missing, its string stays empty, and the empty string is
            ' passed on to package generation.
            Dim lookASideDR As DataRow = Queries2.XWCG.getParams(phoneScheme.GUID, "", ParamsTypes.PT_LookASideFile)
            Dim compilerDR As DataRow = Queries2.XWCG.getParams(phoneScheme.GUID, "", ParamsTypes.PT_DeviceParams)
            Dim paramsLookASideStr As String = ""
            Dim paramsCompilerStr As String = ""
            If lookASideDR IsNot Nothing Then paramsLookASideStr = lookASideDR.Item("Params")
            If compilerDR IsNot Nothing Then paramsCompilerStr = compilerDR.Item("Params")

            ' An empty software folder means the configuration could not be read, so no package is
            ' built.
            If _softwareFolder = "" Then

                '/ errore
                Call ResponseErrorXML(ResponseErrorType.Can_not_read_the_configuration_data, logResponse, logFolder)
                Exit Sub

            End If

            ' Picks the brand name the same way as DownloadSoftwarePack: the first license brand
            ' unless an enabled brand with a positive matching BrandID is found.
            Dim brandname As String = _license.Brands(0).BrandName
            For Each brand As LicBrand In _license.Brands

                If brand.Enabled And brand.BrandID > 0 And brand.BrandID = phoneScheme.brandId Then

                    brandname = brand.BrandName

                    Exit For

                End If

            Next

            Dim packageBytes As Byte() = Nothing
            Dim fileOutName As String = ""

            ' Evaluates the same expression as enableBrand.
            Dim enableCustomBrand As Boolean = phoneScheme.isBrand And _license.enableBranding
            Dim brandFileName As String = ""
            Dim archiveName As String = ""
            Dim checkExeName As String = ""
            Dim licenseValidation As Boolean = False
            ' SetValues receives the license, the branding state, the brand id and the compiler
            ' parameters. brandFileName and archiveName are passed on to BuildSoftwarePackage
            ' below.
            SoftwareNEW.SetValues(_license, enableCustomBrand, phoneScheme.brandId, paramsCompilerStr, brandFileName, archiveName, checkExeName, licenseValidation)

            Dim paramAlternativeSetup As String = Params.GetParamValue(paramsCompilerStr, "\CompilerValue\AlternativeSetup")
            ' IIf evaluates both of its arguments, so SetupTemplate is always read, but its value
            ' is used only when custom branding is on.
            Dim outSetupTemplate As String = IIf(enableCustomBrand, Params.GetParamValue(paramsCompilerStr, "\CompilerValue\SetupTemplate"), "")
            Dim SoftwareVersionInfo As SoftwareTemplateFileInfo = SoftwareNEW.GetVersionInfo(brandname, phoneScheme.setupTemplate, paramAlternativeSetup, outSetupTemplate)
            ' The package type is always EXE here. Only the MSIEnabled flag from the version info
            ' is passed on.
            Dim packageType As SoftwarePackageType = SoftwarePackageType.EXE
            Dim MSIEnabled As Boolean = SoftwareVersionInfo.MSIEnabled

            ' The APR buffer combines the scheme, both parameter strings and the
            ' whitelisted-parameter log. An empty result stops the build with APR_buffer_is_empty.
            Dim aprBytes() As Byte = SoftwareNEW.GenerateAPR(_license, packageType, SoftwareVersionInfo.SoftwareVersionInt, MSIEnabled, phoneScheme, paramsCompilerStr, paramsLookASideStr, acs_log.ToString, True)
            If aprBytes Is Nothing OrElse aprBytes.Length = 0 Then

                '/ errore
                Call ResponseErrorXML(ResponseErrorType.APR_buffer_is_empty, logResponse, logFolder)
                Exit Sub

            End If

            ' Signing follows the license flag alone.
            Dim enableSignSoftware As Boolean = _license.enableSignSoftware

            Dim e As Exception = Nothing

            '/ build setup custom_setup
            AutoprovLibs.v2.Setup.BuildSoftwarePackage(packageType, phoneScheme.GUID, enableCustomBrand, brandname, brandFileName, archiveName, _softwareFolder _
                                                          , SoftwareVersionInfo, aprBytes, paramsCompilerStr, enableSignSoftware, OutputType.BytesBuffer, fileOutName, packageBytes, e)

            ' A reported build error is returned with its message under
            ' Error_while_compiling_brand.
            If e IsNot Nothing Then

                '/ errore
                Call ResponseErrorXML(ResponseErrorType.Error_while_compiling_brand, logResponse, logFolder, e.Message)
                Exit Sub

            End If

            '/ check buffer
            If packageBytes Is Nothing OrElse packageBytes.Length = 0 Then

                ' The build reported no error but produced no bytes.
                Call ResponseErrorXML(ResponseErrorType.Software_buffer_is_empty, logResponse, logFolder)
                Exit Sub

            End If

            ' The package is sent under the name that the build returned.
            Call HTTP.ResponseBYTE(packageBytes, fileOutName, HTTP.ResponseType.Binary)

        Catch ex As Exception

            ' Any exception not handled above is reported with code 111 and its message.
            Call ResponseErrorXML(ResponseErrorType.Exception, logResponse, logFolder, ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Writes an error document with a root element and an Error child holding TimeStamp,
    ''' ErrorCode, ErrorString and an optional Exception. For example, Wrong_phone_id gives
    ''' ErrorCode 711 and ErrorString "Wrong phone id". When logging is on, the same document is
    ''' saved under acsLogSaveFolder.
    ''' </summary>
    Private Sub ResponseErrorXML(errorCode As ResponseErrorType, acsLogSave As Boolean, acsLogSaveFolder As String, Optional exceptionMessage As String = "")

        Dim xmlDoc As New XmlDocument
        Dim root As XmlElement = xmlDoc.CreateElement("NinjaAutoprov")
        xmlDoc.AppendChild(root)

        Dim errorElement As XmlElement = xmlDoc.CreateElement("Error")
        root.AppendChild(errorElement)

        ' "T" is not a format specifier, so it is copied literally, which gives the ISO-style
        ' local time.
        AppendNode(errorElement, "TimeStamp", Format(Now, "yyyy-MM-ddTHH:mm:ss"))
        ' Passing the enum to a String parameter converts it to its numeric value, not its name.
        AppendNode(errorElement, "ErrorCode", errorCode)
        AppendNode(errorElement, "ErrorString", Replace([Enum].GetName(GetType(ResponseErrorType), errorCode), "_", " "))
        ' The message is escaped because AppendNode assigns InnerXml. Unescaped "<" or "&" would
        ' fail to parse or would add elements.
        If exceptionMessage > "" Then AppendNode(errorElement, "Exception", System.Security.SecurityElement.Escape(exceptionMessage))

        If acsLogSave Then

            Dim fileName As String = String.Format("services_webrequest_response_{0}.xml", Format(Now, "yyyyMMdd_HHmmss"))

            Try

                ' A failure to save the log copy is ignored, so the error reply is still sent.
                xmlDoc.Save(System.IO.Path.Combine(acsLogSaveFolder, fileName))

            Catch ex As Exception

            End Try

        End If

        ' Clear discards anything already buffered. The status is always 200, so clients must read
        ' ErrorCode to detect a failure.
        Response.Clear()
        Response.StatusCode = 200
        Response.Write(xmlDoc.OuterXml)
        Response.Flush()
        ' Close ends the connection after the flush, so nothing else is written to this response.
        Response.Close()

    End Sub

    ''' <summary>
    ''' Adds a child element and sets its content through InnerXml, so callers must pass text that
    ''' is already escaped.
    ''' </summary>
    Private Sub AppendNode(parentNode As XmlElement, nodeName As String, innerXml As String)

        Dim newElement As XmlElement = parentNode.OwnerDocument.CreateElement(nodeName)
        parentNode.AppendChild(newElement)
        newElement.InnerXml = innerXml
        ' IsEmpty = False writes an empty value as a start and end tag pair rather than a
        ' self-closing tag.
        newElement.IsEmpty = False

    End Sub

    ''' <summary>
    ''' Numeric codes for log file kinds.
    ''' </summary>
    Public Enum LogFileType

        NotSet = 0

        License_service_incoming_data = 2301

    End Enum

    ''' <summary>
    ''' Imports a serialized dataset sent in the body. The body is read into a buffer sized to the
    ''' stream length, checked by deserializing it, and the raw bytes are given to ImportData. The
    ''' table, insert and skip counts are reported in the status description. Any exception gives
    ''' status 500 with the HTML-encoded message.
    ''' </summary>
    Private Sub ReceiveData()

        Try

            Dim tablesAffected As Integer
            Dim rowsInserted As Integer
            Dim rowsSkipped As Integer

            Dim input As Stream = Me.Request.InputStream

            ' The upper bound is Length - 1, so the array holds exactly Length bytes.
            Dim binary As Byte() = New Byte((input.Length) - 1) {}

            input.Read(binary, 0, input.Length)

            ' This uses the same encryption flag and key as the V2016 response. A body that cannot
            ' be deserialized throws here, and the Catch returns 500 before ImportData runs.
            Dim deserial_dataset As DataSet = HelpersObnorelPublic.Data.DeserializeDataset(binary, True, "YOUR_DATASET_ENCRYPTION_KEY")

            input.Close()


            ' The raw bytes are passed, not deserial_dataset. The three counters are filled for
            ' the status text.
            Queries.Queries2.ImportExport.ImportData(binary, True, tablesAffected, rowsInserted, rowsSkipped)

            '/ crea una lista contenente gli argomenti in ingresso
            Response.StatusDescription = String.Format("{0} tables affected<br>{1} inserts done.<br>{2} skip errors.", tablesAffected, rowsInserted, rowsSkipped)

        Catch ex As Exception

            ' The message is HTML-encoded before it is written into the 500 response.
            Response.StatusCode = 500
            Response.Write(HttpUtility.HtmlEncode(ex.Message))

        End Try

    End Sub

    ''' <summary>
    ''' Sends a stored file for a phone_id and file_name pair, under that file name. If either is
    ''' missing, nothing is written.
    ''' </summary>
    Private Sub DownloadFile()

        ' QueryString values are already decoded once, so this decodes them a second time. For
        ' example, "%2541" becomes "A".
        Dim phone_id As String = System.Web.HttpUtility.UrlDecode(Request.QueryString.Item("phone_id"))
        Dim file_name As String = System.Web.HttpUtility.UrlDecode(Request.QueryString.Item("file_name"))

        If phone_id > "" And file_name > "" Then

            Dim buffer() As Byte = Queries.Queries2.TEMP.GetFile(phone_id, file_name)

            Call HTTP.ResponseBYTE(buffer, file_name, HTTP.ResponseType.Binary)

        End If

    End Sub

    ''' <summary>
    ''' Imports CRM agents and their SIP credentials from XML. It parses the body, then for each
    ''' InsertAccounts task loads the schemes, groups and accounts and validates each agent. It
    ''' queues group, account and credential rows and writes them in one pass per task. The reply
    ''' always goes through SendResponse, listing exceptions, skips and insert counts.
    ''' </summary>
    Private Sub ImportCRMAccounts()

        Dim importResponse As New XmlAccountsImporter_Response
        importResponse.Exceptions = New List(Of XmlAccountsImporter_Response.Exception)
        importResponse.Skips = New List(Of XmlAccountsImporter_Response.Skip)

        ' The whole body is read as one string before parsing.
        Dim strXML As String = InOut.StreamToString(Request.InputStream)

        Dim err As Exception = Nothing

        ' The body must have the root element "Provisioning". Parse problems come back in err
        ' instead of being thrown.
        Dim xmlTree As XmlAccountsImporter.Tree = Data.XMLtoGeneric(Of XmlAccountsImporter.Tree)(strXML, "Provisioning", err)
        Dim errMsg As String = ""

        ' Walks the InnerException chain and adds one ReadXmlException entry per level, outermost
        ' first.
        While err IsNot Nothing

            errMsg = err.Message

            '/ elimina InnerException
            err = err.InnerException

            importResponse.Exceptions.Add(New XmlAccountsImporter_Response.Exception With {.ExceptionType = XmlAccountsImporter_Response.ExType.ReadXmlException, .ExceptionMessage = errMsg})

        End While

        ' Any parse exception means only the exception list is returned and nothing is written to
        ' the database.
        If importResponse.Exceptions.Count > 0 Then

            SendResponse(Of XmlAccountsImporter_Response)(importResponse)

        Else

            Dim schemes As DataTable
            Dim groups As DataTable
            Dim accounts As DataTable
            Dim account_credentials As DataTable

            For Each task As XmlAccountsImporter.Tree.Task In xmlTree.Tasks

                ' Tasks of any other type are ignored.
                If task.Type = XmlAccountsImporter.Enums.TaskType.InsertAccounts Then

                    '/ Ottieni dal database schemes -> groups -> accounts
                    schemes = SQL2.SELECT_FROM_TABLE("ninja_schemes")
                    ' The tables are reloaded for each task, so a later task sees the rows saved
                    ' by an earlier one.
                    groups = SQL2.SELECT_FROM_TABLE("ninja_groups")
                    accounts = SQL2.SELECT_FROM_TABLE("ninja_accounts")
                    account_credentials = SQL2.SELECT_FROM_TABLE("ninja_account_credentials")

                    '/ convert to list
                    Dim dbSchemes As List(Of DB.Scheme) = Data.DataTableToList(Of DB.Scheme)(schemes)
                    Dim dbGroups As List(Of DB.Groups) = Data.DataTableToList(Of DB.Groups)(groups)
                    Dim dbAccounts As List(Of DB.Accounts) = Data.DataTableToList(Of DB.Accounts)(accounts)

                    Dim missingSchemeGUIDs As New ArrayList
                    Dim missingGroupGUIDs As New ArrayList
                    Dim updatedAccountGUIDs As New ArrayList

                    Dim valuesCredentials As New List(Of List(Of SQL2.FieldValue))

                    Dim valuesGroups As New List(Of List(Of SQL2.FieldValue))
                    ' Rows to save are collected in these lists and written only after every agent
                    ' of the task has been checked.
                    Dim valuesAccounts As New List(Of List(Of SQL2.FieldValue))

                    '/ verifica che scheme e group esistano
                    '/ scheme ordina per
                    For Each agent As XmlAccountsImporter.Tree.Task.Agent In (From x In task.Agents Order By x.SchemeGUID Ascending, x.FirstName Ascending).ToList

                        '/ verifica che lo schema esista
                        Dim dbScheme As DB.Scheme = dbSchemes.Find(Function(x) x.GUID = agent.SchemeGUID)

                        ' Agents are processed ordered by SchemeGUID, then FirstName. An agent
                        ' whose scheme is unknown is skipped, and its GUID is recorded once for
                        ' the SchemeNotFound exception.
                        If dbScheme Is Nothing Then
                            If Not missingSchemeGUIDs.Contains(agent.SchemeGUID) Then
                                missingSchemeGUIDs.Add(agent.SchemeGUID)
                            End If
                            Continue For
                        End If

                        '/ aggiungi il gruppo
                        If agent.GroupGUID = "" Then

                            '/ verifica se esiste un gruppo default per lo scheme, altrimenti crealo
                            Dim dbGroup As DB.Groups = dbGroups.Find(Function(x) x.SchemeGUID = agent.SchemeGUID)
                            ' Without a GroupGUID the agent joins the first group of its scheme.
                            ' Only a scheme with no groups gets a new group described as
                            ' "default", and that group is added to dbGroups as well, so later
                            ' agents of that scheme reuse it instead of creating another.
                            If dbGroup Is Nothing Then
                                agent.GroupGUID = HelpersObnorelPublic.Common.NewGUID(32)

                                Dim groupValues As New List(Of SQL2.FieldValue)
                                With groupValues
                                    .Add(New SQL2.FieldValue("GUID", agent.GroupGUID))
                                    .Add(New SQL2.FieldValue("SchemeGUID", agent.SchemeGUID))
                                    .Add(New SQL2.FieldValue("active", 1))
                                    .Add(New SQL2.FieldValue("description", "default"))
                                    .Add(New SQL2.FieldValue("priorPoll", 0))
                                    .Add(New SQL2.FieldValue("pollIndex", -1))
                                    .Add(New SQL2.FieldValue("params", ""))
                                    .Add(New SQL2.FieldValue("Deleted", 0))
                                End With
                                valuesGroups.Add(groupValues)
                                dbGroups.Add(New DB.Groups With {.GUID = agent.GroupGUID, .SchemeGUID = agent.SchemeGUID, .Active = True, .Description = "default", .priorPoll = False, .PollIndex = -1, .Params = "", .Deleted = False})
                            Else
                                agent.GroupGUID = dbGroup.GUID
                            End If

                        Else

                            '/ il gruppo specificato è valido?
                            Dim dbGroup As DB.Groups = dbGroups.Find(Function(x) x.GUID = agent.GroupGUID And x.SchemeGUID = agent.SchemeGUID)

                            ' A given GroupGUID must belong to the agent's own scheme; otherwise
                            ' the agent is skipped and the GUID is recorded once.
                            If dbGroup Is Nothing Then
                                If Not missingGroupGUIDs.Contains(agent.GroupGUID) Then
                                    missingGroupGUIDs.Add(agent.GroupGUID)
                                End If
                                Continue For
                            End If

                        End If

                        '/ valida l'agente

                        If agent.CRMAgentGUID = "" Then
                            ' Each failed length or emptiness check adds its own skip entry.
                            ' Whether the agent is then dropped is decided after all checks, so
                            ' every problem is reported.
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.CRMAgentGUID, .Reason = XmlAccountsImporter_Response.SkipReason.CRMAgentGUID_Empty})
                        End If

                        If agent.CRMAgentGUID.Length > 32 Then
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.CRMAgentGUID, .Reason = XmlAccountsImporter_Response.SkipReason.CRMAgentGUID_ValueTooLong})
                        End If

                        If agent.CRMSecurityToken.Length > 32 Then
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.CRMSecurityToken, .Reason = XmlAccountsImporter_Response.SkipReason.CRMSecurityToken_ValueTooLong})
                        End If

                        If agent.FirstName.Length > 255 Then
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.FirstName, .Reason = XmlAccountsImporter_Response.SkipReason.Firstname_ValueTooLong})
                        End If

                        If agent.LastName.Length > 255 Then
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.LastName, .Reason = XmlAccountsImporter_Response.SkipReason.Lastname_ValueTooLong})
                        End If


                        If agent.IntUsername.Length > 255 Then
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.IntUsername, .Reason = XmlAccountsImporter_Response.SkipReason.IntUsername_ValueTooLong})
                        End If

                        If agent.IntPassword.Length > 255 Then
                            importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = agent.IntPassword, .Reason = XmlAccountsImporter_Response.SkipReason.IntPassword_ValueTooLong})
                        End If

                        '/ credentials
                        For Each credential As XmlAccountsImporter.Tree.Task.Agent.SipAccount In agent.SipAccounts

                            ' The index must be from 0 to 9 inclusive.
                            If credential.Index < 0 Or credential.Index > 9 Then

                                importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = credential.Index, .Reason = XmlAccountsImporter_Response.SkipReason.SipAccountIndex_Value_shoul_be_between_0_and_9})

                            End If

                            If credential.DisplayName.Length > 255 Then
                                importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = credential.DisplayName, .Reason = XmlAccountsImporter_Response.SkipReason.SipAccount_DisplayName_ValueTooLong})
                            End If

                            If credential.Username.Length > 255 Then
                                importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = credential.Username, .Reason = XmlAccountsImporter_Response.SkipReason.SipAccount_Username_ValueTooLong})
                            End If

                            If credential.AuthUsername.Length > 255 Then
                                importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = credential.AuthUsername, .Reason = XmlAccountsImporter_Response.SkipReason.SipAccount_AuthUsername_ValueTooLong})
                            End If

                            If credential.Password.Length > 255 Then
                                importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .SkippedValue = credential.Password, .Reason = XmlAccountsImporter_Response.SkipReason.SipAccount_Password_ValueTooLong})
                            End If

                        Next

                        ' Only a skip entry whose Reason value exceeds 9000 and whose CRMAgentGUID
                        ' matches drops the agent. Which SkipReason members lie above 9000 is set
                        ' by that enum.
                        If importResponse.Skips.Find(Function(x) x.Reason > 9000 And x.CRMAgentGUID = agent.CRMAgentGUID) IsNot Nothing Then
                            Continue For
                        End If

                        Dim agentGUID As String = ""

                        '/ Estrai l'agent GUID
                        Dim dbAccount As DB.Accounts = dbAccounts.Find(Function(x) x.SchemeGUID = agent.SchemeGUID And x.CRMAgentGUID = agent.CRMAgentGUID)
                        ' Accounts are matched on the pair of SchemeGUID and CRMAgentGUID. A new
                        ' pair gets a new 32-character GUID.
                        If dbAccount Is Nothing Then
                            '/ se non trovato crealo
                            agentGUID = HelpersObnorelPublic.Common.NewGUID(32)
                        Else
                            '/ se trovato controlla il timestamp: se più nuovo di quello inviato nella request, allora lo salva (fromValue), altrimenti lo salta
                            If dbAccount.RoboTimeStamp < agent.LastModified Then
                                ' An existing account is overwritten only when its stored
                                ' RoboTimeStamp is older than LastModified, so equal timestamps
                                ' count as a TimeStampSkip. Its GUID is recorded so that its old
                                ' credentials are deleted before the new ones are inserted.
                                agentGUID = dbAccount.GUID
                                '/ elimina eventuali credenziali precedentemente inserite
                                updatedAccountGUIDs.Add(agentGUID)
                            Else
                                '/ skip this
                                importResponse.Skips.Add(New XmlAccountsImporter_Response.Skip With {.CRMAgentGUID = agent.CRMAgentGUID, .Reason = XmlAccountsImporter_Response.SkipReason.TimeStampSkip})
                                Continue For
                            End If
                        End If

                        '/ create display name
                        Dim displayName As String = String.Format("{0} {1}", agent.FirstName, agent.LastName)
                        ' Stores the criteria as an integer, a "|" and the auth value. For
                        ' example, criteria value 2 with auth "x" gives "2|x".
                        Dim pcInfo As String = String.Format("{0}|{1}", CInt(agent.PCProvisioningCriteria), agent.PCProvisioningAuth)

                        Dim accountValues As New List(Of SQL2.FieldValue)
                        With accountValues
                            .Add(New SQL2.FieldValue("GUID", agentGUID))
                            .Add(New SQL2.FieldValue("CRMAgentGUID", agent.CRMAgentGUID))
                            .Add(New SQL2.FieldValue("SchemeGUID", agent.SchemeGUID))
                            .Add(New SQL2.FieldValue("GroupGUID", agent.GroupGUID))
                            ' The Boolean is stored as 1 or 0.
                            .Add(New SQL2.FieldValue("active", IIf(agent.Active, 1, 0)))
                            .Add(New SQL2.FieldValue("description", displayName))
                            .Add(New SQL2.FieldValue("pollIndex", -1))
                            .Add(New SQL2.FieldValue("intUsername", agent.IntUsername))
                            .Add(New SQL2.FieldValue("intPassword", agent.IntPassword))
                            .Add(New SQL2.FieldValue("pcInfo", pcInfo))
                            .Add(New SQL2.FieldValue("CostUnit", agent.CostUnit))
                            .Add(New SQL2.FieldValue("CRMSecurityToken", agent.CRMSecurityToken))
                            .Add(New SQL2.FieldValue("deleted", 0))
                        End With

                        ' Queued rows cover both new accounts and accounts that pass the timestamp
                        ' check.
                        valuesAccounts.Add(accountValues)

                        '/ credenziali
                        For Each credential As XmlAccountsImporter.Tree.Task.Agent.SipAccount In agent.SipAccounts

                            Dim credentialValues As New List(Of SQL2.FieldValue)
                            With credentialValues
                                ' Each credential gets a new GUID and is linked to the account
                                ' through agentGUID, the same value used in the account row.
                                .Add(New SQL2.FieldValue("GUID", HelpersObnorelPublic.Common.NewGUID(32)))
                                .Add(New SQL2.FieldValue("AccountGUID", agentGUID))
                                .Add(New SQL2.FieldValue("CredentialsIndex", credential.Index))
                                .Add(New SQL2.FieldValue("DisplayName", credential.DisplayName))
                                .Add(New SQL2.FieldValue("Username", credential.Username))
                                .Add(New SQL2.FieldValue("AuthUsername", credential.AuthUsername))
                                .Add(New SQL2.FieldValue("Password", credential.Password))
                            End With

                            valuesCredentials.Add(credentialValues)

                        Next

                    Next

                    '/ queries

                    SQL2.DELETE_FROM_TABLE("ninja_account_credentials", updatedAccountGUIDs, "AccountGUID")

                    ' Old credentials of updated accounts are deleted first. Groups are saved
                    ' before the accounts that reference them, and credentials after the accounts.
                    ' The importResponse counters receive the counts.
                    SQL2.SaveMultiRows("ninja_groups", valuesGroups, "GUID", GetType(String), importResponse.CountInsertsGroups)

                    SQL2.UpdateMultiRows("ninja_accounts", valuesAccounts, "GUID", GetType(String), importResponse.CountInsertsAccounts)

                    SQL2.SaveMultiRows("ninja_account_credentials", valuesCredentials, "GUID", GetType(String), importResponse.CountInsertsAccountCredentials)

                    '/ costruisci la risposta

                    If missingSchemeGUIDs.Count > 0 Then
                        ' Missing schemes and groups are reported per task as exceptions that list
                        ' the GUIDs, added after the rows are saved.
                        importResponse.Exceptions.Add(New XmlAccountsImporter_Response.Exception With {.ExceptionType = XmlAccountsImporter_Response.ExType.SchemeNotFound, .ExceptionMessage = "Following schemes could not be found:", .GUIDs = missingSchemeGUIDs.Cast(Of String).ToList})
                    End If

                    If missingGroupGUIDs.Count > 0 Then
                        importResponse.Exceptions.Add(New XmlAccountsImporter_Response.Exception With {.ExceptionType = XmlAccountsImporter_Response.ExType.GroupNotFound, .ExceptionMessage = "Following groups could not be found:", .GUIDs = missingGroupGUIDs.Cast(Of String).ToList})
                    End If
                End If

            Next

            ' After the last task, one response covers all of them.
            SendResponse(Of XmlAccountsImporter_Response)(importResponse)

        End If

    End Sub

    ''' <summary>
    ''' Serializes the object to XML and sends it as response.xml with text/xml content. The bytes
    ''' are encoded in UTF-8 to match the declared encoding.
    ''' </summary>
    Private Sub SendResponse(Of T As {New})(resp As T)

        '/ crea xml
        Dim xmlDoc As XmlDocument = Data.GenericToXML(Of T)(resp, "")

        '/ invia file
        Dim fileBytes() As Byte = InOut.StringToByteArray(xmlDoc.OuterXml, System.Text.Encoding.UTF8)
        HTTP.ResponseBYTE(fileBytes, "response.xml", HTTP.ResponseType.text_xml, System.Text.Encoding.UTF8)

    End Sub

    ''' <summary>
    ''' Imports accounts from the older XML format into one existing scheme and group. It checks the
    ''' required tables and settings, optionally clears the group's accounts and passes the Account,
    ''' PcInfo and Credentials tables to ImportAccounts. The status description reports the insert
    ''' count. A failed check ends the request with no output; an exception gives status 500.
    ''' </summary>
    Private Sub ImportAccounts()

        Try

            Dim input As New DataSet
            Dim reader As New XmlTextReader(Me.Request.InputStream)

            ' ReadXml infers the tables from the nested elements. An empty document yields no
            ' tables, and the request ends with no output.
            input.ReadXml(reader)
            reader.Close()

            If input Is Nothing OrElse input.Tables.Count = 0 Then Exit Sub

            Const TABLE_AccountsImport As String = "AccountsImport"
            Const TABLE_Accounts As String = "Accounts"
            Const TABLE_Account As String = "Account"
            Const TABLE_PcInfo As String = "PcInfo"
            Const TABLE_Credentials As String = "Credentials"

            ' The collection indexer returns Nothing for a table name that is not present. PcInfo
            ' and Credentials are not checked, so they may be missing.
            Dim dtAccountsImport As DataTable = input.Tables(TABLE_AccountsImport)
            Dim dtAccounts As DataTable = input.Tables(TABLE_Accounts)
            Dim dtAccount As DataTable = input.Tables(TABLE_Account)
            Dim dtPcInfo As DataTable = input.Tables(TABLE_PcInfo)
            Dim dtCredentials As DataTable = input.Tables(TABLE_Credentials)

            ' AccountsImport, Accounts and Account must each exist and hold at least one row.
            If dtAccountsImport Is Nothing OrElse dtAccountsImport.Rows.Count = 0 Then Exit Sub
            If dtAccounts Is Nothing OrElse dtAccounts.Rows.Count = 0 Then Exit Sub
            If dtAccount Is Nothing OrElse dtAccount.Rows.Count = 0 Then Exit Sub

            '/ parametri ayni preset
            '/ 1. SchemeGUID
            '/ 2. GroupGUID
            '/ 3. RemoveExistingAccounts

            If Not dtAccountsImport.Columns.Contains("SchemeGUID") Then Exit Sub
            ' AccountsImport must carry all three settings as columns.
            If Not dtAccountsImport.Columns.Contains("GroupGUID") Then Exit Sub
            If Not dtAccountsImport.Columns.Contains("RemoveExistingAccounts") Then Exit Sub

            ' Only the first AccountsImport row is used.
            Dim schemeGUID As String = dtAccountsImport.Rows(0).Item("SchemeGUID")
            Dim groupGUID As String = dtAccountsImport.Rows(0).Item("GroupGUID")
            Dim strRemoveExistingAccounts As String = dtAccountsImport.Rows(0).Item("RemoveExistingAccounts")
            ' True only for a numeric value equal to 1, such as "1" or "1.0". "true" is not
            ' numeric and gives False.
            Dim removeExistingAccounts As Boolean = IsNumeric(strRemoveExistingAccounts) AndAlso strRemoveExistingAccounts = 1

            ' Both GUIDs must be exactly 32 characters long.
            If schemeGUID = "" OrElse schemeGUID.Length <> 32 Then Exit Sub
            If groupGUID = "" OrElse groupGUID.Length <> 32 Then Exit Sub

            '/ check if schemeGUID and groupGUID exists
            If Not Queries2.ImportAccounts.GroupExists(schemeGUID, groupGUID) Then Exit Sub

            '/ rimuove eventuali account esistenti senza modificare/cancellare il gruppo
            If removeExistingAccounts Then
                ' Existing accounts of the group are removed before the import, so the imported
                ' set replaces them.
                Queries2.ImportAccounts.RemoveExistingAccounts(groupGUID)
            End If

            Dim rowsAffected As Integer = 0

            ' rowsAffected receives the number of rows inserted.
            Queries2.ImportAccounts.ImportAccounts(rowsAffected, schemeGUID, groupGUID, dtAccount, dtPcInfo, dtCredentials)

            '/ crea una lista contenente gli argomenti in ingresso
            Response.StatusDescription = String.Format("{0} inserts done.", rowsAffected)

        Catch ex As Exception

            ' The message is HTML-encoded before it is written into the 500 response.
            Response.StatusCode = 500
            Response.Write(HttpUtility.HtmlEncode(ex.Message))

        End Try

    End Sub

#Region "classes"

    ''' <summary>
    ''' A name/value pair held as two strings; the constructor sets both.
    ''' </summary>
    Private Structure IncomingData

        Public Name As String
        Public Value As String

        Public Sub New(dataName As String, dataValue As String)
            Name = dataName
            Value = dataValue
        End Sub

    End Structure

    ''' <summary>
    ''' Codes written as ErrorCode by ResponseErrorXML. The member name, with each underscore
    ''' replaced by a space, becomes the ErrorString, so renaming a member changes the text that
    ''' clients receive.
    ''' </summary>
    Friend Enum ResponseErrorType

        Not_set = 0

        '/ Generic
        Exception = 111

        '/ Access denied
        Service_is_not_available = 404
        You_are_not_allowed_to_use_this_service = 505

        '/ Empty strings
        Empty_input_stream = 611
        Empty_scheme_guid = 697
        Empty_license_key = 701
        Empty_phone_id = 703

        '/ Licensing
        LicenseKeyNotFount = 705
        ProfileNotFound = 707
        ProfileExpired = 709

        Wrong_phone_id = 711

        '/ Parsing whitelist
        Parsing_white_list = 721

        '/ buffers empty
        APR_buffer_is_empty = 801
        Error_while_compiling_brand = 811
        Software_buffer_is_empty = 821

        '/ Can Not Read The Configuration DataReadConfiguration
        Can_not_read_the_configuration_data = 901

    End Enum

#End Region

End Class
