' Declares the expected column layout of eleven SQLite tables, with one private shared method per
' table. Each method fills a fresh local ArrayList with TableField entries, each giving a column
' name, a FieldType, a default value as text and two Boolean flags. It then passes that list to
' SQL2.CheckDBTable, together with the table name that DB.GetTableName resolves from an
' AutoprovConsts.dbTables member. Nothing is carried from one method to another, since every list
' is local and discarded after its call. The class is a partial, private nested type that inherits
' HelpersObnorelPublic.SQL2.SQLite.CheckDB.
Imports HelpersObnorelPublic




Namespace HelpersAutoprov

    Partial Public Class Queries

        Partial Public Class CheckDB

            Partial Private Class SQLite : Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

                ''' <summary>
                ''' Column set for the ninja_configuration table. As in every method here, the first
                ''' Boolean argument of TableField is True only for the leading column, and the
                ''' second Boolean is False on every field.
                ''' </summary>
                Private Shared Sub configuration()

                    ' An untyped ArrayList holds the TableField objects in insertion order, so the
                    ' order of the Add calls below is the order in which columns reach
                    ' CheckDBTable.
                    Dim fields As New ArrayList

                    ' GUID is stored as text with an empty default and is the only column in this
                    ' list whose first flag is True.
                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("Active", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("AprTemplatePath", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("DownloadContentType", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("DownloadFileName", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("UseCryptedParams", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Deleted", FieldType.Finteger, "0", False, False))
                    ' RoboTimeStamp is a real column with an empty default. It ends every table
                    ' list in this file except autobackup's.
                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    ' The table name is not a literal here. It comes from DB.GetTableName applied
                    ' to an enum member, so all eleven methods share that lookup rather than
                    ' repeating table-name strings.
                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_app_settings. Unlike the other tables, it has no GUID
                ''' column and no Deleted column.
                ''' </summary>
                Private Shared Sub app_settings()

                    Dim fields As New ArrayList

                    ' Here the leading flagged column is an integer, SettingType with default "0",
                    ' rather than a text GUID as in every other table in this file.
                    fields.Add(New TableField("SettingType", FieldType.Finteger, "0", True, False))

                    fields.Add(New TableField("SettingName", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("SettingValue", FieldType.Ftext, "", False, False))

                    ' SettingData uses the Fblob type, so one setting row can carry binary data
                    ' next to its SettingValue text. The files table is the only other one here
                    ' with a Fblob column.
                    fields.Add(New TableField("SettingData", FieldType.Fblob, "", False, False))

                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_agents, with flag columns, text lists of Rights and
                ''' Schemes, login fields and personal name and contact fields.
                ''' </summary>
                Private Shared Sub agents()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("Active", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("IsSuperAdmin", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("Rights", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Schemes", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("LoginName", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("LoginPsw", FieldType.Ftext, "", False, False))

                    ' Salutation is kept as an integer with default "0", not as text, unlike the
                    ' name fields that follow it.
                    fields.Add(New TableField("Salutation", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("Firstname", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Lastname", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Email", FieldType.Ftext, "", False, False))

                    ' The CreatedDate default is whatever Common.OleDbDate returns for the minimum
                    ' Date. It is computed each time this method runs, not written out as fixed text.
                    fields.Add(New TableField("CreatedDate", FieldType.Freal, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                    ' Deleted is an integer with default "0". It appears only in configuration,
                    ' agents, accounts, forms and groups.
                    fields.Add(New TableField("Deleted", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_accounts. Each account row refers to a scheme and a group
                ''' through their GUID text columns.
                ''' </summary>
                Private Shared Sub accounts()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("SchemeGUID", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("GroupGUID", FieldType.Ftext, "", False, False))
                    ' The names active and description are lower case here and in groups, while
                    ' other tables use capitalised names. Renaming one changes the column name
                    ' that CheckDBTable receives.
                    fields.Add(New TableField("active", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("description", FieldType.Ftext, "", False, False))
                    ' pollIndex is an integer with default "0", and the same name and type appear
                    ' in groups.
                    fields.Add(New TableField("pollIndex", FieldType.Finteger, "0", False, False))

                    fields.Add(New TableField("intUsername", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("intPassword", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("pcInfo", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("CostUnit", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("Deleted", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_account_credentials. Each row points to its account through
                ''' AccountGUID and has no Deleted column.
                ''' </summary>
                Private Shared Sub account_credentials()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("AccountGUID", FieldType.Ftext, "", False, False))

                    ' CredentialsIndex, with default "0", sits next to AccountGUID and
                    ' distinguishes the credential rows that belong to the same account.
                    fields.Add(New TableField("CredentialsIndex", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("DisplayName", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Username", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("AuthUsername", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Password", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_autobackup. It is the only table here without a
                ''' RoboTimeStamp column, and it ends at CreatedDate.
                ''' </summary>
                Private Shared Sub autobackup()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))

                    ' These four integer columns use an empty default text "", not "0" as the
                    ' integer columns of configuration, agents, accounts, forms and groups do.
                    fields.Add(New TableField("DataLength", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("CntTables", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("CntRows", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("CntErrors", FieldType.Finteger, "", False, False))

                    ' CreatedDate takes the same computed default as in agents, namely the value
                    ' of OleDbDate(Date.MinValue, True), evaluated each time this method runs.
                    fields.Add(New TableField("CreatedDate", FieldType.Freal, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_contact_groups. Its rows link to an external record through
                ''' ExternGUID and to a scheme through SchemeGUID.
                ''' </summary>
                Private Shared Sub contact_groups()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("ExternGUID", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("SchemeGUID", FieldType.Ftext, "", False, False))

                    ' Persistent, ReadOnly and Expanded are integer columns with an empty default
                    ' text rather than "0".
                    fields.Add(New TableField("Persistent", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("ReadOnly", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("Expanded", FieldType.Finteger, "", False, False))

                    fields.Add(New TableField("Designation", FieldType.Ftext, "", False, False))

                    ' Unlike agents, autobackup and files, this CreatedDate has an empty default
                    ' instead of the OleDbDate(Date.MinValue, True) value.
                    fields.Add(New TableField("CreatedDate", FieldType.Freal, "", False, False))

                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_contacts, which is the widest table here. It holds name,
                ''' company, address, four phone columns and presence-related fields, and each
                ''' contact refers to a group through GroupGUID.
                ''' </summary>
                Private Shared Sub contacts()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("ExternGUID", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("SchemeGUID", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("GroupGUID", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("Persistent", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("ReadOnly", FieldType.Finteger, "", False, False))

                    fields.Add(New TableField("Firstname", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Lastname", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Company", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Position", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Email", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("WebSite", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("Street", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("Zip", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("City", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Country", FieldType.Ftext, "", False, False))

                    ' SDI is an integer column with an empty default, like every integer column in
                    ' this method.
                    fields.Add(New TableField("SDI", FieldType.Finteger, "", False, False))

                    fields.Add(New TableField("Phone1", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Phone2", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Phone3", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("Phone4", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("Entity", FieldType.Ftext, "", False, False))
                    ' AccountSlot and IsPresenceRelevant are integers with empty defaults.
                    fields.Add(New TableField("AccountSlot", FieldType.Finteger, "", False, False))
                    fields.Add(New TableField("IsPresenceRelevant", FieldType.Finteger, "", False, False))

                    fields.Add(New TableField("Remark", FieldType.Ftext, "", False, False))

                    ' CreatedDate again has an empty default here, matching contact_groups.
                    fields.Add(New TableField("CreatedDate", FieldType.Freal, "", False, False))

                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_files, where each row stores the file content itself in
                ''' FileBytes, next to the name and size.
                ''' </summary>
                Private Shared Sub files()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))
                    fields.Add(New TableField("SchemeGUID", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("FileName", FieldType.Ftext, "", False, False))
                    ' FileSize is a real column with default "0", the only real column in this
                    ' file whose default is not empty or a computed date.
                    fields.Add(New TableField("FileSize", FieldType.Freal, "0", False, False))
                    ' FileBytes is a Fblob column with an empty default.
                    fields.Add(New TableField("FileBytes", FieldType.Fblob, "", False, False))

                    ' Same computed CreatedDate default as in agents and autobackup.
                    fields.Add(New TableField("CreatedDate", FieldType.Freal, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_files), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_forms. It holds a type code, a description, text content
                ''' and three integer layout values.
                ''' </summary>
                Private Shared Sub forms()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))


                    ' isActive and formType start lower case, so they differ in spelling from the
                    ' Active column of configuration and agents.
                    fields.Add(New TableField("isActive", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("formType", FieldType.Finteger, "0", False, False))

                    fields.Add(New TableField("description", FieldType.Ftext, "", False, False))
                    fields.Add(New TableField("content", FieldType.Ftext, "", False, False))

                    ' width, height and positioning are integers with default "0".
                    fields.Add(New TableField("width", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("height", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("positioning", FieldType.Finteger, "0", False, False))

                    fields.Add(New TableField("Deleted", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), fields)

                End Sub

                ''' <summary>
                ''' Column set for ninja_groups, whose fields match accounts in part: SchemeGUID,
                ''' active, description, pollIndex and Deleted.
                ''' </summary>
                Private Shared Sub groups()

                    Dim fields As New ArrayList

                    fields.Add(New TableField("GUID", FieldType.Ftext, "", True, False))

                    fields.Add(New TableField("SchemeGUID", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("active", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("description", FieldType.Ftext, "", False, False))
                    ' priorPoll and pollIndex are both integers with default "0".
                    fields.Add(New TableField("priorPoll", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("pollIndex", FieldType.Finteger, "0", False, False))
                    ' params is a single free-text column.
                    fields.Add(New TableField("params", FieldType.Ftext, "", False, False))

                    fields.Add(New TableField("Deleted", FieldType.Finteger, "0", False, False))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.Freal, "", False, False))

                    ' As in every method here, the list built above is passed to SQL2.CheckDBTable
                    ' together with the resolved table name.
                    SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), fields)

                End Sub

            End Class

        End Class

    End Class

End Namespace
