' Ensures the database schema exists and seeds starting data when the application starts.
' CheckDbTables picks a backend-specific schema check by database type. On a primary server it
' then runs two steps. First, when the schemes, params and messages tables are all empty, it loads
' a base configuration file into shared state, which the two read-only properties expose for a
' later import. Second, it copies login data from accounts into the credentials table.
' CheckDefaultConfig and CheckDefaultAgent each add one default row when their table has no
' non-deleted rows. The MySQL schema check lists each table's columns as TableField entries and
' hands them to the inherited CheckDBTable.
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.SQL2
Imports HelpersObnorelPublic.SQL2.MySQL

Namespace HelpersAutoprov
    Partial Public Class Queries

        Partial Public Class CheckDB
            ''' <summary>
            ''' Shared across the whole application domain. Only CheckBasicConfiguration sets it to
            ''' True, and nothing in this class sets it back to False, so it stays True after the
            ''' first qualifying check.
            ''' </summary>
            Private Shared pImportBaseConfiguration As Boolean
            ''' <summary>
            ''' Holds the raw bytes of the base configuration file. It is set together with
            ''' pImportBaseConfiguration and is Nothing until a qualifying check has run.
            ''' </summary>
            Private Shared pBaseConfigurationData As Byte()
            ''' <summary>
            ''' Reads as False until CheckDbTables has run on a primary server and found all three
            ''' base tables empty, so callers must read it after that call.
            ''' </summary>
            Public Shared ReadOnly Property ImportBaseConfiguration() As Boolean
                Get
                    Return pImportBaseConfiguration
                End Get
            End Property
            ''' <summary>
            ''' Returns the same array instance held in the shared field, so any changes a caller
            ''' makes to its elements are seen by every later reader.
            ''' </summary>
            Public Shared ReadOnly Property BaseConfigurationData() As Byte()
                Get
                    Return pBaseConfigurationData
                End Get
            End Property
            ''' <summary>
            ''' Always returns True, whatever the checks found. The licensing flags reach only the
            ''' MySQL path. If GetDbType returns a type not listed here, no schema check runs, but
            ''' the primary-server steps below still do.
            ''' </summary>
            Public Shared Function CheckDbTables(serverType As AutoprovLibs.ServerLicense.Enums.ServerType, licensingEnabled As Boolean, licensingUseInternRequest As Boolean) As Boolean
                Select Case GetDbType()
                    Case dbTypes.MySQL
                        MySQL.CheckDB(licensingEnabled, licensingUseInternRequest)
                    Case dbTypes.OleDB
                        OleDB.CheckDB()
                    Case dbTypes.SQLite
                        SQLite.CheckDB()
                End Select
                ' Seed detection and credential copying run only on the primary server type. Other
                ' server types stop after the schema check.
                If serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                    CheckBasicConfiguration()
                    UpdateAccountCredentials()
                End If
                Return True
            End Function
            ''' <summary>
            ''' Sums the row counts of three tables, so the total is 0 only when every one of them
            ''' is empty. For example, 0 schemes, 0 params and 3 messages give cnt = 3, and no
            ''' import is flagged.
            ''' </summary>
            Private Shared Sub CheckBasicConfiguration()
                Dim tables As AutoprovConsts.dbTables() = {
                AutoprovConsts.dbTables.ninja_schemes,
                AutoprovConsts.dbTables.ninja_params,
                AutoprovConsts.dbTables.ninja_messages
            }
                Dim cnt As Integer = 0
                For Each table In tables
                    cnt += SELECT_COUNT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(table), "")
                Next
                If cnt = 0 Then
                    ' Builds the file path from the physical application path of the current HTTP
                    ' request. HttpContext.Current is Nothing outside a request, so this step
                    ' needs to run while a request is being handled.
                    Dim fn_base_conf As String = String.Format("{0}App_Data\base_configuration.bin", Web.HttpContext.Current.Request.PhysicalApplicationPath)
                    Dim data As Byte()
                    Dim errMsg As String = ""
                    data = InOut.FileToByteArray(errMsg, fn_base_conf)
                    ' An import is flagged only when the file yields a non-Nothing, non-empty byte
                    ' array. An empty file leaves both shared fields unchanged.
                    If data IsNot Nothing Then
                        If data.Length > 0 Then
                            pImportBaseConfiguration = True
                            pBaseConfigurationData = data
                        End If
                    End If
                End If
            End Sub
            ''' <summary>
            ''' Loads both tables fully into memory. For each account row that has no credentials
            ''' row whose AccountGUID equals the account's GUID, it builds a credentials record at
            ''' index 0 from that account's own columns. It returns True only if SaveMultiRows was
            ''' called and succeeded, and False when nothing needed copying. CheckDbTables ignores
            ''' this result.
            ''' </summary>
            Private Shared Function UpdateAccountCredentials() As Boolean
                Dim result As Boolean = False
                Dim accounts As String = String.Format(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts))
                Dim credentials As String = String.Format(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials))
                Dim dt_accounts As DataTable = SQL2.SELECT_FROM_TABLE(accounts, "", "")
                Dim dt_credentials As DataTable = SQL2.SELECT_FROM_TABLE(credentials, "", "")
                Dim fields_array As New List(Of List(Of FieldValue))
                For Each dr As DataRow In dt_accounts.Rows
                    Dim account_exists As DataRow()
                    ' DataTable.Select filters the in-memory credentials rows. Any existing
                    ' credentials row for the account, at any index, counts as a match and skips
                    ' the copy.
                    account_exists = dt_credentials.Select(String.Format("AccountGUID='{0}'", dr.Item("GUID")))
                    If account_exists.Length = 0 Then
                        ' The test depends only on the accounts table's columns, so it gives the
                        ' same answer for every row. The accounts() schema below does not declare
                        ' these four columns, so on a table built only from that schema nothing is
                        ' copied. Only account tables that already carry these columns are
                        ' migrated.
                        If dt_accounts.Columns.Contains("DisplayName") And dt_accounts.Columns.Contains("Username") And dt_accounts.Columns.Contains("AuthUsername") And dt_accounts.Columns.Contains("Password") Then
                            Dim fields As New List(Of FieldValue)
                            fields.Add(New FieldValue("AccountGUID", dr.Item("GUID")))
                            ' Each copied credential gets index 0, the first slot for that
                            ' account.
                            fields.Add(New FieldValue("CredentialsIndex", 0))
                            fields.Add(New FieldValue("DisplayName", dr.Item("DisplayName")))
                            fields.Add(New FieldValue("Username", dr.Item("Username")))
                            fields.Add(New FieldValue("AuthUsername", dr.Item("AuthUsername")))
                            fields.Add(New FieldValue("Password", dr.Item("Password")))
                            fields_array.Add(fields)
                        End If
                    End If
                Next
                ' Skips the database write entirely when every account already has credentials or
                ' the source columns are missing.
                If fields_array.Count > 0 Then
                    result = SaveMultiRows(credentials, fields_array, "GUID", GetType(String), True, 0)
                End If
                Return result
            End Function
            ''' <summary>
            ''' Only rows with Deleted=0 count. If every configuration row has been soft-deleted, a
            ''' fresh default row is inserted alongside them. The 32 passed to NewGUID matches the
            ''' varchar32 width of the GUID column in configuration().
            ''' </summary>
            Public Shared Sub CheckDefaultConfig()
                Dim config As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration)
                Dim cnt As Integer = SELECT_COUNT_FROM_TABLE(config, "Deleted=0")
                If cnt = 0 Then
                    Dim fields As New ArrayList
                    ' The same generated GUID is written into the row and passed to SaveRow as the
                    ' key value, so both refer to one new row.
                    Dim guid As String = HelpersObnorelPublic.Common.NewGUID(32)
                    fields.Add(New FieldValue("GUID", guid))
                    fields.Add(New FieldValue("active", 1))
                    fields.Add(New FieldValue("AprTemplatePath", "c:\xwcg\xwcg_template.apr"))
                    fields.Add(New FieldValue("DownloadContentType", "application/apr"))
                    fields.Add(New FieldValue("DownloadFileName", "key.apr"))
                    fields.Add(New FieldValue("UseCryptedParams", 1))
                    ' The field names match the columns declared in configuration() below, apart
                    ' from Deleted and RoboTimeStamp, which are not set here.
                    SaveRow(config, fields, "GUID", guid, True)
                End If
            End Sub
            ''' <summary>
            ''' Follows the same pattern as CheckDefaultConfig, but for agents. The seeded row sets
            ''' Deleted to 0 explicitly, so it matches the Deleted=0 filter on later calls and is
            ''' not seeded twice. The seed marks the agent as super admin and leaves Rights and
            ''' Schemes empty.
            ''' </summary>
            Public Shared Sub CheckDefaultAgent()
                Dim agents As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
                Dim cnt As Integer = SELECT_COUNT_FROM_TABLE(agents, "Deleted=0")
                If cnt = 0 Then
                    Dim fields As New ArrayList
                    Dim guid As String = HelpersObnorelPublic.Common.NewGUID(32)
                    fields.Add(New FieldValue("GUID", guid))
                    fields.Add(New FieldValue("active", 1))
                    fields.Add(New FieldValue("isSuperAdmin", 1))
                    fields.Add(New FieldValue("Rights", ""))
                    fields.Add(New FieldValue("Schemes", ""))
                    fields.Add(New FieldValue("LoginName", "1"))
                    fields.Add(New FieldValue("LoginPsw", "1"))
                    fields.Add(New FieldValue("Salutation", 0))
                    fields.Add(New FieldValue("Firstname", "Super"))
                    fields.Add(New FieldValue("Lastname", "Admin"))
                    fields.Add(New FieldValue("Email", "superadmin@mydomain.com"))
                    fields.Add(New FieldValue("Deleted", 0))
                    SaveRow(agents, fields, "GUID", guid, True)
                End If
            End Sub
            ''' <summary>
            ''' Marked Obsolete, so the compiler warns at every call site. It counts all rows
            ''' without a Deleted filter, because the global_ip_restrictions() schema declares no
            ''' Deleted column. When the table is empty, it seeds one entry named localhost that
            ''' lists the IPv4 and IPv6 loopback addresses.
            ''' </summary>
            <Obsolete()> _
            Public Shared Sub CheckDefaultIPRestrictions()
                Dim TABLE As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.global_ip_restrictions)
                Dim cnt As Integer = SELECT_COUNT_FROM_TABLE(TABLE, "")
                If cnt = 0 Then
                    Dim GUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                    AutoprovLibs.v2.Queries.Global.Save_Global_IP_Restriction(GUID, "localhost", "127.0.0.1;::1", New Date(1899, 12, 31), "")
                End If
            End Sub
            Partial Private Class MySQL
                Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB
                ''' <summary>
                ''' Tables are checked in a fixed order. The base tables are always checked. The
                ''' licensing tables are checked only when licensingEnabled is set. The request
                ''' tables depend on licensingUseInternRequest alone, so they can be checked even
                ''' when licensing is disabled.
                ''' </summary>
                Friend Shared Sub CheckDB(licensingEnabled As Boolean, licensingUseInternRequest As Boolean)
                    global_ip_restrictions()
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
                    poll_incoming()
                    poll_incoming_month_distinct()
                    schemes()
                    db_logs()
                    ' Licensing V2 Tables
                    If licensingEnabled Then
                        ninja_keys_license_api_ip_restrictions()
                        ' Unlike the neighboring calls, these two receive their table names
                        ' resolved by GetTableName. The codes table also receives the
                        ' intern-request flag.
                        ninja_keys_license_codes(licensingUseInternRequest, HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes))
                        ninja_keys_license_codes_phoneids(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids))
                        ninja_keys_license_codes_params()
                        ninja_keys_license_codes_logs()
                        ninja_keys_license_error_logs()
                        sync_phoneids_deletes()
                        sync_phoneids_updates()
                        logs_poll_force_demo()
                        license_check_yoda()
                        license_check_show_licensing_window()
                    End If
                    ' Licensing V2 Tables - codes request
                    If licensingUseInternRequest Then
                        ninja_keys_request_customers()
                        ninja_keys_request_license()
                        ninja_keys_request_license_history()
                        ninja_keys_request_license_terminations()
                        ninja_keys_request_license_calculation()
                        ninja_keys_request_license_calculation_updates()
                        ninja_keys_request_license_calculation_cancellations()
                        ninja_keys_request_license_calculation_hardcopy()
                        ninja_keys_license_pricing()
                        ninja_keys_license_INTERNAL_removed_keys()
                        ninja_keys_license_INTERNAL_removed_phoneids()
                        poll_incoming_calculation_lite_pdf()
                    End If
                End Sub
                ''' <summary>
                ''' In every TableField list, the third argument names the column that precedes it
                ''' in the list, with "" for the first column. The sixth argument is True only for
                ''' the first column of each table. The column names match the fields that
                ''' CheckDefaultConfig writes.
                ''' </summary>
                Private Shared Sub configuration()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("Active", FieldType.int, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("AprTemplatePath", FieldType.varchar255, "Active", False, "", False, False, ""))
                    fields.Add(New TableField("DownloadContentType", FieldType.varchar255, "AprTemplatePath", False, "", False, False, ""))
                    fields.Add(New TableField("DownloadFileName", FieldType.varchar255, "DownloadContentType", False, "", False, False, ""))
                    fields.Add(New TableField("UseCryptedParams", FieldType.varchar255, "DownloadFileName", False, "", False, False, ""))
                    fields.Add(New TableField("Deleted", FieldType.int, "UseCryptedParams", False, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), fields)
                End Sub
                ''' <summary>
                ''' This table has no GUID column. Its first column, SettingType, is a tinyint whose
                ''' default argument is the integer 0 rather than the empty string used elsewhere.
                ''' </summary>
                Private Shared Sub app_settings()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("SettingType", FieldType.tinyint, "", False, 0, True, False, ""))
                    fields.Add(New TableField("SettingName", FieldType.varchar32, "SettingType", False, "", False, False, ""))
                    fields.Add(New TableField("SettingValue", FieldType.varchar255, "SettingName", False, "", False, False, ""))
                    fields.Add(New TableField("SettingData", FieldType.longblob, "SettingValue", True, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "SettingData", False, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), fields)
                End Sub
                ''' <summary>
                ''' No Deleted column is declared here, which is why CheckDefaultIPRestrictions
                ''' counts every row rather than filtering on Deleted=0.
                ''' </summary>
                Private Shared Sub global_ip_restrictions()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("Description", FieldType.varchar128, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("IPAddresses", FieldType.varchar255, "Description", False, "", False, False, ""))
                    fields.Add(New TableField("ValidUntil", FieldType.datetime, "IPAddresses", False, "", False, False, ""))
                    fields.Add(New TableField("CreatedBy", FieldType.varchar32, "ValidUntil", False, "", False, False, ""))
                    fields.Add(New TableField("LastChangeBy", FieldType.varchar32, "CreatedBy", False, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "", False, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.global_ip_restrictions), fields)
                End Sub
                ''' <summary>
                ''' These columns cover every field seeded by CheckDefaultAgent, plus CreatedDate,
                ''' which the seed does not set. The IsSuperAdmin casing differs from the
                ''' isSuperAdmin key used in the seed.
                ''' </summary>
                Private Shared Sub agents()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("Active", FieldType.int, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("IsSuperAdmin", FieldType.int, "Active", False, "", False, False, ""))
                    fields.Add(New TableField("Rights", FieldType.varchar255, "IsSuperAdmin", False, "", False, False, ""))
                    fields.Add(New TableField("Schemes", FieldType.varchar255, "Rights", False, "", False, False, ""))
                    fields.Add(New TableField("LoginName", FieldType.varchar32, "Schemes", False, "", False, False, ""))
                    fields.Add(New TableField("LoginPsw", FieldType.varchar32, "LoginName", False, "", False, False, ""))
                    fields.Add(New TableField("Salutation", FieldType.int, "LoginPsw", False, "", False, False, ""))
                    fields.Add(New TableField("Firstname", FieldType.varchar128, "Salutation", False, "", False, False, ""))
                    fields.Add(New TableField("Lastname", FieldType.varchar128, "Firstname", False, "", False, False, ""))
                    fields.Add(New TableField("Email", FieldType.varchar255, "Lastname", False, "", False, False, ""))
                    fields.Add(New TableField("CreatedDate", FieldType.datetime, "Email", False, "", False, False, ""))
                    fields.Add(New TableField("Deleted", FieldType.int, "CreatedDate", False, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), fields)
                End Sub
                ''' <summary>
                ''' The account columns declared here do not include DisplayName, Username,
                ''' AuthUsername or Password, which UpdateAccountCredentials requires before it
                ''' copies anything.
                ''' </summary>
                Private Shared Sub accounts()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("CRMAgentGUID", FieldType.varchar32, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("SchemeGUID", FieldType.varchar32, "CRMAgentGUID", False, "", False, False, ""))
                    fields.Add(New TableField("GroupGUID", FieldType.varchar32, "SchemeGUID", False, "", False, False, ""))
                    fields.Add(New TableField("active", FieldType.int, "GroupGUID", False, "", False, False, ""))
                    fields.Add(New TableField("description", FieldType.varchar128, "active", False, "", False, False, ""))
                    fields.Add(New TableField("pollIndex", FieldType.int_unsigned, "description", False, "", False, False, ""))
                    fields.Add(New TableField("intUsername", FieldType.varchar128, "pollIndex", False, "", False, False, ""))
                    fields.Add(New TableField("intPassword", FieldType.varchar128, "intUsername", False, "", False, False, ""))
                    fields.Add(New TableField("pcInfo", FieldType.varchar255, "intPassword", False, "", False, False, ""))
                    fields.Add(New TableField("CostUnit", FieldType.varchar255, "intPassword", False, "", False, False, ""))
                    fields.Add(New TableField("CRMSecurityToken", FieldType.varchar32, "CostUnit", False, "", False, False, ""))
                    fields.Add(New TableField("Deleted", FieldType.int, "CRMSecurityToken", False, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Deleted", True, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), fields)
                End Sub
                ''' <summary>
                ''' These columns are exactly the fields UpdateAccountCredentials writes, plus the
                ''' leading GUID and the trailing RoboTimeStamp. AccountGUID links each credentials
                ''' row back to the GUID of an accounts row.
                ''' </summary>
                Private Shared Sub account_credentials()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("AccountGUID", FieldType.varchar32, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("CredentialsIndex", FieldType.int_unsigned, "AccountGUID", False, "", False, False, ""))
                    fields.Add(New TableField("DisplayName", FieldType.varchar128, "CredentialsIndex", False, "", False, False, ""))
                    fields.Add(New TableField("Username", FieldType.varchar128, "DisplayName", False, "", False, False, ""))
                    fields.Add(New TableField("AuthUsername", FieldType.varchar128, "Username", False, "", False, False, ""))
                    fields.Add(New TableField("Password", FieldType.varchar128, "AuthUsername", False, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "Password", False, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), fields)
                End Sub
                ''' <summary>
                ''' Declares GUID, size and count columns and a CreatedDate, with no Deleted or
                ''' RoboTimeStamp column. So soft-delete filters like those in CheckDefaultConfig
                ''' cannot be applied to this table.
                ''' </summary>
                Private Shared Sub autobackup()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("DataLength", FieldType.bigint, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("CntTables", FieldType.tinyint, "DataLength", False, "", False, False, ""))
                    fields.Add(New TableField("CntRows", FieldType.bigint, "CntTables", False, "", False, False, ""))
                    fields.Add(New TableField("CntErrors", FieldType.bigint, "CntRows", False, "", False, False, ""))
                    fields.Add(New TableField("CreatedDate", FieldType.datetime, "CntErrors", False, "", False, False, ""))
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), fields)
                End Sub
                ''' <summary>
                ''' ExternGUID is declared as varchar64, twice the width of the other GUID-style
                ''' columns, so it can hold identifiers longer than 32 characters.
                ''' </summary>
                Private Shared Sub contact_groups()
                    Dim fields As New ArrayList
                    fields.Add(New TableField("GUID", FieldType.varchar32, "", False, "", True, False, ""))
                    fields.Add(New TableField("ExternGUID", FieldType.varchar64, "GUID", False, "", False, False, ""))
                    fields.Add(New TableField("SchemeGUID", FieldType.varchar32, "ExternGUID", False, "", False, False, ""))
                    fields.Add(New TableField("Persistent", FieldType.int, "SchemeGUID", False, "", False, False, ""))
                    fields.Add(New TableField("ReadOnly", FieldType.int, "Persistent", False, "", False, False, ""))
                    fields.Add(New TableField("Expanded", FieldType.int, "ReadOnly", False, "", False, False, ""))
                    fields.Add(New TableField("Designation", FieldType.varchar128, "Expanded", False, "", False, False, ""))
                    fields.Add(New TableField("CreatedDate", FieldType.datetime, "Designation", False, "", False, False, ""))
                    fields.Add(New TableField("RoboTimeStamp", FieldType.timestamp, "CreatedDate", True, "", False, False, ""))
                    ' Like every table method here, this one only builds the column list and
                    ' resolves the table name. All comparison with the live table happens inside
                    ' the inherited CheckDBTable.
                    CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), fields)
                End Sub
            End Class

        End Class

    End Class
End Namespace
