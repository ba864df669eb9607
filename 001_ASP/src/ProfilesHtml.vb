Imports System.Text
Imports HelpersAutoprov

''' <summary>
''' Renders the auto-provisioning profiles (?CheckProfiles) as an HTML table.
''' </summary>
Public Class ProfilesHtml

    ''' <summary>AppVar reads the profiles the application keeps; Database loads them anew.</summary>
    Public Enum LoadFrom
        AppVar
        Database
    End Enum

    ''' <summary>
    ''' The table is built in one pass: first a header row, then one row per profile, then the
    ''' closing tag. showParams adds the Params column to the header and to every row alike, so the
    ''' columns stay aligned. When profiles is Nothing, only the header row is returned.
    ''' </summary>
    Public Shared Function ProfilesToHtmlTable(source As LoadFrom, showParams As Boolean) As String
        Dim profiles As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
        If source = LoadFrom.AppVar Then
            ' The application-state value is read as the profile list. When that entry is missing,
            ' profiles stays Nothing, and the check below still gives an empty table.
            profiles = System.Web.HttpContext.Current.Application("AppVarName_Profiles")
        Else
            profiles = Queries.GlobalQueries.GetAllProfiles()
        End If

        Dim sb As New StringBuilder("<table border=""1""><tr><th>GUID</th><th>Description</th><th>Brand ID</th><th>Active</th>")
        If showParams Then sb.Append("<th>Params</th>")
        sb.Append("</tr>")
        If profiles IsNot Nothing Then
            For Each p As AutoprovLibs.v2.Structures.AutoprovProfile In profiles
                ' Only the description is HTML-encoded here. The GUID, brand id and active flag go
                ' into their cells as their default text forms.
                sb.AppendFormat("<tr><td>{0}</td><td>{1}</td><td>{2}</td><td>{3}</td>", p.Scheme.GUID, System.Web.HttpUtility.HtmlEncode(p.Scheme.Description), p.Scheme.brandId, p.Scheme.active)
                If showParams Then
                    sb.Append("<td>")
                    For Each prm As PhoneParams.AprParam In p.AprParams
                        ' All parameters share one cell, one encoded "name=value" line each. For
                        ' example, Name "a" with Value "b" renders as "a=b<br>".
                        sb.AppendFormat("{0}={1}<br>", System.Web.HttpUtility.HtmlEncode(prm.Name), System.Web.HttpUtility.HtmlEncode(prm.Value))
                    Next
                    sb.Append("</td>")
                End If
                sb.Append("</tr>")
            Next
        End If
        sb.Append("</table>")
        Return sb.ToString()
    End Function

End Class
