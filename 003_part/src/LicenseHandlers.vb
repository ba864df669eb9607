Imports System.Web.Script.Serialization
Imports HelpersLicensing_2015
Imports Enums = HelpersAutoprov.Enums

''' <summary>
''' The ajax handlers of the licence screen (licensing/handlers/*.ashx). The page's script posts
''' to them with the page's own query string (RequestUrlParams) and, where it sends one, the form
''' field form_data, a JSON object {CustomerNumber, LicenseKey}. Each answers the JSON of a
''' DoAction.ActionResult: {ResponseStatus, Error, LicenseKey}. A request that fails the page's
''' checks gets that status; an exception gets TryCatch with its message as Error.
''' </summary>
Public MustInherit Class licensing_handlers_LicenseHandler
    Implements IHttpHandler

    ''' <summary>
    ''' True lets ASP.NET reuse one handler instance across requests; the handlers keep no fields,
    ''' and each request's state lives in the locals of ProcessRequest.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim serializer As New JavaScriptSerializer
        Dim result As DoAction.ActionResult
        Try
            ' 1033 is the defaultLcid that RequestUrlParams uses when the decrypted data carries
            ' no positive LangCode.
            Dim req As New RequestUrlParams(context.Request, 1033)
            Dim check As Enums.ResponseStatus = DoAction.CheckRequest(req)
            ' NotSet from CheckRequest means the request passed; any other status is answered as
            ' it is, so Run never sees a rejected request.
            If check <> Enums.ResponseStatus.NotSet Then
                result = New DoAction.ActionResult(check)
            Else
                Dim form As New Dictionary(Of String, Object)
                ' form_data is optional: when it is missing or "", the empty dictionary makes both
                ' form values "". Text that is not a JSON object throws into the Catch and is
                ' answered with TryCatch.
                If context.Request.Form("form_data") > "" Then form = serializer.Deserialize(Of Dictionary(Of String, Object))(context.Request.Form("form_data"))
                ' The trial length has a floor of 7 days: a scheme with trialDays 0 or 3 gives 7,
                ' while 30 stays 30.
                result = Run(New DoAction(Math.Max(req.scheme.trialDays, 7)), req, FormValue(form, "CustomerNumber"), FormValue(form, "LicenseKey"))
            End If
        Catch ex As Exception
            ' The log entry carries the concrete handler's type name and the full exception, while
            ' the client only gets ex.Message.
            HelpersAutoprov.Log.WriteLog(Me.GetType.Name, ex.ToString)
            result = New DoAction.ActionResult(Enums.ResponseStatus.TryCatch) With {.Error = ex.Message}
        End Try
        ' result is set on every path, including the Catch, so each request gets a JSON body.
        context.Response.ContentType = "application/json"
        context.Response.Write(serializer.Serialize(result))
    End Sub

    Private Shared Function FormValue(ByVal form As Dictionary(Of String, Object), ByVal name As String) As String
        ' A missing key or a JSON null gives "", so Run never receives Nothing.
        If form Is Nothing OrElse Not form.ContainsKey(name) OrElse form(name) Is Nothing Then Return ""
        ' Non-string JSON values are converted, so a number 12345 becomes "12345", and " AB12 "
        ' becomes "AB12".
        Return Convert.ToString(form(name)).Trim
    End Function

    ''' <summary>
    ''' customerNumber and licenseKey arrive trimmed, or as "" when absent.
    ''' </summary>
    Protected MustOverride Function Run(ByVal action As DoAction, ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As DoAction.ActionResult

End Class

''' <summary>licensing/handlers/license_activate_new_trial.ashx</summary>
Public Class licensing_handlers_license_activate_new_trial
    Inherits licensing_handlers_LicenseHandler

    Protected Overrides Function Run(ByVal action As DoAction, ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As DoAction.ActionResult
        ' Uses only the request; the form values are ignored.
        Return action.ActivateNewTrial(req)
    End Function
End Class

''' <summary>licensing/handlers/license_register_phone.ashx</summary>
Public Class licensing_handlers_license_register_phone
    Inherits licensing_handlers_LicenseHandler

    Protected Overrides Function Run(ByVal action As DoAction, ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As DoAction.ActionResult
        ' Passes the form's customer number and key along with the request.
        Return action.RegisterPhone(req, customerNumber, licenseKey)
    End Function
End Class

''' <summary>licensing/handlers/license_unregister_phone.ashx</summary>
Public Class licensing_handlers_license_unregister_phone
    Inherits licensing_handlers_LicenseHandler

    Protected Overrides Function Run(ByVal action As DoAction, ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As DoAction.ActionResult
        Return action.UnregisterPhone(req, customerNumber, licenseKey)
    End Function
End Class

''' <summary>licensing/handlers/license_generate_demo.ashx</summary>
Public Class licensing_handlers_license_generate_demo
    Inherits licensing_handlers_LicenseHandler

    Protected Overrides Function Run(ByVal action As DoAction, ByVal req As RequestUrlParams, ByVal customerNumber As String, ByVal licenseKey As String) As DoAction.ActionResult
        ' Like the trial activation, it reads nothing from form_data.
        Return action.StartDemo(req)
    End Function
End Class
