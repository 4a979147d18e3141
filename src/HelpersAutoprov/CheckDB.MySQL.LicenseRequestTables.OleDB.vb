' Declares the expected column layout of a set of database tables, with one shared method per
' table, for a MySQL back end and an OleDB back end. Each method fills a fresh ArrayList with
' TableField descriptors in column order. It then hands that list to SQL2.CheckDBTable, together
' with the table name that HelpersAutoprov.DB.GetTableName resolves from an
' AutoprovConsts.dbTables value. MySQL descriptors take eight constructor arguments and OleDB
' descriptors take four, matching their base classes SQL2.MySQL.CheckDB and SQL2.OleDB.CheckDB.
' OleDB.CheckDB is the entry point that runs a fixed sequence of OleDB table methods.
Imports Autoprov.Tracing
Imports HelpersAutoprov.AutoprovConsts
Imports HelpersObnorelPublic.Tracing
Imports HelpersObnorelPublic
Imports System.Web

Namespace HelpersAutoprov
Partial Public Class Queries
    Partial Public Class CheckDB

#Region "MySQL"
        Partial Private Class MySQL
            Inherits SQL2.MySQL.CheckDB

            ''' <summary>
            ''' Describes the terminations table. From CustomerGUID on, each field's third
            ''' constructor argument names the field listed just before it, forming a chain from
            ''' GUID to RoboTimeStamp. Inserting or moving a field therefore means changing the
            ''' third argument of the field that follows it.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_terminations()
                Dim f As New ArrayList
                ' In every MySQL table, GUID is listed first and is the only field whose sixth
                ' argument is True.
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("CustomerGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "CustomerGUID", False, "", False, False, ""))
                f.Add(New TableField("LicenseKey", FieldType.guid, "SchemeGUID", False, "", False, False, ""))
                f.Add(New TableField("DateOfTermination", FieldType.datetime, "LicenseKey", False, "", False, False, ""))
                f.Add(New TableField("IsTerminated", FieldType.bool, "DateOfTermination", False, "", False, False, ""))
                f.Add(New TableField("TerminatedAt", FieldType.datetime, "IsTerminated", False, "", False, False, ""))
                f.Add(New TableField("CreatedDate", FieldType.datetime, "TerminatedAt", False, "", False, False, ""))
                ' RoboTimeStamp closes every MySQL table and is the only field there with
                ' FieldType.timestamp and a True fourth argument.
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate", True, "", False, False, ""))
                ' The order of the list is the column order passed to CheckDBTable. GetTableName
                ' turns the enum member into the table name used.
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_terminations), f)
            End Sub
            ''' <summary>
            ''' Uses the same predecessor chain as the terminations table, except that RoboTimeStamp
            ''' leaves its third argument empty. InvoiceNumber, CustomerNumber and LicenseKey are
            ''' all declared as FieldType.guid, not as numbers or text.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("CustomerGUID", FieldType.guid, "GUID", False, "", False, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "CustomerGUID", False, "", False, False, ""))
                f.Add(New TableField("InvoiceNumber", FieldType.guid, "SchemeGUID", False, "", False, False, ""))
                f.Add(New TableField("CustomerNumber", FieldType.guid, "InvoiceNumber", False, "", False, False, ""))
                f.Add(New TableField("LicenseKey", FieldType.guid, "CustomerNumber", False, "", False, False, ""))
                ' Billing is the only MySQL field with a non-empty fifth argument, the string "1";
                ' every other field passes an empty string there.
                f.Add(New TableField("Billing", FieldType.bool, "LicenseKey", False, "1", False, False, ""))
                f.Add(New TableField("UnitPrice", FieldType.double, "Billing", False, "", False, False, ""))
                f.Add(New TableField("Quantity", FieldType.int, "UnitPrice", False, "", False, False, ""))
                ' CalculationDays uses FieldType.datetime, while CalculationMonth, the next
                ' field, uses FieldType.date.
                f.Add(New TableField("CalculationDays", FieldType.datetime, "Quantity", False, "", False, False, ""))
                ' CalculationMonth is FieldType.date in each of the four MySQL tables that have
                ' it.
                f.Add(New TableField("CalculationMonth", FieldType.date, "CalculationDays", False, "", False, False, ""))
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation), f)
            End Sub
            ''' <summary>
            ''' Repeats the key columns of the calculation table but keeps only Quantity and
            ''' CalculationMonth as data. Like the remaining MySQL tables, it leaves every third
            ''' argument empty instead of naming a predecessor.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation_updates()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("CustomerGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("InvoiceNumber", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("CustomerNumber", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("LicenseKey", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("Quantity", FieldType.int, "", False, "", False, False, ""))
                f.Add(New TableField("CalculationMonth", FieldType.date, "", False, "", False, False, ""))
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_updates), f)
            End Sub
            ''' <summary>
            ''' Uses the updates layout without Quantity: the key columns, then CalculationMonth and
            ''' RoboTimeStamp.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation_cancellations()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("CustomerGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("InvoiceNumber", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("CustomerNumber", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("LicenseKey", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("CalculationMonth", FieldType.date, "", False, "", False, False, ""))
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_cancellations), f)
            End Sub
            ''' <summary>
            ''' Pairs CustomerGUID, SchemeGUID and CalculationMonth with a PDF column.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation_hardcopy()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("CustomerGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("CalculationMonth", FieldType.date, "", False, "", False, False, ""))
                ' PDF is the only FieldType.longblob field in the MySQL layouts.
                f.Add(New TableField("PDF", FieldType.longblob, "", False, "", False, False, ""))
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_hardcopy), f)
            End Sub
            ''' <summary>
            ''' UnitPrice here is FieldType.double, the same type as UnitPrice in the calculation
            ''' table. It sits beside a text SchemeDesc and a CalculationStart date.
            ''' </summary>
            Private Shared Sub ninja_keys_license_pricing()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("CustomerGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("SchemeDesc", FieldType.text, "", False, "", False, False, ""))
                f.Add(New TableField("CalculationStart", FieldType.date, "", False, "", False, False, ""))
                f.Add(New TableField("UnitPrice", FieldType.double, "", False, "", False, False, ""))
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_pricing), f)
            End Sub
            ''' <summary>
            ''' Has no CustomerGUID column. Rows carry SchemeGUID, CustomerNumber and LicenseKey
            ''' instead, with MD5 declared as FieldType.guid and BrandID and ErrorType as ints.
            ''' </summary>
            Private Shared Sub ninja_keys_license_error_logs()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", False, "", True, False, ""))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("CustomerNumber", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("LicenseKey", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("PhoneId", FieldType.text, "", False, "", False, False, ""))
                f.Add(New TableField("MD5", FieldType.guid, "", False, "", False, False, ""))
                f.Add(New TableField("BrandID", FieldType.int, "", False, "", False, False, ""))
                f.Add(New TableField("ErrorType", FieldType.int, "", False, "", False, False, ""))
                ' ErrorString is the only FieldType.varchar255 field in this file; PhoneId uses
                ' FieldType.text.
                f.Add(New TableField("ErrorString", FieldType.varchar255, "", False, "", False, False, ""))
                f.Add(New TableField("CreatedDate", FieldType.datetime, "", False, "", False, False, ""))
                f.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", True, "", False, False, ""))
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_error_logs), f)
            End Sub
        End Class
