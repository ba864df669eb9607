Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Holds the request codes and output formats shared by the request and response types of
    ''' Cloud.
    ''' </summary>
    Public Class Enums
        ''' <summary>
        ''' XmlEnum makes XML serialization write each member as its numeric code rather than its
        ''' name. Services.DoTask turns any value that is not a defined member into NotSet.
        ''' </summary>
        Public Enum RequestType
            <Xml.Serialization.XmlEnum("0")> NotSet = 0
            <Xml.Serialization.XmlEnum("6021")> PhoneStartup = 6021
            <Xml.Serialization.XmlEnum("6031")> RegisterPhone = 6031
            <Xml.Serialization.XmlEnum("6041")> UnregisterPhone = 6041
            <Xml.Serialization.XmlEnum("6061")> CheckLicense = 6061
            <Xml.Serialization.XmlEnum("11421")> ExternalProvisioning = 11421
            <Xml.Serialization.XmlEnum("12051")> FormLicensing = 12051
            <Xml.Serialization.XmlEnum("21666")> AutoConfiguration = 21666
            <Xml.Serialization.XmlEnum("23777")> Polling = 23777
            <Xml.Serialization.XmlEnum("25888")> Update = 25888
        End Enum
        ''' <summary>
        ''' Selects what Tools.BuildXML returns: raw bytes, Base64 text, an XmlDocument, an XML
        ''' string, or only the encrypted inner part.
        ''' </summary>
        Public Enum XmlOutputFormat
            Bytes = 0
            Base64 = 1
            XMLDocument = 2
            XMLString = 3
            EncryptedString = 4
        End Enum
    End Class
End Class
End Namespace
