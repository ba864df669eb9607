Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace HelpersObnorelPublic
    Public Class Scripts

        ''' <summary>
        ''' Adds &lt;script type="text/javascript" src="url"&gt; to the page head, once per URL
        ''' (pages without a server-side head get it through ClientScript). resolveUrl resolves
        ''' "~/" URLs against the application.
        ''' </summary>
        Public Shared Sub RegisterFileHeader(ByVal page As Page, ByVal url As String, ByVal resolveUrl As Boolean)
            If page Is Nothing OrElse String.IsNullOrEmpty(url) Then Return
            Dim src As String = If(resolveUrl, page.ResolveClientUrl(url), url)
            If Not Styles.RegisterOnce(page, "script:" & src) Then Return
            If page.Header IsNot Nothing Then
                Dim script As New HtmlGenericControl("script")
                script.Attributes("type") = "text/javascript"
                script.Attributes("src") = src
                page.Header.Controls.Add(script)
            Else
                page.ClientScript.RegisterClientScriptInclude(GetType(Scripts), src, src)
            End If
        End Sub

    End Class
End Namespace
