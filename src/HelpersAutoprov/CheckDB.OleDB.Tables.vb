' Builds the expected column layout of twelve database tables, one shared routine per table, for
' the OLE DB flavour of the database check. Each routine fills its own local ArrayList of
' TableField entries, with the key column first, and passes it to SQL2.CheckDBTable. The table
' name comes from HelpersAutoprov.DB.GetTableName for a member of AutoprovConsts.dbTables. The
' routines share no state and none calls another, so their order does not matter. Defaults are
' passed as strings, so numeric and boolean defaults appear as "0", "300" and so on, and date
' defaults come from OleDbDate applied to New Date.
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Partial Public Class Queries

    Partial Public Class CheckDB
        Partial Private Class OleDB
            Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB

            ''' <summary>
            ''' Each routine lists a table's columns in an ArrayList and passes them with the table
            ''' name from HelpersAutoprov.DB.GetTableName to CheckDBTable. The third argument is the default and the
            ''' fourth marks the key; every table here has exactly one key column.
            ''' </summary>
            Private Shared Sub contact_groups()
                ' A group row has both a guid key and a free-text ExternGUID, so an outside
                ' identifier stored there need not be guid-shaped; every column in this table gets
                ' an empty default string.
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("ExternGUID", FieldType.text, "", False))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("Persistent", FieldType.boolean, "", False))
                G.Add(New TableField("ReadOnly", FieldType.boolean, "", False))
                G.Add(New TableField("Expanded", FieldType.boolean, "", False))
                G.Add(New TableField("Designation", FieldType.text, "", False))
                G.Add(New TableField("CreatedDate", FieldType.date, "", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                ' The enum member is what ties this list to a physical table, so a list and its
                ' dbTables member must stay paired; a wrong member would set this column list
                ' against another table's name.
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), G)
            End Sub

            ''' <summary>
            ''' Starts with the same GUID, ExternGUID, SchemeGUID, Persistent and ReadOnly columns
            ''' as contact_groups and adds GroupGUID. As in contact_groups, every default here is
            ''' empty, including those for the booleans, SDI and AccountSlot, whereas later tables
            ''' pass "0" for such columns.
            ''' </summary>
            Private Shared Sub contacts()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("ExternGUID", FieldType.text, "", False))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("GroupGUID", FieldType.guid, "", False))
                G.Add(New TableField("Persistent", FieldType.boolean, "", False))
                G.Add(New TableField("ReadOnly", FieldType.boolean, "", False))
                G.Add(New TableField("Firstname", FieldType.text, "", False))
                G.Add(New TableField("Lastname", FieldType.text, "", False))
                ' Company, Email, WebSite and Remark are declared memo, while the name, address
                ' and phone columns are text.
                G.Add(New TableField("Company", FieldType.memo, "", False))
                G.Add(New TableField("Position", FieldType.text, "", False))
                G.Add(New TableField("Email", FieldType.memo, "", False))
                G.Add(New TableField("WebSite", FieldType.memo, "", False))
                G.Add(New TableField("Street", FieldType.text, "", False))
                G.Add(New TableField("Zip", FieldType.text, "", False))
                G.Add(New TableField("City", FieldType.text, "", False))
                G.Add(New TableField("Country", FieldType.text, "", False))
                ' SDI is the only double among the contact columns, and AccountSlot below is the
                ' only int.
                G.Add(New TableField("SDI", FieldType.double, "", False))
                G.Add(New TableField("Phone1", FieldType.text, "", False))
                G.Add(New TableField("Phone2", FieldType.text, "", False))
                G.Add(New TableField("Phone3", FieldType.text, "", False))
                G.Add(New TableField("Phone4", FieldType.text, "", False))
                G.Add(New TableField("Entity", FieldType.text, "", False))
                G.Add(New TableField("AccountSlot", FieldType.int, "", False))
                G.Add(New TableField("IsPresenceRelevant", FieldType.boolean, "", False))
                G.Add(New TableField("Remark", FieldType.memo, "", False))
                G.Add(New TableField("CreatedDate", FieldType.date, "", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), G)
            End Sub

            ''' <summary>
            ''' FileSize defaults to "0", while FileBytes, the only binary column in these tables,
            ''' gets an empty default.
            ''' </summary>
            Private Shared Sub files()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("FileName", FieldType.text, "", False))
                G.Add(New TableField("FileSize", FieldType.int, "0", False))
                G.Add(New TableField("FileBytes", FieldType.binary, "", False))
                ' New Date is the default DateTime value, midnight on 1 January of year 1, so this
                ' default is whatever OleDbDate renders for that minimum date and not the current
                ' time. The same expression supplies the date defaults in logs and in the three
                ' poll tables.
                G.Add(New TableField("CreatedDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), G)
            End Sub

            ''' <summary>
            ''' forms has no SchemeGUID column and is keyed only by GUID; its boolean and int
            ''' columns (isActive, formType, width, height, positioning, Deleted) all default to
            ''' "0", and its two string columns default to empty.
            ''' </summary>
            Private Shared Sub forms()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("isActive", FieldType.boolean, "0", False))
                G.Add(New TableField("formType", FieldType.int, "0", False))
                G.Add(New TableField("description", FieldType.text, "", False))
                G.Add(New TableField("content", FieldType.memo, "", False))
                G.Add(New TableField("width", FieldType.int, "0", False))
                G.Add(New TableField("height", FieldType.int, "0", False))
                G.Add(New TableField("positioning", FieldType.int, "0", False))
                G.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), G)
            End Sub

            ''' <summary>
            ''' Here active, priorPoll, pollIndex, Deleted and also the text column description all
            ''' take "0" as their default string, while the memo params gets an empty one.
            ''' </summary>
            Private Shared Sub groups()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("active", FieldType.boolean, "0", False))
                G.Add(New TableField("description", FieldType.text, "0", False))
                G.Add(New TableField("priorPoll", FieldType.boolean, "0", False))
                G.Add(New TableField("pollIndex", FieldType.int, "0", False))
                G.Add(New TableField("params", FieldType.memo, "", False))
                G.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), G)
            End Sub

            ''' <summary>
            ''' Every identifying column from schemeGUID through LocalIP is declared guid.
            ''' </summary>
            Private Shared Sub logs()
                ' The ten guid columns and the six request text columns all take empty defaults;
                ' errorIndex and Deleted start at "0", and CreatedDate uses the OleDbDate minimum
                ' as in files.
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("schemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("accountGUID", FieldType.guid, "", False))
                G.Add(New TableField("reqID", FieldType.guid, "", False))
                G.Add(New TableField("reqLIC", FieldType.guid, "", False))
                G.Add(New TableField("reqLCID", FieldType.guid, "", False))
                G.Add(New TableField("LicenseKey", FieldType.guid, "", False))
                G.Add(New TableField("VersionID", FieldType.guid, "", False))
                G.Add(New TableField("windowsUser", FieldType.guid, "", False))
                G.Add(New TableField("LocalIP", FieldType.guid, "", False))

                G.Add(New TableField("reqDisplayName", FieldType.text, "", False))
                G.Add(New TableField("reqUsername", FieldType.text, "", False))
                G.Add(New TableField("reqAuthUsername", FieldType.text, "", False))
                G.Add(New TableField("reqPassword", FieldType.text, "", False))
                G.Add(New TableField("reqIntUsername", FieldType.text, "", False))
                G.Add(New TableField("reqIntPassword", FieldType.text, "", False))
                G.Add(New TableField("errorIndex", FieldType.int, "0", False))
                G.Add(New TableField("responseParams", FieldType.memo, "", False))
                G.Add(New TableField("CreatedDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                G.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), G)
            End Sub

            ''' <summary>
            ''' Width and Height are doubles with string defaults "300" and "200"; FadeInMS and
            ''' Position are doubles defaulting to "0". This table has no SchemeGUID, Deleted or
            ''' RoboTimeStamp column.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("Message", FieldType.memo, "", False))
                G.Add(New TableField("Width", FieldType.double, "300", False))
                G.Add(New TableField("Height", FieldType.double, "200", False))
                G.Add(New TableField("Modal", FieldType.boolean, "0", False))
                G.Add(New TableField("FadeInMS", FieldType.double, "0", False))
                G.Add(New TableField("FormBorder", FieldType.boolean, "0", False))
                G.Add(New TableField("Position", FieldType.double, "0", False))
                G.Add(New TableField("TopMost", FieldType.boolean, "0", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), G)
            End Sub

            Private Shared Sub messages()
                Dim G As New ArrayList
                ' messages and params share active, messageType, a text LCID, Deleted and
                ' RoboTimeStamp; messages adds the int messageId and the memo messageXML, while
                ' params adds SchemeGUID, paramsType and the memo params.
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("active", FieldType.boolean, "0", False))
                G.Add(New TableField("messageType", FieldType.int, "0", False))              'AutoprovConsts.messageType....
                ' LCID is text here and in params. In poll_requests, LCID is an int, so
                ' comparing the two needs a type conversion.
                G.Add(New TableField("LCID", FieldType.text, "", False))
                G.Add(New TableField("messageId", FieldType.int, "0", False))           'Nachrichten ID
                G.Add(New TableField("messageXML", FieldType.memo, "", False))
                G.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), G)
            End Sub

            Private Shared Sub params()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("active", FieldType.boolean, "0", False))

                ' Because paramsType is declared boolean, it can hold only the two states the
                ' trailing note lists; a third kind would need a different field type here.
                G.Add(New TableField("paramsType", FieldType.boolean, "0", False))           '0=system, 1=user
                G.Add(New TableField("lcid", FieldType.text, "", False))              'LieferantenCustomerID
                G.Add(New TableField("messageType", FieldType.int, "0", False))        'AutoprovConsts.messageType..

                G.Add(New TableField("params", FieldType.memo, "", False))
                G.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), G)
            End Sub

            Private Shared Sub poll_requests()
                Dim G As New ArrayList
                ' poll_requests is the one table keyed by a text column, LICID, rather than by a
                ' guid GUID, and it has no GUID column at all.
                G.Add(New TableField("LICID", FieldType.text, "", True))
                ' This LCID is numeric with default 0, unlike the text lcid in messages and
                ' params.
                G.Add(New TableField("LCID", FieldType.int, "0", False))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("AccountGUID", FieldType.guid, "", False))
                ' PollDate's default is the same year-1 value rendered by OleDbDate; this table
                ' has no Deleted or RoboTimeStamp column.
                G.Add(New TableField("PollDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), G)
            End Sub

            Private Shared Sub poll_reload()
                Dim G As New ArrayList
                ' Besides its key, poll_reload holds three guid references and PollDateLimit,
                ' whose default is the OleDbDate minimum; like the other poll tables it has
                ' neither RoboTimeStamp nor Deleted.
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))   'Vertragsgruppe GUID
                G.Add(New TableField("PollActionID", FieldType.guid, "", False))
                G.Add(New TableField("AccountGUID", FieldType.guid, "", False))    'hier Anwender GUID eintragen....
                G.Add(New TableField("PollDateLimit", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), G)
            End Sub

            Private Shared Sub poll_messages()
                Dim G As New ArrayList
                ' Apart from the key, this table holds five guid reference columns
                ' (MessageEditorGUID, SchemeGUID, GroupGUID, AccountGUID, PollMessageID), the int
                ' MessageLevel defaulting to "0", and two dates.
                G.Add(New TableField("GUID", FieldType.guid, "", True))
                G.Add(New TableField("MessageEditorGUID", FieldType.guid, "", False))
                G.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                G.Add(New TableField("GroupGUID", FieldType.guid, "", False))
                G.Add(New TableField("AccountGUID", FieldType.guid, "", False))
                G.Add(New TableField("PollMessageID", FieldType.guid, "", False))
                G.Add(New TableField("MessageLevel", FieldType.int, "0", False))
                ' MessageDateLimit and CreatedDate both default to the OleDbDate rendering of New
                ' Date, so a row inserted without explicit dates gets the year-1 value in both
                ' rather than a current timestamp.
                G.Add(New TableField("MessageDateLimit", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                G.Add(New TableField("CreatedDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), G)
            End Sub

        End Class
    End Class

End Class
End Namespace
