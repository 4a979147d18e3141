Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2017
Partial Public Class Cloud

    Private Const pDefaultTrialDays As Integer = 7
    ''' <summary>
    ''' Shared key passed as the second argument to AESCrypto.Encryption.String2String by both URI
    ''' builders in Testing. It is a mutable Public Shared field typed Object, so assigning it at
    ''' runtime changes the encryption of every URI built afterwards.
    ''' </summary>
    Public Shared AES_Encryption_SDK_INTERN_KEY As Object = "<SDK_INTERN_KEY>"

#Region " [CLOUD ENUMS] "

    Public Class Enums

        ''' <summary>
        ''' The license levels start at 1001 and go up in steps of 4, and NotSet is 0, so an
        ''' unassigned field of this type reads as NotSet.
        ''' </summary>
        Public Enum LicenseLevelOfProduct
            NotSet = 0

            calranex_basic = 1001
            calranex_trial = 1005
            calranex_full = 1009
        End Enum

        Public Enum XmlOutputFormat
            Bytes = 0
            Base64 = 1
            XMLDocument = 2
            XMLString = 3
            EncryptedString = 4
        End Enum

        ''' <summary>
        ''' Each XmlEnumAttribute holds the same number as the member's value, so XmlSerializer
        ''' writes the number (Polling becomes "23777") instead of the member name. This number also
        ''' matches what CInt produces for the requ query parameter, so serialized and URL forms
        ''' agree.
        ''' </summary>
        Public Enum RequestType
            <System.Xml.Serialization.XmlEnumAttribute("0")> NotSet = 0

            <System.Xml.Serialization.XmlEnumAttribute("6021")> PhoneStartup = 6021
            <System.Xml.Serialization.XmlEnumAttribute("6031")> RegisterPhone = 6031
            <System.Xml.Serialization.XmlEnumAttribute("6041")> UnregisterPhone = 6041
            <System.Xml.Serialization.XmlEnumAttribute("6061")> CheckLicense = 6061

            <System.Xml.Serialization.XmlEnumAttribute("6088")> CheckLicense_MIAPhone = 6088

            <System.Xml.Serialization.XmlEnumAttribute("11421")> ExternalProvisioning = 11421
            <System.Xml.Serialization.XmlEnumAttribute("12051")> FormLicensing = 12051
            <System.Xml.Serialization.XmlEnumAttribute("12058")> FormLicensing_EldatroSoftphonePlus = 12058
            ''' <summary>
            ''' AutoConfiguration is the only request type given an explicit comment about mode.
            ''' </summary>
            <System.Xml.Serialization.XmlEnumAttribute("21666")> AutoConfiguration = 21666 'Autoconfiguration used in legacy mode 
            <System.Xml.Serialization.XmlEnumAttribute("23777")> Polling = 23777
            <System.Xml.Serialization.XmlEnumAttribute("25888")> Update = 25888
        End Enum

    End Class

