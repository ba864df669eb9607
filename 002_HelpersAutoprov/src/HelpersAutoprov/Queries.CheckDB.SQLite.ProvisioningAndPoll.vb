' Declares the columns expected in the SQLite tables used for provisioning, messaging and polling,
' and hands each definition to a shared table-checking routine. Each private shared sub builds its
' own ArrayList of TableField descriptors in column order, gets the table's physical name from
' DB.GetTableName with an AutoprovConsts.dbTables value, and passes both to SQL2.CheckDBTable. The
' subs share no state, and nothing in one depends on another having run, so they can run in any
' order. Alongside them, Common turns a column name into a "later than now" condition written for
' the active database type, dbTables holds the resolved names of the tables that queries use, and
' GlobalQueries reads an agent GUID from the agents table.
Imports System.Data.OleDb

Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Common

Imports ChilkatCS = Chilkat

Namespace HelpersAutoprov
Partial Public Class Queries

    Partial Public Class CheckDB

        Partial Private Class SQLite
            Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

            ''' <summary>
            ''' Defines the ninja_logs columns. Request identifiers, license key, version, Windows
            ''' user, local IP and the requested account credentials are all plain text with empty
            ''' defaults. errorIndex and Deleted are integers defaulting to 0, and CreatedDate and
            ''' RoboTimeStamp are dates.
            ''' </summary>
            Private Shared Sub logs()
                Dim fields As New ArrayList

                ' GUID is the only field here given True as the fourth TableField argument. Every
                ' table in this class follows the same pattern: the first column gets True, every
                ' other column gets False, and the fifth argument is False throughout.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("schemeGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("accountGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqLIC", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqLCID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LicenseKey", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("VersionID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("windowsUser", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LocalIP", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqDisplayName", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqUsername", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqAuthUsername", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqPassword", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqIntUsername", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("reqIntPassword", FieldType.Text, "", False, False))
                ' Numeric defaults are passed as text, such as "0", because every TableField
                ' default in this file is a string whatever the column type.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("errorIndex", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("responseParams", FieldType.Text, "", False, False))
                ' The default is whatever HelpersObnorelPublic.Common.OleDbDate(Nothing, True)
                ' returns, and it is computed afresh each time this sub runs. RoboTimeStamp below
                ' gets an empty default instead.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                ' Deleted is an integer column defaulting to 0. Only logs, messages, params and
                ' schemes declare it.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                ' The table name comes from the DB.GetTableName mapping rather than a literal, so
                ' changing that mapping changes which table gets checked. The fields list is
                ' passed in the order it was filled.
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_message_editor columns: a GUID, the message text, and display
            ''' settings stored as integers.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Message", FieldType.Text, "", False, False))
                ' Width defaults to 300 and Height to 200. These are the only non-zero integer
                ' defaults in this table; Modal, FadeInMS, FormBorder, Position and TopMost all
                ' default to 0.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Width", FieldType.Int32, "300", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Height", FieldType.Int32, "200", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Modal", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("FadeInMS", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("FormBorder", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Position", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("TopMost", FieldType.Int32, "0", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_messages columns: an active flag, a message type and id, an LCID,
            ''' and the message body in messageXML, plus Deleted and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub messages()
                Dim fields As New ArrayList
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("active", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("messageType", FieldType.Int32, "0", False, False))
                ' LCID is a text column here, as reqLCID is in logs.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LCID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("messageId", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("messageXML", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False, False))


                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_params columns: a SchemeGUID, active and type flags, lcid,
            ''' messageType, and the params text, plus Deleted and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub params()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("active", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("paramsType", FieldType.Int32, "0", False, False))
                ' This column is spelled lcid, while messages uses LCID. SQLite matches column
                ' names without regard to case.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("lcid", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("messageType", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("params", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_poll_requests columns. It is the only table in this class whose
            ''' first, flagged column is LICID rather than GUID.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LICID", FieldType.Text, "", True, False))
                ' LCID is an Int32 column here with an empty default, while messages and params
                ' declare their LCID column as text.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LCID", FieldType.Int32, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("AccountGUID", FieldType.Text, "", False, False))
                ' PollDate defaults to the same OleDbDate(Nothing, True) value used for the other
                ' dated defaults in this file.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("PollDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_poll_reload columns: a GUID, SchemeGUID, PollActionID, AccountGUID
            ''' and the PollDateLimit date.
            ''' </summary>
            Private Shared Sub poll_reload()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("PollActionID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("AccountGUID", FieldType.Text, "", False, False))
                ' A column of this kind can be filtered with Common.FieldDateLimit below, which
                ' builds a "column later than now" condition.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("PollDateLimit", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_poll_messages columns: GUID references to a message editor entry,
            ''' scheme, group and account, a PollMessageID, an integer MessageLevel, and two dates.
            ''' </summary>
            Private Shared Sub poll_messages()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("MessageEditorGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GroupGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("AccountGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("PollMessageID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("MessageLevel", FieldType.Int32, "0", False, False))
                ' Both MessageDateLimit and CreatedDate default to the OleDbDate(Nothing, True)
                ' value, each computed when the sub runs.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("MessageDateLimit", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_poll_counter columns: a GUID, SchemeGUID, an integer PollCount,
            ''' CreatedDate and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub poll_counter()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                ' PollCount is an integer with an empty default rather than "0". Poll_requests'
                ' LCID is the only other integer column in this file defined that way.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("PollCount", FieldType.Int32, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_schemes columns. This is the widest table here, holding the
            ''' scheme's flags, poll settings, brand and ACS settings, license limits, validity date
            ''' and the force* switches.
            ''' </summary>
            Private Shared Sub schemes()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Description", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("active", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("isBrand", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("fetchUrlSequence", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("phoneId", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("disablePoll", FieldType.Int32, "0", False, False))
                ' pollTimer defaults to 10. Every other integer column in schemes defaults to 0.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("pollTimer", FieldType.Int32, "10", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("priorPoll", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("pollIndex", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("brandId", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("ACSActive", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("ACSServer", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("maxLicences", FieldType.Int32, "0", False, False))
                ' validUntil is a date column, defaulting to the OleDbDate(Nothing, True) value.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("validUntil", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forceDisplayName", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forceUsername", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forceAuthUsername", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forcePassword", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Int32, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), fields)
            End Sub

            ''' <summary>
            ''' Defines the ninja_db_logs columns: a GUID, agentGUID, callerFunction, dbTable, the
            ''' sqlQuery text, and two dates.
            ''' </summary>
            Private Shared Sub db_logs()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("agentGUID", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("callerFunction", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("dbTable", FieldType.Text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("sqlQuery", FieldType.Text, "", False, False))
                ' Unlike CreatedDate in logs, poll_messages and poll_counter, this CreatedDate has
                ' an empty default.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.Date, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), fields)
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Inside Queries, the name Common resolves to this nested class rather than the imported
    ''' HelpersObnorelPublic.Common. That is why date helpers are called with their full name here
    ''' and above.
    ''' </summary>
    Private Class Common

        ''' <summary>
        ''' Return the specific field limit date query
        ''' considering the dbType
        ''' </summary>
        ''' <param name="fieldName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function FieldDateLimit(fieldName As String) As String
            ' The query starts empty, so any database type other than MySQL, MSAccess or SQLite
            ' returns "" to the caller.
            Dim query As String = ""
            ' The date literal's syntax depends on the database type GetDbType reports. Now is
            ' read at the moment of the call, so a condition that is kept and reused later still
            ' compares against the time it was built.
            Select Case SQL2.GetDbType
                ' MySQL receives the formatted date wrapped in single quotes, using MySqlDate with
                ' True as its second argument.
                Case SQL2.dbTypes.MySQL
                    query = String.Format("{0}>'{1}'", fieldName, HelpersObnorelPublic.Common.MySqlDate(Now, True))
                Case SQL2.dbTypes.MSAccess
                    ' MSAccess writes date literals between # signs. For example, fieldName
                    ' "PollDateLimit" yields "PollDateLimit>#" followed by OleDbDate(Now, True)
                    ' and a closing "#".
                    query = String.Format("{0}>#{1}#", fieldName, HelpersObnorelPublic.Common.OleDbDate(Now, True))
                Case SQL2.dbTypes.SQLite
                    ' SQLite gets the SQLiteDate(Now) result inserted with no delimiters around
                    ' it.
                    query = String.Format("{0}>{1}", fieldName, HelpersObnorelPublic.Common.SQLiteDate(Now))
            End Select

            ' Callers get back only the comparison itself, with no WHERE keyword, so they must
            ' place it within their own clause.
            Return query
        End Function

    End Class

    ''' <summary>
    ''' Database Table Names
    ''' </summary>
    ''' <remarks></remarks>
    Private Class dbTables

        ''' <summary>
        ''' These shared fields are all assigned when dbTables' shared fields are first initialized.
        ''' After that the stored names are reused and DB.GetTableName is not called again for them.
        ''' </summary>
        Friend Shared Agents As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
        Friend Shared Schemes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Friend Shared Files As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_files)
        Friend Shared Groups As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Friend Shared Accounts As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Friend Shared Params As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
        Friend Shared PollReload As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)
        Friend Shared PollMessages As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
        Friend Shared MessageEditor As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)
        Friend Shared LicenseCodes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared LicenseCodesParams As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Friend Shared LicenseCodesPhoneIDs As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared LicenseCodesLogs As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
        Friend Shared Sync_PhoneIds_Deletes As String = DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_deletes)
        Friend Shared Sync_PhoneIDs_Updates As String = DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_updates)

    End Class

    Partial Public Class GlobalQueries

        ''' <summary>
        ''' Reads the GUID column from the agents table through SQL2.SELECT_SCALAR_FROM_TABLE.
        ''' </summary>
        Public Shared Function GetFirstAgentGUID() As String

            ' The third argument is empty and no sort order is given here, so which row's GUID
            ' comes back is left to SELECT_SCALAR_FROM_TABLE. GetType(String) is passed as the
            ' type requested from it.
            Return SQL2.SELECT_SCALAR_FROM_TABLE(dbTables.Agents, "GUID", "", GetType(String))

        End Function

    End Class

    End Class
End Namespace
