Imports System.Text
Imports System.Web
Imports System.Reflection
Imports Security = System.Security
Imports HelpersObnorelPublic
Imports AutoprovLibs.Sandbox.MiaProvisioing
Imports AutoprovLibs.Sandbox.MiaProvisioing.Structures
Imports AutoprovLibs.v2

Namespace AutoprovLibs.v2017
Partial Public Class Cloud

#Region " [TOOLS] "

    ''' <summary>
    ''' Stateless helpers shared by the licensing services: request normalisation, building a
    ''' default license response, validating the scheme profile, computing the SDK functionality bit
    ''' mask and serialising everything into the encrypted provisioning XML.
    ''' </summary>
    Public Class Tools
        ''' <summary>
        ''' Normalises a decoded request in place before any validation or lookup uses it, so
        ''' callers must run it right after QueryStringToObject. The lookups later compare
        ''' MachineID, LicenseKey and CustomerNumber against stored values, so trimming here keeps
        ''' stray spaces from causing not-found or mismatch errors.
        ''' </summary>
        Public Shared Sub ParseRequestData(ByRef data As IncomingParams.Licensing)
            data.MachineID = Trim(data.MachineID)
            data.PrevMachineID = Trim(data.PrevMachineID)
            data.SchemeGUID = Trim(data.SchemeGUID)

            data.CustomerNumber = Trim(data.CustomerNumber)
            data.LicenseKey = Trim(data.LicenseKey)

            '7107
            'check added in vesion 2017 FW
            If data.CustomerNumber > "" AndAlso data.CustomerNumber.StartsWith("7107-") Then
                ' Replace with start 1 and count 1 removes only the first occurrence, which the
                ' StartsWith test guarantees is the prefix, so "7107-12345" becomes "12345" and
                ' any later "7107-" inside the number is kept.
                data.CustomerNumber = Replace(data.CustomerNumber, "7107-", "", , 1)
            End If

            ' Any key other than "basic" is reduced to hexadecimal digits only, so "AB-12 cd"
            ' becomes "AB12cd". "basic" must stay intact because CheckLicense compares the key
            ' against it to decide whether to create or look up a pre-license.
            If Not Common.StringsEqual(data.LicenseKey, "basic") Then data.LicenseKey = System.Text.RegularExpressions.Regex.Replace(data.LicenseKey, "[^a-fA-F0-9]", "")

            ' LCID and LangCode fill each other: whichever is empty takes the other's value. If
            ' both are empty, both stay empty.
            If String.IsNullOrEmpty(data.LCID) Then data.LCID = data.LangCode
            If String.IsNullOrEmpty(data.LangCode) Then data.LangCode = data.LCID
        End Sub

        ''' <summary>
        ''' Builds the baseline license response that every service path starts from. Scheme, brand
        ''' and machine are copied from the request and everything else is neutral, so a path that
        ''' fails early still returns a complete, well-formed license block.
        ''' </summary>
        Public Shared Function InitResponseLicense(requestData As IncomingParams.Licensing) As Response_Licensing.License
            Dim response As New Cloud.Response_Licensing.License
            With response
                .SchemeGUID = requestData.SchemeGUID
                .BrandID = requestData.BrandID
                .MachineID = requestData.MachineID

                .CustomerNumber = ""
                .LicenseKey = ""
                .InvoiceNumber = ""
                .IsTrial = False
                .IsActive = False

                ' The year-1899 value is the "no date" sentinel across this code: SetExpiryDays,
                ' GetProfile, BuildXML and the service methods all test Year > 1899 before
                ' treating a date as a real expiry.
                .LicenseDate = #12/31/1899#
                .ValidUntil = #12/31/1899#
                .TrialRequestedOn = #12/31/1899#

                .RegisteredPhones = 0
                .NumberOfLicenses = 0

                ' The expiry fields start at the default trial length. SetExpiryDays overwrites
                ' them with zeros, or with the real remaining time, whenever a path calls it.
                .ExpiryDays = pDefaultTrialDays
                .ExpiryHours = 0
                .ExpiryMinutes = 0

                .Registered = False
                .ActionRegistrationSuccess = False
                .ActionUnregistrationSuccess = False
                .ActionLicenseCheckSuccess = False

                ' Same 18-character "0x" plus 16 lowercase hex digits format that
                ' GetSDKFunctionality returns when no bit is set, so clients see one format
                ' whether or not the mask was computed.
                .SDKLicensedFunctionality = "0x0000000000000000"
            End With
            Return response
        End Function

        ''' <summary>
        ''' Looks up the scheme profile and appends at most one error to the caller's list. The
        ''' checks run in a fixed order: missing profile, profile without a scheme GUID, inactive
        ''' scheme, then expired scheme. The profile is returned even when an error was added, or
        ''' Nothing if it was missing, so callers must test exceptions.Count before using it.
        ''' </summary>
        Public Shared Function GetProfile(schemeGUID As String, ByRef exceptions As List(Of [Exception])) As v2.Structures.AutoprovProfile
            Dim profile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)
            ' The first two cases wrap a NotSet inner exception that carries the transmitted id in
            ' its message. BuildXML copies that one inner level into the response, so the client
            ' sees which scheme id failed.
            If profile Is Nothing Then
                Dim e As New [Exception]() With {
                    .Code = [Exception].ExceptionCode.NotSet,
                    .Message = $"Please evaluate scheme id transmitted, id: ""{schemeGUID}"""
                }
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Scheme_not_found_in_profiles_list__reload_profiles,
                    .InnerException = e
                })
            ElseIf profile.Scheme.GUID = "" Then
                Dim e As New [Exception]() With {
                    .Code = [Exception].ExceptionCode.NotSet,
                    .Message = $"Please evaluate scheme id transmitted, id: ""{schemeGUID}"""
                }
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Scheme_not_found_in_db,
                    .InnerException = e
                })
            ElseIf profile.Scheme.active = False Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Scheme_not_active
                })
            ElseIf profile.Scheme.validUntil.Year > 1899 And profile.Scheme.validUntil < Today Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Scheme_no_more_active
                })
            End If

            Return profile
        End Function

        ''' <summary>
        ''' Dumps every public property of the request as "Name: value" lines when logging is on.
        ''' The text travels as the message of a System.Exception because that is the form
        ''' Log.Global accepts.
        ''' </summary>
        Friend Shared Sub WriteLogs(GLOBAL_LOG As Boolean, requestData As IncomingParams.Licensing)
            If GLOBAL_LOG Then
                'LOG:
                Dim sb As New StringBuilder
                For Each p As PropertyInfo In GetType(IncomingParams.Licensing).GetProperties.ToList()
                    sb.AppendFormat("{0}: {1}", p.Name, p.GetValue(requestData))
                    sb.AppendLine()
                Next
                Dim ex As New System.Exception(sb.ToString)
                HelpersAutoprov.Log.Global(ex, "WebService SVC")
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the remaining trial time. Full licenses, and trials whose ValidUntil is still
        ''' the year-1899 sentinel, end up with all three fields at zero.
        ''' </summary>
        Public Shared Sub SetExpiryDays(license As Response_Licensing.License)
            license.ExpiryDays = 0
            license.ExpiryHours = 0
            license.ExpiryMinutes = 0

            If license.IsTrial And license.ValidUntil.Year > 1899 Then
                ' The TimeSpan components are split across the three fields. A ValidUntil 2 days,
                ' 5 hours and 30 minutes ahead gives 2, 5 and 30. A past date gives negative
                ' components, e.g. 3 hours ago gives 0, -3 and 0.
                Dim timeSpan = license.ValidUntil.Subtract(Now)
                license.ExpiryDays = timeSpan.Days
                license.ExpiryHours = timeSpan.Hours
                license.ExpiryMinutes = timeSpan.Minutes
            End If
        End Sub

        ''' <summary>
        ''' Runs before serialisation so that every exception with an empty message, including
        ''' nested ones, carries a readable text. A Nothing list leaves the loop with nothing to do.
        ''' </summary>
        Public Shared Sub SetExceptionsInfo(exceptions As List(Of [Exception]))
            If exceptions Is Nothing Then exceptions = New List(Of [Exception])

            For Each exception In exceptions
                SetExceptionInfo(exception)
            Next
        End Sub

        Private Shared Sub SetExceptionInfo(ex As [Exception])
            If ex IsNot Nothing Then
                ' An empty message is replaced by the enum member name, so Code License_not_found
                ' yields the message "License_not_found". The recursion then walks down the
                ' InnerException chain until it reaches Nothing.
                If ex.Message = "" Then ex.Message = [Enum].GetName(GetType(Cloud.Exception.ExceptionCode), ex.Code)
                SetExceptionInfo(ex.InnerException)
            End If
        End Sub

        ''' <summary>
        ''' Convenience overload that loads the scheme's parameters by GUID, with an empty second
        ''' argument, and then computes the mask from them.
        ''' </summary>
        Public Shared Function GetSDKFunctionality(schemeGUID As String, isInDemoMode As Boolean, isInBasicMode As Boolean) As String
            Dim schemeParams = libParams.GetParams(schemeGUID, "")
            Return GetSDKFunctionality(schemeParams, isInDemoMode, isInBasicMode)
        End Function

        ''' <summary>
        ''' Builds the 64-bit SDK capability mask sent to the client. It starts from zero, adds the
        ''' hex BitPattern of every enabled setting in the chosen settings group, then adds MaxLines
        ''' in the low byte and MaxProxies shifted left by 8. When the SDK is disabled or the group
        ''' is missing, the result is all zeros.
        ''' </summary>
        Public Shared Function GetSDKFunctionality(schemeParams As libParams, isInDemoMode As Boolean, isInBasicMode As Boolean) As String
            Dim res As UInt64 = 0

            Dim isSDKEnabled = schemeParams.ParamValueIsTrue("\CompilerValue\MiaSDK\enabled")
            If isSDKEnabled Then
                ' Basic mode reads the separate "SDKSettingsBASIC" group, so the same scheme can
                ' advertise a smaller feature set to expired or pre-license installations.
                Dim groupId = CStr(IIf(isInBasicMode, "SDKSettingsBASIC", "SDKSettings"))
                Dim groupSDKSettings = schemeParams.BaseParams.Params.Groups.Find(Function(x) x.GroupId = groupId)

                If groupSDKSettings IsNot Nothing Then
                    ' Only parameters that carry a BitPattern contribute. The patterns are added
                    ' rather than OR-ed, so the sum equals a bitwise union only while patterns do
                    ' not overlap: 0x10000 plus 0x20000 gives 0x30000.
                    For Each param In groupSDKSettings.Params.FindAll(Function(x) Not String.IsNullOrEmpty(x.BitPattern))
                        Dim fullParamName = param.ParamName

                        ' The demo-mode bit ignores the parameter's own value and depends only on
                        ' the caller's isInDemoMode flag. Every other pattern depends on whether
                        ' that parameter is set to true in the scheme.
                        If Common.StringsEqual(fullParamName, "\CompilerValue\MiaSDK\LIC_DEMO_MODE") Then
                            'consider enablde bit pattern only if app is running in demoo mode
                            If isInDemoMode Then
                                Dim bitPattern = param.BitPattern
                                ' Convert.ToUInt64 with base 16 parses the pattern as hexadecimal
                                ' and also accepts a leading "0x". A value that is not valid hex
                                ' throws here.
                                res += Convert.ToUInt64(bitPattern, 16)
                            End If
                        Else
                            Dim boolIsSDKFunctionalityEnabled = schemeParams.ParamValueIsTrue(fullParamName)
                            If boolIsSDKFunctionalityEnabled Then
                                Dim bitPattern = param.BitPattern
                                res += Convert.ToUInt64(bitPattern, 16)
                            End If
                        End If
                    Next

                    'MaxLines
                    Dim maxLinesStr = schemeParams.GetParamValue("\CompilerValue\MiaSDK\MaxLines")
                    Dim maxLines As Integer = 0
                    ' A missing or non-numeric MaxLines leaves 0, because TryParse writes 0 on
                    ' failure. A value of 4 adds 0x4 to the low byte.
                    Integer.TryParse(maxLinesStr, maxLines)
                    res += maxLines

                    'MaxProxies
                    Dim maxProxiesStr = schemeParams.GetParamValue("\CompilerValue\MiaSDK\MaxProxies")
                    Dim maxProxies As Integer = 0
                    Integer.TryParse(maxProxiesStr, maxProxies)
                    ' The shift puts the proxy count into bits 8 and up, and the hex string round
                    ' trip yields that same shifted value. With MaxProxies 2 and MaxLines 4 the
                    ' two add 0x204; together with patterns 0x30000 the total is 0x30204.
                    maxProxies = Convert.ToUInt64((maxProxies << 8).ToString("x16"), 16)
                    res += maxProxies
                End If
            End If

            ' Formatted as "0x" plus 16 zero-padded lowercase hex digits, so 0x30204 is returned
            ' as "0x0000000000030204".
            Return $"0x{res.ToString("x16")}"
        End Function

#Region " [BUILD XML] "

        ''' <summary>
        ''' Public overloads differ only in which payload they carry: SIP account plus license,
        ''' license alone, polling plus license, or autoconfig. Each passes Nothing for the other
        ''' payloads to the private builder. Only the autoconfig overload can set
        ''' autoConfigParamsAreXmlFormatted.
        ''' </summary>
        Public Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, sipAccount As HandlerRequest.c_SipAccount, license As Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Enums.LicenseLevelOfProduct, outputFormat As Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, sipAccount, license, Nothing, Nothing, False, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        Public Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, license As Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Enums.LicenseLevelOfProduct, outputFormat As Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, license, Nothing, Nothing, False, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        Public Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, polling As Response_Polling.Polling, license As Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Enums.LicenseLevelOfProduct, outputFormat As Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, license, Nothing, polling, False, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        Public Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, autoConfig As Response_Autoconfig.Autoconfig, autoConfigParamsAreXmlFormatted As Boolean, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Enums.LicenseLevelOfProduct, outputFormat As Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, Nothing, autoConfig, Nothing, autoConfigParamsAreXmlFormatted, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        ''' <summary>
        ''' Assembles the response. First the exceptions and the optional SIP account go into the
        ''' plain envelope. Then the license, polling and autoconfig payloads, plus an optional SQL
        ''' block taken from scheme parameters, are serialised, AES-encrypted with the internal SDK
        ''' key and embedded as a base64 string. Finally the envelope is rendered in the requested
        ''' output format.
        ''' </summary>
        Private Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, sipAccount As HandlerRequest.c_SipAccount, license As Response_Licensing.License, autoconfig As Response_Autoconfig.Autoconfig, polling As Response_Polling.Polling, autoConfigParamsAreXmlFormatted As Boolean, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Enums.LicenseLevelOfProduct, outputFormat As Enums.XmlOutputFormat) As Object
            '' AES ENCRYPTION

            If GLOBAL_LOG AndAlso requestData IsNot Nothing Then
                'LOG:
                Dim sb As New StringBuilder
                For Each p As PropertyInfo In GetType(IncomingParams.Licensing).GetProperties.ToList()
                    Dim value = p.GetValue(requestData)
                    If TypeOf value Is String AndAlso Not String.IsNullOrEmpty(value) Then
                        ' Only non-empty string properties are logged, and long values are cut: a
                        ' 450-character value is logged as its first 299 characters followed by
                        ' eight dots.
                        If value.Length > 300 Then
                            value = value.Substring(0, 299) & "........"
                        End If
                        sb.AppendFormat("{0}: {1}", p.Name, value)
                        sb.AppendLine()
                    End If
                Next
                Dim ex As New System.Exception(sb.ToString)
                HelpersAutoprov.Log.Global(ex, "BuildXML")
            End If

            ' Must run before the copy loop below, which reads ex.Message. Without it, codes added
            ' without a message would reach the client with empty text.
            Call SetExceptionsInfo(exceptions)

            ''===========================================================================================================================================================
            Dim exs As New List(Of ResponseXML.RootProvisioning.c_Provisioning.c_Exception)
            If exceptions IsNot Nothing Then
                For Each ex In exceptions
                    Dim responseCode As Integer = ex.Code
                    Dim responseMessage As String = ex.Message
                    Dim innerException As ResponseXML.RootProvisioning.c_Provisioning.c_Exception = Nothing

                    ' Only one nesting level is carried into the response. An inner exception's
                    ' own InnerException is dropped.
                    If ex.InnerException IsNot Nothing Then
                        innerException = New ResponseXML.RootProvisioning.c_Provisioning.c_Exception()
                        innerException.Code = ex.InnerException.Code
                        innerException.Message = ex.InnerException.Message
                    End If

                    exs.Add(New ResponseXML.RootProvisioning.c_Provisioning.c_Exception With {
                            .Code = responseCode,
                            .Message = responseMessage,
                            .InnerException = innerException
                        }
                    )
                Next
            End If
            ''===========================================================================================================================================================



            ''===========================================================================================================================================================
            Dim sipaccounts As List(Of ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount) = Nothing
            ' Every public property of the SIP account except UniqueIDOfAccount becomes a
            ' name/value Param. The unique id travels in its own field next to the fixed table
            ' name and column prefix.
            If sipAccount IsNot Nothing Then
                sipaccounts = New List(Of ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount)
                Dim lst = New List(Of ResponseXML.Param)
                With lst
                    For Each propInner In GetType(HandlerRequest.c_SipAccount).GetProperties().ToList()
                        If Not propInner.Name = "UniqueIDOfAccount" Then
                            .Add(New ResponseXML.Param() With {
                                .Name = propInner.Name,
                                .Value = propInner.GetValue(sipAccount)
                            })
                        End If
                    Next
                End With

                sipaccounts.Add(New ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount With {
                    .Table = "tblSettingsSIPAccountsValues",
                    .prefix = "attr_SIPAcc_",
                    .UniqueIDOfAccount = sipAccount.UniqueIDOfAccount,
                    .Params = lst
                })
            End If
            ''===========================================================================================================================================================


            ''===========================================================================================================================================================
            Dim localIP As String = ""
            ' LocalIP is the only request value copied into the license block, and it stays empty
            ' when no request data is available.
            If requestData IsNot Nothing Then
                localIP = requestData.LocalIP
            End If

            Dim encryptedProvisioningData As New ResponseXML.EncryptedProvisioningData

            ' The license block converts every Boolean to 1 or 0 and every date to text in
            ' "yyyy-MM-ddTHH-mm-ss" form, where T is copied literally and the time parts are
            ' joined by hyphens. Both cached license counts receive NumberOfLicenses.
            If license IsNot Nothing Then
                Dim hasThisInstallationBeenActivated As Integer = IIf(license.Registered, 1, 0)
                Dim licenseFormatted = New HandlerRequest.c_License With {
                    .SDKLicensedFunctionality = license.SDKLicensedFunctionality,
                    .CustomerNumber = license.CustomerNumber,
                    .LicenseKey = license.LicenseKey,
                    .IsCurrentlyInTrialMode = IIf(license.IsTrial, 1, 0),
                    .IsLicenseKeyActive = If(license.IsActive, 1, 0),
                    .CachedValueAvailableNumOfLicenses = license.NumberOfLicenses,
                    .CachedValueTotalNumOfLicensesAllowed = license.NumberOfLicenses,
                    .HasThisInstallationBeenActivated = hasThisInstallationBeenActivated,
                    .InvoiceNumber = license.InvoiceNumber,
                    .LicenseDate = Format(license.LicenseDate, "yyyy-MM-ddTHH-mm-ss"),
                    .ValidUntil = Format(license.ValidUntil, "yyyy-MM-ddTHH-mm-ss"),
                    .Registered = IIf(license.Registered, 1, 0),
                    .NumberOfLicenses = license.NumberOfLicenses,
                    .RegisteredPhones = license.RegisteredPhones,
                    .LocalIP = localIP,
                    .ActionLicenseCheckSuccess = IIf(license.ActionLicenseCheckSuccess, 1, 0),
                    .ActionRegistrationSuccess = IIf(license.ActionRegistrationSuccess, 1, 0),
                    .ActionUnregistrationSuccess = IIf(license.ActionUnregistrationSuccess, 1, 0)
                }

                ' Once a licensing-window entry exists for this scheme and machine, the window
                ' flag is also sent on later requests that do not force it. A forced request adds
                ' the entry only if none exists yet, which avoids duplicates. This block reads
                ' requestData.SchemeGUID, so a license payload needs request data.
                Dim lscPresent = Queries.check_show_licensing_window_HasEntry(requestData.SchemeGUID, requestData.MachineID)
                If forceShowLicensingWindow And Not lscPresent Then
                    Queries.check_show_licensing_window_AddEntry(requestData.SchemeGUID, requestData.MachineID)
                End If
                forceShowLicensingWindow = forceShowLicensingWindow Or lscPresent
                If forceShowLicensingWindow Then
                    licenseFormatted.ShowLicensingWindow = "1:"
                End If

                ' The product level is sent as the enum member name, e.g. "calranex_full", and
                ' only when CheckLicense has determined one. Other paths leave it NotSet, so the
                ' field stays out of the output.
                If Not licenseLevelOfProduct = Enums.LicenseLevelOfProduct.NotSet Then
                    licenseFormatted.LicenseLevelOfProduct = [Enum].GetName(GetType(Enums.LicenseLevelOfProduct), licenseLevelOfProduct)
                End If

                ' Reflection turns every c_License property into a Param, converting each value to
                ' String first. Properties whose string is null or empty are left out, while
                ' numeric zeros become "0" and are kept.
                Dim lst = New List(Of ResponseXML.Param)
                With lst
                    For Each prop In GetType(HandlerRequest.c_License).GetProperties().ToList()
                        Dim val As String = prop.GetValue(licenseFormatted)
                        If Not String.IsNullOrEmpty(val) Then
                            .Add(New ResponseXML.Param() With {
                                .Name = prop.Name,
                                .Value = prop.GetValue(licenseFormatted)
                            })
                        End If
                    Next
                End With

                Dim lic As New ResponseXML.EncryptedProvisioningData.c_License With {
                    .Params = lst
                }

                encryptedProvisioningData.License = lic
            End If
            ''===========================================================================================================================================================


            ''===========================================================================================================================================================
            If polling IsNot Nothing Then
                ' Polling data is flattened the same way as the license: one Param per property
                ' with a non-empty string value.
                Dim lst = New List(Of ResponseXML.Param)
                With lst
                    For Each prop In GetType(Response_Polling.Polling).GetProperties().ToList()
                        Dim val As String = prop.GetValue(polling)
                        If Not String.IsNullOrEmpty(val) Then
                            .Add(New ResponseXML.Param() With {
                                .Name = prop.Name,
                                .Value = prop.GetValue(polling)
                            })
                        End If
                    Next
                End With

                Dim pol As New ResponseXML.EncryptedProvisioningData.c_Polling With {
                    .Params = lst
                }

                encryptedProvisioningData.Polling = pol
            End If
            ''===========================================================================================================================================================


            ''===========================================================================================================================================================
            If autoconfig IsNot Nothing Then
                ' Autoconfig parameters are copied one to one by name and value, with no
                ' filtering.
                Dim lst = New List(Of ResponseXML.Param)
                For Each paramInner In autoconfig.Params
                    lst.Add(New ResponseXML.Param With {
                        .Name = paramInner.Name,
                        .Value = paramInner.Value
                    })
                Next

                Dim auto = New ResponseXML.EncryptedProvisioningData.c_Autoconfig With {
                    .Params = lst
                }

                encryptedProvisioningData.Autoconfig = auto
            End If
            ''===========================================================================================================================================================

            ''===========================================================================================================================================================

            Dim appendSqlQueries As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
            ' innerXml and appendSqlQueries collect the optional SQL element taken from the scheme
            ' templates below. sdkExtendedParams becomes the encrypted payload embedded in the
            ' envelope, or returned alone for EncryptedString output.
            Dim innerXml As String = String.Empty
            Dim sdkExtendedParams As String = String.Empty

            ' In pre-formatted mode, only the first autoconfig parameter's value is encrypted, as
            ' the whole payload; the license, polling and SQL steps are skipped. This branch reads
            ' encryptedProvisioningData.Autoconfig, so it requires an autoconfig argument. With
            ' zero params the payload stays empty.
            If autoConfigParamsAreXmlFormatted Then
                'params transmitted in license results directly from xml, no typical provisioning data processing is required.
                If encryptedProvisioningData.Autoconfig.Params.Count > 0 Then
                    'data for sql queries are transmitted as xml container elements in encryptedProvisioningData.Params
                    sdkExtendedParams = AESCrypto.Encryption.String2String(encryptedProvisioningData.Autoconfig.Params(0).Value, Cloud.AES_Encryption_SDK_INTERN_KEY)
                End If
            Else
                'get the modifications for the SDKSettings group from xml
                If requestData IsNot Nothing AndAlso license IsNot Nothing Then
                    ' The SQL template is chosen from the license state. An inactive license, or
                    ' one past a real ValidUntil, takes ParamsForEndedTrialLicenses. A license
                    ' that is still active and a trial takes ParamsForRealTrialLicenses. Any other
                    ' license takes ParamsForRealLicenses.
                    Dim schemeParams = libParams.GetParams(requestData.SchemeGUID, "")
                    Dim groupSDKSettings = schemeParams.BaseParams.Params.Groups.Find(Function(x) x.GroupId = "SDKSettings")

                    Dim actionRegistrationOrUnregistrationWasAFull As Boolean = False
                    Dim actionRegistrationOrUnregistrationWasATrial As Boolean = False

                    ' The order of tests matters: an expired trial must hit the ended-trial branch
                    ' before the IsTrial test, otherwise it would receive the live-trial template.
                    If Not license.IsActive Then
                        'ENDED TRIAL because version register_response from model.lib does not return SDKLicensedFunctionality
                        actionRegistrationOrUnregistrationWasATrial = True

                    ElseIf license.ValidUntil.Year > 1899 And license.ValidUntil < Now Then
                        'ENDED TRIAL because version register_response from model.lib does not return SDKLicensedFunctionality 
                        actionRegistrationOrUnregistrationWasATrial = True

                    ElseIf license.IsTrial Then
                        actionRegistrationOrUnregistrationWasAFull = True
                    End If

                    Dim sdkParams = String.Empty
                    If actionRegistrationOrUnregistrationWasATrial Then
                        sdkParams = schemeParams.GetParamValue("\CompilerValue\MiaSDK\ParamsForEndedTrialLicenses")
                    ElseIf actionRegistrationOrUnregistrationWasAFull Then
                        sdkParams = schemeParams.GetParamValue("\CompilerValue\MiaSDK\ParamsForRealTrialLicenses")
                    Else
                        sdkParams = schemeParams.GetParamValue("\CompilerValue\MiaSDK\ParamsForRealLicenses")
                    End If

                    If Not String.IsNullOrEmpty(sdkParams) Then
                        ' In the stored template "::" stands for a line break, and %%TimeStamp%%
                        ' becomes the current local time as 14 digits (yyyyMMddHHmmss), so every
                        ' generated query carries the moment of the response.
                        sdkParams = Replace(sdkParams, "::", Environment.NewLine)

                        'prepare extended param values
                        sdkParams = Replace(sdkParams, "%%TimeStamp%%", Format(Now, "yyyyMMddHHmmss"))

                        ' The template is parsed by loading it as the inner XML of a fresh "root"
                        ' document. ChildNodes(1), like FirstChild.NextSibling below, addresses
                        ' the document's second top-level node, which the code treats as the root
                        ' element. Malformed template XML throws here.
                        Dim docSql = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("root")
                        docSql.ChildNodes(1).InnerXml = sdkParams

                        ' Only the first element inside the template is used. Its inner XML and
                        ' all its attributes are kept, to be rebuilt later as an "SQL" element in
                        ' the encrypted document.
                        If docSql.FirstChild.NextSibling.FirstChild IsNot Nothing Then
                            Dim nodeSqlOutput = docSql.FirstChild.NextSibling.FirstChild
                            innerXml = nodeSqlOutput.InnerXml

                            For Each attrInner As System.Xml.XmlAttribute In nodeSqlOutput.Attributes
                                appendSqlQueries.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute(attrInner.Name, attrInner.Value))
                            Next
                        End If
                    End If
                End If

                ' The payload object is serialised under a "root" element. The SQL element is then
                ' appended under the second top-level node, the same position used for the
                ' template document.
                Dim docEncryptedProvisioningData As System.Xml.XmlDocument = HelpersObnorelPublic.Data.GenericToXML(encryptedProvisioningData, "root")

                'ATTACH APPEND QUERIES
                If Not String.IsNullOrEmpty(innerXml) Then
                    Call HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(docEncryptedProvisioningData, docEncryptedProvisioningData.ChildNodes(1), "SQL", appendSqlQueries, innerXml)
                End If

                'LOG:
                If GLOBAL_LOG Then
                    Dim sbDebug = New StringBuilder()
                    sbDebug.AppendLine($"Is SIPACCOUNT: {sipAccount IsNot Nothing}")
                    sbDebug.AppendLine($"Is LICENSE: {license IsNot Nothing}")
                    sbDebug.AppendLine($"Is AUTOCONFIG: {autoconfig IsNot Nothing}")
                    sbDebug.AppendLine($"Is POLLIGN: {polling IsNot Nothing}")
                    sbDebug.AppendLine(HelpersObnorelPublic.XML.Converts.IndentXML(docEncryptedProvisioningData))
                    HelpersAutoprov.Log.Global(New System.Exception(sbDebug.ToString),
                        "Global_BeginRequest")
                End If

                ' encrypt data
                Dim responseRawData As Byte() = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(docEncryptedProvisioningData)
                ' The complete payload XML is encrypted with the internal SDK key and
                ' base64-encoded. The client must decrypt with the same key, the same one DoTask
                ' uses to decode non-MIA requests.
                sdkExtendedParams = AESCrypto.Encryption.Bytes2String(responseRawData, Cloud.AES_Encryption_SDK_INTERN_KEY)
            End If
            ''===========================================================================================================================================================

            ''===========================================================================================================================================================
            Dim responseToService As New ResponseXML.RootProvisioning With {
                .Provisioning = New ResponseXML.RootProvisioning.c_Provisioning With {
                    .Exceptions = exs,
                    .SipSccounts = sipaccounts,
                    .EncryptedProvisioningData = sdkExtendedParams
                }
            }

            ' The outer envelope stays unencrypted: exceptions and SIP accounts are readable
            ' directly, and only EncryptedProvisioningData holds the ciphertext.
            Dim responseDoc As System.Xml.XmlDocument = HelpersObnorelPublic.Data.GenericToXML(responseToService, "root")
            ''===========================================================================================================================================================
            Dim exceptionsMsg As String = String.Empty
            If GLOBAL_LOG Then
                'LOG:
                Dim sb As New Text.StringBuilder
                sb.AppendLine($"Exceptions: {IIf(String.IsNullOrEmpty(exceptionsMsg), "NO EXCEPTIONS HERE", exceptionsMsg)}")
                sb.AppendLine(HelpersObnorelPublic.XML.Converts.IndentXML(responseDoc))
                HelpersAutoprov.Log.Global(New System.Exception(sb.ToString),
                    "Global_BeginRequest")
            End If

            Dim response As Object = Nothing
            ' Output formats: Bytes gives the serialised document bytes, Base64 gives the XML
            ' string base64-encoded, XMLDocument gives the object itself, XMLString gives the raw
            ' text, and EncryptedString gives only the encrypted payload without the envelope. Any
            ' other value returns Nothing.
            If outputFormat = Enums.XmlOutputFormat.Bytes Then
                response = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(responseDoc)
            ElseIf outputFormat = Enums.XmlOutputFormat.Base64 Then
                response = HelpersObnorelPublic.XML.Converts.XmlDocToString(responseDoc)
                response = Common.Base64Encode(response, Common.Base64Coding.Base64)
            ElseIf outputFormat = Enums.XmlOutputFormat.XMLDocument Then
                response = responseDoc
            ElseIf outputFormat = Enums.XmlOutputFormat.XMLString Then
                response = HelpersObnorelPublic.XML.Converts.XmlDocToString(responseDoc)
            ElseIf outputFormat = Enums.XmlOutputFormat.EncryptedString Then
                response = sdkExtendedParams
            End If

            Return response
        End Function

