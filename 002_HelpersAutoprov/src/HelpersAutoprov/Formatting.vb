' Formats a date as a text stamp, replacing an unset date with the 1899 sentinel first.
Namespace HelpersAutoprov
Public Class Formatting

    Public Shared Function AprDate(ByVal inDate As DateTime) As String
        If inDate = Nothing Then inDate = #12/31/1899#
        Return Format(inDate, "yyyy-MM-ddTHH-mm-ss")
    End Function

End Class
End Namespace
