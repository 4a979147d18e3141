' Stand-in for HelpersObnorelPublic.SQL2, the database layer of the maker's outside helper library (not to be had).
' Written from its callers: one ADO.NET path over DbConnection/DbCommand for every flavour. The connection is the
' first entry of the List(Of DB_Connection) that the program stores in HttpContext.Current.Application("AppDbConnections").
' MySql goes through MySqlConnector, SQLite through Mono.Data.Sqlite. The OleDB/Access flavour is an Access database
' whose engine can't be had here: its plain stand-in keeps the tables in a SQLite file through the same SQLite code.
' SQL built here takes its values as parameters (@p0, @p1...); SQL text handed in by the callers runs as given.
Imports System.Data.Common
Imports System.Text
Imports System.Web

Namespace HelpersObnorelPublic

    Partial Public Class SQL2

        Public Enum dbTypes
            MySql = 1
            SQLite = 2
            OleDB = 3
        End Enum

        Public Enum OrderBY
            ASC
            DESC
        End Enum

        Public Class DB_Connection
            Public Property Name As String
            Public Property DbType As dbTypes
            Public Property ConnectionString As String
        End Class

        Public Class FieldValue
            Public Property Name As String
            Public Property Value As Object
            Public Sub New(name As String, value As Object)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

#Region "Connection"
        Private Shared Function Connection() As DB_Connection
            Dim lst As List(Of DB_Connection) = Nothing
            If HttpContext.Current IsNot Nothing Then lst = TryCast(HttpContext.Current.Application("AppDbConnections"), List(Of DB_Connection))
            If lst Is Nothing OrElse lst.Count = 0 Then Throw New InvalidOperationException("No database connection in Application(""AppDbConnections"").")
            Return lst(0)
        End Function

        Private Shared Function Provider(dbType As dbTypes) As DbProviderFactory
            If dbType = dbTypes.MySql Then Return MySqlConnector.MySqlConnectorFactory.Instance
            Return Mono.Data.Sqlite.SqliteFactory.Instance
        End Function

        Public Shared Function GetDbType() As dbTypes
            Return Connection().DbType
        End Function

        ''' <summary>An open command on a new connection; the caller disposes both.</summary>
        Private Shared Function Command(sql As String, values As IList) As DbCommand
            Dim con As DB_Connection = Connection()
            Dim cn As DbConnection = Provider(con.DbType).CreateConnection()
            cn.ConnectionString = con.ConnectionString
            cn.Open()
            Dim cmd As DbCommand = cn.CreateCommand()
            cmd.CommandText = sql
            If values IsNot Nothing Then
                For i As Integer = 0 To values.Count - 1
                    Dim p As DbParameter = cmd.CreateParameter()
                    p.ParameterName = "@p" & i
                    p.Value = If(values(i), DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        Private Shared Function Execute(sql As String, Optional values As IList = Nothing) As Integer
            Using cmd As DbCommand = Command(sql, values), cn As DbConnection = cmd.Connection
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function Scalar(sql As String, Optional values As IList = Nothing) As Object
            Using cmd As DbCommand = Command(sql, values), cn As DbConnection = cmd.Connection
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>One table per result set, named Table, Table1... in order.</summary>
        Private Shared Function Fill(sql As String, Optional values As IList = Nothing) As DataSet
            Dim ds As New DataSet
            Using cmd As DbCommand = Command(sql, values), cn As DbConnection = cmd.Connection
                Dim da As DbDataAdapter = Provider(GetDbType()).CreateDataAdapter()
                da.SelectCommand = cmd
                da.Fill(ds)
            End Using
            Return ds
        End Function

        ''' <summary>The first table of the result, detached from its DataSet so callers can add it to their own.</summary>
        Private Shared Function FillTable(sql As String, Optional values As IList = Nothing) As DataTable
            Dim ds As DataSet = Fill(sql, values)
            Dim dt As DataTable = ds.Tables(0)
            ds.Tables.Remove(dt)
            Return dt
        End Function

        Private Shared Function Where(strWhere As String) As String
            Return If(String.IsNullOrWhiteSpace(strWhere), "", " WHERE " & strWhere)
        End Function
#End Region

