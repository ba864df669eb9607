Imports System.Text

Namespace HelpersAutoprov
Partial Public Class Queries

''' <summary>
''' Queries of the licence API, the licence-key requests (licensing.aspx and the shop's
''' RequestLicense_v2016 service), the database dump and import between servers, the account
''' import and the software download of services.aspx.
''' Inside Queries the nested classes DB, Common and dbTables hide HelpersAutoprov.DB,
''' HelpersObnorelPublic.Common and AutoprovConsts.dbTables, and this class has a Common of its
''' own: every name here is written in full.
''' Licence keys are stored as JugglerLicenser.GetClearCode gives them (upper-case hex digits, no
''' dashes); every key argument is cleaned the same way before it is looked up. All values go to
''' the database as parameters.
''' </summary>
Public Class Queries2

#Region "Helpers"

    ''' <summary>
    ''' "No date" of the tables.
    ''' </summary>
    Private Shared ReadOnly NoDate As New Date(1899, 12, 31)

    Private Shared Function TableName(ByVal table As Global.AutoprovConsts.dbTables) As String
        Return Global.HelpersAutoprov.DB.GetTableName(table)
    End Function

    Private Shared ReadOnly Property CodesTable As String
        Get
            Return TableName(Global.AutoprovConsts.dbTables.ninja_keys_license_codes)
        End Get
    End Property

    Private Shared ReadOnly Property PhoneIdsTable As String
        Get
            Return TableName(Global.AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        End Get
    End Property

    ''' <summary>
    ''' Parameters from name/value pairs: Params("key", k, "qty", 3).
    ''' </summary>
    Private Shared Function Params(ByVal ParamArray nameValues() As Object) As List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
        Dim list As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
        For i As Integer = 0 To nameValues.Length - 2 Step 2
            list.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue(CStr(nameValues(i)), nameValues(i + 1)))
        Next
        Return list
    End Function

    Private Shared Function Query(ByVal sql As String, ByVal parameters As List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)) As DataTable
        Return Global.HelpersObnorelPublic.SQL2.GetDataTable(sql, parameters)
    End Function

    Private Shared Function Execute(ByVal sql As String, ByVal parameters As List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)) As Integer
        Return Global.HelpersObnorelPublic.SQL2.ExecuteCommand(sql, parameters)
    End Function

    Private Shared Function FirstRow(ByVal dt As DataTable) As DataRow
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Private Shared Function Text(ByVal row As DataRow, ByVal column As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(column) Then Return ""
        Return Convert.ToString(Global.HelpersObnorelPublic.Common.NotNullValue(row(column), GetType(String)))
    End Function

    Private Shared Function ClearKey(ByVal licenseKey As String) As String
        Return Global.AutoprovLibs.v1.JugglerLicenser.GetClearCode(If(licenseKey, ""))
    End Function

    Private Shared Function NewGUID() As String
        Return Global.HelpersObnorelPublic.Common.NewGUID(32)
    End Function

    ''' <summary>
    ''' The tables of the connected database (names as stored, compared case-insensitively).
    ''' </summary>
    Private Shared Function ExistingTables() As HashSet(Of String)
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In Global.HelpersObnorelPublic.SQL2.GetDataTable(New StringBuilder("SHOW TABLES")).Rows
            names.Add(Convert.ToString(r(0)))
        Next
        Return names
    End Function

    ''' <summary>
    ''' The column names of a table (case-insensitive); the layout of some tables depends on the
    ''' licensing settings.
    ''' </summary>
    Private Shared Function TableColumns(ByVal table As String) As HashSet(Of String)
        Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In Global.HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(table, "*", "", 1, "1=0", 0).Columns
            cols.Add(c.ColumnName)
        Next
        Return cols
    End Function

    ''' <summary>
    ''' The stored row of a key, the newest not deleted one, or Nothing (deleted keys only when
    ''' includeDeleted, after the not deleted ones).
    ''' </summary>
    Private Shared Function GetKeyRow(ByVal licenseKey As String, ByVal includeDeleted As Boolean) As DataRow
        Dim key As String = ClearKey(licenseKey)
        If key = "" Then Return Nothing
        Dim sql As String = String.Format("SELECT * FROM {0} WHERE LicenseKey=@key{1} ORDER BY IFNULL(Deleted,0) ASC, CreatedDate DESC LIMIT 1",
                                          CodesTable, If(includeDeleted, "", " AND IFNULL(Deleted,0)=0"))
        Return FirstRow(Query(sql, Params("key", key)))
    End Function

    ''' <summary>
    ''' Seats of a key: Ceiling(LicenseCounter * Factor), as LICID.GetPhoneStatus counts them; a
    ''' factor of 0 or less counts as 1.
    ''' </summary>
    Private Shared Function Seats(ByVal licenseCounter As Integer, ByVal factor As Double) As Integer
        If factor <= 0 Then factor = 1
        Return CInt(Math.Ceiling(licenseCounter * factor))
    End Function

    ''' <summary>
    ''' Writes a row of ninja_keys_request_license_history (intern requests only; that table
    ''' exists only then). Failures are not raised: the history never stops the request.
    ''' </summary>
    Private Shared Sub AddRequestHistory(ByVal requestType As Global.HelpersAutoprov.Enums.ServiceRequestType, ByVal customerGUID As String, ByVal schemeGUID As String,
                                         ByVal invoiceNumber As String, ByVal customerNumber As String, ByVal quantity As Integer, ByVal licenseKey As String)
        Dim fields As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", If(customerGUID, "")))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", If(schemeGUID, "")))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("RequestType", CInt(requestType)))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", If(invoiceNumber, "")))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", If(customerNumber, "")))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Quantity", quantity))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", If(licenseKey, "")))
        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
        Global.HelpersObnorelPublic.SQL2.SaveRow(TableName(Global.AutoprovConsts.dbTables.ninja_keys_request_license_history), fields, "GUID", NewGUID(), True)
    End Sub

#End Region