#End Region

    End Class

#End Region

#Region " [SERVICES] "

    ''' <summary>
    ''' HTTP entry point for licensing requests. DoTask decodes and validates the query string,
    ''' resolves the scheme profile, and sends the request to the startup, register, unregister or
    ''' check handler. It always finishes by writing one XML response through Response_XML, even
    ''' when validation fails early.
    ''' </summary>
    Public Class Services


        ''' <summary>Executed on MIA request (header is NOT provided).</summary>
        ''' <param name="xLicense">Object containing data of the license and the encdec key for the specific licensing server.</param>
        Public Shared Sub DoTask(xLicense As ServerLicense.Lic, GLOBAL_LOG As Boolean)
            Dim exceptions As New List(Of [Exception])
            Dim profile As v2.Structures.AutoprovProfile = Nothing

            ' The raw query is split on "&" into a Request. "requ" selects the operation and
            ' "Data" holds the encrypted, base64-encoded payload.
            Dim request = HelpersObnorelPublic.Data.QueryStringToObject(Of Request)(HttpContext.Current.Request.Url.Query, "&")
            Dim requestType As Enums.RequestType = Enums.RequestType.NotSet
            ' Enum.TryParse also accepts numeric strings, so "requ=999" parses successfully. The
            ' IsDefined test then resets such out-of-range numbers to NotSet, which leads to the
            ' Unknown_request_type response.
            If [Enum].TryParse(CStr(request.requ), False, requestType) Then
                If Not [Enum].IsDefined(GetType(Enums.RequestType), requestType) Then requestType = Enums.RequestType.NotSet
            End If

            '' PARSE QUERY STRING DATA VARIABLE
            Dim data As String = request.Data
            ' Base64 payloads contain "+" characters, which can arrive as spaces after
            ' query-string decoding. Putting them back is required, or the decryption below
            ' receives invalid base64.
            data = Replace(data, " ", "+")

            Dim requestData As New IncomingParams.Licensing
            '' End PARSE QUERY STRING DATA VARIABLE
            '<000> <NOT SET REQUEST / NO VALUE PROVIDED>
            If requestType = Enums.RequestType.NotSet Then
                ' Unknown requests are answered at once with a fresh empty Licensing, so nothing
                ' from the undecoded request is logged or echoed.
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Unknown_request_type
                })

                Call Response_XML(GLOBAL_LOG, exceptions, requestType, New IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                Exit Sub
            Else
                '' DECRYPT QUERY STRING DATA VARIABLE
                If requestType = Enums.RequestType.CheckLicense_MIAPhone Then
                    ' note that for this requesttype it is not possible to check ip restrictions as it comes from the MIA module so no parentWindow parameter is passed!!!
                    If String.IsNullOrEmpty(request.SchemeGUID) Then
                        ' CheckLicense_MIAPhone is the only type that sends SchemeGUID in clear in
                        ' the query, because the scheme's profile supplies the key needed to
                        ' decrypt Data.
                        Dim e As New [Exception]() With {.Code = [Exception].ExceptionCode.NotSet, .Message = "SchemeGUID is empty"}
                        exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Empty_scheme_guid, .InnerException = e})
                        Call Response_XML(GLOBAL_LOG, exceptions, requestType, New IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                        Exit Sub
                    End If

                    ' The profile must be valid before the salt is read from it. Any scheme error
                    ' returns the collected exceptions without touching the payload.
                    profile = Cloud.Tools.GetProfile(request.SchemeGUID, exceptions)
                    If exceptions.Count > 0 Then
                        Call Response_XML(GLOBAL_LOG, exceptions, requestType, New IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                        Exit Sub
                    End If

                    'FORM: /autoprov/v2/language/form_licensing.aspx
                    Dim saltParam = profile.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt")
                    Dim paramSalt = String.Empty
                    If saltParam IsNot Nothing Then paramSalt = saltParam.Value

                    ' A missing or empty ParamSalt parameter means the payload cannot be
                    ' decrypted, so the request ends with param_salt_is_empty_for_profile and the
                    ' scheme id in the inner message.
                    If String.IsNullOrEmpty(paramSalt) Then
                        Dim e As New [Exception]() With {.Code = [Exception].ExceptionCode.NotSet, .Message = $"ParamSalt is empty for SchemeGUID: ""{request.SchemeGUID}"""}
                        exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.param_salt_is_empty_for_profile, .InnerException = e})
                        Response_XML(GLOBAL_LOG, exceptions, requestType, New IncomingParams.Licensing, Nothing, False, Enums.LicenseLevelOfProduct.NotSet)
                        Exit Sub
                    End If

                    ' MIA payloads are decrypted with the scheme's own salt as the AES key. The
                    ' decrypted text is a ";"-separated list of name=value pairs. Unlike the other
                    ' branch, the required-field checks are not applied to this data.
                    data = Cloud.AESCrypto.Decryption.String2String(data, paramSalt)

                    requestData = HelpersObnorelPublic.Data.QueryStringToObject(Of IncomingParams.Licensing)(data, ";")
                    Call Cloud.Tools.ParseRequestData(requestData)
                Else
                    'FORM: /autoprov/v2017/language/form_licensing2017.aspx
                    data = Cloud.AESCrypto.Decryption.String2String(data, Cloud.AES_Encryption_SDK_INTERN_KEY)

                    '' Return Query Params as Type T
                    requestData = HelpersObnorelPublic.Data.QueryStringToObject(Of IncomingParams.Licensing)(data, ";")
                    Call Cloud.Tools.ParseRequestData(requestData)

                    ' All required-field checks run before returning, so the client gets every
                    ' missing field at once. SchemeGUID, MachineID, a non-zero PartnerID and a
                    ' non-zero LCID are required; register, unregister and check requests also
                    ' need LicenseKey and CustomerNumber.
                    If String.IsNullOrEmpty(requestData.SchemeGUID) Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Empty_scheme_guid})
                    If String.IsNullOrEmpty(requestData.MachineID) Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Empty_machine_ID})
                    If requestData.PartnerID = 0 Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.PID_is_null})
                    If requestData.LCID = 0 Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.LCID_is_null})
                    If requestType = Enums.RequestType.RegisterPhone Or requestType = Enums.RequestType.UnregisterPhone Or requestType = Enums.RequestType.CheckLicense Then
                        If requestData.LicenseKey = "" Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.License_key_is_null})
                        If requestData.CustomerNumber = "" Then exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.Customer_number_is_null})
                    End If
                    If exceptions.Count > 0 Then
                        Call Response_XML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, False, Enums.LicenseLevelOfProduct.NotSet)
                        Exit Sub
                    End If

                    profile = Cloud.Tools.GetProfile(requestData.SchemeGUID, exceptions)
                    If exceptions.Count > 0 Then
                        ' After a scheme error the response carries an empty Licensing, just as
                        ' for the other early exits, rather than the decoded request data.
                        Call Response_XML(GLOBAL_LOG, exceptions, requestType, New IncomingParams.Licensing, Nothing, False, Enums.LicenseLevelOfProduct.NotSet)
                        Exit Sub
                    End If
                End If
            End If

            ' Logging is forced on for schemes that IsCalranexMIAuCSTA recognises, whatever the
            ' caller's flag. globalLog2 also controls the logging inside the final BuildXML call.
            Dim globalLog2 = GLOBAL_LOG
            Dim calranex As New v3.Calranex()
            If Not String.IsNullOrEmpty(requestData.SchemeGUID) Then
                If calranex.IsCalranexMIAuCSTA(requestData.SchemeGUID) Then globalLog2 = True
            End If

            Call Cloud.Tools.WriteLogs(globalLog2, requestData)

            ' This default response is what gets serialised if the selected handler does not
            ' replace it, for example when PhoneStartup fails.
            Dim response_license = Cloud.Tools.InitResponseLicense(requestData)

            Dim forceShowLicensingWindow As Boolean = False
            Dim licenseLevelOfProduct As New Enums.LicenseLevelOfProduct

            Select Case requestType

                Case Enums.RequestType.NotSet
                    exceptions.Add(New [Exception] With {
                        .Code = [Exception].ExceptionCode.Unknown_request_type
                    })

                ' Trial length is the larger of the scheme's trialDays and the server license's
                ' TrialDays: 30 and 14 give 30. If reading the profile's value throws, the empty
                ' Catch keeps the server value.
                Case Enums.RequestType.PhoneStartup
                    Dim xLic As ServerLicense.Lic = CType(HttpContext.Current.Application("AppVarName_License"), ServerLicense.Lic)
                    Dim trialDays As Integer = xLic.Licensing.TrialDays
                    Try
                        trialDays = Math.Max(profile.Scheme.trialDays, xLic.Licensing.TrialDays)
                    Catch
                    End Try
                    Dim srvException As System.Exception = Nothing
                    ' Errors from the license lookup come back through srvException instead of
                    ' being thrown. Its message is forwarded to the client as External_exception,
                    ' and the default response is kept.
                    Dim licenseCodeList = Queries.PhoneLicensing.GetPhoneLicenses(trialDays, xLic.customerGUID, requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, srvException)
                    If srvException IsNot Nothing Then
                        exceptions.Add(New [Exception] With {.Code = [Exception].ExceptionCode.External_exception, .Message = srvException.Message})
                    Else
                        response_license = SetPhoneLicense(requestData, licenseCodeList, profile.AprParams)
                    End If

                Case Enums.RequestType.RegisterPhone
                    response_license = RegisterPhone(requestData, False, profile.AprParams, exceptions)

                Case Enums.RequestType.UnregisterPhone
                    response_license = UnregisterPhone(requestData, False, profile.AprParams, exceptions)

                Case Enums.RequestType.CheckLicense, Enums.RequestType.CheckLicense_MIAPhone
                    'CheckLicense is called AFTER every action taken against the dialer phone (ex. registration).
                    response_license = CheckLicense(requestData, profile, forceShowLicensingWindow, licenseLevelOfProduct, exceptions)

                    ' Add/Update request in "Polling registry" db table
                    AutoprovLibs.v2017.Queries.addPollRequest(requestData.MachineID, CInt(requestData.LCID), requestData.SchemeGUID, "", False)
            End Select

            ' Every path that gets past validation ends here. forceShowLicensingWindow and
            ' licenseLevelOfProduct keep their defaults (False, NotSet) unless CheckLicense set
            ' them ByRef.
            Call Response_XML(globalLog2, exceptions, requestType, requestData, response_license, forceShowLicensingWindow, licenseLevelOfProduct)
        End Sub

        ''' <summary>
        ''' Renders the response as UTF-8 XML bytes and writes them to the current HTTP response as
        ''' "data.xml". All DoTask exits go through this method.
        ''' </summary>
        Private Shared Sub Response_XML(GLOBAL_LOG As Boolean, exceptions As List(Of [Exception]), requestType As Enums.RequestType, requestData As IncomingParams.Licensing, license As Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Enums.LicenseLevelOfProduct)

            Dim docBytes = CType(Cloud.Tools.BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, license, forceShowLicensingWindow, licenseLevelOfProduct, Enums.XmlOutputFormat.Bytes), Byte())
            HTTP.ResponseBYTE(docBytes, "data.xml", HTTP.ResponseType.XML, Encoding.UTF8)

        End Sub


        ''' <summary>Sets the license depending on the device id (MIA phone pre-license). Always returns corret results.</summary>
        Private Shared Function SetPhoneLicense(requestData As IncomingParams.Licensing, phoneLicenses As List(Of Structures.LicenseCode), params As List(Of HelpersAutoprov.PhoneParams.AprParam)) As Response_Licensing.License
            ' Chooses between the phone's full license and its pre-license, fills the response
            ' from the chosen one, computes the SDK mask, and merges profile parameters, skip-list
            ' rules and license-code parameters into a name-sorted Params list. With no license
            ' codes, the untouched default response is returned.
            Dim response_license = Cloud.Tools.InitResponseLicense(requestData)

            'var "success" is only for keeping the code clean
            Dim response_success As Boolean = False

            Dim response_licensecodeparam As New List(Of Structures.LicenseCodeParam)
            If phoneLicenses IsNot Nothing AndAlso phoneLicenses.Count > 0 Then

                'Formated licence informations always assigned by "ID=Value" where value in my case can be 0 or 1 (1 for registered, 0 for unregistered)
                Dim check_PhoneMachineID_Licensed_AND_IsActive As Boolean = False
                Dim check_PhoneMachineID_PreLicensed_AND_IsActive As Boolean = False

                ' Evaluate that one if pre-license and license in licence list
                Dim license_kt As Structures.LicenseCode = phoneLicenses.Find(Function(x) x.IsTestKey = False)
                ' The first non-test code counts as the full license and the first test code as
                ' the pre-license. Any further codes of either kind are ignored.
                Dim prelicense_kt As Structures.LicenseCode = phoneLicenses.Find(Function(x) x.IsTestKey = True)

                ' REGISTERED PHONE WITH LICENSE KEY (NOT TEST)
                Dim check_PhoneMachineID_Licensed_and_IsActive_result As Boolean = (license_kt IsNot Nothing AndAlso license_kt.IsActive AndAlso license_kt.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = 0) IsNot Nothing)
                ' Selection priority: an active full license with a registered phone, then an
                ' active pre-license with a registered phone, then an active full license with an
                ' unregistered phone, then an active pre-license with one, and finally any full
                ' license, else any pre-license. Phone states are checked over all phone ids of
                ' the code, not only this machine's.
                If check_PhoneMachineID_Licensed_and_IsActive_result Then
                    check_PhoneMachineID_Licensed_AND_IsActive = True
                Else
                    ' REGISTERED PHONE WITH PRELICENSE KEY (MIA KEY)
                    Dim check_PhoneMachineID_PreLicensed_AND_IsActive_result As Boolean = (prelicense_kt IsNot Nothing AndAlso prelicense_kt.IsActive AndAlso prelicense_kt.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = 0) IsNot Nothing)
                    If check_PhoneMachineID_PreLicensed_AND_IsActive_result Then
                        check_PhoneMachineID_PreLicensed_AND_IsActive = True
                    End If
                End If

                If Not check_PhoneMachineID_Licensed_AND_IsActive And Not check_PhoneMachineID_PreLicensed_AND_IsActive Then
                    ' UNREGISTERED PHONE WITH LICENSE KEY (NOT TEST)
                    Dim check_PhoneMachineID_Licensed_Unregistered_result As Boolean = (license_kt IsNot Nothing AndAlso license_kt.IsActive AndAlso license_kt.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Unregistered) IsNot Nothing)
                    If check_PhoneMachineID_Licensed_Unregistered_result Then
                        check_PhoneMachineID_Licensed_AND_IsActive = True
                    Else
                        ' UNREGISTERED PHONE WITH PRELICENSE KEY (MIA KEY)
                        Dim check_PhoneMachineID_PreLicenced_AND_IsActive_result As Boolean = (prelicense_kt IsNot Nothing AndAlso prelicense_kt.IsActive AndAlso prelicense_kt.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Unregistered) IsNot Nothing)
                        If check_PhoneMachineID_PreLicenced_AND_IsActive_result Then
                            check_PhoneMachineID_PreLicensed_AND_IsActive = True
                        End If
                    End If
                End If

                ' UNREGISTERED PHONE WITH NO LICENSE (MIA PHONE DONGLE)
                If Not check_PhoneMachineID_Licensed_AND_IsActive And Not check_PhoneMachineID_PreLicensed_AND_IsActive Then
                    ' Fallback for codes where no priority case matched: the full license is still
                    ' preferred over the pre-license even when inactive, so a phone with any
                    ' license code always receives license data.
                    If license_kt IsNot Nothing Then
                        check_PhoneMachineID_Licensed_AND_IsActive = True
                    ElseIf prelicense_kt IsNot Nothing Then
                        check_PhoneMachineID_PreLicensed_AND_IsActive = True
                    End If
                End If

                ' LICENSED
                If check_PhoneMachineID_Licensed_AND_IsActive Then
                    ' Registered reads the status of this machine's own entry in the chosen code,
                    ' where status 0 means registered. In this branch the expiry fields keep the
                    ' defaults from InitResponseLicense.
                    With response_license
                        .BrandID = license_kt.BrandID
                        .CustomerNumber = license_kt.CustomerNumber
                        .IsTrial = license_kt.IsTestKey
                        .IsActive = license_kt.IsActive
                        .InvoiceNumber = license_kt.InvoiceNumber
                        .LicenseDate = license_kt.LicenseDate
                        .ValidUntil = license_kt.ValidUntil
                        .LicenseKey = license_kt.LicenseKey
                        .RegisteredPhones = license_kt.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = 0).Count
                        .NumberOfLicenses = license_kt.LicenseCounter
                        .TrialRequestedOn = #12/31/1899#
                        .Registered = (license_kt.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).PhoneStatus = 0)
                        .Deleted = license_kt.Deleted
                    End With
                    response_success = True
                    response_licensecodeparam = license_kt.LicenseCodeParams

                    ' pre-license
                ElseIf check_PhoneMachineID_PreLicensed_AND_IsActive Then
                    ' A pre-license always counts as one license, and its request date becomes
                    ' TrialRequestedOn. Only this branch recomputes the expiry fields.
                    With response_license
                        .BrandID = prelicense_kt.BrandID
                        .CustomerNumber = prelicense_kt.CustomerNumber
                        .IsTrial = prelicense_kt.IsTestKey
                        .IsActive = prelicense_kt.IsActive
                        .InvoiceNumber = prelicense_kt.InvoiceNumber
                        .LicenseDate = prelicense_kt.LicenseDate
                        .ValidUntil = prelicense_kt.ValidUntil
                        .LicenseKey = prelicense_kt.LicenseKey
                        .RegisteredPhones = prelicense_kt.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = 0).Count
                        .NumberOfLicenses = 1
                        .TrialRequestedOn = prelicense_kt.RequestedOn
                        .Registered = (prelicense_kt.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).PhoneStatus = 0)
                        .Deleted = prelicense_kt.Deleted
                    End With
                    Call Cloud.Tools.SetExpiryDays(response_license)
                    response_success = True
                    response_licensecodeparam = prelicense_kt.LicenseCodeParams
                End If

                ' A license counts as expired when it is inactive, deleted, or has passed a real
                ' ValidUntil. That flag selects the basic settings group, while demo mode is
                ' always on for phone startup. An inactive pre-license therefore gets the demo bit
                ' plus the BASIC feature set.
                Dim licenseExpired As Boolean = (Not response_license.IsActive Or response_license.Deleted Or (response_license.ValidUntil.Year > 1899 And response_license.ValidUntil < Now))
                response_license.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response_license.SchemeGUID, True, licenseExpired)

                ' Prepare the output
                If response_success Then
                    'Params listed in \skiplist
                    Dim skipListParams As New List(Of Response_Licensing.License.Param)

                    ' "\skiplist" holds "::"-separated name=value pairs. "p1=v1::p2" yields only
                    ' p1 with skip value "v1", since entries without "=" are dropped. "a=b=c"
                    ' keeps "b" as the value, because only the first two split parts are read.
                    Dim item As HelpersAutoprov.PhoneParams.AprParam = params.Find(Function(x) Common.StringsEqual(x.Name, "\skiplist"))

                    'We will skip setting params which are located in \skiplist
                    If item IsNot Nothing Then
                        Dim arrParams = Split(Trim(item.Value), "::", , CompareMethod.Binary)
                        For i As Integer = 0 To arrParams.Length - 1
                            Dim arrOneParamValuePair = Split(arrParams(i), "=", , CompareMethod.Binary)
                            If arrOneParamValuePair.Length > 1 Then
                                skipListParams.Add(New Response_Licensing.License.Param With {
                                                .Name = arrOneParamValuePair(0),
                                                .Value = arrOneParamValuePair(1)
                                            })
                            End If
                        Next
                    End If

                    ' Every profile parameter except the skip list itself is output. Its Skip
                    ' value comes from a case-sensitive exact name match in the skip list, and is
                    ' empty when the name is not listed.
                    For Each param As HelpersAutoprov.PhoneParams.AprParam In params.FindAll(Function(x) Not Common.StringsEqual(x.Name, "\skiplist"))
                        Dim skipp = ""
                        Dim sRegParam = skipListParams.Find(Function(ia) Object.Equals(ia.Name, param.Name))
                        If sRegParam IsNot Nothing Then skipp = sRegParam.Value

                        response_license.Params.Add(New Response_Licensing.License.Param With {
                                .Name = param.Name,
                                .Value = param.Value,
                                .Skip = skipp
                            })
                    Next

                    ' License-code parameters take precedence: they overwrite a profile parameter
                    ' of the same name, or are added, and always carry Skip "ALWAYS". The name
                    ' match here goes through StringsEqual, not the exact comparison used for the
                    ' skip list.
                    If response_licensecodeparam IsNot Nothing Then
                        For Each rclp In response_licensecodeparam
                            Dim prs = response_license.Params.Find(Function(ia) Common.StringsEqual(ia.Name, rclp.Name))
                            If prs Is Nothing Then
                                response_license.Params.Add(New Response_Licensing.License.Param With {
                                        .Name = rclp.Name,
                                        .Value = rclp.Value,
                                        .Skip = "ALWAYS"
                                    })
                            Else
                                prs.Value = rclp.Value
                                prs.Skip = "ALWAYS"
                            End If
                        Next
                    End If

                    ' Sorting by name gives the client a stable parameter order whatever the order
                    ' of the sources. The comparison is String.CompareTo, which is
                    ' culture-sensitive.
                    response_license.Params.Sort(Function(x, y) x.Name.CompareTo(y.Name))
                End If
            End If

            Return response_license
        End Function


        ''' <summary>Registers the phone on license. If something goes wrong a general purpose exception is raised.</summary>
        Private Shared Function RegisterPhone(requestData As IncomingParams.Licensing, isInBasicMode As Boolean, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of [Exception])) As Response_Licensing.License
            ' The license is looked up by scheme, machine, previous machine, brand and key. The
            ' guards after it run in a fixed order (not found, wrong customer, inactive, expired),
            ' and each returns with the demo-mode SDK mask and one exception.
            Dim license = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)
            Dim response = Cloud.Tools.InitResponseLicense(requestData)
            With response
                .CustomerNumber = license.CustomerNumber
                .LicenseKey = license.LicenseKey
                .IsTrial = license.IsTestKey
                .IsActive = license.IsActive
                .InvoiceNumber = license.InvoiceNumber
                ' An unset DateTime, which is what the time-only literal #12:00:00 AM# evaluates
                ' to, becomes the year-1899 sentinel so that the later Year > 1899 checks treat it
                ' as "no date". For a trial key, TrialRequestedOn is the license date.
                .LicenseDate = IIf(license.LicenseDate = #12:00:00 AM#, #12/31/1899#, license.LicenseDate)
                .ValidUntil = IIf(license.ValidUntil = #12:00:00 AM#, #12/31/1899#, license.ValidUntil)
                .TrialRequestedOn = IIf(license.IsTestKey, license.LicenseDate, #12/31/1899#)
            End With
            Call Cloud.Tools.SetExpiryDays(response)

            ' An empty license key from the lookup means no matching license exists.
            If license.LicenseKey = "" Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.License_not_found
                })
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)
                Return response
            End If

            If Not license.CustomerNumber = requestData.CustomerNumber Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Customer_number_does_not_match
                })
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)
                Return response
            End If

            If Not license.IsActive Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.license_not_active
                })
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)
                Return response
            End If

            ' The comparison uses the date part only, so a license stays usable through the whole
            ' of its last day.
            If license.ValidUntil.Year > 1899 AndAlso license.ValidUntil.Date < Today Then
                exceptions.Add(New [Exception]() With {
                    .Code = [Exception].ExceptionCode.license_exipred
                })
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)
                Return response
            End If

            '###################################

            response.NumberOfLicenses = license.LicenseCounter
            ' Only entries with PhoneStatus 0 count as registered. lc is used both for the
            ' capacity check and for the count reported back.
            Dim lc As List(Of Structures.LicenseCodePhoneId) = license.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = 0)

            'Phone is  already registered
            If license.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = 0) IsNot Nothing Then
                'setup variables
                response.RegisteredPhones = lc.Count
                ' Registering an already registered phone is idempotent: it reports success with
                ' the current count and the non-demo mask, without writing to the database.
                response.Registered = True
                response.ActionRegistrationSuccess = True
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, False, isInBasicMode)

                'just output what is already done
                Return response
            End If

            '###################################

            'phone is not registered yet, try to register
            If lc.Count >= license.LicenseCounter Then
                ' Capacity is full when the registered count reaches LicenseCounter. With a
                ' counter of 3 and 3 registered phones, the request is refused and the count stays
                ' 3.
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Max_number_of_licenses_reached
                })
                response.RegisteredPhones = lc.Count
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)
                Return response
            End If

            Dim licenseCodePhoneID_GUID = ""
            ' An existing entry for this machine, for example one previously unregistered, is
            ' reused by its GUID. An empty GUID tells the query to create a new entry.
            Dim licenseCodePhoneID = license.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID)
            If licenseCodePhoneID IsNot Nothing Then licenseCodePhoneID_GUID = licenseCodePhoneID.GUID

            If Queries.PhoneLicensing.RegisterPhone(licenseCodePhoneID_GUID, requestData.LicenseKey, requestData.MachineID, True) Then
                ' After a successful write the reported count is the previous count plus this
                ' phone, and the mask drops demo mode. A failed write keeps Registered False and
                ' reports Could_not_save_registration_in_db.
                response.RegisteredPhones = lc.Count + 1
                response.Registered = True
                response.ActionRegistrationSuccess = True
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, False, isInBasicMode)
            Else
                exceptions.Add(New [Exception]() With {.Code = [Exception].ExceptionCode.Could_not_save_registration_in_db})
                response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)
            End If
            Return response
        End Function


        ''' <summary>Unregisters the phone from license. If something goes wrong a general purpose exception is raised.</summary>
        Private Shared Function UnregisterPhone(requestData As IncomingParams.Licensing, isInBasicMode As Boolean, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of [Exception])) As Response_Licensing.License
            ' Mirrors RegisterPhone for removal, but only the not-found and customer checks block
            ' it; inactive or expired licenses can still be unregistered. The demo-mode mask is
            ' set once up front and is not recomputed on success.
            Dim license = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)
            Dim response = Cloud.Tools.InitResponseLicense(requestData)
            With response
                .CustomerNumber = license.CustomerNumber
                .LicenseKey = license.LicenseKey
                .IsTrial = license.IsTestKey
                .IsActive = license.IsActive
                .InvoiceNumber = license.InvoiceNumber
                .LicenseDate = IIf(license.LicenseDate = #12:00:00 AM#, #12/31/1899#, license.LicenseDate)
                .ValidUntil = IIf(license.ValidUntil = #12:00:00 AM#, #12/31/1899#, license.ValidUntil)
                .TrialRequestedOn = IIf(license.IsTestKey, license.LicenseDate, #12/31/1899#)
            End With
            Call Cloud.Tools.SetExpiryDays(response)
            response.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response.SchemeGUID, True, isInBasicMode)

            If license.LicenseKey = "" Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.License_not_found
                })
                Return response
            End If

            If Not license.CustomerNumber = requestData.CustomerNumber Then
                exceptions.Add(New [Exception] With {
                    .Code = [Exception].ExceptionCode.Customer_number_does_not_match
                })
                Return response
            End If

            response.NumberOfLicenses = license.LicenseCounter
            Dim lc = license.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = 0)

            'phone is already unregistered
            If license.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = 1) IsNot Nothing Then
                'setup variables
                response.RegisteredPhones = lc.Count
                response.Registered = False
                response.ActionUnregistrationSuccess = True

                'just output what is already done
                Return response
            End If

            'phone is registered, try to unregister
            Dim del As Boolean = False
            Dim licenseCodePhoneID_GUID As String = ""
            ' A registered entry is removed by its GUID.
            If license.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = 0) IsNot Nothing Then
                licenseCodePhoneID_GUID = license.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).GUID
                del = True
            End If
            ' A machine with no entry at all is accepted only while the license has fewer entries
            ' than LicenseCounter. Entries of any status count here, not only registered ones. In
            ' that case the query gets an empty GUID.
            If license.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID) Is Nothing Then
                If license.LicenseCodePhoneIds.Count >= license.LicenseCounter Then
                    exceptions.Add(New [Exception] With {
                        .Code = [Exception].ExceptionCode.Phone_has_not_been_yet_registered
                    })
                    Return response
                Else
                    licenseCodePhoneID_GUID = ""
                    del = True
                End If
            End If

            ' An entry whose status is neither 0 nor 1 sets no del flag, so the response returns
            ' without action flags or exceptions.
            If del Then
                If Queries.PhoneLicensing.UnregisterPhone(licenseCodePhoneID_GUID, requestData.LicenseKey, requestData.MachineID, True) Then
                    ' On success the reported count is one less than the registered count measured
                    ' before the call.
                    response.RegisteredPhones = lc.Count - 1
                    response.Registered = False
                    response.ActionUnregistrationSuccess = True
                Else
                    exceptions.Add(New [Exception] With {
                        .Code = [Exception].ExceptionCode.Could_not_save_unregistration_in_db
                    })
                End If
            End If

            Return response
        End Function

        ''' <summary>Retrieves all license info. Always returns corret results.</summary>
        Private Shared Function CheckLicense(requestData As IncomingParams.Licensing, profile As v2.Structures.AutoprovProfile, ByRef forceShowLicensingWindow As Boolean, ByRef licenseLevelOfProduct As Enums.LicenseLevelOfProduct, ByRef exceptions As List(Of [Exception])) As Response_Licensing.License

            ' Loads the phone's license and, on a miss, tries once to complete the data: sync from
            ' the licensing server, use an existing test key, or create a fresh pre-license. It
            ' then retries from SEARCH_AGAIN, works out the product level and whether the
            ' licensing window must be forced, and returns the license state with counts and the
            ' SDK mask.
            Dim params As List(Of HelpersAutoprov.PhoneParams.AprParam) = profile.AprParams

            ' This flag limits the server sync and key creation to one attempt per call. A second
            ' miss after a GoTo therefore falls through to License_not_found instead of looping.
            Dim execTriedToCompleteInfo As Boolean = False
            Dim autoprovisioning As v1.KeysLicense.Autoprovisioning = New v1.KeysLicense.Autoprovisioning()
            Dim calranex As New v3.Calranex

