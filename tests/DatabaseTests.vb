Imports System.Web
Imports HelpersAutoprov
Imports HelpersObnorelPublic.SQL2
Imports Q17 = AutoprovLibs.v2017.Queries

''' <summary>
''' Schema check and seeding, the application data cache, the poll registry with the request
''' log and account lookups, the phone id / licence key lookup and the scheme files, in-process on the Primary's
''' database (the schema check also on a throwaway MariaDB database and on SQLite files).
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Each call gives a fresh 32-character GUID. The tests use it for row keys, scheme GUIDs,
    ''' phone ids and database names, so rows written on the shared Primary database by one test or
    ''' run are told apart from the rows of any other.
    ''' </summary>
    Private Shared Function NewId() As String
        Return HelpersObnorelPublic.Common.NewGUID(32)
    End Function

    ''' <summary>Writes one row (name, value, name, value...) and gives back its GUID.</summary>
    Private Shared Function Row(table As String, ParamArray nv() As Object) As String
        ' The ParamArray is read in pairs by stepping 2: nv(i) is a field name and nv(i + 1) its
        ' value. For example, Row("t", "a", 1, "b", 2) builds the fields (a, 1) and (b, 2). An odd
        ' count makes nv(i + 1) run past the end and throw.
        Dim fvs As New List(Of FieldValue)
        For i = 0 To nv.Length - 1 Step 2
            fvs.Add(New FieldValue(nv(i), nv(i + 1)))
        Next
        ' The GUID is made here and handed to SaveRow as the value of the GUID key column.
        ' Returning it lets callers link rows, such as an account to its group, and filter on the
        ' row later.
        Dim g = NewId()
        SaveRow(table, fvs, "GUID", g, True)
        Return g
    End Function

    ''' <summary>Runs body on the given database, in a request context of a hosted request (the schema check reads the site's path).</summary>
    Private Shared Sub OnDatabase(dbType As dbTypes, connectionString As String, body As Action)
        ' UseSite comes first because the next line reads HttpContext.Current.Application, which
        ' has to exist before the connection list can be saved and replaced.
        UseSite()
        Dim app = HttpContext.Current.Application
        ' The current connection list is kept so the Finally block can put it back. Later tests in
        ' the same process read the same Application state, and without the restore they would run
        ' on the test database.
        Dim saved = app("AppDbConnections")
        ' The new context wraps a SimpleWorkerRequest so that body runs in a request context of a
        ' hosted request. The Application object captured above is still the one used for the
        ' connection list.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("", "", New StringWriter()))
        ' A one-entry list sends every query made inside body to the given database type and
        ' connection string.
        app("AppDbConnections") = New List(Of DB_Connection) From {New DB_Connection With {.Name = "test", .DbType = dbType, .ConnectionString = connectionString}}
        Try
            body()
        Finally
            ' This runs even when body fails an assertion, so one failing test cannot leave the
            ' Primary's connections switched.
            app("AppDbConnections") = saved
        End Try
    End Sub

#Region "Schema check and seeding"
    <Fact>
    Public Sub CheckDbTables_OnAFreshMariaDbDatabase_BuildsTheSchemaAndSeedsOnce()
        UseSite()
        ' The prefix plus the first 12 characters of a new GUID gives each run its own database
        ' name.
        Dim dbName = "autoprov_test_" & NewId().Substring(0, 12)
        ' Only the Database key of the Primary's connection string is swapped. Server, user and
        ' password stay as the site has them, so the new database lives on the same server.
        Dim cs = CType(HttpContext.Current.Application("AppDbConnections"), List(Of DB_Connection))(0).ConnectionString
        Dim csb As New System.Data.Common.DbConnectionStringBuilder() With {.ConnectionString = cs}
        csb("Database") = dbName
        ' The database is created over the Primary's own connection, before OnDatabase switches to
        ' it. The DROP in Finally removes it even when an assertion fails.
        ExecuteCommand("CREATE DATABASE " & dbName)
        Try
            OnDatabase(dbTypes.MySql, csb.ConnectionString,
                Sub()
                    ' An older database: logins still in the accounts table, the poll registry keyed by the phone alone.
                    ExecuteCommand("CREATE TABLE ninja_accounts (GUID VARCHAR(32) PRIMARY KEY, DisplayName TEXT, Username TEXT, AuthUsername TEXT, Password TEXT);" &
                                   "INSERT INTO ninja_accounts VALUES ('acc1', 'Dn', 'Un', 'Aun', 'Pw');" &
                                   "CREATE TABLE ninja_poll_requests (LICID VARCHAR(255) PRIMARY KEY, SchemeGUID VARCHAR(64) NOT NULL)")
                    ' The Fallback check runs first, while the older tables are still in place,
                    ' and must already succeed on them.
                    Assert.True(Queries.CheckDB.CheckDbTables(AutoprovLibs.ServerLicense.Enums.ServerType.Fallback, True, True))
                    Assert.Equal(0, SELECT_COUNT_FROM_TABLE("ninja_account_credentials", ""))   ' a Fallback only checks the schema
                    ' The Primary check and both seeding calls run twice. The single counts
                    ' asserted below show that a second pass neither seeds again nor moves the old
                    ' logins again.
                    For i = 1 To 2
                        Assert.True(Queries.CheckDB.CheckDbTables(AutoprovLibs.ServerLicense.Enums.ServerType.Primary, True, True))
                        Queries.CheckDB.CheckDefaultConfig()
                        Queries.CheckDB.CheckDefaultAgent()
                    Next
                    ' After the check, the poll registry's primary key spans LICID and SchemeGUID,
                    ' not the phone alone.
                    Assert.Equal(New List(Of String) From {"LICID", "SchemeGUID"}, MySQL.CheckDB.GetPrimaryKeys("ninja_poll_requests"))
                    Assert.Equal(0, SELECT_COUNT_FROM_TABLE("ninja_keys_request_license_history", ""))
                    ' The login columns of the old accounts row end up in
                    ' ninja_account_credentials under CredentialsIndex 0. The count of 1 on the
                    ' next line shows they were moved once, although the check ran twice.
                    Assert.Equal("Un", SELECT_SCALAR_FROM_TABLE("ninja_account_credentials", "Username", "AccountGUID='acc1' AND CredentialsIndex=0", GetType(String)))
                    Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_account_credentials", ""))
                    Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_configuration", ""))
                    ' Seeding leaves exactly one super-admin agent, and its LoginName is '1'.
                    Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_agents", "IsSuperAdmin=1 AND LoginName='1'"))
                    ' The "1=0" filter returns no rows but keeps the table's columns, which is all
                    ' this assert needs.
                    Assert.False(SELECT_FROM_TABLE("ninja_logs", "1=0", "").Columns.Contains("reqID"))   ' dropped, and not made again
                End Sub)
        Finally
            ' Dropped in Finally so a failed assert leaves no extra database on the server.
            ExecuteCommand("DROP DATABASE " & dbName)
        End Try
    End Sub

    <Fact>
    Public Sub CheckDbTables_SQLiteAndOleDbStandIn_BuildTheSchemaAndSeedOnce()
        ' The same check-and-seed steps run for both database types, each on its own temporary
        ' file and its own "Data Source=" connection string.
        For Each dbType In {dbTypes.SQLite, dbTypes.OleDB}
            Dim file = Path.Combine(Path.GetTempPath(), "autoprov_test_" & NewId() & ".db")
            Try
                OnDatabase(dbType, "Data Source=" & file,
                    Sub()
                        For i = 1 To 2
                            ' The two passes again show that repeated checks keep one live config
                            ' row and one super-admin agent.
                            Assert.True(Queries.CheckDB.CheckDbTables(AutoprovLibs.ServerLicense.Enums.ServerType.Primary, False, False))
                            Queries.CheckDB.CheckDefaultConfig()
                            Queries.CheckDB.CheckDefaultAgent()
                        Next
                        Assert.Equal(0, SELECT_COUNT_FROM_TABLE("ninja_poll_requests", ""))
                        Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_configuration", "Deleted=0"))
                        Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_agents", "IsSuperAdmin=1"))
                        ' FileSize is written as an Integer (1234) but reads back as Long. So the
                        ' check creates that column with a 64-bit integer type, and sizes above
                        ' the Integer range fit.
                        Row("ninja_files", "SchemeGUID", "s", "FileName", "a.xml", "FileSize", 1234)
                        Assert.Equal(GetType(Long), SELECT_FROM_TABLE("ninja_files", "", "").Columns("FileSize").DataType)
                    End Sub)
            Finally
                ' File.Delete does not throw when the file was never created, so this cleanup also
                ' runs safely if OnDatabase failed early.
                IO.File.Delete(file)
            End Try
        Next
    End Sub
#End Region

#Region "Application data cache"
    <Fact>
    Public Sub Cache_LoadsPollDataBrandSaltsAndProfilesFromTheDatabase()
        UseSite()
        ' An active brand scheme with trialDays 9. The profile assertions below read that value
        ' back.
        Dim sch = Row("ninja_schemes", "Description", "cache", "active", 1, "isBrand", 1, "pollTimer", 30, "trialDays", 9, "Deleted", 0)
        ' The paramsType 9 row holds the \WebApp\ParamSalt line that the salts list yields as
        ' "salty". The paramsType 0 row's \X\Y=2 is what turns up in the profile's AprParams.
        Row("ninja_params", "SchemeGUID", sch, "active", 1, "paramsType", 9, "Deleted", 0, "params", "\WebApp\ParamSalt=salty" & Environment.NewLine & "\A\B=1")
        Row("ninja_params", "SchemeGUID", sch, "active", 1, "paramsType", 0, "Deleted", 0, "params", "\X\Y=2")
        ' The account sits in an active group of the scheme, which is what lets it into
        ' PollAccounts. The other cache test shows that an inactive group keeps an account out.
        Dim grp = Row("ninja_groups", "SchemeGUID", sch, "active", 1, "Deleted", 0)
        Dim acc = Row("ninja_accounts", "SchemeGUID", sch, "GroupGUID", grp, "active", 1, "Deleted", 0)
        Dim ed = Row("ninja_message_editor", "Message", "hello")
        ' MessageDateLimit is one day ahead, so the message is still inside its limit when the
        ' poll data is loaded.
        Row("ninja_poll_messages", "MessageEditorGUID", ed, "SchemeGUID", sch, "PollMessageID", "m1", "MessageDateLimit", Now.AddDays(1))

        ' Passing True reloads the value from the database even when one is cached. The next test
        ' shows that without it, an existing cached value is kept.
        Application.SetApplicationGlobalVariable("AppVarName_PollData", True)
        Application.SetApplicationGlobalVariable("AppVarName_BrandParamSalts", True)
        Dim ds As DataSet = Application.GetApplicationGlobalVariable("AppVarName_PollData")
        Assert.Equal(1, ds.Tables("PollAccounts").Select("GUID='" & acc & "'").Length)
        Assert.Equal("hello", ds.Tables("PollMessageEditor").Select("GUID='" & ed & "'")(0)("Message"))
        Dim salts As List(Of AutoprovLibs.v2.Structures.BrandParamSalt) = Application.GetApplicationGlobalVariable("AppVarName_BrandParamSalts")
        Assert.Equal("salty", salts.Find(Function(x) x.SchemeGUID = sch).ParamSalt)
        ' The scheme is newer than the cached profiles: GetProfile reloads them once.
        Dim prof = Profiles.GetProfile(sch)
        Assert.Equal(9, prof.Scheme.trialDays)
        ' The params text "\X\Y=2" is split at the equals sign into a param named "\X\Y" with
        ' value "2".
        Assert.Equal("2", prof.AprParams.Find(Function(p) p.Name = "\X\Y").Value)
        Assert.Contains(Profiles.GetSchemes(), Function(x) x.GUID = sch)
    End Sub

    <Fact>
    Public Sub Cache_Rules_FiltersReloadsAndConnections()
        UseSite()
        Dim app = HttpContext.Current.Application
        ' isBrand 0 with a salt row below, so the salts assert can show that a salt on a non-brand
        ' scheme is ignored.
        Dim sch = Row("ninja_schemes", "Description", "rules", "active", 1, "isBrand", 0, "Deleted", 0)
        Row("ninja_params", "SchemeGUID", sch, "active", 1, "paramsType", 9, "Deleted", 0, "params", "\WebApp\ParamSalt=nobrand")
        ' The account is active, but its group is not, so it must be left out of PollAccounts.
        Dim offGrp = Row("ninja_groups", "SchemeGUID", sch, "active", 0, "Deleted", 0)
        Dim offAcc = Row("ninja_accounts", "SchemeGUID", sch, "GroupGUID", offGrp, "active", 1, "Deleted", 0)
        ' There are three reloads: one still within its limit, one an hour past it, and one on an
        ' inactive scheme. The inline Row call creates that inactive scheme. Only the first should
        ' reach PollReloads.
        Dim liveReload = Row("ninja_poll_reload", "SchemeGUID", sch, "PollActionID", "r", "PollDateLimit", Now.AddHours(1))
        Dim oldReload = Row("ninja_poll_reload", "SchemeGUID", sch, "PollActionID", "r", "PollDateLimit", Now.AddHours(-1))
        Dim offReload = Row("ninja_poll_reload", "SchemeGUID", Row("ninja_schemes", "active", 0, "Deleted", 0), "PollActionID", "r", "PollDateLimit", Now.AddHours(1))

        ' Poll data with fewer than 6 tables is rebuilt without being asked; other cached values are kept.
        app("AppVarName_PollData") = New DataSet
        ' A known list object is installed so that Assert.Same can tell "kept" from "rebuilt".
        Dim kept As New List(Of AutoprovLibs.v2.Structures.BrandParamSalt)
        app("AppVarName_BrandParamSalts") = kept
        ' These calls pass no reload flag. The empty DataSet is rebuilt anyway because it has
        ' fewer than 6 tables, while the salts list, which is present, stays the same object.
        Application.SetApplicationGlobalVariable("AppVarName_PollData")
        Application.SetApplicationGlobalVariable("AppVarName_BrandParamSalts")
        Assert.Same(kept, app("AppVarName_BrandParamSalts"))
        ' With True the salts are reloaded regardless. The poll data read next is the one rebuilt
        ' two calls earlier.
        Application.SetApplicationGlobalVariable("AppVarName_BrandParamSalts", True)
        Dim ds As DataSet = app("AppVarName_PollData")
        ' The empty DataSet has been replaced by one holding all 6 tables.
        Assert.Equal(6, ds.Tables.Count)
        Assert.Empty(ds.Tables("PollAccounts").Select("GUID='" & offAcc & "'"))
        Assert.Single(ds.Tables("PollReloads").Select("GUID='" & liveReload & "'"))
        Assert.Empty(ds.Tables("PollReloads").Select("GUID='" & oldReload & "'"))
        Assert.Empty(ds.Tables("PollReloads").Select("GUID='" & offReload & "'"))
        ' Salts come from brand schemes only; an unknown scheme has no profile even after the reload.
        Assert.DoesNotContain(Queries.GlobalQueries.GetBrandsParamSalts(), Function(x) x.SchemeGUID = sch)
        Assert.Null(Profiles.GetProfile(NewId()))

        ' A reload asked for in the config that fails (no database) is tried again at the next check.
        Dim cfg As New AutoprovLibs.v2.Structures.Config
        cfg.Interactions.Add(New AutoprovLibs.v2.Structures.Config.Interaction With {.Type = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData, .TimeStamp = Now})
        Dim saved = app("AppDbConnections")
        ' This connection points at a database that does not exist, so the reload attempt fails.
        app("AppDbConnections") = New List(Of DB_Connection) From {New DB_Connection With {.Name = "none", .DbType = dbTypes.MySql, .ConnectionString = "Server=127.0.0.1;Database=no_such_db;User ID=autoprov;Password=autoprov"}}
        Application.v2.SetApplicationGlobalVariable(cfg, cfg.Interactions(0).Type, False)
        ' Same object as before: a failed reload leaves the previously cached poll data in place.
        Assert.Same(ds, app("AppVarName_PollData"))
        app("AppDbConnections") = saved
        ' The same config and interaction are passed again. Because the earlier attempt failed,
        ' the reload now runs on the real database and replaces the DataSet.
        Application.v2.SetApplicationGlobalVariable(cfg, cfg.Interactions(0).Type, False)
        Assert.NotSame(ds, app("AppVarName_PollData"))

        ' The connection list is kept unless a reset is asked for, which rebuilds it from the config.
        app("AppDbConnections") = New List(Of DB_Connection)
        ' False keeps the deliberately empty list as it is.
        Application.SetDbConnectionsII(False)
        Assert.Empty(CType(app("AppDbConnections"), List(Of DB_Connection)))
        Application.SetDbConnectionsII(True)
        ' Single throws unless there is exactly one entry. So the site's config yields one MySql
        ' connection, named autoprov.
        Dim con = CType(app("AppDbConnections"), List(Of DB_Connection)).Single()
        Assert.Equal(dbTypes.MySql, con.DbType)
        Assert.Equal("autoprov", con.Name)
    End Sub
#End Region

#Region "Poll registry, request log, account lookups"
    <Fact>
    Public Sub PollRegistry_AddsUpdatesCountsAndRemovesPolls()
        UseSite()
        ' Fresh GUIDs give a scheme and two phones that no other test has touched.
        Dim sch = NewId(), phone1 = NewId(), phone2 = NewId()
        Assert.True(Q17.addPollRequest(phone1, 1031, sch, "acc1", False))
        Assert.True(Q17.addPollRequest(phone1, 1033, sch, "acc2", False))    ' the same phone again: updated
        Assert.True(Q17.addPollRequest(phone2, 1031, sch, "acc1", False))
        ' Joining the count, LCID and AccountGUID into one string checks all three at once. A
        ' single row for phone1 carries the values of the second call (1033, acc2).
        Dim dt = SELECT_FROM_TABLE("ninja_poll_requests", "LICID='" & phone1 & "'", "")
        Assert.Equal("1|1033|acc2", dt.Rows.Count & "|" & dt.Rows(0)("LCID") & "|" & dt.Rows(0)("AccountGUID"))
        Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_poll_incoming", "LICID='" & phone1 & "'"))   ' one row a month

        ' Active polls: the other phones of the scheme polled within the timer (the scheme's own, else the licence's).
        Assert.Equal(1, Q17.GetActivePolls(30, sch, phone1))
        Dim schemes As New List(Of AutoprovLibs.v2.Structures.DB.Scheme) From {New AutoprovLibs.v2.Structures.DB.Scheme With {.GUID = sch}}
        ' The overload that takes a list of schemes gives the same count for the same scheme.
        Assert.Equal(1, Q17.GetActivePolls(30, schemes, phone1))
        Dim dtSchemes As New DataTable
        dtSchemes.Columns.Add("GUID") : dtSchemes.Columns.Add("PollTimer", GetType(Integer))
        ' PollTimer 0 makes the 30 passed in apply. With an empty phone id no phone is excluded,
        ' so both phones count: 2.
        dtSchemes.Rows.Add(sch, 0)
        Assert.Equal(2, Q17.GetActivePolls(30, dtSchemes, ""))

        ' Moving phone2's PollDate far into the past puts it outside any 30-unit window.
        ExecuteCommand("UPDATE ninja_poll_requests SET PollDate='2000-01-01' WHERE LICID='" & phone2 & "'")
        Assert.Equal(0, Q17.GetActivePolls(30, sch, phone1))
        ' removeOldPolls deletes the outdated phone2 row and leaves phone1's, so the scheme keeps
        ' 1 row.
        Assert.True(Q17.removeOldPolls(sch, 30))
        Assert.Equal(1, SELECT_COUNT_FROM_TABLE("ninja_poll_requests", "SchemeGUID='" & sch & "'"))
    End Sub

    <Fact>
    Public Sub RequestLog_StoresPasswordsMasked()
        UseSite()
        Dim sch = NewId()
        ' The scheme GUID is fresh, so the single log row written here can be found by schemeGUID.
        Assert.True(Q17.addLog(sch, "acc", "LIC", "1031", "KEY", "v1", "winuser", "1.2.3.4", "dn", "un", "aun", "secret", "iu", "", 0, "\A=1"))
        Dim r = SELECT_ROW_FROM_TABLE("ninja_logs", "schemeGUID='" & sch & "'", False)
        ' The stored password is the fixed mask, the username is stored as given, and the internal
        ' password column holds the empty string.
        Assert.Equal("********|un|", r("reqPassword") & "|" & r("reqUsername") & "|" & r("reqIntPassword"))
    End Sub

    <Fact>
    Public Sub AccountLookups_FindActiveAccountsByCredentialsAndPcInfo()
        UseSite()
        Dim sch = NewId(), iu = NewId()
        Dim grp = Row("ninja_groups", "SchemeGUID", sch, "active", 1, "Deleted", 0)
        Dim acc = Row("ninja_accounts", "SchemeGUID", sch, "GroupGUID", grp, "active", 1, "Deleted", 0, "intUsername", iu, "intPassword", "ip", "pcInfo", "4|MyPC")
        Row("ninja_account_credentials", "AccountGUID", acc, "CredentialsIndex", 0, "DisplayName", "D", "Username", "U", "AuthUsername", "A", "Password", "P")
        ' An account in an inactive group is not found, nor counted.
        Dim offGrp = Row("ninja_groups", "SchemeGUID", sch, "active", 0, "Deleted", 0)
        ' This account has its own intUsername (iu plus "x") and sits in an inactive group. Every
        ' lookup below that could reach it must give Nothing.
        Dim offAcc = Row("ninja_accounts", "SchemeGUID", sch, "GroupGUID", offGrp, "active", 1, "Deleted", 0, "intUsername", iu & "x", "intPassword", "ip", "pcInfo", "1|winuser")
        Row("ninja_account_credentials", "AccountGUID", offAcc, "CredentialsIndex", 0, "Username", "U2")

        ' Only the account in the active group is counted: 1.
        Assert.Equal(1, Q17.getSchemeAccountsCounter(sch))
        Assert.Equal(acc, Q17.getAccount(iu, "ip")("GUID"))
        Assert.Null(Q17.getAccount(iu, "wrong"))
        ' The right password with the inactive-group account's username still gives Nothing, so
        ' the group's state is part of the match.
        Assert.Null(Q17.getAccount(iu & "x", "ip"))
        ' The overload with the scheme and four numeric arguments matches against the
        ' ninja_account_credentials row. The same kind of call for U2, which belongs to the
        ' inactive-group account, gives Nothing.
        Assert.Equal(acc, Q17.getAccount(sch, 1, 1, 0, 1, "D", "U", "", "P")("GUID"))
        Assert.Null(Q17.getAccount(sch, 0, 1, 0, 0, "", "U2", "", ""))
        Assert.Equal(acc, Q17.getAccount(sch, iu, "ip")("GUID"))
        Dim found As Boolean
        ' found is passed ByRef and set by the call. The returned row carries Username from the
        ' credentials row, so the pcInfo match hands back the account together with its
        ' credentials.
        Assert.Equal("U", Q17.getAccount(found, sch, "w", "wg", "dom", "mypc", "1.1.1.1")("Username"))
        Assert.True(found)
        ' winuser is in the pcInfo of the inactive-group account only, so nothing is returned.
        Assert.Null(Q17.getAccount(found, sch, "winuser", "", "", "", ""))
    End Sub

    <Fact>
    Public Sub SipTicketLicensingWindowAndStats()
        UseSite()
        Dim sch = Row("ninja_schemes", "Description", "stats", "active", 1, "Deleted", 0)
        ' ak_credentials belongs to the program that hands out the tickets; the lookup only reads it.
        ExecuteCommand("CREATE TABLE IF NOT EXISTS ak_credentials (strTicket VARCHAR(64) PRIMARY KEY, strSIPUser VARCHAR(128), strSIPPassword VARCHAR(128), strSIPDisplayName VARCHAR(128))")
        ExecuteCommand("INSERT INTO ak_credentials VALUES ('" & sch & "', 'su', 'sp', 'sd')")
        Dim su = "", sp = "", sd = ""
        ' The three strings are filled ByRef from the row whose strTicket equals the scheme GUID.
        ' An unknown ticket returns False.
        Assert.True(Q17.GetSipCredentialsFrom_ak_credentials(sch, su, sp, sd))
        Assert.Equal("su|sp|sd", su & "|" & sp & "|" & sd)
        Assert.False(Q17.GetSipCredentialsFrom_ak_credentials(NewId(), su, sp, sd))

        Assert.False(Q17.check_show_licensing_window_HasEntry(sch, "M1"))
        Assert.True(Q17.check_show_licensing_window_AddEntry(sch, "M1"))
        Assert.True(Q17.check_show_licensing_window_HasEntry(sch, "M1"))
        ' Removing with an empty second argument returns False and leaves the entry. The next
        ' remove, with "M1", succeeds.
        Assert.False(Q17.check_show_licensing_window_RemoveEntry(sch, ""))
        Assert.True(Q17.check_show_licensing_window_RemoveEntry(sch, "M1"))
        Assert.False(Q17.check_show_licensing_window_HasEntry(sch, "M1"))

        ' Billed, active, non-test keys are counted; their counters summed.
        For Each counter In {2, 3}
            Row("ninja_keys_license_codes", "SchemeGUID", sch, "LicenseKey", NewId(), "LicenseCounter", counter, "IsActive", 1, "IsTestKey", 0, "Billing", 1, "Deleted", 0)
        Next
        Row("ninja_keys_license_codes", "SchemeGUID", sch, "LicenseKey", NewId(), "LicenseCounter", 5, "IsActive", 1, "IsTestKey", 1, "Billing", 1, "Deleted", 0)
        ' Single works here because the ArrayList names only this scheme.
        Dim st = Q17.Stats.GetLicenseCounters(False, New ArrayList From {sch}).Single()
        Assert.Equal("stats|2|5", st.SchemeDescription & "|" & st.LicensesQty & "|" & st.LicensesSum)
        ' True with no scheme list includes this scheme, while False with Nothing gives an empty
        ' result.
        Assert.Contains(Q17.Stats.GetLicenseCounters(True, Nothing), Function(x) x.SchemeGUID = sch)
        Assert.Empty(Q17.Stats.GetLicenseCounters(False, Nothing))
    End Sub
#End Region

#Region "Phone id / licence key lookup"
    <Fact>
    Public Sub Licensing_FindsTheKeyOfAPhoneAndMovesItToTheNewPhoneId()
        UseSite()
        Dim sch = NewId(), key = NewId(), oldId = NewId()
        ' An active, non-test key, linked below to a phone id row holding oldId.
        Row("ninja_keys_license_codes", "SchemeGUID", sch, "LicenseKey", key, "IsActive", 1, "IsTestKey", 0, "Deleted", 0)
        Dim pid = Row("ninja_keys_license_codes_phoneids", "LicenseKey", key, "PhoneId", oldId)
        ' This lambda re-reads the row's current PhoneId after each call that may move it.
        Dim phoneIdNow = Function() SELECT_SCALAR_FROM_TABLE("ninja_keys_license_codes_phoneids", "PhoneId", "GUID='" & pid & "'", GetType(String))

        Assert.True(Queries.Licensing.HasBrandLicense(sch, oldId, "", ""))
        Assert.False(Queries.Licensing.HasBrandLicense(NewId(), oldId, "", ""))
        Assert.Equal(key, Queries.Licensing.GetExistingLicenseKey(sch, "NEW1", "", oldId))   ' found by the previous id
        ' The lookup by the previous id has rewritten the row's PhoneId to NEW1.
        Assert.Equal("NEW1", phoneIdNow())
        Assert.Equal("", Queries.Licensing.GetLicenseKeyString(sch, "NEW2", "", "NEW1", True))   ' not a test key
        ' Without the test-key restriction the same key is found by NEW1 and moved on to NEW2.
        Assert.Equal(key, Queries.Licensing.GetLicenseKeyString(sch, "NEW2", "", "NEW1", False))
        Assert.Equal("NEW2", phoneIdNow())
        ' An empty row GUID is refused with False. The call with the real GUID moves the id to
        ' NEW3.
        Assert.False(Queries.Licensing.UpdatePhoneID("", key, "NEW2", "NEW3"))
        Assert.True(Queries.Licensing.UpdatePhoneID(pid, key, "NEW2", "NEW3"))
        ' The MD5 column is updated along with the id: it holds the hex MD5 of "NEW3".
        Assert.Equal(HelpersObnorelPublic.Crypt.MD5.MD5Hash("NEW3", HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex),
                     SELECT_SCALAR_FROM_TABLE("ninja_keys_license_codes_phoneids", "MD5", "GUID='" & pid & "'", GetType(String)))
    End Sub
#End Region

#Region "Scheme files"
    <Fact>
    Public Sub GetFiles_GivesTheNewestFilePerNameWithAndWithoutBytes()
        UseSite()
        Dim sch = NewId()
        ' a.xml is stored twice, dated 2020 and 2021. empty.xml has size 0 and no bytes but the
        ' newest date. c.xml belongs to another scheme.
        Row("ninja_files", "SchemeGUID", sch, "FileName", "a.xml", "FileSize", 1, "FileDate", New Date(2020, 1, 1), "FileBytes", New Byte() {1})
        Row("ninja_files", "SchemeGUID", sch, "FileName", "a.xml", "FileSize", 2, "FileDate", New Date(2021, 1, 1), "FileBytes", New Byte() {2, 2})
        Row("ninja_files", "SchemeGUID", sch, "FileName", "b.xml", "FileSize", 1, "FileDate", New Date(2020, 1, 1), "FileBytes", New Byte() {3})
        Row("ninja_files", "SchemeGUID", sch, "FileName", "empty.xml", "FileSize", 0, "FileDate", New Date(2022, 1, 1), "FileBytes", New Byte() {})
        Row("ninja_files", "SchemeGUID", NewId(), "FileName", "c.xml", "FileSize", 1, "FileDate", New Date(2020, 1, 1), "FileBytes", New Byte() {4})

        Dim files = Queries.DB.Files.GetFiles(sch, True)
        ' Only a.xml and b.xml come back, each once: the empty file and the other scheme's file
        ' are left out.
        Assert.Equal({"a.xml", "b.xml"}, files.Select(Function(f) f.FileName).OrderBy(Function(n) n))
        Dim a = files.Find(Function(f) f.FileName = "a.xml")
        ' The 2021 version of a.xml wins, with both its bytes and its date.
        Assert.Equal(New Byte() {2, 2}, a.FileBytes)
        Assert.Equal(New Date(2021, 1, 1), a.FileDate)
        Dim noBytes = Queries.DB.Files.GetFiles(sch, False)
        ' FileSize comes back as a Long, and it is the newer version's size: 2.
        Assert.Equal(2L, noBytes.Find(Function(f) f.FileName = "a.xml").FileSize)
        ' With False every entry has Nothing for FileBytes, while names and sizes are still
        ' filled.
        Assert.All(noBytes, Sub(f) Assert.Null(f.FileBytes))
    End Sub
#End Region

End Class
