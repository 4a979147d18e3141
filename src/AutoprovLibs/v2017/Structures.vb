Namespace AutoprovLibs.v2017.Structures

''' <summary>
''' A licence code (a row of ninja_keys_license_codes) with its phone ids and params.
''' </summary>
Public Class LicenseCode
    Public Property GUID As String
    Public Property CustomerGUID As String
    Public Property SchemeGUID As String
    Public Property ShopArticleGUID As String
    Public Property ShopCustomerGUID As String
    Public Property ShopInvoiceGUID As String
    Public Property InvoiceNumber As String
    Public Property CustomerNumber As String
    Public Property CustomerNumber2 As String
    Public Property Firstname As String
    Public Property Lastname As String
    Public Property Company As String
    Public Property BrandID As Integer
    Public Property LicenseKey As String
    Public Property Deleted As Boolean
    Public Property IsActive As Boolean
    Public Property IsTestKey As Boolean
    Public Property LicenseCounter As Long
    Public Property Factor As Decimal
    ''' <summary>
    ''' Date is a value type, so any of these five dates left unset reads as Date.MinValue rather
    ''' than Nothing.
    ''' </summary>
    Public Property LicenseDate As Date
    Public Property RequestedOn As Date
    Public Property ValidUntil As Date
    Public Property CreatedDate As Date
    Public Property ChangedDate As Date
    ''' <summary>
    ''' The auto-property initialiser makes this an empty list on each new LicenseCode, so callers
    ''' can add phone ids without a null check. Assigning the property can still replace the list.
    ''' </summary>
    Public Property LicenseCodePhoneIds As New List(Of LicenseCodePhoneId)
    ''' <summary>
    ''' Starts empty in the same way as the phone id list.
    ''' </summary>
    Public Property LicenseCodeParams As New List(Of LicenseCodeParam)
End Class

''' <summary>
''' A row of ninja_keys_license_codes_phoneids. PhoneStatus 0 is registered, 1 unregistered.
''' </summary>
Public Class LicenseCodePhoneId
    Public Property GUID As String
    ''' <summary>
    ''' Typed String like LicenseCode.LicenseKey, so the two values can be compared directly.
    ''' </summary>
    Public Property LicenseKey As String
    Public Property PhoneStatus As Integer
    Public Property PhoneId As String
    Public Property MD5 As String
    Public Property CreatedDate As Date
    Public Property LastVersionUpdate As Date
    Public Property LocalIP As String
    Public Property SoftwareVersion As String
    Public Property WinUser As String
End Class

''' <summary>
''' Holds one name and value, the pair that a single "name=value" line of LicenseCodeParams.Params
''' carries.
''' </summary>
Public Class LicenseCodeParam
    Public Property Name As String
    Public Property Value As String
End Class

''' <summary>
''' A row of ninja_keys_license_codes_params; Params holds "name=value" lines.
''' </summary>
Public Class LicenseCodeParams
    Public Property Params As String
End Class

''' <summary>
''' Totals for one scheme. LicensesQty is a whole-number Long count, while LicensesSum is Decimal,
''' so fractional amounts are summed without binary rounding.
''' </summary>
Public Class StatsLicensesCounters
    Public Property SchemeGUID As String
    Public Property SchemeDescription As String
    Public Property LicensesQty As Long
    Public Property LicensesSum As Decimal
End Class

End Namespace