SEARCH_AGAIN:
666:
            ' Every GoTo retry reloads the license with the possibly updated
            ' requestData.LicenseKey, and isPrelicense is recomputed from the new result.
            Dim cloudLicense = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)
            ' by default is a prelicense or previoulsy created as existing license code
            Dim isPrelicense As Boolean = (Not cloudLicense.IsActive Or cloudLicense.Deleted Or (cloudLicense.ValidUntil.Year > 1899 And cloudLicense.ValidUntil < Now))

            '######################################################################################################################################################################################
            '######################################################################################################################################################################################
            ' IF EMPTY - CHECK IN LICENSING SERVER
            If String.IsNullOrEmpty(cloudLicense.GUID) Then

                ' The license is missing locally (empty GUID), so one sync request for this key is
                ' sent to the licensing server with a timeout count of 5.
                If Not execTriedToCompleteInfo Then
                    execTriedToCompleteInfo = True

                    Dim cfg = v2.Config.GetConfig(False, 0)
                    Dim countTiemouts As Integer = 5
                    Dim xLicense As ServerLicense.Lic = CType(HttpContext.Current.Application("AppVarName_License"), ServerLicense.Lic)
                    Dim lst = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(xLicense, cfg, countTiemouts, HelpersAutoprov.Enums.Sync.RequestType.SendOneLicenseSyncRequest, requestData.LicenseKey)

                    ' The sync counts as empty when it returns no result, or when its first result
                    ' reports zero license codes.
                    Dim isEmptySync As Boolean = (lst.Count = 0)
                    If lst.Count > 0 Then
                        isEmptySync = (lst(0).CountLicenseCodes = 0)
                    End If

                    If isEmptySync Then
                        ' Only requests carrying the "basic" placeholder key may switch to another
                        ' key or create one. Any other unknown key ends as License_not_found.
                        If Common.StringsEqual(requestData.LicenseKey, "basic") Then
                            Dim juggerKey = autoprovisioning.GetPossibleLicenseKeys(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, Nothing, requestData.CustomerNumber, xLicense)
                            If juggerKey.Count > 0 Then
                                ' When candidate keys exist, only a test key is adopted for the
                                ' retry. If all candidates are full keys, nothing is retried and
                                ' the request falls through.
                                Dim licKey = juggerKey.Find(Function(x) x.IsTestKey = True)
                                If licKey IsNot Nothing Then
                                    requestData.LicenseKey = licKey.LicenseKey
                                    GoTo SEARCH_AGAIN
                                End If
                            Else
                                'set also the livecycle windows
                                Dim trialDays As Integer = xLicense.Licensing.TrialDays
                                ' Same trial-length rule as in PhoneStartup: the larger of the
                                ' scheme and server values, with the server value kept if reading
                                ' the profile throws.
                                Try
                                    trialDays = Math.Max(profile.Scheme.trialDays, xLicense.Licensing.TrialDays)
                                Catch
                                End Try

                                Dim codesTableLocal As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
                                Dim phoneIdsTableLocal As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
                                Dim paramsTableLocal As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)

                                Dim licAut = New v1.KeysLicense(trialDays, "<LICENSE_KEY_SECRET>", codesTableLocal, phoneIdsTableLocal, paramsTableLocal)
                                ' Brands from 100 up to, but not including, 600 use the monthly
                                ' scheme flag when generating the key.
                                Dim montlySchema As Boolean = (requestData.BrandID >= 100 And requestData.BrandID < 600)
                                ' if phone is first time registered or license is reseted for some reason, pre-license is created as activeted or ended trial license. This will be emulation of pre-licensing situation.
                                Dim licGUID As String = licAut.GenerateLicenseKey(montlySchema, Now, True)
                                ' The new pre-license runs for trialDays from now. Once it is
                                ' saved, its key replaces "basic" and the lookup runs again. If
                                ' saving fails, no retry happens.
                                Dim newValidUntilPreLicense As Date = Now.AddDays(trialDays)
                                If autoprovisioning.SaveKeyJuggler(xLicense.customerGUID, "", "", "", requestData.CustomerNumber, requestData.CustomerNumber, requestData.SchemeGUID, requestData.BrandID, licGUID, 1, 1, True, Now, newValidUntilPreLicense, True, "", "", "", "") Then
                                    requestData.LicenseKey = licGUID
                                    GoTo SEARCH_AGAIN
                                End If

                            End If
                        End If
                    Else
                        ' A non-empty sync triggers a retry only when phone ids were pulled too.
                        ' Otherwise the missing license leads to License_not_found below.
                        If lst(0).CountLicenseCodesPhoneIDs > 0 Then
                            GoTo SEARCH_AGAIN
                        Else
                            ' NO DATA PULLED FROM LICENSE SERVER
                        End If
                    End If

                End If
            Else
                ' [STEP 2] REGISTERING OF MIA PHONES ON INITIAL REQUEST

                If calranex.IsCalranexMIAuCSTA(requestData.SchemeGUID) Then

                    ' For schemes that IsCalranexMIAuCSTA recognises, an unregistered phone that
                    ' already has an entry is registered on this check. Its in-memory status is
                    ' then set to 0 so that the Registered value computed below agrees. A phone
                    ' without an entry is left alone.
                    If cloudLicense.LicenseCodePhoneIds.Find(
                                         Function(x) x.PhoneStatus = 0 And
                                         x.PhoneId = requestData.MachineID) Is Nothing Then

                        Dim idGUID As String = String.Empty
                        Dim id = cloudLicense.LicenseCodePhoneIds.Find(
                                             Function(x)
                                                 Return x.PhoneId = requestData.MachineID
                                             End Function
                                             )
                        If id IsNot Nothing Then
                            If Queries.PhoneLicensing.RegisterPhone(id.GUID, requestData.LicenseKey, requestData.MachineID, True) Then
                                id.PhoneStatus = 0
                            End If
                        End If

                    End If

                    ' For the same schemes, a different customer number in the request overwrites
                    ' the one stored on the license. After a successful update the customer-number
                    ' check below passes.
                    If Not Common.StringsEqual(cloudLicense.CustomerNumber, requestData.CustomerNumber) Then

                        If autoprovisioning.UpdateLicenseCustomerNumber_CALRANEX_Brands(cloudLicense.GUID, requestData.CustomerNumber) Then
                            cloudLicense.CustomerNumber = requestData.CustomerNumber
                        End If

                    End If
                End If

            End If


            Dim passedLicenceLevel As Enums.LicenseLevelOfProduct = New Enums.LicenseLevelOfProduct

            ' The client reports its current product level by name, case-insensitively. Numeric
            ' strings outside the enum are reset to NotSet.
            If [Enum].TryParse(Of Enums.LicenseLevelOfProduct)(requestData.LicenseLevelOfProduct, True, passedLicenceLevel) Then
                If Not [Enum].IsDefined(GetType(Enums.LicenseLevelOfProduct), passedLicenceLevel) Then passedLicenceLevel = Enums.LicenseLevelOfProduct.NotSet
            End If

            ' Inactive, deleted or expired licenses count as basic; otherwise a test key means
            ' trial and any other key means full.
            If isPrelicense Then

                ' for now disabled change for basic mode - temporary removed calranex_trial
                licenseLevelOfProduct = Enums.LicenseLevelOfProduct.calranex_basic

            Else
                If cloudLicense.IsTestKey Then
                    licenseLevelOfProduct = Enums.LicenseLevelOfProduct.calranex_trial
                Else
                    licenseLevelOfProduct = Enums.LicenseLevelOfProduct.calranex_full
                End If

            End If

            ' Any difference between the level the client reports and the level just determined
            ' forces the licensing window. A client reporting calranex_trial whose key is now full
            ' gets the window, and BuildXML records that for later requests.
            forceShowLicensingWindow = Not [Enum].Equals(passedLicenceLevel, licenseLevelOfProduct)

            '######################################################################################################################################################################################
            '######################################################################################################################################################################################

            Dim response_license = Cloud.Tools.InitResponseLicense(requestData)
            ' ActionLicenseCheckSuccess is set before the checks, so it stays True even when an
            ' exception is added below. The date fields use the same unset-to-sentinel mapping as
            ' RegisterPhone.
            With response_license
                .LicenseKey = cloudLicense.LicenseKey
                .CustomerNumber = cloudLicense.CustomerNumber
                .InvoiceNumber = cloudLicense.InvoiceNumber
                .IsTrial = cloudLicense.IsTestKey
                .IsActive = cloudLicense.IsActive
                .ValidUntil = IIf(cloudLicense.ValidUntil = #12:00:00 AM#, #12/31/1899#, cloudLicense.ValidUntil)
                .LicenseDate = IIf(cloudLicense.LicenseDate = #12:00:00 AM#, #12/31/1899#, cloudLicense.LicenseDate)
                .TrialRequestedOn = IIf(cloudLicense.IsTestKey, cloudLicense.LicenseDate, #12/31/1899#)
                .ActionLicenseCheckSuccess = True
            End With
            Call Cloud.Tools.SetExpiryDays(response_license)

            ' Not found and customer mismatch stop processing. An inactive or expired license only
            ' adds an exception, and still gets the counts and registration state filled in.
            If String.IsNullOrEmpty(cloudLicense.LicenseKey) Then
                exceptions.Add(New [Exception] With {
                                    .Code = [Exception].ExceptionCode.License_not_found
                                })
                response_license.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response_license.SchemeGUID, True, isPrelicense)

                Return response_license
            End If

            If Not cloudLicense.CustomerNumber = requestData.CustomerNumber Then
                exceptions.Add(New [Exception] With {
                                    .Code = [Exception].ExceptionCode.Customer_number_does_not_match
                                })
                response_license.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response_license.SchemeGUID, True, isPrelicense)

                Return response_license
            Else

                If Not cloudLicense.IsActive Then
                    exceptions.Add(New [Exception] With {
                                    .Code = [Exception].ExceptionCode.license_not_active
                                })
                ElseIf cloudLicense.ValidUntil.Year > 1899 AndAlso cloudLicense.ValidUntil.Date < Today Then
                    exceptions.Add(New [Exception]() With {
                                    .Code = [Exception].ExceptionCode.license_exipred
                                })


                End If

                ' Registered is true when this machine has an entry with status 0. Demo mode is
                ' enabled in the mask exactly when it is not registered, and the basic group is
                ' used for pre-licenses.
                Dim registeredLicenseCodePhoneIDs = cloudLicense.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = 0)

                With response_license
                    .NumberOfLicenses = cloudLicense.LicenseCounter
                    .RegisteredPhones = registeredLicenseCodePhoneIDs.Count
                    .Registered = (registeredLicenseCodePhoneIDs.Find(Function(x) x.PhoneId = requestData.MachineID) IsNot Nothing)
                    .SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(response_license.SchemeGUID, Not .Registered, isPrelicense)
                End With

                Return response_license

            End If

        End Function

    End Class

