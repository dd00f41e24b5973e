' Reads and rewrites the rows of a sysCombo table against either an OLE DB (Access-style) or a SQL
' Server database, where each row is one drop-down list keyed by ID and every column after the
' first holds one entry. The constructor picks the provider once from the connection string, and
' each method then opens its own connection with that choice. GetListOfNames returns every
' non-null ID, GetDropDownItems reads the entries of one row, and UpdateItems writes a new entry
' list back, adding ItemN columns when the list outgrows the table. Database failures are rethrown
' as ApplicationException with the provider message appended.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class DropDownData
    Dim cnString As String
    ''' <summary>
    ''' Exactly one of these two flags is set by the constructor, and every method branches on them.
    ''' </summary>
    Dim DBAccess As Boolean = False
    Dim DBSQLServer As Boolean = False

    Public Sub New(ByVal _cnString As String)

        cnString = _cnString
        ' The match is case-sensitive, so only a string containing "Provider" is sent to OLE DB.
        ' Anything else goes to SqlClient. A Nothing connection string throws here.
        If cnString.Contains("Provider") Then
            DBAccess = True
        Else
            DBSQLServer = True
        End If

    End Sub

    Public Function GetListOfNames() As List(Of String)

        Dim lst As New List(Of String)
        Dim tbl As New DataTable("ComboList")

        Dim sql = String.Format("SELECT ID FROM [sysCombo]")
        If DBAccess Then
            Using cn As New OleDbConnection(cnString)
                cn.Open()
                Dim adapter As New OleDbDataAdapter(sql, cn)

                Try
                    adapter.Fill(tbl)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get combo list: " + ex.Message)
                Finally
                    adapter.Dispose()
                    cn.Close()
                End Try
            End Using
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim adapter As New SqlDataAdapter(sql, cn)

                Try
                    adapter.Fill(tbl)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get combo list: " + ex.Message)
                Finally
                    adapter.Dispose()
                    cn.Close()
                End Try
            End Using
        End If

        ' Rows whose ID is null are skipped. Each value is added as an Object and converted
        ' implicitly to String.
        If tbl.Rows.Count > 0 Then
            For i As Integer = 0 To tbl.Rows.Count - 1
                If Not tbl.Rows(i)("ID") Is DBNull.Value Then
                    lst.Add(tbl.Rows(i)("ID"))
                End If
            Next
        End If

        Return lst

    End Function

    Public Function GetDropDownItems(ByVal comboList As String) As List(Of String)

        Dim lst As New List(Of String)
        Dim tbl As New DataTable("ComboList")

        Dim sql = "SELECT * FROM [sysCombo] WHERE ID=@ID"
        If DBAccess Then
            Using cn As New OleDbConnection(cnString)
                cn.Open()
                Dim adapter As New OleDbDataAdapter(sql, cn)
                ' If(comboList, "") turns Nothing into an empty string, so a missing name matches
                ' an ID of "" instead of raising an error.
                adapter.SelectCommand.Parameters.AddWithValue("@ID", If(comboList, ""))

                Try
                    adapter.Fill(tbl)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get combo list: " + ex.Message)
                Finally
                    adapter.Dispose()
                    cn.Close()
                End Try
            End Using
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim adapter As New SqlDataAdapter(sql, cn)
                adapter.SelectCommand.Parameters.AddWithValue("@ID", If(comboList, ""))

                Try
                    adapter.Fill(tbl)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get combo list: " + ex.Message)
                Finally
                    adapter.Dispose()
                    cn.Close()
                End Try
            End Using
        End If

        ' Only the first matching row is read, and column 0 is skipped. Null cells are dropped, so
        ' positions collapse: a row (ID, "Red", null, "Blue") yields ["Red", "Blue"].
        If tbl.Columns.Count > 1 AndAlso tbl.Rows.Count > 0 Then
            For i As Integer = 1 To tbl.Columns.Count - 1
                If Not tbl.Rows(0)(i) Is DBNull.Value Then
                    lst.Add(tbl.Rows(0)(i))
                End If
            Next
        End If

        Return lst

    End Function

    Public Sub UpdateItems(ByVal ID As String, ByVal items As List(Of String))

        Dim tbl As New DataTable("ComboList")
        Dim sql = "SELECT * FROM [sysCombo] WHERE ID=@ID"
        Dim cmdText = ""
        If DBAccess Then
            Using cn As New OleDbConnection(cnString)
                cn.Open()
                Dim adapter As New OleDbDataAdapter(sql, cn)
                adapter.SelectCommand.Parameters.AddWithValue("@ID", If(ID, ""))
                Dim cmd As New OleDbCommand
                ' i is the 1-based item number, matching the column names Item1, Item2 and so on.
                ' After the loop it equals items.Count + 1.
                Dim i As Integer = 1
                Try
                    adapter.Fill(tbl)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get combo list: " + ex.Message)
                Finally
                    adapter.Dispose()
                End Try

                ' This counts the columns after the first one. The SQL below assumes they are
                ' named Item1 through ItemN in order.
                Dim colCount As Integer = tbl.Columns.Count - 1
                cmd.Connection = cn
                cmdText = "UPDATE [sysCombo] SET "
                For Each item As String In items
                    cmdText += "Item" & i & "=@Item" & i & ", "
                    cmd.Parameters.AddWithValue("@Item" & i, item)
                    i += 1
                Next

                ' Columns beyond the new list are set to null, so a shorter list clears the old
                ' entries. For example, 3 items against Item1..Item5 leaves i = 4, and Item4 and
                ' Item5 are nulled.
                For j = i To colCount
                    cmdText += "Item" & j & "=@Item" & j & ", "
                    cmd.Parameters.AddWithValue("@Item" & j, DBNull.Value)
                Next
                ' This strips the trailing ", " left by the last assignment.
                cmdText = cmdText.Substring(0, cmdText.Length - 2)
                cmdText += " WHERE ID=@ID"
                ' OLE DB binds parameters by position, not by name, so @ID must be added last to
                ' match its place at the end of the text.
                cmd.Parameters.AddWithValue("@ID", If(ID, ""))
                ' One column is added for each item beyond the columns. For example, 7 items
                ' against Item1..Item5 gives i = 8, so Item6 and Item7 are added. The ALTER must
                ' run before the UPDATE, which already refers to them.
                For c = colCount + 1 To i - 1

                    ' add an extra column to the table to accommodate the extra item

                    cmd.CommandText = String.Format("ALTER TABLE sysCombo ADD COLUMN Item{0} TEXT(255)", c)
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Throw New ApplicationException("Failed to add extra column to combo list: " + ex.Message)
                    End Try

                Next

                ' The same command object and connection are reused, so the ALTER statements above
                ' have already run on this connection before the UPDATE.
                cmd.CommandText = cmdText
                Try
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to update combo list: " + ex.Message)
                Finally
                    ' The connection is closed even when the UPDATE fails. The enclosing Using
                    ' then disposes it.
                    cn.Close()
                End Try

            End Using
        Else
            ' Every connection string not marked for OLE DB lands here. The steps mirror the OLE
            ' DB branch, and only the ALTER syntax differs.
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim adapter As New SqlDataAdapter(sql, cn)
                adapter.SelectCommand.Parameters.AddWithValue("@ID", If(ID, ""))
                Dim cmd As New SqlCommand
                Dim i As Integer = 1
                Try
                    adapter.Fill(tbl)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get combo list: " + ex.Message)
                Finally
                    adapter.Dispose()
                End Try

                Dim colCount As Integer = tbl.Columns.Count - 1
                cmd.Connection = cn
                cmdText = "UPDATE [sysCombo] SET "
                For Each item As String In items
                    cmdText += "Item" & i & "=@Item" & i & ", "
                    cmd.Parameters.AddWithValue("@Item" & i, item)
                    i += 1
                Next

                For j = i To colCount
                    cmdText += "Item" & j & "=@Item" & j & ", "
                    cmd.Parameters.AddWithValue("@Item" & j, DBNull.Value)
                Next
                cmdText = cmdText.Substring(0, cmdText.Length - 2)
                cmdText += " WHERE ID=@ID"
                ' SqlClient binds parameters by name, so the order here does not affect matching.
                cmd.Parameters.AddWithValue("@ID", If(ID, ""))
                ' As in the OLE DB branch, one VARCHAR(255) column is added for each item past the
                ' existing columns, before the UPDATE that refers to it.
                For c = colCount + 1 To i - 1

                    ' add an extra column to the table to accommodate the extra item

                    cmd.CommandText = String.Format("ALTER TABLE sysCombo ADD Item{0} VARCHAR(255)", c)
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Throw New ApplicationException("Failed to add extra column to combo list: " + ex.Message)
                    End Try

                Next

                cmd.CommandText = cmdText
                Try
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to update combo list: " + ex.Message)
                Finally
                    cn.Close()
                End Try

            End Using
        End If

    End Sub

End Class
