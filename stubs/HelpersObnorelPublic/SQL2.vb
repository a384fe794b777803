' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.

''' <summary>
''' Database access on the connections that HelpersAutoprov.Application.SetDbConnectionsII stores in
''' Application("AppDbConnections"). MySQL goes through MySqlConnector, SQLite through Mono.Data.Sqlite
''' and OleDB (Access) through System.Data.OleDb, all on one ADO.NET path: only the identifier quotes,
''' the parameter markers and the column types differ. Each call opens its connection and closes it.
''' </summary>
Partial Public Class SQL2

    Public Enum dbTypes
        MySQL
        OleDB
        SQLite
    End Enum

    Public Class DB_Connection
        Public Index As Integer
        Public ID As String
        Public Type As dbTypes
        Public ConnectionString As String

        Public Sub New(index As Integer, id As String, type As dbTypes, connectionString As String)
            Me.Index = index
            Me.ID = id
            Me.Type = type
            Me.ConnectionString = connectionString
        End Sub
    End Class

    ''' <summary>One column name and its value for SaveRow and SaveMultiRow.</summary>
    Public Class FieldValue
        Public FieldName As String
        Public Value As Object

        Public Sub New(fieldName As String, value As Object)
            Me.FieldName = fieldName
            Me.Value = value
        End Sub
    End Class

#Region "Connection and commands"

    ''' <summary>The stored connection with this Index, else the first (default) one.</summary>
    Private Shared Function Connection(Optional index As Integer = 0) As DB_Connection
        Dim list As List(Of DB_Connection) = HttpContext.Current.Application("AppDbConnections")
        Return If(list.Find(Function(c) c.Index = index), list(0))
    End Function

    Private Shared Function Open(db As DB_Connection) As DbConnection
        Dim cn As DbConnection
        Select Case db.Type
            Case dbTypes.MySQL : cn = New Global.MySqlConnector.MySqlConnection(db.ConnectionString)
            Case dbTypes.SQLite : cn = New Global.Mono.Data.Sqlite.SqliteConnection(db.ConnectionString)
            Case Else : cn = New Global.System.Data.OleDb.OleDbConnection(db.ConnectionString)
        End Select
        cn.Open()
        Return cn
    End Function

    Private Shared Function Q(name As String, type As dbTypes) As String
        Select Case type
            Case dbTypes.MySQL : Return "`" & name & "`"
            Case dbTypes.SQLite : Return """" & name & """"
            Case Else : Return "[" & name & "]"
        End Select
    End Function

    ''' <summary>The marker of the i-th parameter: OLE DB takes them by position.</summary>
    Private Shared Function P(i As Integer, type As dbTypes) As String
        Return If(type = dbTypes.OleDB, "?", "@p" & i)
    End Function

    Private Shared Function WhereClause(filter As String) As String
        Return If(filter > "", " WHERE " & filter, "")
    End Function

    ''' <summary>A command for sql whose values travel as parameters, named as the sql names them (@name).</summary>
    Private Shared Function NewCommand(cn As DbConnection, tx As DbTransaction, sql As String, params As Dictionary(Of String, Object)) As DbCommand
        Dim cmd As DbCommand = cn.CreateCommand()
        cmd.CommandText = sql
        cmd.Transaction = tx
        If params IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Object) In params
                Dim prm As DbParameter = cmd.CreateParameter()
                prm.ParameterName = kv.Key
                prm.Value = If(kv.Value, DBNull.Value)
                cmd.Parameters.Add(prm)
            Next
        End If
        Return cmd
    End Function

    ''' <summary>Runs sql and returns its scalar, or the number of rows it changed.</summary>
    Private Shared Function Run(cn As DbConnection, tx As DbTransaction, sql As String, params As Dictionary(Of String, Object), Optional scalar As Boolean = False) As Object
        Using cmd As DbCommand = NewCommand(cn, tx, sql, params)
            Return If(scalar, cmd.ExecuteScalar(), cmd.ExecuteNonQuery())
        End Using
    End Function

    Private Shared Function Query(db As DB_Connection, sql As String, params As Dictionary(Of String, Object)) As DataTable
        Using cn As DbConnection = Open(db), cmd As DbCommand = NewCommand(cn, Nothing, sql, params), r As DbDataReader = cmd.ExecuteReader()
            ' Filled by hand: DataTable.Load would add the key constraints of the source tables,
            ' which the rows of a join can break.
            Dim dt As New DataTable
            For i As Integer = 0 To r.FieldCount - 1
                dt.Columns.Add(r.GetName(i), r.GetFieldType(i))
            Next
            Dim values(r.FieldCount - 1) As Object
            While r.Read()
                r.GetValues(values)
                dt.Rows.Add(values)
            End While
            Return dt
        End Using
    End Function

#End Region

    Public Shared Function GetDbType() As dbTypes
        Return Connection().Type
    End Function

    ''' <summary>
    ''' Runs a statement on the default connection, with the values of params (@name) as
    ''' parameters (OLE DB takes them in the order the statement names them), and returns the
    ''' number of rows it changed; an SQL error is thrown.
    ''' </summary>
    Public Shared Function ExecuteCommand(sql As String, Optional params As Dictionary(Of String, Object) = Nothing) As Integer
        Using cn As DbConnection = Open(Connection())
            Return CInt(Run(cn, Nothing, sql, params))
        End Using
    End Function

    Public Shared Function GetDataTable(query As Text.StringBuilder) As DataTable
        Return GetDataTable(query.ToString(), Nothing)
    End Function

    Public Shared Function GetDataTable(sql As String, params As Dictionary(Of String, Object)) As DataTable
        Return Query(Connection(), sql, params)
    End Function

    ''' <summary>SELECT * FROM table [WHERE whereFilter] [ORDER BY orderBy].</summary>
    Public Shared Function SELECT_FROM_TABLE(tableName As String, whereFilter As String, orderBy As String) As DataTable
        Return SELECT_FROM_TABLE(tableName, "*", orderBy, , whereFilter)
    End Function

    ''' <summary>SELECT fieldList FROM table [WHERE] [GROUP BY] [ORDER BY] on the connection with that Index.</summary>
    Public Shared Function SELECT_FROM_TABLE(tableName As String, fieldList As String, orderBy As String, Optional groupBy As String = "", Optional whereFilter As String = "", Optional dbConnectionIndex As Integer = 0) As DataTable
        Dim db As DB_Connection = Connection(dbConnectionIndex)
        Dim sql As String = String.Format("SELECT {0} FROM {1}{2}", fieldList, Q(tableName, db.Type), WhereClause(whereFilter))
        If groupBy > "" Then sql &= " GROUP BY " & groupBy
        If orderBy > "" Then sql &= " ORDER BY " & orderBy
        Dim dt As DataTable = Query(db, sql, Nothing)
        dt.TableName = tableName
        Return dt
    End Function

    ''' <summary>The first matching row; when none matches, a new empty row of the result if newRowIfNone, else Nothing.</summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, whereFilter As String, newRowIfNone As Boolean) As DataRow
        Dim dt As DataTable = SELECT_FROM_TABLE(tableName, whereFilter, "")
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return If(newRowIfNone, dt.NewRow(), Nothing)
    End Function

    ''' <summary>The field of the first row returned, converted to resultType; Nothing when no row or NULL.</summary>
    Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, fieldName As String, whereFilter As String, resultType As Type) As Object
        Dim db As DB_Connection = Connection()
        Dim v As Object
        Using cn As DbConnection = Open(db)
            v = Run(cn, Nothing, String.Format("SELECT {0} FROM {1}{2}", fieldName, Q(tableName, db.Type), WhereClause(whereFilter)), Nothing, True)
        End Using
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Return Convert.ChangeType(v, resultType)
    End Function

    Public Shared Function SELECT_COUNT_FROM_TABLE(tableName As String, whereFilter As String) As Integer
        Dim db As DB_Connection = Connection()
        Using cn As DbConnection = Open(db)
            Return CInt(Run(cn, Nothing, String.Format("SELECT COUNT(*) FROM {0}{1}", Q(tableName, db.Type), WhereClause(whereFilter)), Nothing, True))
        End Using
    End Function

    ''' <summary>
    ''' Saves one row (a list of FieldValue) keyed by keyField = keyValue. isNew True inserts it
    ''' straight away (a new row with a fresh key); False updates the row with that key, or inserts
    ''' it when there is none. The key column is added to an insert when the fields lack it.
    ''' Returns False when the database refuses the row.
    ''' </summary>
    Public Shared Function SaveRow(tableName As String, fields As IEnumerable, keyField As String, keyValue As Object, isNew As Boolean) As Boolean
        Try
            Dim db As DB_Connection = Connection()
            Using cn As DbConnection = Open(db)
                Save(cn, Nothing, db.Type, tableName, fields, keyField, keyValue, isNew)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts each row (an ArrayList of FieldValue) with a new key of keyType in keyField, all in
    ''' one transaction: either every row is saved (True) or none (False).
    ''' </summary>
    Public Shared Function SaveMultiRow(tableName As String, rows As ArrayList, keyField As String, keyType As Type, dbConnectionIndex As Integer) As Boolean
        Try
            Dim db As DB_Connection = Connection(dbConnectionIndex)
            Using cn As DbConnection = Open(db), tx As DbTransaction = cn.BeginTransaction()
                For Each row As IEnumerable In rows
                    Save(cn, tx, db.Type, tableName, row, keyField, Convert.ChangeType(Guid.NewGuid().ToString("N"), keyType), True)
                Next
                tx.Commit()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub Save(cn As DbConnection, tx As DbTransaction, type As dbTypes, tableName As String, fields As IEnumerable, keyField As String, keyValue As Object, isNew As Boolean)
        Dim names As New List(Of String), params As New Dictionary(Of String, Object)
        For Each f As FieldValue In fields
            names.Add(f.FieldName)
            params.Add("@p" & params.Count, f.Value)
        Next
        Dim table As String = Q(tableName, type), key As String = Q(keyField, type)
        Dim sql As String
        If Not isNew AndAlso CInt(Run(cn, tx, String.Format("SELECT COUNT(*) FROM {0} WHERE {1}={2}", table, key, P(0, type)), New Dictionary(Of String, Object) From {{"@p0", keyValue}}, True)) > 0 Then
            sql = String.Format("UPDATE {0} SET {1} WHERE {2}={3}", table, String.Join(", ", names.Select(Function(n, i) Q(n, type) & "=" & P(i, type))), key, P(names.Count, type))
            params.Add("@p" & params.Count, keyValue)
        Else
            If Not names.Contains(keyField, StringComparer.OrdinalIgnoreCase) Then
                names.Add(keyField)
                params.Add("@p" & params.Count, keyValue)
            End If
            sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table,
                                String.Join(", ", names.Select(Function(n) Q(n, type))),
                                String.Join(", ", names.Select(Function(n, i) P(i, type))))
        End If
        Run(cn, tx, sql, params)
    End Sub

    ''' <summary>
    ''' Makes the table match the declared fields (TableField of the backend in use): a missing
    ''' table is created with all of them and its key; a missing column is added, on MySQL after the
    ''' column it names when that one exists. Existing columns are left as they are, so a second run
    ''' changes nothing. A name declared twice is taken once.
    ''' </summary>
    Public Shared Sub CheckDBTable(tableName As String, fields As ArrayList)
        Dim db As DB_Connection = Connection()
        Dim type As dbTypes = db.Type
        Using cn As DbConnection = Open(db)
            Dim live As List(Of String) = LiveColumns(cn, type, tableName)
            If live Is Nothing Then
                Dim cols As New List(Of String), keys As New List(Of String), seen As New List(Of String)
                For Each f As TableFieldBase In fields
                    If seen.Contains(f.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                    seen.Add(f.Name)
                    cols.Add(ColumnSql(f, type, True))
                    If f.IsPrimaryKey Then keys.Add(Q(f.Name, type))
                Next
                If keys.Count > 0 Then cols.Add(String.Format("CONSTRAINT {0} PRIMARY KEY ({1})", Q("PK_" & tableName, type), String.Join(", ", keys)))
                Run(cn, Nothing, String.Format("CREATE TABLE {0} ({1})", Q(tableName, type), String.Join(", ", cols)), Nothing)
            Else
                For Each f As TableFieldBase In fields
                    If live.Contains(f.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                    Dim sql As String = String.Format("ALTER TABLE {0} ADD {1}", Q(tableName, type), ColumnSql(f, type, False))
                    If type = dbTypes.MySQL AndAlso live.Contains(f.After, StringComparer.OrdinalIgnoreCase) Then sql &= " AFTER " & Q(f.After, type)
                    Run(cn, Nothing, sql, Nothing)
                    live.Add(f.Name)
                Next
            End If
        End Using
    End Sub

    ''' <summary>The column names of the live table, or Nothing when the table does not exist.</summary>
    Private Shared Function LiveColumns(cn As DbConnection, type As dbTypes, tableName As String) As List(Of String)
        Try
            Using cmd As DbCommand = cn.CreateCommand()
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE 1=0", Q(tableName, type))
                Using r As DbDataReader = cmd.ExecuteReader()
                    Return Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToList()
                End Using
            End Using
        Catch ex As DbException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "name TYPE [NOT NULL] [DEFAULT value]". Only a key column of a new table is NOT NULL.
    ''' Numbers are written bare; a date default in yyyy-MM-dd HH:mm:ss, the form SQLite reads back
    ''' (between # on OLE DB); other defaults quoted.
    ''' </summary>
    Private Shared Function ColumnSql(f As TableFieldBase, type As dbTypes, newTable As Boolean) As String
        Dim sql As String = Q(f.Name, type) & " " & f.SqlType, d As Date
        If newTable AndAlso f.IsPrimaryKey Then sql &= " NOT NULL"
        If f.DefaultValue > "" Then
            If IsNumeric(f.DefaultValue) Then
                sql &= " DEFAULT " & f.DefaultValue
            ElseIf f.SqlType = "DATETIME" AndAlso Date.TryParse(f.DefaultValue, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                Dim iso As String = d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                sql &= If(type = dbTypes.OleDB, " DEFAULT #" & iso & "#", " DEFAULT '" & iso & "'")
            Else
                sql &= " DEFAULT '" & f.DefaultValue.Replace("'", "''") & "'"
            End If
        End If
        Return sql
    End Function

End Class
