' Makes sure the application's database tables exist with the expected fields, then seeds starting
' data. CheckDbTables picks a per-engine table checker from GetDbType. On a primary server it then
' looks for an empty base configuration and copies account logins into the separate credentials
' table. CheckBasicConfiguration does no import itself: it only records what it finds in two
' shared fields, which are exposed read-only for other code. CheckDefaultConfig and
' CheckDefaultAgent are separate public entry points that each insert one starting row into an
' empty table, so the table checks must run before them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports AutoprovConsts
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic.SQL2.MySQL

Namespace HelpersAutoprov
Partial Public Class Queries
    Partial Public Class CheckDB

#Region "Properties"
        ''' <summary>
        ''' Starts False. CheckBasicConfiguration only ever sets it to True, so a later call that
        ''' finds the base tables filled leaves it True.
        ''' </summary>
        Private Shared pImportBaseConfiguration As Boolean
        Public Shared ReadOnly Property ImportBaseConfiguration() As Boolean
            Get
                Return pImportBaseConfiguration
            End Get
        End Property

        ''' <summary>
        ''' Is Nothing until CheckBasicConfiguration finds a non-empty base configuration file, so
        ''' readers should test ImportBaseConfiguration before using it.
        ''' </summary>
        Private Shared pBaseConfigurationData As Byte()
        Public Shared ReadOnly Property BaseConfigurationData() As Byte()
            Get
                Return pBaseConfigurationData
            End Get
        End Property

