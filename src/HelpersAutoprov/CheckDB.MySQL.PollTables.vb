' Declares the MySQL column layouts of the poll, scheme, log and license-key tables. Each routine
' fills its own ArrayList of TableField entries in column order and passes it to
' HelpersObnorelPublic.SQL2.CheckDBTable, together with a table name resolved by
' HelpersAutoprov.DB.GetTableName from an AutoprovConsts.dbTables member. No state is shared
' between the routines, so they can run in any order. In most entries the third argument names the
' column listed just before it, forming a chain that starts at GUID with an empty name. The two
' public routines only resolve a table name and hand it to a builder routine.
Imports HelpersObnorelPublic.SQL2.MySQL.CheckDB

Namespace HelpersAutoprov
    Partial Public Class Queries
        Partial Public Class CheckDB
            Private Partial Class MySQL
                Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

                ''' <summary>
                ''' GUID is the only entry here with the extra arguments False, empty string and
                ''' True. Every later entry names its predecessor, so the nine columns form one
                ''' ordered chain from GUID to RoboTimeStamp.
                ''' </summary>
                Private Shared Sub poll_reload()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "GUID"))
                    tableFields.Add(New TableField("PollActionID", FieldType.guid, "SchemeGUID"))
                    tableFields.Add(New TableField("GroupGUID", FieldType.guid, "PollActionID"))
                    tableFields.Add(New TableField("AccountGUID", FieldType.guid, "GroupGUID"))
                    tableFields.Add(New TableField("PollDateLimit", FieldType.datetime, "AccountGUID"))
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "PollDateLimit"))
                    tableFields.Add(New TableField("Deleted", FieldType.bool, "CreatedDate"))
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted"))

                    ' The list order and the predecessor names must stay in step. To insert a
                    ' column, give it the previous column's name and repoint the following entry
                    ' at the new one, otherwise the chain breaks.
                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), tableFields)
                End Sub

                ''' <summary>
                ''' Same chain pattern as poll_reload, with eleven columns. MessageLevel is the only
                ''' integer column between the guid and date columns.
                ''' </summary>
                Private Shared Sub poll_messages()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    tableFields.Add(New TableField("MessageEditorGUID", FieldType.guid, "GUID"))
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "MessageEditorGUID"))
                    tableFields.Add(New TableField("GroupGUID", FieldType.guid, "SchemeGUID"))
                    tableFields.Add(New TableField("AccountGUID", FieldType.guid, "GroupGUID"))
                    tableFields.Add(New TableField("PollMessageID", FieldType.guid, "AccountGUID"))
                    tableFields.Add(New TableField("MessageLevel", FieldType.int, "PollMessageID"))
                    tableFields.Add(New TableField("MessageDateLimit", FieldType.datetime, "MessageLevel"))
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "MessageDateLimit"))
                    ' Deleted here passes an explicit False and a default of 0, while Deleted in
                    ' poll_reload passes only a name, a type and a predecessor.
                    tableFields.Add(New TableField("Deleted", FieldType.bool, "CreatedDate", False, 0))
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted"))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), tableFields)
                End Sub

                Private Shared Sub poll_counter()
                    ' The table name is resolved into a local first; the other routines resolve it
                    ' inline in the CheckDBTable call, with the same result.
                    Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter)

                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "GUID"))
                    ' IsLite and PollCount both pass False and a default of 0, so a new row starts
                    ' as not lite with a zero count. PollCount is the only bigint_unsigned column
                    ' in this file.
                    tableFields.Add(New TableField("IsLite", FieldType.bool, "SchemeGUID", False, 0))
                    tableFields.Add(New TableField("PollCount", FieldType.bigint_unsigned, "IsLite", False, 0))
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "PollCount"))
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate"))

                    HelpersObnorelPublic.SQL2.CheckDBTable(tableName, tableFields)
                End Sub

                Private Shared Sub poll_incoming()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "GUID"))
                    tableFields.Add(New TableField("LICID", FieldType.varchar255, "SchemeGUID"))
                    ' Unlike IsLite in poll_counter, this IsLite entry passes no default.
                    tableFields.Add(New TableField("IsLite", FieldType.bool, "LICID"))
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "IsLite"))
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate"))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming), tableFields)
                End Sub

                ''' <summary>
                ''' The sixth-argument flag moves away from GUID in this table. GUID passes only
                ''' False, while the six entries from SchemeGUID through CreatedDateMonth each pass
                ''' True. The flagged set is therefore scheme, licence id, lite flag, year and
                ''' month, and GUID is not part of it.
                ''' </summary>
                Private Shared Sub poll_incoming_month_distinct()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False))
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "GUID", False, "", True))
                    tableFields.Add(New TableField("LICID", FieldType.varchar255, "SchemeGUID", False, "", True))
                    tableFields.Add(New TableField("IsLite", FieldType.bool, "LICID", False, "", True))
                    ' The year and month sit in separate columns of different types, smallint and
                    ' int, rather than being derived from CreatedDate.
                    tableFields.Add(New TableField("CreatedDateYear", FieldType.smallint, "IsLite", False, "", True))
                    tableFields.Add(New TableField("CreatedDateMonth", FieldType.int, "CreatedDateYear", False, "", True))
                    ' CreatedDate and RoboTimeStamp pass no flag, so they stay outside the flagged
                    ' column set above.
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "CreatedDateMonth"))
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate"))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming_month_distinct), tableFields)
                End Sub

                Private Shared Sub poll_incoming_calculation_lite_pdf()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    ' The entries after GUID give only a name and a type, with no predecessor
                    ' name. Unlike most tables here, they carry no chain back to GUID.
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid))
                    tableFields.Add(New TableField("CalculationMonth", FieldType.datetime))
                    ' The PDF content is kept in a longtext column, the only one of that type in
                    ' this file.
                    tableFields.Add(New TableField("PDF", FieldType.longtext))
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.poll_incoming_calculation_lite_pdf), tableFields)
                End Sub

                ''' <summary>
                ''' Twenty-three columns chained from GUID to RoboTimeStamp, covering scheme flags,
                ''' polling settings, ACS settings, licence limits and the force options.
                ''' </summary>
                Private Shared Sub schemes()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    tableFields.Add(New TableField("Description", FieldType.varchar255, "GUID"))
                    tableFields.Add(New TableField("active", FieldType.bool, "Description"))
                    tableFields.Add(New TableField("isBrand", FieldType.bool, "active"))
                    tableFields.Add(New TableField("fetchUrlSequence", FieldType.int, "isBrand"))
                    tableFields.Add(New TableField("phoneId", FieldType.varchar255, "fetchUrlSequence"))
                    tableFields.Add(New TableField("disablePoll", FieldType.bool, "phoneId"))
                    tableFields.Add(New TableField("priorPoll", FieldType.bool, "disablePoll"))
                    tableFields.Add(New TableField("pollTimer", FieldType.smallint, "priorPoll"))
                    tableFields.Add(New TableField("pollIndex", FieldType.int, "pollTimer"))
                    tableFields.Add(New TableField("brandId", FieldType.bigint, "pollIndex"))
                    tableFields.Add(New TableField("setupTemplate", FieldType.varchar64, "brandId"))
                    tableFields.Add(New TableField("ACSActive", FieldType.bool, "setupTemplate"))
                    tableFields.Add(New TableField("ACSServer", FieldType.varchar255, "ACSActive"))
                    tableFields.Add(New TableField("maxLicences", FieldType.bigint, "ACSServer"))
                    tableFields.Add(New TableField("validUntil", FieldType.datetime, "maxLicences"))
                    ' The default for trialDays is given as the string "7", not as a number.
                    tableFields.Add(New TableField("trialDays", FieldType.int, "validUntil", False, "7"))
                    tableFields.Add(New TableField("forceDisplayName", FieldType.bool, "trialDays"))
                    tableFields.Add(New TableField("forceUsername", FieldType.bool, "forceDisplayName"))
                    tableFields.Add(New TableField("forceAuthUsername", FieldType.bool, "forceUsername"))
                    tableFields.Add(New TableField("forcePassword", FieldType.bool, "forceAuthUsername"))
                    tableFields.Add(New TableField("Deleted", FieldType.bool, "forcePassword"))
                    ' RoboTimeStamp passes True as its fourth argument here, as it does in db_logs
                    ' and the license-key layout. The RoboTimeStamp entries of the poll tables
                    ' pass only three arguments.
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), tableFields)
                End Sub

                Private Shared Sub db_logs()
                    Dim tableFields As New ArrayList()
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    ' As in poll_incoming_calculation_lite_pdf, the columns after GUID give no
                    ' predecessor name.
                    tableFields.Add(New TableField("agentGUID", FieldType.guid))
                    tableFields.Add(New TableField("callerFunction", FieldType.varchar255))
                    ' dbTable is declared with the guid type, not varchar255.
                    tableFields.Add(New TableField("dbTable", FieldType.guid))
                    tableFields.Add(New TableField("sqlQuery", FieldType.varchar255))
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime))
                    ' RoboTimeStamp passes an empty predecessor name so that True can be supplied
                    ' as the fourth argument.
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True))

                    HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), tableFields)
                End Sub

                ''' <summary>
                ''' Resolves the removed-keys table name and builds its layout with useInternRequest
                ''' set to True, so this table gets the four shop-related columns after GUID.
                ''' </summary>
                Public Shared Sub ninja_keys_license_INTERNAL_removed_keys()
                    Call ninja_keys_license_codes(True, HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_keys))
                End Sub

                Public Shared Sub ninja_keys_license_INTERNAL_removed_phoneids()
                    ' Passes only the resolved table name; the phoneids builder takes no flag
                    ' argument.
                    Call ninja_keys_license_codes_phoneids(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_INTERNAL_removed_phoneids))
                End Sub

                ''' <summary>
                ''' One layout serves several key tables, chosen by tableName. useInternRequest only
                ''' decides whether four extra guid columns follow GUID. With True the list holds 27
                ''' entries, and with False it holds 23, because GUID plus the 22 columns from
                ''' CustomerNumber to RoboTimeStamp are always added.
                ''' </summary>
                Private Shared Sub ninja_keys_license_codes(useInternRequest As Boolean, tableName As String)
                    Dim tableFields As New ArrayList
                    tableFields.Add(New TableField("GUID", FieldType.guid, "", False, "", True))
                    If useInternRequest Then
                        tableFields.Add(New TableField("CustomerGUID", FieldType.guid, "GUID"))
                        tableFields.Add(New TableField("ShopCustomerGUID", FieldType.guid, "CustomerGUID"))
                        tableFields.Add(New TableField("ShopInvoiceGUID", FieldType.guid, "ShopCustomerGUID"))
                        tableFields.Add(New TableField("ShopArticleGUID", FieldType.guid, "ShopInvoiceGUID"))
                    End If
                    ' The predecessor name follows the flag so the chain stays unbroken. With
                    ' True, CustomerNumber follows ShopArticleGUID, and with False it follows GUID
                    ' directly. IIf evaluates both branches and returns Object, which is harmless
                    ' here because both branches are string constants.
                    tableFields.Add(New TableField("CustomerNumber", FieldType.guid, IIf(useInternRequest, "ShopArticleGUID", "GUID")))
                    tableFields.Add(New TableField("InvoiceNumber", FieldType.guid, "CustomerNumber"))
                    tableFields.Add(New TableField("SchemeGUID", FieldType.guid, "InvoiceNumber"))
                    tableFields.Add(New TableField("BrandID", FieldType.guid, "SchemeGUID"))
                    tableFields.Add(New TableField("RequestedOn", FieldType.datetime, "BrandID"))
                    tableFields.Add(New TableField("LicenseKey", FieldType.varchar64, "RequestedOn"))
                    tableFields.Add(New TableField("LicenseCounter", FieldType.bigint, "LicenseKey"))
                    ' Factor is the only decimal column in this layout.
                    tableFields.Add(New TableField("Factor", FieldType.decimal, "LicenseCounter"))
                    tableFields.Add(New TableField("IsActive", FieldType.bool, "Factor"))
                    tableFields.Add(New TableField("IsTestKey", FieldType.bool, "IsActive"))
                    ' Billing passes a default of "1", so a key row counts as billed unless a
                    ' value is supplied.
                    tableFields.Add(New TableField("Billing", FieldType.bool, "IsTestKey", False, "1"))
                    tableFields.Add(New TableField("LicenseDate", FieldType.datetime, "Billing"))
                    tableFields.Add(New TableField("ValidUntil", FieldType.datetime, "LicenseDate"))
                    tableFields.Add(New TableField("Firstname", FieldType.varchar255, "ValidUntil"))
                    tableFields.Add(New TableField("Lastname", FieldType.varchar255, "Firstname"))
                    tableFields.Add(New TableField("Company", FieldType.varchar255, "Lastname"))
                    ' CustomerNumber2 is declared as a guid, the same type as CustomerNumber.
                    tableFields.Add(New TableField("CustomerNumber2", FieldType.guid, "Company"))
                    tableFields.Add(New TableField("Deleted", FieldType.bool, "CustomerNumber2"))
                    tableFields.Add(New TableField("CreatedDate", FieldType.datetime, "Deleted"))
                    tableFields.Add(New TableField("ChangedDate", FieldType.datetime, "CreatedDate"))
                    tableFields.Add(New TableField("DeletedDate", FieldType.datetime, "ChangedDate"))
                    ' The timestamp entry again passes True as its fourth argument, matching
                    ' schemes and db_logs.
                    tableFields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "DeletedDate", True))

                    ' The same CheckDBTable call is made whichever flag was passed; only the
                    ' contents and length of the list differ.
                    HelpersObnorelPublic.SQL2.CheckDBTable(tableName, tableFields)
                End Sub
            End Class
        End Class
    End Class
End Namespace
