Public Class SQLServer
    ''' <summary>
    ''' Kept from construction and used to open a fresh connection in every method, so no connection
    ''' is shared between calls.
    ''' </summary>
    Private cnString As String

    Public Sub New(ByVal _cnString As String)
        cnString = _cnString
    End Sub

    ''' <summary>
    ''' Fills a DataTable from strSQL, so any number of rows comes back, including none. A fill
    ''' failure is rethrown with strError as its prefix. The connection is closed in Finally before
    ''' the table is returned.
    ''' </summary>
    Public Function GetFromSQLServer(ByVal strSQL As String, ByVal strError As String, Optional polling As Boolean = False) As DataTable
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using dt As New DataTable
                Using da As New SqlClient.SqlDataAdapter(strSQL, cn)
                    Try
                        da.Fill(dt)
                    Catch ex As Exception
                        Throw New ApplicationException(strError + ": " + ex.Message)
                    Finally
                        cn.Close()
                    End Try
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs strSQL for its side effects only, so the affected-row count is discarded.
    ''' </summary>
    Public Sub SetToSQLServer(ByVal strSQL As String, ByVal strError As String)
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("", cn)
                cmd.CommandText = strSQL
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes column 0 of every row returned by strSQL into bw, so several rows are concatenated in
    ''' the output with no separator. Open or read failures anywhere inside are wrapped with
    ''' strError.
    ''' </summary>
    Public Sub GetDiagramSQLServer(ByVal strSQL As String, ByRef bw As IO.BinaryWriter, ByVal strError As String)
        ' adapted from SQLServer sample "Storing and Retrieving Binary Large Objects(BLOBs)

        ' Set the initial data index to 0 and arraySize to 100
        Dim startIndex As Long
        startIndex = 0

        ' Specify the buffer array and the buffer array size
        Dim arraySize As Integer = 100
        ' A 100-element buffer (indices 0 to 99), reused for every chunk and every row.
        Dim outbyte(arraySize - 1) As Byte
        Try
            Using connection As New SqlClient.SqlConnection(cnString)
                connection.Open()
                ' Run the ExecuteReader command in SequentialAccess mode to 
                ' read through the returns bytes using a SQLDataReader. 
                ' Next, use the GetBytes method of the SQLDataReader to read the bytes into the byte array. 
                ' The GetBytes method returns the number of bytes read.
                ' If the number of bytes returned is equal to the byte array size, 
                ' assume that the end of the data has not yet been reached.
                ' All of the returned bytes can be written to the output.  
                ' Increment the data index by the number of bytes returned and 
                ' continue running the loop and reading the bytes into the array.
                ' When the number of bytes returned is less than the array size,
                ' assume that the end of the BLOB data has been reached.
                ' Next, write the last set of bytes to the output.

                Using command As New SqlClient.SqlCommand(strSQL, connection)

                    ' SequentialAccess lets GetBytes read the column in pieces by offset instead
                    ' of loading the whole value first, but offsets must only move forward.
                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.SequentialAccess)

                        While reader.Read()
                            ' The offset restarts for each row because GetBytes offsets are
                            ' relative to the current row's field.
                            startIndex = 0

                            Dim bytesRead = reader.GetBytes(0, startIndex, outbyte, 0, arraySize)
                            ' A full buffer means more may follow. Example: a 250-byte value reads
                            ' 100, 100, then 50, writing 100, 100 and 50 bytes; a 200-byte value
                            ' ends with a read of 0 and a zero-length write.
                            While bytesRead = arraySize
                                bw.Write(outbyte)
                                bw.Flush()
                                startIndex = startIndex + arraySize
                                bytesRead = reader.GetBytes(0, startIndex, outbyte, 0, arraySize)
                            End While
                            ' Only the bytes of the last partial read are written, so stale bytes
                            ' from the previous chunk are not copied.
                            bw.Write(outbyte, 0, CType(bytesRead, Integer))
                            bw.Flush()
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException(strError + ": " + ex.Message)
        End Try
    End Sub

    Public Sub SetDiagramSQLServer(ByVal strSQL As String, ByRef ms As IO.MemoryStream, ByVal strError As String)
        ' adapted from SQLServer sample "Storing and Retrieving Binary Large Objects(BLOBs)

        ' Specify the buffer array
        Dim blob() As Byte

        Dim br As New IO.BinaryReader(ms)
        ' Rewinds first, because the caller may leave the position at the end after writing, and
        ' ReadBytes would then return nothing.
        ms.Seek(0, IO.SeekOrigin.Begin)
        ' Reads the full length as one array, so the content must fit within Integer range.
        blob = br.ReadBytes(CType(ms.Length, Integer))

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(strSQL, cn)
                ' SqlDbType.Image sends the array as a binary large value regardless of its
                ' length.
                cmd.Parameters.Add("@diagram", SqlDbType.Image).Value = blob
                Try
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End Using
    End Sub

    Public Sub ExecuteWithPropertiesSQLServer(ByVal strSQL As String, ByVal localProps As Dictionary(Of String, Object), ByVal strError As String)
        ' handles up to 6 part document and component numbers

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(strSQL, cn)
                For Each propName As String In localProps.Keys
                    cmd.Parameters.AddWithValue("@" + propName, localProps.Item(propName))
                Next
                ' Example: "12.3.4" gives @Number1="12", @Number2="3", @Number3="4", and the next
                ' loop sets @Number4 to @Number6 to DBNull.
                Dim num As String() = localProps.Item("Number").ToString().Split(New Char() {"."c})
                For i As Integer = 0 To num.Length - 1
                    cmd.Parameters.AddWithValue("@Number" + CStr(i + 1), num(i))
                Next
                ' Pads the unused parts with DBNull so the SQL can always name all six parameters.
                ' With seven or more parts this loop does not run and extra @Number7 and later
                ' parameters are added instead.
                For i As Integer = num.Length To 5
                    cmd.Parameters.AddWithValue("@Number" + CStr(i + 1), System.DBNull.Value)
                Next
                Try
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the largest ID in the named table. On an empty table MAX returns NULL, CInt of
    ''' DBNull throws, and the caller receives the strError-prefixed exception.
    ''' </summary>
    Public Function GetIDNumberSQLServer(ByVal dataTableName As String, ByVal strError As String) As Integer
        Dim ID As Integer

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("", cn)
                ' The table name is placed inside square brackets because a table name cannot be
                ' passed as a parameter.
                cmd.CommandText = String.Format("SELECT MAX(ID) FROM [{0}]", dataTableName)
                Try
                    ID = CInt(cmd.ExecuteScalar)
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cn.Close()
                End Try

                Return ID
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs sqlSelect as an existence count and runs sqlUpdate only when that count is 0. It
    ''' returns the rows affected by the insert, or 1 when a record already exists, so a caller sees
    ''' the same value whether the link is new or existing.
    ''' </summary>
    Public Function CreateLinkSQLServer(ByVal sqlSelect As String, ByVal sqlUpdate As String) As Integer
        Dim ret_val As Integer

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("", cn)
                cmd.CommandText = sqlSelect 'check for existing record
                Try
                    ' The scalar is compared to 0 late-bound, so sqlSelect must return a number in
                    ' its first column.
                    If cmd.ExecuteScalar = 0 Then
                        cmd.CommandText = sqlUpdate
                        Try
                            ret_val = cmd.ExecuteNonQuery
                        Catch ex As Exception
                            ' An insert failure is wrapped here and then wrapped again by the
                            ' outer handler, so its message carries the prefix twice.
                            Throw New ApplicationException("Failed to Create Link record: " + ex.Message)
                        End Try
                    Else ' already exists
                        ret_val = 1
                    End If
                Catch ex As Exception
                    Throw New ApplicationException("Failed to Create Link record: " + ex.Message)
                Finally
                    cmd.Dispose()
                    cn.Close()
                End Try

                Return ret_val
            End Using
        End Using
    End Function

    Public Sub DeleteLinkRecordSQLServer(ByVal strSQL As String, ByVal strError As String,
                                         Optional ByVal ParentID As Integer = -1, Optional ByVal ChildID As Integer = -1)

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using command As New SqlClient.SqlCommand("", cn)
                command.CommandText = strSQL
                command.Parameters.Add("@ParentID", SqlDbType.Int)
                command.Parameters.Add("@ChildID", SqlDbType.Int)
                command.Parameters.Item("@ParentID").Value = ParentID
                command.Parameters.Item("@ChildID").Value = ChildID
                Try
                    command.ExecuteNonQuery()
                    command.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes the pending row changes in dt back to the database. SqlCommandBuilder derives the
    ''' insert, update and delete commands from strSQL, so strSQL must select from a single table
    ''' that includes a key column.
    ''' </summary>
    Public Sub UpdateSQLServer(ByVal strSQL As String, ByVal strError As String, ByVal dt As DataTable)
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter(strSQL, cn)
                Using cb As New SqlClient.SqlCommandBuilder(da)
                    ' Replaces the adapter's select command with a new one of the same text on the
                    ' same connection.
                    da.SelectCommand = New SqlClient.SqlCommand(strSQL, cn)
                    da.UpdateCommand = cb.GetUpdateCommand
                    da.InsertCommand = cb.GetInsertCommand
                    da.DeleteCommand = cb.GetDeleteCommand
                    Try
                        da.Update(dt)
                        ' Shows a modal message box on success, so this method needs a UI thread.
                        MsgBox("Update Complete", MsgBoxStyle.OkOnly, "Update Database")
                    Catch ex As Exception
                        ' Unlike the other methods, the message is prefixed with the SQL text
                        ' instead of strError.
                        Throw New ApplicationException(strSQL + ": " + ex.Message)
                    Finally
                        cn.Close()
                    End Try
                End Using
            End Using
        End Using
    End Sub

    Public Sub UpdateNumberSQLServer(ByVal strSQL As String, ByVal strError As String, ByRef num() As String)
        ' handles up to 6 part document and component numbers

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("", cn)
                cmd.CommandText = strSQL

                For i As Integer = 0 To num.Length - 1
                    cmd.Parameters.AddWithValue("@Number" + CStr(i + 1), num(i))
                Next
                For i As Integer = num.Length To 5
                    cmd.Parameters.AddWithValue("@Number" + CStr(i + 1), System.DBNull.Value)
                Next

                Try
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End Using
    End Sub

    Public Function TableExistsSQLServer(ByVal tableName As String, ByVal strError As String) As Boolean
        ' The SELECT runs only when the table exists, so a missing table produces no result set
        ' and an empty DataTable.
        Const strSQL As String = "IF EXISTS (SELECT name FROM sys.tables WHERE name=@tableName) SELECT 'YES'"
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter(strSQL, cn)
                ' A Nothing name is sent as an empty string, which matches no table.
                da.SelectCommand.Parameters.AddWithValue("@tableName", If(tableName, String.Empty))
                Using dt As New DataTable
                    Try
                        da.Fill(dt)
                    Catch ex As Exception
                        Throw New ApplicationException(ex.Message)
                    Finally
                        da.Dispose()
                        cn.Close()
                    End Try

                    ' Exactly one row ('YES') when the table exists, so any row means True.
                    Return dt.Rows.Count > 0
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns True when the scalar result equals 0; a nonzero result gives False. It is typically
    ''' used with a count query to test that nothing matches.
    ''' </summary>
    Public Function ExecuteScalarSQLServer(ByVal strSQL As String, ByVal strError As String, Optional polling As Boolean = False) As Boolean
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(strSQL, cn)
                Try
                    Return (cmd.ExecuteScalar = 0)
                Catch ex As Exception
                    Throw New ApplicationException(strError + ": " + ex.Message)
                Finally
                    cmd.Dispose()
                    cn.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the scalar result converted with CInt; a NULL or non-numeric result fails the
    ''' conversion and is wrapped with strError.
    ''' </summary>
    Public Function ScalarSQLServer(strSQL, strError) As Integer
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(strSQL, cn)
                Try
                    Return CInt(cmd.ExecuteScalar)
                Catch ex As Exception
                    Throw New ApplicationException(strError & ": " & ex.Message)
                Finally
                    cmd.Dispose()
                    cn.Close()
                End Try
            End Using
        End Using
    End Function

    Public Function GetBaselineTablesSQLServer() As DataTable
        ' LIKE 'Baseline%' matches every user table whose name starts with Baseline.
        Dim strSQL As String = "SELECT name AS TABLE_NAME FROM sys.tables WHERE name LIKE 'Baseline%'"
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter(strSQL, cn)
                Using dt As New DataTable
                    Try
                        da.Fill(dt)
                    Catch ex As Exception
                        Throw New ApplicationException("Failed to get list of baselines: " + ex.Message)
                    Finally
                        da.Dispose()
                        cn.Close()
                    End Try

                    Return dt
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads the counter in the column named tablename from sysTableVersions, writes it back plus
    ''' one and returns the new value. Example: a stored 4 becomes 5 and 5 is returned.
    ''' </summary>
    Public Function UpdateClassVersion(ByVal tablename As String) As Integer
        Dim strSQL As String = String.Format("SELECT [{0}] FROM sysTableVersions", tablename)
        Dim ret_val As Integer
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand(strSQL, cn)
                ret_val = CInt(cmd.ExecuteScalar)
                ' The UPDATE has no WHERE clause, so it sets the column in every row;
                ' CreateVersionTable inserts a single row.
                strSQL = String.Format("UPDATE sysTableVersions SET [{0}]={1}", tablename, ret_val + 1)
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Return ret_val + 1
    End Function

    ''' <summary>
    ''' Adds a sysLogin row for login with an empty DiagramPath, but only when no row with that
    ''' login exists, so repeated calls do not create duplicates.
    ''' </summary>
    Public Sub AddUserName(ByVal login As String)
        Dim strSQL As String = "SELECT * FROM syslogin WHERE Login=@Login"
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter(strSQL, cn)
                da.SelectCommand.Parameters.AddWithValue("@Login", If(login, String.Empty))
                Using dt As New DataTable
                    Try
                        da.Fill(dt)
                        ' The adapter is disposed before the insert, but the connection stays open
                        ' for the command below.
                        da.Dispose()

                        If dt.Rows.Count = 0 Then
                            strSQL = "INSERT INTO sysLogin (Login, DiagramPath) VALUES (@Login, '')"
                            Using cmd As New SqlClient.SqlCommand(strSQL, cn)
                                cmd.Parameters.AddWithValue("@Login", If(login, String.Empty))
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Catch ex As Exception
                        Throw New ApplicationException("Failed to update user data: " + ex.Message)
                    Finally
                        cn.Close()
                    End Try
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Adds the Polling and PollingInterval columns to SysPreferences and sets them to '0' and '15'
    ''' in every row. The errors from these statements are not wrapped, so a second run fails on the
    ''' ALTER because the column already exists.
    ''' </summary>
    Public Function AddPollingFieldSQLServer() As Boolean
        ' modify CA database to accomodate refresh polling
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("", cn)
                'add two fields to sysPreferences: Polling (True/False) and PollingInterval (an integer in minutes)
                cmd.CommandText = String.Format("ALTER TABLE SysPreferences ADD  Polling varchar(5)")
                cmd.ExecuteNonQuery()

                cmd.CommandText = String.Format("ALTER TABLE SysPreferences ADD  PollingInterval varchar(10)")
                cmd.ExecuteNonQuery()

                cmd.CommandText = "UPDATE sysPreferences SET Polling='0'"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "UPDATE sysPreferences SET PollingInterval='15'"
                cmd.ExecuteNonQuery()

                cmd.Dispose()
                cn.Close()

                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' For each user table that has a Diagram_FFBD column, adds FFBDLock_hide and
    ''' InterfaceLock_hide int columns. Any failure stops the loop and is wrapped as an upgrade
    ''' failure. Tables altered before the failure keep their new columns.
    ''' </summary>
    Public Function AddLockColumns() As Boolean

        Dim tableName As String
        Dim SQL As String
        Dim cnUpgrade As New SqlClient.SqlConnection(cnString)
        Try
            cnUpgrade.Open()
            Using dtUpgrade As New DataTable
                Try
                    Using daUpgrade As New SqlClient.SqlDataAdapter("SELECT name FROM sysobjects WHERE type = 'U'", cnUpgrade)
                        daUpgrade.Fill(dtUpgrade)
                        daUpgrade.Dispose()
                    End Using

                    For nCount As Integer = 0 To dtUpgrade.Rows.Count - 1
                        tableName = CStr(dtUpgrade.Rows(nCount).Item(0))
                        ' TOP 1 is enough here, because only the column schema of the filled table
                        ' is read, not its data.
                        SQL = "SELECT TOP 1 * from [" & tableName & "]"

                        Using dtFields As New DataTable
                            Using da As New SqlClient.SqlDataAdapter(SQL, cnUpgrade)
                                da.Fill(dtFields)
                                da.Dispose()
                            End Using
                            For i As Integer = 0 To dtFields.Columns.Count - 1
                                If dtFields.Columns(i).ColumnName = "Diagram_FFBD" Then
                                    ' DEFAULT 0 WITH VALUES also writes 0 into every existing row,
                                    ' so no existing row is left with NULL in the new columns.
                                    Dim cmdUpgrade As New SqlClient.SqlCommand("ALTER TABLE [" & tableName & "] ADD FFBDLock_hide int DEFAULT 0 WITH VALUES", cnUpgrade)
                                    cmdUpgrade.ExecuteNonQuery()
                                    cmdUpgrade.CommandText = String.Format("ALTER TABLE [{0}] ADD InterfaceLock_hide int DEFAULT 0 WITH VALUES", tableName)
                                    cmdUpgrade.ExecuteNonQuery()
                                    cmdUpgrade.Dispose()
                                    ' Stops scanning columns once the marker column is found, so
                                    ' each table is altered at most once per run.
                                    Exit For
                                End If
                            Next
                        End Using
                    Next
                    Return True
                Catch ex As Exception
                    Throw New ApplicationException("Failed to Upgrade the CA Database: " + ex.Message)
                Finally
                    cnUpgrade.Close()
                End Try
            End Using
        Finally
            ' Releases the connection created outside any Using block, even when opening it fails.
            If Not cnUpgrade Is Nothing Then cnUpgrade.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates sysTableVersions with one int column for each name returned by
    ''' TableSchema.categories(False), and inserts one row of zeros. UpdateClassVersion later
    ''' increments these counters.
    ''' </summary>
    Public Function CreateVersionTable() As Boolean
        Dim columns As List(Of String)
        Dim fields As String = ""
        Dim TableSchema = New SchemaData(cnString)
        Dim strValues As String = ""
        Dim definitions As String = ""
        columns = TableSchema.categories(False)
        For Each column As String In columns
            ' Example: names A and B give "[A] int , [B] int , ", "[A], [B], " and "0, 0, ".
            definitions = definitions & "[" & column & "] int , "
            fields = fields & "[" & column & "]" & ", "
            strValues += "0, "
        Next

        ' Removes the trailing comma and space from each list. With an empty name list, Length - 2
        ' is negative and Left throws before any SQL runs.
        definitions = Left(definitions, definitions.Length - 2)
        fields = Left(fields, fields.Length - 2)
        strValues = Left(strValues, strValues.Length - 2)

        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("CREATE TABLE sysTableVersions (" & definitions & ")", cn)
                Try
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = String.Format("Insert INTO sysTableVersions ({0}) VALUES ({1})", fields, strValues)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw ex
                End Try


            End Using
        End Using
        CreateVersionTable = True
    End Function

    ''' <summary>
    ''' Creates the sysLogin table that AddUserName writes to, but only when no user table named
    ''' sysLogin exists. It returns True in both cases, and failures are wrapped as upgrade
    ''' failures.
    ''' </summary>
    Public Function CreateLoginTable() As Boolean
        Dim tableExists As Boolean = False
        Using cn As New SqlClient.SqlConnection(cnString)
            cn.Open()

            Try
                Using dt As New DataTable
                    Using da As New SqlClient.SqlDataAdapter("SELECT name FROM sysobjects WHERE type = 'U'", cn)
                        da.Fill(dt)
                        da.Dispose()
                    End Using
                    For nCount As Integer = 0 To dt.Rows.Count - 1
                        ' The name comparison is late-bound, with the row value compared against
                        ' "sysLogin" as text.
                        If dt.Rows(nCount).Item(0) = "sysLogin" Then
                            tableExists = True
                            Exit For
                        End If
                    Next
                End Using

                If Not tableExists Then
                    ' Create login table
                    Using cmd As New SqlClient.SqlCommand("CREATE TABLE sysLogin (Login nvarchar(20), DiagramPath nvarchar(200))", cn)
                        Try
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw ex
                        End Try
                    End Using
                End If

                Return True
            Catch ex As Exception
                Throw New ApplicationException("Failed to Upgrade the CA Database: " + ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Function

End Class
