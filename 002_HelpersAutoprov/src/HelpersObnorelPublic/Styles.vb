Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace HelpersObnorelPublic
    Public Class Styles

        ''' <summary>
        ''' Adds &lt;link rel="stylesheet" type="text/css" href="url"&gt; to the page head, once per
        ''' URL (pages without a server-side head get it as a startup block). resolveUrl resolves
        ''' "~/" URLs against the application.
        ''' </summary>
        Public Shared Sub RegisterStyleFile(ByVal page As Page, ByVal url As String, ByVal resolveUrl As Boolean)
            If page Is Nothing OrElse String.IsNullOrEmpty(url) Then Return
            Dim href As String = If(resolveUrl, page.ResolveClientUrl(url), url)
            If Not RegisterOnce(page, "style:" & href) Then Return
            If page.Header IsNot Nothing Then
                Dim link As New HtmlLink
                link.Href = href
                link.Attributes("rel") = "stylesheet"
                link.Attributes("type") = "text/css"
                page.Header.Controls.Add(link)
            Else
                page.ClientScript.RegisterStartupScript(GetType(Styles), href, String.Format("<link rel=""stylesheet"" type=""text/css"" href=""{0}"" />", System.Web.HttpUtility.HtmlAttributeEncode(href)), False)
            End If
        End Sub

        ''' <summary>True the first time the key is seen for this page object.</summary>
        Friend Shared Function RegisterOnce(ByVal page As Page, ByVal key As String) As Boolean
            Dim itemsKey As String = "HelpersObnorelPublic.Registered:" & key
            If page.Items(itemsKey) IsNot Nothing Then Return False
            page.Items(itemsKey) = True
            Return True
        End Function

    End Class
End Namespace
