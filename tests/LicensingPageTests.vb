Imports HelpersObnorelPublic
Imports AutoprovLibs.v2017

''' <summary>
''' The phone licensing page (Interface/licensing/devMia/license.aspx) on the running Primary, asked as a phone asks
''' it: the query string of Cloud.Testing.CreateUri_License with the request type of the call, the answer decoded as
''' the phone decodes it.
''' </summary>
Public Class LicensingPageTests

    ''' <summary>
    ''' This is the page every request in the class goes to, on the running Primary.
    ''' </summary>
    Private Const Page As String = PrimaryUrl & "Interface/licensing/devMia/license.aspx"

    ''' <summary>A new active scheme in the Primary's database with the given params, which the site then reloads.</summary>
    Private Shared Function NewScheme(params As String) As String
        ' UseSite gives the direct database access needed to write the scheme and params rows.
        UseSite()
        Dim schemeGUID = Common.NewGUID()
        SQL2.SaveRow(HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.ninja_schemes), New List(Of SQL2.FieldValue) From {
            New SQL2.FieldValue("Description", "LicensingPageTests"), New SQL2.FieldValue("active", 1), New SQL2.FieldValue("isBrand", 0),
            New SQL2.FieldValue("brandId", 0), New SQL2.FieldValue("trialDays", 7), New SQL2.FieldValue("Deleted", 0)}, "GUID", schemeGUID, False)
        ' paramsType 0 holds the given params text. The salt test passes a \WebApp\ParamSalt line
        ' through here.
        SQL2.SaveRow(HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.ninja_params), New List(Of SQL2.FieldValue) From {
            New SQL2.FieldValue("SchemeGUID", schemeGUID), New SQL2.FieldValue("active", 1), New SQL2.FieldValue("paramsType", 0),
            New SQL2.FieldValue("lcid", 0), New SQL2.FieldValue("messageType", 0), New SQL2.FieldValue("params", params),
            New SQL2.FieldValue("Deleted", 0)}, "GUID", Common.NewGUID(), False)
        ' The site caches profiles, so it is told to reload them. Without this, the page would not
        ' yet know the new scheme.
        HttpGet(PrimaryUrl & "services.aspx?ReloadProfiles")
        Return schemeGUID
    End Function

    Private Shared Function Ask(requestType As Integer, schemeGUID As String, machineID As String, licenseKey As String, customerNumber As String) As XmlDocument
        Dim url = Cloud.Testing.CreateUri_License(schemeGUID, "0", "1", machineID, "", "1031", licenseKey, customerNumber, False, "1.0", "1", "tester", False)
        ' CreateUri_License builds a FormLicensing request. Swapping its requ value reuses the
        ' same query string for any request type, such as CheckLicense or RegisterPhone.
        Return Load(url.Replace("requ=" & CInt(Cloud.Enums.RequestType.FormLicensing), "requ=" & requestType))
    End Function

    ''' <summary>6088: the data is encrypted with the scheme's \WebApp\ParamSalt, the scheme travels in the clear.</summary>
    Private Shared Function AskMIAPhone(schemeGUID As String, salt As String, machineID As String) As XmlDocument
        ' The data string is encrypted with the scheme's salt. A wrong salt, as in the error test,
        ' leaves the page unable to read it.
        Dim data = Cloud.AESCrypto.Encryption.String2String($"SchemeGUID={schemeGUID};MachineID={machineID};LangCode=1031;LicenseKey=basic;CustomerNumber=C{machineID}", salt)
        ' The scheme GUID travels in the clear, so the page can find which salt to decrypt with.
        Return Load($"{Page}?requ={CInt(Cloud.Enums.RequestType.CheckLicense_MIAPhone)}&data={data}&schemeguid={schemeGUID}")
    End Function

    Private Shared Function Load(url As String) As XmlDocument
        Dim doc As New XmlDocument()
        ' LoadXml throws if the page answers with anything that is not XML, failing the test.
        doc.LoadXml(HttpGet(url))
        Return doc
    End Function

    Private Shared Function Codes(answer As XmlDocument) As String()
        ' An empty array means the answer lists no exceptions. The success tests assert exactly
        ' that.
        Return answer.SelectNodes("/root/Provisioning/Exceptions/c_Exception/Code").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray()
    End Function

    ''' <summary>The licence params of the answer, decrypted as the phone decrypts them.</summary>
    Private Shared Function License(answer As XmlDocument) As Dictionary(Of String, String)
        Dim data As New XmlDocument()
        ' The provisioning data is decrypted with the internal SDK key, not the scheme's salt.
        data.LoadXml(Cloud.AESCrypto.Decryption.String2String(answer.SelectSingleNode("/root/Provisioning/EncryptedProvisioningData").InnerText, Cloud.AES_Encryption_SDK_INTERN_KEY))
        ' The params become a Name-to-Value map. ToDictionary throws if a name appears twice.
        Return data.SelectNodes("/root/License/Params/Param").Cast(Of XmlNode).ToDictionary(Function(n) n("Name").InnerText, Function(n) n("Value").InnerText)
    End Function

    <Fact>
    Public Sub CheckLicense_NewPhoneGetsANewTrialKeyAndKeepsIt()
        Dim scheme = NewScheme("\Brand\BrandID=0")
        Dim phone = Common.NewGUID(16)
        Dim first = Ask(Cloud.Enums.RequestType.CheckLicense, scheme, phone, "basic", "C" & phone)
        Assert.Empty(Codes(first))
        Dim lic = License(first)
        ' A new key is 20 uppercase hexadecimal characters.
        Assert.Matches("^[0-9A-F]{20}$", lic("LicenseKey"))
        Assert.Equal("1", lic("IsCurrentlyInTrialMode"))
        Assert.Equal("1", lic("IsLicenseKeyActive"))
        Assert.Equal("C" & phone, lic("CustomerNumber"))
        Dim row = SQL2.SELECT_ROW_FROM_TABLE(HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.ninja_keys_license_codes), lic("LicenseKey"), "LicenseKey", "SchemeGUID, IsTestKey")
        Assert.Equal(scheme, row("SchemeGUID"))
        ' The key created for a new phone is stored as a test key of the scheme, matching
        ' IsCurrentlyInTrialMode 1.
        Assert.Equal(1, Convert.ToInt32(row("IsTestKey")))
        ' Each check puts the phone into the poll registry.
        Assert.Equal(1, SQL2.SELECT_COUNT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.ninja_poll_requests), $"LICID='{phone}' AND LCID=1031 AND SchemeGUID='{scheme}'"))
        ' A second check from the same phone gets the same key back rather than a new one.
        Assert.Equal(lic("LicenseKey"), License(Ask(Cloud.Enums.RequestType.CheckLicense, scheme, phone, "basic", "C" & phone))("LicenseKey"))
    End Sub

    <Fact>
    Public Sub RegisterAndUnregister_AnswerWithTheLicencesValidUntil()
        Dim scheme = NewScheme("\Brand\BrandID=0")
        Dim phone = Common.NewGUID(16)
        Dim trial = License(Ask(Cloud.Enums.RequestType.CheckLicense, scheme, phone, "basic", "C" & phone))
        Assert.Equal("0", trial("Registered"))

        ' Registering with the trial key and then unregistering leaves ValidUntil unchanged in
        ' both answers.
        Dim registered = Ask(Cloud.Enums.RequestType.RegisterPhone, scheme, phone, trial("LicenseKey"), "C" & phone)
        Assert.Empty(Codes(registered))
        Dim lic = License(registered)
        Assert.Equal("1", lic("ActionRegistrationSuccess"))
        Assert.Equal("1", lic("RegisteredPhones"))
        Assert.Equal(trial("ValidUntil"), lic("ValidUntil"))
        Assert.Equal("1", License(Ask(Cloud.Enums.RequestType.CheckLicense, scheme, phone, trial("LicenseKey"), "C" & phone))("Registered"))

        Dim unregistered = Ask(Cloud.Enums.RequestType.UnregisterPhone, scheme, phone, trial("LicenseKey"), "C" & phone)
        Assert.Empty(Codes(unregistered))
        lic = License(unregistered)
        Assert.Equal("1", lic("ActionUnregistrationSuccess"))
        Assert.Equal("0", lic("Registered"))
        Assert.Equal(trial("ValidUntil"), lic("ValidUntil"))
    End Sub

    <Fact>
    Public Sub PhoneStartupAndMIAPhoneCheck_AnswerWithALicence()
        Dim salt = Common.NewGUID(16)
        Dim scheme = NewScheme($"\Brand\BrandID=0{Environment.NewLine}\WebApp\ParamSalt={salt}")

        ' A new phone starts up on a trial key of its own that holds it.
        Dim startup = Ask(Cloud.Enums.RequestType.PhoneStartup, scheme, Common.NewGUID(16), "", "")
        Assert.Empty(Codes(startup))
        Dim lic = License(startup)
        Assert.Matches("^[0-9A-F]{20}$", lic("LicenseKey"))
        Assert.Equal("1", lic("Registered"))

        Dim phone = Common.NewGUID(16)
        Dim mia = AskMIAPhone(scheme, salt, phone)
        Assert.Empty(Codes(mia))
        lic = License(mia)
        Assert.Matches("^[0-9A-F]{20}$", lic("LicenseKey"))
        ' The customer number is the one inside the encrypted data, so the page read it after
        ' decrypting with the salt.
        Assert.Equal("C" & phone, lic("CustomerNumber"))
    End Sub

    <Fact>
    Public Sub ErrorAnswers_ListTheError()
        Dim scheme = NewScheme("\Brand\BrandID=0")
        ' An empty data parameter is answered with error code 1001 alone.
        Dim answer = Load(Page & "?requ=1&data=")
        Assert.Equal({"1001"}, Codes(answer))

        ' An empty machine id gives 2021, and an unknown scheme gives 3009.
        Assert.Equal({"2021"}, Codes(Ask(Cloud.Enums.RequestType.CheckLicense, scheme, "", "basic", "C1")))
        Assert.Equal({"3009"}, Codes(Ask(Cloud.Enums.RequestType.CheckLicense, Common.NewGUID(), Common.NewGUID(16), "basic", "C1")))

        answer = Load($"{Page}?requ={CInt(Cloud.Enums.RequestType.CheckLicense_MIAPhone)}&data=")
        ' With no data, the 6088 request has no scheme either. The inner exception message says
        ' so.
        Assert.Equal({"2011"}, Codes(answer))
        Assert.Equal("SchemeGUID is empty", answer.SelectSingleNode("//c_Exception/InnerException/Message").InnerText)
        ' The scheme has no \WebApp\ParamSalt to decrypt a 6088 request with.
        Assert.Equal({"2015"}, Codes(AskMIAPhone(scheme, "x", Common.NewGUID(16))))
    End Sub

End Class