#End Region

#Region " [AES CRYPTO] "

    ''' <summary>
    ''' Symmetric AES-128 helpers used for the provisioning payloads. Keys are taken from strings as
    ''' ASCII bytes cut or zero-filled to 16 bytes, payloads travel as base64, and trailing zero
    ''' bytes from the zero padding are stripped when decrypting to text.
    ''' </summary>
    Public Class AESCrypto
        Public Shared Sub DoTask()
        End Sub

#Region " [AES CRYPTO - TOOLS] "

        ''' <summary>
        ''' Pads the key with NUL characters up to the next multiple of 16 and returns the first 16
        ''' characters. A 5-character key gains 11 NULs, and a 20-character key is padded to 32 and
        ''' then cut back to its first 16 characters.
        ''' </summary>
        Private Shared Function RedimAesKey(key As String) As String
            If key.Length Mod 16 <> 0 Then
                key = key.PadRight(16 * (key.Length \ 16 + 1), ChrW(0))
            End If
            Return key.Substring(0, Math.Min(key.Length, 16))
        End Function

        ' Return a copy byte array in the specified size.
        ' Return empty byte array(all zero) if string is null/empty.
        Private Shared Function AesKeyBytes(key As String, keyLength As Integer) As Byte()
            Dim AESKey As Byte() = New Byte(keyLength - 1) {}
            If Not String.IsNullOrEmpty(key) Then
                ' A key longer than 16 characters is cut before encoding, and a shorter one is
                ' filled with zero bytes by Array.Resize. "abc" becomes 3 ASCII bytes followed by
                ' 13 zeros. Non-ASCII characters are encoded by the ASCII encoder as "?".
                If key.Length > keyLength Then
                    key = key.Substring(0, keyLength)
                End If
                AESKey = Text.Encoding.ASCII.GetBytes(key)
                Array.Resize(AESKey, keyLength)
            End If
            Return AESKey
        End Function

        Private Shared Function FromBase64(inString As String) As Byte()
            Try
                Return Convert.FromBase64String(inString)
            Catch ex As System.Exception
            End Try
            ' Invalid base64 returns a one-element array, since the VB bound 0 means one element.
            ' That single byte is not a whole AES block, so decrypting it fails, and String2String
            ' hands back the "[ERROR]" text instead of throwing.
            Return New Byte(0) {}
        End Function

        ' Return "" if input byte array is empty/null
        Private Shared Function ToBase64(inBytes As Byte()) As String
            If inBytes IsNot Nothing AndAlso inBytes.Length > 0 Then
                Return Convert.ToBase64String(inBytes, Base64FormattingOptions.None)
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Renders each byte as "0x" plus two lowercase hex digits followed by a space, so bytes 10
        ''' and 255 give "0x0a 0xff " with a trailing space.
        ''' </summary>
        Private Shared Function ToHexString(inBytes As Byte()) As String
            If inBytes IsNot Nothing AndAlso inBytes.Length > 0 Then
                Dim sb As New Text.StringBuilder()
                For Each b As Byte In inBytes
                    sb.AppendFormat("0x{0:x2} ", b)
                Next
                Return sb.ToString()
            End If
            Return ""
        End Function

