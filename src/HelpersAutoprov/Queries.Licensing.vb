Imports System.Text
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovLibs
Imports NinjaMigration.v6.Structures.DB
Imports NinjaMigration.v6
Imports AutoprovLibs.v4.Structures.DB

Namespace HelpersAutoprov
Partial Public Class Queries

    ''' <summary>
    ''' Static lookups that match a scheme and a set of phone IDs to license keys by joining the
    ''' license code table with its phone ID table on LicenseKey, and that move a stored phone ID to
    ''' the caller's current LICID.
    ''' </summary>
    Public Class Licensing

        Private DOITDOIT As Object
        ''' <summary>
        ''' Both table names are resolved once, when the class is first used, and are shared by
        ''' every query below.
        ''' </summary>
        Private Shared dbTableCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Private Shared dbTablePhoneIds As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)

        ''' <summary>
        ''' Makes a value fit for a single-quoted SQL literal: Nothing becomes "", and each
        ''' backslash and single quote is doubled, so O'Neil becomes O''Neil and a\b becomes a\\b.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String

            If value Is Nothing Then
                Return ""
            End If

            Return value.Replace("\", "\\").Replace("'", "''")

        End Function

        ''' <summary>
        ''' phoneIdGUID only decides whether anything runs. The rows changed are those with this
        ''' license key whose PhoneId equals oldPhoneID.
        ''' </summary>
        Public Shared Function UpdatePhoneID(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal oldPhoneID As String, ByVal newPhoneID As String) As Boolean

            UpdatePhoneID = False

            ' An empty or Nothing GUID compares as not greater than "", so the function returns
            ' the False set above without touching the database.
            If phoneIdGUID > "" Then

                Dim q As New StringBuilder

                q.AppendFormat("UPDATE {0}", dbTablePhoneIds)
                ' The MD5 column is recomputed as the hex hash of the new ID, so PhoneId and MD5
                ' change together.
                q.AppendFormat(" SET PhoneId='{0}', MD5='{1}'", SqlText(newPhoneID), SqlText(HelpersObnorelPublic.Crypt.MD5.MD5Hash(newPhoneID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex)))
                q.AppendFormat(" WHERE LicenseKey='{0}'", SqlText(licenseKey))
                q.AppendFormat(" AND PhoneId='{0}'", SqlText(oldPhoneID))

                Return HelpersObnorelPublic.SQL2.ExecuteCommand(q)

            End If

        End Function

        ''' <summary>
        ''' Returns "" when no row matches. On a match it returns the key and may rewrite the stored
        ''' phone ID to LICID.
        ''' </summary>
        Public Shared Function GetLicenseKeyString(ByVal schemeGUID As String, ByVal LICID As String, ByVal LICID_Left As String, ByVal previousLICID As String, ByVal isTrial As Boolean) As String

            GetLicenseKeyString = ""

            Dim phoneIds As New ArrayList

            ' LICID is always in the list and the other two are added only when not empty. For
            ' example, LICID "A", an empty LICID_Left and previousLICID "B" give PhoneId IN
            ' ('A','B').
            phoneIds.Add(SqlText(LICID))
            If Not String.IsNullOrEmpty(LICID_Left) Then
                phoneIds.Add(SqlText(LICID_Left))
            End If
            If Not String.IsNullOrEmpty(previousLICID) Then
                phoneIds.Add(SqlText(previousLICID))
            End If

            Dim s As New StringBuilder

            s.AppendFormat("SELECT LC.LicenseKey, LCP.GUID AS PhoneIdGUID, LCP.PhoneId FROM {0} AS LC, {1} AS LCP", HelpersAutoprov.Queries.Licensing.dbTableCodes, HelpersAutoprov.Queries.Licensing.dbTablePhoneIds)
            s.Append(" WHERE LC.LicenseKey = LCP.LicenseKey")
            s.AppendFormat(" AND LC.SchemeGUID='{0}'", SqlText(schemeGUID))
            s.AppendFormat(" AND LCP.PhoneId IN ({0})", HelpersObnorelPublic.Common.ArrayToString(phoneIds, ",", "'", "'"))
            s.Append(" AND LC.IsActive=1")
            ' Only active keys are searched, and isTrial picks test keys (1) or regular keys (0).
            s.AppendFormat(" AND LC.IsTestKey={0}", IIf(isTrial, 1, 0))

            Dim r As DataRow = HelpersObnorelPublic.SQL2.GetDataRow(s.ToString)

            If Not r Is Nothing Then

                GetLicenseKeyString = r.Item("LicenseKey")

                Dim phoneIdGUID As String = r.Item("PhoneIdGUID")
                Dim phoneId As String = r.Item("PhoneId")

                ' A stored ID of 36 characters or fewer is replaced by LICID. The check below then
                ' compares against the phoneId read before that update.
                If phoneId.Length <= 36 Then

                    UpdatePhoneID(phoneIdGUID, GetLicenseKeyString, phoneId, LICID)

                End If

                ' A match found through previousLICID is moved to LICID, unless the two IDs are
                ' the same.
                If phoneId = previousLICID And previousLICID <> LICID Then
                    UpdatePhoneID(phoneIdGUID, GetLicenseKeyString, previousLICID, LICID)
                End If

            End If

        End Function

        ''' <summary>
        ''' Works like GetLicenseKeyString but with no IsActive or IsTestKey filter. LICID_Left is
        ''' always in the IN list, even when empty, so an empty LICID_Left adds '' to the list.
        ''' </summary>
        Public Shared Function GetExistingLicenseKey(ByVal schemeGUID As String, ByVal LICID As String, ByVal LICID_Left As String, ByVal previousLICID As String) As String

            GetExistingLicenseKey = ""

            Dim s As New StringBuilder

            s.AppendFormat("SELECT LC.LicenseKey, LCP.GUID AS PhoneIdGUID, LCP.PhoneId FROM {0} AS LC, {1} AS LCP", HelpersAutoprov.Queries.Licensing.dbTableCodes, HelpersAutoprov.Queries.Licensing.dbTablePhoneIds)
            s.Append(" WHERE LC.LicenseKey = LCP.LicenseKey")
            s.AppendFormat(" AND LC.SchemeGUID='{0}'", SqlText(schemeGUID))

            ' A non-empty previousLICID adds a third ID to the list.
            If previousLICID > "" Then
                s.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}', '{2}')", SqlText(LICID), SqlText(LICID_Left), SqlText(previousLICID))
            Else
                s.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}')", SqlText(LICID), SqlText(LICID_Left))
            End If

            Dim r As DataRow = HelpersObnorelPublic.SQL2.GetDataRow(s.ToString)

            If Not r Is Nothing Then

                GetExistingLicenseKey = r.Item("LicenseKey")

                Dim phoneIdGUID As String = r.Item("PhoneIdGUID")
                Dim phoneId As String = r.Item("PhoneId")

                If phoneId.Length <= 36 Then

                    UpdatePhoneID(phoneIdGUID, GetExistingLicenseKey, phoneId, LICID)

                End If


                If phoneId = previousLICID And previousLICID <> LICID Then
                    UpdatePhoneID(phoneIdGUID, GetExistingLicenseKey, previousLICID, LICID)
                End If

            End If

        End Function

        ''' <summary>
        ''' Uses the same join and phone ID list as GetExistingLicenseKey but only counts matches
        ''' and changes no rows.
        ''' </summary>
        Public Shared Function HasBrandLicense(ByVal schemeGUID As String, ByVal LICID As String, ByVal LICID_Left As String, ByVal previousLICID As String) As Boolean


            Dim q As New StringBuilder

            q.AppendFormat("SELECT COUNT(*) FROM {0} AS LC, {1} AS LCP", dbTableCodes, dbTablePhoneIds)
            q.Append(" WHERE LC.LicenseKey = LCP.LicenseKey")
            q.AppendFormat(" AND LC.SchemeGUID='{0}'", SqlText(schemeGUID))

                If previousLICID > "" Then
                    q.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}', '{2}')", SqlText(LICID), SqlText(LICID_Left), SqlText(previousLICID))
                Else
                    q.AppendFormat(" AND LCP.PhoneId IN ('{0}', '{1}')", SqlText(LICID), SqlText(LICID_Left))
                End If

            ' True when at least one joined row matches the scheme and any of the listed phone
            ' IDs.
            Return (HelpersObnorelPublic.SQL2.GetScalar(q) > 0)


        End Function

    End Class


End Class
End Namespace