#End Region

    Public Class Testing
        ''' <summary>
        ''' Builds a licensing URL in three steps: collect key=value pairs, join them with ";" and
        ''' encrypt the joined string, then append the result as the data parameter after requ. The
        ''' pairs appear in the order they are added, so the field order in the decrypted payload is
        ''' fixed by this method.
        ''' </summary>
        Public Shared Function CreateUri_License(SchemeGUID As String, BrandID As String, PartnerID As String, MachineID As String, PrevMachinaID As String, LangCode As String,
                                               LicenseKey As String, CustomerNumber As String, SDKIsInDemoMode As Boolean, SoftwareVersion As String, BuildNumber As String, LocalPCUsername As String,
                                               parentWindowIsSettingEditor As Boolean) As String

            Dim param As New ArrayList
            With param
                ' Now.Ticks counts 100-nanosecond intervals, so two calls made a moment apart
                ' produce different SessionID values and therefore different encrypted data.
                .Add("SessionID=" & Now.Ticks)

                .Add("SchemeGUID=" & SchemeGUID)
                .Add("BrandID=" & BrandID)
                .Add("PartnerID=" & PartnerID)
                .Add("MachineID=" & MachineID)
                .Add("PrevMachinaID=" & PrevMachinaID)
                .Add("LangCode=" & LangCode)
                .Add("LicenseKey=" & LicenseKey)
                .Add("CustomerNumber=" & CustomerNumber)
                ' PhoneState is always sent with an empty value, whatever the caller passes.
                .Add("PhoneState=")

                ' IIf returns Object, and concatenating it yields the text of the chosen integer.
                ' For example, True gives "SDKIsInDemoMode=1" and False gives "SDKIsInDemoMode=0".
                .Add("SDKIsInDemoMode=" & IIf(SDKIsInDemoMode, 1, 0))
                .Add("SoftwareVersion=" & SoftwareVersion)
                .Add("BuildNumber=" & BuildNumber)
                .Add("LocalPCUsername=" & LocalPCUsername)
                ' The Boolean is turned into one of two form names. True sends
                ' "parentWindow=TfrmSettingsEditor" and False sends
                ' "parentWindow=TfrmLicenseSplash".
                .Add("parentWindow=" & IIf(parentWindowIsSettingEditor, "TfrmSettingsEditor", "TfrmLicenseSplash"))

            End With

            ' Joining must come before encryption because the whole ";"-separated list is
            ' encrypted as a single string, not field by field.
            Dim strQueryString As String = Common.ArrayToString(param, ";")
            strQueryString = AESCrypto.Encryption.String2String(strQueryString, Cloud.AES_Encryption_SDK_INTERN_KEY)

            Dim stringBuilder As New Text.StringBuilder
            stringBuilder.Append("http://localhost/Autoprov2016/Interface/licensing/devMia/license.aspx")
            ' CInt turns the enum into its number, so the URL carries requ=12051.
            stringBuilder.AppendFormat("?requ={0}", CInt(Enums.RequestType.FormLicensing))
            ' The encrypted text is inserted as String2String returns it, with no further encoding
            ' in this method.
            stringBuilder.AppendFormat("&data={0}", strQueryString)

            Return stringBuilder.ToString
        End Function

        ''' <summary>
        ''' Follows the same pattern as CreateUri_License but targets the polling page with
        ''' requ=23777. The scheme GUID appears twice: once inside the encrypted data and once in
        ''' clear as the schemeguid query parameter.
        ''' </summary>
        Public Shared Function CreateUri_Polling(ByVal schemeGUID As String, MachineID As String, PrevMachinaID As String, LangCode As String,
                                                 AccountGUID As String, LicenseKey As String, AppVersion As String, EncryptResponse As Boolean,
                                                 ACSUsername As String, ACSPassword As String, IsDemo As Boolean) As String

            Dim param As New ArrayList
            With param
                .Add("SchemeGUID=" & schemeGUID)
                .Add("MachineID=" & MachineID)
                .Add("PrevMachinaID=" & PrevMachinaID)
                .Add("LangCode=" & LangCode)
                .Add("AccountGUID=" & AccountGUID)
                .Add("LicenseKey=" & LicenseKey)
                .Add("AppVersion=" & AppVersion)

                ' EncryptResponse and IsDemo are sent as 1 or 0, the same way the license URL
                ' sends SDKIsInDemoMode.
                .Add("EncryptResponse=" & IIf(EncryptResponse, 1, 0))
                .Add("ACSUsername=" & ACSUsername)
                ' The ACS credentials go into the parameter list before encryption, so they appear
                ' in the URL only in encrypted form.
                .Add("ACSPassword=" & ACSPassword)
                .Add("IsDemo=" & IIf(IsDemo, 1, 0))

                ' The format string uses hyphens instead of colons for the time part and keeps T
                ' as a literal separator. For example, a time of 13:05:09 is written as 13-05-09
                ' after the T.
                .Add("_t=" & Format(Now, "yyyy-MM-ddTHH-mm-ss"))
            End With

            Dim strQueryString As String = Common.ArrayToString(param, ";")
            strQueryString = AESCrypto.Encryption.String2String(strQueryString, Cloud.AES_Encryption_SDK_INTERN_KEY)

            Dim stringBuilder As New System.Text.StringBuilder
            stringBuilder.Append("http://localhost/Autoprov2016/Interface/poll.aspx")
            stringBuilder.AppendFormat("?requ={0}", CInt(Enums.RequestType.Polling))
            ' The scheme GUID goes in as passed, without encryption.
            stringBuilder.AppendFormat("&schemeguid={0}", schemeGUID)
            stringBuilder.AppendFormat("&data={0}", strQueryString)

            Return stringBuilder.ToString()
        End Function
    End Class

#Region " [REQUEST] "

    ''' <summary>
    ''' Property names requ, Data and SchemeGUID mirror the query keys that the Testing builders
    ''' emit. Because requ is typed as RequestType, XML serialization writes the numeric XmlEnum
    ''' text.
    ''' </summary>
    Public Class Request
        Public Property requ As Enums.RequestType
        Public Property Data As String
        Public Property SchemeGUID As String
        Public Property EnableTraces As String
        Public Property IsInternalRealod As String
    End Class