#Region "NinjaLicensing"

    ''' <summary>
    ''' The licence API (services.aspx, API_v_1_8) and the licence-key requests of licensing.aspx
    ''' on ninja_keys_license_codes, its phone registrations (ninja_keys_license_codes_phoneids)
    ''' and its log (ninja_keys_license_codes_logs).
    ''' </summary>
    Public Class NinjaLicensing

        ''' <summary>
        ''' Readies a phone for activation on a key and registers it when it may be: the key must be
        ''' stored, not deleted, active and not expired (ValidUntil before today; 1899 means no
        ''' end), the phone not banned, and a seat free (seats: Ceiling(LicenseCounter * Factor),
        ''' registered phones are those with PhoneStatus Registered). A phone registered already
        ''' stays so. The result: LicenseStatus NotFound (key not stored; the other fields empty),
        ''' Deactivated (deleted, inactive or expired), Banned, Registered (Registered True) or
        ''' Exhausted (no free seat); LicenseCount the seats, RegisteredItems the registered phones
        ''' after the call; LicenseKey, LicenseDate, CustomerNumber and SchemeGUID of the stored
        ''' key; LICID the phone id. officeID is not stored (no column holds it).
        ''' </summary>
        Public Shared Function ActivatePreparingLicense(ByVal licenseKey As String, ByVal phoneID As String, ByVal officeID As String) As Global.AutoprovLibs.v2.Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense
            Dim result As New Global.AutoprovLibs.v2.Structures.API_Licensing.ResponseObjects.ActivatePreparingLicense With {
                .LicenseKey = ClearKey(licenseKey),
                .LICID = If(phoneID, ""),
                .CustomerNumber = "",
                .SchemeGUID = "",
                .LicenseDate = NoDate,
                .LicenseStatus = Global.AutoprovLibs.v2.Enums.LicenseStatus.NotFound
            }

            Dim autoprov As New Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning
            Dim jk As Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = autoprov.GetJugglerKey(licenseKey, phoneID, "", "")
            If String.IsNullOrEmpty(jk.LicenseKey) Then Return result

            result.LicenseKey = jk.LicenseKey
            result.LicenseDate = jk.LicenseDate
            result.CustomerNumber = If(jk.CustomerNumber, "")
            result.SchemeGUID = If(jk.SchemeGUID, "")
            result.LicenseCount = Seats(jk.LicenseCounter, jk.Factor)

            Dim registered As Integer = jk.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Global.HelpersAutoprov.Enums.PhoneStatus.Registered).Count
            Dim phone As Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = Nothing
            If Not String.IsNullOrEmpty(phoneID) Then phone = jk.PhoneIDs.Find(Function(x) x.PhoneId = phoneID)
            Dim expired As Boolean = jk.ValidUntil.Year > 1899 AndAlso jk.ValidUntil.Date < Today

            If jk.Deleted OrElse Not jk.IsActive OrElse expired Then
                result.LicenseStatus = Global.AutoprovLibs.v2.Enums.LicenseStatus.Deactivated
            ElseIf phone IsNot Nothing AndAlso phone.PhoneStatus = Global.HelpersAutoprov.Enums.PhoneStatus.Banned Then
                result.LicenseStatus = Global.AutoprovLibs.v2.Enums.LicenseStatus.Banned
            ElseIf phone IsNot Nothing AndAlso phone.PhoneStatus = Global.HelpersAutoprov.Enums.PhoneStatus.Registered Then
                result.LicenseStatus = Global.AutoprovLibs.v2.Enums.LicenseStatus.Registered
                result.Registered = True
            ElseIf Not String.IsNullOrEmpty(phoneID) AndAlso registered < result.LicenseCount AndAlso autoprov.RegPhone(jk, phoneID) Then
                registered += 1
                result.LicenseStatus = Global.AutoprovLibs.v2.Enums.LicenseStatus.Registered
                result.Registered = True
            Else
                result.LicenseStatus = Global.AutoprovLibs.v2.Enums.LicenseStatus.Exhausted
            End If

            result.RegisteredItems = registered
            Return result
        End Function

        ''' <summary>
        ''' Sets the stored, not deleted key active. False when there is no such key.
        ''' </summary>
        Public Shared Function ActivateLicense(ByVal licenseKey As String) As Boolean
            Return SetActive(licenseKey, True)
        End Function

        ''' <summary>
        ''' Sets the stored, not deleted key inactive (its phones stay registered; an inactive key
        ''' takes no new phones). False when there is no such key.
        ''' </summary>
        Public Shared Function DeactivateLicense(ByVal licenseKey As String) As Boolean
            Return SetActive(licenseKey, False)
        End Function

        Private Shared Function SetActive(ByVal licenseKey As String, ByVal active As Boolean) As Boolean
            Dim key As String = ClearKey(licenseKey)
            If key = "" Then Return False
            Dim sql As String = String.Format("UPDATE {0} SET IsActive=@active, ChangedDate=@now WHERE LicenseKey=@key AND IFNULL(Deleted,0)=0", CodesTable)
            Return Execute(sql, Params("active", If(active, 1, 0), "now", Now, "key", key)) > 0
        End Function

        ''' <summary>
        ''' Sets every phone registered on the key to Unregistered (banned phones stay banned).
        ''' True when the key is stored (also when it had no registered phone).
        ''' </summary>
        Public Shared Function UnregisterPhones(ByVal licenseKey As String) As Boolean
            Dim row As DataRow = GetKeyRow(licenseKey, True)
            If row Is Nothing Then Return False
            Dim sql As String = String.Format("UPDATE {0} SET PhoneStatus=@unreg, RoboTimeStamp=@now WHERE LicenseKey=@key AND PhoneStatus=@reg", PhoneIdsTable)
            Execute(sql, Params("unreg", CInt(Global.HelpersAutoprov.Enums.PhoneStatus.Unregistered).ToString,
                                "now", Now,
                                "key", Text(row, "LicenseKey"),
                                "reg", CInt(Global.HelpersAutoprov.Enums.PhoneStatus.Registered).ToString))
            Return True
        End Function

        ''' <summary>
        ''' Sets one phone of the key to Unregistered (KeysLicense.Autoprovisioning.UnregPhone). The
        ''' phone is the registration whose PhoneId is phoneID, else the one whose PhoneId is LICID
        ''' (the left part of phoneID that LICID.ParseLICID gives), when given. False when the key
        ''' or the phone is not stored.
        ''' </summary>
        Public Shared Function UnregisterPhone(ByVal licenseKey As String, ByVal phoneID As String, ByVal LICID As String) As Boolean
            Dim row As DataRow = GetKeyRow(licenseKey, True)
            If row Is Nothing Then Return False
            Dim storedKey As String = Text(row, "LicenseKey")

            Dim phoneRow As DataRow = Nothing
            For Each id As String In New String() {phoneID, LICID}
                If String.IsNullOrEmpty(id) Then Continue For
                Dim sql As String = String.Format("SELECT GUID, PhoneId FROM {0} WHERE LicenseKey=@key AND PhoneId=@phone ORDER BY CreatedDate DESC LIMIT 1", PhoneIdsTable)
                phoneRow = FirstRow(Query(sql, Params("key", storedKey, "phone", id)))
                If phoneRow IsNot Nothing Then Exit For
            Next
            If phoneRow Is Nothing Then Return False

            Dim autoprov As New Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning
            Return autoprov.UnregPhone(Text(phoneRow, "GUID"), storedKey, Text(phoneRow, "PhoneId"), False)
        End Function

        ''' <summary>
        ''' Adds a row to ninja_keys_license_codes_logs: the key (cleaned), the phone, its software
        ''' version, the phone status, the reason and the reason's name (ReasonString), now. The
        ''' table's PhoneId column is a BIGINT: a phone id that is not a whole number is stored
        ''' as NULL. A failed write is not raised.
        ''' </summary>
        Public Shared Sub AddLicenseLog(ByVal licenseKey As String, ByVal phoneID As String, ByVal softwareVersion As String,
                                        ByVal phoneStatus As Global.HelpersAutoprov.Enums.PhoneStatus, ByVal reason As Global.HelpersAutoprov.Enums.RegUnregReason)
            Dim numericPhoneID As Long
            Dim phoneValue As Object = Nothing
            If Long.TryParse(If(phoneID, ""), numericPhoneID) Then phoneValue = numericPhoneID

            Dim key As String = ClearKey(licenseKey)
            If key.Length > 50 Then key = key.Substring(0, 50)
            Dim version As String = If(softwareVersion, "")
            If version.Length > 50 Then version = version.Substring(0, 50)

            Dim fields As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", key))
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("PhoneId", phoneValue))
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("SoftwareVersion", version))
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Reason", CInt(reason)))
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("ReasonString", If([Enum].GetName(GetType(Global.HelpersAutoprov.Enums.RegUnregReason), reason), CInt(reason).ToString)))
            fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
            Global.HelpersObnorelPublic.SQL2.SaveRow(TableName(Global.AutoprovConsts.dbTables.ninja_keys_license_codes_logs), fields, "GUID", NewGUID(), True)
        End Sub

        ''' <summary>
        ''' Stores a key that licensing.aspx received from the remote licensing server (through
        ''' KeysLicense.Autoprovisioning.SaveKeyJuggler): active, Billing set, LicenseCounter =
        ''' quantity, Factor = AutoprovSharedLibs.Helpers.GetFactor(isTrial, quantity). The customer
        ''' and shop GUIDs are kept where the table has those columns (intern requests). A key
        ''' stored already is updated with these values and keeps its phones and RequestedOn; a
        ''' new one gets requestedOn (now when unset). licenseType: Licensing is the only type.
        ''' False when the key is empty or on a database error.
        ''' </summary>
        Public Shared Function SaveLicense(ByVal useInternRequest As Boolean, ByVal customerGUID As String, ByVal shopCustomerGUID As String, ByVal shopInvoiceGUID As String, ByVal shopArticleGUID As String,
                                           ByVal invoiceNumber As String, ByVal customerNumber As String, ByVal schemeGUID As String, ByVal brandID As Integer,
                                           ByVal requestedOn As Date, ByVal licenseKey As String, ByVal quantity As Integer, ByVal licenseType As Global.HelpersAutoprov.Enums.LicenseTypes,
                                           ByVal isTrial As Boolean, ByVal licenseDate As Date, ByVal validUntil As Date,
                                           ByVal firstname As String, ByVal lastname As String, ByVal company As String) As Boolean
            Dim key As String = ClearKey(licenseKey)
            If key = "" Then Return False
            Dim isNew As Boolean = GetKeyRow(key, True) Is Nothing

            Dim autoprov As New Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning
            Dim saved As Boolean = autoprov.SaveKeyJuggler(customerGUID, shopCustomerGUID, shopInvoiceGUID, shopArticleGUID, customerNumber, invoiceNumber, schemeGUID, brandID,
                                                           key, quantity, Global.AutoprovSharedLibs.Helpers.GetFactor(isTrial, quantity), True,
                                                           licenseDate, validUntil, isTrial, firstname, lastname, company, "")
            If saved AndAlso isNew AndAlso requestedOn.Year > 1899 Then
                Execute(String.Format("UPDATE {0} SET RequestedOn=@on WHERE LicenseKey=@key", CodesTable), Params("on", requestedOn, "key", key))
            End If
            Return saved
        End Function

        ''' <summary>
        ''' Sets the number of licences (LicenseCounter) of the stored, not deleted key; quantity
        ''' must be 1 or more. False when there is no such key.
        ''' </summary>
        Public Shared Function UpdateLicense(ByVal licenseKey As String, ByVal quantity As Integer) As Boolean
            Dim key As String = ClearKey(licenseKey)
            If key = "" OrElse quantity < 1 Then Return False
            Dim sql As String = String.Format("UPDATE {0} SET LicenseCounter=@qty, ChangedDate=@now WHERE LicenseKey=@key AND IFNULL(Deleted,0)=0", CodesTable)
            Return Execute(sql, Params("qty", quantity, "now", Now, "key", key)) > 0
        End Function

        ''' <summary>
        ''' Marks the key of the scheme deleted (Deleted, DeletedDate now; the row and its phones
        ''' stay for the sync and the logs). False when the scheme has no such not deleted key.
        ''' </summary>
        Public Shared Function RemoveLicense(ByVal schemeGUID As String, ByVal licenseKey As String) As Boolean
            Dim key As String = ClearKey(licenseKey)
            If key = "" OrElse String.IsNullOrEmpty(schemeGUID) Then Return False
            Dim sql As String = String.Format("UPDATE {0} SET Deleted=1, DeletedDate=@now, ChangedDate=@now WHERE LicenseKey=@key AND SchemeGUID=@scheme AND IFNULL(Deleted,0)=0", CodesTable)
            Return Execute(sql, Params("now", Now, "key", key, "scheme", schemeGUID)) > 0
        End Function

        ''' <summary>
        ''' True when a not deleted key is stored for this invoice number, customer number and
        ''' scheme (compared as the database compares text: case-insensitively).
        ''' </summary>
        Public Shared Function HasAlreadyRequested(ByVal invoiceNumber As String, ByVal customerNumber As String, ByVal schemeGUID As String) As Boolean
            Dim sql As String = String.Format("SELECT COUNT(*) FROM {0} WHERE InvoiceNumber=@invoice AND CustomerNumber=@customer AND SchemeGUID=@scheme AND IFNULL(Deleted,0)=0", CodesTable)
            Dim dt As DataTable = Query(sql, Params("invoice", If(invoiceNumber, ""), "customer", If(customerNumber, ""), "scheme", If(schemeGUID, "")))
            Return Convert.ToInt64(dt.Rows(0)(0)) > 0
        End Function

    End Class

#End Region

#Region "ShopLicenses"

    ''' <summary>
    ''' Licence keys requested by the shop (services.aspx RequestLicense_v2016) and by
    ''' licensing.aspx on a server that issues keys itself (intern requests). With
    ''' useInternRequest each request is also written to ninja_keys_request_license and
    ''' ninja_keys_request_license_history (those tables exist only then).
    ''' Answers of RequestLicense: the key, or "ERROR;code;description" (code 1013 invalid or
    ''' missing data, 1014 the key was requested already or could not be saved, 1015 no key could
    ''' be made).
    ''' </summary>
    Public Class ShopLicenses

        ''' <summary>
        ''' Makes a new key (KeysLicense.GenerateLicenseKey with the salt as its secret: juggler
        ''' and trial bits from isJuggler and isTrial, licence date now) and stores it (active,
        ''' LicenseCounter = quantity, Factor = GetFactor(isTrial, quantity), no end date) with the
        ''' customer, invoice, scheme, brand and name. Required: customerGUID, schemeGUID,
        ''' invoiceNumber, customerNumber and a quantity of 1 or more. Refused: a customer set
        ''' inactive in ninja_keys_request_customers (intern requests), and a second request for
        ''' the same scheme, invoice and customer number while its key is not deleted. A test
        ''' request (isTest) gets a new key and stores nothing. licenseType: Licensing is the only
        ''' type. Returns the key (20 hex digits) or "ERROR;code;description".
        ''' </summary>
        Public Shared Function RequestLicense(ByVal useInternRequest As Boolean, ByVal customerGUID As String, ByVal schemeGUID As String, ByVal salt As String, ByVal brandID As Integer,
                                              ByVal invoiceNumber As String, ByVal customerNumber As String, ByVal quantity As Integer, ByVal licenseType As Global.HelpersAutoprov.Enums.LicenseTypes,
                                              ByVal firstname As String, ByVal lastname As String, ByVal company As String,
                                              ByVal isTrial As Boolean, ByVal isJuggler As Boolean, ByVal isTest As Boolean) As String
            If String.IsNullOrEmpty(customerGUID) OrElse String.IsNullOrEmpty(schemeGUID) OrElse String.IsNullOrEmpty(invoiceNumber) OrElse String.IsNullOrEmpty(customerNumber) OrElse quantity < 1 Then
                Return "ERROR;1013;RequestLicense(), invalid data, missing values"
            End If

            If Not isTest Then
                If useInternRequest Then
                    Dim customer As DataRow = Global.HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(TableName(Global.AutoprovConsts.dbTables.ninja_keys_request_customers), customerGUID, "GUID", "")
                    If customer IsNot Nothing AndAlso Not Convert.ToBoolean(Global.HelpersObnorelPublic.Common.NotNullValue(customer("IsActive"), GetType(Boolean))) Then
                        Return "ERROR;1013;RequestLicense(), the customer is not active"
                    End If
                End If
                If NinjaLicensing.HasAlreadyRequested(invoiceNumber, customerNumber, schemeGUID) Then
                    Return "ERROR;1014;RequestLicense(), a license key has already been requested for this customer, invoice and profile"
                End If
            End If

            Dim keys As New Global.AutoprovLibs.v1.KeysLicense(Global.AutoprovLibs.v1.XLicense.LicenseTyp.Autoprovisioning, If(salt, ""), CodesTable, PhoneIdsTable,
                                                               TableName(Global.AutoprovConsts.dbTables.ninja_keys_license_codes_params))
            Dim licenseDate As Date = Now
            Dim key As String = ClearKey(keys.GenerateLicenseKey(isJuggler, licenseDate, isTrial))
            If key = "" Then Return "ERROR;1015;RequestLicense(), no license key"
            If isTest Then Return key

            Dim autoprov As New Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning
            If Not autoprov.SaveKeyJuggler(customerGUID, "", "", "", customerNumber, invoiceNumber, schemeGUID, brandID,
                                           key, quantity, Global.AutoprovSharedLibs.Helpers.GetFactor(isTrial, quantity), False,
                                           licenseDate, NoDate, isTrial, firstname, lastname, company, "") Then
                Return "ERROR;1014;RequestLicense(), the license key could not be saved"
            End If

            If useInternRequest Then
                Dim fields As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", customerGUID))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Salt", If(salt, "")))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("BrandID", brandID))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", invoiceNumber))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", customerNumber))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Quantity", quantity))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", key))
                fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", licenseDate))
                Global.HelpersObnorelPublic.SQL2.SaveRow(TableName(Global.AutoprovConsts.dbTables.ninja_keys_request_license), fields, "GUID", NewGUID(), True)
                AddRequestHistory(Global.HelpersAutoprov.Enums.ServiceRequestType.request_license, customerGUID, schemeGUID, invoiceNumber, customerNumber, quantity, key)
            End If

            Return key
        End Function

        ''' <summary>
        ''' The stored, not deleted key of the scheme when the given customer GUID (where the
        ''' table has that column and the key holds one), customer number and invoice number
        ''' match it (each only when given), or Nothing.
        ''' </summary>
        Private Shared Function FindShopKey(ByVal customerGUID As String, ByVal schemeGUID As String, ByVal customerNumber As String, ByVal invoiceNumber As String, ByVal licenseKey As String) As DataRow
            Dim row As DataRow = GetKeyRow(licenseKey, False)
            If row Is Nothing OrElse String.IsNullOrEmpty(schemeGUID) Then Return Nothing
            If Not String.Equals(Text(row, "SchemeGUID"), schemeGUID, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If Not String.IsNullOrEmpty(customerGUID) AndAlso Text(row, "CustomerGUID") > "" AndAlso Not String.Equals(Text(row, "CustomerGUID"), customerGUID, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If Not String.IsNullOrEmpty(customerNumber) AndAlso Not String.Equals(Text(row, "CustomerNumber"), customerNumber) Then Return Nothing
            If Not String.IsNullOrEmpty(invoiceNumber) AndAlso Not String.Equals(Text(row, "InvoiceNumber"), invoiceNumber) Then Return Nothing
            Return row
        End Function

        ''' <summary>
        ''' Sets the number of licences (LicenseCounter) of the key, which must belong to the
        ''' scheme and match the customer GUID, customer and invoice number (see FindShopKey);
        ''' quantity must be 1 or more. Intern requests also update ninja_keys_request_license and
        ''' add an update_license history row. False when nothing matched.
        ''' </summary>
        Public Shared Function UpdateLicense(ByVal useInternRequest As Boolean, ByVal customerGUID As String, ByVal schemeGUID As String, ByVal customerNumber As String, ByVal invoiceNumber As String,
                                             ByVal licenseKey As String, ByVal quantity As Integer) As Boolean
            If quantity < 1 Then Return False
            Dim row As DataRow = FindShopKey(customerGUID, schemeGUID, customerNumber, invoiceNumber, licenseKey)
            If row Is Nothing Then Return False
            Dim sql As String = String.Format("UPDATE {0} SET LicenseCounter=@qty, ChangedDate=@now WHERE GUID=@guid", CodesTable)
            If Execute(sql, Params("qty", quantity, "now", Now, "guid", Text(row, "GUID"))) = 0 Then Return False

            If useInternRequest Then
                UpdateRequestQuantity(Text(row, "LicenseKey"), quantity)
                AddRequestHistory(Global.HelpersAutoprov.Enums.ServiceRequestType.update_license, customerGUID, schemeGUID, Text(row, "InvoiceNumber"), Text(row, "CustomerNumber"), quantity, Text(row, "LicenseKey"))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Marks the key deleted (Deleted, DeletedDate now); it must belong to the scheme and match
        ''' as in UpdateLicense. Intern requests add a remove_license history row. False when
        ''' nothing matched.
        ''' </summary>
        Public Shared Function RemoveLicense(ByVal useInternRequest As Boolean, ByVal customerGUID As String, ByVal schemeGUID As String, ByVal customerNumber As String, ByVal invoiceNumber As String,
                                             ByVal licenseKey As String) As Boolean
            Dim row As DataRow = FindShopKey(customerGUID, schemeGUID, customerNumber, invoiceNumber, licenseKey)
            If row Is Nothing Then Return False
            Dim sql As String = String.Format("UPDATE {0} SET Deleted=1, DeletedDate=@now, ChangedDate=@now WHERE GUID=@guid", CodesTable)
            If Execute(sql, Params("now", Now, "guid", Text(row, "GUID"))) = 0 Then Return False

            If useInternRequest Then
                AddRequestHistory(Global.HelpersAutoprov.Enums.ServiceRequestType.remove_license, customerGUID, schemeGUID, Text(row, "InvoiceNumber"), Text(row, "CustomerNumber"), 0, Text(row, "LicenseKey"))
            End If
            Return True
        End Function

        ''' <summary>
        ''' The not deleted keys (all columns of ninja_keys_license_codes, oldest first) of the
        ''' shop customer: rows whose CustomerGUID, ShopCustomerGUID and ShopInvoiceGUID equal
        ''' the given values, each only when given. At least customerGUID or shopCustomerGUID
        ''' must be given, and the table must have the shop columns (intern requests); otherwise
        ''' the table is empty. The table is named after ninja_keys_license_codes.
        ''' </summary>
        Public Shared Function GetShopCustomerLicenseCodes(ByVal customerGUID As String, ByVal shopCustomerGUID As String, ByVal shopInvoiceGUID As String) As DataTable
            Dim dt As DataTable
            Dim cols As HashSet(Of String) = TableColumns(CodesTable)
            Dim hasShopColumns As Boolean = cols.Contains("CustomerGUID") AndAlso cols.Contains("ShopCustomerGUID") AndAlso cols.Contains("ShopInvoiceGUID")

            If Not hasShopColumns OrElse (String.IsNullOrEmpty(customerGUID) AndAlso String.IsNullOrEmpty(shopCustomerGUID)) Then
                dt = Global.HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(CodesTable, "*", "", 1, "1=0", 0)
            Else
                Dim sql As New StringBuilder
                sql.AppendFormat("SELECT * FROM {0} WHERE IFNULL(Deleted,0)=0", CodesTable)
                Dim pars As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
                If Not String.IsNullOrEmpty(customerGUID) Then
                    sql.Append(" AND CustomerGUID=@customer")
                    pars.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("customer", customerGUID))
                End If
                If Not String.IsNullOrEmpty(shopCustomerGUID) Then
                    sql.Append(" AND ShopCustomerGUID=@shopCustomer")
                    pars.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("shopCustomer", shopCustomerGUID))
                End If
                If Not String.IsNullOrEmpty(shopInvoiceGUID) Then
                    sql.Append(" AND ShopInvoiceGUID=@shopInvoice")
                    pars.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("shopInvoice", shopInvoiceGUID))
                End If
                sql.Append(" ORDER BY CreatedDate ASC")
                dt = Query(sql.ToString, pars)
            End If

            dt.TableName = CodesTable
            Return dt
        End Function

        ''' <summary>
        ''' Lowers the number of licences (LicenseCounter) of the key issued for this shop order
        ''' line (KeysLicense.Autoprovisioning.GetExistingLicenseKey with the four GUIDs) by
        ''' quantity, not below 0. quantity must be 1 or more. Intern requests also update
        ''' ninja_keys_request_license and add a decrease history row. False when no key matched.
        ''' </summary>
        Public Shared Function DecreaseLicenseCounter(ByVal customerGUID As String, ByVal shopCustomerGUID As String, ByVal shopInvoiceGUID As String, ByVal shopArticleGUID As String,
                                                      ByVal quantity As Integer) As Boolean
            If quantity < 1 Then Return False
            Dim autoprov As New Global.AutoprovLibs.v1.KeysLicense.Autoprovisioning
            Dim key As String = autoprov.GetExistingLicenseKey(customerGUID, shopCustomerGUID, shopInvoiceGUID, shopArticleGUID, "", "")
            Dim row As DataRow = GetKeyRow(key, False)
            If row Is Nothing Then Return False

            Dim sql As String = String.Format("UPDATE {0} SET LicenseCounter=GREATEST(IFNULL(LicenseCounter,0)-@qty,0), ChangedDate=@now WHERE GUID=@guid", CodesTable)
            If Execute(sql, Params("qty", quantity, "now", Now, "guid", Text(row, "GUID"))) = 0 Then Return False

            If ExistingTables().Contains(TableName(Global.AutoprovConsts.dbTables.ninja_keys_request_license_history)) Then
                Dim counter As Integer = Math.Max(CInt(Global.HelpersObnorelPublic.Common.NotNullValue(row("LicenseCounter"), GetType(Integer))) - quantity, 0)
                UpdateRequestQuantity(Text(row, "LicenseKey"), counter)
                AddRequestHistory(Global.HelpersAutoprov.Enums.ServiceRequestType.decrease_shop_customer_license_counter, customerGUID, Text(row, "SchemeGUID"),
                                  Text(row, "InvoiceNumber"), Text(row, "CustomerNumber"), counter, Text(row, "LicenseKey"))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Quantity of the key's request in ninja_keys_request_license; a failure is not raised.
        ''' </summary>
        Private Shared Sub UpdateRequestQuantity(ByVal licenseKey As String, ByVal quantity As Integer)
            Try
                Execute(String.Format("UPDATE {0} SET Quantity=@qty WHERE LicenseKey=@key", TableName(Global.AutoprovConsts.dbTables.ninja_keys_request_license)),
                        Params("qty", quantity, "key", licenseKey))
            Catch ex As Exception
                Trace.TraceError("Queries2.ShopLicenses.UpdateRequestQuantity: {0}", ex.Message)
            End Try
        End Sub

    End Class

#End Region

#Region "ImportExport"

    ''' <summary>
    ''' Database dump of services.aspx DatabaseDump, read back by DataSyncIncoming on another
    ''' server: a DataSet with one DataTable per table (named as the table, all its rows and
    ''' columns), serialized by HelpersObnorelPublic.Data.SerializeDataset (XML with schema)
    ''' and encrypted with DatasetEncryptionKey, the key services.aspx ReceiveData opens it with.
    ''' </summary>
    Public Class ImportExport

        Public Const DatasetEncryptionKey As String = "YOUR_DATASET_ENCRYPTION_KEY"

        ''' <summary>
        ''' The dump of the tables (see the class). A table that the database does not hold is
        ''' left out; a table named twice is dumped once. Never Nothing: no table gives the dump of
        ''' an empty DataSet.
        ''' </summary>
        Public Shared Function ExportDatabase(ByVal tables As Global.AutoprovConsts.dbTables()) As Byte()
            Dim ds As New DataSet("DatabaseDump")
            Dim existing As HashSet(Of String) = ExistingTables()
            If tables IsNot Nothing Then
                For Each t As Global.AutoprovConsts.dbTables In tables
                    Dim name As String = TableName(t)
                    If name Is Nothing OrElse Not existing.Contains(name) OrElse ds.Tables.Contains(name) Then Continue For
                    Dim dt As DataTable = Global.HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(name)
                    dt.TableName = name
                    ds.Tables.Add(dt)
                Next
            End If
            Return Global.HelpersObnorelPublic.Data.SerializeDataset(ds, True, DatasetEncryptionKey)
        End Function

        ''' <summary>
        ''' Writes a dump (encrypted: made by ExportDatabase; not encrypted: plain
        ''' SerializeDataset bytes) into the connected database. Only tables that are named by
        ''' AutoprovConsts.dbTables and exist here are written, and only the columns both sides
        ''' have. Each row is inserted, or replaces the row with the same primary key. Outputs:
        ''' tablesAffected the tables that got rows, rowsInserted the rows written, rowsSkipped
        ''' the rows not written (unknown or missing table, or refused by the database). False
        ''' when the data cannot be read (wrong key, altered or no data).
        ''' </summary>
        Public Shared Function ImportData(ByVal data As Byte(), ByVal encrypted As Boolean, ByRef tablesAffected As Integer, ByRef rowsInserted As Integer, ByRef rowsSkipped As Integer) As Boolean
            tablesAffected = 0
            rowsInserted = 0
            rowsSkipped = 0

            Dim ds As DataSet
            Try
                ds = Global.HelpersObnorelPublic.Data.DeserializeDataset(data, encrypted, DatasetEncryptionKey)
            Catch ex As Exception
                Trace.TraceError("Queries2.ImportExport.ImportData: {0}", ex.Message)
                Return False
            End Try
            If ds Is Nothing Then Return False

            Dim known As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each t As Global.AutoprovConsts.dbTables In [Enum].GetValues(GetType(Global.AutoprovConsts.dbTables))
                Dim name As String = TableName(t)
                If name IsNot Nothing AndAlso Not known.ContainsKey(name) Then known.Add(name, name)
            Next
            Dim existing As HashSet(Of String) = ExistingTables()

            For Each dt As DataTable In ds.Tables
                If Not known.ContainsKey(dt.TableName) OrElse Not existing.Contains(dt.TableName) Then
                    rowsSkipped += dt.Rows.Count
                    Continue For
                End If
                Dim table As String = known(dt.TableName)
                Dim targetColumns As HashSet(Of String) = TableColumns(table)
                Dim columns As New List(Of DataColumn)
                For Each c As DataColumn In dt.Columns
                    If targetColumns.Contains(c.ColumnName) Then columns.Add(c)
                Next

                Dim rows As New List(Of List(Of Global.HelpersObnorelPublic.SQL2.FieldValue))
                For Each r As DataRow In dt.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    Dim fields As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
                    For Each c As DataColumn In columns
                        fields.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue(c.ColumnName, r(c)))
                    Next
                    rows.Add(fields)
                Next
                If rows.Count = 0 OrElse columns.Count = 0 Then
                    rowsSkipped += rows.Count
                    Continue For
                End If

                ' All rows in one transaction; when the database refuses one, each row on its own,
                ' so that only the refused ones are skipped. GetType(Object) keeps the rows' keys
                ' as they are.
                Dim written As Integer = 0
                If Not Global.HelpersObnorelPublic.SQL2.UpdateMultiRows(table, rows, "GUID", GetType(Object), written) Then
                    written = 0
                    For Each fields As List(Of Global.HelpersObnorelPublic.SQL2.FieldValue) In rows
                        Dim one As Integer = 0
                        If Global.HelpersObnorelPublic.SQL2.UpdateMultiRows(table, New List(Of List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)) From {fields}, "GUID", GetType(Object), one) Then
                            written += one
                        Else
                            rowsSkipped += 1
                        End If
                    Next
                End If
                rowsInserted += written
                If written > 0 Then tablesAffected += 1
            Next
            Return True
        End Function

    End Class

