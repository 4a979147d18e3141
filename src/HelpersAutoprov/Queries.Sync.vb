' Copies license-related rows received from another server into the local database, and records
' phone-ID deletions. Most methods follow one pattern: collect the incoming GUIDs, load the
' matching local rows, keep only the incoming rows that may be written, build one SQL2.FieldValue
' list per row, and pass the whole batch to a single SQL2 call. The request-license tables are
' written differently, with hand-built INSERT … WHERE NOT EXISTS text escaped through EscapeSql
' and MySqlDate and run as one command. The ByRef cntErrors/cntInserts/cntUpdates parameters let a
' caller pass the same counters to each table's method in turn.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpUtility


Imports System.Text
Imports System.Text.RegularExpressions
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Common
Imports System.Xml.Serialization

Namespace HelpersAutoprov
Partial Public Class Queries

#Region "SYNC"
    Partial Public Class Sync


        ''' <summary>
        ''' Records a single deleted phone ID in Sync_PhoneIds_Deletes and returns whatever
        ''' SQL2.SaveRow reports. Batches should use SetLicensePhoneIdDeletes instead.
        ''' </summary>
        Public Shared Function SetLicensePhoneIdDelete(phoneIdGUID As String, licenseKey As String, phoneID As String) As Boolean
            Dim lstFieldValues As New List(Of SQL2.FieldValue)
            lstFieldValues.Add(New SQL2.FieldValue("PhoneIdGUID", phoneIdGUID))
            lstFieldValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            lstFieldValues.Add(New SQL2.FieldValue("PhoneID", phoneID))
            ' DeletedDate is set from the server's local clock when the row is built, not taken
            ' from the caller.
            lstFieldValues.Add(New SQL2.FieldValue("DeletedDate", Now))
            Return SQL2.SaveRow(dbTables.Sync_PhoneIds_Deletes, lstFieldValues, "GUID", "", False)
        End Function

        ''' <summary>
        ''' Batch form of SetLicensePhoneIdDelete. Every phone ID gets its own row, and all rows
        ''' share the given licenseKey.
        ''' </summary>
        Public Shared Function SetLicensePhoneIdDeletes(licenseKey As String, phoneIDs As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID)) As Boolean

            Dim lstAllFieldValues As New List(Of List(Of SQL2.FieldValue))

            phoneIDs.ForEach(Sub(x)

                                 Dim lstFieldValues As New List(Of SQL2.FieldValue)

                                 lstFieldValues.Add(New SQL2.FieldValue("PhoneIdGUID", x.GUID))
                                 lstFieldValues.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                                 lstFieldValues.Add(New SQL2.FieldValue("PhoneID", x.PhoneId))
                                 ' Now is evaluated separately inside the lambda for each item, so
                                 ' the rows of one batch can carry slightly different DeletedDate
                                 ' values.
                                 lstFieldValues.Add(New SQL2.FieldValue("DeletedDate", Now))

                                 lstAllFieldValues.Add(lstFieldValues)

                             End Sub)

            ' This call runs even when phoneIDs is empty, so SQL2.SaveMultiRows then receives an
            ' empty batch.
            Return SQL2.SaveMultiRows(dbTables.Sync_PhoneIds_Deletes, lstAllFieldValues, "GUID", GetType(String), True, 0)

        End Function

        <Obsolete>
        Public Shared Function SetLicensePhoneIdUpdate(OldPhoneIdGUID As String, NewPhoneIdGUID As String) As Boolean

            Dim blnReturn As Boolean

            Return blnReturn

        End Function

        ''' <summary>
        ''' Adds incoming license codes whose GUID is not yet stored locally. A code that already
        ''' exists locally is never changed by this method. Only cntUpdates is passed on, to
        ''' SQL2.UpdateMultiRows; cntErrors and cntInserts are left as they are.
        ''' </summary>
        Public Shared Function SaveLicenseCodes(
                                               isGlobalIpTelServer As Boolean,
                                               foreignLicenseCodes As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes),
                                               ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                               ) As Boolean

            'Get LicenseCodes
            If foreignLicenseCodes.Count = 0 Then Return True

            ' The GUIDs are wrapped in an ArrayList because that is the argument type
            ' GetLicenseCodes accepts. The lookup loads only the local rows that share a GUID with
            ' the incoming batch.
            Dim lstFConvertedGUIDsLicenseCodes As ArrayList = New ArrayList(foreignLicenseCodes.Select(Function(x) x.GUID).ToArray)
            Dim lstLicenseCodes As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes) = GetLicenseCodes(lstFConvertedGUIDsLicenseCodes)

            Dim lstAllFieldValues As New List(Of List(Of SQL2.FieldValue))

            For Each foreignLicenseCode In foreignLicenseCodes

                ' List.Find scans the whole local list for every incoming code, so the cost grows
                ' with the product of the two list sizes.
                Dim existingLicenseCode = lstLicenseCodes.Find(Function(x) x.GUID = foreignLicenseCode.GUID)

                ' Example: incoming GUIDs A, B and C, of which only B exists locally, produce
                ' field lists for A and C only.
                If existingLicenseCode Is Nothing Then

                    Dim lstFieldValues As New List(Of SQL2.FieldValue)

                    lstFieldValues.Add(New SQL2.FieldValue("GUID", foreignLicenseCode.GUID))
                    ' The four Shop and Customer GUID columns are written only when
                    ' isGlobalIpTelServer is True. Otherwise they are not included in the field
                    ' list.
                    If isGlobalIpTelServer Then
                        lstFieldValues.Add(New SQL2.FieldValue("CustomerGUID", foreignLicenseCode.CustomerGUID))
                        lstFieldValues.Add(New SQL2.FieldValue("ShopCustomerGUID", foreignLicenseCode.ShopCustomerGUID))
                        lstFieldValues.Add(New SQL2.FieldValue("ShopInvoiceGUID", foreignLicenseCode.ShopInvoiceGUID))
                        lstFieldValues.Add(New SQL2.FieldValue("ShopArticleGUID", foreignLicenseCode.ShopArticleGUID))
                    End If
                    lstFieldValues.Add(New SQL2.FieldValue("CustomerNumber", foreignLicenseCode.CustomerNumber))
                    lstFieldValues.Add(New SQL2.FieldValue("InvoiceNumber", foreignLicenseCode.InvoiceNumber))
                    lstFieldValues.Add(New SQL2.FieldValue("SchemeGUID", foreignLicenseCode.SchemeGUID))
                    lstFieldValues.Add(New SQL2.FieldValue("BrandID", foreignLicenseCode.BrandID))
                    lstFieldValues.Add(New SQL2.FieldValue("RequestedOn", foreignLicenseCode.RequestedOn))
                    lstFieldValues.Add(New SQL2.FieldValue("LicenseKey", foreignLicenseCode.LicenseKey))
                    lstFieldValues.Add(New SQL2.FieldValue("LicenseCounter", foreignLicenseCode.LicenseCounter))
                    lstFieldValues.Add(New SQL2.FieldValue("Factor", foreignLicenseCode.Factor))
                    ' The Boolean flags are stored as the integers 1 and 0. Deleted, further down,
                    ' is passed through unchanged.
                    lstFieldValues.Add(New SQL2.FieldValue("IsActive", IIf(foreignLicenseCode.IsActive, 1, 0)))
                    lstFieldValues.Add(New SQL2.FieldValue("IsTestKey", IIf(foreignLicenseCode.IsTestKey, 1, 0)))
                    lstFieldValues.Add(New SQL2.FieldValue("Billing", IIf(foreignLicenseCode.Billing, 1, 0)))
                    lstFieldValues.Add(New SQL2.FieldValue("LicenseDate", foreignLicenseCode.LicenseDate))
                    lstFieldValues.Add(New SQL2.FieldValue("ValidUntil", foreignLicenseCode.ValidUntil))
                    lstFieldValues.Add(New SQL2.FieldValue("Firstname", foreignLicenseCode.Firstname))
                    lstFieldValues.Add(New SQL2.FieldValue("Lastname", foreignLicenseCode.Lastname))
                    lstFieldValues.Add(New SQL2.FieldValue("Company", foreignLicenseCode.Company))
                    lstFieldValues.Add(New SQL2.FieldValue("CustomerNumber2", foreignLicenseCode.CustomerNumber2))
                    lstFieldValues.Add(New SQL2.FieldValue("Deleted", foreignLicenseCode.Deleted))
                    lstFieldValues.Add(New SQL2.FieldValue("CreatedDate", foreignLicenseCode.CreatedDate))
                    lstFieldValues.Add(New SQL2.FieldValue("ChangedDate", foreignLicenseCode.ChangedDate))
                    lstFieldValues.Add(New SQL2.FieldValue("DeletedDate", foreignLicenseCode.DeletedDate))
                    lstFieldValues.Add(New SQL2.FieldValue("RoboTimeStamp", foreignLicenseCode.RoboTimeStamp))

                    lstAllFieldValues.Add(lstFieldValues)

                End If

            Next
            ' When every incoming code already exists, no SQL2 call is made and cntUpdates keeps
            ' its value.
            If lstAllFieldValues.Count > 0 Then
                SQL2.UpdateMultiRows(dbTables.LicenseCodes, lstAllFieldValues, "GUID", GetType(String), cntUpdates)
            End If


            ' The method returns True whether or not anything was written. The result of
            ' UpdateMultiRows is not checked.
            Return True

        End Function

        ''' <summary>
        ''' Same add-if-missing flow as SaveLicenseCodes, applied to license code parameter rows
        ''' matched by GUID. Only cntUpdates is passed on to SQL2.
        ''' </summary>
        Public Shared Function SaveLicenseCodesParams(
                                               foreignLicenseCodeParams As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params),
                                               ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                               ) As Boolean

            'Get LicenseCodes
            If foreignLicenseCodeParams.Count = 0 Then Return True

            Dim lstFConvertedGUIDsLicenseCodeParams As ArrayList = New ArrayList(foreignLicenseCodeParams.Select(Function(x) x.GUID).ToArray)
            Dim lstLicenseCodeParams As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params) = GetLicenseCodesParams(lstFConvertedGUIDsLicenseCodeParams)

            Dim lstAllFieldValues As New List(Of List(Of SQL2.FieldValue))

            For Each foreignLicenseCodeParam In foreignLicenseCodeParams

                Dim existingLicenseCodeParam = lstLicenseCodeParams.Find(Function(x) x.GUID = foreignLicenseCodeParam.GUID)

                ' An existing parameter row is left untouched even when the incoming row has
                ' different Params.
                If existingLicenseCodeParam Is Nothing Then

                    Dim lstFieldValues As New List(Of SQL2.FieldValue)

                    lstFieldValues.Add(New SQL2.FieldValue("GUID", foreignLicenseCodeParam.GUID))
                    lstFieldValues.Add(New SQL2.FieldValue("LicenseCodeGUID", foreignLicenseCodeParam.LicenseCodeGUID))
                    lstFieldValues.Add(New SQL2.FieldValue("Params", foreignLicenseCodeParam.Params))
                    lstFieldValues.Add(New SQL2.FieldValue("CreatedDate", foreignLicenseCodeParam.CreatedDate))
                    lstFieldValues.Add(New SQL2.FieldValue("RoboTimeStamp", foreignLicenseCodeParam.RoboTimeStamp))

                    lstAllFieldValues.Add(lstFieldValues)

                End If

            Next
            If lstAllFieldValues.Count > 0 Then
                SQL2.UpdateMultiRows(dbTables.LicenseCodesParams, lstAllFieldValues, "GUID", GetType(String), cntUpdates)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Synchronises phone-ID rows by GUID. Unlike the other Save methods, it may overwrite an
        ''' existing row when the incoming copy is newer and its Initiated state allows it.
        ''' </summary>
        Public Shared Function SaveLicenseCodesPhoneIDs(
                                               foreignPhoneIDs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids),
                                               ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                               ) As Boolean

            'Get LicenseCodes
            If foreignPhoneIDs.Count = 0 Then Return True

            Dim lstFConvertedGUIDsPhoneIDs As New ArrayList(foreignPhoneIDs.Select(Function(x) x.GUID).ToArray)
            Dim lstPhoneIDs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids) = GetLicenseCodesPhoneIDs(lstFConvertedGUIDsPhoneIDs)

            Dim lstAllFieldValues As New List(Of List(Of SQL2.FieldValue))

            For Each foreignPhoneID In foreignPhoneIDs

                Dim existingPhoneID = lstPhoneIDs.Find(Function(x) x.GUID = foreignPhoneID.GUID)

                ' Example: local row Initiated=False with RoboTimeStamp 10 and incoming row with
                ' RoboTimeStamp 12: the incoming row is written whatever its Initiated value is.
                Dim initiate As Boolean = False
                If existingPhoneID Is Nothing Then

                    initiate = True

                Else
                    ' now check if the server phone status has better status than ours
                    ' so we can update it
                    If existingPhoneID.Initiated = False And existingPhoneID.RoboTimeStamp < foreignPhoneID.RoboTimeStamp Then
                        initiate = True
                    End If
                    ' When the local row is Initiated=True, the incoming row is written only if it
                    ' is also Initiated and newer. A newer incoming Initiated=False row is
                    ' skipped, so a local row never goes back from initiated to not initiated.
                    If existingPhoneID.Initiated = True And foreignPhoneID.Initiated = True And existingPhoneID.RoboTimeStamp < foreignPhoneID.RoboTimeStamp Then
                        initiate = True
                    End If

                End If


                If initiate Then


                    Dim lstFieldValues As New List(Of SQL2.FieldValue)

                    lstFieldValues.Add(New SQL2.FieldValue("GUID", foreignPhoneID.GUID))
                    ' Every column is written from the incoming row, including RoboTimeStamp, so
                    ' the local row takes on the timestamp that won the comparison.
                    lstFieldValues.Add(New SQL2.FieldValue("Initiated", IIf(foreignPhoneID.Initiated, 1, 0)))
                    lstFieldValues.Add(New SQL2.FieldValue("LicenseKey", foreignPhoneID.LicenseKey))
                    lstFieldValues.Add(New SQL2.FieldValue("PhoneId", foreignPhoneID.PhoneId))
                    lstFieldValues.Add(New SQL2.FieldValue("MD5", foreignPhoneID.MD5))
                    lstFieldValues.Add(New SQL2.FieldValue("PhoneStatus", foreignPhoneID.PhoneStatus))
                    lstFieldValues.Add(New SQL2.FieldValue("SoftwareVersion", foreignPhoneID.SoftwareVersion))
                    lstFieldValues.Add(New SQL2.FieldValue("LocalIP", foreignPhoneID.LocalIP))
                    lstFieldValues.Add(New SQL2.FieldValue("WinUser", foreignPhoneID.WinUser))
                    lstFieldValues.Add(New SQL2.FieldValue("LastVersionUpdate", foreignPhoneID.LastVersionUpdate))
                    lstFieldValues.Add(New SQL2.FieldValue("CreatedDate", foreignPhoneID.CreatedDate))
                    lstFieldValues.Add(New SQL2.FieldValue("RoboTimeStamp", foreignPhoneID.RoboTimeStamp))

                    lstAllFieldValues.Add(lstFieldValues)

                End If

            Next
            ' All selected rows go out in one UpdateMultiRows call keyed on GUID. Rows that were
            ' skipped do not change cntUpdates.
            If lstAllFieldValues.Count > 0 Then
                SQL2.UpdateMultiRows(dbTables.LicenseCodesPhoneIDs, lstAllFieldValues, "GUID", GetType(String), cntUpdates)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Deletes the local phone-ID rows named by the PhoneIdGUID of each deletion record, in a
        ''' single DELETE statement.
        ''' </summary>
        Public Shared Function DeletePhoneIDs(phoneIDsDeletes As List(Of AutoprovLibs.v2.Structures.DB.sync_phoneids_deletes), ByRef cntErrors As Integer, ByRef cntDeletes As Integer) As Boolean

            ' Each GUID is escaped before it goes into the IN list. With an empty input, the list
            ' is empty and no statement is issued.
            Dim lstConvertedGUIDsPhoneIDs As New ArrayList(phoneIDsDeletes.Select(Function(x) EscapeSql(x.PhoneIdGUID)).ToArray)

            If lstConvertedGUIDsPhoneIDs.Count > 0 Then

                Dim sbSQL As New StringBuilder

                ' The arguments ask ArrayToString for a comma separator and single-quote wrappers.
                ' For GUIDs a and b this aims at GUID IN ('a','b').
                sbSQL.AppendFormat("GUID IN ({0})", ArrayToString(lstConvertedGUIDsPhoneIDs, ",", "'", "'"))
                SQL2.DELETE_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, sbSQL)

            End If

            ' cntDeletes is set to the number of GUIDs submitted, not to the number of rows the
            ' DELETE matched. It is overwritten, not added to.
            cntDeletes = lstConvertedGUIDsPhoneIDs.Count

            Return True

        End Function

        ''' <summary>
        ''' Inserts request-license rows, skipping any row whose SchemeGUID, LicenseKey and
        ''' RoboTimeStamp already appear together in the table. The ByRef counters are not touched.
        ''' </summary>
        Public Shared Function SaveRequestLicense(
                                                 dataset As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_request_license),
                                                 ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                                 ) As Boolean

            Dim sbSQL As New StringBuilder
            Dim tableName = dbTables.KeysRequestLicense
            For Each row As AutoprovLibs.v2.Structures.DB.ninja_keys_request_license In dataset

                ' No column list is given, so the order of the values below must match the column
                ' order of the table.
                sbSQL.AppendFormat("INSERT INTO {0}", tableName)
                sbSQL.AppendFormat(" SELECT * FROM  ('{0}'", EscapeSql(row.GUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.CustomerGUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.SchemeGUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.Salt))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.BrandID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.InvoiceNumber))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.CustomerNumber))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.Quantity))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.LicenseKey))
                ' Dates are formatted by MySqlDate with True and then quoted like the other
                ' values.
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.CreatedDate, True))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.RoboTimeStamp, True))
                sbSQL.Append(") AS temp")
                ' The duplicate check uses the triple SchemeGUID, LicenseKey and RoboTimeStamp,
                ' not the GUID. An incoming row with a new GUID but the same triple is therefore
                ' skipped.
                sbSQL.AppendFormat(" WHERE NOT EXISTS (SELECT GUID FROM {0} WHERE SchemeGUID='{1}' AND LicenseKey='{2}' AND RoboTimeStamp='{3}');", tableName, EscapeSql(row.SchemeGUID), EscapeSql(row.LicenseKey), MySqlDate(row.RoboTimeStamp, True))
                ' Each statement ends with a semicolon and a line break, and the whole batch is
                ' sent through a single ExecuteCommand.
                sbSQL.AppendLine()
            Next
            ' An empty dataset leaves the builder empty, so the method returns False without
            ' contacting the database.
            If sbSQL.Length > 0 Then
                Return SQL2.ExecuteCommand(sbSQL)
            Else
                Return False
            End If


        End Function

        ''' <summary>
        ''' Same insert-if-absent batch as SaveRequestLicense, for the history table. The value
        ''' order here adds RequestType and DateOfTermination and has no Salt or BrandID.
        ''' </summary>
        Public Shared Function SaveRequestLicenseHistory(
                                                 dataset As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_request_license_history),
                                                 ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                                 ) As Boolean

            Dim sbSQL As New StringBuilder
            Dim tableName = dbTables.KeysRequestLicenseHistory
            For Each row As AutoprovLibs.v2.Structures.DB.ninja_keys_request_license_history In dataset

                sbSQL.AppendFormat("INSERT INTO {0}", tableName)
                sbSQL.AppendFormat(" SELECT * FROM  ('{0}'", EscapeSql(row.GUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.CustomerGUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.SchemeGUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.RequestType))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.InvoiceNumber))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.CustomerNumber))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.Quantity))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.LicenseKey))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.DateOfTermination, True))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.CreatedDate, True))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.RoboTimeStamp, True))
                sbSQL.Append(") AS temp")
                ' Rows are deduplicated on the same SchemeGUID, LicenseKey and RoboTimeStamp
                ' triple. An empty dataset again returns False.
                sbSQL.AppendFormat(" WHERE NOT EXISTS (SELECT GUID FROM {0} WHERE SchemeGUID='{1}' AND LicenseKey='{2}' AND RoboTimeStamp='{3}');", tableName, EscapeSql(row.SchemeGUID), EscapeSql(row.LicenseKey), MySqlDate(row.RoboTimeStamp, True))
                sbSQL.AppendLine()
            Next
            If sbSQL.Length > 0 Then
                Return SQL2.ExecuteCommand(sbSQL)
            Else
                Return False
            End If


        End Function

        ''' <summary>
        ''' Same insert-if-absent batch for the terminations table. Each row carries the termination
        ''' date, a flag and when it was terminated.
        ''' </summary>
        Public Shared Function SaveRequestLicenseTerminations(
                                                 dataset As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_request_license_terminations),
                                                 ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                                 ) As Boolean

            Dim sbSQL As New StringBuilder
            Dim tableName = dbTables.KeysRequestLicenseTerminations
            For Each row As AutoprovLibs.v2.Structures.DB.ninja_keys_request_license_terminations In dataset

                sbSQL.AppendFormat("INSERT INTO {0}", tableName)
                sbSQL.AppendFormat(" SELECT * FROM  ('{0}'", EscapeSql(row.GUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.CustomerGUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.SchemeGUID))
                sbSQL.AppendFormat(", '{0}'", EscapeSql(row.LicenseKey))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.DateOfTermination, True))
                ' IsTerminated becomes 1 or 0 but is written inside quotes like every other value,
                ' so it reaches SQL as '1' or '0'.
                sbSQL.AppendFormat(", '{0}'", IIf(row.IsTerminated, 1, 0))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.TerminatedAt, True))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.CreatedDate, True))
                sbSQL.AppendFormat(", '{0}'", MySqlDate(row.RoboTimeStamp, True))
                sbSQL.Append(") AS temp")
                sbSQL.AppendFormat(" WHERE NOT EXISTS (SELECT GUID FROM {0} WHERE SchemeGUID='{1}' AND LicenseKey='{2}' AND RoboTimeStamp='{3}');", tableName, EscapeSql(row.SchemeGUID), EscapeSql(row.LicenseKey), MySqlDate(row.RoboTimeStamp, True))
                sbSQL.AppendLine()
            Next
            ' The result of ExecuteCommand is returned for a non-empty batch. An empty dataset
            ' gives False.
            If sbSQL.Length > 0 Then
                Return SQL2.ExecuteCommand(sbSQL)
            Else
                Return False
            End If


        End Function

        ''' <summary>
        ''' Changes the GUID of existing phone-ID rows from GUID to NewPhoneIdGUID, one UPDATE
        ''' statement per entry.
        ''' </summary>
        <Obsolete>
        Public Shared Function UpdatePhoneIDs(phoneIDsUpdates As List(Of AutoprovLibs.v2.Structures.DB.sync_phoneids_updates)) As Boolean

            If phoneIDsUpdates.Count = 0 Then Return True

            Dim sbSQL As StringBuilder
            sbSQL = New StringBuilder

            ' All UPDATE statements are appended, each ending in a semicolon, and sent in one
            ' ExecuteCommand call.
            phoneIDsUpdates.ForEach(Sub(x)

                                        sbSQL.AppendFormat("UPDATE {0} SET", dbTables.LicenseCodesPhoneIDs)
                                        sbSQL.AppendFormat(" GUID = '{0}'", EscapeSql(x.NewPhoneIdGUID))
                                        sbSQL.AppendFormat("    WHERE GUID = '{0}';", EscapeSql(x.GUID))

                                    End Sub)

            ' The result of ExecuteCommand is discarded; once the batch has been issued the method
            ' returns True.
            SQL2.ExecuteCommand(sbSQL)

            Return True

        End Function

        ''' <summary>
        ''' Saves log rows one at a time through SQL2.SaveRow, using each row's own GUID. It counts
        ''' every success in cntUpdates and every failure in cntErrors.
        ''' </summary>
        Public Shared Function SaveLicenseCodesLogs___OBSOLETE(
                                                logs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_logs),
                                                ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer
                                                ) As Boolean

            For Each row As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_logs In logs

                Dim lstFieldValues As New List(Of SQL2.FieldValue)

                lstFieldValues.Add(New SQL2.FieldValue("LicenseKey", row.LicenseKey))
                lstFieldValues.Add(New SQL2.FieldValue("PhoneId", row.PhoneId))
                lstFieldValues.Add(New SQL2.FieldValue("PhoneStatus", row.PhoneStatus))
                lstFieldValues.Add(New SQL2.FieldValue("SoftwareVersion", row.SoftwareVersion))
                lstFieldValues.Add(New SQL2.FieldValue("Reason", row.Reason))
                lstFieldValues.Add(New SQL2.FieldValue("ReasonString", row.ReasonString))
                lstFieldValues.Add(New SQL2.FieldValue("CreatedDate", row.CreatedDate))
                lstFieldValues.Add(New SQL2.FieldValue("RoboTimeStamp", row.RoboTimeStamp))

                ' The counters are added to rather than reset, so totals accumulate across calls
                ' that share the same variables.
                If SQL2.SaveRow(dbTables.LicenseCodesLogs, lstFieldValues, "GUID", row.GUID, False) Then
                    cntUpdates += 1
                Else
                    cntErrors += 1
                End If

            Next


            Return True

        End Function

        <Obsolete>
        Public Shared Function RemoveDulpicatePhonesIds() As Boolean

            Dim sbSQL As New StringBuilder
            sbSQL.AppendFormat("DELETE {0}", dbTables.LicenseCodesPhoneIDs)
            sbSQL.AppendFormat("    FROM {0}", dbTables.LicenseCodesPhoneIDs)
            sbSQL.Append("          INNER JOIN (")
            sbSQL.Append("              SELECT MAX(RoboTimeStamp) As RoboTimeStamp, LicenseKey, PhoneId")
            sbSQL.AppendFormat("        FROM {0}", dbTables.LicenseCodesPhoneIDs)
            sbSQL.Append("              GROUP BY LicenseKey, PhoneId")
            sbSQL.Append("              HAVING COUNT(*) > 1 ")
            sbSQL.AppendFormat("    ) temp_table ON (temp_table.LicenseKey = {0}.LicenseKey AND temp_table.PhoneId = {0}.PhoneId)", dbTables.LicenseCodesPhoneIDs)
            sbSQL.AppendFormat("  WHERE {0}.RoboTimeStamp < temp_table.RoboTimeStamp", dbTables.LicenseCodesPhoneIDs)

            Return False

        End Function

        ''' <summary>
        ''' Prepares a value for a single-quoted SQL literal by doubling backslashes and single
        ''' quotes. For example, a'b\c becomes a''b\\c. Nothing becomes an empty string through
        ''' Convert.ToString.
        ''' </summary>
        Private Shared Function EscapeSql(value As Object) As String
            Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
        End Function
#End Region

    End Class


End Class
End Namespace
