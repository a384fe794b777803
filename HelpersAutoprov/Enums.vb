Imports System.ComponentModel
Imports HelpersObnorelPublic

''' <summary>
''' Shared enums for service requests, status codes and sync.
''' </summary>
Public Class Enums

#Region "Lormerix Requests/Response"

    ''' <summary>
    ''' Service validate request type
    ''' </summary>
    Public Enum ServiceRequestType
        ''' <summary>
        ''' 0 is the value of an unassigned field.
        ''' </summary>
        NotSet = 0
        request_license = 1
        update_license = 2
        remove_license = 3
        request_shop_customer_license_codes = 4
        create_shop_customer_license_code = 5
        decrease_shop_customer_license_counter = 6
    End Enum

    ''' <summary>
    ''' Response status
    ''' </summary>
    Public Enum ResponseStatus
        'ErrorCode as fallback
        NotSet = 0
        'an exception caught while serving the request
        TryCatch = 1001

        '1xxx
        <Description("ENUMSTR_Not_allowed_to_use_this_service")>
        Not_allowed_to_use_this_service = 1009
        ''' <summary>
        ''' Codes are grouped by thousands. Changing a number changes what any stored or transmitted
        ''' value maps to.
        ''' </summary>
        <Description("ENUMSTR_Empty_session_id")>
        Empty_session_id = 1011
        <Description("ENUMSTR_Empty_LICID")>
        Empty_LICID = 1013
        <Description("ENUMSTR_EmptyCustomerNumber")>
        EmptyCustomerNumber = 1015
        <Description("ENUMSTR_EmptyLicenseKey")>
        EmptyLicenseKey = 1017
        <Description("ENUMSTR_Profile_not_found")>
        Profile_not_found = 1021
        <Description("ENUMSTR_Empty_brand_id")>
        Empty_brand_id = 1023
        <Description("ENUMSTR_Profile_no_more_valid")>
        Profile_no_more_valid = 1025
        <Description("ENUMSTR_Wrong_parent_window")>
        Wrong_parent_window = 1031

        '2xxx

        <Description("ENUMSTR_Empty_phone_id")>
        Empty_phone_id = 2021
        <Description("ENUMSTR_Customer_does_not_match")>
        Customer_does_not_match = 2023
        <Description("ENUMSTR_Phone_license_combination_not_found")>
        Phone_license_combination_not_found = 2025

        <Description("ENUMSTR_Scheme_does_not_match")>
        Scheme_does_not_match = 2151
        <Description("ENUMSTR_Scheme_brand_id_has_a_wrong_format")>
        Scheme_brand_id_has_a_wrong_format = 2171
        <Description("ENUMSTR_Scheme_brand_id_has_a_negative_value")>
        Scheme_brand_id_has_a_negative_value = 2173
        <Description("ENUMSTR_Brand_id_is_not_authorized")>
        Brand_id_is_not_authorized = 2277
        <Description("ENUMSTR_No_corresponding_license_found_into_db")>
        No_corresponding_license_found_into_db = 2279
        <Description("ENUMSTR_Brand_has_already_a_key")>
        Brand_has_already_a_key = 2281

        <Description("ENUMSTR_Could_not_save_license_into_db")>
        Could_not_save_license_into_db = 2307
        <Description("ENUMSTR_Could_not_load_APR_template")>
        Could_not_load_APR_template = 2309
        <Description("ENUMSTR_Error_while_generating_license")>
        Error_while_generating_license = 2313

        '3xxx
        <Description("ENUMSTR_License_is_not_active")>
        License_is_not_active = 3031
        <Description("ENUMSTR_License_counter_0_cause_of_update")>
        License_counter_0_cause_of_update = 3041
        <Description("ENUMSTR_License_is_expired")>
        License_is_expired = 3051
        <Description("ENUMSTR_Max_number_of_licenses_reached")>
        Max_number_of_licenses_reached = 3061

        '4xxx
        <Description("ENUMSTR_Phone_banned")>
        Phone_banned = 4011

        '5xxx
        <Description("ENUMSTR_Activation_status_not_registered")>
        Activation_status_not_registered = 5001

        '9xxx
        'the licence page counts a status above this one as success
        _9000 = 9000
        <Description("ENUMSTR_Phone_new_registeration_succeeded")>
        Phone_new_registeration_succeeded = 9001
        <Description("ENUMSTR_Phone_already_registered")>
        Phone_already_registered = 9003
        <Description("ENUMSTR_Phone_reregisteration_succeeded")>
        Phone_reregisteration_succeeded = 9005
        <Description("ENUMSTR_Phone_deregisteration_succeeded")>
        Phone_deregisteration_succeeded = 9201
        <Description("ENUMSTR_Phone_already_deregistered")>
        Phone_already_deregistered = 9203
        <Description("ENUMSTR_Activation_status_registered")>
        Activation_status_registered = 9501

    End Enum

    ''' <summary>
    ''' Validate responses
    ''' </summary>
    Public Enum ResponseValidateStatus
        'Not Authorized
        NOK = 0
        'OK from Lormerix Service
        OK = 1
    End Enum

#End Region

#Region "Phone reg/unreg specific logs"

    ''' <summary>
    ''' RegistratioUnregistration reasons
    ''' </summary>
    Public Enum RegUnregReason

        ''' <summary>
        ''' 0 is the value of an unassigned field.
        ''' </summary>
        NotSet = 0 'setting no reason

        'registering
        Register_Manual = 11
        Register_Auto_Trial = 12
        'for validation servers, always to be recognized if shop user phone registration is done
        Register_Manual_Trial = 13 'for Poll and validation, only for shop

        Register_Auto_dalmeTro = 15 'for every service (Validate, Poll)

        'unregistering manual
        Unregister_Manual = 21 'admin
        'unregistering from autoprov/poll
        Unregister_Auto_TrialExpired = 22
        ''' <summary>
        ''' These three members share the value 23, so a stored 23 cannot be told apart. Converting
        ''' it back to a name yields only one of them.
        ''' </summary>
        Unregister_Auto_Expired = 23
        Unregister_Auto_LicenseCount = 23
        Unregister_Auto_NoPhoneStatusFound = 23

        'the plugin is deinstalling, the status should be deleted imediatelly
        Unregister_Auto_Deinstallation = 24

        'validation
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

        Poll_Unregister_phone_unregitered = 51

    End Enum

    ''' <summary>
    ''' Phone status
    ''' </summary>
    Public Enum PhoneStatus
        ''' <summary>
        ''' NotSet is -1, so the default value 0 of an unassigned PhoneStatus is Registered.
        ''' </summary>
        NotSet = -1
        Registered = 0
        Unregistered = 1
        Banned = 2
        test_waitingActivation = 3
        pending_deactivation = 4
    End Enum

    ''' <summary>
    ''' The softphone's licence import result, which it passes to the licence page's
    ''' fnPhoneLicCheck(lir).
    ''' </summary>
    Public Enum Lir
        Ok = 0
        Lir_BadBrandName = 1
        Lir_BadInstallationDate = 2
        Lir_SetupCorrupt = 3
    End Enum

#End Region

#Region "Obnorel sppecific SKIP_LIST_VALUES"

    ''' <summary>
    ''' 0 is the value of an unassigned field.
    ''' </summary>
    Public Enum SkipListValue
        'default
        NotSet = 0
        'will be not saved by plugin
        Always = 1
        'contains a specific text
        Never = 2
        Exists = 3
        NoExists = 4
        'save teh default value per rule : for name param: defaultvaueName ; which is also saved like a normal param, for num param : defaultValueNum ; whith is also save as normal param
        DefaultValue = 5
    End Enum


#End Region


#Region "Sync"

    Public Class Sync
        ''' <summary>
        ''' The receiving side accepts only SendLicensesSyncRequest and rejects every other value
        ''' with Wrong_request_type.
        ''' </summary>
        Public Enum RequestType
            'syncronisation requests
            SendLicensesSyncRequest = 111
            ReceiveLicensesSyncRequest = 121
            SendLicensesSyncResponse = 131
            ReceiveLicensesSyncResponse = 141

        End Enum

        ''' <summary>
        ''' ServerSync finds its config entry through Config.SyncType, not through this enum.
        ''' </summary>
        Public Enum SyncType
            'Obnorellicense
            PhoneLicenses = 151

        End Enum

    End Class

#End Region

End Class
