Namespace AutoprovLibs.v1

''' <summary>
''' Phone licence keys (v1): generation of new keys and, in Autoprovisioning, the key records of
''' ninja_keys_license_codes with their phone registrations in ninja_keys_license_codes_phoneids.
'''
''' Key format: GenerateLicenseKey returns the 20 upper-case hex digits of
''' JugglerLicenser.GenerateLicenseCode (16 cipher digits with the 4 digits of its random shuffle
''' index at positions 3, 7, 11 and 13). The keys are stored as they are in the LicenseKey column;
''' callers show them with JugglerLicenser.Formating.FormatCode (groups of 4 joined by "-") and
''' read them back with JugglerLicenser.GetClearCode, which drops the dashes and anything else
''' that is not hex. Every lookup here cleans the key the same way.
''' </summary>
Public Class KeysLicense

    ''' <summary>
    ''' Trial length used when the product-type constructor gives none (the callers never allow
    ''' less than 7 days either).
    ''' </summary>
    Private Const DefaultTrialDays As Integer = 7

    ''' <summary>
    ''' JugglerLicenser keeps its cipher key in a shared field (SetKey, then EncryptData), so key
    ''' generation is serialized.
    ''' </summary>
    Private Shared ReadOnly GenerateLock As New Object

    Private ReadOnly _licenseTyp As XLicense.LicenseTyp
    Private ReadOnly _trialDays As Integer
    Private ReadOnly _secret As String
    Private ReadOnly _tableCodes As String
    Private ReadOnly _tableSecond As String
    Private ReadOnly _tableThird As String

    ''' <summary>
    ''' secret is the key of the key cipher (JugglerLicenser.SetKey takes up to 16 hex digits;
    ''' other characters are dropped). The table names are those of the caller's key store; keys
    ''' are always checked for uniqueness against ninja_keys_license_codes, where
    ''' Autoprovisioning stores them.
    ''' </summary>
    Public Sub New(ByVal trialDays As Integer, ByVal secret As String, ByVal tableLicenseCodes As String, ByVal tableSecond As String, ByVal tableThird As String)
        _licenseTyp = XLicense.LicenseTyp.Autoprovisioning
        _trialDays = If(trialDays > 0, trialDays, DefaultTrialDays)
        _secret = If(secret, "")
        _tableCodes = tableLicenseCodes
        _tableSecond = tableSecond
        _tableThird = tableThird
    End Sub

    Public Sub New(ByVal licenseTyp As XLicense.LicenseTyp, ByVal secret As String, ByVal tableLicenseCodes As String, ByVal tableSecond As String, ByVal tableThird As String)
        Me.New(DefaultTrialDays, secret, tableLicenseCodes, tableSecond, tableThird)
        _licenseTyp = licenseTyp
    End Sub

    Private Shared ReadOnly Property CodesTable As String
        Get
            Return HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        End Get
    End Property

    Private Shared ReadOnly Property PhoneIdsTable As String
        Get
            Return HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        End Get
    End Property

#Region "Key generation"

    ''' <summary>
    ''' Days from this date are written into the key as its date stamp.
    ''' </summary>
    Private Shared ReadOnly DateStampBase As New Date(2015, 1, 1)

    ''' <summary>
    ''' Returns a new key (see the class summary for the format) that no row of
    ''' ninja_keys_license_codes holds yet. The module bits given to the cipher are: Basic (bit 0)
    ''' always, Juggler (bit 1) when isJuggler, IsTrialLicense (bit 31) when isTrial, and the date
    ''' stamp of licenseDate in the unassigned module bits 18 to 30 (days since 2015-01-01, modulo
    ''' 8192). The cipher's random shuffle index makes each call different; a key that is already
    ''' stored is drawn again (at most 64 times, then an exception). Database errors are thrown.
    ''' </summary>
    Public Function GenerateLicenseKey(ByVal isJuggler As Boolean, ByVal licenseDate As Date, ByVal isTrial As Boolean) As String
        Dim modules As UInt32 = 1UI << CInt(JugglerLicenser.LicModules.Basic)
        If isJuggler Then modules = modules Or (1UI << CInt(JugglerLicenser.LicModules.Juggler))
        If isTrial Then modules = modules Or (1UI << CInt(JugglerLicenser.LicModules.IsTrialLicense))

        If licenseDate.Year < 1900 Then licenseDate = Now
        Dim days As Long = CLng(Math.Floor((licenseDate.Date - DateStampBase).TotalDays))
        Dim stamp As UInt32 = CUInt(((days Mod 8192) + 8192) Mod 8192)
        modules = modules Or (stamp << CInt(JugglerLicenser.LicModules.Module_18))

        Dim publicKey As String = JugglerLicenser.GetClearCode(_secret)

        For attempt As Integer = 1 To 64
            Dim key As String
            SyncLock GenerateLock
                key = JugglerLicenser.GenerateLicenseCode(modules, publicKey)
            End SyncLock
            key = JugglerLicenser.GetClearCode(key)
            If HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(CodesTable, key, "LicenseKey", "") Is Nothing Then
                Return key
            End If
        Next
        Throw New InvalidOperationException("GenerateLicenseKey: no unused license key found")
    End Function

