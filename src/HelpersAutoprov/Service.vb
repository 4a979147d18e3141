' Small helpers for the web application: reading the requested service type from the query string,
' turning table enum values into names, and reading or creating the XML configuration file under
' C:\NinjaAutoprovAppData. SystemConfig reads only the software folder path from an XML file whose
' path may be relative to the application root. Config.ReadAppConfiguration creates the file with
' default rows when it is missing, loads it, and tops up any missing table, columns or rows
' through the CheckField helpers, which GetAppConfiguration relies on before copying field values
' into its ByRef outputs.
Imports HelpersObnorelPublic
Imports System.IO
Imports System.Web
Namespace HelpersAutoprov
Public Class Service
    ''' <summary>
    ''' Only the first query-string value is used, matched case-insensitively against the enum
    ''' names; no parameters gives general and a value that does not parse gives unknown. Example:
    ''' ?type=ReloadProfiles returns ReloadProfiles.
    ''' </summary>
    Public Shared Function GetServiceType() As AutoprovSharedLibs.Enums.Services.ServiceType
        Dim result As AutoprovSharedLibs.Enums.Services.ServiceType = AutoprovSharedLibs.Enums.Services.ServiceType.general

        Dim paramList As Specialized.NameValueCollection = HttpContext.Current.Request.QueryString
        If paramList.Count > 0 Then
            If Not System.Enum.TryParse(paramList.Item(0), True, result) Then result = AutoprovSharedLibs.Enums.Services.ServiceType.unknown
        End If

        Return result
    End Function
    ''' <summary>
    ''' Pairs a scheme identifier with its poll count; the parameterless constructor leaves both
    ''' fields at their defaults.
    ''' </summary>
    Class PollCounters
        Public Sub New()

        End Sub
        Public Sub New(_schemeGUID As String, _pollCount As Integer)
            SchemeGUID = _schemeGUID
            PollCount = _pollCount
        End Sub
        Public SchemeGUID As String
        Public PollCount As Integer
    End Class
End Class
<Obsolete>
Public Class XLicense_____OBSOLETE___SINCE_2020_11_12___MOVED_TO___CLASS_SERVER_LICENSE

End Class
Public Class DB
    ''' <summary>
    ''' Returns the enum member's name as the table name; a value matching no member gives Nothing.
    ''' </summary>
    Public Shared Function GetTableName(dbTable As AutoprovConsts.dbTables) As String
        Return System.Enum.GetName(GetType(AutoprovConsts.dbTables), dbTable)
    End Function
