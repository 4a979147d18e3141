' Works out brand-related names from newline-delimited parameter lists and the server license,
' builds a provisioning package as bytes by handing off to HelpersAutoprov.Software.GenerateAPR,
' and handles version numbers and setup-template lookup. GenerateAPR calls SetValues first to fill
' names by reference, then picks one of two Software.GenerateAPR overloads by branding. Versions
' are packed into one integer as major*1000000 + minor*1000 + build, both for the minimum-version
' gate and for ranking template files. GetVersionInfo falls back from explicit paths to scanning a
' fixed templates folder.
Namespace HelpersAutoprov
Public Class SoftwareNEW

    ''' <summary>
    ''' Fills the ByRef outputs from paramList, reading different keys on the branded and unbranded
    ''' paths. checkExeName is only assigned on the unbranded path when a file name is found, so
    ''' otherwise the caller's value is kept. Empty brand file and archive names fall back to the
    ''' name of the license brand matching brandID.
    ''' </summary>
    Public Shared Sub SetValues(license As AutoprovLibs.ServerLicense.Lic, isBrand As Boolean, brandID As Integer, paramList As String, ByRef brandFileName As String, ByRef archiveName As String, ByRef checkExeName As String, ByRef licenseValidation As Boolean)

        If isBrand Then

            brandFileName = Params.GetParamValue(paramList, "\Brand\CheckExeName", Params.paramsListDelimiter.LineBreak)

            ' The extension text includes the dot, so only four-character extensions are stripped:
            ' "Setup.exe" gives ".exe" (length 9 minus dot index 5) and becomes "Setup", while
            ' "Setup.config" is left whole.
            If brandFileName > "" AndAlso brandFileName.IndexOf(".") > -1 Then
                Dim Extension As String = Right(brandFileName, brandFileName.Length - brandFileName.LastIndexOf("."))
                If Extension > "" AndAlso Extension.Length = 4 Then brandFileName = Left(brandFileName, brandFileName.LastIndexOf("."))
            End If

            ' True only when the stored value is exactly "1"; a missing key or any other text
            ' gives False.
            licenseValidation = "1" = Params.GetParamValue(paramList, "\CompilerValue\LicenseValidation\Enabled", Params.paramsListDelimiter.LineBreak)

        Else
            brandFileName = Params.GetParamValue(paramList, "\CompilerValue\BrandFileName", Params.paramsListDelimiter.LineBreak)
            If brandFileName > "" Then
                checkExeName = String.Format("{0}.exe", brandFileName)
            End If
            licenseValidation = False
        End If

        archiveName = Params.GetParamValue(paramList, "\CompilerValue\ArchiveName", Params.paramsListDelimiter.LineBreak)

        Dim selectedSoftwareBrand As String = ""
        ' Brands(0) is read without a count check, so the license must hold at least one brand.
        ' The second brand counts only when it is enabled, and with no match selectedSoftwareBrand
        ' stays "", leaving empty names empty.
        If brandID = license.Brands(0).BrandID Then
            selectedSoftwareBrand = license.Brands(0).BrandName
        ElseIf license.Brands.Count > 1 AndAlso license.Brands(1).Enabled AndAlso brandID = license.Brands(1).BrandID Then
            selectedSoftwareBrand = license.Brands(1).BrandName
        End If

        If brandFileName = "" Then brandFileName = selectedSoftwareBrand
        If archiveName = "" Then archiveName = selectedSoftwareBrand
    End Sub


    Public Shared Function GenerateAPR(license As AutoprovLibs.ServerLicense.Lic, softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType, templateVersion As Integer, enableLowerThanMinVersion As Boolean, scheme As AutoprovLibs.v2.Structures.DB.Scheme, paramsE As String, paramsG As String, moreParams As String, isFromRequestURL As Boolean) As Byte()

        ' ACS is on only when both the scheme flag and the licensed ACS module are set.
        Dim enableACS As Boolean = scheme.ACSActive And AutoprovLibs.ServerLicense.ModuleIsenabled(license, AutoprovLibs.ServerLicense.Enums.Modules.ACS_Provisioning)
        Dim fetchUrlSequence As AutoprovConsts.fetchUrlSequence = scheme.fetchUrlSequence
        Dim isBrand As Boolean = scheme.isBrand And license.enableBranding

        Dim CheckExeName = ""
        Dim ArchiveName = ""
        Dim BrandFileName = ""
        Dim licenseValidation As Boolean = False
        ' SetValues must run before the package is built because CheckExeName and
        ' licenseValidation feed the unbranded overload.
        SetValues(license, isBrand, scheme.brandId, paramsE, BrandFileName, ArchiveName, CheckExeName, licenseValidation)

        Dim fileName = ""
        Dim software() As Byte = Nothing

        ' The branded path passes all three parameter lists merged into AprParam entries, while
        ' the unbranded path passes fetch-URL settings read one by one from paramsE.
        If license.enableBranding And isBrand Then
            Dim paramsAPR As List(Of PhoneParams.AprParam) = PhoneParams.GetDbAprParams(paramsE, paramsG, moreParams)
            software = HelpersAutoprov.Software.GenerateAPR(fileName, softwarePackageType, templateVersion, enableLowerThanMinVersion, False, scheme.GUID, paramsAPR, license)
        Else
            ' Each skip flag is set only by the exact value "1".
            Dim skipSipUserInfo As Boolean = "1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserDatainFetchURL", Params.paramsListDelimiter.LineBreak)
            Dim skipSipUserPWD As Boolean = "1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserPWDinFetchURL", Params.paramsListDelimiter.LineBreak)
            Dim paramSalt As String = Params.GetParamValue(paramsE, "\WebApp\ParamSalt", Params.paramsListDelimiter.LineBreak)
            software = HelpersAutoprov.Software.GenerateAPR(fileName, softwarePackageType, templateVersion, enableLowerThanMinVersion, False, scheme.GUID, scheme.brandId, license, fetchUrlSequence, CheckExeName, licenseValidation, paramSalt, skipSipUserInfo, skipSipUserPWD, enableACS, "", "", isFromRequestURL, moreParams)
        End If

        Return software
    End Function

    ' Software version util
    Public Shared Function SoftwareVersionToInteger(versionInfo As FileVersionInfo) As Integer
        ' Example: 6.5.3 packs to 6005003. A minor or build part of 1000 or more spills into the
        ' next field.
        Return versionInfo.FileMajorPart * 1000000 + versionInfo.FileMinorPart * 1000 + versionInfo.FileBuildPart
    End Function
    Public Shared Function SoftwareVersionToInteger(version As String) As Integer
        Dim versionParts() As String = Split(version, ".")
        Dim versionInt As Integer = 0
        If versionParts.Length > 0 AndAlso IsNumeric(versionParts(0)) Then versionInt += CInt(versionParts(0)) * 1000000
        If versionParts.Length > 1 AndAlso IsNumeric(versionParts(1)) Then versionInt += CInt(versionParts(1)) * 1000
        If versionParts.Length > 2 AndAlso IsNumeric(versionParts(2)) Then versionInt += CInt(versionParts(2))
        Return versionInt
    End Function
    Public Shared Function EnableThisVersionToBeCompiled(version As String, enableLowerThanMinVersion As Boolean) As Boolean
        Return EnableThisVersionToBeCompiled(SoftwareVersionToInteger(version), enableLowerThanMinVersion)
    End Function
    Public Shared Function EnableThisVersionToBeCompiled(version As Integer, enableLowerThanMinVersion As Boolean) As Boolean
        ' The flag skips the gate. Otherwise the floor is 6005003, so "6.5.2" (6005002) is refused
        ' and "6.5.3" passes.
        If enableLowerThanMinVersion Then Return True
        Dim specialVersionToBuildWithLowerServer As Integer = SoftwareVersionToInteger("6.5.3")
        Return version >= specialVersionToBuildWithLowerServer
    End Function

    Public Shared Function GetVersionInfo(filePath As String, isAlternativeSetup As Boolean) As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
        ' A missing file or no version info returns a default-constructed SoftwareTemplateFileInfo
        ' instead of Nothing.
        If System.IO.File.Exists(filePath) Then
            Dim fvInfo = FileVersionInfo.GetVersionInfo(filePath)
            If fvInfo IsNot Nothing Then
                ' FileName is the text after the last backslash only. SoftwareVersionInt uses the
                ' same packing as SoftwareVersionToInteger.
                Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo() With {
                    .FileName = filePath.Substring(filePath.LastIndexOf("\") + 1),
                    .FilePath = filePath,
                    .ProductVersion = If(fvInfo.ProductVersion, "").Trim,
                    .BuildNumber = If(fvInfo.FileVersion, "").Trim,
                    .SoftwareVersionInt = fvInfo.FileMajorPart * 1000000 + fvInfo.FileMinorPart * 1000 + fvInfo.FileBuildPart,
                    .MSIEnabled = True
                }
            End If
        End If
        Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo()
    End Function
    Public Shared Function GetVersionInfo(brandName As String, setupTemplateVersion As String, compilerValue_AlternativeSetup As String, compilerValue_SetupTemplate As String) As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
        ' Priority is the alternative setup path, then the setup template path, then a scan of the
        ' templates folder.
        If compilerValue_AlternativeSetup > "" Then
            Return GetVersionInfo(compilerValue_AlternativeSetup, True)
        ElseIf compilerValue_SetupTemplate > "" Then
            Return GetVersionInfo(compilerValue_SetupTemplate, False)
        Else
            Dim dir_Templates As New IO.DirectoryInfo("C:\NinjaAutoprovAppData\Templates\")
            ' Creating the folder first lets GetFiles return an empty list, not fail, on a fresh
            ' machine.
            If Not IO.Directory.Exists(dir_Templates.FullName) Then IO.Directory.CreateDirectory(dir_Templates.FullName)

            Dim allFiles As New List(Of AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo)
            For Each setupFI As IO.FileInfo In dir_Templates.GetFiles(String.Format("{0}*.exe", brandName), IO.SearchOption.TopDirectoryOnly)
                ' Checks the brand name case-insensitively and an exact ".exe" extension again,
                ' because a three-letter extension search pattern can also match longer extensions
                ' such as ".exex".
                If setupFI.Name.ToLower.IndexOf(brandName.ToLower) > -1 And setupFI.Extension.ToLower = ".exe" Then
                    allFiles.Add(GetVersionInfo(setupFI.FullName, False))
                End If
            Next

            Dim selectedFI As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo = Nothing
            If setupTemplateVersion > "" AndAlso setupTemplateVersion.IndexOf("/") > -1 Then
                Dim versionDetails() As String = Split(setupTemplateVersion, "/")
                Dim setupTemplateProductVersion = versionDetails(0)
                Dim setupTemplateBuildNumber = versionDetails(1)
                ' Both fields must match exactly after trimming, and Find gives Nothing when no
                ' file matches.
                selectedFI = allFiles.Find(Function(x) x.ProductVersion = setupTemplateProductVersion And x.BuildNumber = setupTemplateBuildNumber)
            End If

            If selectedFI IsNot Nothing Then
                Return selectedFI
            ElseIf allFiles.Count > 0 Then
                ' Without an exact match the newest packed version wins, with ties broken by
                ' BuildNumber compared as text, so "9" ranks above "10".
                Return allFiles.OrderByDescending(Function(x) x.SoftwareVersionInt).ThenByDescending(Function(x) x.BuildNumber)(0)
            Else
                Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo()
            End If
        End If
    End Function

End Class
End Namespace
