Imports HelpersAutoprov
Imports AutoprovLibs.v1
Imports Enums = HelpersAutoprov.Enums

Namespace HelpersLicensing_2015

''' <summary>
''' What the licence screen's ajax handlers do for the phone of a request (RequestUrlParams):
''' activate a trial key, register the phone on a key, unregister it, start in demo mode. Each
''' answers an ActionResult; a ResponseStatus above 9000 is a success.
''' </summary>
Public Class DoAction

    ''' <summary>
    ''' The answer the page's script reads (as JSON): the status, an error text that replaces the
    ''' status's own text when not empty, and the licence key for the softphone.
    ''' </summary>
    Public Class ActionResult
        Public ResponseStatus As Integer
        Public [Error] As String = ""
        Public LicenseKey As String = ""

        Public Sub New(ByVal status As Enums.ResponseStatus, Optional ByVal key As String = "")
            ResponseStatus = status
            LicenseKey = key
        End Sub
    End Class

    ''' <summary>
    ''' The key cipher's secret of the licence screen (as its page uses it).
    ''' </summary>
    Private Const KeySecret As String = "3800400887653800"

    Private ReadOnly pTrialDays As Integer
    Private ReadOnly pAutoprov As New KeysLicense.Autoprovisioning

    ''' <summary>
    ''' trialDays: the length of a new trial key.
    ''' </summary>
    Public Sub New(ByVal trialDays As Integer)
        pTrialDays = trialDays
    End Sub

    ''' <summary>
    ''' The first missing or broken request value, in the order the page checks them (decryption,
    ''' session id, phone id, scheme, brand), or NotSet.
    ''' </summary>
    Public Shared Function CheckRequest(ByVal req As RequestUrlParams) As Enums.ResponseStatus
        If req.AESDecryptionException > "" Then Return Enums.ResponseStatus.PHONELICENSEINFO_REQUESTERROR
        If req.SessionID = "" Then Return Enums.ResponseStatus.ERROR_MISSING_PARAMETER_SESSIONID
        If req.LicID = "" Then Return Enums.ResponseStatus.KEYMISSING
        If req.scheme.GUID = "" Then Return Enums.ResponseStatus.ERROR_MISSING_PARAMETER_SCHMEPARAMSGUID
        If req.BrandID = 0 Then Return Enums.ResponseStatus.ERROR_MISSING_PARAMETER_BRAND
        Return Enums.ResponseStatus.NotSet
    End Function

    ''' <summary>
    ''' Registers the phone on its trial key of the scheme (Queries.Licensing.GetLicenseKeyString),
    ''' or on a new one: a trial key (KeysLicense.GenerateLicenseKey) of one licence for the
    ''' request's customer number, valid for the trial days from today. An expired trial key is
    ''' not renewed (License_is_expired).
    ''' </summary>
    Public Function ActivateNewTrial(ByVal req As RequestUrlParams) As ActionResult
        Dim key As String = Queries.Licensing.GetLicenseKeyString(req.scheme.GUID, req.LicID, req.LicID_Left, req.PreviousLicID, True)
        If key = "" Then
            Dim keys As New KeysLicense(pTrialDays, KeySecret, DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes), DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids), DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_export))
            key = keys.GenerateLicenseKey(False, Now, True)
            If Not pAutoprov.SaveKeyJuggler("", "", "", "", req.CuNr, "", req.scheme.GUID, req.BrandID, key, 1, AutoprovSharedLibs.Helpers.GetFactor(True, 1), False,
                                            Now, Today.AddDays(pTrialDays), True, "", "", "", "") Then
                Return New ActionResult(Enums.ResponseStatus.Could_not_save_license_into_db)
            End If
        End If
        Return Register(pAutoprov.GetJugglerKey(key, req.LicID, req.LicID_Left, req.PreviousLicID), req, Enums.RegUnregReason.Register_Auto_Trial)
    End Function

    ''' <summary>
    ''' Registers the phone on the key with the customer number given (a key not stored here is
    ''' asked for once from the partner server, dbSync). The key must belong to the customer
    ''' number and the request's scheme.
    ''' </summary>
    Public Function RegisterPhone(ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As ActionResult
        If customerNumber = "" Then Return New ActionResult(Enums.ResponseStatus.EmptyCustomerNumber)
        If JugglerLicenser.GetClearCode(licenseKey) = "" Then Return New ActionResult(Enums.ResponseStatus.EmptyLicenseKey)

        Dim jk As KeysLicense.Autoprovisioning.JugglerKey = pAutoprov.GetJugglerKey(licenseKey, req.LicID, req.LicID_Left, req.PreviousLicID)
        If jk.LicenseKey = "" Then
            Dim lic As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
            Dim synced As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = dbSync.PhoneLicensing.SyncLicenses(lic, AutoprovLibs.v2.Config.GetConfig(False, 0), 5, Enums.Sync.RequestType.SendOneLicenseSyncRequest, JugglerLicenser.GetClearCode(licenseKey))
            If synced.Count > 0 AndAlso synced(0).CountLicenseCodesPhoneIDs > 0 Then jk = pAutoprov.GetJugglerKey(licenseKey, req.LicID, req.LicID_Left, req.PreviousLicID)
        End If
        If jk.LicenseKey = "" Then Return New ActionResult(Enums.ResponseStatus.No_corresponding_license_found_into_db)
        If jk.CustomerNumber <> customerNumber Then Return New ActionResult(Enums.ResponseStatus.Customer_does_not_match)
        If jk.SchemeGUID <> req.scheme.GUID Then Return New ActionResult(Enums.ResponseStatus.Scheme_does_not_match)
        Return Register(jk, req, Enums.RegUnregReason.Register_Manual)
    End Function

    ''' <summary>
    ''' Registers the phone on a stored key: refused when the key is deleted, not active or
    ''' expired, the phone is banned, or every seat (Ceiling(LicenseCounter * Factor), as
    ''' LICID.GetPhoneStatus counts them) holds a registered phone. A phone registered already
    ''' stays so. The phone id moves from its previous id first (LICID.GetPhoneStatus).
    ''' </summary>
    Private Function Register(ByVal jk As KeysLicense.Autoprovisioning.JugglerKey, ByVal req As RequestUrlParams, ByVal reason As Enums.RegUnregReason) As ActionResult
        If jk.Deleted Then Return New ActionResult(Enums.ResponseStatus.License_has_been_deleted)
        If Not jk.IsActive Then Return New ActionResult(Enums.ResponseStatus.License_is_not_active)
        If jk.ValidUntil.Year > 1899 AndAlso jk.ValidUntil.Date < Today Then Return New ActionResult(Enums.ResponseStatus.License_is_expired)

        Dim status As Enums.PhoneStatus = LICID.GetPhoneStatus(jk, req.LicID, req.LicID_Left, req.PreviousLicID, False)
        If status = Enums.PhoneStatus.Registered Then Return New ActionResult(Enums.ResponseStatus.Phone_already_registered, jk.LicenseKey)
        If status = Enums.PhoneStatus.Banned Then Return New ActionResult(Enums.ResponseStatus.Phone_banned)
        If jk.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.Registered).Count >= Math.Ceiling(jk.LicenseCounter * jk.Factor) Then
            Return New ActionResult(Enums.ResponseStatus.Max_number_of_licenses_reached)
        End If
        If Not pAutoprov.RegPhone(jk, req.LicID) Then Return New ActionResult(Enums.ResponseStatus.Could_not_save_license_into_db)

        Queries.Queries2.NinjaLicensing.AddLicenseLog(jk.LicenseKey, req.LicID, req.SoftwareVersion, Enums.PhoneStatus.Registered, reason)
        Return New ActionResult(If(status = Enums.PhoneStatus.Unregistered, Enums.ResponseStatus.Phone_reregisteration_succeeded, Enums.ResponseStatus.Phone_new_registeration_succeeded), jk.LicenseKey)
    End Function

    ''' <summary>
    ''' Unregisters the phone from the key with the customer number given (empty for a trial key
    ''' requested without one; Queries2.NinjaLicensing.UnregisterPhone). The answer's key is empty:
    ''' the phone has no licence then.
    ''' </summary>
    Public Function UnregisterPhone(ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As ActionResult
        If JugglerLicenser.GetClearCode(licenseKey) = "" Then Return New ActionResult(Enums.ResponseStatus.EmptyLicenseKey)

        Dim jk As KeysLicense.Autoprovisioning.JugglerKey = pAutoprov.GetJugglerKey(licenseKey, req.LicID, req.LicID_Left, req.PreviousLicID)
        If jk.LicenseKey = "" Then Return New ActionResult(Enums.ResponseStatus.No_corresponding_license_found_into_db)
        If If(jk.CustomerNumber, "") <> customerNumber Then Return New ActionResult(Enums.ResponseStatus.Customer_does_not_match)

        Dim status As Enums.PhoneStatus = LICID.GetPhoneStatus(jk, req.LicID, req.LicID_Left, req.PreviousLicID, False)
        If status = Enums.PhoneStatus.NotSet Then Return New ActionResult(Enums.ResponseStatus.Phone_license_combination_not_found)
        If status = Enums.PhoneStatus.Banned Then Return New ActionResult(Enums.ResponseStatus.Phone_banned)
        If status = Enums.PhoneStatus.Unregistered Then Return New ActionResult(Enums.ResponseStatus.Phone_already_deregistered)
        If Not Queries.Queries2.NinjaLicensing.UnregisterPhone(jk.LicenseKey, req.LicID, req.LicID_Left) Then
            Return New ActionResult(Enums.ResponseStatus.Phone_license_combination_not_found)
        End If

        Queries.Queries2.NinjaLicensing.AddLicenseLog(jk.LicenseKey, req.LicID, req.SoftwareVersion, Enums.PhoneStatus.Unregistered, Enums.RegUnregReason.Unregister_Manual)
        Return New ActionResult(Enums.ResponseStatus.Phone_deregisteration_succeeded)
    End Function

    ''' <summary>
    ''' Demo mode needs no key: the softphone runs as a demo with an empty licence key.
    ''' </summary>
    Public Function StartDemo(ByVal req As RequestUrlParams) As ActionResult
        Return New ActionResult(Enums.ResponseStatus.Phone_set_to_demo_mode)
    End Function

End Class

End Namespace
