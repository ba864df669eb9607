Imports System.Globalization
Imports System.Resources
Imports HelpersAutoprov

Namespace HelpersLicensing_2015

''' <summary>
''' The answers the old softphone API reads from the page's hid_SoftphoneApi field.
''' </summary>
Public Enum SoftphoneApiResponses
    NotSet = 0
    LICENSE_APPLIED_SUCCESSFULLY = 1
End Enum

Public Class Helpers

    ''' <summary>
    ''' The texts of the licence screen: the string resources embedded in this assembly
    ''' (LicenseForm.resx; keys are the text names of the page and the ids of its controls, and
    ''' ResponseStatus_&lt;code&gt; for the response statuses).
    ''' </summary>
    Public Class Resources

        Private Const DefaultSet As String = "HelpersLicensing_2015.LicenseForm"

        ''' <summary>
        ''' A resource manager whose GetString(name) answers in one language.
        ''' </summary>
        Private Class LanguageResourceManager
            Inherits ResourceManager

            Private ReadOnly _culture As CultureInfo

            Public Sub New(ByVal baseName As String, ByVal culture As CultureInfo)
                MyBase.New(baseName, GetType(Resources).Assembly)
                _culture = culture
            End Sub

            Public Overrides Function GetString(ByVal name As String) As String
                Return MyBase.GetString(name, _culture)
            End Function
        End Class

        ''' <summary>
        ''' The texts in the language lcid (defaultLcid when lcid names no culture; a language
        ''' without its own texts falls back to the English ones). resourceSet names another
        ''' embedded set; "" is the licence screen's.
        ''' </summary>
        Public Shared Function GetResourceManager(ByVal defaultLcid As Integer, ByVal lcid As Integer, ByVal resourceSet As String) As ResourceManager
            Dim culture As CultureInfo
            Try
                culture = New CultureInfo(lcid)
            Catch ex As Exception
                culture = New CultureInfo(defaultLcid)
            End Try
            Return New LanguageResourceManager(If(resourceSet > "", resourceSet, DefaultSet), culture)
        End Function

        ''' <summary>
        ''' Puts the text key into value, HTML-encoded when htmlEncode, and escaped for a quoted
        ''' JavaScript string when jsEncode (the page writes these texts into its script). A
        ''' missing text gives the key itself.
        ''' </summary>
        Public Shared Sub SetString(ByVal rm As ResourceManager, ByVal htmlEncode As Boolean, ByVal jsEncode As Boolean, ByVal key As String, ByRef value As String)
            value = If(rm.GetString(key), key)
            If htmlEncode Then value = HttpUtility.HtmlEncode(value)
            If jsEncode Then value = HttpUtility.JavaScriptStringEncode(value)
        End Sub

        ''' <summary>
        ''' Sets the text of the control from the text named by its ID: Text of a Label, Literal,
        ''' HyperLink or TextBox, Value of an input button, the inner HTML of other HTML elements
        ''' (their inner text when htmlEncode). A control without a text keeps its markup.
        ''' </summary>
        Public Shared Sub SetControlString(ByVal rm As ResourceManager, ByVal htmlEncode As Boolean, ByVal ctrl As Control)
            Dim text As String = rm.GetString(ctrl.ID)
            If text Is Nothing Then Return
            If TypeOf ctrl Is HyperLink Then
                DirectCast(ctrl, HyperLink).Text = If(htmlEncode, HttpUtility.HtmlEncode(text), text)
            ElseIf TypeOf ctrl Is ITextControl Then
                DirectCast(ctrl, ITextControl).Text = If(htmlEncode, HttpUtility.HtmlEncode(text), text)
            ElseIf TypeOf ctrl Is HtmlInputControl Then
                DirectCast(ctrl, HtmlInputControl).Value = text
            ElseIf TypeOf ctrl Is HtmlContainerControl Then
                If htmlEncode Then
                    DirectCast(ctrl, HtmlContainerControl).InnerText = text
                Else
                    DirectCast(ctrl, HtmlContainerControl).InnerHtml = text
                End If
            End If
        End Sub

    End Class

End Class

