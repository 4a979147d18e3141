Imports System.Web

''' <summary>
''' The site's application class; web/Global.asax inherits it. At start it opens the database,
''' checks the schema and fills the application variables; at each request it picks up the reloads
''' that another process stamped into the config; a timer pulls the partner server's licence changes.
''' </summary>
Public Class [Global]
    Inherits HttpApplication

    ' Kept here so the timer lives as long as the application.
    Private Shared syncTimer As Threading.Timer

    Protected Sub Application_Start(sender As Object, e As EventArgs)
        HelpersAutoprov.Application.SetDbConnectionsII(False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License")
        Dim lic As AutoprovLibs.ServerLicense.Lic = Application("AppVarName_License")
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(lic.serverType, True, lic.Licensing.UseInternRequest)
        HelpersAutoprov.Queries.CheckDB.CheckDefaultConfig()
        HelpersAutoprov.Queries.CheckDB.CheckDefaultAgent()
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_Profiles")
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_PollData")
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_BrandParamSalts")

        Dim sync As AutoprovLibs.v2.Structures.Config.ServerSync = AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.PhoneLicences)
        Dim period As TimeSpan = TimeSpan.FromMinutes(sync.BgTaskTimerInMinutes)
        syncTimer = New Threading.Timer(AddressOf SyncLicenses, Nothing, period, period)
    End Sub

    Protected Sub Application_BeginRequest(sender As Object, e As EventArgs)
        Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        For Each interactionType In {AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadLicense,
                                     AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles,
                                     AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData,
                                     AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadBrandParamSalts}
            HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, interactionType, False)
        Next
    End Sub

    ''' <summary>
    ''' Runs on a timer thread, which has no request. The database layer and the licence live in the
    ''' application state, so the tick makes a request context of its own to reach them.
    ''' </summary>
    Private Shared Sub SyncLicenses(state As Object)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(IO.TextWriter.Null))
        Try
            Dim lic As AutoprovLibs.ServerLicense.Lic = HttpContext.Current.Application("AppVarName_License")
            If HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(lic) Then
                HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(lic, AutoprovLibs.v2.Config.GetConfig(False, 0), 60, HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, "")
            End If
        Catch ex As Exception
            ' An exception left on a timer thread would end the whole server.
            HelpersAutoprov.Log.WriteLog(ex)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

End Class