#Region "SQL text handed in"
        ''' <summary>Runs the text (one statement or a ";"-separated batch). Throws on a database error.</summary>
        Public Shared Function ExecuteCommand(sql As String) As Boolean
            Execute(sql)
            Return True
        End Function

        Public Shared Function ExecuteCommand(sql As StringBuilder) As Boolean
            Return ExecuteCommand(sql.ToString())
        End Function

        Public Shared Function GetDataTable(sql As StringBuilder) As DataTable
            Return FillTable(sql.ToString())
        End Function

        ''' <summary>The text with its values as the parameters @p0, @p1... in order.</summary>
        Public Shared Function GetDataTable(sql As String, values As IList) As DataTable
            Return FillTable(sql, values)
        End Function

        ''' <summary>One table per statement of the batch, named in order by tableNames.</summary>
        Public Shared Function GetDataSet(sql As String, tableNames As String()) As DataSet
            Dim ds As DataSet = Fill(sql)
            For i As Integer = 0 To Math.Min(tableNames.Length, ds.Tables.Count) - 1
                ds.Tables(i).TableName = tableNames(i)
            Next
            Return ds
        End Function

        ''' <summary>The first row of the result, or Nothing.</summary>
        Public Shared Function GetDataRow(sql As String) As DataRow
            Dim dt As DataTable = FillTable(sql)
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        End Function

        Public Shared Function GetScalar(sql As StringBuilder) As Object
            Return Scalar(sql.ToString())
        End Function
#End Region

