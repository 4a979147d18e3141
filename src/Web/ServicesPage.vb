Imports System.Web
Imports AutoprovSharedLibs.Enums.Services

''' <summary>
''' services.aspx (registered in web.config): the reload services and the partner server's licence sync.
''' </summary>
Public Class ServicesPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' The licence object kept in application state; the sync branches below pass it to each
        ' receiver and use its saltKey for the response they stream back.
        Dim lic As AutoprovLibs.ServerLicense.Lic = context.Application("AppVarName_License")
        Dim request As HttpRequest = context.Request
        ' GetServiceType is called with no arguments, so the request is not handed to it here; its
        ' result alone picks the branch below.
        Dim serviceType As ServiceType = HelpersAutoprov.Service.GetServiceType()
        Select Case serviceType
            Case ServiceType.ReloadLicense, ServiceType.ReloadProfiles, ServiceType.ReloadDataPoll, ServiceType.ReloadBrandsParamsSalts
                ' The config stamp makes every process reload at its next request, this one included.
                context.Response.Write(HelpersAutoprov.Application.v2.ReloadAutoprovAppicationData(serviceType))
            Case ServiceType.sync_lic
                ' Each sync branch follows one pattern: the licence, the request body stream and
                ' its declared ContentLength go to a Receive function, and that function's result
                ' is passed to StreamSyncResponse together with lic.saltKey.
                HelpersAutoprov.dbSync.PhoneLicensing.StreamSyncResponse(HelpersAutoprov.dbSync.PhoneLicensing.ReceiveSyncRequest(lic, request.InputStream, request.ContentLength), lic.saltKey)
            Case ServiceType.license_removal
                HelpersAutoprov.dbSync.PhoneLicensing.StreamSyncResponse(HelpersAutoprov.dbSync.PhoneLicensing.ReceiveLicenseRemovalFromPrimary(lic, request.InputStream, request.ContentLength), lic.saltKey)
            Case ServiceType.license_reset
                HelpersAutoprov.dbSync.PhoneLicensing.StreamSyncResponse(HelpersAutoprov.dbSync.PhoneLicensing.ReceiveLicenseReset(lic, request.InputStream, request.ContentLength), lic.saltKey)
            Case Else
                ' Any service type not named above gets a 404 status, and nothing is written to
                ' the body.
                context.Response.StatusCode = 404
        End Select
    End Sub

End Class