#End Region


        ''' <summary>
        ''' Only the MySQL branch receives the licensing flags. The method returns True on every
        ''' path, and the Boolean from UpdateAccountCredentials is discarded.
        ''' </summary>
        Public Shared Function CheckDbTables(serverType As XLicense.Enums.ServerType, licensingEnabled As Boolean, licensingUseInternRequest As Boolean) As Boolean
            ' A database type without a Case here skips table checking but still runs the
            ' primary-server steps below.
            Select Case GetDbType()
                Case dbTypes.MySQL
                    MySQL.CheckDB(licensingEnabled, licensingUseInternRequest)

                Case dbTypes.OleDB
                    ' The OleDB and SQLite checkers take no arguments, so both licensing flags
                    ' affect only the MySQL branch.
                    OleDB.CheckDB()

                Case dbTypes.SQLite
                    SQLite.CheckDB()

            End Select

            ' Seeding runs after the table checks so that the tables it reads already exist. Any
            ' other server type skips both steps.
            If serverType = XLicense.Enums.ServerType.Primary Then
                CheckBasicConfiguration()
                UpdateAccountCredentials()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Decides whether the shipped base configuration should be imported. It counts the rows of
        ''' the scheme, parameter and message tables together and loads the file only when all three
        ''' are empty.
        ''' </summary>
        Private Shared Sub CheckBasicConfiguration()
            Dim baseTables As AutoprovConsts.dbTables() = {AutoprovConsts.dbTables.ninja_schemes, AutoprovConsts.dbTables.ninja_params, AutoprovConsts.dbTables.ninja_messages}
            Dim cntTableRows As Integer = 0
            For Each baseTable As AutoprovConsts.dbTables In baseTables
                ' Counts are summed, so a single row in any of the three tables blocks the import.
                ' For example, 0 schemes, 2 params and 0 messages give 2, and nothing is loaded.
                cntTableRows += SELECT_COUNT_FROM_TABLE(DB.GetTableName(baseTable), "")
            Next
            If cntTableRows = 0 Then
                ' Uses HttpContext.Current, so this must run while an ASP.NET request is being
                ' handled. Outside a request Current is Nothing and this line throws.
                Dim baseConfigurationPath As String = String.Format("{0}App_Data\base_configuration.bin", HttpContext.Current.Request.PhysicalApplicationPath)

                Dim byArr As Byte()
                byArr = InOut.FileToByteArray("", baseConfigurationPath)

                ' A missing or zero-length file leaves both shared fields as they were.
                If byArr IsNot Nothing AndAlso byArr.Length > 0 Then
                    pImportBaseConfiguration = True
                    pBaseConfigurationData = byArr
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gives every account that has no credentials row one such row, built from the login
        ''' columns of the account itself. Returns False when nothing needed copying; otherwise it
        ''' returns what SaveMultiRows reports.
        ''' </summary>
        Private Shared Function UpdateAccountCredentials() As Boolean
            Dim result As Boolean = False

            Dim tableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tableName_cred As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)

            ' Both tables are loaded whole, and matching is done in memory with DataTable.Select
            ' rather than with a join in the database.
            Dim tableData As DataTable = SELECT_FROM_TABLE(tableName, "", "")
            Dim tableData_cred As DataTable = SELECT_FROM_TABLE(tableName_cred, "", "")

            Dim rowlist As New List(Of List(Of FieldValue))

            For Each DR As DataRow In tableData.Rows
                ' Zero matches on AccountGUID means the account has no credentials yet. An account
                ' that already has any credentials row is left alone, so repeated calls add
                ' nothing new.
                Dim selectCred As DataRow() = tableData_cred.Select(String.Format("AccountGUID='{0}'", DR("GUID")))
                If selectCred.Length = 0 Then
                    ' Depends only on the columns of the loaded table, not on the row. If any of
                    ' the four columns is absent, no row is copied and the method returns False.
                    If tableData.Columns.Contains("DisplayName") And tableData.Columns.Contains("Username") And tableData.Columns.Contains("AuthUsername") And tableData.Columns.Contains("Password") Then
                        Dim fieldvalues As New List(Of FieldValue)
                        fieldvalues.Add(New FieldValue("AccountGUID", DR("GUID")))
                        ' Every copied set is stored as credentials index 0.
                        fieldvalues.Add(New FieldValue("CredentialsIndex", 0))
                        fieldvalues.Add(New FieldValue("DisplayName", DR("DisplayName")))
                        fieldvalues.Add(New FieldValue("Username", DR("Username")))
                        fieldvalues.Add(New FieldValue("AuthUsername", DR("AuthUsername")))
                        fieldvalues.Add(New FieldValue("Password", DR("Password")))
                        rowlist.Add(fieldvalues)
                    End If
                End If
            Next

            If rowlist.Count > 0 Then
                ' The field lists carry no GUID value of their own; the key column and its type
                ' are passed to SaveMultiRows separately.
                result = SaveMultiRows(tableName_cred, rowlist, "GUID", GetType(String), 0)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Inserts one active configuration row when the count of rows with Deleted=0 is zero. A
        ''' table that holds only deleted rows therefore also gets a new row.
        ''' </summary>
        Public Shared Sub CheckDefaultConfig()
            Dim tableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration)
            If SELECT_COUNT_FROM_TABLE(tableName, "Deleted=0") = 0 Then
                Dim arFieldValues As New ArrayList
                ' The same generated value is written as the GUID field and passed as the key to
                ' SaveRow, so the two must stay identical.
                Dim rowGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                arFieldValues.Add(New FieldValue("GUID", rowGUID))
                arFieldValues.Add(New FieldValue("active", 1))
                arFieldValues.Add(New FieldValue("AprTemplatePath", "c:\xwcg\xwcg_template.apr"))
                arFieldValues.Add(New FieldValue("DownloadContentType", "application/apr"))
                arFieldValues.Add(New FieldValue("DownloadFileName", "key.apr"))
                arFieldValues.Add(New FieldValue("UseCryptedParams", 1))

                SaveRow(tableName, arFieldValues, "GUID", rowGUID, True)
            End If
        End Sub

        ''' <summary>
        ''' Same pattern as CheckDefaultConfig, for a super-admin agent. It inserts only when no
        ''' agent row has Deleted=0.
        ''' </summary>
        Public Shared Sub CheckDefaultAgent()
            Dim tableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
            If SELECT_COUNT_FROM_TABLE(tableName, "Deleted=0") = 0 Then
                Dim arFieldValues As New ArrayList
                Dim rowGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                arFieldValues.Add(New FieldValue("GUID", rowGUID))
                arFieldValues.Add(New FieldValue("active", 1))
                arFieldValues.Add(New FieldValue("isSuperAdmin", 1))
                arFieldValues.Add(New FieldValue("Rights", ""))
                arFieldValues.Add(New FieldValue("Schemes", ""))
                arFieldValues.Add(New FieldValue("LoginName", "1"))
                arFieldValues.Add(New FieldValue("LoginPsw", "1"))
                arFieldValues.Add(New FieldValue("Salutation", 0))
                arFieldValues.Add(New FieldValue("Firstname", "Super"))
                arFieldValues.Add(New FieldValue("Lastname", "Admin"))
                arFieldValues.Add(New FieldValue("Email", "superadmin@mydomain.com"))
                ' Deleted is written explicitly as 0, so the next call counts this row and does
                ' not insert a second agent.
                arFieldValues.Add(New FieldValue("Deleted", 0))

                SaveRow(tableName, arFieldValues, "GUID", rowGUID, True)
            End If
        End Sub

        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

            ''' <summary>
            ''' Checks the core tables unconditionally, then two optional groups. The groups are
            ''' gated independently: with licensingEnabled False and licensingUseInternRequest True,
            ''' the eight request tables are checked but none of the license tables are.
            ''' </summary>
            Friend Shared Sub CheckDB(licensingEnabled As Boolean, licensingUseInternRequest As Boolean)
                agents()
                accounts()
                account_credentials()
                app_settings()
                autobackup()
                configuration()
                contact_groups()
                contacts()
                files()
                forms()
                groups()
                logs()
                message_editor()
                messages()
                params()
                poll_requests()
                poll_messages()
                poll_reload()
                poll_counter()
                poll_incoming()
                poll_incoming_month_distinct()
                schemes()
                db_logs()

                If licensingEnabled Then
                    ninja_keys_license_api_ip_restrictions()
                    ' This is the only table check that receives the intern-request flag.
                    ninja_keys_license_codes(licensingUseInternRequest)
                    ninja_keys_license_codes_phoneids()
                    ninja_keys_license_codes_params()
                    ninja_keys_license_codes_logs()
                    ninja_keys_license_error_logs()
                    sync_phoneids_deletes()
                    sync_phoneids_updates()
                    logs_poll_force_demo()
                    license_check_yoda()
                End If

                If licensingUseInternRequest Then
                    ninja_keys_request_customers()
                    ninja_keys_request_license()
                    ninja_keys_request_license_history()
                    ninja_keys_request_license_calculation()
                    ninja_keys_request_license_calculation_updates()
                    ninja_keys_request_license_calculation_cancellations()
                    ninja_keys_request_license_calculation_hardcopy()
                    ninja_keys_license_pricing()
                End If
            End Sub

#Region "Tabellen"
#Region "ninja_configuration"
            ''' <summary>
            ''' In every field list, the third TableField argument names the field listed just
            ''' before it, and the first field passes an empty string. To insert a field, give the
            ''' new entry its predecessor's name and change the following entry to point at the new
            ''' one.
            ''' </summary>
            Private Shared Sub configuration()
                Dim fields As New ArrayList
                ' In the tables that have a GUID field, it comes first and is given True as the
                ' sixth argument.
                fields.Add(New TableField("GUID", FieldType._Text, "", , , True))
                fields.Add(New TableField("Active", FieldType._Bool, "GUID"))
                fields.Add(New TableField("AprTemplatePath", FieldType._Password, "Active"))
                fields.Add(New TableField("DownloadContentType", FieldType._Password, "AprTemplatePath"))
                fields.Add(New TableField("DownloadFileName", FieldType._Password, "DownloadContentType"))
                fields.Add(New TableField("UseCryptedParams", FieldType._Password, "DownloadFileName"))
                fields.Add(New TableField("Deleted", FieldType._Bool, "UseCryptedParams"))
                fields.Add(New TableField("RoboTimeStamp", FieldType._Timestamp, "Deleted", True))
                ' The name comes from DB.GetTableName, the same way CheckDefaultConfig resolves
                ' it, so both work on one table.
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), fields)
            End Sub
#End Region

#Region "ninja_app_settings"
            ''' <summary>
            ''' This table has no GUID. SettingType takes the first place and gets "0" as the fifth
            ''' argument and True as the sixth. Here the fourth argument True sits on SettingData
            ''' instead of on RoboTimeStamp.
            ''' </summary>
            Private Shared Sub app_settings()
                Dim fields As New ArrayList
                fields.Add(New TableField("SettingType", FieldType._Int, "", , "0", True))
                fields.Add(New TableField("SettingName", FieldType._Text, "SettingType"))
                fields.Add(New TableField("SettingValue", FieldType._Password, "SettingName"))
                fields.Add(New TableField("SettingData", FieldType._Binary, "SettingValue", True))
                fields.Add(New TableField("RoboTimeStamp", FieldType._Timestamp, "SettingData"))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), fields)
            End Sub
