' Serves the license page shown inside the phone software. It checks the request parameters, finds
' out whether this phone holds a registered full license or a trial, and renders the matching
' status boxes, hidden fields and client script. Page_Init drives a fixed order: labels, key
' helpers and CheckQueryString run first. LoadObjects and LoadLicense run only when the parameters
' are complete, and LoadJS always runs last. LoadLicense fills the shared pPageSettings object,
' ShowDivs2 turns it into visibility, CSS classes and hidden values, and LoadJS builds click
' handlers. Those handlers send activation, deactivation, trial and demo requests by AJAX to
' separate handlers and report back through Qt web channel calls when embedded.
#Region "Imports"


Imports AutoprovConsts
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovLibs.v1
Imports HelpersAutoprov
Imports HelpersAutoprov.Enums
Imports HelpersAutoprov.XLicense
Imports HelpersLicenseForm
Imports HelpersLicensing_2015
Imports HelpersObnorelPublic
Imports HelpersTerziusPublic = HelpersObnorelPublic
Imports System.Math
Imports Log = HelpersAutoprov.Log
Imports Enums = HelpersAutoprov.Enums
#End Region

Partial Public Class licensing_devWELBEVIO_license
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Shared license object read from Application state in Page_Init; the dalmeTro redirect check
    ''' searches its list and both license syncs in LoadLicense receive it.
    ''' </summary>
    Private pXLicense As Lic
    Private pRM As System.Resources.ResourceManager
    ''' <summary>
    ''' Parsed request parameters; session, phone IDs, brand, language, scheme and key values are
    ''' read from here by every later step, including the generated script's trace and the demo
    ''' generator.
    ''' </summary>
    Private pRequest As RequestUrlParams
    ''' <summary>
    ''' Key helpers built in Page_Init only after TrialDays is known; the Autoprovisioning instance
    ''' turns a key string plus the phone's IDs into a JugglerKey whose LicenseKey is empty when
    ''' nothing usable was found.
    ''' </summary>
    Private pHelpersKeysLicense As KeysLicense
    Private pHelpersKeysLicenseAutoprovisioning As KeysLicense.Autoprovisioning

    ''' <summary>
    ''' Timeout passed to each generated AJAX call through HelpersTerziusPublic.jQuery.jQueryAjax.
    ''' </summary>
    Private Const pJS_ajax_timeout As Integer = 60
    ''' <summary>
    ''' Handler paths relative to this page; each generated call appends Request.Url.Query, so the
    ''' handler receives exactly the same encrypted parameters this page was opened with.
    ''' </summary>
    Private Const pURL_ASHX_ActivateNewTrial As String = "../handlers/license_activate_new_trial.ashx"
    Private Const pURL_ASHX_RegisterPhone As String = "../handlers/license_register_phone.ashx"
    Private Const pURL_ASHX_UnregisterPhone As String = "../handlers/license_unregister_phone.ashx"
    Private Const pURL_ASHX_GenerateDemo As String = "../handlers/license_generate_demo.ashx"
    Private Const pURL_ASHX_ResetLite As String = "../handlers/license_reset_lite.ashx"

    ''' <summary>
    ''' Per-request state shared by LoadLicense (writes it), ShowDivs2 (renders from it) and LoadJS
    ''' (reads skip_script_lnk_gotoActivateTrial), so it must be complete before LoadJS runs.
    ''' </summary>
    Private pPageSettings As New PageSettings
    Class PageSettings
        Public is_ninja As Boolean
        Public license_is_deleted As Boolean
        Public license_is_not_active As Boolean
        Public disable_td_start_have_no_license As Boolean
        Public skip_script_lnk_gotoActivateTrial As Boolean
        ''' <summary>
        ''' Set only when LoadLicense finds a stored trial string; otherwise it stays Nothing and
        ''' ShowDivs2 falls back to zero remaining time.
        ''' </summary>
        Public LicenseKey_TRIAL As KeysLicense.Autoprovisioning.JugglerKey
        Public LicenseKey_REAL As KeysLicense.Autoprovisioning.JugglerKey
        Public IsDemo As Boolean
        Public Have_REAL_LicenseKey As Boolean
        Public RealLicenseKeyIsRegistered As Boolean
        Public Have_TRIAL_LicenseKey As Boolean
        Public TrialLicenseKeyExpired As Boolean
        Public TrialLicenseKeyIsRegistered As Boolean
        ''' <summary>
        ''' Each flag permits one foreign-server sync per request; setting it before the sync is
        ''' what bounds LoadLicense's restart loop.
        ''' </summary>
        Public foreignServerLicenseInfoCollected_lic1 As Boolean
        Public foreignServerLicenseInfoCollected_lic2 As Boolean
        ''' <summary>
        ''' Trial length fed to the key helper, the demo action and the trial link text; Page_Init
        ''' keeps it at 7 or more.
        ''' </summary>
        Public TrialDays As Integer
    End Class
    ''' <summary>
    ''' Localized texts filled by LoadLabels before CheckQueryString or any render step uses them;
    ''' the pt_format* templates receive six values from ShowDivs2 or ShowDivs.
    ''' </summary>
    Private pt_handlerError As String

    Private plir_ERRORFormat As String
    Private plir_BadBrand As String
    Private plir_LicenseTooOld As String
    Private plir_ImportError As String

    Private pt_formatTrialTimeSpan As String
    Private pt_formatTrialTimeSpanNotExpired As String
    Private pt_formatTrialTimeSpanExpired As String

    Private pt_pluralDays As String
    Private pt_pluralHours As String
    Private pt_pluralMinutes As String
    Private pt_confirmDeactivation As String
    Private pt_licenseDeactivated As String
    Private pt_trialExpired As String
    Private pt_phoneStarts As String
    Private pt_phoneRestarts As String

    Private pt_trialActivationSuccess As String
    Private pt_trialReactivationSuccess As String
    Private pt_activationSuccess As String
    Private pt_deactivationSuccess As String
    Private pt_phoneSetInDemoMode As String

    Private pt_startAsDemo As String
    Private pr_startAsLite As String

    Private pt_divStartGoLite As String
    Private pt_btnGoLite As String

    Private pt_eldatro_legend As String
    Private pt_eldatro_customerNumber As String
    Private pt_eldatro_footer_buy As String

    Private pt_liteReset As String
    Private pt_liteConfirmReset As String
    Private pt_help As String

    Private pa_activation As String
    Private pa_deactivation As String
    Private pa_trialActivation As String
    Private pa_startingInDemoMode As String

    ''' <summary>
    ''' Help links appended below the status message when registration reports
    ''' Max_number_of_licenses_reached; LangCode 1031 picks this one, every other language the next.
    ''' </summary>
    Private Const pURI_help_1031 As String = "https://www.vendor-support.example/pages/extras/faqs.aspx#Telefon fordert Neuaktivierung / Info \""Maximale Lizenzanzahl erreicht (Max Numbers Of Licenses reached)\""&guid=f12ce8f0dbbb4186946e2ce6e2b99d54"
    Private Const pURI_help_1033 As String = "https://www.vendor-support.example/pages/extras/faqs.aspx#Software requires a license reactivation / Response \""Max Numbers of Licenses reached\""&guid=f12ce8f0dbbb4186946e2ce6e2b99d54"

    Private ptStatus_demo As String
    Private ptStatus_lite As String
    Private ptStatus_registered As String
    Private ptStatus_unregistered As String
    Private ptTask_reregistering As String


    ''' <summary>
    ''' CSS pairs used by the SetDiv_* helpers: the box gets green or red and its icon a check or
    ''' cross, depending on the isOK argument.
    ''' </summary>
    Private Const css_div_ok As String = "green"
    Private Const css_div_nok As String = "red"

    Private Const css_i_ok As String = "fa-check-circle"
    Private Const css_i_nok As String = "fa-times-circle"

    ''' <summary>
    ''' Runs the whole page setup in an order the code relies on: LoadLabels must precede
    ''' CheckQueryString because error texts come from pRM, and LoadLicense must precede LoadJS
    ''' because ShowDivs2 sets the flag that removes the trial activation call.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Scripts.RegisterFileHeader(Me.Page, "~/js/jquery.js", True)
        Scripts.RegisterFileHeader(Me.Page, "~/js/jquery.ak.js", True)
        Scripts.RegisterFileHeader(Me.Page, "~/licensing/devWELBEVIO/bootstrap/bootstrap.min.js", True)
        Scripts.RegisterFileHeader(Me.Page, "~/js/qwebchannel.js", True)

        Styles.RegisterStyleFile(Me.Page, "~/licensing/devWELBEVIO/bootstrap/bootstrap.css", True)
        Styles.RegisterStyleFile(Me.Page, "~/licensing/devWELBEVIO/font-awesome/font-awesome-all.css", True)
        Styles.RegisterStyleFile(Page, "~/licensing/devWELBEVIO/styles/styles.css", True)

        Try
            ' If the cast throws, the error is logged and Init ends here, so no labels, key
            ' helpers, license lookup or client script are set up for this request.
            pXLicense = DirectCast(Application("AppVarName_License"), Lic)
        Catch ex As Exception
            Log.WriteLog("license.aspx", "LIC = NOTHING" & ex.Message)
            Exit Sub
        End Try

        ' Every parameter check, lookup and log line after this reads the request through this
        ' object.
        pRequest = New RequestUrlParams(Me.Page.Request, 1033)

        'banned client: Response.StatusCode=406
        If pRequest.LicenseKey = "BA96F6858C78CCE13200" Or pRequest.LicID = "7e32dd9d-64ff-4f45-976b-75911f7d5dcc-50d2afbc98b10350d0b0817a0681452c00000000000000000000000000000000" Then
            ' A request matching either blocked value gets status 406 and an empty body;
            ' Response.End stops the page, so none of the following setup runs for it.
            Response.StatusCode = 406
            Response.Clear()
            Response.End()
        End If

        ' In VB a string compared to "" with > is True only when it is non-empty, and Nothing
        ' compares as "". A scheme found in the dalmeTro list is served by another page, with the
        ' query string forwarded unchanged.
        If pRequest.scheme.GUID > "" Then
            If pXLicense.dalmeTro.Find(Function(x) x.SchemeGUID = pRequest.scheme.GUID) IsNot Nothing Then
                ' Response.Redirect with its default arguments ends the current response, so a
                ' scheme listed in dalmeTro never reaches the license lookup here.
                Response.Redirect("../dalmetro/license.aspx" & Request.Url.Query)
            End If
        End If

        ' Math.Max sets a floor of 7 days: a scheme value of 3 or 0 gives 7, a value of 14 stays
        ' 14.
        pPageSettings.TrialDays = Math.Max(pRequest.scheme.trialDays, 7)
        LoadLabels()
        ' The session ID is encrypted with itself as the key and handed to the client in a hidden
        ' field.
        Me.hid_SoftphoneSession.Value = HelpersNinjaTools.EncryptString(pRequest.SessionID, pRequest.SessionID)

        ' Marks every response that gets this far with a custom provisioning header.
        Response.Headers.Add("melvarex_provisioning", "valid")

        'create Keys Object
        Dim pTbl_ninja_keys_license_codes As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes)
        Dim pTbl_ninja_keys_license_codes_phoneids As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes_phoneids)
        Dim pTbl_ninja_keys_license_export As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_export)
        ' The key helper receives the trial day count computed above plus the three resolved table
        ' names, so TrialDays must be set before this line.
        pHelpersKeysLicense = New KeysLicense(pPageSettings.TrialDays, "3800400887653800", pTbl_ninja_keys_license_codes, pTbl_ninja_keys_license_codes_phoneids, pTbl_ninja_keys_license_export)
        pHelpersKeysLicenseAutoprovisioning = New KeysLicense.Autoprovisioning

        ' A failed check skips LoadObjects and LoadLicense and leaves only the error overlay, but
        ' LoadJS still runs, so the shared script functions and handlers are still emitted.
        If CheckQueryString() Then
            LoadObjects()
            LoadLicense()
        End If

        LoadJS()
    End Sub

    ''' <summary>
    ''' Loads the resource manager for the request's language, then pulls each text by a key spelled
    ''' like the field it is paired with; controls passed to SetControlString take their texts from
    ''' the same manager.
    ''' </summary>
    Private Sub LoadLabels()
        pRM = Helpers.Resources.GetResourceManager(1033, pRequest.LangCode, "")

        Helpers.Resources.SetString(pRM, False, True, "ptStatus_demo", ptStatus_demo)
        Helpers.Resources.SetString(pRM, False, True, "ptStatus_lite", ptStatus_lite)
        Helpers.Resources.SetString(pRM, False, True, "ptStatus_registered", ptStatus_registered)
        Helpers.Resources.SetString(pRM, False, True, "ptStatus_unregistered", ptStatus_unregistered)

        Helpers.Resources.SetString(pRM, False, True, "pt_handlerError", pt_handlerError)

        Helpers.Resources.SetString(pRM, False, True, "plir_ERRORFormat", plir_ERRORFormat)
        Helpers.Resources.SetString(pRM, False, True, "plir_BadBrand", plir_BadBrand)
        Helpers.Resources.SetString(pRM, False, True, "plir_LicenseTooOld", plir_LicenseTooOld)
        Helpers.Resources.SetString(pRM, False, True, "plir_ImportError", plir_ImportError)

        Helpers.Resources.SetString(pRM, False, True, "pt_formatTrialTimeSpan", pt_formatTrialTimeSpan)
        Helpers.Resources.SetString(pRM, False, True, "pt_formatTrialTimeSpanNotExpired", pt_formatTrialTimeSpanNotExpired)
        Helpers.Resources.SetString(pRM, False, True, "pt_formatTrialTimeSpanExpired", pt_formatTrialTimeSpanExpired)

        Helpers.Resources.SetString(pRM, False, True, "pt_pluralDays", pt_pluralDays)
        Helpers.Resources.SetString(pRM, False, True, "pt_pluralHours", pt_pluralHours)
        Helpers.Resources.SetString(pRM, False, True, "pt_pluralMinutes", pt_pluralMinutes)
        Helpers.Resources.SetString(pRM, False, True, "pt_confirmDeactivation", pt_confirmDeactivation)
        Helpers.Resources.SetString(pRM, False, True, "pt_licenseDeactivated", pt_licenseDeactivated)
        Helpers.Resources.SetString(pRM, False, True, "pt_trialExpired", pt_trialExpired)
        Helpers.Resources.SetString(pRM, False, True, "pt_phoneStarts", pt_phoneStarts)
        Helpers.Resources.SetString(pRM, False, True, "pt_phoneRestarts", pt_phoneRestarts)
        Helpers.Resources.SetString(pRM, False, True, "pt_trialActivationSuccess", pt_trialActivationSuccess)
        Helpers.Resources.SetString(pRM, False, True, "pt_trialReactivationSuccess", pt_trialReactivationSuccess)
        Helpers.Resources.SetString(pRM, False, True, "pt_activationSuccess", pt_activationSuccess)
        Helpers.Resources.SetString(pRM, False, True, "pt_deactivationSuccess", pt_deactivationSuccess)
        Helpers.Resources.SetString(pRM, False, True, "pt_phoneSetInDemoMode", pt_phoneSetInDemoMode)

        Helpers.Resources.SetString(pRM, False, True, "pr_startAsLite", pr_startAsLite)
        Helpers.Resources.SetString(pRM, False, True, "pt_startAsDemo", pt_startAsDemo)

        Helpers.Resources.SetString(pRM, False, True, "pt_divStartGoLite", pt_divStartGoLite)
        Helpers.Resources.SetString(pRM, False, True, "pt_btnGoLite", pt_btnGoLite)

        Helpers.Resources.SetString(pRM, False, True, "pt_liteReset", pt_liteReset)
        Helpers.Resources.SetString(pRM, False, True, "pt_liteConfirmReset", pt_liteConfirmReset)

        Helpers.Resources.SetString(pRM, False, True, "ptTask_reregistering", ptTask_reregistering)
        Helpers.Resources.SetString(pRM, False, True, "pt_help", pt_help)

        Helpers.Resources.SetControlString(pRM, False, div_dialog_deactivate_body)
        Helpers.Resources.SetControlString(pRM, False, lit_dialog_deactivate_cancel)
        Helpers.Resources.SetControlString(pRM, False, lit_dialog_deactivate_confirm)

        Helpers.Resources.SetString(pRM, False, True, "pa_activation", pa_activation)
        Helpers.Resources.SetString(pRM, False, True, "pa_deactivation", pa_deactivation)
        Helpers.Resources.SetString(pRM, False, True, "pa_trialActivation", pa_trialActivation)
        Helpers.Resources.SetString(pRM, False, True, "pa_startingInDemoMode", pa_startingInDemoMode)

        Helpers.Resources.SetString(pRM, False, True, "pt_eldatro_legend", pt_eldatro_legend)
        Helpers.Resources.SetString(pRM, False, True, "pt_eldatro_customerNumber", pt_eldatro_customerNumber)
        Helpers.Resources.SetString(pRM, False, True, "pt_eldatro_footer_buy", pt_eldatro_footer_buy)

        Helpers.Resources.SetControlString(pRM, False, lnk_gotoActivateLicense)
        Helpers.Resources.SetControlString(pRM, False, lnk_infoActivateLicense)
        Helpers.Resources.SetControlString(pRM, False, lnk_startInDemoMode)
        Helpers.Resources.SetControlString(pRM, False, lnk_gotoActivateTrial)

        Helpers.Resources.SetControlString(pRM, False, div_footer_buy)
        Helpers.Resources.SetControlString(pRM, False, div_footer_terminate)

        Helpers.Resources.SetControlString(pRM, False, lit_back)
        Helpers.Resources.SetControlString(pRM, False, div_header_title)

        Helpers.Resources.SetControlString(pRM, False, lbl_customerNumber)
        Helpers.Resources.SetControlString(pRM, False, lbl_licenseKey)
        Helpers.Resources.SetControlString(pRM, False, btn_activateLicense)
        Helpers.Resources.SetControlString(pRM, False, btn_deactivateLicense)

        Helpers.Resources.SetControlString(pRM, False, lbl_summary_cnt_licenseCounter)
        Helpers.Resources.SetControlString(pRM, False, lbl_summary_cnt_registeredPhones)
        Helpers.Resources.SetControlString(pRM, False, lbl_summary_cnt_available)

        ' The localized link text is used as a format string with TrialDays as {0}, so its
        ' resource must contain at most that placeholder; ShowDivs2 later overwrites this text
        ' when the trial has expired.
        lnk_gotoActivateTrial.Text = String.Format(lnk_gotoActivateTrial.Text, pPageSettings.TrialDays)
    End Sub

    ''' <summary>
    ''' Sets the layout for the calling window and prepares inputs, footer icons and links; button
    ''' visibility set here is provisional because LoadLicense renders them again.
    ''' </summary>
    Private Sub LoadObjects()
        Dim bTrue_IsSettingsEditor As Boolean = (pRequest.Window = ParentWindow.SETTINGS_EDITOR)
        git_TfrmSettingsEditor.Visible = bTrue_IsSettingsEditor
        git_TfrmLicenseSplash.Visible = Not bTrue_IsSettingsEditor

        If bTrue_IsSettingsEditor Then
            ' Adding an existing control to another collection moves it, so the input block leaves
            ' its original place and appears inside the settings editor wrapper.
            div_inputs_wrapper.Controls.Add(div_inputs)
            ' Initial state only: ShowDivs2, which LoadLicense calls afterwards, sets both buttons
            ' again from the license result.
            DisplayActivateDeactivateButtons(True, True)
        Else
            DisplayActivateDeactivateButtons(True, False)
        End If

        ' Limits typed input to 32 characters for the customer number and 24 for the license key.
        tbox_customerNumber.MaxLength = 32
        tbox_licenseKey.MaxLength = 24

        ' AddAt(0) puts each icon before the footer's localized text, which was set in LoadLabels.
        Using i_BuyNow As New System.Web.UI.HtmlControls.HtmlGenericControl("i")
            i_BuyNow.Attributes.Add("class", "fal fa-lg fa-shopping-cart")
            div_footer_buy.Controls.AddAt(0, i_BuyNow)
        End Using

        Using i_CloseInternal As New System.Web.UI.HtmlControls.HtmlGenericControl("i")
            i_CloseInternal.Attributes.Add("class", "fal fa-lg fa-window-close")
            div_footer_terminate.Controls.AddAt(0, i_CloseInternal)
        End Using

        ' The links point to "#" so a click does not navigate; the handlers in LoadJS call
        ' preventDefault and run the AJAX work instead.
        lnk_gotoActivateLicense.NavigateUrl = "#"
        lnk_gotoActivateTrial.NavigateUrl = "#"
        lnk_startInDemoMode.NavigateUrl = "#"

        ' Placeholders copy the label texts, which LoadLabels has already localized by this point.
        tbox_customerNumber.Attributes.Add("placeholder", lbl_customerNumber.InnerText)
        tbox_licenseKey.Attributes.Add("placeholder", lbl_licenseKey.InnerText)

        ' Hidden on every request; nothing makes it visible again.
        lnk_infoActivateLicense.Visible = False
    End Sub

    ''' <summary>
    ''' Shows or hides the two buttons and sizes their columns on the 12-column grid: both visible
    ''' gives col-6 each, otherwise col-12.
    ''' </summary>
    Private Sub DisplayActivateDeactivateButtons(showActivate As Boolean, showDeactivate As Boolean)
        div_activateLicense.Visible = showActivate
        div_deactivateLicense.Visible = showDeactivate

        ' Example: (True, True) gives "col-6" for both; (True, False) gives "col-12", so the
        ' activate button fills the row.
        Dim dv_css As String = IIf(showActivate And showDeactivate, "col-6", "col-12")
        div_activateLicense.Attributes.Add("class", dv_css)
        div_deactivateLicense.Attributes.Add("class", dv_css)
    End Sub

    ''' <summary>
    ''' Checks the parameters in a fixed order and keeps only the first failure's message; on
    ''' failure it hides the page sections, pins the footer and registers a script that draws an
    ''' error overlay on load.
    ''' </summary>
    Private Function CheckQueryString() As Boolean
        'test the request parameters
        Dim bTrue_OK As Boolean = True
        Dim pt_error As String = ""
        ' A decryption failure is reported first, because the other parameters cannot be trusted
        ' to exist when decryption failed.
        If Not String.IsNullOrEmpty(pRequest.AESDecryptionException) Then
            bTrue_OK = False
            pt_error = PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.PHONELICENSEINFO_REQUESTERROR)
            pt_error &= Environment.NewLine
            pt_error &= System.Web.HttpUtility.HtmlEncode(pRequest.AESDecryptionException)
            ' The exception text is HTML-encoded first and only then gets <br> tags, so the tags
            ' are the only markup in the message.
            pt_error = Replace(pt_error, Environment.NewLine, "<br>")
        ElseIf pRequest.SessionID = "" Then
            bTrue_OK = False
            pt_error = PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.ERROR_MISSING_PARAMETER_SESSIONID)
        ElseIf pRequest.LicID = "" Then
            bTrue_OK = False
            pt_error = PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.KEYMISSING)
        ElseIf pRequest.scheme.GUID = "" Then
            bTrue_OK = False
            pt_error = PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.ERROR_MISSING_PARAMETER_SCHMEPARAMSGUID)
        ElseIf pRequest.BrandID = 0 Then
            bTrue_OK = False
            pt_error = PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.ERROR_MISSING_PARAMETER_BRAND)
        End If

        If Not bTrue_OK Then
            git_section_preloader.Visible = False
            git_TfrmLicenseSplash.Visible = False
            git_TfrmSettingsEditor.Visible = False

            ' The footer is appended to the form so it stays visible after its sections are
            ' hidden, fixed to the bottom with a z-index above the overlay.
            Me.Form.Controls.Add(git_TfrmLicenseSplash_footer)
            HTML.AddCssClass(git_TfrmLicenseSplash_footer, "fixed-bottom")
            git_TfrmLicenseSplash_footer.Style.Add("z-index", "2003")

            Dim script_errorOverlay As New System.Text.StringBuilder
            Dim CRLF As String = Environment.NewLine
            script_errorOverlay.Append(CRLF & "$(function(){")
            script_errorOverlay.Append(CRLF & "        $('<div />').addClass('error_overlay w-100 h-100 fixed-top').appendTo($('body'));")
            script_errorOverlay.Append(CRLF & "        $('<div />').addClass('error_infobox git_common_center').appendTo($('body'))")
            script_errorOverlay.Append(CRLF & "            .append( $('<i />').addClass('fal fa-2x fa-exclamation-triangle') )")
            ' JavaScriptStringEncode escapes quotes and line breaks so the message cannot end the
            ' single-quoted string it is placed in.
            script_errorOverlay.AppendFormat(CRLF & "      .append( $('<span />').html('{0}') )", System.Web.HttpUtility.JavaScriptStringEncode(pt_error))
            script_errorOverlay.Append(CRLF & "});")
            ' Registered as a script block under its own key, separate from the block LoadJS
            ' registers, so both are emitted.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "js_licensing_license_check_query_string", script_errorOverlay.ToString(), True)
        End If
        Return bTrue_OK
    End Function

    ''' <summary>
    ''' Finds the phone's license in three lookups: the key sent with the request, the stored full
    ''' license, then the stored trial. A Registered full license ends the method at once; otherwise
    ''' ShowDivs2 renders whatever trial state was found. When nothing is found, a foreign-server
    ''' sync may import data and restart the whole loop. Example: an unknown request key yields an
    ''' empty LicenseKey, status stays -1, sync reports phone IDs and the loop restarts; on the next
    ''' pass the key is found and, if Registered, the method exits.
    ''' </summary>
    Private Sub LoadLicense()
        ' CheckQueryString already rejects an empty LicID, so this only guards direct calls.
        If pRequest.LicID = "" Then Exit Sub
        Dim status As PhoneStatus


        Dim incomingParamsActivationKey As KeysLicense.Autoprovisioning.JugglerKey
        Dim possibleActiveLicense As String = ""
        Dim possibleActiveTrial As String = ""
        Dim InfoSB As New Text.StringBuilder

        ' Each sync sets its flag before running, and a restart needs a sync, so one request makes
        ' at most three passes through the loop.
        Dim restartloop As Boolean = True
        While restartloop
            restartloop = False
            ' The trace buffer restarts on every pass, so the final log holds only the last pass;
            ' key lines below are appended even when traces are off.
            InfoSB = New Text.StringBuilder
            If pRequest.EnableTraces = "1" Then
                InfoSB.AppendLine("")
                InfoSB.AppendLine("devWELBEVIO/license.aspx.vb > Page_Init()")
                InfoSB.AppendLine(Request.Url.ToString)
                InfoSB.AppendLine(vbTab & "BrandID:" & vbTab & pRequest.BrandID)
                InfoSB.AppendLine(vbTab & "CuNr:" & vbTab & pRequest.CuNr)
                InfoSB.AppendLine(vbTab & "isDemo:" & vbTab & pRequest.isDemo)
                InfoSB.AppendLine(vbTab & "LangCode:" & vbTab & pRequest.LangCode)
                InfoSB.AppendLine(vbTab & "LicenseKey:" & vbTab & pRequest.LicenseKey)
                InfoSB.AppendLine(vbTab & "LicID:" & vbTab & pRequest.LicID)
                InfoSB.AppendLine(vbTab & "LicID_Left:" & vbTab & pRequest.LicID_Left)
                InfoSB.AppendLine(vbTab & "LocalPCUsername:" & vbTab & pRequest.LocalPCUsername)
                InfoSB.AppendLine(vbTab & "OldLicID:" & vbTab & pRequest.OldLicID)
                InfoSB.AppendLine(vbTab & "OldLicID_Left:" & vbTab & pRequest.OldLicID_Left)
                InfoSB.AppendLine(vbTab & "PartnerID:" & vbTab & pRequest.PartnerID)
                InfoSB.AppendLine(vbTab & "PhoneState:" & vbTab & pRequest.PhoneState)
                InfoSB.AppendLine(vbTab & "SchemeGUID:" & vbTab & pRequest.SchemeGUID)
                InfoSB.AppendLine(vbTab & "SDKIsInDemoMode:" & vbTab & pRequest.SDKIsInDemoMode)
                InfoSB.AppendLine(vbTab & "SessionID:" & vbTab & pRequest.SessionID)
                InfoSB.AppendLine(vbTab & "SoftwareVersion:" & vbTab & pRequest.SoftwareVersion)
                InfoSB.AppendLine(vbTab & "Window:" & vbTab & pRequest.Window)
            End If

            ' -1 marks "no phone status obtained yet"; the sync conditions below test for it.
            status = -1
            ' Builds a key from the request's license key and the phone's current, left and
            ' previous IDs.
            incomingParamsActivationKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(pRequest.LicenseKey, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID)
            InfoSB.AppendLine(vbTab & "incomingParamsActivationKey:" & vbTab & incomingParamsActivationKey.LicenseKey)

            If Not String.IsNullOrEmpty(incomingParamsActivationKey.LicenseKey) Then
                status = LICID.GetPhoneStatus(incomingParamsActivationKey, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, False)
                InfoSB.AppendLine(vbTab & "phoneStatus:" & vbTab & status)
                ' Registered means the request's own key is registered to this phone, and the lookup
                ' ends. The log is written here because Exit Sub skips the final log call.
                If status = PhoneStatus.Registered Then
                    pPageSettings.Have_REAL_LicenseKey = True
                    pPageSettings.RealLicenseKeyIsRegistered = True
                    pPageSettings.LicenseKey_REAL = incomingParamsActivationKey
                    ShowDivs2()
                    Log.LicenseSDK(InfoSB.ToString)
                    Exit Sub
                End If
            End If

            ' Runs the first sync only when the request key produced no status, both key and LicID
            ' are present, and this sync has not run in this request.
            If status = -1 AndAlso (Not String.IsNullOrEmpty(pRequest.LicenseKey) And Not String.IsNullOrEmpty(pRequest.LicID)) AndAlso Not pPageSettings.foreignServerLicenseInfoCollected_lic1 Then
                pPageSettings.foreignServerLicenseInfoCollected_lic1 = True
                Dim cfg As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                Dim knownPhoneDays As Integer = 5
                InfoSB.AppendLine(vbTab & "Starting sync")
                Dim reslist As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = dbSync.PhoneLicensing.SyncLicenses(pXLicense, cfg, knownPhoneDays, Enums.Sync.RequestType.SendOneLicenseSyncRequest, pRequest.LicenseKey)
                InfoSB.AppendLine(vbTab & "Sync results:" & vbTab & reslist.Count)
                ' A restart happens only when the first result reports at least one phone ID; an
                ' empty result list leaves the loop running to the stored-license lookup.
                If reslist.Count > 0 AndAlso reslist(0).CountLicenseCodesPhoneIDs > 0 Then
                    restartloop = True
                    Continue While
                End If
            End If

            ' Looks up a stored full license string for this scheme and phone; the trial lookup
            ' below passes True as the last argument instead of False.
            possibleActiveLicense = Queries.Licensing.GetLicenseKeyString(pRequest.scheme.GUID, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, False)

            If Not pPageSettings.Have_REAL_LicenseKey And Not pPageSettings.RealLicenseKeyIsRegistered Then
                InfoSB.AppendLine(vbTab & "possibleActiveLicense:" & vbTab & possibleActiveLicense)
                If Not String.IsNullOrEmpty(possibleActiveLicense) Then
                    Dim possiblyActiveLicenseKey As KeysLicense.Autoprovisioning.JugglerKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(possibleActiveLicense, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID)
                    If Not String.IsNullOrEmpty(possiblyActiveLicenseKey.LicenseKey) Then
                        status = LICID.GetPhoneStatus(possiblyActiveLicenseKey, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, False)
                        InfoSB.AppendLine(vbTab & "phoneStatus:" & vbTab & status)
                        If status = PhoneStatus.Registered Then
                            pPageSettings.Have_REAL_LicenseKey = True
                            pPageSettings.RealLicenseKeyIsRegistered = True
                            pPageSettings.LicenseKey_REAL = possiblyActiveLicenseKey
                            ShowDivs2()
                            Log.LicenseSDK(InfoSB.ToString)
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If Not pPageSettings.Have_REAL_LicenseKey And Not pPageSettings.RealLicenseKeyIsRegistered Then
                ' Runs only while no registered full license has been found; this is the stored
                ' trial string for the same scheme and phone.
                possibleActiveTrial = Queries.Licensing.GetLicenseKeyString(pRequest.scheme.GUID, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, True)
                InfoSB.AppendLine(vbTab & "possibleActiveTrial:" & vbTab & possibleActiveTrial)
                If Not String.IsNullOrEmpty(possibleActiveTrial) Then
                    pPageSettings.LicenseKey_TRIAL = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(possibleActiveTrial, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID)
                    ' A trial string counts only when it parses to a key with a non-empty
                    ' LicenseKey.
                    pPageSettings.Have_TRIAL_LicenseKey = Not String.IsNullOrEmpty(pPageSettings.LicenseKey_TRIAL.LicenseKey)
                    ' Expired is judged against the server's local clock; an expired trial is
                    ' still kept so ShowDivs2 can show how long ago it ended.
                    pPageSettings.TrialLicenseKeyExpired = pPageSettings.LicenseKey_TRIAL.ValidUntil < Now

                    InfoSB.AppendLine(vbTab & "TRIAL.ValidUntil:" & vbTab & pPageSettings.LicenseKey_TRIAL.ValidUntil)

                    ' Only an unexpired trial is asked for its phone status; an expired one is
                    ' never marked registered here.
                    If Not pPageSettings.TrialLicenseKeyExpired Then
                        status = LICID.GetPhoneStatus(pPageSettings.LicenseKey_TRIAL, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, False)
                        InfoSB.AppendLine(vbTab & "phoneStatus:" & vbTab & status)
                        If status = PhoneStatus.Registered Then
                            pPageSettings.TrialLicenseKeyIsRegistered = True
                        End If
                    End If
                End If
            End If

            ' The second sync runs only when a stored license string exists yet none of the
            ' lookups produced a phone status, and only once per request; it syncs that stored
            ' string rather than the request key.
            If status = -1 AndAlso (Not String.IsNullOrEmpty(possibleActiveLicense) And Not String.IsNullOrEmpty(pRequest.LicID)) AndAlso Not pPageSettings.foreignServerLicenseInfoCollected_lic2 Then
                pPageSettings.foreignServerLicenseInfoCollected_lic2 = True
                Dim cfg As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                Dim knownPhoneDays As Integer = 5
                InfoSB.AppendLine(vbTab & "Starting sync.")
                Dim reslist As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = dbSync.PhoneLicensing.SyncLicenses(pXLicense, cfg, knownPhoneDays, Enums.Sync.RequestType.SendOneLicenseSyncRequest, possibleActiveLicense)
                InfoSB.AppendLine(vbTab & "Sync results:" & vbTab & reslist.Count)
                If reslist.Count > 0 AndAlso reslist(0).CountLicenseCodesPhoneIDs > 0 Then
                    restartloop = True
                    Continue While
                End If
            End If

            ' Reached when no sync asked for a restart.
            Exit While
        End While
        ' No registered full license was found, so the rendering depends on the trial flags set
        ' above.
        ShowDivs2()
        Log.LicenseSDK(InfoSB.ToString)
    End Sub

    ''' <summary>
    ''' Builds a demo license on the server and hands it to the phone software through hidden
    ''' fields, also disabling the software API start.
    ''' </summary>
    Private Sub SetSoftphoneAPI_Demo(customerNumber As String, licenseKey As String)
        Dim action As New HelpersLicensing_2015.DoAction(pPageSettings.TrialDays)
        Dim ExitCode As Enums.ResponseStatus = 0
        Dim pLicense() As Byte = Nothing
        Dim GenerateDemoAPR_ErrorMessage As String = ""

        ' Brands 12 and 652 get the fixed zero customer number and key instead of the values
        ' passed in.
        If pRequest.BrandID = 12 Or pRequest.BrandID = 652 Then
            customerNumber = "00000000"
            licenseKey = "00000000000000000000"
        End If
        HelpersLicensing_2015.GenerateDemoAPR(Request.PhysicalApplicationPath, customerNumber, licenseKey, pRequest.BrandID, pRequest.scheme.GUID, pXLicense.autoprovURL, pRequest.schemeParams, pLicense, GenerateDemoAPR_ErrorMessage)
        ' The license bytes filled by GenerateDemoAPR travel to the client as Base64 without line
        ' breaks.
        Me.hid_License.Value = System.Convert.ToBase64String(pLicense, Base64FormattingOptions.None)
        Me.hid_SoftphoneApi.Value = HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.LICENSE_APPLIED_SUCCESSFULLY, True, True)
        hid_disableSoftphoneApiStart.Value = 1
    End Sub

    ''' <summary>
    ''' Asks for the phone status of a given key using this request's current, left and previous
    ''' phone IDs, the same call LoadLicense makes inline.
    ''' </summary>
    Private Function GetPhoneStatus(ByVal activationKey As KeysLicense.Autoprovisioning.JugglerKey) As Enums.PhoneStatus
        Dim status As PhoneStatus = LICID.GetPhoneStatus(activationKey, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, False)
        Return status
    End Function

    ''' <summary>
    ''' Renders the license state from pPageSettings: phone status box, trial time text, summary
    ''' box, button visibility and the hidden key fields used by deactivation and demo requests.
    ''' </summary>
    Private Sub ShowDivs2()
        Dim RegistrationExists As Boolean = pPageSettings.RealLicenseKeyIsRegistered Or pPageSettings.TrialLicenseKeyIsRegistered

        ' Default used when no trial date is known: zero days, hours and minutes, each with its
        ' plural label.
        Dim trialDaysFormatted As String() = {0, pt_pluralDays, 0, pt_pluralHours, 0, pt_pluralMinutes}

        If pPageSettings.LicenseKey_TRIAL IsNot Nothing Then

            Dim [cDate] As Date = pPageSettings.LicenseKey_TRIAL.ValidUntil

            ' Year > 1899 rejects the default Date value (year 1) and any date before 1900,
            ' keeping the zero defaults.
            If [cDate].Year > 1899 Then

                ' When ValidUntil is in the future all parts are positive; when it has passed,
                ' Days, Hours and Minutes are all zero or negative.
                Dim restDays As TimeSpan = pPageSettings.LicenseKey_TRIAL.ValidUntil.Subtract(Now)

                ' The singular case gets an empty label: exactly 1 minute gives "", 2 minutes
                ' gives the minutes label.
                Dim pluralDays As String = IIf(restDays.Days = 1, "", pt_pluralDays)
                Dim pluralHours As String = IIf(restDays.Hours = 1, "", pt_pluralHours)
                Dim pluralMinutes As String = IIf(restDays.Minutes = 1, "", pt_pluralMinutes)

                ' Negative parts are made positive, so an expired trial shows elapsed time: ended
                ' 3 days 4 hours ago gives Days 3 and Hours 4.
                Dim RemainingDays As Integer = IIf(restDays.Days < 0, 0 - restDays.Days, restDays.Days)
                Dim RemainingHours As Integer = IIf(restDays.Hours < 0, 0 - restDays.Hours, restDays.Hours)
                Dim RemainingMinutes As Integer = IIf(restDays.Minutes < 0, 0 - restDays.Minutes, restDays.Minutes)

                ' The Integer values are converted into strings for this String array;
                ' String.Format then receives the array as its arguments, so templates use
                ' {0}-{5}. Example: 2 days 3 hours 1 minute left gives {2, days label, 3, hours
                ' label, 1, ""}.
                trialDaysFormatted = {RemainingDays, pluralDays, RemainingHours, pluralHours, RemainingMinutes, pluralMinutes}
            End If
        End If

        ' The demo link is hidden as soon as either a full license or a trial is registered to
        ' this phone.
        lnk_startInDemoMode.Visible = Not RegistrationExists
        git_license_info.Visible = Not pPageSettings.RealLicenseKeyIsRegistered
        git_license_summary.Visible = pPageSettings.RealLicenseKeyIsRegistered

        ' Deactivation needs a registration and is hidden in the activator window even when one
        ' exists.
        Dim showDeactivate As Boolean = RegistrationExists And (Not pRequest.Window = ParentWindow.ACTIVATOR)
        DisplayActivateDeactivateButtons(True, showDeactivate)

        ' The status box is green with the registered text when either registration exists, red
        ' with the unregistered text otherwise.
        SetDiv_phone_status(RegistrationExists, IIf(RegistrationExists, ptStatus_registered, ptStatus_unregistered))

        ' Adds spacing under the status box when neither the info box nor the summary is shown.
        If Not git_license_info.Visible And Not git_license_summary.Visible Then git_license_status.Style.Add("margin-bottom", "40px")

        If pPageSettings.IsDemo Then
            SetDiv_license_info(False, ptStatus_demo)
        End If

        ' An expired trial shows elapsed time in the info box and on the trial link, and sets the
        ' flag that makes LoadJS emit the trial link handler without its activation call.
        If pPageSettings.TrialLicenseKeyExpired Then
            SetDiv_license_info(False, String.Format(pt_formatTrialTimeSpanExpired, trialDaysFormatted))
            pPageSettings.skip_script_lnk_gotoActivateTrial = True
            lnk_gotoActivateTrial.Text = String.Format(pt_formatTrialTimeSpanExpired, trialDaysFormatted)
        Else
            ' Also runs when no trial key exists, since the expired flag is then False; the text
            ' is then built from the zero defaults.
            SetDiv_license_info((Not pPageSettings.TrialLicenseKeyExpired), String.Format(pt_formatTrialTimeSpanNotExpired, trialDaysFormatted))
        End If

        ' Fills the inputs with the trial's values, with the key formatted for display by
        ' FormatCode.
        If pPageSettings.Have_TRIAL_LicenseKey Then
            tbox_customerNumber.Text = pPageSettings.LicenseKey_TRIAL.CustomerNumber
            tbox_licenseKey.Text = HelpersLicenseForm.Formatting.FormatCode(pPageSettings.LicenseKey_TRIAL.LicenseKey)

            If pPageSettings.TrialLicenseKeyIsRegistered Then
                ' Hidden fields hold the raw values that the unregister and demo AJAX calls read;
                ' they are set only for a registered trial.
                Me.hid_customerNumber.Value = pPageSettings.LicenseKey_TRIAL.CustomerNumber
                Me.hid_licenseKey.Value = pPageSettings.LicenseKey_TRIAL.LicenseKey
            End If
        End If

        ' Runs last, so a registered full license overwrites the trial's input and hidden values.
        If pPageSettings.Have_REAL_LicenseKey And pPageSettings.RealLicenseKeyIsRegistered Then
            SetDiv_license_summary()
        End If
    End Sub

    ''' <summary>
    ''' Renders the same controls from a LicenseStatus and a PhoneStatus instead of pPageSettings,
    ''' with the same six-value time formatting as ShowDivs2.
    ''' </summary>
    Private Sub ShowDivs(ByVal licStatus As LicenseStatus, ByVal phStatus As PhoneStatus, ByVal validUntil As DateTime)
        ' An unset date becomes Now, giving a zero TimeSpan and zero values in the texts.
        If validUntil = Nothing Then validUntil = Now


        Dim restDays As TimeSpan = validUntil.Subtract(Now)

        Dim pluralDays As String = IIf(restDays.Days = 1, "", pt_pluralDays)
        Dim pluralHours As String = IIf(restDays.Hours = 1, "", pt_pluralHours)
        Dim pluralMinutes As String = IIf(restDays.Minutes = 1, "", pt_pluralMinutes)

        Dim RemainingDays As Integer = IIf(restDays.Days < 0, 0 - restDays.Days, restDays.Days)
        Dim RemainingHours As Integer = IIf(restDays.Hours < 0, 0 - restDays.Hours, restDays.Hours)
        Dim RemainingMinutes As Integer = IIf(restDays.Minutes < 0, 0 - restDays.Minutes, restDays.Minutes)

        Dim trialDaysFormatted As String() = {RemainingDays, pluralDays, RemainingHours, pluralHours, RemainingMinutes, pluralMinutes}

        lnk_startInDemoMode.Visible = False
        git_license_summary.Visible = False
        git_license_info.Visible = False
        ' The info box is green for a new or unexpired trial and red for every other status.
        Dim is_trial_relevant As Boolean = (licStatus = LicenseStatus.trial_new) Or (licStatus = LicenseStatus.trial_not_expired)
        HTML.AddCssClass(git_license_info, IIf(is_trial_relevant, css_div_ok, css_div_nok))
        ' The info box is hidden for a full license and for NotSet.
        git_license_info.Visible = Not (licStatus = LicenseStatus.full_licensed Or licStatus = LicenseStatus.NotSet)
        ' Only a registered phone gets the summary (when fully licensed), the deactivate button
        ' and the green status box.
        If phStatus = PhoneStatus.Registered Then
            git_license_summary.Visible = (licStatus = LicenseStatus.full_licensed)
            DisplayActivateDeactivateButtons(True, True)
            SetDiv_phone_status(True, ptStatus_registered)
        Else
            DisplayActivateDeactivateButtons(True, False)
            SetDiv_phone_status(False, ptStatus_unregistered)
        End If

        If Not git_license_info.Visible And Not git_license_summary.Visible Then git_license_status.Style.Add("margin-bottom", "40px")
        ' Each status gets its own info text; trial_new and full_licensed add none here.
        If licStatus = LicenseStatus.demo Then
            SetDiv_license_info(False, ptStatus_demo)
        ElseIf licStatus = LicenseStatus.trial_not_expired Then
            SetDiv_license_info(True, String.Format(pt_formatTrialTimeSpanNotExpired, trialDaysFormatted))
        ElseIf licStatus = LicenseStatus.trial_expired Then
            lnk_gotoActivateTrial.Text = String.Format(pt_formatTrialTimeSpanExpired, trialDaysFormatted)
            lnk_startInDemoMode.Visible = True
            pPageSettings.skip_script_lnk_gotoActivateTrial = True


            SetDiv_license_info(False, String.Format(pt_formatTrialTimeSpanExpired, trialDaysFormatted))
        End If
    End Sub

    ''' <summary>
    ''' Shows the status box with the given text and adds matching classes to box and icon;
    ''' AddCssClass adds rather than replaces, so each call adds one more class.
    ''' </summary>
    Private Sub SetDiv_phone_status(isOK As Boolean, text As String)
        git_license_status.Visible = True
        lbl_license_status.Text = text
        HTML.AddCssClass(git_license_status, IIf(isOK, css_div_ok, css_div_nok))
        HTML.AddCssClass(i_license_status, IIf(isOK, css_i_ok, css_i_nok))
    End Sub

    ''' <summary>
    ''' Same pattern for the info box: makes the label visible, sets its text and adds the OK or
    ''' not-OK classes.
    ''' </summary>
    Private Sub SetDiv_license_info(isOK As Boolean, text As String)
        lbl_license_info.Visible = True
        lbl_license_info.Text = text
        HTML.AddCssClass(git_license_info, IIf(isOK, css_div_ok, css_div_nok))
        HTML.AddCssClass(i_license_info, IIf(isOK, css_i_ok, css_i_nok))
    End Sub

    ''' <summary>
    ''' Fills the summary box for the registered full license and stores its values for the
    ''' unregister call.
    ''' </summary>
    Private Sub SetDiv_license_summary()
        ' VB array bounds are inclusive, so this holds three counts: registered, unregistered and
        ' banned phone IDs.
        Dim phoneCounts(2) As Integer
        phoneCounts(0) = pPageSettings.LicenseKey_REAL.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.Registered).Count
        phoneCounts(1) = pPageSettings.LicenseKey_REAL.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.Unregistered).Count
        phoneCounts(2) = pPageSettings.LicenseKey_REAL.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.Banned).Count


        val_summary_cnt_licenseCounter.Text = pPageSettings.LicenseKey_REAL.LicenseCounterOrig
        val_summary_cnt_registeredPhones.Text = phoneCounts(0)
        ' Available = counter − registered − banned, never below 0. A counter of 5 with 3 registered and 1
        ' banned gives 1. A counter of 2 with 2 registered and 1 banned gives 0.
        val_summary_cnt_available.Text = Max(0, pPageSettings.LicenseKey_REAL.LicenseCounterOrig - phoneCounts(0) - phoneCounts(2))

        Me.hid_customerNumber.Value = pPageSettings.LicenseKey_REAL.CustomerNumber
        Me.hid_licenseKey.Value = pPageSettings.LicenseKey_REAL.LicenseKey

        tbox_customerNumber.Text = pPageSettings.LicenseKey_REAL.CustomerNumber
        ' The visible input shows the key through FormatCodeHidden while the hidden field above
        ' keeps the raw key for the unregister request.
        tbox_licenseKey.Text = HelpersLicenseForm.Formatting.FormatCodeHidden(pPageSettings.LicenseKey_REAL.LicenseKey)

    End Sub


#Region "jQueryAjax auto generated code"
    ''' <summary>
    ''' Error callback body: shows the localized handler error in the check span and relies on
    ''' enable_xhr, which LoadJS declares, plus the xhr status and text.
    ''' </summary>
    Private Function jQueryAjax_OnError() As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("$('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Complete callback body: fades in the result box and fades out the preloader after success or
    ''' error.
    ''' </summary>
    Private Function jQueryAjax_OnComplete() As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("$('#{0}').fadeIn();", git_check.ClientID)
        sb.AppendFormat("$('#{0}').fadeOut();", git_section_preloader.ClientID)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Script for the trial link: calls the new-trial handler without form data and reports the
    ''' result in the check span.
    ''' </summary>
    Private Function jQueryAjax_ActivateNewTrial() As System.Text.StringBuilder
        Dim CRLF As String = Environment.NewLine

        'Generate javascript for event jqx.ajaxSuccess (used for report of status message)
        Dim jqx_ajaxSuccess_status_report As New System.Text.StringBuilder
        jqx_ajaxSuccess_status_report.Append(CRLF & "     var check_message = 'jqx no data (new trial)', check_class = 'span_check_error';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     if (data) {")
        ' A ResponseStatus above 9000 is treated as success; otherwise a non-empty data.Error is
        ' shown, and failing that the status is looked up in the table LoadJS builds.
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "   if ((data.ResponseStatus)>{0}) {{", 9000)
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "       check_message = '{0}';", pt_trialActivationSuccess)
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_class = 'span_check_ok';")
        ' On success the returned key goes to the host through QT___SetLicenseInfo, then the
        ' embedded browser closes and the page reloads.
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___SetLicenseInfo(data.LicenseKey);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___CloseInternalBrowser(true);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else if (data.Error>'') {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             console.log('data.Error', data.Error);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = data.Error;")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             console.log('data.ResponseStatus', data.ResponseStatus);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         }")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     }")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        ' All five builders share the same timeout and the same error and complete callbacks.
        Return HelpersTerziusPublic.jQuery.jQueryAjax(pURL_ASHX_ActivateNewTrial & Request.Url.Query, pJS_ajax_timeout, "", jqx_ajaxSuccess_status_report.ToString, jQueryAjax_OnError(), jQueryAjax_OnComplete())
    End Function

    ''' <summary>
    ''' Script for the register call; True reads customer number and key from the hidden
    ''' still-valid-trial fields and uses the reactivation message, False reads the visible text
    ''' boxes.
    ''' </summary>
    Private Function jQueryAjax_RegisterPhone(stillValidTrial As Boolean) As System.Text.StringBuilder

        ' Only client IDs are chosen here; the values are read in the browser when the call runs.
        Dim customerNumber As String = IIf(stillValidTrial, hid_stillValidTrial_customerNumber.ClientID, tbox_customerNumber.ClientID)
        Dim licenseKey As String = IIf(stillValidTrial, hid_stillValidTrial_licenseKey.ClientID, tbox_licenseKey.ClientID)

        Dim success_message As String = IIf(stillValidTrial, pt_trialReactivationSuccess, pt_activationSuccess)

        Dim CRLF As String = Environment.NewLine

        ' Posts both values as a JSON string in form_data, read with jQuery .val() at click time.
        Dim formData As String = String.Format("'form_data': JSON.stringify({{ CustomerNumber:$('#{0}').val(), LicenseKey:$('#{1}').val() }})", customerNumber, licenseKey)

        'Generate javascript for event jqx.ajaxSuccess (used for report of status message)
        Dim jqx_ajaxSuccess_status_report As New System.Text.StringBuilder
        jqx_ajaxSuccess_status_report.Append(CRLF & "     var check_message = 'jqx no data (register phone)', check_class = 'span_check_error';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     if (data) {")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "   if ((data.ResponseStatus)>{0}) {{", 9000)
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "       check_message = '{0}';", success_message)
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_class = 'span_check_ok';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___SetLicenseInfo(data.LicenseKey);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___CloseInternalBrowser(true);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else if (data.Error>'') {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = data.Error;")
        ' When the failure is the license limit, a help link is appended under the error text.
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "       if ((data.ResponseStatus)=={0}) {{", CInt(Enums.ResponseStatus.Max_number_of_licenses_reached))
        jqx_ajaxSuccess_status_report.Append(CRLF & "                 $('.div_check_wrapper').append(")
        ' The link language follows LangCode: 1031 picks the first help URI, every other code the
        ' second.
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "               $('<a/>').addClass('help').html('{0}').attr('href', '{1}').attr('target', '_blank')", pt_help, IIf(pRequest.LangCode = 1031, pURI_help_1031, pURI_help_1033))
        jqx_ajaxSuccess_status_report.Append(CRLF & "                 );")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             }")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         }")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     }")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        Return HelpersTerziusPublic.jQuery.jQueryAjax(pURL_ASHX_RegisterPhone & Request.Url.Query, pJS_ajax_timeout, formData, jqx_ajaxSuccess_status_report.ToString, jQueryAjax_OnError(), jQueryAjax_OnComplete())
    End Function

    ''' <summary>
    ''' Script for deactivation: posts the hidden customer number and key set by ShowDivs2 or
    ''' SetDiv_license_summary to the unregister handler; if neither set them, empty values are
    ''' sent.
    ''' </summary>
    Private Function jQueryAjax_UnregisterPhone() As System.Text.StringBuilder

        Dim CRLF As String = Environment.NewLine

        'Generates javascript to select the data for a specific server record
        Dim formData As String = String.Format("'form_data': JSON.stringify({{ CustomerNumber:$('#{0}').val(), LicenseKey:$('#{1}').val() }})", hid_customerNumber.ClientID, hid_licenseKey.ClientID)

        'Generate javascript for event jqx.ajaxSuccess (used for report of status message)
        Dim jqx_ajaxSuccess_status_report As New System.Text.StringBuilder
        jqx_ajaxSuccess_status_report.Append(CRLF & "     var check_message = 'jqx no data (unregister phone)', check_class = 'span_check_error';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     if (data) {")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "   if ((data.ResponseStatus)>{0}) {{", 9000)
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "       check_message = '{0}';", pt_deactivationSuccess)
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_class = 'span_check_ok';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___SetLicenseInfo(data.LicenseKey);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___CloseInternalBrowser(true);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else if (data.Error>'') {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = data.Error;")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         }")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     }")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        Return HelpersTerziusPublic.jQuery.jQueryAjax(pURL_ASHX_UnregisterPhone & Request.Url.Query, pJS_ajax_timeout, formData, jqx_ajaxSuccess_status_report.ToString, jQueryAjax_OnError(), jQueryAjax_OnComplete())
    End Function

    ''' <summary>
    ''' Script for the register handler without form data; on success it shows the activation
    ''' message but makes no host calls, so the browser stays open.
    ''' </summary>
    Private Function jQueryAjax_ReRegisterPhone() As System.Text.StringBuilder
        Dim CRLF As String = Environment.NewLine

        'Generate javascript for event jqx.ajaxSuccess (used for report of status message)
        Dim jqx_ajaxSuccess_status_report As New System.Text.StringBuilder
        jqx_ajaxSuccess_status_report.Append(CRLF & "     var check_message = 'jqx no data (register phone)', check_class = 'span_check_error';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     if (data) {")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "   if ((data.ResponseStatus)>{0}) {{", 9000)
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "       check_message = '{0}';", pt_activationSuccess)
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_class = 'span_check_ok';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else if (data.Error>'') {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = data.Error;")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         }")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     }")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        Return HelpersTerziusPublic.jQuery.jQueryAjax(pURL_ASHX_RegisterPhone & Request.Url.Query, pJS_ajax_timeout, "", jqx_ajaxSuccess_status_report.ToString, jQueryAjax_OnError(), jQueryAjax_OnComplete())
    End Function
    ''' <summary>
    ''' Script for the demo link: posts the hidden values to the demo handler and, on success,
    ''' passes the key to the host and closes without reloading.
    ''' </summary>
    Private Function jQueryAjax_GenerateDemo() As System.Text.StringBuilder
        Dim CRLF As String = Environment.NewLine

        Dim formData As String = String.Format("'form_data': JSON.stringify({{ CustomerNumber:$('#{0}').val(), LicenseKey:$('#{1}').val() }})", hid_customerNumber.ClientID, hid_licenseKey.ClientID)

        'Generate javascript for event jqx.ajaxSuccess (used for report of status message)
        Dim jqx_ajaxSuccess_status_report As New System.Text.StringBuilder
        jqx_ajaxSuccess_status_report.Append(CRLF & "     var check_message = 'jqx no data (unregister phone)', check_class = 'span_check_error';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     if (data) {")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "   if ((data.ResponseStatus)>{0}) {{", 9000)
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "       check_message = '{0}';", pt_phoneSetInDemoMode)
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_class = 'span_check_ok';")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___SetLicenseInfo(data.LicenseKey);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             QT___CloseInternalBrowser(false);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else if (data.Error>'') {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = data.Error;")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         } else {")
        jqx_ajaxSuccess_status_report.Append(CRLF & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqx_ajaxSuccess_status_report.Append(CRLF & "         }")
        jqx_ajaxSuccess_status_report.Append(CRLF & "     }")
        jqx_ajaxSuccess_status_report.AppendFormat(CRLF & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        Return HelpersTerziusPublic.jQuery.jQueryAjax(pURL_ASHX_GenerateDemo & Request.Url.Query, pJS_ajax_timeout, formData, jqx_ajaxSuccess_status_report.ToString, jQueryAjax_OnError(), jQueryAjax_OnComplete())
    End Function

#End Region
    ''' <summary>
    ''' Builds and registers the page's main script: Qt channel setup, the status description table,
    ''' helper functions and all click handlers. It uses control client IDs, localized texts and the
    ''' trial skip flag, so it must run after LoadLabels and LoadLicense.
    ''' </summary>
    Private Sub LoadJS()
        Dim script_vars_js As New System.Text.StringBuilder
        Dim CRLF As String = Environment.NewLine
        ' The web shop address comes from the scheme parameters; when it is empty, no buy handler
        ' is emitted.
        Dim webShopURI As String = PhoneParams.GetAprParamValue(pRequest.schemeParams, "\CompilerValue\WebShopURL")
        ' Inside the embedded host, the Qt channel is opened, stored as window.qtChannel and asked
        ' to fix the window at 620 by 420; in an ordinary browser this block does nothing.
        script_vars_js.AppendLine("if (typeof qt != 'undefined') {")
        script_vars_js.AppendLine("     if (typeof qt.webChannelTransport != 'undefined') {")
        script_vars_js.AppendLine("         new QWebChannel(qt.webChannelTransport, function(channel){")
        script_vars_js.AppendLine("             var webobj = channel.objects.webobj;")
        script_vars_js.AppendLine("             window.qtChannel = webobj;")
        script_vars_js.AppendFormat("           qtChannel.jsSetFixedSize({0}, {1});", 620, 420)
        script_vars_js.AppendLine("")
        script_vars_js.AppendLine("       });")
        script_vars_js.AppendLine("   }")
        script_vars_js.AppendLine("}")
        script_vars_js.AppendLine(" var enumResponseStatus = [];")
        ' Emits one entry per ResponseStatus value with its localized description, which
        ' getResponseStatusString searches when a handler returns a status without an error text.
        For Each value As Integer In [Enum].GetValues(GetType(Enums.ResponseStatus))
            script_vars_js.AppendFormat("   enumResponseStatus.push( {{ index:{0}, desc:'{1}' }} );", value, HelpersLicensing_2015.PageTools.GetEnumDescription(pRM, value))
            script_vars_js.AppendLine()
        Next

        ' enable_xhr is emitted as lowercase true so it is valid script for the error callback.
        script_vars_js.AppendFormat(CRLF & "  var enable_xhr = {0};", Boolean.TrueString.ToLower) : script_vars_js.AppendLine()
        script_vars_js.AppendLine()

        ' Both host helpers check for qt, so the page also works in an ordinary browser; the close
        ' helper waits 500 ms and reloads only when asked.
        script_vars_js.AppendLine(" function QT___CloseInternalBrowser(doRaloadPage) {")
        script_vars_js.AppendLine("     window.setTimeout(function() {")
        script_vars_js.AppendLine("         if (typeof qt != 'undefined') qtChannel.jsCloseInternalBrowser();")
        script_vars_js.AppendLine("         if (doRaloadPage) window.location.reload();")
        script_vars_js.AppendLine("     }, 500)")
        script_vars_js.AppendLine(" }")
        script_vars_js.AppendLine(" function QT___SetLicenseInfo(licenseData) {")
        script_vars_js.AppendLine("     if (typeof qt != 'undefined') {")
        script_vars_js.AppendLine("         qtChannel.jsSetLicInfo(licenseData);")
        script_vars_js.AppendLine("     } else {")
        script_vars_js.AppendLine("         console.log('QT-Response', licenseData)")
        script_vars_js.AppendLine("     }")
        script_vars_js.AppendLine(" }")
        ' Returns the first matching description, or a fallback text naming the index when the
        ' table has no entry.
        script_vars_js.AppendLine(" function getResponseStatusString(index){")
        script_vars_js.AppendLine("     var result = $.grep(enumResponseStatus, function(e){ return e.index == index });")
        script_vars_js.AppendLine("     if (result.length == 0) return 'No description found for ResponseStatus index ' + index;")
        script_vars_js.AppendLine("     else return result[0].desc;")
        script_vars_js.AppendLine(" }")

        script_vars_js.AppendLine("function clear_span_check(){")
        script_vars_js.AppendLine("     $('#span_check').removeClass().addClass('span_check').html('');")
        script_vars_js.AppendLine("     $('.git_check').hide();")
        script_vars_js.AppendLine("}")
        ' Clears the previous result before showing the preloader; with autoHide it hides again
        ' after 2000 ms, otherwise the AJAX complete callback hides it.
        script_vars_js.AppendLine(" function showPreloader(autoHide){")
        script_vars_js.AppendLine("     clear_span_check();")
        script_vars_js.AppendLine("     $preloader = $('#git_section_preloader');")
        script_vars_js.AppendLine("     $preloader.show();")
        script_vars_js.AppendLine("     if (autoHide) {")
        script_vars_js.AppendLine("         window.setTimeout(function () {")
        script_vars_js.AppendLine("             $preloader.hide();")
        script_vars_js.AppendLine("         }, 2000);")
        script_vars_js.AppendLine("     }")
        script_vars_js.AppendLine(" }")
        script_vars_js.AppendLine(" function hidePreloader() {")
        script_vars_js.AppendLine("     $('#git_section_preloader').hide();")
        script_vars_js.AppendLine("     $('#preloader_text').html('');")
        script_vars_js.AppendLine(" }")
        ' On load, html, body and form are set to 420 px high, matching the fixed window height
        ' requested from the host.
        script_vars_js.AppendLine("$(function(){")
        script_vars_js.AppendLine("     $('html, body, form').each(function(){")
        script_vars_js.AppendFormat("       $(this).height({0});", 420)
        script_vars_js.AppendLine("     });")

        ' The shop opens in the host's external browser when embedded, otherwise in a new window.
        If Not String.IsNullOrEmpty(webShopURI) Then
            script_vars_js.AppendLine("     $('#div_footer_buy').click(function(){")
            script_vars_js.AppendFormat("       let webShopURI = '{0}';", webShopURI)
            script_vars_js.AppendLine()
            script_vars_js.AppendLine("         (typeof qt != 'undefined') ? qtChannel.jsOpenExternalBrowser(webShopURI) : window.open(webShopURI);")
            script_vars_js.AppendLine("     });")
        End If

        ' The activate link and back buttons toggle between the landing and input views instead of
        ' navigating.
        script_vars_js.AppendLine("     $('#lnk_gotoActivateLicense, .btn_back').click(function (e) {")
        script_vars_js.AppendLine("         e.preventDefault();")
        script_vars_js.AppendLine("         $('.git_TfrmLicenseSplash_landing').toggle();")
        script_vars_js.AppendLine("         $('.git_TfrmLicenseSplash_inputs').toggle();")
        script_vars_js.AppendLine("     });")
        script_vars_js.AppendLine("     $('.git_check').click(function(e) {")
        script_vars_js.AppendLine("         clear_span_check();")
        script_vars_js.AppendLine("     });")
        script_vars_js.AppendLine("     $('#div_footer_terminate').click(function(){")
        script_vars_js.AppendLine("         if (typeof qt != 'undefined') qtChannel.jsTerminatePhone()")
        script_vars_js.AppendLine("     });")
        ' The demo link shows the activation text in the preloader and then runs the demo request.
        script_vars_js.AppendLine("     $('#lnk_startInDemoMode').on('click', function(e){")
        script_vars_js.AppendLine("         e.preventDefault();")
        script_vars_js.AppendFormat("       $('#{0}').html('{1}');", preloader_text.ClientID, pa_activation)
        script_vars_js.AppendLine("         showPreloader();")
        script_vars_js.Append(jQueryAjax_GenerateDemo)
        script_vars_js.AppendLine("     });")
        script_vars_js.AppendLine("     $('#lnk_gotoActivateTrial').on('click', function(e){")
        script_vars_js.AppendLine("         e.preventDefault();")
        ' With the skip flag set (expired trial), the handler only prevents navigation and sends
        ' no trial request.
        If Not pPageSettings.skip_script_lnk_gotoActivateTrial Then
            script_vars_js.AppendFormat(CRLF & "  $('#{0}').html('{1}');", preloader_text.ClientID, pa_trialActivation)
            script_vars_js.AppendLine("         showPreloader();")
            script_vars_js.Append(jQueryAjax_ActivateNewTrial)
        End If
        script_vars_js.AppendLine("     });")
        script_vars_js.AppendLine("     $('#btn_activateLicense').on('click', function(e){")
        script_vars_js.AppendLine("         e.preventDefault();")
        script_vars_js.AppendFormat(CRLF & "  $('#{0}').html('{1}');", preloader_text.ClientID, pa_activation)
        script_vars_js.AppendLine("         showPreloader();")
        script_vars_js.Append(jQueryAjax_RegisterPhone(False))
        script_vars_js.AppendLine("     });")
        ' Deactivation asks for confirmation in a modal first; the confirm button hides it and
        ' only then sends the unregister request.
        script_vars_js.AppendLine("     $('#btn_deactivateLicense').on('click', function(e){")
        script_vars_js.AppendLine("         e.preventDefault();")
        script_vars_js.AppendLine("         $('#git_section_dialog_deactivate').modal('show');")
        script_vars_js.AppendLine("     });")
        script_vars_js.AppendLine("     $('#btn_dialog_deactivate').on('click', function(e){")
        script_vars_js.AppendLine("         e.preventDefault();")
        script_vars_js.AppendLine("         $('#git_section_dialog_deactivate').modal('hide');")
        script_vars_js.AppendFormat(CRLF & "  $('#{0}').html('{1}');", preloader_text.ClientID, pa_deactivation)
        script_vars_js.AppendLine("         showPreloader();")
        script_vars_js.Append(jQueryAjax_UnregisterPhone)
        script_vars_js.AppendLine("     });")
        script_vars_js.AppendLine("});")
        ' Registered once under its own key, separate from the error overlay script, so both
        ' blocks can appear on the same page.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "js_licensing_license", script_vars_js.ToString, True)
    End Sub

    ''' <summary>
    ''' License states consumed by ShowDivs; the numeric values are fixed from 0 to 5.
    ''' </summary>
    Private Enum LicenseStatus
        NotSet = 0
        demo = 1
        trial_new = 2
        trial_not_expired = 3
        trial_expired = 4
        full_licensed = 5
    End Enum
End Class
