' Declares the MySQL columns of thirteen licensing-server tables and hands them to the shared
' schema check. Each private Shared Sub builds a local ArrayList of HelpersObnorelPublic
' TableField descriptions in column order. It passes that list to
' HelpersObnorelPublic.SQL2.CheckDBTable, together with the table name that
' HelpersAutoprov.DB.GetTableName returns for an AutoprovConsts.dbTables member. The subs share no
' state, since each works only on its own list. In every sub the first column is a varchar_100
' GUID with True as the sixth TableField argument, and the last column is a timestamp named
' RoboTimeStamp.
Namespace HelpersAutoprov
Partial Public Class Queries
	Partial Public Class CheckDB

		Partial Private Class MySQL
			Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

			''' <summary>
			''' Builds ninja_keys_license_codes_logs, which holds a licence key, phone id, software
			''' version and phone status with a numeric Reason and its text. From LicenseKey to
			''' ReasonString, the third TableField argument names the column added just before it:
			''' GUID, then LicenseKey, and so on.
			''' </summary>
			Private Shared Sub ninja_keys_license_codes_logs() 'GUID = primary key
				' The order of the Add calls is the order of the list that CheckDBTable receives,
				' so a new column is added at the place it should take among the others.
				Dim fields As New ArrayList
				' The sixth argument is True only for this first GUID column, here and in every
				' other sub of the file; all other columns pass False, matching the 'GUID =
				' primary key notes.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_50, "GUID", False, "", False, False, ""))
				' PhoneId is declared bigint, a whole number rather than text.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PhoneId", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "LicenseKey", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SoftwareVersion", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_50, "PhoneId", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PhoneStatus", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int_11, "SoftwareVersion", False, "", False, False, ""))
				' Reason is an int, and the next column, ReasonString, keeps a text of up to 255
				' characters; number and text are separate columns.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Reason", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "PhoneStatus", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("ReasonString", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "Reason", False, "", False, False, ""))
				' CreatedDate passes an empty third argument, ending the chain of column names
				' that the fields above it form.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))

				' RoboTimeStamp passes False as the fourth argument here, whereas
				' license_check_yoda, the xwcg tables and the ninja_keys_request tables pass True
				' for the same column.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", False, "", False, False, ""))

				' The table name comes from DB.GetTableName for the dbTables member, not from this
				' Sub's name, so renaming the Sub leaves the table name unchanged.
				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs), fields)
			End Sub

			''' <summary>
			''' Builds license_check_yoda with a scheme, licence key, current and previous LICID, a
			''' ValidationDone flag, phone and validate statuses, an UnregReason, a StrDecrypted
			''' flag, and version, IP and user columns. As in the logs table, each column from
			''' SchemeGUID to User names its predecessor in the third argument.
			''' </summary>
			Private Shared Sub license_check_yoda()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "GUID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_50, "SchemeGUID", False, "", False, False, ""))
				' LICID and PreviousLICID are both bigint, so the same kind of value can be kept
				' twice in one row.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LICID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "LicenseKey", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PreviousLICID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "LICID", False, "", False, False, ""))
				' ValidationDone, like StrDecrypted below, is a tinyint_1 flag column.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("ValidationDone", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.tinyint_1, "PreviousLICID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PhoneStatus", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int_11, "ValidationDone", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("ValidateStatus", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int_11, "PhoneStatus", False, "", False, False, ""))
				' UnregReason is text rather than varchar, so it is not held to the 255 characters
				' of the varchar_255 columns elsewhere in this file.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("UnregReason", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.text, "ValidateStatus", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("StrDecrypted", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.tinyint_1, "UnregReason", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("VersionID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "StrDecrypted", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LocalIP", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "VersionID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("WinUser", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "LocalIP", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("User", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "WinUser", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))
				' Like the xwcg and ninja_keys_request tables, RoboTimeStamp here passes True as
				' the fourth argument; CreatedDate just above has an empty third argument.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				' The name is resolved through GetTableName(dbTables.license_check_yoda), matching
				' the Sub name.
				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_check_yoda), fields)
			End Sub

			''' <summary>
			''' Builds sync_phoneids_deletes, which records a PhoneIdGUID, LicenseKey and PhoneId
			''' with a DeletedDate. The first three of these name their predecessor in the third
			''' argument; the date columns do not.
			''' </summary>
			Private Shared Sub sync_phoneids_deletes() 'GUID = primary key
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				' PhoneIdGUID has the same varchar_100 type as the GUID columns, so a value of any
				' GUID column in this file fits in it.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PhoneIdGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "GUID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_50, "PhoneIdGUID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PhoneId", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "LicenseKey", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("DeletedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", False, "", False, False, ""))

				' The name is resolved through GetTableName(dbTables.sync_phoneids_deletes).
				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_deletes), fields)
			End Sub

			''' <summary>
			''' Builds sync_phoneids_updates, which has four columns: its own GUID, the pair
			''' OldPhoneIdGUID and NewPhoneIdGUID, and RoboTimeStamp. It has no licence key, phone
			''' id or date column, and every third argument is empty, unlike the deletes table.
			''' </summary>
			Private Shared Sub sync_phoneids_updates() 'GUID = primary key
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				' OldPhoneIdGUID and NewPhoneIdGUID are both varchar_100, the same type as
				' PhoneIdGUID in sync_phoneids_deletes.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("OldPhoneIdGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("NewPhoneIdGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))

				' It has no CreatedDate, so RoboTimeStamp is the only time column of this table.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", False, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_updates), fields)
			End Sub

			''' <summary>
			''' Builds logs_poll_force_demo with a Counter, licence key, phone id, scheme,
			''' ParentTagStr, a text Reason, a ServerSyncSuccessfull flag and the RequestURI. Every
			''' third argument in this table is empty.
			''' </summary>
			Private Shared Sub logs_poll_force_demo() 'GUID = primary key
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				' Counter uses the plain decimal type, unlike UnitPrice in the calculation table,
				' which is decimal_10_2.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Counter", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.decimal, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_50, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("PhoneId", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("ParentTagStr", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				' Reason here is text, whereas in ninja_keys_license_codes_logs Reason is an int
				' beside a varchar_255 ReasonString.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Reason", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.text, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("ServerSyncSuccessfull", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.tinyint_1, "", False, "", False, False, ""))
				' RequestURI is varchar_255, so a longer URI exceeds the declared length.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RequestURI", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", False, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.logs_poll_force_demo), fields)
			End Sub

			''' <summary>
			''' Builds ninja_keys_license_api_ip_restrictions with a Description, IPAddresses and
			''' SchemeGUIDs. Each of these names the column before it in the third argument.
			''' </summary>
			Private Shared Sub ninja_keys_license_api_ip_restrictions()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Description", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.bigint, "GUID", False, "", False, False, ""))
				' IPAddresses and SchemeGUIDs are each a single varchar_255 column, so whatever
				' either one holds must fit in 255 characters.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("IPAddresses", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "Description", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUIDs", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "IPAddresses", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", False, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_api_ip_restrictions), fields)
			End Sub

			''' <summary>
			''' Builds the table for dbTables.ninja_xwcg_params, whose enum member carries a ninja_
			''' prefix that the Sub name lacks. It holds a varchar_255 Sequence and a CreatedDate
			''' besides GUID and RoboTimeStamp.
			''' </summary>
			Private Shared Sub xwcg_params()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Sequence", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				' The enum member ninja_xwcg_params, not xwcg_params, selects the table name.
				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_xwcg_params), fields)
			End Sub

			''' <summary>
			''' Builds the table for dbTables.ninja_xwcg_modules, with a paramsGUID, a LICID, a
			''' numeric moduleId, its moduleName and a CreatedDate.
			''' </summary>
			Private Shared Sub xwcg_modules()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				' paramsGUID is varchar_100, the type of the GUID column in the xwcg params table.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("paramsGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				' Here LICID is text of up to 45 characters, while license_check_yoda stores its
				' LICID as bigint.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LICID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_45, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("moduleId", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("moduleName", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				' The name is resolved through the enum member ninja_xwcg_modules, in the same way
				' as for the params table.
				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_xwcg_modules), fields)
			End Sub

			''' <summary>
			''' Builds ninja_keys_request_customers, which holds only an IsActive flag and a Company
			''' besides GUID, CreatedDate and RoboTimeStamp.
			''' </summary>
			Private Shared Sub ninja_keys_request_customers()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("IsActive", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.tinyint_1, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Company", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_255, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_customers), fields)
			End Sub

			''' <summary>
			''' Builds ninja_keys_request_license with customer, scheme, Salt, BrandID, invoice and
			''' customer numbers, Quantity and LicenseKey. Its LicenseKey is varchar_100, twice the
			''' varchar_50 of LicenseKey in the logs, yoda, sync and poll tables.
			''' </summary>
			Private Shared Sub ninja_keys_request_license()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				' Salt is kept per row as varchar_100.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Salt", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("BrandID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "", False, "", False, False, ""))


				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("InvoiceNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Quantity", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "", False, "", False, False, ""))
				' This varchar_100 LicenseKey is shared by all four ninja_keys_request tables in
				' this file.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))


				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license), fields)
			End Sub

			''' <summary>
			''' Builds ninja_keys_request_license_history with the same customer, scheme, invoice,
			''' customer-number, Quantity and LicenseKey columns as ninja_keys_request_license, but
			''' with a RequestType int in place of Salt and BrandID. Each sub declares its own copy
			''' of these columns, and nothing here keeps them in step.
			''' </summary>
			Private Shared Sub ninja_keys_request_license_history()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				' RequestType is an int column.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RequestType", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("InvoiceNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Quantity", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))


				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.datetime, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_history), fields)
			End Sub

			''' <summary>
			''' Builds ninja_keys_request_license_calculation with customer, scheme, invoice,
			''' customer number and key, a Billing flag, UnitPrice, Quantity, CalculationDays and
			''' CalculationMonth. Every column from CustomerGUID to CalculationMonth names its
			''' predecessor in the third argument, and the table has no CreatedDate.
			''' </summary>
			Private Shared Sub ninja_keys_request_license_calculation()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "GUID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "CustomerGUID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("InvoiceNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "SchemeGUID", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "InvoiceNumber", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "CustomerNumber", False, "", False, False, ""))
				' Billing is the only column in this file whose fifth argument is not empty; it
				' passes "1".
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Billing", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.tinyint_1, "LicenseKey", False, "1", False, False, ""))
				' UnitPrice is the only column in this file declared decimal_10_2.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("UnitPrice", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.decimal_10_2, "Billing", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Quantity", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "UnitPrice", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CalculationDays", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int_11, "Quantity", False, "", False, False, ""))
				' CalculationMonth is a date column, while the CreatedDate and DeletedDate columns
				' elsewhere are datetime.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CalculationMonth", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.date, "CalculationDays", False, "", False, False, ""))

				' RoboTimeStamp takes an empty third argument, ending the chain that runs up to
				' CalculationMonth.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation), fields)
			End Sub

			''' <summary>
			''' Builds ninja_keys_request_license_calculation_updates, which has the calculation
			''' table's customer, scheme, invoice, customer-number and key columns plus Quantity and
			''' CalculationMonth. It lacks Billing, UnitPrice and CalculationDays, and every third
			''' argument is empty.
			''' </summary>
			Private Shared Sub ninja_keys_request_license_calculation_updates()
				Dim fields As New ArrayList
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", True, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("InvoiceNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CustomerNumber", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.varchar_100, "", False, "", False, False, ""))
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("Quantity", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.int, "", False, "", False, False, ""))

				' CalculationMonth is a date column here too, the same type as in the calculation
				' table.
				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("CalculationMonth", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.date, "", False, "", False, False, ""))

				fields.Add(New HelpersObnorelPublic.SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.MySQL.CheckDB.FieldType.timestamp, "", True, "", False, False, ""))

				' The name is resolved through
				' GetTableName(dbTables.ninja_keys_request_license_calculation_updates).
				HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_updates), fields)
			End Sub

		End Class

	End Class
End Class
End Namespace
