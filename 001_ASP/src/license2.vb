''' <summary>Code-behind base of license2.aspx (ASP.license2_aspx): the controls that the page class builds and assigns.</summary>
Public Class license2
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The page class builds these controls and assigns them to these fields. Until then each field
    ''' is Nothing, so code that reads a control before that point gets a NullReferenceException.
    ''' </summary>
    Protected div_noscript As HtmlGenericControl
    ''' <summary>
    ''' The values of these hidden fields travel in the posted form, so the page can read them back
    ''' on postback without showing them.
    ''' </summary>
    Protected hid_SoftphoneApi As HiddenField
    Protected hid_License As HiddenField
    Protected hid_SoftphoneSession As HiddenField
    Protected hid_req_aid As HiddenField
    Protected hid_CustomerNumber As HiddenField
    Protected hid_LicenseKey As HiddenField
    Protected div_header As HtmlGenericControl
    Protected div_subheader As HtmlGenericControl
    Protected div_activationStatus As HtmlGenericControl
    Protected div_activationStatusText As HtmlGenericControl
    Protected lbl_LicenseCounter As Label
    Protected val_LicenseCounter As Label
    Protected lbl_RegisteredPhones As Label
    Protected val_RegisteredPhones As Label
    Protected lbl_AvailableSeats As Label
    Protected val_AvailableSeats As Label
    Protected tbl_licInfo As HtmlTable
    Protected lnk_showTrialLicense As HyperLink
    Protected div_subInfo As HtmlGenericControl
    Protected div_info As HtmlGenericControl
    Protected lbl_text As Label
    Protected lbl_CustomerNumber As Label
    Protected tbox_CustomerNumber As TextBox
    Protected lbl_LicenseKey As Label
    Protected tbox_LicenseKey As TextBox
    Protected img_PhoneStatus As Image
    Protected td_alertAnchor As HtmlTableCell
    Protected div_inputs As HtmlGenericControl
    Protected td_alert_image As HtmlTableCell
    Protected td_alert_message As HtmlTableCell
    Protected div_alert As HtmlGenericControl
    ''' <summary>
    ''' WithEvents lets Handles clauses bind these two buttons' click events. The other controls are
    ''' declared without it, so no Handles clause can name their events.
    ''' </summary>
    Protected WithEvents btn_register As Button
    Protected WithEvents btn_unregister As Button
    Protected div_register As HtmlGenericControl
    Protected td_btn_buy As HtmlTableCell
    Protected td_btn_terminate As HtmlTableCell
    Protected td_btn_start As HtmlTableCell
    Protected div_footer As HtmlGenericControl
    Protected form1 As HtmlForm
End Class
