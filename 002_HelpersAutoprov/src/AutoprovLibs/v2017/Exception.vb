Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Plain data record for an error, not a System.Exception. Services collects these in a list
    ''' and Tools.BuildXML writes them into the reply instead of throwing them. Inside Cloud the
    ''' name Exception resolves to this class, which is why code that needs the framework type
    ''' writes System.Exception.
    ''' </summary>
    Public Class Exception
        ''' <summary>
        ''' XmlEnum writes each code as its number. Tools.SetExceptionInfo fills an empty Message
        ''' with the member name, so code 2021 with no message is reported as 'Empty_machine_ID'.
        ''' </summary>
        Public Enum ExceptionCode
            <Xml.Serialization.XmlEnum("0")> NotSet = 0


            <Xml.Serialization.XmlEnum("1001")> Unknown_request_type = 1001

            <Xml.Serialization.XmlEnum("2011")> Empty_scheme_guid = 2011
            <Xml.Serialization.XmlEnum("2021")> Empty_machine_ID = 2021
            <Xml.Serialization.XmlEnum("2031")> BID_is_null = 2031
            <Xml.Serialization.XmlEnum("2041")> PID_is_null = 2041
            <Xml.Serialization.XmlEnum("2051")> LCID_is_null = 2051
            <Xml.Serialization.XmlEnum("2061")> License_key_is_null = 2061
            <Xml.Serialization.XmlEnum("2071")> Customer_number_is_null = 2071

            <Xml.Serialization.XmlEnum("3009")> Scheme_not_found_in_profiles_list__reload_profiles = 3009   'scheme is not loaded in the profiles list - probably the Autoprov content must be reloaded - user must be notified
            <Xml.Serialization.XmlEnum("3011")> Scheme_not_found_in_db = 3011
            <Xml.Serialization.XmlEnum("3013")> Scheme_not_active = 3013                                    'scheme is marked as inactive - user must be notified
            <Xml.Serialization.XmlEnum("3015")> Scheme_no_more_active = 3015                                'scheme validity date is expired, the scheme is no more active
            <Xml.Serialization.XmlEnum("3031")> Brand_id_does_not_match = 3031
            <Xml.Serialization.XmlEnum("3051")> License_not_found = 3051
            <Xml.Serialization.XmlEnum("3055")> license_not_active = 3055
            <Xml.Serialization.XmlEnum("3057")> license_exipred = 3057
            <Xml.Serialization.XmlEnum("3071")> Customer_number_does_not_match = 3071
            <Xml.Serialization.XmlEnum("3081")> Max_number_of_licenses_reached = 3081
            <Xml.Serialization.XmlEnum("3091")> Phone_has_not_been_yet_registered = 3091

            <Xml.Serialization.XmlEnum("6021")> Could_not_save_registration_in_db = 6021
            <Xml.Serialization.XmlEnum("6023")> Could_not_save_unregistration_in_db = 6023

            ''' <summary>
            ''' Services uses this code when the license lookup hands back an exception, and copies
            ''' that exception's text into Message.
            ''' </summary>
            <Xml.Serialization.XmlEnum("9999")> External_exception = 9999
        End Enum
        Public Property Code As ExceptionCode
        Public Property Message As String
        ''' <summary>
        ''' Tools.SetExceptionInfo recurses down the whole chain, but Tools.BuildXML copies only the
        ''' first inner exception's Code and Message into the reply.
        ''' </summary>
        Public Property InnerException As Cloud.Exception
    End Class
End Class
End Namespace
