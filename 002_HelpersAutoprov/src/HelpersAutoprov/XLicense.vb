' Reads, checks, converts and writes an encrypted XML license file and the in-memory model built
' from it. ReadLicenseFile decrypts the file and parses it into a DataSet. ReadLicense copies that
' DataSet's tables into scalar values and into lists of brands, primary servers, params, modules,
' licensing settings and dalmeTro entries; an older one-row-per-variable layout is first rewritten
' on disk by ConvertLicense. The Lic constructor drives the read, normalizes URLs and decides
' validity and demo status. Writing goes the other way: BuildLicenseStringBlock turns the same
' values into encrypted XML, and SaveLicense or RewriteLicense store it, so element and attribute
' names must match on both sides.
Imports System.DirectoryServices
Imports HelpersAutoprov.XLicense.Enums
Imports HelpersObnorelPublic.XML
Imports HelpersObnorelPublic.XML.XmlBuilder


#Region "common"

Namespace HelpersAutoprov
''' <summary>
''' Holds only shared methods and nested model types and keeps no shared fields, so all state lives
''' in the objects and ByRef variables passed in.
''' </summary>
Public Class XLicense

#Region "Enums"

    ''' <summary>
    ''' Its members are imported at the top of the file, so the code refers to LicError, Modules and
    ''' ServerType without qualification.
    ''' </summary>
    Public Class Enums
        'err codes
        Public Enum LicError
            NotSet = 0
            cannot_write_licence_file = 1
            cannot_read_licence_file = 2
            licence_file_is_empty = 3
            error_reading_xml_to_dataset = 4
            wrong_licence_file = 5
            cpu_id_does_not_match = 6
            licence_expired = 7
            expected_CPU_ID = 8
            expected_HOLDER_CPU_ID = 9
            expected_SALT_KEY = 10
            expected_SIMULTANEOUS_POLLS = 11
            expected_POLL_TIMER = 12
            expected_BRAND_ID = 13
            expected_BRAND_NAME = 14
            expected_AUTOPROV_URL = 15
            expected_SETUP_DOWNLOAD_URL = 16
        End Enum

        ''' <summary>
        ''' LicModule maps a name to a member case-insensitively. The file stores the module name,
        ''' not this number, so these values only matter in memory.
        ''' </summary>
        Public Enum Modules
            NotSet = 0
            Contacts = 1
            ACS_Provisioning = 6
        End Enum

        ''' <summary>
        ''' BuildLicenseStringBlock writes this as its integer value and ReadLicense reads the
        ''' stored value back, so the numbers must not change while existing files are in use.
        ''' </summary>
        Public Enum ServerType
            Primary = 0
            Fallback = 1
        End Enum

    End Class

#End Region