Public Class PageTools

    ''' <summary>
    ''' The text of a response status (ResponseStatus_&lt;code&gt;), else its name with spaces
    ''' for the underscores.
    ''' </summary>
    Public Shared Function GetEnumDescription(ByVal rm As ResourceManager, ByVal value As Enums.ResponseStatus) As String
        Dim text As String = rm.GetString("ResponseStatus_" & CInt(value))
        If text Is Nothing Then text = Replace(value.ToString, "_", " ")
        Return text
    End Function

End Class

Public Module LicenseForm

    ''' <summary>
    ''' Builds the APR of a demo installation (HelpersNinjaTools.GenerateKeyBuffer): the scheme's
    ''' parameters with the customer number, the key (\License\ActivationID), the brand, the
    ''' server's unregister URL and \System\IsDemoVersion=1, over the scheme's
    ''' \CompilerValue\AlternativeAPR template, else the standard one (a relative template path is
    ''' taken from appPath). license is Nothing and errMsg says why on failure.
    ''' </summary>
    Public Sub GenerateDemoAPR(ByVal appPath As String, ByVal customerNumber As String, ByVal licenseKey As String, ByVal brandID As Integer, ByVal schemeGUID As String,
                               ByVal autoprovURL As String, ByVal schemeParams As List(Of PhoneParams.AprParam), ByRef license As Byte(), ByRef errMsg As String)
        Dim params As New List(Of PhoneParams.AprParam)
        If schemeParams IsNot Nothing Then params.AddRange(schemeParams)
        PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.License.CustomerNumber, customerNumber)
        PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.License.ActivationID, licenseKey)
        PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.Brand.BrandID, brandID.ToString)
        PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.License.UnregisterConfig, autoprovURL & AutoprovConsts.Pages.Services_UnregisterConfig)
        PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.System.IsDemoVersion, "1")

        Dim template As String = PhoneParams.GetAprParamValue(params, AutoprovConsts.Params.Compiler.AlternativeAPR)
        If template = "" Then template = AutoprovConsts.g_AprTemplatePathXWCG
        If Not IO.Path.IsPathRooted(template) AndAlso Not template Like "?:*" Then template = IO.Path.Combine(appPath, template)

        Dim err As String = ""
        Dim paramsWritten As Integer = 0
        license = HelpersNinjaTools.GenerateKeyBuffer(err, paramsWritten, template, PhoneParams.SerializeAprParams(params), "")
        errMsg = If(license Is Nothing, String.Format("scheme {0}, template {1}: {2}", schemeGUID, template, err), "")
    End Sub

    ''' <summary>
    ''' The XML the old softphone API reads from hid_SoftphoneApi:
    ''' &lt;softphoneapi session=".."&gt;&lt;response code=".."&gt;NAME&lt;/response&gt;&lt;closewindow&gt;1|0&lt;/closewindow&gt;&lt;restart&gt;1|0&lt;/restart&gt;&lt;/softphoneapi&gt;.
    ''' </summary>
    Public Function BuildXmlSoftphoneApi(ByVal sessionID As String, ByVal response As SoftphoneApiResponses, ByVal closeWindow As Boolean, ByVal restartPhone As Boolean) As String
        Dim xml As New XElement("softphoneapi", New XAttribute("session", If(sessionID, "")),
                                New XElement("response", New XAttribute("code", CInt(response)), response.ToString),
                                New XElement("closewindow", If(closeWindow, 1, 0)),
                                New XElement("restart", If(restartPhone, 1, 0)))
        Return xml.ToString(SaveOptions.DisableFormatting)
    End Function

End Module

End Namespace

Namespace HelpersLicenseForm

Public Class Formatting

    ''' <summary>
    ''' The key in groups of 4 joined by "-" (as AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode).
    ''' </summary>
    Public Shared Function FormatCode(ByVal code As String) As String
        Return AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode(code)
    End Function

    ''' <summary>
    ''' The formatted key with every digit but the last 4 shown as "*".
    ''' </summary>
    Public Shared Function FormatCodeHidden(ByVal code As String) As String
        If String.IsNullOrEmpty(code) Then Return ""
        Dim masked As String = If(code.Length > 4, New String("*"c, code.Length - 4) & code.Substring(code.Length - 4), code)
        Return FormatCode(masked)
    End Function

End Class

End Namespace
