namespace Resources {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class res_1036 {
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal res_1036() {
        }
        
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
        
        public static string license_a_have_license_info {
            get {
                return ResourceManager.GetString("license_a_have_license_info", resourceCulture);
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

        public static string license_div_have_license_text {
            get {
                return ResourceManager.GetString("license_div_have_license_text", resourceCulture);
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
        
        public static string license_ENUMSTR_001 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_001", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1001 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1001", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1009 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1009", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1011 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1011", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1013 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1013", resourceCulture);
            }
        }

        public static string license_ENUMSTR_1015 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1015", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1017 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1017", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1021 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1021", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1023 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1023", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1025 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1025", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_1031 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_1031", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2021 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2021", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2023 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2023", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2025 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2025", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2151 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2151", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2171 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2171", resourceCulture);
            }
        }

        public static string license_ENUMSTR_2173 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2173", resourceCulture);
            }
        }

        public static string license_ENUMSTR_2277 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2277", resourceCulture);
            }
        }

        public static string license_ENUMSTR_2279 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2279", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2281 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2281", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2307 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2307", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_2309 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2309", resourceCulture);
            }
        }

        public static string license_ENUMSTR_2313 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_2313", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_3031 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_3031", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_3041 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_3041", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_3051 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_3051", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_3061 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_3061", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_4011 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_4011", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_5001 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_5001", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_9001 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_9001", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_9003 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_9003", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_9005 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_9005", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_9201 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_9201", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_9203 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_9203", resourceCulture);
            }
        }
        
        public static string license_ENUMSTR_9501 {
            get {
                return ResourceManager.GetString("license_ENUMSTR_9501", resourceCulture);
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
        
        public static string license_pt_help {
            get {
                return ResourceManager.GetString("license_pt_help", resourceCulture);
            }
        }
        
        public static string license_pt_licenseDeactivated {
            get {
                return ResourceManager.GetString("license_pt_licenseDeactivated", resourceCulture);
            }
        }

        public static string license_pt_liteConfirmReset {
            get {
                return ResourceManager.GetString("license_pt_liteConfirmReset", resourceCulture);
            }
        }

        public static string license_pt_liteReset {
            get {
                return ResourceManager.GetString("license_pt_liteReset", resourceCulture);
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
        
        public static string license_ptStatus_demo {
            get {
                return ResourceManager.GetString("license_ptStatus_demo", resourceCulture);
            }
        }
        
        public static string license_ptStatus_lite {
            get {
                return ResourceManager.GetString("license_ptStatus_lite", resourceCulture);
            }
        }
        
        public static string license_ptStatus_registered {
            get {
                return ResourceManager.GetString("license_ptStatus_registered", resourceCulture);
            }
        }
        
        public static string license_ptStatus_unregistered {
            get {
                return ResourceManager.GetString("license_ptStatus_unregistered", resourceCulture);
            }
        }
        
        public static string license_ptTask_reregistering {
            get {
                return ResourceManager.GetString("license_ptTask_reregistering", resourceCulture);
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
