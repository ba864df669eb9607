Namespace HelpersAutoprov
Partial Public Class Queries
    ''' <summary>
    ''' Doubles backslashes first and then single quotes, so a\b'c becomes a\\b''c and the value
    ''' stays inside one quoted SQL literal. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlValue(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function
    Partial Public Class Sync
        ''' <summary>
        ''' Copies incoming licence code rows into the local table when the local copy is missing or
        ''' older. One read fetches the local rows for all incoming GUIDs. Each incoming row without
        ''' a local match that is at least as new is turned into a field list. All such lists go out
        ''' in one UpdateMultiRows call keyed on GUID. The function returns True on every path,
        ''' whatever the write does.
        ''' </summary>
        Public Shared Function SaveLicenseCodes(licensingUseInternRequest As Boolean, foreignLicenseCodes As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            ' An empty input list returns True before any database read, so the ByRef counters are
            ' left as the caller passed them.
            If foreignLicenseCodes.Count = 0 Then
                Return True
            End If
            '############################################################
            ' Find All ID strings
            Dim ids As New ArrayList(foreignLicenseCodes.Select(Of String)(Function(x) x.GUID).ToArray)
            ' GetLicenseCodes receives every incoming GUID at once, so the per-row check below
            ' searches this in-memory list instead of querying once per row.
            Dim localLicenseCodes = GetLicenseCodes(ids)
            Dim listSaves As New List(Of List(Of HelpersObnorelPublic.SQL2.FieldValue))
            '############################################################
            ' Updates and Creations
            For Each foreignLicenseCode As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes In foreignLicenseCodes
                ' A local row blocks the write only if it has the same GUID and a RoboTimeStamp
                ' equal to or later than the incoming one. For example, a local stamp of 10:00
                ' keeps the local row against an incoming 09:59 or 10:00, but an incoming 10:01 is
                ' written. VB's And evaluates both comparisons.
                Dim localItem = localLicenseCodes.Find(Function(x) x.GUID = foreignLicenseCode.GUID And x.RoboTimeStamp >= foreignLicenseCode.RoboTimeStamp)
                If localItem Is Nothing Then
                    Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("GUID", foreignLicenseCode.GUID))
                    ' The four customer and shop GUID columns are added only when the
                    ' internal-request flag is set. Otherwise they are absent from the field list
                    ' and are not part of the write.
                    If licensingUseInternRequest Then
                        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", foreignLicenseCode.CustomerGUID))
                        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopCustomerGUID", foreignLicenseCode.ShopCustomerGUID))
                        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopInvoiceGUID", foreignLicenseCode.ShopInvoiceGUID))
                        fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopArticleGUID", foreignLicenseCode.ShopArticleGUID))
                    End If
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", foreignLicenseCode.CustomerNumber))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", foreignLicenseCode.InvoiceNumber))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", foreignLicenseCode.SchemeGUID))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("BrandID", foreignLicenseCode.BrandID))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RequestedOn", foreignLicenseCode.RequestedOn))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", foreignLicenseCode.LicenseKey))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCounter", foreignLicenseCode.LicenseCounter))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Factor", foreignLicenseCode.Factor))
                    ' IsActive, IsTestKey and Billing are stored as 1 or 0 rather than as Boolean
                    ' values. IIf evaluates both branches, which costs nothing here because they
                    ' are constants.
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsActive", IIf(foreignLicenseCode.IsActive, 1, 0)))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsTestKey", IIf(foreignLicenseCode.IsTestKey, 1, 0)))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Billing", IIf(foreignLicenseCode.Billing, 1, 0)))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseDate", foreignLicenseCode.LicenseDate))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ValidUntil", foreignLicenseCode.ValidUntil))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Firstname", foreignLicenseCode.Firstname))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Lastname", foreignLicenseCode.Lastname))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Company", foreignLicenseCode.Company))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber2", foreignLicenseCode.CustomerNumber2))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Deleted", foreignLicenseCode.Deleted))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", foreignLicenseCode.CreatedDate))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ChangedDate", foreignLicenseCode.ChangedDate))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("DeletedDate", foreignLicenseCode.DeletedDate))
                    ' RoboTimeStamp is copied from the incoming row, so the next sync compares
                    ' against the sender's stamp rather than the time of this save.
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", foreignLicenseCode.RoboTimeStamp))
                    listSaves.Add(fields)
                End If
            Next
            ' The batch write runs only when at least one row needs saving. "GUID", typed as
            ' String, is named as the key column, and cntUpdates is handed to UpdateMultiRows by
            ' reference.
            If listSaves.Count > 0 Then
                HelpersObnorelPublic.SQL2.UpdateMultiRows(dbTables.LicenseCodes, listSaves, "GUID", GetType(String), cntUpdates)
            End If
            Return True
        End Function
        ''' <summary>
        ''' Same compare-then-batch pattern as SaveLicenseCodes, applied to the parameter rows with
        ''' five columns. A local row at least as new as the incoming one, matched by GUID,
        ''' suppresses the write.
        ''' </summary>
        Public Shared Function SaveLicenseCodesParams(foreignLicenseCodeParams As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            If foreignLicenseCodeParams.Count = 0 Then
                Return True
            End If
            '############################################################
            ' Find All ID strings
            Dim ids As New ArrayList(foreignLicenseCodeParams.Select(Of String)(Function(x) x.GUID).ToArray)
            ' All incoming GUIDs are looked up in one call, as for the licence codes.
            Dim localLicenseCodeParams = GetLicenseCodesParams(ids)
            Dim listSaves As New List(Of List(Of HelpersObnorelPublic.SQL2.FieldValue))
            '############################################################
            ' Updates and Creations
            For Each foreignLicenseCode As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params In foreignLicenseCodeParams
                ' The same rule applies here: an equal or later local RoboTimeStamp on the same
                ' GUID keeps the local row.
                Dim localItem = localLicenseCodeParams.Find(Function(x) x.GUID = foreignLicenseCode.GUID And x.RoboTimeStamp >= foreignLicenseCode.RoboTimeStamp)
                If localItem Is Nothing Then
                    Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("GUID", foreignLicenseCode.GUID))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCodeGUID", foreignLicenseCode.LicenseCodeGUID))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Params", foreignLicenseCode.Params))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", foreignLicenseCode.CreatedDate))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", foreignLicenseCode.RoboTimeStamp))
                    listSaves.Add(fields)
                End If
            Next
            If listSaves.Count > 0 Then
                HelpersObnorelPublic.SQL2.UpdateMultiRows(dbTables.LicenseCodesParams, listSaves, "GUID", GetType(String), cntUpdates)
            End If
            Return True
        End Function
        ''' <summary>
        ''' Unlike the two methods above, the local row is found by GUID alone, and the Initiated
        ''' flag of both sides joins the timestamp test when deciding whether to write.
        ''' </summary>
        Public Shared Function SaveLicenseCodesPhoneIDs(foreignPhoneIDs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            If foreignPhoneIDs.Count = 0 Then
                Return True
            End If
            '############################################################
            ' Find All ID strings
            Dim strIds As New ArrayList(foreignPhoneIDs.Select(Of String)(Function(x) x.GUID).ToArray)
            Dim localPhoneIDs = GetLicenseCodesPhoneIDs(strIds)
            Dim listSaves As New List(Of List(Of HelpersObnorelPublic.SQL2.FieldValue))
            '############################################################
            ' Updates and Creations
            For Each foreignItem As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids In foreignPhoneIDs
                Dim localItem = localPhoneIDs.Find(Function(x) x.GUID = foreignItem.GUID)
                ' Decision table. With no local row, the row is written. When the local row is not
                ' initiated and the incoming one is newer, it is written whatever the incoming
                ' Initiated value. When the local row is initiated, it is written only if the
                ' incoming row is also initiated and newer. For example, local Initiated=True at
                ' 10:00 against incoming Initiated=False at 11:00 is skipped, so sync never turns
                ' an initiated local row back to uninitiated.
                Dim updateRow As Boolean = False
                ' Local ID is not existing -> Create the row:
                If localItem Is Nothing Then
                    updateRow = True
                Else
                    '#########################################################################
                    ' Check for updates
                    ' Local Item is not initiated and foreign is newer but not initiated -> update local ID:
                    If localItem.Initiated = False And localItem.RoboTimeStamp < foreignItem.RoboTimeStamp Then
                        updateRow = True
                    End If
                    ' Local Item is initiated and foreign is newer and also initiated -> update local ID:
                    If localItem.Initiated = True And foreignItem.Initiated = True And localItem.RoboTimeStamp < foreignItem.RoboTimeStamp Then
                        updateRow = True
                    End If
                End If
                If updateRow Then
                    ' Updates, if row exists and insert, if else:
                    Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("GUID", foreignItem.GUID))
                    ' Initiated is stored as 1 or 0. All twelve columns are sent, so a written row
                    ' fully takes on the incoming values.
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Initiated", IIf(foreignItem.Initiated, 1, 0)))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", foreignItem.LicenseKey))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", foreignItem.PhoneId))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("MD5", foreignItem.MD5))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", foreignItem.PhoneStatus))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("SoftwareVersion", foreignItem.SoftwareVersion))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LocalIP", foreignItem.LocalIP))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("WinUser", foreignItem.WinUser))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LastVersionUpdate", foreignItem.LastVersionUpdate))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", foreignItem.CreatedDate))
                    fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", foreignItem.RoboTimeStamp))
                    listSaves.Add(fields)
                End If
            Next
            ' Every chosen row goes out in one UpdateMultiRows call keyed on the String column
            ' GUID, with cntUpdates passed by reference.
            If listSaves.Count > 0 Then
                HelpersObnorelPublic.SQL2.UpdateMultiRows(dbTables.LicenseCodesPhoneIDs, listSaves, "GUID", GetType(String), cntUpdates)
            End If
            Return True
        End Function
        ''' <summary>
        ''' The escaped PhoneIdGUID values are quoted and joined into one IN list. For example,
        ''' GUIDs a and b give GUID IN ('a','b'), and one DELETE statement removes them all.
        ''' </summary>
        Public Shared Function DeletePhoneIDs(phoneIDsDeletes As List(Of AutoprovLibs.v2.Structures.DB.sync_phoneids_deletes), ByRef cntErrors As Integer, ByRef cntDeletes As Integer) As Boolean
            Dim ids As New ArrayList(phoneIDsDeletes.Select(Of String)(Function(x) EscapeSqlValue(x.PhoneIdGUID)).ToArray)
            ' With an empty input list no statement is sent and cntDeletes becomes 0.
            If ids.Count > 0 Then
                Dim where As New Text.StringBuilder
                where.AppendFormat("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(ids, ",", "'", "'"))
                HelpersObnorelPublic.SQL2.DELETE_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, where)
            End If
            ' cntDeletes is the number of GUIDs requested, duplicates included, and not the number
            ' of rows the database reports as removed.
            cntDeletes = ids.Count
            Return True
        End Function
        ''' <summary>
        ''' Builds one text batch of UPDATE statements, each ended by a semicolon and a line break,
        ''' and sends the whole batch in a single ExecuteCommand call. Each statement renames a
        ''' phone ID row from OldPhoneIdGUID to NewPhoneIdGUID.
        ''' </summary>
        Public Shared Function UpdatePhoneIDs(phoneIDsUpdates As List(Of AutoprovLibs.v2.Structures.DB.sync_phoneids_updates)) As Boolean
            ' An empty list returns True without building or sending any SQL.
            If phoneIDsUpdates.Count = 0 Then
                Return True
            End If
            Dim sql As New Text.StringBuilder
            phoneIDsUpdates.ForEach(Sub(item)
                                        sql.AppendFormat("UPDATE {0} SET", dbTables.LicenseCodesPhoneIDs)
                                        sql.AppendFormat(" GUID='{0}',", EscapeSqlValue(item.NewPhoneIdGUID))
                                        ' The stored RoboTimeStamp is five minutes earlier than
                                        ' the item's, so 12:00 is written as 11:55. Because
                                        ' SaveLicenseCodesPhoneIDs writes when the local stamp is
                                        ' older, a later incoming row carrying the item's own
                                        ' stamp counts as newer than this renamed row.
                                        sql.AppendFormat(" RoboTimeStamp='{0}'", HelpersObnorelPublic.Common.MySqlDate(item.RoboTimeStamp.AddMinutes(-5), True))
                                        ' The WHERE clause uses the old GUID, so each statement
                                        ' touches only the row that still carries it. Statements
                                        ' later in the batch see the renames made by earlier ones.
                                        sql.AppendFormat(" WHERE GUID='{0}'", EscapeSqlValue(item.OldPhoneIdGUID))
                                        sql.AppendLine(";")
                                    End Sub)
            HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
            Return True
        End Function
        ''' <summary>
        ''' Saves each log row separately with SaveRow keyed on its GUID, adding 1 to cntUpdates on
        ''' success and to cntErrors on failure. No timestamp comparison is made, so every incoming
        ''' row is sent.
        ''' </summary>
        Public Shared Function SaveLicenseCodesLogs___OBSOLETE(logs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_logs), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            For Each logItem As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_logs In logs
                Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", logItem.LicenseKey))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", logItem.PhoneId))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", logItem.PhoneStatus))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("SoftwareVersion", logItem.SoftwareVersion))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("Reason", logItem.Reason))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("ReasonString", logItem.ReasonString))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", logItem.CreatedDate))
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", logItem.RoboTimeStamp))
                If HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodesLogs, fields, "GUID", logItem.GUID, False) Then
                    cntUpdates += 1
                Else
                    cntErrors += 1
                End If
            Next
            Return True
        End Function
        <Obsolete>
        Public Shared Function RemoveDuplicatePhoneIds() As Boolean
            Dim sql As New Text.StringBuilder
            sql.AppendFormat("DELETE {0}", dbTables.LicenseCodesPhoneIDs)
            sql.AppendFormat("    FROM {0}", dbTables.LicenseCodesPhoneIDs)
            sql.Append("          INNER JOIN (")
            sql.Append("              SELECT MAX(RoboTimeStamp) As RoboTimeStamp, LicenseKey, PhoneId")
            sql.AppendFormat("        FROM {0}", dbTables.LicenseCodesPhoneIDs)
            sql.Append("              GROUP BY LicenseKey, PhoneId")
            sql.Append("              HAVING COUNT(*) > 1 ")
            sql.AppendFormat("    ) temp_table ON (temp_table.LicenseKey = {0}.LicenseKey AND temp_table.PhoneId = {0}.PhoneId)", dbTables.LicenseCodesPhoneIDs)
            sql.AppendFormat("  WHERE {0}.RoboTimeStamp < temp_table.RoboTimeStamp", dbTables.LicenseCodesPhoneIDs)
            Return False
        End Function
    End Class
    Partial Public Class Licensing
        ''' <summary>
        ''' Both table names are resolved once, when the class's shared fields are initialised. They
        ''' feed the queries of GetExistingLicenseKey, HasBrandLicense and GetLicenseKeyString.
        ''' </summary>
        Private Shared dbTableCodes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Private Shared dbTablePhoneIds As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        ''' <summary>
        ''' Rewrites the phone ID row whose GUID is phoneIdGUID. Its GUID becomes the hex MD5 of
        ''' licenseKey followed by newPhoneID, its PhoneId becomes newPhoneID, and its MD5 becomes
        ''' the hex MD5 of newPhoneID alone. After a successful save, the old and new GUIDs are
        ''' passed to Sync.SetLicensePhoneIdUpdate. An empty or Nothing phoneIdGUID returns False
        ''' without any write.
        ''' </summary>
        Public Shared Function UpdatePhoneID(phoneIdGUID As String, licenseKey As String, oldPhoneID As String, newPhoneID As String) As Boolean
            Dim result = False
            If phoneIdGUID > "" Then
                ' The new GUID is derived only from key and phone ID, so the same pair always
                ' yields the same GUID, whichever row it is written to.
                Dim phoneIdMd5 = HelpersObnorelPublic.Crypt.MD5.MD5Hash(licenseKey & newPhoneID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)
                Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                With fields
                    .Add(New HelpersObnorelPublic.SQL2.FieldValue("GUID", phoneIdMd5))
                    .Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", newPhoneID))
                    .Add(New HelpersObnorelPublic.SQL2.FieldValue("MD5", HelpersObnorelPublic.Crypt.MD5.MD5Hash(newPhoneID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)))
                End With
                ' phoneIdGUID is the key value that selects the row, while the field list replaces
                ' that row's GUID. The recorded rename and the result of True follow only a save
                ' that reports success.
                If HelpersObnorelPublic.SQL2.SaveRow(dbTablePhoneIds, fields, "GUID", phoneIdGUID, False) Then
                    Queries.Sync.SetLicensePhoneIdUpdate(phoneIdGUID, phoneIdMd5)
                    result = True
                End If
            End If
            Return result
        End Function
        ''' <summary>
        ''' Works like GetExistingLicenseKey, but adds two filters: only active licences, and only
        ''' test keys or only non-test keys depending on isTrial. The IN list also skips empty
        ''' identifiers. It returns "" when no row matches.
        ''' </summary>
        Public Shared Function GetLicenseKeyString(schemeGUID As String, LICID As String, LICID_Left As String, previousLICID As String, isTrial As Boolean) As String
            Dim result As String = ""
            Dim searchPhoneIds As New ArrayList
            ' LICID is always added, even if empty. LICID_Left and previousLICID are added only
            ' when non-empty, so LICID="X", LICID_Left="" and previousLICID="P" give PhoneId IN
            ' ('X','P').
            searchPhoneIds.Add(EscapeSqlValue(LICID))
            If Not String.IsNullOrEmpty(LICID_Left) Then searchPhoneIds.Add(EscapeSqlValue(LICID_Left))
            If Not String.IsNullOrEmpty(previousLICID) Then searchPhoneIds.Add(EscapeSqlValue(previousLICID))
            Dim sql_ As New Text.StringBuilder
            sql_.AppendFormat("SELECT LC.LicenseKey, LCP.GUID AS PhoneIdGUID, LCP.PhoneId FROM {0} AS LC, {1} AS LCP", dbTableCodes, dbTablePhoneIds)
            sql_.Append(" WHERE LC.LicenseKey = LCP.LicenseKey")
            sql_.AppendFormat(" AND LC.SchemeGUID='{0}'", EscapeSqlValue(schemeGUID))
            sql_.AppendFormat(" AND LCP.PhoneId IN ({0})", HelpersObnorelPublic.Common.ArrayToString(searchPhoneIds, ",", "'", "'"))
            sql_.Append(" AND LC.IsActive=1")
            ' isTrial True selects only rows with IsTestKey=1, and False selects only rows with
            ' IsTestKey=0.
            sql_.AppendFormat(" AND LC.IsTestKey={0}", IIf(isTrial, 1, 0))
            ' GetDataRow yields one row or Nothing. Nothing leaves result as "" and skips both
            ' updates.
            Dim row = HelpersObnorelPublic.SQL2.GetDataRow(sql_.ToString)
            If Not row Is Nothing Then
                result = row("LicenseKey")
                Dim phoneIdGUID As String = row("PhoneIdGUID")
                Dim phoneId As String = row("PhoneId")
                ' Update PhoneID is not a VERSION3 string (all other values has been updated to the new key, which results in a VERSION3 string ID.
                If phoneId.Length <= 36 Then
                    ' Here the stored phoneId is passed as the old identifier. Both this call and
                    ' the next can run for one match when a short stored ID equals previousLICID
                    ' and differs from LICID. In that case UpdatePhoneID is called twice with the
                    ' same phoneIdGUID.
                    UpdatePhoneID(phoneIdGUID, result, phoneId, LICID)
                End If
                ' A row matched through previousLICID, including one longer than 36 characters, is
                ' moved to LICID unless the two identifiers are equal.
                If phoneId = previousLICID And previousLICID <> LICID Then
                    UpdatePhoneID(phoneIdGUID, result, previousLICID, LICID)
                End If
            End If
            Return result
        End Function
    End Class
End Class
End Namespace