#End Region

''' <summary>
''' Key records and phone registrations of the autoprovisioning server.
''' </summary>
Public Class Autoprovisioning

    Public Sub New()

    End Sub

#Region "Types"

    ''' <summary>
    ''' A row of ninja_keys_license_codes with the phones registered on it.
    ''' </summary>
    <Serializable>
    Public Class JugglerKey
        Inherits AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes

        ''' <summary>
        ''' The number of licences bought, as stored (LicenseCounter before any factor). GetJugglerKey
        ''' leaves LicenseCounter as stored too, since LICID.GetPhoneStatus applies the factor
        ''' itself.
        ''' </summary>
        Public Property LicenseCounterOrig As Integer

        ''' <summary>
        ''' Every row of ninja_keys_license_codes_phoneids with this key, oldest first.
        ''' </summary>
        Public Property PhoneIDs As New List(Of JugglerKeyPhoneID)

        <Serializable>
        Public Class JugglerKeyPhoneID
            ''' <summary>
            ''' The row's key: MD5 of LicenseKey and PhoneId. LICID.GetPhoneStatus changes it when
            ''' it moves the row to a new phone id.
            ''' </summary>
            Public Property GUID As String
            ''' <summary>
            ''' The row's key as it was loaded; it keeps the stored value when GUID changes.
            ''' </summary>
            Public Property idGUID As String
            Public Property PhoneId As String
            Public Property MD5 As String
            Public Property PhoneStatus As HelpersAutoprov.Enums.PhoneStatus
            Public Property LocalIP As String
            Public Property WinUser As String
        End Class
    End Class

    ''' <summary>
    ''' Filter of GetLicenseKeyList. Each of the three selectors is -1 (All) or the value the
    ''' column must have (0 or 1); the query-string values are parsed by name or number.
    ''' </summary>
    Public Class LicenseKeyListFilter

        Public Enum DeletedKeys
            All = -1
            NotDeleted = 0
            Deleted = 1
        End Enum

        Public Enum ActiveKeys
            All = -1
            NotActive = 0
            Active = 1
        End Enum

        Public Enum TrialKeys
            All = -1
            NoTrial = 0
            Trial = 1
        End Enum

        ''' <summary>
        ''' Required: only keys of this scheme are listed.
        ''' </summary>
        Public Property SchemeGUID As String = ""
        ''' <summary>
        ''' False masks the keys in the result: all but their last 4 digits become "*".
        ''' </summary>
        Public Property DisplayLicenseKeys As Boolean
        Public Property DisplayDeletedKeys As DeletedKeys = DeletedKeys.All
        Public Property DisplayActiveKeys As ActiveKeys = ActiveKeys.All
        Public Property DisplayTrialKeys As TrialKeys = TrialKeys.All
        ''' <summary>
        ''' When given, only this key (dashes and other non-hex characters are ignored).
        ''' </summary>
        Public Property LicenseKey As String = ""
    End Class