#End Region

#Region "OleDB"
        Partial Private Class OleDB
            Inherits SQL2.OleDB.CheckDB

            ''' <summary>
            ''' Calls the OleDB table methods in a fixed order, from Agents to Schemes. Methods such
            ''' as Agents and Configuration each build their own list and make their own
            ''' CheckDBTable call, with no shared state. Nothing here catches exceptions, so if one
            ''' call throws, the calls after it do not run.
            ''' </summary>
            Friend Shared Sub CheckDB()
                Agents()
                Accounts()
                Account_Credentials()
                App_Settings()
                Autobackup()
                Configuration()
                Contact_Groups()
                Contacts()
                Files()
                Forms()
                Groups()
                Logs()
                Message_Editor()
                Messages()
                Params()
                Poll_Requests()
                Poll_Messages()
                Poll_Reload()
                Poll_Counter()

                Schemes()

            End Sub

            ''' <summary>
            ''' OleDB descriptors pass name, type, a third string and a flag. The flag is True only
            ''' on the first field of each OleDB table shown, and boolean fields such as Active and
            ''' Deleted pass "0" as the third string.
            ''' </summary>
            Private Shared Sub Configuration()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", True))
                f.Add(New TableField("Active", FieldType.boolean, "0", False))
                ' All four settings columns are FieldType.text, including UseCryptedParams, which
                ' is not declared as a boolean.
                f.Add(New TableField("AprTemplatePath", FieldType.text, "", False))
                f.Add(New TableField("DownloadContentType", FieldType.text, "", False))
                f.Add(New TableField("DownloadFileName", FieldType.text, "", False))
                f.Add(New TableField("UseCryptedParams", FieldType.text, "", False))
                f.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                ' In OleDB tables, RoboTimeStamp is FieldType.date with an empty third string, not
                ' the timestamp type used on MySQL.
                f.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), f)
            End Sub

            ''' <summary>
            ''' The only OleDB table here whose flagged first field is not GUID: SettingType, an int
            ''' with "0", leads, and SettingName follows as FieldType.guid.
            ''' </summary>
            Private Shared Sub App_Settings()
                Dim f As New ArrayList
                f.Add(New TableField("SettingType", FieldType.int, "0", True))
                f.Add(New TableField("SettingName", FieldType.guid, "", False))
                f.Add(New TableField("SettingValue", FieldType.text, "", False))
                ' SettingData is the only FieldType.binary field in this file.
                f.Add(New TableField("SettingData", FieldType.binary, "", False))
                f.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), f)
            End Sub

            ''' <summary>
            ''' LoginName and LoginPsw use FieldType.guid, while Firstname, Lastname and Email use
            ''' FieldType.text.
            ''' </summary>
            Private Shared Sub Agents()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", True))
                f.Add(New TableField("Active", FieldType.boolean, "0", False))
                f.Add(New TableField("IsSuperAdmin", FieldType.boolean, "0", False))
                ' Rights and Schemes are plain text columns on the agent row.
                f.Add(New TableField("Rights", FieldType.text, "", False))
                f.Add(New TableField("Schemes", FieldType.text, "", False))
                f.Add(New TableField("LoginName", FieldType.guid, "", False))
                f.Add(New TableField("LoginPsw", FieldType.guid, "", False))
                ' Salutation is stored as FieldType.boolean with "0", like Active, IsSuperAdmin
                ' and Deleted.
                f.Add(New TableField("Salutation", FieldType.boolean, "0", False))
                f.Add(New TableField("Firstname", FieldType.text, "", False))
                f.Add(New TableField("Lastname", FieldType.text, "", False))
                f.Add(New TableField("Email", FieldType.text, "", False))
                ' CreatedDate gets a value that HelpersObnorelPublic.Common.OleDbDate builds from Date.MinValue, where
                ' RoboTimeStamp gets an empty string. Autobackup gives its CreatedDate the same
                ' value.
                f.Add(New TableField("CreatedDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False))
                f.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                f.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), f)
            End Sub

            ''' <summary>
            ''' Links a row to a scheme and a group through SchemeGUID and GroupGUID. The lower
            ''' camel case names, such as active and pollIndex, are passed exactly as written.
            ''' </summary>
            Private Shared Sub Accounts()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", True))
                f.Add(New TableField("SchemeGUID", FieldType.guid, "", False))
                f.Add(New TableField("GroupGUID", FieldType.guid, "", False))
                f.Add(New TableField("active", FieldType.boolean, "0", False))
                f.Add(New TableField("description", FieldType.text, "", False))
                ' pollIndex is the only int field in this table and passes "0", like the booleans.
                f.Add(New TableField("pollIndex", FieldType.int, "0", False))
                f.Add(New TableField("intUsername", FieldType.text, "", False))
                f.Add(New TableField("intPassword", FieldType.text, "", False))
                f.Add(New TableField("pcInfo", FieldType.text, "", False))
                f.Add(New TableField("CostUnit", FieldType.text, "", False))
                f.Add(New TableField("Deleted", FieldType.boolean, "0", False))
                f.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), f)
            End Sub

            ''' <summary>
            ''' Ties each row to an account through AccountGUID and numbers it with the int
            ''' CredentialsIndex. Unlike Agents and Accounts, it has no Deleted flag.
            ''' </summary>
            Private Shared Sub Account_Credentials()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", True))
                f.Add(New TableField("AccountGUID", FieldType.guid, "", False))
                f.Add(New TableField("CredentialsIndex", FieldType.int, "0", False))
                f.Add(New TableField("DisplayName", FieldType.text, "", False))
                f.Add(New TableField("Username", FieldType.text, "", False))
                f.Add(New TableField("AuthUsername", FieldType.text, "", False))
                f.Add(New TableField("Password", FieldType.text, "", False))
                f.Add(New TableField("RoboTimeStamp", FieldType.date, "", False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), f)
            End Sub

            ''' <summary>
            ''' Has neither Deleted nor RoboTimeStamp, so CreatedDate is its only date column.
            ''' </summary>
            Private Shared Sub Autobackup()
                Dim f As New ArrayList
                f.Add(New TableField("GUID", FieldType.guid, "", True))
                ' The four int counters pass an empty third string, whereas the int fields of
                ' Accounts, Account_Credentials and App_Settings pass "0".
                f.Add(New TableField("DataLength", FieldType.int, "", False))
                f.Add(New TableField("CntTables", FieldType.int, "", False))
                f.Add(New TableField("CntRows", FieldType.int, "", False))
                f.Add(New TableField("CntErrors", FieldType.int, "", False))
                f.Add(New TableField("CreatedDate", FieldType.date, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False))

                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), f)
            End Sub

        End Class
#End Region

    End Class
End Class
End Namespace
