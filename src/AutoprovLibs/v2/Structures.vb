Namespace AutoprovLibs.v2.Structures

''' <summary>
''' Both nested classes have no members, so lists of them carry items without any data.
''' </summary>
Public Class Application
    ''' <summary>
    ''' Element type of the Application_HTTPIncomingRequests_* lists.
    ''' </summary>
    Public Class HttpIncomingRequest
    End Class
    ''' <summary>
    ''' Element type of the Application_TokenList list.
    ''' </summary>
    Public Class Token
    End Class
End Class

''' <summary>
''' A scheme with its merged parameters: the editor custom params (paramsType 9) overridden by the
''' scheme params (paramsType 0).
''' </summary>
Public Class AutoprovProfile
    ''' <summary>
    ''' The helper library fills Scheme from the row by column name. Both params texts go to
    ''' GetDbAprParams in the given order, with an empty third text. Which text overrides the other
    ''' is decided there, so callers must keep params01 and params02 in this order.
    ''' </summary>
    Public Sub New(drScheme As DataRow, params01 As String, params02 As String)
        Scheme = HelpersObnorelPublic.Data.DataRowToGeneric(Of DB.Scheme)(drScheme)
        AprParams = HelpersAutoprov.PhoneParams.GetDbAprParams(params01, params02, "")
    End Sub
    Public Property Scheme As DB.Scheme
    Public Property AprParams As List(Of HelpersAutoprov.PhoneParams.AprParam)
End Class

Public Class BrandParamSalt
    ''' <summary>
    ''' Both values are stored as given and neither is checked, so an empty or Nothing salt is kept
    ''' as it is.
    ''' </summary>
    Public Sub New(schemeGUID As String, paramSalt As String)
        Me.SchemeGUID = schemeGUID
        Me.ParamSalt = paramSalt
    End Sub
    Public Property SchemeGUID As String
    Public Property ParamSalt As String
End Class

Public Class SoftwareTemplateFileInfo
    Public Property FileName As String
    Public Property FilePath As String
    Public Property ProductVersion As String
    Public Property BuildNumber As String
    Public Property SoftwareVersionInt As Integer
    Public Property MSIEnabled As Boolean
End Class