#Region "Classes"

    ''' <summary>
    ''' Settings for a periodic online check of the master license. ReadLicense repeats these field
    ''' defaults as fallbacks for missing attribute columns, so a change here must be made there
    ''' too.
    ''' </summary>
    Public Class LicMasterLicenseOnlineCheck
        'ENABLED, TIMER_MINUTES, URL, MAX_FAILURES_ENABLED, FAILURES_COUNTER
        Public Enabled As Boolean = True
        Public TimerMinutes As Integer = 30
        Public URL As String = "https://licensing-host.example/NinjaAutoprov/services.aspx?check_master_license"
        Public MaxFailuresEnabled As Integer = 20
        ''' <summary>
        ''' Stored as failures_counter in the file, so a count survives a rewrite of the license.
        ''' </summary>
        Public FailuresCounter As Integer = 0

        Public Sub New()

        End Sub

        Public Sub New(ByVal _enabled As Boolean, _timerMinutes As Integer, _URL As String, _maxFailuresEnabled As Integer, _failuresCounter As Integer)
            Enabled = _enabled
            TimerMinutes = _timerMinutes
            URL = _URL
            MaxFailuresEnabled = _maxFailuresEnabled
            FailuresCounter = _failuresCounter
        End Sub
    End Class

    ''' <summary>
    ''' One brand entry. After ReadLicense reaches its brand step the list always has at least one
    ''' entry.
    ''' </summary>
    Public Class LicBrand
        Public Enabled As Boolean
        Public BrandID As Integer
        Public BrandName As String
        Public TemplateURL As String

        Public Sub New(ByVal _enabled As Boolean, _brandID As Integer, _brandName As String, _templateURL As String)
            Enabled = _enabled
            BrandID = _brandID
            BrandName = _brandName
            TemplateURL = _templateURL
        End Sub
    End Class

    Public Class LicPrimaryServer
        Public Enabled As Boolean = False
        Public ServerGUID As String = ""
        Public AutoprovURL As String = ""
        Public Description As String = ""

        Public Sub New()

        End Sub

        Public Sub New(ByVal _enabled As Boolean, _serverGUID As String, _autoprovURL As String, _description As String)
            Enabled = _enabled
            ServerGUID = _serverGUID
            AutoprovURL = _autoprovURL
            Description = _description
            If AutoprovURL > "" Then
                If Not AutoprovURL.StartsWith("http") Then
                    AutoprovURL = AutoprovURL.Insert(0, "http://")
                End If
                If Not AutoprovURL.EndsWith("/") Then
                    AutoprovURL &= "/"
                End If
            End If
        End Sub
    End Class

    Public Class LicParam
        Public Name As String
        Public Type As Params.Parameter
        Public Value As String

        ''' <summary>
        ''' Type is found by comparing the name, ignoring case, with Params.GetParamString of every
        ''' Params.Parameter value. When several match, the last one wins. When none matches or the
        ''' name is empty, Type keeps the enum's default value, which GetParamValue then matches for
        ''' that value only.
        ''' </summary>
        Public Sub New(ByVal _name As String, _value As String)
            Name = _name
            Value = _value
            If Name > "" Then
                For Each paramType As Params.Parameter In [Enum].GetValues(GetType(Params.Parameter))
                    If Name.ToLower = Params.GetParamString(paramType, False).ToLower Then
                        Type = paramType
                    End If
                Next
            End If
        End Sub
    End Class

    Public Class LicModule
        Public Name As String
        Public Type As Modules = Modules.NotSet
        Public Enabled As Boolean

        ''' <summary>
        ''' Only 'contacts' and 'acs_provisioning', in any case, are recognized. Any other name
        ''' leaves Type as NotSet, so ModuleIsenabled cannot find it by a real module type.
        ''' </summary>
        Public Sub New(ByVal _name As String, _enabled As Boolean)
            Name = _name
            Enabled = _enabled

            If Name > "" Then
                Select Case Name.ToLower
                    Case "contacts"
                        Type = Modules.Contacts
                    Case "acs_provisioning"
                        Type = Modules.ACS_Provisioning
                End Select
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Licensing request settings. ReadLicense builds this through the list constructor, and the
    ''' string constructor serves callers holding the IPs as one string.
    ''' </summary>
    Public Class LicLicensing
        Public Enabled As Boolean = False
        Public UseInternRequest As Boolean = False
        Public RequestURL As String = ""
        Public RequestRemoteIPs As List(Of String) = New List(Of String)
        Public TrialDays As Integer = 7

        Public Sub New()

        End Sub

        Public Sub New(ByVal _enabled As Boolean, _useInternRequest As Boolean, _requestURL As String, _requestRemoteIPs As String, _trialDays As Integer)
            Enabled = _enabled
            UseInternRequest = _useInternRequest
            RequestURL = _requestURL
            For Each requestRemoteIP In Split(_requestRemoteIPs, ";")
                If requestRemoteIP > "" Then
                    RequestRemoteIPs.Add(requestRemoteIP)
                End If
            Next
            TrialDays = _trialDays
            If RequestURL > "" Then
                If Not RequestURL.StartsWith("https://") Then
                    RequestURL = RequestURL.Insert(0, "https://")
                End If
            End If
        End Sub

        ''' <summary>
        ''' List form used by ReadLicense. The given list instance is kept as is, Nothing becomes a
        ''' new empty list, and RequestURL gets no https prefix.
        ''' </summary>
        Public Sub New(ByVal _enabled As Boolean, _useInternRequest As Boolean, _requestURL As String, _requestRemoteIPs As List(Of String), _trialDays As Integer)
            Enabled = _enabled
            UseInternRequest = _useInternRequest
            RequestURL = _requestURL
            RequestRemoteIPs = _requestRemoteIPs
            If RequestRemoteIPs Is Nothing Then
                RequestRemoteIPs = New List(Of String)
            End If
            TrialDays = _trialDays
        End Sub
    End Class

    ''' <summary>
    ''' ReadLicense keeps only entries whose SchemeGUID is not empty, and BuildLicenseStringBlock
    ''' writes them back as elements with schemeGUID and description attributes.
    ''' </summary>
    Public Class LicDalmetro
        Public SchemeGUID As String
        Public Description As String

        Public Sub New(ByVal _schemeGUID As String, _description As String)
            SchemeGUID = _schemeGUID
            Description = _description
        End Sub
    End Class

    ''' <summary>
    ''' In-memory license. The parameterless constructor only sets defaults. The other one reads a
    ''' file through ReadLicense, then computes isValidLicence and isDemoLicense from what was read.
    ''' </summary>
    Public Class Lic
        'public stuff
        Public forceIsDemo As Boolean
        Public enableBranding As Boolean
        Public enableSignSoftware As Boolean
        Public allowDisablePolling As Boolean
        Public enableXWCGEchos As Boolean
        Public licenseDate As DateTime
        Public isDemoLicense As Boolean
        Public isValidLicence As Boolean
        Public customerGUID As String
        Public cpuID As String
        Public holderCpuID As String
        Public saltKey As String
        Public serverType As ServerType
        Public serverGUID As String
        Public enableFallback As Boolean
        Public seats As Integer
        Public activatePollTimer As Boolean
        Public pollTimer As Integer
        Public autoprovURL As String
        Public fallbackAutoprovURL As String
        Public fallbackDescription As String
        Public fallbackServerGUID As String
        Public AppendIsDemoToPollFetchURL As Boolean
        ''' <summary>
        ''' The lists are created here and filled in place by ReadLicense, which clears them first.
        ''' MasterLicenseOnlineCheck is always replaced by ReadLicense, but Licensing is replaced
        ''' only when the file has a licensing table with rows.
        ''' </summary>
        Public MasterLicenseOnlineCheck As New LicMasterLicenseOnlineCheck
        Public Brands As New List(Of LicBrand)
        Public PrimaryServers As New List(Of LicPrimaryServer)
        Public Params As New List(Of LicParam)
        Public Modules As New List(Of LicModule)
        Public Licensing As New LicLicensing
        Public dalmeTro As New List(Of LicDalmetro)
        ''' <summary>
        ''' Stays NotSet unless reading failed. The validity rules check it first.
        ''' </summary>
        Public Err As Enums.LicError

        ''' <summary>
        ''' Defaults only: no file is read, so the object stays a demo, invalid license.
        ''' </summary>
        Public Sub New()
            forceIsDemo = False
            enableBranding = False
            allowDisablePolling = False
            enableXWCGEchos = False
            licenseDate = New DateTime(1899, 12, 31)
            isDemoLicense = True
            isValidLicence = False
            cpuID = ""
            holderCpuID = ""
            saltKey = "1234567890"
            serverType = Enums.ServerType.Primary
            serverGUID = ""
            enableFallback = False
            seats = 0
            activatePollTimer = True
            AppendIsDemoToPollFetchURL = True
            pollTimer = 10
            ' Takes the URL from Common.GetAutoprovURL, unlike the reading constructor, which
            ' starts from a localhost URL and calls GetAutoprovURL only when the file leaves the
            ' URL empty.
            autoprovURL = Common.GetAutoprovURL(Common.GetAutoprovUrlCaller.NinjaAutoprovEditor)
            fallbackAutoprovURL = ""

            Err = LicError.NotSet
        End Sub

        ''' <summary>
        ''' checkHolderCpuID adds a check of the holder CPU id. enableUpdateLic is passed to
        ''' ReadLicense, which then rewrites the file with this machine's CPU ids.
        ''' </summary>
        Public Sub New(ByVal enableUpdateLic As Boolean, checkHolderCpuID As Boolean, Optional ByVal licenceFilePath As String = "")
            ' Defaults are set before reading because ReadLicense only overwrites a value whose
            ' column exists in the file, and it may stop early on an error and leave everything as
            ' set here.
            forceIsDemo = False
            enableBranding = False
            allowDisablePolling = False
            enableXWCGEchos = False
            licenseDate = New DateTime(1899, 12, 31)
            isDemoLicense = True
            isValidLicence = False
            customerGUID = ""
            cpuID = ""
            holderCpuID = ""
            saltKey = ""
            serverType = Enums.ServerType.Primary
            serverGUID = ""
            enableFallback = False
            seats = 0
            activatePollTimer = True
            pollTimer = 10
            autoprovURL = String.Format("http://{0}/NinjaAutoprov/", "localhost")
            fallbackAutoprovURL = ""
            AppendIsDemoToPollFetchURL = True
            Err = LicError.NotSet

            If licenceFilePath = "" Then
                ' Default path when none is given. RewriteLicense always writes to this same path.
                licenceFilePath = IO.Path.Combine("C:/NinjaAutoprovAppData/", "licence.lic")
            End If

            ' The fields are passed ByRef, so ReadLicense writes straight into this object and
            ' refills its list instances in place.
            XLicense.ReadLicense(licenceFilePath, enableUpdateLic, forceIsDemo, enableBranding, enableSignSoftware, enableXWCGEchos, licenseDate, customerGUID, cpuID, _
                                 holderCpuID, saltKey, serverType, serverGUID, enableFallback, seats, allowDisablePolling, activatePollTimer, _
                                 pollTimer, autoprovURL, fallbackAutoprovURL, fallbackDescription, fallbackServerGUID, AppendIsDemoToPollFetchURL, MasterLicenseOnlineCheck, _
                                 Brands, PrimaryServers, Params, Modules, Licensing, dalmeTro, Err)

            ' A URL left empty by the file falls back to Common.GetAutoprovURL. The prefix and
            ' trailing-slash rules below then apply to whatever value results.
            If autoprovURL = "" Then
                autoprovURL = Common.GetAutoprovURL(Common.GetAutoprovUrlCaller.NinjaAutoprovEditor)
            End If

            ' The 'http' prefix test also accepts 'https', so secure URLs are not changed.
            If Not autoprovURL.StartsWith("http") Then
                autoprovURL = autoprovURL.Insert(0, "http://")
            End If

            If Not autoprovURL.EndsWith("/") Then
                autoprovURL &= "/"
            End If

            ' The fallback URL is normalized only when present. An empty value means no fallback
            ' URL and stays empty.
            If fallbackAutoprovURL > "" Then
                If Not fallbackAutoprovURL.StartsWith("http") Then
                    fallbackAutoprovURL = fallbackAutoprovURL.Insert(0, "http://")
                End If

                If Not fallbackAutoprovURL.EndsWith("/") Then
                    fallbackAutoprovURL &= "/"
                End If
            End If

            ' LicPrimaryServer's constructor already applied these rules. Applying them again
            ' leaves an already normalized URL unchanged.
            For Each brand In PrimaryServers
                If brand.AutoprovURL > "" Then
                    If Not brand.AutoprovURL.StartsWith("http") Then
                        brand.AutoprovURL = brand.AutoprovURL.Insert(0, "http://")
                    End If

                    If Not brand.AutoprovURL.EndsWith("/") Then
                        brand.AutoprovURL &= "/"
                    End If
                End If
            Next

            ' ReadLicense always adds a brand once it reaches its brand step, so this built-in
            ' default only applies when reading exited early on an error.
            If Brands.Count = 0 Then
                Brands.Add(New XLicense.LicBrand(True, 20, "NinjaE", "http://files.vendor.example/ninja/Enterprise/NinjaEnt.exe"))
            End If

            ' Disabling polling is only allowed while the poll timer is active.
            If Not activatePollTimer Then
                allowDisablePolling = False
            End If

            ' Validity starts as granted and each rule below can only revoke it. The first
            ' matching branch decides, so the order only affects which rule fires, not the
            ' outcome.
            isValidLicence = True
            isDemoLicense = False

            If Err <> LicError.NotSet Then
                isValidLicence = False
                isDemoLicense = True
            ElseIf forceIsDemo Then
                isValidLicence = False
                isDemoLicense = True
            ElseIf cpuID = "" Or seats < 0 Or pollTimer < 0 Then
                isValidLicence = False
                isDemoLicense = True
            ElseIf licenseDate < AutoprovConsts.Intern.Application.CompilationDate.AddYears(-1) Then
                isValidLicence = False
                isDemoLicense = True
            ElseIf checkHolderCpuID Then
                If holderCpuID = "" Then
                    isValidLicence = False
                    isDemoLicense = True
                ElseIf Not Common.IsValidCpuId(cpuID, holderCpuID) Then
                    isValidLicence = False
                    isDemoLicense = True
                End If
            End If
            ' Branding is kept only for a valid, non-demo license, whatever the file says.
            If isDemoLicense Or Not isValidLicence Then
                enableBranding = False
            End If
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Loads the file text, decrypts it and parses it into a DataSet. On failure it sets err and
    ''' returns Nothing. On success err keeps the value the caller passed in.
    ''' </summary>
    Public Shared Function ReadLicenseFile(ByRef err As LicError, ByVal licenseFilePath As String) As DataSet
        Dim licString As String = ""
        ' The path is first resolved by Common.System_GetFilePath. FileToString returns the
        ' content and fills licString when reading has a problem.
        Dim licBlock As String = HelpersObnorelPublic.InOut.FileToString(licString, Common.System_GetFilePath(licenseFilePath))

        ' A non-empty licString after the call is treated as a read failure, even if some content
        ' came back.
        If licString > "" Then
            err = LicError.cannot_read_licence_file
            Return Nothing
        End If

        If licBlock = "" Then
            err = LicError.licence_file_is_empty
            Return Nothing
        End If

        licBlock = HelpersNinjaTools.DecryptString(licBlock, "")
        ' Drops every character before the first '<' so parsing starts at markup. Text without any
        ' '<' ends up as an empty string.
        While licBlock > "" AndAlso Not licBlock.StartsWith("<")
            licBlock = licBlock.Substring(1)
        End While

        Dim licenceDS As New DataSet
        Try
            Dim ByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(licBlock)
            Dim MemStream As New System.IO.MemoryStream()

            MemStream.Write(ByteArray, 0, ByteArray.Length)

            MemStream.Position = 0
            Dim readerSettings As New System.Xml.XmlReaderSettings()
            ' DTDs are ignored and no resolver is set, so the reader fetches no external entities
            ' while parsing.
            readerSettings.DtdProcessing = System.Xml.DtdProcessing.Ignore
            readerSettings.XmlResolver = Nothing
            Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(MemStream, readerSettings)
                ' ReadXml infers the tables from the XML. The element holding the scalar values
                ' becomes table 'license' with one column per value, and elements that carry
                ' attributes, such as brand or param, become tables whose columns are the
                ' attribute names.
                licenceDS.ReadXml(reader)
            End Using

            MemStream.Dispose()
            MemStream.Close()
        Catch ex As Exception
            err = LicError.error_reading_xml_to_dataset
            Return Nothing
        End Try

        Return licenceDS
    End Function

    ''' <summary>
    ''' Fills every ByRef output from the license file. Scalars are copied from row 0 of table
    ''' 'license' only where the column exists, so callers must preset defaults. Lists are cleared
    ''' and refilled. On a read or format error it sets err and returns before touching the lists.
    ''' </summary>
    Public Shared Sub ReadLicense(ByVal licenseFilePath As String, ByVal enableUpdateLic As Boolean, _
                                  ByRef forceIsDemo As Boolean, ByRef enableBranding As Boolean, ByRef enableSignSoftware As Boolean, ByRef enableXWCGEchos As Boolean, _
                                  ByRef licenseDate As DateTime, ByRef customerGUID As String, ByRef cpuID As String, _
                                  ByRef holderCpuID As String, ByRef saltKey As String, ByRef serverType As ServerType, _
                                  ByRef serverGUID As String, ByRef enableFallback As Boolean, ByRef seats As Integer, _
                                  ByRef allowDisablePolling As Boolean, ByRef activatePollTimer As Boolean, ByRef pollTimer As Integer, _
                                  ByRef autoprovURL As String, ByRef fallbackAutoprovURL As String, ByRef fallbackDescription As String, _
                                  ByRef fallbackServerGUID As String, ByRef AppendIsDemoToPollFetchURL As Boolean, _
                                  ByRef MasterLicenseOnlineCheck As LicMasterLicenseOnlineCheck, _
                                  ByRef Brands As List(Of XLicense.LicBrand), ByRef primaryServers As List(Of XLicense.LicPrimaryServer), ByRef params As List(Of XLicense.LicParam), ByRef modules As List(Of XLicense.LicModule), ByRef licensing As LicLicensing, ByRef dalmeTro As List(Of LicDalmetro), ByRef err As Enums.LicError)

        Dim licenceDS As DataSet = ReadLicenseFile(err, licenseFilePath)
        If licenceDS Is Nothing Then
            ' Any more specific code that ReadLicenseFile set is replaced here by
            ' cannot_read_licence_file.
            err = LicError.cannot_read_licence_file
            Exit Sub
        End If

        'check if ninja licence
        If licenceDS.DataSetName = "NinjaAutoprovLicence" Then
            ConvertLicense(licenceDS, licenseFilePath)
            licenceDS = ReadLicenseFile(err, licenseFilePath)
        End If

        ' A file without a 'license' table, or with no row in it, is rejected as
        ' wrong_licence_file.
        If Not licenceDS.Tables.Contains("license") Then
            err = LicError.wrong_licence_file
            Exit Sub
        End If

        Dim dt As DataTable = licenceDS.Tables("license")

        If dt.Rows.Count = 0 Then
            err = LicError.wrong_licence_file
            Exit Sub
        End If

        ' Each SetValue looks up the column named after the LicVars member. A missing column
        ' leaves the preset value. Stored '1'/'0' text is converted back to Boolean when
        ' SetValue's Object argument is copied back into the typed variable.
        SetValue(forceIsDemo, dt, AutoprovConsts.Intern.LicVars.force_is_demo)
        SetValue(enableBranding, dt, AutoprovConsts.Intern.LicVars.enable_branding)
        SetValue(enableSignSoftware, dt, AutoprovConsts.Intern.LicVars.enable_sign_software)
        SetValue(enableXWCGEchos, dt, AutoprovConsts.Intern.LicVars.enable_xwcg_echos)
        SetValue(licenseDate, dt, AutoprovConsts.Intern.LicVars.license_date)
        SetValue(customerGUID, dt, AutoprovConsts.Intern.LicVars.customer_guid)
        SetValue(cpuID, dt, AutoprovConsts.Intern.LicVars.cpu_id)
        SetValue(holderCpuID, dt, AutoprovConsts.Intern.LicVars.holder_cpu_id)
        SetValue(saltKey, dt, AutoprovConsts.Intern.LicVars.salt_key)
        SetValue(serverType, dt, AutoprovConsts.Intern.LicVars.server_type)
        SetValue(serverGUID, dt, AutoprovConsts.Intern.LicVars.server_guid)
        SetValue(enableFallback, dt, AutoprovConsts.Intern.LicVars.enable_fallback)
        SetValue(enableFallback, dt, AutoprovConsts.Intern.LicVars.enable_fallback)
        SetValue(seats, dt, AutoprovConsts.Intern.LicVars.seats)
        SetValue(allowDisablePolling, dt, AutoprovConsts.Intern.LicVars.allow_disable_polling)
        SetValue(activatePollTimer, dt, AutoprovConsts.Intern.LicVars.activate_poll_timer)
        SetValue(pollTimer, dt, AutoprovConsts.Intern.LicVars.poll_timer)
        SetValue(autoprovURL, dt, AutoprovConsts.Intern.LicVars.autoprov_url)
        SetValue(fallbackAutoprovURL, dt, AutoprovConsts.Intern.LicVars.fallback_autoprov_url)
        SetValue(fallbackDescription, dt, AutoprovConsts.Intern.LicVars.fallback_description)
        SetValue(fallbackServerGUID, dt, AutoprovConsts.Intern.LicVars.fallback_server_guid)
        SetValue(AppendIsDemoToPollFetchURL, dt, AutoprovConsts.Intern.LicVars.append_is_demo_to_poll_fetch_url)

        ' Reset to defaults first, so a file without this table never keeps a check object from an
        ' earlier read.
        MasterLicenseOnlineCheck = New LicMasterLicenseOnlineCheck
        If licenceDS.Tables.Contains("master_license_online_check") Then
            Dim dtMasterLicenseOnlineCheck As DataTable = licenceDS.Tables("master_license_online_check")

            ' Only row 0 is read. Each missing attribute column keeps the default declared just
            ' below, and those match LicMasterLicenseOnlineCheck's field defaults.
            If dtMasterLicenseOnlineCheck.Rows.Count > 0 Then
                Dim enabled = True
                Dim timer = 30
                Dim URL = "https://licensing-host.example/NinjaAutoprov/services.aspx?check_master_license"
                Dim maxFailuresEnabled = 20
                Dim failuresCounter = 0

                If dtMasterLicenseOnlineCheck.Columns.Contains("enabled") Then
                    enabled = CBool(dtMasterLicenseOnlineCheck.Rows(0)("enabled"))
                End If
                If dtMasterLicenseOnlineCheck.Columns.Contains("timer") Then
                    timer = CInt(dtMasterLicenseOnlineCheck.Rows(0)("timer"))
                End If
                If dtMasterLicenseOnlineCheck.Columns.Contains("url") Then
                    URL = CStr(dtMasterLicenseOnlineCheck.Rows(0)("url"))
                End If
                If dtMasterLicenseOnlineCheck.Columns.Contains("max_failures_enabled") Then
                    maxFailuresEnabled = CInt(dtMasterLicenseOnlineCheck.Rows(0)("max_failures_enabled"))
                End If
                If dtMasterLicenseOnlineCheck.Columns.Contains("failures_counter") Then
                    failuresCounter = CInt(dtMasterLicenseOnlineCheck.Rows(0)("failures_counter"))
                End If

                MasterLicenseOnlineCheck = New LicMasterLicenseOnlineCheck(enabled, timer, URL, maxFailuresEnabled, failuresCounter)
            End If
        End If

        ' Cleared before filling, so reading into the same Lic twice does not duplicate entries.
        Brands.Clear()

        If licenceDS.Tables.Contains("brand") Then
            Dim dtBrand As DataTable = licenceDS.Tables("brand")
            ' All four attribute columns must be present, or the whole brand table is ignored and
            ' the single-brand fallback below applies.
            If dtBrand.Columns.Contains("enabled") And dtBrand.Columns.Contains("brand_id") And dtBrand.Columns.Contains("brand_name") And dtBrand.Columns.Contains("brand_template_url") Then
                For Each brand As DataRow In dtBrand.Rows
                    Brands.Add(New LicBrand(CBool(brand("enabled")), CInt(brand("brand_id")), CStr(brand("brand_name")), CStr(brand("brand_template_url"))))
                Next
            End If
        End If

        ' Single-brand layout: brand_id, brand_name and setup_download_url from the license row
        ' become one enabled brand, with 0 and empty strings where columns are missing. Brands is
        ' never empty after this step.
        If Brands.Count = 0 Then
            ' brand id and name
            Dim brandId As Integer = 0
            Dim brandName As String = ""
            Dim setupDownloadURL As String = ""

            SetValue(brandId, dt, AutoprovConsts.Intern.LicVars.brand_id)
            SetValue(brandName, dt, AutoprovConsts.Intern.LicVars.brand_name)
            SetValue(setupDownloadURL, dt, AutoprovConsts.Intern.LicVars.setup_download_url)

            Brands.Add(New LicBrand(True, brandId, brandName, setupDownloadURL))
        End If

        ' Each primary server row goes through LicPrimaryServer's constructor, which normalizes
        ' autoprov_url as it is read.
        primaryServers.Clear()

        If licenceDS.Tables.Contains("primary_server") Then
            Dim dtPrimaryServer As DataTable = licenceDS.Tables("primary_server")
            If dtPrimaryServer.Columns.Contains("enabled") And dtPrimaryServer.Columns.Contains("server_guid") And dtPrimaryServer.Columns.Contains("autoprov_url") And dtPrimaryServer.Columns.Contains("description") Then
                For Each server As DataRow In dtPrimaryServer.Rows
                    primaryServers.Add(New LicPrimaryServer(CBool(server("enabled")), CStr(server("server_guid")), CStr(server("autoprov_url")), CStr(server("description"))))
                Next
            End If
        End If

        params.Clear()
        If licenceDS.Tables.Contains("param") Then
            Dim dtParam As DataTable = licenceDS.Tables("param")
            ' Both name and value columns are required. Each LicParam resolves its Type from the
            ' name when it is built.
            If dtParam.Columns.Contains("name") And dtParam.Columns.Contains("value") Then
                For Each param As DataRow In dtParam.Rows
                    params.Add(New LicParam(CStr(param("name")), CStr(param("value"))))
                Next
            End If
        End If

        modules.Clear()
        If licenceDS.Tables.Contains("module") Then
            Dim dtModule As DataTable = licenceDS.Tables("module")
            ' Each row's name is mapped to a Modules member by LicModule. Rows with unknown names
            ' are kept with Type NotSet.
            If dtModule.Columns.Contains("name") And dtModule.Columns.Contains("enabled") Then
                For Each [module] As DataRow In dtModule.Rows
                    modules.Add(New LicModule(CStr([module]("name")), CBool([module]("enabled"))))
                Next
            End If
        End If

        ' With no licensing table, or no row in it, the caller's licensing object is left as it
        ' was. Unlike the lists, it is not reset.
        If licenceDS.Tables.Contains("licensing") Then
            Dim dtLicensing As DataTable = licenceDS.Tables("licensing")
            If dtLicensing.Rows.Count > 0 Then
                Dim enabled As Boolean = False
                Dim useInternRequest As Boolean = False
                Dim requestURL As String = ""
                Dim trialDays = 7

                If dtLicensing.Columns.Contains("enabled") Then
                    enabled = CBool(dtLicensing.Rows(0)("enabled"))
                End If
                If dtLicensing.Columns.Contains("use_intern_request") Then
                    useInternRequest = CBool(dtLicensing.Rows(0)("use_intern_request"))
                End If
                If dtLicensing.Columns.Contains("request_url") Then
                    requestURL = CStr(dtLicensing.Rows(0)("request_url"))
                End If
                If dtLicensing.Columns.Contains("trial_days") Then
                    trialDays = CInt(dtLicensing.Rows(0)("trial_days"))
                End If

                Dim requestRemoteIPs As New List(Of String)
                ' Covers the two shapes ReadXml infers. Several request_remote_ip elements become
                ' their own table, with a '_Text' column holding each value. A single one becomes
                ' a column of the request_remote_ips table, and only its first row is read.
                If licenceDS.Tables.Contains("request_remote_ip") Then
                    Dim dtRequestRemoteIP As DataTable = licenceDS.Tables("request_remote_ip")
                    If dtRequestRemoteIP.Columns.Contains("request_remote_ip_Text") Then
                        For Each ip As DataRow In dtRequestRemoteIP.Rows
                            requestRemoteIPs.Add(CStr(ip("request_remote_ip_Text")))
                        Next
                    End If
                ElseIf licenceDS.Tables.Contains("request_remote_ips") Then
                    Dim dtRequestRemoteIPs As DataTable = licenceDS.Tables("request_remote_ips")
                    If dtRequestRemoteIPs.Columns.Contains("request_remote_ip") And dtRequestRemoteIPs.Rows.Count > 0 Then
                        requestRemoteIPs.Add(CStr(dtRequestRemoteIPs.AsEnumerable()(0)("request_remote_ip")))
                    End If
                End If

                ' Uses the list constructor, so request_url is kept without an https prefix being
                ' added.
                licensing = New LicLicensing(enabled, useInternRequest, requestURL, requestRemoteIPs, trialDays)

            End If
        End If

        ' Null or DBNull cells are read as empty strings, and rows without a schemeGUID are
        ' skipped.
        dalmeTro.Clear()
        If licenceDS.Tables.Contains("dalmetro") Then
            Dim dtnFon As DataTable = licenceDS.Tables("dalmetro")
            If dtnFon.Columns.Contains("schemeGUID") And dtnFon.Columns.Contains("description") Then
                Dim enumerator As IEnumerator = dtnFon.Rows.GetEnumerator
                While enumerator.MoveNext()
                    Dim row As DataRow = enumerator.Current
                    Dim schemeGUID As String = ""
                    Dim description As String = ""
                    If Not row("schemeGUID") Is Nothing AndAlso Not row("schemeGUID") Is DBNull.Value Then
                        schemeGUID = row("schemeGUID")
                    End If
                    If Not row("description") Is Nothing AndAlso Not row("description") Is DBNull.Value Then
                        description = row("description")
                    End If
                    If schemeGUID > "" Then
                        dalmeTro.Add(New LicDalmetro(schemeGUID, description))
                    End If
                End While
            End If
        End If

        ' With enableUpdateLic, holderCpuID becomes this machine's CPU ids joined with ';'. The
        ' whole license, including the lists just read, is then written back to the same path in
        ' the current format.
        If enableUpdateLic Then
            holderCpuID = HelpersObnorelPublic.Common.ArrayToString(HelpersObnorelPublic.Common.GetCPUID(), ";")
            SaveLicense(licenseFilePath, forceIsDemo, enableBranding, enableSignSoftware, enableXWCGEchos, licenseDate, customerGUID, cpuID, holderCpuID, saltKey, serverType, serverGUID, enableFallback, seats, allowDisablePolling, activatePollTimer, pollTimer, autoprovURL, fallbackAutoprovURL, fallbackDescription, fallbackServerGUID, AppendIsDemoToPollFetchURL, MasterLicenseOnlineCheck, Brands, primaryServers, params, modules, licensing, dalmeTro)
        End If
    End Sub

    ''' <summary>
    ''' The LicVars member name is the XML element name. SetValue looks up the same name as a
    ''' column, so renaming a member breaks reading existing files.
    ''' </summary>
    Private Shared Function GetLicVarString(ByVal licVar As AutoprovConsts.Intern.LicVars) As String
        Return [Enum].GetName(GetType(AutoprovConsts.Intern.LicVars), licVar)
    End Function

    ''' <summary>
    ''' Serializes the license values to XML and returns the result encrypted. Scalars become child
    ''' elements of 'license', with booleans as '1'/'0' and ServerType as its integer. Nested
    ''' settings become elements with attributes, which ReadXml later turns into tables of the same
    ''' names.
    ''' </summary>
    Public Shared Function BuildLicenseStringBlock(ByVal force_is_demo As Boolean, ByVal enable_branding As Boolean, ByVal enable_sign_software As Boolean, ByVal enable_xwcg_echos As Boolean, license_date As DateTime, ByVal customer_guid As String, ByVal cpu_id As String, ByVal holder_cpu_id As String, ByVal salt_key As String, ByVal server_type As ServerType, ByVal server_guid As String, ByVal enable_fallback As Boolean, ByVal seats As Integer, ByVal allow_disable_polling As Boolean, ByVal activate_poll_timer As Boolean, ByVal poll_timer As Integer, ByVal autoprov_url As String, ByVal fallback_autoprov_url As String, ByVal fallback_description As String, ByVal fallback_server_guid As String, ByVal append_is_demo_to_poll_fetch_url As Boolean, ByVal masterLicenseOnlineCheck As XLicense.LicMasterLicenseOnlineCheck, ByVal brands As List(Of LicBrand), ByVal primaryServers As List(Of LicPrimaryServer), ByVal params As List(Of LicParam), ByVal modules As List(Of LicModule), ByVal licensing As LicLicensing, ByVal dalmeTro As List(Of LicDalmetro)) As String
        Dim xmlDoc As Xml.XmlDocument = XmlInitXmlDoc("NinjaAutoprovLicense")

        ' license
        Dim licenseMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "license", "")
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.force_is_demo), IIf(force_is_demo, "1", "0"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.enable_branding), IIf(enable_branding, "1", "0"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.enable_sign_software), IIf(enable_sign_software, "1", "0"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.enable_xwcg_echos), IIf(enable_xwcg_echos, "1", "0"))
        ' The date is written as yyyy-MM-ddTHH:mm:ss with no time zone offset.
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.license_date), Format(license_date, "yyyy-MM-ddTHH:mm:ss"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.customer_guid), customer_guid)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.cpu_id), cpu_id)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.holder_cpu_id), holder_cpu_id)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.salt_key), salt_key)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.server_type), CInt(server_type))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.server_guid), server_guid)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.enable_fallback), IIf(enable_fallback, "1", "0"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.seats), seats)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.allow_disable_polling), IIf(allow_disable_polling, "1", "0"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.activate_poll_timer), IIf(activate_poll_timer, "1", "0"))
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.poll_timer), poll_timer)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.autoprov_url), autoprov_url)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.fallback_autoprov_url), fallback_autoprov_url)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.fallback_description), fallback_description)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.fallback_server_guid), fallback_server_guid)
        XmlAppendNode(xmlDoc, licenseMainNode, XLicense.GetLicVarString(AutoprovConsts.Intern.LicVars.append_is_demo_to_poll_fetch_url), IIf(append_is_demo_to_poll_fetch_url, "1", "0"))

        ' master_license_online_check
        Dim attr As New List(Of XmlBuilder.XmlNodeAttribute)
        ' Written as one element with attributes whose names match the columns ReadLicense reads
        ' for the online check.
        attr.Add(New XmlBuilder.XmlNodeAttribute("enabled", IIf(masterLicenseOnlineCheck.Enabled, "1", "0")))
        attr.Add(New XmlBuilder.XmlNodeAttribute("timer", masterLicenseOnlineCheck.TimerMinutes))
        attr.Add(New XmlBuilder.XmlNodeAttribute("url", masterLicenseOnlineCheck.URL))
        attr.Add(New XmlBuilder.XmlNodeAttribute("max_failures_enabled", masterLicenseOnlineCheck.MaxFailuresEnabled))
        attr.Add(New XmlBuilder.XmlNodeAttribute("failures_counter", masterLicenseOnlineCheck.FailuresCounter))
        Dim nodeMasterLicenseOnlineCheck As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "master_license_online_check", attr, "")


        ' brands
        Dim brandsMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "brands", "")
        ' The attribute names match the four columns ReadLicense requires before it reads the
        ' brand table.
        For Each brand In brands
            Dim attrBrand As New List(Of XmlBuilder.XmlNodeAttribute)
            attrBrand.Add(New XmlBuilder.XmlNodeAttribute("enabled", IIf(brand.Enabled, "1", "0")))
            attrBrand.Add(New XmlBuilder.XmlNodeAttribute("brand_id", brand.BrandID))
            attrBrand.Add(New XmlBuilder.XmlNodeAttribute("brand_name", brand.BrandName))
            attrBrand.Add(New XmlBuilder.XmlNodeAttribute("brand_template_url", brand.TemplateURL))
            Dim brandNode As Xml.XmlNode = XmlAppendNode(xmlDoc, brandsMainNode, "brand", attrBrand, "")
        Next

        ' primaryServerss
        Dim primaryServersMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "primary_servers", "")
        ' URLs are written as stored on each LicPrimaryServer, without the normalization
        ' WriteLicNode_primaryServer applies.
        For Each primaryServer In primaryServers
            Dim attrPrimaryServer As New List(Of XmlBuilder.XmlNodeAttribute)
            attrPrimaryServer.Add(New XmlBuilder.XmlNodeAttribute("enabled", IIf(primaryServer.Enabled, "1", "0")))
            attrPrimaryServer.Add(New XmlBuilder.XmlNodeAttribute("server_guid", primaryServer.ServerGUID))
            attrPrimaryServer.Add(New XmlBuilder.XmlNodeAttribute("autoprov_url", primaryServer.AutoprovURL))
            attrPrimaryServer.Add(New XmlBuilder.XmlNodeAttribute("description", primaryServer.Description))
            Dim primaryServerNode As Xml.XmlNode = XmlAppendNode(xmlDoc, primaryServersMainNode, "primary_server", attrPrimaryServer, "")
        Next

        ' params
        Dim paramsMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "params", "")
        For Each param In params
            Dim attrParam As New List(Of XmlBuilder.XmlNodeAttribute)
            attrParam.Add(New XmlBuilder.XmlNodeAttribute("name", param.Name))
            attrParam.Add(New XmlBuilder.XmlNodeAttribute("value", param.Value))
            Dim paramNode As Xml.XmlNode = XmlAppendNode(xmlDoc, paramsMainNode, "param", attrParam, "")
        Next

        ' modules
        Dim modulesMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "modules", "")
        For Each [module] In modules
            Dim attrModule As New List(Of XmlBuilder.XmlNodeAttribute)
            attrModule.Add(New XmlBuilder.XmlNodeAttribute("name", [module].Name))
            attrModule.Add(New XmlBuilder.XmlNodeAttribute("enabled", IIf([module].Enabled, "1", "0")))
            Dim paramNode As Xml.XmlNode = XmlAppendNode(xmlDoc, modulesMainNode, "module", attrModule, "")
        Next

        ' licensing
        Dim attrLicensing As New List(Of XmlBuilder.XmlNodeAttribute)
        attrLicensing.Add(New XmlBuilder.XmlNodeAttribute("enabled", IIf(licensing.Enabled, "1", "0")))
        attrLicensing.Add(New XmlBuilder.XmlNodeAttribute("use_intern_request", IIf(licensing.UseInternRequest, "1", "0")))
        attrLicensing.Add(New XmlBuilder.XmlNodeAttribute("request_url", licensing.RequestURL))
        attrLicensing.Add(New XmlBuilder.XmlNodeAttribute("trial_days", licensing.TrialDays))
        Dim licensingNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "licensing", attrLicensing, "")
        Dim requestRemoteIPsMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licensingNode, "request_remote_ips", "")
        ' Each IP becomes a separate text element. One IP or several give the two dataset shapes
        ' ReadLicense handles.
        For Each requestRemoteIP In licensing.RequestRemoteIPs
            Dim requestRemoteIPNode As Xml.XmlNode = XmlAppendNode(xmlDoc, requestRemoteIPsMainNode, "request_remote_ip", requestRemoteIP)
        Next

        ' dalmeTro
        Dim dalmeTroMainNode As Xml.XmlNode = XmlAppendNode(xmlDoc, licenseMainNode, "dalmetro", "")
        ' Each entry becomes an element named dalmetro with schemeGUID and description attributes,
        ' nested inside the wrapper element of the same name.
        Dim enumerator As IEnumerator = dalmeTro.GetEnumerator
        While enumerator.MoveNext
            Dim dalmeTroLic As LicDalmetro = enumerator.Current
            Dim attrnFon As New List(Of XmlBuilder.XmlNodeAttribute)
            attrnFon.Add(New XmlBuilder.XmlNodeAttribute("schemeGUID", dalmeTroLic.SchemeGUID))
            attrnFon.Add(New XmlBuilder.XmlNodeAttribute("description", dalmeTroLic.Description))
            Dim dalmeTroNode As Xml.XmlNode = XmlAppendNode(xmlDoc, dalmeTroMainNode, "dalmetro", attrnFon, "")
        End While

        ' The document's OuterXml is encrypted as one string, and that string is what the save
        ' methods write to disk.
        Dim licenseBlock As String = xmlDoc.OuterXml
        licenseBlock = HelpersNinjaTools.EncryptString(licenseBlock, "LICENSE_ENCRYPTION_KEY_PLACEHOLDER")

        Return licenseBlock
    End Function

    ''' <summary>
    ''' Writes a Lic back to the fixed default license path, whatever path it was read from. The
    ''' exception slot that WriteTextData fills is not read afterwards, so callers learn nothing of
    ''' a failed write.
    ''' </summary>
    Public Shared Sub RewriteLicense(ByVal license As XLicense.Lic)
        Dim licenseBlock As String = BuildLicenseStringBlock(license.forceIsDemo, license.enableBranding, license.enableSignSoftware, license.enableXWCGEchos, license.licenseDate, license.customerGUID, license.cpuID, license.holderCpuID, license.saltKey, license.serverType, license.serverGUID, license.enableFallback, license.seats, license.allowDisablePolling, license.activatePollTimer, license.pollTimer, license.autoprovURL, license.fallbackAutoprovURL, license.fallbackDescription, license.fallbackServerGUID, license.AppendIsDemoToPollFetchURL, license.MasterLicenseOnlineCheck, license.Brands, license.PrimaryServers, license.Params, license.Modules, license.Licensing, license.dalmeTro)
        Dim licenceFilePath = IO.Path.Combine("C:/NinjaAutoprovAppData/", "licence.lic")

        Dim ex As Exception = Nothing
        HelpersObnorelPublic.InOut.WriteTextData(Common.System_GetFilePath(licenceFilePath), licenseBlock, ex)

    End Sub

    ''' <summary>
    ''' Same serialization as RewriteLicense, but for separate values and an explicit path.
    ''' ReadLicense uses it after updating the holder id, and ConvertLicense uses it after mapping
    ''' the older layout.
    ''' </summary>
    Public Shared Sub SaveLicense(ByVal licenseFilePath As String, ByVal force_is_demo As Boolean, ByVal enable_branding As Boolean, ByVal enable_sign_software As Boolean, ByVal enable_xwcg_echos As Boolean, license_date As DateTime, ByVal customer_guid As String, ByVal cpu_id As String, ByVal holderCpuId As String, ByVal salt_key As String, ByVal server_type As ServerType, ByVal server_guid As String, ByVal enable_fallback As Boolean, ByVal seats As Integer, ByVal allow_disable_poll As Boolean, ByVal activate_poll_timer As Boolean, ByVal poll_timer As Integer, ByVal autoprov_url As String, ByVal fallback_autoprov_url As String, ByVal fallback_description As String, ByVal fallback_server_guid As String, ByVal append_is_demo_to_poll_fetch_url As Boolean, ByVal master_license_online_check As XLicense.LicMasterLicenseOnlineCheck, ByVal brands As List(Of LicBrand), ByVal primaryServers As List(Of LicPrimaryServer), ByVal params As List(Of LicParam), ByVal modules As List(Of LicModule), licensing As LicLicensing, dalmeTro As List(Of LicDalmetro))
        Dim licenseBlock As String = BuildLicenseStringBlock(force_is_demo, enable_branding, enable_sign_software, enable_xwcg_echos, license_date, customer_guid, cpu_id, holderCpuId, salt_key, server_type, server_guid, enable_fallback, seats, allow_disable_poll, activate_poll_timer, poll_timer, autoprov_url, fallback_autoprov_url, fallback_description, fallback_server_guid, append_is_demo_to_poll_fetch_url, master_license_online_check, brands, primaryServers, params, modules, licensing, dalmeTro)

        Dim ex As Exception = Nothing
        HelpersObnorelPublic.InOut.WriteTextData(Common.System_GetFilePath(licenseFilePath), licenseBlock, ex)
    End Sub

    ''' <summary>
    ''' Writes one scalar as an element named after the LicVars member, the same element shape
    ''' BuildLicenseStringBlock produces through XmlAppendNode.
    ''' </summary>
    Private Shared Sub WriteLicNode(ByRef xmlWriter As System.Xml.XmlWriter, ByVal licVar As AutoprovConsts.Intern.LicVars, value As String)
        Dim strLicVar = [Enum].GetName(GetType(AutoprovConsts.Intern.LicVars), licVar)
        xmlWriter.WriteStartElement(strLicVar)
        xmlWriter.WriteString(value)
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one brand element with the attribute names ReadLicense expects, with the enabled flag
    ''' as '1' or '0'.
    ''' </summary>
    Private Shared Sub WriteLicNode_brand(ByRef xmlWriter As System.Xml.XmlWriter, ByVal brand As LicBrand)
        xmlWriter.WriteStartElement("brand")
        xmlWriter.WriteAttributeString("enabled", IIf(brand.Enabled, "1", "0"))
        xmlWriter.WriteAttributeString("brand_id", brand.BrandID)
        xmlWriter.WriteAttributeString("brand_name", brand.BrandName)
        xmlWriter.WriteAttributeString("brand_template_url", brand.TemplateURL)
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Normalizes a local copy of the URL with the same 'http' prefix and trailing-slash rules as
    ''' LicPrimaryServer. The object itself is not changed.
    ''' </summary>
    Private Shared Sub WriteLicNode_primaryServer(ByRef xmlWriter As System.Xml.XmlWriter, ByVal primaryServer As LicPrimaryServer)
        Dim autoprovURL As String = primaryServer.AutoprovURL
        If autoprovURL > "" Then
            If Not autoprovURL.StartsWith("http") Then
                autoprovURL = autoprovURL.Insert(0, "http://")
            End If

            If Not autoprovURL.EndsWith("/") Then
                autoprovURL &= "/"
            End If
        End If

        xmlWriter.WriteStartElement("primary_server")
        xmlWriter.WriteAttributeString("enabled", IIf(primaryServer.Enabled, "1", "0"))
        xmlWriter.WriteAttributeString("server_guid", primaryServer.ServerGUID)
        xmlWriter.WriteAttributeString("autoprov_url", autoprovURL)
        xmlWriter.WriteAttributeString("description", primaryServer.Description)
        xmlWriter.WriteEndElement()
    End Sub

    Private Shared Sub WriteLicNode_param(ByRef xmlWriter As System.Xml.XmlWriter, ByVal param As LicParam)
        xmlWriter.WriteStartElement("param")
        xmlWriter.WriteAttributeString("name", param.Name)
        xmlWriter.WriteAttributeString("value", param.Value)
        xmlWriter.WriteEndElement()
    End Sub

    Private Shared Sub WriteLicNode_module(ByRef xmlWriter As System.Xml.XmlWriter, ByVal module_ As LicModule)
        xmlWriter.WriteStartElement("module")
        xmlWriter.WriteAttributeString("name", module_.Name)
        xmlWriter.WriteAttributeString("enabled", IIf(module_.Enabled, "1", "0"))
        xmlWriter.WriteEndElement()
    End Sub

    Private Shared Sub WriteLicNode_licensing(ByRef xmlWriter As System.Xml.XmlWriter, ByVal licensing As LicLicensing)
        Dim requestURL As String = licensing.RequestURL

        If requestURL > "" Then
            If Not requestURL.StartsWith("https://") Then
                requestURL = requestURL.Insert(0, "https://")
            End If
        End If

        xmlWriter.WriteStartElement("licensing")
        xmlWriter.WriteAttributeString("enabled", IIf(licensing.Enabled, "1", "0"))
        xmlWriter.WriteAttributeString("use_intern_request", IIf(licensing.UseInternRequest, "1", "0"))
        xmlWriter.WriteAttributeString("request_url", requestURL)
        xmlWriter.WriteAttributeString("trial_days", licensing.TrialDays)

        xmlWriter.WriteStartElement("request_remote_ips")
        For Each requestRemoteIP In licensing.RequestRemoteIPs
            xmlWriter.WriteStartElement("request_remote_ip")
            xmlWriter.WriteValue(requestRemoteIP)
            xmlWriter.WriteEndElement()
        Next
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Converts the older layout, where table 'Licence' holds one Param/Value row per variable,
    ''' into the current format and overwrites the file at licenseFilePath. Datasets without that
    ''' table are left alone. Any exception, including a missing old variable, is caught before
    ''' anything is written, and the function returns True in every case.
    ''' </summary>
    Public Shared Function ConvertLicense(ByVal ds As DataSet, ByVal licenseFilePath As String) As Boolean
        Try
            If ds.Tables.Contains("Licence") Then
                ' The holder id of the converted license becomes this machine's CPU ids joined
                ' with ';'.
                Dim licVarCpuId As String = HelpersObnorelPublic.Common.ArrayToString(HelpersObnorelPublic.Common.GetCPUID(), ";")

                Dim dt As DataTable = ds.Tables("Licence")

                Dim force_is_demo = False
                Dim customer_guid As String = ""
                ' GetLicVarValue_old returns strings. VB converts them implicitly to Integer,
                ' Boolean or DateTime on assignment, and a value that does not convert throws into
                ' the Catch.
                Dim cpu_id As String = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.CPU_ID)
                Dim holder_cpu_id = licVarCpuId
                Dim salt_key = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.SALT_KEY)
                Dim seats As Integer = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.SIMULTANEOUS_POLLS)
                Dim allow_disable_poll As Boolean = False
                Dim activate_poll_timer As Boolean = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.ACTIVATE_POLL_TIMER)
                Dim poll_timer As Integer = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.POLL_TIMER)
                Dim autoprov_url As String = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.AUTOPROV_URL)
                Dim append_is_demo_to_poll_fetch_url = True

                Dim license_date As DateTime = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.LICENSE_DATE)
                Dim enable_branding As Boolean = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.ENABLE_BRANDING)
                Dim enable_sign_software = False
                Dim enable_xwcg_echos As Boolean = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.ENABLE_XWCG_ECHOS)

                Dim IsSecondaryLicense As Boolean = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.IS_SECONDARY_LICENSE)
                Dim autoprov_url_master As String = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.AUTOPROV_URL_MASTER)
                Dim autoprov_url_secondary As String = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.AUTOPROV_URL_SECONDARY)
                ' Only one of the two URLs is kept: a secondary license keeps the master URL, and
                ' a primary one keeps the secondary URL to use as its fallback.
                If IsSecondaryLicense Then
                    autoprov_url_secondary = ""
                Else
                    autoprov_url_master = ""
                End If

                Dim brands As New List(Of LicBrand)
                Dim primaryServers As New List(Of LicPrimaryServer)
                Dim params As New List(Of LicParam)
                Dim modules As New List(Of LicModule)
                Dim licensing As New LicLicensing
                Dim masterLicenseOnlineCheck As New LicMasterLicenseOnlineCheck
                Dim dalmeTro As New List(Of LicDalmetro)

                brands.Clear()
                ' Rows of a Brands table are read without checking the columns. Without that
                ' table, the single old brand variables form one enabled brand.
                If ds.Tables.Contains("Brands") Then
                    For Each brand As DataRow In ds.Tables("Brands").Rows
                        brands.Add(New LicBrand(CBool(brand("enabled")), CInt(brand("brand_id")), CStr(brand("brand_name")), CStr(brand("brand_template_url"))))
                    Next
                Else
                    Dim brand_template_url As String = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.SETUP_DOWNLOAD_URL)
                    Dim brand_id As Integer = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.BRAND_ID)
                    Dim brand_name As String = GetLicVarValue_old(dt, AutoprovConsts.Intern.LicVarsOld.BRAND_NAME)
                    brands.Add(New LicBrand(True, brand_id, brand_name, brand_template_url))
                End If

                If ds.Tables.Contains("Params") Then
                    For Each param As DataRow In ds.Tables("Params").Rows
                        params.Add(New LicParam(CStr(param("name")), CStr(param("value"))))
                    Next
                End If

                ' Only a 'contacts' row is carried over, enabled when its value is 'true' or '1'
                ' in any case. All other module rows are dropped.
                If ds.Tables.Contains("Modules") Then
                    For Each row As DataRow In ds.Tables("Modules").Rows
                        If row("name") > "" And row("value") > "" Then
                            If CStr(row("name")).ToLower = "contacts" Then
                                modules.Add(New LicModule("Contacts", (CStr(row("value")).ToLower = "true" Or CStr(row("value")).ToLower = "1")))
                            End If
                        End If
                    Next
                End If

                ' Example: a primary old license with AUTOPROV_URL_SECONDARY set gets a new server
                ' GUID, that URL as its fallback, and enable_fallback True. A secondary license
                ' becomes ServerType.Fallback with an empty server GUID.
                Dim serverType_ As Enums.ServerType = CInt(IIf(IsSecondaryLicense, Enums.ServerType.Fallback, Enums.ServerType.Primary))
                Dim server_guid_ = CStr(IIf(serverType_ = Enums.ServerType.Primary, HelpersObnorelPublic.Common.NewGUID(32), ""))
                ' 'Server 0' becomes the description of the primary server added below. The
                ' fallback server GUID written to the file is the empty fallback_server_guid.
                Dim fallback_server_guid_ As String = "Server 0"
                Dim autoprov_url_fallback_ As String = autoprov_url_secondary
                Dim fallback_description_ As String = ""
                Dim fallback_server_guid As String = ""
                Dim enable_fallback_ As Boolean = CBool(autoprov_url_fallback_ > "")

                ' A secondary license gets one enabled primary server with a new GUID that points
                ' at the master URL.
                If serverType_ = Enums.ServerType.Fallback Then
                    primaryServers.Add(New LicPrimaryServer(True, HelpersObnorelPublic.Common.NewGUID(32), autoprov_url_master, fallback_server_guid_))
                End If

                'extensions
                If ds.Tables.Contains("dalmetro") Then
                    For Each row As DataRow In ds.Tables("dalmetro").Rows
                        dalmeTro.Add(New LicDalmetro(row("schemeGUID"), row("description")))
                    Next
                End If

                ' Settings with no old equivalent are written with defaults: not forced demo, sign
                ' software off, an empty customer GUID, polling not disableable, and the default
                ' online check and licensing objects.
                SaveLicense(licenseFilePath, force_is_demo, enable_branding, enable_sign_software, enable_xwcg_echos, license_date, customer_guid, cpu_id, holder_cpu_id, salt_key, serverType_, server_guid_, enable_fallback_, seats, allow_disable_poll, activate_poll_timer, poll_timer, autoprov_url,
                                    autoprov_url_fallback_, fallback_description_, fallback_server_guid, append_is_demo_to_poll_fetch_url, masterLicenseOnlineCheck, brands, primaryServers, params, modules, licensing, dalmeTro)
            End If
        Catch ex As Exception
            Dim strError = ex.Message
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Selects the row whose Param equals the LicVarsOld member name and returns its Value. A
    ''' missing row makes the (0) index throw, which ConvertLicense catches.
    ''' </summary>
    Private Shared Function GetLicVarValue_old(ByVal dtLicence As System.Data.DataTable, ByVal licVar As AutoprovConsts.Intern.LicVarsOld) As String
        Dim licVarName = [Enum].GetName(GetType(AutoprovConsts.Intern.LicVarsOld), licVar)
        Return dtLicence.Select(String.Format("Param='{0}'", licVarName))(0)("Value")
    End Function

    ''' <summary>
    ''' Copies the column named after licVar from row 0 into param. Because param is ByRef Object,
    ''' VB copies the caller's typed variable in and converts the result back on return, so text '1'
    ''' becomes True for a Boolean. A missing column leaves the variable unchanged.
    ''' </summary>
    Private Shared Sub SetValue(ByRef param As Object, ByVal DT As DataTable, ByVal licVar As AutoprovConsts.Intern.LicVars)
        Dim licVarName = [Enum].GetName(GetType(AutoprovConsts.Intern.LicVars), licVar)
        If DT.Columns.Contains(licVarName) Then
            param = DT.Rows(0)(licVarName)
        End If
    End Sub

    ''' <summary>
    ''' Returns the Value of the first param whose resolved Type equals paramType, or an empty
    ''' string when none matches. Later duplicates are ignored.
    ''' </summary>
    Public Shared Function GetParamValue(ByVal params As List(Of LicParam), ByVal paramType As Params.Parameter) As String
        Dim paramValue As String = ""
        For Each param In params
            If param.Type = paramType Then
                paramValue = param.Value
                Exit For
            End If
        Next
        Return paramValue
    End Function

    ''' <summary>
    ''' The first module with the requested Type decides the result, and a license with no such
    ''' module returns False.
    ''' </summary>
    Public Shared Function ModuleIsenabled(ByVal license As Lic, moduleType As Modules) As Boolean
        Dim isEnabled As Boolean = False
        For Each module_ In license.Modules
            If module_.Type = moduleType Then
                isEnabled = module_.Enabled
                Exit For
            End If
        Next
        Return isEnabled
    End Function

End Class
End Namespace
#End Region
