' Defines the data shapes passed between the provisioning, licensing, polling and server-sync
' code. Most classes are plain property bags that mirror database rows or the request, response
' and result objects of a synchronisation run. Others carry XML serialization attributes that fix
' the layout of the configuration file, the extern scheme list and the account import files. Only
' a few members hold logic: Scheme and AutoprovProfile fill themselves from a DataRow, Sync.Error
' derives a readable text from its code, and LicenseKeyStatusFromPoll rewrites the phone status it
' is given. Most list properties stay Nothing until a caller or deserializer assigns them.
Imports AutoprovLibs.v2

Namespace AutoprovLibs.v2
''' <summary>
''' Structures only nests the other classes, so every type here is reached through a qualified name
''' such as Structures.DB.Scheme.
''' </summary>
Public Class Structures

    ''' <summary>
    ''' Application groups two small records: a captured incoming HTTP request with its time stamp,
    ''' URI and path-and-query, and a token string with its time stamp.
    ''' </summary>
    Public Class Application

        <Serializable> _
        Public Class HttpIncomingRequest
            Property timestamp As Long
            Property uri As String
            Property pathAndQuery As String
        End Class


        ''' <summary>
        ''' Token pairs a token string with a Long time stamp; nothing here checks or converts
        ''' either value.
        ''' </summary>
        Public Class Token
            Property token As String
            Property timestamp As Long

        End Class


    End Class


    ''' <summary>
    ''' AutoprovProfile bundles one scheme row with the provisioning parameter list and the
    ''' libParams object built from that list.
    ''' </summary>
    Public Class AutoprovProfile
        ''' <summary>
        ''' These three initializers run before the body of either constructor, so when the
        ''' parameterless path is used none of the fields is Nothing after construction.
        ''' </summary>
        Public Scheme As New Structures.DB.Scheme
        Public AprParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)
        Public LibParams As New libParams
        ''' <summary>
        ''' Replaces Scheme and AprParams with fresh default instances again and keeps the LibParams
        ''' instance from the field initializer, which was built without any parameter list.
        ''' </summary>
        Sub New()
            Me.Scheme = New Structures.DB.Scheme
            Me.AprParams = New List(Of HelpersAutoprov.PhoneParams.AprParam)
        End Sub
        ''' <summary>
        ''' Builds the profile from a scheme row and two parameter strings; the empty third argument
        ''' goes unchanged to GetDbAprParams. Order matters: LibParams is built from AprParams, so
        ''' AprParams must be assigned first. If the two lines were swapped, libParams would receive
        ''' the empty list left by the field initializer.
        ''' </summary>
        Sub New(drScheme As DataRow, Params01 As String, Params02 As String)

            ' A Nothing row is accepted here: Scheme(DataRow) then leaves every property at its
            ' type default rather than at the defaults of Scheme().
            Me.Scheme = New Structures.DB.Scheme(drScheme)
            Me.AprParams = HelpersAutoprov.PhoneParams.GetDbAprParams(Params01, Params02, "")
            Me.LibParams = New libParams(Me.AprParams)

        End Sub

    End Class
    ''' <summary>
    ''' Pairs a scheme GUID with a salt key. Only the two-argument constructor exists, so an
    ''' instance must be built in code with both values, and serializers that create objects through
    ''' a parameterless constructor cannot create it.
    ''' </summary>
    Public Class BrandParamSalt
        Public SchemeGUID As String
        Public SaltKey As String
        Sub New(_schemeGUId As String, _saltKey As String)
            Me.SchemeGUID = _schemeGUId
            Me.SaltKey = _saltKey
        End Sub
    End Class

    ''' <summary>
    ''' LicenseCalculationScheme joins a customer and a scheme and carries the GUID and description
    ''' of each, so a consumer needs no further lookup to show both.
    ''' </summary>
    Public Class LicenseCalculationScheme
        Property GUID As String
        Property CustomerGUID As String
        Property CustomerDesc As String

        Property SchemeGUID As String
        Property SchemeDesc As String

    End Class
    ''' <summary>
    ''' UnitPrice is a Double, so totals built from it are subject to binary floating-point
    ''' rounding; CalculationStart marks when pricing for this customer and scheme applies.
    ''' </summary>
    Public Class LicensePricing
        Property GUID As String
        Property CustomerGUID As String
        Property SchemeGUID As String
        Property SchemeDesc As String
        Property CalculationStart As Date
        Property UnitPrice As Double
    End Class

    ''' <summary>
    ''' ExternScheme holds the same customer GUID, scheme GUID and description as one
    ''' customer/scheme pair of ExternSchemesDefinition below, but flat and with no XML attributes.
    ''' </summary>
    Public Class ExternSchemeDefinitions
        Public Class ExternScheme
            Property CustomerGUID As String
            Property SchemeGUID As String
            Property Description As String
        End Class
    End Class

    ''' <summary>
    ''' Sync groups the objects of server-to-server synchronisation: the request, the response
    ''' carrying rows of the license tables, a result with per-table counts, and Error entries whose
    ''' codes come from ErrorType.
    ''' </summary>
    Public Class Sync

        <Serializable>
        Public Class [Error]
            ''' <summary>
            ''' Both values are public fields rather than properties; ErrorTypeString is the text
            ''' shown with the code.
            ''' </summary>
            Public ErrorType As ErrorType
            Public ErrorTypeString As String
            ''' <summary>
            ''' Keeps a parameterless constructor for serializers that create objects that way. It
            ''' leaves ErrorType at 0, which matches no member of ErrorType, and ErrorTypeString at
            ''' Nothing.
            ''' </summary>
            Sub New()

            End Sub
            ''' <summary>
            ''' Takes the code and an optional text; when no usable text is given, the text is
            ''' derived from the enum member name.
            ''' </summary>
            Sub New(errType As ErrorType, Optional errString As String = "")
                Me.ErrorType = errType
                ' IIf is an ordinary function, so both branches are evaluated every time and the
                ' enum name is looked up even when errString is supplied. errString > "" is a
                ' string comparison that is True for any non-empty text. Nothing compares as
                ' empty, so both Nothing and "" fall back to the name. Example:
                ' ErrorType.Target_server_does_not_match with no text gives "Target server does
                ' not match". IIf returns Object, so this assignment relies on an implicit
                ' conversion to String.
                Me.ErrorTypeString = IIf(errString > "", errString, Replace(System.Enum.GetName(GetType(ErrorType), Me.ErrorType), "_", " "))
            End Sub
        End Class
        ''' <summary>
        ''' SyncResult summarises one sync run: the two servers involved, counts per license table,
        ''' the number of update errors and the time stamp the run reached. Errors starts as an
        ''' empty list, while both Server properties stay Nothing until assigned.
        ''' </summary>
        Public Class SyncResult
            Property Errors As New List(Of [Error])
            ''' <summary>
            ''' Server identifies either end of a sync by GUID, description and URI.
            ''' </summary>
            Public Class Server
                Property GUID As String
                Property Description As String
                Property URI As String
            End Class
            Property RequesterServer As Server
            Property TargetServer As Server

            ''' <summary>
            ''' These counts are plain integers set by the caller; nothing in this class ties them
            ''' to the length of any list.
            ''' </summary>
            Property CountLicenseCodes As Integer
            Property CountLicenseCodesParams As Integer
            Property CountLicenseCodesPhoneIDs As Integer
            Property CountLicenseCodesLogs As Integer
            Property CountLicenseCodesPhoneIDsDeletes As Integer
            Property CountUpdateErrors As Integer

            Property TimeStampUpdatedTo As Date
        End Class

        ''' <summary>
        ''' SyncRequest names the requested operation, the requesting and target servers, a time
        ''' stamp and the license key used for the request.
        ''' </summary>
        <Serializable>
        Public Class SyncRequest
            Property RequestType As HelpersAutoprov.Enums.Sync.RequestType
            Property RequestServer As String
            Property TargetServer As String
            Property TimeStamp As DateTime
            Property LicenseKey As String
        End Class
        ''' <summary>
        ''' SyncResponse carries the rows returned for a request. Every list starts empty, so code
        ''' reading a freshly created response can iterate without a Nothing check.
        ''' </summary>
        <Serializable>
        Public Class SyncResponse
            Property Errors As New List(Of [Error])

            Property ResponseServer As String
            Property TargetServer As String

            ''' <summary>
            ''' The element types are the row classes in DB below, each marked Serializable like
            ''' this class.
            ''' </summary>
            Property LicenseCodes As New List(Of DB.ninja_keys_license_codes)
            Property LicenseCodesParams As New List(Of DB.ninja_keys_license_codes_params)
            Property LicenseCodesPhoneIDs As New List(Of DB.ninja_keys_license_codes_phoneids)
            Property LicenseCodesLogs As New List(Of DB.ninja_keys_license_codes_logs)
            Property PhoneIdsDeletes As New List(Of DB.sync_phoneids_deletes)
            Property PhoneIdsUpdates As New List(Of DB.sync_phoneids_updates)
        End Class
        ''' <summary>
        ''' The codes are explicit numbers, not ordinal positions, so reordering members changes
        ''' nothing. Sync.Error builds its default text from the member name by replacing
        ''' underscores with spaces, so renaming a member changes the text sent with that error.
        ''' </summary>
        Public Enum ErrorType
            Exception = 666

            Not_allowed_to_use_this_service = 1001
            Server_license_could_not_be_loaded = 1011

            Empty_input_stream_incomming = 1021
            Empty_data_buffer_in_incoming_stream = 1031
            Could_not_convert_incoming_data_to_SyncRequest_object = 1041

            Wrong_request_type = 1051
            Target_server_does_not_match = 1071
            Request_server_does_not_match = 1081

            No_data_received = 2011
            Sync_response_is_null = 2021

            Could_not_update_sync_time_stamp = 3021
            Could_not_find_server_sync_type_phone_licences = 3023

        End Enum

    End Class
        ''' <summary>
        ''' The properties of this class sit in its nested class and are named with the snake_case
        ''' keys themselves, without XML attributes. Under default serializer naming they therefore
        ''' match the element names that Config maps through attributes, such as app_init and
        ''' auto_backup_timer. It covers fewer keys than Config: no database backup flags, license
        ''' check, services, logging or interactions.
        ''' </summary>
        <Serializable> _
        Public Class ConfigINI___OBSOLOETE

#Region "Properties"
            Public Class NinjaAutoprov

                Property app_init As Boolean
                Property app_check_db As Boolean

                Property auto_backup As Boolean
                Property auto_backup_timer As Integer

                Property poll_counter_timer As Integer

                Property db_backup_max_count As Integer

                Property log_software_sign As Boolean
                Property log_software_patch_info As Boolean

                Property log_license_validation As Boolean

                ''' <summary>
                ''' db_connections and server_syncs are not initialised here, so they remain Nothing
                ''' until assigned.
                ''' </summary>
                Property db_connections As List(Of db_connection)

                        Class db_connection
                            Property index As Integer
                            Property id As String
                    Property type As Integer   'int // type : 0 = MySQL
                    Property connection_string As String
                        End Class


                        ' server syncs

                        Property server_syncs As List(Of server_sync)

                        ''' <summary>
                        ''' server_sync has the same eight fields as Config.ServerSync, under their
                        ''' snake_case names.
                        ''' </summary>
                        Class server_sync
                            Property enabled As Boolean
                    Property type As Integer
                    Property time_stamp As Date
                    Property description As String
                    Property is_bg_task As Boolean
                    Property bg_task_timer_in_minutes As Integer
                    Property save_xml_results As Boolean
                    Property xml_results_folder As String
                        End Class

            End Class
#End Region

        End Class

    ''' <summary>
    ''' SchemeComplex bundles the scheme list with four lookup lists, for polls, brands, fetch URL
    ''' sequences and poll timers. None of the lists is created here, so all five are Nothing until
    ''' assigned.
    ''' </summary>
    Public Class SchemeComplex

        Property Schemes As List(Of DB.Scheme)

        Property Polls As List(Of HelpersObnorelPublic.Structures.Enumm)
        Property Brands As List(Of HelpersObnorelPublic.Structures.Enumm)
        Property FetchUrlSequences As List(Of HelpersObnorelPublic.Structures.Enumm)
        Property PollTimers As List(Of HelpersObnorelPublic.Structures.Enumm)

    End Class

    ''' <summary>
    ''' DB holds one class per table or joined result. Scheme shows the pattern: its DataRow
    ''' constructor reads columns named exactly like its properties.
    ''' </summary>
    Public Class DB

        ''' <summary>
        ''' Accounts links an account to its scheme and group through SchemeGUID and GroupGUID and
        ''' holds its SIP credentials in SipAccounts, which is Nothing until assigned.
        ''' </summary>
        Public Class Accounts

            Property GUID As String
            Property CRMAgentGUID As String

            Property SchemeGUID As String
            Property GroupGUID As String

            Property Active As Boolean
            Property Description As String

            ''' <summary>
            ''' A poll index exists on scheme, group and account alike; AccountExtended carries all
            ''' three side by side.
            ''' </summary>
            Property PollIndex As Integer

