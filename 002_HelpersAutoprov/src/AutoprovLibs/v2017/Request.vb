Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    ''' <summary>
    ''' Holds the outer query-string parameters: requ selects the request type, and Data carries the
    ''' encrypted Base64 body that Services.DoTask decrypts.
    ''' </summary>
    Public Class Request
        Public Property requ As Enums.RequestType
        Public Property Data As String
        Public Property SchemeGUID As String
        Public Property EnableTraces As String
    End Class
End Class
End Namespace