#End Region

#Region "ninja_agents"
            ''' <summary>
            ''' Must include every column that CheckDefaultAgent writes. That method spells active
            ''' and isSuperAdmin in a different case from the names here.
            ''' </summary>
            Private Shared Sub agents()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType._Text, "", , , True))
                fields.Add(New TableField("Active", FieldType._Bool, "GUID"))
                fields.Add(New TableField("IsSuperAdmin", FieldType._Bool, "Active"))
                fields.Add(New TableField("Rights", FieldType._Password, "IsSuperAdmin"))
                fields.Add(New TableField("Schemes", FieldType._Password, "Rights"))
                fields.Add(New TableField("LoginName", FieldType._Text, "Schemes"))
                fields.Add(New TableField("LoginPsw", FieldType._Text, "LoginName"))
                fields.Add(New TableField("Salutation", FieldType._Bool, "LoginPsw"))
                fields.Add(New TableField("Firstname", FieldType._GermanText, "Salutation"))
                fields.Add(New TableField("Lastname", FieldType._GermanText, "Firstname"))
                fields.Add(New TableField("Email", FieldType._Password, "Lastname"))
                fields.Add(New TableField("CreatedDate", FieldType._DateTime, "Email"))
                fields.Add(New TableField("Deleted", FieldType._Bool, "CreatedDate"))
                fields.Add(New TableField("RoboTimeStamp", FieldType._Timestamp, "Deleted", True))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), fields)
            End Sub
