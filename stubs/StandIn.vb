' Stand-in for the SQL Server and Access database engines, which cannot run here: the connection,
' command, parameters, reader, adapter and command builder that System.Data.SqlClient and
' System.Data.OleDb in this folder build on, written once for both. The work is done by SQLite
' through Microsoft.Data.Sqlite, in the file that the connection string's Data Source names;
' each namespace turns its own dialect into SQLite's.
Namespace StandIn

    Public MustInherit Class StandInConnection
        Inherits DbConnection
        Private ReadOnly given As String
        Friend ReadOnly Inner As SqliteConnection

        Protected Sub New(connectionString As String)
            given = connectionString
            Dim parts As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            ' Every keyword but Data Source is dropped, and Data Source names a SQLite file, where
            ' for SqlConnection it names a server.
            Inner = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = parts("Data Source")}.ToString)
        End Sub

        ''' <summary>The SQLite statements for one statement of this engine's dialect; "" runs nothing.</summary>
        Friend MustOverride Function Translate(sql As String) As String

        ''' <summary>The error this engine raises where SQLite raised ex.</summary>
        Friend Overridable Function Translate(ex As SqliteException) As Exception
            Return ex
        End Function

        Public Overrides Property ConnectionString As String
            Get
                Return given
            End Get
            Set(value As String)
                ' Setting it always throws, where the real connections accept a new string while
                ' closed.
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides ReadOnly Property Database As String
            Get
                ' Always empty, unlike SqlConnection, which gives the current database's name.
                Return ""
            End Get
        End Property
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Open()
            Inner.Open()
        End Sub
        Public Overrides Sub Close()
            Inner.Close()
        End Sub
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' Transactions are not supported here, where the real connections begin one on the
            ' open connection.
            Throw New NotSupportedException()
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            ' A StandInCommand comes back, not the engine's own OleDbCommand or SqlCommand that
            ' CreateCommand gives on the real connections.
            Return New StandInCommand With {.Connection = Me}
        End Function
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class StandInCommand
        Inherits DbCommand
        Private ReadOnly params As New StandInParameterCollection

        Public Overrides Property CommandText As String = ""
        ''' <summary>
        ''' Kept but never passed on, and 0 by default, unlike SqlCommand and OleDbCommand, whose
        ''' runs stop after 30 seconds by default.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return params
            End Get
        End Property
        Public Shadows ReadOnly Property Parameters As StandInParameterCollection
            Get
                Return params
            End Get
        End Property

        Private ReadOnly Property Engine As StandInConnection
            Get
                Return DbConnection
            End Get
        End Property

        ''' <summary>A SQLite command for this command's text, with this command's parameter values.</summary>
        Private Function ForSqlite() As SqliteCommand
            Dim cmd = Engine.Inner.CreateCommand()
            cmd.CommandText = Engine.Translate(CommandText)
            ' Parameters bind by name here, where OleDbCommand with text binds them by position,
            ' in the order added, whatever their names.
            For Each p As StandInParameter In params
                cmd.Parameters.AddWithValue(p.ParameterName, If(p.Value, DBNull.Value))
            Next
            Return cmd
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using cmd = ForSqlite()
                If cmd.CommandText = "" Then Return 0
                Try
                    Return cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    Throw Engine.Translate(ex)
                End Try
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using cmd = ForSqlite()
                Try
                    Return cmd.ExecuteScalar()
                Catch ex As SqliteException
                    Throw Engine.Translate(ex)
                End Try
            End Using
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Dim cmd = ForSqlite()
            Try
                Return cmd.ExecuteReader(behavior)
            Catch ex As SqliteException
                Throw Engine.Translate(ex)
            End Try
        End Function

        ''' <summary>
        ''' Both do nothing here, where the real commands can cancel a running command and prepare
        ''' one on the server.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub
        Public Overrides Sub Prepare()
        End Sub
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New StandInParameter
        End Function
    End Class

    ''' <summary>
    ''' Keeps what the adapter and the command builder set, SourceVersion included, so that an
    ''' update's WHERE compares the row's original values.
    ''' </summary>
    Public Class StandInParameter
        Inherits DbParameter
        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object
        Public Overrides Sub ResetDbType()
        End Sub
    End Class

    ''' <summary>Parameters bind by name, as the callers name them (@Name).</summary>
    Public Class StandInParameterCollection
        Inherits DbParameterCollection
        Private ReadOnly items As New List(Of StandInParameter)

        Public Function AddWithValue(parameterName As String, value As Object) As StandInParameter
            Dim p As New StandInParameter With {.ParameterName = parameterName, .Value = value}
            items.Add(p)
            Return p
        End Function
        ''' <summary>The type is left to SQLite, which stores the value as it is given.</summary>
        Public Overloads Function Add(parameterName As String, type As [Enum]) As StandInParameter
            Return AddWithValue(parameterName, Nothing)
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return items
            End Get
        End Property
        Public Overloads Overrides Function Add(value As Object) As Integer
            items.Add(value)
            Return items.Count - 1
        End Function
        Public Overrides Sub AddRange(values As Array)
            For Each value In values
                Add(value)
            Next
        End Sub
        Public Overrides Sub Clear()
            items.Clear()
        End Sub
        Public Overloads Overrides Function Contains(value As Object) As Boolean
            Return items.Contains(value)
        End Function
        Public Overloads Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(items, ICollection).CopyTo(array, index)
        End Sub
        Public Overrides Function GetEnumerator() As IEnumerator
            Return items.GetEnumerator()
        End Function
        Public Overloads Overrides Function IndexOf(value As Object) As Integer
            Return items.IndexOf(value)
        End Function
        Public Overloads Overrides Function IndexOf(parameterName As String) As Integer
            Return items.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function
        Public Overrides Sub Insert(index As Integer, value As Object)
            items.Insert(index, value)
        End Sub
        Public Overrides Sub Remove(value As Object)
            items.Remove(value)
        End Sub
        Public Overloads Overrides Sub RemoveAt(index As Integer)
            items.RemoveAt(index)
        End Sub
        Public Overloads Overrides Sub RemoveAt(parameterName As String)
            items.RemoveAt(IndexOf(parameterName))
        End Sub
        Protected Overloads Overrides Function GetParameter(index As Integer) As DbParameter
            Return items(index)
        End Function
        Protected Overloads Overrides Function GetParameter(parameterName As String) As DbParameter
            Return items(IndexOf(parameterName))
        End Function
        Protected Overloads Overrides Sub SetParameter(index As Integer, value As DbParameter)
            items(index) = value
        End Sub
        Protected Overloads Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            items(IndexOf(parameterName)) = value
        End Sub
    End Class

    ''' <summary>
    ''' Not a DbDataReader: it has only Read, GetBytes, Close and Dispose, where the real readers
    ''' offer the full reader interface.
    ''' </summary>
    Public Class StandInDataReader
        Implements IDisposable
        Private ReadOnly reader As DbDataReader

        Friend Sub New(reader As DbDataReader)
            Me.reader = reader
        End Sub
        Public Function Read() As Boolean
            Return reader.Read()
        End Function
        Public Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Sub Close()
            reader.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            reader.Dispose()
        End Sub
    End Class

    ''' <summary>Fill and Update are System.Data's own; SelectCommand is typed for its parameters.</summary>
    Public Class StandInDataAdapter(Of TCommand As StandInCommand)
        Inherits DbDataAdapter
        Public Shadows Property SelectCommand As TCommand
            Get
                Return MyBase.SelectCommand
            End Get
            Set(value As TCommand)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' System.Data's own builder, which reads the key columns from SQLite's schema of the select.
    ''' </summary>
    Public Class StandInCommandBuilder
        Inherits DbCommandBuilder
        Protected Sub New(adapter As DbDataAdapter)
            QuotePrefix = "["
            QuoteSuffix = "]"
            DataAdapter = adapter
        End Sub
        ''' <summary>
        ''' Sets nothing, where SqlCommandBuilder and OleDbCommandBuilder copy each column's
        ''' provider type from the schema onto the parameter.
        ''' </summary>
        Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, row As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub
        Protected Overloads Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function
        Protected Overloads Overrides Function GetParameterName(parameterName As String) As String
            Return "@" & parameterName
        End Function
        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            ' Placeholders are @p followed by the ordinal, as SqlCommandBuilder writes them, where
            ' OleDbCommandBuilder writes a ? for each.
            Return "@p" & parameterOrdinal
        End Function
        ''' <summary>
        ''' Hooks nothing, where the real builders subscribe to the adapter's RowUpdating event.
        ''' </summary>
        Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
        End Sub
    End Class

    ''' <summary>What both dialects write alike and SQLite writes otherwise.</summary>
    Friend Module Dialect
        Friend Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Friend Const UserTables As String = "(SELECT name, 'U' AS type FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%')"

        Friend Function Common(sql As String) As String
            sql = Regex.Replace(sql, "^\s*SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+(.*)$", "SELECT $1$3 LIMIT $2", Options)
            Return Regex.Replace(sql, "^\s*SELECT\s+([^']*?)\s+INTO\s+(\S+)\s+FROM\s+(.*)$", "CREATE TABLE $2 AS SELECT $1 FROM $3", Options)
        End Function

        ''' <summary>Gives a column type SQLite's name for it, in CREATE and ALTER statements only.</summary>
        Friend Function ColumnTypes(sql As String, pattern As String, sqliteType As String) As String
            If Not Regex.IsMatch(sql, "^\s*(CREATE|ALTER)\s", Options) Then Return sql
            Return Regex.Replace(sql, pattern, sqliteType, Options)
        End Function

        ''' <summary>Deletes the first row of table that meets condition.</summary>
        Friend Function DeleteFirst(sql As String, pattern As String) As String
            Return Regex.Replace(sql, pattern, "DELETE FROM $1 WHERE rowid IN (SELECT rowid FROM $1 WHERE $2 LIMIT 1)", Options)
        End Function
    End Module

End Namespace
