' Keeps shared objects in ASP.NET application state under fixed string keys and builds them on
' demand. SetApplicationGlobalVariable creates or rebuilds a value while it holds the application
' lock. GetApplicationGlobalVariable reads a value and, when the key is empty, either hands off to
' that method or builds the object directly. The nested v2 class coordinates reloads through the
' saved config: ReloadAutoprovApplicationData stamps an interaction with the current time, and
' v2.SetApplicationGlobalVariable compares that stamp with a companion "_TimeStamp" key to decide
' whether to rebuild. Every method reads HttpContext.Current, so each must run inside a request.
Imports System.DirectoryServices
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.Mail
Imports AutoprovLibs.v2
Imports AutoprovSharedLibs.Enums
Imports HelpersObnorelPublic
Imports System.Collections.Generic

Namespace HelpersAutoprov
Public Class Application

    ''' <summary>
    ''' Rebuilds the connection list when the cache is empty or forceReset is True, and passes
    ''' forceReset on to the converter. The list is built before the lock is taken, so the lock
    ''' covers only the store, and any exception leaves the previous value in place.
    ''' </summary>
    Public Shared Sub SetDbConnectionsII(ByVal forceReset As Boolean)
        Try
            Dim curApp As HttpApplicationState = HttpContext.Current.Application

            If curApp("AppDbConnections") Is Nothing Or forceReset Then
                Dim AppDbConnections As List(Of SQL2.DB_Connection) = AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(forceReset)
                curApp.Lock()
                curApp.Set("AppDbConnections", AppDbConnections)
                curApp.UnLock()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached value. When the value is missing, the names listed here get a freshly
    ''' built object (the three lists are stored first and returned as stored), and other names
    ''' return Nothing.
    ''' </summary>
    Public Shared Function GetApplicationGlobalVariable(ByVal varName As String) As Object
        ' Read without taking the lock, so a value stored by another request is returned as soon
        ' as it is set.
        Dim result As Object = HttpContext.Current.Application(varName)

        If result Is Nothing Then

            Select Case varName

                Case "Application_NinjaToolsHelper"
                    result = New NinjaTools.NinjaComTools()

                Case "AppVarName_License"
                    ' Fills the tools helper first, but only if it is missing, since reload is
                    ' False. It then returns a new license object that this method does not store.
                    Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
                    result = New XLicense.Lic(False, True, "")

                ' While the key is empty, the three config-backed names read the current config on
                ' every call. Only SetApplicationGlobalVariable caches them.
                Case "Application_AutoBackup"
                    result = AutoprovLibs.v2.Config.GetConfig(False, 0).AutoBackup

                Case "Application_AutoBackupTimer"
                    result = AutoprovLibs.v2.Config.GetConfig(False, 0).AutoBackupTimer

                Case "Application_PollCounterTimer"
                    result = AutoprovLibs.v2.Config.GetConfig(False, 0).PollCounterTimer

                Case "Application_HTTPIncomingRequests"
                    ' Passing reload True is harmless here because the key is already empty.
                    ' Reading back afterwards returns the stored list, so items one caller adds
                    ' are seen by every later request.
                    Application.SetApplicationGlobalVariable("Application_HTTPIncomingRequests", True)
                    result = HttpContext.Current.Application(varName)

                Case "Application_HTTPIncomingRequests_Page"
                    Application.SetApplicationGlobalVariable("Application_HTTPIncomingRequests_Page", True)
                    result = HttpContext.Current.Application(varName)

                Case "Application_TokenList"
                    Application.SetApplicationGlobalVariable("Application_TokenList", True)
                    result = HttpContext.Current.Application(varName)

            End Select
        End If

        Return result
    End Function

    ''' <summary>
    ''' With reloadValue True, the named value is rebuilt even when present. With False, it is
    ''' filled only when missing, or when the poll data fails the check below.
    ''' </summary>
    Public Shared Sub SetApplicationGlobalVariable(ByVal varName As String, ByVal reloadValue As Boolean)
        Dim curApp As HttpApplicationState = HttpContext.Current.Application

        Try

            ' Some Validation
            If varName = "AppVarName_PollData" Then
                ' Poll data counts as incomplete when it has fewer than six tables or any table
                ' has no columns. For example, a set of five tables is cleared, so the check below
                ' reloads it even with reloadValue False.
                If curApp(varName) IsNot Nothing AndAlso TypeOf curApp(varName) Is DataSet Then
                    Dim pollData As DataSet = curApp(varName)
                    If pollData.Tables.Count < 6 Then
                        curApp(varName) = Nothing
                    Else
                        For Each dt As DataTable In pollData.Tables
                            If dt.Columns.Count = 0 Then
                                curApp(varName) = Nothing
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            If reloadValue OrElse curApp(varName) Is Nothing Then
                Dim result As Object = Nothing
                ' The lock is held while the value is built, including the database queries below,
                ' so other requests that lock application state wait for the load to finish.
                curApp.Lock()
                ' A failed load must not leave application state locked: every later request would wait for it.
                Try

                Select Case varName

                    Case "Application_NinjaToolsHelper"
                        result = New NinjaTools.NinjaComTools()

                    Case "Application_HTTPIncomingRequests"
                        result = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)()

                    Case "Application_HTTPIncomingRequests_Page"
                        result = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)()

                    Case "Application_TokenList"
                        result = New List(Of AutoprovLibs.v2.Structures.Application.Token)()


                    Case "AppVarName_License"
                        result = New XLicense.Lic(False, True, "")

                    Case "AppAllowCloseDbConnection"
                        result = True

                    Case "Application_AutoBackup"
                        result = AutoprovLibs.v2.Config.GetConfig(False, 0).AutoBackup

                    Case "Application_AutoBackupTimer"
                        result = AutoprovLibs.v2.Config.GetConfig(False, 0).AutoBackupTimer

                    Case "Application_PollCounterTimer"
                        result = AutoprovLibs.v2.Config.GetConfig(False, 0).PollCounterTimer

                    ' Stores the context of the request that made this call, not a new one.
                    Case "Application_Context"
                        result = HttpContext.Current

                    Case "AppVarName_PollData"
                        result = Queries.GlobalQueries.GetPollData()

                    Case "AppVarName_BrandParamSalts"
                        result = Queries.GlobalQueries.GetBrandsParamSalts()

                    Case "AppVarName_Profiles"
                        result = Queries.GlobalQueries.GetAllProfiles()

                End Select

                ' A name with no case here leaves result as Nothing, so the key is overwritten
                ' with Nothing.
                curApp(varName) = result
                Finally
                    curApp.UnLock()
                End Try
            End If
        Catch ex As Exception
            ' Errors, including those from the loaders above, are logged with the key name and
            ' message and are not passed to the caller.
            Log.WriteLog("SetApplicationGlobalVariable", String.Format("Application({0}). Error: {1}", varName, ex.Message))
        End Try
    End Sub


    Public Class v2
        ''' <summary>
        ''' Returns the stored timestamp for a key, or the 1899 sentinel when none exists. A missing
        ''' or non-Date value is replaced by the sentinel in state, so later reads find a Date.
        ''' </summary>
        Private Shared Function GetAppVarNameTimeStamp(ByVal varName As String) As Date
            Dim curDateResult As New Date(1899, 12, 31)
            Dim curApp As HttpApplicationState = HttpContext.Current.Application
            Try
                If curApp(varName) Is Nothing Then
                    curApp(varName) = curDateResult
                Else
                    If TypeOf (curApp(varName)) Is Date Then
                        curDateResult = curApp(varName)
                    Else
                        curApp(varName) = curDateResult
                    End If
                End If
            Catch ex As Exception
            End Try

            Return curDateResult
        End Function
        ''' <summary>
        ''' Marks the key as loaded now; it is called only after a reload in
        ''' SetApplicationGlobalVariable below.
        ''' </summary>
        Private Shared Sub SetAppVarNameTimeStamp(ByVal varName As String)
            Dim curApp As HttpApplicationState = HttpContext.Current.Application
            curApp(varName) = Date.Now
        End Sub

        ''' <summary>
        ''' Maps the interaction type to its state key and rebuilds that value when forceReload is
        ''' set or the saved config records a newer interaction than this application last loaded.
        ''' The stamp key is the state key plus "_TimeStamp", for example
        ''' "AppVarName_Profiles_TimeStamp".
        ''' </summary>
        Public Shared Sub SetApplicationGlobalVariable(ByVal config As AutoprovLibs.v2.Structures.Config, ByVal interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType, ByVal forceReload As Boolean)
            Dim AppVarName As String = ""

            Select Case interactionType
                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadLicense
                    AppVarName = "AppVarName_License"

                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles
                    AppVarName = "AppVarName_Profiles"

                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData
                    AppVarName = "AppVarName_PollData"

                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadBrandParamSalts
                    AppVarName = "AppVarName_BrandParamSalts"

            End Select

            ' Unmapped interaction types leave the name empty, and "" > "" is False, so nothing is
            ' loaded or stamped.
            If AppVarName > "" Then
                Dim doReload As Boolean = False
                Dim AppVarNameTimeStamp As String = AppVarName & "_TimeStamp"

                If forceReload = False Then
                    Dim appDateTimeStamp As DateTime = GetAppVarNameTimeStamp(AppVarNameTimeStamp)
                    Dim configInteraction As AutoprovLibs.v2.Structures.Config.Interaction = config.Interactions.Find(Function(x) x.Type = interactionType)
                    ' With no matching interaction in config, the value reloads only if this
                    ' application has never stamped it, which the 1899 year of the sentinel shows.
                    If configInteraction Is Nothing Then
                        doReload = appDateTimeStamp.Year = 1899
                    Else
                        ' Example: a config stamp of 10:05 against a local stamp of 10:00 gives a
                        ' reload. The local stamp then becomes the current time, so the same
                        ' config does not trigger a reload again.
                        doReload = configInteraction.TimeStamp > appDateTimeStamp
                    End If
                Else
                    doReload = True
                End If

                If doReload Then
                    HelpersAutoprov.Application.SetApplicationGlobalVariable(AppVarName, True)
                    SetAppVarNameTimeStamp(AppVarNameTimeStamp)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Records in the saved config that the given service's data changed. A later
        ''' v2.SetApplicationGlobalVariable call with that config then sees a stamp newer than its
        ''' local one and reloads. Returns the SaveConfig result, or False when the service type has
        ''' no mapping.
        ''' </summary>
        Public Shared Function ReloadAutoprovApplicationData(ByVal ServiceType As AutoprovSharedLibs.Enums.Services.ServiceType) As Boolean
            Dim appConfig As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
            Dim configInteraction As AutoprovLibs.v2.Structures.Config.Interaction = Nothing
            Dim doSaveConfig As Boolean = False
            '' LOOKUP interactionType
            Dim interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.NotSet

            Select Case ServiceType
                Case AutoprovSharedLibs.Enums.Services.ServiceType.License
                    interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadLicense

                Case AutoprovSharedLibs.Enums.Services.ServiceType.Profiles
                    interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles

                Case AutoprovSharedLibs.Enums.Services.ServiceType.PollData
                    interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData

                Case AutoprovSharedLibs.Enums.Services.ServiceType.BrandParamSalts
                    interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadBrandParamSalts

            End Select

            ' Unmapped service types leave NotSet, so the config is neither changed nor saved.
            If interactionType > AutoprovLibs.v2.Structures.Config.Enums.InteractionType.NotSet Then
                configInteraction = New AutoprovLibs.v2.Structures.Config.Interaction() With {
                    .Type = interactionType,
                    .TimeStamp = Date.Now
                }
                ' Find returns only the first entry of this type, so at most one existing entry is
                ' removed before the new one is appended.
                Dim existingInteraction As AutoprovLibs.v2.Structures.Config.Interaction = appConfig.Interactions.Find(Function(x) x.Type = interactionType)
                If existingInteraction IsNot Nothing Then
                    appConfig.Interactions.Remove(existingInteraction)
                End If
                appConfig.Interactions.Add(configInteraction)
                doSaveConfig = True
            End If

            If doSaveConfig Then
                Return AutoprovLibs.v2.Config.SaveConfig(appConfig)
            End If

            Return False
        End Function

    End Class


End Class
End Namespace
