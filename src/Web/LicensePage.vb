Imports System.Web

''' <summary>
''' Interface/licensing/devMia/license.aspx (registered in web.config): the phones' licensing requests.
''' </summary>
Public Class LicensePage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning True lets ASP.NET reuse one instance for many requests, so any state kept
            ' in this class would be shared between them.
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' All the licensing work is delegated: DoTask gets the licence object kept in application
        ' state under "AppVarName_License", plus False.
        AutoprovLibs.v2017.Cloud.Services.DoTask(context.Application("AppVarName_License"), False)
    End Sub

End Class
