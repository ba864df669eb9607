' Declares, per provisioning table, the expected MySQL column layout and hands it to the shared
' CheckDBTable routine along with the table name resolved from the AutoprovConsts.dbTables enum.
' Each method builds its own local ArrayList of TableField entries; they share no state and need
' no particular call order among themselves. In every list, the third TableField argument names
' the column added just before it, and the first entry has an empty one. The logs method alters
' and drops columns before its check, and poll_requests enforces a two-column primary key after
' its check.
Namespace HelpersAutoprov
Partial Public Class Queries
    Partial Public Class CheckDB
        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB
            ''' <summary>
            ''' Contacts layout: 27 columns, from GUID through RoboTimeStamp, each chained to its
            ''' predecessor by the third argument.
            ''' </summary>
            Private Shared Sub contacts()
                ' The Add order matters: each new entry's third argument must match the name of an
                ' entry already in the list.
                Dim list_columns As New ArrayList
                ' GUID heads every GUID-keyed list here, with an empty predecessor name and the
                ' sixth argument True; it is False for every other contacts column.
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                ' Unlike the other GUID-named columns in this list, ExternGUID is declared with
                ' FieldType.CHAR rather than UNIQUEIDENTIFIER.
                list_columns.Add(New TableField("ExternGUID", FieldType.CHAR, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("SchemeGUID", FieldType.UNIQUEIDENTIFIER, "ExternGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("GroupGUID", FieldType.UNIQUEIDENTIFIER, "SchemeGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("Persistent", FieldType.BLEANO, "GroupGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("ReadOnly", FieldType.BLEANO, "Persistent", False, "", False, False, ""))
                list_columns.Add(New TableField("Firstname", FieldType.VARCHAR, "ReadOnly", False, "", False, False, ""))
                list_columns.Add(New TableField("Lastname", FieldType.VARCHAR, "Firstname", False, "", False, False, ""))
                list_columns.Add(New TableField("Company", FieldType.TEXT, "Lastname", False, "", False, False, ""))
                list_columns.Add(New TableField("Position", FieldType.VARCHAR, "Company", False, "", False, False, ""))
                list_columns.Add(New TableField("Email", FieldType.TEXT, "Position", False, "", False, False, ""))
                list_columns.Add(New TableField("WebSite", FieldType.TEXT, "Email", False, "", False, False, ""))
                list_columns.Add(New TableField("Street", FieldType.VARCHAR, "WebSite", False, "", False, False, ""))
                list_columns.Add(New TableField("Zip", FieldType.VARCHAR, "Street", False, "", False, False, ""))
                list_columns.Add(New TableField("City", FieldType.VARCHAR, "Zip", False, "", False, False, ""))
                list_columns.Add(New TableField("Country", FieldType.VARCHAR, "City", False, "", False, False, ""))
                list_columns.Add(New TableField("SDI", FieldType.INTEGER, "Country", False, "", False, False, ""))
                list_columns.Add(New TableField("Phone1", FieldType.VARCHAR, "SDI", False, "", False, False, ""))
                list_columns.Add(New TableField("Phone2", FieldType.VARCHAR, "Phone1", False, "", False, False, ""))
                list_columns.Add(New TableField("Phone3", FieldType.VARCHAR, "Phone2", False, "", False, False, ""))
                list_columns.Add(New TableField("Phone4", FieldType.VARCHAR, "Phone3", False, "", False, False, ""))
                list_columns.Add(New TableField("Entity", FieldType.VARCHAR, "Phone4", False, "", False, False, ""))
                list_columns.Add(New TableField("AccountSlot", FieldType.INTEGER, "Entity", False, "", False, False, ""))
                list_columns.Add(New TableField("IsPresenceRelevant", FieldType.BLEANO, "AccountSlot", False, "", False, False, ""))
                list_columns.Add(New TableField("Remark", FieldType.TEXT, "IsPresenceRelevant", False, "", False, False, ""))
                list_columns.Add(New TableField("CreatedDate", FieldType.DATETIME, "Remark", False, "", False, False, ""))
                ' RoboTimeStamp is the only entry in this list with the fourth argument True, the
                ' same pattern as in files, forms, groups, logs, messages and params.
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "CreatedDate", True, "", False, False, ""))

                ' The physical table name is not hard-coded; DB.GetTableName maps the
                ' ninja_contacts enum member to it, so the same enum value must be used wherever
                ' this table is queried.
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), list_columns)
            End Sub

            ''' <summary>
            ''' Files layout: FileSize is a BIGINT and FileBytes a LONGBLOB, followed by CreatedDate
            ''' and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub files()
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("SchemeGUID", FieldType.UNIQUEIDENTIFIER, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("FileName", FieldType.VARCHAR, "SchemeGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("FileSize", FieldType.BIGINT, "FileName", False, "", False, False, ""))
                ' FileBytes sits between FileSize and CreatedDate in the chain; inserting a column
                ' here means updating the predecessor name of the entry that follows.
                list_columns.Add(New TableField("FileBytes", FieldType.LONGBLOB, "FileSize", False, "", False, False, ""))
                list_columns.Add(New TableField("CreatedDate", FieldType.DATETIME, "FileBytes", False, "", False, False, ""))
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "CreatedDate", True, "", False, False, ""))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), list_columns)
            End Sub

            ''' <summary>
            ''' Forms layout: no SchemeGUID column, and a Deleted flag placed just before
            ''' RoboTimeStamp.
            ''' </summary>
            Private Shared Sub forms()
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("isActive", FieldType.BLEANO, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("formType", FieldType.INTEGER, "isActive", False, "", False, False, ""))
                list_columns.Add(New TableField("description", FieldType.VARCHAR, "formType", False, "", False, False, ""))
                list_columns.Add(New TableField("content", FieldType.TEXT, "description", False, "", False, False, ""))
                ' Width and height use the unsigned INTEGER_UN type, while the neighbouring
                ' formType and positioning stay signed INTEGER.
                list_columns.Add(New TableField("width", FieldType.INTEGER_UN, "content", False, "", False, False, ""))
                list_columns.Add(New TableField("height", FieldType.INTEGER_UN, "width", False, "", False, False, ""))
                list_columns.Add(New TableField("positioning", FieldType.INTEGER, "height", False, "", False, False, ""))
                list_columns.Add(New TableField("Deleted", FieldType.BLEANO, "positioning", False, "", False, False, ""))
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "Deleted", True, "", False, False, ""))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), list_columns)
            End Sub

            ''' <summary>
            ''' Groups layout: scheme-bound via SchemeGUID, with a TEXT params column and a Deleted
            ''' flag before RoboTimeStamp.
            ''' </summary>
            Private Shared Sub groups()
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("SchemeGUID", FieldType.UNIQUEIDENTIFIER, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("active", FieldType.BLEANO, "SchemeGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("description", FieldType.VARCHAR, "active", False, "", False, False, ""))
                list_columns.Add(New TableField("priorPoll", FieldType.BLEANO, "description", False, "", False, False, ""))
                list_columns.Add(New TableField("pollIndex", FieldType.INTEGER, "priorPoll", False, "", False, False, ""))
                list_columns.Add(New TableField("params", FieldType.TEXT, "pollIndex", False, "", False, False, ""))
                list_columns.Add(New TableField("Deleted", FieldType.BLEANO, "params", False, "", False, False, ""))
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "Deleted", True, "", False, False, ""))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), list_columns)
            End Sub

            ''' <summary>
            ''' The table name is resolved once into tblName because it is used three times: by the
            ''' two ALTER statements and by the final CheckDBTable call.
            ''' </summary>
            Private Shared Sub logs()
                Dim tblName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs)
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("schemeGUID", FieldType.UNIQUEIDENTIFIER, "GUID", False, "", False, False, ""))
                ' The predecessor name here is written "SchemeGUID" while the column above is
                ' declared as "schemeGUID"; the names are used exactly as written.
                list_columns.Add(New TableField("accountGUID", FieldType.UNIQUEIDENTIFIER, "SchemeGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("reqLIC", FieldType.VARCHAR, "accountGUID", False, "", False, False, ""))
                ' reqLCID, LicenseKey, VersionID and LocalIP are all declared UNIQUEIDENTIFIER.
                list_columns.Add(New TableField("reqLCID", FieldType.UNIQUEIDENTIFIER, "reqLIC", False, "", False, False, ""))
                list_columns.Add(New TableField("LicenseKey", FieldType.UNIQUEIDENTIFIER, "reqLCID", False, "", False, False, ""))
                list_columns.Add(New TableField("VersionID", FieldType.UNIQUEIDENTIFIER, "LicenseKey", False, "", False, False, ""))
                list_columns.Add(New TableField("WindowsUser", FieldType.VARCHAR, "VersionID", False, "", False, False, ""))
                list_columns.Add(New TableField("LocalIP", FieldType.UNIQUEIDENTIFIER, "WindowsUser", False, "", False, False, ""))
                list_columns.Add(New TableField("reqDisplayName", FieldType.VARCHAR, "LocalIP", False, "", False, False, ""))
                list_columns.Add(New TableField("reqUsername", FieldType.VARCHAR, "reqDisplayName", False, "", False, False, ""))
                list_columns.Add(New TableField("reqAuthUsername", FieldType.VARCHAR, "reqUsername", False, "", False, False, ""))
                list_columns.Add(New TableField("reqPassword", FieldType.VARCHAR, "reqAuthUsername", False, "", False, False, ""))
                list_columns.Add(New TableField("reqIntUsername", FieldType.VARCHAR, "reqPassword", False, "", False, False, ""))
                list_columns.Add(New TableField("reqIntPassword", FieldType.VARCHAR, "reqIntUsername", False, "", False, False, ""))
                list_columns.Add(New TableField("errorIndex", FieldType.INTEGER, "reqIntPassword", False, "", False, False, ""))
                list_columns.Add(New TableField("responseParams", FieldType.TEXT, "errorIndex", False, "", False, False, ""))
                list_columns.Add(New TableField("CreatedDate", FieldType.DATETIME, "responseParams", False, "", False, False, ""))
                list_columns.Add(New TableField("Deleted", FieldType.BLEANO, "CreatedDate", False, "", False, False, ""))
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "Deleted", True, "", False, False, ""))
                ' This step runs before CheckDBTable, so an existing reqLIC column already carries
                ' its new definition when the table check compares columns.
                Try
                    ' With tblName = T the formatted text is "ALTER TABLE T MODIFY reqLIC
                    ' VARCHAR(255) NOT NULL DEFAULT '';".
                    Dim sql As String = String.Format("ALTER TABLE {0} MODIFY {1} {2} NOT NULL DEFAULT '';", tblName, "reqLIC", "VARCHAR(255)")
                    HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
                Catch ex As Exception
                End Try
                Try
                    ' reqID is not in list_columns, so this statement is the only place it is
                    ' removed; like the ALTER above, any exception it throws is ignored.
                    Dim sql As String = String.Format("ALTER TABLE {0} DROP reqID;", tblName)
                    HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
                Catch ex As Exception
                End Try
                ' The check runs last, after both ALTER attempts, regardless of whether either of
                ' them succeeded.
                HelpersObnorelPublic.SQL2.CheckDBTable(tblName, list_columns)
            End Sub

            ''' <summary>
            ''' Message editor layout: unlike most tables here it has no Deleted, CreatedDate or
            ''' RoboTimeStamp column, so no entry has the fourth argument True.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("Message", FieldType.TEXT, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("Width", FieldType.INTEGER_UN, "Message", False, "", False, False, ""))
                list_columns.Add(New TableField("Height", FieldType.INTEGER_UN, "Width", False, "", False, False, ""))
                list_columns.Add(New TableField("Modal", FieldType.BLEANO, "Height", False, "", False, False, ""))
                ' FadeInMS uses BIGINT_UN, the only unsigned BIGINT column declared in these
                ' methods.
                list_columns.Add(New TableField("FadeInMS", FieldType.BIGINT_UN, "Modal", False, "", False, False, ""))
                list_columns.Add(New TableField("FormBorder", FieldType.BLEANO, "FadeInMS", False, "", False, False, ""))
                list_columns.Add(New TableField("Position", FieldType.INTEGER, "FormBorder", False, "", False, False, ""))
                list_columns.Add(New TableField("TopMost", FieldType.BLEANO, "Position", False, "", False, False, ""))

                ' Resolved through the ninja_message_editor enum member and checked the same way
                ' as the others.
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), list_columns)
            End Sub

            ''' <summary>
            ''' Messages layout: keyed by GUID with no SchemeGUID; messageType, LCID and messageId
            ''' come before the TEXT messageXML column.
            ''' </summary>
            Private Shared Sub messages()
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("active", FieldType.BLEANO, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("messageType", FieldType.INTEGER, "active", False, "", False, False, ""))
                ' LCID is a signed SMALLINT, while messageId on the next line is the unsigned
                ' SMALLINT_UN.
                list_columns.Add(New TableField("LCID", FieldType.SMALLINT, "messageType", False, "", False, False, ""))
                list_columns.Add(New TableField("messageId", FieldType.SMALLINT_UN, "LCID", False, "", False, False, ""))
                list_columns.Add(New TableField("messageXML", FieldType.TEXT, "messageId", False, "", False, False, ""))
                list_columns.Add(New TableField("Deleted", FieldType.BLEANO, "messageXML", False, "", False, False, ""))
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "Deleted", True, "", False, False, ""))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), list_columns)
            End Sub

            ''' <summary>
            ''' Params layout: scheme-bound like groups, and it repeats lcid and messageType in the
            ''' same signed types that messages uses.
            ''' </summary>
            Private Shared Sub params()
                Dim list_columns As New ArrayList
                list_columns.Add(New TableField("GUID", FieldType.UNIQUEIDENTIFIER, "", False, "", True, False, ""))
                list_columns.Add(New TableField("SchemeGUID", FieldType.UNIQUEIDENTIFIER, "GUID", False, "", False, False, ""))
                list_columns.Add(New TableField("active", FieldType.BLEANO, "SchemeGUID", False, "", False, False, ""))
                ' paramsType is the only column in these methods declared with FieldType.BYTE.
                list_columns.Add(New TableField("paramsType", FieldType.BYTE, "active", False, "", False, False, ""))
                list_columns.Add(New TableField("lcid", FieldType.SMALLINT, "paramsType", False, "", False, False, ""))
                list_columns.Add(New TableField("messageType", FieldType.INTEGER, "lcid", False, "", False, False, ""))
                list_columns.Add(New TableField("params", FieldType.TEXT, "messageType", False, "", False, False, ""))
                list_columns.Add(New TableField("Deleted", FieldType.BLEANO, "params", False, "", False, False, ""))
                list_columns.Add(New TableField("RoboTimeStamp", FieldType.TIMESTAMP, "Deleted", True, "", False, False, ""))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), list_columns)
            End Sub

            ''' <summary>
            ''' Poll requests layout: the one table here without a GUID column, and the only one
            ''' whose primary key is also enforced explicitly after the column check.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim tblName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
                Dim list_columns As New ArrayList
                ' LICID is the first column (empty predecessor) and a VARCHAR; its sixth argument
                ' is True, as is SchemeGUID's below, matching the two columns the key step
                ' requires.
                list_columns.Add(New TableField("LICID", FieldType.VARCHAR, "", False, "", True, False, ""))
                list_columns.Add(New TableField("LCID", FieldType.SMALLINT, "LICID", False, "", False, False, ""))
                ' The second entry with the sixth argument True; every other column in this list
                ' has it False.
                list_columns.Add(New TableField("SchemeGUID", FieldType.UNIQUEIDENTIFIER, "LCID", False, "", True, False, ""))
                list_columns.Add(New TableField("AccountGUID", FieldType.UNIQUEIDENTIFIER, "SchemeGUID", False, "", False, False, ""))
                list_columns.Add(New TableField("PollDate", FieldType.DATETIME, "AccountGUID", False, "", False, False, ""))
                ' The columns are checked before the key inspection, so LICID and SchemeGUID
                ' already exist when AddPrimaryKeys is asked to use them.
                HelpersObnorelPublic.SQL2.CheckDBTable(tblName, list_columns)


                ' GetPrimaryKeys is called on the base CheckDB type that MySQL inherits; the
                ' returned collection is tested and rebuilt in place below.
                Dim primaryKeys = HelpersObnorelPublic.SQL2.MySQL.CheckDB.GetPrimaryKeys(tblName)
                ' Or evaluates both Contains calls. Example: keys {LICID} make the second test
                ' fail, so the key is rebuilt; keys {LICID, SchemeGUID} skip it; keys {LICID,
                ' SchemeGUID, AccountGUID} also skip it, because only the presence of the two
                ' names is tested.
                If Not primaryKeys.Contains("LICID") Or Not primaryKeys.Contains("SchemeGUID") Then
                    ' Clearing discards any other key columns found, so AddPrimaryKeys receives
                    ' exactly LICID then SchemeGUID, in that order.
                    primaryKeys.Clear()
                    primaryKeys.Add("LICID")
                    primaryKeys.Add("SchemeGUID")
                    HelpersObnorelPublic.SQL2.MySQL.CheckDB.AddPrimaryKeys(tblName, primaryKeys)
                End If
            End Sub
        End Class
    End Class
End Class
End Namespace
