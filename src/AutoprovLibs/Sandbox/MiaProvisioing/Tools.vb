Imports System.Text
Imports System.Xml
Imports System.Web

Namespace AutoprovLibs.Sandbox.MiaProvisioing
''' <summary>
''' Shared helpers for a sandbox provisioning flow. One builds the address that opens the partner
''' test page for a scheme. The other assembles the configuration XML that is returned for a handler
''' request.
''' </summary>
Public Class Tools


    ''' <summary>
    ''' Returns the fixed test page address followed by an encrypted parameter string. If no profile
    ''' exists for schemeGUID, or its scheme GUID is empty, it returns the base address with a
    ''' marker query naming the GUID, so callers get a string either way.
    ''' </summary>
    Public Shared Function BuildPartnerProvisioningURL(ByVal schemeGUID As String) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("http://localhost/Autoprov2016/Webservice/sandbox/tests/partner_mia_provioning.aspx")

        Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)
        If profile Is Nothing OrElse String.IsNullOrEmpty(profile.Scheme.GUID) Then
            sb.Append("?no_profile_found_for_scheme_guid__" & schemeGUID)
            Return sb.ToString
        End If

        ' These are fixed test values rather than request data. licensekey and prevphoneid stay
        ' empty, so their pairs come out as "licensekey=" and "prevphoneid=".
        Dim language As String = "1031"
        Dim licensekey As String = ""
        Dim phoneid As String = "TEST-LICENSE-KEY"
        Dim prevphoneid As String = ""
        Dim username As String = "ALPHA"
        ' Find returns Nothing when the profile lacks the parameter, and reading Value then
        ' throws. CInt also throws if the brand value is not numeric. The salt read next is the
        ' key passed to String2String.
        Dim brandid As Integer = CInt(profile.AprParams.Find(Function(x) x.Name = "\Brand\BrandID").Value)
        Dim PARAM_SALT As String = profile.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt").Value


        ' The pairs are joined with ";" in this order, giving for example
        ' "lang=1031;licensekey=;phoneid=TEST-LICENSE-KEY;prevphoneid=;username=ALPHA;brandid=…;schemeguid=…",
        ' and that whole string is encrypted.
        Dim sl As New ArrayList
        With sl
            .Add("lang=" & language)
            .Add("licensekey=" & licensekey)
            .Add("phoneid=" & phoneid)
            .Add("prevphoneid=" & prevphoneid)
            .Add("username=" & username)
            .Add("brandid=" & brandid)
            .Add("schemeguid=" & schemeGUID)
        End With

        sb.AppendFormat("?str={0}", v2017.Cloud.AESCrypto.Encryption.String2String(HelpersObnorelPublic.Common.ArrayToString(sl, ";"), PARAM_SALT))
        ' schemeguid appears twice: inside the encrypted pairs and as a plain query value next to
        ' str.
        sb.AppendFormat("&schemeguid={0}", schemeGUID)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' SIP account settings go into the result in clear form. License, licensing URLs, autoconfig
    ''' and polling settings are serialized to their own XML, encrypted with the internal key and
    ''' embedded as a single string.
    ''' </summary>
    Public Shared Function BuildConfigurationXML(ByVal incomingData As HandlerRequest) As XmlDocument
        Dim sipAccounts As New List(Of Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount)
        Dim sipAccountParams As New List(Of Structures.ResponseXML.Param)
        With sipAccountParams
            ' Reflection copies every public property of the request's SIP account into a
            ' Name/Value param. UniqueIDOfAccount is skipped because it is set on the account
            ' element itself. Adding a property to HandlerRequest.c_SipAccount therefore adds a
            ' param without further changes here.
            For Each prp In GetType(HandlerRequest.c_SipAccount).GetProperties().ToList
                If prp.Name <> "UniqueIDOfAccount" Then
                    .Add(New Structures.ResponseXML.Param With {.Name = prp.Name, .Value = prp.GetValue(incomingData.SipAccount)})
                End If
            Next prp
        End With
        ' Exactly one SIP account is produced, taken from incomingData.SipAccount, with a fixed
        ' table name and attribute prefix.
        sipAccounts.Add(New Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount With {.Table = "tblSettingsSIPAccountsValues",
                                                                                                      .prefix = "attr_SIPAcc_",
                                                                                                      .UniqueIDOfAccount = incomingData.SipAccount.UniqueIDOfAccount,
                                                                                                      .Params = sipAccountParams})

        Dim licenseParams As New List(Of Structures.ResponseXML.Param)
        With licenseParams
            ' Unlike the SIP account, every license property is copied, with no exclusion.
            For Each prp In GetType(HandlerRequest.c_License).GetProperties().ToList
                .Add(New Structures.ResponseXML.Param With {.Name = prp.Name, .Value = prp.GetValue(incomingData.License)})
            Next prp
        End With
        Dim License As New Structures.ResponseXML.EncryptedProvisioningData.c_License With {.Params = licenseParams}

        Dim WebLicURLs As New List(Of Structures.ResponseXML.Param)
        With WebLicURLs
            For Each url In incomingData.Licensing.WebLicURLs
                ' Any nonzero SetValue becomes 1 and zero stays 0, so an incoming 5 is sent as 1.
                ' The URL itself is copied unchanged.
                .Add(New Structures.ResponseXML.Param With {.Name = "WebLicURL", .SetValue = IIf(url.SetValue <> 0, 1, 0), .Value = url.URL})
            Next url
        End With

        Dim LicURLs As New List(Of Structures.ResponseXML.Param)
        With LicURLs
            For Each url In incomingData.Licensing.LicURLs
                .Add(New Structures.ResponseXML.Param With {.Name = "LicURL", .SetValue = IIf(url.SetValue <> 0, 1, 0), .Value = url.URL})
            Next url
        End With
        Dim Licensing As New Structures.ResponseXML.EncryptedProvisioningData.c_Licensing With {.WebLicURLs = New Structures.ResponseXML.EncryptedProvisioningData.shared_URLs With {.Params = WebLicURLs},
                                                                                               .LicURLs = New Structures.ResponseXML.EncryptedProvisioningData.shared_URLs With {.Params = LicURLs}}

        ' The autoconfig and polling params are fixed and are not taken from the request.
        ' AutoConfigURL is added twice, one param per address, and the resync timer is 600
        ' seconds.
        Dim params__Autoconfig As New List(Of Structures.ResponseXML.Param)
        With params__Autoconfig
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigEnabled", .Value = "1"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigResyncTimerSeconds", .Value = "600"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigResyncCommandAllowed", .Value = "1"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigURL", .Value = "https://val.service-one.example/NinjaAutoprov/xwcg.aspx"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "AutoConfigURL", .Value = "https://val.service-two.example/NinjaAutoprov/xwcg.aspx"})
        End With
        Dim Autoconfig As New Structures.ResponseXML.EncryptedProvisioningData.c_Autoconfig With {.Params = params__Autoconfig}

        Dim params__Pollings As New List(Of Structures.ResponseXML.Param)
        With params__Pollings
            ' The keep-alive timer is 300 seconds. PollURL below repeats three times, one entry
            ' per address, wrapped in shared_URLs just like the licensing URL lists.
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollKeepAliveActivated", .Value = "1"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollKeepAliveTimerSeconds", .Value = "300"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollIgnoreOfflineResponse", .Value = "1"})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollLastActionID", .Value = ""})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollLastMessageID", .Value = ""})
            .Add(New Structures.ResponseXML.Param With {.SetValue = "1", .Name = "PollMaxErrorCount", .Value = "99999"})
        End With
        Dim params__PollingURL As New List(Of Structures.ResponseXML.Param)
        With params__PollingURL
            .Add(New Structures.ResponseXML.Param With {.Name = "PollURL", .SetValue = 1, .Value = "https://val.service-one.example/NinjaAutoprov/poll.aspx"})
            .Add(New Structures.ResponseXML.Param With {.Name = "PollURL", .SetValue = 1, .Value = "https://val.service-three.example/NinjaAutoprov/poll.aspx"})
            .Add(New Structures.ResponseXML.Param With {.Name = "PollURL", .SetValue = 1, .Value = "https://val.service-four.example/NinjaAutoprov/poll.aspx"})
        End With

        Dim Polling As New Structures.ResponseXML.EncryptedProvisioningData.c_Polling With {.Params = params__Pollings, .PollURLs = New Structures.ResponseXML.EncryptedProvisioningData.shared_URLs With {.Params = params__PollingURL}}

        Dim EncryptedProvisioningData As New Structures.ResponseXML.EncryptedProvisioningData With {.License = License,
                                                                                                    .Licensing = Licensing,
                                                                                                    .Autoconfig = Autoconfig,
                                                                                                    .Polling = Polling}
        ' The order matters here. The inner object must be serialized, converted to bytes and
        ' encrypted before the outer object is built, because the outer object holds it only as
        ' the string str.
        Dim docEncryptedProvisioningData As XmlDocument = HelpersObnorelPublic.Data.GenericToXML(EncryptedProvisioningData, "root")
        Dim bytes() As Byte = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(docEncryptedProvisioningData)
        Dim str As String = v2017.Cloud.AESCrypto.Encryption.Bytes2String(bytes, v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)
        Dim provisionData As New Structures.ResponseXML.RootProvisioning With {.Provisioning = New Structures.ResponseXML.RootProvisioning.c_Provisioning With {.SipSccounts = sipAccounts, .EncryptedProvisioningData = str}}
        ' Both the inner and outer documents use "root" as their root element name.
        Return HelpersObnorelPublic.Data.GenericToXML(provisionData, "root")
    End Function

End Class
End Namespace