#Region "PcInfo"
            Property IntUsername As String
            Property IntPassword As String
            Property PcInfo As String
            Property CostUnit As String
            Property CRMSecurityToken As String
#End Region

            Property Deleted As Boolean
            Property RoboTimeStamp As Date

            ''' <summary>
            ''' Each credential row also carries AccountGUID; this class does not check that it
            ''' equals this account's GUID.
            ''' </summary>
            Property SipAccounts As List(Of AccountCredentials)

            Property PcInfoType As AutoprovConsts.PcInfoTypes
            Property PcInfoString As String
        End Class

        ''' <summary>
        ''' AccountCredentials is one SIP credential set of an account, positioned within it by
        ''' CredentialsIndex.
        ''' </summary>
        Public Class AccountCredentials

            Property GUID As String
            Property AccountGUID As String

            Property CredentialsIndex As Integer
            Property DisplayName As String
            Property Username As String
            Property AuthUsername As String
            Property Password As String

            Property RoboTimeStamp As Date
        End Class

        ''' <summary>
        ''' Groups sits between scheme and account; Params is kept as one unparsed string.
        ''' </summary>
        Public Class Groups
            Property GUID As String
            Property SchemeGUID As String

            Property Active As Boolean
            Property Description As String

            Property priorPoll As Boolean
            Property PollIndex As Integer
            Property Params As String

            Property Deleted As Boolean
            Property RoboTimeStamp As Date
        End Class


        ''' <summary>
        ''' Scheme is one provisioning scheme row. Its two constructors give different start values,
        ''' so a scheme created with New() differs from one created with New(Nothing).
        ''' </summary>
        Public Class Scheme
            Property GUID As String
            Property Description As String

            Property active As Boolean
            Property isBrand As Boolean

            ''' <summary>
            ''' The DataRow constructor converts the stored column value into this enum.
            ''' </summary>
            Property fetchUrlSequence As AutoprovConsts.fetchUrlSequence
            Property phoneId As String
            Property disablePoll As Boolean
            Property priorPoll As Boolean
            Property pollTimer As Integer
            Property pollIndex As Integer
            Property brandId As Integer

            Property setupTemplate As String

            Property ACSActive As Boolean
            Property ACSServer As String

            Property maxLicences As Integer
            Property validUntil As Date
            Property trialDays As Integer

            Property forceDisplayName As Boolean
            Property forceUsername As Boolean
            Property forceAuthUsername As Boolean
            Property forcePassword As Boolean

            Property Deleted As Boolean
            Property RoboTimeStamp As Date

            Property HasAlternativeSetupTemplate As Boolean
            Property AlternativeSetupTemplate As String

            ''' <summary>
            ''' Sets every property except setupTemplate, Deleted, RoboTimeStamp,
            ''' HasAlternativeSetupTemplate and AlternativeSetupTemplate, which keep their type
            ''' defaults. validUntil starts at the same fixed early date the sync row classes below
            ''' use, and trialDays at 7.
            ''' </summary>
            Sub New()
                Me.GUID = ""
                Me.Description = ""
                Me.active = False
                Me.isBrand = False
                Me.fetchUrlSequence = AutoprovConsts.fetchUrlSequence.PrimaryServer
                Me.phoneId = ""
                Me.disablePoll = False
                Me.priorPoll = False
                Me.pollTimer = 0
                Me.pollIndex = 0
                Me.brandId = 0
                Me.ACSActive = False
                Me.ACSServer = ""
                Me.maxLicences = 0
                Me.validUntil = New Date(1899, 12, 31)
                Me.trialDays = 7
                Me.forceDisplayName = False
                Me.forceUsername = False
                Me.forceAuthUsername = False
                Me.forcePassword = False
            End Sub
            ''' <summary>
            ''' Copies 20 columns by name through implicit conversions. A missing column makes
            ''' DataRow.Item throw ArgumentException, and DBNull in a string, Boolean, integer or
            ''' date column throws InvalidCastException. setupTemplate, Deleted, RoboTimeStamp and
            ''' both alternative template properties are not read from the row.
            ''' </summary>
            Sub New(drScheme As DataRow)
                ' With a Nothing row nothing is set at all, so unlike New() trialDays stays 0,
                ' validUntil stays Date.MinValue and the strings stay Nothing.
                If drScheme IsNot Nothing Then
                    Me.GUID = drScheme.Item("GUID")
                    Me.Description = drScheme.Item("Description")
                    Me.active = drScheme.Item("active")
                    Me.isBrand = drScheme.Item("isBrand")
                    ' A numeric value with no matching member of fetchUrlSequence is stored as it
                    ' is, without error.
                    Me.fetchUrlSequence = drScheme.Item("fetchUrlSequence")
                    Me.phoneId = drScheme.Item("phoneId")
                    Me.disablePoll = drScheme.Item("disablePoll")
                    Me.priorPoll = drScheme.Item("priorPoll")
                    Me.pollTimer = drScheme.Item("pollTimer")
                    Me.pollIndex = drScheme.Item("pollIndex")
                    Me.brandId = drScheme.Item("brandId")
                    Me.ACSActive = drScheme.Item("ACSActive")
                    Me.ACSServer = drScheme.Item("ACSServer")
                    Me.maxLicences = drScheme.Item("maxLicences")
                    Me.validUntil = drScheme.Item("validUntil")
                    Me.trialDays = drScheme.Item("trialDays")
                    Me.forceDisplayName = drScheme.Item("forceDisplayName")
                    Me.forceUsername = drScheme.Item("forceUsername")
                    Me.forceAuthUsername = drScheme.Item("forceAuthUsername")
                    Me.forcePassword = drScheme.Item("forcePassword")
                End If
            End Sub


        End Class
        ''' <summary>
        ''' AccountExtended puts the poll settings of an account, its group and its scheme into one
        ''' row. Each prior-poll flag appears both as an Integer and as a Boolean; nothing here
        ''' keeps a pair in step, so whoever fills the row sets both.
        ''' </summary>
        Public Class AccountExtended

            Property SchemeGUID As String
            Property GroupGUID As String
            Property AccountGUID As String

            Property SchemePollIndex As Integer
            Property GroupPollIndex As Integer
            Property AccountPollIndex As Integer

            Property SchemePriorPoll As Integer
            Property GroupPriorPoll As Integer

            Property BoolSchemePriorPoll As Boolean
            Property BoolGroupPriorPoll As Boolean

        End Class

        ''' <summary>
        ''' Extends a credential row with the GroupGUID of the owning account, so credentials can be
        ''' handled per group without a separate join.
        ''' </summary>
        Class AccountCredentialsExtended
            Inherits AccountCredentials

            Property GroupGUID As String

        End Class

        ''' <summary>
        ''' ContactGroup is a contact folder within a scheme. [ReadOnly] is bracketed because
        ''' ReadOnly is a keyword; callers still write .ReadOnly.
        ''' </summary>
        Public Class ContactGroup
            Property GUID As String
            Property ExternGUID As String

            Property SchemeGUID As String

            Property Persistent As Boolean
            Property [ReadOnly] As Boolean
            Property Expanded As Boolean

            Property Designation As String

            Property CreatedDate As Date
            Property RoboTimeStamp As Date

        End Class

        ''' <summary>
        ''' Contact belongs to a scheme and, through GroupGUID, to a ContactGroup; the four phone
        ''' numbers are fixed slots rather than a list.
        ''' </summary>
        Public Class Contact
            Property GUID As String
            Property ExternGUID As String

            Property SchemeGUID As String
            Property GroupGUID As String

            Property Persistent As Boolean
            Property [ReadOnly] As Boolean

            Property Firstname As String
            Property Lastname As String

            Property Company As String
            Property Position As String

            Property Email As String
            Property WebSite As String

            Property Street As String
            Property Zip As String
            Property City As String
            Property Country As String

            Property SDI As Integer

            Property Phone1 As String
            Property Phone2 As String
            Property Phone3 As String
            Property Phone4 As String

            Property Entity As String
            Property AccountSlot As Integer
            Property IsPresenceRelevant As Boolean
            Property Remark As String

            Property CreatedDate As Date
            Property RoboTimeStamp As Date
        End Class

        ''' <summary>
        ''' Params holds one parameter block for a scheme; paramsType records which kind of text
        ''' params contains, and the class does not parse it.
        ''' </summary>
        Public Class Params
            Property GUID As String
            Property SchemeGUID As String

            Property active As Boolean
            Property paramsType As AutoprovConsts.ParamsTypes
            Property params As String
            Property Deleted As Boolean
        End Class
        ''' <summary>
        ''' FileSize and FileBytes are set independently; nothing here derives one from the other.
        ''' </summary>
        Public Class File
            Property GUID As String
            Property SchemeGUID As String

            Property FileName As String
            Property FileSize As Double

            Property FileBytes As Byte()
            Property CreatedDate As Date

        End Class

        ''' <summary>
        ''' This restriction record keeps IPAddresses and SchemeGUIDs as stored text and IPs and
        ''' Schemes as lists. The class converts in neither direction, so whoever fills it sets each
        ''' form.
        ''' </summary>
        Public Class ninja_keys_license_API_IP_restrictions
            Property GUID As String
            Property Description As String
            Property IPAddresses As String
            Property SchemeGUIDs As String

            Property IPs As New List(Of String)

            ''' <summary>
            ''' Inside this class Scheme resolves to the nested class below, which has only GUID and
            ''' Description, not to DB.Scheme.
            ''' </summary>
            Property Schemes As New List(Of Scheme)
            Public Class Scheme
                Property GUID As String
                Property Description As String
            End Class
        End Class


        ''' <summary>
        ''' This license code row is Serializable so it can travel in SyncResponse.LicenseCodes. Its
        ''' date properties start at the same fixed early date rather than Date.MinValue, so a row
        ''' whose dates are never assigned still carries that date when sent.
        ''' </summary>
        <Serializable> _
