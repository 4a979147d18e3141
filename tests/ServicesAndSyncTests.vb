Imports System.Web
Imports Xunit.Abstractions

Public Class ServicesAndSyncTests
    Private ReadOnly out As ITestOutputHelper
    Public Sub New(o As ITestOutputHelper)
        out = o
    End Sub

    Private Shared Sub Exec(db As String, sql As String, ParamArray values() As Object)
        Using con As New MySqlConnector.MySqlConnection("Server=127.0.0.1;User ID=autoprov;Password=autoprov;Database=" & db)
            con.Open()
            Using cmd As New MySqlConnector.MySqlCommand(sql, con)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Const Salt As String = "daaa577bde63350203e8f73b2b97a659"
    Private Const PrimaryGUID As String = "cefec144194bd627f299ce59abd757f9"
    Private Const FallbackGUID As String = "f56e57aaa9f686e8adae0bedb0771a4b"

    Private Shared Function Post(url As String, body As Byte()) As AutoprovLibs.v2.Structures.Sync.SyncResponse
        Using client As New Net.WebClient()
            Return HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2.Structures.Sync.SyncResponse)(client.UploadData(url, "POST", body), True, Salt)
        End Using
    End Function

    Private Shared Function Request(type As HelpersAutoprov.Enums.Sync.RequestType, from As String, target As String, key As String) As Byte()
        Return HelpersObnorelPublic.Data.SerializeObject(New AutoprovLibs.v2.Structures.Sync.SyncRequest With {.RequestType = type, .RequestServer = from, .TargetServer = target, .LicenseKey = key, .TimeStamp = Now.AddMinutes(-1)}, True, Salt)
    End Function

    Private Sub Show(r As AutoprovLibs.v2.Structures.Sync.SyncResponse)
        out.WriteLine("server " & r.ResponseServer & " codes " & r.LicenseCodes.Count & " phones " & r.LicenseCodesPhoneIDs.Count & " errs " & String.Join(",", r.Errors.Select(Function(e) e.Type.ToString)))
    End Sub

    <Fact>
    Public Sub Scratch()
        UseSite()
        Dim key As String = HelpersObnorelPublic.Common.NewGUID(20).ToUpper
        Dim ap As New AutoprovLibs.v1.KeysLicense.Autoprovisioning()
        ap.SaveKeyJuggler("cust", "", "", "", "C1", "C1", "s", 0, key, 1, 1, True, Now, Now.AddDays(30), False, "", "", "", "")
        Dim svc As String = PrimaryUrl & "services.aspx?sync_lic"
        Show(Post(svc, Request(HelpersAutoprov.Enums.Sync.RequestType.SendOneLicenseSyncRequest, FallbackGUID, PrimaryGUID, key)))
        Show(Post(svc, Request(HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, FallbackGUID, PrimaryGUID, "")))
        Show(Post(svc, Request(HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, PrimaryGUID, PrimaryGUID, "")))
        Show(Post(svc, Request(HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, FallbackGUID, FallbackGUID, "")))
        Show(Post(svc, Request(HelpersAutoprov.Enums.Sync.RequestType.SendLicenseRemovalRequest, FallbackGUID, PrimaryGUID, "")))
        Show(Post(svc, System.Text.Encoding.ASCII.GetBytes("not a request")))
        Show(Post(svc, New Byte() {}))
        Show(Post(PrimaryUrl & "services.aspx?license_removal", Request(HelpersAutoprov.Enums.Sync.RequestType.SendLicenseRemovalRequest, FallbackGUID, PrimaryGUID, key)))
        Show(Post(FallbackUrl & "services.aspx?license_reset", Request(HelpersAutoprov.Enums.Sync.RequestType.SendLicenseResetRequest, PrimaryGUID, FallbackGUID, key)))
        For Each u In {"services.aspx?nosuch", "services.aspx", "services.aspx?3"}
            Try
                out.WriteLine(HttpGet(PrimaryUrl & u))
            Catch ex As Net.WebException
                out.WriteLine(u & " " & ex.Message)
            End Try
        Next
    End Sub
End Class
