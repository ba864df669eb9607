' Declares the table layouts of the application database and hands each one to an inherited
' table-checking routine, with one nested class for each database backend. Each private shared
' method builds a new ArrayList of TableField column definitions. It gets the table name from
' GetTableName with a dbTables constant and passes the name and the list to CheckDBTable, which
' comes from the MySQL or OleDB CheckDB base class. The MySQL layouts use the eight-argument
' TableField form and types such as TimeStamp, Blob and Money. The OleDB layouts use the
' four-argument form and a DateTime timestamp column. OleDB.CheckDB runs the OleDB layout methods
' one after another, and each layout method builds its own local list.
Imports AutoprovConsts.dbTables

Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic.SQL2.MySQL
Imports HelpersObnorelPublic.SQL2.MySQL.CheckDB
Imports HelpersObnorelPublic.SQL2.OleDB.CheckDB

Imports HelpersAutoprov.DB


Namespace HelpersAutoprov
    Partial Public Class Queries
        Partial Public Class CheckDB

            Partial Private Class MySQL
                Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

                ''' <summary>
                ''' Each cancellation row carries a CustomerGUID and a SchemeGUID reference along
                ''' with invoice, customer number and license key text. The row is keyed by a Text
                ''' GUID, not by a numeric identity.
                ''' </summary>
                Private Shared Sub ninja_keys_request_license_calculation_cancellations()
                    Dim Fields As New ArrayList
                    ' In every MySQL layout here, the sixth TableField argument is True only on
                    ' the GUID column and the fourth only on RoboTimeStamp. Those two flags are
                    ' what set these columns apart from the plain data columns, and their effect
                    ' lies in the TableField constructor.
                    Fields.Add(New TableField("GUID", FieldType.Text, "", False, "", True, False, ""))
                    Fields.Add(New TableField("CustomerGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("InvoiceNumber", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("CustomerNumber", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("LicenseKey", FieldType.Text, "", False, "", False, False, ""))
                    ' CalculationMonth is declared as Date rather than DateTime, unlike
                    ' CreatedDate in the error log table.
                    Fields.Add(New TableField("CalculationMonth", FieldType.Date, "", False, "", False, False, ""))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStamp, "", True, "", False, False, ""))
                    ' The list passes the columns in the order of the Add calls above.
                    ' GetTableName maps the dbTables constant to the name CheckDBTable receives,
                    ' and the constant is written fully qualified even though
                    ' AutoprovConsts.dbTables is imported.
                    CheckDBTable(GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_cancellations), Fields)
                End Sub

                ''' <summary>
                ''' Uses the same GUID, CustomerGUID, SchemeGUID and CalculationMonth columns as the
                ''' cancellations layout, with a binary PDF column added.
                ''' </summary>
                Private Shared Sub ninja_keys_request_license_calculation_hardcopy()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", False, "", True, False, ""))
                    Fields.Add(New TableField("CustomerGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("CalculationMonth", FieldType.Date, "", False, "", False, False, ""))
                    ' The PDF document sits as a Blob in the same row as its customer, scheme and
                    ' month, so reading a row can bring the whole document with it.
                    Fields.Add(New TableField("PDF", FieldType.Blob, "", False, "", False, False, ""))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStamp, "", True, "", False, False, ""))
                    CheckDBTable(GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_hardcopy), Fields)
                End Sub

                ''' <summary>
                ''' Holds one price per customer and scheme from CalculationStart onward. SchemeDesc
                ''' is MediumText so the description can exceed an ordinary Text column.
                ''' </summary>
                Private Shared Sub ninja_keys_license_pricing()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", False, "", True, False, ""))
                    Fields.Add(New TableField("CustomerGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("SchemeDesc", FieldType.MediumText, "", False, "", False, False, ""))
                    Fields.Add(New TableField("CalculationStart", FieldType.Date, "", False, "", False, False, ""))
                    ' UnitPrice is the only column in this file declared with FieldType.Money.
                    Fields.Add(New TableField("UnitPrice", FieldType.Money, "", False, "", False, False, ""))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStamp, "", True, "", False, False, ""))
                    CheckDBTable(GetTableName(AutoprovConsts.dbTables.ninja_keys_license_pricing), Fields)
                End Sub

                ''' <summary>
                ''' Error log rows identify the license by SchemeGUID, CustomerNumber and LicenseKey
                ''' rather than by CustomerGUID. PhoneId is MediumText.
                ''' </summary>
                Private Shared Sub ninja_keys_license_error_logs()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", False, "", True, False, ""))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("CustomerNumber", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("LicenseKey", FieldType.Text, "", False, "", False, False, ""))
                    Fields.Add(New TableField("PhoneId", FieldType.MediumText, "", False, "", False, False, ""))
                    Fields.Add(New TableField("MD5", FieldType.Text, "", False, "", False, False, ""))
                    ' BrandID and ErrorType are Long numeric codes. ErrorString uses
                    ' FieldType.Char rather than Text or MediumText.
                    Fields.Add(New TableField("BrandID", FieldType.Long, "", False, "", False, False, ""))
                    Fields.Add(New TableField("ErrorType", FieldType.Long, "", False, "", False, False, ""))
                    Fields.Add(New TableField("ErrorString", FieldType.Char, "", False, "", False, False, ""))
                    ' CreatedDate is a DateTime column separate from RoboTimeStamp and has no flag
                    ' set, so its value comes from the inserting code.
                    Fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False, "", False, False, ""))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStamp, "", True, "", False, False, ""))
                    CheckDBTable(GetTableName(AutoprovConsts.dbTables.ninja_keys_license_error_logs), Fields)
                End Sub

            End Class





            Partial Private Class OleDB
                Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB

                ''' <summary>
                ''' Calls each OleDB layout in a fixed sequence with no arguments and no return
                ''' values. The layout methods are Private, so they are reached from inside this
                ''' class, and this sequence is where they are run.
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
                    schemes()
                End Sub

                ''' <summary>
                ''' The configuration row combines Active and Deleted flags with path, download and
                ''' parameter settings, all held as LongChar text.
                ''' </summary>
                Private Shared Sub configuration()
                    Dim Fields As New ArrayList
                    ' In the OleDB layouts, the fourth TableField argument is True only on the
                    ' first column of each table: GUID here and SettingType in app_settings. The
                    ' third argument is a string that is "0", empty or an OleDbDate result.
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    Fields.Add(New TableField("Active", FieldType.Boolean, "0", False))
                    Fields.Add(New TableField("AprTemplatePath", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("DownloadContentType", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("DownloadFileName", FieldType.LongChar, "", False))
                    ' UseCryptedParams is declared as LongChar text, not Boolean, even though
                    ' Active and Deleted in this table are Boolean.
                    Fields.Add(New TableField("UseCryptedParams", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("Deleted", FieldType.Boolean, "0", False))
                    ' In the OleDB layouts, RoboTimeStamp is a plain DateTime with the fourth
                    ' argument False, whereas the MySQL layouts declare it as TimeStamp and flag
                    ' it.
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_configuration), Fields)
                End Sub

                ''' <summary>
                ''' Settings are keyed by the Integer SettingType rather than a GUID, and
                ''' SettingName is an ordinary Text column.
                ''' </summary>
                Private Shared Sub app_settings()
                    Dim Fields As New ArrayList
                    ' SettingType is the only first column in the OleDB layouts that is numeric,
                    ' and it carries "0" as its third argument.
                    Fields.Add(New TableField("SettingType", FieldType.Integer, "0", True))
                    Fields.Add(New TableField("SettingName", FieldType.Text, "", False))
                    Fields.Add(New TableField("SettingValue", FieldType.LongChar, "", False))
                    ' SettingData is declared as Memo, while SettingValue uses LongChar.
                    Fields.Add(New TableField("SettingData", FieldType.Memo, "", False))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_app_settings), Fields)
                End Sub

                ''' <summary>
                ''' The agent row holds login name and password, the Rights and Schemes lists as
                ''' LongChar text, and IsSuperAdmin and Deleted flags.
                ''' </summary>
                Private Shared Sub agents()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    Fields.Add(New TableField("Active", FieldType.Boolean, "0", False))
                    Fields.Add(New TableField("IsSuperAdmin", FieldType.Boolean, "0", False))
                    Fields.Add(New TableField("Rights", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("Schemes", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("LoginName", FieldType.Text, "", False))
                    Fields.Add(New TableField("LoginPsw", FieldType.Text, "", False))
                    ' Salutation is declared Boolean, so it takes only two values.
                    Fields.Add(New TableField("Salutation", FieldType.Boolean, "0", False))
                    Fields.Add(New TableField("Firstname", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Lastname", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Email", FieldType.LongChar, "", False))
                    ' The third argument is built by OleDbDate from DateTime.MinValue with True,
                    ' which gives a formatted date string instead of an empty string; autobackup
                    ' does the same for its CreatedDate.
                    Fields.Add(New TableField("CreatedDate", FieldType.DateTime, OleDbDate(DateTime.MinValue, True), False))
                    Fields.Add(New TableField("Deleted", FieldType.Boolean, "0", False))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_agents), Fields)
                End Sub

                ''' <summary>
                ''' Each account points to a scheme and a group through SchemeGUID and GroupGUID. It
                ''' carries a pollIndex and internal credentials as ShortText.
                ''' </summary>
                Private Shared Sub accounts()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False))
                    Fields.Add(New TableField("GroupGUID", FieldType.Text, "", False))
                    ' Column names go to TableField exactly as written, so these lowercase names
                    ' stay lowercase while the neighbouring columns use capitals.
                    Fields.Add(New TableField("active", FieldType.Boolean, "0", False)) 'Boolean
                    Fields.Add(New TableField("description", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("pollIndex", FieldType.Integer, "0", False)) 'Integer
                    Fields.Add(New TableField("intUsername", FieldType.ShortText, "", False)) 'Text
                    Fields.Add(New TableField("intPassword", FieldType.ShortText, "", False)) 'Text
                    Fields.Add(New TableField("pcInfo", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("CostUnit", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("Deleted", FieldType.Boolean, "0", False))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_accounts), Fields)
                End Sub

                ''' <summary>
                ''' Credentials rows link to accounts through AccountGUID, and CredentialsIndex
                ''' numbers them starting from the "0" passed as the third argument. This table has
                ''' no Deleted flag.
                ''' </summary>
                Private Shared Sub account_credentials()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    Fields.Add(New TableField("AccountGUID", FieldType.Text, "", False))
                    Fields.Add(New TableField("CredentialsIndex", FieldType.Integer, "0", False)) 'Integer
                    Fields.Add(New TableField("DisplayName", FieldType.ShortText, "", False)) 'Text
                    Fields.Add(New TableField("Username", FieldType.ShortText, "", False)) 'Text
                    Fields.Add(New TableField("AuthUsername", FieldType.ShortText, "", False)) 'Text
                    Fields.Add(New TableField("Password", FieldType.ShortText, "", False)) 'Text
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_account_credentials), Fields)
                End Sub

                ''' <summary>
                ''' The autobackup layout records the data length and counts of tables, rows and
                ''' errors. It has no RoboTimeStamp column, so CreatedDate is its only date.
                ''' </summary>
                Private Shared Sub autobackup()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    ' These Integer columns pass an empty third argument, while pollIndex and
                    ' CredentialsIndex pass "0".
                    Fields.Add(New TableField("DataLength", FieldType.Integer, "", False))
                    Fields.Add(New TableField("CntTables", FieldType.Integer, "", False))
                    Fields.Add(New TableField("CntRows", FieldType.Integer, "", False))
                    Fields.Add(New TableField("CntErrors", FieldType.Integer, "", False))
                    Fields.Add(New TableField("CreatedDate", FieldType.DateTime, OleDbDate(DateTime.MinValue, True), False))
                    CheckDBTable(GetTableName(ninja_autobackup), Fields)
                End Sub

                ''' <summary>
                ''' A contact group belongs to a scheme through SchemeGUID. It carries Persistent,
                ''' ReadOnly and Expanded flags and a ShortText Designation.
                ''' </summary>
                Private Shared Sub contact_groups()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    ' ExternGUID is declared with its own FieldType.ExternGUID rather than Text;
                    ' contacts uses the same type.
                    Fields.Add(New TableField("ExternGUID", FieldType.ExternGUID, "", False))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False))
                    ' The Boolean columns in contact_groups and contacts pass an empty third
                    ' argument, whereas the other OleDB layouts pass "0".
                    Fields.Add(New TableField("Persistent", FieldType.Boolean, "", False))
                    Fields.Add(New TableField("ReadOnly", FieldType.Boolean, "", False))
                    Fields.Add(New TableField("Expanded", FieldType.Boolean, "", False))
                    Fields.Add(New TableField("Designation", FieldType.ShortText, "", False))
                    ' CreatedDate here passes an empty third argument instead of the OleDbDate
                    ' value used in agents and autobackup.
                    Fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_contact_groups), Fields)
                End Sub

                ''' <summary>
                ''' A contact links to a scheme and a group through SchemeGUID and GroupGUID. It
                ''' holds name, company, address, four phone columns and flags, with Company, Email,
                ''' WebSite and Remark as LongChar text.
                ''' </summary>
                Private Shared Sub contacts()
                    Dim Fields As New ArrayList
                    Fields.Add(New TableField("GUID", FieldType.Text, "", True))
                    Fields.Add(New TableField("ExternGUID", FieldType.ExternGUID, "", False))
                    Fields.Add(New TableField("SchemeGUID", FieldType.Text, "", False))
                    Fields.Add(New TableField("GroupGUID", FieldType.Text, "", False))
                    Fields.Add(New TableField("Persistent", FieldType.Boolean, "", False))
                    Fields.Add(New TableField("ReadOnly", FieldType.Boolean, "", False))
                    Fields.Add(New TableField("Firstname", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Lastname", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Company", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("Position", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Email", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("WebSite", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("Street", FieldType.ShortText, "", False))
                    ' Zip is the only address column declared as Long; Street, City and Country
                    ' use ShortText.
                    Fields.Add(New TableField("Zip", FieldType.Long, "", False))
                    Fields.Add(New TableField("City", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Country", FieldType.ShortText, "", False))
                    ' SDI is declared with FieldType.Yesno, while every other flag in these
                    ' layouts uses FieldType.Boolean.
                    Fields.Add(New TableField("SDI", FieldType.Yesno, "", False))
                    Fields.Add(New TableField("Phone1", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Phone2", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Phone3", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Phone4", FieldType.ShortText, "", False))
                    Fields.Add(New TableField("Entity", FieldType.ShortText, "", False))
                    ' AccountSlot is an Integer column with an empty third argument, like the
                    ' autobackup counters.
                    Fields.Add(New TableField("AccountSlot", FieldType.Integer, "", False))
                    Fields.Add(New TableField("IsPresenceRelevant", FieldType.Boolean, "", False))
                    Fields.Add(New TableField("Remark", FieldType.LongChar, "", False))
                    Fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False))
                    Fields.Add(New TableField("RoboTimeStamp", FieldType.DateTime, "", False))
                    CheckDBTable(GetTableName(ninja_contacts), Fields)
                End Sub

            End Class

        End Class
    End Class
End Namespace
