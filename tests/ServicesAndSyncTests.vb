Imports System.Web
Imports AutoprovLibs.v2.Structures.Sync
Imports HelpersAutoprov.Enums.Sync

''' <summary>
''' services.aspx (the reloads and the partner's sync requests) and the licence sync between the Primary and the
''' Fallback that `./start.sh test` runs. Keys go into the Primary's database in-process (UseSite) the way the program
''' writes them; the Fallback's database is read (or, where no page writes it, filled) over its own connection.
''' </summary>
Public Class ServicesAndSyncTests

    ''' <summary>
    ''' Both licences load from the site's App_Data files. Their serverGUID values name the two ends
    ''' of every sync request built below. PrimaryLic.saltKey is the salt for every request
    ''' serialized and every answer read, even when the request goes to the Fallback.
    ''' </summary>
    Private Shared ReadOnly PrimaryLic As New AutoprovLibs.ServerLicense.Lic(False, True, Path.Combine(Root, "web", "App_Data", "server_license.primary.xml"))
    Private Shared ReadOnly FallbackLic As New AutoprovLibs.ServerLicense.Lic(False, True, Path.Combine(Root, "web", "App_Data", "server_license.fallback.xml"))
    Private Const ResetScheme As String = "6c5b17d5f660462cad2226eafe9c27c1" ' the one scheme whose resets a partner accepts

    ''' <summary>
    ''' Each call opens a fresh connection to the named database on the local server and returns
    ''' ExecuteScalar's result. That result is the first column of the first row, or Nothing when
    ''' there is no row; INSERT and UPDATE callers ignore it.
    ''' </summary>
    Private Shared Function Sql(db As String, text As String, ParamArray values() As Object) As Object
        Using con As New MySqlConnector.MySqlConnection("Server=127.0.0.1;User ID=autoprov;Password=autoprov;Database=" & db)
            con.Open()
            Using cmd As New MySqlConnector.MySqlCommand(text, con)
                ' Parameter names follow the position in values, so the text must use @p0 for the
                ' first value, @p1 for the second, and so on.
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Function KeyCount(db As String, key As String) As Integer
        ' COUNT(*) comes back as a 64-bit number; CInt narrows it so callers can compare with
        ' plain 0 and 1.
        Return CInt(Sql(db, "SELECT COUNT(*) FROM ninja_keys_license_codes WHERE LicenseKey=@p0", key))
    End Function

    Private Shared Function NewScheme(Optional guid As String = Nothing) As String
        ' Without an argument, a new 32-character GUID gives a scheme that no other run has used.
        If guid Is Nothing Then guid = HelpersObnorelPublic.Common.NewGUID(32)
        For Each db In {"autoprov", "autoprov_fallback"}
            ' The scheme goes into both databases because either server may be asked about it.
            ' INSERT IGNORE skips a row that would duplicate a unique key instead of failing, so a
            ' fixed GUID such as ResetScheme can be passed again on every run.
            Sql(db, "INSERT IGNORE INTO ninja_schemes (GUID, Description, active) VALUES (@p0, 'services and sync test', 1)", guid)
        Next
        Return guid
    End Function

    ''' <summary>A new key with one registered phone in the Primary's database.</summary>
    Private Shared Function NewKeyOnPrimary(scheme As String, machine As String) As String
        ' UseSite comes first so the two library calls below run in the Primary's request context
        ' and write to its database.
        UseSite()
        Dim key As String = HelpersObnorelPublic.Common.NewGUID(20).ToUpper
        Dim autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning()
        ' Saves the key under the Primary's customer and the given scheme; the two dates passed
        ' are now and 30 days ahead. Each library call is asserted so a failed write stops the
        ' test here, not at a later count.
        Assert.True(autoprov.SaveKeyJuggler(PrimaryLic.customerGUID, "", "", "", "C1", "C1", scheme, 0, key, 1, 1, True, Now, Now.AddDays(30), False, "", "", "", ""))
        ' Registers the machine on the key, so a later CheckLicense from the same machine is
        ' answered with Registered set to 1.
        Assert.True(autoprov.RegPhone("", key, machine, False))
        Return key
    End Function

    ''' <summary>A CheckLicense request as Cloud.Testing builds it, sent to the server at baseUrl.</summary>
    Private Shared Function CheckLicense(baseUrl As String, scheme As String, machine As String, key As String) As XmlDocument
        Dim url As String = AutoprovLibs.v2017.Cloud.Testing.CreateUri_License(scheme, "0", "1", machine, "", "1033", key, "C1", False, "1.0", "1", "user", False)
        url = url.Replace("http://localhost/Autoprov2016/", baseUrl).Replace(
            "requ=" & CInt(AutoprovLibs.v2017.Cloud.Enums.RequestType.FormLicensing), "requ=" & CInt(AutoprovLibs.v2017.Cloud.Enums.RequestType.CheckLicense))
        Dim doc As New XmlDocument
        ' An HTTP error status makes HttpGet throw a WebException; any other answer must be XML or
        ' LoadXml throws.
        doc.LoadXml(HttpGet(url))
        Return doc
    End Function

    Private Shared Function Exceptions(answer As XmlDocument) As String
        ' Joins the Message text of every child of any Exceptions element. Messages A and B give
        ' "A,B"; an answer without exceptions gives "", which the tests compare against.
        Return String.Join(",", answer.SelectNodes("//Exceptions/*/Message").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Function

    Private Shared Function LicenseParam(answer As XmlDocument, name As String) As String
        Dim data As New XmlDocument
        ' The licence data sits encrypted in EncryptedProvisioningData and is decrypted with the
        ' library's internal key before parsing. An answer without that element makes InnerText
        ' throw.
        data.LoadXml(AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(answer.SelectSingleNode("//EncryptedProvisioningData").InnerText, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY))
        ' The name goes into the XPath as it stands, so it must not contain a single quote; a
        ' missing Param yields Nothing through ?.
        Return data.SelectSingleNode(String.Format("//License/Params/Param[Name='{0}']/Value", name))?.InnerText
    End Function

    ''' <summary>Posts a body to a service of services.aspx as the partner server does and reads the answer.</summary>
    Private Shared Function Post(baseUrl As String, service As AutoprovSharedLibs.Enums.Services.ServiceType, body As Byte()) As SyncResponse
        Using client As New Net.WebClient()
            ' UploadData throws a WebException on an HTTP error status. The sync services are
            ' expected to answer refusals with a SyncResponse whose Errors are filled, and those
            ' are read the same way as successes.
            Dim answer As Byte() = client.UploadData(HelpersAutoprov.Services.BuildServiceURL(baseUrl, service, "", "", ""), "POST", body)
            Return HelpersObnorelPublic.Data.DeserializeObject(Of SyncResponse)(answer, True, PrimaryLic.saltKey)
        End Using
    End Function

    Private Shared Function Request(type As RequestType, from As String, target As String, Optional key As String = "", Optional scheme As String = "") As Byte()
        ' from is the server that asks and target the server meant to answer; the receiving
        ' service checks both. The timestamp is a minute back, so a request built at 10:00 carries
        ' 09:59.
        Return HelpersObnorelPublic.Data.SerializeObject(New SyncRequest With {.RequestType = type, .RequestServer = from, .TargetServer = target,
                                                                             .LicenseKey = key, .SchemeGUID = scheme, .TimeStamp = Now.AddMinutes(-1)}, True, PrimaryLic.saltKey)
    End Function

    Private Shared Function Errors(response As SyncResponse) As String
        ' One error of type Wrong_request_type gives "Wrong_request_type"; "" means the server
        ' reported none.
        Return String.Join(",", response.Errors.Select(Function(e) e.Type.ToString))
    End Function

    ''' <summary>How many requests send(url) makes to a server on this machine that answers each with an empty body.</summary>
    Private Shared Function RequestsMade(send As Action(Of String)) As Integer
        ' Binding to port 0 lets the system choose a free loopback port. The port is read, then
        ' this listener is stopped so HttpListener can take the port over.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        probe.Stop()
        Dim count = 0
        Using listener As New Net.HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            Threading.Tasks.Task.Run(Sub()
                                         Try
                                             Do
                                                 ' GetContext blocks until a request arrives. Once
                                                 ' listener.Stop runs, it throws, and the empty Catch
                                                 ' ends the loop.
                                                 Dim ctx = listener.GetContext()
                                                 ' Interlocked is used because this loop runs on a
                                                 ' pool thread while the test thread later reads
                                                 ' count. The increment comes before Close, so a
                                                 ' request is counted before its sender gets the
                                                 ' answer.
                                                 Threading.Interlocked.Increment(count)
                                                 ctx.Response.Close()
                                             Loop
                                         Catch ex As Exception ' the listener stopped
                                         End Try
                                     End Sub)
            ' send runs on this thread. Every request it has finished waiting for is therefore
            ' already counted when Stop runs.
            send(url)
            listener.Stop()
        End Using
        Return count
    End Function

    <Fact>
    Public Sub ReloadProfiles_TheNextAnswerShowsASchemeChangedInTheDatabase()
        Dim scheme As String = NewScheme()
        Dim machine As String = HelpersObnorelPublic.Common.NewGUID(16)
        ' The scheme is active and ABC is not a key on file; only the absence of Scheme_not_active
        ' is checked, whatever other exceptions the answer holds.
        Assert.DoesNotContain("Scheme_not_active", Exceptions(CheckLicense(PrimaryUrl, scheme, machine, "ABC")))
        Sql("autoprov", "UPDATE ninja_schemes SET active=0 WHERE GUID=@p0", scheme)
        ' The site answers from its cached profiles until a reload is asked for.
        Assert.DoesNotContain("Scheme_not_active", Exceptions(CheckLicense(PrimaryUrl, scheme, machine, "ABC")))

        ' The ReloadProfiles service answers a GET with the text True; the very next CheckLicense
        ' must then see active=0.
        Assert.Equal("True", HttpGet(HelpersAutoprov.Services.BuildServiceURL(PrimaryUrl, AutoprovSharedLibs.Enums.Services.ServiceType.ReloadProfiles, "", "", "")))
        Assert.Contains("Scheme_not_active", Exceptions(CheckLicense(PrimaryUrl, scheme, machine, "ABC")))
    End Sub

    <Fact>
    Public Sub SyncLic_AnswersTheFallbackWithTheKeyOrTheChangesItAsksFor()
        ' The scheme GUID is new and never goes through NewScheme; the key is saved under it all
        ' the same.
        Dim key As String = NewKeyOnPrimary(HelpersObnorelPublic.Common.NewGUID(32), HelpersObnorelPublic.Common.NewGUID(16))

        ' The Fallback asks the Primary for one key. The answer must hold exactly that key, both
        ' among the licence codes and among the phone IDs, where the phone from NewKeyOnPrimary
        ' sits.
        Dim one As SyncResponse = Post(PrimaryUrl, AutoprovSharedLibs.Enums.Services.ServiceType.sync_lic, Request(RequestType.SendOneLicenseSyncRequest, FallbackLic.serverGUID, PrimaryLic.serverGUID, key))
        Assert.Equal("", Errors(one))
        Assert.Equal({key}, one.LicenseCodes.Select(Function(x) x.LicenseKey).ToArray)
        Assert.Equal({key}, one.LicenseCodesPhoneIDs.Select(Function(x) x.LicenseKey).ToArray)

        ' Without a key the request asks for the changes. Other keys may come along, so only the
        ' presence of this key is checked.
        Dim since As SyncResponse = Post(PrimaryUrl, AutoprovSharedLibs.Enums.Services.ServiceType.sync_lic, Request(RequestType.SendLicensesSyncRequest, FallbackLic.serverGUID, PrimaryLic.serverGUID))
        Assert.Equal("", Errors(since))
        Assert.Contains(key, since.LicenseCodes.Select(Function(x) x.LicenseKey))
    End Sub

    <Fact>
    Public Sub OneLicencePull_TheFallbacksPageFindsAKeyThatOnlyThePrimaryHolds()
        Dim scheme As String = NewScheme()
        Dim machine As String = HelpersObnorelPublic.Common.NewGUID(16)
        Dim key As String = NewKeyOnPrimary(scheme, machine)
        ' The Fallback starts without the key, so the count below going from 0 to 1 shows it
        ' stored what it fetched.
        Assert.Equal(0, KeyCount("autoprov_fallback", key))

        ' Asked about a key it lacks, the Fallback gets it from the Primary and answers with it as
        ' registered.
        Dim answer As XmlDocument = CheckLicense(FallbackUrl, scheme, machine, key)
        Assert.Equal("", Exceptions(answer))
        Assert.Equal(key, LicenseParam(answer, "LicenseKey"))
        Assert.Equal("1", LicenseParam(answer, "Registered"))
        Assert.Equal(1, KeyCount("autoprov_fallback", key))
    End Sub

    <Fact>
    Public Sub FullPull_BringsThePartnersChangesSinceTheLastSyncAndMovesTheSyncTime()
        UseSite()
        ' No page writes a key into the Fallback's database without a phone asking, so the rows go in directly:
        ' one changed now and one changed before the last sync.
        Dim fresh As String = HelpersObnorelPublic.Common.NewGUID(20).ToUpper, old As String = HelpersObnorelPublic.Common.NewGUID(20).ToUpper
        Sql("autoprov_fallback", "INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, IsActive) VALUES (@p0, 's', @p1, 1)", HelpersObnorelPublic.Common.NewGUID(32), fresh)
        ' This row's RoboTimeStamp is two hours back, before the sync time set below. At a 10:00
        ' sync time, a row stamped 08:00 must stay behind.
        Sql("autoprov_fallback", "INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, IsActive, RoboTimeStamp) VALUES (@p0, 's', @p1, 1, @p2)", HelpersObnorelPublic.Common.NewGUID(32), old, Now.AddHours(-2))

        Dim config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        ' Setting the last PhoneLicences sync to now makes the pull ask only for changes after it.
        config.ServerSyncs.Find(Function(x) x.Type = ServerSyncType.PhoneLicences).TimeStamp = Now
        ' Taken before the pull so the moved sync time can be shown to be no earlier than this.
        Dim started As Date = Now
        Dim lic As AutoprovLibs.ServerLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        ' The licence comes from the application state UseSite filled. Without a sync server,
        ' SyncLicenses returns nothing, as the next test shows.
        Assert.True(HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(lic))
        Dim results = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(lic, config, 30, RequestType.SendLicensesSyncRequest, "")

        ' One result comes back for the one partner, with no errors.
        Assert.Equal(1, results.Count)
        Assert.Equal("", String.Join(",", results(0).Errors.Select(Function(e) e.Type.ToString)))
        Assert.True(results(0).TimeStampUpdatedTo >= started)
        ' The config is read again through GetConfig, so the moved sync time is checked there as
        ' well as in the result.
        Assert.True(AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs.Find(Function(x) x.Type = ServerSyncType.PhoneLicences).TimeStamp >= started)
        Assert.Equal(1, KeyCount("autoprov", fresh))
        Assert.Equal(0, KeyCount("autoprov", old))
    End Sub

    <Fact>
    Public Sub FullPull_WithoutAPartnerOrWhenRefused_LeavesTheSyncTimeAlone()
        UseSite()
        Dim alone As New AutoprovLibs.ServerLicense.Lic(False, True, Path.Combine(Root, "web", "App_Data", "server_license.primary.xml")) With {.enableFallback = False}
        ' This licence comes from the Primary's file with the fallback switched off.
        ' HaveSyncServer is then false and SyncLicenses returns an empty list.
        Assert.False(HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(alone))
        Assert.Empty(HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(alone, AutoprovLibs.v2.Config.GetConfig(False, 0), 5, RequestType.SendLicensesSyncRequest, ""))
        Assert.True(HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(FallbackLic))

        ' A partner that refuses: its errors come back and the sync time stays.
        Dim refused As New AutoprovLibs.ServerLicense.Lic(False, True, Path.Combine(Root, "web", "App_Data", "server_license.primary.xml")) With {.fallbackServerGUID = "not_the_fallback"}
        ' The Fallback does not hold the GUID set on this licence and answers
        ' Target_server_does_not_match. TimeStampUpdatedTo stays at Date.MinValue, meaning no sync
        ' time was set.
        Dim results = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(refused, AutoprovLibs.v2.Config.GetConfig(False, 0), 5, RequestType.SendLicensesSyncRequest, "")
        Assert.Equal("Target_server_does_not_match", String.Join(",", results(0).Errors.Select(Function(e) e.Type.ToString)))
        Assert.Equal(Date.MinValue, results(0).TimeStampUpdatedTo)
    End Sub

    <Fact>
    Public Sub RemovalAndReset_OnThePrimaryReachTheFallback()
        ' A fresh scheme takes the removal path, while ResetScheme takes the reset path.
        For Each scheme In {NewScheme(), NewScheme(ResetScheme)}
            Dim machine As String = HelpersObnorelPublic.Common.NewGUID(16)
            Dim key As String = NewKeyOnPrimary(scheme, machine)
            ' The Fallback only holds the key after a phone asks it, so this request puts the key
            ' there first.
            CheckLicense(FallbackUrl, scheme, machine, key) ' the Fallback pulls the key
            Assert.Equal(1, KeyCount("autoprov_fallback", key))

            UseSite()
            Dim lic As AutoprovLibs.ServerLicense.Lic = HttpContext.Current.Application("AppVarName_License")
            If scheme = ResetScheme Then
                Assert.True(AutoprovLibs.v2017.Queries.PhoneLicensing.ResetLicense(lic, scheme, key).TaskDone)
            Else
                ' Removal needs the row's GUID from the Primary's table. The Object from Sql is
                ' converted to String on assignment.
                Dim guid As String = Sql("autoprov", "SELECT GUID FROM ninja_keys_license_codes WHERE LicenseKey=@p0", key)
                Assert.True(AutoprovLibs.v2017.Queries.PhoneLicensing.SUPERADMIN_RemoveLicense(lic, guid, key, True))
                ' Removal leaves a record of the key in the Fallback's removed-keys table; COUNT
                ' comes back as a 64-bit value, hence 1L.
                Assert.Equal(1L, CLng(Sql("autoprov_fallback", "SELECT COUNT(*) FROM ninja_keys_license_INTERNAL_removed_keys WHERE LicenseKey=@p0", key)))
            End If
            ' Whichever path was taken, the key is gone from both databases.
            Assert.Equal(0, KeyCount("autoprov", key))
            Assert.Equal(0, KeyCount("autoprov_fallback", key))
        Next
    End Sub

    <Fact>
    Public Sub SendsToThePartner_GoOutOnce_AndAPartnerOutOfReachIsAnError()
        UseSite()
        Dim p As String = PrimaryLic.serverGUID, f As String = FallbackLic.serverGUID, salt As String = PrimaryLic.saltKey
        ' Sent to a server that answers every request with an empty body, each send must go out
        ' exactly once.
        Assert.Equal(1, RequestsMade(Sub(url) HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseRemovalToFallback(5, p, f, "g", "KEY", salt, url)))
        Assert.Equal(1, RequestsMade(Sub(url) HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseReset(5, p, f, ResetScheme, "KEY", salt, url)))

        ' Nothing is expected to listen on port 1, so the connection fails.
        Const ClosedPort As String = "http://127.0.0.1:1/"
        For Each result In {HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseRemovalToFallback(5, p, f, "g", "KEY", salt, ClosedPort),
                            HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseReset(5, p, f, ResetScheme, "KEY", salt, ClosedPort),
                            HelpersAutoprov.dbSync.PhoneLicensing.SendSyncRequest(AutoprovLibs.v2.Config.GetConfig(False, 0), 5, False, p, f, RequestType.SendLicensesSyncRequest, Now, "", salt, ClosedPort)}
            ' Single also fails the assertion when there are zero errors or more than one.
            Assert.Equal(ErrorType.Exception, result.Errors.Single().Type)
        Next
    End Sub

    <Fact>
    Public Sub Services_AnUnknownOrMissingServiceIsNotFound()
        For Each query In {"services.aspx?no_such_service", "services.aspx"}
            ' An unknown service and a bare services.aspx both give 404. WebClient throws a
            ' WebException whose Response carries that status.
            Dim ex = Assert.Throws(Of Net.WebException)(Function() HttpGet(PrimaryUrl & query))
            Assert.Equal(Net.HttpStatusCode.NotFound, CType(ex.Response, Net.HttpWebResponse).StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub SyncRequests_ThatCannotBeAccepted_AreAnsweredWithTheirError()
        Dim sync = AutoprovSharedLibs.Enums.Services.ServiceType.sync_lic
        Dim p As String = PrimaryLic.serverGUID, f As String = FallbackLic.serverGUID
        ' Bytes that are not a serialized SyncRequest cannot be read.
        Assert.Equal("Could_not_convert_incoming_data_to_SyncRequest_object", Errors(Post(PrimaryUrl, sync, Text.Encoding.ASCII.GetBytes("not a request"))))
        Assert.Equal("Empty_input_stream_incomming", Errors(Post(PrimaryUrl, sync, New Byte() {})))
        ' The request server must be the partner, not the receiving server itself.
        Assert.Equal("Request_server_does_not_match", Errors(Post(PrimaryUrl, sync, Request(RequestType.SendLicensesSyncRequest, p, p))))
        ' The target must be the server that receives the request.
        Assert.Equal("Target_server_does_not_match", Errors(Post(PrimaryUrl, sync, Request(RequestType.SendLicensesSyncRequest, f, f))))
        ' The sync_lic service accepts only sync request types, so a removal request is turned
        ' away.
        Assert.Equal("Wrong_request_type", Errors(Post(PrimaryUrl, sync, Request(RequestType.SendLicenseRemovalRequest, f, p))))
        ' A removal request is refused by the Primary even on the removal service.
        Assert.Equal("License_removal_request_not_allowd_on_primary_server",
                     Errors(Post(PrimaryUrl, AutoprovSharedLibs.Enums.Services.ServiceType.license_removal, Request(RequestType.SendLicenseRemovalRequest, f, p, "ABC"))))
        ' A reset is accepted only for the reset scheme, so the scheme "other" is refused.
        Assert.Equal("Request_type_not_allowed_for_this_scheme",
                     Errors(Post(FallbackUrl, AutoprovSharedLibs.Enums.Services.ServiceType.license_reset, Request(RequestType.SendLicenseResetRequest, p, f, "ABC", "other"))))
    End Sub

End Class