#End Region

#Region "ImportAccounts"

    ''' <summary>
    ''' Account import of services.aspx ImportAccounts_v2016 (an XML DataSet: AccountsImport with
    ''' SchemeGUID, GroupGUID, RemoveExistingAccounts; Accounts/Account rows, each with its PcInfo
    ''' and Credentials child rows) into ninja_accounts and ninja_account_credentials.
    ''' </summary>
    Public Class ImportAccounts

        Private Shared ReadOnly Property AccountsTable As String
            Get
                Return TableName(Global.AutoprovConsts.dbTables.ninja_accounts)
            End Get
        End Property

        Private Shared ReadOnly Property CredentialsTable As String
            Get
                Return TableName(Global.AutoprovConsts.dbTables.ninja_account_credentials)
            End Get
        End Property

        ''' <summary>
        ''' True when the group exists, is not deleted and belongs to the scheme, which exists and
        ''' is not deleted.
        ''' </summary>
        Public Shared Function GroupExists(ByVal schemeGUID As String, ByVal groupGUID As String) As Boolean
            If String.IsNullOrEmpty(schemeGUID) OrElse String.IsNullOrEmpty(groupGUID) Then Return False
            Dim sql As String = String.Format("SELECT COUNT(*) FROM {0} AS gro, {1} AS sch WHERE gro.GUID=@group AND gro.SchemeGUID=@scheme AND sch.GUID=gro.SchemeGUID AND IFNULL(gro.Deleted,0)=0 AND IFNULL(sch.Deleted,0)=0",
                                              TableName(Global.AutoprovConsts.dbTables.ninja_groups), TableName(Global.AutoprovConsts.dbTables.ninja_schemes))
            Return Convert.ToInt64(Query(sql, Params("group", groupGUID, "scheme", schemeGUID)).Rows(0)(0)) > 0
        End Function

        ''' <summary>
        ''' Removes the accounts of the group and their credentials from the database; the group
        ''' stays. Returns the number of accounts removed.
        ''' </summary>
        Public Shared Function RemoveExistingAccounts(ByVal groupGUID As String) As Integer
            If String.IsNullOrEmpty(groupGUID) Then Return 0
            Execute(String.Format("DELETE FROM {0} WHERE AccountGUID IN (SELECT GUID FROM {1} WHERE GroupGUID=@group)", CredentialsTable, AccountsTable), Params("group", groupGUID))
            Return Execute(String.Format("DELETE FROM {0} WHERE GroupGUID=@group", AccountsTable), Params("group", groupGUID))
        End Function

        ''' <summary>
        ''' The value of the first of the columns that the row has and holds a value, or "".
        ''' </summary>
        Private Shared Function Value(ByVal row As DataRow, ByVal ParamArray columns() As String) As String
            For Each c As String In columns
                If row.Table.Columns.Contains(c) AndAlso Not IsDBNull(row(c)) Then Return Convert.ToString(row(c))
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The child rows of the account row in the child table: through their DataSet relation
        ''' (nested XML elements), else through a common AccountGUID or CRMAgentGUID column.
        ''' </summary>
        Private Shared Function ChildRows(ByVal account As DataRow, ByVal child As DataTable) As DataRow()
            If child Is Nothing Then Return New DataRow() {}
            For Each rel As DataRelation In account.Table.ChildRelations
                If rel.ChildTable Is child Then Return account.GetChildRows(rel)
            Next
            For Each link As String In New String() {"AccountGUID", "GUID", "CRMAgentGUID"}
                Dim childColumn As String = If(link = "GUID", "AccountGUID", link)
                If account.Table.Columns.Contains(link) AndAlso child.Columns.Contains(childColumn) Then
                    Dim id As String = Value(account, link)
                    If id > "" Then Return child.Select().Where(Function(r) Value(r, childColumn) = id).ToArray
                End If
            Next
            Return New DataRow() {}
        End Function

        ''' <summary>
        ''' The pcInfo text of an account ("type|value" entries joined by "||", type the number of
        ''' AutoprovConsts.PcInfoTypes, as the poll reads it) from its PcInfo rows (columns
        ''' Type/PcInfoType/InfoType/Criteria, by name or number, and Value/InfoValue/Auth), or
        ''' the account's own pcInfo column.
        ''' </summary>
        Private Shared Function BuildPcInfo(ByVal account As DataRow, ByVal dtPcInfo As DataTable) As String
            Dim entries As New List(Of String)
            For Each r As DataRow In ChildRows(account, dtPcInfo)
                Dim typeText As String = Value(r, "Type", "PcInfoType", "InfoType", "Criteria")
                Dim infoType As Global.AutoprovConsts.PcInfoTypes = Global.AutoprovConsts.PcInfoTypes.NotSet
                If Not [Enum].TryParse(Of Global.AutoprovConsts.PcInfoTypes)(typeText, True, infoType) OrElse Not [Enum].IsDefined(GetType(Global.AutoprovConsts.PcInfoTypes), infoType) Then Continue For
                If infoType = Global.AutoprovConsts.PcInfoTypes.NotSet Then Continue For
                entries.Add(String.Format("{0}|{1}", CInt(infoType), Value(r, "Value", "InfoValue", "Auth")))
            Next
            If entries.Count = 0 Then Return Value(account, "pcInfo")
            Return String.Join("||", entries)
        End Function

        ''' <summary>
        ''' Imports the accounts into the group of the scheme (the caller checks GroupExists), each
        ''' with its pcInfo and its credentials (sets of DisplayName, Username, AuthUsername,
        ''' Password; CredentialsIndex from the Index/CredentialsIndex column, else their order
        ''' from 0). Account columns read: GUID (a 32-character GUID is kept, else a new one),
        ''' CRMAgentGUID, active (1 when missing), description (else DisplayName, else Firstname
        ''' Lastname), pollIndex (-1 when missing), intUsername, intPassword, CostUnit,
        ''' CRMSecurityToken. An account with a kept GUID that exists already is replaced and its
        ''' credentials are replaced too. An account (with its credentials) whose values exceed
        ''' the column lengths (255, pcInfo and CostUnit 1000) is skipped. rowsAffected: the
        ''' accounts written. False on a database error (nothing is written then).
        ''' </summary>
        Public Shared Function ImportAccounts(ByRef rowsAffected As Integer, ByVal schemeGUID As String, ByVal groupGUID As String,
                                              ByVal dtAccount As DataTable, ByVal dtPcInfo As DataTable, ByVal dtCredentials As DataTable) As Boolean
            rowsAffected = 0
            If dtAccount Is Nothing OrElse dtAccount.Rows.Count = 0 Then Return True

            Dim accounts As New List(Of List(Of Global.HelpersObnorelPublic.SQL2.FieldValue))
            Dim credentials As New List(Of List(Of Global.HelpersObnorelPublic.SQL2.FieldValue))
            Dim replacedGUIDs As New ArrayList

            For Each account As DataRow In dtAccount.Rows
                Dim accountGUID As String = Value(account, "GUID")
                If accountGUID.Length <> 32 Then accountGUID = NewGUID()

                Dim description As String = Value(account, "description", "DisplayName")
                If description = "" Then description = Trim(Value(account, "Firstname", "FirstName") & " " & Value(account, "Lastname", "LastName"))
                Dim activeText As String = Value(account, "active")
                Dim active As Integer = If(activeText = "" OrElse activeText = "1" OrElse activeText.ToLower = "true", 1, 0)
                Dim pollIndexText As String = Value(account, "pollIndex")
                Dim pollIndex As Integer = If(IsNumeric(pollIndexText), CInt(pollIndexText), -1)
                Dim pcInfo As String = BuildPcInfo(account, dtPcInfo)

                Dim accountValues As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
                With accountValues
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("GUID", accountGUID))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CRMAgentGUID", Value(account, "CRMAgentGUID")))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("GroupGUID", groupGUID))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("active", active))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("description", description))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("pollIndex", pollIndex))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("intUsername", Value(account, "intUsername")))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("intPassword", Value(account, "intPassword")))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("pcInfo", pcInfo))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CostUnit", Value(account, "CostUnit")))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CRMSecurityToken", Value(account, "CRMSecurityToken")))
                    .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Deleted", 0))
                End With

                Dim accountCredentials As New List(Of List(Of Global.HelpersObnorelPublic.SQL2.FieldValue))
                Dim position As Integer = 0
                For Each credential As DataRow In ChildRows(account, dtCredentials)
                    Dim indexText As String = Value(credential, "CredentialsIndex", "Index")
                    Dim credentialValues As New List(Of Global.HelpersObnorelPublic.SQL2.FieldValue)
                    With credentialValues
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("GUID", NewGUID()))
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("AccountGUID", accountGUID))
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("CredentialsIndex", If(IsNumeric(indexText), CInt(indexText), position)))
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("DisplayName", Value(credential, "DisplayName")))
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Username", Value(credential, "Username")))
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("AuthUsername", Value(credential, "AuthUsername")))
                        .Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("Password", Value(credential, "Password")))
                    End With
                    accountCredentials.Add(credentialValues)
                    position += 1
                Next

                If TooLong(accountValues, 1000, "pcInfo", "CostUnit") OrElse accountCredentials.Exists(Function(x) TooLong(x, 1000)) Then
                    Trace.TraceWarning("Queries2.ImportAccounts: account {0} skipped, a value is too long", accountGUID)
                    Continue For
                End If

                accounts.Add(accountValues)
                credentials.AddRange(accountCredentials)
                replacedGUIDs.Add(accountGUID)
            Next

            If accounts.Count = 0 Then Return True

            ' Credentials of accounts that are replaced are written anew.
            Global.HelpersObnorelPublic.SQL2.DELETE_FROM_TABLE(CredentialsTable, replacedGUIDs, "AccountGUID")
            Dim written As Integer = 0
            If Not Global.HelpersObnorelPublic.SQL2.UpdateMultiRows(AccountsTable, accounts, "GUID", GetType(String), written) Then Return False
            Dim writtenCredentials As Integer = 0
            If Not Global.HelpersObnorelPublic.SQL2.SaveMultiRows(CredentialsTable, credentials, "GUID", GetType(String), writtenCredentials) Then Return False
            rowsAffected = written
            Return True
        End Function

        ''' <summary>
        ''' True when a text value is longer than its column: 255 characters, longLength for the
        ''' named long columns.
        ''' </summary>
        Private Shared Function TooLong(ByVal fields As List(Of Global.HelpersObnorelPublic.SQL2.FieldValue), ByVal longLength As Integer, ByVal ParamArray longColumns() As String) As Boolean
            For Each f As Global.HelpersObnorelPublic.SQL2.FieldValue In fields
                Dim s As String = TryCast(f.Value, String)
                If s Is Nothing Then Continue For
                Dim max As Integer = If(longColumns.Contains(f.Name, StringComparer.OrdinalIgnoreCase), longLength, 255)
                If s.Length > max Then Return True
            Next
            Return False
        End Function

    End Class

