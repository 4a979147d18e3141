' Builds provisioning profiles from scheme and parameter tables and looks them up in a profile
' list cached in ASP.NET application state under "AppVarName_Profiles". GetAllProfiles pairs each
' scheme row with its active EditorCustomParams and Params text. GetProfile searches the cache
' and, on a miss, reloads the configuration once before searching again. GetSchemes returns the
' scheme of each cached profile. GetProfile and GetSchemes both need a current HttpContext.
Imports System.Web
Imports AutoprovLibs.v2.Structures

Namespace HelpersAutoprov

Public Class Profiles

    Public Shared Function GetAllProfiles(dtSchemes As DataTable, dtParams As DataTable) As List(Of AutoprovProfile)
        Dim result As New List(Of AutoprovProfile)
        For Each drScheme As DataRow In dtSchemes.Rows
            Dim Params01 As String = ""
            Dim Params02 As String = ""
            ' Only Active=1 rows for this scheme's GUID count, and when several rows match only
            ' the first returned by Select is used.
            Dim drParams01() As DataRow = dtParams.Select(String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", drScheme("GUID"), CInt(AutoprovConsts.ParamsTypes.EditorCustomParams)))
            Dim drParams02() As DataRow = dtParams.Select(String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", drScheme("GUID"), CInt(AutoprovConsts.ParamsTypes.Params)))
            ' A scheme with no matching row gets an empty parameter string.
            If drParams01.Length > 0 Then
                Params01 = drParams01(0)("Params")
            End If
            If drParams02.Length > 0 Then
                Params02 = drParams02(0)("Params")
            End If
            result.Add(New AutoprovProfile(drScheme, Params01, Params02))
        Next
        Return result
    End Function

    Public Shared Function GetProfile(schemeGUID As String) As AutoprovProfile
        Dim bAlreadyReloadedConfig As Boolean = False
        Dim result As AutoprovProfile
        ' The loop runs at most twice: a first search, one configuration reload, a second search;
        ' if the scheme is still not found, the result is Nothing.
        Do
            Dim curApp As HttpApplicationState = HttpContext.Current.Application
            ' The application variable is read again on each pass rather than reusing the earlier
            ' list, so the second search sees whatever the reload stored.
            Dim profileList As List(Of AutoprovProfile) = curApp("AppVarName_Profiles")

            result = profileList.Find(Function(x) (x.Scheme.GUID = schemeGUID))
            If result IsNot Nothing Then
                Exit Do
            Else
                If bAlreadyReloadedConfig = True Then
                    'already tried to reload config
                    Exit Do
                Else
                    Dim tmpConfig As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                    Application.v2.SetApplicationGlobalVariable(tmpConfig, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles, True)
                    bAlreadyReloadedConfig = True
                End If
            End If
        Loop
        Return result
    End Function

    Public Shared Function GetSchemes() As List(Of AutoprovLibs.v2.Structures.DB.Scheme)
        Dim curApp As HttpApplicationState = HttpContext.Current.Application
        Dim profileList As List(Of AutoprovProfile) = curApp("AppVarName_Profiles")
        Dim result As New List(Of AutoprovLibs.v2.Structures.DB.Scheme)

        ' When no profile list is cached, an empty list is returned instead of Nothing.
        If profileList IsNot Nothing Then
            For Each profile As AutoprovProfile In profileList
                result.Add(profile.Scheme)
            Next
        End If

        Return result
    End Function

End Class
End Namespace
