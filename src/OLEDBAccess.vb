' Wraps an OLE DB connection to an Access database with helpers that run caller-supplied SQL, move
' binary diagram data in and out, and upgrade the database layout between template versions. Every
' helper works through the public conn field, which the caller assigns; the constructor does not
' create it. Most helpers rethrow failures as ApplicationException with the caller's error text, a
' colon and the provider's message. The upgrade routines add tables and columns, renumber IDs from
' the sysUID counter through temporary negative values, and record the new version in
' sysPreferences.
Imports System.Data.OleDb
Imports System.IO

Public Class OLEDBAccess
#Region "Properties"
  Private cnString As String
#End Region

#Region "Declaration of connections "
  ''' <summary>
  ''' Shared by every method and assigned from outside. Commands need it open, while
  ''' DataAdapter.Fill opens and closes it by itself when it is closed.
  ''' </summary>
  Public conn As OleDbConnection
#End Region
  Public Sub New(ByVal _cnString As String)
    Me.cnString = _cnString
  End Sub
  ''' <summary>
  ''' Fills a fresh DataTable from the query. On any failure the caller gets strError followed by ":
  ''' " and the provider message instead of the original exception type.
  ''' </summary>
  Public Function GetFromAccess(
  ByVal strSQL As String, ByVal strError As String) As DataTable
    Dim da As OleDbDataAdapter
    da = New OleDbDataAdapter(strSQL, conn)
    Dim dt As New DataTable
    Try
      da.Fill(dt)
      da.Dispose()
      Return dt
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Runs an action query. The affected-row count is discarded, so a statement matching no rows
  ''' still counts as success.
  ''' </summary>
  Public Sub SetToAccess(
    ByVal strSQL As String, ByVal strError As String)
    Dim cmd As OleDbCommand
    cmd = New OleDbCommand("", conn)
    cmd.CommandText = strSQL
    Try
      cmd.ExecuteNonQuery()
      cmd.Dispose()
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Retrieves the element's diagram data from the access database and saves the binary
  ''' file to specified location
  ''' </summary>
  ''' <param name="strSQL">The SQL Statement to Execute to Retrieving the data.</param>
  ''' <param name="bw">Binary Writer Used to write the binary data to disk</param>
  ''' <param name="strError">The error message to display on error.</param>
  Public Sub GetDiagramAccess(
  ByVal strSQL As String, ByRef bw As BinaryWriter, ByVal strError As String)

    ' Each row's first column is copied in 100-byte pieces, so the whole value never has to sit in
    ' one buffer.
    Dim startIndex As Long = 0
    Dim ChunkSize As Integer = 100
    Dim retVal As Long
    Dim outBuff(ChunkSize - 1) As Byte

    Try
      Using cmd As OleDbCommand = New OleDbCommand(strSQL, conn)
        ' SequentialAccess streams the column instead of loading the whole row, which is why the
        ' offsets must only move forward.
        Using reader As OleDbDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
          While reader.Read()
            ' Restart at offset 0 so each row's value is written in full after the previous row's.
            ' All rows end up concatenated in the one writer.
            startIndex = 0
            retVal = reader.GetBytes(0, startIndex, outBuff, 0, ChunkSize)
            ' A full chunk means more data may follow. For a 250-byte value the reads return 100,
            ' 100 and then 50, so two whole buffers are written here.
            Do While retVal = ChunkSize
              bw.Write(outBuff)
              bw.Flush()
              startIndex += ChunkSize
              retVal = reader.GetBytes(0, startIndex, outBuff, 0, ChunkSize)
            Loop
            ' Writes only the valid part of the last read: the 50 bytes in the example above, or
            ' nothing when the length is an exact multiple of 100.
            bw.Write(outBuff, 0, CInt(retVal))
            bw.Flush()
          End While
        End Using
      End Using

    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try

  End Sub
  ''' <summary>Loads the selected diagram binary file to the access database's diagram table</summary>
  ''' <param name="strSQL">SQL statement to update the database record.</param>
  ''' <param name="ms">Memory stream used to hold binary file.</param>
  ''' <param name="strError">Error message on failure.</param>
  Public Sub SetDiagramAccess(
   ByVal strSQL As String, ByRef ms As MemoryStream, ByVal strError As String)
    Dim br As BinaryReader = New BinaryReader(ms)
    ' Rewinds so the entire stream is sent no matter where the caller left its position.
    ms.Seek(0, SeekOrigin.Begin)
    Dim diagramdata() As Byte
    diagramdata = br.ReadBytes(ms.Length)
    Dim cmd As OleDbCommand
    cmd = New OleDbCommand(strSQL, conn)
    ' OLE DB binds parameters by position, not by name. The byte array therefore fills the first
    ' placeholder in strSQL.
    cmd.Parameters.Add("@diagram", OleDbType.VarBinary).Value = diagramdata
    Try
      cmd.ExecuteNonQuery()
      cmd.Dispose()
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Creates a new element's record in the database and addes the default values for the 
  ''' required fields.
  ''' </summary>
  Public Sub ExecuteWithPropertiesAccess(ByVal strSQL As String, ByVal localProps As Dictionary(Of String, Object), ByVal strError As String)

    Dim cmd As New OleDbCommand(strSQL, conn)
    For Each prop As String In localProps.Keys
      ' Parameters bind in the order the dictionary enumerates its keys, followed by Number1
      ' onward. The SQL placeholders must follow that same order.
      cmd.Parameters.AddWithValue("@" & prop, localProps(prop))
    Next

    ' localProps must hold a "Number" entry; without it the lookup throws before the Try, so the
    ' error is not wrapped. A value of "3.2.1" becomes Number1=3, Number2=2 and Number3=1.
    Dim numbers() As String = localProps("Number").ToString.Split(CChar("."))
    Dim i As Integer
    For i = 0 To numbers.Length - 1
      cmd.Parameters.AddWithValue("@Number" & i + 1, numbers(i))
    Next
    ' Pads the remaining slots up to Number6 with nulls, so the example also gets Number4 to
    ' Number6 as NULL. A value with seven or more parts skips this loop and adds one parameter per
    ' part.
    For i = numbers.Length To 5
      cmd.Parameters.AddWithValue("@Number" & i + 1, DBNull.Value)
    Next
    Try
      cmd.ExecuteNonQuery()
      cmd.Dispose()
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try

  End Sub


  ''' <summary>
  ''' Returns the largest ID in the table. On an empty table MAX yields NULL, the conversion to
  ''' Integer fails inside the Try, and the error surfaces as the wrapped exception.
  ''' </summary>
  Public Function GetIDNumberAccess(ByVal dataTableName As String,
   ByVal strError As String) As Integer
    Dim cmd As OleDbCommand
    cmd = New OleDbCommand("", conn)
    cmd.CommandText = String.Format("SELECT MAX(ID) FROM [{0}]", dataTableName)
    Dim newid As Integer
    Try
      newid = cmd.ExecuteScalar
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
    Return newid
  End Function
  ''' <summary>
  ''' Creates the link record in the database.
  ''' </summary>
  ''' <param name="sqlSelect">SQL statement to select link record or records matching parameters</param>
  ''' <param name="sqlUpdate">SQL statement to create link record</param>
  Public Function CreateLinkAccess(ByVal sqlSelect As String,
   ByVal sqlUpdate As String) As Integer
    Dim cmd As OleDbCommand
    cmd = New OleDbCommand("", conn)
    cmd.CommandText = sqlSelect
    Try
      ' Creates the link only when the select returns 0. Otherwise it returns 1 without writing,
      ' so the caller gets 1 both when a link already existed and when one row was inserted.
      If cmd.ExecuteScalar = 0 Then

        cmd.CommandText = sqlUpdate
        Try
          Return cmd.ExecuteNonQuery()
        Catch ex As Exception
          Throw New ApplicationException("Failed to Create Link record: " & ex.Message)
        End Try
      Else
        Return 1
      End If
    Catch ex As Exception
      Throw New ApplicationException("Failed to Create Link record: " & ex.Message)
    Finally
      ' Finally runs on every path, including the early Returns, so the command is always disposed
      ' here.
      cmd.Dispose()
    End Try

  End Function
  Public Sub DeleteLinkRecordAccess(ByVal strSQL As String, ByVal strError As String, _
  Optional ByVal ParentID As Integer = -1, Optional ChildID As Integer = -1)
    Dim cmd As OleDbCommand
    cmd = New OleDbCommand("", conn)
    cmd.CommandText = strSQL
    ' A value of -1 means the ID was not supplied, and no parameter is added for it. Because
    ' binding is positional, passing only ChildID=7 fills the first placeholder in strSQL with 7.
    If ParentID <> -1 Then
      cmd.Parameters.Add("@ParentID", OleDbType.Integer)
      cmd.Parameters("@ParentID").Value = ParentID
    End If
    If ChildID <> -1 Then
      cmd.Parameters.Add("@ChildID", OleDbType.Integer)
      cmd.Parameters("@ChildID").Value = ChildID
    End If
    Try
      cmd.ExecuteNonQuery()
      cmd.Dispose()
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' updates the original access database table with the provided data table
  ''' </summary>
  ''' <param name="strSQL">SQL statement to pull records from database</param>
  ''' <param name="strError">Error message for error handling.</param>
  ''' <param name="dt">New Datatable to load to the database.</param>
  Public Sub UpdateAccess(ByVal strSQL As String, ByVal strError As String, ByVal dt As DataTable)
    Dim da As OleDbDataAdapter
    da = New OleDbDataAdapter
    da.SelectCommand = New OleDbCommand(strSQL, conn)
    Dim cb As OleDbCommandBuilder
    ' The command builder derives the update, insert and delete statements from the select. The
    ' select must therefore return a key column for the rows to be matched.
    cb = New OleDbCommandBuilder(da)

    da.UpdateCommand = cb.GetUpdateCommand
    da.InsertCommand = cb.GetInsertCommand
    da.DeleteCommand = cb.GetDeleteCommand
    Try
      ' Applies each row according to its RowState: added rows are inserted, modified rows
      ' updated, and deleted rows removed. The message box that follows blocks until the user
      ' dismisses it.
      da.Update(dt)
      MsgBox("Update Complete", , "Update Database")
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Sub

  Public Sub UpdateNumberAccess(ByVal strSQL As String, ByVal strError As String, ByRef num() As String)
    Dim cmd As OleDbCommand
    cmd = New OleDbCommand("", conn)
    cmd.CommandText = strSQL
    Dim i As Integer
    ' Uses the same six-slot layout as ExecuteWithPropertiesAccess. For example, {"4","1"} gives
    ' Number1=4, Number2=1 and Number3 to Number6 as NULL.
    For i = 0 To num.Length - 1
      cmd.Parameters.AddWithValue("@Number" & i + 1, num(i))
    Next
    For k As Integer = num.Length To 5
      cmd.Parameters.AddWithValue("@Number" & k + 1, DBNull.Value)
    Next
    Try
      cmd.ExecuteNonQuery()
      cmd.Dispose()
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Sub

  Public Function TableExistsAccess(ByVal tableName As String, strError As String) As Boolean
    Try
      ' The four restrictions are catalog, schema, table name and table type. Only the name is
      ' set, so a table of any type with that name counts as existing.
      Dim restrictions(3) As String
      restrictions(2) = tableName
      Dim dt As DataTable = Me.conn.GetSchema("tables", restrictions)
      Return dt.Rows.Count > 0
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    End Try
  End Function
  Public Function ExecuteScalarAccess(ByVal strSQL, ByVal strError) As Boolean
    Dim cmd As New OleDbCommand("", conn)
    cmd.CommandText = strSQL
    Try
      ' Returns True only when the scalar equals 0, for example a COUNT that matched no rows.
      Return (cmd.ExecuteScalar = 0)
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    Finally
      cmd.Dispose()
    End Try
  End Function
  Public Function ScalarAccess(ByVal strSQL, ByVal strError) As Integer
    Dim cmd As New OleDbCommand("", conn)
    cmd.CommandText = strSQL
    Try
      Return CInt(cmd.ExecuteScalar)
    Catch ex As Exception
      Throw New ApplicationException(strError & ": " & ex.Message)
    Finally
      cmd.Dispose()
    End Try
  End Function
  Public Function GetBaselineTablesAccess() As DataTable
    Try
      Dim dtTables As New DataTable
      Dim t1 As DataTable
      Dim col As DataColumn = New DataColumn("TABLE_NAME")
      col.DataType = System.Type.GetType("System.String")
      dtTables.Columns.Add(col)
      ' No restrictions are passed, so every table type is scanned. Column 2 of the schema rows is
      ' the table name.
      t1 = conn.GetSchema("tables")
      Dim i As Integer
      For i = 0 To t1.Rows.Count - 1
        ' StartsWith is case-sensitive, so a table named "baselineX" is not listed.
        If t1.Rows(i)(2).StartsWith("Baseline") Then
          Dim dr As DataRow = dtTables.NewRow
          dr(0) = t1.Rows(i)(2)
          dtTables.Rows.Add(dr)
          dr = Nothing
        End If
      Next
      Return dtTables
    Catch ex As Exception
      ' The provider's message is dropped here, and only the fixed text reaches the caller.
      Throw New ApplicationException("Failed to get list of baselines")
    End Try
  End Function
