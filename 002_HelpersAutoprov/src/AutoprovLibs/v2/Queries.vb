' Builds and runs SQL for schemes, accounts, poll reloads, poll messages, parameter sets and
' licence data, and maps the result rows onto typed structures. Every method puts caller values
' inside quoted literals through SqlText, so the literal escaping matches the active database
' type. Table names are resolved once into shared fields, either in the private holder class or in
' per-class fields, and reused by every query. Several statements use MySQL-only syntax such as
' IF, NOW(), LIMIT and ON DUPLICATE KEY UPDATE. GetScheme relies on Params.GetParams, and
' parameter lookup for error messages falls back to the global error set.
Imports System.Text
Imports System.Data.Common

Imports HelpersObnorelPublic
Namespace AutoprovLibs.v2
''' <summary>
''' Contains all the queries that are not strongly related to a tool. All moved from tools-libs to this place. It could later contain all queries and the Database-class should never ever have this functions.
''' </summary>
Public Class Queries

    ''' <summary>
    ''' Holds the physical table names, each resolved by HelpersAutoprov.DB.GetTableName from the
    ''' table enum. The shared initializers run before the class is first used, so every query after
    ''' that reads the same cached names.
    ''' </summary>
    Private Class dbt
        Friend Shared Agents As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
        Friend Shared Schemes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Friend Shared Files As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files)
        Friend Shared Groups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Friend Shared Accounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Friend Shared AccountCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
        Friend Shared Params As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
        Friend Shared PollReload As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)
        Friend Shared PollMessages As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
        Friend Shared MessageEditor As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)
        Friend Shared LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Friend Shared LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared LicenseCodesLogs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
        Friend Shared NinjaKeysRequestCustomers As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_customers)
        Friend Shared SyncPhoneIdsDeletes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_deletes)
        Friend Shared SyncPhoneIdsUpdates As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_updates)
    End Class

    ''' <summary>
    ''' Returns the value as content of a quoted SQL string literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        ' A null value becomes empty text, so callers can pass Nothing and still get a valid,
        ' empty quoted literal.
        If (value Is Nothing) Then Return ""
        Dim s As String = value
        ' MySQL treats a backslash inside a string literal as an escape character, so backslashes
        ' are doubled only for that database type. Single quotes are then doubled for all types;
        ' for example O'Brien\x becomes O''Brien\\x on MySQL.
        If (SQL2.GetDbType = SQL2.dbTypes.MySql) Then s = s.Replace("\", "\\")
        Return s.Replace("'", "''")
    End Function

    Public class Scheme
        ''' <summary>
        ''' Finds a scheme whose GUID or phoneId equals the given value, adding active=1 and
        ''' deleted=0 filters only when asked. For example, GetScheme("abc", True, False) builds
        ''' "(GUID='abc' OR phoneId='abc') AND active=1". After the row is mapped, the scheme's
        ''' editor custom parameters are loaded by its GUID. The AlternativeSetup compiler value is
        ''' read from them, and the flag is set when that value is not empty.
        ''' </summary>
        Public Shared Function GetScheme(phoneId As String, mustBeActive As Boolean, mustBeNotDeleted As Boolean) As Structures.DB.Scheme
            Dim where As New ArrayList
            where.Add(String.Format("(GUID='{0}' OR phoneId='{0}')",SqlText(phoneId)))
            If (mustBeActive) Then
                where.Add("active=1")
            End If
            If (mustBeNotDeleted) Then
                where.Add("deleted=0")
            End If
            Dim sqlWhere As String = Common.ArrayToString(where, " AND ")
            Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbt.Schemes, sqlWhere, True)
            Dim result As Structures.DB.Scheme = Data.DataRowToGeneric(Of Structures.DB.Scheme)(dr)
            ' Uses result.GUID rather than phoneId, because the parameter rows are keyed by scheme
            ' GUID and the caller may have matched on phoneId.
            Dim paramsString As String = Queries.Params.GetParams(result.GUID, "", AutoprovConsts.ParamsTypes.EditorCustomParams, AutoprovConsts.MessageTypes.NotSet)
            Dim customParams As New libParams(paramsString)
            result.AlternativeSetupTemplate = libParams.GetParamValue(customParams.AprParams, "\CompilerValue\AlternativeSetup")
            ' VB string comparison treats Nothing like empty text, so a missing parameter leaves
            ' the flag False.
            result.HasAlternativeSetupTemplate = result.AlternativeSetupTemplate > ""
            Return result
        End Function
    End Class

    Public class Accounts
        ''' <summary>
        ''' Reads one account row by its GUID column and maps it onto the account structure.
        ''' </summary>
        Public Shared Function GetAccount(accountGUID As String) As Structures.DB.Accounts
            Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbt.Accounts, accountGUID, "GUID", "")
            Return Data.DataRowToGeneric(Of Structures.DB.Accounts)(dr)
        End Function

        Public Shared Function GetAccountCredentials(accountGUID As String) As List(Of Structures.DB.AccountCredentials)
            ' Only rows with CredentialsIndex above zero are returned, so rows with index 0 or
            ' below are never part of the list.
            Dim sqlWhere As String = String.Format("accountGUID='{0}' AND CredentialsIndex>0", SqlText(accountGUID))
            Dim dta As DataTable = SQL2.SELECT_FROM_TABLE(dbt.AccountCredentials, sqlWhere, "")
            Return Data.DataTableToList(Of Structures.DB.AccountCredentials)(dta)
        End Function

        ''' <summary>
        ''' Returns one row for the scheme, with the given account and that account's group attached
        ''' through LEFT JOINs. The scheme row is therefore returned even when the account or group
        ''' is missing. A missing priorPoll becomes FALSE and a missing pollIndex becomes -1. The
        ''' group is joined through acc.GroupGUID, so without a matching account the group columns
        ''' fall back to these defaults as well.
        ''' </summary>
        Public Shared Function GetAccountExtended(ByVal schemeGUID As String, ByVal accountGUID As String) As Structures.DB.AccountExtended
            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT")
            sb.Append(" sch.GUID AS SchemeGUID, gro.GUID As GroupGUID, acc.GUID As AccountGUID,")
            sb.Append(" IF(ISNULL(sch.priorPoll), FALSE, sch.priorPoll) AS SchemePriorPoll,")
            sb.Append(" IF(ISNULL(gro.priorPoll), FALSE, gro.priorPoll) AS GroupPriorPoll,")
            sb.Append(" IF(ISNULL(sch.pollIndex), -1, sch.pollIndex) AS SchemePollIndex,")
            sb.Append(" IF(ISNULL(gro.pollIndex), -1, gro.pollIndex) AS GroupPollIndex,")
            sb.Append(" IF(ISNULL(acc.pollIndex), -1, acc.pollIndex) AS AccountPollIndex")
            sb.AppendFormat(" FROM {0} As sch", dbt.Schemes)
            sb.AppendFormat(" LEFT JOIN {0} AS acc ON (sch.GUID=acc.SchemeGUID AND acc.GUID='{1}')", dbt.Accounts, SqlText(accountGUID))
            sb.AppendFormat(" LEFT JOIN {0} AS gro ON (sch.GUID=gro.SchemeGUID AND gro.GUID=acc.GroupGUID)", dbt.Groups)
            sb.AppendFormat(" WHERE sch.GUID ='{0}'", SqlText(schemeGUID))
            Dim dr As DataRow = SQL2.GetDataRow(sb.ToString)
            Dim aext As Structures.DB.AccountExtended = Data.DataRowToGeneric(Of Structures.DB.AccountExtended)(dr)
            ' The query returns priorPoll as a number; only the value 1 counts as True, so any
            ' other value, including the FALSE default, gives False.
            aext.BoolSchemePriorPoll = aext.SchemePriorPoll = 1
            aext.BoolGroupPriorPoll = aext.GroupPriorPoll = 1
            Return aext
        End Function

    End Class

    Public Class PollReload
        ''' <summary>
        ''' Resolved once for this class; every reload statement below targets this table.
        ''' </summary>
        Private Shared dbTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)

        ''' <summary>
        ''' Clears this scope's already expired reload rows, then inserts a new reload request with
        ''' a random six-character PollActionID. It stays valid for three poll intervals. For
        ''' example, pollTimer 60 sets PollDateLimit to now plus 180 seconds.
        ''' </summary>
        Public Shared Function SetReloadPoll(ByVal schemeGUID As String, ByVal groupGUID As String, ByVal accountGUID As String, pollTimer As Integer) As Boolean
            ' Only expired rows are removed here, so earlier reloads that are still valid stay in
            ' the table alongside the new one.
            DeleteOldReloadPolls(schemeGUID, groupGUID, accountGUID)
            Dim lg As New List(Of SQL2.FieldValue)
            lg.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            lg.Add(New SQL2.FieldValue("GroupGUID", groupGUID))
            lg.Add(New SQL2.FieldValue("AccountGUID", accountGUID))
            lg.Add(New SQL2.FieldValue("PollActionID", Common.GetRandomString(6)))
            lg.Add(New SQL2.FieldValue("PollDateLimit", DateAndTime.Now.AddSeconds(pollTimer * 3)))
            Return SQL2.SaveRow(dbTable, lg, "GUID", "", False)
        End Function

        ''' <summary>
        ''' Deletes only rows whose PollDateLimit already lies before the current time, within the
        ''' given scheme. An empty groupGUID or accountGUID drops that filter, so the delete then
        ''' covers expired rows of every group or account in the scheme.
        ''' </summary>
        Private Shared Function DeleteOldReloadPolls(ByVal schemeGUID As String, ByVal groupGUID As String, ByVal accountGUID As String) As Boolean
            Dim sb As New Text.StringBuilder
            sb.AppendFormat("DELETE FROM `{0}` WHERE", dbTable)
            ' Each database type needs its own date literal: a quoted MySQL date, an OleDb date
            ' between # signs, or an unquoted SQLite value. The Select Case picks the matching
            ' format.
            Select Case SQL2.GetDbType
                Case SQL2.dbTypes.MySql : sb.AppendFormat(" PollDateLimit<'{0}'", Common.MySqlDate(DateAndTime.Now, True))
                Case SQL2.dbTypes.OleDb : sb.AppendFormat(" PollDateLimit<#{0}#", Common.OleDbDate(DateAndTime.Now, True))
                Case SQL2.dbTypes.SQLite : sb.AppendFormat(" PollDateLimit<{0}", Common.SQLiteDate(DateAndTime.Now))
            End Select

            sb.AppendFormat(" AND SchemeGUID='{0}'", SqlText(schemeGUID))
            If (groupGUID > "") Then sb.AppendFormat(" AND GroupGUID='{0}'", SqlText(groupGUID))
            If (accountGUID > "") Then sb.AppendFormat(" AND AccountGUID='{0}'", SqlText(accountGUID))
            Return SQL2.ExecuteCommand(sb)
        End Function

        ''' <summary>
        ''' Looks for a still valid reload at three scopes: exactly this account, the whole group
        ''' (empty AccountGUID), and the whole scheme (empty GroupGUID and AccountGUID). Each
        ''' subquery returns at most its newest row. COALESCE lets NULL and empty text both count as
        ''' "not set".
        ''' </summary>
        Public Shared Function GetPollReload(ByVal schemeGUID As String, ByVal groupGUID As String, ByVal accountGUID As String) As Structures.DB.poll_reload
            Dim sblast As New System.Text.StringBuilder
            'Reload the Account.
            sblast.AppendFormat("(SELECT * FROM {0} WHERE SchemeGUID='{1}' AND GroupGUID='{2}' AND AccountGUID='{3}' AND PollDateLimit>=NOW() ORDER BY CreatedDate DESC LIMIT 1)", dbTable, SqlText(schemeGUID), SqlText(groupGUID), SqlText(accountGUID))
            sblast.Append(" UNION ALL")
            'Reload all Accounts of the Group
            sblast.AppendFormat(" (SELECT * FROM {0} WHERE SchemeGUID='{1}' AND GroupGUID='{2}' AND COALESCE(AccountGUID,'')='' AND PollDateLimit>=NOW() ORDER BY CreatedDate DESC LIMIT 1)", dbTable, SqlText(schemeGUID), SqlText(groupGUID))
            sblast.Append(" UNION ALL")
            'Reload all Accounts of the Scheme
            sblast.AppendFormat(" (SELECT * FROM {0} WHERE SchemeGUID='{1}' AND COALESCE(GroupGUID,'')='' AND COALESCE(AccountGUID,'')='' AND PollDateLimit>=NOW() ORDER BY CreatedDate DESC LIMIT 1)", dbTable, SqlText(schemeGUID))
            ' The group and scheme subqueries take only reloads set for the whole group or scheme,
            ' so the outer sort returns the newest unexpired reload that applies to this account. A
            ' newer scheme-wide reload therefore wins over an older account reload.
            sblast.Append(" ORDER BY CreatedDate DESC")
            sblast.Append(" LIMIT 1")
            ' The result is at most one row; the mapped structure describes the winning reload for
            ' the caller's poll.
            Dim dr As DataRow = SQL2.GetDataRow(sblast.ToString)
            Return Data.DataRowToGeneric(Of Structures.DB.poll_reload)(dr)
        End Function
    End Class

    Public Class PollMessage
        ''' <summary>
        ''' Both table names are resolved once for this class and used only by GetPollMessage.
        ''' </summary>
        Private Shared dbt_poll_messages As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
        Private Shared dbt_message_editor As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)

        ''' <summary>
        ''' Collects the newest unexpired message for the account, for the group (AccountGUID empty)
        ''' and for the scheme (GroupGUID and AccountGUID empty). The union is cut to one row, then
        ''' joined to the message editor row whose GUID equals that row's MessageEditorGUID. Editor
        ''' and message columns come back together in one row.
        ''' </summary>
        Public Shared Function GetPollMessage(ByVal schemeGUID As String, ByVal groupGUID As String, ByVal accountGUID As String) As Structures.DB.poll_message_extended
            Dim sblast As New System.Text.StringBuilder
            sblast.AppendFormat("SELECT * FROM {0} AS MessageEditor,", dbt_message_editor)
            sblast.AppendFormat("(")
            'Account Message
            sblast.AppendFormat(" (SELECT * FROM {0} WHERE SchemeGUID='{1}' AND GroupGUID='{2}' AND AccountGUID='{3}' AND MessageDateLimit>NOW() ORDER BY CreatedDate DESC LIMIT 1)", dbt_poll_messages, SqlText(schemeGUID), SqlText(groupGUID), SqlText(accountGUID))
            sblast.AppendFormat(" UNION ALL")
            'Group Message
            sblast.AppendFormat(" (SELECT * FROM {0} WHERE SchemeGUID='{1}' AND GroupGUID='{2}' AND AccountGUID='' AND MessageDateLimit>NOW() ORDER BY CreatedDate DESC LIMIT 1)", dbt_poll_messages, SqlText(schemeGUID), SqlText(groupGUID))
            sblast.AppendFormat(" UNION ALL")
            'Scheme Message
            sblast.AppendFormat(" (SELECT * FROM {0} WHERE SchemeGUID='{1}' AND GroupGUID='' AND AccountGUID='' AND MessageDateLimit>NOW() ORDER BY CreatedDate DESC LIMIT 1)", dbt_poll_messages, SqlText(schemeGUID))
            sblast.AppendFormat(" LIMIT 1")
            sblast.AppendFormat(") As PollMessages")
            ' The comma join plus this condition acts as an inner join. If the selected message
            ' names no existing editor row, the query returns no row at all.
            sblast.AppendFormat(" WHERE MessageEditor.GUID = PollMessages.MessageEditorGUID")
            Dim dr As DataRow = SQL2.GetDataRow(sblast.ToString)
            Return Data.DataRowToGeneric(Of Structures.DB.poll_message_extended)(dr)
        End Function
    End Class

    Public Class Params
        ''' <summary>
        ''' Returns the Params column of the group with this GUID, but only while the group is
        ''' active and not deleted.
        ''' </summary>
        Public Shared Function GetGroupParams(ByVal groupGUID As String) As String
            Dim sqlWhere As String = String.Format("active=1 And Deleted=0 And GUID='{0}'", SqlText(groupGUID))
            GetGroupParams = SQL2.SELECT_SCALAR_FROM_TABLE(dbt.Groups, "Params", sqlWhere, GetType(String))
        End Function

        ''' <param name="schemeGUID"> Schemes.GUID </param>
        ''' <param name="lcid">Country Code</param>
        ''' <param name="paramsType">AutoprovConsts.ParamsTypes.</param>
        Public Shared Function GetParams(ByVal schemeGUID As String, ByVal lcid As String, ByVal paramsType As AutoprovConsts.ParamsTypes, ByVal messageType As AutoprovConsts.MessageTypes) As String
            ' Builds the filter for one active, non-deleted parameter set of the given type and
            ' returns its Params text.
            Dim where As New ArrayList
            where.Add("Deleted=0")
            where.Add("active=1")
            where.Add(String.Format("paramsType={0}", CInt(paramsType)))
            ' Error parameter sets are chosen by message type and ignore the scheme. All other
            ' types are chosen by scheme GUID.
            If (paramsType = AutoprovConsts.ParamsTypes.ErrorParams) Then
                where.Add(String.Format("messageType={0}", CInt(messageType)))
            Else
                where.Add(String.Format("SchemeGUID='{0}'", SqlText(schemeGUID)))
            End If
            Dim sqlWhere As String = Common.ArrayToString(where, " AND ")
            GetParams = SQL2.SELECT_SCALAR_FROM_TABLE(dbt.Params, "Params", sqlWhere, GetType(String))
            '##################
            ' ERROR ZONE SELECT
            '##################
            If GetParams = "" And paramsType = AutoprovConsts.ParamsTypes.ErrorParams Then
                If (messageType <> AutoprovConsts.MessageTypes.GlobalError) Then
                    GetParams = GetParams("", 0, AutoprovConsts.ParamsTypes.ErrorParams, AutoprovConsts.MessageTypes.GlobalError)
                End If
            End If
        End Function
    End Class

    Public Class Licensing
        ''' <summary>
        ''' Scheme and IP-restriction table names are resolved once; the restriction methods below
        ''' use them to attach scheme descriptions.
        ''' </summary>
        Private Shared db_ninja_schemes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Private Shared db_ninja_keys_license_API_IP_restrictions As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_api_ip_restrictions)

        ''' <summary>
        ''' Returns every row of the request-customers table, since no filter and no order are
        ''' passed.
        ''' </summary>
        Public Shared Function GetRequestCustomers() As List(Of Structures.DB.ninja_keys_request_customers)
            Dim dta As DataTable = SQL2.SELECT_FROM_TABLE(dbt.NinjaKeysRequestCustomers, "", "")
            Return Data.DataTableToList(Of Structures.DB.ninja_keys_request_customers)(dta)
        End Function

        ''' <summary>
        ''' Normalises the key with GetClearCode first, so both the licence row and its phone rows
        ''' are looked up by the cleared form of the key. The phone rows registered for the key are
        ''' attached to the returned licence code.
        ''' </summary>
        Public Shared Function GetLicenseCode(ByVal licenseKey As String) As AutoprovSharedLibs.Structures.LicenseCode
            'Get the LicenseCode.
            licenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(licenseKey)
            Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbt.LicenseCodes, licenseKey, "LicenseKey", "")
            Dim licenseCode As AutoprovSharedLibs.Structures.LicenseCode = Data.DataRowToGeneric(Of AutoprovSharedLibs.Structures.LicenseCode)(dr)
            'Get existing PhoneIDs.
            Dim sqlWhere As String = String.Format("LicenseKey='{0}'", SqlText(licenseKey))
            Dim dta As DataTable = SQL2.SELECT_FROM_TABLE(dbt.LicenseCodesPhoneIDs, sqlWhere, "")
            licenseCode.LicenseCodesPhoneIDs = Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(dta)

            Return licenseCode
        End Function

        ''' <summary>
        ''' Writes one licence row keyed by licenseCode.GUID. The customer and shop GUID columns are
        ''' written only when licensingUseInternRequest is True; otherwise those columns are not
        ''' part of the save. Boolean flags are stored as 1 or 0.
        ''' </summary>
        Public Shared Function SaveLicenseCode(licenseCode As AutoprovSharedLibs.Structures.LicenseCode, licensingUseInternRequest As Boolean) As Boolean
            Dim lg As New List(Of SQL2.FieldValue)
            If (licensingUseInternRequest) Then
                lg.Add(New SQL2.FieldValue("CustomerGUID", licenseCode.CustomerGUID))
                lg.Add(New SQL2.FieldValue("ShopCustomerGUID", licenseCode.ShopCustomerGUID))
                lg.Add(New SQL2.FieldValue("ShopInvoiceGUID", licenseCode.ShopInvoiceGUID))
                lg.Add(New SQL2.FieldValue("ShopArticleGUID", licenseCode.ShopArticleGUID))
            End If
            lg.Add(New SQL2.FieldValue("CustomerNumber", licenseCode.CustomerNumber))
            lg.Add(New SQL2.FieldValue("InvoiceNumber", licenseCode.InvoiceNumber))
            lg.Add(New SQL2.FieldValue("SchemeGUID", licenseCode.SchemeGUID))
            lg.Add(New SQL2.FieldValue("BrandID", licenseCode.BrandID))
            lg.Add(New SQL2.FieldValue("RequestedOn", licenseCode.RequestedOn))
            lg.Add(New SQL2.FieldValue("LicenseKey", licenseCode.LicenseKey))
            lg.Add(New SQL2.FieldValue("LicenseCounter", licenseCode.LicenseCounter))
            lg.Add(New SQL2.FieldValue("Factor", licenseCode.Factor))
            lg.Add(New SQL2.FieldValue("IsActive", IIf(licenseCode.IsActive, 1, 0)))
            lg.Add(New SQL2.FieldValue("IsTestKey", IIf(licenseCode.IsTestKey, 1, 0)))
            lg.Add(New SQL2.FieldValue("Billing", IIf(licenseCode.Billing, 1, 0)))
            lg.Add(New SQL2.FieldValue("LicenseDate", licenseCode.LicenseDate))
            lg.Add(New SQL2.FieldValue("ValidUntil", licenseCode.ValidUntil))
            lg.Add(New SQL2.FieldValue("Firstname", licenseCode.Firstname))
            lg.Add(New SQL2.FieldValue("Lastname", licenseCode.Lastname))
            lg.Add(New SQL2.FieldValue("Company", licenseCode.Company))
            lg.Add(New SQL2.FieldValue("CustomerNumber2", licenseCode.CustomerNumber2))
            lg.Add(New SQL2.FieldValue("RoboTimeStamp", licenseCode.RoboTimeStamp))
            SaveLicenseCode = SQL2.SaveRow(dbt.LicenseCodes, lg, "GUID", licenseCode.GUID, False)
        End Function

        ''' <summary>
        ''' Save LicenseCodesPhoneIDs into the DB without validation.
        ''' </summary>
        Public Shared Function SaveLicenseCodePhoneIDs(ByVal phoneIDs As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)) As Boolean
            ' An empty list returns False at once, without touching the database.
            If (phoneIDs.Count = 0) Then Return False
            ' Each phone entry becomes one list of column values. All rows are then handed to
            ' UpdateMultiRows in a single call, keyed on the GUID column.
            Dim rows As New List(Of List(Of SQL2.FieldValue))
            For Each p In phoneIDs
                Dim row As New List(Of SQL2.FieldValue)
                row.Add(New SQL2.FieldValue("LicenseKey", p.LicenseKey))
                row.Add(New SQL2.FieldValue("PhoneId", p.PhoneID))
                row.Add(New SQL2.FieldValue("MD5", p.MD5))
                row.Add(New SQL2.FieldValue("PhoneStatus", p.PhoneStatus))
                row.Add(New SQL2.FieldValue("SoftwareVersion", p.SoftwareVersion))
                row.Add(New SQL2.FieldValue("LocalIP", p.LocalIP))
                row.Add(New SQL2.FieldValue("WinUser", p.WinUser))
                row.Add(New SQL2.FieldValue("LastVersionUpdate", p.LastVersionUpdate))
                row.Add(New SQL2.FieldValue("CreatedDate", p.CreatedDate))
                row.Add(New SQL2.FieldValue("RoboTimeStamp", p.RoboTimeStamp))
                rows.Add(row)
            Next
            Dim numUpdatedRows As Integer = 0
            SQL2.UpdateMultiRows(dbt.LicenseCodesPhoneIDs, rows, "GUID", GetType(String), numUpdatedRows)
            ' Success means at least one row was reported as updated, so a call that changes
            ' nothing returns False.
            Return numUpdatedRows > 0
        End Function

        ''' <summary>
        ''' Reads the licence key's state together with how many phone rows match the given phone
        ''' id. The phone table is LEFT JOINed, so a known key with no matching phone still returns
        ''' a row with PhoneIdsFound 0 and an empty PhoneStatus.
        ''' </summary>
        Public Shared Function GetPhoneStatusOnPoll(schemeGUID As String, parentTagStr As String, licenseKey As String, phonieId As String) As Structures.DB.LicenseKeyStatusFromPoll
            Dim sbphone As New System.Text.StringBuilder
            sbphone.Append("SELECT klc.LicenseKey, klc.IsActive, klc.IsTestKey, klc.Deleted, klc.LicenseDate, klc.ValidUntil, klcp.PhoneStatus, COUNT(klcp.GUID) AS PhoneIdsFound")
            sbphone.Append(" FROM ninja_keys_license_codes AS klc")
            sbphone.AppendFormat(" LEFT JOIN ninja_keys_license_codes_phoneids AS klcp ON (klc.LicenseKey=klcp.LicenseKey And klcp.PhoneId ='{0}')", SqlText(phonieId))
            ' A non-empty parent tag also lets the key belong to the parent scheme. For example,
            ' scheme S with parent P gives "WHERE klc.SchemeGUID IN ('S', 'P')".
            If (parentTagStr > "") Then
                sbphone.AppendFormat(" WHERE klc.SchemeGUID IN ('{0}', '{1}')", SqlText(schemeGUID), SqlText(parentTagStr))
            Else
                sbphone.AppendFormat(" WHERE klc.SchemeGUID='{0}'", SqlText(schemeGUID))
            End If
            sbphone.AppendFormat(" AND klc.LicenseKey='{0}'", SqlText(licenseKey))
            Dim drMain As DataRow = SQL2.GetDataRow(sbphone.ToString)
            Dim kp As Structures.DB.LicenseKeyStatusFromPoll = Data.DataRowToGeneric(Of Structures.DB.LicenseKeyStatusFromPoll)(drMain)
            Return kp
        End Function

        ''' <summary>
        ''' Loads IP restrictions, either all of them or those whose semicolon-separated SchemeGUIDs
        ''' text contains the given scheme. Each restriction's IPs list and Schemes list are then
        ''' filled from its semicolon-separated columns.
        ''' </summary>
        Public Shared Function Get_API_IP_Restrictions(getAll As Boolean, schemeGUID As String) As List(Of Structures.DB.ninja_keys_license_API_IP_restrictions)
            Dim sqlWhere As String = ""
            If (Not getAll) Then
                ' Keeps an empty schemeGUID from producing the pattern '%%', which would match
                ' every row. With a fixed 32-character text instead, the filter stays selective.
                If (schemeGUID = "") Then schemeGUID = "xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx"
                ' LIKE matches substrings, so any stored GUID list that contains the given text
                ' anywhere is returned.
                sqlWhere = String.Format("SchemeGUIDs LIKE '%{0}%'", SqlText(schemeGUID))
            End If

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(db_ninja_keys_license_API_IP_restrictions, sqlWhere, "")
            Dim tot As IList(Of Structures.DB.ninja_keys_license_API_IP_restrictions) = Data.DataTableToList(Of Structures.DB.ninja_keys_license_API_IP_restrictions)(dt)

            ' All schemes are read once with their GUID and Description, so each restriction's
            ' scheme GUIDs can be matched in memory instead of by one query per GUID.
            Dim schdt As DataTable = SQL2.SELECT_FROM_TABLE(db_ninja_schemes, "GUID, Description")
            Dim schemes As List(Of Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme) = Data.DataTableToList(Of Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme)(schdt)
            For Each restriction As Structures.DB.ninja_keys_license_API_IP_restrictions In tot
                restriction.IPAddresses = Trim(restriction.IPAddresses)
                If (restriction.IPAddresses > "") Then
                    ' IPAddresses was trimmed just above, so surrounding spaces are gone. An entry
                    ' between two adjacent semicolons still gives an empty item in the list.
                    restriction.IPs.AddRange(Split(restriction.IPAddresses, ";"))
                End If
                restriction.SchemeGUIDs = Trim(restriction.SchemeGUIDs)
                If (restriction.SchemeGUIDs > "") Then
                    For Each schemeGUID In Split(restriction.SchemeGUIDs, ";")
                        ' GUIDs that match no loaded scheme are skipped, so Schemes can hold fewer
                        ' entries than SchemeGUIDs lists.
                        Dim sch As Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme = schemes.Find(Function(x) x.GUID = schemeGUID)
                        If (sch IsNot Nothing) Then
                            ' Adds a new Scheme object copied from the lookup entry rather than
                            ' the shared lookup entry itself.
                            restriction.Schemes.Add(New Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme With {.GUID = sch.GUID, .Description = sch.Description})
                        End If
                    Next
                End If
            Next

            Return tot
        End Function

        ''' <summary>
        ''' Loads one restriction by GUID and expands its IP and scheme lists in the same way as
        ''' Get_API_IP_Restrictions.
        ''' </summary>
        Public Shared Function Get_API_IP_Restriction(theGUID As String) As Structures.DB.ninja_keys_license_API_IP_restrictions
            Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(db_ninja_keys_license_API_IP_restrictions, theGUID, "GUID", "")
            Dim rest As Structures.DB.ninja_keys_license_API_IP_restrictions = Data.DataRowToGeneric(Of Structures.DB.ninja_keys_license_API_IP_restrictions)(dr)

            Dim schdt As DataTable = SQL2.SELECT_FROM_TABLE(db_ninja_schemes, "GUID, Description")
            Dim schemes As List(Of Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme) = Data.DataTableToList(Of Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme)(schdt)
            rest.IPAddresses = Trim(rest.IPAddresses)
            If (rest.IPAddresses > "") Then
                rest.IPs.AddRange(Split(rest.IPAddresses, ";"))
            End If
            rest.SchemeGUIDs = Trim(rest.SchemeGUIDs)
            If (rest.SchemeGUIDs > "") Then
                For Each s In Split(rest.SchemeGUIDs, ";")
                    Dim sch As Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme = schemes.Find(Function(x) x.GUID = s)
                    If (sch IsNot Nothing) Then
                        rest.Schemes.Add(New Structures.DB.ninja_keys_license_API_IP_restrictions.Scheme With {.GUID = sch.GUID, .Description = sch.Description})
                    End If
                Next
            End If

            Return rest
        End Function

        Public Shared Function SaveAPI_IP_Restriction(theGUID As String, description As String, IPAddresses As String, SchemeGUIDs As String) As Boolean
            If (IPAddresses > "") Then
                Dim flist As New ArrayList
                For Each ip In Split(IPAddresses, ";")
                    If ip > "" And Not flist.Contains(ip) Then flist.Add(ip)
                Next
                IPAddresses = Common.ArrayToString(flist, ";")
            End If
            ' Scheme GUIDs are cleaned with the same de-duplication as the IP addresses before
            ' saving.
            If (SchemeGUIDs > "") Then
                Dim flist As New ArrayList
                For Each schemeGUID In Split(SchemeGUIDs, ";")
                    If schemeGUID > "" And Not flist.Contains(schemeGUID) Then flist.Add(schemeGUID)
                Next
                SchemeGUIDs = Common.ArrayToString(flist, ";")
            End If

            Dim lg As New List(Of SQL2.FieldValue)
            With lg
                .Add(New SQL2.FieldValue("GUID", theGUID))
                .Add(New SQL2.FieldValue("Description", description))
                .Add(New SQL2.FieldValue("IPAddresses", IPAddresses))
                .Add(New SQL2.FieldValue("SchemeGUIDs", SchemeGUIDs))
            End With
            ' The row is saved keyed on theGUID, and the GUID is also written as a normal column
            ' value.
            SaveAPI_IP_Restriction = SQL2.SaveRow(db_ninja_keys_license_API_IP_restrictions, lg, "GUID", theGUID, False)
        End Function

        ''' <summary>
        ''' Keeps one log row per licence key and phone id, counting how often it is written. An
        ''' existing row's GUID is reused and its counter raised by one; otherwise a new
        ''' 32-character GUID starts at counter 1.
        ''' </summary>
        Public Shared Function Save_logs_poll_force_demo(LicenseKey As String, PhoneId As String, SchemeGUID As String, ParentTagStr As String, Reason As Integer, ServerSyncSuccessfull As Boolean, RequestURI As String) As Boolean
            Dim logTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.logs_poll_force_demo)
            Dim sqlWhere As String = String.Format("LicenseKey='{0}' AND PhoneId='{1}'", SqlText(LicenseKey), SqlText(PhoneId))
            Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(logTable, sqlWhere, True)
            Dim theGUID As String = Common.NewGUID(32)
            Dim counter As Integer = 0
            If (dr IsNot Nothing) Then
                theGUID = CStr(dr("GUID"))
                counter = CInt(dr("Counter"))
            End If
            ' An existing counter of 4 is written as 5, and a new pair is written with 1.
            counter += 1
            Dim fields As New ArrayList
            fields.Add("GUID")
            fields.Add("Counter")
            fields.Add("LicenseKey")
            fields.Add("PhoneId")
            fields.Add("SchemeGUID")
            fields.Add("ParentTagStr")
            fields.Add("Reason")
            fields.Add("ServerSyncSuccessfull")
            fields.Add("RequestURI")
            Dim values As New ArrayList
            values.Add(String.Format("'{0}'", SqlText(theGUID)))
            values.Add(String.Format("{0}", counter))
            values.Add(String.Format("'{0}'", SqlText(LicenseKey)))
            values.Add(String.Format("'{0}'", SqlText(PhoneId)))
            values.Add(String.Format("'{0}'", SqlText(SchemeGUID)))
            values.Add(String.Format("'{0}'", SqlText(ParentTagStr)))
            values.Add(String.Format("{0}", Reason))
            ' Formatting a Boolean gives the text True or False, which goes into the statement
            ' without quotes.
            values.Add(String.Format("{0}", ServerSyncSuccessfull))
            values.Add(String.Format("'{0}'", SqlText(RequestURI)))
            Dim sb As New System.Text.StringBuilder
            sb.AppendFormat("INSERT INTO {0} (", logTable)
            sb.Append(Common.ArrayToString(fields, ","))
            sb.Append(") VALUES (")
            sb.Append(Common.ArrayToString(values, ","))
            sb.Append(")")
            ' When the reused GUID already exists, MySQL's ON DUPLICATE KEY UPDATE turns the
            ' insert into an update of Counter alone. SchemeGUID, Reason, RequestURI and the other
            ' columns then keep their first stored values.
            sb.AppendFormat(" ON DUPLICATE KEY UPDATE Counter={0};", counter)
            Return SQL2.ExecuteCommand(sb)
        End Function

        ''' <summary>
        ''' Returns one page of log rows, newest RoboTimeStamp first, with each row's scheme
        ''' description from a LEFT JOIN. A log row whose scheme is gone still appears, with an
        ''' empty description.
        ''' </summary>
        Public Shared Function Get_logs_poll_force_demo(ByRef virtualCount As Integer, filter As logs_poll_force_demo_filter) As List(Of Structures.DB.logs_poll_force_demo)
            Dim logTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.logs_poll_force_demo)
            Dim schemesTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
            Dim fields As String = "logp.Counter, logp.LicenseKey, logp.PhoneId, logp.Reason, logp.SchemeGUID, logp.ParentTagStr, logp.RoboTimeStamp, sch.Description AS SchemeDescription"
            ' PageIndex is zero-based. For example, PageSize 20 with PageIndex 2 gives "LIMIT 40,
            ' 20", which is rows 41 to 60 in timestamp order.
            Dim offset As Integer = filter.PageSize * filter.PageIndex
            Dim rowCount As Integer = filter.PageSize
            Dim sb As New System.Text.StringBuilder
            sb.AppendFormat("SELECT {0}", fields)
            sb.AppendFormat(" FROM {0} AS logp", logTable)
            sb.AppendFormat(" LEFT JOIN {0} AS sch ON (sch.GUID=logp.SchemeGUID)", schemesTable)
            sb.Append(" ORDER BY logp.RoboTimeStamp DESC")
            sb.AppendFormat(" LIMIT {0}, {1}", offset, rowCount)
            Dim dta As DataTable = SQL2.GetDataTable(sb)
            ' virtualCount receives the total number of rows in the log table, not the page size,
            ' so a pager can work out the page count.
            virtualCount = SQL2.SELECT_COUNT_FROM_TABLE(logTable, "")
            Return Data.DataTableToList(Of Structures.DB.logs_poll_force_demo)(dta)
        End Function

        ''' <summary>
        ''' Paging input for Get_logs_poll_force_demo; the offset is computed there as PageSize
        ''' times PageIndex.
        ''' </summary>
        Public Class logs_poll_force_demo_filter
            Public PageIndex As Integer
            Public PageSize As Integer

            ''' <summary>
            ''' Starts at the first page, index 0, with the given page size.
            ''' </summary>
            Public Sub New(mPageSize As Integer)
                PageIndex = 0
                PageSize = mPageSize
            End Sub

            ''' <summary>
            ''' PageIndex counts from 0, so passing 1 asks for the second page.
            ''' </summary>
            Public Sub New(mPageIndex As Integer, mPageSize As Integer)
                PageIndex = mPageIndex
                PageSize = mPageSize
            End Sub
        End Class

    End Class


End Class
End Namespace
