Namespace HelpersAutoprov
Public Class Enums

    Public Enum PhoneStatus
        ''' <summary>
        ''' NotSet is -1, so an uninitialised PhoneStatus (value 0) reads as Registered.
        ''' </summary>
        NotSet = -1
        Registered = 0
        Unregistered = 1
        Banned = 2
    End Enum

    ''' <summary>
    ''' The tens digit groups reasons: 1x register, 2x unregister, 3x and 4x validation, 5x poll, 6x API.
    ''' </summary>
    Public Enum RegUnregReason
        'R|U --> Register or Unregister

        'REGISTER
        NotSet = 0                      'REGISTER/UNREGISTER

        Register_Manual = 11            'REGISTER from WEB
        Register_Auto_Trial = 12        'REGISTER from Trial registration
        Register_Manual_Trial = 13      'REGISTER from Trial registration from WEB
        Register_Auto_dalmeTro = 15         'REGISTER from dalmeTro

        'UNREGISTER
        Unregister_Manual = 21          'UNREGISTER from WEB

        'UNREGISTER after Poll from Telegraf
        Unregister_Auto_TrialExpired = 22
        ''' <summary>
        ''' These three members share value 23, so a stored 23 cannot tell them apart. Converting 23
        ''' to a name yields only one of them.
        ''' </summary>
        Unregister_Auto_Expired = 23
        Unregister_Auto_LicenseCount = 23
        Unregister_Auto_NoPhoneStatusFound = 23

        'UNREGISTER after CheckForDeInstallation
        Unregister_Auto_Deinstallation = 24

        'UNREGISTER after validation request in WebService ... expecting if CheckForDeInstallation interval is set too high
        'if validation goes OK all other validation reasons are not possible cause the phone_status gets updated to this reason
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

        api_unreg = 61                  'UNREGISTER through the licence API

    End Enum

    ''' <summary>
    ''' Codes are grouped by thousands. Values from 9001 up are the warning and success statuses;
    ''' the lower ones are errors.
    ''' </summary>
    Public Enum ResponseStatus
        'ERROR
        NotSet = 0

        TryCatch = 1001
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

        Empty_phone_id = 2021
        Customer_does_not_match = 2023
        Phone_license_combination_not_found = 2025
        Scheme_does_not_match = 2151

        Scheme_brand_id_has_a_wrong_format = 2171
        Scheme_brand_id_has_a_negative_value = 2173
        Brand_id_is_not_authorized = 2277
        No_corresponding_license_found_into_db = 2279

        Brand_has_already_a_key = 2281
        Could_not_save_license_into_db = 2307
        Could_not_load_APR_template = 2309
        Error_while_generating_license = 2313

        License_is_not_active = 3031
        License_has_been_deleted = 3032
        License_counter_0_cause_of_update = 3041
        License_is_expired = 3051

        Max_number_of_licenses_reached = 3061

        Phone_banned = 4011

        Activation_status_not_registered = 5001

        'STATUS_WARNING --> warning status code: phone correctly added for the first time
        Phone_new_registeration_succeeded = 9001
        Phone_already_registered = 9003
        Phone_reregisteration_succeeded = 9005

        Phone_deregisteration_succeeded = 9201
        Phone_already_deregistered = 9203

        'STATUS_SUCCESS --> success status code: phone correctly added for the first time or phone already added without any issues
        Activation_status_registered = 9501

        Phone_set_to_demo_mode = 9999

        ' The names the licence screen (licensing/devWELBEVIO/license.aspx) uses for its request checks.
        PHONELICENSEINFO_REQUESTERROR = AES_decryption_exception
        ERROR_MISSING_PARAMETER_SESSIONID = Empty_session_id
        KEYMISSING = Empty_LICID
        ERROR_MISSING_PARAMETER_SCHMEPARAMSGUID = Profile_not_found
        ERROR_MISSING_PARAMETER_BRAND = Empty_brand_id
    End Enum

    Public Enum ResponseValidateStatus
        ''' <summary>
        ''' NOK is 0, so an unset value means not validated.
        ''' </summary>
        NOK = 0
        OK = 1
    End Enum

    ''' <summary>
    ''' Values come from position. Inserting a member shifts the numbers of every member after it.
    ''' </summary>
    Public Enum ServiceRequestType
        NotSet
        request_license
        update_license
        remove_license
        request_shop_customer_license_codes
        create_shop_customer_license_code
        decrease_shop_customer_license_counter
        ' The names the shop's licence-key service (PhoneLicensing) uses for the same values.
        REQUEST_NEW = request_license
        REQUEST_UPDATE = update_license
        REQUEST_DELETE = remove_license
        REQUEST_PHONE_LICENSE_KEY = create_shop_customer_license_code
        REQUEST_DECREASE = decrease_shop_customer_license_counter
    End Enum

    Public Enum LicenseTypes
        Licensing = 1
    End Enum

    ''' <summary>
    ''' Values come from position, as above, so add new members only at the end.
    ''' </summary>
    Public Enum SkipListValue
        NotSet
        ALWAYS
        NEVER 'testing purpose
        EXISTS
        NOEXISTS
        DEFAULTVALUE
    End Enum

    Public Class Sync
        Public Enum SyncType
            ''' <summary>
            ''' Matched against ServerSync.Type to find the licence sync entry in the config.
            ''' </summary>
            PhoneLicenses = 151
        End Enum

        Public Enum RequestType
            ''' <summary>
            ''' Requests carry only the Send values. ReceiveSyncRequest rejects the Receive ones.
            ''' </summary>
            SendLicensesSyncRequest = 111
            ReceiveLicensesSyncRequest = 121
            SendOneLicenseSyncRequest = 211
            ReceiveOneLicenseSyncRequest = 221
        End Enum

        Public Enum ResponseType
            SendLicensesSyncResponse = 131
            ReceiveLicensesSyncResponse = 141
            SendOneLicenseSyncResponse = 231
            ReceiveOneLicenseSyncResponse = 241
        End Enum
    End Class

End Class
End Namespace