#Region "TemplateUpgrade"
  Public Function UpgradeTemplateAccess3_0() As Boolean
    Dim cmd As New OleDbCommand("", conn)
    Dim sd As New SchemaData(Me.conn.ConnectionString)
    Dim cmdUID As New OleDbCommand("", conn)
    Dim startUid As Integer
    Dim getDataCommand As String
    Dim allUpdatedLinkTables As New List(Of String)
    Dim da As OleDbDataAdapter
    Dim dt As New DataTable
    Dim linkTable As String

    ' Creates the counter table seeded with UID 1 only when it is missing; an existing sysUID
    ' keeps its stored value.
    If Me.TableExistsAccess("sysUID", "Error?") = False Then
      Try
        cmd.CommandText = String.Format("CREATE TABLE sysUID (ID COUNTER PRIMARY KEY, UID INTEGER)")
        cmd.ExecuteNonQuery()
        cmd.CommandText = String.Format("INSERT INTO sysUID (UID) VALUES (1)")
        cmd.ExecuteNonQuery()
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End If

    cmdUID.CommandText = String.Format("SELECT MAX(UID) FROM sysUID")
    Try
      ' startUid is the first number handed out, and it grows by one for each row renumbered
      ' across all data tables.
      startUid = cmdUID.ExecuteScalar
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    ' The tables whose IDs get renumbered. theLinkTables is every user table, which is then
    ' filtered by name below.
    Dim theDataTables As List(Of String) = sd.categories(False)
    Dim theLinkTables As List(Of String) = GetTableList()


    Try
      For Each item As String In theDataTables
        ' ID becomes a plain NOT NULL integer. Its primary key is then dropped, so rows can hold
        ' temporary values while they are rewritten.
        cmd.CommandText = String.Format("ALTER TABLE {0} ALTER COLUMN ID INTEGER NOT NULL", item)
        cmd.ExecuteNonQuery()
        Dim pkName As String = Me.GetPrimaryKeyName(item)
        If pkName <> "NoPrimaryKey" Then
          cmd.CommandText = String.Format("DROP INDEX " & pkName & " ON {0}", item)
        End If
        cmd.ExecuteNonQuery()
        dt = New DataTable
        getDataCommand = "SELECT * from " & item
        da = New OleDbDataAdapter(getDataCommand, conn)

        ' Reads every row first, so the loop below works from the old IDs even while the table
        ' itself is being changed.
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
          For i = 0 To dt.Rows.Count - 1
            ' New IDs are written negated first. With old IDs 1 and 2 and startUid 2, row 1
            ' becomes -2 and row 2 becomes -3. A positive 2 would have collided with the old row 2
            ' still waiting to be processed.
            cmd.CommandText = String.Format("UPDATE {0} SET ID={1} WHERE ID={2}", item, -startUid, dt.Rows(i)("ID"))
            cmd.ExecuteNonQuery()

            For Each oneLink In theLinkTables
              If oneLink Like "Link" & item & "*" Then
                ' Link tables named "Link" plus this table hold its IDs as ParentID, and those
                ' named "Link" plus a data table plus this table hold them as ChildID; both get
                ' the same negative number as the row itself.
                UpdateLinkTables(oneLink, "Parent", dt.Rows(i)("ID"), startUid)
                allUpdatedLinkTables.Add(oneLink)
              End If
              ' The Substring removes the "Link" prefix and this table's name. For
              ' "LinkFunctionItem" and item "Item" it leaves "Function", and only a real data
              ' table name there makes this a child link.
              If oneLink Like "Link*" & item AndAlso theDataTables.Contains(oneLink.Substring(4, oneLink.Length - 4 - item.Length)) Then
                UpdateLinkTables(oneLink, "Child", dt.Rows(i)("ID"), startUid)
                allUpdatedLinkTables.Add(oneLink)
              End If
            Next
            ' These link tables store the item's IDs as ChildID, but their names do not follow the
            ' Link-plus-table pattern, so they are handled by name.
            If item = "OperationalItem" Then
              UpdateLinkTables("LinkOperationalActivityInput", "Child", dt.Rows(i)("ID"), startUid)
              UpdateLinkTables("LinkOperationalActivityOutput", "Child", dt.Rows(i)("ID"), startUid)
              allUpdatedLinkTables.Add("LinkOperationalActivityInput")
              allUpdatedLinkTables.Add("LinkOperationalActivityOutput")
            End If
            If item = "Item" Then
              UpdateLinkTables("LinkFunctionInput", "Child", dt.Rows(i)("ID"), startUid)
              UpdateLinkTables("LinkFunctionOutput", "Child", dt.Rows(i)("ID"), startUid)
              allUpdatedLinkTables.Add("LinkFunctionInput")
              allUpdatedLinkTables.Add("LinkFunctionOutput")
            End If
            startUid = startUid + 1
          Next

          ' Flips the negated link values back once every row of this table has been handled. A
          ' table listed twice is harmless, because the second pass finds no negatives.
          For Each linkTable In allUpdatedLinkTables
            cmd.CommandText = String.Format("UPDATE {0} SET ParentID=-ParentID WHERE ParentID < 0", linkTable)
            cmd.ExecuteNonQuery()
            cmd.CommandText = String.Format("UPDATE {0} SET ChildID=-ChildID WHERE ChildID < 0", linkTable)
            cmd.ExecuteNonQuery()
          Next
          allUpdatedLinkTables.Clear()
        End If
        da.Dispose()
        cmd.Parameters.Clear()
        ' Example: a table with old IDs 5 and 9 and startUid 1 goes to -1 and -2 in the loop, then
        ' to 1 and 2 here. startUid ends at 3.
        cmd.CommandText = String.Format("UPDATE {0} SET ID=-ID WHERE ID < 0", item)
        cmd.ExecuteNonQuery()
        ' Restores the primary key, named PK_ plus the table name, now that the IDs are unique
        ' positives again.
        cmd.CommandText = String.Format("CREATE INDEX PK_{0} ON {0} (ID) WITH PRIMARY", item)
        cmd.ExecuteNonQuery()
      Next
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Try
      ' startUid is now one past the last number assigned, which is the next free number. In the
      ' example above it stores 3.
      cmd.CommandText = String.Format("UPDATE [sysUID] SET [UID]={0} WHERE ID=1", startUid)
      cmd.ExecuteNonQuery()

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Try
      cmd.CommandText = "UPDATE sysPreferences SET TemplateVersion='3.0'"
      cmd.ExecuteNonQuery()
      cmd.Dispose()
      Return True
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  Public Sub UpdateLinkTables(linkTable As String, rel As String, oldID As Integer, newID As Integer)
    Dim cmd2 As OleDbCommand
    cmd2 = New OleDbCommand("", conn)
    Try
      ' rel picks the ParentID or ChildID column. For example, rel "Child", oldID 9 and newID 4
      ' run UPDATE t SET ChildID=-4 WHERE ChildID=9, and the caller later flips the sign.
      cmd2.CommandText = String.Format("UPDATE {0} SET " & rel & "ID={1} WHERE " & rel & "ID={2}", linkTable, -newID, oldID)
      cmd2.ExecuteNonQuery()
      cmd2.Dispose()

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Sub

  Public Function GetPrimaryKeyName(tablename As String) As String
    Try
      ' The restrictions are catalog, schema and table name. Column 7 of the OLE DB primary-keys
      ' rowset is the key's name, which every row of a multi-column key shares.
      Dim keys As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, New Object() {Nothing, Nothing, tablename})
      If keys.Rows.Count > 0 Then
        Return CStr(keys.Rows(0)(7))
      Else
        ' A sentinel that callers compare against instead of receiving Nothing.
        Return "NoPrimaryKey"
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function
  Public Function GetTableList() As List(Of String)
    Dim t As DataTable
    Dim tables As New List(Of String)
    Try
      ' The "TABLE" type restriction leaves out views and system tables. Column 2 holds the table
      ' name.
      t = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
      If t.Rows.Count > 0 Then
        For i = 0 To t.Rows.Count - 1
          tables.Add(t.Rows(i)(2))
        Next
      End If
      Return tables
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