Public Class ninja_keys_license_codes
            Property GUID As String
            Property CustomerGUID As String
            Property ShopCustomerGUID As String
            Property ShopInvoiceGUID As String
            Property ShopArticleGUID As String
            Property CustomerNumber As String
            Property InvoiceNumber As String
            Property SchemeGUID As String
            Property BrandID As Integer
            ''' <summary>
            ''' RequestedOn has no initializer, so unlike the other dates of this row it starts at
            ''' Date.MinValue.
            ''' </summary>
            Property RequestedOn As Date
            Property LicenseKey As String
            Property LicenseCounter As Integer
            Property Factor As Double
            Property IsActive As Boolean
            Property IsTestKey As Boolean
            Property Billing As Boolean
            Property LicenseDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property ValidUntil As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property Firstname As String
            Property Lastname As String
            Property Company As String
            Property CustomerNumber2 As String
            Property Deleted As Boolean
            Property CreatedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property ChangedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property DeletedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)
        End Class

        ''' <summary>
        ''' Parameter text for one license code, linked to it through LicenseCodeGUID rather than
        ''' through the license key.
        ''' </summary>
        <Serializable> _
        Public Class ninja_keys_license_codes_params
            Property GUID As String
            Property LicenseCodeGUID As String
            Property Params As String
            Property CreatedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)

        End Class

        ''' <summary>
        ''' A phone ID row is tied to its license by LicenseKey, not by the license code GUID.
        ''' LastVersionUpdate, CreatedDate and RoboTimeStamp start at the shared fixed date.
        ''' </summary>
        <Serializable> _
