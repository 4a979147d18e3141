' Builds and runs read-only SQL queries for poll data, brand salts, profiles, scheme files and
' license sync sets. Table names are resolved once into the shared fields of the private dbTables
' class, and each query here reads its table name from there. Poll filters use
' Common.FieldDateLimit for a date cut-off that matches the backend. Sync filters format dates
' with MySqlDate. Results come back either as DataTables collected into a DataSet or as typed
' lists mapped through DataTableToList. Filters are built as SQL text, with string values quoted
' and escaped inline or joined into quoted IN lists.
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2.Structures
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Partial Public Class Queries

#Region "Internal classes"

    Partial Private Class Common
        ''' <summary>
        ''' Builds a "field &gt; now" condition whose date literal is written in the form the active
        ''' backend expects: quoted for MySQL, wrapped in # for OleDB, and unquoted for SQLite. Rows
        ''' whose limit lies in the past drop out. It reads Now on each call, so the cut-off is the
        ''' moment the query is built.
        ''' </summary>
        Friend Shared Function FieldDateLimit(fieldName As String) As String
            Dim ret As String = ""

            ' A backend type not listed below leaves ret as an empty string.
            Select Case SQL2.GetDbType()
                Case SQL2.dbTypes.MySql
                    ret = String.Format("{0}>'{1}'", fieldName, HelpersObnorelPublic.Common.MySqlDate(Now, True))
                Case SQL2.dbTypes.OleDB
                    ret = String.Format("{0}>#{1}#", fieldName, HelpersObnorelPublic.Common.OleDbDate(Now, True))
                Case SQL2.dbTypes.SQLite
                    ret = String.Format("{0}>{1}", fieldName, HelpersObnorelPublic.Common.SQLiteDate(Now))
            End Select

            Return ret
        End Function

    End Class

    ''' <summary>
    ''' Each field is resolved once, when the class is first used, and is not refreshed afterwards.
    ''' A table-name change made later at run time is not seen by these fields.
    ''' </summary>
    Private Class dbTables
        Friend Shared Agents As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
        Friend Shared Schemes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Friend Shared Files As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files)
        Friend Shared Groups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Friend Shared Accounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Friend Shared Params As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
        Friend Shared PollReload As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)
        Friend Shared PollMessages As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
        Friend Shared MessageEditor As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)
        Friend Shared LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Friend Shared LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared LicenseCodesLogs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
        Friend Shared Sync_PhoneIds_Deletes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_deletes)
        Friend Shared KeysRequestLicense As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license)
        Friend Shared KeysRequestLicenseHistory As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_history)
        Friend Shared KeysRequestLicenseTerminations As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_terminations)

    End Class

