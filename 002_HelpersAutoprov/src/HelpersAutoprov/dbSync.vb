' Synchronises phone licence data between a primary server and its fallback servers over HTTP. On
' the requesting side, SyncLicenses picks the targets and SendSyncRequest posts a serialized
' SyncRequest to each one. SendSyncRequest then writes the returned rows to the local database and
' advances the PhoneLicenses sync timestamp in the config. On the receiving side,
' ReceiveSyncRequest checks the request against this server's licence and collects the rows from
' the database, and StreamSyncResponse sends them back. Both sides serialize with a salt key, so
' the keys must match. Failures are collected in Errors rather than thrown, and unexpected
' exceptions are also written to a log file.
Imports AutoprovLibs.v2.Structures.DB

Namespace HelpersAutoprov
Public Class dbSync

    Friend Class Log
        ''' <summary>
        ''' Writes to the XmlResultsFolder of the PhoneLicenses server sync when the config has one,
        ''' and to a fixed default folder otherwise. The file name is stamped with the local date
        ''' and time down to the second.
        ''' </summary>
        Friend Shared Sub WriteSyncErrorLog(config As AutoprovLibs.v2.Structures.Config, ex As Exception)
            Dim logsFolder As String = "C:/NinjaAutoprovAppData/logs/sync_phone_licenses"
            If config IsNot Nothing Then
                Dim server As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                If server IsNot Nothing Then logsFolder = server.XmlResultsFolder
            End If

            Dim fileName As String = IO.Path.Combine(logsFolder, String.Format("sync_error_{0:yyyyMMdd_HHmmss}.log", Now))
            Dim sbErr As New Text.StringBuilder
            ' Walks the inner-exception chain, writing one message per line, outermost first.
            Do Until ex Is Nothing
                sbErr.AppendLine(ex.Message)
                ex = ex.InnerException
            Loop

            ' Creates the folder first so that the write also works the first time.
            Dim dirInfo As New System.IO.DirectoryInfo(logsFolder)
            If dirInfo.Exists = False Then dirInfo.Create()
            HelpersObnorelPublic.InOut.WriteTextData(fileName, sbErr.ToString)
        End Sub
    End Class

    Public Class PhoneLicensing

        ''' <summary>
        ''' A primary server with fallback disabled returns an empty list. A primary syncs with its
        ''' single fallback server, and a fallback syncs with each enabled primary server. Each
        ''' target produces one SyncResult; any other server type yields an empty list.
        ''' </summary>
        Public Shared Function SyncLicenses(xLicense As XLicense.Lic, config As AutoprovLibs.v2.Structures.Config, requestTimeout As Integer, requestType As Enums.Sync.RequestType, licenseKey As String) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            Dim mySyncResults As New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)

            If xLicense.serverType = HelpersAutoprov.XLicense.Enums.ServerType.Primary And xLicense.enableFallback = False Then
                Return mySyncResults
            End If
            ' This early default acts as "everything" when no PhoneLicenses sync entry exists. For
            ' single-licence requests the licenseKey selects the row instead of this date. For a
            ' full sync the cutoff is the last timestamp minus one timer interval, so windows
            ' overlap: a timestamp of 10:00 with a 15-minute timer gives 09:45.
            Dim lastSyncDate As Date = New Date(1899, 12, 31)
            If requestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                Dim srvSync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                If srvSync IsNot Nothing Then lastSyncDate = srvSync.TimeStamp.AddMinutes(0 - srvSync.BgTaskTimerInMinutes)
            ElseIf requestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                'use licenseKey parameter
            End If

            If xLicense.serverType = HelpersAutoprov.XLicense.Enums.ServerType.Primary Then
                Dim mySyncResult As AutoprovLibs.v2.Structures.Sync.SyncResult = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, xLicense.fallbackServerGUID, requestType, lastSyncDate, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
                ' The server pair is set after the call, so it is filled in even when the result
                ' holds only errors.
                mySyncResult.RequesterServer = New AutoprovLibs.v2.Structures.Sync.SyncResult.Server With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                mySyncResult.TargetServer = New AutoprovLibs.v2.Structures.Sync.SyncResult.Server With {.GUID = xLicense.fallbackServerGUID, .Description = xLicense.fallbackDescription, .URI = xLicense.fallbackAutoprovURL}
                mySyncResults.Add(mySyncResult)
            ElseIf xLicense.serverType = HelpersAutoprov.XLicense.Enums.ServerType.Fallback Then
                ' Requests run one after another, so a slow target delays the rest by up to
                ' requestTimeout.
                For Each primServer As XLicense.LicPrimaryServer In xLicense.PrimaryServers.FindAll(Function(x) x.Enabled)
                    Dim mySyncResult As AutoprovLibs.v2.Structures.Sync.SyncResult = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, primServer.ServerGUID, requestType, lastSyncDate, licenseKey, xLicense.saltKey, primServer.AutoprovURL)
                    mySyncResult.RequesterServer = New AutoprovLibs.v2.Structures.Sync.SyncResult.Server With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                    mySyncResult.TargetServer = New AutoprovLibs.v2.Structures.Sync.SyncResult.Server With {.GUID = primServer.ServerGUID, .Description = primServer.Description, .URI = primServer.AutoprovURL}
                    mySyncResults.Add(mySyncResult)
                Next
            End If

            Return mySyncResults
        End Function


        ''' <summary>
        ''' Exceptions inside the outer Try are written to the log file and added to Errors.
        ''' </summary>
        Public Shared Function SendSyncRequest(config As AutoprovLibs.v2.Structures.Config, requestTimeout As Integer, licensingUseInternRequest As Boolean, requestServerGUID As String, targetServerGUID As String, requestType As Enums.Sync.RequestType, timeStamp As Date, licenseKey As String, saltKey As String, targetServerBaseURL As String) As AutoprovLibs.v2.Structures.Sync.SyncResult

            ' Errors are collected in this object, which is always returned.
            Dim syncResult As New AutoprovLibs.v2.Structures.Sync.SyncResult
            Try
                Dim syncRequest As New AutoprovLibs.v2.Structures.Sync.SyncRequest With {.RequestType = requestType, .TimeStamp = timeStamp, .LicenseKey = licenseKey, .RequestServer = requestServerGUID, .TargetServer = targetServerGUID}
                ' The target deserializes this with its own licence salt key, so a different key
                ' fails on its side.
                Dim reqData As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of AutoprovLibs.v2.Structures.Sync.SyncRequest)(syncRequest, True, saltKey)

                'Receive SyncResponse
                Dim url As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)

                ' This setting is process-wide and applies to later connections made through
                ' ServicePointManager.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

                ' The base URL is joined to "services.aspx" directly, so it needs a trailing
                ' separator.
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
                request.Method = "POST"
                request.ContentType = "application/octet-stream"
                request.ContentLength = reqData.Length
                ' The timeout is given in seconds, so 30 becomes 30000 ms. Zero or a negative
                ' value keeps the WebRequest default.
                If requestTimeout > 0 Then request.Timeout = requestTimeout * 1000

                Dim requestStream As IO.Stream = request.GetRequestStream()
                requestStream.Write(reqData, 0, reqData.Length)
                requestStream.Flush()
                requestStream.Close()

                ' Taken before the response is read; this becomes the stored sync timestamp.
                Dim dateResponse As Date = Now

                Dim responseSync As Byte() = Nothing
                Dim response As System.Net.WebResponse = Nothing
                ' A failed GetResponse, such as a timeout or an HTTP error status, is recorded
                ' here without being logged to file. responseSync then stays Nothing, so
                ' No_data_received is added as well.
                Try
                    response = request.GetResponse()
                Catch ex As Exception
                    syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Exception, ex.Message))
                End Try
                If response IsNot Nothing Then
                    Dim responseStream As System.IO.Stream = response.GetResponseStream()
                    Dim binReader As System.IO.BinaryReader = New System.IO.BinaryReader(responseStream)
                    ' The byte count comes from the response's Content-Length header.
                    Dim byteLength As Integer = Convert.ToInt32(response.ContentLength)
                    responseSync = binReader.ReadBytes(byteLength)

                    binReader.Close()
                    responseStream.Close()
                    response.Close()
                End If

                If responseSync IsNot Nothing AndAlso responseSync.Length > 0 Then
                    Dim syncResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2.Structures.Sync.SyncResponse)(responseSync, True, saltKey)
                    If syncResponse Is Nothing Then
                        syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Sync_response_is_null, ""))
                    Else
                        ' When the target reports errors, its list replaces the local one and
                        ' nothing is saved or timestamped. The next run therefore asks for the
                        ' same window again.
                        If syncResponse.Errors.Count > 0 Then
                            syncResult.Errors = syncResponse.Errors
                        Else
                            Dim countUpdateErrors As Integer = 0

                            Dim countLicenseCodes As Integer = 0
                            Dim countLicenseCodesParams As Integer = 0
                            Dim countLicenseCodesPhonesIDs As Integer = 0
                            Dim countLicenseCodesLogs As Integer = 0
                            Dim countLicenseCodesPhonesIDsDeletes As Integer = 0


                            ' Runs in this order: phone-ID updates, licence codes, their params,
                            ' their phone-ID links, then deletions. Whatever the counters hold
                            ' afterwards is copied into the result. The logs counter is never
                            ' passed to any call, so it stays 0.
                            Queries.Sync.UpdatePhoneIDs(syncResponse.PhoneIdsUpdates)
                            Queries.Sync.SaveLicenseCodes(licensingUseInternRequest, syncResponse.LicenseCodes, countUpdateErrors, 0, countLicenseCodes)
                            Queries.Sync.SaveLicenseCodesParams(syncResponse.LicenseCodesParams, countUpdateErrors, 0, countLicenseCodesParams)
                            Queries.Sync.SaveLicenseCodesPhoneIDs(syncResponse.LicenseCodesPhoneIDs, countUpdateErrors, 0, countLicenseCodesPhonesIDs)
                            'LicenseCodesLogs done by target server
                            Queries.Sync.DeletePhoneIDs(syncResponse.PhoneIdsDeletes, countUpdateErrors, countLicenseCodesPhonesIDsDeletes)

                            syncResult.CountLicenseCodes = countLicenseCodes
                            syncResult.CountLicenseCodesParams = countLicenseCodesParams
                            syncResult.CountLicenseCodesPhoneIDs = countLicenseCodesPhonesIDs
                            syncResult.CountLicenseCodesLogs = countLicenseCodesLogs
                            syncResult.CountLicenseCodesPhoneIDsDeletes = countLicenseCodesPhonesIDsDeletes
                            syncResult.CountUpdateErrors = countUpdateErrors

                            'update configs serversync timestamp property
                            Dim sr As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.SyncType.PhoneLicenses)
                            If sr Is Nothing Then
                                syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Could_not_find_server_sync_type_phone_licences, ""))
                            Else
                                sr.TimeStamp = dateResponse
                                Dim success As Boolean = AutoprovLibs.v2.Config.SaveConfig(config)
                                If success Then
                                    syncResult.TimeStampUpdatedTo = dateResponse
                                Else
                                    syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Could_not_update_sync_time_stamp, ""))
                                End If
                            End If
                        End If
                    End If
                Else
                    syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.No_data_received, ""))
                End If
            Catch ex As Exception
                dbSync.Log.WriteSyncErrorLog(config, ex)
                syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Exception, ex.Message))
            End Try

            Return syncResult
        End Function

        ''' <summary>
        ''' Returns early for a missing licence, a zero length or an empty buffer. The identity and
        ''' type checks all add their errors before the decision, and the database is queried only
        ''' when none were found.
        ''' </summary>
        Public Shared Function ReceiveSyncRequest(xlicense As XLicense.Lic, inputStream As IO.Stream, contentLength As Integer) As AutoprovLibs.v2.Structures.Sync.SyncResponse
            Dim syncResponse As New AutoprovLibs.v2.Structures.Sync.SyncResponse

            Try
                If xlicense Is Nothing Then
                    syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                    Return syncResponse
                End If

                If contentLength = 0 Then
                    syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Empty_input_stream_incomming, ""))
                    Return syncResponse
                End If

                Dim buffer As Byte() = HelpersObnorelPublic.InOut.StreamToByteArray(inputStream, contentLength)
                If buffer Is Nothing OrElse buffer.Length = 0 Then
                    syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                    Return syncResponse
                End If

                Try
                    Dim syncRequest As AutoprovLibs.v2.Structures.Sync.SyncRequest
                    ' This is set before deserializing, so error responses still carry this
                    ' server's GUID.
                    syncResponse.ResponseServer = xlicense.serverGUID
                    syncRequest = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2.Structures.Sync.SyncRequest)(buffer, True, xlicense.saltKey)
                    ' The target GUID must equal this server's GUID. A primary accepts requests
                    ' only from its configured fallback. A fallback accepts any listed primary,
                    ' and this lookup ignores the primary's Enabled flag.
                    If syncRequest.TargetServer <> xlicense.serverGUID Then
                        syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Target_server_does_not_match, ""))
                    End If
                    If xlicense.serverType = HelpersAutoprov.XLicense.Enums.ServerType.Primary Then
                        If syncRequest.RequestServer <> xlicense.fallbackServerGUID Then
                            syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    ElseIf xlicense.serverType = HelpersAutoprov.XLicense.Enums.ServerType.Fallback Then
                        Dim srv As XLicense.LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = syncRequest.RequestServer)
                        If srv Is Nothing Then
                            syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    End If
                    ' Only the two Send request types are served.
                    If syncRequest.RequestType <> Enums.Sync.RequestType.SendLicensesSyncRequest And syncRequest.RequestType <> Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                        syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Wrong_request_type, ""))
                    End If

                    If syncResponse.Errors.Count = 0 Then
                        If syncRequest.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                            ' The query's response replaces the object built so far.
                            syncResponse = Queries.Sync.GetLicenses(syncRequest.TimeStamp)
                        ElseIf syncRequest.RequestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                            syncResponse = Queries.Sync.GetLicenses(syncRequest.LicenseKey)
                        End If
                    End If
                Catch ex As Exception
                    syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                End Try
            Catch ex As Exception
                dbSync.Log.WriteSyncErrorLog(Nothing, ex)
            End Try

            Return syncResponse
        End Function

        ''' <summary>
        ''' Serializes the response with the salt key and hands the bytes to ResponseBYTE as a
        ''' download named data.bin. The requester reads them back by Content-Length and
        ''' deserializes them with its own salt key.
        ''' </summary>
        Public Shared Sub StreamSyncResponse(syncResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse, saltKey As String)
            Dim fileData As Byte() = HelpersObnorelPublic.Data.SerializeObject(syncResponse, True, saltKey)
            HelpersObnorelPublic.HTTP.ResponseBYTE(fileData, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Download, Nothing)
        End Sub

    End Class

End Class
End Namespace
