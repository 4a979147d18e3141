' Declares the expected columns of each table as an ArrayList of TableField entries, one private
' shared method per table, and hands each list to SQL2.CheckDBTable together with the table name
' that DB.GetTableName returns for the table's enum entry. The entries are added in column order,
' and every entry after the first passes the name of the entry before it as its third argument.
' Two methods do more than the column check. The logs method runs two ALTER statements on the
' existing table first and discards their errors. The poll_requests method reads the primary keys
' after the check and sets them to LICID and SchemeGUID when either is missing. The methods share
' no state, and each resolves its own table name.
Imports HelpersObnorelPublic.Enums
Imports HelpersObnorelPublic.EnumsObnorelPublic
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Partial Public Class Queries

    Partial Public Class CheckDB

        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

            ''' <summary>
            ''' Each field after GUID names the preceding field as its third argument. Adding a
            ''' column between two others therefore also means changing the third argument of the
            ''' field that now follows it. The list ends with RoboTimeStamp, which gets True as its
            ''' fourth argument, as in most tables of this class.
            ''' </summary>
            Private Shared Sub contacts()
                Dim res As New ArrayList
                ' GUID leaves the third to fifth arguments empty because no field comes before it.
                ' It sets the sixth to True, as the first field of every table in this file does.
                ' poll_requests also sets the sixth argument on SchemeGUID, the second column of
                ' the key it enforces.
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("ExternGUID", FieldType.varchar255, "GUID"))
                res.Add(New TableField("SchemeGUID", FieldType.guid, "ExternGUID"))
                res.Add(New TableField("GroupGUID", FieldType.guid, "SchemeGUID"))
                res.Add(New TableField("Persistent", FieldType.bool, "GroupGUID"))
                res.Add(New TableField("ReadOnly", FieldType.bool, "Persistent"))
                res.Add(New TableField("Firstname", FieldType.text, "ReadOnly"))
                res.Add(New TableField("Lastname", FieldType.text, "Firstname"))
                res.Add(New TableField("Company", FieldType.mediumtext, "Lastname"))
                res.Add(New TableField("Position", FieldType.text, "Company"))
                res.Add(New TableField("Email", FieldType.mediumtext, "Position"))
                res.Add(New TableField("WebSite", FieldType.mediumtext, "Email"))
                res.Add(New TableField("Street", FieldType.text, "WebSite"))
                res.Add(New TableField("Zip", FieldType.text, "Street"))
                res.Add(New TableField("City", FieldType.text, "Zip"))
                res.Add(New TableField("Country", FieldType.text, "City"))
                res.Add(New TableField("SDI", FieldType.int, "Country"))
                res.Add(New TableField("Phone1", FieldType.text, "SDI"))
                res.Add(New TableField("Phone2", FieldType.text, "Phone1"))
                res.Add(New TableField("Phone3", FieldType.text, "Phone2"))
                res.Add(New TableField("Phone4", FieldType.text, "Phone3"))
                res.Add(New TableField("Entity", FieldType.text, "Phone4"))
                res.Add(New TableField("AccountSlot", FieldType.int, "Entity"))
                res.Add(New TableField("IsPresenceRelevant", FieldType.bool, "AccountSlot"))
                res.Add(New TableField("Remark", FieldType.mediumtext, "IsPresenceRelevant"))
                res.Add(New TableField("CreatedDate", FieldType.datetime, "Remark"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate", True))
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), res)
            End Sub

            ''' <summary>
            ''' SchemeGUID sits in the second position, the same place the groups, logs and params
            ''' tables give it. The contacts table puts it third, after ExternGUID.
            ''' </summary>
            Private Shared Sub files()
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("SchemeGUID", FieldType.guid, "GUID"))
                res.Add(New TableField("FileName", FieldType.text, "SchemeGUID"))
                res.Add(New TableField("FileSize", FieldType.bigint, "FileName"))
                res.Add(New TableField("FileDate", FieldType.datetime, "FileSize"))
                ' FileSize is a bigint and FileBytes a longblob, so values beyond the int range
                ' and beyond the mediumtext size used elsewhere in this file still fit.
                res.Add(New TableField("FileBytes", FieldType.longblob, "FileDate"))
                res.Add(New TableField("CreatedDate", FieldType.datetime, "FileBytes"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate", True))
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), res)
            End Sub

            ''' <summary>
            ''' width and height are float columns. The blank lines inside the list only group the
            ''' entries; the third-argument chain runs unbroken through them, for example content
            ''' naming description.
            ''' </summary>
            Private Shared Sub forms()
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("isActive", FieldType.bool, "GUID"))
                res.Add(New TableField("formType", FieldType.int, "isActive"))
                res.Add(New TableField("description", FieldType.text, "formType"))

                res.Add(New TableField("content", FieldType.mediumtext, "description"))
                res.Add(New TableField("width", FieldType.float, "content"))
                res.Add(New TableField("height", FieldType.float, "width"))
                res.Add(New TableField("positioning", FieldType.int, "height"))

                res.Add(New TableField("Deleted", FieldType.bool, "positioning"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True))
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), res)
            End Sub

            ''' <summary>
            ''' Deleted comes just before RoboTimeStamp here, as in forms, logs, messages and
            ''' params. In each of those, RoboTimeStamp names Deleted as its third argument.
            ''' </summary>
            Private Shared Sub groups()
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("SchemeGUID", FieldType.guid, "GUID"))
                res.Add(New TableField("active", FieldType.bool, "SchemeGUID"))
                res.Add(New TableField("description", FieldType.text, "active"))
                res.Add(New TableField("priorPoll", FieldType.bool, "description"))
                res.Add(New TableField("pollIndex", FieldType.int, "priorPoll"))
                res.Add(New TableField("params", FieldType.mediumtext, "pollIndex"))
                res.Add(New TableField("Deleted", FieldType.bool, "params"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), res)
            End Sub

            ''' <summary>
            ''' The table name is read once into tableName because both ALTER statements and the
            ''' final CheckDBTable call need it.
            ''' </summary>
            Private Shared Sub logs()
                Dim tableName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs)
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("schemeGUID", FieldType.guid, "GUID"))
                res.Add(New TableField("accountGUID", FieldType.guid, "SchemeGUID"))
                res.Add(New TableField("reqLIC", FieldType.text, "accountGUID"))
                res.Add(New TableField("reqLCID", FieldType.guid, "reqLIC"))
                res.Add(New TableField("LicenseKey", FieldType.guid, "reqLCID"))
                res.Add(New TableField("VersionID", FieldType.guid, "LicenseKey"))
                res.Add(New TableField("WindowsUser", FieldType.text, "VersionID"))
                res.Add(New TableField("LocalIP", FieldType.guid, "WindowsUser"))
                res.Add(New TableField("reqDisplayName", FieldType.text, "LocalIP"))
                res.Add(New TableField("reqUsername", FieldType.text, "reqDisplayName"))
                res.Add(New TableField("reqAuthUsername", FieldType.text, "reqUsername"))
                res.Add(New TableField("reqPassword", FieldType.text, "reqAuthUsername"))
                res.Add(New TableField("reqIntUsername", FieldType.text, "reqPassword"))
                res.Add(New TableField("reqIntPassword", FieldType.text, "reqIntUsername"))
                res.Add(New TableField("errorIndex", FieldType.int, "reqIntPassword"))
                res.Add(New TableField("responseParams", FieldType.mediumtext, "errorIndex"))
                res.Add(New TableField("CreatedDate", FieldType.datetime, "responseParams"))
                res.Add(New TableField("Deleted", FieldType.bool, "CreatedDate"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True))

                ' The MODIFY runs before CheckDBTable on every call. Any exception is discarded,
                ' including the one raised when the table does not exist yet, so the column check
                ' below still runs.
                Try
                    ' String.Format puts tableName at {0}, the column name at {1} and the column
                    ' type at {2}; the table name goes into the statement unquoted.
                    Dim modifySql = String.Format("ALTER TABLE {0} MODIFY {1} {2} NOT NULL DEFAULT '';", tableName,
                                     "reqLIC",
                                     "VARCHAR(255)")
                    HelpersObnorelPublic.SQL2.ExecuteCommand(modifySql)
                Catch ex As Exception

                End Try

                ' reqID is no longer a column of the table. Errors are discarded here too, so a table
                ' that has no reqID column does not stop the method.
                Try
                    Dim dropSql = String.Format("ALTER TABLE {0} DROP reqID;",
                                     tableName)
                    HelpersObnorelPublic.SQL2.ExecuteCommand(dropSql)
                Catch ex As Exception

                End Try

                ' CheckDBTable runs after both ALTERs, so it checks the table as those statements
                ' left it.
                HelpersObnorelPublic.SQL2.CheckDBTable(tableName, res)
            End Sub

            ''' <summary>
            ''' Unlike most tables in this file, this list declares neither a Deleted flag nor a
            ''' RoboTimeStamp column; it ends with TopMost.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("Message", FieldType.mediumtext, "GUID"))
                res.Add(New TableField("Width", FieldType.float, "Message"))
                res.Add(New TableField("Height", FieldType.float, "Width"))
                res.Add(New TableField("Modal", FieldType.bool, "Height"))
                res.Add(New TableField("FadeInMS", FieldType.bigint, "Modal"))
                res.Add(New TableField("FormBorder", FieldType.bool, "FadeInMS"))
                res.Add(New TableField("Position", FieldType.int, "FormBorder"))
                res.Add(New TableField("TopMost", FieldType.bool, "Position"))
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), res)
            End Sub

            ''' <summary>
            ''' messageId is declared longtext, a wider type than the mediumtext used for messageXML
            ''' just after it.
            ''' </summary>
            Private Shared Sub messages()
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("active", FieldType.bool, "GUID"))
                res.Add(New TableField("messageType", FieldType.int, "active"))
                res.Add(New TableField("LCID", FieldType.smallint, "messageType")) ' Wird nicht benötigt anbindung nur über die Message ID
                res.Add(New TableField("messageId", FieldType.longtext, "LCID"))
                res.Add(New TableField("messageXML", FieldType.mediumtext, "messageId"))
                res.Add(New TableField("Deleted", FieldType.bool, "messageXML"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True))
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), res)
            End Sub

            ''' <summary>
            ''' paramsType and lcid use the same smallint type that poll_requests and
            ''' messages use for similar values.
            ''' </summary>
            Private Shared Sub params()
                Dim res As New ArrayList
                res.Add(New TableField("GUID", FieldType.guid, , , , True))
                res.Add(New TableField("SchemeGUID", FieldType.guid, "GUID"))
                res.Add(New TableField("active", FieldType.bool, "SchemeGUID"))
                res.Add(New TableField("paramsType", FieldType.smallint, "active"))
                res.Add(New TableField("lcid", FieldType.smallint, "paramsType"))
                res.Add(New TableField("messageType", FieldType.int, "lcid"))
                ' params is longtext here, while the groups table declares its own params column
                ' as mediumtext.
                res.Add(New TableField("params", FieldType.longtext, "messageType"))
                res.Add(New TableField("Deleted", FieldType.bool, "params"))
                res.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), res)
            End Sub

            ''' <summary>
            ''' This table has no GUID column. LICID comes first and, together with SchemeGUID,
            ''' forms the primary key the method enforces after the column check.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim tbl_name = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests)
                Dim res As New ArrayList
                res.Add(New TableField("LICID", FieldType.text, , , , True))
                res.Add(New TableField("LCID", FieldType.smallint, "LICID"))
                ' SchemeGUID repeats the sixth argument True that LICID sets; these are the two
                ' columns the key check below expects.
                res.Add(New TableField("SchemeGUID", FieldType.guid, "LCID", , , True))
                res.Add(New TableField("AccountGUID", FieldType.guid, "SchemeGUID"))
                res.Add(New TableField("PollDate", FieldType.datetime, "AccountGUID"))
                ' The columns are checked before the keys, so the key step works on the table as
                ' CheckDBTable left it.
                HelpersObnorelPublic.SQL2.CheckDBTable(tbl_name, res)

                Dim keys = GetPrimaryKeys(tbl_name)
                ' Or evaluates both Contains calls, and the key is rebuilt when either column is
                ' missing. Example: if keys holds only LICID, SchemeGUID is missing, so the list
                ' becomes LICID and SchemeGUID and AddPrimaryKeys receives both. If keys holds
                ' LICID, SchemeGUID and LCID, the test fails and the keys are left as they are,
                ' LCID included.
                If Not keys.Contains("LICID") Or Not keys.Contains("SchemeGUID") Then
                    ' The returned list is cleared and reused, so none of the keys it held are
                    ' passed on. Only the two names added next reach AddPrimaryKeys, in the order
                    ' LICID then SchemeGUID.
                    keys.Clear()
                    keys.Add("LICID")
                    keys.Add("SchemeGUID")
                    AddPrimaryKeys(tbl_name, keys)
                End If

            End Sub

        End Class
    End Class

End Class
End Namespace