#End Region

    Public Class GlobalQueries

        ''' <summary>
        ''' An empty filter is passed, so no condition narrows the agents. Which GUID comes back
        ''' depends on the row the scalar helper reads first.
        ''' </summary>
        Public Shared Function GetFirstAgentGUID() As String
            Dim ret As String = ""

            ret = SQL2.SELECT_SCALAR_FROM_TABLE(dbTables.Agents, "GUID", "", GetType(String))

            Return ret
        End Function

        ''' <summary>
        ''' Loads the poll data in a chain. Active, non-deleted schemes give their GUIDs to the
        ''' group query, and the groups give their GUIDs to the account query. Reloads and messages
        ''' are limited to the active schemes and to date limits that have not passed. Message
        ''' editors are then loaded for the GUIDs that the messages reference.
        ''' </summary>
        Public Shared Function GetPollData() As DataSet
            Dim ret As New DataSet("PollData")

            Dim fields As String
            Dim filter As String
            Dim dt As DataTable
            Dim dtGroups As DataTable
            Dim dtAccounts As DataTable
            Dim dtPollReloads As DataTable
            Dim dtPollMessages As DataTable
            Dim dtMessageEditors As DataTable

            fields = "GUID, pollIndex, priorPoll, pollTimer, maxLicences, ValidUntil"
            filter = "active=1 AND Deleted=0"

            ' The empty optional arguments skip the middle parameters, so the filter lands in its
            ' fifth-position parameter.
            dt = SQL2.SELECT_FROM_TABLE(dbTables.Schemes, fields, , , filter)

            Dim ids As New ArrayList

            For Each dr As DataRow In dt.Rows
                ids.Add(dr("GUID"))
            Next
            ' A single empty GUID keeps the IN list from being empty, which would not be valid
            ' SQL. With no active schemes, the list becomes IN ('') and matches only rows whose
            ' SchemeGUID is empty.
            If ids.Count = 0 Then ids.Add("")

            Dim schemeIDs As String = HelpersObnorelPublic.Common.ArrayToString(ids, ",", "'", "'")

            fields = "GUID, SchemeGUID, pollIndex, priorPoll"

            ' Groups are limited to active schemes, so a group under an inactive or deleted scheme
            ' is dropped even when the group itself is active.
            filter = String.Format("active=1 AND Deleted=0 AND SchemeGUID IN ({0})", schemeIDs)

            dtGroups = SQL2.SELECT_FROM_TABLE(dbTables.Groups, fields, , , filter)

            ids = New ArrayList

            For Each dr As DataRow In dtGroups.Rows
                ids.Add(dr("GUID"))
            Next
            ' Same placeholder as for schemes, so an empty group set still yields a valid filter.
            If ids.Count = 0 Then ids.Add("")

            Dim groupIDs As String = HelpersObnorelPublic.Common.ArrayToString(ids, ",", "'", "'")

            fields = "GUID, SchemeGUID, GroupGUID, pollIndex"

            ' Accounts are filtered by group only. An active account passes only if its group
            ' passed the scheme filter above.
            filter = String.Format("active=1 AND Deleted=0 AND GroupGUID IN ({0})", groupIDs)

            dtAccounts = SQL2.SELECT_FROM_TABLE(dbTables.Accounts, fields, , , filter)

            'PollReloads
            fields = "GUID, SchemeGUID, AccountGUID, PollActionID, PollDateLimit"

            ' PollActionID>'' drops rows whose action is empty or NULL. As with messages, only
            ' reloads of the active schemes are kept.
            filter = String.Format("SchemeGUID IN ({0}) AND PollActionID>'' AND {1}", schemeIDs, Common.FieldDateLimit("PollDateLimit"))

            dtPollReloads = SQL2.SELECT_FROM_TABLE(dbTables.PollReload, fields, , , filter)

            'PollMessage
            fields = "GUID, MessageEditorGUID, SchemeGUID, GroupGUID, AccountGUID, PollMessageID, MessageDateLimit, CreatedDate"

            ' Messages are filtered by scheme and date limit only, not by the group or account
            ' lists built above.
            filter = String.Format("SchemeGUID IN ({0}) AND PollMessageID>'' AND {1}", schemeIDs, Common.FieldDateLimit("MessageDateLimit"))

            dtPollMessages = SQL2.SELECT_FROM_TABLE(dbTables.PollMessages, fields, , , filter)

            'MessageEditor for immediate messages (with PollMessageID)
            Dim arrMessageEditorGUIDs As New ArrayList
            For Each dr As DataRow In dtPollMessages.Rows
                arrMessageEditorGUIDs.Add(dr("MessageEditorGUID"))
            Next
            ' With no live messages, the editor query becomes GUID IN ('') and returns no editors
            ' unless a row has an empty GUID.
            If arrMessageEditorGUIDs.Count = 0 Then arrMessageEditorGUIDs.Add("")

            fields = "*"

            ' All editor columns are selected ("*"), so the PollMessageEditor table's shape
            ' follows the database schema.
            filter = String.Format("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(arrMessageEditorGUIDs, ",", "'", "'"))

            dtMessageEditors = SQL2.SELECT_FROM_TABLE(dbTables.MessageEditor, fields, , , filter)

            ' Each table is renamed right after it is added, using the last index. This order of
            ' adds fixes the table order and names that readers of the DataSet see.
            ret.Tables.Add(dt)
            ret.Tables(ret.Tables.Count - 1).TableName = "PollSchemes"
            ret.Tables.Add(dtGroups)
            ret.Tables(ret.Tables.Count - 1).TableName = "PollGroups"
            ret.Tables.Add(dtAccounts)
            ret.Tables(ret.Tables.Count - 1).TableName = "PollAccounts"
            ret.Tables.Add(dtPollReloads)
            ret.Tables(ret.Tables.Count - 1).TableName = "PollReloads"
            ret.Tables.Add(dtPollMessages)
            ret.Tables(ret.Tables.Count - 1).TableName = "PollMessages"
            ret.Tables.Add(dtMessageEditors)
            ret.Tables(ret.Tables.Count - 1).TableName = "PollMessageEditor"

            Return ret
        End Function

        ''' <summary>
        ''' Returns one entry per brand scheme that has a non-empty ParamSalt value in its params
        ''' rows of type EditorCustomParams.
        ''' </summary>
        Public Shared Function GetBrandsParamSalts() As List(Of Structures.BrandParamSalt)
            Dim sSQL As New Text.StringBuilder

            Dim ret As New List(Of Structures.BrandParamSalt)

            ' The implicit join pairs each brand scheme with its params rows. A scheme with
            ' several matching params rows can therefore produce several entries.
            sSQL.AppendFormat("SELECT SCH.GUID, PAR.params FROM {0} AS SCH, {1} AS PAR", Queries.dbTables.Schemes, Queries.dbTables.Params)
            sSQL.Append(" WHERE SCH.GUID=PAR.SchemeGUID")
            sSQL.Append(" AND SCH.IsBrand=1")
            sSQL.AppendFormat(" AND PAR.paramsType={0}", CInt(AutoprovConsts.ParamsTypes.EditorCustomParams))
            ' Each backslash becomes four. On a backend such as MySQL, backslash is an escape both
            ' in string literals and in LIKE patterns, so the four collapse back to one literal
            ' backslash. The pattern then matches the text \WebApp\ParamSalt anywhere in params.
            ' This LIKE is only a pre-filter; the real value is read below.
            sSQL.AppendFormat(" AND PAR.params LIKE '%{0}%'", Replace("\WebApp\ParamSalt", "\", "\\\\"))

            Dim dt As DataTable

            dt = SQL2.GetDataTable(sSQL)

            For Each dr As DataRow In dt.Rows
                Dim cleanParams As String
                Dim paramSalt As String

                ' The raw params text is cleaned first, and the salt is then looked up by its path
                ' using the params separator.
                cleanParams = Params.GetCleanParams(dr("params"), False)
                paramSalt = Params.GetParamValue(cleanParams, "\WebApp\ParamSalt", Params.paramsListDelimiter.ParamsSeparator)

                ' In Visual Basic, a Nothing string compares equal to "", so this test skips both
                ' a missing salt and an empty one.
                If paramSalt > "" Then
                    Dim item As New Structures.BrandParamSalt(CStr(dr("GUID")), paramSalt)

                    ret.Add(item)
                End If
            Next

            Return ret
        End Function

        ''' <summary>
        ''' Loads all non-deleted schemes and all non-deleted params rows without joining them.
        ''' Profiles.GetAllProfiles does the pairing.
        ''' </summary>
        Public Shared Function GetAllProfiles() As List(Of Structures.AutoprovProfile)
            Dim dtSchemes As DataTable
            Dim dtParams As DataTable

            ' In this overload the second argument is the filter, unlike the fields-first calls
            ' elsewhere in the file.
            dtSchemes = SQL2.SELECT_FROM_TABLE(Queries.dbTables.Schemes, "Deleted=0", "")
            dtParams = SQL2.SELECT_FROM_TABLE(Queries.dbTables.Params, "Deleted=0", "")

            Return Profiles.GetAllProfiles(dtSchemes, dtParams)
        End Function

    End Class

    Public Class DB
        Public Class Files

            ''' <summary>
            ''' Returns at most one file per FileName for the scheme. Setting withFilesBytes to
            ''' False leaves out the FileBytes column, so the heavy content is not transferred.
            ''' </summary>
            Public Shared Function GetFiles(schemeGUID As String, withFilesBytes As Boolean) As List(Of Structures.DB.File)
                Dim ret As List(Of Structures.DB.File)

                Dim arr As New ArrayList

                arr.Add("GUID")
                arr.Add("SchemeGUID")
                arr.Add("FileName")
                arr.Add("FileSize")
                arr.Add("FileDate")
                arr.Add("CreatedDate")
                If withFilesBytes Then
                    arr.Add("FileBytes")
                End If

                Dim sFields As String = HelpersObnorelPublic.Common.ArrayToString(arr, ",")

                ' Backslashes and single quotes in the GUID are doubled so the value stays inside
                ' its quoted literal. LENGTH(FileBytes)>0 is checked even when FileBytes is not
                ' selected, so empty uploads never appear.
                Dim sFilter As String = String.Format("SchemeGUID='{0}' AND LENGTH(FileName)>0 AND LENGTH(FileBytes)>0", Replace(Replace(schemeGUID, "\", "\\"), "'", "''"))

                Dim dt As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(Queries.dbTables.Files, sFields, , , sFilter)

                ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.File)(dt)

                Dim returnOnly As New List(Of Structures.DB.File)

                'export the latest version of each file
                ret.Sort(
                        Function(x, y) y.FileDate.CompareTo(x.FileDate)
                        )
                ' The list is sorted newest first, so the first row seen for a name is its latest
                ' version. For example, with two a.cfg rows, the newer one is added and the older
                ' one finds a match and is skipped. The Find call is linear, so the cost grows
                ' with the square of the row count. List.Sort is not stable, so the kept row among
                ' equal FileDates is not fixed.
                ret.ForEach(Sub([file])
                                Dim item As Structures.DB.File = returnOnly.Find(Function(x) x.FileName = [file].FileName)
                                If item Is Nothing Then returnOnly.Add([file])
                            End Sub)

                Return returnOnly
            End Function

        End Class

        Public Class Params

        End Class
    End Class

    Partial Public Class Sync

        ''' <summary>
        ''' Loads one license key with its params and phone IDs in a single batch of three
        ''' statements. Params are reached through the codes' GUIDs via a subquery, while phone IDs
        ''' are matched on LicenseKey directly.
        ''' </summary>
        Public Shared Function GetLicenses(licenseKey As String) As Structures.Sync.SyncResponse
            Dim ret As New Structures.Sync.SyncResponse

            Dim sSQL As New Text.StringBuilder

            ' Backslashes and single quotes are doubled so the key stays inside its quoted
            ' literal. The same escaped value is reused in all three statements.
            Dim safeKey As String = Replace(Replace(licenseKey, "\", "\\"), "'", "''")

            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE LicenseKey='{1}';",
                                          dbTables.LicenseCodes, safeKey))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE LicenseCodeGUID IN (SELECT GUID FROM {1} WHERE LicenseKey='{2}');",
                                          dbTables.LicenseCodesParams, dbTables.LicenseCodes, safeKey))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE LicenseKey='{1}';",
                                           dbTables.LicenseCodesPhoneIDs, safeKey))

            ' The names are given to the result sets in order. This array must list the tables in
            ' the same order as the SELECT statements above, or the lists below read the wrong
            ' result set.
            Dim arrTables() As String = {
            dbTables.LicenseCodes,
            dbTables.LicenseCodesParams,
            dbTables.LicenseCodesPhoneIDs
        }
            Dim ds As DataSet = SQL2.GetDataSet(sSQL.ToString(), arrTables)

            ret.LicenseCodes = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes)(ds.Tables(dbTables.LicenseCodes))
            ret.LicenseCodesParams = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_params)(ds.Tables(dbTables.LicenseCodesParams))
            ret.LicenseCodesPhoneIDs = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_phoneids)(ds.Tables(dbTables.LicenseCodesPhoneIDs))

            Return ret
        End Function

        ''' <summary>
        ''' Returns every license code, params row, phone ID row and phone-ID deletion with
        ''' RoboTimeStamp strictly after timeStamp. A row stamped exactly at timeStamp is left out.
        ''' </summary>
        Public Shared Function GetLicenses(timeStamp As Date) As Structures.Sync.SyncResponse
            Dim ret As New Structures.Sync.SyncResponse

            ' The timestamp is formatted once as a MySQL date string and reused in all four
            ' filters.
            Dim tstStr As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)

            Dim sSQL As New Text.StringBuilder

            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                          dbTables.LicenseCodes, tstStr))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                          dbTables.LicenseCodesParams, tstStr))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                           dbTables.LicenseCodesPhoneIDs, tstStr))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                           dbTables.Sync_PhoneIds_Deletes, tstStr))

            ' The order must match the four statements. The fourth name maps the deletions result
            ' set to PhoneIdsDeletes.
            Dim arrTables() As String = {
            dbTables.LicenseCodes,
            dbTables.LicenseCodesParams,
            dbTables.LicenseCodesPhoneIDs,
            dbTables.Sync_PhoneIds_Deletes
        }
            Dim ds As DataSet = SQL2.GetDataSet(sSQL.ToString(), arrTables)

            ret.LicenseCodes = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes)(ds.Tables(dbTables.LicenseCodes))
            ret.LicenseCodesParams = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_params)(ds.Tables(dbTables.LicenseCodesParams))
            ret.LicenseCodesPhoneIDs = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_phoneids)(ds.Tables(dbTables.LicenseCodesPhoneIDs))
            ret.PhoneIdsDeletes = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.sync_phoneids_deletes)(ds.Tables(dbTables.Sync_PhoneIds_Deletes))

            Return ret
        End Function

        ''' <summary>
        ''' Runs the same four queries and the same mapping as the timestamp overload of
        ''' GetLicenses.
        ''' </summary>
        <Obsolete()>
        Public Shared Function GetLicenses___OBSOLETE(timeStamp As Date) As Structures.Sync.SyncResponse
            Dim ret As New Structures.Sync.SyncResponse

            Dim tstStr As String = HelpersObnorelPublic.Common.MySqlDate(timeStamp, True)

            Dim sSQL As New Text.StringBuilder

            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                          dbTables.LicenseCodes, tstStr))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                          dbTables.LicenseCodesParams, tstStr))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                           dbTables.LicenseCodesPhoneIDs, tstStr))
            sSQL.AppendLine(String.Format("SELECT * FROM {0} WHERE RoboTimeStamp>'{1}';",
                                           dbTables.Sync_PhoneIds_Deletes, tstStr))

            Dim arrTables() As String = {
            dbTables.LicenseCodes,
            dbTables.LicenseCodesParams,
            dbTables.LicenseCodesPhoneIDs,
            dbTables.Sync_PhoneIds_Deletes
        }
            Dim ds As DataSet = SQL2.GetDataSet(sSQL.ToString(), arrTables)

            ret.LicenseCodes = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes)(ds.Tables(dbTables.LicenseCodes))
            ret.LicenseCodesParams = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_params)(ds.Tables(dbTables.LicenseCodesParams))
            ret.LicenseCodesPhoneIDs = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_phoneids)(ds.Tables(dbTables.LicenseCodesPhoneIDs))
            ret.PhoneIdsDeletes = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.sync_phoneids_deletes)(ds.Tables(dbTables.Sync_PhoneIds_Deletes))

            Return ret
        End Function

        ''' <summary>
        ''' The timestamp and GUID overloads below follow one pattern per table. Timestamp overloads
        ''' return rows changed strictly after the given time, formatted as a MySQL date.
        ''' </summary>
        Public Shared Function GetLicenseCodes(timeStamp As Date) As List(Of Structures.DB.ninja_keys_license_codes)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes)
            Dim sFilter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodes, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes)(dt)

            Return ret
        End Function

        ''' <summary>
        ''' An empty GUID list returns an empty list without querying, unlike GetPollData, which
        ''' uses an empty-string placeholder.
        ''' </summary>
        Public Shared Function GetLicenseCodes(arrGUIDs As ArrayList) As List(Of Structures.DB.ninja_keys_license_codes)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes)

            If arrGUIDs.Count = 0 Then
                Return New List(Of Structures.DB.ninja_keys_license_codes)
            End If

            ' The GUIDs are joined as quoted, comma-separated values inside the IN clause,
            ' matching the form used for the poll ID lists.
            Dim sFilter As String = String.Format("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(arrGUIDs, ",", "'", "'"))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodes, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes)(dt)

            Return ret
        End Function

        Public Shared Function GetLicenseCodesParams(timeStamp As Date) As List(Of Structures.DB.ninja_keys_license_codes_params)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes_params)
            Dim sFilter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesParams, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_params)(dt)

            Return ret
        End Function

        ''' <summary>
        ''' Matches params rows by their own GUID, not by LicenseCodeGUID, so the caller must pass
        ''' params-row GUIDs.
        ''' </summary>
        Public Shared Function GetLicenseCodesParams(arrGUIDs As ArrayList) As List(Of Structures.DB.ninja_keys_license_codes_params)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes_params)

            If arrGUIDs.Count = 0 Then
                Return New List(Of Structures.DB.ninja_keys_license_codes_params)
            End If

            Dim sFilter As String = String.Format("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(arrGUIDs, ",", "'", "'"))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesParams, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_params)(dt)

            Return ret
        End Function

        Public Shared Function GetLicenseCodesPhoneIDs(timeStamp As Date) As List(Of Structures.DB.ninja_keys_license_codes_phoneids)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes_phoneids)
            Dim sFilter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_phoneids)(dt)

            Return ret
        End Function

        ''' <summary>
        ''' Matches phone ID rows by their own GUID. An empty list again returns an empty list
        ''' without querying.
        ''' </summary>
        Public Shared Function GetLicenseCodesPhoneIDs(arrGUIDs As ArrayList) As List(Of Structures.DB.ninja_keys_license_codes_phoneids)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes_phoneids)

            If arrGUIDs.Count = 0 Then
                Return New List(Of Structures.DB.ninja_keys_license_codes_phoneids)
            End If

            Dim sFilter As String = String.Format("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(arrGUIDs, ",", "'", "'"))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_phoneids)(dt)

            Return ret
        End Function

        ''' <summary>
        ''' Log rows are loaded only by timestamp; the GetLicenses batches do not include this
        ''' table.
        ''' </summary>
        Public Shared Function GetLicenseCodesLogs(timeStamp As Date) As List(Of Structures.DB.ninja_keys_license_codes_logs)
            Dim ret As List(Of Structures.DB.ninja_keys_license_codes_logs)
            Dim sFilter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dt As DataTable

            dt = SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesLogs, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_license_codes_logs)(dt)

            Return ret
        End Function

        ''' <summary>
        ''' Returns deletion records changed strictly after timeStamp, the same set that the
        ''' timestamp GetLicenses fills into PhoneIdsDeletes.
        ''' </summary>
        Public Shared Function GetSyncPhoneIDsDeletes(timeStamp As Date) As List(Of Structures.DB.sync_phoneids_deletes)
            Dim ret As List(Of Structures.DB.sync_phoneids_deletes)

            Dim sFilter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))

            Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(dbTables.Sync_PhoneIds_Deletes, sFilter, "")
            ret = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.sync_phoneids_deletes)(dt)

            Return ret
        End Function

        <Obsolete()>
        Public Shared Function GetSyncPhoneIDsUpdates(timeStamp As Date) As List(Of Structures.DB.sync_phoneids_updates)
            Dim ret As List(Of Structures.DB.sync_phoneids_updates)

            Dim sFilter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))

            Return ret
        End Function
    End Class

End Class
End Namespace