#End Region

#Region " [INCOMING PARAMS] "

    Public Class IncomingParams

        ''' <summary>
        ''' Integer properties (bid, pid, lcid) hold numbers, while every other property of this
        ''' class is a String.
        ''' </summary>
        Public Class PhoneConfiguration
            Public Property sessionid As String

            Public Property bid As Integer ' REQUEST QUERY PARAM
            Public Property pid As Integer ' REQUEST QUERY PARAM
            Public Property lic As String ' REQUEST QUERY PARAM
            Public Property prevlicid As String
            Public Property lcid As Integer ' Lang ID ' REQUEST QUERY PARAM

            Public Property id As String ' MachineID
            Public Property winuser As String
            Public Property workgroup As String ' workgroup
            Public Property domain As String
            Public Property comname As String
            Public Property pcip As String
            Public Property intusername As String
            Public Property intpassword As String
            Public Property akticketid As String ' This is used in case the license is mass-licensed, licensetype=6
            Public Property user As String
            Public Property auth As String
            Public Property display As String
            Public Property password As String
            Public Property server_guid As String
        End Class

        ''' <summary>
        ''' Most property names match the keys that CreateUri_License writes. BrandID and PartnerID
        ''' are Integer and SDKIsInDemoMode is Boolean here, whereas that method sends all of them
        ''' as text, the demo flag as 1 or 0.
        ''' </summary>
        Public Class Licensing
            Public Property SessionID As String

            Public Property SchemeGUID As String
            Public Property BrandID As Integer
            Public Property PartnerID As Integer
            Public Property MachineID As String
            Public Property PrevMachineID As String
            Public Property LangCode As String
            Public Property LCID As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property ParentWindow As String

            Public Property PhoneState As Integer
            Public Property SDKIsInDemoMode As Boolean
            Public Property LocalPCUsername As String

            Public Property LocalIP As String
            ''' <summary>
            ''' Obsolete makes the compiler warn at each use of LocalUserIPAddress. LocalIP sits
            ''' beside it as the other IP property.
            ''' </summary>
            <Obsolete()> Public Property LocalUserIPAddress As String

            Public Property SoftwareVersion As String
            Public Property BuildNumber As String
            ''' <summary>
            ''' Typed Object, so it can hold Nothing or a value of any type.
            ''' </summary>
            Public Property HasThisInstallationBeenActivated As Object

            ''' <summary>
            ''' Held as a String, not as the Enums.LicenseLevelOfProduct enum declared above.
            ''' </summary>
            Public Property LicenseLevelOfProduct As String
        End Class

        ''' <summary>
        ''' Every property here is a String, including the language ID, which PhoneConfiguration
        ''' types as Integer.
        ''' </summary>
        Public Class CheckLicense
            Public Property aid As String ' Account GUID

            Public Property licid As String
            Public Property lcid As String ' Lang ID

            Public Property tagstr As String
            Public Property winuser As String
            Public Property localip As String ' getLocalIPAddress | Via PC ipv4
            Public Property vid As String ' PHONE ID
            Public Property user As String 'USERNAME
            Public Property sessionid As String
        End Class
    End Class

#End Region

#Region " [EXCEPTION] "

    ''' <summary>
    ''' The brackets allow the name Exception. Inside Cloud, an unqualified Exception resolves to
    ''' this class rather than System.Exception. The class does not derive from System.Exception, so
    ''' it cannot be thrown; it is a data record whose InnerException of the same type forms a
    ''' chain.
    ''' </summary>
    Public Class [Exception]
        Public Property Code As ExceptionCode
        Public Property Message As String
        Public Property InnerException As [Exception]

        ''' <summary>
        ''' Codes fall into bands by thousands: 1001 for the request type, 20xx for missing inputs,
        ''' 30xx for lookup and limit failures, 60xx for failed saves, and 9999 for external errors.
        ''' XmlEnumAttribute again serializes each member as its number.
        ''' </summary>
        Public Enum ExceptionCode
            <System.Xml.Serialization.XmlEnumAttribute("0")> NotSet = 0

            <System.Xml.Serialization.XmlEnumAttribute("1001")> Unknown_request_type = 1001

            <System.Xml.Serialization.XmlEnumAttribute("2011")> Empty_scheme_guid = 2011
            <System.Xml.Serialization.XmlEnumAttribute("2015")> param_salt_is_empty_for_profile = 2015
            <System.Xml.Serialization.XmlEnumAttribute("2021")> Empty_machine_ID = 2021
            <System.Xml.Serialization.XmlEnumAttribute("2031")> BID_is_null = 2031
            <System.Xml.Serialization.XmlEnumAttribute("2041")> PID_is_null = 2041
            <System.Xml.Serialization.XmlEnumAttribute("2051")> LCID_is_null = 2051
            <System.Xml.Serialization.XmlEnumAttribute("2061")> License_key_is_null = 2061
            <System.Xml.Serialization.XmlEnumAttribute("2071")> Customer_number_is_null = 2071

            <System.Xml.Serialization.XmlEnumAttribute("3009")> Scheme_not_found_in_profiles_list__reload_profiles = 3009
            <System.Xml.Serialization.XmlEnumAttribute("3011")> Scheme_not_found_in_db = 3011
            <System.Xml.Serialization.XmlEnumAttribute("3013")> Scheme_not_active = 3013
            <System.Xml.Serialization.XmlEnumAttribute("3015")> Scheme_no_more_active = 3015
            <System.Xml.Serialization.XmlEnumAttribute("3031")> Brand_id_does_not_match = 3031

            <System.Xml.Serialization.XmlEnumAttribute("3051")> License_not_found = 3051
            <System.Xml.Serialization.XmlEnumAttribute("3055")> license_not_active = 3055
            <System.Xml.Serialization.XmlEnumAttribute("3057")> license_exipred = 3057
            <System.Xml.Serialization.XmlEnumAttribute("3071")> Customer_number_does_not_match = 3071
            <System.Xml.Serialization.XmlEnumAttribute("3081")> Max_number_of_licenses_reached = 3081
            <System.Xml.Serialization.XmlEnumAttribute("3091")> Phone_has_not_been_yet_registered = 3091

            ''' <summary>
            ''' The numbers 6021 also appear in RequestType as PhoneStartup, but the two enums are
            ''' separate, so equal numbers do not link them.
            ''' </summary>
            <System.Xml.Serialization.XmlEnumAttribute("6021")> Could_not_save_registration_in_db = 6021
            <System.Xml.Serialization.XmlEnumAttribute("6023")> Could_not_save_unregistration_in_db = 6023

            <System.Xml.Serialization.XmlEnumAttribute("9999")> External_exception = 9999
        End Enum
    End Class

