Partial Public Class licensing_devWELBEVIO_license

    '''<summary>
    '''hid_SoftphoneSession control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_SoftphoneSession As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_SoftphoneApi control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_SoftphoneApi As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_License control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_License As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_customerNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_customerNumber As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_licenseKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_licenseKey As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_stillValidTrial_customerNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_stillValidTrial_customerNumber As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_stillValidTrial_licenseKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_stillValidTrial_licenseKey As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_disableSoftphoneApiStart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hid_disableSoftphoneApiStart As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''preloader_text control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents preloader_text As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_section_preloader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_section_preloader As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_dialog_deactivate_body control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_dialog_deactivate_body As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lit_dialog_deactivate_cancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_dialog_deactivate_cancel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_dialog_deactivate_confirm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_dialog_deactivate_confirm As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btn_dialog_deactivate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_dialog_deactivate As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''git_section_dialog_deactivate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_section_dialog_deactivate As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnk_gotoActivateLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_gotoActivateLicense As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnk_infoActivateLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_infoActivateLicense As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnk_gotoActivateTrial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_gotoActivateTrial As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnk_startInDemoMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_startInDemoMode As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''div_header_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_header_title As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lit_back control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_back As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lbl_customerNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_customerNumber As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tbox_customerNumber control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbox_customerNumber As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lbl_licenseKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_licenseKey As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tbox_licenseKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbox_licenseKey As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_activateLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_activateLicense As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''div_activateLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_activateLicense As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btn_deactivateLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_deactivateLicense As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''div_deactivateLicense control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_deactivateLicense As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_inputs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_inputs As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_footer_buy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_footer_buy As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_footer_terminate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_footer_terminate As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_TfrmLicenseSplash_footer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_TfrmLicenseSplash_footer As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_TfrmLicenseSplash control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_TfrmLicenseSplash As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''i_license_status control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents i_license_status As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lbl_license_status control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_license_status As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''git_license_status control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_license_status As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lbl_summary_cnt_licenseCounter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_summary_cnt_licenseCounter As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''val_summary_cnt_licenseCounter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_summary_cnt_licenseCounter As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_summary_cnt_registeredPhones control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_summary_cnt_registeredPhones As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''val_summary_cnt_registeredPhones control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_summary_cnt_registeredPhones As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_summary_cnt_available control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_summary_cnt_available As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''val_summary_cnt_available control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_summary_cnt_available As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''git_license_summary control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_license_summary As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''i_license_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents i_license_info As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lbl_license_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_license_info As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''git_license_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_license_info As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_inputs_wrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_inputs_wrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_TfrmSettingsEditor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_TfrmSettingsEditor As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''span_check control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents span_check As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''div_check_wrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_check_wrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''git_check control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents git_check As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
