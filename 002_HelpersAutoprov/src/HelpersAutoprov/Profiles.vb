' Builds autoprov profiles from a scheme table and a parameter table, and reads the profile list
' cached in the ASP.NET application state under "AppVarName_Profiles". GetProfile looks a profile
' up by scheme GUID. On a miss it requests a profile reload once through the application global
' variable setter and then looks again. GetSchemes only reads the cached list and never reloads
' it. Both readers need a current HttpContext.
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovLibs.v2.Structures

Namespace HelpersAutoprov
Public Class Profiles

    ''' <summary>
    ''' Yields one profile per scheme row, in the order of dtSchemes.Rows. A parameter type with no
    ''' active matching row is passed as an empty string. For example, a scheme that has only a
    ''' Params row gets "" for its custom params and that row's Params text for its phone params.
    ''' </summary>
    Public Shared Function GetAllProfiles(dtSchemes As DataTable, dtParams As DataTable) As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
        Dim myProfiles As New List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
        For Each rowScheme As DataRow In dtSchemes.Rows
            Dim structCustomParms As String = ""
            Dim structPhoneParms As String = ""

            ' The GUID is quoted as a string literal and the type is compared as an integer. When
            ' several active rows match, only the first row returned by Select is used.
            Dim rowsCustomParms As DataRow() = dtParams.Select(String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", rowScheme("GUID"), CInt(AutoprovConsts.ParamsTypes.EditorCustomParams)))
            Dim rowsPhoneParams As DataRow() = dtParams.Select(String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", rowScheme("GUID"), CInt(AutoprovConsts.ParamsTypes.Params)))

            If rowsCustomParms.Length > 0 Then
                structCustomParms = rowsCustomParms(0)("Params")
            End If
            If rowsPhoneParams.Length > 0 Then
                structPhoneParms = rowsPhoneParams(0)("Params")
            End If

            myProfiles.Add(New AutoprovLibs.v2.Structures.AutoprovProfile(rowScheme, structCustomParms, structPhoneParms))
        Next
        Return myProfiles
    End Function

    ''' <summary>
    ''' The loop runs at most twice. The first pass reads the cache and, on a miss, triggers a
    ''' reload and sets the flag. A second miss, or a list that is still absent, exits the loop and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetProfile(schemeGUID As String) As AutoprovLibs.v2.Structures.AutoprovProfile
        Dim reloadProfiles As Boolean = False

        While True
            Dim appState As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
            Dim lst As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = appState("AppVarName_Profiles")
            Dim selectedProfile As AutoprovLibs.v2.Structures.AutoprovProfile = Nothing
            If lst IsNot Nothing Then selectedProfile = lst.Find(Function(x) x.Scheme.GUID = schemeGUID)
            If selectedProfile IsNot Nothing Then
                Return selectedProfile
            End If

            If reloadProfiles Then
                Exit While
            Else
                Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                ' The retry can only find the profile if this call has refreshed the
                ' application-state list before it returns.
                Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles, True)
                reloadProfiles = True
            End If
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty list when no profiles are cached.
    ''' </summary>
    Public Shared Function GetSchemes() As List(Of AutoprovLibs.v2.Structures.DB.Scheme)
        Dim appState As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
        Dim lst As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = appState("AppVarName_Profiles")
        Dim lstSchemes As New List(Of AutoprovLibs.v2.Structures.DB.Scheme)
        If lst IsNot Nothing Then
            For Each profile As AutoprovLibs.v2.Structures.AutoprovProfile In lst
                lstSchemes.Add(profile.Scheme)
            Next
        End If

        Return lstSchemes
    End Function

End Class
End Namespace