#End Region

#Region " [AES CRYPTO - ENCRYPTION] "

        Public Class Encryption
            ' AES Encryption and return output as byte array
            Public Shared Function Bytes2Bytes(inBytes As Byte(), key As String) As Byte()
                Return AESEncrypt(inBytes, key)
            End Function

            ' AES Encryption and return output as base64 string
            Public Shared Function Bytes2String(inBytes As Byte(), key As String) As String
                ' Zero padding rounds the ciphertext up to whole 16-byte blocks: a 20-byte input
                ' gives 32 bytes, which base64-encode to 44 characters.
                Return ToBase64(AESEncrypt(inBytes, key))
            End Function

            ' AES Encryption and return output as byte array
            Public Shared Function String2Bytes(inString As String, key As String) As Byte()
                ' Text is encoded as ASCII before encryption, so any non-ASCII character reaches
                ' the receiver as "?".
                If inString Is Nothing Then inString = String.Empty
                Return AESEncrypt(Text.Encoding.ASCII.GetBytes(inString), key)
            End Function

            ' AES Encryption and return output as base64 string
            Public Shared Function String2String(inString As String, key As String) As String
                Return ToBase64(String2Bytes(inString, key))
            End Function

            ' AES Encryption (CBC mode, Zero padding, 128 bit key (16 bytes))
            Private Shared Function AESEncrypt(inBytes As Byte(), key As String) As Byte()
                Dim aesProv As Security.Cryptography.AesCryptoServiceProvider = New Security.Cryptography.AesCryptoServiceProvider()
                ' Both directions must agree on zero padding, CBC mode, the 16-byte key and the IV
                ' taken from it. Decryption depends on exactly these settings to reproduce the
                ' plaintext.
                aesProv.Padding = Security.Cryptography.PaddingMode.Zeros
                aesProv.Mode = Security.Cryptography.CipherMode.CBC
                aesProv.Key = AesKeyBytes(key, 16)
                aesProv.IV = aesProv.Key ' fixed IV using the secret key bytes

                Dim encryptor As Security.Cryptography.ICryptoTransform = aesProv.CreateEncryptor()
                ' TransformFinalBlock encrypts the whole input in one call and returns only
                ' complete blocks.
                Return encryptor.TransformFinalBlock(inBytes, 0, inBytes.Length)
            End Function
        End Class

