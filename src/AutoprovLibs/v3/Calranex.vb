Namespace AutoprovLibs.v3

Public Class Calranex

    ''' <summary>
    ''' Whether the scheme is a Calranex MIA phone scheme: its profile (the cached
    ''' AppVarName_Profiles, through Profiles.GetProfile) sets the MIA SDK flag
    ''' \CompilerValue\MiaSDK\enabled to "1" or "true", the test Cloud.Tools.GetSDKFunctionality
    ''' makes. An unknown scheme gives False.
    ''' </summary>
    Public Function IsCalranexMIAuCSTA(schemeGUID As String) As Boolean
        Dim profile = Global.HelpersAutoprov.Profiles.GetProfile(schemeGUID)
        If profile Is Nothing Then Return False
        Dim value As String = Global.HelpersAutoprov.PhoneParams.GetAprParamValue(profile.AprParams, "\CompilerValue\MiaSDK\enabled")
        Return value = "1" Or HelpersObnorelPublic.Common.StringsEqual(value, "true")
    End Function

End Class

End Namespace
