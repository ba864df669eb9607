' Works out naming and licensing values for a software package, builds its APR bytes, and finds
' the setup template executable to build from. GenerateAPR calls SetValues to get the file,
' archive and check-exe names from the line-break separated params text. It then hands these to
' Software.GenerateAPR through its brand or original overload. Versions are compared as one
' integer, major*1000000 + minor*1000 + build. The same encoding picks the newest template file
' and sets the MSIEnabled flag.
Imports HelpersAutoprov.Params
Namespace HelpersAutoprov
    Public Class SoftwareNEW
        ''' <param name="license">XLicense</param>
        ''' <param name="isBrand">Indicates if Brand or Original Software</param>
        ''' <param name="brandID">Brand ID</param>
        ''' <param name="params">Params without Hidden params</param>
        ''' <param name="brandFileName">out parameter</param>
        ''' <param name="archiveName">out parameter</param>
        ''' <param name="checkExeName">out parameter</param>
        ''' <param name="licenseValidation">out parameter if license validation is enabled</param>
        Public Shared Sub SetValues(license As XLicense.Lic, ByVal isBrand As Boolean, ByVal brandID As Integer, ByVal params As String,
                                    ByRef brandFileName As String, ByRef archiveName As String, ByRef checkExeName As String, ByRef licenseValidation As Boolean)
            ' The brand path reads a check-exe name and the license-validation flag. The original
            ' path reads a brand file name, builds checkExeName from it and turns license
            ' validation off. checkExeName is not assigned on the brand path, so the caller keeps
            ' whatever value it passed in.
            If isBrand Then
                'Brand
                brandFileName = GetParamValue(params, "\Brand\CheckExeName", paramsListDelimiter.LineBreak)
                If brandFileName > "" Then
                    If brandFileName.IndexOf(".") > -1 Then
                        Dim extension As String = Right(brandFileName, brandFileName.Length - brandFileName.LastIndexOf("."))
                        If extension > "" Then
                            If extension.Length = 4 Then brandFileName = Left(brandFileName, brandFileName.LastIndexOf("."))
                        End If
                    End If
                End If
                ' Only the exact value "1" enables validation. A missing parameter or any other
                ' text gives False.
                licenseValidation = GetParamValue(params, "\CompilerValue\LicenseValidation\Enabled", paramsListDelimiter.LineBreak) = "1"
            Else
                'Original Software
                brandFileName = GetParamValue(params, "\CompilerValue\BrandFileName", paramsListDelimiter.LineBreak)
                If brandFileName > "" Then checkExeName = String.Format("{0}.exe", brandFileName)
                licenseValidation = False ' if it is Original Software licenseValidation is always 0, no need to update it
            End If
            ' Both paths read the archive name from the same key.
            archiveName = GetParamValue(params, "\CompilerValue\ArchiveName", paramsListDelimiter.LineBreak)

            'Brand Name
            Dim brandName As String = ""
            ' Brands(0) is matched without any condition, so the list must hold at least one
            ' entry. The second brand counts only if it exists and is enabled. If neither brand
            ' matches, brandName stays empty.
            If brandID = license.Brands(0).BrandID Then
                brandName = license.Brands(0).BrandName
            ElseIf license.Brands.Count > 1 AndAlso license.Brands(1).Enabled AndAlso brandID = license.Brands(1).BrandID Then
                brandName = license.Brands(1).BrandName
            End If

            ' The brand name is used only when the params gave no file or archive name, so
            ' explicit params win.
            If brandFileName = "" Then brandFileName = brandName
            If archiveName = "" Then archiveName = brandName
        End Sub

        Public Shared Function GenerateAPR(license As XLicense.Lic, softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType, _
                                    templateVersion As Integer, enableLowerThanMinVersion As Boolean,
                                    scheme As AutoprovLibs.v2.Structures.DB.Scheme, paramsE As String, paramsG As String, moreParams As String, isFromRequestURL As Boolean) As Byte()
            ' ACS provisioning needs both the scheme flag and the licensed module.
            Dim enable_ACS_Provisioning As Boolean = scheme.ACSActive And XLicense.ModuleIsenabled(license, XLicense.Enums.Modules.ACS_Provisioning)
            Dim fetchUrlSequence As AutoprovConsts.fetchUrlSequence = scheme.fetchUrlSequence
            ' Branding needs both the scheme flag and the license flag. It is therefore off for a
            ' branded scheme under a license without branding.
            Dim isBrand As Boolean = scheme.isBrand And license.enableBranding 'True If Brand = True And EnableBranding = True
            Dim brandFileName As String = "", archiveName As String = "", checkExeName As String = ""
            Dim licenseValidation As Boolean = False
            ' Only paramsE is searched for these values. paramsG and moreParams are not consulted
            ' here.
            SetValues(license, isBrand, scheme.brandId, paramsE, brandFileName, archiveName, checkExeName, licenseValidation)

            Dim APRfilename As String = ""
            Dim arrAPRbytes() As Byte = Nothing

            ' The brand overload gets the params already parsed into an AprParam list. The
            ' original overload gets the individual compiler values plus checkExeName and
            ' licenseValidation from SetValues.
            If license.enableBranding And isBrand Then
                Dim aprParams As List(Of PhoneParams.AprParam) = PhoneParams.GetDbAprParams(paramsE, paramsG, moreParams)
                arrAPRbytes = Software.GenerateAPR(APRfilename, softwarePackageType, templateVersion, enableLowerThanMinVersion, False, scheme.GUID, aprParams, license)
            Else
                'original
                Dim skipSIPUserDatainFetchURL As Boolean = GetParamValue(paramsE, "\CompilerValue\SkipSIPUserDatainFetchURL", paramsListDelimiter.LineBreak) = "1"
                Dim skipSIPUserPWDinFetchURL As Boolean = GetParamValue(paramsE, "\CompilerValue\SkipSIPUserPWDinFetchURL", paramsListDelimiter.LineBreak) = "1"
                Dim ParamSalt As String = GetParamValue(paramsE, "\WebApp\ParamSalt", paramsListDelimiter.LineBreak)
                arrAPRbytes = Software.GenerateAPR(APRfilename, softwarePackageType, templateVersion, enableLowerThanMinVersion, False, scheme.GUID, scheme.brandId, license,
                                          fetchUrlSequence, checkExeName, licenseValidation, ParamSalt, skipSIPUserDatainFetchURL,
                                          skipSIPUserPWDinFetchURL, enable_ACS_Provisioning, "", "", isFromRequestURL, moreParams)
            End If

            ' The result is whatever the chosen Software.GenerateAPR overload returned.
            ' APRfilename is passed in but not used further here.
            Return arrAPRbytes
        End Function

        Public Shared Function SoftwareVersionToInteger(ByVal versionInfo As System.Diagnostics.FileVersionInfo) As Integer
            ' Uses the same encoding as the string overload, so file versions and typed versions
            ' compare directly. File version 6.5.3 gives 6005003.
            Return versionInfo.FileMajorPart * 1000000 + versionInfo.FileMinorPart * 1000 + versionInfo.FileBuildPart
        End Function

        ''' <summary>
        ''' We can receive for version: "6", "6.5", "6.5.0"
        ''' If one of doted levels not provided we assume that it is 0: 6 = 6.0.0
        ''' </summary>
        ''' <returns>integer corresponding for a version</returns>
        Public Shared Function SoftwareVersionToInteger(ByVal version As String) As Integer
            ' "6.5" splits into two parts and gives 6005000. "6" gives 6000000. A part that is not
            ' numeric adds nothing, so "6.x.2" gives 6000002, and an empty string gives 0.
            Dim v() = Split(version, ".")
            Dim i = 0
            If v.Length > 0 AndAlso IsNumeric(v(0)) Then i = i + CInt(v(0)) * 1000000
            If v.Length > 1 AndAlso IsNumeric(v(1)) Then i = i + CInt(v(1)) * 1000
            If v.Length > 2 AndAlso IsNumeric(v(2)) Then i = i + CInt(v(2))
            Return i
        End Function

        Public Shared Function EnableThisVersionToBeCompiled(ByVal version As String, ByVal enableLowerThanMinVersion As Boolean) As Boolean
            ' Converts the text with the same rules as SoftwareVersionToInteger, so a partial
            ' version such as "6.5" counts as 6.5.0.
            Return EnableThisVersionToBeCompiled(SoftwareVersionToInteger(version), enableLowerThanMinVersion)
        End Function

        Public Shared Function EnableThisVersionToBeCompiled(ByVal version As Integer, ByVal enableLowerThanMinVersion As Boolean) As Boolean
            ' The override flag bypasses the minimum check completely.
            If enableLowerThanMinVersion Then Return True
            ' The minimum is 6005003. Any lower version is rejected unless the override flag is
            ' set.
            Dim MinVersion As Integer = SoftwareVersionToInteger("6.5.3")
            Return version >= MinVersion
        End Function

        ''' <summary>
        ''' Returns a filled record only when the file exists and has both a product version and a
        ''' file version. Otherwise it returns an empty record, which callers receive in place of
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetVersionInfo(ByVal filePath As String, ByVal isAlternativeSetup As Boolean) As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
            If IO.File.Exists(filePath) Then
                Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(filePath)
                'FilePath: C:\NinjaAutoprovAppData\Templates\XTenAutoprov6.4833.exe
                'FileName: XTenAutoprov6.4833.exe
                'ProductVersion: 6.4833.0.Original
                'FileVersion: 7096
                'FileMajorPart: 6
                'FileMinorPart: 4833
                'ProductMajorPart: 6
                'ProductMinorPart: 4833
                '1. Release Date: Apr 13, 2013
                '2. Version Range: From 5.433.1 up to 6.5.0.52
                '3. Filename Extension: ".exe"
                '4. Examples: "XTenAutoprov5.8360.exe", "XTenAutoprov6.4833.exe", "XTenAutoprov8.3000.exe"

                If versionInfo IsNot Nothing AndAlso versionInfo.ProductVersion IsNot Nothing AndAlso versionInfo.FileVersion IsNot Nothing Then
                    Dim result As New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
                    ' Takes the text after the last backslash. A path built with forward slashes
                    ' would keep its full text here.
                    result.FileName = filePath.Substring(filePath.LastIndexOf("\") + 1)
                    result.FilePath = filePath
                    result.ProductVersion = versionInfo.ProductVersion.Trim
                    result.BuildNumber = versionInfo.FileVersion.Trim
                    ' With FileMajorPart 8, FileMinorPart 5 and FileBuildPart 0, this gives
                    ' 8005000, the MSI threshold on the next line.
                    result.SoftwareVersionInt = versionInfo.FileMajorPart * 1000000 + versionInfo.FileMinorPart * 1000 + versionInfo.FileBuildPart
                    ' An alternative setup always counts as MSI-enabled, whatever its version.
                    result.MSIEnabled = isAlternativeSetup Or result.SoftwareVersionInt >= 8005000 '8005000 - is a software version that allows to stat using MSI configuration
                    Return result
                End If
            End If
            Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
        End Function

        Public Shared Function GetVersionInfo(ByVal brandName As String, ByVal setupTemplateVersion As String,
                                              ByVal compilerValue_AlternativeSetup As String, ByVal compilerValue_SetupTemplate As String) As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
            'Looks for version info
            '1. Looks for alternative Setup
            '2. Looks for setup template
            '3. Looks for template file on C:\NinjaAutoprovAppData\Templates\ by name
            If compilerValue_AlternativeSetup > "" Then
                ' An explicit alternative setup path takes priority over the template path and
                ' over any folder scan. It is passed with the alternative flag set.
                Return GetVersionInfo(compilerValue_AlternativeSetup, True)
            ElseIf compilerValue_SetupTemplate > "" Then
                Return GetVersionInfo(compilerValue_SetupTemplate, False)
            Else
                'Lets find all files into that folder and select proper one by:
                '    1 - same version and same build number
                '    2 - latest by version and build number
                'Plz note that Brand check executables does not contain Build Number in its names

                Dim workingDir As New IO.DirectoryInfo("C:/NinjaAutoprovAppData/Templates/")
                ' The folder is created first so that GetFiles below finds an empty folder rather
                ' than failing on a missing one.
                If Not IO.Directory.Exists(workingDir.FullName) Then
                    IO.Directory.CreateDirectory(workingDir.FullName)
                End If
                Dim list As New List(Of AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo)
                ' The wildcard pattern can also match names with longer extensions. The
                ' case-insensitive check on the next line keeps only names that contain the brand
                ' name and end in ".exe".
                For Each fi As IO.FileInfo In workingDir.GetFiles(String.Format("{0}*.exe", brandName), IO.SearchOption.TopDirectoryOnly)
                    If (fi.Name.ToLower.IndexOf(brandName.ToLower) > -1) And (fi.Extension.ToLower = ".exe") Then
                        ' A file without usable version info still adds an empty record to the
                        ' list.
                        list.Add(GetVersionInfo(fi.FullName, False))
                    End If
                Next

                Dim result As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo = Nothing
                If setupTemplateVersion > "" Then
                    ' Expects the form "ProductVersion/BuildNumber", for example
                    ' "6.4833.0.Original/7096", and matches both parts exactly. Text without a
                    ' slash skips the exact match and falls through to the newest file.
                    If setupTemplateVersion.IndexOf("/") > -1 Then
                        Dim dotedVer() As String = Split(setupTemplateVersion, "/")
                        'template version from template file name
                        result = list.Find(Function(x) x.ProductVersion = dotedVer(0) And x.BuildNumber = dotedVer(1))
                    End If
                End If
                If result IsNot Nothing Then
                    Return result
                Else
                    ' The newest file wins: highest SoftwareVersionInt first, then the highest
                    ' numeric build. Val makes "7096" rank above "710", which a text sort would
                    ' not.
                    If list.Count > 0 Then
                        'Retuns latest file found in the list
                        Return (From x As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo In list Order By x.SoftwareVersionInt Descending, Val(x.BuildNumber) Descending).ElementAtOrDefault(0)
                    Else
                        ' No candidate files gives an empty record, the same as an unreadable
                        ' file.
                        Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
                    End If
                End If
            End If
        End Function

    End Class
End Namespace
