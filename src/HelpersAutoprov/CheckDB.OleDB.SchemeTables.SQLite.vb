' Declares, table by table, the column layout the application expects in its database, in two
' flavours: an OLE DB one whose lists use the lowercase FieldType members and a four-argument
' TableField, and a SQLite one whose lists use String, Integer, Date and Blob with a fifth
' argument that is False throughout. Each table routine builds a fresh local ArrayList of
' TableField entries in column order. It passes that list, with the physical name
' HelpersAutoprov.DB.GetTableName returns for the table's AutoprovConsts.dbTables member, to
' HelpersObnorelPublic.SQL2.CheckDBTable. No list is shared between routines. The SQLite CheckDB
' routine is the entry point that runs the table checks in a fixed sequence.
Imports HelpersObnorelPublic
Imports DB = HelpersAutoprov.DB
Imports HelpersObnorelPublic.CommonConst
Imports System.Web
Imports HelpersObnorelPublic.SQL2.OleDB.CheckDB

Namespace HelpersAutoprov
    Partial Public Class Queries
        Partial Public Class CheckDB

            Partial Private Class OleDB
                Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB

                ''' <summary>
                ''' Describes the poll counter table: a text key, the owning scheme, the running
                ''' count and two dates. Only CreatedDate carries a non-empty default.
                ''' </summary>
                Private Shared Sub poll_counter()
                    Dim check As New ArrayList
                    ' Unlike the GUID columns in the other tables, this one is text rather than
                    ' guid. In every table here, the fourth argument is True only on the first
                    ' field listed.
                    check.Add(New TableField("GUID", FieldType.text, "", True))
                    ' SchemeGUID stays a guid column, the same type as the GUID key of the schemes
                    ' table below, even though this table's own key is text.
                    check.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                    ' PollCount has an empty default, whereas the int columns in schemes default
                    ' to "0" or "10".
                    check.Add(New TableField("PollCount", FieldType.int, "", False))
                    check.Add(New TableField("CreatedDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                    ' The physical table name comes from HelpersAutoprov.DB.GetTableName for the enum member, so
                    ' the list above is compared against that resolved name and not against a
                    ' literal.
                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), check)
                End Sub

                ''' <summary>
                ''' Describes the schemes table. Flags are boolean with default "0", counters and
                ''' indexes are int, and validUntil uses the same OleDbDate(DateTime.MinValue, True)
                ''' default string as CreatedDate in poll_counter.
                ''' </summary>
                Private Shared Sub schemes()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.guid, "", True))
                    check.Add(New TableField("Description", FieldType.text, "", False))
                    check.Add(New TableField("active", FieldType.boolean, "0", False))
                    check.Add(New TableField("isBrand", FieldType.boolean, "0", False))
                    ' fetchUrlSequence is the only byte column in the file; its "0" default is
                    ' within byte range.
                    check.Add(New TableField("fetchUrlSequence", FieldType.byte, "0", False))
                    check.Add(New TableField("phoneId", FieldType.text, "", False))
                    check.Add(New TableField("disablePoll", FieldType.boolean, "0", False))
                    ' pollTimer is the only column in the file whose default is neither empty, "0"
                    ' nor a date string, so a new row starts with 10.
                    check.Add(New TableField("pollTimer", FieldType.int, "10", False))
                    check.Add(New TableField("priorPoll", FieldType.boolean, "0", False))
                    check.Add(New TableField("pollIndex", FieldType.int, "0", False))
                    check.Add(New TableField("brandId", FieldType.int, "0", False))
                    check.Add(New TableField("ACSActive", FieldType.boolean, "0", False))
                    ' ACSServer is the only memo column in this table, so it is the one place here
                    ' for text longer than a text column holds.
                    check.Add(New TableField("ACSServer", FieldType.memo, "", False))
                    check.Add(New TableField("maxLicences", FieldType.int, "0", False))
                    check.Add(New TableField("validUntil", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False))
                    check.Add(New TableField("forceDisplayName", FieldType.boolean, "0", False))
                    check.Add(New TableField("forceUsername", FieldType.boolean, "0", False))
                    check.Add(New TableField("forceAuthUsername", FieldType.boolean, "0", False))
                    check.Add(New TableField("forcePassword", FieldType.boolean, "0", False))

                    ' Deleted stands apart from the settings above and, with RoboTimeStamp, closes
                    ' the list, the same trailing pair that configuration, agents and accounts
                    ' use.
                    check.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), check)
                End Sub

                ''' <summary>
                ''' Describes the log table: a guid key, a guid agentGUID, the calling function name
                ''' as text, a dbTable column, the SQL text as memo and two dates.
                ''' </summary>
                Private Shared Sub db_logs()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.guid, "", True))
                    check.Add(New TableField("agentGUID", FieldType.guid, "", False))
                    check.Add(New TableField("callerFunction", FieldType.text, "", False))
                    check.Add(New TableField("dbTable", FieldType.guid, "", False))
                    check.Add(New TableField("sqlQuery", FieldType.memo, "", False))
                    ' CreatedDate here has an empty default, unlike the
                    ' OleDbDate(DateTime.MinValue) default in poll_counter and schemes.
                    check.Add(New TableField("CreatedDate", FieldType.date, "", False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), check)
                End Sub
            End Class

            Partial Private Class SQLite
                Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

                ''' <summary>
                ''' Runs the table checks one after another. None of the calls is wrapped in error
                ''' handling here, so an exception raised while checking one table stops every check
                ''' after it. Friend on a member of a Private nested class still limits callers to
                ''' code that can reach this class, that is, code inside Queries.CheckDB.
                ''' </summary>
                Friend Shared Sub [CheckDB]()

                    agents()
                    accounts()
                    account_credentials()
                    app_settings()
                    autobackup()
                    configuration()
                    contact_groups()
                    contacts()
                    files()
                    forms()
                    groups()
                    logs()
                    message_editor()
                    messages()
                    params()
                    poll_requests()
                    poll_messages()
                    poll_reload()
                    poll_counter()
                    schemes()
                End Sub

                ''' <summary>
                ''' Describes the configuration table. In the SQLite lists, guid keys become String,
                ''' and boolean-like flags such as Active and Deleted become Integer with default
                ''' "0".
                ''' </summary>
                Private Shared Sub configuration()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    check.Add(New TableField("Active", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("AprTemplatePath", FieldType.String, "", False, False))
                    check.Add(New TableField("DownloadContentType", FieldType.String, "", False, False))
                    check.Add(New TableField("DownloadFileName", FieldType.String, "", False, False))
                    ' UseCryptedParams is a String column with an empty default, not an Integer
                    ' flag like Active.
                    check.Add(New TableField("UseCryptedParams", FieldType.String, "", False, False))
                    check.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), check)
                End Sub

                ''' <summary>
                ''' Describes the application settings table. Each row has an integer setting type,
                ''' a name, a text value, a binary payload and a timestamp.
                ''' </summary>
                Private Shared Sub app_settings()
                    Dim check As New ArrayList
                    ' Here the True fourth argument is on SettingType, an Integer column. This
                    ' table has no GUID column.
                    check.Add(New TableField("SettingType", FieldType.Integer, "0", True, False))
                    check.Add(New TableField("SettingName", FieldType.String, "", False, False))
                    check.Add(New TableField("SettingValue", FieldType.String, "", False, False))
                    ' This is the only Blob column in the file. Its default is empty.
                    check.Add(New TableField("SettingData", FieldType.Blob, "", False, False))
                    ' There is no Deleted or CreatedDate column, so RoboTimeStamp is the only date
                    ' in this table.
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), check)
                End Sub

                ''' <summary>
                ''' Describes the agents table: login name and password, rights and scheme
                ''' assignments as String columns, an Integer Salutation defaulting to 0, and
                ''' Active, IsSuperAdmin and Deleted as Integer flags defaulting to 0.
                ''' </summary>
                Private Shared Sub agents()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    check.Add(New TableField("Active", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("IsSuperAdmin", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("Rights", FieldType.String, "", False, False))
                    ' Schemes is a single String column, so an agent's whole set of schemes has to
                    ' fit into one text value.
                    check.Add(New TableField("Schemes", FieldType.String, "", False, False))
                    check.Add(New TableField("LoginName", FieldType.String, "", False, False))
                    check.Add(New TableField("LoginPsw", FieldType.String, "", False, False))
                    check.Add(New TableField("Salutation", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("Firstname", FieldType.String, "", False, False))
                    check.Add(New TableField("Lastname", FieldType.String, "", False, False))
                    check.Add(New TableField("Email", FieldType.String, "", False, False))

                    ' This is the same OleDbDate(DateTime.MinValue) default string that the OLE DB
                    ' tables use, stored here in a Date column, so both back ends share one
                    ' CreatedDate default value.
                    check.Add(New TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False, False))
                    check.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), check)
                End Sub

                ''' <summary>
                ''' Describes the accounts table. It refers to a scheme and a group through
                ''' SchemeGUID and GroupGUID, held as String, the same type the GUID keys use in
                ''' this back end.
                ''' </summary>
                Private Shared Sub accounts()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    check.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("GroupGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("active", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("description", FieldType.String, "", False, False))
                    ' pollIndex is an Integer defaulting to 0, matching the pollIndex default in
                    ' the OLE DB schemes list.
                    check.Add(New TableField("pollIndex", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("intUsername", FieldType.String, "", False, False))
                    check.Add(New TableField("intPassword", FieldType.String, "", False, False))
                    check.Add(New TableField("pcInfo", FieldType.String, "", False, False))
                    check.Add(New TableField("CostUnit", FieldType.String, "", False, False))

                    check.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), check)
                End Sub

                ''' <summary>
                ''' Describes the credential rows linked to an account through AccountGUID, with
                ''' CredentialsIndex as an Integer defaulting to 0. Like app_settings, this table
                ''' has no Deleted or CreatedDate column.
                ''' </summary>
                Private Shared Sub account_credentials()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    check.Add(New TableField("AccountGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("CredentialsIndex", FieldType.Integer, "0", False, False))
                    check.Add(New TableField("DisplayName", FieldType.String, "", False, False))
                    check.Add(New TableField("Username", FieldType.String, "", False, False))
                    check.Add(New TableField("AuthUsername", FieldType.String, "", False, False))
                    check.Add(New TableField("Password", FieldType.String, "", False, False))

                    ' RoboTimeStamp is the only date column here and has no default.
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), check)
                End Sub

                ''' <summary>
                ''' Describes the backup record table: a length and three counts as Integer, plus
                ''' CreatedDate. It is the only SQLite table in this file without a RoboTimeStamp
                ''' column.
                ''' </summary>
                Private Shared Sub autobackup()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    ' The count columns here are given an empty default instead of the "0" used
                    ' for the Integer flags in the other tables.
                    check.Add(New TableField("DataLength", FieldType.Integer, "", False, False))
                    check.Add(New TableField("CntTables", FieldType.Integer, "", False, False))
                    check.Add(New TableField("CntRows", FieldType.Integer, "", False, False))
                    check.Add(New TableField("CntErrors", FieldType.Integer, "", False, False))
                    ' CreatedDate takes the same OleDbDate(DateTime.MinValue, True) default as in
                    ' agents, so rows without an explicit date share that value.
                    check.Add(New TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), check)
                End Sub

                ''' <summary>
                ''' Describes contact groups. Each group has its own GUID key, an ExternGUID, the
                ''' owning SchemeGUID, three Integer flags and a Designation text.
                ''' </summary>
                Private Shared Sub contact_groups()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    check.Add(New TableField("ExternGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                    ' These Integer flags have an empty default, whereas Active and Deleted in the
                    ' other tables default to "0".
                    check.Add(New TableField("Persistent", FieldType.Integer, "", False, False))
                    check.Add(New TableField("ReadOnly", FieldType.Integer, "", False, False))
                    check.Add(New TableField("Expanded", FieldType.Integer, "", False, False))
                    check.Add(New TableField("Designation", FieldType.String, "", False, False))

                    ' CreatedDate here has an empty default, unlike agents and autobackup, which
                    ' use the OleDbDate(DateTime.MinValue) string.
                    check.Add(New TableField("CreatedDate", FieldType.Date, "", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), check)
                End Sub

                ''' <summary>
                ''' Describes the contacts table, the longest list in the file, linked to a scheme
                ''' and a group. Every column has an empty default, including the Integer ones.
                ''' </summary>
                Private Shared Sub contacts()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.String, "", True, False))
                    check.Add(New TableField("ExternGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("GroupGUID", FieldType.String, "", False, False))
                    check.Add(New TableField("Persistent", FieldType.Integer, "", False, False))
                    check.Add(New TableField("ReadOnly", FieldType.Integer, "", False, False))
                    check.Add(New TableField("Firstname", FieldType.String, "", False, False))
                    check.Add(New TableField("Lastname", FieldType.String, "", False, False))
                    check.Add(New TableField("Company", FieldType.String, "", False, False))
                    check.Add(New TableField("Position", FieldType.String, "", False, False))
                    check.Add(New TableField("Email", FieldType.String, "", False, False))
                    check.Add(New TableField("WebSite", FieldType.String, "", False, False))
                    check.Add(New TableField("Street", FieldType.String, "", False, False))
                    check.Add(New TableField("Zip", FieldType.String, "", False, False))
                    check.Add(New TableField("City", FieldType.String, "", False, False))
                    check.Add(New TableField("Country", FieldType.String, "", False, False))
                    ' SDI, like AccountSlot and IsPresenceRelevant further down, is an Integer
                    ' column that defaults to empty rather than "0", the same as Persistent and
                    ' ReadOnly.
                    check.Add(New TableField("SDI", FieldType.Integer, "", False, False))
                    ' Four numbered phone columns are fixed in the layout, so a contact holds at
                    ' most four phone values unless a column is added here.
                    check.Add(New TableField("Phone1", FieldType.String, "", False, False))
                    check.Add(New TableField("Phone2", FieldType.String, "", False, False))
                    check.Add(New TableField("Phone3", FieldType.String, "", False, False))
                    check.Add(New TableField("Phone4", FieldType.String, "", False, False))
                    check.Add(New TableField("Entity", FieldType.String, "", False, False))
                    check.Add(New TableField("AccountSlot", FieldType.Integer, "", False, False))
                    check.Add(New TableField("IsPresenceRelevant", FieldType.Integer, "", False, False))
                    check.Add(New TableField("Remark", FieldType.String, "", False, False))

                    ' contacts repeats the contact_groups pattern: CreatedDate and RoboTimeStamp
                    ' come last as Date columns with no default.
                    check.Add(New TableField("CreatedDate", FieldType.Date, "", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), check)
                End Sub
            End Class

        End Class

    End Class
End Namespace
