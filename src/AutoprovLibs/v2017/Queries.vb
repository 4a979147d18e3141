Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports AutoprovLibs.v1.KeysLicense.Autoprovisioning
Imports AutoprovLibs.v2.Structures

Namespace AutoprovLibs.v2017

Public Class Queries

    ''' <summary>
    ''' Resolves the five license-related table names once, when the Queries class is first used, so
    ''' PhoneLicensing can put them straight into SQL text without calling GetTableName on each
    ''' query.
    ''' </summary>
    Private Class dbTables
        Friend Shared LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Friend Shared license_INTERNAL_removed_keys As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_keys)
        Friend Shared license_INTERNAL_removed_phoneids As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_phoneids)
    End Class

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling backslashes and
    ''' single quotes. For example, O'Brien\x becomes O''Brien\\x. Nothing comes back as Nothing,
    ''' which the callers' AppendFormat then writes as an empty string. Every string value placed in
    ''' hand-built SQL in this class goes through this helper.
    ''' </summary>
    Private Shared Function SqlValue(ByVal value As String) As String
        If (value Is Nothing) Then Return value
        ' Backslashes are doubled first; if quotes were doubled first, the backslash pass would
        ' leave them untouched anyway, but doing backslashes first keeps any backslash that sits
        ' just before a quote from escaping the doubled quote.
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Deletes poll requests for one scheme whose PollDate is older than the poll interval plus a
    ''' margin. The caller gets ExecuteCommand's Boolean unchanged.
    ''' </summary>
    Public Shared Function removeOldPolls(ByVal schemeGUID As String, ByVal pollTimer As Integer) As Boolean
        ' The cutoff is widened by nine seconds. With pollTimer 60, only rows older than 69
        ' seconds are removed, so a client that polls slightly late is not purged.
        pollTimer += 9
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
        Dim sql As New StringBuilder
        sql.AppendFormat("DELETE FROM {0}", tableName)
        ' MySqlDate formats the cutoff for a string comparison against PollDate. Now.AddSeconds(0
        ' - pollTimer) moves the cutoff back into the past.
        sql.AppendFormat(" WHERE PollDate<'{0}'", HelpersObnorelPublic.Common.MySqlDate(Now.AddSeconds(0 - pollTimer), True))
        sql.AppendFormat(" AND SchemeGUID='{0}'", SqlValue(schemeGUID))
        Return HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
    End Function

    ''' <summary>
    ''' Counts accounts in a scheme that are active and not deleted and whose group is also active,
    ''' not deleted and in the same scheme. Because of the inner join on grou.GUID, an account whose
    ''' groupGUID matches no group row is not counted.
    ''' </summary>
    Public Shared Function getSchemeAccountsCounter(ByVal schemeGUID As String) As Integer
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Dim tableNameGroups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Dim sql As New StringBuilder
        ' Implicit inner join through the comma-separated FROM list. The join condition is the
        ' first WHERE term below.
        sql.AppendFormat("SELECT COUNT(*) FROM {0} AS acc, {1} AS grou", tableName, tableNameGroups)
        sql.Append(" WHERE grou.GUID=acc.groupGUID")
        sql.AppendFormat(" AND grou.schemeGUID='{0}'", SqlValue(schemeGUID))
        sql.AppendFormat(" AND acc.schemeGUID='{0}'", SqlValue(schemeGUID))
        sql.Append(" AND grou.Deleted=0")
        sql.Append(" AND grou.active=1")
        sql.Append(" AND acc.Deleted=0")
        sql.Append(" AND acc.active=1")
        ' GetScalar's result goes through NotNullValue for Integer, so the caller always gets an
        ' Integer even when the scalar comes back empty.
        Return HelpersObnorelPublic.Common.NotNullValue(HelpersObnorelPublic.SQL2.GetScalar(sql), GetType(Integer))
    End Function

    ''' <summary>
    ''' Logs the specified vars in DB.
    ''' </summary>
    ''' <param name="schemeGUID">The scheme GUID.</param>
    ''' <param name="accountGUID">The account GUID.</param>
    ''' <param name="reqLIC">The requested LIC.</param>
    ''' <param name="reqLCID">The requested LCID.</param>
    ''' <param name="LicenseKey">The license key.</param>
    ''' <param name="VersionID">The version ID.</param>
    ''' <param name="WindowsUser">The windows user.</param>
    ''' <param name="LocalIP">The local client IP (not really the 192.168.0.x address, it's really the IP of internet connection).</param>
    ''' <param name="reqDisplayName">The username given.</param>
    ''' <param name="reqUsername">The username given.</param>
    ''' <param name="reqAuthUsername">The authosurname given.</param>
    ''' <param name="reqPassword">The password given.</param>
    ''' <param name="reqIntUsername">The internal username given.</param>
    ''' <param name="reqIntPassword">The internal password given.</param>
    ''' <param name="errorIndex">The error index.</param>
    ''' <param name="responseParams">The parameters as contructed into the response to sip-accoutn.</param>
    ''' <returns>TRUE on DB WRITE SUCCESS.</returns>
    Public Shared Function addLog(ByVal schemeGUID As String, ByVal accountGUID As String, _
                                   ByVal reqLIC As String, ByVal reqLCID As String, ByVal LicenseKey As String, _
                                   ByVal VersionID As String, ByVal WindowsUser As String, ByVal LocalIP As String, _
                                   ByVal reqDisplayName As String, ByVal reqUsername As String, ByVal reqAuthUsername As String, ByVal reqPassword As String,
                                   ByVal reqIntUsername As String, ByVal reqIntPassword As String, ByVal errorIndex As AutoprovConsts.ErrorTypes, _
                                   ByVal responseParams As String) As Boolean
        ' A fresh 32-character GUID is the row's primary key. Because it is new on every call,
        ' each call writes its own log row even though bReplaceIfExists is True.
        Dim GUID As String = HelpersObnorelPublic.Common.NewGUID(32)
        Dim fvs As New ArrayList
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("GUID", GUID))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("schemeGUID", schemeGUID))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("accountGUID", accountGUID))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqLCID", reqLCID))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqLIC", reqLIC))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", LicenseKey))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("VersionID", VersionID))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("WindowsUser", WindowsUser))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LocalIP", LocalIP))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqDisplayName", reqDisplayName))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqUsername", reqUsername))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqAuthUsername", reqAuthUsername))
        ' IIf keeps an empty or Nothing password as it is, so the log shows that none was given.
        ' Any non-empty password is stored as eight asterisks, never in clear text. The same rule
        ' applies to reqIntPassword below.
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqPassword", IIf(String.IsNullOrEmpty(reqPassword), reqPassword, "********")))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqIntUsername", reqIntUsername))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("reqIntPassword", IIf(String.IsNullOrEmpty(reqIntPassword), reqIntPassword, "********")))
        ' The error enum is stored as its integer value.
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("errorIndex", CInt(errorIndex)))
        fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("responseParams", responseParams))
        Dim ret As Boolean = False
        Try
            Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs)
            ' SaveRow's Boolean becomes the result. If GetTableName or SaveRow throws, the Catch
            ' below keeps ret at False.
            ret = HelpersObnorelPublic.SQL2.SaveRow(tableName, fvs, strPrimaryKey:="GUID", oPrimaryValue:=GUID, bReplaceIfExists:=True)
        Catch ex As Exception
            ' The exception message is only captured in a local, so a failed write shows up to the
            ' caller solely as a False return.
            Dim exception As String = ex.Message
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Counts poll requests from clients other than LICID that arrived recently enough in any of
    ''' the given schemes. Each scheme's window is its own PollTimer, or licPollTimer when that is
    ''' 0, plus one second. The WHERE clause is built as one OR group of per-scheme conditions.
    ''' </summary>
    Public Shared Function GetActivePolls(licPollTimer As Integer, ByVal DT_schemes As DataTable, ByVal LICID As String) As Integer
        Dim sql As New StringBuilder
        sql.AppendFormat(" LICID<>'{0}'", SqlValue(LICID))
        ' i starts at -1, so it is 0 on the first row. That index decides whether the opening "
        ' AND ((" or a joining " OR (" is written.
        Dim i As Integer = -1
        For Each DR As DataRow In DT_schemes.Rows
            Dim PollTimer As Integer = DR("PollTimer")
            ' A scheme PollTimer of 0 means the license-wide interval is used. For example, with
            ' licPollTimer 60, the row's window becomes 61 seconds below.
            If (PollTimer = 0) Then
                PollTimer = licPollTimer
            End If
            ' The extra second widens the window slightly. With PollTimer 30, polls newer than 31
            ' seconds ago count.
            Dim pollCheck As Date = Now.AddSeconds(0 - PollTimer - 1)
            i += 1
            ' With schemes A (PollTimer 0, licPollTimer 60) and B (30), the finished clause reads:
            ' LICID<>'x' AND (( SchemeGUID='A' AND PollDate>now-61s) OR ( SchemeGUID='B' AND
            ' PollDate>now-31s)).
            sql.Append(IIf(i = 0, " AND ((", " OR ("))
            sql.AppendFormat(" SchemeGUID='{0}'", SqlValue(Convert.ToString(DR("GUID"))))
            sql.AppendFormat(" AND PollDate>'{0}'", HelpersObnorelPublic.Common.MySqlDate(pollCheck, True))
            sql.Append(")")
            ' The outer parenthesis is closed on the last row. With an empty DataTable, nothing is
            ' appended, and the count covers every poll row whose LICID differs, in any scheme.
            If (i = DT_schemes.Rows.Count - 1) Then
                sql.Append(")")
            End If
        Next

        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
        ' SELECT_COUNT_FROM_TABLE receives only the WHERE text built above.
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableName, sql.ToString)
    End Function

    ''' <summary>
    ''' Same counting as the DataTable overload, but it takes typed Scheme objects. The closing
    ''' parenthesis is added after the loop instead of on the last item.
    ''' </summary>
    Public Shared Function GetActivePolls(licPollTimer As Integer, ByVal schemes As List(Of AutoprovLibs.v2.Structures.DB.Scheme), ByVal LICID As String) As Integer
        Dim sql As New StringBuilder
        sql.AppendFormat(" LICID<>'{0}'", SqlValue(LICID))
        Dim i As Integer = -1
        For Each sc As AutoprovLibs.v2.Structures.DB.Scheme In schemes
            ' sc.pollTimer = 0 falls back to licPollTimer, as in the DataTable overload.
            Dim PollTimer As Integer = IIf(sc.pollTimer = 0, licPollTimer, sc.pollTimer)
            Dim pollCheck As Date = Now.AddSeconds(0 - PollTimer - 1)
            i += 1
            sql.Append(IIf(i = 0, " AND ((", " OR ("))
            sql.AppendFormat(" SchemeGUID='{0}'", SqlValue(sc.GUID))
            sql.AppendFormat(" AND PollDate>'{0}'", HelpersObnorelPublic.Common.MySqlDate(pollCheck, True))
            sql.Append(")")
        Next

        ' i stays -1 for an empty list. In that case no "((" was opened, so no ")" is added, and
        ' only the LICID condition remains.
        If (i > -1) Then
            sql.Append(")")
        End If

        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableName, sql.ToString)
    End Function

    ''' <summary>
    ''' Counts recent polls for a single scheme from clients other than LICID. The caller passes the
    ''' interval to use directly; no fallback is applied here.
    ''' </summary>
    Public Shared Function GetActivePolls(ByVal pollTimer As Integer, ByVal schemeGUID As String, ByVal LICID As String) As Integer
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
        Dim sql As New StringBuilder
        ' Same one-second widening as the other overloads. pollTimer 60 accepts PollDate values
        ' newer than 61 seconds ago.
        Dim pollCheck As Date = Now.AddSeconds(0 - pollTimer - 1)
        sql.AppendFormat(" LICID<>'{0}'", SqlValue(LICID))
        sql.AppendFormat(" AND SchemeGUID='{0}'", SqlValue(schemeGUID))
        sql.AppendFormat(" AND PollDate>'{0}'", HelpersObnorelPublic.Common.MySqlDate(pollCheck, True))
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableName, sql.ToString)
    End Function

    ''' <summary>
    ''' Returns one row per scheme with its number of polls inside the window. The columns are
    ''' SchemeGUID and PollCount.
    ''' </summary>
    Private Shared Function GetActivePolls(ByVal pollTimer As Integer, ByVal schemeGUID As String) As DataTable
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)

        Dim sql As New StringBuilder
        Dim pollCheck As Date = Now.AddSeconds(0 - pollTimer - 1)
        sql.Append("SELECT SchemeGUID, COUNT(*) AS PollCount")
        sql.AppendFormat(" FROM {0}", tableName)
        sql.Append(" WHERE")
        sql.AppendFormat(" PollDate>'{0}'", HelpersObnorelPublic.Common.MySqlDate(pollCheck, True))
        ' VB string comparison treats Nothing as "", so both an empty and a Nothing schemeGUID
        ' skip the filter and return counts for every scheme.
        If (schemeGUID > "") Then sql.AppendFormat(" AND SchemeGUID='{0}'", SqlValue(schemeGUID))
        ' Grouping by SchemeGUID makes COUNT(*) a per-scheme count, not a grand total.
        sql.Append(" GROUP BY SchemeGUID")
        Return HelpersObnorelPublic.SQL2.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Records a poll from one client (LICID). It inserts a new row, or updates the existing row
    ''' for that LICID if the insert throws. Afterwards it always tries to record the monthly
    ''' incoming-poll marker. It returns True only when the insert or the update succeeded.
    ''' </summary>
    Public Shared Function addPollRequest(ByVal LICID As String, ByVal LCID As Integer, ByVal SchemeGUID As String, ByVal AccountGUID As String, ByVal EnableLogPolls As Boolean) As Boolean
        Dim ret As Boolean = False

        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
        Dim PollDate As String = ""
        ' The timestamp is built once, already quoted, so the INSERT and the fallback UPDATE write
        ' the same PollDate.
        PollDate = String.Format("'{0}'", HelpersObnorelPublic.Common.MySqlDate(Now, True))

        Try
            Dim sql As StringBuilder
            ' The inner Try exists so that a failing INSERT can be retried as an UPDATE keyed on
            ' LICID. If both fail, only the UPDATE's error is logged and ret stays False.
            Try
                sql = New StringBuilder
                sql.AppendFormat("INSERT INTO {0} (LICID, LCID, SchemeGUID, AccountGUID, PollDate) VALUES (", tableName)
                sql.AppendFormat("'{0}',", SqlValue(LICID))
                sql.AppendFormat("'{0}',", LCID)
                sql.AppendFormat("'{0}',", SqlValue(SchemeGUID))
                sql.AppendFormat("'{0}',", SqlValue(AccountGUID))
                sql.AppendFormat("{0})", PollDate)
                ret = HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
            Catch ex As Exception
                Try
                    sql = New StringBuilder
                    sql.AppendFormat("UPDATE {0} SET", tableName)
                    ' LCID is written unquoted here, while the INSERT above wraps it in quotes.
                    sql.AppendFormat(" LCID={0},", LCID)
                    sql.AppendFormat(" SchemeGUID='{0}',", SqlValue(SchemeGUID))
                    sql.AppendFormat(" AccountGUID='{0}',", SqlValue(AccountGUID))
                    sql.AppendFormat(" PollDate={0}", PollDate)
                    sql.AppendFormat(" WHERE LICID='{0}'", SqlValue(LICID))
                    ret = HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
                Catch ex2 As Exception
                    HelpersAutoprov.Log.WriteLog("Queries2.XWCG.addPollRequest()", ex2.Message)
                End Try
            End Try

        Finally
            ' Runs in Finally, so the monthly marker is attempted whether the insert or update
            ' succeeded, failed, or threw. Its own errors are logged without changing ret.
            Try
                ' This is for internal use only, to be able to how many devices with the same IP do we have installed,
                ' so we can improve our future license-logic
                AddPollIncoming(schemeGUID:=SchemeGUID, licid:=LICID)
            Catch ex As Exception
                HelpersAutoprov.Log.WriteLog("Queries2.XWCG.AddPollIncoming()", ex.Message)
            End Try

        End Try

        ' A False result is logged once here, separately from any exception message logged above.
        If (Not ret) Then
            HelpersAutoprov.Log.WriteLog("Queries2.XWCG.addPollRequest()", "RETURN FALSE")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes at most one incoming-poll row per scheme and LICID per calendar month. It returns
    ''' True only when a new row was saved. It returns False when a row for the current month
    ''' already exists or when SaveRow fails.
    ''' </summary>
    Private Shared Function AddPollIncoming(ByVal schemeGUID As String, ByVal licid As String) As Boolean
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming)
        Dim sql As New StringBuilder
        ' The window starts at midnight on the first day of the current month.
        Dim dtFirstMonthDate As Date = New Date(Today.Year, Today.Month, 1)
        ' Adding one month and subtracting one second gives the month's last second. For a 30-day
        ' month, the window runs from day 1 at 00:00:00 to day 30 at 23:59:59, inclusive because
        ' of BETWEEN.
        Dim dtLastMonthDate As Date = dtFirstMonthDate.AddMonths(1).AddSeconds(-1)

        sql.AppendFormat("SchemeGUID='{0}'", SqlValue(schemeGUID))
        sql.AppendFormat(" AND LICID='{0}'", SqlValue(licid))
        sql.AppendFormat(" AND CreatedDate BETWEEN '{0}' AND '{1}'", _
                         HelpersObnorelPublic.Common.MySqlDate(dtFirstMonthDate, True),
                         HelpersObnorelPublic.Common.MySqlDate(dtLastMonthDate, True))
        ' The existence check uses the same scheme, LICID and month window that the new row's
        ' CreatedDate will fall into.
        Dim counter As Integer = HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableName, sql.ToString)

        If (counter = 0) Then
            Dim fvs As New ArrayList
            fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
            fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LICID", licid))
            fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
            ' An empty primary value is passed with GUID as the key column, so the key is left to
            ' SaveRow. CreatedDate is set to Now, inside the window just checked.
            Return HelpersObnorelPublic.SQL2.SaveRow(tableName, fvs, strPrimaryKey:="GUID", oPrimaryValue:="", bReplaceIfExists:=True)
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Is the group of this account ACTIVE ?
    ''' </summary>
    ''' <param name="groupGUID">The GROUP GUID</param>
    ''' <returns></returns>
    Public Shared Function groupIsActive(ByVal groupGUID As String) As Boolean
        ' A group counts as active only if a row exists with active=1, Deleted=0 and exactly this
        ' GUID. An empty groupGUID matches only a group whose GUID is itself empty.
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Dim sqlWHERE As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", SqlValue(groupGUID))
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableName, sqlWHERE) > 0
    End Function

    ''' <summary>
    ''' Finds an active, non-deleted account by its internal username and password. It prefers an
    ''' account whose group is active. If none qualifies, it accepts an account with an empty
    ''' GroupGUID. It returns Nothing when neither exists.
    ''' </summary>
    Public Shared Function getAccount(ByVal intUsername As String, ByVal intPassword As String) As DataRow
        Dim ret As DataRow = Nothing
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Dim sql As New StringBuilder
        sql.Append(" active=1")
        sql.Append(" AND Deleted=0")
        sql.AppendFormat(" AND IntUsername='{0}'", SqlValue(intUsername))
        sql.AppendFormat(" AND Intpassword='{0}'", SqlValue(intPassword))
        ' These two terms reject empty stored credentials, so passing empty intUsername and
        ' intPassword never matches an account.
        sql.Append(" AND intUsername>''")
        sql.Append(" AND intPassword>''")
        Dim DT_temp As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableName, sql.ToString, "")
        'CHECK ACTIVE GROUP
        For Each DR In DT_temp.Select("GroupGUID>''")
            ' Accounts are checked in the order the table returned them. The first one whose group
            ' passes groupIsActive wins, and accounts in inactive groups are skipped entirely.
            If groupIsActive(DR("GroupGUID")) Then
                ret = DR
                Exit For
            End If
        Next
        'OR OK IF NO GROUP
        If ret Is Nothing And DT_temp.Select("GroupGUID=''").Length > 0 Then
            ' This fallback runs only when no grouped account qualified. It takes the first
            ' account with an empty GroupGUID.
            ret = DT_temp.Select("GroupGUID=''")(0)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Finds an account in a scheme by any combination of credential fields. Each non-zero force
    ''' flag adds an exact, non-empty match on that credential column. The result carries only
    ''' ACC.GUID and ACC.GroupGUID, with the same active-group preference as the other getAccount
    ''' overloads.
    ''' </summary>
    Public Shared Function getAccount(ByVal schemeGUID As String, ByVal forceDisplayName As Integer, ByVal forceUsername As Integer, ByVal forceAuthUsername As Integer, ByVal forcePassword As Integer, _
                                      ByVal displayName As String, ByVal username As String, ByVal authUsername As String, ByVal password As String) As DataRow
        Dim ret As DataRow = Nothing
        Dim sql As New StringBuilder
        Dim tableNameAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Dim tableNameAccountCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
        Dim cols As String = "ACC.GUID, ACC.GroupGUID"
        sql.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", cols, tableNameAccounts, tableNameAccountCredentials)
        sql.Append(" ON ACC.GUID=CRE.AccountGUID")
        sql.Append(" WHERE ACC.active=1")
        sql.Append(" AND ACC.Deleted=0")
        sql.AppendFormat(" AND ACC.SchemeGUID='{0}'", SqlValue(schemeGUID))
        ' The Integer flags are used as Booleans, so any non-zero value enables the filter.
        ' Because these terms test CRE columns in WHERE, an account with no credential row drops
        ' out as soon as any flag is set.
        If forceDisplayName Then
            sql.AppendFormat(" AND CRE.DisplayName>'' AND CRE.DisplayName='{0}'", SqlValue(displayName))
        End If
        If forceUsername Then
            sql.AppendFormat(" AND CRE.Username>'' AND CRE.Username='{0}'", SqlValue(username))
        End If
        If forceAuthUsername Then
            sql.AppendFormat(" AND CRE.AuthUsername>'' AND CRE.AuthUsername='{0}'", SqlValue(authUsername))
        End If
        If forcePassword Then
            sql.AppendFormat(" AND CRE.Password>'' AND CRE.Password='{0}'", SqlValue(password))
        End If
        ' An account can appear once per credential row. Ordering by CredentialsIndex makes
        ' lower-indexed credentials come first when the loop picks the first qualifying row.
        sql.Append(" ORDER BY CRE.CredentialsIndex ASC")
        Dim DT_temp As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql)
        'CHECK ACTIVE GROUP
        For Each DR In DT_temp.Select("GroupGUID>''")
            If groupIsActive(DR("GroupGUID")) Then
                ret = DR
                Exit For
            End If
        Next
        'OR OK IF NO GROUP
        If ret Is Nothing And DT_temp.Select("GroupGUID=''").Length > 0 Then
            ret = DT_temp.Select("GroupGUID=''")(0)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Finds an account in a scheme whose stored PcInfo rule matches the calling PC. The rule names
    ''' which client attribute to compare (Windows user, workgroup, domain, computer name or IP) and
    ''' the expected value. pcInfoFound reports through ByRef whether a usable rule type was read,
    ''' and it is set to False when a match's group is inactive.
    ''' </summary>
    Public Shared Function getAccount(ByRef pcInfoFound As Boolean, ByVal schemeGUID As String, ByVal windowsUser As String, ByVal workgroup As String, ByVal domain As String, ByVal computerName As String, ByVal pcIP As String) As DataRow
        Dim ret As DataRow = Nothing
        Dim sql As New StringBuilder
        Dim tableNameAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Dim tableNameAccountCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
        Dim cols As String = "ACC.GUID, ACC.GroupGUID, ACC.PcInfo, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"
        sql.AppendFormat("SELECT {0} FROM `{1}` AS ACC LEFT JOIN `{2}` AS CRE", cols, tableNameAccounts, tableNameAccountCredentials)
        sql.Append(" ON ACC.GUID=CRE.AccountGUID")
        sql.Append(" WHERE ACC.active=1")
        sql.Append(" AND ACC.Deleted=0")
        ' Only each account's first credential row (index 0) is joined. This keeps one row per
        ' account and supplies the credential columns returned to the caller.
        sql.Append(" AND CRE.CredentialsIndex=0")
        sql.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlValue(schemeGUID))
        sql.AppendFormat(" AND ACC.pcInfo>''")
        sql.AppendFormat(" ORDER BY CredentialsIndex ASC")
        Dim dtAccountsWithPcInfoSet As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql)

        For Each drAccount As DataRow In dtAccountsWithPcInfoSet.Rows
            ' PcInfo holds entries separated by "||", each as type|value. Only the first entry is
            ' evaluated. For example, "<number>|Office-PC||..." gives the number as the type and
            ' Office-PC as the value.
            Dim strPcInfo As String = drAccount("pcInfo")
            Dim pcInfoRows As String() = Split(strPcInfo, "||")
            Dim enmPcInfoType As AutoprovConsts.PcInfoTypes = AutoprovConsts.PcInfoTypes.NotSet
            Dim pcInfoValue As String = ""
            If (pcInfoRows.Length > 0) Then
                Dim param As String() = Split(pcInfoRows(0), "|")
                If (param.Length > 0 AndAlso IsNumeric(param(0))) Then
                    ' A non-numeric type part leaves the type as NotSet. That makes pcInfoFound
                    ' False for this row, and no comparison value is chosen.
                    enmPcInfoType = param(0)
                End If
                If (param.Length > 1) Then
                    pcInfoValue = param(1)
                End If
            End If

            Dim pcInfoValueByPC As String = ""
            ' pcInfoFound is overwritten on every row. After the loop it reflects the matched row,
            ' or else the last row examined. If no row has PcInfo, it keeps whatever value the
            ' caller passed in.
            pcInfoFound = (enmPcInfoType <> AutoprovConsts.PcInfoTypes.NotSet)
            Select Case enmPcInfoType
                Case AutoprovConsts.PcInfoTypes.WindowsUser : pcInfoValueByPC = windowsUser
                Case AutoprovConsts.PcInfoTypes.WindowsWorkgroup : pcInfoValueByPC = workgroup
                Case AutoprovConsts.PcInfoTypes.WindowsDomain : pcInfoValueByPC = domain
                Case AutoprovConsts.PcInfoTypes.WindowsComputerName : pcInfoValueByPC = computerName
                Case AutoprovConsts.PcInfoTypes.ComputerIPAddress : pcInfoValueByPC = pcIP
            End Select

            ' Both sides must be non-empty. An empty rule value, or a client that did not send the
            ' attribute, never matches.
            If (pcInfoValue > "" And pcInfoValueByPC > "") Then
                ' The comparison ignores case, so OFFICE-PC matches office-pc.
                If (pcInfoValue.ToLower = pcInfoValueByPC.ToLower) Then
                    'FOUND !
                    If (groupIsActive(drAccount("GroupGUID"))) Then
                        ' There is no fallback here for accounts without a group. The matching
                        ' account is returned only if groupIsActive accepts its GroupGUID.
                        ret = drAccount
                        Exit For
                    Else
                        ' The rule matched but the group is inactive. The flag is cleared and the
                        ' loop continues with the next account.
                        pcInfoFound = False
                    End If
                End If
            End If

        Next

        ' Before returning, each credential column is passed through NotNullValue for String, so a
        ' null from the join is not handed back as is.
        If Not (ret Is Nothing) Then
            ret("DisplayName") = HelpersObnorelPublic.Common.NotNullValue(ret("DisplayName"), GetType(String))
            ret("Username") = HelpersObnorelPublic.Common.NotNullValue(ret("Username"), GetType(String))
            ret("AuthUsername") = HelpersObnorelPublic.Common.NotNullValue(ret("AuthUsername"), GetType(String))
            ret("Password") = HelpersObnorelPublic.Common.NotNullValue(ret("Password"), GetType(String))
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Finds an account in a scheme by internal username and password and returns it with its
    ''' index-0 credentials. It applies the same active-group preference and no-group fallback as
    ''' the first overload.
    ''' </summary>
    Public Shared Function getAccount(ByVal schemeGUID As String, ByVal intUsername As String, ByVal intPassword As String) As DataRow
        Dim ret As DataRow = Nothing
        Dim tableNameAccounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Dim tableNameAccountCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)

        Dim sql As New StringBuilder
        Dim cols As String = "ACC.GUID, ACC.GroupGUID, CRE.DisplayName, CRE.Username, CRE.AuthUsername, CRE.Password"
        ' An inner join, so an account without an index-0 credential row cannot be returned.
        sql.AppendFormat("SELECT {0} FROM `{1}` AS ACC, `{2}` AS CRE", cols, tableNameAccounts, tableNameAccountCredentials)
        sql.Append(" WHERE ACC.GUID=CRE.AccountGUID")
        sql.Append(" AND ACC.active=1")
        sql.Append(" AND ACC.Deleted=0")
        sql.Append(" AND CRE.CredentialsIndex=0")
        sql.AppendFormat(" AND ACC.schemeGUID='{0}'", SqlValue(schemeGUID))
        sql.AppendFormat(" AND ACC.intUsername='{0}'", SqlValue(intUsername))
        sql.AppendFormat(" AND ACC.intpassword='{0}'", SqlValue(intPassword))
        Dim DT_temp As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql)
        'CHECK ACTIVE GROUP
        For Each DR In DT_temp.Select("GroupGUID>''")
            If groupIsActive(DR("GroupGUID")) Then
                ret = DR
                Exit For
            End If
        Next
        'OR OK IF NO GROUP
        If ret Is Nothing And DT_temp.Select("GroupGUID=''").Length > 0 Then
            ret = DT_temp.Select("GroupGUID=''")(0)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Looks up SIP credentials for a ticket in ak_credentials and copies them to the ByRef
    ''' outputs. It returns True only when a row was found and all three columns were read. Any
    ''' exception yields False, possibly after some outputs were already assigned.
    ''' </summary>
    Public Shared Function GetSipCredentialsFrom_ak_credentials(ByVal strTicket As String, ByRef strSIPUser As String, ByRef strSIPPassword As String, ByRef strSIPDisplayName As String) As Boolean
        Dim ret As Boolean = False
        ' The table name is a literal here and does not go through
        ' HelpersAutoprov.DB.GetTableName.
        Dim tableName As String = "ak_credentials"

        Try
            ' strTicket is passed as the row value and "strTicket" as the column to match.
            Dim dR As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(tableName, strTicket, "strTicket", "")
            If Not dR Is Nothing Then
                strSIPUser = dR("strSIPUser")
                strSIPPassword = dR("strSIPPassword")
                strSIPDisplayName = dR("strSIPDisplayName")
                ret = True
            End If
        Catch ex As Exception

        End Try

        ' ret becomes True only after all three assignments, so a failed read partway through
        ' still returns False.
        Return ret
    End Function

    ''' <summary>
    ''' Reports whether a licensing-window row exists for this scheme and machine. Add and Remove
    ''' below maintain these rows.
    ''' </summary>
    Public Shared Function check_show_licensing_window_HasEntry(ByVal schemeGUID As String, ByVal machineID As String) As Boolean
        Dim sql As String = String.Format("SchemeGUID='{0}' AND MachineID='{1}'", SqlValue(schemeGUID), SqlValue(machineID))
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_check_show_licensing_window)
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableName, sql) > 0
    End Function

    ''' <summary>
    ''' Inserts a licensing-window row for the scheme and machine with LicensingWindowShown 0. It
    ''' does not check HasEntry first, so calling it twice writes two rows unless SaveRow or the
    ''' table prevents that.
    ''' </summary>
    Public Shared Function check_show_licensing_window_AddEntry(ByVal schemeGUID As String, ByVal machineID As String) As Boolean
        Dim fVs As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
        fVs.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
        fVs.Add(New HelpersObnorelPublic.SQL2.FieldValue("MachineID", machineID))
        fVs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicensingWindowShown", 0))
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_check_show_licensing_window)
        ' An empty primary value with GUID as the key column leaves the row key to SaveRow.
        Return HelpersObnorelPublic.SQL2.SaveRow(tableName, fVs, strPrimaryKey:="GUID", oPrimaryValue:=String.Empty, bReplaceIfExists:=True)
    End Function

    ''' <summary>
    ''' No return type is declared, so VB returns the Boolean boxed as Object.
    ''' </summary>
    Public Shared Function check_show_licensing_window_RemoveEntry(ByVal schemeGUID As String, ByVal machineID As String)
        ' Or evaluates both sides, which is harmless here. Either value being empty or Nothing
        ' returns False before any delete, so a blank argument can never widen the DELETE.
        If (String.IsNullOrEmpty(schemeGUID) Or String.IsNullOrEmpty(machineID)) Then
            Return False
        End If
        Dim sql As New StringBuilder
        sql.AppendFormat("SchemeGUID='{0}' AND MachineID='{1}'", SqlValue(schemeGUID), SqlValue(machineID))
        Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_check_show_licensing_window)
        Return HelpersObnorelPublic.SQL2.DELETE_FROM_TABLE(tableName, sql)
    End Function


    ''' <summary>
    ''' License-key operations for phones and clients. Most of them delegate to the KeysLicense
    ''' types and use the shared dbTables names.
    ''' </summary>
    Public Class PhoneLicensing

        ''' <summary>
        ''' Moves every phone-id registration from prevMachineID to newMachineID and recomputes the
        ''' stored MD5 hex of the new ID. It returns False without touching the database when either
        ''' ID is empty or Nothing, or when the two are equal.
        ''' </summary>
        Public Shared Function UpdatePhoneID(ByVal newMachineID As String, ByVal prevMachineID As String) As Boolean
            If (newMachineID = "" Or prevMachineID = "" Or newMachineID = prevMachineID) Then Return False
            Dim sql As StringBuilder = New StringBuilder
            sql.AppendFormat("UPDATE {0}", dbTables.LicenseCodesPhoneIDs)
            ' The MD5 column is recomputed from the new ID so that it always describes the PhoneId
            ' written in the same statement.
            sql.AppendFormat(" SET PhoneId='{0}', MD5='{1}'", SqlValue(newMachineID), HelpersObnorelPublic.Crypt.MD5.MD5Hash(newMachineID, HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex))
            sql.AppendFormat(" WHERE PhoneId='{0}'", SqlValue(prevMachineID))
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' Picks the license a phone should use. With no candidate keys, it creates and registers a
        ''' trial key. Otherwise it prefers a valid non-test key with an open phone slot, then a
        ''' valid test key with an open slot or a reusable one. It returns at most one LicenseCode.
        ''' An empty list means nothing fits. ex is set only when the trial key cannot be saved.
        ''' </summary>
        Public Shared Function GetPhoneLicenses(ByVal xLicenseTrialDays As Integer, ByVal customerGUID As String, ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByRef ex As Exception) As List(Of Structures.LicenseCode)
            Dim Licenses As New List(Of Structures.LicenseCode)

            Dim license As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
            ' Candidate keys come from Autoprovisioning, which considers the scheme, the current
            ' machine ID and the previous one. The same query is repeated after a trial key is
            ' saved.
            Dim possibleLicenses As List(Of JugglerKey) = license.GetPossibleLicenseKeys(schemeGUID, machineID, prevMachineID, Nothing, Nothing, Nothing)
            If (possibleLicenses.Count = 0) Then
                'If there isn't any possible license, try to generate a trial one.
                Dim trialDays As Integer = Math.Max(xLicenseTrialDays, 7)
                ' The trial length starts at xLicenseTrialDays but at least 7; for example, 3
                ' becomes 7. When the scheme's profile exists, its trialDays replaces that value
                ' entirely, including values below 7.
                If (Not String.IsNullOrEmpty(schemeGUID)) Then
                    Dim prof As AutoprovProfile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)
                    If (prof IsNot Nothing) Then
                        Dim profScheme As AutoprovLibs.v2.Structures.DB.Scheme = prof.Scheme
                        trialDays = profScheme.trialDays
                    End If
                End If
                ' This generator is used only to create the trial key string. It is built with the
                ' resolved trial length and the three license tables.
                Dim licenseGenerator As AutoprovLibs.v1.KeysLicense = New AutoprovLibs.v1.KeysLicense(trialDays, "YOUR_LICENSE_SEED", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
                ' The trial customer number is TRIAL_ followed by ten digits (yyMMddHHmm) and four
                ' random letters, 20 characters in total.
                Dim customerNr As String = String.Format("TRIAL_{0:yyMMddHHmm}{1}", Now, HelpersObnorelPublic.Common.GetRandomString(4, HelpersObnorelPublic.Enums.RamdomType.Alphabetical))
                ' A fresh key is generated at Now. Its expiry is written separately as ValidUntil
                ' below.
                Dim trialKey As String = licenseGenerator.GenerateLicenseKey(True, Now, True)
                ' The trial expires trialDays after now. With 7 trial days, it becomes invalid one
                ' week later.
                Dim dtTrialExpires As Date = Now.AddDays(trialDays)
                Dim fvs As New ArrayList
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", customerGUID))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", customerNr))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", ""))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("BrandID", brandID))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("RequestedOn", Now))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", trialKey))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCounter", 1))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("Factor", 1))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsActive", 1))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsTestKey", 1))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("Billing", 1))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseDate", Now))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("ValidUntil", dtTrialExpires))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("Firstname", ""))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("Lastname", ""))
                fvs.Add(New HelpersObnorelPublic.SQL2.FieldValue("Company", ""))
                ' The row is saved under a new GUID with bReplaceIfExists False, marked active,
                ' billing and test key, with one license and factor 1.
                If (HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodes, fvs, strPrimaryKey:="GUID", oPrimaryValue:=HelpersObnorelPublic.Common.NewGUID(32), bReplaceIfExists:=False)) Then
                    ' An empty phone-id GUID is passed, so RegPhone registers this machine on the
                    ' new trial key without reusing an existing slot. The candidates are then
                    ' reloaded so the new key shows up.
                    license.RegPhone(String.Empty, trialKey, machineID, True)
                    possibleLicenses = license.GetPossibleLicenseKeys(schemeGUID, machineID, prevMachineID, Nothing, Nothing, Nothing)
                Else
                    ' The failure is reported through the ByRef ex, not thrown. possibleLicenses
                    ' stays empty, so the list returned is empty.
                    ex = New Exception("Could not save trial key into DB")
                End If
                ' Only the first candidate is returned. Normally that is the trial key just
                ' registered.
                If (possibleLicenses.Count > 0) Then
                    Dim tmp As JugglerKey = possibleLicenses(0)
                    Licenses.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(tmp))
                End If
            Else

                'GET ALL NOT DELETED, ACTIVE AND NOT EXPIRED
                Dim keys As List(Of JugglerKey) = possibleLicenses.FindAll(Function(x) Not x.Deleted _
                                                                           And x.IsActive _
                                                                           And (x.ValidUntil.Year = 1899 _
                                                                                Or x.ValidUntil >= Now))
                ' Non-test keys are tried first, in candidate order, among keys that are not
                ' deleted, active, and either unexpired or with a ValidUntil year of 1899. The
                ' first key with a phone-id entry whose PhoneStatus equals Nothing is chosen.
                For Each tmpKey As JugglerKey In keys.FindAll(Function(x) Not x.IsTestKey)
                    ' An open slot is an entry whose PhoneStatus equals Nothing. The key is
                    ' returned without registering anything here.
                    If (tmpKey.PhoneIDs.Find(Function(x) x.PhoneStatus = Nothing) IsNot Nothing) Then
                        'Register found directly
                        Licenses.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(tmpKey))
                        Exit For
                    End If
                Next

                ' Test keys are considered only when no non-test key had an open slot.
                If (Licenses.Count = 0) Then
                    'IF NO REGISTER FOUND, I WILL TRY TO FREE PHONEID OF DELETED USERS
                    For Each tmpKey As JugglerKey In keys.FindAll(Function(x) x.IsTestKey)
                        ' For a test key, an open slot wins immediately, as above. Failing that,
                        ' an entry with PhoneStatus 1 is reassigned to this machine.
                        If (tmpKey.PhoneIDs.Find(Function(x) x.PhoneStatus = Nothing) IsNot Nothing) Then
                            'Register found directly
                            Licenses.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(tmpKey))
                            Exit For
                        ElseIf (tmpKey.PhoneIDs.Find(Function(x) x.PhoneStatus = 1) IsNot Nothing) Then
                            'Check if it's there a free register from DELETED user
                            Dim freePhoneId As JugglerKey.JugglerKeyPhoneID = tmpKey.PhoneIDs.Find(Function(x) x.PhoneStatus = 1)
                            ' RegPhone moves that existing phone-id entry, identified by its GUID,
                            ' onto machineID. The key is then returned as converted from the
                            ' candidate already in memory.
                            license.RegPhone(freePhoneId.GUID, tmpKey.LicenseKey, machineID, True)
                            Licenses.Add(CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(tmpKey))
                            Exit For
                        End If
                    Next
                End If
            End If
            Return Licenses
        End Function

        ''' <summary>
        ''' Copies a JugglerKey and all its phone-id entries and parameters into a
        ''' Structures.LicenseCode. The entries are appended to the lists already held by the new
        ''' LicenseCode.
        ''' </summary>
        Private Shared Function CONVERT_JUGGLERKEY_to_STRUCTURESLICENSECODE(activationKey As JugglerKey) As Structures.LicenseCode
            Dim LicenseCode As New Structures.LicenseCode With {
            .GUID = activationKey.GUID,
                    .CustomerGUID = activationKey.CustomerGUID,
                    .SchemeGUID = activationKey.SchemeGUID,
                    .ShopArticleGUID = activationKey.ShopArticleGUID,
                    .ShopCustomerGUID = activationKey.ShopCustomerGUID,
                    .ShopInvoiceGUID = activationKey.ShopInvoiceGUID,
                    .InvoiceNumber = activationKey.InvoiceNumber,
                    .CustomerNumber = activationKey.CustomerNumber,
                    .CustomerNumber2 = activationKey.CustomerNumber2,
                    .Firstname = activationKey.Firstname,
                    .Lastname = activationKey.Lastname,
                    .Company = activationKey.Company,
                            .BrandID = activationKey.BrandID,
                            .LicenseKey = activationKey.LicenseKey,
                            .Deleted = activationKey.Deleted,
                            .IsActive = activationKey.IsActive,
                            .IsTestKey = activationKey.IsTestKey,
                            .LicenseCounter = activationKey.LicenseCounter,
                            .Factor = activationKey.Factor,
                            .LicenseDate = activationKey.LicenseDate,
                            .RequestedOn = activationKey.RequestedOn,
                            .ValidUntil = activationKey.ValidUntil,
                            .CreatedDate = activationKey.CreatedDate,
                            .ChangedDate = activationKey.ChangedDate
                            }
            ' One LicenseCodePhoneId is added per registration on the key, carrying its status,
            ' MD5 and client details.
            For Each phoneId As JugglerKey.JugglerKeyPhoneID In activationKey.PhoneIDs
                LicenseCode.LicenseCodePhoneIds.Add(New Structures.LicenseCodePhoneId With {
                                                    .GUID = phoneId.GUID,
                                                    .LicenseKey = phoneId.LicenseKey,
                                                    .PhoneStatus = phoneId.PhoneStatus,
                                                    .PhoneId = phoneId.PhoneId,
                                                    .MD5 = phoneId.MD5,
                                                    .CreatedDate = phoneId.CreatedDate,
                                                    .LastVersionUpdate = phoneId.LastVersionUpdate,
                                                    .LocalIP = phoneId.LocalIP,
                                                    .SoftwareVersion = phoneId.SoftwareVersion,
                                                    .WinUser = phoneId.WinUser
                                                    })
            Next
            ' Parameters are copied as name/value pairs in the key's order.
            For Each param As AutoprovLibs.v2.libParams.AprParam In activationKey.Params
                LicenseCode.LicenseCodeParams.Add(New Structures.LicenseCodeParam With {
                                                  .Name = param.Name,
                                                  .Value = param.Value})
            Next
            Return LicenseCode
        End Function

        ''' <summary>
        ''' Ignores all of its arguments and returns a list holding one default LicenseCode. ex is
        ''' never set.
        ''' </summary>
        <Obsolete>
        Public Shared Function GetPhoneLicenses___OBSOLETE(ByVal customerGUID As String, ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByRef ex As Exception) As List(Of Structures.LicenseCode)
            Dim Licenses As New List(Of Structures.LicenseCode)
            Licenses.Add(New Structures.LicenseCode)
            Return Licenses
        End Function

        ''' <summary>
        ''' Loads one license by scheme and key, after first moving any registration from
        ''' prevMachineID to machineID. For an existing key, it fills in the phone IDs and
        ''' parameters. It adjusts LicenseCounter by Factor for keys with a ValidUntil year of 1899.
        ''' brandID is not used.
        ''' </summary>
        Public Shared Function GetPhoneLicense(ByVal schemeGUID As String, ByVal machineID As String, ByVal prevMachineID As String, ByVal brandID As Integer, ByVal licenseKey As String) As Structures.LicenseCode
            ' Running the phone-ID move first means the phone-id list loaded below already shows
            ' this machine under its new ID.
            UpdatePhoneID(machineID, prevMachineID)
            Dim sqlWhere As String = String.Format("SchemeGUID='{0}' AND LicenseKey='{1}'", SqlValue(schemeGUID), SqlValue(licenseKey))
            Dim DR_license As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(dbTables.LicenseCodes, sqlWhere, True)
            ' DataRowToGeneric maps the row to a LicenseCode. The LicenseKey check below treats an
            ' empty key as no license found.
            Dim ret As Structures.LicenseCode = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.LicenseCode)(DR_license)
            ' Phone IDs and parameters are loaded only for a non-empty key. Otherwise ret keeps
            ' whatever DataRowToGeneric produced.
            If (ret.LicenseKey > "") Then
                Dim DT_licenseCodePhoneIds As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, String.Format("LicenseKey='{0}'", SqlValue(ret.LicenseKey)), "")
                ret.LicenseCodePhoneIds = CType(HelpersObnorelPublic.Data.DataTableToList(Of Structures.LicenseCodePhoneId)(DT_licenseCodePhoneIds), List(Of Structures.LicenseCodePhoneId))
                Dim DR_licenseCodeParams As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(dbTables.LicenseCodesParams, String.Format("LicenseCodeGUID='{0}'", SqlValue(Convert.ToString(ret.GUID))), True)
                Dim tmp As Structures.LicenseCodeParams = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.LicenseCodeParams)(DR_licenseCodeParams)
                ' Parameters are stored as one text value with Environment.NewLine-separated
                ' name=value lines.
                Dim params As String() = Split(tmp.Params, Environment.NewLine)
                For Each param As String In params
                    If (param > "" AndAlso param.IndexOf("=") > -1) Then
                        ' Each line is split at the first '=', so "Max=5=x" gives Name "Max" and
                        ' Value "5=x". Lines that are empty or have no '=' are skipped.
                        ret.LicenseCodeParams.Add(New Structures.LicenseCodeParam With {.Name = param.Substring(0, param.IndexOf("=")), .Value = param.Substring(param.IndexOf("=") + 1)})
                    End If
                Next
            End If
            ' For a ValidUntil year of 1899, the counter is multiplied by Factor and rounded up.
            ' Counter 3 with Factor 1.5 gives 4.5, which becomes 5. Other keys keep their stored
            ' counter.
            ret.LicenseCounter = IIf(ret.ValidUntil.Year = 1899, Math.Ceiling(ret.LicenseCounter * ret.Factor), ret.LicenseCounter)
            Return ret
        End Function

        ''' <summary>
        ''' Registers machineID on a license key, or on the phone-id entry given by phoneIdGUID,
        ''' through Autoprovisioning.RegPhone and returns its result. It must run inside an ASP.NET
        ''' request: HttpContext.Current and the application variable must both exist, or the
        ''' property access throws.
        ''' </summary>
        Public Shared Function RegisterPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
            ' The server license is read from application state. Only its trial days are used, to
            ' construct the KeysLicense below.
            Dim ServerLic As ServerLicense.Lic = CType(HttpContext.Current.Application("AppVarName_License"), ServerLicense.Lic)
            Dim license As New AutoprovLibs.v1.KeysLicense(ServerLic.Licensing.TrialDays, "YOUR_LICENSE_SEED", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
            Dim autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
            ' The registration itself, and the Boolean returned, come from
            ' Autoprovisioning.RegPhone.
            Return autoprov.RegPhone(phoneIdGUID, licenseKey, machineID, setInitiated)
        End Function

        ''' <summary>
        ''' Mirror of RegisterPhone that calls UnregPhone instead, with the same request-context
        ''' requirement.
        ''' </summary>
        Public Shared Function UnregisterPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal machineID As String, ByVal setInitiated As Boolean) As Boolean
            Dim ServerLic As ServerLicense.Lic = CType(HttpContext.Current.Application("AppVarName_License"), ServerLicense.Lic)
            Dim license As New AutoprovLibs.v1.KeysLicense(ServerLic.Licensing.TrialDays, "YOUR_LICENSE_SEED", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs, dbTables.LicenseCodesParams)
            Dim autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
            Return autoprov.UnregPhone(phoneIdGUID, licenseKey, machineID, setInitiated)
        End Function

        ''' <summary>
        ''' Removes a license entirely, in one SQL batch. It first copies the license row and its
        ''' phone IDs into the INTERNAL_removed archive tables, then deletes the license, its phone
        ''' IDs and its parameters. When asked, it also notifies the fallback server. It returns
        ''' ExecuteCommand's result for the batch.
        ''' </summary>
        Public Shared Function SUPERADMIN_RemoveLicense(ByVal xLicense As ServerLicense.Lic, ByVal licenseGUID As String, ByVal licenseKey As String, ByVal sendRemovalToFallback As Boolean) As Boolean
            Dim sql As New StringBuilder
            ' The INSERT ... SELECT * copies must run before the DELETEs, or they would find
            ' nothing to archive. SELECT * also requires each archive table to have the same
            ' column layout as its source. Parameters are deleted without being archived.
            sql.AppendFormat("INSERT INTO {0} SELECT * FROM {1} WHERE GUID='{2}';", dbTables.license_INTERNAL_removed_keys, dbTables.LicenseCodes, SqlValue(licenseGUID))
            sql.AppendLine()
            sql.AppendFormat("INSERT INTO {0} SELECT * FROM {1} WHERE LicenseKey='{2}';", dbTables.license_INTERNAL_removed_phoneids, dbTables.LicenseCodesPhoneIDs, SqlValue(licenseKey))
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM {0} WHERE GUID='{1}';", dbTables.LicenseCodes, SqlValue(licenseGUID))
            sql.AppendLine()
            ' Phone IDs are matched by licenseKey, while the license row and its parameters are
            ' matched by licenseGUID. The caller must pass a matching GUID and key pair.
            sql.AppendFormat("DELETE FROM {0} WHERE LicenseKey='{1}';", dbTables.LicenseCodesPhoneIDs, SqlValue(licenseKey))
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM {0} WHERE LicenseCodeGUID='{1}';", dbTables.LicenseCodesParams, SqlValue(licenseGUID))
            ' The fallback notification is sent before the local batch runs, so it goes out
            ' whether or not the local delete succeeds.
            If (sendRemovalToFallback) Then
                HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseRemovalToFallback(30, xLicense.serverGUID, xLicense.fallbackServerGUID, licenseGUID, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
            End If
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
        End Function

        ''' <summary>
        ''' Wipes every trace of a license key in a scheme: phone IDs, the license row, license
        ''' requests, their history and terminations. It then sends the reset to the fallback
        ''' server. ret.TaskDone reports the local delete only.
        ''' </summary>
        Public Shared Function ResetLicense(ByVal xLicense As ServerLicense.Lic, ByVal schemeGUID As String, ByVal licenseKey As String) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim ret As New AutoprovSharedLibs.Licenser.RequestLicense With {.LicenseKey = licenseKey}
            ' An empty key is rejected with error 101 before any SQL runs.
            If (licenseKey = "") Then
                ret.Exception = New AutoprovSharedLibs.Licenser.RequestLicense.OBJ_Exception(AutoprovSharedLibs.Enums.ErrorTypes.Licenseing.PhoneLicenseIsNotCorrect_101)
                Return ret
            End If
            Dim sql As New StringBuilder
            ' Phone IDs are deleted by key alone, while the other tables also filter on
            ' schemeGUID. These table names are literals and do not go through GetTableName.
            sql.AppendFormat("DELETE FROM ninja_keys_license_codes_phoneids WHERE LicenseKey='{0}';", SqlValue(licenseKey))
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM ninja_keys_license_codes WHERE schemeGUID='{0}' AND LicenseKey='{1}';", SqlValue(schemeGUID), SqlValue(licenseKey))
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM ninja_keys_request_license WHERE schemeGUID='{0}' AND LicenseKey='{1}';", SqlValue(schemeGUID), SqlValue(licenseKey))
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM ninja_keys_request_license_history WHERE schemeGUID='{0}' AND LicenseKey='{1}';", SqlValue(schemeGUID), SqlValue(licenseKey))
            sql.AppendLine()
            sql.AppendFormat("DELETE FROM ninja_keys_request_license_terminations WHERE schemeGUID='{0}' AND LicenseKey='{1}';", SqlValue(schemeGUID), SqlValue(licenseKey))

            ' All five DELETEs go out as one newline-separated command.
            ret.TaskDone = HelpersObnorelPublic.SQL2.ExecuteCommand(sql)
            ' Sent after the local batch, whatever its result.
            HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseReset(30, xLicense.serverGUID, xLicense.fallbackServerGUID, schemeGUID, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
            Return ret
        End Function

    End Class

    ''' <summary>
    ''' Reporting queries over license data.
    ''' </summary>
    Public Class Stats

        ''' <summary>
        ''' Returns, per scheme, how many billable licenses exist (LicensesQty) and the sum of their
        ''' LicenseCounter (LicensesSum). Only active, non-deleted, non-test keys with Billing=1 are
        ''' counted, and results are ordered by scheme description.
        ''' </summary>
        Public Shared Function GetLicenseCounters(ByVal allAvailableSchemes As Boolean, ByVal schemeGUIDs As ArrayList) As List(Of Structures.StatsLicensesCounters)
            ' ------------------ tables to read
            Dim tables As New ArrayList
            ' An implicit join of license codes and schemes. The join condition is the
            ' SCH.GUID=LIC.SchemeGUID term added to the WHERE list.
            With tables
                .Add("ninja_keys_license_codes As LIC")
                .Add("ninja_schemes As SCH")
            End With
            ' ------------------ columns to read
            Dim columns As New ArrayList
            With columns
                .Add("SCH.GUID AS SchemeGUID")
                .Add("SCH.Description AS SchemeDescription")
                ' COUNT(*) counts license rows per scheme. The SUM adds their LicenseCounter
                ' values without applying Factor.
                .Add("COUNT(*) As `LicensesQty`")
                .Add("SUM(LIC.LicenseCounter) As `LicensesSum`")

            End With
            ' ------------------ WHERE construction
            Dim arrWHERE As New ArrayList
            With arrWHERE
                ' When the caller does not ask for all schemes and gives none, a single empty GUID
                ' is substituted. The IN ('') filter then matches only a scheme with an empty
                ' GUID, never every scheme.
                If Not allAvailableSchemes Then
                    If (schemeGUIDs Is Nothing OrElse schemeGUIDs.Count = 0) Then
                        schemeGUIDs = New ArrayList
                        schemeGUIDs.Add("")
                    End If
                End If
                ' With allAvailableSchemes True, any GUIDs passed in still restrict the result.
                ' Only True with no GUIDs leaves out the IN clause and covers every scheme.
                If (Not schemeGUIDs Is Nothing AndAlso schemeGUIDs.Count > 0) Then
                    Dim safeSchemeGUIDs As New ArrayList
                    For Each schemeGUID As Object In schemeGUIDs
                        safeSchemeGUIDs.Add(SqlValue(Convert.ToString(schemeGUID)))
                    Next
                    ' Each GUID is escaped with SqlValue before being joined into the IN list.
                    .Add(String.Format("SCH.GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(safeSchemeGUIDs, ",", "'", "'")))
                End If
                .Add("SCH.GUID=LIC.SchemeGUID ")
                .Add("LIC.IsTestKey=0")
                .Add("LIC.Billing=1")
                .Add("LIC.IsActive=1")
                .Add("LIC.Deleted=0")
            End With
            ' ------------------ transform ArrayLists into String trough Common.ArrayToString() method
            Dim strT As String = HelpersObnorelPublic.Common.ArrayToString(tables, ", ")
            Dim strC As String = HelpersObnorelPublic.Common.ArrayToString(columns, ", ")
            Dim strW As String = HelpersObnorelPublic.Common.ArrayToString(arrWHERE, " AND ")
            ' GROUP BY is appended to the WHERE text because SELECT_FROM_TABLE takes only a single
            ' condition string. This grouping is what makes COUNT and SUM per scheme.
            strW &= " GROUP BY SCH.GUID"

            ' Arguments, in order: the joined tables, the column list, SCH.Description ascending
            ' as the order, then the WHERE-plus-GROUP BY text.
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(strT, strC, "SCH.Description", HelpersObnorelPublic.SQL2.OrderBY.ASC, strW, 0)
            ' Each result row is mapped by column name onto StatsLicensesCounters: SchemeGUID,
            ' SchemeDescription, LicensesQty and LicensesSum.
            Return HelpersObnorelPublic.Data.DataTableToList(Of Structures.StatsLicensesCounters)(dt)
        End Function

    End Class

End Class

End Namespace
