' Builds the softphone licensing page: during Init it reads the application license, checks the
' query parameters, works out which trial, license or demo panel fits the requesting phone, and
' emits the jQuery that drives the page and calls four ashx handlers. The methods share state
' through the page fields: pRequest and pXLicense come from Page_Init, pRM and the localized
' string fields come from LoadLabels, and the flags in pPageSettings and the hidden fields come
' from LoadLabels and LoadLicense. The order is fixed: LoadLabels before CheckQueryString, because
' the error texts need pRM, and LoadLicense before LoadJS, because the script is shaped by what
' LoadLicense decided. Results reach the host through hid_SoftphoneApi, which carries commands
' from BuildXmlSoftphoneApi, and through hid_License.
Imports Microsoft.VisualBasic
Imports System.Resources
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports HelpersAutoprov
Imports AutoprovConsts
Imports HelpersLicense
Imports HelpersLicenseForm
Imports AutoprovLibs.v1
Imports HelpersObnorelPublic
Imports Enums = HelpersAutoprov.Enums

''' <summary>
''' All server-side work runs in Page_Init; there are no postback handlers, and everything the user
''' does later goes through the client script and the ashx handlers.
''' </summary>
Public Class licensing_default_license
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Per-request flags, written in LoadLabels and LoadLicense and read in LoadJS to shape the
    ''' start buttons.
    ''' </summary>
    Public Class PageSettings
        ''' <summary>
        ''' Set in LoadLabels only for brand IDs 12 and 652; it picks pr_startAsLite over
        ''' pt_startAsDemo as the label of the injected start button.
        ''' </summary>
        Public is_ninja As Boolean
        ''' <summary>
        ''' Set when a submitted key exists but is inactive and the window is the softphone; LoadJS
        ''' then shows pt_licenseDeactivated instead of pt_trialExpired.
        ''' </summary>
        Public license_is_not_active As Boolean
        ''' <summary>
        ''' When true, LoadJS swaps td_start_have_no_license to a disabled style, adds a start
        ''' button, and makes the cell's own click handler return at once.
        ''' </summary>
        Public disable_td_start_have_no_license As Boolean
    End Class

    ''' <summary>
    ''' Chooses which of the three trial panels ShowDivs makes visible and which text it formats.
    ''' </summary>
    Private Enum DivType
        trial_new
        trial_not_expired
        trial_expired
    End Enum

    Protected WithEvents div_noscript As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Script rewrites this value to start, render, restart, activate or shut down the phone,
    ''' always with an XML string built by BuildXmlSoftphoneApi for the current session.
    ''' </summary>
    Protected WithEvents hid_SoftphoneSession As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hid_SoftphoneApi As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Holds either the Base64 demo license from SetSoftphoneAPI_Demo or the LicenseKey returned by
    ''' a handler after a successful ajax call.
    ''' </summary>
    Protected WithEvents hid_License As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' These two are filled only when the phone status is Registered; the unregister and
    ''' generate-demo calls send whatever they hold, so on other paths they send empty values.
    ''' </summary>
    Protected WithEvents hid_customerNumber As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hid_licenseKey As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Filled by LoadLicense when a trial key is still valid; LoadJS checks that both are non-empty
    ''' to decide whether the not-expired start button re-registers the phone or just starts it.
    ''' </summary>
    Protected WithEvents hid_stillValidTrial_customerNumber As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hid_stillValidTrial_licenseKey As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' SetSoftphoneAPI_Demo writes 1 here, which fnPhoneLicCheck reads as "do not call startPhone";
    ''' enableSoftphoneApiStart clears it before user-triggered ajax calls.
    ''' </summary>
    Protected WithEvents hid_disableSoftphoneApiStart As System.Web.UI.WebControls.HiddenField
    Protected WithEvents div_overlay As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_dialog_confirm_text As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents span_dialog_confirm_button_ok As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents span_dialog_confirm_button_cancel As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_dialog As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents span_check As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_footer_terminate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_footer_buy As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_footer As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents td_start_have_license As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents td_start_have_no_license As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents div_page_start As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_phone_starts As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_new_info As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_new_start As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_new_go_demo As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_new As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_not_expired_info As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_not_expired_start As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_not_expired_go_demo As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_not_expired As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_expired_info As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_expired_go_license_form As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_expired_go_demo As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial_expired As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_trial As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_back_button As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_header As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_text As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_TfrmLicenseSplash As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lbl_summary_cnt_licenseCounter As System.Web.UI.WebControls.Label
    Protected WithEvents val_summary_cnt_licenseCounter As System.Web.UI.WebControls.Label
    Protected WithEvents lbl_summary_cnt_registeredPhones As System.Web.UI.WebControls.Label
    Protected WithEvents val_summary_cnt_registeredPhones As System.Web.UI.WebControls.Label
    Protected WithEvents lbl_summary_cnt_available As System.Web.UI.WebControls.Label
    Protected WithEvents val_summary_cnt_available As System.Web.UI.WebControls.Label
    Protected WithEvents div_page_license_form_summary As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_summary_trial As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_summary_unregistered As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_summary_demo As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_legend As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_deactivate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form_TfrmSettingsEditor As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lbl_customerNumber As System.Web.UI.WebControls.Label
    Protected WithEvents tbox_customerNumber As System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_licenseKey As System.Web.UI.WebControls.Label
    Protected WithEvents tbox_licenseKey As System.Web.UI.WebControls.TextBox
    Protected WithEvents div_page_license_form_activate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_page_license_form As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_wrapper As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Read from Application state in Page_Init; every later method dereferences it without a
    ''' check.
    ''' </summary>
    Private pXLicense As XLicense.Lic
    Private pHelpersKeysLicense As AutoprovLibs.v1.KeysLicense
    Private pHelpersKeysLicenseAutoprovisioning As AutoprovLibs.v1.KeysLicense.Autoprovisioning
    Private pRequest As RequestUrlParams
    Private pRM As ResourceManager
    ''' <summary>
    ''' These paths are relative to this page's folder, and each ajax builder appends the current
    ''' query string so the handler receives the same session, LICID, scheme and brand parameters.
    ''' </summary>
    Private Const pURL_ASHX_ActivateNewTrial As String = "../handlers/license_activate_new_trial.ashx"
    Private Const pURL_ASHX_RegisterPhone As String = "../handlers/license_register_phone.ashx"
    Private Const pURL_ASHX_UnregisterPhone As String = "../handlers/license_unregister_phone.ashx"
    Private Const pURL_ASHX_GenerateDemo As String = "../handlers/license_generate_demo.ashx"
    ''' <summary>
    ''' These string fields are filled by LoadLabels and then embedded directly inside single-quoted
    ''' JavaScript literals, so a resource text containing a quote would break the generated script.
    ''' </summary>
    Private pt_handlerError As String
    Private plir_ERRORFormat, plir_BadBrand, plir_LicenseTooOld, plir_ImportError As String
    Private pt_formatTrialTimeSpan, pt_formatTrialTimeSpanNotExpired, pt_formatTrialTimeSpanExpired, pt_pluralDays, pt_pluralHours, pt_pluralMinutes, pt_confirmDeactivation, pt_licenseDeactivated As String
    Private pt_trialExpired, pt_phoneStarts, pt_phoneRestarts, pt_trialActivationSuccess, pt_trialReactivationSuccess, pt_activationSuccess, pt_deactivationSuccess, pt_startAsDemo, pr_startAsLite, pt_divStartGoLite, pt_btnGoLite As String
    Private pt_eldatro_legend, pt_eldatro_customerNumber, pt_eldatro_footer_buy As String

    ''' <summary>
    ''' Emitted as the global JavaScript variable enable_xhr and passed to AK_AjaxCheckError by the
    ''' fail callbacks.
    ''' </summary>
    Private Const pJS_enable_xhr As Boolean = True
    ''' <summary>
    ''' Passed unchanged as the timeout argument of jQuery.jQueryAjax for all four handler calls.
    ''' </summary>
    Private Const pJS_ajax_timeout As Integer = 60

    ''' <summary>
    ''' A new page instance is built per request, so these flags start out False on every load.
    ''' </summary>
    Private pPageSettings As New PageSettings

    Protected ReadOnly Property [Profile]() As System.Web.Profile.DefaultProfile
        Get
            ' Typed view of the request's profile.
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property [ApplicationInstance]() As ASP.global_asax
        Get
            ' Typed view of the running application class.
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Runs the whole page: cache headers, license load, redirect for dalmeTro schemes, KeysLicense
    ''' setup, then labels, query checks, license evaluation, partner layout and finally the script.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Disables browser and server caching so that each load re-evaluates the phone's license
        ' state instead of showing a stale panel.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetExpires(Now.AddDays(-1))
        Response.Cache.SetNoStore()
        Response.Cache.SetNoServerCaching()
        Response.Cache.SetAllowResponseInBrowserHistory(False)

        ' Added before any early return, so even a response that fails to load the license carries
        ' this header.
        Response.Headers.Add("melvarex_provisioning", "valid")
        Dim table_KeysLicense, table_KeysLicenseAPB, table_KeysLicenseAPV As String
        Dim ex As Exception

        Try
            ' A missing Application entry gives Nothing without an exception; only an entry of
            ' another type reaches the Catch, which logs and stops Init before any control is
            ' filled.
            pXLicense = CType(Application("Application_License"), XLicense.Lic)
        Catch ex
            HelpersAutoprov.Log.WriteLog("license.aspx", "LIC = NOTHING" & ex.Message)
            Return
        End Try

        ' Parses the page's query parameters; 1033 is the en-US locale ID, also used by LoadLabels
        ' when it loads the resources.
        pRequest = New RequestUrlParams(Page.Request, 1033)

        ' Schemes listed in dalmeTro are served by a separate license page.
        If pRequest.scheme.GUID > "" Then
            For Each dalmetroScheme As XLicense.LicDalmetro In pXLicense.dalmeTro
                If pRequest.scheme.GUID = dalmetroScheme.SchemeGUID Then
                    Response.Redirect("../dalmetro/license.aspx" & Request.Url.Query)
                    Return
                End If
            Next
        End If

        ' The three resolved table names, together with the trial length from the license,
        ' configure the KeysLicense helper that UnregisterTestPhones is later called on.
        table_KeysLicense = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        table_KeysLicenseAPB = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        table_KeysLicenseAPV = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        pHelpersKeysLicense = New KeysLicense(pXLicense.Licensing.TrialDays, _
            "YOUR_LICENSE_SECRET", _
            table_KeysLicense, _
            table_KeysLicenseAPB, _
            table_KeysLicenseAPV)

        pHelpersKeysLicenseAutoprovisioning = New KeysLicense.Autoprovisioning

        ' The session ID is encrypted with itself as the key and kept in a hidden field for the
        ' client side.
        hid_SoftphoneSession.Value = HelpersAutoprov.HelpersNinjaTools.EncryptString(pRequest.SessionID, pRequest.SessionID)

        ' Must precede CheckQueryString, since the error messages there are looked up through pRM,
        ' which LoadLabels creates.
        LoadLabels()
        ' With a bad query, LoadObjects, LoadLicense and SetPartnerLayout are skipped; panels keep
        ' their markup visibility and LoadJS still emits the script alongside the error overlay.
        If CheckQueryString() Then
            LoadObjects()
            LoadLicense()

            SetPartnerLayout()
        End If
        ' Runs last because it reads pPageSettings and the still-valid-trial hidden fields that
        ' LoadLicense may have set.
        LoadJS()
    End Sub

    ''' <summary>
    ''' Checks the required parameters in a fixed order and reports only the first one missing; for
    ''' example, with both session ID and LICID empty, only the empty-session message is shown.
    ''' </summary>
    Private Function CheckQueryString() As Boolean
        Dim result As Boolean = True
        Dim errMsg As String = ""

        If pRequest.SessionID = "" Then
            result = False
            errMsg = HelpersLicensing_2015.PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.Empty_session_id)
        ElseIf pRequest.LicID = "" Then
            result = False
            errMsg = HelpersLicensing_2015.PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.Empty_LICID)
        ElseIf pRequest.scheme.GUID = "" Then
            result = False
            errMsg = HelpersLicensing_2015.PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.Profile_not_found)
        ElseIf pRequest.BrandID = 0 Then
            result = False
            errMsg = HelpersLicensing_2015.PageTools.GetEnumDescription(pRM, Enums.ResponseStatus.Empty_brand_id)
        End If

        ' The error is shown purely on the client: an infobox with the message is appended to
        ' body, the main wrapper is hidden, the overlay is shown and the footer is moved above it.
        If result = False Then
            Dim sbScript As New StringBuilder
            Dim nl As String = Environment.NewLine

            sbScript.Append(nl & "$(function(){")
            sbScript.Append(nl & "        $('<div />').addClass('infobox').appendTo($('body')).append(")
            ' errMsg goes into a single-quoted JavaScript string, so the resource text must not
            ' contain a single quote.
            sbScript.AppendFormat(nl & "      $('<span />').html('{0}').addClass('span_check span_check_error infobox_content')", errMsg)
            sbScript.Append(nl & "        );")
            sbScript.AppendFormat(nl & "  $('#{0}').hide();", Me.div_wrapper.ClientID)
            sbScript.AppendFormat(nl & "  $('#{0}').show();", Me.div_overlay.ClientID)
            ' Doubled braces are the AppendFormat escape for literal braces; zIndex 2001 keeps the
            ' footer clickable above the overlay.
            sbScript.AppendFormat(nl & "  $('#{0}').appendTo($('body')).css({{ 'zIndex':'2001' }});", Me.div_footer.ClientID)
            sbScript.Append(nl & "});")

            ' Registration under a fixed type and key means a second registration with the same
            ' key in one request is ignored.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_license_check_query_string", sbScript.ToString, True)

        End If

        ' False here skips all license work in Page_Init.
        Return result
    End Function

    ''' <summary>
    ''' Applies partner branding only when the license's customerGUID matches the one fixed value;
    ''' otherwise nothing changes.
    ''' </summary>
    Private Sub SetPartnerLayout()
        If pXLicense.customerGUID = "6147583a1be845a5b015058a12f2844c" Then
            div_page_license_form_legend.Visible = True
            ' The same partner legend text goes into both the legend and the form text.
            div_page_license_form_legend.InnerHtml = pt_eldatro_legend
            div_page_license_form_text.InnerHtml = pt_eldatro_legend
            lbl_customerNumber.Text = pt_eldatro_customerNumber
            div_footer_buy.InnerHtml = pt_eldatro_footer_buy
            ' Runs after LoadLicense, so this re-shows the footer even in the settings-editor
            ' window, where LoadLicense hid it.
            div_footer.Visible = True

            Dim sbScript As New StringBuilder
            Dim nl As String = Environment.NewLine

            sbScript.Append(nl & "$(function(){")
            sbScript.AppendFormat(nl & "  $('#{0}').addClass('eldatro_legend');", div_page_license_form_legend.ClientID)
            sbScript.AppendFormat(nl & "  $('#{0}').addClass('eldatro_legend');", div_page_license_form_text.ClientID)
            sbScript.AppendFormat(nl & "  $('#{0}').addClass('eldatro_logo');", div_page_license_form.ClientID)
            sbScript.AppendFormat(nl & "  $('#{0}').addClass('eldatro_icon');", div_footer_buy.ClientID)

            ' In the settings editor, the terminate button is hidden and the deactivate button is
            ' moved into the footer and styled inline, taking its place.
            If pRequest.Window = ParentWindow.TfrmSettingsEditor Then
                sbScript.AppendFormat(nl & "  $('#{0}').hide();", Me.div_footer_terminate.ClientID)
                sbScript.AppendFormat(nl & "  $('#{0}').append($('#{1}').css({{ 'float':'right', 'width':'233px', 'background':'indianred', 'color':'white', 'cursor':'pointer' }}));", Me.div_footer.ClientID, div_page_license_form_deactivate.ClientID)
            End If

            sbScript.Append(nl & "});")

            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "js_licensing_license_partner", sbScript.ToString, True)
        End If
    End Sub

    ''' <summary>
    ''' Loads every localized string the page and its script need, then applies brand-specific
    ''' wording; the fields filled here are not assigned anywhere else.
    ''' </summary>
    Private Sub LoadLabels()
        ' The resource manager falls back to 1033 when the request's LCID has no resources, as the
        ' first argument suggests; pRM is also used by CheckQueryString and LoadJS.
        pRM = HelpersAutoprov.Helpers.Resources.GetResourceManager(1033, pRequest.LCID, "")

        ' Each SetString call receives the resource of the same name into the field passed
        ' alongside it.
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_handlerError", pt_handlerError)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "plir_ERRORFormat", plir_ERRORFormat)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "plir_BadBrand", plir_BadBrand)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "plir_LicenseTooOld", plir_LicenseTooOld)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "plir_ImportError", plir_ImportError)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_formatTrialTimeSpan", pt_formatTrialTimeSpan)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_formatTrialTimeSpanNotExpired", pt_formatTrialTimeSpanNotExpired)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_formatTrialTimeSpanExpired", pt_formatTrialTimeSpanExpired)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_pluralDays", pt_pluralDays)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_pluralHours", pt_pluralHours)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_pluralMinutes", pt_pluralMinutes)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_confirmDeactivation", pt_confirmDeactivation)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_licenseDeactivated", pt_licenseDeactivated)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_trialExpired", pt_trialExpired)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_phoneStarts", pt_phoneStarts)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_phoneRestarts", pt_phoneRestarts)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_trialActivationSuccess", pt_trialActivationSuccess)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_trialReactivationSuccess", pt_trialReactivationSuccess)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_activationSuccess", pt_activationSuccess)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_deactivationSuccess", pt_deactivationSuccess)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pr_startAsLite", pr_startAsLite)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_startAsDemo", pt_startAsDemo)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_divStartGoLite", pt_divStartGoLite)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_btnGoLite", pt_btnGoLite)

        ' SetControlString localizes the given control's content in place; several of these
        ' contents are later used as format strings.
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, div_dialog_confirm_text)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, span_dialog_confirm_button_ok)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, span_dialog_confirm_button_cancel)

        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_eldatro_legend", pt_eldatro_legend)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_eldatro_customerNumber", pt_eldatro_customerNumber)
        HelpersAutoprov.Helpers.Resources.SetString(pRM, False, True, "pt_eldatro_footer_buy", pt_eldatro_footer_buy)

        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_noscript)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.td_start_have_license)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.td_start_have_no_license)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_footer_buy)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_footer_terminate)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_phone_starts)

        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_back_button)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_header)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_text)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.lbl_customerNumber)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.lbl_licenseKey)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_activate)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_deactivate)

        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.lbl_summary_cnt_licenseCounter)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.lbl_summary_cnt_registeredPhones)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.lbl_summary_cnt_available)

        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_summary_unregistered)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_form_summary_demo)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_new_info)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_new_go_demo)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_not_expired_info)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_not_expired_go_demo)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_expired_info)

        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_new_start)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_not_expired_start)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_expired_go_license_form)
        HelpersAutoprov.Helpers.Resources.SetControlString(pRM, False, Me.div_page_license_trial_expired_go_demo)

        ' Brands 12 and 652 get "lite" wording on the no-license cell and the expired panel's demo
        ' button; all other brands lose the go-demo buttons on the new and not-expired trial
        ' panels.
        If (pRequest.BrandID = 12 Or pRequest.BrandID = 652) Then
            pPageSettings.is_ninja = True
            td_start_have_no_license.InnerHtml = pt_divStartGoLite
            div_page_license_trial_expired_go_demo.InnerHtml = pt_btnGoLite
        Else
            div_page_license_trial_new_go_demo.Visible = False
            div_page_license_trial_not_expired_go_demo.Visible = False
        End If

        ' The cell's text is a format string whose {0} receives the trial length; for example,
        ' with TrialDays 14, "{0} days" becomes "14 days". Any other literal braces in that text
        ' would make String.Format throw.
        td_start_have_no_license.InnerHtml = String.Format(td_start_have_no_license.InnerHtml, pXLicense.Licensing.TrialDays)

    End Sub

    ''' <summary>
    ''' Sets input limits and hides all three trial panels so that ShowDivs can reveal exactly one
    ''' of them later.
    ''' </summary>
    Private Sub LoadObjects()
        Me.tbox_customerNumber.Columns = 32
        Me.tbox_customerNumber.MaxLength = 32
        Me.tbox_licenseKey.Columns = 32
        ' The license key allows 24 characters, the customer number 32.
        Me.tbox_licenseKey.MaxLength = 24

        Me.div_page_license_trial_new.Visible = False
        Me.div_page_license_trial_not_expired.Visible = False
        Me.div_page_license_trial_expired.Visible = False

    End Sub

    ''' <summary>
    ''' Reveals one trial panel and fills its text with the time left until, or gone since,
    ''' validUntil.
    ''' </summary>
    Private Sub ShowDivs(ByVal kind As DivType, ByVal validUntil As DateTime)
        ' The span is negative once validUntil has passed, and then all its parts are negative
        ' too.
        Dim ts As TimeSpan = validUntil.Subtract(Now)
        Dim d1, h1, m1 As String

        ' The plural suffix is dropped only for exactly 1, so 0 still takes the plural.
        d1 = IIf(Math.Abs(ts.Days) = 1, "", pt_pluralDays)
        h1 = IIf(Math.Abs(ts.Hours) = 1, "", pt_pluralHours)
        m1 = IIf(Math.Abs(ts.Minutes) = 1, "", pt_pluralMinutes)

        ' Absolute values make the same format work for time left and time elapsed; for example,
        ' expiry 3 days 2 hours 5 minutes ago gives d=3, h=2, m=5.
        Dim d As Integer = IIf(ts.Days < 0, -ts.Days, ts.Days)
        Dim h As Integer = IIf(ts.Hours < 0, -ts.Hours, ts.Hours)
        Dim m As Integer = IIf(ts.Minutes < 0, -ts.Minutes, ts.Minutes)

        ' The integers are converted implicitly to strings; the order d, suffix, h, suffix, m,
        ' suffix fixes the placeholders {0} to {5} in the format resources. For a span of 2 days 1
        ' hour 30 minutes the array is 2, plural, 1, empty, 30, plural.
        Dim args As String() = New String() {d, d1, h, h1, m, m1}

        Select Case kind
            Case DivType.trial_new
                div_page_license_trial_new.Visible = True
                ' The new-trial text ignores args and instead fills {0} with the configured trial
                ' length.
                div_page_license_trial_new_info.InnerHtml = String.Format(div_page_license_trial_new_info.InnerHtml, pXLicense.Licensing.TrialDays)
            Case DivType.trial_not_expired
                div_page_license_trial_not_expired.Visible = True
                div_page_license_trial_not_expired_info.InnerHtml = String.Format(pt_formatTrialTimeSpanNotExpired, args)
            Case DivType.trial_expired
                div_page_license_trial_expired.Visible = True
                div_page_license_trial_expired_info.InnerHtml = String.Format(pt_formatTrialTimeSpanExpired, args)
        End Select
    End Sub

    ''' <summary>
    ''' Prepares the demo fallback: generates a demo license for the given key (possibly empty),
    ''' stores it as Base64 in hid_License, queues the ActivateDemo command and sets the flag that
    ''' suppresses automatic start in fnPhoneLicCheck.
    ''' </summary>
    Private Sub SetSoftphoneAPI_Demo(ByVal customerNumber As String, ByVal licenseKey As String)
        Dim ge As New HelpersLicensing_2015.DoAction
        Dim lir As Enums.ResponseStatus = 0
        Dim newLic() As Byte = Nothing
        Dim errorMessage As String = ""

        HelpersLicensing_2015.GenarateDemoAPR(Request.PhysicalApplicationPath, _
                                           customerNumber, _
                                           licenseKey, _
                                           pRequest.BrandID, _
                                           pRequest.scheme.GUID, _
                                           pXLicense.autoprovURL, _
                                           pRequest.schemeParams, _
                                           newLic, _
                                           errorMessage)
        ' Base64 lets the raw license bytes travel in a hidden form field.
        hid_License.Value = Convert.ToBase64String(newLic, Base64FormattingOptions.None)

        hid_SoftphoneApi.Value = HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.Softphone_ActivateDemo, True, True)
        ' The integer becomes the string "1", which is exactly what fnPhoneLicCheck compares
        ' against.
        hid_disableSoftphoneApiStart.Value = 1

        If (errorMessage > "") Or (newLic Is Nothing) Then
            Return
        End If

        If (newLic.Length = 0) Then
        End If


    End Sub

    ''' <summary>
    ''' Decides the panels, summaries, hidden values and flags for this phone: first from the trial
    ''' key stored for its LICID when the request carries no key, otherwise from the key or customer
    ''' number in the request.
    ''' </summary>
    Private Sub LoadLicense()
        If pRequest.LicID = "" Then
            Return
        End If

        ' Every form section starts hidden and the inputs empty, so each branch below only
        ' switches on what applies.
        div_page_license_form_TfrmLicenseSplash.Visible = False
        div_page_license_form_TfrmSettingsEditor.Visible = False
        div_page_license_form_summary.Visible = False
        div_page_license_form_summary_trial.Visible = False
        div_page_license_form_summary_unregistered.Visible = False
        div_page_license_form_summary_demo.Visible = False
        div_page_license_form_legend.Visible = False
        div_page_license_form_deactivate.Visible = False

        tbox_customerNumber.Text = ""
        tbox_licenseKey.Text = ""

        div_page_license_form_activate.Visible = True

        ' The softphone window shows the splash part of the form; the settings editor skips the
        ' start and trial pages and shows the form directly on a white background.
        If pRequest.Window = ParentWindow.Softphone Then
            div_page_license_form_TfrmLicenseSplash.Visible = True
        ElseIf pRequest.Window = ParentWindow.TfrmSettingsEditor Then
            div_footer.Visible = False
            div_page_start.Visible = False
            div_page_license_trial.Visible = False

            div_page_license_form_TfrmSettingsEditor.Visible = True
            div_page_license_form.Attributes.CssStyle.Add("display", "block")
            div_page_license_form.Attributes.CssStyle.Add("background", "white")
        End If

        Dim thisKey As KeysLicense.Autoprovisioning.JugglerKey

        ' Looks up the trial key recorded for this scheme and phone, by either the current LICID
        ' or LICID_Left; thisKey is reused further down even on the submitted-key path.
        Dim trialLicenseKey As String = HelpersAutoprov.Queries.Licensing.GetTestLicenseKey(pRequest.scheme.GUID, pRequest.LicID, pRequest.LicID_Left)

        thisKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(trialLicenseKey)


        If thisKey.LicenseKey > "" Then
            Dim ph As Enums.PhoneStatus = HelpersAutoprov.LICID.GetPhoneStatus(thisKey, pRequest.LicID, pRequest.LicID_Left)

        End If

        ' Two main paths: the request has neither license key nor customer number, or it carries
        ' at least one of them.
        If pRequest.LicenseKey = "" And pRequest.CuNr = "" Then  'no license key in the request
            If trialLicenseKey = "" Then  'user has never registered with a test key 
                ' A phone without a trial key but with a brand license gets the demo and a
                ' disabled no-license button; otherwise the softphone sees the new-trial offer and
                ' other windows the unregistered summary.
                If HelpersAutoprov.Queries.Licensing.HasBrandLicense(pRequest.scheme.GUID, pRequest.LicID, pRequest.LicID_Left) = True Then
                    pPageSettings.disable_td_start_have_no_license = True
                    SetSoftphoneAPI_Demo(thisKey.CustomerNumber, thisKey.LicenseKey)
                Else
                    If pRequest.Window = ParentWindow.Softphone Then
                        ShowDivs(DivType.trial_new, Now)
                    Else
                        div_page_license_form_summary_unregistered.Visible = True
                    End If
                End If
            Else
                ' The trial's customer number and key are kept so the not-expired start button can
                ' re-register the phone with them through jQueryAjax_RegisterPhone(True).
                If thisKey.ValidUntil >= Now Then 'trial key exists and is valid
                    ShowDivs(DivType.trial_not_expired, thisKey.ValidUntil)
                    hid_stillValidTrial_customerNumber.Value = thisKey.CustomerNumber
                    hid_stillValidTrial_licenseKey.Value = thisKey.LicenseKey
                Else
                    SetSoftphoneAPI_Demo(thisKey.CustomerNumber, thisKey.LicenseKey)
                    ShowDivs(DivType.trial_expired, thisKey.ValidUntil) 'trial key exists and has epired, registration of test phones has been reset
                End If
            End If

        Else 'a license key or a customer number has been submitted
            ' With only a customer number, the key is first looked up for the current LICID, then
            ' for LICID_Left; a hit on the left ID also moves the registration to the current ID.
            If pRequest.LicenseKey = "" Then 'registration with license number
                pRequest.LicenseKey = pHelpersKeysLicenseAutoprovisioning.GetLicenseKey(pRequest.CuNr, pRequest.LicID)
                If pRequest.LicenseKey = "" Then 'registration with cu_nr of dissapeared phone
                    pRequest.LicenseKey = pHelpersKeysLicenseAutoprovisioning.GetLicenseKey(pRequest.CuNr, pRequest.LicID_Left)
                    If pRequest.LicenseKey > "" Then
                        HelpersAutoprov.Queries.Licensing.UpdatePhoneID(pRequest.LicenseKey, pRequest.LicID_Left, pRequest.LicID)
                    End If
                End If
            End If


            ' Loads the key's details, including its phones, which all the checks and counts below
            ' read.
            Dim jugg As KeysLicense.Autoprovisioning.JugglerKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(pRequest.LicenseKey)

            ' An inactive key in the softphone ends here with the demo and the deactivated
            ' wording; in other windows the code falls through to the summary.
            If jugg.LicenseKey > "" And jugg.IsActive = False Then
                If pRequest.Window = ParentWindow.Softphone Then
                    pPageSettings.disable_td_start_have_no_license = True
                    pPageSettings.license_is_not_active = True
                    SetSoftphoneAPI_Demo(jugg.CustomerNumber, jugg.LicenseKey)
                    Return
                End If
            ElseIf jugg.ValidUntil.Year > 1899 And jugg.ValidUntil < Now Then
                pHelpersKeysLicense.UnregisterTestPhones(jugg.LicenseKey)
                For Each licItem As KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID In jugg.PhoneIDs.FindAll(Function(x) x.PhoneID = pRequest.LicID)
                    licItem.PhoneStatus = Enums.PhoneStatus.test_waitingActivation
                Next
                If pRequest.Window = ParentWindow.Softphone Then
                    ShowDivs(DivType.trial_expired, jugg.ValidUntil)
                    SetSoftphoneAPI_Demo(jugg.CustomerNumber, jugg.LicenseKey)
                    Return
                End If
            ElseIf jugg.IsTestKey Then
                Dim ts As TimeSpan = jugg.ValidUntil.Subtract(Now)
                Dim args As String() = {ts.Days, IIf(ts.Days = 1, "", pt_pluralDays), ts.Hours, IIf(ts.Hours = 1, "", pt_pluralHours), ts.Minutes, IIf(ts.Minutes = 1, "", pt_pluralMinutes)}
                div_page_license_form_summary_trial.Visible = True
                div_page_license_form_summary.Visible = False
                div_page_license_form_summary_trial.InnerText = String.Format(pt_formatTrialTimeSpan, args)
            ElseIf jugg.LicenseKey = "" And pRequest.LicenseKey > "" And pRequest.CuNr > "" Then
                ShowDivs(DivType.trial_new, Now)
                SetSoftphoneAPI_Demo("", "")
                Return
            End If

            ' The status of this phone within the key decides which of the cases below runs.
            Dim phoneStatus As Enums.PhoneStatus = HelpersAutoprov.LICID.GetPhoneStatus(jugg, pRequest.LicID, pRequest.LicID_Left)
            Dim regPhonesCount, waitingActivationCount, pendingDeactivationCount As Integer

            regPhonesCount = jugg.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.Registered).Count
            waitingActivationCount = jugg.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.test_waitingActivation).Count
            pendingDeactivationCount = jugg.PhoneIDs.FindAll(Function(x) x.PhoneStatus = Enums.PhoneStatus.pending_deactivation).Count

            ' Available is the counter minus registered and pending-deactivation phones, never
            ' below 0; for example, 5 with 3 registered and 1 pending gives 1, and 2 with 3
            ' registered gives 0.
            val_summary_cnt_licenseCounter.Text = jugg.LicenseCounterOrig
            val_summary_cnt_registeredPhones.Text = regPhonesCount
            val_summary_cnt_available.Text = Math.Max(0, (jugg.LicenseCounterOrig - regPhonesCount - pendingDeactivationCount))

            Select Case phoneStatus
                Case Enums.PhoneStatus.Registered
                    ' These hidden values are what the unregister and generate-demo calls send.
                    hid_customerNumber.Value = jugg.CustomerNumber
                    hid_licenseKey.Value = jugg.LicenseKey

                    If pRequest.Window = ParentWindow.TfrmSettingsEditor Then
                        Dim displayCustomerNumber As String = jugg.CustomerNumber
                        If displayCustomerNumber > "" Then
                            ' The first occurrence of the prefix is stripped only from the
                            ' displayed number; hid_customerNumber keeps the full value.
                            If displayCustomerNumber.StartsWith("7107-") Then
                                displayCustomerNumber = Replace(displayCustomerNumber, "7107-", "", 1, 1)
                            End If
                        End If

                        tbox_customerNumber.Text = displayCustomerNumber

                        ' A test key is shown in full and can still be replaced through the
                        ' activate button; a full license is shown masked and the activate button
                        ' is hidden.
                        If jugg.IsTestKey Then
                            div_page_license_form_summary_trial.Visible = True
                            tbox_licenseKey.Text = Formatting.FormatCode(jugg.LicenseKey)
                        Else
                            div_page_license_form_summary.Visible = True
                            div_page_license_form_activate.Visible = False
                            tbox_licenseKey.Text = Formatting.FormatCodeHidden(jugg.LicenseKey)
                        End If

                        div_page_license_form_deactivate.Visible = True
                    End If

                    ' For a key with a future expiry date, a counter above the registered count
                    ' unregisters test phones and shows the expired panel with the demo; otherwise
                    ' the softphone gets the not-expired panel with the trial key looked up at the
                    ' start.
                    If jugg.ValidUntil.Year > 1899 And jugg.ValidUntil >= Now Then
                        If jugg.LicenseCounter > regPhonesCount Then
                            pHelpersKeysLicense.UnregisterTestPhones(jugg.LicenseKey)

                            ShowDivs(DivType.trial_expired, jugg.ValidUntil)
                            SetSoftphoneAPI_Demo(jugg.CustomerNumber, jugg.LicenseKey)
                        ElseIf pRequest.Window = ParentWindow.Softphone Then
                            ShowDivs(DivType.trial_not_expired, jugg.ValidUntil)
                            hid_stillValidTrial_customerNumber.Value = thisKey.CustomerNumber
                            hid_stillValidTrial_licenseKey.Value = thisKey.LicenseKey
                        End If
                    End If
                ' A phone waiting for activation sees the unregistered summary; the decision uses
                ' the trial key found by phone ID, not the submitted key.
                Case Enums.PhoneStatus.test_waitingActivation
                    div_page_license_form_summary_unregistered.Visible = True
                    If thisKey.ValidUntil >= Now Then 'trial key exists and is valid
                        ShowDivs(DivType.trial_not_expired, thisKey.ValidUntil)
                        hid_stillValidTrial_customerNumber.Value = thisKey.CustomerNumber
                        hid_stillValidTrial_licenseKey.Value = thisKey.LicenseKey

                        If pRequest.Window = ParentWindow.TfrmSettingsEditor Then
                            tbox_customerNumber.Text = thisKey.CustomerNumber
                            tbox_licenseKey.Text = Formatting.FormatCode(thisKey.LicenseKey)
                        End If
                    Else
                        ' After the trial has run out, a brand license only disables the
                        ' no-license button; no demo is prepared on this path.
                        Dim brandLicense As Boolean = HelpersAutoprov.Queries.Licensing.HasBrandLicense(pRequest.scheme.GUID, pRequest.LicID, pRequest.LicID_Left)
                        If brandLicense Then
                            pPageSettings.disable_td_start_have_no_license = True
                        End If
                    End If
                ' With no status for this phone, UnregisterPhoneForceAdd is called for the key and
                ' LICID when both are known, and the expired panel and demo follow, dated from the
                ' trial key.
                Case Enums.PhoneStatus.NotSet
                    If jugg.LicenseKey > "" And pRequest.LicID > "" Then
                        pHelpersKeysLicenseAutoprovisioning.UnregisterPhoneForceAdd(jugg.LicenseKey, pRequest.LicID)
                    End If

                    ShowDivs(DivType.trial_expired, thisKey.ValidUntil)
                    SetSoftphoneAPI_Demo(jugg.CustomerNumber, jugg.LicenseKey)
            End Select

            ' Placed after the status cases so that a demo request in the settings editor
            ' overrides whatever summary they chose, and clears the inputs and the deactivate
            ' button.
            If pRequest.isDemo And pRequest.Window = ParentWindow.TfrmSettingsEditor Then
                div_page_license_form_summary.Visible = False
                div_page_license_form_summary_trial.Visible = False
                div_page_license_form_summary_unregistered.Visible = False
                div_page_license_form_summary_demo.Visible = True

                div_page_license_form_deactivate.Visible = False
                tbox_customerNumber.Text = ""
                tbox_licenseKey.Text = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the script for the new-trial call; it sends no body, so the handler works from the
    ''' query string alone.
    ''' </summary>
    Private Function jQueryAjax_ActivateNewTrial() As StringBuilder
        Dim nl As String = Environment.NewLine


        Dim JsHandlerUrl As String = pURL_ASHX_ActivateNewTrial & Request.Url.Query

        Dim jqxFail As New StringBuilder
        ' The script in jqxFail reads xhr and the global enable_xhr declared by LoadJS.
        jqxFail.AppendFormat(nl & " $('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
        ' deoverlayButton restores the button with a handler named onClick___ plus its ClientID,
        ' which must match the variable name LoadJS declares literally; this holds only while the
        ' ClientID equals the server ID.
        jqxFail.AppendFormat(nl & " $('#{0}').deoverlayButton({{ handler:onClick___{0} }});", div_page_license_trial_new_start.ClientID)

        Dim jqxDone As New StringBuilder
        jqxDone.Append(nl & "     var check_message = 'jqx no data (new trial)', check_class = 'span_check_error';")
        jqxDone.Append(nl & "     if (data) {")
        ' Any ResponseStatus above _9000 counts as success, as in showInfo of LoadJS.
        jqxDone.AppendFormat(nl & "   if ((data.ResponseStatus)>{0}) {{", CInt(Enums.ResponseStatus._9000))
        jqxDone.AppendFormat(nl & "       check_message = '{0}';", pt_trialActivationSuccess)
        jqxDone.Append(nl & "             check_class = 'span_check_ok';")
        ' On success the returned license and API command replace the hidden values set during
        ' page load.
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.LicenseKey);", hid_License.ClientID)
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.SoftphoneAPI);", hid_SoftphoneApi.ClientID)
        jqxDone.Append(nl & "         } else if (data.Error>'') {")
        jqxDone.Append(nl & "             check_message = data.Error;")
        jqxDone.Append(nl & "         } else {")
        ' With no error text, the status code is turned into a localized description by the table
        ' LoadJS emits.
        jqxDone.Append(nl & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqxDone.Append(nl & "         }")
        jqxDone.Append(nl & "     }")
        jqxDone.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___{0} }});", div_page_license_trial_new_start.ClientID)
        jqxDone.AppendFormat(nl & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        ' Assigning to the function name sets the return value.
        jQueryAjax_ActivateNewTrial = jQuery.jQueryAjax(JsHandlerUrl, pJS_ajax_timeout, "", jqxDone.ToString, jqxFail.ToString, "")
    End Function

    ''' <summary>
    ''' Returns the script for registering a phone; stillValidTrial picks the trial's hidden fields,
    ''' the not-expired start button and the reactivation text, otherwise the form's text boxes, the
    ''' activate button and the activation text.
    ''' </summary>
    Private Function jQueryAjax_RegisterPhone(ByVal stillValidTrial As Boolean) As StringBuilder
        Dim cuNr As String = IIf(stillValidTrial, hid_stillValidTrial_customerNumber.ClientID, tbox_customerNumber.ClientID)
        Dim licKey As String = IIf(stillValidTrial, hid_stillValidTrial_licenseKey.ClientID, tbox_licenseKey.ClientID)
        Dim div1 As String = IIf(stillValidTrial, div_page_license_trial_not_expired_start.ClientID, div_page_license_form_activate.ClientID)
        Dim successMessage As String = IIf(stillValidTrial, pt_trialReactivationSuccess, pt_activationSuccess)
        Dim nl As String = Environment.NewLine

        Dim JsHandlerUrl As String = pURL_ASHX_RegisterPhone & Request.Url.Query

        ' The values are read when the request is sent, not when the page is rendered, so edits in
        ' the text boxes are included.
        Dim jqxData As String = String.Format("'data': JSON.stringify({{ CustomerNumber:$('#{0}').val(), LicenseKey:$('#{1}').val() }})", cuNr, licKey)

        Dim jqxFail As New StringBuilder
        jqxFail.AppendFormat(nl & " $('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
        ' The button that was overlaid, chosen above, is restored on failure and on completion.
        jqxFail.AppendFormat(nl & " $('#{0}').deoverlayButton({{ handler:onClick___{0} }});", div1)

        Dim jqxDone As New StringBuilder
        jqxDone.Append(nl & "     var check_message = 'jqx no data (register phone)', check_class = 'span_check_error';")
        jqxDone.Append(nl & "     if (data) {")
        jqxDone.AppendFormat(nl & "   if ((data.ResponseStatus)>{0}) {{", CInt(Enums.ResponseStatus._9000))
        jqxDone.AppendFormat(nl & "       check_message = '{0}';", successMessage)
        jqxDone.Append(nl & "             check_class = 'span_check_ok';")
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.LicenseKey);", hid_License.ClientID)
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.SoftphoneAPI);", hid_SoftphoneApi.ClientID)
        jqxDone.Append(nl & "         } else if (data.Error>'') {")
        jqxDone.Append(nl & "             check_message = data.Error;")
        jqxDone.Append(nl & "         } else {")
        jqxDone.Append(nl & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqxDone.Append(nl & "         }")
        jqxDone.Append(nl & "     }")
        jqxDone.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___{0} }});", div1)
        jqxDone.AppendFormat(nl & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        jQueryAjax_RegisterPhone = jQuery.jQueryAjax(JsHandlerUrl, pJS_ajax_timeout, jqxData, jqxDone.ToString, jqxFail.ToString, "")
    End Function

    ''' <summary>
    ''' Returns the script for unregistering the phone; it sends the hidden customer number and key
    ''' that LoadLicense fills only for a Registered phone.
    ''' </summary>
    Private Function jQueryAjax_UnregisterPhone() As StringBuilder
        Dim nl As String = Environment.NewLine

        Dim JsHandlerUrl As String = pURL_ASHX_UnregisterPhone & Request.Url.Query

        Dim jqxData As String = String.Format("'data': JSON.stringify({{ CustomerNumber:$('#{0}').val(), LicenseKey:$('#{1}').val() }})", hid_customerNumber.ClientID, hid_licenseKey.ClientID)

        Dim jqxFail As New StringBuilder
        jqxFail.AppendFormat(nl & " $('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
        jqxFail.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___{0} }});", div_page_license_form_deactivate.ClientID)

        Dim jqxDone As New StringBuilder
        jqxDone.Append(nl & "     var check_message = 'jqx no data (unregister phone)', check_class = 'span_check_error';")
        jqxDone.Append(nl & "     if (data) {")
        jqxDone.AppendFormat(nl & "   if ((data.ResponseStatus)>{0}) {{", CInt(Enums.ResponseStatus._9000))
        jqxDone.AppendFormat(nl & "       check_message = '{0}';", pt_deactivationSuccess)
        jqxDone.Append(nl & "             check_class = 'span_check_ok';")
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.LicenseKey);", hid_License.ClientID)
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.SoftphoneAPI);", hid_SoftphoneApi.ClientID)
        jqxDone.Append(nl & "         } else if (data.Error>'') {")
        jqxDone.Append(nl & "             check_message = data.Error;")
        jqxDone.Append(nl & "         } else {")
        jqxDone.Append(nl & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqxDone.Append(nl & "         }")
        jqxDone.Append(nl & "     }")
        jqxDone.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___{0} }});", div_page_license_form_deactivate.ClientID)
        jqxDone.AppendFormat(nl & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        jQueryAjax_UnregisterPhone = jQuery.jQueryAjax(JsHandlerUrl, pJS_ajax_timeout, jqxData, jqxDone.ToString, jqxFail.ToString, "")
    End Function

    ''' <summary>
    ''' Returns the script for generating a demo; it posts the same hidden values as the unregister
    ''' call.
    ''' </summary>
    Private Function jQueryAjax_GenerateDemo() As StringBuilder
        Dim nl As String = Environment.NewLine

        Dim JsHandlerUrl As String = pURL_ASHX_GenerateDemo & Request.Url.Query

        Dim jqxData As String = String.Format("'data': JSON.stringify({{ CustomerNumber:$('#{0}').val(), LicenseKey:$('#{1}').val() }})", hid_customerNumber.ClientID, hid_licenseKey.ClientID)

        Dim jqxFail As New StringBuilder
        jqxFail.AppendFormat(nl & " $('#{0}').AK_AjaxCheckError({{ html:'{1}', enable_xhr:enable_xhr, status:xhr.status, statusText:xhr.statusText }});", span_check.ClientID, pt_handlerError)
        ' Both go-demo buttons are overlaid by the shared handler, so both are restored here.
        jqxFail.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___div_page_license_trial_go_demo }});", div_page_license_trial_new_go_demo.ClientID)
        jqxFail.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___div_page_license_trial_go_demo }});", div_page_license_trial_not_expired_go_demo.ClientID)

        Dim jqxDone As New StringBuilder
        jqxDone.Append(nl & "     var check_message = 'jqx no data (unregister phone)', check_class = 'span_check_error';")
        jqxDone.Append(nl & "     if (data) {")
        jqxDone.AppendFormat(nl & "   if ((data.ResponseStatus)>{0}) {{", CInt(Enums.ResponseStatus._9000))
        jqxDone.AppendFormat(nl & "       check_message = '{0}';", pt_deactivationSuccess)
        jqxDone.Append(nl & "             check_class = 'span_check_ok';")
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.LicenseKey);", hid_License.ClientID)
        jqxDone.AppendFormat(nl & "       $('#{0}').val(data.SoftphoneAPI);", hid_SoftphoneApi.ClientID)
        jqxDone.Append(nl & "         } else if (data.Error>'') {")
        jqxDone.Append(nl & "             check_message = data.Error;")
        jqxDone.Append(nl & "         } else {")
        jqxDone.Append(nl & "             check_message = getResponseStatusString(data.ResponseStatus);")
        jqxDone.Append(nl & "         }")
        jqxDone.Append(nl & "     }")
        jqxDone.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___div_page_license_trial_go_demo }});", div_page_license_trial_new_go_demo.ClientID)
        jqxDone.AppendFormat(nl & "$('#{0}').deoverlayButton({{ handler:onClick___div_page_license_trial_go_demo }});", div_page_license_trial_not_expired_go_demo.ClientID)
        jqxDone.AppendFormat(nl & "$('#{0}').AK_AjaxCheckOK( {{ html:check_message, addClass:check_class }} );", span_check.ClientID)

        jQueryAjax_GenerateDemo = jQuery.jQueryAjax(JsHandlerUrl, pJS_ajax_timeout, jqxData, jqxDone.ToString, jqxFail.ToString, "")
    End Function

    ''' <summary>
    ''' Builds and registers one script block: globals, the status lookup table, the phone-control
    ''' functions, the click handlers with their embedded ajax calls, and the bindings made on
    ''' document ready.
    ''' </summary>
    Private Sub LoadJS()
        Dim sbScript As New StringBuilder
        Dim nl As String = Environment.NewLine

        ' An empty or missing shop URL leaves the buy footer without a click handler.
        Dim WebShopURL As String = HelpersAutoprov.PhoneParams.GetAprParamValue(pRequest.schemeParams, "\CompilerValue\WebShopURL")

        sbScript.AppendFormat(nl & "var enable_xhr = {0};", pJS_enable_xhr.ToString.ToLower)

        sbScript.Append(nl & "var enumResponseStatus = new Array();")

        ' Copies every ResponseStatus value with its localized description into a JavaScript array
        ' so that getResponseStatusString can map handler results to text.
        For Each e As Integer In System.Enum.GetValues(GetType(Enums.ResponseStatus))
            sbScript.AppendFormat(nl & "    enumResponseStatus.push( {{ index:{0}, desc:'{1}' }} );", e, HelpersLicensing_2015.PageTools.GetEnumDescription(pRM, CType(e, Enums.ResponseStatus)))
        Next

        ' fnPhoneLicCheck takes a lir code; an empty value or Ok queues the Activate command and
        ' then starts (softphone) or restarts (settings editor) the phone; any other code shows
        ' plir_ERRORFormat formatted with the code and a matching text.
        sbScript.Append(nl & "function fnPhoneLicCheck(lir) {")
        sbScript.AppendFormat(nl & "  if (!lir || lir=={0}) {{", CInt(Enums.Lir.Ok))
        sbScript.AppendFormat(nl & "      $('#{0}').val('{1}');", hid_SoftphoneApi.ClientID, HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.Softphone_Activate, True, False))
        If pRequest.Window = ParentWindow.Softphone Then
            ' The start is skipped while hid_disableSoftphoneApiStart holds "1", which
            ' SetSoftphoneAPI_Demo sets and enableSoftphoneApiStart clears.
            sbScript.AppendFormat(nl & "  var disableSoftphoneApiStart = ($('#{0}').val()=='1');", hid_disableSoftphoneApiStart.ClientID)
            sbScript.Append(nl & "        if (!disableSoftphoneApiStart) startPhone();")
        ElseIf pRequest.Window = ParentWindow.TfrmSettingsEditor Then
            sbScript.Append(nl & "        restartPhone();")
        End If

        sbScript.Append(nl & "        } else {")
        sbScript.Append(nl & "            var txt = '';")
        sbScript.Append(nl & "            switch (lir) {")
        sbScript.AppendFormat(nl & "          case {0}: txt='{1}'; break;", CInt(Enums.Lir.Lir_BadBrandName), plir_BadBrand)
        sbScript.AppendFormat(nl & "          case {0}: txt='{1}'; break;", CInt(Enums.Lir.Lir_BadInstallationDate), plir_LicenseTooOld)
        sbScript.AppendFormat(nl & "          case {0}: txt='{1}'; break;", CInt(Enums.Lir.Lir_SetupCorrupt), plir_ImportError)
        sbScript.Append(nl & "            }")
        ' The error is shown after a 10 ms delay; codes outside the three listed cases get an
        ' empty text.
        sbScript.AppendFormat(nl & "      window.setTimeout(function(){{ $('#{0}').AK_AjaxCheckError({{ html:'{1}'.format(lir, txt) }}); }}, 10);", span_check.ClientID, plir_ERRORFormat)
        sbScript.Append(nl & "        }")
        sbScript.Append(nl & "    }")


        ' restartPhone shows the restart message and writes the Start command after the timeout,
        ' 2000 ms by default; startPhone also hides the start page and writes Render instead.
        sbScript.Append(nl & "function restartPhone(timeout) {")
        sbScript.AppendFormat(nl & "  $('#{0}').html('{1}').fadeToggle();", div_phone_starts.ClientID, pt_phoneRestarts)
        sbScript.Append(nl & "        if (!timeout) timeout = 2000;")
        sbScript.Append(nl & "        window.setTimeout(function(){")
        sbScript.AppendFormat(nl & "      $('#{0}').val('{1}');", hid_SoftphoneApi.ClientID, HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.Softphone_Start, True, False))
        sbScript.Append(nl & "        }, timeout);")
        sbScript.Append(nl & "}")

        sbScript.Append(nl & "function startPhone(timeout) {")
        sbScript.AppendFormat(nl & "  $('#{0}').hide();", div_page_start.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').html('{1}').fadeToggle();", div_phone_starts.ClientID, pt_phoneStarts)
        sbScript.Append(nl & "        if (!timeout) timeout = 2000;")
        sbScript.Append(nl & "        window.setTimeout(function(){")
        sbScript.AppendFormat(nl & "      $('#{0}').val('{1}');", hid_SoftphoneApi.ClientID, HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.Softphone_Render, True, False))
        sbScript.Append(nl & "        }, timeout);")
        sbScript.Append(nl & "}")

        ' Unknown indexes return a readable fallback instead of failing.
        sbScript.Append(nl & "function getResponseStatusString(index){")
        sbScript.Append(nl & "    var result = $.grep(enumResponseStatus, function(e){ return e.index == index });")
        sbScript.Append(nl & "    if (result.length == 0) return 'No description found for ResponseStatus index ' + index;")
        sbScript.Append(nl & "    else return result[0].desc;")
        sbScript.Append(nl & "}")
        ' Codes above _9000 count as success, the same rule the ajax callbacks use; each call also
        ' binds another click handler that clears the message.
        sbScript.Append(nl & "function showInfo(index){")
        sbScript.AppendFormat(nl & "  $('#{0}').AK_AjaxCheckReset();", span_check.ClientID)
        sbScript.AppendFormat(nl & "        if (index>{0}) {{", CInt(Enums.ResponseStatus._9000))
        sbScript.AppendFormat(nl & "      $('#{0}').AK_AjaxCheckOK({{ html:getResponseStatusString(index) }});", span_check.ClientID)
        sbScript.Append(nl & "        } else {")
        sbScript.AppendFormat(nl & "      $('#{0}').AK_AjaxCheckError({{ html:getResponseStatusString(index) }});", span_check.ClientID)
        sbScript.Append(nl & "        }")
        sbScript.AppendFormat(nl & "  $('#{0}').click(function(){{ $(this).AK_AjaxCheckReset() }});", span_check.ClientID)
        sbScript.Append(nl & "}")

        ' Clearing the flag before each user action lets a later fnPhoneLicCheck start the phone.
        sbScript.Append(nl & "function enableSoftphoneApiStart(){")
        sbScript.AppendFormat(nl & "  $('#{0}').val('');", hid_disableSoftphoneApiStart.ClientID)
        sbScript.Append(nl & "}")

        ' The variable name must stay in step with the deoverlayButton handler name built from the
        ' button's ClientID.
        sbScript.Append(nl & "var onClick___div_page_license_trial_new_start = function(e) {")
        sbScript.Append(nl & "    enableSoftphoneApiStart();")
        sbScript.Append(nl & "    $(this).overlayButton();")
        sbScript.Append(jQueryAjax_ActivateNewTrial.ToString)
        sbScript.Append(nl & "}")

        sbScript.Append(nl & "var onClick___div_page_license_trial_not_expired_start = function(e) {")
        ' Decided at render time from the values LoadLicense stored: with trial data the button
        ' re-registers the phone, without it the button just starts the phone.
        If hid_stillValidTrial_customerNumber.Value > "" And _
            hid_stillValidTrial_licenseKey.Value > "" Then
            sbScript.Append(nl & "    enableSoftphoneApiStart();")
            sbScript.Append(nl & "    $(this).overlayButton();")
            sbScript.Append(jQueryAjax_RegisterPhone(True).ToString)
        Else
            sbScript.Append(nl & "    startPhone();")
        End If
        sbScript.Append(nl & "}")

        ' Empty fields after trimming show the matching status message and send nothing.
        sbScript.Append(nl & "var onClick___div_page_license_form_activate = function(e) {")
        sbScript.AppendFormat(nl & "  var cunr = $.trim($('#{0}').val()), lickey = $.trim($('#{1}').val());", tbox_customerNumber.ClientID, tbox_licenseKey.ClientID)
        sbScript.AppendFormat(nl & "  if (!cunr || cunr=='') {{ showInfo({0}); return; }};", CInt(Enums.ResponseStatus.EmptyCustomerNumber))
        sbScript.AppendFormat(nl & "  if (!lickey || lickey=='') {{ showInfo({0}); return; }};", CInt(Enums.ResponseStatus.EmptyLicenseKey))

        sbScript.Append(nl & "        enableSoftphoneApiStart();")
        sbScript.Append(nl & "        $(this).overlayButton();")
        sbScript.Append(jQueryAjax_RegisterPhone(False).ToString)
        sbScript.Append(nl & "}")

        ' Overlays both go-demo buttons, because the generate-demo callbacks restore both.
        sbScript.Append(nl & "var onClick___div_page_license_trial_go_demo = function(e) {")
        sbScript.Append(nl & "        enableSoftphoneApiStart();")
        sbScript.AppendFormat(nl & "  $('#{0}').overlayButton();", div_page_license_trial_new_go_demo.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').overlayButton();", div_page_license_trial_not_expired_go_demo.ClientID)
        sbScript.Append(jQueryAjax_GenerateDemo.ToString)
        sbScript.Append(nl & "}")

        ' Deactivation goes through the confirm dialog; its OK button calls deactivate, which
        ' hides the dialog and runs the unregister call.
        sbScript.Append(nl & "var onClick___div_page_license_form_deactivate = function(e) {")
        sbScript.Append(nl & "    showConfirm();")

        sbScript.Append(nl & "}")

        'deactivate with confirmation
        sbScript.Append(nl & "function deactivate() {")
        sbScript.Append(nl & "        hideConfirm();")
        sbScript.Append(nl & "        enableSoftphoneApiStart();")
        sbScript.AppendFormat(nl & "  $('#{0}').overlayButton();", div_page_license_form_deactivate.ClientID)
        sbScript.Append(jQueryAjax_UnregisterPhone.ToString)
        sbScript.Append(nl & "}")

        sbScript.AppendFormat(nl & "function showConfirm() {{ $('#{0}').show(); $('#{1}').show(); }}", div_overlay.ClientID, div_dialog.ClientID)
        sbScript.AppendFormat(nl & "function hideConfirm() {{ $('#{0}').hide(); $('#{1}').hide(); }}", div_overlay.ClientID, div_dialog.ClientID)

        ' Clears the message and both inputs, used when moving into or out of the license form.
        sbScript.Append(nl & "function resetForm() {")
        sbScript.AppendFormat(nl & "  $('#{0}').AK_AjaxCheckReset(); $('#{1}').val(''); $('#{2}').val('');", span_check.ClientID, tbox_customerNumber.ClientID, tbox_licenseKey.ClientID)

        sbScript.Append(nl & "}")


        sbScript.Append(nl & "$(function(){")
        ' The browser context menu is suppressed on the whole page.
        sbScript.Append(nl & "    $(this).on('contextmenu', function(e){ e.preventDefault() });")
        If WebShopURL > "" Then
            sbScript.AppendFormat(nl & "  $('#{0}').click(function(){{ window.open('{1}') }});", div_footer_buy.ClientID, WebShopURL)
        End If
        ' The terminate button writes the Shutdown command into hid_SoftphoneApi.
        sbScript.AppendFormat(nl & "  $('#{0}').click(function(){{ /*alert('onClick___div_footer_terminate');*/ $('#{1}').val('{2}'); }});", div_footer_terminate.ClientID, hid_SoftphoneApi.ClientID, HelpersLicensing_2015.BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.Shutdown, True, False))

        ' The have-license cell swaps the start page for the license form.
        sbScript.AppendFormat(nl & "  $('#{0}').click(function(){{", td_start_have_license.ClientID)
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", Me.div_page_start.ClientID)
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", div_page_license_form.ClientID)

        sbScript.Append(nl & "        });")

        ' Replaces the no-license cell's content with the deactivated or trial-expired text and
        ' appends a start button labelled lite or demo.
        If pPageSettings.disable_td_start_have_no_license Then
            sbScript.AppendFormat(nl & "  var $div_start_demo = $('<div/>').addClass('div_button').html('{0}').click(function(){{ startPhone(); }});", IIf(pPageSettings.is_ninja, pr_startAsLite, pt_startAsDemo))

            sbScript.AppendFormat(nl & "  $('#{0}').html('{1}').removeClass('td_start_have_no_license').addClass('td_start_have_no_license_disabled').append($div_start_demo);", td_start_have_no_license.ClientID, IIf(pPageSettings.license_is_not_active, pt_licenseDeactivated, pt_trialExpired))
        End If

        ' The handler is bound in both cases; when disabled it returns at once, so clicks on the
        ' appended start button, which bubble up to the cell, do not toggle the panels.
        sbScript.AppendFormat(nl & "  $('#{0}').click(function(){{", td_start_have_no_license.ClientID)
        If pPageSettings.disable_td_start_have_no_license Then
            sbScript.Append(nl & "        return;")
        End If
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", Me.div_page_start.ClientID)
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", div_page_license_trial.ClientID)

        sbScript.Append(nl & "        });")


        sbScript.AppendFormat(nl & "  $('#{0}').on('click', onClick___div_page_license_form_deactivate);", div_page_license_form_deactivate.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').on('click', onClick___div_page_license_trial_go_demo);", div_page_license_trial_new_go_demo.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').on('click', onClick___div_page_license_trial_go_demo);", div_page_license_trial_not_expired_go_demo.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').on('click', onClick___div_page_license_form_activate);", div_page_license_form_activate.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').on('click', onClick___div_page_license_trial_new_start);", div_page_license_trial_new_start.ClientID)

        sbScript.AppendFormat(nl & "  $('#{0}').on('click', onClick___div_page_license_trial_not_expired_start);", div_page_license_trial_not_expired_start.ClientID)


        ' The expired panel's demo button starts the phone directly, without a handler call.
        sbScript.AppendFormat(nl & "  $('#{0}').click(function() {{ startPhone(); }});", div_page_license_trial_expired_go_demo.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').find('.confirm_button_cancel').click(function() {{ hideConfirm() }});", div_dialog.ClientID)
        sbScript.AppendFormat(nl & "  $('#{0}').find('.confirm_button_ok').click(function() {{ deactivate() }});", div_dialog.ClientID)

        ' Moves from the trial panels to the license form with a cleared form.
        sbScript.AppendFormat(nl & "  $('#{0}').click(function(){{", div_page_license_trial_expired_go_license_form.ClientID)

        sbScript.Append(nl & "            resetForm();")

        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", Me.div_page_license_trial.ClientID)
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", div_page_license_form.ClientID)

        sbScript.Append(nl & "        });")

        ' The back button returns from the license form to the start page and clears the form.
        sbScript.AppendFormat(nl & "  $('#{0}').click(function(e){{", div_page_license_form_back_button.ClientID)
        sbScript.Append(nl & "            resetForm();")
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", Me.div_page_start.ClientID)
        sbScript.AppendFormat(nl & "      $('#{0}').fadeToggle();", div_page_license_form.ClientID)

        sbScript.Append(nl & "        });")

        ' The customer number is filtered on keyup and blur; the license key is restricted to hex
        ' and reformatted as it is typed.
        sbScript.AppendFormat(nl & "  $('#{0}')", tbox_customerNumber.ClientID)
        sbScript.Append(nl & "                .keyup(function(){ valid_chars(this) })")
        sbScript.Append(nl & "                .blur(function(){ valid_chars(this) });")
        sbScript.AppendFormat(nl & "  $('#{0}')", tbox_licenseKey.ClientID)
        sbScript.Append(nl & "                .keyup(function(){ valid_hex(this); formatLicenseString(this); })")
        sbScript.Append(nl & "                .blur(function(){ valid_hex(this) });")


        sbScript.Append(nl & "});")

        ' Registered under a fixed key, so this block is added once per request.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_license", sbScript.ToString, True)

    End Sub

End Class
