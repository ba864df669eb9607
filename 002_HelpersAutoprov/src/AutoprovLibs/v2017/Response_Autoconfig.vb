Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Payload for autoconfiguration replies. Tools.BuildXML copies only Params, one name/value
    ''' pair each, into the encrypted part of the response; the other properties are not read there.
    ''' </summary>
    Public Class Response_Autoconfig
        Public Class Autoconfig
            Public Property Params As New List(Of Param)
            Public Property ActionURL As String
            Public Property LicenseDate As String
            Public Property TimeStamp As String
            Public Property Message As String

            Public Class Param
                Public Property Name As String
                Public Property Value As String
            End Class
        End Class

    End Class
End Class
End Namespace
