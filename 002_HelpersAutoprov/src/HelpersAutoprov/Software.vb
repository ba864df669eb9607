Imports System.IO
Imports System.Text

Namespace HelpersAutoprov

''' <summary>
''' Building blocks of the software packages (SoftwareNEW, AutoprovLibs.v2.Setup): the APR and the
''' temp folders of a build.
''' An APR is the softphone's provisioning file that goes into the setup archive next to the
''' executable (Setup.BuildSoftwarePackage stores it as "&lt;brand file name&gt;.apr"). It is
''' built by NinjaComTools.CreateBufferBase64 (through HelpersNinjaTools.GenerateKeyBuffer) from an
''' APR template file (AutoprovConsts.g_AprTemplatePath*) and a list of "\Path\Name=Value"
''' parameters, encrypted with the component's built-in key (salt "").
''' </summary>
Public Class Software

    ''' <summary>
    ''' Separator of several values in one parameter (AutoprovConsts.paramCDATA_BR).
    ''' </summary>
    Private Const ListSeparator As String = AutoprovConsts.paramCDATA_BR

#Region "APR"

    ''' <summary>
    ''' APR of a brand scheme: the scheme's merged parameters (aprParams) over the brand template,
    ''' which \CompilerValue\AlternativeAPR may replace. Branding is a licensed feature: without a
    ''' licence that enables it the result is Nothing. See BuildApr for the version check and the
    ''' demo flag. aprFileName gets the name for the file: the \Brand\CheckExeName without its
    ''' extension, else "key", with ".apr".
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef aprFileName As String, ByVal softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType,
                                       ByVal templateVersion As Integer, ByVal enableLowerThanMinVersion As Boolean, ByVal forceDemo As Boolean,
                                       ByVal schemeGUID As String, ByVal aprParams As List(Of PhoneParams.AprParam), ByVal license As XLicense.Lic) As Byte()
        aprFileName = AprFileNameFor(PhoneParams.GetAprParamValue(If(aprParams, New List(Of PhoneParams.AprParam)), AutoprovConsts.Params.Brand.CheckExeName))
        If license Is Nothing OrElse Not license.enableBranding Then
            Log.WriteLog("Software.GenerateAPR", String.Format("scheme {0}: branding is not enabled by the licence", schemeGUID))
            Return Nothing
        End If

        Dim params As New List(Of PhoneParams.AprParam)
        If aprParams IsNot Nothing Then params.AddRange(aprParams)

        If PhoneParams.GetAprParamValue(params, AutoprovConsts.Params.Brand.SetupType) = "" Then
            Dim typeName As String = [Enum].GetName(GetType(AutoprovLibs.v2.Setup.SoftwarePackageType), softwarePackageType)
            If typeName > "" Then PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.Brand.SetupType, typeName)
        End If

        Dim template As String = PhoneParams.GetAprParamValue(params, AutoprovConsts.Params.Compiler.AlternativeAPR)
        If template = "" Then template = AutoprovConsts.g_AprTemplatePathNinjaBrand

        Return BuildApr(template, params, templateVersion, enableLowerThanMinVersion, forceDemo, license, schemeGUID)
    End Function

    ''' <summary>
    ''' APR of the original (not branded) software for a scheme. Over the template
    ''' (xwcg_RequestURL_template when isFromRequestURL, Validation_template when licenseValidation,
    ''' else xwcg_template) it writes what this server provides:
    '''   \Brand\BrandID, \Brand\CheckExeName, \WebApp\ParamSalt (when given);
    '''   \Autoprovisioning\Enabled=1 and \Autoprovisioning\FetchURLs: the fetch page
    '''     (AutoprovConsts.Pages.FetchURL) of the licence's autoprov URL and, with the licence's
    '''     fallback, of the fallback URL, in the order of fetchUrlSequence, joined by "::". Their
    '''     query is sch=&lt;scheme&gt; and the AutoprovConsts.Software.FetchURL name/placeholder
    '''     pairs (name=&lt;$value&gt;, filled in by the phone): Base always, Base_min_7_2_1 for
    '''     templates from version 7.2.1, SipUserData and SipUserPwd unless skipped, ACS when
    '''     enableACSProvisioning;
    '''   \AutoProvisioning\KeepAlivePollFetchURL (poll page with AutoprovConsts.PollFetchURL's
    '''     query, plus AppendIsDemo when the licence asks for it and AppendACS with ACS),
    '''     KeepAlivePollActivated and KeepAlivePollTimerSeconds from the licence;
    '''   \License\UnregisterConfig (AutoprovConsts.Pages.Services_UnregisterConfig);
    '''   \License\Validation\Enabled and, when enabled, \License\Validation\ValidateURLs;
    '''   \License\CustomerNumber and \License\ActivationID when given.
    ''' moreParams ("Name=Value" lines, e.g. the white-listed request parameters) come on top. See
    ''' BuildApr for the version check and the demo flag. aprFileName gets checkExeName without
    ''' its extension, else "key", with ".apr".
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef aprFileName As String, ByVal softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType,
                                       ByVal templateVersion As Integer, ByVal enableLowerThanMinVersion As Boolean, ByVal forceDemo As Boolean,
                                       ByVal schemeGUID As String, ByVal brandID As Integer, ByVal license As XLicense.Lic,
                                       ByVal fetchUrlSequence As AutoprovConsts.fetchUrlSequence, ByVal checkExeName As String, ByVal licenseValidation As Boolean,
                                       ByVal paramSalt As String, ByVal skipSIPUserDataInFetchURL As Boolean, ByVal skipSIPUserPwdInFetchURL As Boolean,
                                       ByVal enableACSProvisioning As Boolean, ByVal customerNumber As String, ByVal activationID As String,
                                       ByVal isFromRequestURL As Boolean, ByVal moreParams As String) As Byte()
        aprFileName = AprFileNameFor(checkExeName)

        Dim params As New List(Of PhoneParams.AprParam)
        If brandID > 0 Then params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.Brand.BrandID, brandID.ToString))
        If checkExeName > "" Then params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.Brand.CheckExeName, checkExeName))
        If paramSalt > "" Then params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.WebApp.ParamSalt, paramSalt))

        Dim baseURLs As List(Of String) = ServerURLs(license, fetchUrlSequence)
        If baseURLs.Count > 0 Then
            params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.AutoProvisioning.Enabled, "1"))

            Dim fetchQueryText As String = FetchQuery(schemeGUID, templateVersion, skipSIPUserDataInFetchURL, skipSIPUserPwdInFetchURL, enableACSProvisioning)
            params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.AutoProvisioning.FetchURLs,
                                                String.Join(ListSeparator, baseURLs.Select(Function(u) u & AutoprovConsts.Pages.FetchURL & "?" & fetchQueryText))))

            Dim pollQuery As New StringBuilder(String.Format(AutoprovConsts.PollFetchURL.QueryString, "<$license_id>", "<$lcid>", schemeGUID, "<$tagstr>"))
            If license.AppendIsDemoToPollFetchURL Then pollQuery.Append(AutoprovConsts.PollFetchURL.AppendIsDemo)
            If enableACSProvisioning Then pollQuery.AppendFormat(AutoprovConsts.PollFetchURL.AppendACS, "<$ACSUsername>", "<$ACSPassword>")
            params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.AutoProvisioning.KeepAlivePollFetchURL, baseURLs(0) & AutoprovConsts.Pages.PollFetchURL & "?" & pollQuery.ToString))
            params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.AutoProvisioning.KeepAlivePollActivated, If(license.activatePollTimer, "1", "0")))
            params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.AutoProvisioning.KeepAlivePollTimerSeconds, license.pollTimer.ToString))

            params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.License.UnregisterConfig, baseURLs(0) & AutoprovConsts.Pages.Services_UnregisterConfig))
            If licenseValidation Then
                params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.License.Validation.ValidateURLs,
                                                    String.Join(ListSeparator, baseURLs.Select(Function(u) u & AutoprovConsts.Pages.Validation))))
            End If
        End If
        params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.License.Validation.Enabled, If(licenseValidation, "1", "0")))
        If customerNumber > "" Then params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.License.CustomerNumber, customerNumber))
        If activationID > "" Then params.Add(New PhoneParams.AprParam(AutoprovConsts.Params.License.ActivationID, activationID))

        If moreParams > "" Then
            For Each p As PhoneParams.AprParam In PhoneParams.StringToAprParams(moreParams)
                PhoneParams.SetAprParamValue(params, p.Name, p.Value)
            Next
        End If

        Dim template As String
        If isFromRequestURL Then
            template = AutoprovConsts.g_AprTemplatePathNinjaRequestURL
        ElseIf licenseValidation Then
            template = AutoprovConsts.g_AprTemplateValidation
        Else
            template = AutoprovConsts.g_AprTemplatePathXWCG
        End If

        Return BuildApr(template, params, templateVersion, enableLowerThanMinVersion, forceDemo, license, schemeGUID)
    End Function

    Private Shared Function AprFileNameFor(ByVal exeName As String) As String
        Dim name As String = ""
        If exeName > "" Then name = Path.GetFileNameWithoutExtension(exeName.Replace("\", "/"))
        If name = "" Then name = "key"
        Return name & ".apr"
    End Function

    ''' <summary>
    ''' The licence's autoprov URL, and its fallback URL when the licence enables one, each ending
    ''' in "/", fallback first for FallbackServer.
    ''' </summary>
    Private Shared Function ServerURLs(ByVal license As XLicense.Lic, ByVal sequence As AutoprovConsts.fetchUrlSequence) As List(Of String)
        Dim urls As New List(Of String)
        If license Is Nothing Then Return urls
        Dim primary As String = WithSlash(license.autoprovURL)
        Dim fallback As String = If(license.enableFallback, WithSlash(license.fallbackAutoprovURL), "")
        If primary > "" Then urls.Add(primary)
        If fallback > "" AndAlso Not urls.Contains(fallback) Then
            If sequence = AutoprovConsts.fetchUrlSequence.FallbackServer Then urls.Insert(0, fallback) Else urls.Add(fallback)
        End If
        Return urls
    End Function

    Private Shared Function WithSlash(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return ""
        Return If(url.EndsWith("/"), url, url & "/")
    End Function

    Private Shared Function FetchQuery(ByVal schemeGUID As String, ByVal templateVersion As Integer, ByVal skipSIPUserData As Boolean, ByVal skipSIPUserPwd As Boolean, ByVal withACS As Boolean) As String
        Dim sb As New StringBuilder
        sb.AppendFormat("sch={0}", schemeGUID)
        AppendPairs(sb, AutoprovConsts.Software.FetchURL.Names.Base, AutoprovConsts.Software.FetchURL.Values.Base)
        If templateVersion >= SoftwareNEW.SoftwareVersionToInteger("7.2.1") Then
            AppendPairs(sb, AutoprovConsts.Software.FetchURL.Names.Base_min_7_2_1, AutoprovConsts.Software.FetchURL.Values.Base_min_7_2_1)
        End If
        If Not skipSIPUserData Then AppendPairs(sb, AutoprovConsts.Software.FetchURL.Names.SipUserData, AutoprovConsts.Software.FetchURL.Values.SipUserData)
        If Not skipSIPUserPwd Then AppendPairs(sb, AutoprovConsts.Software.FetchURL.Names.SipUserPwd, AutoprovConsts.Software.FetchURL.Values.SipUserPwd)
        If withACS Then AppendPairs(sb, AutoprovConsts.Software.FetchURL.Names.ACS, AutoprovConsts.Software.FetchURL.Values.ACS)
        Return sb.ToString
    End Function

    Private Shared Sub AppendPairs(ByVal sb As StringBuilder, ByVal names As String(), ByVal values As String())
        For i As Integer = 0 To Math.Min(names.Length, values.Length) - 1
            sb.AppendFormat("&{0}=<${1}>", names(i), values(i))
        Next
    End Sub

    ''' <summary>
    ''' Checks the template version (SoftwareNEW.EnableThisVersionToBeCompiled, minimum 6.5.3
    ''' unless enableLowerThanMinVersion), sets \System\IsDemoVersion=1 whenever the server's
    ''' licence is missing, not valid, a demo licence or forced to demo (or forceDemo), and builds
    ''' the APR. Nothing on any failure (logged), e.g. a missing template.
    ''' </summary>
    Private Shared Function BuildApr(ByVal templatePath As String, ByVal params As List(Of PhoneParams.AprParam), ByVal templateVersion As Integer,
                                     ByVal enableLowerThanMinVersion As Boolean, ByVal forceDemo As Boolean, ByVal license As XLicense.Lic, ByVal schemeGUID As String) As Byte()
        If Not SoftwareNEW.EnableThisVersionToBeCompiled(templateVersion, enableLowerThanMinVersion) Then
            Log.WriteLog("Software.GenerateAPR", String.Format("scheme {0}: template version {1} is below the minimum", schemeGUID, templateVersion))
            Return Nothing
        End If

        Dim isDemo As Boolean = forceDemo OrElse license Is Nothing OrElse license.forceIsDemo OrElse license.isDemoLicense OrElse Not license.isValidLicence
        If isDemo Then PhoneParams.SetAprParamValue(params, AutoprovConsts.Params.System.IsDemoVersion, "1")

        Dim err As String = ""
        Dim paramsWritten As Integer = 0
        Dim apr As Byte() = HelpersNinjaTools.GenerateKeyBuffer(err, paramsWritten, templatePath, PhoneParams.SerializeAprParams(params), "")
        If err > "" OrElse apr Is Nothing Then
            Log.WriteLog("Software.GenerateAPR", String.Format("scheme {0}, template {1}: {2}", schemeGUID, templatePath, err))
            Return Nothing
        End If
        Return apr
    End Function

#End Region

#Region "Temp folders"

    ''' <summary>
    ''' Creates the folder (and its parents) of one build. On failure ex holds the reason and the
    ''' result is False.
    ''' </summary>
    Public Shared Function CreateTempFolder(ByRef ex As Exception, ByVal tempFolderPath As String) As Boolean
        Try
            Directory.CreateDirectory(tempFolderPath)
            Return True
        Catch e As Exception
            ex = New Exception("Cannot create: " & tempFolderPath, e)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Build folders older than this are left-overs of builds that did not finish.
    ''' </summary>
    Private Shared ReadOnly TempFolderMaxAge As TimeSpan = TimeSpan.FromDays(1)

    ''' <summary>
    ''' Deletes the build folders under softwareFolderPath's "Temp\" folder (the one
    ''' Setup.BuildSoftwarePackage creates them in) that were last written more than a day ago.
    ''' Younger folders may belong to builds still running and stay. Errors are ignored.
    ''' </summary>
    Public Shared Sub RemoveOldTempFolder___XXX(ByVal softwareFolderPath As String)
        Try
            If String.IsNullOrEmpty(softwareFolderPath) Then Return
            Dim tempRoot As New DirectoryInfo(Path.Combine(softwareFolderPath, "Temp\"))
            If Not tempRoot.Exists Then Return
            Dim limit As Date = Now.Subtract(TempFolderMaxAge)
            For Each d As DirectoryInfo In tempRoot.GetDirectories()
                Try
                    If d.LastWriteTime < limit Then d.Delete(True)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

#End Region

End Class

End Namespace
