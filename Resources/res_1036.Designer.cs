#pragma warning disable 1591

namespace Resources {
    
    
    /// <summary>
    ///  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    /// </summary>
    // Diese Klasse wurde automatisch von der StronglyTypedResourceBuilder-Klasse
    // über ein Tool wie ResGen oder Visual Studio generiert.
    // Um einen Member hinzuzufügen oder zu entfernen, bearbeiten Sie die .ResX-Datei und starten dann ResGen
    // mit der Option /str neu, oder erstellen Sie Ihr VS-Projekt neu.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class res_1036 {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal res_1036() {
        }
        
        /// <summary>
        ///  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Resources.res_1036", typeof(res_1036).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        ///  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string _1 {
            get {
                return ResourceManager.GetString("1", resourceCulture);
            }
        }
        
        public static string license_div_dialog_confirm_text {
            get {
                return ResourceManager.GetString("license_div_dialog_confirm_text", resourceCulture);
            }
        }
        
        public static string license_div_footer_buy {
            get {
                return ResourceManager.GetString("license_div_footer_buy", resourceCulture);
            }
        }
        
        public static string license_div_footer_terminate {
            get {
                return ResourceManager.GetString("license_div_footer_terminate", resourceCulture);
            }
        }
        
        public static string license_div_loading {
            get {
                return ResourceManager.GetString("license_div_loading", resourceCulture);
            }
        }
        
        public static string license_div_noscript {
            get {
                return ResourceManager.GetString("license_div_noscript", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_activate {
            get {
                return ResourceManager.GetString("license_div_page_license_form_activate", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_back_button {
            get {
                return ResourceManager.GetString("license_div_page_license_form_back_button", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_deactivate {
            get {
                return ResourceManager.GetString("license_div_page_license_form_deactivate", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_header {
            get {
                return ResourceManager.GetString("license_div_page_license_form_header", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_summary_demo {
            get {
                return ResourceManager.GetString("license_div_page_license_form_summary_demo", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_summary_unregistered {
            get {
                return ResourceManager.GetString("license_div_page_license_form_summary_unregistered", resourceCulture);
            }
        }
        
        public static string license_div_page_license_form_text {
            get {
                return ResourceManager.GetString("license_div_page_license_form_text", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_deactivated_info {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_deactivated_info", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_expired_go_demo {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_expired_go_demo", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_expired_go_license_form {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_expired_go_license_form", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_expired_info {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_expired_info", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_new_go_demo {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_new_go_demo", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_new_info {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_new_info", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_new_start {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_new_start", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_not_expired_go_demo {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_not_expired_go_demo", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_not_expired_info {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_not_expired_info", resourceCulture);
            }
        }
        
        public static string license_div_page_license_trial_not_expired_start {
            get {
                return ResourceManager.GetString("license_div_page_license_trial_not_expired_start", resourceCulture);
            }
        }
        
        public static string license_div_phone_starts {
            get {
                return ResourceManager.GetString("license_div_phone_starts", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Activation_status_not_registered {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Activation_status_not_registered", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Activation_status_registered {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Activation_status_registered", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Brand_has_already_a_key {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Brand_has_already_a_key", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Brand_id_is_not_authorized {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Brand_id_is_not_authorized", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Could_not_load_APR_template {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Could_not_load_APR_template", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Could_not_save_license_into_db {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Could_not_save_license_into_db", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Customer_does_not_match {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Customer_does_not_match", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Empty_brand_id {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Empty_brand_id", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Empty_LICID {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Empty_LICID", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Empty_phone_id {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Empty_phone_id", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Empty_session_id {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Empty_session_id", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_EmptyCustomerNumber {
            get {
                return ResourceManager.GetString("license_ENUMSTR_EmptyCustomerNumber", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_EmptyLicenseKey {
            get {
                return ResourceManager.GetString("license_ENUMSTR_EmptyLicenseKey", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Error_while_generating_license {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Error_while_generating_license", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_License_counter_0_cause_of_update {
            get {
                return ResourceManager.GetString("license_ENUMSTR_License_counter_0_cause_of_update", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_License_is_expired {
            get {
                return ResourceManager.GetString("license_ENUMSTR_License_is_expired", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_License_is_not_active {
            get {
                return ResourceManager.GetString("license_ENUMSTR_License_is_not_active", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Max_number_of_licenses_reached {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Max_number_of_licenses_reached", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_No_corresponding_license_found_into_db {
            get {
                return ResourceManager.GetString("license_ENUMSTR_No_corresponding_license_found_into_db", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Not_allowed_to_use_this_service {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Not_allowed_to_use_this_service", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_already_deregistered {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_already_deregistered", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_already_registered {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_already_registered", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_banned {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_banned", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_deregisteration_succeeded {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_deregisteration_succeeded", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_license_combination_not_found {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_license_combination_not_found", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_new_registeration_succeeded {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_new_registeration_succeeded", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Phone_reregisteration_succeeded {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Phone_reregisteration_succeeded", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Profile_no_more_valid {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Profile_no_more_valid", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Profile_not_found {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Profile_not_found", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Scheme_brand_id_has_a_negative_value {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Scheme_brand_id_has_a_negative_value", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Scheme_brand_id_has_a_wrong_format {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Scheme_brand_id_has_a_wrong_format", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Scheme_does_not_match {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Scheme_does_not_match", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_Wrong_parent_window {
            get {
                return ResourceManager.GetString("license_ENUMSTR_Wrong_parent_window", resourceCulture);
            }
        }
        
        public static string license_lbl_customerNumber {
            get {
                return ResourceManager.GetString("license_lbl_customerNumber", resourceCulture);
            }
        }
        
        public static string license_lbl_licenseKey {
            get {
                return ResourceManager.GetString("license_lbl_licenseKey", resourceCulture);
            }
        }
        
        public static string license_lbl_summary_cnt_available {
            get {
                return ResourceManager.GetString("license_lbl_summary_cnt_available", resourceCulture);
            }
        }
        
        public static string license_lbl_summary_cnt_licenseCounter {
            get {
                return ResourceManager.GetString("license_lbl_summary_cnt_licenseCounter", resourceCulture);
            }
        }
        
        public static string license_lbl_summary_cnt_registeredPhones {
            get {
                return ResourceManager.GetString("license_lbl_summary_cnt_registeredPhones", resourceCulture);
            }
        }
        
        public static string license_plir_BadBrand {
            get {
                return ResourceManager.GetString("license_plir_BadBrand", resourceCulture);
            }
        }
        
        public static string license_plir_ERRORFormat {
            get {
                return ResourceManager.GetString("license_plir_ERRORFormat", resourceCulture);
            }
        }
        
        public static string license_plir_ImportError {
            get {
                return ResourceManager.GetString("license_plir_ImportError", resourceCulture);
            }
        }
        
        public static string license_plir_LicenseTooOld {
            get {
                return ResourceManager.GetString("license_plir_LicenseTooOld", resourceCulture);
            }
        }
        
        public static string license_pr_startAsLite {
            get {
                return ResourceManager.GetString("license_pr_startAsLite", resourceCulture);
            }
        }
        
        public static string license_pt_activationSuccess {
            get {
                return ResourceManager.GetString("license_pt_activationSuccess", resourceCulture);
            }
        }
        
        public static string license_pt_btnGoLite {
            get {
                return ResourceManager.GetString("license_pt_btnGoLite", resourceCulture);
            }
        }
        
        public static string license_pt_confirmDeactivation {
            get {
                return ResourceManager.GetString("license_pt_confirmDeactivation", resourceCulture);
            }
        }
        
        public static string license_pt_deactivationSuccess {
            get {
                return ResourceManager.GetString("license_pt_deactivationSuccess", resourceCulture);
            }
        }
        
        public static string license_pt_divStartGoLite {
            get {
                return ResourceManager.GetString("license_pt_divStartGoLite", resourceCulture);
            }
        }
        
        public static string license_pt_formatTrialTimeSpan {
            get {
                return ResourceManager.GetString("license_pt_formatTrialTimeSpan", resourceCulture);
            }
        }
        
        public static string license_pt_formatTrialTimeSpanExpired {
            get {
                return ResourceManager.GetString("license_pt_formatTrialTimeSpanExpired", resourceCulture);
            }
        }
        
        public static string license_pt_formatTrialTimeSpanNotExpired {
            get {
                return ResourceManager.GetString("license_pt_formatTrialTimeSpanNotExpired", resourceCulture);
            }
        }
        
        public static string license_pt_handlerError {
            get {
                return ResourceManager.GetString("license_pt_handlerError", resourceCulture);
            }
        }
        
        public static string license_pt_handlerError_dalmeTro {
            get {
                return ResourceManager.GetString("license_pt_handlerError_dalmeTro", resourceCulture);
            }
        }
        
        public static string license_pt_licenseDeactivated {
            get {
                return ResourceManager.GetString("license_pt_licenseDeactivated", resourceCulture);
            }
        }
        
        public static string license_pt_loading_status {
            get {
                return ResourceManager.GetString("license_pt_loading_status", resourceCulture);
            }
        }
        
        public static string license_pt_phoneRestarts {
            get {
                return ResourceManager.GetString("license_pt_phoneRestarts", resourceCulture);
            }
        }
        
        public static string license_pt_phoneStarts {
            get {
                return ResourceManager.GetString("license_pt_phoneStarts", resourceCulture);
            }
        }
        
        public static string license_pt_eldatro_customerNumber {
            get {
                return ResourceManager.GetString("license_pt_eldatro_customerNumber", resourceCulture);
            }
        }
        
        public static string license_pt_eldatro_footer_buy {
            get {
                return ResourceManager.GetString("license_pt_eldatro_footer_buy", resourceCulture);
            }
        }
        
        public static string license_pt_eldatro_legend {
            get {
                return ResourceManager.GetString("license_pt_eldatro_legend", resourceCulture);
            }
        }
        
        public static string license_pt_pluralDays {
            get {
                return ResourceManager.GetString("license_pt_pluralDays", resourceCulture);
            }
        }
        
        public static string license_pt_pluralHours {
            get {
                return ResourceManager.GetString("license_pt_pluralHours", resourceCulture);
            }
        }
        
        public static string license_pt_pluralMinutes {
            get {
                return ResourceManager.GetString("license_pt_pluralMinutes", resourceCulture);
            }
        }
        
        public static string license_pt_registrationSuccess {
            get {
                return ResourceManager.GetString("license_pt_registrationSuccess", resourceCulture);
            }
        }
        
        public static string license_pt_startAsDemo {
            get {
                return ResourceManager.GetString("license_pt_startAsDemo", resourceCulture);
            }
        }
        
        public static string license_pt_trialActivationSuccess {
            get {
                return ResourceManager.GetString("license_pt_trialActivationSuccess", resourceCulture);
            }
        }
        
        public static string license_pt_trialExpired {
            get {
                return ResourceManager.GetString("license_pt_trialExpired", resourceCulture);
            }
        }
        
        public static string license_pt_trialReactivationSuccess {
            get {
                return ResourceManager.GetString("license_pt_trialReactivationSuccess", resourceCulture);
            }
        }
        
        public static string license_span_dialog_confirm_button_cancel {
            get {
                return ResourceManager.GetString("license_span_dialog_confirm_button_cancel", resourceCulture);
            }
        }
        
        public static string license_span_dialog_confirm_button_ok {
            get {
                return ResourceManager.GetString("license_span_dialog_confirm_button_ok", resourceCulture);
            }
        }
        
        public static string license_td_start_have_license {
            get {
                return ResourceManager.GetString("license_td_start_have_license", resourceCulture);
            }
        }
        
        public static string license_td_start_have_no_license {
            get {
                return ResourceManager.GetString("license_td_start_have_no_license", resourceCulture);
            }
        }
    }
}
#pragma warning restore 1591
