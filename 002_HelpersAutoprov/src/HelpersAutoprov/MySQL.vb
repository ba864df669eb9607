' Describes the column layouts of a set of MySQL tables for polling, schemes, database logs and
' license codes, and hands each layout to the inherited CheckDBTable. Each routine builds a fresh
' ArrayList of TableField entries in column order, then passes it with a table name that
' DB.GetTableName resolves from a member of AutoprovConsts.dbTables. The nested MySQL class
' derives from the imported CheckDB base, so CheckDBTable, TableField and FieldType all come from
' that library. The routines share no state in this file and each stands alone. Only
' ninja_keys_license_codes takes a parameter, which switches between two column layouts.
Imports HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic.SQL2.MySQL.CheckDB


Namespace HelpersAutoprov
Partial Public Class Queries
    Partial Public Class CheckDB
        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub poll_reload()
                ' The list order is the column order handed to CheckDBTable, and each entry's
                ' third argument repeats the name of the entry added just before it.
                Dim oTableColumns As New ArrayList
                ' The GUID row is the only row in every table that passes six arguments and an
                ' empty third argument, because nothing comes before it.
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                ' Each table here links its columns in a chain from GUID down to RoboTimeStamp.
                ' Inserting a column in the middle also means changing the third argument of the
                ' row after it, so that the chain stays unbroken.
                oTableColumns.Add(New TableField("SchemeGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                oTableColumns.Add(New TableField("PollActionID", FieldType.TYPE_VARCHAR_255, "SchemeGUID"))
                oTableColumns.Add(New TableField("GroupGUID", FieldType.TYPE_VARCHAR_255, "PollActionID"))
                oTableColumns.Add(New TableField("AccountGUID", FieldType.TYPE_VARCHAR_255, "GroupGUID"))
                oTableColumns.Add(New TableField("PollDateLimit", FieldType.TYPE_DATETIME, "AccountGUID"))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "PollDateLimit"))
                oTableColumns.Add(New TableField("Deleted", FieldType.TYPE_BOOLEAN, "CreatedDate"))
                ' This RoboTimeStamp row passes no fourth argument, unlike the schemes,
                ' license-code and params tables, which pass True.
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "Deleted"))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub poll_messages()
                ' This table follows the same chained pattern as poll_reload, but adds
                ' MessageEditorGUID, a PollMessageID and an integer MessageLevel.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("MessageEditorGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                oTableColumns.Add(New TableField("SchemeGUID", FieldType.TYPE_VARCHAR_255, "MessageEditorGUID"))
                oTableColumns.Add(New TableField("GroupGUID", FieldType.TYPE_VARCHAR_255, "SchemeGUID"))
                oTableColumns.Add(New TableField("AccountGUID", FieldType.TYPE_VARCHAR_255, "GroupGUID"))
                oTableColumns.Add(New TableField("PollMessageID", FieldType.TYPE_VARCHAR_255, "AccountGUID"))
                oTableColumns.Add(New TableField("MessageLevel", FieldType.TYPE_INTEGER, "PollMessageID"))
                oTableColumns.Add(New TableField("MessageDateLimit", FieldType.TYPE_DATETIME, "MessageLevel"))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "MessageDateLimit"))
                ' Deleted passes 0 as the fifth argument and leaves the fourth empty, while the
                ' Deleted row in poll_reload passes neither.
                oTableColumns.Add(New TableField("Deleted", FieldType.TYPE_BOOLEAN, "CreatedDate", , 0))
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "Deleted"))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub poll_counter()
                ' This is the smallest counter layout: one scheme reference and a count.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("SchemeGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                ' PollCount is the only unsigned column in the file. Like the Deleted row in
                ' poll_messages, it passes a numeric 0 in the fifth position.
                oTableColumns.Add(New TableField("PollCount", FieldType.TYPE_BIGINT_UNSIGNED, "SchemeGUID", , 0))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "PollCount"))
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "CreatedDate"))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub poll_incoming()
                ' The columns are GUID, SchemeGUID, LICID as free text, and the two time columns.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("SchemeGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                oTableColumns.Add(New TableField("LICID", FieldType.TYPE_TEXT, "SchemeGUID"))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "LICID"))
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "CreatedDate"))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub poll_incoming_month_distinct()
                ' The column list is identical to poll_incoming, and only the table name passed to
                ' GetTableName differs. An edit to one list is not carried over to the other, so
                ' the two must be changed together if they are to stay alike.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("SchemeGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                oTableColumns.Add(New TableField("LICID", FieldType.TYPE_TEXT, "SchemeGUID"))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "LICID"))
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "CreatedDate"))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming_month_distinct), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub schemes()
                ' This is the widest layout in the file, with boolean flags, polling settings,
                ' brand and licence limits, and four force flags, all linked in one chain.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("Description", FieldType.TYPE_TEXT, "GUID"))
                oTableColumns.Add(New TableField("active", FieldType.TYPE_BOOLEAN, "Description"))
                oTableColumns.Add(New TableField("isBrand", FieldType.TYPE_BOOLEAN, "active"))
                oTableColumns.Add(New TableField("fetchUrlSequence", FieldType.TYPE_INTEGER, "isBrand"))
                oTableColumns.Add(New TableField("phoneId", FieldType.TYPE_TEXT, "fetchUrlSequence"))
                oTableColumns.Add(New TableField("disablePoll", FieldType.TYPE_BOOLEAN, "phoneId"))
                oTableColumns.Add(New TableField("priorPoll", FieldType.TYPE_BOOLEAN, "disablePoll"))
                ' pollTimer is stored as MEDIUMTEXT rather than a numeric type, so whatever is
                ' kept in it is held as text.
                oTableColumns.Add(New TableField("pollTimer", FieldType.TYPE_MEDIUMTEXT, "priorPoll"))
                oTableColumns.Add(New TableField("pollIndex", FieldType.TYPE_INTEGER, "pollTimer"))
                oTableColumns.Add(New TableField("brandId", FieldType.TYPE_BIGINT, "pollIndex"))
                oTableColumns.Add(New TableField("setupTemplate", FieldType.TYPE_VARCHAR_4096, "brandId"))
                oTableColumns.Add(New TableField("ACSActive", FieldType.TYPE_BOOLEAN, "setupTemplate"))
                oTableColumns.Add(New TableField("ACSServer", FieldType.TYPE_LONGTEXT, "ACSActive"))
                oTableColumns.Add(New TableField("maxLicences", FieldType.TYPE_BIGINT, "ACSServer"))
                oTableColumns.Add(New TableField("validUntil", FieldType.TYPE_DATETIME, "maxLicences"))
                ' trialDays passes its fifth argument as the string "7". The poll tables pass
                ' numeric 0 in the same position, and the license codes pass "1" for Billing.
                oTableColumns.Add(New TableField("trialDays", FieldType.TYPE_SMALLINT, "validUntil", , "7"))
                oTableColumns.Add(New TableField("forceDisplayName", FieldType.TYPE_BOOLEAN, "trialDays"))
                oTableColumns.Add(New TableField("forceUsername", FieldType.TYPE_BOOLEAN, "forceDisplayName"))
                oTableColumns.Add(New TableField("forceAuthUsername", FieldType.TYPE_BOOLEAN, "forceUsername"))
                oTableColumns.Add(New TableField("forcePassword", FieldType.TYPE_BOOLEAN, "forceAuthUsername"))
                oTableColumns.Add(New TableField("Deleted", FieldType.TYPE_BOOLEAN, "forcePassword"))
                ' RoboTimeStamp passes True as the fourth argument here, as do db_logs,
                ' ninja_keys_license_codes and ninja_keys_license_codes_params.
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "Deleted", True))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub db_logs()
                ' Every column after GUID passes an empty third argument instead of naming the
                ' column before it, so this table does not use the chained pattern of the other
                ' tables.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("agentGUID", FieldType.TYPE_VARCHAR_255, ""))
                oTableColumns.Add(New TableField("callerFunction", FieldType.TYPE_TEXT, ""))
                oTableColumns.Add(New TableField("dbTable", FieldType.TYPE_VARCHAR_255, ""))
                ' sqlQuery uses LONGTEXT, the widest text type in this table.
                oTableColumns.Add(New TableField("sqlQuery", FieldType.TYPE_LONGTEXT, ""))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, ""))
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "", True))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub ninja_keys_license_codes(ByVal useInternRequest As Boolean)
                ' useInternRequest selects one of two layouts. With True the table gets four extra
                ' GUID columns between GUID and CustomerNumber; with False it does not.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                ' The four shop-related columns are added only in this branch, and their chain
                ' starts at GUID.
                If useInternRequest Then
                    oTableColumns.Add(New TableField("CustomerGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                    oTableColumns.Add(New TableField("ShopCustomerGUID", FieldType.TYPE_VARCHAR_255, "CustomerGUID"))
                    oTableColumns.Add(New TableField("ShopInvoiceGUID", FieldType.TYPE_VARCHAR_255, "ShopCustomerGUID"))
                    oTableColumns.Add(New TableField("ShopArticleGUID", FieldType.TYPE_VARCHAR_255, "ShopInvoiceGUID"))
                End If
                ' IIf keeps the chain intact in both layouts. With useInternRequest True,
                ' CustomerNumber follows ShopArticleGUID. With False, the shop columns were never
                ' added, so it follows GUID directly. IIf evaluates both branches and returns
                ' Object, which is harmless here because both are string literals.
                oTableColumns.Add(New TableField("CustomerNumber", FieldType.TYPE_VARCHAR_255, IIf(useInternRequest, "ShopArticleGUID", "GUID")))
                oTableColumns.Add(New TableField("InvoiceNumber", FieldType.TYPE_VARCHAR_255, "CustomerNumber"))
                oTableColumns.Add(New TableField("SchemeGUID", FieldType.TYPE_VARCHAR_255, "InvoiceNumber"))
                oTableColumns.Add(New TableField("BrandID", FieldType.TYPE_VARCHAR_255, "SchemeGUID"))
                oTableColumns.Add(New TableField("RequestedOn", FieldType.TYPE_DATETIME, "BrandID"))
                ' LicenseKey uses VARCHAR_4096, the same type as the LicenseKey column in
                ' ninja_keys_license_codes_phoneids.
                oTableColumns.Add(New TableField("LicenseKey", FieldType.TYPE_VARCHAR_4096, "RequestedOn"))
                oTableColumns.Add(New TableField("LicenseCounter", FieldType.TYPE_BIGINT, "LicenseKey"))
                oTableColumns.Add(New TableField("Factor", FieldType.TYPE_DOUBLE, "LicenseCounter"))
                oTableColumns.Add(New TableField("IsActive", FieldType.TYPE_BOOLEAN, "Factor"))
                oTableColumns.Add(New TableField("IsTestKey", FieldType.TYPE_BOOLEAN, "IsActive"))
                ' Billing passes "1" as its fifth argument, while the other boolean columns in
                ' this table pass none.
                oTableColumns.Add(New TableField("Billing", FieldType.TYPE_BOOLEAN, "IsTestKey", , "1"))
                oTableColumns.Add(New TableField("LicenseDate", FieldType.TYPE_DATETIME, "Billing"))
                oTableColumns.Add(New TableField("ValidUntil", FieldType.TYPE_DATETIME, "LicenseDate"))
                oTableColumns.Add(New TableField("Firstname", FieldType.TYPE_LONGTEXT, "ValidUntil"))
                oTableColumns.Add(New TableField("Lastname", FieldType.TYPE_LONGTEXT, "Firstname"))
                oTableColumns.Add(New TableField("Company", FieldType.TYPE_LONGTEXT, "Lastname"))
                oTableColumns.Add(New TableField("CustomerNumber2", FieldType.TYPE_VARCHAR_255, "Company"))
                oTableColumns.Add(New TableField("Deleted", FieldType.TYPE_BOOLEAN, "CustomerNumber2"))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "Deleted"))
                oTableColumns.Add(New TableField("ChangedDate", FieldType.TYPE_DATETIME, "CreatedDate"))
                oTableColumns.Add(New TableField("DeletedDate", FieldType.TYPE_DATETIME, "ChangedDate"))
                ' From CustomerNumber onward both layouts are identical, and RoboTimeStamp ends
                ' the chain after DeletedDate.
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "DeletedDate", True))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub ninja_keys_license_codes_phoneids()
                ' This table holds per-phone rows with a license key, a phone id, an MD5 column,
                ' status, software version, local IP and a user name.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("Initiated", FieldType.TYPE_BOOLEAN, "GUID"))
                oTableColumns.Add(New TableField("LicenseKey", FieldType.TYPE_VARCHAR_4096, "Initiated"))
                oTableColumns.Add(New TableField("PhoneId", FieldType.TYPE_TEXT, "LicenseKey"))
                oTableColumns.Add(New TableField("MD5", FieldType.TYPE_VARCHAR_255, "PhoneId"))
                ' PhoneStatus is the only VARCHAR_1000 column in the file.
                oTableColumns.Add(New TableField("PhoneStatus", FieldType.TYPE_VARCHAR_1000, "MD5"))
                oTableColumns.Add(New TableField("SoftwareVersion", FieldType.TYPE_VARCHAR_4096, "PhoneStatus"))
                oTableColumns.Add(New TableField("LocalIP", FieldType.TYPE_VARCHAR_4096, "SoftwareVersion"))
                oTableColumns.Add(New TableField("WinUser", FieldType.TYPE_TEXT, "LocalIP"))
                oTableColumns.Add(New TableField("LastVersionUpdate", FieldType.TYPE_DATETIME, "WinUser"))
                ' CreatedDate and RoboTimeStamp pass an empty third argument, so the chain that
                ' runs from GUID to LastVersionUpdate stops here.
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, ""))
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, ""))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids), oTableColumns)
            End Sub

            '-------------------------------------------------------------------------------------------------------------------------------
            Private Shared Sub ninja_keys_license_codes_params()
                ' Each row pairs a LicenseCodeGUID with a LONGTEXT Params value. LicenseCodeGUID
                ' has the same VARCHAR_255 type as the GUID columns elsewhere in this file.
                Dim oTableColumns As New ArrayList
                oTableColumns.Add(New TableField("GUID", FieldType.TYPE_VARCHAR_255, "", False, "", True))
                oTableColumns.Add(New TableField("LicenseCodeGUID", FieldType.TYPE_VARCHAR_255, "GUID"))
                oTableColumns.Add(New TableField("Params", FieldType.TYPE_LONGTEXT, "LicenseCodeGUID"))
                oTableColumns.Add(New TableField("CreatedDate", FieldType.TYPE_DATETIME, "Params"))
                ' Like schemes and ninja_keys_license_codes, this RoboTimeStamp row passes True as
                ' the fourth argument.
                oTableColumns.Add(New TableField("RoboTimeStamp", FieldType.TYPE_TIMESTAMP, "CreatedDate", True))
                CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params), oTableColumns)
            End Sub

        End Class
    End Class
End Class
End Namespace
