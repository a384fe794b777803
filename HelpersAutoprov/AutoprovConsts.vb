Namespace Global.AutoprovConsts

    ''' <summary>
    ''' The member name is the table name (DB.GetTableName returns it), so members must keep these
    ''' exact spellings.
    ''' </summary>
    Public Enum dbTables
        ninja_account_credentials
        ninja_accounts
        ninja_agents
        ninja_app_settings
        ninja_autobackup
        ninja_configuration
        ninja_contact_groups
        ninja_contacts
        ninja_db_logs
        ninja_files
        ninja_forms
        ninja_groups
        ninja_keys_license_codes
        ninja_keys_license_codes_logs
        ninja_keys_license_codes_params
        ninja_keys_license_codes_phoneids
        ninja_keys_license_codes_phoneids_deletes
        ninja_keys_license_error_logs
        ninja_keys_license_pricing
        ninja_keys_request_customers
        ninja_keys_request_license
        ninja_keys_request_license_calculation
        ninja_keys_request_license_calculation_cancellations
        ninja_keys_request_license_calculation_hardcopy
        ninja_keys_request_license_calculation_updates
        ninja_keys_request_license_history
        ninja_logs
        ninja_message_editor
        ninja_messages
        ninja_params
        ninja_poll_counter
        ninja_poll_incoming
        ninja_poll_messages
        ninja_poll_reload
        ninja_poll_requests
        ninja_schemes
        ninja_xwcg_modules
        ninja_xwcg_params
    End Enum

    ''' <summary>
    ''' Default values of the field rows written to system.config.
    ''' </summary>
    Public Class WebConfig
        Public Const DEFAULT_PAGE_TITLE As String = "Ninja Autoprov"
        Public Const DEFAULT_SOFTWARE_FOLDER_PATH As String = "C:\NinjaAutoprovAppData\Setups\"
        Public Const DEFAULT_COUNT_SCHEMES As String = "20"
        Public Const DEFAULT_COUNT_GROUPS As String = "20"
        Public Const DEFAULT_COUNT_ACCOUNTS As String = "20"
        Public Const DEFAULT_COUNT_AGENTS As String = "20"
        Public Const DEFAULT_COUNT_LOGS As String = "20"
        Public Const DEFAULT_COUNT_ALL_LOGS As String = "20"
    End Class

    ''' <summary>
    ''' Each name is a %name% placeholder in parameter text.
    ''' </summary>
    Public Enum paramsVariables
        license_prov_uri
    End Enum

    ''' <summary>
    ''' Values of the paramsType column of ninja_params.
    ''' </summary>
    Public Enum ParamsTypes
        General = 0
        NinjaWizard_GUI = 9
    End Enum

    ''' <summary>
    ''' Values of the messageType column of ninja_params and ninja_messages.
    ''' </summary>
    Public Enum MessageTypes
        NotSet = 0
        Standard = 1
    End Enum

    ''' <summary>
    ''' Only imported by the pages; no member of it is used.
    ''' </summary>
    Public Class ActivatorsSpecialFields
    End Class

End Namespace
