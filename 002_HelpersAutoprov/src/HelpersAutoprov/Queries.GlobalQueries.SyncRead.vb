' Reads the data other parts of the program work from: the poll set, brand salt values, profiles,
' a scheme's files, and license sync rows, and records phone-ID deletes and updates. GetPollData
' chains its reads: active schemes give a GUID list, that list filters groups, reloads and
' messages, the group list filters accounts, and the messages' editor GUIDs pick the editor rows.
' ID lists are joined by ArrayToString with a comma and quote wrappers and placed inside IN (...)
' clauses. The Sync methods read license tables either by one license key or by a RoboTimeStamp
' cut-off, and map the rows to v2 structures.
Imports HelpersObnorelPublic
Imports AutoprovLibs
Imports AutoprovLibs.v1
Imports AutoprovLibs.v2


Namespace HelpersAutoprov
Partial Public Class Queries

    Partial Public Class GlobalQueries
        ''' <summary>
        ''' Builds one DataSet of six tables whose names are set here, so callers that look tables
        ''' up by these names depend on them. Each read after the first is narrowed by GUIDs from an
        ''' earlier read, so the order of the reads cannot change.
        ''' </summary>
        Public Shared Function GetPollData() As DataSet
            Dim ds As New DataSet("PollData")

            'READ only Schemes Polled + useful info to loop after that
            Dim pSchemes_Select As String = "GUID, pollIndex, priorPoll, pollTimer, maxLicences, ValidUntil"
            ' Only active, non-deleted schemes are polled; every later filter inherits this set
            ' through strArrSchemesGUIDs.
            Dim pSchemes_WHERE As String = "active=1 AND Deleted=0"
            Dim dtSchemes As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Schemes, pSchemes_Select, "", 0, pSchemes_WHERE, 0)

            'SCHEMES LIST
            Dim arrSchemesGUIDs As New ArrayList
            ' The GUID column is the only one used to drive the next queries; the other selected
            ' columns travel to the caller inside the DataSet.
            For Each rowScheme As DataRow In dtSchemes.Rows
                arrSchemesGUIDs.Add(rowScheme("GUID"))
            Next

            ' With no polled schemes the list would be empty and the clause would read IN (),
            ' which is not valid SQL, so a single empty string is added and the later IN filters
            ' match only rows whose key is empty.
            If arrSchemesGUIDs.Count = 0 Then arrSchemesGUIDs.Add("")
            Dim strArrSchemesGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(arrSchemesGUIDs, ",", "'", "'")


            'READ all Groups for Polled Schemes
            Dim pGroups_Select As String = "GUID, SchemeGUID, pollIndex, priorPoll"
            ' Groups are kept only if they are active and belong to a polled scheme, so a group
            ' under an inactive scheme never reaches the accounts query.
            Dim pGroups_WHERE As String = String.Format("active=1 AND Deleted=0 AND SchemeGUID IN ({0})", strArrSchemesGUIDs)
            Dim dtGroups As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Groups, pGroups_Select, "", 0, pGroups_WHERE, 0)

            'GROUPS LIST
            Dim arrGroupsGUIDs As New ArrayList
            For Each rowGroup As DataRow In dtGroups.Rows
                arrGroupsGUIDs.Add(rowGroup("GUID"))
            Next

            ' Same placeholder as for schemes: with no groups the accounts query still has a valid
            ' IN list.
            If arrGroupsGUIDs.Count = 0 Then arrGroupsGUIDs.Add("")
            Dim strArrGroupsGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(arrGroupsGUIDs, ",", "'", "'")


            'READ all Accounts for Polled Groups
            Dim pAccounts_Select As String = "GUID, SchemeGUID, GroupGUID, pollIndex"
            ' Accounts are filtered by group, not by scheme, so an account whose group is inactive
            ' or deleted is left out even when its scheme is polled.
            Dim pAccounts_WHERE As String = String.Format("active=1 AND Deleted=0 AND GroupGUID IN ({0})", strArrGroupsGUIDs)
            Dim dtAccounts As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Accounts, pAccounts_Select, "", 0, pAccounts_WHERE, 0)

            'READ only UsersReloads Actions to Execute
            Dim pPollReload_Select As String = "GUID, SchemeGUID, AccountGUID, PollActionID, PollDateLimit"
            ' This keeps only reload rows of the polled schemes with a non-empty PollActionID whose
            ' PollDateLimit passes FieldDateLimit.
            Dim pPollReload_WHERE As String = String.Format("SchemeGUID IN ({0}) AND PollActionID>'' AND {1}", strArrSchemesGUIDs, Queries.Common.FieldDateLimit("PollDateLimit"))
            ' Reload rows are filtered by scheme only; the active flags of their accounts are not
            ' checked here.
            Dim dtPollReload As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.PollReload, pPollReload_Select, "", 0, pPollReload_WHERE, 0)


            'READ Messages of Polled Schemes
            Dim pMessages_Select As String = "GUID, MessageEditorGUID, SchemeGUID, GroupGUID, AccountGUID, PollMessageID, MessageDateLimit, CreatedDate"
            ' PollMessageID>'' drops both empty and NULL IDs, because a NULL comparison yields
            ' NULL and the row is not selected.
            Dim pMessages_WHERE As String = String.Format("SchemeGUID IN ({0}) AND PollMessageID>'' AND {1}", strArrSchemesGUIDs, Queries.Common.FieldDateLimit("MessageDateLimit"))
            Dim dtPollMessages As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.PollMessages, pMessages_Select, "", 0, pMessages_WHERE, 0)

            'READ only related MessageEditor Actions
            Dim arrMessageEditorGUIDs As New ArrayList
            ' Duplicate editor GUIDs are not removed; repeats in the IN list still return each
            ' editor row once.
            For Each rowMsg As DataRow In dtPollMessages.Rows
                arrMessageEditorGUIDs.Add(rowMsg("MessageEditorGUID"))
            Next

            ' With no messages the placeholder makes the editor query select only editors whose
            ' GUID is empty.
            If arrMessageEditorGUIDs.Count = 0 Then arrMessageEditorGUIDs.Add("")

            Dim strArrMessageEditorGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(arrMessageEditorGUIDs, ",", "'", "'")
            ' All editor columns are read, unlike the other reads, which name their columns.
            Dim pMessageEditor_Select As String = "*"
            Dim pMessageEditor_WHERE As String = String.Format("GUID IN ({0})", strArrMessageEditorGUIDs)
            Dim dtPollMessageEditor As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.MessageEditor, pMessageEditor_Select, "", 0, pMessageEditor_WHERE, 0)


            ' Each Add is followed by a rename of the last table (Count - 1), which is the one
            ' just added, so every rename must stay next to its own Add.
            ds.Tables.Add(dtSchemes)
            ds.Tables(ds.Tables.Count - 1).TableName = "PollSchemes"
            ds.Tables.Add(dtGroups)
            ds.Tables(ds.Tables.Count - 1).TableName = "PollGroups"
            ds.Tables.Add(dtAccounts)
            ds.Tables(ds.Tables.Count - 1).TableName = "PollAccounts"
            ds.Tables.Add(dtPollReload)
            ds.Tables(ds.Tables.Count - 1).TableName = "PollReloads"
            ds.Tables.Add(dtPollMessages)
            ds.Tables(ds.Tables.Count - 1).TableName = "PollMessages"
            ds.Tables.Add(dtPollMessageEditor)
            ds.Tables(ds.Tables.Count - 1).TableName = "PollMessageEditor"

            Return ds
        End Function


        ''' <summary>
        ''' Returns one BrandParamSalt per brand scheme whose editor custom params hold a non-empty
        ''' \WebApp\ParamSalt value.
        ''' </summary>
        Public Shared Function GetBrandsParamSalts() As List(Of v2.Structures.BrandParamSalt)
            Dim q As New Text.StringBuilder
            Dim l As New List(Of v2.Structures.BrandParamSalt)
            ' Schemes and Params are joined through the WHERE clause on SchemeGUID, so a scheme
            ' with no params row gives no result row.
            q.AppendFormat("SELECT SCH.GUID, PAR.params FROM {0} AS SCH, {1} AS PAR", Queries.dbTables.Schemes, Queries.dbTables.Params)
            q.Append(" WHERE SCH.GUID=PAR.SchemeGUID")
            q.Append(" AND SCH.IsBrand=1")
            ' The enum is cast to Integer so its number, not its name, is written into the SQL.
            q.AppendFormat(" AND PAR.paramsType={0}", CInt(AutoprovConsts.ParamsTypes.EditorCustomParams))
            ' Each backslash becomes four. In the MySQL string literal four backslashes reduce to
            ' two, and LIKE reads two as one literal backslash, so the pattern finds the text
            ' \WebApp\ParamSalt anywhere in params. This is only a coarse pre-filter; the value is
            ' read properly below.
            q.AppendFormat(" AND PAR.params LIKE '%{0}%'", Replace("\WebApp\ParamSalt", "\", "\\\\"))

            Dim dt As DataTable = SQL2.GetDataTable(q)

            For Each dr As DataRow In dt.Rows
                Dim tmp_params As String = CStr(dr("params"))
                ' The salt is read from the cleaned text, not from the raw column value.
                Dim cleanParams As String = Params.GetCleanParams(tmp_params, False)
                dr("params") = tmp_params
                Dim tmp_brand_param_salt As String = Params.GetParamValue(cleanParams, "\WebApp\ParamSalt", Params.paramsListDelimiter.ParamsSeparator)

                ' VB string comparison treats Nothing as an empty string, so both a missing and an
                ' empty salt are skipped and the brand is left out of the list.
                If tmp_brand_param_salt > "" Then l.Add(New v2.Structures.BrandParamSalt(CStr(dr("GUID")), tmp_brand_param_salt))
            Next

            Return l
        End Function

        ''' <summary>
        ''' Reads all non-deleted schemes and params and lets Profiles.GetAllProfiles combine the
        ''' two tables into profile structures.
        ''' </summary>
        Public Shared Function GetAllProfiles() As List(Of v2.Structures.AutoprovProfile)
            Dim dtSchemes As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Schemes, "Deleted=0", "")
            Dim dtParams As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Params, "Deleted=0", "")
            Return Profiles.GetAllProfiles(dtSchemes, dtParams)
        End Function

    End Class

    Public Class DB
        ' Inside Queries this class hides HelpersAutoprov.DB, so its GetTableName is passed on here.
        Public Shared Function GetTableName(ByVal dbTable As AutoprovConsts.dbTables) As String
            Return HelpersAutoprov.DB.GetTableName(dbTable)
        End Function
        Public Class Files

            ''' <summary> Return list of file. </summary>
            Public Shared Function GetFiles(schemeGUID As String, withFilesBytes As Boolean) As List(Of v2.Structures.DB.File)
                Dim arrFileSelectParams As New ArrayList
                arrFileSelectParams.Add("GUID")
                arrFileSelectParams.Add("SchemeGUID")
                arrFileSelectParams.Add("FileName")
                arrFileSelectParams.Add("FileSize")
                arrFileSelectParams.Add("CreatedDate")

                ' Leaving FileBytes out of the list keeps large blobs out of a listing; the WHERE
                ' clause below still tests LENGTH(FileBytes), so rows without bytes are excluded
                ' in both modes.
                If withFilesBytes Then arrFileSelectParams.Add("FileBytes")

                Dim strArrFilesSelectParams As String = HelpersObnorelPublic.Common.ArrayToString(arrFileSelectParams, ",")
                ' Backslashes and single quotes are doubled so the GUID stays one quoted literal;
                ' for example a'b becomes a''b.
                Dim sqlSchemeGUID As String = Replace(Replace(schemeGUID, "\", "\\"), "'", "''")
                ' Rows with an empty file name or empty file bytes are never returned.
                Dim WHERE As String = String.Format("SchemeGUID='{0}' AND LENGTH(FileName)>0 AND LENGTH(FileBytes)>0", sqlSchemeGUID)
                Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Files, strArrFilesSelectParams, "", 0, WHERE, 0)

                ' Each row becomes one File structure; fields absent from the SELECT are left as
                ' DataTableToList fills them.
                Return Data.DataTableToList(Of v2.Structures.DB.File)(dt)
            End Function

        End Class
        Public Class Params

        End Class
    End Class

    Partial Public Class Sync

        ''' <summary>
        ''' Sends four SELECTs in one batch and fills a SyncResponse with the license-code row, its
        ''' params, its phone IDs and the phone-ID updates that point to those phone IDs.
        ''' PhoneIdsDeletes is not set by this overload.
        ''' </summary>
        Public Shared Function GetLicenses(licenseKey As String) As v2.Structures.Sync.SyncResponse
            Dim SyncResponse As New v2.Structures.Sync.SyncResponse
            Dim query As New Text.StringBuilder
            ' The key is doubled for backslashes and quotes once and reused in all four
            ' statements.
            Dim sqlLicenseKey As String = Replace(Replace(licenseKey, "\", "\\"), "'", "''")
            'LicenseCode row
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE LicenseKey='{1}';", Queries.dbTables.LicenseCodes, sqlLicenseKey))
            'LicenseAudiences rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE LicenseCodeGUID IN (SELECT GUID FROM {1} WHERE LicenseKey='{2}');",
                                           Queries.dbTables.LicenseCodesParams, Queries.dbTables.LicenseCodes, sqlLicenseKey))
            'PhoneID rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE LicenseKey='{1}';", Queries.dbTables.LicenseCodesPhoneIDs, sqlLicenseKey))
            'SyncPhoneIDs_Update rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE NewPhoneIdGUID IN (SELECT GUID FROM {1} WHERE LicenseKey='{2}');",
                                           Queries.dbTables.Sync_PhoneIDs_Updates, Queries.dbTables.LicenseCodesPhoneIDs, sqlLicenseKey))
            ' These names label the result tables in statement order, so this array must list the
            ' tables in the same order as the SELECTs above, or the lookups below receive the
            ' wrong rows.
            Dim tables As String() = {Queries.dbTables.LicenseCodes, Queries.dbTables.LicenseCodesParams, Queries.dbTables.LicenseCodesPhoneIDs, Queries.dbTables.Sync_PhoneIDs_Updates}
            Dim DS As DataSet = SQL2.GetDataSet(query.ToString, tables)
            'LicenseCode row
            SyncResponse.LicenseCodes = Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes)(DS.Tables(Queries.dbTables.LicenseCodes))
            'LicenseAudiences rows
            SyncResponse.LicenseCodesParams = Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_params)(DS.Tables(Queries.dbTables.LicenseCodesParams))
            'PhoneID rows
            SyncResponse.LicenseCodesPhoneIDs = Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)(DS.Tables(Queries.dbTables.LicenseCodesPhoneIDs))
            'SyncPhoneIDs_Update rows
            SyncResponse.PhoneIdsUpdates = Data.DataTableToList(Of v2.Structures.DB.sync_phoneids_updates)(DS.Tables(Queries.dbTables.Sync_PhoneIDs_Updates))
            Return SyncResponse
        End Function
        ''' <summary>
        ''' Fills a SyncResponse with every row of five license and sync tables whose RoboTimeStamp
        ''' is strictly later than timeStamp; a row stamped exactly at timeStamp is not included.
        ''' </summary>
        Public Shared Function GetLicenses(timeStamp As DateTime) As v2.Structures.Sync.SyncResponse

            Dim SyncResponse As New v2.Structures.Sync.SyncResponse
            ' The same formatted string is used in all five statements, so every table is cut at
            ' the same instant.
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim query As New Text.StringBuilder
            'LicenseCode row
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';", Queries.dbTables.LicenseCodes, timeStampString))
            'LicenseAudiences rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';", Queries.dbTables.LicenseCodesParams, timeStampString))
            'PhoneID rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';", Queries.dbTables.LicenseCodesPhoneIDs, timeStampString))
            'SyncPhoneIDs_Delete rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';", Queries.dbTables.Sync_PhoneIds_Deletes, timeStampString))
            'SyncPhoneIDs_Update rows
            query.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';", Queries.dbTables.Sync_PhoneIDs_Updates, timeStampString))

            ' Five names for five statements, kept in the same order as the query text.
            Dim tables As String() = {Queries.dbTables.LicenseCodes, Queries.dbTables.LicenseCodesParams, Queries.dbTables.LicenseCodesPhoneIDs, Queries.dbTables.Sync_PhoneIds_Deletes, Queries.dbTables.Sync_PhoneIDs_Updates}
            Dim DS As DataSet = SQL2.GetDataSet(query.ToString, tables)
            'LicenseCode row
            SyncResponse.LicenseCodes = Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes)(DS.Tables(Queries.dbTables.LicenseCodes))
            'LicenseAudiences rows
            SyncResponse.LicenseCodesParams = Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_params)(DS.Tables(Queries.dbTables.LicenseCodesParams))
            'PhoneID rows
            SyncResponse.LicenseCodesPhoneIDs = Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)(DS.Tables(Queries.dbTables.LicenseCodesPhoneIDs))
            'SyncPhoneIDs_Delete rows
            SyncResponse.PhoneIdsDeletes = Data.DataTableToList(Of v2.Structures.DB.sync_phoneids_deletes)(DS.Tables(Queries.dbTables.Sync_PhoneIds_Deletes))
            'SyncPhoneIDs_Update rows
            SyncResponse.PhoneIdsUpdates = Data.DataTableToList(Of v2.Structures.DB.sync_phoneids_updates)(DS.Tables(Queries.dbTables.Sync_PhoneIDs_Updates))

            Return SyncResponse
        End Function

        ''' <summary>
        ''' Returns license codes changed after timeStamp (strict &gt;), through the single-table
        ''' read instead of a batch.
        ''' </summary>
        Public Shared Function GetLicenseCodes(timeStamp As DateTime) As List(Of v2.Structures.DB.ninja_keys_license_codes)
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim where As String = String.Format("RoboTimeStamp>'{0}'", timeStampString)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodes, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes)(dt)
        End Function
        ''' <summary>
        ''' Returns license codes by their own GUID. An empty list returns an empty result without
        ''' querying, so no empty IN () is ever built.
        ''' </summary>
        Public Shared Function GetLicenseCodes(arrGUIDs As ArrayList) As List(Of v2.Structures.DB.ninja_keys_license_codes)
            If arrGUIDs.Count = 0 Then Return New List(Of v2.Structures.DB.ninja_keys_license_codes)
            Dim SQLGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(arrGUIDs, ",", "'", "'")
            Dim where As String = String.Format("GUID IN ({0})", SQLGUIDs)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodes, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes)(dt)
        End Function

        Public Shared Function GetLicenseCodesParams(timeStamp As DateTime) As List(Of v2.Structures.DB.ninja_keys_license_codes_params)
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim where As String = String.Format("RoboTimeStamp>'{0}'", timeStampString)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodesParams, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_params)(dt)
        End Function
        ''' <summary>
        ''' Matches the params rows by their own GUID column, not by LicenseCodeGUID, so callers
        ''' must pass params-row GUIDs.
        ''' </summary>
        Public Shared Function GetLicenseCodesParams(arrGUIDs As ArrayList) As List(Of v2.Structures.DB.ninja_keys_license_codes_params)
            If arrGUIDs.Count = 0 Then Return New List(Of v2.Structures.DB.ninja_keys_license_codes_params)
            Dim SQLGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(arrGUIDs, ",", "'", "'")
            Dim where As String = String.Format("GUID IN ({0})", SQLGUIDs)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodesParams, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_params)(dt)
        End Function

        Public Shared Function GetLicenseCodesPhoneIDs(timeStamp As DateTime) As List(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim where As String = String.Format("RoboTimeStamp>'{0}'", timeStampString)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodesPhoneIDs, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)(dt)
        End Function
        ''' <summary>
        ''' Same as the other GUID lookups: the phone-ID rows' own GUIDs, with an early empty
        ''' return.
        ''' </summary>
        Public Shared Function GetLicenseCodesPhoneIDs(arrGUIDs As ArrayList) As List(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)
            If arrGUIDs.Count = 0 Then Return New List(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)
            Dim SQLGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(arrGUIDs, ",", "'", "'")
            Dim where As String = String.Format("GUID IN ({0})", SQLGUIDs)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodesPhoneIDs, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)(dt)
        End Function

        ''' <summary>
        ''' Log rows are read only through this timestamp method; neither GetLicenses overload
        ''' includes them.
        ''' </summary>
        Public Shared Function GetLicenseCodesLogs(timeStamp As DateTime) As List(Of v2.Structures.DB.ninja_keys_license_codes_logs)
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim where As String = String.Format("RoboTimeStamp>'{0}'", timeStampString)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.LicenseCodesLogs, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.ninja_keys_license_codes_logs)(dt)
        End Function

        ''' <summary>
        ''' Reads the delete records written by SetLicensePhoneIdDelete(s) after timeStamp.
        ''' </summary>
        Public Shared Function GetSyncPhoneIDsDeletes(timeStamp As DateTime) As List(Of v2.Structures.DB.sync_phoneids_deletes)
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim where As String = String.Format("RoboTimeStamp>'{0}'", timeStampString)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.Sync_PhoneIds_Deletes, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.sync_phoneids_deletes)(dt)
        End Function
        Public Shared Function GetSyncPhoneIDsUpdates(timeStamp As DateTime) As List(Of v2.Structures.DB.sync_phoneids_updates)
            Dim timeStampString As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)
            Dim where As String = String.Format("RoboTimeStamp>'{0}'", timeStampString)

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(Queries.dbTables.Sync_PhoneIDs_Updates, where, "")

            Return Data.DataTableToList(Of v2.Structures.DB.sync_phoneids_updates)(dt)
        End Function

        ''' <summary>
        ''' Adds one delete record for a phone ID with the current local time as DeletedDate and
        ''' returns SaveRow's result.
        ''' </summary>
        Public Shared Function SetLicensePhoneIdDelete(phoneIdGUID As String, licenseKey As String, phoneID As String) As Boolean
            Dim fieldsvalues As New Generic.List(Of SQL2.FieldValue)
            fieldsvalues.Add(New SQL2.FieldValue("PhoneIdGUID", phoneIdGUID))
            fieldsvalues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            fieldsvalues.Add(New SQL2.FieldValue("PhoneID", phoneID))
            fieldsvalues.Add(New SQL2.FieldValue("DeletedDate", Now))
            Return SQL2.SaveRow(Queries.dbTables.Sync_PhoneIds_Deletes, fieldsvalues, "GUID", "", False)
        End Function
        ''' <summary>
        ''' Builds one field list per phone ID and saves them all in one SaveMultiRows call. Every
        ''' record shares the licenseKey, but Now is read per item, so DeletedDate can differ
        ''' slightly between records. A Nothing list throws when ForEach is called.
        ''' </summary>
        Public Shared Function SetLicensePhoneIdDeletes(licenseKey As String, phoneIDs As Generic.List(Of v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID)) As Boolean
            Dim phoneIDsFields As New List(Of List(Of SQL2.FieldValue))
            phoneIDs.ForEach(Sub(toCheckPhoneID As v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID)
                                 Dim fields As New List(Of SQL2.FieldValue)
                                 fields.Add(New SQL2.FieldValue("PhoneIdGUID", toCheckPhoneID.idGUID))
                                 fields.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                                 fields.Add(New SQL2.FieldValue("PhoneID", toCheckPhoneID.PhoneID))
                                 fields.Add(New SQL2.FieldValue("DeletedDate", Now))
                                 phoneIDsFields.Add(fields)
                             End Sub)
            Return SQL2.SaveMultiRows(Queries.dbTables.Sync_PhoneIds_Deletes, phoneIDsFields, "GUID", GetType(String), 0)
        End Function
        ''' <summary>
        ''' Records that the phone ID with OldPhoneIdGUID was replaced by NewPhoneIdGUID;
        ''' GetLicenses(licenseKey) finds these rows through NewPhoneIdGUID.
        ''' </summary>
        Public Shared Function SetLicensePhoneIdUpdate(OldPhoneIdGUID As String, NewPhoneIdGUID As String) As Boolean
            Dim fieldsvalues As New Generic.List(Of SQL2.FieldValue)
            fieldsvalues.Add(New SQL2.FieldValue("OldPhoneIdGUID", OldPhoneIdGUID))
            fieldsvalues.Add(New SQL2.FieldValue("NewPhoneIdGUID", NewPhoneIdGUID))
            Return SQL2.SaveRow(Queries.dbTables.Sync_PhoneIDs_Updates, fieldsvalues, "GUID", "", True)
        End Function
    End Class
End Class
End Namespace