#Region "SQL built here"
        ''' <summary>SELECT * FROM table [WHERE filter] [ORDER BY order].</summary>
        Public Shared Function SELECT_FROM_TABLE(strTable As String, strWhere As String, strOrderBy As String) As DataTable
            Return FillTable("SELECT * FROM " & strTable & Where(strWhere) & If(String.IsNullOrWhiteSpace(strOrderBy), "", " ORDER BY " & strOrderBy))
        End Function

        ''' <summary>SELECT fields FROM tables [WHERE filter] [ORDER BY field dir] [LIMIT n]; the filter may end with GROUP BY.</summary>
        Public Shared Function SELECT_FROM_TABLE(strTables As String, strFields As String, Optional strOrderField As String = "", Optional eOrder As OrderBY = OrderBY.ASC, Optional strWhere As String = "", Optional iLimit As Integer = 0) As DataTable
            Dim sql As String = "SELECT " & If(String.IsNullOrWhiteSpace(strFields), "*", strFields) & " FROM " & strTables & Where(strWhere)
            If Not String.IsNullOrWhiteSpace(strOrderField) Then sql &= " ORDER BY " & strOrderField & " " & eOrder.ToString()
            If iLimit > 0 Then sql &= " LIMIT " & iLimit
            Return FillTable(sql)
        End Function

        ''' <summary>The first row matching the filter; with bNewRowIfNotFound an empty row of the table instead of Nothing.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(strTable As String, strWhere As String, bNewRowIfNotFound As Boolean) As DataRow
            Dim dt As DataTable = SELECT_FROM_TABLE(strTable, strWhere, "")
            If dt.Rows.Count > 0 Then Return dt.Rows(0)
            Return If(bNewRowIfNotFound, dt.NewRow(), Nothing)
        End Function

        ''' <summary>The first row whose strField equals oValue (fields "" = all), or Nothing.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(strTable As String, oValue As Object, strField As String, strFields As String) As DataRow
            Dim dt As DataTable = FillTable("SELECT " & If(String.IsNullOrWhiteSpace(strFields), "*", strFields) & " FROM " & strTable & " WHERE `" & strField & "`=@p0", {oValue})
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(strTable As String, strWhere As String) As Integer
            Return CInt(Scalar("SELECT COUNT(*) FROM " & strTable & Where(strWhere)))
        End Function

        ''' <summary>The field of the first matching row converted to tType; no row or NULL gives the type's empty value ("" for String).</summary>
        Public Shared Function SELECT_SCALAR_FROM_TABLE(strTable As String, strField As String, strWhere As String, tType As Type) As Object
            Dim v As Object = Scalar("SELECT " & strField & " FROM " & strTable & Where(strWhere))
            If v Is Nothing OrElse IsDBNull(v) Then Return If(tType Is GetType(String), "", If(tType.IsValueType, Activator.CreateInstance(tType), Nothing))
            Return Convert.ChangeType(v, tType)
        End Function

        Public Shared Function DELETE_FROM_TABLE(strTable As String, sqlWhere As StringBuilder) As Boolean
            Execute("DELETE FROM " & strTable & Where(sqlWhere.ToString()))
            Return True
        End Function

        ''' <summary>
        ''' Writes one row keyed by strPrimaryKey. The key value is oPrimaryValue, else the key's entry in the list, else
        ''' a new 32-character GUID (then the row is inserted). An existing row is updated when bReplaceIfExists is set;
        ''' otherwise it is left alone and False is returned.
        ''' </summary>
        Public Shared Function SaveRow(strTable As String, fieldValues As IEnumerable, strPrimaryKey As String, oPrimaryValue As Object, bReplaceIfExists As Boolean) As Boolean
            Dim all As List(Of FieldValue) = fieldValues.Cast(Of FieldValue)().ToList()
            Dim keyField As FieldValue = all.FirstOrDefault(Function(f) String.Equals(f.Name, strPrimaryKey, StringComparison.OrdinalIgnoreCase))
            Dim fields As List(Of FieldValue) = all.Where(Function(f) f IsNot keyField).ToList()
            If IsEmptyKey(oPrimaryValue) AndAlso keyField IsNot Nothing Then oPrimaryValue = keyField.Value
            Dim isNew As Boolean = IsEmptyKey(oPrimaryValue)
            If isNew Then oPrimaryValue = Guid.NewGuid().ToString("N")
            Dim values As New List(Of Object) From {oPrimaryValue}
            values.AddRange(fields.Select(Function(f) f.Value))
            If Not isNew AndAlso CInt(Scalar(String.Format("SELECT COUNT(*) FROM {0} WHERE `{1}`=@p0", strTable, strPrimaryKey), {oPrimaryValue})) > 0 Then
                If Not bReplaceIfExists Then Return False
                Dim sets As IEnumerable(Of String) = fields.Select(Function(f, i) String.Format("`{0}`=@p{1}", f.Name, i + 1))
                Execute(String.Format("UPDATE {0} SET {1} WHERE `{2}`=@p0", strTable, String.Join(", ", sets), strPrimaryKey), values)
                Return True
            End If
            Dim names As IEnumerable(Of String) = {strPrimaryKey}.Concat(fields.Select(Function(f) f.Name))
            Dim marks As IEnumerable(Of String) = values.Select(Function(v, i) "@p" & i)
            Execute(String.Format("INSERT INTO {0} (`{1}`) VALUES ({2})", strTable, String.Join("`, `", names), String.Join(", ", marks)), values)
            Return True
        End Function

        Private Shared Function IsEmptyKey(o As Object) As Boolean
            Return o Is Nothing OrElse IsDBNull(o) OrElse o.ToString() = ""
        End Function

        ''' <summary>
        ''' SaveRow for each row (a row without its key gets a new GUID). tPrimaryKey: the callers' keys are all String
        ''' GUIDs. cntSaved is raised by the rows written. True when every row was written.
        ''' </summary>
        Public Shared Function SaveMultiRows(strTable As String, rows As List(Of List(Of FieldValue)), strPrimaryKey As String, tPrimaryKey As Type, bReplaceIfExists As Boolean, ByRef cntSaved As Integer) As Boolean
            Dim ok As Boolean = True
            For Each row As List(Of FieldValue) In rows
                If SaveRow(strTable, row, strPrimaryKey, Nothing, bReplaceIfExists) Then cntSaved += 1 Else ok = False
            Next
            Return ok
        End Function

        ''' <summary>Inserts the rows whose key is new and updates the existing ones; cntUpdates is raised by the rows written.</summary>
        Public Shared Function UpdateMultiRows(strTable As String, rows As List(Of List(Of FieldValue)), strPrimaryKey As String, tPrimaryKey As Type, ByRef cntUpdates As Integer) As Boolean
            Return SaveMultiRows(strTable, rows, strPrimaryKey, tPrimaryKey, True, cntUpdates)
        End Function
#End Region

    End Class

End Namespace
