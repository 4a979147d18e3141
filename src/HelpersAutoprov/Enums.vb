Namespace HelpersAutoprov
''' <summary>
''' Status and request codes shared across the provisioning service, grouped by area in nested
''' classes and enums.
''' </summary>
Public Class Enums

    ''' <summary>
    ''' Common.IsMelvaRexSuperAdmin counts every value below Dealer as a super admin.
    ''' </summary>
    Public Enum AgentType
        Dealer = 1
    End Enum

    Public Class Sync
        ''' <summary>
        ''' Send requests end in 11 and receive requests in 21, with the hundreds digit naming the
        ''' operation; the reset request does not follow this pattern.
        ''' </summary>
        Public Enum RequestType As Integer
            SendLicensesSyncRequest = 111
            ReceiveLicensesSyncRequest = 121
            SendOneLicenseSyncRequest = 211
            ReceiveOneLicenseSyncRequest = 221
            SendLicenseRemovalRequest = 311
            ReceiveLicenseRemovalRequest = 321
            SendLicenseResetRequest = 438
        End Enum

        Public Enum ResponseType As Integer
            SendLicensesSyncResponse = 131
            ReceiveLicensesSyncResponse = 141
            SendOneLicenseSyncResponse = 231
            ReceiveOneLicenseSyncResponse = 241
        End Enum

        Public Enum SyncType As Integer
            PhoneLicenses = 151
        End Enum

        ''' <summary>
        ''' Type of a Config.ServerSync entry; PhoneLicences has the value of SyncType.PhoneLicenses.
        ''' </summary>
        Public Enum ServerSyncType As Integer
            PhoneLicences = 151
        End Enum
    End Class

    ''' <summary>
    ''' NotSet is -1 so that 0 can mean Registered; an uninitialised PhoneStatus field therefore
    ''' reads as Registered, not NotSet.
    ''' </summary>
    Public Enum PhoneStatus
        NotSet = -1
        Registered = 0
        Unregistered = 1
        Banned = 2
    End Enum

    ''' <summary>
    ''' Values are grouped by tens: 1x register, 2x unregister, 3x and 4x validation, 5x poll.
    ''' </summary>
    Public Enum RegUnregReason
        NotSet = 0
        Register_Manual = 11
        Register_Auto_Trial = 12
        Register_Manual_Trial = 13
        Register_Auto_dalmeTro = 15
        Unregister_Manual = 21
        Unregister_Auto_TrialExpired = 22
        Unregister_Auto_Expired = 23
        ''' <summary>
        ''' This member and the next share the value 23 with Unregister_Auto_Expired, so a stored 23
        ''' cannot tell the three apart and Enum.GetName may return any of their names.
        ''' </summary>
        Unregister_Auto_LicenseCount = 23
        Unregister_Auto_NoPhoneStatusFound = 23
        Validation_Unregister_empty_scheme_guid = 31
        Validation_Unregister_empty_computer_id = 32
        Validation_Unregister_empty_license_key = 33
        Validation_Unregister_wrong_license_key = 34
        Validation_Unregister_no_scheme_found_in_db = 35
        Validation_Unregister_expired_scheme = 36
        Validation_Unregister_license_key_does_not_match_to_scheme = 37
        Validation_Unregister_license_is_not_Active = 38
        Validation_Unregister_no_phone_registered = 39
        Validation_Unregister_phone_deregistered = 40
        Validation_Unregister_phone_banned = 41
        Validation_Unregister_license_expired = 42
        Validation_Unregister_license_has_been_deleted = 47
        Validation_Unregister_could_not_decrypt_str = 49
        Poll_Unregister_phone_unregitered = 51
        Services_API_v_1_8_Unregister_PhoneId = 76
    End Enum

    ''' <summary>
    ''' Codes fall in thousand ranges by area, as the block comments mark; NotSet is 0 and is
    ''' therefore the default.
    ''' </summary>
    Public Enum ResponseStatus
        NotSet = 0
        TryCatch = 1001
        '1000 begin
        '1000 general errors
        AES_decryption_exception = 1005
        Not_allowed_to_use_this_service = 1009
        Empty_session_id = 1011
        Empty_LICID = 1013
        EmptyCustomerNumber = 1015
        EmptyLicenseKey = 1017
        Profile_not_found = 1021
        Empty_brand_id = 1023
        Profile_no_more_valid = 1025
        Wrong_parent_window = 1031
        '1100 end

        '2000 begin
        '2021 Empty Phone ID
        '2023 Customer does not match
        '2025 Phone license combination not found
        Empty_phone_id = 2021
        Customer_does_not_match = 2023
        Phone_license_combination_not_found = 2025
        '2100 end

        '2100 begin
        '2100 Scheme Related Errors
        '2151 Scheme found with GUID different from {0}
        Scheme_does_not_match = 2151
        Scheme_brand_id_has_a_wrong_format = 2171
        Scheme_brand_id_has_a_negative_value = 2173
        '2100 end

        '2200 begin
        '2200 Licenses service errors
        '2281 Brand id {0} has already a key
        Brand_id_is_not_authorized = 2277
        No_corresponding_license_found_into_db = 2279
        Brand_has_already_a_key = 2281
        Could_not_save_license_into_db = 2307
        Could_not_load_APR_template = 2309
        Error_while_generating_license = 2313
        '2200 end

        '3000 begin
        '3000 Service license validation errors
        '3031 license is not active
        '3041 license counter 0 cause of update
        '3051 License is expired
        '3061 Maximum number of licenses reached
        License_is_not_active = 3031
        License_has_been_deleted = 3032
        License_counter_0_cause_of_update = 3041
        License_is_expired = 3051
        Max_number_of_licenses_reached = 3061
        '3100 end

        '4000 begin
        '4011 Phone banned
        Phone_banned = 4011
        '4100 end

        '5000 begin
        '5001 Activation Status != REGISTERED
        Activation_status_not_registered = 5001
        '5000 end

        '9000 begin
        '9000 Tracking and Registration Service
        '9001 Phone is registered 
        '9003 Phone Update Registration - already_registered
        '9005 Phone Re-Registration
        Phone_new_registeration_succeeded = 9001
        Phone_already_registered = 9003
        Phone_reregisteration_succeeded = 9005

        '9200 - Phone Unregistration Service
        '9201 Phone is unregistered
        '9203 Phone already unregistered
        Phone_deregisteration_succeeded = 9201
        Phone_already_deregistered = 9203

        '9400 - Phone Status Service
        '9501 Phone registered and active 
        Activation_status_registered = 9501

        '9600 - Set Phone Basic Mode
        '9666 Phone is set into Basic Mode
        Phone_set_to_basic_mode = 9666

        '9900 - Set Phone to Demo Mode
        '9999 Phone is set into Demo Mode
        Phone_set_to_demo_mode = 9999
    End Enum

    ''' <summary>
    ''' NOK is 0, so an unset ResponseValidateStatus reads as NOK.
    ''' </summary>
    Public Enum ResponseValidateStatus
        NOK = 0
        OK = 1
    End Enum

    ''' <summary>
    ''' The values are not contiguous: 7 and 10 to 20 are unused.
    ''' </summary>
    Public Enum ServiceRequestType
        NotSet = 0
        request_license = 1
        update_license = 2
        remove_license = 3
        request_shop_customer_license_codes = 4
        create_shop_customer_license_code = 5
        decrease_shop_customer_license_counter = 6
        terminate_license = 8
        cancel_termination = 9
        reset_license = 21
    End Enum

    ''' <summary>
    ''' Member names are the text stored in the \SkipList parameter. AprSkipParam matches them
    ''' ignoring case and SetAprSkipValue writes them in upper case, so renaming a member changes
    ''' the stored format.
    ''' </summary>
    Public Enum SkipListValue
        NotSet = 0
        ALWAYS = 1
        NEVER = 2
        EXISTS = 3
        NOEXISTS = 4
        DEFAULTVALUE = 5
    End Enum

End Class
End Namespace