#End Region

#Region "SQL helpers"

    ''' <summary>
    ''' Rows of a query whose values are all parameters: conditions are (column, value) pairs
    ''' joined with AND, written as `column`=@pN. The column names are this class's constants.
    ''' </summary>
    Private Shared Function SelectRows(ByVal table As String, ByVal conditions As List(Of KeyValuePair(Of String, Object)), ByVal orderBy As String) As DataTable
        Dim sql As New System.Text.StringBuilder
        sql.AppendFormat("SELECT * FROM {0}", table)
        Dim parameters As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
        For i As Integer = 0 To conditions.Count - 1
            sql.Append(If(i = 0, " WHERE ", " AND "))
            sql.AppendFormat("`{0}`=@p{1}", conditions(i).Key, i)
            parameters.Add(New HelpersObnorelPublic.SQL2.FieldValue("p" & i, conditions(i).Value))
        Next
        If orderBy > "" Then sql.AppendFormat(" ORDER BY {0}", orderBy)
        Return HelpersObnorelPublic.SQL2.GetDataTable(sql.ToString, parameters)
    End Function

    Private Shared Function Condition(ByVal column As String, ByVal value As Object) As KeyValuePair(Of String, Object)
        Return New KeyValuePair(Of String, Object)(column, value)
    End Function

    Private Shared Function ClearKey(ByVal licenseKey As String) As String
        Return JugglerLicenser.GetClearCode(If(licenseKey, ""))
    End Function

    ''' <summary>
    ''' The column names of a table (its layout depends on the licensing settings: the customer
    ''' and shop GUID columns exist only with intern requests).
    ''' </summary>
    Private Shared Function TableColumns(ByVal table As String) As HashSet(Of String)
        Dim dt As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(table, "*", "", 1, "1=0", 0)
        Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In dt.Columns
            cols.Add(c.ColumnName)
        Next
        Return cols
    End Function

    Private Shared Function RowGUIDOf(ByVal licenseKey As String, ByVal phoneId As String) As String
        Return HelpersObnorelPublic.Crypt.MD5.MD5Hash(licenseKey & phoneId, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)
    End Function

    ''' <summary>
    ''' Dates before 1900 (unset, Date.MinValue) are stored as 1899-12-31, the "no date" of the
    ''' tables.
    ''' </summary>
    Private Shared Function DbDate(ByVal value As Date) As Date
        If value.Year < 1900 Then Return New Date(1899, 12, 31)
        Return value
    End Function

    ''' <summary>
    ''' The stored row of a key, a not deleted one first, or Nothing.
    ''' </summary>
    Private Shared Function GetCodeRow(ByVal licenseKey As String) As DataRow
        Dim key As String = ClearKey(licenseKey)
        If key = "" Then Return Nothing
        Return HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(CodesTable, key, "LicenseKey", "Deleted ASC, CreatedDate DESC")
    End Function

    ''' <summary>
    ''' A key takes phone registrations only while it is stored, not deleted, active and not
    ''' expired (ValidUntil before today; 1899 means no end).
    ''' </summary>
    Private Shared Function KeyIsUsable(ByVal code As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes) As Boolean
        If code Is Nothing OrElse String.IsNullOrEmpty(code.LicenseKey) Then Return False
        If code.Deleted OrElse Not code.IsActive Then Return False
        If code.ValidUntil.Year > 1899 AndAlso code.ValidUntil.Date < Today Then Return False
        Return True
    End Function

    Private Shared Function ToPhoneStatus(ByVal value As Integer) As HelpersAutoprov.Enums.PhoneStatus
        Return CType(value, HelpersAutoprov.Enums.PhoneStatus)
    End Function

#End Region

#Region "Keys"

    ''' <summary>
    ''' Loads a key and all its phone registrations. The key is cleaned with GetClearCode. A key
    ''' that is not stored gives an empty JugglerKey (LicenseKey "" and GUID Nothing, no phones).
    ''' LICID, LICID_Left and previousLICID name the requesting phone; they select nothing (the
    ''' matching and moving of phone ids is LICID.GetPhoneStatus's work). When winUser or localIP
    ''' is given, that phone's registration (found by LICID, then previousLICID, then LICID_Left)
    ''' records them.
    ''' </summary>
    Public Function GetJugglerKey(ByVal licenseKey As String, ByVal LICID As String, ByVal LICID_Left As String, ByVal previousLICID As String,
                                  Optional ByVal winUser As String = "", Optional ByVal localIP As String = "") As JugglerKey
        Dim result As New JugglerKey With {.LicenseKey = ""}
        Dim row As DataRow = GetCodeRow(licenseKey)
        If row Is Nothing Then Return result

        result = HelpersObnorelPublic.Data.DataRowToGeneric(Of JugglerKey)(row)
        If result.LicenseKey Is Nothing Then result.LicenseKey = ""
        result.LicenseCounterOrig = result.LicenseCounter
        result.PhoneIDs = LoadPhoneIDs(result.LicenseKey)

        If winUser > "" OrElse localIP > "" Then
            Dim phone As JugglerKey.JugglerKeyPhoneID = Nothing
            For Each id As String In New String() {LICID, previousLICID, LICID_Left}
                If String.IsNullOrEmpty(id) Then Continue For
                phone = result.PhoneIDs.Find(Function(x) x.PhoneId = id)
                If phone IsNot Nothing Then Exit For
            Next
            If phone IsNot Nothing Then
                Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                If winUser > "" Then
                    phone.WinUser = winUser
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("WinUser", winUser))
                End If
                If localIP > "" Then
                    phone.LocalIP = localIP
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LocalIP", localIP))
                End If
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", Now))
                HelpersObnorelPublic.SQL2.SaveRow(PhoneIdsTable, fields, "GUID", phone.idGUID, False)
            End If
        End If

        Return result
    End Function

    Private Shared Function LoadPhoneIDs(ByVal storedKey As String) As List(Of JugglerKey.JugglerKeyPhoneID)
        Dim list As New List(Of JugglerKey.JugglerKeyPhoneID)
        Dim key As String = ClearKey(storedKey)
        If key = "" Then Return list
        Dim dt As DataTable = SelectRows(PhoneIdsTable, New List(Of KeyValuePair(Of String, Object)) From {Condition("LicenseKey", key)}, "CreatedDate ASC")
        For Each r As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids In HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids)(dt)
            list.Add(New JugglerKey.JugglerKeyPhoneID With {
                .GUID = r.GUID,
                .idGUID = r.GUID,
                .PhoneId = r.PhoneId,
                .MD5 = r.MD5,
                .PhoneStatus = ToPhoneStatus(r.PhoneStatus),
                .LocalIP = r.LocalIP,
                .WinUser = r.WinUser
            })
        Next
        Return list
    End Function

    ''' <summary>
    ''' The keys of one scheme, newest first, narrowed by the filter. An empty scheme GUID gives an
    ''' empty list.
    ''' </summary>
    Public Function GetLicenseKeyList(ByVal filter As LicenseKeyListFilter) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)
        Dim empty As New List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)
        If filter Is Nothing OrElse String.IsNullOrEmpty(filter.SchemeGUID) Then Return empty

        Dim conditions As New List(Of KeyValuePair(Of String, Object))
        conditions.Add(Condition("SchemeGUID", filter.SchemeGUID))
        If filter.DisplayDeletedKeys = LicenseKeyListFilter.DeletedKeys.NotDeleted OrElse filter.DisplayDeletedKeys = LicenseKeyListFilter.DeletedKeys.Deleted Then
            conditions.Add(Condition("Deleted", CInt(filter.DisplayDeletedKeys)))
        End If
        If filter.DisplayActiveKeys = LicenseKeyListFilter.ActiveKeys.NotActive OrElse filter.DisplayActiveKeys = LicenseKeyListFilter.ActiveKeys.Active Then
            conditions.Add(Condition("IsActive", CInt(filter.DisplayActiveKeys)))
        End If
        If filter.DisplayTrialKeys = LicenseKeyListFilter.TrialKeys.NoTrial OrElse filter.DisplayTrialKeys = LicenseKeyListFilter.TrialKeys.Trial Then
            conditions.Add(Condition("IsTestKey", CInt(filter.DisplayTrialKeys)))
        End If
        Dim key As String = ClearKey(filter.LicenseKey)
        If key > "" Then conditions.Add(Condition("LicenseKey", key))

        Dim dt As DataTable = SelectRows(CodesTable, conditions, "CreatedDate DESC")
        Dim list As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)(dt)

        If Not filter.DisplayLicenseKeys Then
            For Each item As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes In list
                Dim k As String = If(item.LicenseKey, "")
                If k.Length > 4 Then item.LicenseKey = New String("*"c, k.Length - 4) & k.Substring(k.Length - 4)
            Next
        End If
        Return list
    End Function

    ''' <summary>
    ''' The key already issued for the same shop order line, or "". A stored, not deleted key
    ''' matches when every non-empty argument equals its column (customer GUID, shop customer,
    ''' invoice and article GUIDs, customer and invoice number; the database compares text without
    ''' regard to case). At least one GUID must be given, and the table must have the shop columns
    ''' (intern requests); otherwise "". The oldest match wins.
    ''' </summary>
    Public Function GetExistingLicenseKey(ByVal customerGUID As String, ByVal shopCustomerGUID As String, ByVal shopInvoiceGUID As String, ByVal shopArticleGUID As String,
                                          ByVal customerNumber As String, ByVal invoiceNumber As String) As String
        Dim guidFields As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("CustomerGUID", customerGUID),
            New KeyValuePair(Of String, String)("ShopCustomerGUID", shopCustomerGUID),
            New KeyValuePair(Of String, String)("ShopInvoiceGUID", shopInvoiceGUID),
            New KeyValuePair(Of String, String)("ShopArticleGUID", shopArticleGUID)
        }
        Dim given As List(Of KeyValuePair(Of String, String)) = guidFields.FindAll(Function(x) Not String.IsNullOrEmpty(x.Value))
        If given.Count = 0 Then Return ""

        Dim cols As HashSet(Of String) = TableColumns(CodesTable)
        If given.Exists(Function(x) Not cols.Contains(x.Key)) Then Return ""

        Dim conditions As New List(Of KeyValuePair(Of String, Object))
        conditions.Add(Condition("Deleted", 0))
        For Each g As KeyValuePair(Of String, String) In given
            conditions.Add(Condition(g.Key, g.Value))
        Next
        If Not String.IsNullOrEmpty(customerNumber) Then conditions.Add(Condition("CustomerNumber", customerNumber))
        If Not String.IsNullOrEmpty(invoiceNumber) Then conditions.Add(Condition("InvoiceNumber", invoiceNumber))

        Dim dt As DataTable = SelectRows(CodesTable, conditions, "CreatedDate ASC")
        For Each r As DataRow In dt.Rows
            Dim key As String = Convert.ToString(r("LicenseKey"))
            If key > "" Then Return key
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Stores a new key (IsActive, Billing set; IsTestKey = isTrial; RequestedOn, CreatedDate,
    ''' ChangedDate now). The customer and shop GUIDs are stored where the table has those columns
    ''' (intern requests). Dates before 1900 are stored as 1899-12-31 ("none"); an unset
    ''' licenseDate becomes now, and a trial key without validUntil ends 7 days after its
    ''' licenseDate. When the key is stored already, updatePhoneIDData True updates
    ''' that row (its phone registrations stay on it) and False leaves it and returns False.
    ''' Returns False on a database error.
    ''' </summary>
    Public Function SaveKeyJuggler(ByVal customerGUID As String, ByVal shopCustomerGUID As String, ByVal shopInvoiceGUID As String, ByVal shopArticleGUID As String,
                                   ByVal customerNumber As String, ByVal invoiceNumber As String, ByVal schemeGUID As String, ByVal brandID As Integer,
                                   ByVal licenseKey As String, ByVal licenseCounter As Integer, ByVal factor As Double, ByVal updatePhoneIDData As Boolean,
                                   ByVal licenseDate As Date, ByVal validUntil As Date, ByVal isTrial As Boolean,
                                   ByVal firstname As String, ByVal lastname As String, ByVal company As String, ByVal customerNumber2 As String) As Boolean
        Dim key As String = ClearKey(licenseKey)
        If key = "" Then Return False

        Dim existing As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(CodesTable, key, "LicenseKey", "")
        If existing IsNot Nothing AndAlso Not updatePhoneIDData Then Return False

        Dim cols As HashSet(Of String) = TableColumns(CodesTable)
        Dim stamp As Date = Now
        If licenseDate.Year < 1900 Then licenseDate = stamp
        ' A trial always ends: without an end date it runs the default trial length.
        If isTrial AndAlso validUntil.Year < 1900 Then validUntil = licenseDate.Date.AddDays(DefaultTrialDays)

        Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
        If cols.Contains("CustomerGUID") Then fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", If(customerGUID, "")))
        If cols.Contains("ShopCustomerGUID") Then fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopCustomerGUID", If(shopCustomerGUID, "")))
        If cols.Contains("ShopInvoiceGUID") Then fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopInvoiceGUID", If(shopInvoiceGUID, "")))
        If cols.Contains("ShopArticleGUID") Then fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopArticleGUID", If(shopArticleGUID, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", If(customerNumber, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", If(invoiceNumber, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", If(schemeGUID, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("BrandID", brandID))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", key))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCounter", licenseCounter))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Factor", factor))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsActive", 1))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsTestKey", If(isTrial, 1, 0)))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Billing", 1))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseDate", DbDate(licenseDate)))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ValidUntil", DbDate(validUntil)))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Firstname", If(firstname, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Lastname", If(lastname, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Company", If(company, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber2", If(customerNumber2, "")))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ChangedDate", stamp))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", stamp))

        If existing IsNot Nothing Then
            Return HelpersObnorelPublic.SQL2.SaveRow(CodesTable, fields, "GUID", Convert.ToString(existing("GUID")), False)
        End If

        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RequestedOn", stamp))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Deleted", 0))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", stamp))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("DeletedDate", New Date(1899, 12, 31)))
        ' An empty key value makes SaveRow insert the row under a new GUID.
        Return HelpersObnorelPublic.SQL2.SaveRow(CodesTable, fields, "GUID", "", True)
    End Function

#End Region

#Region "Phone registrations"

    ''' <summary>
    ''' Writes the registration row of phoneId on the stored key with the given status: the row
    ''' phoneIdGUID when given, else the row MD5(key, phoneId), created when missing. setInitiated
    ''' marks the row as written on the phone's own request (sync prefers such rows); False leaves
    ''' the flag of an existing row.
    ''' </summary>
    Private Shared Function WritePhoneRow(ByVal storedKey As String, ByVal phoneIdGUID As String, ByVal phoneId As String,
                                          ByVal status As HelpersAutoprov.Enums.PhoneStatus, ByVal setInitiated As Boolean) As String
        Dim rowGUID As String = If(String.IsNullOrEmpty(phoneIdGUID), RowGUIDOf(storedKey, phoneId), phoneIdGUID)
        Dim exists As Boolean = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(PhoneIdsTable, rowGUID, "GUID", "") IsNot Nothing
        Dim stamp As Date = Now

        Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", storedKey))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", phoneId))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("MD5", HelpersObnorelPublic.Crypt.MD5.MD5Hash(phoneId, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)))
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", CInt(status)))
        If setInitiated Then
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Initiated", 1))
        ElseIf Not exists Then
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Initiated", 0))
        End If
        If Not exists Then
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("SoftwareVersion", ""))
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LocalIP", ""))
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("WinUser", ""))
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LastVersionUpdate", New Date(1899, 12, 31)))
            fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", stamp))
        End If
        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", stamp))

        If HelpersObnorelPublic.SQL2.SaveRow(PhoneIdsTable, fields, "GUID", rowGUID, Not exists) Then Return rowGUID
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers phone LICID on the key (LICID.GetPhoneStatus checks the seat count before) and
    ''' adds it to activationKey.PhoneIDs. Refused (False) when the key is not usable (not stored,
    ''' deleted, inactive or expired) or LICID is empty. An existing row of the phone is set to
    ''' Registered again.
    ''' </summary>
    Public Function RegPhone(ByVal activationKey As JugglerKey, ByVal LICID As String) As Boolean
        If activationKey Is Nothing OrElse String.IsNullOrEmpty(LICID) Then Return False
        If Not KeyIsUsable(activationKey) Then Return False

        Dim known As JugglerKey.JugglerKeyPhoneID = activationKey.PhoneIDs.Find(Function(x) x.PhoneId = LICID)
        Dim rowGUID As String = WritePhoneRow(activationKey.LicenseKey, If(known Is Nothing, "", known.idGUID), LICID, HelpersAutoprov.Enums.PhoneStatus.Registered, True)
        If rowGUID Is Nothing Then Return False

        If known Is Nothing Then
            activationKey.PhoneIDs.Add(New JugglerKey.JugglerKeyPhoneID With {
                .GUID = rowGUID,
                .idGUID = rowGUID,
                .PhoneId = LICID,
                .MD5 = HelpersObnorelPublic.Crypt.MD5.MD5Hash(LICID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex),
                .PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered
            })
        Else
            known.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered
        End If
        Return True
    End Function

    ''' <summary>
    ''' Registers machineID on the stored key licenseKey (the row phoneIdGUID when given). The
    ''' caller checks the seats; refused (False) when the key is not usable (see RegPhone).
    ''' </summary>
    Public Function RegPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
        If String.IsNullOrEmpty(machineID) Then Return False
        Dim row As DataRow = GetCodeRow(licenseKey)
        If row Is Nothing Then Return False
        Dim code As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes = HelpersObnorelPublic.Data.DataRowToGeneric(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)(row)
        If Not KeyIsUsable(code) Then Return False
        Return WritePhoneRow(code.LicenseKey, phoneIdGUID, machineID, HelpersAutoprov.Enums.PhoneStatus.Registered, setInitiated) IsNot Nothing
    End Function

    ''' <summary>
    ''' Sets machineID to Unregistered on the stored key licenseKey (the row phoneIdGUID when
    ''' given); a phone without a row gets one with that status, which keeps it from being counted
    ''' as registered. False when the key is not stored or machineID is empty.
    ''' </summary>
    Public Function UnregPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
        If String.IsNullOrEmpty(machineID) Then Return False
        Dim row As DataRow = GetCodeRow(licenseKey)
        If row Is Nothing Then Return False
        Dim storedKey As String = Convert.ToString(row("LicenseKey"))
        Return WritePhoneRow(storedKey, phoneIdGUID, machineID, HelpersAutoprov.Enums.PhoneStatus.Unregistered, setInitiated) IsNot Nothing
    End Function

#End Region

End Class

End Class

End Namespace
