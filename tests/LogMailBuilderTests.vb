Imports System.Web
Imports HelpersAutoprov

''' <summary>
''' UseSite, then the request of a page in it as the web server hands it over: with its worker request, which the
''' request's physical application path and server variables come from. Dispose returns to UseSite's context.
''' </summary>
Friend Class PageRequest
    Implements IDisposable
    ''' <summary>
    ''' The context that UseSite leaves current, taken after UseSite runs, so Dispose goes back to
    ''' the site context and not to whatever was current before the constructor.
    ''' </summary>
    Private ReadOnly siteContext As HttpContext

    Public Sub New(appVirtualDir As String, page As String)
        UseSite()
        siteContext = HttpContext.Current
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest(appVirtualDir, Path.Combine(Root, "web") & "/", page, "", New StringWriter()))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nested PageRequests each restore the site context and not the one an outer PageRequest
        ' set, so an inner Using block ends in the plain site context.
        HttpContext.Current = siteContext
    End Sub
End Class

''' <summary>
''' The file logs, in a request context on a temporary working folder (the log paths are fixed Windows paths,
''' relative names here), so the Primary's data folder gets no test logs. The working folder is restored after.
''' </summary>
Public Class LogTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the working directory
    ''' before the constructor changes it.
    ''' </summary>
    Private ReadOnly previousDir As String = Environment.CurrentDirectory
    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets its own uniquely
    ''' named folder, and log files from one test cannot satisfy another test's assertions.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "logtests_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The day suffix of the daily log names, computed once when the instance is created and reused
    ''' by every file name the assertions build.
    ''' </summary>
    Private ReadOnly day As String = String.Format("{0:yyyy-MM-dd}", Today)
    ''' <summary>
    ''' Set up as a field, so the request context exists before any test body calls a log method.
    ''' Dispose undoes it first.
    ''' </summary>
    Private ReadOnly page As New PageRequest("/Autoprov2016", "license.aspx")

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' Relative file names such as the log paths now resolve inside the temporary folder, and
        ' any log subfolders are created under it.
        Environment.CurrentDirectory = dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The request context is restored first, then the working directory. After that the whole
        ' folder is deleted recursively, together with every log a test wrote.
        page.Dispose()
        Environment.CurrentDirectory = previousDir
        Directory.Delete(dir, True)
    End Sub

    Private Shared Function ReadLog(fileName As String) As String
        ' A missing log reads as an empty string, so an absent file fails the Contains or
        ' StartsWith assertion instead of throwing FileNotFoundException.
        Return If(File.Exists(fileName), File.ReadAllText(fileName), "")
    End Function

    <Fact>
    Public Sub LogMethods_WriteTheirEntriesToTheirFiles()
        ' A fresh 32-character id goes into every entry, so each assertion can only match text
        ' written by this run.
        Dim id = Guid.NewGuid.ToString("N")
        ' A two-level chain: the assertions expect some logs to hold both messages on separate
        ' lines, and SoftwareSign and LicenseSDK to hold the inner one.
        Dim chain As New Exception("outer " & id, New Exception("inner " & id))
        Dim doc As New XmlDocument()
        doc.LoadXml("<request><id>" & id & "</id></request>")
        Dim ds As New DataSet("external")
        ds.Tables.Add("row").Columns.Add("id")
        ds.Tables("row").Rows.Add(id)

        ' A three-byte response. The editor log is expected to show the function name followed by
        ' "()" and "Response length: 3 bytes".
        Log.WriteRequestLog("Fn" & id, New Byte(2) {})
        ' The response holds a line break. The assertion on the polls log expects the URL, a
        ' newline, then "resp" joined directly to the id, so the break inside the response is
        ' expected to be gone.
        Log.WritePollLog("poll error " & id, "http://poll/" & id, "resp" & Environment.NewLine & id)
        Log.LicenseRequestInternal(doc)
        Log.LicenseRequestExternal(ds.Tables("row"))
        Log.Global(chain, "Pointer" & id)
        Log.AppPools(chain)
        Log.SoftwareSign(chain)
        Log.SoftwarePatchVersion("patch " & id)
        Log.Licensing("licensing " & id)
        Log.Licensing("session " & id, "S" & id)
        Log.LicenseCheck("check " & id)
        Log.LicenseCheckPoll("checkpoll " & id)
        Log.LicenseCheckYoda("checkyoda " & id)
        Log.LicenseSDK(chain)
        ' The enum value is a zero cast. Only the licence key line of the validation log is
        ' asserted.
        Log.LicenseValidation("PC" & id, "KEY" & id, "SCHEME" & id, CType(0, HelpersAutoprov.Enums.RegUnregReason))
        Log.Yoda(New ArrayList From {"yoda1 " & id, "yoda2 " & id})
        Log.WriteRequestUrl("http://url/" & id)

        ' The editor and polls logs sit directly in the data folder with fixed names. The other
        ' logs sit under logs\<category>\ and carry the day in their names.
        Dim editorLog = ReadLog("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log")
        Assert.Contains("Fn" & id & "()", editorLog)
        Assert.Contains("Response length: 3 bytes", editorLog)
        Assert.Contains("http://poll/" & id & Environment.NewLine & "resp" & id, ReadLog("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log"))
        Assert.Contains("<id>" & id & "</id>", ReadLog("C:\NinjaAutoprovAppData\logs\LicenseRequest\internal_" & day & ".log"))
        Assert.Contains("<id>" & id & "</id>", ReadLog("C:\NinjaAutoprovAppData\logs\LicenseRequest\external_" & day & ".log"))
        Dim globalLog = ReadLog("C:\NinjaAutoprovAppData\logs\Global\global_" & day & ".log")
        Assert.Contains("Pointer" & id, globalLog)
        ' The global entry is expected to hold the request path from the PageRequest, then the
        ' outer message, then the inner message, each on its own line.
        Assert.Contains("/Autoprov2016/license.aspx" & Environment.NewLine & "outer " & id & Environment.NewLine & "inner " & id, globalLog)
        Assert.Contains("outer " & id & Environment.NewLine & "inner " & id, ReadLog("C:\NinjaAutoprovAppData\logs\AppPools\apppools_" & day & ".log"))
        ' The SoftwareSign entry is expected to show "Exception:" on a line of its own with the
        ' inner message on the next line.
        Assert.Contains("Exception:" & Environment.NewLine & "inner " & id, ReadLog("C:\NinjaAutoprovAppData\logs\SoftwareSign\sw_sign_" & day & ".log"))
        Assert.Contains("patch " & id, ReadLog("C:\NinjaAutoprovAppData\logs\SoftwarePatchVersion\sw_path_ver_" & day & ".log"))
        Assert.Contains("licensing " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\licensing_" & day & ".log"))
        ' The two-argument Licensing overload writes to a separate file whose name adds "_" and
        ' the second argument after the day. Passing "S" & id gives licensing_<day>_S<id>.log.
        Assert.Contains("session " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\licensing_" & day & "_S" & id & ".log"))
        Assert.Contains("check " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\license_check_" & day & ".log"))
        Assert.Contains("checkpoll " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\license_check_poll_" & day & ".log"))
        Assert.Contains("checkyoda " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\license_check_yoda_" & day & ".log"))
        Assert.Contains("inner " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\license_sdk_" & day & ".log"))
        Assert.Contains("LicenseKey: KEY" & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\validation_" & day & ".log"))
        Assert.Contains("yoda1 " & id & Environment.NewLine & "yoda2 " & id, ReadLog("C:\NinjaAutoprovAppData\logs\Licensing\yoda_" & day & ".log"))
        ' The request URL log rotates hourly: the format yyyy-MM-dd-HH00 keeps the hour and zeroes
        ' the minutes, so a write at 14:37 goes to a name ending "-1400.log".
        Assert.Contains("http://url/" & id, ReadLog(String.Format("C:\NinjaAutoprovAppData\logs\RequestURLs\request_urls_{0:yyyy-MM-dd-HH00}.log", Now)))
        For Each folder In {"Licensing", "SoftwareSign", "SoftwarePatchVersion", "RequestURLs"}
            ' The folder name is passed as the assertion message, so a failure names the missing
            ' folder.
            Assert.True(Directory.Exists("C:\NinjaAutoprovAppData\logs\" & folder), folder)
        Next
    End Sub

    <Fact>
    Public Sub EditorLog_OverTwoMegabytesStartsAFreshFile()
        Const editorLog = "C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log"
        ' Exactly 2 MiB: 2,097,152 single-byte characters, written without a byte order mark.
        File.WriteAllText(editorLog, New String("x"c, 1024 * 1024 * 2))
        Log.WriteLog("AtTheCap", "kept")
        ' A file of exactly 2 MiB is still appended to, so the cap is crossed only when the
        ' existing size is above 2 MiB. After this write it is above.
        Assert.StartsWith("xxx", ReadLog(editorLog))
        Log.WriteLog("OverTheCap", "fresh")
        Dim fresh = ReadLog(editorLog)
        ' The oversized file was replaced, so the new content begins with an entry's "[" and holds
        ' no earlier text.
        Assert.StartsWith("[", fresh)
        Assert.Contains("Error in OverTheCap()", fresh)
        Assert.DoesNotContain("kept", fresh)
        ' Exactly one file in the working folder, so the replaced log is not kept under another
        ' name.
        Assert.Single(Directory.GetFiles("."))
    End Sub

    <Fact>
    Public Sub TraceLog_TracesAListedKeyForItsPhoneOnly()
        ' A random key of 16 uppercase hex characters.
        Dim key = Guid.NewGuid.ToString("N").ToUpper.Substring(0, 16)
        Dim phone = "PHONE" & Guid.NewGuid.ToString("N")
        Dim cfg As New AutoprovLibs.v2.Structures.Config
        ' The config entry stores the key with dashes. Inserting at 8 before inserting at 4 keeps
        ' the first index valid: ABCDEFGHIJKLMNOP becomes ABCDEFGH-IJKLMNOP, then
        ' ABCD-EFGH-IJKLMNOP. The phone is stored as its MD5 hash, while callers pass the plain
        ' phone id.
        cfg.Logging.Add(New AutoprovLibs.v2.Structures.Config.LogEntry With {.LicenseKey = key.Insert(8, "-").Insert(4, "-"), .PhoneID = HelpersObnorelPublic.Crypt.MD5.MD5Hash(phone)})
        AutoprovLibs.v2.Config.SaveConfig(cfg)
        Dim licensingLog = "C:\NinjaAutoprovAppData\logs\Licensing\licensing_" & day & ".log"

        TraceLog.TraceLogCaller_LicenseKey(key, "OTHER" & phone, "other phone")
        TraceLog.TraceLogCaller_LicenseKey("X" & key, phone, "unlisted key")
        ' Neither an unlisted phone for the listed key nor an unlisted key writes anything, so the
        ' file must not exist yet.
        Assert.False(File.Exists(licensingLog))

        TraceLog.TraceLogCaller_LicenseKey(key, phone, "traced")
        Dim traced = ReadLog(licensingLog)
        ' The expected entry runs together the request URL and the tab-separated labels for key,
        ' phone and comment, with no separator between the parts.
        Assert.Contains("http://127.0.0.1/Autoprov2016/license.aspxLicense key:" & vbTab & key & "Phone id:" & vbTab & phone & "Comment:" & vbTab & "traced", traced)
        ' The entry is also expected to name the calling method after a tab.
        Assert.Contains(vbTab & "TraceLog_TracesAListedKeyForItsPhoneOnly", traced)

        ' An empty phone id is traced for a listed key.
        TraceLog.TraceLogCaller_LicenseKey(key, "", "any phone")
        Assert.Contains("Comment:" & vbTab & "any phone", ReadLog(licensingLog))
    End Sub

    <Fact>
    Public Sub SyncErrorLog_WritesTheFailureOfAnUnreadableSyncRequest()
        ' The licence object the site keeps in Application state under this name.
        Dim lic As AutoprovLibs.ServerLicense.Lic = HttpContext.Current.Application("AppVarName_License")
        Dim body = Text.Encoding.ASCII.GetBytes("not a sync request " & Guid.NewGuid.ToString("N"))
        ' Arbitrary ASCII bytes that cannot be converted to a sync request, with their length
        ' passed separately.
        Dim response = dbSync.PhoneLicensing.ReceiveSyncRequest(lic, New MemoryStream(body), body.Length)
        Assert.Equal(AutoprovLibs.v2.Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, Assert.Single(response.Errors).Type)
        ' The sync log folder resolves inside this test's temporary folder, so exactly one error
        ' file is expected.
        Dim files = Directory.GetFiles("C:\NinjaAutoprovAppData\logs\sync_phone_licenses", "sync_error_*.log")
        Assert.NotEmpty(File.ReadAllText(Assert.Single(files)).Trim())
    End Sub

End Class

''' <summary>
''' Report mail through Notifications.SendMail to mail.mailhost.example:25, the local SMTP server of the start
''' script, which keeps each message as a file in data/mail/Maildir/new.
''' </summary>
Public Class MailTests

    Private Shared Function FindMail(subject As String) As String
        ' A single pass over the delivered messages with no waiting, so the message must already
        ' be stored when SendMail returns.
        For Each f In Directory.GetFiles(Path.Combine(Root, "data", "mail", "Maildir", "new"))
            Dim text = File.ReadAllText(f)
            ' The subject must be the whole header line between line feeds; the GUID in each
            ' subject makes the match unique. Without a match the empty result makes the Contains
            ' assertions fail.
            If text.Contains(vbLf & "Subject: " & subject & vbLf) Then Return text
        Next
        Return ""
    End Function

    <Fact>
    Public Sub SendMail_ReachesTheReceiverWithBodyAndAttachment()
        Dim subject = "Report " & Guid.NewGuid.ToString("N")
        Dim receivers As New List(Of HelpersObnorelPublic.EMail.EmailReceiver) From {
            New HelpersObnorelPublic.EMail.EmailReceiver(HelpersObnorelPublic.EMail.EmailReceiverType.Report, "tester@example.com")}
        Dim content = Text.Encoding.ASCII.GetBytes("attached " & subject)
        Dim attachments As New List(Of HelpersObnorelPublic.EMail.EmailAttachment) From {
            New HelpersObnorelPublic.EMail.EmailAttachment("report.txt", content)}
        Notifications.SendMail(subject, "Body of " & subject, receivers, attachments)

        Dim mail = FindMail(subject)
        Assert.Contains(vbLf & "To: tester@example.com" & vbLf, mail)
        ' Besides the To header, the stored message carries the envelope recipient as X-RcptTo.
        Assert.Contains(vbLf & "X-RcptTo: tester@example.com" & vbLf, mail)
        Assert.Contains(vbLf & "Body of " & subject & vbLf, mail)
        Assert.Contains("filename=report.txt", mail)
        ' The content is 48 bytes ("attached " 9, "Report " 7, GUID 32), so its Base64 form is 64
        ' characters. That is under the 76-character MIME line limit, so it appears unbroken.
        Assert.Contains(Convert.ToBase64String(content), mail)
    End Sub

    <Fact>
    Public Sub SendMail_WithoutReceiversGoesToTheDefaultReceiver()
        Dim subject = "Default " & Guid.NewGuid.ToString("N")
        Dim ex As New Exception("outer", New Exception("inner"))
        ' Nothing for both receivers and attachments. ExceptionToString with "|" is expected to
        ' put the separator after each message in the chain, giving "outer|inner|".
        Notifications.SendMail(subject, Notifications.ExceptionToString(ex, "|"), Nothing, Nothing)

        Dim mail = FindMail(subject)
        ' With no receivers given, the message is expected to reach the default report receiver.
        Assert.Contains(vbLf & "X-RcptTo: reports@company.example" & vbLf, mail)
        Assert.Contains(vbLf & "outer|inner|", mail)
    End Sub

End Class

''' <summary>
''' The URL and XML builders; their encrypted parts are read back with Cloud.AESCrypto.
''' </summary>
Public Class BuilderTests

    ''' <summary>
    ''' The key that BuildXML, the testing URIs and the configuration XML are read back with.
    ''' </summary>
    Private Shared ReadOnly SdkKey As String = AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY

    Private Shared Function QueryValue(url As String, name As String) As String
        ' Takes the text after the first "name=". For "...&data=AB&x=1" and "data" it gives
        ' "AB&x=1", then cuts at the next "&" to give "AB". At the end of the URL the rest is
        ' returned whole.
        Dim value = url.Substring(url.IndexOf(name & "=") + name.Length + 1)
        Return If(value.Contains("&"), value.Substring(0, value.IndexOf("&")), value)
    End Function

    <Fact>
    Public Sub ServiceUrl_FromTheAutoprovUrlReachesTheRunningSite()
        Dim autoprovURL As String
        Using New PageRequest("/Autoprov2016", "license.aspx")
            ' Within the license.aspx request the NinjaAutoprov caller is expected to get the site
            ' root. The second block shows the editor caller, inside the editor's own application,
            ' getting the NinjaAutoprov subfolder.
            autoprovURL = Common.GetAutoprovURL(Common.GetAutoprovUrlCaller.NinjaAutoprov)
        End Using
        Using New PageRequest("/Autoprov2016/NinjaAutoprovEditor", "default.aspx")
            Assert.Equal("http://127.0.0.1/Autoprov2016/NinjaAutoprov/", Common.GetAutoprovURL(Common.GetAutoprovUrlCaller.NinjaAutoprovEditor))
        End Using
        ' Asserted after the Using blocks, so a failure here still leaves the context restored.
        Assert.Equal("http://127.0.0.1/Autoprov2016/", autoprovURL)
        Dim url = Services.BuildServiceURL(autoprovURL, AutoprovSharedLibs.Enums.Services.ServiceType.sync_lic, "any", "SERVER", "?a=1")
        ' The session argument "any" is not used as is: a new 32-hex session id is expected
        ' instead. The leading "?" of the extra parameters is dropped and they are joined with
        ' "&".
        Assert.Matches("^http://127\.0\.0\.1/Autoprov2016/services\.aspx\?sync_lic&sessionid=[0-9a-f]{32}&server_guid=SERVER&a=1$", url)
        ' With empty session and server GUID, neither parameter appears, and extra parameters
        ' without a "?" are still joined with "&".
        Assert.Equal(autoprovURL & "services.aspx?sync_lic&a=1", Services.BuildServiceURL(autoprovURL, AutoprovSharedLibs.Enums.Services.ServiceType.sync_lic, "", "", "a=1"))
        ' For ReloadAutoprovAppicationData the service name is not added, and the session and
        ' server GUID are ignored.
        Assert.Equal(autoprovURL & "services.aspx?x=1", Services.BuildServiceURL(autoprovURL, AutoprovSharedLibs.Enums.Services.ServiceType.ReloadAutoprovAppicationData, "s", "G", "x=1"))

        ' A second's margin below the start, for the timestamp comparison below.
        Dim before = Now.AddSeconds(-1)
        ' ReloadDataPoll is expected to succeed and to stamp the ReloadPollData interaction in the
        ' config. The other service type is expected to return False.
        Assert.True(Services.ReloadAutoprovAppicationData___OBSOLETE(autoprovURL, AutoprovSharedLibs.Enums.Services.ServiceType.ReloadDataPoll))
        Dim stamp = AutoprovLibs.v2.Config.GetConfig(False, 0).Interactions.Find(Function(x) x.Type = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData)
        Assert.True(stamp.TimeStamp > before)
        Assert.False(Services.ReloadAutoprovAppicationData___OBSOLETE(autoprovURL, AutoprovSharedLibs.Enums.Services.ServiceType.ReloadAutoprovAppicationData))
    End Sub

    <Fact>
    Public Sub TestingUris_CarryTheirDataEncryptedWithTheSdkKey()
        Dim scheme = HelpersObnorelPublic.Common.NewGUID()
        Dim license = AutoprovLibs.v2017.Cloud.Testing.CreateUri_License(scheme, "5", "6", "M1", "M0", "1031", "KEY", "C1", True, "2.0", "77", "user", True)
        Assert.StartsWith("http://localhost/Autoprov2016/Interface/licensing/devMia/license.aspx?requ=12051&data=", license)
        Dim data = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(QueryValue(license, "data"), SdkKey)
        ' The decrypted data is semicolon-separated name=value pairs in a fixed order. True is
        ' written as 1, an omitted phone state as an empty value, and SessionID as digits.
        Assert.Matches("^SessionID=\d+;SchemeGUID=" & scheme & ";BrandID=5;PartnerID=6;MachineID=M1;PrevMachinaID=M0;LangCode=1031;LicenseKey=KEY;CustomerNumber=C1;PhoneState=;SDKIsInDemoMode=1;SoftwareVersion=2.0;BuildNumber=77;LocalPCUsername=user;parentWindow=TfrmSettingsEditor$", data)

        Dim polling = AutoprovLibs.v2017.Cloud.Testing.CreateUri_Polling(scheme, "M1", "M0", "1031", "ACC", "KEY", "3.1", True, "acs", "pw", False)
        Assert.StartsWith("http://localhost/Autoprov2016/Interface/poll.aspx?requ=23777&schemeguid=" & scheme & "&data=", polling)
        data = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(QueryValue(polling, "data"), SdkKey)
        ' True becomes EncryptResponse=1 and False becomes IsDemo=0. The _t timestamp uses hyphens
        ' in the time part as well.
        Assert.Matches("^SchemeGUID=" & scheme & ";MachineID=M1;PrevMachinaID=M0;LangCode=1031;AccountGUID=ACC;LicenseKey=KEY;AppVersion=3.1;EncryptResponse=1;ACSUsername=acs;ACSPassword=pw;IsDemo=0;_t=\d{4}-\d\d-\d\dT\d\d-\d\d-\d\d$", data)
    End Sub

    <Fact>
    Public Sub PartnerProvisioningUrl_IsEncryptedWithTheSchemesParamSalt()
        UseSite()
        Dim scheme = HelpersObnorelPublic.Common.NewGUID()
        Dim salt = HelpersObnorelPublic.Common.NewGUID(16)
        ' A scheme row, then an active params row for it. BrandID and ParamSalt on separate lines
        ' are what the builder is expected to read.
        HelpersObnorelPublic.SQL2.SaveRow(DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), New List(Of HelpersObnorelPublic.SQL2.FieldValue) From {
            New HelpersObnorelPublic.SQL2.FieldValue("Description", "BuilderTests"), New HelpersObnorelPublic.SQL2.FieldValue("active", 1),
            New HelpersObnorelPublic.SQL2.FieldValue("Deleted", 0)}, "GUID", scheme, False)
        HelpersObnorelPublic.SQL2.SaveRow(DB.GetTableName(AutoprovConsts.dbTables.ninja_params), New List(Of HelpersObnorelPublic.SQL2.FieldValue) From {
            New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", scheme), New HelpersObnorelPublic.SQL2.FieldValue("active", 1),
            New HelpersObnorelPublic.SQL2.FieldValue("paramsType", 0), New HelpersObnorelPublic.SQL2.FieldValue("Deleted", 0),
            New HelpersObnorelPublic.SQL2.FieldValue("params", $"\Brand\BrandID=7{Environment.NewLine}\WebApp\ParamSalt={salt}")}, "GUID", HelpersObnorelPublic.Common.NewGUID(), False)

        Dim url = AutoprovLibs.Sandbox.MiaProvisioing.Tools.BuildPartnerProvisioningURL(scheme)
        Assert.StartsWith("http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_mia_provioning.aspx?str=", url)
        Assert.EndsWith("&schemeguid=" & scheme, url)
        ' The str value is encrypted with the scheme's ParamSalt, not the SDK key. brandid comes
        ' from the params row, and the other fields are fixed test values.
        Assert.Equal("lang=1031;licensekey=;phoneid=TEST-LICENSE-KEY;prevphoneid=;username=ALPHA;brandid=7;schemeguid=" & scheme,
                     AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(QueryValue(url, "str"), salt))

        Dim unknown = HelpersObnorelPublic.Common.NewGUID()
        ' For a scheme with no params, no encrypted string is built, and the URL ends in a marker
        ' carrying the GUID.
        Assert.EndsWith("partner_mia_provioning.aspx?no_profile_found_for_scheme_guid__" & unknown, AutoprovLibs.Sandbox.MiaProvisioing.Tools.BuildPartnerProvisioningURL(unknown))
    End Sub

    <Fact>
    Public Sub ConfigurationXml_HoldsTheAccountAndTheEncryptedLicence()
        Dim request As New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest With {
            .SipAccount = New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_SipAccount With {.UniqueIDOfAccount = "ACC1"},
            .License = New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_License With {.LicenseKey = "KEY1", .CustomerNumber = "C1"},
            .Licensing = New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_Licensing}
        ' SetValue 5 is expected back as "1" and SetValue 0 as "0" in the encrypted licensing
        ' part.
        request.Licensing.WebLicURLs.Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_URL With {.SetValue = 5, .URL = "http://weblic/"})
        request.Licensing.LicURLs.Add(New AutoprovLibs.Sandbox.MiaProvisioing.HandlerRequest.c_URL With {.SetValue = 0, .URL = "http://lic/"})

        Dim doc = AutoprovLibs.Sandbox.MiaProvisioing.Tools.BuildConfigurationXML(request)
        ' The account sits in the plain part of the document, under the element name SipSccounts.
        Assert.Equal("ACC1", doc.SelectSingleNode("/root/Provisioning/SipSccounts/c_SipAccount/UniqueIDOfAccount").InnerText)
        Dim inner As New XmlDocument()
        inner.LoadXml(AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(doc.SelectSingleNode("/root/Provisioning/EncryptedProvisioningData").InnerText, SdkKey))
        Assert.Equal("KEY1", inner.SelectSingleNode("/root/License/Params/Param[Name='LicenseKey']/Value").InnerText)
        Assert.Equal("1", inner.SelectSingleNode("/root/Licensing/WebLicURLs/Params/Param[Value='http://weblic/']/SetValue").InnerText)
        Assert.Equal("0", inner.SelectSingleNode("/root/Licensing/LicURLs/Params/Param[Value='http://lic/']/SetValue").InnerText)
        ' Three poll URLs are expected even though the request sets none.
        Assert.Equal(3, inner.SelectNodes("/root/Polling/PollURLs/Params/Param").Count)
    End Sub

    <Fact>
    Public Sub BuildXML_GivesTheSameAnswerInEachOutputFormat()
        ' One builder for every format: a Polling answer carrying one exception and a command and
        ' message, so the outputs differ only in encoding.
        Dim build = Function(format As AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat) AutoprovLibs.v2017.Cloud.Tools.BuildXML(False,
            New List(Of AutoprovLibs.v2017.Cloud.Exception) From {New AutoprovLibs.v2017.Cloud.Exception With {.Code = AutoprovLibs.v2017.Cloud.Exception.ExceptionCode.Empty_machine_ID}},
            AutoprovLibs.v2017.Cloud.Enums.RequestType.Polling, Nothing, New AutoprovLibs.v2017.Cloud.Response_Polling.Polling With {.Command = "reload", .Message = "hello"},
            Nothing, False, AutoprovLibs.v2017.Cloud.Enums.LicenseLevelOfProduct.NotSet, format)

        Dim doc As XmlDocument = build(AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat.XMLDocument)
        ' The exception's message is expected to be the name of its code.
        Assert.Equal("Empty_machine_ID", doc.SelectSingleNode("/root/Provisioning/Exceptions/c_Exception/Message").InnerText)
        Dim xml = doc.OuterXml
        ' The string, byte and Base64 formats must each give exactly the XMLDocument's OuterXml,
        ' and the Base64 form decodes as UTF-8.
        Assert.Equal(xml, build(AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat.XMLString))
        Dim fromBytes As New XmlDocument()
        fromBytes.Load(New MemoryStream(DirectCast(build(AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat.Bytes), Byte())))
        Assert.Equal(xml, fromBytes.OuterXml)
        Assert.Equal(xml, Text.Encoding.UTF8.GetString(Convert.FromBase64String(build(AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat.Base64))))

        Dim encrypted As String = build(AutoprovLibs.v2017.Cloud.Enums.XmlOutputFormat.EncryptedString)
        ' A separate build gives the same ciphertext as the one inside the document, so equal
        ' input is expected to encrypt identically.
        Assert.Equal(encrypted, doc.SelectSingleNode("/root/Provisioning/EncryptedProvisioningData").InnerText)
        Dim inner As New XmlDocument()
        inner.LoadXml(AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(encrypted, SdkKey))
        Assert.Equal("reload", inner.SelectSingleNode("/root/Polling/Params/Param[Name='Command']/Value").InnerText)
        Assert.Equal("hello", inner.SelectSingleNode("/root/Polling/Params/Param[Name='Message']/Value").InnerText)
    End Sub

End Class
