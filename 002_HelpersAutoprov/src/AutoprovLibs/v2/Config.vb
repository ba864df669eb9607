' Loads, caches and saves the application settings as XML in a fixed file, keeping the parsed
' object in ASP.NET application state under one key. GetConfig returns the cached object unless it
' is missing or a file read is forced, deserializes the file and stores the result back in that
' cache. SaveConfig serializes, writes the file and refreshes the same cache. Both use the root
' name "NinjaAutoprov", so a file written by one is readable by the other, and both need a current
' HttpContext.
Imports System.Xml
Imports HelpersObnorelPublic
Imports Log = HelpersAutoprov.Log
Imports HelpersAutoprov
Imports System.Configuration
Imports System.IO


Namespace AutoprovLibs.v2
    Public Class Config

        ''' <summary>
        ''' The path is fixed; GetConfig derives the backup file name from it by replacing
        ''' everything after its last dot.
        ''' </summary>
        Public Shared Function GetConfigFilePath() As String
            Return "C:/NinjaAutoprovAppData/config.ini"
        End Function

        ''' <summary>
        ''' Returns True only when the file is written and the cache updated; an exception in
        ''' serialization, file writing or the application-state step yields False with nothing
        ''' logged.
        ''' </summary>
        Public Shared Function SaveConfig(configObj As Structures.Config) As Boolean
            Try


                Dim xmlDoc As XmlDocument = HelpersObnorelPublic.Data.GenericToXML(configObj, "NinjaAutoprov")

                xmlDoc.Save(GetConfigFilePath())

                Dim objCurrent As System.Web.HttpContext = System.Web.HttpContext.Current
                Dim objApplication As System.Web.HttpApplicationState = objCurrent.Application

                ' Updating the cache keeps later GetConfig calls without a forced read consistent
                ' with the file just written.
                objApplication.Item("Application_Configuration") = configObj

                Return True
            Catch ex As Exception

            End Try

            Return False

        End Function

        ''' <summary>
        ''' Whatever is returned, including Nothing after a failed read, replaces the cached value.
        ''' </summary>
        Public Shared Function GetConfig(forceReadFromFile As Boolean, Optional iterationCounter As Integer = 0) As Structures.Config

            Dim objCurrent As System.Web.HttpContext = System.Web.HttpContext.Current
            Dim objApplication As System.Web.HttpApplicationState = objCurrent.Application
            Dim configObj As Structures.Config = objApplication.Item("Application_Configuration")


            Dim configFilePath As String = GetConfigFilePath()

            Dim doesNotExist As Boolean = False
            Dim createNewConfig As Boolean = False

            Dim res As Structures.Config = configObj


            ' The file is read only when nothing is cached or the caller forces it; otherwise the
            ' cached object is returned as is.
            If configObj Is Nothing Or forceReadFromFile Then
                If Not (New FileInfo(configFilePath)).Exists Then

                    ' A missing file is retried by recursion with a 200 ms pause each time: calls
                    ' with counter 0 to 9 retry, and the call at 10 gives up and keeps the cached
                    ' value, which may be Nothing, so waiting lasts about two seconds at most.
                    If iterationCounter < 10 Then
                        Dim ex0 As New System.Exception(String.Format("ForceReadFromFile: {0}", forceReadFromFile.ToString))
                        Dim ex1 As New System.Exception(String.Format("Itteration counter: {0}", iterationCounter), ex0)
                        Dim ex2 As New System.Exception(String.Format("file ""{0}"" does not exist", configFilePath), ex1)
                        Log.Global(ex2, "GetConfig() > Not New IO.FileInfo(configFilePath).Exists")

                        Threading.Thread.Sleep(200)
                        res = GetConfig(forceReadFromFile, iterationCounter + 1)
                    End If

                    ' This is set even after a successful retry, so the backup step below is
                    ' skipped for this call.
                    doesNotExist = True

                Else
                    Dim ex As Exception = Nothing
                    Dim xmlStr As String = HelpersObnorelPublic.InOut.ReadTextData(configFilePath, ex)

                    ' On a read error res keeps the cached value; on a parse failure res becomes
                    ' Nothing.
                    If ex IsNot Nothing Then
                        Log.Global(ex, "GetConfig() > HelpersObnorelPublic.InOut.ReadTextData()")

                    Else

                        res = HelpersObnorelPublic.Data.XMLtoGeneric(Of Structures.Config)(xmlStr, "NinjaAutoprov", ex)
                        If res Is Nothing Then
                            Log.Global(ex, "GetConfig() > HelpersObnorelPublic.Data.XMLtoGeneric()")

                        End If
                    End If
                End If
            End If


            If Not doesNotExist Then

                ' For example, "C:/NinjaAutoprovAppData/config.ini" becomes
                ' "C:/NinjaAutoprovAppData/config.bkp.ini".
                Dim backupConfigFile As String = configFilePath.Substring(0, configFilePath.LastIndexOf(".")) & ".bkp.ini"
                ' The backup is made only once, so it keeps the first file seen and not later
                ' versions; this step also runs when the cached object was used.
                If Not (New FileInfo(backupConfigFile)).Exists Then
                    File.Copy(configFilePath, backupConfigFile, True)
                End If
            End If


            If createNewConfig Then
                res = CreateNewDefaultConfig()
            End If

            objApplication.Item("Application_Configuration") = res

            Return res

        End Function


        Public Class GenericConverters
            Public Shared Function ConvertDbConnections(forceReadFromFile As Boolean) As System.Collections.Generic.List(Of HelpersObnorelPublic.SQL2.DB_Connection)

                Dim configuration As Structures.Config = Config.GetConfig(forceReadFromFile, 0)

                Dim res As New System.Collections.Generic.List(Of HelpersObnorelPublic.SQL2.DB_Connection)

                ' A missing configuration yields an empty list, never Nothing.
                If configuration IsNot Nothing Then

                    For Each dbConnectionObj As Structures.Config.dbConnection In configuration.dbConnections

                        res.Add(New HelpersObnorelPublic.SQL2.DB_Connection(dbConnectionObj.Index, dbConnectionObj.ID, dbConnectionObj.Type, dbConnectionObj.ConnectionString))
                    Next
                End If

                Return res
            End Function
        End Class

        ''' <summary>
        ''' Builds defaults with no database connections and one disabled phone-license sync entry,
        ''' then writes them to disk and to the cache through SaveConfig, ignoring its result.
        ''' </summary>
        Private Shared Function CreateNewDefaultConfig() As Structures.Config

            Dim phoneLicenses As New List(Of Structures.Config.ServerSync)

            phoneLicenses.Add(New Structures.Config.ServerSync With {.Enabled = False, _
                                                                    .Type = HelpersAutoprov.Enums.Sync.SyncType.PhoneLicenses, _
                                                                    .TimeStamp = Consts.Config.Sync.PhoneLicenses.TimeStamp, _
                                                                    .Description = Consts.Config.Sync.PhoneLicenses.Description, _
                                                                    .IsBgTask = False, _
                                                                    .BgTaskTimerInMinutes = Consts.Config.Sync.PhoneLicenses.BgTaskTimerInMinutes, _
                                                                    .SaveXmlResults = False, _
                                                                    .XmlResultsFolder = Consts.Config.Sync.PhoneLicenses.XmlResultsFolder})


            Dim res As New Structures.Config With _
            {
                .AppInit = False, _
                .AppCheckDB = True, _
                .dbConnections = New List(Of Structures.Config.dbConnection), _
                .AutoBackup = False, _
                .AutoBackupTimer = Consts.Config.AutoBackupTimer, _
                .PollCounterTimer = Consts.Config.PollCounterTimer, _
                .DbBackupEnabled = True, _
                .DbBackupTimer = Consts.Config.DbBackupTimer, _
                .DbBackupMaxCount = Consts.Config.DbBackupMaxCount, _
                .LogLicenseValidation = False, _
                .LogSoftwareSign = False, _
                .LogSoftwarePatchInfo = False, _
                .ServerSyncs = phoneLicenses _
            }

            SaveConfig(res)
            Return res

        End Function

    End Class
End Namespace