#End Region

#Region "ninja_accounts"
            ''' <summary>
            ''' Has no DisplayName, Username, AuthUsername or Password field.
            ''' UpdateAccountCredentials copies from this table only when the loaded table still
            ''' contains all four.
            ''' </summary>
            Private Shared Sub accounts()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType._Text, "", , , True))
                fields.Add(New TableField("CRMAgentGUID", FieldType._Text, "GUID"))
                fields.Add(New TableField("SchemeGUID", FieldType._Text, "CRMAgentGUID"))
                fields.Add(New TableField("GroupGUID", FieldType._Text, "SchemeGUID"))
                fields.Add(New TableField("active", FieldType._Bool, "GroupGUID"))
                fields.Add(New TableField("description", FieldType._GermanText, "active"))
                fields.Add(New TableField("pollIndex", FieldType._SmallInt, "description"))
                fields.Add(New TableField("intUsername", FieldType._GermanText, "pollIndex"))
                fields.Add(New TableField("intPassword", FieldType._GermanText, "intUsername"))
                fields.Add(New TableField("pcInfo", FieldType._Password, "intPassword"))
                fields.Add(New TableField("CostUnit", FieldType._Password, "pcInfo"))
                fields.Add(New TableField("CRMSecurityToken", FieldType._Text, "CostUnit"))
                fields.Add(New TableField("Deleted", FieldType._Bool, "CRMSecurityToken"))
                fields.Add(New TableField("RoboTimeStamp", FieldType._Timestamp, "Deleted", True))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), fields)
            End Sub
#End Region

#Region "ninja_account_credentials"
            ''' <summary>
            ''' Holds exactly the columns UpdateAccountCredentials writes, plus GUID and
            ''' RoboTimeStamp. Here RoboTimeStamp gets no fourth argument.
            ''' </summary>
            Private Shared Sub account_credentials()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType._Text, "", , , True))
                fields.Add(New TableField("AccountGUID", FieldType._Text, "GUID"))
                fields.Add(New TableField("CredentialsIndex", FieldType._SmallInt, "AccountGUID"))
                fields.Add(New TableField("DisplayName", FieldType._GermanText, "CredentialsIndex"))
                fields.Add(New TableField("Username", FieldType._GermanText, "DisplayName"))
                fields.Add(New TableField("AuthUsername", FieldType._GermanText, "Username"))
                fields.Add(New TableField("Password", FieldType._GermanText, "AuthUsername"))
                fields.Add(New TableField("RoboTimeStamp", FieldType._Timestamp, "Password"))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), fields)
            End Sub
#End Region

#Region "ninja_autobackup"
            ''' <summary>
            ''' Has no Deleted or RoboTimeStamp field. DataLength, CntRows and CntErrors are
            ''' Decimal, while CntTables is Int.
            ''' </summary>
            Private Shared Sub autobackup()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType._Text, "", , , True))
                fields.Add(New TableField("DataLength", FieldType._Decimal, "GUID"))
                fields.Add(New TableField("CntTables", FieldType._Int, "DataLength"))
                fields.Add(New TableField("CntRows", FieldType._Decimal, "CntTables"))
                fields.Add(New TableField("CntErrors", FieldType._Decimal, "CntRows"))
                fields.Add(New TableField("CreatedDate", FieldType._DateTime, "CntErrors"))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), fields)
            End Sub
#End Region

#Region "ninja_contact_groups"
            ''' <summary>
            ''' ExternGUID uses _IntText, while the other GUID-named fields in these lists use
            ''' _Text.
            ''' </summary>
            Private Shared Sub contact_groups()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType._Text, "", , , True))
                fields.Add(New TableField("ExternGUID", FieldType._IntText, "GUID"))
                fields.Add(New TableField("SchemeGUID", FieldType._Text, "ExternGUID"))
                fields.Add(New TableField("Persistent", FieldType._Bool, "SchemeGUID"))
                fields.Add(New TableField("ReadOnly", FieldType._Bool, "Persistent"))
                fields.Add(New TableField("Expanded", FieldType._Bool, "ReadOnly"))
                fields.Add(New TableField("Designation", FieldType._GermanText, "Expanded"))
                fields.Add(New TableField("CreatedDate", FieldType._DateTime, "Designation"))
                fields.Add(New TableField("RoboTimeStamp", FieldType._Timestamp, "CreatedDate", True))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), fields)
            End Sub
#End Region
#End Region

        End Class

    End Class
End Class
End Namespace