#End Region

  ''' <summary>
  ''' Reads the values of the schema table.  These values are used to create the template schema
  ''' which contains all the Table, Relationship and Field data used in the tool.
  ''' </summary>
  ''' <returns>Returns a datatable</returns>
  ''' <remarks>This returns a datatable object that needs to be disposed (using) or release by caller</remarks>
  Public Function GetRelations() As DataTable
    ' Rows are ordered by Rank and then by Relationship, so callers read the schema in that
    ' sequence.
    Dim SQL As String = String.Format("SELECT * FROM [sysSchema] ORDER BY Rank, Relationship")
    Using dt As New DataTable("Schema")
      Try
        Using da As New OleDbDataAdapter(SQL, Me.conn)
          da.Fill(dt) : da.Dispose()
        End Using
      Catch ex As Exception
        Throw New ApplicationException("Failed to get schema from Access database: " & ex.Message)
      End Try
      Return dt
    End Using

  End Function

  ''' <summary>
  ''' Updates the sysTableVersions record to increment the class version.  This differs from
  ''' the template version in that it increments for each table when the template is upgraded.
  ''' It is only used when a field has been added (or renamed) within a table/class.
  ''' </summary>
  ''' <param name="tablename">The name of the table holding the class version number.</param>
  ''' <returns>The new version number.</returns>
  Public Function UpdateClassVersion(tablename As String) As Integer
    ' sysTableVersions, as built by CreateVersionTable, has one integer column per data table and
    ' a single row. A stored 3 is rewritten as 4, and the method returns 4.
    Dim SQL As String = String.Format("SELECT [{0}] FROM sysTableVersions", tablename)
    Dim n As Integer
    Using cmd As New OleDbCommand(SQL, Me.conn)
      n = cmd.ExecuteScalar
      SQL = String.Format("UPDATE sysTableVersions SET [{0}]={1}", tablename, n + 1)
      cmd.CommandText = SQL
      cmd.ExecuteNonQuery()
    End Using
    Return n + 1
  End Function

  Public Function UpgradeTemplateAccess2_0() As Boolean
    Dim t1 As New DataTable
    Dim t2 As DataTable
    Dim tableName As String
    Dim getDataCommand As String
    Dim da As OleDbDataAdapter

    Dim linkRestrictions(3) As String
    Try
      linkRestrictions(3) = "Table"
      ' The type restriction limits the scan to ordinary tables. Column 2 of each schema row is
      ' the table name.
      t1 = Me.conn.GetSchema("Tables", linkRestrictions)
      For i As Integer = 0 To t1.Rows.Count - 1

        t2 = New DataTable
        tableName = t1.Rows(i)(2)
        ' TOP 1 is enough because Fill creates the columns even when the table has no rows; only
        ' the column names are checked.
        getDataCommand = "SELECT TOP 1 * from " & tableName
        da = New OleDbDataAdapter(getDataCommand, Me.conn)

        da.Fill(t2)
        da.Dispose()
        For j As Integer = 0 To t2.Columns.Count - 1

          If t2.Columns(j).ColumnName = "Diagram" Then
            ' Moves Diagram into a new Diagram_FFBD column by add, copy and drop. It then adds an
            ' empty Diagram_Interfaces column next to it.
            Dim diagramCmd As OleDbCommand = New OleDbCommand("ALTER TABLE " & tableName & " ADD COLUMN Diagram_FFBD OLEOBJECT", Me.conn)
            diagramCmd.ExecuteNonQuery()
            diagramCmd.CommandText = "UPDATE " & tableName & " SET Diagram_FFBD = Diagram"
            diagramCmd.ExecuteNonQuery()
            diagramCmd.CommandText = "ALTER TABLE " & tableName & " DROP COLUMN Diagram"
            diagramCmd.ExecuteNonQuery()
            diagramCmd.CommandText = "ALTER TABLE " & tableName & " ADD COLUMN Diagram_Interfaces OLEOBJECT"
            diagramCmd.ExecuteNonQuery()
            diagramCmd.Dispose()
            ' One match per table is enough, so the rest of the columns are not scanned.
            Exit For
          End If

        Next
        t2 = Nothing
      Next
      ' Adds the TemplateVersion column that UpgradeTemplateAccess3_0 later sets to '3.0'.
      Dim versionCmd As OleDbCommand = New OleDbCommand("ALTER TABLE sysPreferences ADD COLUMN TemplateVersion TEXT", Me.conn)
      versionCmd.ExecuteNonQuery()
      versionCmd.CommandText = "UPDATE sysPreferences SET TemplateVersion='2.0'"
      versionCmd.ExecuteNonQuery()
      versionCmd.Dispose()
      Return True

    Catch ex As Exception
      Throw New ApplicationException("Failed to Upgrade the CA Database: " & ex.Message)
    End Try
  End Function

  Public Function AddPollingFieldAccess() As Boolean
    Dim cmd As New OleDbCommand("", conn)
    Try
      cmd.CommandText = String.Format("ALTER TABLE SysPreferences ADD COLUMN Polling TEXT(5)")
      cmd.ExecuteNonQuery()
      cmd.CommandText = String.Format("ALTER TABLE SysPreferences ADD COLUMN PollingInterval TEXT(10)")
      cmd.ExecuteNonQuery()
      ' Both new columns start as '0' in every existing preferences row.
      cmd.CommandText = "UPDATE sysPreferences SET Polling='0'"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "UPDATE sysPreferences SET PollingInterval='0'"
      cmd.ExecuteNonQuery()
    Catch ex As Exception
      Throw ex
    Finally
      cmd.Dispose()
    End Try
    Return True
  End Function

  Public Function AddLockColumns() As Boolean
    Dim tbl As String, sql As String
    Dim sd As New SchemaData(Me.conn.ConnectionString)
    Try
      Dim dataTableList As List(Of String) = sd.categories(False)
      For Each tbl In dataTableList
        sql = String.Format("SELECT TOP 1 * from [{0}]", tbl)
        Using tblTop = New DataTable
          Using da = New OleDbDataAdapter(sql, conn)
            da.Fill(tblTop)
            da.Dispose()
          End Using
          For i = 0 To tblTop.Columns.Count - 1
            ' Only tables that already hold FFBD diagram data receive the two lock columns.
            If tblTop.Columns(i).ColumnName = "Diagram_FFBD" Then
              Using cmd As OleDbCommand = New OleDbCommand(String.Format("ALTER TABLE [{0}] ADD COLUMN FFBDLock_hide SHORT DEFAULT 0", tbl), Me.conn)
                cmd.ExecuteNonQuery()
                cmd.CommandText = String.Format("ALTER TABLE [{0}] ADD COLUMN InterfaceLock_hide SHORT DEFAULT 0", tbl)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
              End Using
              Exit For
            End If
          Next
        End Using
      Next
      Return True
    Catch ex As Exception
      Throw New ApplicationException("Failed to Upgrade the CA Database: " & ex.Message)
    End Try
  End Function

  Public Function CreateVersionTable() As Boolean
    Dim tempTable As String, flds As String = "", vals As String = "", zeros As String = ""
    Dim sd As New SchemaData(Me.conn.ConnectionString)
    Dim dataTableList As List(Of String) = sd.categories(False)
    For Each tempTable In dataTableList
      ' With tables A and B, the trimmed results are "[A] INTEGER , [B] INTEGER", "[A], [B]" and
      ' "0, 0".
      flds += "[" & tempTable & "] INTEGER , "
      vals += "[" & tempTable & "], "
      zeros += "0, "
    Next
    ' Strips the trailing ", " left by the loop.
    flds = Strings.Left(flds, flds.Length - 2)
    vals = Strings.Left(vals, vals.Length - 2)
    zeros = Strings.Left(zeros, zeros.Length - 2)

    Using cmdv As OleDbCommand = New OleDbCommand("CREATE TABLE sysTableVersions (" & flds & ")", conn)
      Try
        cmdv.ExecuteNonQuery()
        ' Inserts the single row that UpdateClassVersion reads and updates, with every version
        ' starting at 0.
        cmdv.CommandText = String.Format("Insert INTO sysTableVersions ({0}) VALUES ({1})", vals, zeros)
        cmdv.ExecuteNonQuery()
      Catch ex As Exception
        Throw ex
      End Try
    End Using
    Return True
  End Function

  Public Function CreateLoginTable() As Boolean
    Try
      Using dt As New DataTable
        Using da = New OleDbDataAdapter("SELECT Login FROM sysLogin", conn)
          Try
            ' A successful read proves the table exists, so the method returns early without
            ' creating anything.
            da.Fill(dt)
            Return True
          Catch ex As Exception
            ' Only a missing sysLogin leads on to creating it; any other error aborts, and an
            ' existing table returns True without change.
            If Not Me.TableExistsAccess("sysLogin", "Failed to Upgrade the CA Database") Then

            Else
              Throw New ApplicationException("Failed to Upgrade the CA Database: " & ex.Message)
            End If
          Finally
            da.Dispose()
          End Try
        End Using
      End Using
      ' Reached only when the probe failed and sysLogin was absent. Both columns are fixed-length
      ' CHAR fields.
      Using cmd As OleDbCommand = New OleDbCommand("CREATE TABLE sysLogin (Login CHAR(20), DiagramPath CHAR(200))", Me.conn)
        Try
          cmd.ExecuteNonQuery()
        Catch ex As Exception
          Throw New ApplicationException("Failed to create sysLogin table: " & ex.Message)
        End Try
      End Using
      Return True
    Catch ex As Exception
      Throw New ApplicationException("Failed to Upgrade the CA Database: " & ex.Message)

    End Try
  End Function

End Class
