' Looks up licence keys tied to a device identifier within a scheme by joining the licence-code
' table to the phone-ID table on LicenseKey. Both public functions build the same WHERE clause. It
' matches the current ID, its left-hand variant and, when one is given, a previous ID.
' GetExistingLicenseKey returns the matched key and may pass the row to UpdatePhoneID, while
' HasBrandLicense only counts matches. Each value placed in the SQL text goes through
' EscapeSqlText first.
Imports System.Data.SqlClient
Imports System.Text
Imports Connection = HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic


Namespace HelpersAutoprov
Partial Public Class Queries

#Region "Licensing"
    Partial Public Class Licensing

        Public Shared Function GetExistingLicenseKey(ByVal schemeGUID As String, ByVal LICID As String, ByVal LICID_Left As String, ByVal previousLICID As String) As String

            Dim LicenseKey As String = ""

            Dim SB As New StringBuilder
            SB.AppendFormat("SELECT LC.LicenseKey, LCP.GUID AS PhoneIdGUID, LCP.PhoneId FROM {0} AS LC, {1} AS LCP", dbTableCodes, dbTablePhoneIds)
            SB.Append(" WHERE LC.LicenseKey = LCP.LicenseKey")
            SB.AppendFormat(" AND LC.SchemeGUID='{0}'", EscapeSqlText(schemeGUID))
            ' VB string comparison treats Nothing as "", so a previous ID of Nothing or "" gives
            ' the two-value IN list, and only a non-empty one adds a third value.
            If previousLICID > "" Then
                SB.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}', '{2}')", EscapeSqlText(LICID), EscapeSqlText(LICID_Left), EscapeSqlText(previousLICID))
            Else
                SB.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}')", EscapeSqlText(LICID), EscapeSqlText(LICID_Left))
            End If

            Dim R As DataRow = SQL2.GetDataRow(SB.ToString)
            ' When no row matches, the function returns "", the initial value.
            If R IsNot Nothing Then
                LicenseKey = R("LicenseKey")
                Dim phoneIdGUID As String = R("PhoneIdGUID")
                Dim phoneId As String = R("PhoneId")
                If phoneId.Length <= 36 Then
                    UpdatePhoneID(phoneIdGUID, LicenseKey, previousLICID, LICID)
                End If
                ' This applies when the row was found through the previous ID and the current ID
                ' differs from it.
                If phoneId = previousLICID And previousLICID <> LICID Then
                    UpdatePhoneID(phoneIdGUID, LicenseKey, previousLICID, LICID)
                End If
            End If

            Return LicenseKey

        End Function

        Public Shared Function HasBrandLicense(ByVal schemeGUID As String, ByVal LICID As String, ByVal LICID_Left As String, ByVal previousLICID As String) As Boolean
            Dim SB As New StringBuilder
            SB.AppendFormat("SELECT COUNT(*) FROM {0} AS LC, {1} AS LCP", dbTableCodes, dbTablePhoneIds)
            SB.Append(" WHERE LC.LicenseKey = LCP.LicenseKey")
            SB.AppendFormat(" AND LC.SchemeGUID='{0}'", EscapeSqlText(schemeGUID))
            If previousLICID > "" Then
                SB.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}', '{2}')", EscapeSqlText(LICID), EscapeSqlText(LICID_Left), EscapeSqlText(previousLICID))
            Else
                SB.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}')", EscapeSqlText(LICID), EscapeSqlText(LICID_Left))
            End If

            Dim result As Object = Connection.GetScalar(SB)

            ' COUNT(*) comes back as a number, so any match at all makes this True.
            Return result > 0

        End Function

        Private Shared Function EscapeSqlText(ByVal value As String) As String
            If value Is Nothing Then Return Nothing
            ' Doubling each single quote keeps the value inside its quoted SQL literal, while
            ' Nothing is returned unchanged by the line above.
            Return value.Replace("'", "''")
        End Function

    End Class
#End Region

End Class
End Namespace
