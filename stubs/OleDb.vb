' Stand-in for the Access database engine's OLE DB client (System.Data.OleDb), whose package works
' on Windows only: the members the library calls, over SQLite (see StandIn.vb), with the Jet SQL
' that the library writes turned into SQLite's, the engine's schema tables, and its text for a
' missing table.
Imports StandIn

Namespace System.Data.OleDb

    ''' <summary>
    ''' Only two members, numbered 0 and 1 here, unlike System.Data.OleDb's OleDbType, which has
    ''' many more members that carry OLE DB type codes.
    ''' </summary>
    Public Enum OleDbType
        [Integer]
        VarBinary
    End Enum

    Public NotInheritable Class OleDbSchemaGuid
        ''' <summary>
        ''' A new random GUID on each run, unlike OleDb's fixed schema GUIDs, so only these fields
        ''' themselves are recognised.
        ''' </summary>
        Public Shared ReadOnly Tables As Guid = Guid.NewGuid()
        Public Shared ReadOnly Primary_Keys As Guid = Guid.NewGuid()
    End Class

    Public Class OleDbConnection
        Inherits StandInConnection
        ''' <summary>Tables made by CREATE TABLE without columns, per file, until their first columns come.</summary>
        Private Shared ReadOnly pending As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Overrides Function Translate(sql As String) As String
            sql = Dialect.ColumnTypes(sql, "\bCOUNTER\b", "INTEGER")
            sql = Dialect.ColumnTypes(sql, "\bOLEOBJECT\b", "BLOB")
            sql = Dialect.ColumnTypes(sql, "\bMEMO\b", "TEXT")
            sql = Regex.Replace(sql, "^\s*CREATE\s+INDEX\s+(.*?)\s+WITH\s+PRIMARY\s*$", "CREATE UNIQUE INDEX $1", Dialect.Options)
            sql = Regex.Replace(sql, "^\s*DROP\s+INDEX\s+(\S+)\s+ON\s+\S+\s*$", "DROP INDEX $1", Dialect.Options)
            ' SQLite keeps any value in any column: a column's type has nothing to change.
            sql = Regex.Replace(sql, "^\s*ALTER\s+TABLE\s+\S+\s+ALTER\s+COLUMN\s.*$", "", Dialect.Options)
            sql = Dialect.DeleteFirst(sql, "^\s*DELETE\s+FROM\s+\(\s*SELECT\s+TOP\s+1\s+\*\s+FROM\s+(\S+)\s+WHERE\s+(.*)\)\s*$")
            Dim create = Regex.Match(sql, "^\s*CREATE\s+TABLE\s+(\S+)\s*$", Dialect.Options)
            If create.Success Then
                pending.Add(DataSource & "|" & create.Groups(1).Value.Trim("["c, "]"c))
                Return ""
            End If
            Dim add = Regex.Match(sql, "^\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+COLUMN\s+(.*)$", Dialect.Options)
            If add.Success Then
                Dim table = add.Groups(1).Value
                If pending.Remove(DataSource & "|" & table.Trim("["c, "]"c)) Then Return String.Format("CREATE TABLE {0} ({1})", table, add.Groups(2).Value)
                Return String.Join("; ", Regex.Split(add.Groups(2).Value, ",(?![^(]*\))").Select(Function(column) String.Format("ALTER TABLE {0} ADD COLUMN {1}", table, column)))
            End If
            Return Dialect.Common(sql)
        End Function

        Friend Overrides Function Translate(ex As SqliteException) As Exception
            Dim missing = Regex.Match(ex.Message, "no such table: (\w+)")
            If Not missing.Success Then Return ex
            Return New Exception(String.Format("The Microsoft Access database engine cannot find the input table or query '{0}'. Make sure it exists and that its name is spelled correctly.", missing.Groups(1).Value))
        End Function

        ''' <summary>Runs sql on SQLite as it stands, with @table bound to table.</summary>
        Private Function Query(sql As String, table As String) As DataTable
            Using cmd = Inner.CreateCommand()
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@table", If(table, CObj(DBNull.Value)))
                Dim dt As New DataTable
                Using reader = cmd.ExecuteReader()
                    dt.Load(reader)
                End Using
                Return dt
            End Using
        End Function

        Public Overrides Function GetSchema(collectionName As String) As DataTable
            Return GetSchema(collectionName, New String(3) {})
        End Function

        ''' <summary>The "tables" collection: TABLE_NAME in column 2, TABLE_TYPE compared without case.</summary>
        Public Overrides Function GetSchema(collectionName As String, restrictionValues() As String) As DataTable
            ' Any collection but "tables" throws here, unlike OleDbConnection, which also serves
            ' collections such as Columns and Indexes.
            If Not collectionName.Equals("tables", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(collectionName)
            ' Only user tables come back, each typed TABLE, where the Access provider also lists
            ' its system tables under other types.
            Dim tables = Query("SELECT NULL AS TABLE_CATALOG, NULL AS TABLE_SCHEMA, name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM " & Dialect.UserTables & " WHERE name = IFNULL(@table, name)", restrictionValues.ElementAtOrDefault(2))
            Dim type = restrictionValues.ElementAtOrDefault(3)
            If type IsNot Nothing AndAlso Not type.Equals("TABLE", StringComparison.OrdinalIgnoreCase) Then tables.Rows.Clear()
            Return tables
        End Function

        ''' <summary>Tables as GetSchema gives them; Primary_Keys: the indexes made WITH PRIMARY, PK_NAME in column 7.</summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions() As Object) As DataTable
            Dim values = restrictions.Select(Function(value) CStr(value)).ToArray()
            If schema = OleDbSchemaGuid.Tables Then Return GetSchema("tables", values)
            ' Any GUID but Tables gets this primary-key query, where OleDbConnection answers each
            ' schema GUID with its own rowset.
            Return Query("SELECT NULL AS TABLE_CATALOG, NULL AS TABLE_SCHEMA, @table AS TABLE_NAME, i.name AS COLUMN_NAME, NULL AS COLUMN_GUID, NULL AS COLUMN_PROPID, i.seqno + 1 AS ORDINAL, l.name AS PK_NAME " &
                         "FROM pragma_index_list(@table) AS l JOIN pragma_index_info(l.name) AS i WHERE l.origin = 'c' AND l.[unique] = 1", values(2))
        End Function
    End Class

    Public Class OleDbCommand
        Inherits StandInCommand
        Public Sub New()
        End Sub
        Public Sub New(sql As String, connection As OleDbConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub
        Public Shadows Function ExecuteReader(behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(ExecuteDbDataReader(behavior))
        End Function
    End Class

    Public Class OleDbDataReader
        Inherits StandInDataReader
        Friend Sub New(reader As DbDataReader)
            MyBase.New(reader)
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits StandInDataAdapter(Of OleDbCommand)
        Public Sub New()
        End Sub
        Public Sub New(sql As String, connection As OleDbConnection)
            SelectCommand = New OleDbCommand(sql, connection)
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Inherits StandInCommandBuilder
        Public Sub New(adapter As OleDbDataAdapter)
            MyBase.New(adapter)
        End Sub
    End Class

End Namespace