#End Region

#Region "XWCG"

    ''' <summary>
    ''' Parameter rows (ninja_params) as the XWCG compiler pages read them.
    ''' </summary>
    Public Class XWCG

        ''' <summary>
        ''' The active, not deleted ninja_params row (all columns; its text is in "params") of the
        ''' type: for ErrorParams the one of messageType (falling back to GlobalError when that
        ''' type has none), for the other types the one of the scheme. A numeric lcid prefers the
        ''' row of that language; then the newest row wins. Nothing when there is none.
        ''' </summary>
        Public Shared Function getParams(ByVal schemeGUID As String, ByVal lcid As String, ByVal paramsType As Global.AutoprovConsts.ParamsTypes,
                                         Optional ByVal messageType As Global.AutoprovConsts.MessageTypes = Global.AutoprovConsts.MessageTypes.MT_NotSet) As DataRow
            Dim sql As New StringBuilder
            Dim pars As List(Of Global.HelpersObnorelPublic.SQL2.FieldValue) = Params("type", CInt(paramsType))
            sql.AppendFormat("SELECT * FROM {0} WHERE IFNULL(Deleted,0)=0 AND active=1 AND paramsType=@type", TableName(Global.AutoprovConsts.dbTables.ninja_params))
            If paramsType = Global.AutoprovConsts.ParamsTypes.ErrorParams Then
                sql.Append(" AND messageType=@message")
                pars.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("message", CInt(messageType)))
            Else
                sql.Append(" AND SchemeGUID=@scheme")
                pars.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("scheme", If(schemeGUID, "")))
            End If
            sql.Append(" ORDER BY ")
            If IsNumeric(lcid) Then
                sql.Append("(lcid=@lcid) DESC, ")
                pars.Add(New Global.HelpersObnorelPublic.SQL2.FieldValue("lcid", CInt(lcid)))
            End If
            sql.Append("RoboTimeStamp DESC LIMIT 1")

            Dim row As DataRow = FirstRow(Query(sql.ToString, pars))
            If row Is Nothing AndAlso paramsType = Global.AutoprovConsts.ParamsTypes.ErrorParams AndAlso messageType <> Global.AutoprovConsts.MessageTypes.GlobalError Then
                row = getParams(schemeGUID, lcid, paramsType, Global.AutoprovConsts.MessageTypes.GlobalError)
            End If
            Return row
        End Function

    End Class

#End Region

#Region "TEMP"

    ''' <summary>
    ''' Files kept for download (services.aspx DownloadFile).
    ''' </summary>
    Public Class TEMP

        ''' <summary>
        ''' The bytes of the file fileName of the scheme named by phoneID (its phoneId or its GUID,
        ''' as v2.Queries.Scheme.GetScheme finds it; not deleted) in ninja_files, the newest when
        ''' there are several; Nothing when there is none.
        ''' </summary>
        Public Shared Function GetFile(ByVal phoneID As String, ByVal fileName As String) As Byte()
            If String.IsNullOrEmpty(phoneID) OrElse String.IsNullOrEmpty(fileName) Then Return Nothing
            Dim sql As String = String.Format("SELECT fil.FileBytes FROM {0} AS fil, {1} AS sch WHERE fil.SchemeGUID=sch.GUID AND (sch.GUID=@phone OR sch.phoneId=@phone) AND IFNULL(sch.Deleted,0)=0 AND fil.FileName=@name ORDER BY fil.CreatedDate DESC LIMIT 1",
                                              TableName(Global.AutoprovConsts.dbTables.ninja_files), TableName(Global.AutoprovConsts.dbTables.ninja_schemes))
            Dim row As DataRow = FirstRow(Query(sql, Params("phone", phoneID, "name", fileName)))
            If row Is Nothing OrElse IsDBNull(row(0)) Then Return Nothing
            Return TryCast(row(0), Byte())
        End Function

    End Class

#End Region

#Region "Common"

    Public Class Common

        ''' <summary>
        ''' The row of the table whose GUID is guid, or Nothing (also when the database has no
        ''' such table).
        ''' </summary>
        Public Shared Function GetDataRow(ByVal table As Global.AutoprovConsts.dbTables, ByVal guid As String) As DataRow
            Dim name As String = TableName(table)
            If String.IsNullOrEmpty(guid) OrElse name Is Nothing OrElse Not ExistingTables().Contains(name) Then Return Nothing
            Return Global.HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(name, guid, "GUID", "")
        End Function

    End Class

#End Region

End Class

End Class
End Namespace
