' Stand-in for the schema part of HelpersObnorelPublic.SQL2 (the maker's outside helper library): CheckDBTable and the
' CheckDB base classes of the three flavours, each with its own TableField and FieldType, written from their callers.
' MySql column types are MariaDB's. The SQLite flavour and the OleDB/Access stand-in (a SQLite file, see SQL2.vb) use
' SQLite's storage classes; dates are kept as text there (Mono.Data.Sqlite writes DateTime parameters as ISO-8601
' text), so reading a row never has to parse a date default such as OleDbDate's.

Namespace HelpersObnorelPublic

    Partial Public Class SQL2

        ''' <summary>
        ''' Creates the table when it is missing; otherwise adds the columns that it lacks (MySql: AFTER the named
        ''' column when that one exists). Columns that the list leaves out are never dropped, and existing columns
        ''' are not changed.
        ''' </summary>
        Public Shared Sub CheckDBTable(tableName As String, fields As ArrayList)
            Dim cols As List(Of TableFieldBase) = fields.Cast(Of TableFieldBase)().ToList()
            Dim existing As DataTable = Nothing
            Try
                existing = FillTable("SELECT * FROM `" & tableName & "` WHERE 1=0")
            Catch ex As System.Data.Common.DbException
            End Try
            If existing Is Nothing Then
                Dim defs As List(Of String) = cols.Select(Function(f) f.Definition()).ToList()
                Dim keys As List(Of String) = cols.Where(Function(f) f.IsPrimaryKey).Select(Function(f) "`" & f.Name & "`").ToList()
                If keys.Count > 0 Then defs.Add("PRIMARY KEY (" & String.Join(", ", keys) & ")")
                Execute("CREATE TABLE `" & tableName & "` (" & String.Join(", ", defs) & ")")
                Return
            End If
            Dim have As List(Of String) = existing.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList()
            For Each f As TableFieldBase In cols
                If have.Contains(f.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim sql As String = "ALTER TABLE `" & tableName & "` ADD COLUMN " & f.Definition()
                If f.After > "" AndAlso have.Contains(f.After, StringComparer.OrdinalIgnoreCase) Then sql &= " AFTER `" & f.After & "`"
                Execute(sql)
                have.Add(f.Name)
            Next
        End Sub

        ''' <summary>The column description that the three TableField classes share.</summary>
        Public MustInherit Class TableFieldBase
            Friend ReadOnly Name As String
            Friend ReadOnly SqlType As String
            Friend ReadOnly DefaultValue As String
            Friend ReadOnly IsPrimaryKey As Boolean
            Friend ReadOnly After As String
            Friend ReadOnly OnUpdateTimestamp As Boolean

            Friend Sub New(name As String, sqlType As String, defaultValue As String, isPrimaryKey As Boolean, Optional after As String = "", Optional onUpdateTimestamp As Boolean = False)
                Me.Name = name
                Me.SqlType = sqlType
                Me.DefaultValue = defaultValue
                Me.IsPrimaryKey = isPrimaryKey
                Me.After = after
                Me.OnUpdateTimestamp = onUpdateTimestamp
            End Sub

            Friend Function Definition() As String
                Dim s As String = "`" & Name & "` " & SqlType
                If SqlType = "TIMESTAMP" Then s &= " NOT NULL DEFAULT CURRENT_TIMESTAMP" & If(OnUpdateTimestamp, " ON UPDATE CURRENT_TIMESTAMP", "")
                If DefaultValue > "" Then s &= " DEFAULT '" & DefaultValue.Replace("'", "''") & "'"
                Return s
            End Function
        End Class

        Public Class MySQL
            Public Class CheckDB

                Public Enum FieldType
                    guid
                    varchar32
                    varchar64
                    varchar128
                    varchar255
                    text
                    mediumtext
                    longtext
                    bool
                    tinyint
                    smallint
                    int
                    int_unsigned
                    bigint
                    bigint_unsigned
                    float
                    [double]
                    [decimal]
                    datetime
                    [date]
                    timestamp
                    longblob
                End Enum

                ''' <summary>
                ''' afterField: the column the new column follows. bOnUpdateTimestamp: a TIMESTAMP column also takes the
                ''' time of each update. oDefault: the column default ("" = none). bReserved/strReserved: always False
                ''' and "" in the callers, kept for the call shape.
                ''' </summary>
                Public Class TableField
                    Inherits TableFieldBase
                    Public Sub New(name As String, type As FieldType, Optional afterField As String = "", Optional bOnUpdateTimestamp As Boolean = False,
                                   Optional oDefault As Object = "", Optional bPrimaryKey As Boolean = False, Optional bReserved As Boolean = False, Optional strReserved As String = "")
                        MyBase.New(name, SqlTypeOf(type, bPrimaryKey), DefaultOf(SqlTypeOf(type, bPrimaryKey), Convert.ToString(oDefault)), bPrimaryKey, afterField, bOnUpdateTimestamp)
                    End Sub

                    ' A number column without a default starts at 0: the callers write rows without their Deleted/active
                    ' flags and find them again with Deleted=0 (CheckDefaultConfig).
                    Private Shared Function DefaultOf(sqlType As String, oDefault As String) As String
                        If oDefault = "" AndAlso {"INT", "FLOAT", "DOUBLE", "DECIMAL"}.Any(Function(n) sqlType.Contains(n)) Then Return "0"
                        Return oDefault
                    End Function

                    Private Shared Function SqlTypeOf(type As FieldType, key As Boolean) As String
                        Select Case type
                            Case FieldType.guid, FieldType.varchar64 : Return "VARCHAR(64)"
                            Case FieldType.varchar32 : Return "VARCHAR(32)"
                            Case FieldType.varchar128 : Return "VARCHAR(128)"
                            Case FieldType.varchar255 : Return "VARCHAR(255)"
                            ' A TEXT column can't be a key in MariaDB (LICID of ninja_poll_requests is one).
                            Case FieldType.text : Return If(key, "VARCHAR(255)", "TEXT")
                            Case FieldType.mediumtext : Return "MEDIUMTEXT"
                            Case FieldType.longtext : Return "LONGTEXT"
                            Case FieldType.bool : Return "TINYINT(1)"
                            Case FieldType.tinyint : Return "TINYINT"
                            ' smallint columns hold Windows LCIDs too (LCID of ninja_poll_requests: 1031...).
                            Case FieldType.smallint : Return "SMALLINT"
                            Case FieldType.int : Return "INT"
                            Case FieldType.int_unsigned : Return "INT UNSIGNED"
                            Case FieldType.bigint : Return "BIGINT"
                            Case FieldType.bigint_unsigned : Return "BIGINT UNSIGNED"
                            Case FieldType.float : Return "FLOAT"
                            Case FieldType.double : Return "DOUBLE"
                            Case FieldType.decimal : Return "DECIMAL(18,4)"
                            Case FieldType.datetime : Return "DATETIME"
                            Case FieldType.date : Return "DATE"
                            Case FieldType.timestamp : Return "TIMESTAMP"
                        End Select
                        Return "LONGBLOB"
                    End Function
                End Class

                ''' <summary>The columns of the table's primary key, in key order.</summary>
                Public Shared Function GetPrimaryKeys(tableName As String) As List(Of String)
                    Dim dt As DataTable = FillTable("SHOW KEYS FROM `" & tableName & "` WHERE Key_name='PRIMARY'")
                    Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Column_name"))).ToList()
                End Function

                ''' <summary>Makes keys the table's primary key, replacing the one it has.</summary>
                Public Shared Sub AddPrimaryKeys(tableName As String, keys As List(Of String))
                    Dim drop As String = If(GetPrimaryKeys(tableName).Count > 0, "DROP PRIMARY KEY, ", "")
                    Execute("ALTER TABLE `" & tableName & "` " & drop & "ADD PRIMARY KEY (`" & String.Join("`, `", keys) & "`)")
                End Sub
            End Class
        End Class

        Public Class OleDB
            Public Class CheckDB

                Public Enum FieldType
                    guid
                    text
                    memo
                    [boolean]
                    [byte]
                    int
                    [double]
                    [date]
                    binary
                End Enum

                ''' <summary>defaultValue: the column default as text ("" = none).</summary>
                Public Class TableField
                    Inherits TableFieldBase
                    Public Sub New(name As String, type As FieldType, defaultValue As String, bPrimaryKey As Boolean)
                        MyBase.New(name, SqlTypeOf(type), defaultValue, bPrimaryKey)
                    End Sub

                    Private Shared Function SqlTypeOf(type As FieldType) As String
                        Select Case type
                            Case FieldType.boolean, FieldType.byte, FieldType.int : Return "INTEGER"
                            Case FieldType.double : Return "REAL"
                            Case FieldType.binary : Return "BLOB"
                        End Select
                        Return "TEXT" ' the text types and the dates
                    End Function
                End Class
            End Class
        End Class

        Public Class SQLite
            Public Class CheckDB

                Public Enum FieldType
                    [String]
                    [Integer]
                    [Date]
                    Blob
                End Enum

                ''' <summary>defaultValue: the column default as text ("" = none). bReserved: always False in the callers, kept for the call shape.</summary>
                Public Class TableField
                    Inherits TableFieldBase
                    Public Sub New(name As String, type As FieldType, defaultValue As String, bPrimaryKey As Boolean, bReserved As Boolean)
                        MyBase.New(name, SqlTypeOf(type), defaultValue, bPrimaryKey)
                    End Sub

                    Private Shared Function SqlTypeOf(type As FieldType) As String
                        Select Case type
                            Case FieldType.Integer : Return "INTEGER"
                            Case FieldType.Blob : Return "BLOB"
                        End Select
                        Return "TEXT" ' the text types and the dates
                    End Function
                End Class
            End Class
        End Class

    End Class

End Namespace
