Imports System.Security.Cryptography
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v1

''' <summary>
''' Phone licence keys: ninja_keys_license_codes (one row per key), ..._phoneids (the phones on a
''' key: PhoneStatus 0 registered, 1 unregistered) and ..._params (name=value lines per key).
''' </summary>
Public Class KeysLicense

    Private ReadOnly trialDays As Integer
    Private ReadOnly seed As String
    Private ReadOnly codesTable As String
    Private ReadOnly phoneIdsTable As String
    Private ReadOnly paramsTable As String

    Public Sub New(trialDays As Integer, seed As String, codesTable As String, phoneIdsTable As String, paramsTable As String)
        Me.trialDays = trialDays
        Me.seed = seed
        Me.codesTable = codesTable
        Me.phoneIdsTable = phoneIdsTable
        Me.paramsTable = paramsTable
    End Sub

    ''' <summary>
    ''' A new key of 20 upper-case hexadecimal digits that no row of the codes table holds: the
    ''' HMAC-SHA256, keyed with the seed, of the arguments and 16 random bytes.
    ''' </summary>
    Public Function GenerateLicenseKey(monthlySchema As Boolean, [date] As Date, isTrial As Boolean) As String
        Using hmac As New HMACSHA256(Text.Encoding.UTF8.GetBytes(seed))
            Do
                Dim nonce(15) As Byte
                Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                    rng.GetBytes(nonce)
                End Using
                Dim input As String = String.Format("{0}|{1:yyyyMMddHHmmssfff}|{2}|{3}", monthlySchema, [date], isTrial, Convert.ToBase64String(nonce))
                Dim key As String = String.Concat(hmac.ComputeHash(Text.Encoding.UTF8.GetBytes(input)).Take(10).Select(Function(b) b.ToString("X2")))
                If SQL2.SELECT_ROW_FROM_TABLE(codesTable, key, "LicenseKey", "GUID") Is Nothing Then Return key
            Loop
        End Using
    End Function

    Public Class Autoprovisioning

        Private Shared ReadOnly Property LicenseCodes As String
            Get
                Return Global.HelpersAutoprov.DB.GetTableName(Global.HelpersAutoprov.AutoprovConsts.dbTables.ninja_keys_license_codes)
            End Get
        End Property
        Private Shared ReadOnly Property LicenseCodesPhoneIDs As String
            Get
                Return Global.HelpersAutoprov.DB.GetTableName(Global.HelpersAutoprov.AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
            End Get
        End Property
        Private Shared ReadOnly Property LicenseCodesParams As String
            Get
                Return Global.HelpersAutoprov.DB.GetTableName(Global.HelpersAutoprov.AutoprovConsts.dbTables.ninja_keys_license_codes_params)
            End Get
        End Property

        ''' <summary>A row of the codes table with its phone ids and params.</summary>
        Public Class JugglerKey
            Inherits Global.AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes
            Public Property PhoneIDs As New List(Of JugglerKeyPhoneID)
            Public Property Params As New List(Of Global.AutoprovLibs.v2.libParams.AprParam)

            ''' <summary>A row of the phone ids table.</summary>
            Public Class JugglerKeyPhoneID
                Inherits Global.AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids
            End Class
        End Class

        ''' <summary>
        ''' The scheme's keys that hold the phone (machineID, or prevMachineID when given) among
        ''' their phone ids; with a customer number, the scheme's keys of that customer instead.
        ''' Each with its phone ids and params. Deleted, inactive and expired keys are included.
        ''' The fourth argument and xLicense are not used.
        ''' </summary>
        Public Function GetPossibleLicenseKeys(schemeGUID As String, machineID As String, prevMachineID As String, unused As Object, customerNumber As String, xLicense As Global.AutoprovLibs.ServerLicense.Lic) As List(Of JugglerKey)
            Dim dt As DataTable
            If String.IsNullOrEmpty(customerNumber) Then
                dt = SQL2.GetDataTable(String.Format("SELECT * FROM `{0}` WHERE SchemeGUID=@p0 AND LicenseKey IN (SELECT LicenseKey FROM `{1}` WHERE PhoneId=@p1 OR PhoneId=@p2)", LicenseCodes, LicenseCodesPhoneIDs),
                                       {schemeGUID, machineID, If(String.IsNullOrEmpty(prevMachineID), machineID, prevMachineID)})
            Else
                dt = SQL2.GetDataTable(String.Format("SELECT * FROM `{0}` WHERE SchemeGUID=@p0 AND CustomerNumber=@p1", LicenseCodes), {schemeGUID, customerNumber})
            End If
            Dim keys As List(Of JugglerKey) = HelpersObnorelPublic.Data.DataTableToList(Of JugglerKey)(dt)
            For Each key In keys
                key.PhoneIDs = HelpersObnorelPublic.Data.DataTableToList(Of JugglerKey.JugglerKeyPhoneID)(SQL2.GetDataTable(String.Format("SELECT * FROM `{0}` WHERE LicenseKey=@p0", LicenseCodesPhoneIDs), {key.LicenseKey}))
                Dim drParams As DataRow = SQL2.SELECT_ROW_FROM_TABLE(LicenseCodesParams, key.GUID, "LicenseCodeGUID", "Params")
                If drParams IsNot Nothing AndAlso Not IsDBNull(drParams("Params")) Then
                    For Each line As String In Split(drParams("Params"), Environment.NewLine)
                        If line.IndexOf("=") > -1 Then key.Params.Add(New Global.AutoprovLibs.v2.libParams.AprParam(line))
                    Next
                End If
            Next
            Return keys
        End Function

        ''' <summary>Writes one new key row. True on success.</summary>
        Public Function SaveKeyJuggler(customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String,
                                       customerNumber As String, customerNumber2 As String, schemeGUID As String, brandID As Integer, licenseKey As String,
                                       licenseCounter As Long, factor As Decimal, isActive As Boolean, licenseDate As Date, validUntil As Date, isTestKey As Boolean,
                                       invoiceNumber As String, firstname As String, lastname As String, company As String) As Boolean
            Dim fvs As New List(Of SQL2.FieldValue) From {
                New SQL2.FieldValue("CustomerGUID", customerGUID),
                New SQL2.FieldValue("ShopCustomerGUID", shopCustomerGUID),
                New SQL2.FieldValue("ShopInvoiceGUID", shopInvoiceGUID),
                New SQL2.FieldValue("ShopArticleGUID", shopArticleGUID),
                New SQL2.FieldValue("CustomerNumber", customerNumber),
                New SQL2.FieldValue("CustomerNumber2", customerNumber2),
                New SQL2.FieldValue("InvoiceNumber", invoiceNumber),
                New SQL2.FieldValue("SchemeGUID", schemeGUID),
                New SQL2.FieldValue("BrandID", brandID),
                New SQL2.FieldValue("RequestedOn", Now),
                New SQL2.FieldValue("LicenseKey", licenseKey),
                New SQL2.FieldValue("LicenseCounter", licenseCounter),
                New SQL2.FieldValue("Factor", factor),
                New SQL2.FieldValue("IsActive", IIf(isActive, 1, 0)),
                New SQL2.FieldValue("IsTestKey", IIf(isTestKey, 1, 0)),
                New SQL2.FieldValue("LicenseDate", licenseDate),
                New SQL2.FieldValue("ValidUntil", validUntil),
                New SQL2.FieldValue("Firstname", firstname),
                New SQL2.FieldValue("Lastname", lastname),
                New SQL2.FieldValue("Company", company),
                New SQL2.FieldValue("CreatedDate", Now)
            }
            Return SQL2.SaveRow(LicenseCodes, fvs, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
        End Function

        ''' <summary>
        ''' Registers the phone on the key (PhoneStatus 0): a new phone id row when phoneIdGUID is
        ''' empty, else that row. setInitiated sets Initiated. True on success.
        ''' </summary>
        Public Function RegPhone(phoneIdGUID As String, licenseKey As String, machineID As String, setInitiated As Boolean) As Boolean
            Dim fvs As New List(Of SQL2.FieldValue) From {
                New SQL2.FieldValue("LicenseKey", licenseKey),
                New SQL2.FieldValue("PhoneId", machineID),
                New SQL2.FieldValue("MD5", HelpersObnorelPublic.Crypt.MD5.MD5Hash(machineID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)),
                New SQL2.FieldValue("PhoneStatus", 0)
            }
            If setInitiated Then fvs.Add(New SQL2.FieldValue("Initiated", 1))
            If String.IsNullOrEmpty(phoneIdGUID) Then
                fvs.Add(New SQL2.FieldValue("CreatedDate", Now))
                Return SQL2.SaveRow(LicenseCodesPhoneIDs, fvs, "GUID", HelpersObnorelPublic.Common.NewGUID(32), False)
            End If
            Return SQL2.SaveRow(LicenseCodesPhoneIDs, fvs, "GUID", phoneIdGUID, True)
        End Function

        ''' <summary>
        ''' Unregisters the phone on the key (PhoneStatus 1): the row phoneIdGUID, or when it is
        ''' empty the key's row of machineID. setInitiated sets Initiated. False when there is no
        ''' such row.
        ''' </summary>
        Public Function UnregPhone(phoneIdGUID As String, licenseKey As String, machineID As String, setInitiated As Boolean) As Boolean
            Dim dt As DataTable
            If String.IsNullOrEmpty(phoneIdGUID) Then
                dt = SQL2.GetDataTable(String.Format("SELECT GUID FROM `{0}` WHERE LicenseKey=@p0 AND PhoneId=@p1", LicenseCodesPhoneIDs), {licenseKey, machineID})
            Else
                dt = SQL2.GetDataTable(String.Format("SELECT GUID FROM `{0}` WHERE LicenseKey=@p0 AND GUID=@p1", LicenseCodesPhoneIDs), {licenseKey, phoneIdGUID})
            End If
            If dt.Rows.Count = 0 Then Return False
            Dim fvs As New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("PhoneStatus", 1)}
            If setInitiated Then fvs.Add(New SQL2.FieldValue("Initiated", 1))
            Return SQL2.SaveRow(LicenseCodesPhoneIDs, fvs, "GUID", dt.Rows(0)("GUID"), True)
        End Function

        ''' <summary>Sets the key's customer number. False when there is no such key.</summary>
        Public Function UpdateLicenseCustomerNumber_CALRANEX_Brands(licenseGUID As String, customerNumber As String) As Boolean
            If SQL2.SELECT_ROW_FROM_TABLE(LicenseCodes, licenseGUID, "GUID", "GUID") Is Nothing Then Return False
            Dim fvs As New List(Of SQL2.FieldValue) From {
                New SQL2.FieldValue("CustomerNumber", customerNumber),
                New SQL2.FieldValue("ChangedDate", Now)
            }
            Return SQL2.SaveRow(LicenseCodes, fvs, "GUID", licenseGUID, True)
        End Function

    End Class

End Class

End Namespace
