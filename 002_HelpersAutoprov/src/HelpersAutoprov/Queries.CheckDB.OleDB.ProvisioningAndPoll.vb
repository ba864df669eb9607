' Declares, table by table, the columns that the Access dialect and the SQLite dialect CheckDB
' classes work with for provisioning, messaging and polling data. Each OleDB sub builds a fresh
' ArrayList of TableField entries. Each entry gives a column name, a FieldType, a default written
' as a string, and a flag that is True only on the first entry. The sub then hands that list to
' the inherited CheckDBTable, together with the table name that DB.GetTableName resolves. The subs
' share no state, so one can run without the others. The SQLite CheckDB entry point runs its
' per-table steps one after another in a fixed sequence.
Imports System.IO, System.Web, System.Xml, System.Xml.XPath, System.Data, System.Text, System.DirectoryServices
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.SQL2

Namespace HelpersAutoprov
    Partial Public Class Queries

        Partial Public Class CheckDB


            ''' <summary>
            ''' Access CheckDB
            ''' </summary>
            ''' <remarks>Access dialect</remarks>
            Partial Private Class OleDB
                Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB

                ''' <summary>
                ''' Stored-file table. FileSize is BIGINT with the default "0", while FileBytes is a
                ''' BLOB with an empty default, so size and content are separate columns.
                ''' </summary>
                Private Shared Sub files()
                    ' A new ArrayList is built on every call, so entries never carry over between
                    ' runs, and the order of the Add calls is the order CheckDBTable receives them
                    ' in.
                    Dim fields As New ArrayList
                    ' The fourth argument is True here and False on every other entry, making GUID
                    ' the one flagged column. The same pattern holds in each sub except
                    ' poll_requests and poll_counter, where the flagged first column is TEXT
                    ' instead of IDENTITY.
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    ' SchemeGUID shares the IDENTITY type with the key column but is not flagged.
                    ' The same holds for every other reference column typed IDENTITY in this
                    ' class.
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("FileName", FieldType.TEXT, "", False))
                    fields.Add(New TableField("FileSize", FieldType.BIGINT, "0", False))
                    fields.Add(New TableField("FileBytes", FieldType.BLOB, "", False))
                    ' A date column's default is not a literal: it is the string OleDbDate returns
                    ' for Date.MinValue with its second argument True. CreatedDate, PollDate, the
                    ' two limit columns and validUntil all take their default this way.
                    fields.Add(New TableField("CreatedDate", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    ' RoboTimeStamp is a DATE with an empty default in every table that has it.
                    ' message_editor, poll_requests, poll_reload and poll_messages have no such
                    ' column.
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    ' The name comes from DB.GetTableName with the matching
                    ' AutoprovConsts.dbTables member rather than a literal, and each sub ends with
                    ' this single call.
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_files), fields)
                End Sub

                ''' <summary>
                ''' Form table. isActive and Deleted are BOOL with the default "0", formType and the
                ''' three layout numbers are NUMERIC with the default "0", and content uses MEMO for
                ''' long text while description stays TEXT.
                ''' </summary>
                Private Shared Sub forms()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("isActive", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("formType", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("description", FieldType.TEXT, "", False))
                    fields.Add(New TableField("content", FieldType.MEMO, "", False))
                    fields.Add(New TableField("width", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("height", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("positioning", FieldType.NUMERIC, "0", False))
                    ' Deleted is a BOOL with the default "0" in forms, groups, logs, messages,
                    ' params and schemes. No other table in this class has it.
                    fields.Add(New TableField("Deleted", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), fields)
                End Sub

                ''' <summary>
                ''' Groups carry the same priorPoll and pollIndex pair as schemes, with the same
                ''' BOOL "0" and NUMERIC "0" defaults, plus a MEMO params column and an active flag.
                ''' </summary>
                Private Shared Sub groups()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("active", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("description", FieldType.TEXT, "", False))
                    fields.Add(New TableField("priorPoll", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("pollIndex", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("params", FieldType.MEMO, "", False))
                    fields.Add(New TableField("Deleted", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), fields)
                End Sub

                ''' <summary>
                ''' Request log table. Nine IDENTITY columns follow the key, from schemeGUID to
                ''' LocalIP, then six TEXT columns for the requested names and credentials. After
                ''' those come a NUMERIC errorIndex defaulting to "0" and MEMO responseParams.
                ''' </summary>
                Private Shared Sub logs()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("schemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("accountGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("reqID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("reqLIC", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("reqLCID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("LicenseKey", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("VersionID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("windowsUser", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("LocalIP", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("reqDisplayName", FieldType.TEXT, "", False))
                    fields.Add(New TableField("reqUsername", FieldType.TEXT, "", False))
                    fields.Add(New TableField("reqAuthUsername", FieldType.TEXT, "", False))
                    fields.Add(New TableField("reqPassword", FieldType.TEXT, "", False))
                    fields.Add(New TableField("reqIntUsername", FieldType.TEXT, "", False))
                    fields.Add(New TableField("reqIntPassword", FieldType.TEXT, "", False))
                    fields.Add(New TableField("errorIndex", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("responseParams", FieldType.MEMO, "", False))
                    fields.Add(New TableField("CreatedDate", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    fields.Add(New TableField("Deleted", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), fields)
                End Sub

                ''' <summary>
                ''' Unlike most tables, the numeric columns here are INT rather than NUMERIC. Width
                ''' and Height have non-zero defaults, "300" and "200", while FadeInMS and Position
                ''' default to "0". The table has no Deleted or RoboTimeStamp column.
                ''' </summary>
                Private Shared Sub message_editor()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("Message", FieldType.MEMO, "", False))
                    fields.Add(New TableField("Width", FieldType.INT, "300", False))
                    fields.Add(New TableField("Height", FieldType.INT, "200", False))
                    fields.Add(New TableField("Modal", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("FadeInMS", FieldType.INT, "0", False))
                    fields.Add(New TableField("FormBorder", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("Position", FieldType.INT, "0", False))
                    fields.Add(New TableField("TopMost", FieldType.BOOL, "0", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), fields)
                End Sub

                ''' <summary>
                ''' Columns named for LCID are typed differently per table: CHAR here and as lcid in
                ''' params, NUMERIC in poll_requests, and IDENTITY as reqLCID in logs.
                ''' </summary>
                Private Shared Sub messages()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("active", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("messageType", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("LCID", FieldType.CHAR, "", False))
                    fields.Add(New TableField("messageId", FieldType.NUMERIC, "0", False))
                    ' messageXML is MEMO, like every other long text column in this class, while
                    ' messageId is NUMERIC with the default "0".
                    fields.Add(New TableField("messageXML", FieldType.MEMO, "", False))

                    fields.Add(New TableField("Deleted", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), fields)
                End Sub

                ''' <summary>
                ''' paramsType is a BOOL with the default "0", so this column can only tell two
                ''' kinds apart, whereas messageType beside it is NUMERIC.
                ''' </summary>
                Private Shared Sub params()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("active", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("paramsType", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("lcid", FieldType.CHAR, "", False))
                    fields.Add(New TableField("messageType", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("params", FieldType.MEMO, "", False))
                    fields.Add(New TableField("Deleted", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_params), fields)
                End Sub

                ''' <summary>
                ''' The flagged first column is LICID of type TEXT rather than a GUID. LCID is
                ''' NUMERIC here, and the scheme and account references are IDENTITY.
                ''' </summary>
                Private Shared Sub poll_requests()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("LICID", FieldType.TEXT, "", True))
                    fields.Add(New TableField("LCID", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("AccountGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("PollDate", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), fields)
                End Sub

                ''' <summary>
                ''' Each row ties a scheme, a poll action and an account, all three typed IDENTITY,
                ''' to a PollDateLimit date.
                ''' </summary>
                Private Shared Sub poll_reload()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("PollActionID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("AccountGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("PollDateLimit", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), fields)
                End Sub

                ''' <summary>
                ''' Five IDENTITY references follow the key: MessageEditorGUID, SchemeGUID,
                ''' GroupGUID, AccountGUID and PollMessageID. MessageLevel is NUMERIC with the
                ''' default "0", and both date columns take the OleDbDate default.
                ''' </summary>
                Private Shared Sub poll_messages()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("MessageEditorGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("GroupGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("AccountGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("PollMessageID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("MessageLevel", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("MessageDateLimit", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    fields.Add(New TableField("CreatedDate", FieldType.DATE, OleDbDate(Date.MinValue, True), False))

                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), fields)
                End Sub

                ''' <summary>
                ''' The key GUID is TEXT rather than IDENTITY. PollCount is NUMERIC but passes an
                ''' empty default string, where the other NUMERIC columns in this class pass a
                ''' number.
                ''' </summary>
                Private Shared Sub poll_counter()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.TEXT, "", True))
                    fields.Add(New TableField("SchemeGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("PollCount", FieldType.NUMERIC, "", False))
                    fields.Add(New TableField("CreatedDate", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), fields)
                End Sub

                ''' <summary>
                ''' The widest table. Besides the key and the active and isBrand flags, it holds
                ''' poll settings, a brand number, the ACSActive flag with MEMO ACSServer text,
                ''' maxLicences, validUntil, and four force flags, each a BOOL defaulting to "0".
                ''' </summary>
                Private Shared Sub schemes()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("Description", FieldType.TEXT, "", False))
                    fields.Add(New TableField("active", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("isBrand", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("fetchUrlSequence", FieldType.INT, "0", False))
                    fields.Add(New TableField("phoneId", FieldType.TEXT, "", False))
                    fields.Add(New TableField("disablePoll", FieldType.BOOL, "0", False))
                    ' pollTimer is the only column in this class whose default is "10". Every
                    ' other NUMERIC column passes "0" or, in poll_counter, an empty string.
                    fields.Add(New TableField("pollTimer", FieldType.NUMERIC, "10", False))
                    fields.Add(New TableField("priorPoll", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("pollIndex", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("brandId", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("ACSActive", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("ACSServer", FieldType.MEMO, "", False))
                    fields.Add(New TableField("maxLicences", FieldType.NUMERIC, "0", False))
                    fields.Add(New TableField("validUntil", FieldType.DATE, OleDbDate(Date.MinValue, True), False))
                    fields.Add(New TableField("forceDisplayName", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("forceUsername", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("forceAuthUsername", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("forcePassword", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("Deleted", FieldType.BOOL, "0", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), fields)
                End Sub

                ''' <summary>
                ''' Records an agent reference, the caller function name as TEXT, a dbTable
                ''' reference typed IDENTITY and the SQL text as MEMO. Here CreatedDate has an empty
                ''' default, unlike every other CreatedDate in this class, which uses the OleDbDate
                ''' value.
                ''' </summary>
                Private Shared Sub db_logs()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.IDENTITY, "", True))
                    fields.Add(New TableField("agentGUID", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("callerFunction", FieldType.TEXT, "", False))
                    fields.Add(New TableField("dbTable", FieldType.IDENTITY, "", False))
                    fields.Add(New TableField("sqlQuery", FieldType.MEMO, "", False))
                    fields.Add(New TableField("CreatedDate", FieldType.DATE, "", False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.DATE, "", False))
                    CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), fields)
                End Sub
            End Class

            ''' <summary>
            ''' Sqlite CheckDB
            ''' </summary>
            ''' <remarks>Sqlite dialect</remarks>
            Partial Private Class SQLite
                Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

                ''' <summary>
                ''' Friend entry point for the SQLite dialect. It calls the per-table subs in this
                ''' fixed order and returns once schemes finishes. Nothing here catches exceptions,
                ''' so a failure in any step skips every step after it.
                ''' </summary>
                Friend Shared Sub CheckDB()
                    agents()
                    accounts()
                    account_credentials()
                    app_settings()
                    autobackup()
                    configuration()
                    contact_groups()
                    contacts()
                    ' From files onward the steps follow the tables declared in the OleDB class,
                    ' except that poll_messages runs before poll_reload and db_logs has no step in
                    ' this sequence.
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
                    ' schemes is the last step, so it runs only after all the steps above have
                    ' completed without an exception.
                    schemes()

                End Sub
            End Class
        End Class

    End Class
End Namespace
