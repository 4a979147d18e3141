Namespace HelpersAutoprov
''' <summary>
''' Constants and code lists shared by the provisioning service.
''' </summary>
Public Class AutoprovConsts

    ''' <summary>
    ''' Database tables. DB.GetTableName returns the member name, so each name is the physical
    ''' table name and the values must stay distinct.
    ''' </summary>
    Public Enum dbTables
        global_ip_restrictions = 1
        license_check_show_licensing_window
        license_check_yoda
        logs_poll_force_demo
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
        ninja_keys_license_INTERNAL_removed_keys
        ninja_keys_license_INTERNAL_removed_phoneids
        ninja_keys_license_api_ip_restrictions
        ninja_keys_license_codes
        ninja_keys_license_codes_logs
        ninja_keys_license_codes_params
        ninja_keys_license_codes_phoneids
        ninja_keys_license_error_logs
        ninja_keys_license_pricing
        ninja_keys_request_customers
        ninja_keys_request_license
        ninja_keys_request_license_calculation
        ninja_keys_request_license_calculation_cancellations
        ninja_keys_request_license_calculation_hardcopy
        ninja_keys_request_license_calculation_updates
        ninja_keys_request_license_history
        ninja_keys_request_license_terminations
        ninja_logs
        ninja_message_editor
        ninja_messages
        ninja_params
        ninja_poll_counter
        ninja_poll_incoming
        ninja_poll_incoming_month_distinct
        ninja_poll_messages
        ninja_poll_reload
        ninja_poll_requests
        ninja_schemes
        ninja_xwcg_modules
        ninja_xwcg_params
        poll_incoming_calculation_lite_pdf
        sync_phoneids_deletes
        sync_phoneids_updates
    End Enum

    ''' <summary>
    ''' Default values of the rows in system.config (see Config.ReadAppConfiguration).
    ''' </summary>
    Public Class WebConfig
        Public Const DEFAULT_PAGE_TITLE As String = "Ninja Autoprov"
        Public Const DEFAULT_SOFTWARE_FOLDER_PATH As String = "C:\NinjaAutoprovAppData\Setups\"
        Public Const DEFAULT_COUNT_SCHEMES As String = "20"
        Public Const DEFAULT_COUNT_GROUPS As String = "20"
        Public Const DEFAULT_COUNT_ACCOUNTS As String = "20"
        Public Const DEFAULT_COUNT_AGENTS As String = "20"
        Public Const DEFAULT_COUNT_LOGS As String = "50"
        Public Const DEFAULT_COUNT_ALL_LOGS As String = "100"
    End Class

    ''' <summary>
    ''' ninja_params.messageType. Scheme and editor params are stored with 0.
    ''' </summary>
    Public Enum MessageTypes
        NotSet = 0
    End Enum

    ''' <summary>
    ''' ninja_params.paramsType. Profiles read 9 (editor custom params) and 0 (scheme params).
    ''' </summary>
    Public Enum ParamsTypes
        Params = 0
        ErrorParams = 1
        EditorCustomParams = 9
    End Enum

    ''' <summary>
    ''' ninja_logs.errorIndex.
    ''' </summary>
    Public Enum ErrorTypes
        NotSet = 0
    End Enum

    ''' <summary>
    ''' The number before "|" in ninja_accounts.pcInfo.
    ''' </summary>
    Public Enum PcInfoTypes
        NotSet = 0
        WindowsUser = 1
        WindowsWorkgroup = 2
        WindowsDomain = 3
        WindowsComputerName = 4
        ComputerIPAddress = 5
    End Enum

    ''' <summary>
    ''' ninja_schemes.fetchUrlSequence.
    ''' </summary>
    Public Enum fetchUrlSequence
        NotSet = 0
    End Enum

    ''' <summary>
    ''' Placeholders written as %NAME% in parameter text (see Params.GetCleanParams).
    ''' </summary>
    Public Enum paramsVariables
        AUTOPROVTERMINALURL = 1
    End Enum

End Class
End Namespace
