Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace HelpersObnorelPublic
    Public Class HTML

        ''' <summary>The HTML that the control (with its children) renders.</summary>
        Public Shared Function RenderControl(ByVal ctrl As Control) As String
            If ctrl Is Nothing Then Return ""
            Using sw As New StringWriter
                Using hw As New HtmlTextWriter(sw)
                    ctrl.RenderControl(hw)
                End Using
                Return sw.ToString
            End Using
        End Function

        ''' <summary>
        ''' Adds the CSS class to the control's class list (CssClass of a WebControl, the class
        ''' attribute of an HTML control) unless it is there already.
        ''' </summary>
        Public Shared Sub AddCssClass(ByVal ctrl As Control, ByVal cssClass As String)
            If ctrl Is Nothing OrElse String.IsNullOrEmpty(cssClass) Then Return
            Dim current As String
            If TypeOf ctrl Is WebControl Then
                current = DirectCast(ctrl, WebControl).CssClass
            ElseIf TypeOf ctrl Is HtmlControl Then
                current = DirectCast(ctrl, HtmlControl).Attributes("class")
            Else
                Return
            End If
            Dim classes As New List(Of String)(If(current, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            For Each c As String In cssClass.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Not classes.Contains(c) Then classes.Add(c)
            Next
            If TypeOf ctrl Is WebControl Then
                DirectCast(ctrl, WebControl).CssClass = String.Join(" ", classes)
            Else
                DirectCast(ctrl, HtmlControl).Attributes("class") = String.Join(" ", classes)
            End If
        End Sub

    End Class
End Namespace
