' Builds a branded installer package from a template setup executable. It copies the template into
' a per-build temp folder, reads compiler parameters from a line-break separated scheme parameter
' string, and packs the executable, an .apr buffer, an optional setup.ini, database files and an
' icon into a Chilkat self-extracting EXE that runs the template with command-line switches.
' BuildSoftwarePackage drives the whole flow; PatchSoftwareInfo then stamps version resources onto
' the written EXE, and SignSoftware can code-sign it. For MSI output, BuildMSI writes an XML
' description next to the EXE and runs an external wrapper tool to turn that EXE into an MSI.
' Results go to a per-scheme folder on disk or back to the caller as bytes, depending on
' OutputType.
Imports System.Web

Namespace AutoprovLibs.v2

    Public Class Setup

        ''' <summary>
        ''' One scheme setting passed to the packaged setup. ParamLong is the lookup key in the
        ''' parameter string, and ParamShort and Value stay empty until SetCompilerParamsValues
        ''' fills them. ForNonBrand lets the setting onto the command line of non-brand builds.
        ''' ForIniFile sends it to setup.ini instead of the command line when the template is
        ''' MSI-enabled.
        ''' </summary>
        Private Class CompilerParam
            Public Property ParamLong As String
            Public Property ParamShort As String
            Public Property ForNonBrand As Boolean
            Public Property ForIniFile As Boolean
            Public Property Value As String

            ''' <summary>
            ''' ParamShort and Value are not set here, so every CompilerParam must pass through
            ''' SetCompilerParamsValues before its ParamShort is used in the ini or the switches.
            ''' </summary>
            Public Sub New(_forNonBrand As Boolean, _forIniFile As Boolean, _paramLong As String)
                ForNonBrand = _forNonBrand
                ForIniFile = _forIniFile
                ParamLong = _paramLong
            End Sub

        End Class

        ''' <summary>
        ''' Wraps a value in double quotes for a Windows command line so that the child's argument
        ''' parser gets it back unchanged. Backslashes are doubled only when they run into a quote
        ''' or the closing quote, and each embedded quote is escaped. Nothing is treated as empty
        ''' and yields a bare pair of quotes.
        ''' </summary>
        Private Shared Function QuoteArgument(value As String) As String
            If value Is Nothing Then value = ""
            Dim sb As New Text.StringBuilder("""")
            ' Counts the run of backslashes not yet written, because how many to emit depends on
            ' the character that follows the run.
            Dim backslashes As Integer = 0
            For Each c As Char In value
                If c = "\"c Then
                    backslashes += 1
                ElseIf c = """"c Then
                    ' A run of n backslashes before a quote becomes 2n+1: n pairs for the literal
                    ' backslashes plus one that escapes the quote.
                    sb.Append("\"c, backslashes * 2 + 1)
                    sb.Append(c)
                    backslashes = 0
                Else
                    ' Backslashes before an ordinary character are literal, so the pending run is
                    ' written out unchanged.
                    sb.Append("\"c, backslashes)
                    sb.Append(c)
                    backslashes = 0
                End If
            Next
            ' A trailing run is doubled so that the closing quote stays a delimiter. Example: a"b\
            ' traced through the loop becomes "a\"b\\" including the outer quotes.
            sb.Append("\"c, backslashes * 2)
            sb.Append(""""c)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Removes every double quote, because the result is placed inside /name="..." switches
        ''' where an inner quote would end the value early; Nothing becomes "".
        ''' </summary>
        Private Shared Function AutoRunValue(value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("""", "")
        End Function

        ''' <summary>
        ''' Builds the Detect and Value attribute pair used by most Installer child nodes. An empty
        ''' value gives Detect="executable" with Value="". Nothing counts as empty, because VB
        ''' compares it equal to "". Any other value gives Detect="" with the value itself.
        ''' </summary>
        Private Shared Function SetNodeAttributes(value As String) As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
            Dim xNodeAttributes As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
            With xNodeAttributes
                ' IIf evaluates both branches, so both attribute objects are constructed and only
                ' one of them is kept.
                .Add(IIf(value = "", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Detect", "executable"), New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Detect", "")))
                .Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", value))
            End With

            Return xNodeAttributes
        End Function

        ''' <summary>
        ''' Writes an XML config describing how to wrap the SFX at sfxSavePath into an MSI at
        ''' msiSavePath, runs the wrapper tool on it, and signs the MSI when asked. appId seeds both
        ''' the upgrade code and the application id. The result is True once the wrapper process has
        ''' started; exceptions while running it come back through ex.
        ''' </summary>
        Private Shared Function BuildMSI(ByRef ex As Exception, ByRef msiSavePath As String, sfxSavePath As String, appId As String, productName As String, params As String, doSignSoftware As Boolean) As Boolean

            ' Optional display fields for the MSI, read from the same line-break separated
            ' parameter string as the compiler params.
            Dim manufacturer As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Manufacturer", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Dim comments As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Comments", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Dim contact As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Contact", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Dim helpLink As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\HelpLink", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Dim updateLink As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\UpdateLink", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Dim aboutLink As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\AboutLink", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)

            ' The XML config sits beside the SFX with the same base name, so C:\t\x\setup.exe
            ' gives C:\t\x\setup.xml.
            Dim xmlSavePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(sfxSavePath), IO.Path.GetFileNameWithoutExtension(sfxSavePath) & ".xml")
            ' The wrapped setup's application id is appId with _is1 appended, so ABC gives
            ' ABC_is1.
            Dim appIdUnique As String = String.Format("{0}_is1", appId)

            'below code from http://stackoverflow.com/a/11796602
            Dim uniqueId As String = HelpersObnorelPublic.Crypt.MD5.MD5Hash(appId, HelpersObnorelPublic.Crypt.MD5.MD5Format.MD5Half)
            ' Dashes go in only when the hash is longer than 23 characters. Each Insert index
            ' counts the dashes already added, which gives 8-4-4-4-rest groups. A 32-character
            ' hash 0123456789abcdef0123456789abcdef becomes 01234567-89ab-cdef-0123-456789abcdef.
            ' The same appId always yields the same upgrade code.
            If uniqueId > "" AndAlso uniqueId.Length > 23 Then

                uniqueId = uniqueId.Insert(8, "-")
                uniqueId = uniqueId.Insert(13, "-")
                uniqueId = uniqueId.Insert(18, "-")
                uniqueId = uniqueId.Insert(23, "-")

            End If
            ' The doubled braces in the format string are escapes, so the id ends up wrapped in
            ' one pair of braces, as in {01234567-...}.
            uniqueId = String.Format("{{{0}}}", uniqueId)


            Dim xmlDoc As Xml.XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("MsiWrapper")

            ' IconFile and ProductVersion get empty values, so both carry Detect="executable".
            Dim x_IconFileAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes("")
            Dim x_ProductVersionAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes("")
            Dim x_ProductNameAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(productName)
            Dim x_ManufacturerAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(manufacturer)
            Dim x_CommentsAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(comments)
            Dim x_ContactAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(contact)
            Dim x_HelpLinkAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(helpLink)
            Dim x_UpdateLinkAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(updateLink)
            Dim x_AboutLinkAttributes As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) = SetNodeAttributes(aboutLink)

            Const InstallerNodeName As String = "Installer"
            ' Installer, and later WrappedInstaller, are both appended under the document's child
            ' node at index 1, so the two sections are siblings.
            Dim x_Installer As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), InstallerNodeName, "")
            Const IconFileNodeName As String = "IconFile"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, IconFileNodeName, x_IconFileAttributes, "")

            Const x_MsiFileNodeName As String = "Output"
            Dim x_MsiFileAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("FileName", msiSavePath)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, x_MsiFileNodeName, x_MsiFileAttributes, "")

            Const InstallPrivilegesNodeName As String = "InstallPrivileges"
            Dim x_InstallPrivilegesAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "Elevated")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, InstallPrivilegesNodeName, x_InstallPrivilegesAttributes, "")

            Const PerUserNodeName As String = "PerUser"
            Dim x_PerUserAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "auto")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, PerUserNodeName, x_PerUserAttributes, "")

            Const ElevateExecutableNodeName As String = "ElevateExecutable"
            Dim x_ElevateExecutableAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "administrators")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, ElevateExecutableNodeName, x_ElevateExecutableAttributes, "")

            Const UpgradeCodeNodeName As String = "UpgradeCode"
            Dim x_UpgradeCodeAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", uniqueId)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, UpgradeCodeNodeName, x_UpgradeCodeAttributes, "")

            Const ProductIdNodeName As String = "ProductId"
            Dim x_ProductIdAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, ProductIdNodeName, x_ProductIdAttributes, "")

            Const ProductVersionNodeName As String = "ProductVersion"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, ProductVersionNodeName, x_ProductVersionAttributes, "")

            Const ProductNameNodeName As String = "ProductName"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, ProductNameNodeName, x_ProductNameAttributes, "")

            Const ManufacturerNodeName As String = "Manufacturer"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, ManufacturerNodeName, x_ManufacturerAttributes, "")

            Const CommentsNodeName As String = "Comments"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, CommentsNodeName, x_CommentsAttributes, "")

            Const ContactNodeName As String = "Contact"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, ContactNodeName, x_ContactAttributes, "")

            Const HelpLinkNodeName As String = "HelpLink"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, HelpLinkNodeName, x_HelpLinkAttributes, "")

            Const UpdateLinkNodeName As String = "UpdateLink"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, UpdateLinkNodeName, x_UpdateLinkAttributes, "")

            Const AboutLinkNodeName As String = "AboutLink"
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Installer, AboutLinkNodeName, x_AboutLinkAttributes, "")

            Const WrappedInstallerNodeName As String = "WrappedInstaller"
            ' Describes the SFX being wrapped: its full path, empty success codes and
            ' Impersonate=yes.
            Dim x_WrappedInstaller As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), WrappedInstallerNodeName, "")
            Const ExecutableNodeName As String = "Executable"
            Dim x_ExecutableAttributes As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
            x_ExecutableAttributes.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("FileName", sfxSavePath))
            x_ExecutableAttributes.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("SuccessCodes", ""))
            x_ExecutableAttributes.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Impersonate", "yes"))
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_WrappedInstaller, ExecutableNodeName, x_ExecutableAttributes, "")

            Const ApplicationIdNodeName As String = "ApplicationId"
            Dim x_ApplicationIdAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", appIdUnique)
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_WrappedInstaller, ApplicationIdNodeName, x_ApplicationIdAttributes, "")

            Const InstallNodeName As String = "Install"
            ' Install gets an Arguments node with one child per UI level, and all of them have
            ' empty values, so installing adds no extra switches.
            Dim x_Install As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_WrappedInstaller, InstallNodeName, "")

            Const ArgumentsNodeName As String = "Arguments"
            Dim x_Arguments As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Install, ArgumentsNodeName, New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")

            Const x_UILevelNone As String = "UILevelNone"
            Dim x_UILevelNoneAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Arguments, x_UILevelNone, x_UILevelNoneAttributes, "")

            Const x_UILevelBasic As String = "UILevelBasic"
            Dim x_UILevelBasicAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Arguments, x_UILevelBasic, x_UILevelBasicAttributes, "")

            Const x_UILevelReduced As String = "UILevelReduced"
            Dim x_UILevelReducedAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Arguments, x_UILevelReduced, x_UILevelReducedAttributes, "")

            Const x_UILevelFull As String = "UILevelFull"
            Dim x_UILevelFullAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Arguments, x_UILevelFull, x_UILevelFullAttributes, "")

            Const UninstallNodeName As String = "Uninstall"
            ' Uninstall mirrors the Install structure, but every UI level passes -ap
            ' "/verysilent". The same attribute object is reused for all four nodes, so they carry
            ' one identical value.
            Dim x_Uninstall As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_WrappedInstaller, UninstallNodeName, "")
            Dim x_UninstallArguments As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_Uninstall, ArgumentsNodeName, New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
            Dim x_UninstallArgumentsAttributes As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "-ap ""/verysilent""")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_UninstallArguments, x_UILevelNone, x_UninstallArgumentsAttributes, "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_UninstallArguments, x_UILevelBasic, x_UninstallArgumentsAttributes, "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_UninstallArguments, x_UILevelReduced, x_UninstallArgumentsAttributes, "")
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, x_UninstallArguments, x_UILevelFull, x_UninstallArgumentsAttributes, "")

            ' The config must be on disk before the wrapper runs, because the tool reads it
            ' through the config= argument.
            xmlDoc.Save(xmlSavePath)

            ' The wrapper executable lives in a fixed app-data folder. The argument passes the
            ' config path in quotes, for example config="C:\t\x\setup.xml".
            Dim msiWrapperPath As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "MsiWrapperBatch.exe")
            Dim processArgs As String = String.Format("config=""{0}""", xmlSavePath)

            ' ExecuteCMD reports whether the wrapper process started; on that result alone the MSI
            ' is signed and True is returned.
            If ExecuteCMD(ex, msiWrapperPath, processArgs) Then
                If doSignSoftware Then
                    SignSoftware(msiSavePath)
                End If
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Main entry point. It validates the request, prepares a temp folder under
        ''' softwareFolderPath, collects compiler params, builds the self-extracting zip, and writes
        ''' it either to a throwaway folder whose bytes return through outPackageBytes (BytesBuffer)
        ''' or to softwareFolderPath\schemeGUID (Nothing). The return value is simply ex Is Nothing,
        ''' so ex must be Nothing on entry or the call reports failure. schemeGUID needs at least 32
        ''' characters.
        ''' </summary>
        Public Shared Function BuildSoftwarePackage(packageType As SoftwarePackageType, schemeGUID As String, isBrand As Boolean, licBrandName As String, brandFileName As String, archiveName As String, softwareFolderPath As String, softwareTemplateFileInfo As Structures.SoftwareTemplateFileInfo, apr As Byte(), params As String, doSignSoftware As Boolean, outputType As OutputType, ByRef outFileName As String, ByRef outPackageBytes As Byte(), ByRef ex As Exception) As Boolean
            ' MSI output needs a template flagged MSIEnabled; the error message ties that flag to
            ' template versions.
            If packageType = SoftwarePackageType.MSI And Not softwareTemplateFileInfo.MSIEnabled Then
                ex = New Exception("Cannot create MSI package for versions below 8.5.0")
                Return False
            End If
            ' One build makes either the EXE or the MSI package (see the branches below).
            If packageType = SoftwarePackageType.BothEXEandMSI Then
                ex = New Exception("Cannot create EXE and MSI packages in one build")
                Return False
            End If

            ' An empty or Nothing APR buffer is rejected before any folder is touched.
            If apr Is Nothing OrElse apr.Length = 0 Then
                ex = New Exception("Empty APR buffer")
                Return False
            End If

            ' Nothing compares equal to "" in VB, so a Nothing folder also gets the default setups
            ' folder.
            If softwareFolderPath = "" Then softwareFolderPath = "C:/NinjaAutoprovAppData/Setups/"

            HelpersAutoprov.Software.RemoveOldTempFolder___XXX(softwareFolderPath)

            ' Each build works in its own Temp\<guid> subfolder so that concurrent builds don't
            ' share files. The folder is removed at the end of any run that reaches the output
            ' stage.
            Dim tempFolderName As String = HelpersObnorelPublic.Common.NewGUID(16)
            Dim tempFolderPath As String = IO.Path.Combine(softwareFolderPath, "Temp\", tempFolderName)

            If Not HelpersAutoprov.Software.CreateTempFolder(ex, tempFolderPath) Then Return False
            ' The template's existence is checked only after the temp folder has been created.
            If Not IO.File.Exists(softwareTemplateFileInfo.FilePath) Then
                ex = New Exception("SoftwareTemplateFileInfo.FilePath (" & softwareTemplateFileInfo.FilePath & ") does not exist")
                Return False
            End If

            ' Inside the archive the template runs as <brandFileName>.exe next to
            ' <brandFileName>.apr, while the output SFX and MSI are named after archiveName.
            Dim filenameFromApr As String = String.Format("{0}.apr", brandFileName) 'BrandFileName 
            Dim filenameExe As String = String.Format("{0}.exe", brandFileName)
            Dim filenameBrandedSfx As String = String.Format("{0}.exe", archiveName) 'MSI is handled later; also brand is handled later
            Dim filenameMsi As String = String.Format("{0}.msi", archiveName)
            ' Brand builds unpack to %TMP%\melvarex\. Other builds unpack to a folder named after
            ' brandFileName.
            Dim unzipPath As String = String.Format("%TMP%\{0}\", IIf(isBrand, "melvarex", brandFileName))

            'Copy SFX from template to Temp folder
            If Not HelpersObnorelPublic.InOut.CopyFile(ex, softwareTemplateFileInfo.FilePath, IO.Path.Combine(tempFolderPath, filenameExe)) Then Return False

            'Update .INI file
            'Parameters from scheme may have these definitions
            '\CompilerValue\BrandXXX
            '\CompilerValue\SetupXXX
            '\CompilerValue\AutoprovXXX
            'Define parameters & default values
            Dim compilerParams As New List(Of CompilerParam)
            ' The first flag is ForNonBrand and the second is ForIniFile. Ten of these sixteen go
            ' to setup.ini on MSI-enabled templates; CheckLic, CTIChecked, Dir, OTL, StartSoft and
            ' TAPI are always passed as switches. AppIDBrand, BrandMutex and CheckLic are kept off
            ' non-brand command lines, and AppIDBrand and BrandMutex are added back explicitly
            ' further down.
            compilerParams.Add(New CompilerParam(False, True, "\CompilerValue\AppIDBrand"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\Brand"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\BrandSetup"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\BrandDesktop"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\DelBrandDesktop"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\BrandFileName"))
            compilerParams.Add(New CompilerParam(False, True, "\CompilerValue\BrandMutex"))
            compilerParams.Add(New CompilerParam(False, False, "\CompilerValue\CheckLic"))
            compilerParams.Add(New CompilerParam(True, False, "\CompilerValue\CTIChecked"))
            compilerParams.Add(New CompilerParam(True, False, "\CompilerValue\Dir"))
            compilerParams.Add(New CompilerParam(True, False, "\CompilerValue\OTL"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\ShowLicForm"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\ShowCustomForm1"))
            compilerParams.Add(New CompilerParam(True, True, "\CompilerValue\ShowBuildForm"))
            compilerParams.Add(New CompilerParam(True, False, "\CompilerValue\StartSoft"))
            compilerParams.Add(New CompilerParam(True, False, "\CompilerValue\TAPI"))
            'Get compiler param values from scheme parameters
            SetCompilerParamsValues(compilerParams, params)

            ' Rearranges the first 32 characters of schemeGUID into 8-4-4-4-12 groups joined by
            ' dashes. Substring throws if schemeGUID is shorter than that, and anything past
            ' character 32 is dropped.
            Dim schemeGUIDFormated As String = String.Format("{{{{{0}-{1}-{2}-{3}-{4}}}", schemeGUID.Substring(0, 8), schemeGUID.Substring(8, 4), schemeGUID.Substring(12, 4), schemeGUID.Substring(16, 4), schemeGUID.Substring(20, 12))

            ' Find always succeeds because every key is added above; removing a key from that list
            ' would make .Value throw here and below.
            Dim brandFileNameValue As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\BrandFileName").Value
            ' When a non-brand build sets BrandFileName, AppIDBrand is replaced with the formatted
            ' scheme GUID and BrandMutex with the raw GUID, overriding the scheme's values. These
            ' values then reach setup.ini and the MSI application id.
            If Not isBrand And brandFileNameValue > "" Then
                Dim compilerParamAppidBrand As CompilerParam = compilerParams.Find(Function(x) Equals(x.ParamLong, "\CompilerValue\AppIDBrand"))
                If Not compilerParamAppidBrand Is Nothing Then compilerParamAppidBrand.Value = schemeGUIDFormated
                Dim compilerParamMutexBrand As CompilerParam = compilerParams.Find(Function(x) Equals(x.ParamLong, "\CompilerValue\BrandMutex"))
                If Not compilerParamMutexBrand Is Nothing Then compilerParamMutexBrand.Value = schemeGUID
            End If

            ' BrandDesktop becomes the product, description and title in the version resources,
            ' and the start of the MSI product name.
            Dim brandDesktop As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\BrandDesktop").Value
            Dim appIdBrandValue_WithCurlyBraces As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\AppIDBrand").Value
            ' All braces are stripped, so {ABC} gives ABC, which BuildMSI then hashes and suffixes
            ' with _is1.
            Dim appIdBrandValue_WithoutCurlyBraces As String = Replace(Replace(appIdBrandValue_WithCurlyBraces, "{", ""), "}", "") 'without {}
            ' For example, BrandDesktop Desk and template version 8.5.0 give "Desk 8.5.0", which
            ' is passed to BuildMSI as the product name.
            Dim productVersion As String = String.Format("{0} {1}", brandDesktop, softwareTemplateFileInfo.ProductVersion)

            'zip the output file
            Dim zip As New Chilkat.Zip
            ' The unlock call has to come before the zip is filled and written.
            zip.UnlockComponent("CHILKAT_ZIP_UNLOCK_CODE")

            ' The template copy is signed before it is added, so the signed bytes are the ones
            ' that get packed.
            If doSignSoftware Then SignSoftware(IO.Path.Combine(tempFolderPath, filenameExe))
            zip.AppendOneFileOrDir(IO.Path.Combine(tempFolderPath, filenameExe), False)
            ' The APR buffer goes in from memory under <brandFileName>.apr, beside the executable.
            zip.AppendData(filenameFromApr, apr)

            'zip the ini file
            If softwareTemplateFileInfo.MSIEnabled Then
                ' setup.ini is packed only for MSI-enabled templates; for other templates the same
                ' values travel as switches (see onlyApplyInnoSetupParams). The text is a blank
                ' line, [Brand], another blank line, then one ShortName=Value line per ini param,
                ' such as Brand=X. Values are written raw, even when empty.
                Dim sb As New Text.StringBuilder
                sb.AppendLine()
                sb.Append("[Brand]")
                sb.AppendLine()
                For Each compilerParam As CompilerParam In compilerParams.FindAll(Function(x) x.ForIniFile)
                    sb.AppendLine()
                    sb.AppendFormat("{0}={1}", compilerParam.ParamShort, compilerParam.Value)
                Next
                ' Relative to the unzip folder, "..\melvarex\" is the unzip folder itself for
                ' brand builds and a sibling folder for the others. The db files and the default
                ' icon use the same prefix.
                Dim iniFilePathInZip As String = "..\melvarex\setup.ini"
                zip.AppendString(iniFilePathInZip, sb.ToString)
            End If

            'zip files from db
            Dim files As List(Of Structures.DB.File) = HelpersAutoprov.Queries.DB.Files.GetFiles(schemeGUID, True)
            For Each File As Structures.DB.File In files
                Dim filePathInZip As String = String.Format("..\melvarex\{0}", File.FileName)
                zip.AppendData(filePathInZip, File.FileBytes)
            Next

            Dim icoFilePath As String = ""
            ' The first scheme file ending in .ico, matched case-insensitively, becomes the SFX
            ' icon; otherwise a default icon from the web application's App_Data folder is used.
            Dim icoFile As Structures.DB.File = files.Find(Function(x) x.FileName.EndsWith(".ico", True, System.Globalization.CultureInfo.InvariantCulture))
            If icoFile Is Nothing Then

                Const ICOFileName As String = "NinjaEnt.ico"
                ' HttpContext.Current is set only while a web request is being served, so this
                ' branch has to run inside one.
                Dim icoPath As String = IO.Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, "App_Data\", ICOFileName)
                icoFilePath = icoPath
                Dim errMsg As String = ""
                Dim bytesIco As Byte() = HelpersObnorelPublic.InOut.FileToByteArray(errMsg, icoPath)
                ' The default icon is packed only when it could be read, but its path is used as
                ' the SFX icon either way.
                If Not bytesIco Is Nothing AndAlso bytesIco.Length > 0 Then
                    Dim icoPathInZip As String = String.Format("..\melvarex\{0}", ICOFileName)
                    zip.AppendData(icoPathInZip, bytesIco)
                End If

            Else

                ' A scheme icon exists only in memory, so it is written into the temp folder to
                ' give ExeIconFile a real path. It was already packed above along with the other
                ' files.
                icoFilePath = IO.Path.Combine(tempFolderPath, icoFile.FileName)
                Dim errMsg As String = ""
                HelpersObnorelPublic.InOut.BytesToFile(errMsg, icoFile.FileBytes, icoFilePath)

            End If

            ' The SFX runs with no interface, no progress display and no finish notice. It
            ' extracts to unzipPath, runs the template exe and waits for it to finish. Code page
            ' 65001 is UTF-8, used for the file names in the archive.
            With zip
                .AutoTemp = False
                .ExeSilentProgress = True
                .ExeNoInterface = True
                .ExeFinishNotifier = False
                .ExeWaitForSetup = True
                .TempDir = softwareFolderPath
                .AutoRun = filenameExe
                .ExeUnzipDir = unzipPath
                .ExeIconFile = icoFilePath
                .OemCodePage = 65001
            End With

            Dim autoRunParams As New Text.StringBuilder
            ' A template that is not MSI-enabled gets no setup.ini, so its ini params must also
            ' travel as switches.
            Dim onlyApplyInnoSetupParams As Boolean = Not softwareTemplateFileInfo.MSIEnabled
            ' Brand builds pass every param; non-brand builds pass only the ForNonBrand ones.
            For Each compilerParam As CompilerParam In compilerParams.FindAll(Function(x)
                                                                                  Return IIf(isBrand, True, x.ForNonBrand)
                                                                              End Function)
                ' Empty values are skipped. A param goes on the command line when it isn't an ini
                ' param or when there is no ini. For example, Dir set to C:\App becomes
                ' /Dir="C:\App", while Brand on an MSI-enabled template goes only to setup.ini.
                If compilerParam.Value > "" Then
                    If Not compilerParam.ForIniFile Or (compilerParam.ForIniFile And onlyApplyInnoSetupParams) Then
                        autoRunParams.AppendFormat(" /{0}=""{1}""", compilerParam.ParamShort, AutoRunValue(compilerParam.Value))
                    End If
                End If
            Next

            ' Deployment 1 adds /silent and 2 adds /verysilent; any other value, including empty,
            ' adds nothing.
            Dim deployment As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Deployment", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            If deployment = "1" Then
                autoRunParams.Append(" /silent")
            ElseIf deployment = "2" Then
                autoRunParams.Append(" /verysilent")
            End If

            '/mergetasks="!desktopicon, !quicklaunchicon"
            Dim mergeTasks As New ArrayList
            ' Only the exact string 1 counts. With both NoDesktopICOs and NoWinStartGroup set to
            ' 1, the switch becomes /mergetasks="!desktopicon, !quicklaunchicon,
            ' !createwinstartgroup".
            Dim noDesktopIcons As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\NoDesktopICOs", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            If noDesktopIcons = "1" Then
                mergeTasks.Add("!desktopicon")
                mergeTasks.Add("!quicklaunchicon")
            End If

            Dim noWinStartGroup As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\NoWinStartGroup", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            If noWinStartGroup = "1" Then
                mergeTasks.Add("!createwinstartgroup")
            End If

            ' The switch is left out entirely when no task was excluded.
            If mergeTasks.Count > 0 Then
                autoRunParams.AppendFormat(" /mergetasks=""{0}""", HelpersObnorelPublic.Common.ArrayToString(mergeTasks, ", "))
            End If

            ' Mirrors the override above. AppIDBrand and BrandMutex are not ForNonBrand, so the
            ' loop skipped them for non-brand builds, and they are added here with the formatted
            ' and raw scheme GUID.
            If Not isBrand And brandFileNameValue > "" Then
                Dim appIdBrandParamName As String = "\CompilerValue\AppIDBrand"
                Dim brandMutexParamName As String = "\CompilerValue\BrandMutex"
                ' Both names are fixed literals containing a backslash, so these lines always
                ' reduce them to AppIDBrand and BrandMutex, the same way SetCompilerParamsValues
                ' derives ParamShort.
                If appIdBrandParamName > "" AndAlso appIdBrandParamName.IndexOf("\") > -1 Then appIdBrandParamName = appIdBrandParamName.Substring(appIdBrandParamName.LastIndexOf("\") + 1)
                If brandMutexParamName > "" AndAlso brandMutexParamName.IndexOf("\") > -1 Then brandMutexParamName = brandMutexParamName.Substring(brandMutexParamName.LastIndexOf("\") + 1)

                autoRunParams.AppendFormat(" /{0}=""{1}""", appIdBrandParamName, AutoRunValue(schemeGUIDFormated))
                autoRunParams.AppendFormat(" /{0}=""{1}""", brandMutexParamName, AutoRunValue(schemeGUID))

            End If

            ' AutoRunParams is assigned only when at least one switch was built.
            If autoRunParams.Length > 0 Then zip.AutoRunParams = autoRunParams.ToString

            ' BytesBuffer builds in a throwaway folder and returns the bytes; Nothing keeps the
            ' files in softwareFolderPath\schemeGUID.
            Select Case outputType
                Case OutputType.BytesBuffer

                    ' outFileName stays as the archive's .exe name unless an MSI is built
                    ' successfully below.
                    outFileName = filenameBrandedSfx
                    ' A second random folder holds the output, and the Finally block deletes it in
                    ' every case, so the bytes must be read before the Try ends.
                    Dim tempFolderPath_Orig As String = IO.Path.Combine(softwareFolderPath, "Temp\", HelpersObnorelPublic.Common.NewGUID(16))
                    Dim newSfxSavePath As String = IO.Path.Combine(tempFolderPath_Orig, filenameBrandedSfx)
                    Dim outputFolder As New IO.DirectoryInfo(tempFolderPath_Orig)
                    Try
                        outputFolder.Create()
                        If Not zip.WriteExe(newSfxSavePath) Then Throw New Exception("Cannot write: " & newSfxSavePath)
                        ' The zip is disposed right after writing, so nothing after this point may
                        ' use it.
                        zip.Dispose()
                        ' Version resources are stamped before signing, because any change to the
                        ' file after signing would invalidate the signature.
                        PatchSoftwareInfo(newSfxSavePath, softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, brandDesktop, brandDesktop, brandDesktop)
                        If doSignSoftware Then SignSoftware(newSfxSavePath)

                        If packageType = SoftwarePackageType.EXE Then

                            ' FileToByteArray reports problems through ex, so a read failure shows
                            ' up in the return value.
                            outPackageBytes = HelpersObnorelPublic.InOut.FileToByteArray(ex, newSfxSavePath)

                        ElseIf packageType = SoftwarePackageType.MSI Then

                            ' MSI names carry version and build, so version 8.5.0, build 12 and
                            ' archive setup give 8.5.0___12___setup.msi.
                            filenameMsi = String.Format("{0}___{1}___{2}.msi", softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, archiveName)

                            Dim msiSavePath As String = IO.Path.Combine(tempFolderPath_Orig, filenameMsi)
                            ' When BuildMSI returns False, outFileName keeps the .exe name and no
                            ' bytes are returned.
                            If BuildMSI(ex, msiSavePath, newSfxSavePath, appIdBrandValue_WithoutCurlyBraces, productVersion, params, doSignSoftware) Then
                                outFileName = filenameMsi
                                outPackageBytes = HelpersObnorelPublic.InOut.FileToByteArray(ex, msiSavePath)
                            End If
                        End If

                    Catch ex2 As Exception
                        ' Every failure inside the block, including the write error thrown above,
                        ' ends up in ex.
                        ex = ex2
                    Finally
                        HelpersObnorelPublic.InOut.DeleteDirectory(tempFolderPath_Orig)
                    End Try


                Case OutputType.Nothing
                    ' Persistent output goes to a folder named after the scheme GUID, created on
                    ' first use; a creation failure is recorded in ex.
                    Dim tempFolderPath_Group As String = IO.Path.Combine(softwareFolderPath, schemeGUID)
                    Dim outputFolder As New IO.DirectoryInfo(tempFolderPath_Group)
                    If Not outputFolder.Exists Then
                        Try
                            outputFolder.Create()
                        Catch ex2 As Exception
                            ex = New Exception("Cannot create: " & tempFolderPath_Group, ex2)
                        End Try
                    End If

                    ' EXE names follow the same version___build___archive pattern as MSI names.
                    filenameBrandedSfx = String.Format("{0}___{1}___{2}.exe", softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, archiveName)

                    If packageType = SoftwarePackageType.EXE Then
                        Dim newSfxSavePath As String = IO.Path.Combine(outputFolder.FullName, filenameBrandedSfx)
                        Dim tempfile As New IO.FileInfo(newSfxSavePath)
                        ' An existing file with the same name is kept by renaming it with its
                        ' last-write time, so name.exe becomes name_yyyyMMddHHmmss.exe with that
                        ' time's digits filled in.
                        If tempfile.Exists Then
                            Dim lastWriteTime As DateTime = tempfile.LastWriteTime
                            Dim filename As String = newSfxSavePath.Substring(0, newSfxSavePath.LastIndexOf("."))
                            filename = String.Format("{0}_{1:yyyyMMddHHmmss}{2}", filename, lastWriteTime, tempfile.Extension)
                            tempfile.MoveTo(filename)
                        End If

                        ' From here each step runs only while ex is still Nothing, so any earlier
                        ' error, including a failed folder creation, skips patching and signing.
                        If Not zip.WriteExe(newSfxSavePath) Then ex = New Exception("Cannot write: " & newSfxSavePath)
                        zip.Dispose()
                        If ex Is Nothing Then PatchSoftwareInfo(newSfxSavePath, softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, brandDesktop, brandDesktop, brandDesktop)
                        If ex Is Nothing AndAlso doSignSoftware Then SignSoftware(newSfxSavePath)

                    ElseIf packageType = SoftwarePackageType.MSI Then
                        ' Every .msi already in the scheme folder is deleted first, so the folder
                        ' holds at most the newest MSI.
                        For Each existingOlderMSIs As String In IO.Directory.GetFiles(outputFolder.FullName, "*.msi", IO.SearchOption.TopDirectoryOnly)
                            HelpersObnorelPublic.InOut.DeleteFile(existingOlderMSIs)
                        Next


                        ' For MSI output the SFX lives only in the build temp folder, which is
                        ' deleted below, so only the MSI remains in the scheme folder.
                        Dim newSfxSavePath As String = IO.Path.Combine(tempFolderPath, filenameBrandedSfx)
                        If Not zip.WriteExe(newSfxSavePath) Then ex = New Exception("Cannot write: " & newSfxSavePath)
                        zip.Dispose()
                        If ex Is Nothing Then PatchSoftwareInfo(newSfxSavePath, softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, brandDesktop, brandDesktop, brandDesktop)
                        If ex Is Nothing AndAlso doSignSoftware Then SignSoftware(newSfxSavePath)

                        filenameMsi = String.Format("{0}___{1}___{2}.msi", softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, archiveName)
                        Dim msiSavePath As String = IO.Path.Combine(outputFolder.FullName, filenameMsi)
                        ' BuildMSI reports its errors through ex, which feeds the final result.
                        If ex Is Nothing Then BuildMSI(ex, msiSavePath, newSfxSavePath, appIdBrandValue_WithoutCurlyBraces, productVersion, params, doSignSoftware)

                    End If

            End Select

            ' The build temp folder, holding the template copy and any icon written there, is
            ' removed for both output types.
            HelpersObnorelPublic.InOut.DeleteDirectory(tempFolderPath)

            ' Success is judged only by ex, which every branch above uses to carry its errors.
            Return ex Is Nothing

        End Function

        ''' <summary>
        ''' Fills ParamShort and Value for each param. ParamShort is the text after the last
        ''' backslash, so \CompilerValue\BrandSetup gives BrandSetup; a key with no backslash leaves
        ''' ParamShort empty. Value is whatever GetParamValue returns for the full key.
        ''' </summary>
        Private Shared Sub SetCompilerParamsValues(ByRef compilerParams As List(Of CompilerParam), params As String)
            For Each compilerParam As CompilerParam In compilerParams
                If compilerParam.ParamLong > "" AndAlso compilerParam.ParamLong.IndexOf("\") > -1 Then compilerParam.ParamShort = compilerParam.ParamLong.Substring(compilerParam.ParamLong.LastIndexOf("\") + 1)
                compilerParam.Value = HelpersAutoprov.Params.GetParamValue(params, compilerParam.ParamLong, HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
            Next
        End Sub

        ''' <summary>
        ''' Stamps version resources onto an executable by running the version patcher tool. File
        ''' version and product version are both version.build, so 8.5.0 and 12 give 8.5.0.12. The
        ''' product name is product followed by versionNumber. Errors never propagate; they are only
        ''' logged when the config enables it.
        ''' </summary>
        Public Shared Sub PatchSoftwareInfo(filePath As String, versionNumber As String, buildNumber As String, product As String, description As String, title As String)
            'Properties >
            ' Details >
            '  Product Version:	6.4.2.1
            '  File Version:	6.4.2.1

            Const languageId As String = "1033"
            Dim copyright As String = String.Format("Copyright © {0} Fabrikam Networks", Today.Year)
            Const company As String = "Fabrikam Networks"
            Dim fileVersion As String = String.Format("{0}.{1}", versionNumber, buildNumber)
            Dim productVersion As String = String.Format("{0}.{1}", versionNumber, buildNumber)
            Dim productName As String = String.Format("{0} {1}", product, versionNumber)

            Dim filenameVersionPatcher As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "verpatch.exe")
            ' Each free-text value goes through QuoteArgument, so spaces or quotes in a product
            ' name cannot split the argument list. The language id 1033 (US English) is passed
            ' unquoted.
            Dim processArgs As String = String.Format("{0} {1} /pv {2} /langid {3} /s copyright {4} /s product {5} /s desc {6} /s company {7} /s title {8}", QuoteArgument(filePath), QuoteArgument(fileVersion), QuoteArgument(productVersion), languageId, QuoteArgument(copyright), QuoteArgument(productName), QuoteArgument(description), QuoteArgument(company), QuoteArgument(title))
            Dim errMSg As String = ""
            Try
                Dim psi As New ProcessStartInfo
                With psi
                    .FileName = filenameVersionPatcher
                    .Arguments = processArgs
                    .UseShellExecute = False
                    .RedirectStandardInput = True
                    .RedirectStandardOutput = True
                    .RedirectStandardError = True
                End With

                Dim p As New Process
                p.StartInfo = psi


                ' Only an exception from starting or waiting on the tool reaches the log.
                p.Start()

                'Wait for the process to exit
                p.WaitForExit()


                p.Dispose()
                p.Close()

            Catch ex As Exception
                errMSg = ex.Message
                ' Logging is controlled by the LogSoftwarePatchInfo setting.
                If Config.GetConfig(False, 0).LogSoftwarePatchInfo Then HelpersAutoprov.Log.SoftwarePatchVersion(errMSg)
            End Try
        End Sub

        ''' <summary>
        ''' Signs a file with the signing tool and a PFX certificate. A PFX already in the app-data
        ''' folder is used in place. Otherwise the certificate is taken from the embedded resources,
        ''' written to a fresh file there and deleted after signing. Failures are never thrown; they
        ''' are only logged when LogSoftwareSign is on.
        ''' </summary>
        Public Shared Sub SignSoftware(pathFileToSign As String)

            Dim pathPfx As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "codesigning.pfx")
            Dim pathCert As String = ""
            Dim pfxExists As Boolean = False

            If New IO.FileInfo(pathPfx).Exists Then
                pathCert = pathPfx
                pfxExists = True
            Else
                'security reasons. File will be copied, signed, and deleted right away.
                Dim pfxBytes As Byte() = Resources.GetFile("codesigning.pfx", True, NinjaTools.BufferCryptType.bctBlowFish)
                ' A fresh NewGUID file name keeps separate signings from writing to the same
                ' certificate file.
                Dim tempCertPath As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", HelpersObnorelPublic.Common.NewGUID(16))
                Dim errMsg As String = ""
                HelpersObnorelPublic.InOut.BytesToFile(errMsg, pfxBytes, tempCertPath)
                pathCert = tempCertPath
            End If

            ' The arguments are sign /v, the certificate file, its password, a timestamp server
            ' given with /tr, and then the quoted target file.
            Dim pfx As String = String.Format("/f {0}", QuoteArgument(pathCert))
            Dim pw As String = String.Format("/p {0}", "CODE_SIGNING_PASSWORD")
            Dim tr As String = String.Format("/tr {0}", "http://timestamp.comodoca.com")

            Dim filenameSignTool As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "signtool.exe")
            Dim processArgs As String = String.Format("sign /v {0} {1} {2} {3}", pfx, pw, tr, QuoteArgument(pathFileToSign))
            Dim err As Exception = Nothing
            ' A local exception variable keeps signing errors out of the caller's ex, so a failed
            ' signing does not change the results of BuildMSI or BuildSoftwarePackage.
            ExecuteCMD(err, filenameSignTool, processArgs)

            'security reasons. Was copied a while ago. It's time to remove it.
            If Not pfxExists Then HelpersObnorelPublic.InOut.DeleteFile(pathCert)

            ' err is set only when ExecuteCMD catches an exception, so a tool that starts but
            ' fails to sign logs nothing.
            If Config.GetConfig(False, 0).LogSoftwareSign AndAlso err IsNot Nothing Then HelpersAutoprov.Log.SoftwareSign(err.Message)

        End Sub

        ''' <summary>
        ''' Runs a console tool and waits for it to exit. Standard output is read to the end before
        ''' waiting, so the child cannot block on a full output pipe; the text is then discarded.
        ''' Returns True once the process has started, even if a later step throws; any exception is
        ''' returned through ex.
        ''' </summary>
        Public Shared Function ExecuteCMD(ByRef ex As Exception, processPath As String, processArgs As String) As Boolean

            Dim ProcessStarted As Boolean = False

            Try
                Dim psi As New ProcessStartInfo
                With psi
                    .FileName = processPath
                    .Arguments = processArgs
                    .UseShellExecute = False
                    .RedirectStandardInput = True
                    .RedirectStandardOutput = True
                    .RedirectStandardError = True
                End With

                Dim p As New Process
                p.StartInfo = psi


                ' An exception from Start leaves ProcessStarted False, and the catch below hands
                ' it to the caller.
                ProcessStarted = p.Start()

                'The reason for caching is that once the process object ends the stream is closed...therefore you cannot call ReadToEnd after it closes. This applies to both normal and asynchronous streams.
                Dim stdOutput As IO.StreamReader = p.StandardOutput

                'Read the console messages
                Dim outputString As String = stdOutput.ReadToEnd() 'any console message

                'Important to close objects after all the read operations have completed otherwise the stream is closed
                stdOutput.Dispose()
                stdOutput.Close()

                'Wait for the process to exit
                p.WaitForExit()


                p.Dispose()
                p.Close()

            Catch ex2 As Exception
                ex = ex2
            End Try

            Return ProcessStarted

        End Function

        ''' <summary>
        ''' Nothing writes the package into softwareFolderPath\schemeGUID; BytesBuffer returns it
        ''' through outPackageBytes and deletes its files.
        ''' </summary>
        Public Enum OutputType
            [Nothing]
            BytesBuffer
        End Enum

        ''' <summary>
        ''' BuildSoftwarePackage rejects BothEXEandMSI, so each call produces either an EXE or an
        ''' MSI.
        ''' </summary>
        Public Enum SoftwarePackageType
            EXE = 1
            MSI = 2
            BothEXEandMSI = 9
        End Enum

    End Class

End Namespace
