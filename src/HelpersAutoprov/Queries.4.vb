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
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                ' ExternGUID is the only column that uses the nullable GUID type; all other GUID
                ' columns use ftGUID.
                G.Add(New TableField("ExternGUID", FieldType.ftGUIDnull, "", False))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("Persistent", FieldType.ftBoolean, "", False))
                G.Add(New TableField("ReadOnly", FieldType.ftBoolean, "", False))
                G.Add(New TableField("Expanded", FieldType.ftBoolean, "", False))
                G.Add(New TableField("Designation", FieldType.ftVarchar, "", False))
                G.Add(New TableField("CreatedDate", FieldType.ftDate, "", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), G)
            End Sub

            Private Shared Sub contacts()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("ExternGUID", FieldType.ftGUIDnull, "", False))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("GroupGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("Persistent", FieldType.ftBoolean, "", False))
                G.Add(New TableField("ReadOnly", FieldType.ftBoolean, "", False))
                G.Add(New TableField("Firstname", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Lastname", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Company", FieldType.ftText, "", False))
                G.Add(New TableField("Position", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Email", FieldType.ftText, "", False))
                G.Add(New TableField("WebSite", FieldType.ftText, "", False))
                G.Add(New TableField("Street", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Zip", FieldType.ftChar8, "", False))
                G.Add(New TableField("City", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Country", FieldType.ftVarchar, "", False))
                G.Add(New TableField("SDI", FieldType.ftDouble, "", False))
                G.Add(New TableField("Phone1", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Phone2", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Phone3", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Phone4", FieldType.ftVarchar, "", False))
                G.Add(New TableField("Entity", FieldType.ftVarchar, "", False))
                G.Add(New TableField("AccountSlot", FieldType.ftBigInt, "", False))
                G.Add(New TableField("IsPresenceRelevant", FieldType.ftBoolean, "", False))
                G.Add(New TableField("Remark", FieldType.ftText, "", False))
                G.Add(New TableField("CreatedDate", FieldType.ftDate, "", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), G)
            End Sub

            Private Shared Sub files()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("FileName", FieldType.ftVarchar, "", False))
                G.Add(New TableField("FileSize", FieldType.ftInteger, "0", False))
                G.Add(New TableField("FileBytes", FieldType.ftImage, "", False))
                ' New Date is the zero date, 1 January 0001 at midnight, not the current time. The
                ' default is therefore a fixed value, and rows that omit CreatedDate get that
                ' date.
                G.Add(New TableField("CreatedDate", FieldType.ftDate, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), G)
            End Sub

            ''' <summary>
            ''' Unlike the tables above, forms has no SchemeGUID column, so its rows are not tied to
            ''' a scheme.
            ''' </summary>
            Private Shared Sub forms()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("isActive", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("formType", FieldType.ftBigInt, "0", False))
                G.Add(New TableField("description", FieldType.ftVarchar, "", False))
                G.Add(New TableField("content", FieldType.ftText, "", False))
                G.Add(New TableField("width", FieldType.ftBigInt, "0", False))
                G.Add(New TableField("height", FieldType.ftBigInt, "0", False))
                G.Add(New TableField("positioning", FieldType.ftBigInt, "0", False))
                ' Deleted defaults to 0, so rows inserted without this column read as not deleted.
                G.Add(New TableField("Deleted", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), G)
            End Sub

            Private Shared Sub groups()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("active", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("description", FieldType.ftVarchar, "0", False))
                G.Add(New TableField("priorPoll", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("pollIndex", FieldType.ftBigInt, "0", False))
                G.Add(New TableField("params", FieldType.ftText, "", False))
                G.Add(New TableField("Deleted", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), G)
            End Sub

            ''' <summary>
            ''' Every identifying column from schemeGUID through LocalIP is declared ftGUID, so each
            ''' one can only hold GUID values.
            ''' </summary>
            Private Shared Sub logs()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("schemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("accountGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("reqID", FieldType.ftGUID, "", False))
                G.Add(New TableField("reqLIC", FieldType.ftGUID, "", False))
                G.Add(New TableField("reqLCID", FieldType.ftGUID, "", False))
                G.Add(New TableField("LicenseKey", FieldType.ftGUID, "", False))
                G.Add(New TableField("VersionID", FieldType.ftGUID, "", False))
                G.Add(New TableField("windowsUser", FieldType.ftGUID, "", False))
                G.Add(New TableField("LocalIP", FieldType.ftGUID, "", False))

                G.Add(New TableField("reqDisplayName", FieldType.ftVarchar, "", False))
                G.Add(New TableField("reqUsername", FieldType.ftVarchar, "", False))
                G.Add(New TableField("reqAuthUsername", FieldType.ftVarchar, "", False))
                G.Add(New TableField("reqPassword", FieldType.ftVarchar, "", False))
                G.Add(New TableField("reqIntUsername", FieldType.ftVarchar, "", False))
                G.Add(New TableField("reqIntPassword", FieldType.ftVarchar, "", False))
                G.Add(New TableField("errorIndex", FieldType.ftBigInt, "0", False))
                G.Add(New TableField("responseParams", FieldType.ftText, "", False))
                ' This gets the same zero-date default as files.CreatedDate, not the insert time.
                G.Add(New TableField("CreatedDate", FieldType.ftDate, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                G.Add(New TableField("Deleted", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), G)
            End Sub

            ''' <summary>
            ''' This table has no RoboTimeStamp or Deleted column, unlike most tables here. Code
            ''' that filters or stamps rows by those columns cannot be used on it unchanged.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("Message", FieldType.ftText, "", False))
                ' Width and Height default to 300 and 200. A row inserted with neither gets a 300
                ' by 200 size rather than 0.
                G.Add(New TableField("Width", FieldType.ftDouble, "300", False))
                G.Add(New TableField("Height", FieldType.ftDouble, "200", False))
                G.Add(New TableField("Modal", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("FadeInMS", FieldType.ftDouble, "0", False))
                G.Add(New TableField("FormBorder", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("Position", FieldType.ftDouble, "0", False))
                G.Add(New TableField("TopMost", FieldType.ftBoolean, "0", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), G)
            End Sub

            Private Shared Sub messages()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("active", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("messageType", FieldType.ftBigInt, "0", False))              'AutoprovConsts.messageType....
                ' LCID is ftChar8 here and in params. In poll_requests, LCID is ftBigInt, so
                ' comparing the two needs a type conversion.
                G.Add(New TableField("LCID", FieldType.ftChar8, "", False))
                G.Add(New TableField("messageId", FieldType.ftBigInt, "0", False))           'Nachrichten ID
                G.Add(New TableField("messageXML", FieldType.ftText, "", False))
                G.Add(New TableField("Deleted", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), G)
            End Sub

            Private Shared Sub params()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("active", FieldType.ftBoolean, "0", False))

                G.Add(New TableField("paramsType", FieldType.ftBoolean, "0", False))           '0=system, 1=user
                G.Add(New TableField("lcid", FieldType.ftChar8, "", False))              'LieferantenCustomerID
                G.Add(New TableField("messageType", FieldType.ftBigInt, "0", False))        'AutoprovConsts.messageType..

                G.Add(New TableField("params", FieldType.ftText, "", False))
                G.Add(New TableField("Deleted", FieldType.ftBoolean, "0", False))
                G.Add(New TableField("RoboTimeStamp", FieldType.ftDate, "", False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), G)
            End Sub

            ''' <summary>
            ''' This is the only table keyed by a text column instead of a GUID. It allows one row
            ''' per LICID, and a second row with the same LICID violates the key.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim G As New ArrayList
                G.Add(New TableField("LICID", FieldType.ftVarchar, "", True))
                ' This LCID is numeric with default 0, unlike the ftChar8 lcid in messages and
                ' params.
                G.Add(New TableField("LCID", FieldType.ftBigInt, "0", False))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("AccountGUID", FieldType.ftGUID, "", False))
                ' PollDate defaults to the zero date, so a row inserted without it looks older
                ' than any real poll.
                G.Add(New TableField("PollDate", FieldType.ftDate, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), G)
            End Sub

            Private Shared Sub poll_reload()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))   'Vertragsgruppe GUID
                G.Add(New TableField("PollActionID", FieldType.ftGUID, "", False))
                G.Add(New TableField("AccountGUID", FieldType.ftGUID, "", False))    'hier Anwender GUID eintragen....
                ' PollDateLimit defaults to the zero date. A row inserted without an explicit
                ' limit therefore already has a limit in the past.
                G.Add(New TableField("PollDateLimit", FieldType.ftDate, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), G)
            End Sub

            Private Shared Sub poll_messages()
                Dim G As New ArrayList
                G.Add(New TableField("GUID", FieldType.ftGUID, "", True))
                G.Add(New TableField("MessageEditorGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("SchemeGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("GroupGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("AccountGUID", FieldType.ftGUID, "", False))
                G.Add(New TableField("PollMessageID", FieldType.ftGUID, "", False))
                ' MessageLevel defaults to 0 when no level is given.
                G.Add(New TableField("MessageLevel", FieldType.ftBigInt, "0", False))
                ' Both dates default to the zero date from New Date, not to the insert time.
                ' MessageDateLimit therefore starts in the past unless it is set.
                G.Add(New TableField("MessageDateLimit", FieldType.ftDate, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                G.Add(New TableField("CreatedDate", FieldType.ftDate, HelpersObnorelPublic.Common.OleDbDate(New Date, True), False))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), G)
            End Sub

        End Class
    End Class

End Class
End Namespace
