' Declares the SQLite table layouts used by the Autoprov queries, with one private shared sub per
' table. Each sub builds a fresh ArrayList of TableField column descriptions and hands it,
' together with a resolved table name, to CheckDBTable, which is inherited from the SQL2 SQLite
' CheckDB base. The subs share no state in this code: each touches only its own local list. The
' order that matters is the order of Add calls inside a sub, because that is the column order
' CheckDBTable receives. The Imports brings TableField and FieldType into scope unqualified.
Imports HelpersObnorelPublic.SQL2

Namespace HelpersAutoprov
Partial Public Class Queries
    Partial Public Class CheckDB
        Partial Private Class SQLite
            Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

#Region "Create Tables"
            ''' <summary>
            ''' Each sub here describes one table as an ordered list of TableField entries and
            ''' passes it to the inherited CheckDBTable with the table name from HelpersAutoprov.DB.GetTableName.
            ''' The third TableField argument is the column default as text, so numeric defaults are
            ''' written as strings such as "0".
            ''' </summary>
            Private Shared Sub files()
                ' The list is an untyped ArrayList, so the compiler does not check that only
                ' TableField objects are added. CheckDBTable receives whatever was added, in Add
                ' order.
                Dim fields As New ArrayList
                ' In every sub of this file, only the first column is passed True as the fourth
                ' argument and all later columns get False. The fifth argument is False for every
                ' column in the file.
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("FileName", FieldType.String, "", False, False))
                fields.Add(New TableField("FileSize", FieldType.Integer, "0", False, False))
                ' FileBytes is the file's only Blob column, and its default is empty text.
                fields.Add(New TableField("FileBytes", FieldType.Blob, "", False, False))
                ' This default is the text OleDbDate returns for Date.MinValue with its flag set
                ' to True, not a literal. The same expression supplies every date default in this
                ' file except RoboTimeStamp and the db_logs CreatedDate, which pass empty text.
                fields.Add(New TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                ' RoboTimeStamp is a Date column with empty default text. It is the last column of
                ' files, forms, groups, logs, messages, params, poll_counter, schemes and db_logs,
                ' and it is absent from message_editor, poll_requests, poll_reload and
                ' poll_messages.
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                ' The name comes from HelpersAutoprov.DB.GetTableName with an enum member rather than a literal,
                ' so renaming the physical table has to go through that lookup.
                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), fields)
            End Sub

            ''' <summary>
            ''' The forms layout keeps its flags and layout sizes (isActive, formType, width,
            ''' height, positioning) as Integer columns defaulting to "0". Its text columns,
            ''' description and content, default to empty text.
            ''' </summary>
            Private Shared Sub forms()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("isActive", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("formType", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("description", FieldType.String, "", False, False))
                fields.Add(New TableField("content", FieldType.String, "", False, False))
                fields.Add(New TableField("width", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("height", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("positioning", FieldType.Integer, "0", False, False))
                ' Deleted is an Integer defaulting to "0" here and in groups, logs, messages and
                ' params; schemes declares it the same way. Nothing shares this declaration, so
                ' changing its type or default means editing each of those subs.
                fields.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), fields)
            End Sub

            ''' <summary>
            ''' The groups layout repeats priorPoll and pollIndex from schemes, with the same
            ''' Integer type and "0" default. It also carries a SchemeGUID text column, as files,
            ''' params, poll_reload, poll_messages and poll_counter do.
            ''' </summary>
            Private Shared Sub groups()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("active", FieldType.Integer, "0", False, False))
                ' description is the one String column in this file whose default text is "0"
                ' rather than empty text.
                fields.Add(New TableField("description", FieldType.String, "0", False, False))
                fields.Add(New TableField("priorPoll", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("pollIndex", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("params", FieldType.String, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), fields)
            End Sub

            ''' <summary>
            ''' logs and schemes are the widest layouts here, with 21 columns each. In logs, every
            ''' column is a String with empty default except errorIndex and Deleted, which are
            ''' Integer with "0", and CreatedDate and RoboTimeStamp, which are Date.
            ''' </summary>
            Private Shared Sub logs()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                ' The column is spelled schemeGUID here, while files, groups, params and the poll
                ' tables use SchemeGUID. Code that reads columns by name should match the exact
                ' spelling each table declares.
                fields.Add(New TableField("schemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("accountGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("reqID", FieldType.String, "", False, False))
                fields.Add(New TableField("reqLIC", FieldType.String, "", False, False))
                ' reqLCID is stored as text. The LCID columns of messages and params are also
                ' text, but poll_requests declares its LCID as Integer.
                fields.Add(New TableField("reqLCID", FieldType.String, "", False, False))
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False, False))
                fields.Add(New TableField("VersionID", FieldType.String, "", False, False))
                fields.Add(New TableField("windowsUser", FieldType.String, "", False, False))
                fields.Add(New TableField("LocalIP", FieldType.String, "", False, False))
                fields.Add(New TableField("reqDisplayName", FieldType.String, "", False, False))
                fields.Add(New TableField("reqUsername", FieldType.String, "", False, False))
                fields.Add(New TableField("reqAuthUsername", FieldType.String, "", False, False))
                fields.Add(New TableField("reqPassword", FieldType.String, "", False, False))
                fields.Add(New TableField("reqIntUsername", FieldType.String, "", False, False))
                fields.Add(New TableField("reqIntPassword", FieldType.String, "", False, False))
                ' errorIndex is the only numeric request-result column in logs; its "0" default
                ' applies when no value is given.
                fields.Add(New TableField("errorIndex", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("responseParams", FieldType.String, "", False, False))
                fields.Add(New TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                fields.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), fields)
            End Sub

            ''' <summary>
            ''' message_editor has two non-zero numeric defaults, Width "300" and Height "200"; the
            ''' only other non-zero numeric default in the file is the schemes pollTimer "10". This
            ''' table has neither a Deleted nor a RoboTimeStamp column.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("Message", FieldType.String, "", False, False))
                ' Defaults here are text. Editing "300" to a non-numeric string would still
                ' compile, since nothing in this sub checks that the text parses as an Integer.
                fields.Add(New TableField("Width", FieldType.Integer, "300", False, False))
                fields.Add(New TableField("Height", FieldType.Integer, "200", False, False))
                fields.Add(New TableField("Modal", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("FadeInMS", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("FormBorder", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("Position", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("TopMost", FieldType.Integer, "0", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), fields)
            End Sub

            ''' <summary>
            ''' The messages layout pairs a text LCID with an Integer messageId and messageType. The
            ''' message body is held as a String column named messageXML with empty default.
            ''' </summary>
            Private Shared Sub messages()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("active", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("messageType", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("LCID", FieldType.String, "", False, False))
                fields.Add(New TableField("messageId", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("messageXML", FieldType.String, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), fields)
            End Sub

            ''' <summary>
            ''' The params layout mirrors messages in part: it has messageType as Integer and lcid
            ''' as text. It adds SchemeGUID and paramsType, and stores its body in a String column
            ''' named params.
            ''' </summary>
            Private Shared Sub params()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("active", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("paramsType", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("lcid", FieldType.String, "", False, False))
                fields.Add(New TableField("messageType", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("params", FieldType.String, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), fields)
            End Sub

            ''' <summary>
            ''' poll_requests is the only table whose first, True-flagged column is not named GUID;
            ''' LICID takes that place. Its LCID is declared Integer with empty default text, unlike
            ''' the text LCID columns elsewhere.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim fields As New ArrayList
                fields.Add(New TableField("LICID", FieldType.String, "", True, False))
                fields.Add(New TableField("LCID", FieldType.Integer, "", False, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("AccountGUID", FieldType.String, "", False, False))
                ' PollDate takes the same OleDbDate(Date.MinValue, True) default text used for the
                ' other dated poll columns.
                fields.Add(New TableField("PollDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), fields)
            End Sub

            ''' <summary>
            ''' The poll_reload layout keys on GUID and holds a text PollActionID next to SchemeGUID
            ''' and AccountGUID. Its one date column, PollDateLimit, defaults through OleDbDate.
            ''' </summary>
            Private Shared Sub poll_reload()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("PollActionID", FieldType.String, "", False, False))
                fields.Add(New TableField("AccountGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("PollDateLimit", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), fields)
            End Sub

            ''' <summary>
            ''' poll_messages has two date columns, MessageDateLimit and CreatedDate, both
            ''' defaulting through OleDbDate. Its MessageEditorGUID and GroupGUID are plain text
            ''' columns; nothing in this sub ties them to the message_editor or groups layouts.
            ''' </summary>
            Private Shared Sub poll_messages()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("MessageEditorGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("GroupGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("AccountGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("PollMessageID", FieldType.String, "", False, False))
                ' MessageLevel is the only Integer column in poll_messages and defaults to "0".
                fields.Add(New TableField("MessageLevel", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("MessageDateLimit", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                fields.Add(New TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), fields)
            End Sub

            ''' <summary>
            ''' In poll_counter, PollCount is an Integer column given empty default text, unlike the
            ''' "0" used by most Integer columns in this file.
            ''' </summary>
            Private Shared Sub poll_counter()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("PollCount", FieldType.Integer, "", False, False))
                fields.Add(New TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), fields)
            End Sub

            ''' <summary>
            ''' The schemes layout carries the polling settings (disablePoll, pollTimer, priorPoll,
            ''' pollIndex) alongside branding, ACS, licence and force* flags. Every flag and count
            ''' is an Integer defaulting to "0", except pollTimer.
            ''' </summary>
            Private Shared Sub schemes()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("Description", FieldType.String, "", False, False))
                fields.Add(New TableField("active", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("isBrand", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("fetchUrlSequence", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("phoneId", FieldType.String, "", False, False))
                fields.Add(New TableField("disablePoll", FieldType.Integer, "0", False, False))
                ' pollTimer is an Integer column with default text "10". It is the only schemes
                ' column with a non-zero numeric default.
                fields.Add(New TableField("pollTimer", FieldType.Integer, "10", False, False))
                fields.Add(New TableField("priorPoll", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("pollIndex", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("brandId", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("ACSActive", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("ACSServer", FieldType.String, "", False, False))
                fields.Add(New TableField("maxLicences", FieldType.Integer, "0", False, False))
                ' validUntil gets the same OleDbDate(Date.MinValue, True) default text as the
                ' other dated columns.
                fields.Add(New TableField("validUntil", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                ' The four force* columns, forceDisplayName, forceUsername, forceAuthUsername and
                ' forcePassword, are each Integer defaulting to "0". Their names line up with the
                ' reqDisplayName, reqUsername, reqAuthUsername and reqPassword text columns in
                ' logs.
                fields.Add(New TableField("forceDisplayName", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("forceUsername", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("forceAuthUsername", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("forcePassword", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))


                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), fields)
            End Sub

            ''' <summary>
            ''' The db_logs layout stores one row per logged query, with agentGUID, callerFunction,
            ''' dbTable and sqlQuery all held as text with empty defaults. It has no Deleted column.
            ''' </summary>
            Private Shared Sub db_logs()
                Dim fields As New ArrayList
                fields.Add(New TableField("GUID", FieldType.String, "", True, False))
                fields.Add(New TableField("agentGUID", FieldType.String, "", False, False))
                fields.Add(New TableField("callerFunction", FieldType.String, "", False, False))
                fields.Add(New TableField("dbTable", FieldType.String, "", False, False))
                fields.Add(New TableField("sqlQuery", FieldType.String, "", False, False))
                ' Unlike every other CreatedDate in this file, this one passes empty default text
                ' instead of the OleDbDate expression.
                fields.Add(New TableField("CreatedDate", FieldType.Date, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.Date, "", False, False))

                ' The table name resolves from the ninja_db_logs enum member in the same way as
                ' every other sub here.
                CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), fields)
            End Sub
#End Region

        End Class

    End Class

End Class
End Namespace