#End Region

#Region " [AES CRYPTO - DECRYPTION] "

        ''' <summary>
        ''' Counterpart of Encryption, with the same key handling and cipher settings. String inputs
        ''' are base64 text and string outputs are ASCII text.
        ''' </summary>
        Public Class Decryption
            ' AES Decryption on a byte array and return output as byte array
            Public Shared Function Bytes2Bytes(inBytes As Byte(), key As String) As Byte()
                Return AESDecrypt(inBytes, key)
            End Function

            ' AES Decryption on a base64 string and return output as byte array
            Public Shared Function String2Bytes(inString As String, key As String) As Byte()
                Return AESDecrypt(FromBase64(inString), key)
            End Function

            ' AES Decryption on a byte array and return output as string.
            Public Shared Function Bytes2String(inBytes As Byte(), key As String) As String
                Dim outBytes As Byte() = AESDecrypt(inBytes, key)
                ' Zero padding leaves no length marker, so every trailing zero byte is removed. A
                ' 32-byte result whose last 12 bytes are zero yields 20 bytes, and a plaintext
                ' that really ended in zero bytes loses them too.
                While outBytes.Length > 0 AndAlso outBytes(outBytes.Length - 1) = 0
                    Array.Resize(outBytes, outBytes.Length - 1)
                End While

                Return InOut.ByteArrayToString(outBytes, Text.Encoding.ASCII)
            End Function

            ' AES Decryption on a base64 string and return output as string.
            Public Shared Function String2String(inString As String, key As String) As String
                Return Bytes2String(FromBase64(inString), key)
            End Function

            ' AES Decryption (CBC mode, Zero padding, 128 bit key (16 bytes))
            Private Shared Function AESDecrypt(inBytes As Byte(), key As String) As Byte()
                Dim aesProv As Security.Cryptography.AesCryptoServiceProvider = New Security.Cryptography.AesCryptoServiceProvider()
                aesProv.Padding = Security.Cryptography.PaddingMode.Zeros
                aesProv.Mode = Security.Cryptography.CipherMode.CBC
                aesProv.Key = AesKeyBytes(key, 16)
                aesProv.IV = aesProv.Key ' fixed IV using the secret key bytes

                Dim decryptor As Security.Cryptography.ICryptoTransform = aesProv.CreateDecryptor()

                Dim outputBytes As Byte() = Nothing

                ' Decryption failures, such as input that is not a whole number of 16-byte blocks,
                ' do not throw. The ASCII text "[ERROR] - Exception while trying to decrypt" with
                ' the error message is returned instead, and callers go on to parse it as if it
                ' were data.
                Try
                    outputBytes = decryptor.TransformFinalBlock(inBytes, 0, inBytes.Length)
                Catch ex As System.Exception
                    Dim errMessage As String = $"[ERROR] - Exception while trying to decrypt{Environment.NewLine}{ex.Message}"
                    outputBytes = Text.Encoding.ASCII.GetBytes(errMessage)
                End Try

                Return outputBytes
            End Function
        End Class


#End Region

    End Class

#End Region

End Class
End Namespace
