Public Module NewDatabase
    ''' <summary>
    ''' Makes a fresh database file at path from the library's Template.sql, through the Access or
    ''' the SQL Server stand-in, and returns the connection string a caller gives the library. For
    ''' Access it opens AccessConnection.connAccess on it, as the library's caller does.
    ''' </summary>
    Public Function Create(path As String, access As Boolean) As String
        IO.File.Delete(path)
        Dim cnString = If(access, "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=", "Data Source=") & path
        Dim cn As DbConnection = If(access, New OleDb.OleDbConnection(cnString), New SqlClient.SqlConnection(cnString))
        cn.Open()
        For Each statement In IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Template.sql")).Split(";"c)
            If statement.Trim() <> "" Then
                Dim cmd = cn.CreateCommand()
                cmd.CommandText = statement
                cmd.ExecuteNonQuery()
            End If
        Next
        If access Then
            If AccessConnection.connAccess IsNot Nothing Then AccessConnection.connAccess.Dispose()
            AccessConnection.connAccess = cn
        Else
            cn.Dispose()
        End If
        Return cnString
    End Function
End Module
