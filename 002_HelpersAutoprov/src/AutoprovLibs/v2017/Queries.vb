Imports AutoprovLibs.v2
Imports System.Text
Imports System.Web
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports Common = HelpersObnorelPublic.Common
Imports Log = HelpersAutoprov.Log

Namespace AutoprovLibs.v2017

    Public Class Queries

        ''' <summary>
        ''' Resolves the physical names of the three license tables through DB.GetTableName once,
        ''' when the nested class is first touched, so every query in PhoneLicensing shares the same
        ''' names.
        ''' </summary>
        Private Class dbTables

            Friend Shared LicenseCodes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
            Friend Shared LicenseCodesPhoneIDs As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
            Friend Shared LicenseCodesParams As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)

        End Class

        ''' <summary>
        ''' Escapes a value for embedding inside single-quoted SQL literals by doubling backslashes
        ''' and then single quotes, so a'b\c becomes a''b\\c. Nothing is returned unchanged, and
        ''' every query builder in this class routes caller-supplied strings through it before
        ''' formatting them into SQL text.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

        Public Class PhoneLicensing

            ''' <summary>
            ''' Moves every phone-id row stored under prevMachineID over to newMachineID and
            ''' recomputes its hex MD5 column from the new id. It returns False without touching the
            ''' database when either id is empty or both are equal; otherwise it returns the result
            ''' of SQL2.ExecuteCommand.
            ''' </summary>
            Public Shared Function UpdatePhoneID(ByVal newMachineID As String, ByVal prevMachineID As String) As Boolean
                If newMachineID = "" Or prevMachineID = "" Or newMachineID = prevMachineID Then Return False

                Dim SQL As New System.Text.StringBuilder
                SQL.AppendFormat("UPDATE {0}", dbTables.LicenseCodesPhoneIDs)
                SQL.AppendFormat(" SET PhoneId='{0}', MD5='{1}'", SqlText(newMachineID), HelpersObnorelPublic.Crypt.MD5.MD5Hash(newMachineID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex))
                SQL.AppendFormat(" WHERE PhoneId='{0}'", SqlText(prevMachineID))

                Return SQL2.ExecuteCommand(SQL)
            End Function

            ''' <summary>
            ''' Returns all license codes of a scheme linked to machineID, with their phone ids and
            ''' parsed parameters attached. When no license is linked yet, it first creates and
            ''' registers a trial license for the machine, then queries again. ex is only assigned
            ''' when saving that trial row fails, and in that case an empty list comes back.
            ''' </summary>
            Public Shared Function GetPhoneLicenses(ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByRef ex As Exception) As List(Of Structures.LicenseCode)
                ' Runs first so that licenses registered under the previous machine id are found
                ' under the current one by the query below.
                UpdatePhoneID(machineID, prevMachineID)

                ' Implicit inner join: the WHERE list below links both aliases on LicenseKey, so
                ' only license codes with a phone-id row for machineID are returned.
                Dim tbNames As String = String.Format("{0} AS lcodes, {1} AS lcodephoneids", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs)
                Dim wheres As New ArrayList
                wheres.Add("lcodes.LicenseKey=lcodephoneids.LicenseKey")
                wheres.Add(String.Format("lcodephoneids.PhoneId='{0}'", SqlText(machineID)))
                wheres.Add(String.Format("lcodes.SchemeGUID='{0}'", SqlText(schemeGUID)))

                Dim DT As DataTable = SQL2.SELECT_FROM_TABLE(tbNames, wheres, "")
                Dim lst As List(Of Structures.LicenseCode)
                ' No license is linked to this machine for this scheme, so a trial license row is
                ' built, saved, bound to the machine and read back.
                If DT.Rows.Count = 0 Then
                    ' Relies on the license object stored in application state; without an HTTP
                    ' context or with that entry missing, the next line fails.
                    Dim xio As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")

                    Dim kl As New v1.KeysLicense(xio.Licensing.TrialDays, "LICENSE_SECRET_PLACEHOLDER", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
                    Dim sv As New v1.KeysLicense.Autoprovisioning()
                    ' Customer numbers for trial rows are "TRIAL_" plus a ten-digit yyMMddHHmm
                    ' timestamp plus four random alphanumeric characters.
                    Dim Customer_Number As String = String.Format("TRIAL_{0:yyMMddHHmm}{1}", Now, Common.GetRandomString(4, HelpersObnorelPublic.Enums.RandomType.AlphaNumeric))
                    Dim licKey As String = kl.GenerateLicenseKey(True, Now, True)
                    ' The trial lasts at least seven days: a configured TrialDays of 3 yields Now
                    ' plus 7 days, while 14 yields Now plus 14 days.
                    Dim validUntil As Date = Now.AddDays(Math.Max(xio.Licensing.TrialDays, 7))
                    Dim vals As New ArrayList
                    vals.Add(New SQL2.FieldValue("CustomerNumber", Customer_Number))
                    vals.Add(New SQL2.FieldValue("InvoiceNumber", ""))
                    vals.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                    vals.Add(New SQL2.FieldValue("BrandID", brandID))
                    vals.Add(New SQL2.FieldValue("RequestedOn", Now()))
                    vals.Add(New SQL2.FieldValue("LicenseKey", licKey))
                    vals.Add(New SQL2.FieldValue("LicenseCounter", 1))
                    vals.Add(New SQL2.FieldValue("Factor", 1))
                    vals.Add(New SQL2.FieldValue("IsActive", 1))
                    vals.Add(New SQL2.FieldValue("IsTestKey", 1))
                    vals.Add(New SQL2.FieldValue("Billing", 1))
                    vals.Add(New SQL2.FieldValue("LicenseDate", Now))
                    vals.Add(New SQL2.FieldValue("ValidUntil", validUntil))
                    vals.Add(New SQL2.FieldValue("Firstname", ""))
                    vals.Add(New SQL2.FieldValue("Lastname", ""))
                    vals.Add(New SQL2.FieldValue("Company", ""))

                    ' A new 32-character GUID is used as the key of the saved row; only after a
                    ' successful save is the phone registered against the new key and the joined
                    ' query repeated.
                    If SQL2.SaveRow(dbTables.LicenseCodes, vals, "GUID", Common.NewGUID(32), False) Then
                        sv.RegPhone("", licKey, machineID, True)
                        DT = SQL2.SELECT_FROM_TABLE(tbNames, wheres, "")
                    Else
                        ex = New Exception("Could not save trial key into DB")
                    End If
                End If

                ' Here DT holds either the first query's rows, the rows re-read after creating a
                ' trial, or no rows when that save failed.
                lst = HelpersObnorelPublic.Data.DataTableToList(Of Structures.LicenseCode)(DT)
                If lst.Count > 0 Then
                    ' Child rows are fetched in two batched IN queries, one per child table,
                    ' instead of one query per license; keys are escaped before ArrayToString
                    ' wraps each one in quotes.
                    Dim licKeys As New ArrayList(lst.Select(Function(x) SqlText(x.LicenseKey)).ToArray)
                    Dim licKeysSQL As String = String.Format("LicenseKey IN ({0})", Common.ArrayToString(licKeys, ",", "'", "'"))
                    Dim DT_phoneids As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, licKeysSQL, "")
                    Dim lst_phoneids As List(Of Structures.LicenseCodePhoneId) = HelpersObnorelPublic.Data.DataTableToList(Of Structures.LicenseCodePhoneId)(DT_phoneids)

                    Dim licCodeGUIDs As New ArrayList(lst.Select(Function(x) SqlText(x.GUID)).ToArray)
                    Dim licCodeGUIDsSQL As String = String.Format("LicenseCodeGUID IN ({0})", Common.ArrayToString(licCodeGUIDs, ",", "'", "'"))
                    Dim DT_params As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesParams, licCodeGUIDsSQL, "")
                    Dim lst_params As List(Of Structures.LicenseCodeParams) = HelpersObnorelPublic.Data.DataTableToList(Of Structures.LicenseCodeParams)(DT_params)

                    For Each o As Structures.LicenseCode In lst
                        ' Every phone-id row of the license key is attached, not only the row for
                        ' machineID, so the caller can see all machines bound to that license.
                        o.LicenseCodePhoneIds = lst_phoneids.FindAll(Function(x) x.LicenseKey = o.LicenseKey)
                        ' A license may have several parameter rows; each one holds
                        ' newline-separated name=value lines, and all of them are merged into one
                        ' LicenseCodeParams list.
                        Dim rowParams As List(Of Structures.LicenseCodeParams) = lst_params.FindAll(Function(x) x.LicenseCodeGUID = o.GUID)
                        For Each param As Structures.LicenseCodeParams In rowParams
                            Dim rowsParams As String() = Split(param.Params, Environment.NewLine)
                            For Each rowParam As String In rowsParams
                                ' Empty lines and lines without "=" are skipped; the split happens
                                ' at the first "=", so "a=b=c" gives Name "a" and Value "b=c".
                                If rowParam > "" AndAlso rowParam.IndexOf("=") > -1 Then
                                    o.LicenseCodeParams.Add(New Structures.LicenseCodeParam With {
                                            .Name = rowParam.Substring(0, rowParam.IndexOf("=")),
                                            .Value = rowParam.Substring(rowParam.IndexOf("=") + 1)
                                        })
                                End If
                            Next
                        Next
                    Next
                End If
                ' Runs even when the list is empty. A license whose ValidUntil falls in year 1899
                ' gets its counter multiplied by Factor and rounded up, e.g. counter 3 with factor
                ' 1.5 becomes 5; all others keep their counter.
                For Each o As Structures.LicenseCode In lst
                    o.LicenseCounter = IIf(o.ValidUntil.Year = 1899, Math.Ceiling(o.LicenseCounter * o.Factor), o.LicenseCounter)
                Next

                Return lst
            End Function
            ''' <summary>
            ''' Loads one license by scheme and key, together with its phone ids and parameters,
            ''' after migrating the phone id as GetPhoneLicenses does. brandID is accepted but not
            ''' used in the lookup. When no row matches, the object returned by DataRowToGeneric is
            ''' passed back with only the counter rule applied.
            ''' </summary>
            Public Shared Function GetPhoneLicense(ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByVal licenseKey As String) As Structures.LicenseCode
                UpdatePhoneID(machineID, prevMachineID)

                Dim wheres As String = String.Format("SchemeGUID='{0}' AND LicenseKey='{1}'", SqlText(schemeGUID), SqlText(licenseKey))
                Dim DR As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTables.LicenseCodes, wheres, True)
                Dim LCode As Structures.LicenseCode = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.LicenseCode)(DR)
                ' An empty LicenseKey means no row matched, so the child lookups are skipped.
                If LCode.LicenseKey > "" Then
                    Dim licKeysSQL As String = String.Format("LicenseKey='{0}'", SqlText(LCode.LicenseKey))
                    Dim DT_phoneids As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, licKeysSQL, "")
                    LCode.LicenseCodePhoneIds = HelpersObnorelPublic.Data.DataTableToList(Of Structures.LicenseCodePhoneId)(DT_phoneids)

                    Dim licCodeGUIDs As String = String.Format("LicenseCodeGUID='{0}'", SqlText(LCode.GUID))
                    ' Unlike GetPhoneLicenses, only a single parameter row is read here, so
                    ' name=value lines stored in further rows for the same license are not
                    ' included.
                    Dim DR_params As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTables.LicenseCodesParams, licCodeGUIDs, True)
                    Dim DTo_Structures_LicenseCodeParams As Structures.LicenseCodeParams = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.LicenseCodeParams)(DR_params)

                    Dim rowsParams As String() = Split(DTo_Structures_LicenseCodeParams.Params, Environment.NewLine)
                    For Each rowParam As String In rowsParams
                        If rowParam > "" AndAlso rowParam.IndexOf("=") > -1 Then
                            LCode.LicenseCodeParams.Add(New Structures.LicenseCodeParam With {
                                .Name = rowParam.Substring(0, rowParam.IndexOf("=")),
                                .Value = rowParam.Substring(rowParam.IndexOf("=") + 1)
                            })
                        End If
                    Next
                End If

                ' Same year-1899 counter rule as in GetPhoneLicenses, applied whether or not a
                ' license was found.
                LCode.LicenseCounter = IIf(LCode.ValidUntil.Year = 1899, Math.Ceiling(LCode.LicenseCounter * LCode.Factor), LCode.LicenseCounter)

                Return LCode
            End Function
            ''' <summary>
            ''' Registers machineID against a license key through
            ''' v1.KeysLicense.Autoprovisioning.RegPhone and returns its result; it needs the
            ''' license object in HTTP application state, as GetPhoneLicenses does.
            ''' </summary>
            Public Shared Function RegisterPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
                Dim xio As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")

                Dim kl As New v1.KeysLicense(xio.Licensing.TrialDays, "LICENSE_SECRET_PLACEHOLDER", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
                Dim sv As New v1.KeysLicense.Autoprovisioning()
                Return sv.RegPhone(phoneIdGUID, licenseKey, machineID, setInitiated)
            End Function
            ''' <summary>
            ''' Counterpart of RegisterPhone that passes the same arguments to UnregPhone and
            ''' returns its result.
            ''' </summary>
            Public Shared Function UnregisterPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
                Dim xio As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")

                Dim kl As New v1.KeysLicense(xio.Licensing.TrialDays, "LICENSE_SECRET_PLACEHOLDER", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
                Dim sv As New v1.KeysLicense.Autoprovisioning()
                Return sv.UnregPhone(phoneIdGUID, licenseKey, machineID, setInitiated)
            End Function

        End Class

        ''' <summary>
        ''' Deletes the scheme's poll requests older than pollTimer plus 9 seconds: with pollTimer
        ''' 60, every PollDate earlier than Now minus 69 seconds is removed. The extra 9 seconds
        ''' keep polls that GetActivePolls, which looks back pollTimer plus 1 seconds, would still
        ''' count.
        ''' </summary>
        Public Shared Function removeOldPolls(ByVal schemeGUID As String, ByVal pollTimer As Integer) As Boolean
            pollTimer += 9
            Dim tmpTB As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Dim SQL As New StringBuilder
            SQL.AppendFormat("DELETE FROM {0}", tmpTB)
            SQL.AppendFormat(" WHERE PollDate<'{0}'", Common.MySqlDate(Now.AddSeconds(-pollTimer), True))
            SQL.AppendFormat(" AND SchemeGUID='{0}'", SqlText(schemeGUID))
            Return SQL2.ExecuteCommand(SQL)
        End Function

        ''' <summary>
        ''' Counts the scheme's accounts that are active and not deleted and whose group is also
        ''' active, not deleted and in the same scheme. The inner join on groupGUID leaves accounts
        ''' without a matching group out of the count; a null scalar becomes an Integer through
        ''' NotNullValue.
        ''' </summary>
        Public Shared Function getSchemeAccountsCounter(ByVal schemeGUID As String) As Integer
            Dim tbACC As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tbGR As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
            Dim SQL As New StringBuilder
            SQL.AppendFormat("SELECT COUNT(*) FROM {0} AS acc, {1} AS grou", tbACC, tbGR)
            SQL.Append(" WHERE grou.GUID=acc.groupGUID")
            SQL.AppendFormat(" AND grou.schemeGUID='{0}'", SqlText(schemeGUID))
            SQL.AppendFormat(" AND acc.schemeGUID='{0}'", SqlText(schemeGUID))
            SQL.Append(" AND grou.Deleted=0")
            SQL.Append(" AND grou.active=1")
            SQL.Append(" AND acc.Deleted=0")
            SQL.Append(" AND acc.active=1")
            Return Common.NotNullValue(SQL2.GetScalar(SQL), GetType(Integer))
        End Function

        ''' <summary>
        ''' Stores one provisioning request and its outcome in the log table under a fresh
        ''' 32-character GUID, recording the error type as its integer value. Any exception during
        ''' the save is swallowed, so callers only see False.
        ''' </summary>
        Public Shared Function addLog(ByVal schemeGUID As String, ByVal accountGUID As String, ByVal reqLIC As String, ByVal reqLCID As String,
                ByVal LicenseKey As String, ByVal VersionID As String, ByVal WindowsUser As String, ByVal LocalIP As String,
                ByVal reqDisplayName As String, ByVal reqUsername As String, ByVal reqAuthUsername As String, ByVal reqPassword As String,
                ByVal reqIntUsername As String, ByVal reqIntPassword As String, ByVal errorIndex As AutoprovConsts.ErrorTypes, ByVal responseParams As String) As Boolean
            Dim GUID As String = Common.NewGUID(32)
            Dim vals As New ArrayList
            vals.Add(New SQL2.FieldValue("GUID", GUID))
            vals.Add(New SQL2.FieldValue("schemeGUID", schemeGUID))
            vals.Add(New SQL2.FieldValue("accountGUID", accountGUID))
            vals.Add(New SQL2.FieldValue("reqLCID", reqLCID))
            vals.Add(New SQL2.FieldValue("reqLIC", reqLIC))
            vals.Add(New SQL2.FieldValue("LicenseKey", LicenseKey))
            vals.Add(New SQL2.FieldValue("VersionID", VersionID))
            vals.Add(New SQL2.FieldValue("WindowsUser", WindowsUser))
            vals.Add(New SQL2.FieldValue("LocalIP", LocalIP))
            vals.Add(New SQL2.FieldValue("reqDisplayName", reqDisplayName))
            vals.Add(New SQL2.FieldValue("reqUsername", reqUsername))
            vals.Add(New SQL2.FieldValue("reqAuthUsername", reqAuthUsername))
            vals.Add(New SQL2.FieldValue("reqPassword", reqPassword))
            vals.Add(New SQL2.FieldValue("reqIntUsername", reqIntUsername))
            vals.Add(New SQL2.FieldValue("reqIntPassword", reqIntPassword))
            vals.Add(New SQL2.FieldValue("errorIndex", CInt(errorIndex)))
            vals.Add(New SQL2.FieldValue("responseParams", responseParams))

            Dim OK As Boolean = False
            Try
                Dim tbn As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_logs)
                OK = SQL2.SaveRow(tbn, vals, "GUID", GUID, True)
            Catch ex As Exception
            End Try
            Return OK
        End Function

        ''' <summary>
        ''' Counts recent poll requests from other LICIDs across all schemes in DT_schemes, each
        ''' scheme using its own PollTimer, or licPollTimer when that is 0. With two schemes the
        ''' filter reads " LICID&lt;&gt;'x' AND (( SchemeGUID='a' AND PollDate&gt;'…') OR (
        ''' SchemeGUID='b' AND PollDate&gt;'…'))". With no rows only the LICID condition remains, so
        ''' matching polls of every scheme are counted.
        ''' </summary>
        Public Shared Function GetActivePolls(ByVal licPollTimer As Integer, ByVal DT_schemes As DataTable, ByVal LICID As String) As Integer
            Dim SQL As New StringBuilder
            SQL.AppendFormat(" LICID<>'{0}'", SqlText(LICID))
            Dim counter As Integer = -1, tbPR As String
            For Each rowSc As DataRow In DT_schemes.Rows
                Dim pollTimer As Integer = rowSc("PollTimer")
                If pollTimer = 0 Then pollTimer = licPollTimer
                ' The window reaches one second further back than the timer: a 30-second timer
                ' counts polls newer than Now minus 31 seconds.
                Dim pollDate As Date = Now.AddSeconds(-pollTimer - 1)
                counter += 1
                SQL.Append(IIf(counter = 0, " AND ((", " OR ("))
                SQL.AppendFormat(" SchemeGUID='{0}'", SqlText(rowSc("GUID").ToString()))
                SQL.AppendFormat(" AND PollDate>'{0}'", Common.MySqlDate(pollDate, True))
                SQL.Append(")")
                ' The outer parenthesis opened for the first scheme is closed on the last row,
                ' which keeps the OR group balanced.
                If counter = DT_schemes.Rows.Count - 1 Then
                    SQL.Append(")")
                End If
            Next
            tbPR = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Return SQL2.SELECT_COUNT_FROM_TABLE(tbPR, SQL.ToString)
        End Function
        ''' <summary>
        ''' Same count as the DataTable overload, taking typed Scheme objects. Here the outer
        ''' parenthesis is closed after the loop whenever at least one scheme was added; with an
        ''' empty list only the LICID condition remains.
        ''' </summary>
        Public Shared Function GetActivePolls(ByVal licPollTimer As Integer, ByVal schemes As List(Of v2.Structures.DB.Scheme), ByVal LICID As String) As Integer
            Dim SQL As New StringBuilder
            SQL.AppendFormat(" LICID<>'{0}'", SqlText(LICID))
            Dim counter As Integer = -1, tbPR As String
            For Each sc As v2.Structures.DB.Scheme In schemes
                Dim pollTimer As Integer = IIf(sc.pollTimer = 0, licPollTimer, sc.pollTimer)
                Dim pollDate As Date = Now.AddSeconds(-pollTimer - 1)
                counter += 1
                SQL.Append(IIf(counter = 0, " AND ((", " OR ("))
                SQL.AppendFormat(" SchemeGUID='{0}'", SqlText(sc.GUID))
                SQL.AppendFormat(" AND PollDate>'{0}'", Common.MySqlDate(pollDate, True))
                SQL.Append(")")
            Next
            If counter > -1 Then
                SQL.Append(")")
            End If
            tbPR = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Return SQL2.SELECT_COUNT_FROM_TABLE(tbPR, SQL.ToString)
        End Function
        ''' <summary>
        ''' Counts poll requests of one scheme from LICIDs other than the given one that arrived
        ''' within the last pollTimer plus 1 seconds.
        ''' </summary>
        Public Shared Function GetActivePolls(ByVal pollTimer As Integer, ByVal schemeGUID As String, ByVal LICID As String) As Integer
            Dim tbPR As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Dim SQL As New StringBuilder
            Dim pollTimerDate As Date = Now.AddSeconds(-pollTimer - 1)
            SQL.AppendFormat(" LICID<>'{0}'", SqlText(LICID))
            SQL.AppendFormat(" AND SchemeGUID='{0}'", SqlText(schemeGUID))
            SQL.AppendFormat(" AND PollDate>'{0}'", Common.MySqlDate(pollTimerDate, True))
            Return SQL2.SELECT_COUNT_FROM_TABLE(tbPR, SQL.ToString)
        End Function
        ''' <summary>
        ''' Returns one row per SchemeGUID with its PollCount of requests newer than Now minus
        ''' pollTimer minus 1 seconds, from every LICID. An empty schemeGUID drops the scheme filter
        ''' and groups over all schemes.
        ''' </summary>
        Private Shared Function GetActivePolls(ByVal pollTimer As Integer, ByVal schemeGUID As String) As DataTable
            Dim tbPR As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            Dim SQL As New StringBuilder
            Dim pollTimerDate As Date = Now.AddSeconds(-pollTimer - 1)
            SQL.Append("SELECT SchemeGUID, COUNT(*) AS PollCount")
            SQL.AppendFormat(" FROM {0}", tbPR)
            SQL.Append(" WHERE")
            SQL.AppendFormat(" PollDate>'{0}'", Common.MySqlDate(pollTimerDate, True))
            If schemeGUID > "" Then
                SQL.AppendFormat(" AND SchemeGUID='{0}'", SqlText(schemeGUID))
            End If
            SQL.Append(" GROUP BY SchemeGUID")
            Return SQL2.GetDataTable(SQL)
        End Function

        ''' <summary>
        ''' Records the latest poll of a LICID: it tries an INSERT first, and if that throws, it
        ''' updates the existing row with the same LICID instead. The Finally block runs
        ''' AddPollIncoming whether or not either statement succeeded, and its errors are only
        ''' logged. It returns whether the insert or the update succeeded.
        ''' </summary>
        Public Shared Function addPollRequest(ByVal LICID As String, ByVal LCID As Integer, ByVal SchemeGUID As String, ByVal AccountGUID As String, ByVal EnableLogPolls As Boolean) As Boolean
            Dim OK As Boolean = False
            Dim tPR As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
            ' The timestamp is formatted once with its quotes, so the INSERT and the fallback
            ' UPDATE write the same PollDate.
            Dim PollDate As String = String.Format("'{0}'", Common.MySqlDate(Now, True))
            Try
                Dim SQL As StringBuilder
                Try
                    '	Try to insert
                    SQL = New StringBuilder
                    SQL.AppendFormat("INSERT INTO {0} (LICID, LCID, SchemeGUID, AccountGUID, PollDate) VALUES (", tPR)
                    SQL.AppendFormat("'{0}',", SqlText(LICID))
                    SQL.AppendFormat("'{0}',", LCID)
                    SQL.AppendFormat("'{0}',", SqlText(SchemeGUID))
                    SQL.AppendFormat("'{0}',", SqlText(AccountGUID))
                    SQL.AppendFormat("{0})", PollDate)
                    OK = SQL2.ExecuteCommand(SQL)
                Catch ex As Exception
                    Try
                        '	Try to update
                        SQL = New StringBuilder
                        SQL.AppendFormat("UPDATE {0} SET", tPR)
                        SQL.AppendFormat(" LCID={0},", LCID)
                        SQL.AppendFormat(" SchemeGUID='{0}',", SqlText(SchemeGUID))
                        SQL.AppendFormat(" AccountGUID='{0}',", SqlText(AccountGUID))
                        SQL.AppendFormat(" PollDate={0}", PollDate)
                        SQL.AppendFormat(" WHERE LICID='{0}'", SqlText(LICID))
                        OK = SQL2.ExecuteCommand(SQL)
                    Catch ex2 As Exception
                        Log.WriteLog("Queries2.XWCG.addPollRequest()", ex2.Message)
                    End Try
                End Try
            Finally
                Try
                    AddPollIncoming(SchemeGUID, LICID)
                Catch ex As Exception
                    Log.WriteLog("Queries2.XWCG.AddPollIncoming()", ex.Message)
                End Try
            End Try
            If Not OK Then Log.WriteLog("Queries2.XWCG.addPollRequest()", "RETURN FALSE")
            Return OK
        End Function

        ''' <summary>
        ''' Adds at most one row per scheme and LICID per calendar month. It returns True only when
        ''' a new row was saved, and False when this month's row already exists.
        ''' </summary>
        Private Shared Function AddPollIncoming(ByVal schemeGUID As String, ByVal licid As String) As Boolean
            Dim tbPAO As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming)
            Dim wheres As New StringBuilder

            ' The window runs from the first of the current month at 00:00:00 to one second before
            ' the next month starts, e.g. day 1 00:00:00 to day 30 23:59:59 in a 30-day month.
            Dim dat1 As New Date(Today.Year, Today.Month, 1)
            Dim dat2 As Date = dat1.AddMonths(1).AddSeconds(-1)

            wheres.AppendFormat("SchemeGUID='{0}'", SqlText(schemeGUID))
            wheres.AppendFormat(" AND LICID='{0}'", SqlText(licid))
            wheres.AppendFormat(" AND CreatedDate BETWEEN '{0}' AND '{1}'", Common.MySqlDate(dat1, True), Common.MySqlDate(dat2, True))
            If SQL2.SELECT_COUNT_FROM_TABLE(tbPAO, wheres.ToString) = 0 Then
                Dim vals As New ArrayList
                vals.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
                vals.Add(New SQL2.FieldValue("LICID", licid))
                vals.Add(New SQL2.FieldValue("CreatedDate", Now))

                ' The key value passed to SaveRow is empty, unlike the other saves in this class,
                ' which pass a freshly generated GUID.
                Return SQL2.SaveRow(tbPAO, vals, "GUID", "", True)
            End If

            Return False
        End Function

        ''' <summary>
        ''' True when the group exists, is active and is not deleted.
        ''' </summary>
        Public Shared Function groupIsActive(ByVal groupGUID As String) As Boolean
            Dim tbg As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
            Dim wh As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", SqlText(groupGUID))
            Return SQL2.SELECT_COUNT_FROM_TABLE(tbg, wh) > 0
        End Function
        ''' <summary>
        ''' Finds an active, non-deleted account by integration username and password, where both
        ''' must be non-empty. It prefers the first match whose group is active, then falls back to
        ''' the first match without a group. Matches whose groups are all inactive, with no
        ''' ungrouped match, give Nothing.
        ''' </summary>
        Public Shared Function getAccount(ByVal intUsername As String, ByVal intPassword As String) As DataRow
            Dim DR_acc As DataRow = Nothing
            Dim tb As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim wh As New StringBuilder
            wh.Append(" active=1")
            wh.Append(" AND Deleted=0")
            wh.AppendFormat(" AND IntUsername='{0}'", SqlText(intUsername))
            wh.AppendFormat(" AND Intpassword='{0}'", SqlText(intPassword))
            wh.Append(" AND intUsername>''")
            wh.Append(" AND intPassword>''")
            Dim DT As DataTable = SQL2.SELECT_FROM_TABLE(tb, wh.ToString, "")
            ' DataTable.Select filters the rows already loaded in memory; each non-empty GroupGUID
            ' costs one more query in groupIsActive.
            Dim rowsACC_group As DataRow() = DT.Select("GroupGUID>''")
            For Each rowACC As DataRow In rowsACC_group
                If groupIsActive(rowACC("GroupGUID")) Then
                    DR_acc = rowACC
                    Exit For
                End If
            Next
            ' Plain And evaluates both sides, so the Select runs even when a grouped account was
            ' already picked; the result is unchanged.
            If DR_acc Is Nothing And DT.Select("GroupGUID=''").Length > 0 Then DR_acc = DT.Select("GroupGUID=''")(0)
            Return DR_acc
        End Function
        ''' <summary>
        ''' Finds an account of the scheme whose credentials match the fields whose force flag is
        ''' nonzero, each forced field also having to be non-empty. It returns GUID and GroupGUID
        ''' only, using the same preference as the other getAccount overloads: active group first,
        ''' then no group.
        ''' </summary>
        Public Shared Function getAccount(ByVal schemeGUID As String, ByVal forceDisplayName As Integer, ByVal forceUsername As Integer, ByVal forceAuthUsername As Integer, ByVal forcePassword As Integer,
                                          ByVal displayName As String, ByVal username As String, ByVal authUsername As String, ByVal password As String) As DataRow
            Dim DR_acc As DataRow = Nothing

            Dim sqlWheres As New StringBuilder
            Dim tbACC As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tbCRE As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            Dim fields As String = "ACC.GUID, ACC.GroupGUID"

            ' LEFT JOIN keeps accounts without credential rows when no flag is set. Once a flag is
            ' set, a null credential column fails the comparison, so only accounts with matching
            ' credential rows remain.
            sqlWheres.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", fields, tbACC, tbCRE)
            sqlWheres.Append(" ON ACC.GUID=CRE.AccountGUID")
            sqlWheres.Append(" WHERE ACC.active=1")
            sqlWheres.Append(" AND ACC.Deleted=0")
            sqlWheres.AppendFormat(" AND ACC.SchemeGUID='{0}'", SqlText(schemeGUID))

            If forceDisplayName Then sqlWheres.AppendFormat(" AND CRE.DisplayName>'' AND CRE.DisplayName='{0}'", SqlText(displayName))
            If forceUsername Then sqlWheres.AppendFormat(" AND CRE.Username>'' AND CRE.Username='{0}'", SqlText(username))
            If forceAuthUsername Then sqlWheres.AppendFormat(" AND CRE.AuthUsername>'' AND CRE.AuthUsername='{0}'", SqlText(authUsername))
            If forcePassword Then sqlWheres.AppendFormat(" AND CRE.Password>'' AND CRE.Password='{0}'", SqlText(password))

            ' An account with several credential rows can appear more than once; the ordering puts
            ' rows with lower CredentialsIndex first, and the first matching row wins below.
            sqlWheres.Append(" ORDER BY CRE.CredentialsIndex ASC")

            Dim DT As DataTable = SQL2.GetDataTable(sqlWheres)

            Dim rowsACC_group As DataRow() = DT.Select("GroupGUID>''")
            For Each rowACC As DataRow In rowsACC_group
                If groupIsActive(rowACC("GroupGUID")) Then
                    DR_acc = rowACC
                    Exit For
                End If
            Next
            If DR_acc Is Nothing And DT.Select("GroupGUID=''").Length > 0 Then DR_acc = DT.Select("GroupGUID=''")(0)

            Return DR_acc
        End Function

        ''' <summary>
        ''' Picks the scheme's account whose stored PC info rule matches the caller's machine, such
        ''' as its Windows user, workgroup, domain, computer name or IP address. pcInfoFound ends up
        ''' reporting the last row examined: True if that row had a known rule type, and False when
        ''' the matched row's group was inactive or no rows came back.
        ''' </summary>
        Public Shared Function getAccount(ByRef pcInfoFound As Boolean, ByVal schemeGUID As String,
                                          ByVal windowsUser As String, ByVal workgroup As String, ByVal domain As String, ByVal computerName As String, ByVal pcIP As String) As DataRow
            Dim DR_acc As DataRow = Nothing

            Dim sqlWheres As New StringBuilder
            Dim tbACC As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tbCRE As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            Dim fields As String = "ACC.GUID, ACC.GroupGUID, ACC.PcInfo, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"
            sqlWheres.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", fields, tbACC, tbCRE)
            sqlWheres.Append(" ON ACC.GUID=CRE.AccountGUID")
            sqlWheres.Append(" WHERE ACC.active=1")
            sqlWheres.Append(" AND ACC.Deleted=0")
            ' Only the primary credential row, CredentialsIndex 0, is joined, or no row at all, so
            ' each account appears at most once with its main credentials.
            sqlWheres.Append(" AND (CRE.CredentialsIndex=0 OR CRE.AccountGUID IS NULL)")
            sqlWheres.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlText(schemeGUID))
            sqlWheres.AppendFormat(" AND ACC.pcInfo>''")
            sqlWheres.AppendFormat(" ORDER BY CredentialsIndex ASC")
            Dim DT As DataTable = SQL2.GetDataTable(sqlWheres)

            For Each DR As DataRow In DT.Rows
                ' pcInfo holds entries separated by "||", each as type|value; only the first entry
                ' is used. For "1|abc||2|xyz", the type is 1 and the value is "abc".
                Dim pcInfoRows As String() = Split(DR("pcInfo"), "||")

                Dim infoType As AutoprovConsts.PcInfoTypes = AutoprovConsts.PcInfoTypes.NotSet
                Dim InfoValue As String = ""
                If pcInfoRows.Length > 0 Then
                    Dim pcInfoItems As String() = Split(pcInfoRows(0), "|")
                    ' A non-numeric type leaves infoType as NotSet, so that row cannot match.
                    If pcInfoItems.Length > 0 AndAlso IsNumeric(pcInfoItems(0)) Then
                        infoType = pcInfoItems(0)
                    End If
                    If pcInfoItems.Length > 1 Then
                        InfoValue = pcInfoItems(1)
                    End If
                End If
                Dim currentValue As String = ""
                pcInfoFound = infoType <> AutoprovConsts.PcInfoTypes.NotSet
                If infoType = AutoprovConsts.PcInfoTypes.WindowsUser Then
                    currentValue = windowsUser
                ElseIf infoType = AutoprovConsts.PcInfoTypes.WindowsWorkgroup Then
                    currentValue = workgroup
                ElseIf infoType = AutoprovConsts.PcInfoTypes.WindowsDomain Then
                    currentValue = domain
                ElseIf infoType = AutoprovConsts.PcInfoTypes.WindowsComputerName Then
                    currentValue = computerName
                ElseIf infoType = AutoprovConsts.PcInfoTypes.ComputerIPAddress Then
                    currentValue = pcIP
                End If

                ' Matching is case-insensitive and needs both the stored value and the caller's
                ' value to be non-empty; an unknown rule type leaves currentValue empty, so that
                ' row is skipped.
                If InfoValue > "" And currentValue > "" Then
                    If InfoValue.ToLower = currentValue.ToLower Then
                        If groupIsActive(DR("GroupGUID")) Then
                            DR_acc = DR
                            Exit For
                        Else
                            ' The rule matched but the account's group is inactive, so the search
                            ' goes on and this row counts as not found.
                            pcInfoFound = False
                        End If
                    End If
                End If
            Next

            ' The LEFT JOIN leaves the credential columns DBNull for accounts without a
            ' credentials row, so they pass through NotNullValue before the row is returned.
            If DR_acc IsNot Nothing Then
                DR_acc("DisplayName") = Common.NotNullValue(DR_acc("DisplayName"), GetType(String))
                DR_acc("Username") = Common.NotNullValue(DR_acc("Username"), GetType(String))
                DR_acc("AuthUsername") = Common.NotNullValue(DR_acc("AuthUsername"), GetType(String))
                DR_acc("Password") = Common.NotNullValue(DR_acc("Password"), GetType(String))
            End If

            Return DR_acc
        End Function
        ''' <summary>
        ''' Finds an account of the scheme by integration username and password, together with its
        ''' primary credentials (CredentialsIndex 0). The inner join drops accounts without such a
        ''' row, and the choice between rows follows the same preference: active group first, then
        ''' no group.
        ''' </summary>
        Public Shared Function getAccount(ByVal schemeGUID As String, ByVal intUsername As String, ByVal intPassword As String) As DataRow
            Dim DR_acc As DataRow = Nothing

            Dim sqlWheres As New StringBuilder
            Dim tbACC As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Dim tbCRE As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            Dim fields As String = "ACC.GUID, ACC.GroupGUID, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"
            sqlWheres.AppendFormat("SELECT {0} FROM `{1}` AS ACC, `{2}` AS CRE", fields, tbACC, tbCRE)
            sqlWheres.Append(" WHERE ACC.GUID=CRE.AccountGUID")
            sqlWheres.Append(" AND ACC.active=1")
            sqlWheres.Append(" AND ACC.Deleted=0")
            sqlWheres.Append(" AND CRE.CredentialsIndex=0")
            sqlWheres.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlText(schemeGUID))
            sqlWheres.AppendFormat(" AND ACC.intUsername='{0}'", SqlText(intUsername))
            sqlWheres.AppendFormat(" AND ACC.intpassword='{0}'", SqlText(intPassword))
            Dim DT As DataTable = SQL2.GetDataTable(sqlWheres)
            Dim rowsACC_group As DataRow() = DT.Select("GroupGUID>''")
            For Each rowACC As DataRow In rowsACC_group
                If groupIsActive(rowACC("GroupGUID")) Then
                    DR_acc = rowACC
                    Exit For
                End If
            Next
            If DR_acc Is Nothing And DT.Select("GroupGUID=''").Length > 0 Then DR_acc = DT.Select("GroupGUID=''")(0)
            Return DR_acc
        End Function
        ''' <summary>
        ''' Looks up the row whose strTicket column equals strTicket in ak_credentials and copies
        ''' its SIP user, password and display name into the ByRef arguments. They are only assigned
        ''' when a row is found; no row or any exception returns False.
        ''' </summary>
        Public Shared Function GetSipCredentialsFrom_ak_credentials(ByVal strTicket As String, ByRef strSIPUser As String, ByRef strSIPPassword As String, ByRef strSIPDisplayName As String) As Boolean
            Dim bOK As Boolean = False

            Dim dbTableName As String = "ak_credentials"

            Try
                Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbTableName, strTicket, "strTicket", "")
                If dr IsNot Nothing Then ' there is a row in the table
                    bOK = True
                    strSIPUser = dr("strSIPUser")
                    strSIPPassword = dr("strSIPPassword")
                    strSIPDisplayName = dr("strSIPDisplayName")
                End If
            Catch ex As Exception
                bOK = False
            End Try

            Return bOK
        End Function

    End Class

End Namespace
