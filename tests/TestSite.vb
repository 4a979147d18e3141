Imports System.Net
Imports System.Web

''' <summary>
''' The site that `./start.sh test` runs (a Primary and a Fallback), and a request context for the calls that the
''' site's pages make in-process: on the Primary's data folder and database, with the application state filled as
''' the site's start fills it.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Module TestSite
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Const PrimaryUrl As String = "http://127.0.0.1/Autoprov2016/"
    Public Const FallbackUrl As String = "http://127.0.0.1:8081/Autoprov2016/"

    Public Sub UseSite()
        ' Outside a web server, System.Web needs the application's paths before it hands out application state.
        AppDomain.CurrentDomain.SetData(".appPath", Path.Combine(Root, "web") & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/Autoprov2016")
        Environment.CurrentDirectory = Path.Combine(Root, "data", "primary")
        HttpContext.Current = New HttpContext(New HttpRequest("", PrimaryUrl, ""), New HttpResponse(New StringWriter()))
        If HttpContext.Current.Application("AppDbConnections") Is Nothing Then
            HelpersAutoprov.Application.SetDbConnectionsII(True)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License")
            HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_Profiles")
        End If
    End Sub

    Public Function HttpGet(url As String) As String
        Using client As New WebClient()
            Return client.DownloadString(url)
        End Using
    End Function
End Module