End Class
Public Class SystemConfig
    ''' <summary>
    ''' Sets softwareFolder only from a non-empty software_folder_path row in a field table with id
    ''' and value columns; otherwise the caller's value is kept. Returns True once that table shape
    ''' is found, even if no row matches, and a read error reaches the caller.
    ''' </summary>
    Public Shared Function SetVariables(ByRef softwareFolder As String, WC_CONFIG_DATA_PATH As String) As Boolean
        Dim result As Boolean = False
        Dim ds As New DataSet
        ds.ReadXml(GetXmlPath(WC_CONFIG_DATA_PATH))
        If ds.Tables.Count > 0 AndAlso ds.Tables.Contains("field") Then
            Dim dt As DataTable = ds.Tables("field")
            If dt.Columns.Contains("id") And dt.Columns.Contains("value") Then
                result = True
                For Each dr As DataRow In dt.Rows
                    Dim varValue As String = Convert.ToString(dr("value"))
                    If varValue > "" Then
                        Dim varName As String = dr("id")
                        Select Case varName
                            Case = "software_folder_path" : softwareFolder = varValue
                        End Select
                    End If
                Next
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Treats a path whose second and third characters are ":\" as absolute and joins any other
    ''' path longer than two characters to the application's physical path. Example:
    ''' "App_Data\cfg.xml" gets the root folder prepended, while "C:\cfg\x.xml" is used as given.
    ''' </summary>
    Private Shared Function GetXmlPath(WC_CONFIG_DATA_PATH As String) As String
        Dim result As String = WC_CONFIG_DATA_PATH
        If (result > "" AndAlso result.Length > 2) And Not result.Substring(1).StartsWith(":\") Then 'C:\Users
            Dim req As HttpRequest = HttpContext.Current.Request
            result = req.PhysicalApplicationPath & result
        End If
        Return result
    End Function
End Class
Public Class Config
    ''' <summary>
    ''' Copies known field rows into the ByRef arguments; count rows are applied only when numeric,
    ''' and empty values leave the caller's values untouched. Returns True when the field table has
    ''' id and value columns.
    ''' </summary>
    Public Shared Function GetAppConfiguration(ByRef softwareFolderPath As String, ByRef pageTitle As String, ByRef countAccounts As Integer, ByRef countAgents As Integer, ByRef countAllLogs As Integer, ByRef countGroups As Integer, ByRef countLogs As Integer, ByRef countSchemes As Integer) As Boolean
        Dim result As Boolean = False
        Dim ds As DataSet = Nothing
        If ReadAppConfiguration(ds) Then
            If ds.Tables.Count > 0 AndAlso ds.Tables.Contains("field") Then
                Dim dt As DataTable = ds.Tables("field")
                If dt.Columns.Contains("id") And dt.Columns.Contains("value") Then
                    result = True
                    For Each dr As DataRow In dt.Rows
                        Dim varValue As String = HelpersObnorelPublic.Common.NotNullValue(dr("value"), GetType(String))
                        If varValue > "" Then
                            Dim varName As String = dr("id")
                            Select Case varName
                                Case = "software_folder_path" : softwareFolderPath = varValue
                                Case = "page_title" : pageTitle = varValue
                                Case = "recordset_count_accounts" : If IsNumeric(varValue) Then countAccounts = varValue
                                Case = "recordset_count_agents" : If IsNumeric(varValue) Then countAgents = varValue
                                Case = "recordset_count_alllogs" : If IsNumeric(varValue) Then countAllLogs = varValue
                                Case = "recordset_count_groups" : If IsNumeric(varValue) Then countGroups = varValue
                                Case = "recordset_count_logs" : If IsNumeric(varValue) Then countLogs = varValue
                                Case = "recordset_count_schemes" : If IsNumeric(varValue) Then countSchemes = varValue
                            End Select
                        End If

                    Next
                End If
            End If
        End If

        ' With no folder path found, the default folder is used and written back into the file so
        ' later reads find it.
        If softwareFolderPath = "" Then
            softwareFolderPath = "C:\NinjaAutoprovAppData\Setups\"
            Dim cfgFilePath As String = Path.Combine("C:\NinjaAutoprovAppData\", "system.config")
            HelpersObnorelPublic.XML.SetNodeValue(cfgFilePath, "field[id=""software_folder_path""]", softwareFolderPath)
        End If

        Return result
    End Function
    ''' <summary>
    ''' The DataSet comes back holding a field table with the four columns and all default rows
    ''' whether or not the file could be read; the result is False only when ReadXml threw.
    ''' </summary>
    Public Shared Function ReadAppConfiguration(ByRef ds As DataSet) As Boolean
        Dim result As Boolean = True
        ds = New DataSet("NinjaAutoprov")

        Dim cfgFilePath As String = Path.Combine("C:\NinjaAutoprovAppData\", "system.config")
        Dim cfgFile As New FileInfo(cfgFilePath)
        If Not cfgFile.Exists Then
            CheckFieldRows(ds)
            ds.WriteXml(cfgFilePath)
        End If

        Try
            ds.ReadXml(Common.System_GetFilePath(cfgFilePath))
        Catch ex As Exception
            result = False
        End Try

        ' Runs again after loading so a file lacking rows, columns or the table is completed in
        ' memory; these additions are not written to disk here.
        CheckFieldRows(ds)

        Return result
    End Function
    Private Shared Sub CheckFieldRows(ByRef ds As DataSet)
        Dim dt As DataTable = ds.Tables("field")
        ' tbl is ByRef, so when the table is missing dt receives the newly added table and the
        ' checks below act on it.
        CheckFieldTable(ds, dt, "field")

        CheckFieldColumn(dt, "id", GetType(String))
        CheckFieldColumn(dt, "value", GetType(String))
        CheckFieldColumn(dt, "type", GetType(String))
        CheckFieldColumn(dt, "columns", GetType(String))


        ' Rows are added only for ids not present, so values already in the file are never
        ' overwritten.
        CheckFieldRow(dt, "page_title", AutoprovConsts.WebConfig.DEFAULT_PAGE_TITLE, "TextBox", 55)
        CheckFieldRow(dt, "software_folder_path", AutoprovConsts.WebConfig.DEFAULT_SOFTWARE_FOLDER_PATH, "TextBox", 55)
        CheckFieldRow(dt, "recordset_count_schemes", AutoprovConsts.WebConfig.DEFAULT_COUNT_SCHEMES, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_groups", AutoprovConsts.WebConfig.DEFAULT_COUNT_GROUPS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_accounts", AutoprovConsts.WebConfig.DEFAULT_COUNT_ACCOUNTS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_agents", AutoprovConsts.WebConfig.DEFAULT_COUNT_AGENTS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_logs", AutoprovConsts.WebConfig.DEFAULT_COUNT_LOGS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_alllogs", AutoprovConsts.WebConfig.DEFAULT_COUNT_ALL_LOGS, "TextBox", 3)

    End Sub
    Private Shared Sub CheckFieldTable(ByRef ds As DataSet, ByRef tbl As DataTable, ByVal tableName As String)
        If tbl Is Nothing Then
            tbl = New DataTable
            tbl.TableName = tableName
            ds.Tables.Add(tbl)
        End If
    End Sub
    Private Shared Sub CheckFieldColumn(ByRef field As DataTable, ByVal colName As String, ByVal colType As System.Type)
        If Not field.Columns.Contains(colName) Then field.Columns.Add(New DataColumn(colName, colType))
    End Sub
    ''' <summary>
    ''' Adds the default row only when a Select on the id finds no match; columns is written only
    ''' when positive, otherwise the cell stays DBNull. Example: page_title absent adds a TextBox
    ''' row with columns "55".
    ''' </summary>
    Private Shared Sub CheckFieldRow(ByRef field As DataTable, ByVal id As String, ByVal value As String, ByVal type As String, Optional columns As Integer = 0)
        If field.Select("id='" & id & "'").Length = 0 Then
            Dim dr As DataRow = field.NewRow
            dr("id") = id
            dr("value") = value
            dr("type") = type
            If columns > 0 Then
                dr("columns") = columns
            End If
            field.Rows.Add(dr)
        End If
    End Sub

End Class
End Namespace
