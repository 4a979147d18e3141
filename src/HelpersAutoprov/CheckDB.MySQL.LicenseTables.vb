' Describes the expected columns of the license-code, phone-id, logging, sync, module and
' license-request tables, and passes each description to SQL2.CheckDBTable under that table's
' name. Every method follows the same pattern: it builds a local ArrayList of TableField entries
' in column order, then passes that list with a table name. ninja_keys_license_codes_phoneids gets
' its name from the caller. Every other method gets its name from HelpersAutoprov.DB.GetTableName,
' using a member of AutoprovConsts.dbTables. The methods share no fields, and each list is created
' fresh on every call. They are Private Shared members of a nested MySQL class that inherits from
' HelpersObnorelPublic.SQL2.MySQL.CheckDB.
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Partial Public Class Queries

    Partial Public Class CheckDB

#Region "MySql"
        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

            ''' <summary>
            ''' This is the only table method here that takes its table name as an argument, so the
            ''' same column layout can be checked under any name the caller passes. The other
            ''' methods look their names up through HelpersAutoprov.DB.GetTableName.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_phoneids(tableName As String)

                ' In each TableField, the first two arguments give the column name and its
                ' FieldType. The third repeats the name of the column listed just before it, so
                ' here GUID starts a chain that runs through LastVersionUpdate. In this method and
                ' every other one in the class, GUID is the only entry whose sixth argument is
                ' True.
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("Initiated", FieldType.bool, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("LicenseKey", FieldType.varchar64, "Initiated", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneId", FieldType.varchar128, "LicenseKey", False, "", False, False, ""))
                ' MD5 is declared with FieldType.guid, the same type as the GUID key column, not
                ' with one of the varchar types.
                tableFields.Add(New TableField("MD5", FieldType.guid, "PhoneId", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneStatus", FieldType.smallint, "MD5", False, "", False, False, ""))
                tableFields.Add(New TableField("SoftwareVersion", FieldType.varchar64, "PhoneStatus", False, "", False, False, ""))
                ' LocalIP is varchar64 here but varchar128 in license_check_yoda. A 100-character
                ' value fits the yoda column but is longer than this one.
                tableFields.Add(New TableField("LocalIP", FieldType.varchar64, "SoftwareVersion", False, "", False, False, ""))
                tableFields.Add(New TableField("WinUser", FieldType.varchar128, "LocalIP", False, "", False, False, ""))
                tableFields.Add(New TableField("LastVersionUpdate", FieldType.datetime, "WinUser", False, "", False, False, ""))
                ' CreatedDate and RoboTimeStamp pass an empty third argument, so they break the
                ' chain of predecessor names. In ninja_keys_license_codes_params and
                ' ninja_keys_request_license_history, the chain continues through both of them
                ' instead.
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                ' The fourth argument on RoboTimeStamp is False here, as it is in the logs, sync,
                ' poll and IP-restriction methods. The remaining methods pass True in that
                ' position.
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                ' The caller's argument goes to CheckDBTable unchanged. GetTableName plays no part
                ' here, so the caller alone decides which table this layout is applied to.
                SQL2.CheckDBTable(tableName, tableFields)
            End Sub

            ''' <summary>
            ''' Every column in this table names its predecessor in the third argument, including
            ''' CreatedDate and RoboTimeStamp. The whole layout therefore forms one unbroken chain
            ''' starting at GUID.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_params()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("LicenseCodeGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                ' Params is longtext, so the text stored per row has no varchar width cap, unlike
                ' the 64- and 128-wide string columns elsewhere.
                tableFields.Add(New TableField("Params", FieldType.longtext, "LicenseCodeGUID", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "Params", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params), tableFields)
            End Sub

            ''' <summary>
            ''' LicenseKey, PhoneId, SoftwareVersion and PhoneStatus use the same types and widths
            ''' as in ninja_keys_license_codes_phoneids: varchar64, varchar128, varchar64 and
            ''' smallint. A value from one table therefore fits the matching column of the other.
            ''' Their order differs, though: SoftwareVersion comes before PhoneStatus here and after
            ''' it there.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_logs()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("LicenseKey", FieldType.varchar64, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneId", FieldType.varchar128, "LicenseKey", False, "", False, False, ""))
                tableFields.Add(New TableField("SoftwareVersion", FieldType.varchar64, "PhoneId", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneStatus", FieldType.smallint, "SoftwareVersion", False, "", False, False, ""))
                ' Reason is an int column, and ReasonString right after it is longtext. Nothing in
                ' this code ties the two values together, so each must be written on its own.
                tableFields.Add(New TableField("Reason", FieldType.int, "PhoneStatus", False, "", False, False, ""))
                tableFields.Add(New TableField("ReasonString", FieldType.longtext, "Reason", False, "", False, False, ""))
                tableFields.Add(New TableField("CommentString", FieldType.longtext, "ReasonString", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs), tableFields)
            End Sub

            ''' <summary>
            ''' LicenseKey is varchar64 here, matching the license-code, log, sync and poll tables.
            ''' The request tables are the exception, where it is a guid.
            ''' </summary>
            Private Shared Sub license_check_yoda()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("LicenseKey", FieldType.varchar64, "SchemeGUID", False, "", False, False, ""))
                ' LICID is a varchar128 here but a varchar32 in xwcg_modules. Values written
                ' to one table may not fit the other's column.
                tableFields.Add(New TableField("LICID", FieldType.varchar128, "LicenseKey", False, "", False, False, ""))
                ' PreviousLICID has the same varchar128 width as LICID, so a current LICID can be
                ' copied into it without being cut short.
                tableFields.Add(New TableField("PreviousLICID", FieldType.varchar128, "LICID", False, "", False, False, ""))
                tableFields.Add(New TableField("ValidationDone", FieldType.bool, "PreviousLICID", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneStatus", FieldType.smallint, "ValidationDone", False, "", False, False, ""))
                tableFields.Add(New TableField("ValidateStatus", FieldType.smallint, "PhoneStatus", False, "", False, False, ""))
                ' UnregReason uses mediumtext, a type no other table in this class uses. The other
                ' free-text columns use longtext.
                tableFields.Add(New TableField("UnregReason", FieldType.mediumtext, "ValidateStatus", False, "", False, False, ""))
                tableFields.Add(New TableField("StrDecrypted", FieldType.bool, "UnregReason", False, "", False, False, ""))
                tableFields.Add(New TableField("VersionID", FieldType.varchar128, "StrDecrypted", False, "", False, False, ""))
                tableFields.Add(New TableField("LocalIP", FieldType.varchar128, "VersionID", False, "", False, False, ""))
                tableFields.Add(New TableField("WinUser", FieldType.varchar128, "LocalIP", False, "", False, False, ""))
                tableFields.Add(New TableField("User", FieldType.varchar128, "WinUser", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_check_yoda), tableFields)
            End Sub

            ''' <summary>
            ''' This table has no CreatedDate column, so RoboTimeStamp is its only time column.
            ''' RoboTimeStamp does not name a predecessor, while the three columns before it do.
            ''' </summary>
            Private Shared Sub license_check_show_licensing_window()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("MachineID", FieldType.varchar128, "SchemeGUID", False, "", False, False, ""))
                tableFields.Add(New TableField("LicensingWindowShown", FieldType.bool, "MachineID", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.license_check_show_licensing_window), tableFields)
            End Sub

            ''' <summary>
            ''' DeletedDate takes the place that CreatedDate holds in other tables. LicenseKey and
            ''' PhoneId keep the widths used in ninja_keys_license_codes_phoneids, so a deleted pair
            ''' can be recorded in full.
            ''' </summary>
            Private Shared Sub sync_phoneids_deletes()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("PhoneIdGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("LicenseKey", FieldType.varchar64, "PhoneIdGUID", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneId", FieldType.varchar128, "LicenseKey", False, "", False, False, ""))
                tableFields.Add(New TableField("DeletedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_deletes), tableFields)
            End Sub

            ''' <summary>
            ''' Apart from the key and the timestamp, this table has only two guid columns. None of
            ''' its four entries names a predecessor column.
            ''' </summary>
            Private Shared Sub sync_phoneids_updates()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("OldPhoneIdGUID", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("NewPhoneIdGUID", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.sync_phoneids_updates), tableFields)
            End Sub

            ''' <summary>
            ''' Every third argument in this method is empty, so no column here names a predecessor.
            ''' The same holds for ninja_keys_request_license.
            ''' </summary>
            Private Shared Sub logs_poll_force_demo()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("Counter", FieldType.int, "", False, "", False, False, ""))
                tableFields.Add(New TableField("LicenseKey", FieldType.varchar64, "", False, "", False, False, ""))
                tableFields.Add(New TableField("PhoneId", FieldType.varchar128, "", False, "", False, False, ""))
                tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                ' ParentTagStr is declared with FieldType.guid, the same type as SchemeGUID above
                ' it, not as a text type.
                tableFields.Add(New TableField("ParentTagStr", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("Reason", FieldType.mediumtext, "", False, "", False, False, ""))
                tableFields.Add(New TableField("ServerSyncSuccessfull", FieldType.bool, "", False, "", False, False, ""))
                ' RequestURI is longtext, so the stored request text is not limited to a varchar
                ' width.
                tableFields.Add(New TableField("RequestURI", FieldType.longtext, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.logs_poll_force_demo), tableFields)
            End Sub

            ''' <summary>
            ''' IPAddresses and SchemeGUIDs are single longtext columns. Each row therefore holds
            ''' its whole address list and scheme list as text rather than as one row per entry.
            ''' </summary>
            Private Shared Sub ninja_keys_license_api_ip_restrictions()
                ' Description is capped at varchar128. The two list columns after it are longtext
                ' and have no such cap.
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("Description", FieldType.varchar128, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("IPAddresses", FieldType.longtext, "Description", False, "", False, False, ""))
                tableFields.Add(New TableField("SchemeGUIDs", FieldType.longtext, "IPAddresses", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_api_ip_restrictions), tableFields)
            End Sub

            ''' <summary>
            ''' The table name comes from the dbTables member ninja_xwcg_params, not from this
            ''' method's name, which lacks the ninja_ prefix. Renaming the method does not change
            ''' which table is checked.
            ''' </summary>
            Private Shared Sub xwcg_params()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                ' Sequence is this table's only content column. It is longtext, so its text has no
                ' varchar width limit.
                tableFields.Add(New TableField("Sequence", FieldType.longtext, "", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_xwcg_params), tableFields)
            End Sub

            Private Shared Sub xwcg_modules()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                ' paramsGUID has the same guid type as the GUID key of the xwcg_params table, and
                ' moduleId below it is an int.
                tableFields.Add(New TableField("paramsGUID", FieldType.guid, "", False, "", False, False, ""))
                ' LICID is a varchar32 here, unlike the varchar128 LICID in
                ' license_check_yoda.
                tableFields.Add(New TableField("LICID", FieldType.varchar32, "", False, "", False, False, ""))
                tableFields.Add(New TableField("moduleId", FieldType.int, "", False, "", False, False, ""))
                tableFields.Add(New TableField("moduleName", FieldType.varchar128, "", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_xwcg_modules), tableFields)
            End Sub


            ''' <summary>
            ''' Company is longtext, so names are not limited to the string sizes used elsewhere.
            ''' </summary>
            Private Shared Sub ninja_keys_request_customers()
                ' IsActive is a bool flag. Together with Company and the two time columns, it
                ' makes up all of this table's non-key content.
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("IsActive", FieldType.bool, "", False, "", False, False, ""))
                tableFields.Add(New TableField("Company", FieldType.longtext, "", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_customers), tableFields)
            End Sub

            ''' <summary>
            ''' No column in this method names a predecessor. Salt, InvoiceNumber and CustomerNumber
            ''' are declared as guid columns, not as numeric or text types.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("CustomerGUID", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("Salt", FieldType.guid, "", False, "", False, False, ""))
                ' BrandID is an int. Apart from Quantity, it is the only numeric column in this
                ' table; ninja_keys_request_license_history has RequestType in the same role and
                ' no BrandID.
                tableFields.Add(New TableField("BrandID", FieldType.int, "", False, "", False, False, ""))
                tableFields.Add(New TableField("InvoiceNumber", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("CustomerNumber", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("Quantity", FieldType.int, "", False, "", False, False, ""))
                ' LicenseKey is a guid in the request tables but a varchar64 in the
                ' license-code and log tables. The same key value must fit both column types.
                tableFields.Add(New TableField("LicenseKey", FieldType.guid, "", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license), tableFields)
            End Sub

            ''' <summary>
            ''' The history layout repeats most of ninja_keys_request_license's columns with the
            ''' same types. It drops Salt and BrandID and adds RequestType and DateOfTermination.
            ''' Unlike that method, every column here names its predecessor, up to and including
            ''' RoboTimeStamp.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_history()
                Dim tableFields As New ArrayList
                tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                tableFields.Add(New TableField("CustomerGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "CustomerGUID", False, "", False, False, ""))
                tableFields.Add(New TableField("RequestType", FieldType.int, "SchemeGUID", False, "", False, False, ""))
                tableFields.Add(New TableField("InvoiceNumber", FieldType.guid, "RequestType", False, "", False, False, ""))
                tableFields.Add(New TableField("CustomerNumber", FieldType.guid, "InvoiceNumber", False, "", False, False, ""))
                tableFields.Add(New TableField("Quantity", FieldType.int, "CustomerNumber", False, "", False, False, ""))
                ' LicenseKey is a guid here, just as in ninja_keys_request_license, so both
                ' request tables hold the key in the same column type.
                tableFields.Add(New TableField("LicenseKey", FieldType.guid, "Quantity", False, "", False, False, ""))
                ' DateOfTermination is a datetime, like CreatedDate after it. It is the only extra
                ' date column among the request tables.
                tableFields.Add(New TableField("DateOfTermination", FieldType.datetime, "LicenseKey", False, "", False, False, ""))
                tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "DateOfTermination", False, "", False, False, ""))
                tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_history), tableFields)
            End Sub

        End Class
#End Region

    End Class

End Class
End Namespace
