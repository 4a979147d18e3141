Imports System.IO.Compression

Namespace HelpersAutoprov
''' <summary>
''' The software package of a scheme: the APR (the phone's parameter file, the merged parameters as
''' name=value lines, named key.apr as ninja_configuration names it) and, when the package type
''' asks for it, the setup template beside it in a zip.
''' </summary>
Public Class Software

    ''' <summary>
    ''' Branded schemes: the parameters come merged. The templates are looked up by the brand's
    ''' \Brand\CheckExeName without its extension, as SoftwareNEW.SetValues names the brand file.
    ''' templateVersion and the fifth argument are not used.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef fileName As String, softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType, templateVersion As Integer, enableLowerThanMinVersion As Boolean, unused As Boolean, schemeGUID As String, aprParams As List(Of PhoneParams.AprParam), license As AutoprovLibs.ServerLicense.Lic) As Byte()
        Dim brandName As String = Path.GetFileNameWithoutExtension(PhoneParams.GetAprParamValue(aprParams, "\Brand\CheckExeName"))
        Return BuildPackage(fileName, softwarePackageType, enableLowerThanMinVersion, brandName, aprParams)
    End Function

    ''' <summary>
    ''' Other schemes: the scheme's parameters (libParams.GetParams) with moreParams over them, merged
    ''' as PhoneParams.GetDbAprParams merges its third layer. The templates are looked up by
    ''' checkExeName without ".exe", else by the licence's name for brandId. The compiler values
    ''' (fetchUrlSequence, licenseValidation, paramSalt, the skip flags, enableACS) are already among
    ''' the scheme's parameters and are not added again; templateVersion, the fifth and the two
    ''' empty string arguments and isFromRequestURL are not used.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef fileName As String, softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType, templateVersion As Integer, enableLowerThanMinVersion As Boolean, unused As Boolean, schemeGUID As String, brandId As Integer, license As AutoprovLibs.ServerLicense.Lic, fetchUrlSequence As AutoprovConsts.fetchUrlSequence, checkExeName As String, licenseValidation As Boolean, paramSalt As String, skipSipUserInfo As Boolean, skipSipUserPWD As Boolean, enableACS As Boolean, unused1 As String, unused2 As String, isFromRequestURL As Boolean, moreParams As String) As Byte()
        Dim schemeParams As New List(Of PhoneParams.AprParam)
        For Each param In AutoprovLibs.v2.libParams.GetParams(schemeGUID, "").AprParams
            schemeParams.Add(New PhoneParams.AprParam(param.Name, param.Value))
        Next
        Dim aprParams As List(Of PhoneParams.AprParam) = PhoneParams.MergeParams(schemeParams, New List(Of PhoneParams.AprParam), PhoneParams.StringToAprParams(moreParams, isGroupParams:=True))

        Dim brandName As String = ""
        If checkExeName > "" Then
            brandName = Path.GetFileNameWithoutExtension(checkExeName)
        Else
            Dim brand = license.Brands.Find(Function(x) x.BrandID = brandId)
            If brand IsNot Nothing Then brandName = brand.BrandName
        End If
        Return BuildPackage(fileName, softwarePackageType, enableLowerThanMinVersion, brandName, aprParams)
    End Function

    ''' <summary>
    ''' The setup is the template that SoftwareNEW.GetVersionInfo chooses from the parameters
    ''' \CompilerValue\AlternativeSetup and \CompilerValue\SetupTemplate, else the highest version
    ''' of the brand in the templates folder. No template, or one below the minimum version that
    ''' SoftwareNEW.EnableThisVersionToBeCompiled refuses, gives Nothing and an empty fileName.
    ''' </summary>
    Private Shared Function BuildPackage(ByRef fileName As String, softwarePackageType As AutoprovLibs.v2.Setup.SoftwarePackageType, enableLowerThanMinVersion As Boolean, brandName As String, aprParams As List(Of PhoneParams.AprParam)) As Byte()
        Dim apr As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, aprParams.Select(Function(x) x.Name & "=" & x.Value)))
        If softwarePackageType = AutoprovLibs.v2.Setup.SoftwarePackageType.AprOnly Then
            fileName = "key.apr"
            Return apr
        End If

        Dim template = SoftwareNEW.GetVersionInfo(brandName, "", PhoneParams.GetAprParamValue(aprParams, "\CompilerValue\AlternativeSetup"), PhoneParams.GetAprParamValue(aprParams, "\CompilerValue\SetupTemplate"))
        If String.IsNullOrEmpty(template.FilePath) OrElse Not SoftwareNEW.EnableThisVersionToBeCompiled(template.SoftwareVersionInt, enableLowerThanMinVersion) Then
            fileName = ""
            Return Nothing
        End If

        ' The name after the last "\" or "/": the paths are Windows paths or, under Mono, the data
        ' folder's path with the Windows name in it.
        Dim setupName As String = template.FilePath.Substring(Math.Max(template.FilePath.LastIndexOf("\"), template.FilePath.LastIndexOf("/")) + 1)
        Using ms As New MemoryStream
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Using s As Stream = zip.CreateEntry(setupName).Open()
                    Dim setup As Byte() = File.ReadAllBytes(template.FilePath)
                    s.Write(setup, 0, setup.Length)
                End Using
                Using s As Stream = zip.CreateEntry("key.apr").Open()
                    s.Write(apr, 0, apr.Length)
                End Using
            End Using
            fileName = Path.ChangeExtension(setupName, ".zip")
            Return ms.ToArray
        End Using
    End Function

End Class
End Namespace
