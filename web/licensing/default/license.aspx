<%@ Page Language="C#" AutoEventWireup="false" Inherits="licensing_default_license" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta http-equiv="X-UA-Compatible" content="IE=edge" />
    <title>License</title>
    <link rel="stylesheet" href="license.css" />
    <script src="../../node_modules/jquery/dist/jquery.min.js"></script>
    <script src="license.js"></script>
</head>
<body>
<form id="form1" runat="server">
    <noscript><div id="div_noscript" runat="server"></div></noscript>
    <asp:HiddenField ID="hid_SoftphoneSession" runat="server" />
    <asp:HiddenField ID="hid_SoftphoneApi" runat="server" />
    <asp:HiddenField ID="hid_License" runat="server" />
    <asp:HiddenField ID="hid_customerNumber" runat="server" />
    <asp:HiddenField ID="hid_licenseKey" runat="server" />
    <asp:HiddenField ID="hid_stillValidTrial_customerNumber" runat="server" />
    <asp:HiddenField ID="hid_stillValidTrial_licenseKey" runat="server" />
    <asp:HiddenField ID="hid_disableSoftphoneApiStart" runat="server" />

    <div id="div_overlay" runat="server"></div>
    <div id="div_dialog" runat="server">
        <div id="div_dialog_confirm_text" runat="server"></div>
        <span id="span_dialog_confirm_button_ok" runat="server" class="div_button confirm_button_ok"></span>
        <span id="span_dialog_confirm_button_cancel" runat="server" class="div_button confirm_button_cancel"></span>
    </div>

    <div id="div_wrapper" runat="server">
        <span id="span_check" runat="server" class="span_check"></span>

        <div id="div_page_start" runat="server">
            <table><tr>
                <td id="td_start_have_license" runat="server"></td>
                <td id="td_start_have_no_license" runat="server" class="td_start_have_no_license"></td>
            </tr></table>
        </div>
        <div id="div_phone_starts" runat="server"></div>

        <div id="div_page_license_trial" runat="server">
            <div id="div_page_license_trial_new" runat="server">
                <div id="div_page_license_trial_new_info" runat="server"></div>
                <div id="div_page_license_trial_new_start" runat="server" class="div_button"></div>
                <div id="div_page_license_trial_new_go_demo" runat="server" class="div_button"></div>
            </div>
            <div id="div_page_license_trial_not_expired" runat="server">
                <div id="div_page_license_trial_not_expired_info" runat="server"></div>
                <div id="div_page_license_trial_not_expired_start" runat="server" class="div_button"></div>
                <div id="div_page_license_trial_not_expired_go_demo" runat="server" class="div_button"></div>
            </div>
            <div id="div_page_license_trial_expired" runat="server">
                <div id="div_page_license_trial_expired_info" runat="server"></div>
                <div id="div_page_license_trial_expired_go_license_form" runat="server" class="div_button"></div>
                <div id="div_page_license_trial_expired_go_demo" runat="server" class="div_button"></div>
            </div>
        </div>

        <div id="div_page_license_form" runat="server">
            <div id="div_page_license_form_TfrmLicenseSplash" runat="server">
                <div id="div_page_license_form_back_button" runat="server" class="div_button"></div>
            </div>
            <div id="div_page_license_form_TfrmSettingsEditor" runat="server">
                <div id="div_page_license_form_header" runat="server"></div>
            </div>
            <div id="div_page_license_form_text" runat="server"></div>
            <div id="div_page_license_form_legend" runat="server"></div>
            <div id="div_page_license_form_summary" runat="server">
                <asp:Label ID="lbl_summary_cnt_licenseCounter" runat="server" /> <asp:Label ID="val_summary_cnt_licenseCounter" runat="server" /><br />
                <asp:Label ID="lbl_summary_cnt_registeredPhones" runat="server" /> <asp:Label ID="val_summary_cnt_registeredPhones" runat="server" /><br />
                <asp:Label ID="lbl_summary_cnt_available" runat="server" /> <asp:Label ID="val_summary_cnt_available" runat="server" />
            </div>
            <div id="div_page_license_form_summary_trial" runat="server"></div>
            <div id="div_page_license_form_summary_unregistered" runat="server"></div>
            <div id="div_page_license_form_summary_demo" runat="server"></div>
            <p><asp:Label ID="lbl_customerNumber" runat="server" /><br /><asp:TextBox ID="tbox_customerNumber" runat="server" /></p>
            <p><asp:Label ID="lbl_licenseKey" runat="server" /><br /><asp:TextBox ID="tbox_licenseKey" runat="server" /></p>
            <div id="div_page_license_form_activate" runat="server" class="div_button"></div>
            <div id="div_page_license_form_deactivate" runat="server" class="div_button"></div>
        </div>
    </div>

    <div id="div_footer" runat="server">
        <div id="div_footer_buy" runat="server" class="div_button"></div>
        <div id="div_footer_terminate" runat="server" class="div_button"></div>
    </div>
</form>
</body>
</html>