#End Region

#Region " [RESPONSE POLLING] "

    Public Class Response_Polling
        ''' <summary>
        ''' All properties are Strings, including LicenseDate and TimeStamp, unlike the Date-typed
        ''' LicenseDate in Response_Licensing.License.
        ''' </summary>
        Public Class Polling
            Public Property Command As String
            Public Property ActionURL As String

            Public Property LicenseDate As String
            Public Property TimeStamp As String
            Public Property Message As String
        End Class
    End Class

#End Region

#Region " [RESPONSE LICENSE] "

    Public Class Response_Licensing

        Public Property RequestType As Enums.RequestType
        Public Property RequestTypeString As String

        Public Property RequestData As IncomingParams.Licensing
        ''' <summary>
        ''' Exceptions has no initializer, so it is Nothing on a new instance until a list is
        ''' assigned. Calling Add before that throws.
        ''' </summary>
        Public Property Exceptions As List(Of [Exception])

        Public Property LicenseData As License

        Public Class License

            Public Property SchemeGUID As String
            Public Property MachineID As String

            Public Property BrandID As Integer
            Public Property IsActive As Boolean
            Public Property IsTrial As Boolean
            Public Property LicenseKey As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            ''' <summary>
            ''' LicenseDate, ValidUntil and TrialRequestedOn share this default literal. An
            ''' unassigned date therefore equals that literal rather than Date.MinValue, and
            ''' comparisons that test for an unset date must use the same literal.
            ''' </summary>
            Public Property LicenseDate As Date = #12/31/1899#
            Public Property ValidUntil As Date = #12/31/1899#

            Public Property NumberOfLicenses As Integer
            Public Property TrialRequestedOn As Date = #12/31/1899#

            ''' <summary>
            ''' ExpiryDays, ExpiryHours and ExpiryMinutes are separate Integers, so a remaining time
            ''' is spread across three fields rather than held as one TimeSpan.
            ''' </summary>
            Public Property ExpiryDays As Integer
            Public Property ExpiryHours As Integer
            Public Property ExpiryMinutes As Integer

            Public Property Registered As Boolean
            Public Property ActionRegistrationSuccess As Boolean
            Public Property ActionUnregistrationSuccess As Boolean
            Public Property ActionLicenseCheckSuccess As Boolean
            Public Property RegisteredPhones As Integer
            ''' <summary>
            ''' The New initializer gives each License instance an empty list, so Params.Add works
            ''' without an assignment first.
            ''' </summary>
            Public Property Params As New List(Of Param)
            Public Property SDKLicensedFunctionality As String
            Public Property Deleted As Boolean

            ''' <summary>
            ''' This nested Enums has the same name as Cloud.Enums. Inside License, an unqualified
            ''' Enums resolves to this class, so Cloud's request and license-level enums must be
            ''' qualified there.
            ''' </summary>
            Public Class Enums
                Public Enum PhoneStatus
                    Registered = 0
                    Unregistered = 1
                End Enum
            End Class

            Public Class Param
                Public Property Name As String
                Public Property Value As String
                ''' <summary>
                ''' Skip is a String, not a Boolean.
                ''' </summary>
                Public Property Skip As String
            End Class

            ''' <summary>
            ''' The three members correspond to the ActionRegistrationSuccess,
            ''' ActionUnregistrationSuccess and ActionLicenseCheckSuccess flags, numbered 0 to 2.
            ''' </summary>
            Public Enum ActionType
                ActionRegistration = 0
                ActionUnregistration = 1
                ActionLicenseCheck = 2
            End Enum
        End Class

    End Class

#End Region

#Region " [RESPONSE AUTOCONFIG] "

    Public Class Response_Autoconfig
        Public Class Autoconfig
            ''' <summary>
            ''' The New initializer makes Params an empty list on construction. This Param type is
            ''' separate from License.Param and carries only Name and Value, without Skip.
            ''' </summary>
            Public Property Params As New List(Of Param)
            Public Property ActionURL As String

            Public Property LicenseDate As String
            Public Property TimeStamp As String
            Public Property Message As String

            Public Class Param
                Public Property Name As String
                Public Property Value As String
            End Class
        End Class
    End Class

#End Region

End Class
End Namespace
