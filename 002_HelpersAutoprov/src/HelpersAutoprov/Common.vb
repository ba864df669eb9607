' Gathers static helpers for the web application: reading the XML settings file under the fixed
' data folder, resolving relative paths against the running site, building the application and
' service URLs, and a few identity checks. Config.ReadAppConfiguration loads or creates the
' settings file. Through CheckFieldRows it guarantees a field table with id, value, type and
' columns, plus one row per known setting, and GetAppConfiguration then copies the row values into
' its ByRef arguments. Path and URL helpers read HttpContext.Current, so they must run inside a
' request. Services.BuildServiceURL expects a base URL ending in a slash, such as the one
' GetAutoprovURL returns.
Namespace HelpersAutoprov

    Public Class DB

        ''' <summary>
        ''' Uses the enum member's name as the table name, so renaming a member changes the table it
        ''' points to.
        ''' </summary>
        Public Shared Function GetTableName(ByVal dbTable As AutoprovConsts.dbTables) As String
            Return [Enum].GetName(GetType(AutoprovConsts.dbTables), dbTable)
        End Function

    End Class

    Public Class SystemConfig

        ''' <summary>
        ''' Reads a settings XML with rows of id and value and copies a non-empty
        ''' software_folder_path value into softwareFolder; other ids are ignored. Returns True when
        ''' a field table with both columns exists, even if no row matched, and then leaves
        ''' softwareFolder untouched.
        ''' </summary>
        Public Shared Function SetVariables(ByRef softwareFolder As String, ByVal WC_CONFIG_DATA_PATH As String) As Boolean
            Dim ret As Boolean = False

            Dim ds As New DataSet()
            ' ReadXml gets the resolved path; a missing or unreadable file throws here rather than
            ' making the function return False.
            ds.ReadXml(GetXmlPath(WC_CONFIG_DATA_PATH))

            If ds.Tables.Count > 0 AndAlso ds.Tables.Contains("field") Then
                Dim dt As DataTable = ds.Tables("field")
                If dt.Columns.Contains("id") And dt.Columns.Contains("value") Then
                    ret = True
                    For Each dr As DataRow In dt.Rows
                        Dim value As String = CStr(HelpersObnorelPublic.Common.NotNullValue(dr("value"), GetType(String)))
                        ' Comparing with an empty string acts as a non-empty test, so rows with an
                        ' empty value never overwrite the argument.
                        If value > "" Then
                            Select Case CStr(dr("id"))
                                Case "software_folder_path"
                                    softwareFolder = value
                            End Select
                        End If
                    Next
                End If
            End If


            Return ret
        End Function

        Private Shared Function GetXmlPath(ByVal WC_CONFIG_DATA_PATH As String) As String
            Dim ret As String = WC_CONFIG_DATA_PATH

            ' A path whose second and third characters are ":\" or ":/" counts as absolute, so
            ' "C:\data\x.xml" is kept and "App_Data\x.xml" gets the physical application path
            ' prefixed. This branch needs a current HTTP request.
            If ret > "" AndAlso ret.Length > 2 And ret.Substring(1).StartsWith(":\") = False And ret.Substring(1).StartsWith(":/") = False Then
                Dim rq As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
                ret = rq.PhysicalApplicationPath & ret
            End If

            Return ret
        End Function

   
    End Class

    Public Class Config

        ''' <summary>
        ''' Fills each ByRef argument from its matching setting row. An argument keeps the caller's
        ''' value when its row is empty or, for the counts, not numeric. Returns True once the field
        ''' table has id and value columns, which ReadAppConfiguration normally guarantees.
        ''' </summary>
        Public Shared Function GetAppConfiguration(ByRef softwareFolderPath As String, Optional ByRef pageTitle As String = "", Optional ByRef countAccounts As Int32 = 0, Optional ByRef countAgents As Int32 = 0, _
    Optional ByRef countAllLogs As Int32 = 0, Optional ByRef countGroups As Int32 = 0, Optional ByRef countLogs As Int32 = 0, Optional ByRef countSchemes As Int32 = 0) As Boolean

            Dim ret As Boolean = False

            Dim ds As DataSet = Nothing

            If ReadAppConfiguration(ds) Then

                If ds.Tables.Count > 0 AndAlso ds.Tables.Contains("field") Then
                    Dim dt As DataTable = ds.Tables("field")
                    If dt.Columns.Contains("id") And dt.Columns.Contains("value") Then
                        ret = True
                        For Each dr As DataRow In dt.Rows
                            Dim value As String = CStr(HelpersObnorelPublic.Common.NotNullValue(dr("value"), GetType(String)))

                            If value > "" Then
                                Select Case CStr(dr("id"))
                                    Case "software_folder_path" : softwareFolderPath = value
                                    Case "page_title" : pageTitle = value
                                    ' IsNumeric guards CInt; CInt rounds, so a stored 12.6 gives
                                    ' 13 while 25 stays 25.
                                    Case "recordset_count_accounts" : If IsNumeric(value) Then countAccounts = CInt(value)
                                    Case "recordset_count_agents" : If IsNumeric(value) Then countAgents = CInt(value)
                                    Case "recordset_count_alllogs" : If IsNumeric(value) Then countAllLogs = CInt(value)
                                    Case "recordset_count_groups" : If IsNumeric(value) Then countGroups = CInt(value)
                                    Case "recordset_count_logs" : If IsNumeric(value) Then countLogs = CInt(value)
                                    Case "recordset_count_schemes" : If IsNumeric(value) Then countSchemes = CInt(value)
                                End Select
                            End If
                        Next
                    End If
                End If


            End If


            ' Runs even when reading failed. An empty folder falls back to the fixed setup path,
            ' and that path is written back into the settings file so later reads find it.
            If softwareFolderPath = "" Then
                softwareFolderPath = "C:/NinjaAutoprovAppData/Setups/"

                Dim file As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "system.config")
                HelpersObnorelPublic.XML.SetNodeValue(file, "field[id=""software_folder_path""]", softwareFolderPath)
            End If


            Return ret
        End Function

        ''' <summary>
        ''' Returns a DataSet holding a field table with the id, value, type and columns columns and
        ''' a row for every known setting, filling gaps with defaults. A missing file is first
        ''' created from those defaults. Returns False only when reading the file throws; the
        ''' defaults are still added afterwards.
        ''' </summary>
        Public Shared Function ReadAppConfiguration(ByRef ds As DataSet) As Boolean

            Dim ret As Boolean = True

            ' A new DataSet is assigned to the ByRef argument on each call, so any DataSet the
            ' caller passed in is replaced.
            ds = New DataSet("NinjaAutoprov")

            Dim file As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "system.config")
            Dim fi As New IO.FileInfo(file)


            If Not fi.Exists Then
                CheckFieldRows(ds)
                ds.WriteXml(file)
            End If


            Try
                ' The path goes through System_GetFilePath so ReadXml gets a full path.
                ds.ReadXml(Common.System_GetFilePath(file))
            Catch
                ret = False
            End Try

            ' Runs again after reading so that rows or columns absent from an older or hand-edited
            ' file are added with default values.
            CheckFieldRows(ds)

            Return ret
        End Function

        Private Shared Sub CheckFieldRows(ByRef ds As DataSet)

            ' Tables returns Nothing for an absent table; CheckFieldTable takes dt ByRef and
            ' replaces it with the new table it adds.
            Dim dt As DataTable = ds.Tables("field")
            CheckFieldTable(ds, dt, "field")
            CheckFieldColumn(dt, "id", GetType(String))
            CheckFieldColumn(dt, "value", GetType(String))
            CheckFieldColumn(dt, "type", GetType(String))
            CheckFieldColumn(dt, "columns", GetType(String))


            ' The last argument becomes the columns cell: 55 for the text settings and 3 for the
            ' counts. It is stored as text because the column is a String column.
            CheckFieldRow(dt, "page_title", AutoprovConsts.WebConfig.DEFAULT_PAGE_TITLE, "TextBox", 55)
            CheckFieldRow(dt, "software_folder_path", AutoprovConsts.WebConfig.DEFAULT_SOFTWARE_FOLDER_PATH, "TextBox", 55)
            CheckFieldRow(dt, "recordset_count_schemes", AutoprovConsts.WebConfig.DEFAULT_COUNT_SCHEMES, "TextBox", 3)
            CheckFieldRow(dt, "recordset_count_groups", AutoprovConsts.WebConfig.DEFAULT_COUNT_GROUPS, "TextBox", 3)
            CheckFieldRow(dt, "recordset_count_accounts", AutoprovConsts.WebConfig.DEFAULT_COUNT_ACCOUNTS, "TextBox", 3)
            CheckFieldRow(dt, "recordset_count_agents", AutoprovConsts.WebConfig.DEFAULT_COUNT_AGENTS, "TextBox", 3)
            CheckFieldRow(dt, "recordset_count_logs", AutoprovConsts.WebConfig.DEFAULT_COUNT_LOGS, "TextBox", 3)
            CheckFieldRow(dt, "recordset_count_alllogs", AutoprovConsts.WebConfig.DEFAULT_COUNT_ALL_LOGS, "TextBox", 3)
        End Sub

        Private Shared Sub CheckFieldTable(ByRef ds As DataSet, ByRef tbl As DataTable, ByVal tableName As String)
            If tbl Is Nothing Then
                tbl = New DataTable
                tbl.TableName = tableName
                ds.Tables.Add(tbl)
            End If
        End Sub
        Private Shared Sub CheckFieldColumn(ByRef field As DataTable, ByVal colName As String, ByVal colType As System.Type)
            If Not field.Columns.Contains(colName) Then
                field.Columns.Add(New DataColumn(colName, colType))
            End If
        End Sub
        Private Shared Sub CheckFieldRow(ByRef field As DataTable, ByVal id As String, ByVal value As String, ByVal type As String, Optional ByVal columns As Int32 = 0)
            ' A row is added only when no row with this id exists, so existing values are never
            ' overwritten and repeated calls add nothing.
            If field.Select("id='" & id & "'").Length = 0 Then
                Dim dr As DataRow = field.NewRow
                dr.Item("id") = id
                dr.Item("value") = value
                dr.Item("type") = type
                If columns > 0 Then dr.Item("columns") = columns
                field.Rows.Add(dr)
            End If
        End Sub

    End Class

    Public Class Common

        ''' <summary>
        ''' Uses the same absolute-path rule as GetXmlPath. Relative paths need a current HTTP
        ''' request. The result is a full path (a drive-letter path resolves under the working
        ''' folder where there are no drives), so XML readers that take it as a URI find the file.
        ''' </summary>
        Public Shared Function System_GetFilePath(ByVal defaultPath As String) As String
            Dim ret As String
            ret = defaultPath

            If ret > "" AndAlso ret.Length > 2 And ret.Substring(1).StartsWith(":\") = False And ret.Substring(1).StartsWith(":/") = False Then
                Dim rq As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
                ret = rq.PhysicalApplicationPath & ret
            End If

            Return IO.Path.GetFullPath(ret)
        End Function

        Public Shared Function GetAutoprovURL(ByVal sender As GetAutoprovUrlCaller) As String

            Dim rq As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
            Dim server As String = rq.ServerVariables("LOCAL_ADDR")
            Dim url As String = rq.ServerVariables("URL")

            If sender = GetAutoprovUrlCaller.NinjaAutoprov Then
                url = url.Substring(0, url.LastIndexOf("/"))
            ElseIf sender = GetAutoprovUrlCaller.NinjaAutoprovEditor Then
                url = url.Substring(0, url.ToLower.IndexOf("NinjaAutoprov".ToLower) + "NinjaAutoprov".Length)
            End If


            Return String.Format("http://{0}{1}/", server, url)
        End Function


        Public Enum GetAutoprovUrlCaller
            NinjaAutoprov
            NinjaAutoprovEditor
        End Enum

        ''' <summary>
        ''' Splits both arguments on semicolons and returns True when any entry of the first equals
        ''' any entry of the second; empty entries and the sixteen-zero string never match. So A1;B2
        ''' against C3;B2 gives True.
        ''' </summary>
        Public Shared Function IsValidCpuId(ByVal cpuId As String, ByVal holderCpuId As String) As Boolean
            Dim ret As Boolean = False

            Dim cpuIds As String() = Split(cpuId, ";")
            Dim holderCpuIds As String() = Split(holderCpuId, ";")

            For Each a As String In cpuIds
                For Each b As String In holderCpuIds
                    If a > "" And b > "" And a <> "0000000000000000" And b <> "0000000000000000" And a = b Then
                        ret = True
                        ' Exit For leaves only the inner loop; the outer loop keeps running, but
                        ' ret cannot go back to False.
                        Exit For
                    End If
                Next
            Next


            Return ret
        End Function

        ''' <summary>
        ''' True when customerGUID exactly equals one of the fixed identifiers or host names.
        ''' Array.IndexOf compares with Equals, so case and surrounding spaces matter, and Nothing
        ''' returns False.
        ''' </summary>
        Public Shared Function IsMelvaRex(ByVal customerGUID As String) As Boolean
            Dim world_gips() As String = {"melvarex", _
                                          "www.myprovisioning.com", _
                                          "www.myprovisioning.de", _
                                          "www.autoprovisioning.com", _
                                          "www.autoprovisioning.de", _
                                          "www.local.devmachine.example", _
                                          "local_windows_10", _
                                          "7fec1696b10d4e4391bb32060342e503"}

            Return Array.IndexOf(world_gips, customerGUID) > -1
        End Function

        Public Shared Function IsMelvaRexSuperAdmin(ByVal customerGUID As String, ByVal agentType As HelpersObnorelPublic.Enums.AgentType) As Boolean
            ' Relies on the AgentType order: only values below MelvaRex_Admin count as super
            ' admin.
            Return agentType < HelpersObnorelPublic.Enums.AgentType.MelvaRex_Admin And IsMelvaRex(customerGUID)
        End Function


    End Class

    Public Class Services

        ''' <summary>
        ''' Appends services.aspx to autoprovURL without adding a slash, so the base must end in
        ''' one. For SendIpToWorld the query is moreQueryString alone; for other types it starts
        ''' with the type's enum name, followed by optional parameters.
        ''' </summary>
        Public Shared Function BuildServiceURL(ByVal autoprovURL As String, ByVal serviceType As AutoprovSharedLibs.Enums.Services.ServiceType, ByVal sessionid As String, _
                                       ByVal serverGUID As String, ByVal moreQueryString As String) As String


            Dim sb As New System.Text.StringBuilder
            sb.Append(autoprovURL)
            sb.Append("services.aspx")


            If serviceType = AutoprovSharedLibs.Enums.Services.ServiceType.SendIpToWorld Then
                sb.AppendFormat("?{0}", moreQueryString)
            Else
                sb.AppendFormat("?{0}", [Enum].GetName(GetType(AutoprovSharedLibs.Enums.Services.ServiceType), serviceType))
                If sessionid > "" Then
                    sb.AppendFormat("&sessionid={0}", HelpersObnorelPublic.Common.NewGUID(32).ToLower)
                End If
                If serverGUID > "" Then
                    sb.AppendFormat("&server_guid={0}", serverGUID)
                End If

                ' Normalizes the extra query so it joins with exactly one ampersand: ?a=1 and a=1
                ' both become &a=1. With server_guid abc the result looks like
                ' .../services.aspx?TypeName&server_guid=abc&a=1.
                If moreQueryString > "" Then
                    If moreQueryString.StartsWith("?") Then moreQueryString = moreQueryString.Substring(1)
                End If

                If moreQueryString > "" Then
                    If Not moreQueryString.StartsWith("&") Then
                        moreQueryString = moreQueryString.Insert(0, "&")
                    End If

                    sb.Append(moreQueryString)
                End If
            End If


            Return sb.ToString
        End Function

        ''' <summary>
        ''' Requests the service URL with no session, server or extra query. Returns True only when
        ''' the status code handed back through httpStatus is OK; the response text does not affect
        ''' the result.
        ''' </summary>
        Public Shared Function ReloadAutoprovApplicationData___OBSOLETE(ByVal autoprovURL As String, ByVal ServiceType As AutoprovSharedLibs.Enums.Services.ServiceType) As Boolean
            Dim url As String = BuildServiceURL(autoprovURL, ServiceType, "", "", "")
            Dim result As Boolean = False

            Dim httpStatus As System.Net.HttpStatusCode = System.Net.HttpStatusCode.OK

            Dim response As String = HelpersObnorelPublic.HTTP.ReadFromURL(httpStatus, url, 30)

            result = httpStatus = System.Net.HttpStatusCode.OK

            Return result
        End Function


    End Class
End Namespace