Public Class ninja_keys_license_codes_phoneids
            Property GUID As String
            Property Initiated As Boolean
            Property LicenseKey As String
            Property PhoneId As String
            Property MD5 As String
            Property PhoneStatus As Integer
            Property SoftwareVersion As String
            Property LocalIP As String
            Property WinUser As String
            Property LastVersionUpdate As Date = New Date(1899, 12, 31, 0, 0, 0)

            Property CreatedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)
        End Class

        ''' <summary>
        ''' A log row stores the status as Enums.LicenseStatus and the reason twice: as an Integer
        ''' and as text in ReasonString.
        ''' </summary>
        <Serializable> _
Public Class ninja_keys_license_codes_logs
            Property GUID As String
            Property LicenseKey As String
            Property PhoneId As String
            Property SoftwareVersion As String

            Property PhoneStatus As Enums.LicenseStatus
            Property Reason As Integer
            Property ReasonString As String

            Property CreatedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)
        End Class

        ''' <summary>
        ''' Records one removed phone ID by its row GUID, license key and phone ID, with the removal
        ''' date, so a sync response can pass deletions along.
        ''' </summary>
        <Serializable> _
       Public Class sync_phoneids_deletes
            Property GUID As String
            Property PhoneIdGUID As String
            Property LicenseKey As String
            Property PhoneId As String
            Property DeletedDate As Date = New Date(1899, 12, 31, 0, 0, 0)
            Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)
        End Class

        ''' <summary>
        ''' Maps an old phone ID row GUID to its replacement, so a sync response can pass the change
        ''' along.
        ''' </summary>
        <Serializable> _
        Public Class sync_phoneids_updates
            Property GUID As String
            Property OldPhoneIdGUID As String
            Property NewPhoneIdGUID As String
            Property RoboTimeStamp As Date = New Date(1899, 12, 31, 0, 0, 0)
        End Class

        Public Class ninja_keys_request_customers
            Property GUID As String
            Property IsActive As Boolean
            Property Company As String
            Property CreatedDate As Date
        End Class

        ''' <summary>
        ''' The billing month appears both as CalculationMonth and as separate Month and Year
        ''' integers; nothing here keeps them consistent. PDF holds the document bytes, with
        ''' DataLength beside them as a Decimal.
        ''' </summary>
        Public Class ninja_keys_request_license_calculation_hardcopy
            Property GUID As String
            Property CustomerGUID As String
            Property SchemeGUID As String
            Property CalculationMonth As Date
            Property Month As Integer
            Property Year As Integer
            Property PDF As Byte()
            Property DataLength As Decimal
        End Class

        ''' <summary>
        ''' poll_counter keys a count by a Date time slice, while poll_counter_temp below uses a
        ''' Double; converting one to the other is left to the caller.
        ''' </summary>
        Public Class poll_counter
            Property TimeSlice As Date
            Property PollCount As Integer
        End Class

        Public Class poll_counter_temp
            Property TimeSlice As Double
            Property PollCount As Integer
        End Class


        ''' <summary>
        ''' Number of polls counted for one scheme.
        ''' </summary>
        Public Class poll_requests_counter
            Property SchemeGUID As String
            Property PollCount As Integer
        End Class

        ''' <summary>
        ''' poll_reload targets a scheme, group or account by GUID, with an action ID and a date
        ''' limit for that action.
        ''' </summary>
        Public Class poll_reload
            Property GUID As String
            Property SchemeGUID As String
            Property GroupGUID As String
            Property AccountGUID As String
            Property PollActionID As String
            Property PollDateLimit As Date
            Property CreatedDate As Date
        End Class

        ' POLL

        Public Class poll_message_extended
            ''' <summary>
            ''' poll_message_extended describes a message shown to the polling client: its level and
            ''' text plus window size, modality, fade-in time in milliseconds, border, position and
            ''' top-most flag.
            ''' </summary>
            Property PollMessageID As String
            Property MessageLevel As Integer
            Property Message As String

            Property Width As Integer
            Property Height As Integer
            Property Modal As Boolean
            Property FadeInMS As Integer
            Property FormBorder As Boolean

            Property Position As Integer
            Property TopMost As Boolean
        End Class

        ''' <summary>
        ''' LicenseKeyStatusFromPoll combines the license state of a key with the number of phone
        ''' IDs found for it and the resulting phone status.
        ''' </summary>
        Public Class LicenseKeyStatusFromPoll
            Property LicenseKey As String
            Property IsActive As Boolean
            Property IsTestKey As Boolean
            Property Deleted As Boolean
            Property LicenseDate As Date
            Property ValidUntil As Date
            Property PhoneIdsFound As Integer
            ''' <summary>
            ''' The setter depends on PhoneIdsFound, so assign PhoneIdsFound first. While it is 0,
            ''' which is also its value on a new instance, any assigned status is stored as
            ''' Registered. Example: with PhoneIdsFound = 0, assigning any status stores Registered;
            ''' with PhoneIdsFound = 2 the value is stored as given. Changing PhoneIdsFound later
            ''' does not re-check the status already stored.
            ''' </summary>
            Public Property PhoneStatus As HelpersAutoprov.Enums.PhoneStatus
                Get
                    Return _phoneStatus
                End Get
                Set(value As HelpersAutoprov.Enums.PhoneStatus)
                    If Me.PhoneIdsFound = 0 Then
                        value = HelpersAutoprov.Enums.PhoneStatus.Registered
                    End If
                    _phoneStatus = value
                End Set
            End Property
