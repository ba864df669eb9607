' Pairs a scheme GUID with its poll count, and reads the requested service type from the query
' string.
Imports System.Web

Namespace HelpersAutoprov
Public Class Service
    Public Class PollCounters
        Public SchemeGUID As String
        Public PollCount As Integer

        Sub New()

        End Sub
        Sub New(ByVal _schemeGUID As String, ByVal _pollCount As Integer)
            Me.SchemeGUID = _schemeGUID
            Me.PollCount = _pollCount
        End Sub
    End Class

    Public Shared Function GetServiceType() As AutoprovSharedLibs.Enums.Services.ServiceType
        Dim res As AutoprovSharedLibs.Enums.Services.ServiceType = AutoprovSharedLibs.Enums.Services.ServiceType.NotSet
        Dim queryString As System.Collections.Specialized.NameValueCollection = HttpContext.Current.Request.QueryString
        If queryString.Count > 0 Then
            ' Only the first query-string value is parsed, matched to an enum member name without
            ' regard to case, so "?x=profiles" gives Profiles. Text that does not parse gives
            ' UnknownService, and an empty query string gives NotSet.
            If [Enum].TryParse(queryString.Item(0), True, res) = False Then
                res = AutoprovSharedLibs.Enums.Services.ServiceType.UnknownService
            End If
        End If
        Return res
    End Function
End Class
End Namespace
