Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    Public Class Response_Polling
        ''' <summary>
        ''' Tools.BuildXML writes each non-empty property as a param named after the property, for
        ''' example Command, inside the encrypted part of the reply.
        ''' </summary>
        Public Class Polling
            Public Property Command As String
            Public Property ActionURL As String
            Public Property LicenseDate As String
            Public Property TimeStamp As String
            Public Property Message As String
        End Class
    End Class
End Class
End Namespace