''' <summary>
''' Row classes. Property names are the column names, so the helper library maps rows onto them by
''' name.
''' </summary>
Public Class DB

    ''' <summary>ninja_schemes (the columns the code reads).</summary>
    Public Class Scheme
        ''' <summary>
        ''' Only the columns the code reads are declared. The Boolean, Integer and Date properties
        ''' are value types, so a Scheme always has a value for them, and an unset Date reads as
        ''' Date.MinValue.
        ''' </summary>
        Public Property GUID As String
        Public Property active As Boolean
        Public Property isBrand As Boolean
        Public Property fetchUrlSequence As Integer
        Public Property pollTimer As Integer
        Public Property brandId As Integer
        Public Property ACSActive As Boolean
        Public Property validUntil As Date
        Public Property trialDays As Integer
    End Class

    ''' <summary>ninja_files (the columns Queries.DB.Files.GetFiles selects).</summary>
    Public Class File
        Public Property GUID As String
        Public Property SchemeGUID As String
        Public Property FileName As String
        Public Property FileSize As Long
        Public Property FileDate As Date
        ''' <summary>
        ''' The whole file content is held in memory with the row, next to FileSize.
        ''' </summary>
        Public Property FileBytes As Byte()
        Public Property CreatedDate As Date
    End Class

    ''' <summary>
    ''' This is the base of KeysLicense's JugglerKey. SaveKeyJuggler fills every column except
    ''' Billing, Deleted, ChangedDate, DeletedDate and RoboTimeStamp, and uses NewGUID(32) for GUID.
    ''' UpdateLicenseCustomerNumber_CALRANEX_Brands sets ChangedDate.
    ''' </summary>
    Public Class ninja_keys_license_codes
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property ShopCustomerGUID As String
        Public Property ShopInvoiceGUID As String
        Public Property ShopArticleGUID As String
        Public Property CustomerNumber As String
        Public Property InvoiceNumber As String
        Public Property SchemeGUID As String
        Public Property BrandID As Integer
        Public Property RequestedOn As Date
        ''' <summary>
        ''' Phone id rows refer to a key by this text, while params rows refer to GUID through
        ''' LicenseCodeGUID. GenerateLicenseKey retries until no row holds the new value, so a key
        ''' it makes matches no row existing at that moment.
        ''' </summary>
        Public Property LicenseKey As String
        Public Property LicenseCounter As Long
        Public Property Factor As Decimal
        Public Property IsActive As Boolean
        Public Property IsTestKey As Boolean
        Public Property Billing As Boolean
        Public Property LicenseDate As Date
        Public Property ValidUntil As Date
        Public Property Firstname As String
        Public Property Lastname As String
        Public Property Company As String
        Public Property CustomerNumber2 As String
        Public Property Deleted As Boolean
        Public Property CreatedDate As Date
        Public Property ChangedDate As Date
        Public Property DeletedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    Public Class ninja_keys_license_codes_params
        Public Property GUID As String
        Public Property LicenseCodeGUID As String
        ''' <summary>
        ''' This holds name=value lines separated by Environment.NewLine. GetPossibleLicenseKeys
        ''' turns each line containing "=" into an AprParam and drops the rest, so "a=1", a NewLine
        ''' and "b" yield one param.
        ''' </summary>
        Public Property Params As String
        Public Property CreatedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    Public Class ninja_keys_license_codes_phoneids
        Public Property GUID As String
        Public Property Initiated As Boolean
        Public Property LicenseKey As String
        Public Property PhoneId As String
        ''' <summary>
        ''' RegPhone stores the hex MD5 of PhoneId here and rewrites it on every registration, so it
        ''' follows PhoneId.
        ''' </summary>
        Public Property MD5 As String
        ''' <summary>
        ''' RegPhone writes 0 and UnregPhone writes 1. Unregistering keeps the row, so
        ''' GetPossibleLicenseKeys still returns keys whose phone is unregistered.
        ''' </summary>
        Public Property PhoneStatus As Integer
        Public Property SoftwareVersion As String
        Public Property LocalIP As String
        Public Property WinUser As String
        Public Property LastVersionUpdate As Date
        Public Property CreatedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    Public Class ninja_keys_license_codes_logs
        Public Property GUID As String
        Public Property LicenseKey As String
        Public Property PhoneId As String
        Public Property SoftwareVersion As String
        Public Property PhoneStatus As Integer
        Public Property Reason As Integer
        Public Property ReasonString As String
        Public Property CommentString As String
        Public Property CreatedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    ''' <summary>
    ''' Rows of this kind travel to the other server in SyncResponse.PhoneIdsDeletes.
    ''' </summary>
    Public Class sync_phoneids_deletes
        Public Property GUID As String
        Public Property PhoneIdGUID As String
        Public Property LicenseKey As String
        Public Property PhoneId As String
        Public Property DeletedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    Public Class sync_phoneids_updates
        Public Property GUID As String
        Public Property OldPhoneIdGUID As String
        Public Property NewPhoneIdGUID As String
        Public Property RoboTimeStamp As Date
    End Class

    ''' <summary>ninja_keys_request_license; the order is the table's column order.</summary>
    Public Class ninja_keys_request_license
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property SchemeGUID As String
        Public Property Salt As String
        Public Property BrandID As Integer
        Public Property InvoiceNumber As String
        Public Property CustomerNumber As String
        Public Property Quantity As Integer
        Public Property LicenseKey As String
        Public Property CreatedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    ''' <summary>ninja_keys_request_license_history; the order is the table's column order.</summary>
    Public Class ninja_keys_request_license_history
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property SchemeGUID As String
        Public Property RequestType As Integer
        Public Property InvoiceNumber As String
        Public Property CustomerNumber As String
        Public Property Quantity As Integer
        Public Property LicenseKey As String
        Public Property DateOfTermination As Date
        Public Property CreatedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

    ''' <summary>ninja_keys_request_license_terminations; the order is the table's column order.</summary>
    Public Class ninja_keys_request_license_terminations
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property SchemeGUID As String
        Public Property LicenseKey As String
        Public Property DateOfTermination As Date
        Public Property IsTerminated As Boolean
        Public Property TerminatedAt As Date
        Public Property CreatedDate As Date
        Public Property RoboTimeStamp As Date
    End Class

End Class

''' <summary>
''' Messages of the licence sync between a Primary and a Fallback server (see dbSync).
''' </summary>
Public Class Sync

    ''' <summary>
    ''' Exception is 1 and each later member counts on implicitly, so Sync_response_is_null is 2 and
    ''' Request_type_not_allowed_for_this_scheme is 14. Inserting a member in the middle shifts
    ''' every number after it, and there is no member 0.
    ''' </summary>
    Public Enum ErrorType
        Exception = 1
        Sync_response_is_null
        Could_not_find_server_sync_type_phone_licences
        Could_not_update_sync_time_stamp
        No_data_received
        Server_license_could_not_be_loaded
        Empty_input_stream_incomming
        Empty_data_buffer_in_incoming_stream
        Target_server_does_not_match
        Request_server_does_not_match
        Wrong_request_type
        Could_not_convert_incoming_data_to_SyncRequest_object
        License_removal_request_not_allowd_on_primary_server
        Request_type_not_allowed_for_this_scheme
    End Enum

    Public Class [Error]
        ''' <summary>
        ''' A parameterless constructor lets serializers create an Error before filling it; an Error
        ''' made this way has Type 0, which names no ErrorType member.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(type As ErrorType, message As String)
            Me.Type = type
            Me.Message = message
        End Sub
        Public Property Type As ErrorType
        Public Property Message As String
    End Class

    Public Class SyncRequest
        Public Property RequestType As HelpersAutoprov.Enums.Sync.RequestType
        Public Property TimeStamp As Date
        Public Property LicenseKey As String
        Public Property LicenseGUID As String
        Public Property SchemeGUID As String
        Public Property RequestServer As String
        Public Property TargetServer As String
    End Class

    ''' <summary>
    ''' All five lists are created with the object, so a response built with New and left unfilled
    ''' holds empty lists rather than Nothing, and a receiver can count them at once.
    ''' </summary>
    Public Class SyncResponse
        Public Property ResponseServer As String
        Public Property Errors As New List(Of [Error])
        Public Property LicenseCodes As New List(Of DB.ninja_keys_license_codes)
        Public Property LicenseCodesParams As New List(Of DB.ninja_keys_license_codes_params)
        Public Property LicenseCodesPhoneIDs As New List(Of DB.ninja_keys_license_codes_phoneids)
        Public Property PhoneIdsDeletes As New List(Of DB.sync_phoneids_deletes)
    End Class

    ''' <summary>
    ''' Only Errors is created up front; RequesterServer and TargetServer are Nothing until set, and
    ''' the counts start at 0.
    ''' </summary>
    Public Class SyncResult
        Public Property Errors As New List(Of [Error])
        Public Property RequesterServer As Server
        Public Property TargetServer As Server
        Public Property CountLicenseCodes As Integer
        Public Property CountLicenseCodesParams As Integer
        Public Property CountLicenseCodesPhoneIDs As Integer
        Public Property CountLicenseCodesLogs As Integer
        Public Property CountLicenseCodesPhoneIDsDeletes As Integer
        Public Property CountUpdateErrors As Integer
        Public Property TimeStampUpdatedTo As Date

        ''' <summary>
        ''' This holds the same three facts as ServerLicense.LicPrimaryServer's ServerGUID,
        ''' AutoprovURL and Description, in properties instead of fields.
        ''' </summary>
        Public Class Server
            Public Property GUID As String
            Public Property URI As String
            Public Property Description As String
        End Class
    End Class

End Class

End Namespace
