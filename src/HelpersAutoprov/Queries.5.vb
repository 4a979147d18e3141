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
                ''' CheckDBTable receives the whole column list in one call, so every column this
                ''' table needs must appear in this list.
                ''' </summary>
                Private Shared Sub poll_counter()
                    Dim check As New ArrayList
                    ' Unlike the GUID columns in the other tables, this one is Text255 rather than
                    ' MemoText. In every table here, the fourth argument is True only on the first
                    ' field listed.
                    check.Add(New TableField("GUID", FieldType.Text255, "", True))
                    check.Add(New TableField("SchemeGUID", FieldType.MemoText, "", False))
                    check.Add(New TableField("PollCount", FieldType.IntegerLong, "", False))
                    ' The default is built from DateTime.MinValue by the shared OleDbDate helper
                    ' instead of being written as a literal, so it always follows that helper's
                    ' date format. db_logs below gives CreatedDate no default at all.
                    check.Add(New TableField("CreatedDate", FieldType.shortDate, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.shortDate, "", False))

                    ' The physical table name comes from HelpersAutoprov.DB.GetTableName for the enum member, so
                    ' the list above is compared against that resolved name and not against a
                    ' literal.
                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), check)
                End Sub

                Private Shared Sub schemes()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True))
                    check.Add(New TableField("Description", FieldType.Text255, "", False))
                    check.Add(New TableField("active", FieldType.bit, "0", False))
                    check.Add(New TableField("isBrand", FieldType.bit, "0", False))
                    check.Add(New TableField("fetchUrlSequence", FieldType.integerByte, "0", False))
                    check.Add(New TableField("phoneId", FieldType.Text255, "", False))
                    check.Add(New TableField("disablePoll", FieldType.bit, "0", False))
                    ' This is the only non-zero numeric default in the table, so new scheme rows
                    ' start with a pollTimer of 10.
                    check.Add(New TableField("pollTimer", FieldType.IntegerLong, "10", False))
                    check.Add(New TableField("priorPoll", FieldType.bit, "0", False))
                    check.Add(New TableField("pollIndex", FieldType.IntegerLong, "0", False))
                    check.Add(New TableField("brandId", FieldType.IntegerLong, "0", False))
                    check.Add(New TableField("ACSActive", FieldType.bit, "0", False))
                    check.Add(New TableField("ACSServer", FieldType.memo, "", False))
                    check.Add(New TableField("maxLicences", FieldType.IntegerLong, "0", False))
                    ' validUntil uses the same DateTime.MinValue-based default as CreatedDate in
                    ' poll_counter.
                    check.Add(New TableField("validUntil", FieldType.shortDate, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False))
                    check.Add(New TableField("forceDisplayName", FieldType.bit, "0", False))
                    check.Add(New TableField("forceUsername", FieldType.bit, "0", False))
                    check.Add(New TableField("forceAuthUsername", FieldType.bit, "0", False))
                    check.Add(New TableField("forcePassword", FieldType.bit, "0", False))

                    ' Deleted and RoboTimeStamp close the list, as they do in most tables in this
                    ' file. Their defaults are "0" and empty.
                    check.Add(New TableField("Deleted", FieldType.bit, "0", False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.shortDate, "", False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), check)
                End Sub

                Private Shared Sub db_logs()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True))
                    check.Add(New TableField("agentGUID", FieldType.MemoText, "", False))
                    check.Add(New TableField("callerFunction", FieldType.Text255, "", False))
                    check.Add(New TableField("dbTable", FieldType.MemoText, "", False))
                    check.Add(New TableField("sqlQuery", FieldType.memo, "", False))
                    ' This CreatedDate has an empty default, unlike the one in poll_counter.
                    check.Add(New TableField("CreatedDate", FieldType.shortDate, "", False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.shortDate, "", False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), check)
                End Sub
            End Class

            Partial Private Class SQLite
                Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

                ''' <summary>
                ''' This is the entry point for the SQLite schema. Each call takes no arguments and
                ''' returns nothing, so adding a table means adding one call here and one method
                ''' below.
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

                Private Shared Sub configuration()
                    Dim check As New ArrayList
                    ' SQLite fields take a fifth Boolean argument, which is False throughout this
                    ' class. The fourth argument is True only on the first field, as in the OLE DB
                    ' tables.
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    check.Add(New TableField("Active", FieldType.logical, "0", False, False))
                    check.Add(New TableField("AprTemplatePath", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("DownloadContentType", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("DownloadFileName", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("UseCryptedParams", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Deleted", FieldType.logical, "0", False, False))
                    ' These tables declare RoboTimeStamp and CreatedDate as text, while the OLE DB
                    ' tables use shortDate for the same columns.
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), check)
                End Sub

                Private Shared Sub app_settings()
                    Dim check As New ArrayList
                    ' Here the True fourth argument is on SettingType, a logical column. This
                    ' table has no GUID column.
                    check.Add(New TableField("SettingType", FieldType.logical, "0", True, False))
                    check.Add(New TableField("SettingName", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("SettingValue", FieldType.MemoText, "", False, False))
                    ' This is the only binary column in the file. Its default is empty.
                    check.Add(New TableField("SettingData", FieldType.binary, "", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), check)
                End Sub

                Private Shared Sub agents()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    check.Add(New TableField("Active", FieldType.logical, "0", False, False))
                    check.Add(New TableField("IsSuperAdmin", FieldType.logical, "0", False, False))
                    check.Add(New TableField("Rights", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Schemes", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("LoginName", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("LoginPsw", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Salutation", FieldType.logical, "0", False, False))
                    check.Add(New TableField("Firstname", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Lastname", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Email", FieldType.MemoText, "", False, False))

                    ' This is the same OleDbDate(DateTime.MinValue) default string that the OLE DB
                    ' tables use, stored here in a text column, so both back ends share one
                    ' CreatedDate default value.
                    check.Add(New TableField("CreatedDate", FieldType.text, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False, False))
                    check.Add(New TableField("Deleted", FieldType.logical, "0", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), check)
                End Sub

                Private Shared Sub accounts()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    check.Add(New TableField("SchemeGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("GroupGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("active", FieldType.logical, "0", False, False))
                    check.Add(New TableField("description", FieldType.MemoText, "", False, False))
                    ' pollIndex is declared logical here with default "0", while the OLE DB
                    ' schemes table declares a pollIndex column as IntegerLong.
                    check.Add(New TableField("pollIndex", FieldType.logical, "0", False, False))
                    check.Add(New TableField("intUsername", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("intPassword", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("pcInfo", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("CostUnit", FieldType.MemoText, "", False, False))

                    check.Add(New TableField("Deleted", FieldType.logical, "0", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), check)
                End Sub

                Private Shared Sub account_credentials()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    check.Add(New TableField("AccountGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("CredentialsIndex", FieldType.logical, "0", False, False))
                    check.Add(New TableField("DisplayName", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Username", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("AuthUsername", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Password", FieldType.MemoText, "", False, False))

                    ' This table has no Deleted column, unlike accounts and agents.
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), check)
                End Sub

                Private Shared Sub autobackup()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    ' The count columns here are given an empty default instead of the "0" used
                    ' for the logical flags in the other tables.
                    check.Add(New TableField("DataLength", FieldType.logical, "", False, False))
                    check.Add(New TableField("CntTables", FieldType.logical, "", False, False))
                    check.Add(New TableField("CntRows", FieldType.logical, "", False, False))
                    check.Add(New TableField("CntErrors", FieldType.logical, "", False, False))
                    ' autobackup ends with CreatedDate and has no RoboTimeStamp or Deleted column,
                    ' unlike the other tables in this class.
                    check.Add(New TableField("CreatedDate", FieldType.text, HelpersObnorelPublic.Common.OleDbDate(DateTime.MinValue, True), False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), check)
                End Sub

                Private Shared Sub contact_groups()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    check.Add(New TableField("ExternGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("SchemeGUID", FieldType.MemoText, "", False, False))
                    ' These logical flags have an empty default, whereas Active and Deleted in the
                    ' other tables default to "0".
                    check.Add(New TableField("Persistent", FieldType.logical, "", False, False))
                    check.Add(New TableField("ReadOnly", FieldType.logical, "", False, False))
                    check.Add(New TableField("Expanded", FieldType.logical, "", False, False))
                    check.Add(New TableField("Designation", FieldType.MemoText, "", False, False))

                    ' CreatedDate has no default here, unlike in agents and autobackup, where it
                    ' gets the OleDbDate(DateTime.MinValue) string.
                    check.Add(New TableField("CreatedDate", FieldType.text, "", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), check)
                End Sub

                Private Shared Sub contacts()
                    Dim check As New ArrayList
                    check.Add(New TableField("GUID", FieldType.MemoText, "", True, False))
                    check.Add(New TableField("ExternGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("SchemeGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("GroupGUID", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Persistent", FieldType.logical, "", False, False))
                    check.Add(New TableField("ReadOnly", FieldType.logical, "", False, False))
                    check.Add(New TableField("Firstname", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Lastname", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Company", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Position", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Email", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("WebSite", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Street", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Zip", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("City", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Country", FieldType.MemoText, "", False, False))
                    ' SDI, AccountSlot and IsPresenceRelevant follow the contact_groups flags in
                    ' having an empty default.
                    check.Add(New TableField("SDI", FieldType.logical, "", False, False))
                    check.Add(New TableField("Phone1", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Phone2", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Phone3", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Phone4", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("Entity", FieldType.MemoText, "", False, False))
                    check.Add(New TableField("AccountSlot", FieldType.logical, "", False, False))
                    check.Add(New TableField("IsPresenceRelevant", FieldType.logical, "", False, False))
                    check.Add(New TableField("Remark", FieldType.MemoText, "", False, False))

                    ' contacts repeats the contact_groups pattern: CreatedDate and RoboTimeStamp
                    ' come last as text columns with no default.
                    check.Add(New TableField("CreatedDate", FieldType.text, "", False, False))
                    check.Add(New TableField("RoboTimeStamp", FieldType.text, "", False, False))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), check)
                End Sub
            End Class

        End Class

    End Class
End Namespace
