' Stand-in for SQL Server's client (System.Data.SqlClient): the members the library calls, over
' SQLite (see StandIn.vb), with the T-SQL that the library writes turned into SQLite's.
Imports StandIn

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Inherits StandInConnection
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Friend Overrides Function Translate(sql As String) As String
            sql = Regex.Replace(sql, "\bdbo\.|\(max\)|\s+WITH\s+VALUES\b", "", Dialect.Options)
            sql = Dialect.ColumnTypes(sql, "\[image\]", "BLOB")
            sql = Regex.Replace(sql, "(?<=\bFROM\s+)(sys\.tables|sysobjects)\b", Dialect.UserTables, Dialect.Options)
            sql = Regex.Replace(sql, "^\s*IF\s+EXISTS\s*(\(.*\))\s*(SELECT\s.*)$", "$2 WHERE EXISTS $1", Dialect.Options)
            sql = Dialect.DeleteFirst(sql, "^\s*DELETE\s+TOP\s*\(1\)\s+FROM\s+(\S+)\s+WHERE\s+(.*)$")
            Return Dialect.Common(sql)
        End Function
    End Class

    Public Class SqlCommand
        Inherits StandInCommand
        Public Sub New()
        End Sub
        Public Sub New(sql As String, connection As SqlConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub
        Public Shadows Function ExecuteReader(behavior As CommandBehavior) As SqlDataReader
            Return New SqlDataReader(ExecuteDbDataReader(behavior))
        End Function
    End Class

    Public Class SqlDataReader
        Inherits StandInDataReader
        Friend Sub New(reader As DbDataReader)
            MyBase.New(reader)
        End Sub
    End Class

    Public Class SqlDataAdapter
        Inherits StandInDataAdapter(Of SqlCommand)
        ''' <summary>
        ''' The only constructor here, where SqlClient's SqlDataAdapter can also be made empty, from
        ''' a command, or from two strings.
        ''' </summary>
        Public Sub New(sql As String, connection As SqlConnection)
            SelectCommand = New SqlCommand(sql, connection)
        End Sub
    End Class

    Public Class SqlCommandBuilder
        Inherits StandInCommandBuilder
        Public Sub New(adapter As SqlDataAdapter)
            MyBase.New(adapter)
        End Sub
    End Class

End Namespace
