Imports System.Net
Imports System.Text
Imports System.Web

Namespace HelpersObnorelPublic
    ''' <summary>
    ''' Writes whole responses to the current request and reads URLs.
    ''' Ending a response flushes it, completes the request and suppresses any later output, like
    ''' Response.End but without its ThreadAbortException (which Catch blocks of the callers would
    ''' otherwise take for an error and answer a second time). Once ended, the response helpers of
    ''' this library write nothing more for that request.
    ''' </summary>
    Public Class HTTP

        ''' <summary>The value 2, which several callers pass as a number, is Binary.</summary>
        Public Enum ResponseType
            text_xml = 0
            Xml = 1
            Binary = 2
            Download = 3
        End Enum

        Private Const EndedKey As String = "HelpersObnorelPublic.HTTP.ResponseEnded"
        Private Const HeadersSentKey As String = "HelpersObnorelPublic.HTTP.HeadersSent"

        ''' <summary>Replaces the response with the text (content type text/html, UTF-8) and ends it.</summary>
        Public Shared Sub ResponseString(ByVal text As String)
            Dim ctx As HttpContext = HttpContext.Current
            If ctx Is Nothing OrElse IsEnded(ctx) Then Return
            Dim response As HttpResponse = ctx.Response
            response.Clear()
            If Not HeadersSent(ctx) Then
                response.ContentType = "text/html"
                response.ContentEncoding = New UTF8Encoding(False)
                response.Charset = "utf-8"
            End If
            response.Write(text)
            EndCurrentResponse(ctx)
        End Sub

        ''' <summary>
        ''' Replaces the response with the bytes. Binary and Download are sent as an attachment
        ''' named fileName (application/octet-stream); Xml as application/xml and text_xml as
        ''' text/xml, with the charset of encoding (an Encoding, or Nothing) when given. The
        ''' response is flushed; endResponse ends it.
        ''' </summary>
        Public Shared Sub ResponseBYTE(ByVal bytes As Byte(), ByVal fileName As String, ByVal type As ResponseType, Optional ByVal encoding As Object = Nothing, Optional ByVal endResponse As Boolean = True)
            Dim ctx As HttpContext = HttpContext.Current
            If ctx Is Nothing OrElse IsEnded(ctx) Then Return
            Dim response As HttpResponse = ctx.Response
            If bytes Is Nothing Then bytes = New Byte() {}
            response.Clear()
            ' Headers can no longer change when an earlier call already flushed the response.
            If Not HeadersSent(ctx) Then
                response.ClearHeaders()
                Select Case type
                    Case ResponseType.Xml : response.ContentType = "application/xml"
                    Case ResponseType.text_xml : response.ContentType = "text/xml"
                    Case Else : response.ContentType = "application/octet-stream"
                End Select
                Dim enc As Encoding = TryCast(encoding, Encoding)
                If enc IsNot Nothing Then
                    response.ContentEncoding = enc
                    response.Charset = enc.WebName
                End If
                If (type = ResponseType.Binary OrElse type = ResponseType.Download) AndAlso fileName > "" Then
                    response.AddHeader("Content-Disposition", String.Format("attachment; filename=""{0}""", fileName.Replace("""", "")))
                End If
                ' Receivers such as the server sync read exactly Content-Length bytes.
                response.AddHeader("Content-Length", bytes.Length.ToString)
            End If
            ' Mono's BinaryWrite refuses an empty array.
            If bytes.Length > 0 Then response.BinaryWrite(bytes)
            FlushResponse(ctx)
            If endResponse Then EndCurrentResponse(ctx)
        End Sub

        ''' <summary>
        ''' GETs the URL and returns the body. status gets the HTTP status; when no HTTP answer comes
        ''' (connection error, timeout) it is ServiceUnavailable and "" is returned.
        ''' </summary>
        Public Shared Function ReadFromURL(ByRef status As HttpStatusCode, ByVal url As String, ByVal timeoutSeconds As Integer) As String
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
                request.Method = "GET"
                If timeoutSeconds > 0 Then
                    request.Timeout = timeoutSeconds * 1000
                    request.ReadWriteTimeout = timeoutSeconds * 1000
                End If
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    status = response.StatusCode
                    Return ReadBody(response)
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Using response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                    status = response.StatusCode
                    Return ReadBody(response)
                End Using
            Catch ex As Exception
                status = HttpStatusCode.ServiceUnavailable
                Return ""
            End Try
        End Function

        Private Shared Function ReadBody(ByVal response As HttpWebResponse) As String
            Dim enc As Encoding = Encoding.UTF8
            Try
                If response.CharacterSet > "" Then enc = Encoding.GetEncoding(response.CharacterSet)
            Catch
            End Try
            Using sr As New IO.StreamReader(response.GetResponseStream(), enc)
                Return sr.ReadToEnd
            End Using
        End Function

        Private Shared Function IsEnded(ByVal ctx As HttpContext) As Boolean
            Return ctx.Items(EndedKey) IsNot Nothing
        End Function

        Friend Shared Sub EndCurrentResponse(ByVal ctx As HttpContext)
            ctx.Items(EndedKey) = True
            FlushResponse(ctx)
            ctx.Response.SuppressContent = True
            If ctx.ApplicationInstance IsNot Nothing Then ctx.ApplicationInstance.CompleteRequest()
        End Sub

        Private Shared Sub FlushResponse(ByVal ctx As HttpContext)
            Try
                ctx.Response.Flush()
                ctx.Items(HeadersSentKey) = True
            Catch
            End Try
        End Sub

        Private Shared Function HeadersSent(ByVal ctx As HttpContext) As Boolean
            Return ctx.Items(HeadersSentKey) IsNot Nothing
        End Function

        Friend Shared Function CanWrite(ByVal ctx As HttpContext) As Boolean
            Return ctx IsNot Nothing AndAlso Not IsEnded(ctx)
        End Function

    End Class
End Namespace