#Disable Warning IDE1006 ' Naming Styles
            ''' <summary>
            ''' Only the setter writes this field, so a new instance reads as the enum's zero value
            ''' until the setter runs.
            ''' </summary>
            Private _phoneStatus As HelpersAutoprov.Enums.PhoneStatus
#Enable Warning IDE1006 ' Naming Styles
        End Class

        ''' <summary>
        ''' logs_poll_force_demo logs a poll answered in forced demo mode, with a counter, the key,
        ''' phone ID, reason code, request URI and the scheme's description beside its GUID.
        ''' </summary>
        Public Class logs_poll_force_demo

            Property GUID As String
            Property Counter As Integer
            Property LicenseKey As String
            Property PhoneId As String
            Property Reason As Integer
            Property SchemeGUID As String
            Property ParentTagStr As String
            Property RequestURI As String
            Property RoboTimeStamp As Date

            Property SchemeDescription As String
        End Class


    End Class

    Public Class TEMP_Provisionint

    End Class
    ''' <summary>
    ''' Config is read and written through XML serialization. Each property maps to a snake_case
    ''' element through its attribute, so renaming a property leaves the file format unchanged,
    ''' while changing an attribute string changes it. No root name is set here, so the serializer
    ''' uses the type name unless the caller supplies another.
    ''' </summary>
    Public Class Config
        <Xml.Serialization.XmlElement("app_init")>
        Property AppInit As Boolean
        <Xml.Serialization.XmlElement("app_check_db")>
        Property AppCheckDB As Boolean

        ''' <summary>
        ''' dbConnection is one db_connection element. DbType names the value 0, but Type is
        ''' declared Integer, so the file holds the number.
        ''' </summary>
        Class dbConnection
            Enum DbType
                mySQL = 0
            End Enum

            <Xml.Serialization.XmlElement("index")>
            Property Index As Integer

            <Xml.Serialization.XmlElement("id")>
            Property ID As String

            <Xml.Serialization.XmlElement("type")>
            Property Type As Integer

            <Xml.Serialization.XmlElement("connection_string")>
            Property ConnectionString As String
        End Class

        ''' <summary>
        ''' XmlArray plus XmlArrayItem give a db_connections element wrapping repeated db_connection
        ''' elements. If the wrapper is absent from the file, the list stays Nothing.
        ''' </summary>
        <Xml.Serialization.XmlArray("db_connections")>
        <Xml.Serialization.XmlArrayItem("db_connection")>
        Property dbConnections As List(Of dbConnection)

        <Xml.Serialization.XmlElement("auto_backup")>
        Property AutoBackup As Boolean

        <Xml.Serialization.XmlElement("auto_backup_timer")>
        Property AutoBackupTimer As Integer

        <Xml.Serialization.XmlElement("poll_counter_timer")>
        Property PollCounterTimer As Integer

        <Xml.Serialization.XmlElement("db_backup_enabled")>
        Property DbBackupEnabled As Boolean

        <Xml.Serialization.XmlElement("db_backup_timer")>
        Property DbBackupTimer As Integer

        <Xml.Serialization.XmlElement("db_backup_max_count")>
        Property DbBackupMaxCount As Integer

        ''' <summary>
        ''' Nests as license_check, then polling, then one element per flag, such as force_demo with
        ''' an enabled attribute. A missing flag element leaves that property Nothing, so check it
        ''' for Nothing before reading Enabled. A missing enabled attribute leaves Enabled False.
        ''' </summary>
        Class cls_LicenseCheck
            Class cls_Polling
                Class cls_EnableForceDemo
                    <Xml.Serialization.XmlAttribute("enabled")>
                    Property Enabled As Boolean
                End Class

                Class cls_ForceDemo_LicenseDeleted
                    <Xml.Serialization.XmlAttribute("enabled")>
                    Property Enabled As Boolean
                End Class

                Class cls_ForceDemo_LicenseDeactivated
                    <Xml.Serialization.XmlAttribute("enabled")>
                    Property Enabled As Boolean
                End Class

                Class cls_ForceDemo_LicenseExpired
                    <Xml.Serialization.XmlAttribute("enabled")>
                    Property Enabled As Boolean
                End Class

                Class cls_ForceDemo_PhoneUnregistered
                    <Xml.Serialization.XmlAttribute("enabled")>
                    Property Enabled As Boolean
                End Class

                Class cls_ForceDemo_PhoneBanned
                    <Xml.Serialization.XmlAttribute("enabled")>
                    Property Enabled As Boolean
                End Class

                <Xml.Serialization.XmlElement("force_demo")>
                Property ForceDemo As cls_EnableForceDemo

                <Xml.Serialization.XmlElement("force_demo_license_deleted")>
                Property ForceDemo_LicenseDeleted As cls_ForceDemo_LicenseDeleted

                <Xml.Serialization.XmlElement("force_demo_license_deactivated")>
                Property ForceDemo_LicenseDeactivated As cls_ForceDemo_LicenseDeactivated

                <Xml.Serialization.XmlElement("force_demo_license_expired")>
                Property ForceDemo_LicenseExpired As cls_ForceDemo_LicenseExpired

                <Xml.Serialization.XmlElement("force_demo_phone_unregistered")>
                Property ForceDemo_PhoneUnregistered As cls_ForceDemo_PhoneUnregistered

                <Xml.Serialization.XmlElement("force_demo_phone_banned")>
                Property ForceDemo_PhoneBanned As cls_ForceDemo_PhoneBanned
            End Class
            <Xml.Serialization.XmlElement("polling")>
            Property Polling As cls_Polling
        End Class
        <Xml.Serialization.XmlElement("license_check")>
        Property LicenseCheck As cls_LicenseCheck

        ''' <summary>
        ''' ServerSync is one server_sync entry; TimeStamp is written in xs:dateTime form.
        ''' </summary>
        Class ServerSync
            <Xml.Serialization.XmlElement("enabled")>
            Property Enabled As Boolean

            <Xml.Serialization.XmlElement("type")>
            Property Type As Integer

            <Xml.Serialization.XmlElement("time_stamp")>
            Property TimeStamp As Date

            <Xml.Serialization.XmlElement("description")>
            Property Description As String

            <Xml.Serialization.XmlElement("is_bg_task")>
            Property IsBgTask As Boolean

            <Xml.Serialization.XmlElement("bg_task_timer_in_minutes")>
            Property BgTaskTimerInMinutes As Integer

            <Xml.Serialization.XmlElement("save_xml_results")>
            Property SaveXmlResults As Boolean

            <Xml.Serialization.XmlElement("xml_results_folder")>
            Property XmlResultsFolder As String
        End Class
        <Xml.Serialization.XmlArray("server_syncs")>
        <Xml.Serialization.XmlArrayItem("server_sync")>
        Property ServerSyncs As List(Of ServerSync)

        ''' <summary>
        ''' The XmlEnum strings make the XML text the number, not the member name: a type element
        ''' containing 3011 reads as ReloadPollData. Text that matches no XmlEnum value makes
        ''' deserialization fail.
        ''' </summary>
        Class Enums

            Enum InteractionType
                <Xml.Serialization.XmlEnum("0")>
                NotSet = 0

                <Xml.Serialization.XmlEnum("1011")>
                ReloadLicense = 1011
                <Xml.Serialization.XmlEnum("2011")>
                ReloadProfiles = 2011
                <Xml.Serialization.XmlEnum("3011")>
                ReloadPollData = 3011
                <Xml.Serialization.XmlEnum("4011")>
                ReloadBrandParamSalts = 4011
            End Enum

            Enum ServiceType
                <Xml.Serialization.XmlEnum("2111")>
                ObnorelAdminRequests = 2111
            End Enum

        End Class

        ''' <summary>
        ''' Service.Type uses ServiceType, which has a single member, so any other number in a
        ''' service entry fails deserialization.
        ''' </summary>
        Class Service
            <Xml.Serialization.XmlElement("enabled")>
            Property Enabled As Boolean

            <Xml.Serialization.XmlElement("type")>
            Property Type As Enums.ServiceType

            <Xml.Serialization.XmlElement("description")>
            Property Description As String

            <Xml.Serialization.XmlElement("uri")>
            Property URI As String
        End Class
        <Xml.Serialization.XmlArray("services")>
        <Xml.Serialization.XmlArrayItem("service")>
        Property Services As List(Of Service)

        <Xml.Serialization.XmlElement("log_license_validation")>
        Property LogLicenseValidation As Boolean

        <Xml.Serialization.XmlElement("log_software_sign")>
        Property LogSoftwareSign As Boolean

        <Xml.Serialization.XmlElement("log_software_patch_info")>
        Property LogSoftwarePatchInfo As Boolean

        ''' <summary>
        ''' Each log entry is written as attributes of a log element: type, license_key and
        ''' phone_id, all as strings.
        ''' </summary>
        Class Log
            <Xml.Serialization.XmlAttribute("type")>
            Property Type As String

            <Xml.Serialization.XmlAttribute("license_key")>
            Property LicenseKey As String

            <Xml.Serialization.XmlAttribute("phone_id")>
            Property PhoneID As String
        End Class
        <Xml.Serialization.XmlArray("logging")>
        <Xml.Serialization.XmlArrayItem("log")>
        Property Logging As List(Of Log)

        ''' <summary>
        ''' An interaction pairs an InteractionType with the time stamp it refers to, both as child
        ''' elements.
        ''' </summary>
        Class Interaction
            <Xml.Serialization.XmlElement("type")>
            Property Type As Enums.InteractionType

            <Xml.Serialization.XmlElement("time_stamp")>
            Property TimeStamp As Date
        End Class
        <Xml.Serialization.XmlArray("interactions")>
        <Xml.Serialization.XmlArrayItem("interaction")>
        Property Interactions As List(Of Interaction)

    End Class

    ''' <summary>
    ''' Nests as customer elements with CustomerGUID and Description attributes, each holding
    ''' extern_scheme elements with SchemeGUID and Description. XmlElement on a list writes repeated
    ''' elements with no wrapper, unlike the XmlArray lists in Config.
    ''' </summary>
    Public Class ExternSchemesDefinition
        Class Customer
            Class ExternScheme
                <Xml.Serialization.XmlAttribute("SchemeGUID")>
                Property SchemeGUID As String
                <Xml.Serialization.XmlAttribute("Description")>
                Property Description As String
            End Class
            <Xml.Serialization.XmlAttribute("CustomerGUID")>
            Property CustomerGUID As String
            <Xml.Serialization.XmlAttribute("Description")>
            Property Description As String
            <Xml.Serialization.XmlElement("extern_scheme")>
            Property ExternSchemes As List(Of ExternScheme)

        End Class

        <Xml.Serialization.XmlElement("customer")>
        Property Customers As List(Of Customer)

    End Class

    ''' <summary>
    ''' Two layouts of the same account import file: Linear puts agent and SIP account fields into
    ''' attributes, Tree into child elements. Task Type and Description are attributes in both, and
    ''' both wrap lists in Tasks, Agents and SipAccounts. A file must be read with the class
    ''' matching its layout; the serializer ignores the unmatched form, so those fields come back at
    ''' their defaults.
    ''' </summary>
    Public Class XmlAccountsImporter
        Public Class Enums
            ''' <summary>
            ''' XML text is the number: a Type attribute of 3011 reads as InsertAccounts and 3091 as
            ''' RemoveAccounts.
            ''' </summary>
            Enum TaskType
                <Xml.Serialization.XmlEnum("3011")>
                InsertAccounts = 3011
                <Xml.Serialization.XmlEnum("3091")>
                RemoveAccounts = 3091
            End Enum

            ''' <summary>
            ''' Written as 0 to 5 in the file; 0 maps to Disabled.
            ''' </summary>
            Enum ProvisioningCriteria
                <Xml.Serialization.XmlEnum("0")>
                Disabled = 0
                <Xml.Serialization.XmlEnum("1")>
                WindowsUser = 1
                <Xml.Serialization.XmlEnum("2")>
                WindowsWorkgroup = 2
                <Xml.Serialization.XmlEnum("3")>
                WindowsDomain = 3
                <Xml.Serialization.XmlEnum("4")>
                WindowsComputerName = 4
                <Xml.Serialization.XmlEnum("5")>
                ComputerIPAddress = 5
            End Enum
        End Class
        Public Class Linear

            ''' <summary>
            ''' Linear example: a Task with Type and Description attributes holds Agents, each Agent
            ''' carries its fields as attributes and holds SipAccounts whose SipAccount elements
            ''' carry Index, DisplayName, Username, AuthUsername and Password as attributes.
            ''' </summary>
            Class Task
                Class Agent
                    Class SipAccount
                        <Xml.Serialization.XmlAttribute("Index")>
                        Property Index As Integer
                        <Xml.Serialization.XmlAttribute("DisplayName")>
                        Property DisplayName As String
                        <Xml.Serialization.XmlAttribute("Username")>
                        Property Username As String
                        <Xml.Serialization.XmlAttribute("AuthUsername")>
                        Property AuthUsername As String
                        <Xml.Serialization.XmlAttribute("Password")>
                        Property Password As String
                    End Class


                    <Xml.Serialization.XmlArray("SipAccounts")>
                    <Xml.Serialization.XmlArrayItem("SipAccount")>
                    Property SipAccounts As List(Of SipAccount)
                    <Xml.Serialization.XmlAttribute("IntUsername")>
                    Property IntUsername As String
                    <Xml.Serialization.XmlAttribute("IntPassword")>
                    Property IntPassword As String
                    <Xml.Serialization.XmlAttribute("CostUnit")>
                    Property CostUnit As String
                    <Xml.Serialization.XmlAttribute("LastModified")>
                    Property LastModified As Date
                    <Xml.Serialization.XmlAttribute("SchemeGUID")>
                    Property SchemeGUID As String
                    <Xml.Serialization.XmlAttribute("GroupGUID")>
                    Property GroupGUID As String
                    <Xml.Serialization.XmlAttribute("Active")>
                    Property Active As Boolean
                    <Xml.Serialization.XmlAttribute("CRMAgentGUID")>
                    Property CRMAgentGUID As String
                    <Xml.Serialization.XmlAttribute("CRMSecurityToken")>
                    Property CRMSecurityToken As String
                    <Xml.Serialization.XmlAttribute("FirstName")>
                    Property FirstName As String
                    <Xml.Serialization.XmlAttribute("LastName")>
                    Property LastName As String

                    <Xml.Serialization.XmlAttribute("PCProvisioningCriteria")>
                    Property PCProvisioningCriteria As XmlAccountsImporter.Enums.ProvisioningCriteria

                    <Xml.Serialization.XmlAttribute("PCProvisioningAuth")>
                    Property PCProvisioningAuth As String
                End Class
                <Xml.Serialization.XmlArray("Agents")>
                <Xml.Serialization.XmlArrayItem("Agent")>
                Property Agents As List(Of Agent)
                <Xml.Serialization.XmlAttribute("Type")>
                Property Type As XmlAccountsImporter.Enums.TaskType ' UPDATED VERSION 2020-05-25
                <Xml.Serialization.XmlAttribute("Description")>
                Property Description As String
            End Class
            <Xml.Serialization.XmlArray("Tasks")>
            <Xml.Serialization.XmlArrayItem("Task")>
            Property Tasks As List(Of Task)

        End Class

        ''' <summary>
        ''' Tree example: the same SipAccount appears as an element with Index, DisplayName,
        ''' Username, AuthUsername and Password child elements, and agent fields are child elements
        ''' too.
        ''' </summary>
        Public Class Tree

            Class Task
                Class Agent
                    Class SipAccount
                        <Xml.Serialization.XmlElement("Index")>
                        Property Index As Integer
                        <Xml.Serialization.XmlElement("DisplayName")>
                        Property DisplayName As String
                        <Xml.Serialization.XmlElement("Username")>
                        Property Username As String
                        <Xml.Serialization.XmlElement("AuthUsername")>
                        Property AuthUsername As String
                        <Xml.Serialization.XmlElement("Password")>
                        Property Password As String

                    End Class

                    <Xml.Serialization.XmlArray("SipAccounts")>
                    <Xml.Serialization.XmlArrayItem("SipAccount")>
                    Property SipAccounts As List(Of SipAccount)

                    <Xml.Serialization.XmlElement("IntUsername")>
                    Property IntUsername As String
                    <Xml.Serialization.XmlElement("IntPassword")>
                    Property IntPassword As String
                    <Xml.Serialization.XmlElement("CostUnit")>
                    Property CostUnit As String


                    <Xml.Serialization.XmlElement("LastModified")>
                    Property LastModified As Date
                    <Xml.Serialization.XmlElement("SchemeGUID")>
                    Property SchemeGUID As String
                    <Xml.Serialization.XmlElement("GroupGUID")>
                    Property GroupGUID As String
                    <Xml.Serialization.XmlElement("Active")>
                    Property Active As Boolean
                    <Xml.Serialization.XmlElement("CRMAgentGUID")>
                    Property CRMAgentGUID As String
                    <Xml.Serialization.XmlElement("CRMSecurityToken")>
                    Property CRMSecurityToken As String
                    <Xml.Serialization.XmlElement("FirstName")>
                    Property FirstName As String
                    <Xml.Serialization.XmlElement("LastName")>
                    Property LastName As String
                    <Xml.Serialization.XmlElement("PCProvisioningCriteria")>
                    Property PCProvisioningCriteria As XmlAccountsImporter.Enums.ProvisioningCriteria
                    <Xml.Serialization.XmlElement("PCProvisioningAuth")>
                    Property PCProvisioningAuth As String
                End Class
                <Xml.Serialization.XmlArray("Agents")>
                <Xml.Serialization.XmlArrayItem("Agent")>
                Property Agents As List(Of Agent)

                ' UPDATED VERSION 2020-05-25
                <Xml.Serialization.XmlAttribute("Type")>
                Property Type As XmlAccountsImporter.Enums.TaskType
                <Xml.Serialization.XmlAttribute("Description")>
                Property Description As String
            End Class
            <Xml.Serialization.XmlArray("Tasks")>
            <Xml.Serialization.XmlArrayItem("Task")>
            Property Tasks As List(Of Task)

        End Class

    End Class

    ''' <summary>
    ''' XmlAccountsImporter_Response reports an import run: counts of inserted groups, accounts and
    ''' credentials plus lists of exceptions and skips, which stay Nothing until assigned.
    ''' </summary>
    Public Class XmlAccountsImporter_Response

        ''' <summary>
        ''' Members with the same name share a code with ExType for 9015 to 9027 and for 9041, but
        ''' the four SIP account length codes differ. SipAccount_Username_ValueTooLong is 9045 here
        ''' and 9005 in ExType, so convert between the two enums by name, not by number.
        ''' </summary>
        Enum SkipReason
            TimeStampSkip = 2011
            CRMAgentGUID_Empty = 9013
            CRMAgentGUID_ValueTooLong = 9015
            CRMSecurityToken_ValueTooLong = 9017
            Firstname_ValueTooLong = 9021
            Lastname_ValueTooLong = 9023

            IntUsername_ValueTooLong = 9025
            IntPassword_ValueTooLong = 9027

            SipAccountIndex_Value_shoul_be_between_0_and_9 = 9041

            SipAccount_DisplayName_ValueTooLong = 9043
            SipAccount_Username_ValueTooLong = 9045
            SipAccount_AuthUsername_ValueTooLong = 9047
            SipAccount_Password_ValueTooLong = 9049
        End Enum

        ''' <summary>
        ''' ExType adds codes for failures that stop processing: a general error, unreadable XML,
        ''' empty or unknown scheme and group GUIDs, and an empty agent GUID.
        ''' </summary>
        Enum ExType
            InternalServerError = 500
            ReadXmlException = 1011

            EmptySchemeGUID = 2001
            EmptyGroupGUID = 2003
            EmptyAgentGUID = 2005

            SchemeNotFound = 3011
            GroupNotFound = 3013

            CRMAgentGUID_ValueTooLong = 9015
            CRMSecurityToken_ValueTooLong = 9017

            Firstname_ValueTooLong = 9021
            Lastname_ValueTooLong = 9023

            IntUsername_ValueTooLong = 9025
            IntPassword_ValueTooLong = 9027


            SipAccountIndex_Value_shoul_be_between_0_and_9 = 9041
            SipAccount_DisplayName_ValueTooLong = 9003
            SipAccount_Username_ValueTooLong = 9005
            SipAccount_AuthUsername_ValueTooLong = 9007
            SipAccount_Password_ValueTooLong = 9009
        End Enum

        ''' <summary>
        ''' Inside this class, Exception means this nested record, not System.Exception, so
        ''' Exceptions holds these records; code in this scope that needs the system type must
        ''' qualify it.
        ''' </summary>
        Class Exception
            Property ExceptionType As ExType
            Property ExceptionMessage As String

            ''' <summary>
            ''' GUIDs names the records that an exception concerns.
            ''' </summary>
            Property GUIDs As List(Of String)

        End Class

        ''' <summary>
        ''' Skip records one skipped agent by CRMAgentGUID, the reason, and the offending value as
        ''' text.
        ''' </summary>
        Class Skip
            Property Reason As SkipReason
            Property CRMAgentGUID As String
            Property SkippedValue As String
        End Class

        Property CountInsertsGroups As Integer

        Property CountInsertsAccounts As Integer

        Property CountInsertsAccountCredentials As Integer

        Property Exceptions As List(Of Exception)

        Property Skips As List(Of Skip)

    End Class

    ''' <summary>
    ''' The version is held both as text, in ProductVersion and BuildNumber, and as
    ''' SoftwareVersionInt; nothing here derives one from the other.
    ''' </summary>
    Public Class SoftwareTemplateFileInfo
        Property FileName As String
        Property FilePath As String
        Property ProductVersion As String
        Property BuildNumber As String
        Property SoftwareVersionInt As Integer
        Property MSIEnabled As Boolean

    End Class

    ''' <summary>
    ''' API_Licensing holds response shapes of the licensing API; ActivatePreparingLicense returns
    ''' the key, its date, customer number, scheme, counts and status.
    ''' </summary>
    Public Class API_Licensing
        Public Class ResponseObjects
            Public Class ActivatePreparingLicense
                Property LicenseKey As String
                Property LicenseDate As Date
                Property CustomerNumber As String
                Property SchemeGUID As String
                Property LICID As String
                ''' <summary>
                ''' LicenseCount, RegisteredItems and Registered are set independently; nothing here
                ''' computes Registered from the two counts.
                ''' </summary>
                Property LicenseCount As Integer
                Property RegisteredItems As Integer
                Property Registered As Boolean
                Property LicenseStatus As Enums.LicenseStatus
            End Class

        End Class

    End Class

End Class
End Namespace
