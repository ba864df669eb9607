<%@ Page Language="C#" AutoEventWireup="false" EnableViewState="false" ClientIDMode="Static" Inherits="licensing_devWELBEVIO_license, AutoprovLicenseForm" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>License</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="hid_SoftphoneSession" runat="server" />
        <asp:HiddenField ID="hid_SoftphoneApi" runat="server" />
        <asp:HiddenField ID="hid_License" runat="server" />
        <asp:HiddenField ID="hid_customerNumber" runat="server" />
        <asp:HiddenField ID="hid_licenseKey" runat="server" />
        <asp:HiddenField ID="hid_stillValidTrial_customerNumber" runat="server" />
        <asp:HiddenField ID="hid_stillValidTrial_licenseKey" runat="server" />
        <asp:HiddenField ID="hid_disableSoftphoneApiStart" runat="server" />

        <div id="git_section_preloader" runat="server" class="git_section_preloader">
            <i class="fal fa-2x fa-spinner"></i>
            <span id="preloader_text" runat="server"></span>
        </div>

        <div id="git_section_dialog_deactivate" runat="server" class="modal">
            <div class="modal-dialog">
                <div class="modal-content">
                    <div id="div_dialog_deactivate_body" runat="server" class="modal-body"></div>
                    <div class="modal-footer">
                        <button type="button" class="btn btn-secondary" data-dismiss="modal"><asp:Literal ID="lit_dialog_deactivate_cancel" runat="server" /></button>
                        <button id="btn_dialog_deactivate" runat="server" type="button" class="btn btn-danger"><asp:Literal ID="lit_dialog_deactivate_confirm" runat="server" /></button>
                    </div>
                </div>
            </div>
        </div>

        <div id="git_TfrmLicenseSplash" runat="server" class="git_TfrmLicenseSplash">
            <div class="git_TfrmLicenseSplash_landing">
                <asp:HyperLink ID="lnk_gotoActivateLicense" runat="server" CssClass="git_link" />
                <asp:HyperLink ID="lnk_infoActivateLicense" runat="server" CssClass="git_link" />
                <asp:HyperLink ID="lnk_gotoActivateTrial" runat="server" CssClass="git_link" />
                <asp:HyperLink ID="lnk_startInDemoMode" runat="server" CssClass="git_link" />
            </div>
            <div class="git_TfrmLicenseSplash_inputs">
                <div class="git_header">
                    <a href="#" class="btn_back">&lsaquo; <asp:Literal ID="lit_back" runat="server" /></a>
                    <div id="div_header_title" runat="server" class="git_header_title"></div>
                </div>
                <div id="div_inputs" runat="server" class="div_inputs">
                    <label id="lbl_customerNumber" runat="server" for="tbox_customerNumber"></label>
                    <asp:TextBox ID="tbox_customerNumber" runat="server" CssClass="form-control" />
                    <label id="lbl_licenseKey" runat="server" for="tbox_licenseKey"></label>
                    <asp:TextBox ID="tbox_licenseKey" runat="server" CssClass="form-control" />
                    <div class="row">
                        <div id="div_activateLicense" runat="server"><input id="btn_activateLicense" runat="server" type="button" class="btn btn-primary w-100" /></div>
                        <div id="div_deactivateLicense" runat="server"><input id="btn_deactivateLicense" runat="server" type="button" class="btn btn-secondary w-100" /></div>
                    </div>
                </div>
            </div>
            <div id="git_TfrmLicenseSplash_footer" runat="server" class="git_footer row">
                <div id="div_footer_buy" runat="server" class="col-6 git_footer_item"></div>
                <div id="div_footer_terminate" runat="server" class="col-6 git_footer_item"></div>
            </div>
        </div>

        <div id="git_license_status" runat="server" class="git_box git_license_status">
            <i id="i_license_status" runat="server" class="fal fa-lg"></i>
            <asp:Label ID="lbl_license_status" runat="server" />
        </div>
        <div id="git_license_summary" runat="server" class="git_box git_license_summary row">
            <div class="col-4"><asp:Label ID="lbl_summary_cnt_licenseCounter" runat="server" /><asp:Label ID="val_summary_cnt_licenseCounter" runat="server" CssClass="val" /></div>
            <div class="col-4"><asp:Label ID="lbl_summary_cnt_registeredPhones" runat="server" /><asp:Label ID="val_summary_cnt_registeredPhones" runat="server" CssClass="val" /></div>
            <div class="col-4"><asp:Label ID="lbl_summary_cnt_available" runat="server" /><asp:Label ID="val_summary_cnt_available" runat="server" CssClass="val" /></div>
        </div>
        <div id="git_license_info" runat="server" class="git_box git_license_info">
            <i id="i_license_info" runat="server" class="fal fa-lg"></i>
            <asp:Label ID="lbl_license_info" runat="server" />
        </div>

        <div id="git_TfrmSettingsEditor" runat="server" class="git_TfrmSettingsEditor">
            <div id="div_inputs_wrapper" runat="server"></div>
        </div>

        <div id="git_check" runat="server" class="git_check">
            <div id="div_check_wrapper" runat="server" class="div_check_wrapper">
                <span id="span_check" runat="server" class="span_check"></span>
            </div>
        </div>
    </form>
</body>
</html>
