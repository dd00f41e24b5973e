Imports System.IO
Imports System.Data.OleDb
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' Gives one set of record, link, diagram and version operations over a single database reached
''' either through OLE DB (the myAccess helper) or SQL Server (the mySQLServer helper). Most public
''' methods build their SQL text here, hand it to the helper picked in the constructor, and rethrow
''' any failure as a plain Exception carrying the original message.
''' </summary>
Public Class DataRecord
	''' <summary>
	''' Set only when the connection string does not contain "Provider"; otherwise it stays Nothing.
	''' </summary>
	Dim mySQLServer As SQLServer
	''' <summary>
	''' Set only when the connection string contains "Provider"; otherwise it stays Nothing.
	''' </summary>
	Dim myAccess As OLEDBAccess
	Public sysSchema As DataTable
	''' <summary>
	''' Exactly one of these two flags becomes True in the constructor. Branches written with Else
	''' rather than ElseIf rely on this, so every call that is not OLE DB goes to the SQL Server
	''' helper.
	''' </summary>
	Private DBAccess As Boolean = False
	Private DBSQLServer As Boolean = False
	''' <summary>
	''' Kept so that CreateRecord, GetDiagramLock, GetClassVersion and the SchemaData built in
	''' GetLinkTable can open their own connections to the same database.
	''' </summary>
	Private cnString As String
	''' <summary>
	''' The backend is chosen once here and no later method changes it, so one instance always talks
	''' to one database.
	''' </summary>
	Public Sub New(_cnString As String)
		' The backend is picked by a substring test. Any string containing "Provider", as OLE DB
		' strings do, goes to the OLE DB helper. Everything else goes to SQL Server.
		' String.Contains is case-sensitive, so a string with "provider" in lower case would
		' select SQL Server.
		If _cnString.Contains("Provider") Then
			myAccess = New OLEDBAccess(_cnString)
			myAccess.conn = AccessConnection.connAccess
			DBAccess = True
			cnString = _cnString
		Else
			mySQLServer = New SQLServer(_cnString)
			DBSQLServer = True
			cnString = _cnString
		End If
	End Sub

#Region "Preferences"
	''' <summary>
	''' Returns the sysPreferences rows. On SQL Server, the DiagramPath of the first row is replaced
	''' by the value stored for this login in sysLogin, so each login sees its own path. The OLE DB
	''' branch returns the shared row unchanged.
	''' </summary>
	Public Function GetPreferences(Optional ByVal login As String = "") As DataTable
		Dim myDataTable As DataTable = Nothing
		Dim myDataTable2 As DataTable = Nothing
		Dim SQLquery As String = String.Format("SELECT * FROM [sysPreferences]")
		Dim errormessage As String = "Failed to get preferences"
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			ElseIf DBSQLServer Then
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
				' Single quotes in the login are doubled so the literal stays closed. For example,
				' a login a'b is sent as 'a''b'.
				SQLquery = String.Format("SELECT DiagramPath FROM sysLogin WHERE Login='{0}'", Replace(login, "'", "''"))
				myDataTable2 = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
				' A missing sysLogin row and a NULL path both become an empty string, so callers
				' can treat DiagramPath as text. Writing into Rows(0) assumes sysPreferences
				' returned at least one row.
				If myDataTable2.Rows.Count > 0 AndAlso myDataTable2.Rows(0)("DiagramPath") IsNot DBNull.Value Then
					myDataTable.Rows(0)("DiagramPath") = myDataTable2.Rows(0)("DiagramPath")
				Else
					myDataTable.Rows(0)("DiagramPath") = ""
				End If

			End If

		Catch ex As Exception
			' Only the message is carried into the new Exception. The original exception type and
			' stack trace are not kept, here and in the same pattern throughout the class.
			Throw New Exception(ex.Message)
		End Try
		Return myDataTable
	End Function

	''' <summary>
	''' Writes one preference. The preference name is inserted as raw text, so it must be an exact
	''' column name. Only the value is quoted, with its single quotes doubled.
	''' </summary>
	Public Sub SetPreferences(preference As String, value As String, Optional ByVal login As String = "")
		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to set preferences"

		' The UPDATE has no WHERE clause, so it sets the column on every row of sysPreferences.
		SQLquery = String.Format("UPDATE [sysPreferences] SET  {0}='{1}'", preference, Replace(value, "'", "''"))
		Try
			If DBAccess Then
				myAccess.SetToAccess(SQLquery, errormessage)
			ElseIf DBSQLServer Then
				' On SQL Server, two names are redirected to sysLogin. DiagramPath is stored for
				' the given login. "Login" inserts a new sysLogin row whose Login is the value
				' argument. Any other name keeps the shared sysPreferences update built above.
				If preference = "DiagramPath" Then
					SQLquery = String.Format("UPDATE [sysLogin] SET  {0}='{1}' WHERE Login='{2}'", preference, Replace(value, "'", "''"), Replace(login, "'", "''"))
				ElseIf preference = "Login" Then
					SQLquery = String.Format("INSERT INTO [sysLogin] (Login) VALUES ('{0}')", Replace(value, "'", "''"))
				End If

				mySQLServer.SetToSQLServer(SQLquery, errormessage)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub
#End Region

	''' <summary>
	''' Loads every column of one row by ID, then drops the diagram columns so the caller gets only
	''' plain properties.
	''' </summary>
	Public Function GetProperties(dataTableName As String, ID As Integer) As DataTable
		'This gets the properties for an individual Network Object ID
		Dim propertiesClause As String = "*"

		Dim myDataTable As DataTable = Nothing
		' ID is an Integer, so it is formatted straight into the text. The table name is bracketed
		' so names containing spaces still parse.
		Dim SQLquery As String = String.Format("SELECT {0} FROM [{1}] WHERE ID={2}", propertiesClause, dataTableName, ID)
		Dim errormessage As String = "Failed to get properties"
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			ElseIf DBSQLServer Then
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Remove Diagram columns from datatable
		For i As Integer = myDataTable.Columns.Count - 1 To 0 Step -1
			' Columns are visited from last to first, so removing one does not shift the index of
			' a column still to be checked. Any column whose name begins with "Diagram", such as
			' the Diagram_<type> columns read by GetDiagram, is removed.
			If myDataTable.Columns(i).ColumnName Like "Diagram*" Then
				myDataTable.Columns.Remove(myDataTable.Columns(i))
			End If
		Next
		Return myDataTable
	End Function

	''' <summary>
	''' Returns the row with this ID with all columns, including the Diagram_ columns that
	''' GetProperties, SelectSearch and GetRecords remove.
	''' </summary>
	Public Function GetRecord(dataTableName As String, properties As Dictionary(Of String, Object), ID As Integer, Optional includeDiagram As Boolean = False) As DataTable
		'This gets an individual record
		Dim propertiesClause As String = "*"
		Dim myDataTable As New DataTable(dataTableName)
		Dim SQLquery As String = String.Format("SELECT {0} FROM [{1}] WHERE ID={2}", propertiesClause, dataTableName, ID)
		Dim errormessage As String = "Failed to get record"

		propertiesClause = String.Join(", ", properties.Keys)

		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			ElseIf DBSQLServer Then
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return myDataTable
	End Function

	''' <summary>
	''' Free-text search over one table. A row matches when its Name or Description contains
	''' searchTerm, or when its ID equals searchTerm read as a number. Results are sorted by
	''' orderClause (Number by default), and diagram columns are removed.
	''' </summary>
	Public Function SelectSearch(dataTableName As String, searchTerm As String, Optional fieldsClause As String = "*", Optional orderClause As String = "Number") As DataTable
		Dim myDataTable As New DataTable(dataTableName)
		Dim errormessage As String = "Failed to get search data"
		' Placeholder {2} feeds both LIKE patterns and {4} comes from CheckIntegerSearch. For "42"
		' the filter becomes Name LIKE '%42%' OR Description LIKE '%42%' Or ID=42. For "pump" the
		' ID test becomes ID=-1.
		Dim SQLquery As String = String.Format("SELECT {0} FROM [{1}] WHERE Name LIKE '%{2}%' OR Description LIKE '%{2}%' Or ID={4} ORDER BY {3}", fieldsClause, dataTableName, Replace(searchTerm, "'", "''"), orderClause, CheckIntegerSearch(searchTerm))
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			ElseIf DBSQLServer Then
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Remove Diagram columns from datatable
		For i As Integer = myDataTable.Columns.Count - 1 To 0 Step -1
			If myDataTable.Columns(i).ColumnName Like "Diagram*" Then
				myDataTable.Columns.Remove(myDataTable.Columns(i))
			End If
		Next
		Return myDataTable
	End Function
	''' <summary>
	''' Turns the search text into an ID for SelectSearch, returning -1 whenever CInt throws, for
	''' example on "pump" or an empty string. CInt also accepts numeric text with decimals and
	''' rounds it, so "7.6" gives 8.
	''' </summary>
	Private Function CheckIntegerSearch(term As String) As Integer
		Try
			Return CInt(term)
		Catch ex As Exception
			Return -1
		End Try
	End Function


	''' <summary>
	''' Returns rows filtered by a raw WHERE expression and sorted by a raw ORDER BY list. The
	''' defaults select every row ("1=1") in Number1 to Number6 order. fields, criteria and
	''' orderClause are pasted in as written, so callers must pass SQL fragments valid for the
	''' active backend.
	''' </summary>
	Public Function GetRecords(dataTableName As String, Optional ByVal orderClause As String = "Number1, Number2, Number3, Number4, Number5, Number6", Optional ByVal criteria As String = "1=1", Optional ByVal fields As String = "*", Optional ByVal polling As Boolean = False) As DataTable
		'This gets a set of records from the select table.  
		Dim myDataTable As New DataTable(dataTableName)
		Dim SQLquery As String = String.Format("SELECT {0} FROM [{1}] WHERE {2} ORDER BY {3}", fields, dataTableName, criteria, orderClause)
		Dim errormessage As String = "Failed to get multiple records"
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			ElseIf DBSQLServer Then
				' Only the SQL Server helper takes the polling flag; the OLE DB path has no such
				' argument.
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, polling)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Remove Diagram columns from datatable
		For i As Integer = myDataTable.Columns.Count - 1 To 0 Step -1
			If myDataTable.Columns(i).ColumnName Like "Diagram*" Then
				myDataTable.Columns.Remove(myDataTable.Columns(i))
			End If
		Next
		Return myDataTable
	End Function

	''' <summary>
	''' Reads the diagram held in column Diagram_&lt;diagramType&gt; of one row and has the helper
	''' write it into bw. For diagramType "FFBD" the column is Diagram_FFBD.
	''' </summary>
	Public Sub GetDiagram(ByVal dataTableName As String, ByRef bw As BinaryWriter, ID As Integer, diagramType As String)
		Dim SQLquery As String = String.Format("SELECT Diagram_{2} FROM [{0}] WHERE ID={1}", dataTableName, ID, diagramType)
		Dim errormessage As String = "Failed to get diagram"
		Try
			If DBAccess Then
				myAccess.GetDiagramAccess(SQLquery, bw, errormessage)
			ElseIf DBSQLServer Then
				mySQLServer.GetDiagramSQLServer(SQLquery, bw, errormessage)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	Public Sub SaveDiagram(dataTableName As String, ByRef ms As MemoryStream, ID As Integer, diagramType As String)
		Dim SQLquery As String = String.Format("UPDATE [{0}] SET Diagram_{2}= @diagram WHERE ID = {1}", dataTableName, ID, diagramType)
		Dim errormessage As String = "Failed to save diagram"
		Try
			If DBAccess Then
				myAccess.SetDiagramAccess(SQLquery, ms, errormessage)
			ElseIf DBSQLServer Then
				mySQLServer.SetDiagramSQLServer(SQLquery, ms, errormessage)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub
	Public Sub RemoveDiagram(dataTableName As String, ID As Integer, diagramtype As String)
		' Setting the column to NULL clears the stored diagram but keeps the row and its other
		' columns.
		Dim SQLquery As String = String.Format("UPDATE [{0}] SET Diagram_{2} = NULL WHERE ID = {1}", dataTableName, ID, diagramtype)
		Dim errormessage As String = "Failed to remove diagram"

		Try
			If DBAccess Then
				myAccess.SetToAccess(SQLquery, errormessage)
			Else
				mySQLServer.SetToSQLServer(SQLquery, errormessage)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Inserts a new row into dataTableName and returns the ID it was given. IDs come from the
	''' counter in sysUID rather than from the target table, so every table filled through this
	''' method draws from the same sequence.
	''' </summary>
	Public Function CreateRecord(ByVal dataTableName As String, ByVal properties As Dictionary(Of String, Object)) As Integer
		Dim propertiesClause As New StringBuilder("")
		Dim valuesClause As New StringBuilder("")

		Dim properties2 As New Dictionary(Of String, Object)
		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to create new database record"
		Dim UID As Integer
		Dim UIDNew As Integer

		' These keys cannot be set by the caller: the identity, the entity type, the six Number
		' parts, the stored diagrams and the diagram lock flags.
		Dim restrictedProperties As String() = {"entityType", "ID", "Number1", "Number2", "Number3", "Number4", "Number5", "Number6", "Diagram_FFBD", "Diagram_Interfaces", "FFBDLock_hide", "InterfaceLock_hide"}

		' A Dictionary is a reference type, so these removals also change the dictionary the
		' caller passed in.
		For Each prop As String In restrictedProperties
			If properties.Keys.Contains(prop) Then
				properties.Remove(prop)
			End If
		Next
		' Any key containing "calc" (case-sensitive) is dropped as well. ToList takes a snapshot
		' first, because a Dictionary cannot be modified while it is being enumerated.
		For Each prop In properties.Where(Function(x) x.Key.Contains("calc")).ToList
			properties.Remove(prop.Key)
		Next

		If DBAccess Then
			Using cn As New OleDbConnection(cnString)
				cn.Open()
				Dim cmd As New OleDbCommand("", cn)
				' The counter is read and then advanced by two separate commands on one connection
				' opened from cnString.
				cmd.CommandText = String.Format("SELECT MAX(UID) FROM sysUID")
				Try
					UID = CInt(cmd.ExecuteScalar())
					' The new record takes the current maximum, and the counter moves one past it.
					' If MAX(UID) is 57, row ID=1 of sysUID is set to 58 and the record is
					' inserted with ID 57. If sysUID is empty, MAX returns NULL, CInt fails, and
					' the exception is rethrown.
					UIDNew = UID + 1
					cmd.CommandText = String.Format("UPDATE [sysUID] SET [UID]={0} WHERE ID=1", UIDNew)
					cmd.ExecuteNonQuery()
					cmd.Dispose()
					cn.Close()
				Catch ex As Exception
					Throw New Exception(ex.Message)
				End Try
			End Using
		ElseIf DBSQLServer Then
			' Same read-then-advance sequence as the OLE DB branch, run over a SqlConnection.
			Using cn As New SqlConnection(cnString)
				cn.Open()
				Dim cmd As New SqlCommand("", cn)
				cmd.CommandText = String.Format("SELECT MAX(UID) FROM sysUID")
				Try
					UID = CInt(cmd.ExecuteScalar())
					UIDNew = UID + 1
					cmd.CommandText = String.Format("UPDATE [sysUID] SET [UID]={0} WHERE ID=1", UIDNew)
					cmd.ExecuteNonQuery()
					cmd.Dispose()
					cn.Close()
				Catch ex As Exception
					Throw New Exception(ex.Message)
				End Try
			End Using
		End If

		' ID is added first, so properties2 is never empty and the column list always starts with
		' [ID].
		properties2.Add("ID", UID)
		For Each prop As String In properties.Keys
			properties2.Add(prop, properties(prop))
		Next
		If properties2.Keys.Contains("entityType") Then
			properties2.Remove("entityType")
		End If

		If properties2.Count > 0 Then
			For Each prop As String In properties2.Keys
				' Each key becomes a bracketed column and a parameter of the same name. For
				' example, keys ID and Name give "[ID], [Name], " and "@ID, @Name, ". The trailing
				' comma is then followed by the Number columns appended below.
				propertiesClause.Append("[" & prop & "], ")
				valuesClause.Append("@" & prop & ", ")
			Next
		End If

		' Number1 to Number6 are always listed, with parameters of matching names. properties2
		' holds no such keys, since they were stripped above.
		propertiesClause.Append("Number1, Number2, Number3, Number4, Number5, Number6")
		valuesClause.Append("@Number1, @Number2, @Number3, @Number4, @Number5, @Number6")
		SQLquery = String.Format("INSERT INTO [{0}] ({1}) ", dataTableName, propertiesClause)
		SQLquery += String.Format("VALUES ({0})", valuesClause)
		Try
			If DBAccess Then
				' The helper receives properties2, whose keys match the @ names in the statement
				' one for one, ID included.
				myAccess.ExecuteWithPropertiesAccess(SQLquery, properties2, errormessage)
			ElseIf DBSQLServer Then
				mySQLServer.ExecuteWithPropertiesSQLServer(SQLquery, properties2, errormessage)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Returns the ID written into the new row, which is one below the value now stored in
		' sysUID.
		Return UID
	End Function

	''' <summary>
	''' Adds a ParentID/ChildID row to a link table and returns True only when the helper returns 1.
	''' properties must hold keys spelled exactly "parentID" and "childID", or Item throws.
	''' </summary>
	Public Function CreateLinkRecord(ByVal dataTableName As String, ByVal properties As Dictionary(Of String, Object)) As Boolean
		'This just saves a link record into a link table
		Dim SQLqueryCheck As String = String.Format("SELECT COUNT (ParentID) FROM {0} WHERE ParentID={1} AND ChildID={2}", dataTableName, properties.Item("parentID"), properties.Item("childID"))
		' The two IDs are joined as text into the VALUES list. For example, parentID 4 and childID
		' 9 give VALUES (4, 9).
		Dim values As String = properties.Item("parentID") & ", " & properties.Item("childID")
		Dim SQLquery As String = String.Format("INSERT INTO [{0}] (ParentID, ChildID) ", dataTableName)
		SQLquery += String.Format("VALUES ({0})", values)

		Dim linkAdded As Integer
		Try
			If DBAccess Then
				linkAdded = myAccess.CreateLinkAccess(SQLqueryCheck, SQLquery)
			ElseIf DBSQLServer Then
				linkAdded = mySQLServer.CreateLinkSQLServer(SQLqueryCheck, SQLquery)
			End If
			Return linkAdded = 1
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

	End Function

	''' <summary>
	''' Deletes every row of the link table holding this ParentID/ChildID pair. Both IDs travel as
	''' parameters rather than as text.
	''' </summary>
	Public Sub DeleteLinkRecord(ByVal dataTableName As String, ParentID As Integer, ChildID As Integer)
		'This just deletes a link record from a link table
		Dim SQLquery As String = String.Format("DELETE FROM [{0}] WHERE ParentID=@ParentID AND ChildID=@ChildID ", dataTableName)
		Dim errormessage As String = "Failed to delete link record"
		Try
			If DBAccess Then
				myAccess.DeleteLinkRecordAccess(SQLquery, errormessage, ParentID, ChildID)
			ElseIf DBSQLServer Then
				mySQLServer.DeleteLinkRecordSQLServer(SQLquery, errormessage, ParentID, ChildID)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	Public Sub DeleteAllLinksToChildren(ByVal linkTable As String, parentID As Integer)
		Dim SQLquery As String = String.Format("DELETE FROM [{0}] WHERE ParentID=@ParentID", linkTable)
		Dim errormessage As String = "Failed to delete all links to children of " & parentID
		Try
			If DBAccess Then
				myAccess.DeleteLinkRecordAccess(SQLquery, errormessage, parentID, -1)
			Else
				mySQLServer.DeleteLinkRecordSQLServer(SQLquery, errormessage, parentID, -1)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Mirror of DeleteAllLinksToChildren: removes every link row naming childID as the child, with
	''' -1 filling the parent argument.
	''' </summary>
	Public Sub DeleteLinkToParent(ByVal linkTable As String, childID As Integer)
		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to delete link to parent of " & childID
		SQLquery = String.Format("DELETE FROM [{0}] WHERE ChildID=@ChildID", linkTable)

		Try
			If DBAccess Then
				myAccess.DeleteLinkRecordAccess(SQLquery, errormessage, -1, childID)
			Else
				mySQLServer.DeleteLinkRecordSQLServer(SQLquery, errormessage, -1, childID)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Removes only one row for the pair. When the same child is linked to a parent more than once,
	''' one copy goes and the rest stay. SQL Server accepts DELETE TOP (1). The OLE DB form deletes
	''' through a TOP 1 subquery instead.
	''' </summary>
	Public Sub DeleteComprisedRecord(dataTableName As String, parentID As Integer, childID As Integer)
		Dim SQLquery As String = String.Format("DELETE TOP (1) FROM [{0}] WHERE ParentID=@ParentID AND ChildID=@ChildID", dataTableName)
		Dim SQLqueryAccess As String = String.Format("DELETE FROM (SELECT TOP 1 * FROM [{0}] WHERE ParentID=@ParentID AND ChildID=@ChildID)", dataTableName)
		Dim errormessage As String = "Failed to delete comprised record"
		Try
			If DBAccess Then
				myAccess.DeleteLinkRecordAccess(SQLqueryAccess, errormessage, parentID, childID)
			ElseIf DBSQLServer Then
				mySQLServer.DeleteLinkRecordSQLServer(SQLquery, errormessage, parentID, childID)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Overload taking a whole DataTable. The only SQL built here is a SELECT over the target
	''' table, which is given to the helper along with the table.
	''' </summary>
	Public Sub UpdateRecord(dataTableName As String, table As DataTable)
		Dim SQLquery As String
		Dim errormessage As String

		SQLquery = "SELECT * FROM " & dataTableName
		errormessage = "Failed to update database record"

		Try
			If DBAccess Then
				myAccess.UpdateAccess(SQLquery, errormessage, table)
			Else
				mySQLServer.UpdateSQLServer(SQLquery, errormessage, table)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Updates one row in two statements: first the ordinary columns from the dictionary, then the
	''' six Number parts split from its "Number" entry. It then bumps the table's stored version and
	''' returns the new value.
	''' </summary>
	Public Function UpdateRecord(dataTableName As String, myProperties As Dictionary(Of String, Object), ID As Integer) As Integer

		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to update record"
		Dim errormessage2 As String = "Failed to update number"
		Dim newNumber As String()

		' Same list as in CreateRecord. Removal again changes the caller's dictionary, so a caller
		' reusing it afterwards finds these keys gone.
		Dim restrictedProperties As String() = {"entityType", "ID", "Number1", "Number2", "Number3", "Number4", "Number5", "Number6", "Diagram_FFBD", "Diagram_Interfaces", "FFBDLock_hide", "InterfaceLock_hide"}

		For Each prop As String In restrictedProperties
			If myProperties.Keys.Contains(prop) Then
				myProperties.Remove(prop)
			End If
		Next
		For Each prop In myProperties.Where(Function(x) x.Key.Contains("calc")).ToList
			myProperties.Remove(prop.Key)
		Next
		SQLquery = String.Format("UPDATE [{0}] SET  ", dataTableName)
		If myProperties.Count > 0 Then
			For Each prop As String In myProperties.Keys
				SQLquery += String.Format("[{0}]=@{0}, ", prop)
			Next
			' The loop leaves a trailing ", ", which is cut here. For example, "[Name]=@Name,
			' [Description]=@Description, " becomes "[Name]=@Name, [Description]=@Description"
			' before the WHERE is appended.
			SQLquery = SQLquery.Remove(SQLquery.Length - 2, 2)
		End If
		SQLquery += String.Format(" WHERE ID={0}", ID)

		Try
			If DBAccess Then
				myAccess.ExecuteWithPropertiesAccess(SQLquery, myProperties, errormessage)
			Else
				mySQLServer.ExecuteWithPropertiesSQLServer(SQLquery, myProperties, errormessage)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

		' The Number parts are written by a second statement, so they come from splitting the
		' number text rather than from dictionary entries.
		SQLquery = String.Format("UPDATE [{0}] SET  ", dataTableName)
		SQLquery += "Number1 = @Number1, Number2=@Number2, Number3=@Number3, Number4=@Number4, Number5=@Number5, Number6=@Number6 "
		SQLquery += String.Format(" WHERE ID = {0}", ID)
		' "Number" is not in the restricted list, so it survives the stripping and must be
		' present, or the lookup throws. Splitting "1.2.3" on '.' gives {"1", "2", "3"}, and that
		' array is passed as is to the helper.
		newNumber = myProperties("Number").ToString.Split(New Char() {"."c})
		Try
			If DBAccess Then
				myAccess.UpdateNumberAccess(SQLquery, errormessage2, newNumber)
			Else
				mySQLServer.UpdateNumberSQLServer(SQLquery, errormessage2, newNumber)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Reached only after both updates succeed. A failure in either throws first, so the
		' version is not bumped for a failed update.
		Return IncrementClassVersion(dataTableName)
	End Function
	''' <summary>
	''' Asks the helper to advance the version stored for entityType and returns the value it
	''' reports.
	''' </summary>
	Public Function IncrementClassVersion(ByVal entityType As String) As Integer
		Dim newVersion As Integer
		Try
			If DBAccess Then
				newVersion = myAccess.UpdateClassVersion(entityType)
			Else
				newVersion = mySQLServer.UpdateClassVersion(entityType)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return newVersion
	End Function

	''' <summary>
	''' Deletes the row by ID only. Link rows that name this ID are not touched here.
	''' </summary>
	Public Sub DeleteRecord(dataTableName As String, ID As Integer)
		Dim SQLquery As String = String.Format("DELETE FROM [{0}] WHERE  ID = {1}", dataTableName, ID)
		Dim errormessage As String = "Failed to delete record"
		Try
			If DBAccess Then
				myAccess.SetToAccess(SQLquery, errormessage)
			Else
				mySQLServer.SetToSQLServer(SQLquery, errormessage)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Returns the child records linked to parent row ID through the link table that GetLinkTable
	''' finds. With restrictedFields, only Number, Name and ID come back. Otherwise every child
	''' column does, minus the Diagram columns.
	''' </summary>
	Public Function GetRelatedRecords(parentTable As String, child As String, childTable As String, ID As String, Optional restrictedFields As Boolean = False) As DataTable
		Dim propertiesClause As String = "*"
		Dim criteriaClause As String = ""
		Dim orderClause As String = ""
		Dim fromClause As String = ""
		Dim LinkTable As String = ""
		Dim myDataTable As New DataTable

		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to get related records"
		Dim ParentColumn As String = "ParentID"
		Dim ChildColumn As String = "ChildID"

		Try
			LinkTable = GetLinkTable(parentTable, child)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

		' A link table may store a pair in either direction. For different tables, a link table
		' whose name starts with "Link" plus the child table holds the pair reversed, so ParentID
		' and ChildID swap roles. For example, parent A, child B and link table LinkBA gives
		' Parent.ID = LinkBA.ChildID and LinkBA.ParentID = Child.ID.
		If Not parentTable = childTable Then
			If LinkTable Like "Link" & childTable & "*" Then
				ParentColumn = "ChildID"
				ChildColumn = "ParentID"
			End If
		ElseIf parentTable = childTable Then
			' For a table linked to itself, Link<T><T> and Link<T><child> keep the default
			' direction, and any other name swaps the columns. The two empty branches leave
			' ParentID/ChildID as they are.
			If LinkTable = "Link" & parentTable & childTable Then

			ElseIf LinkTable = "Link" & parentTable & child Then

			Else
				ParentColumn = "ChildID"
				ChildColumn = "ParentID"
			End If
		End If

		orderClause = "Child.Number1, Child.Number2, Child.Number3, Child.Number4, Child.Number5, Child.Number6"

		If restrictedFields Then
			propertiesClause = "Child.Number, Child.Name, Child.ID"
		Else
			propertiesClause = "Child.*"
		End If

		' ID arrives as a string and is pasted in unquoted, so it must be numeric text.
		criteriaClause = String.Format("Parent.ID = {0}", ID)
		' Parent joins the link table on ParentColumn, and the link table joins Child on
		' ChildColumn. The parentheses around the first join are the form Access needs for chained
		' joins, and SQL Server accepts them as well.
		fromClause = String.Format("([{0}] AS Parent INNER JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, LinkTable, ParentColumn)
		fromClause += String.Format("INNER JOIN [{0}] AS Child ON [{1}].{2}=Child.ID ", childTable, LinkTable, ChildColumn)
		SQLquery = String.Format("SELECT {0} FROM {1} WHERE {2} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			Else
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		For i As Integer = myDataTable.Columns.Count - 1 To 0 Step -1
			If myDataTable.Columns(i).ColumnName Like "Diagram*" Then
				myDataTable.Columns.Remove(myDataTable.Columns(i))
			End If
		Next
		Return myDataTable
	End Function

	''' <summary>
	''' Returns the Number, Name and ID of every record that holds ID as a child in the self-link
	''' table, named Link&lt;T&gt;&lt;T&gt; (LinkTT for table T). No schema lookup or column swap is
	''' made, so the link is always read from ParentID to ChildID.
	''' </summary>
	Public Function GetParentRecords(parentTable As String, ID As String) As DataTable
		Dim propertiesClause As String = "*"
		Dim criteriaClause As String = ""
		Dim orderClause As String = ""
		Dim fromClause As String = ""
		Dim LinkTable As String = "Link" & parentTable & parentTable
		Dim myDataTable As New DataTable

		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to get parent records"
		Dim ParentColumn As String = "ParentID"
		Dim ChildColumn As String = "ChildID"

		orderClause = "Child.Number1, Child.Number2, Child.Number3, Child.Number4, Child.Number5, Child.Number6"
		propertiesClause = "Parent.Number, Parent.Name, Parent.ID"

		criteriaClause = String.Format("Child.ID = {0}", ID)
		fromClause = String.Format("([{0}] AS Parent INNER JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, LinkTable, ParentColumn)
		fromClause += String.Format("INNER JOIN [{0}] AS Child ON [{1}].{2}=Child.ID ", parentTable, LinkTable, ChildColumn)
		SQLquery = String.Format("SELECT {0} FROM {1} WHERE {2} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			Else
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return myDataTable
	End Function

	''' <summary>
	''' Creates a new table named baselineName holding a snapshot of parent rows and their linked
	''' children. The LEFT JOINs keep parents with no links, and their child columns are NULL.
	''' </summary>
	Public Sub CreateAllocatedbaseline(relationship As String, parentTable As String, child As String, childTable As String, baselineName As String)
		Dim propertiesClause As String = "*"
		Dim criteriaClause As String = ""
		Dim orderClause As String = ""
		Dim fromClause As String = ""
		Dim LinkTable As String = ""
		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to get related records"
		Dim ParentColumn As String = "ParentID"
		Dim ChildColumn As String = "ChildID"

		Try
			LinkTable = GetLinkTable(parentTable, child)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

		If LinkTable Like "Link" & childTable & "*" Then
			ParentColumn = "ChildID"
			ChildColumn = "ParentID"
		End If

		orderClause = "Parent.Number1, Parent.Number2, Parent.Number3, Parent.Number4, Parent.Number5, Parent.Number6"

		' Columns are renamed by table. For example, parent Fn and child Cmp give Fn_Number,
		' Fn_Name, Fn_Description, Cmp_Number and Cmp_Name, plus the parent's Number1 to Number6.
		propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child.Number AS " & childTable & "_Number, Child.Name AS " & childTable & "_Name, Parent.Number1 AS Number1, Parent.Number2 AS Number2, Parent.Number3 AS Number3, Parent.Number4 AS Number4, Parent.Number5 AS Number5, Parent.Number6 AS Number6"

		criteriaClause = "1=1"
		fromClause = String.Format("([{0}] AS Parent LEFT JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, LinkTable, ParentColumn)
		fromClause += String.Format("LEFT JOIN [{0}] AS Child ON [{1}].{2}=Child.ID ", childTable, LinkTable, ChildColumn)
		' SELECT ... INTO makes the new table from the joined rows. The statement runs through the
		' read helpers, and the table they return is not kept.
		SQLquery = String.Format("SELECT {0} INTO {4} FROM {1} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause, baselineName)
		Try
			If DBAccess Then
				myAccess.GetFromAccess(SQLquery, errormessage)
			Else
				mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Builds one row per combination of a parent and its linked records in up to four child
	''' relations. Each relation adds a link-table join and a child-table join, all LEFT JOINs, so
	''' parents without links still appear once with NULL child columns.
	''' </summary>
	Public Function AllLinkedRecords2(parentTable As String, child1 As String, childTable1 As String, Optional child2 As String = "", Optional childTable2 As String = "", Optional child3 As String = "", Optional childTable3 As String = "", Optional child4 As String = "", Optional childTable4 As String = "") As DataTable
		Dim propertiesClause As String = "*"
		Dim criteriaClause As String = ""
		Dim orderClause As String = ""
		Dim fromClause As String = ""
		Dim linkTable1 As String = ""
		Dim linkTable2 As String = ""
		Dim linkTable3 As String = ""
		Dim linkTable4 As String = ""
		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to get related records"
		Dim ParentColumn1 As String = "ParentID"
		Dim ParentColumn2 As String = "ParentID"
		Dim ParentColumn3 As String = "ParentID"
		Dim ParentColumn4 As String = "ParentID"
		Dim ChildColumn1 As String = "ChildID"
		Dim ChildColumn2 As String = "ChildID"
		Dim ChildColumn3 As String = "ChildID"
		Dim ChildColumn4 As String = "ChildID"
		Dim myDataTable As New DataTable

		' Repeated children are blanked so the same relation is not joined twice. An earlier slot
		' always wins over a later one.
		If child2 = child1 Then
			child2 = ""
			childTable2 = ""
		End If
		If child3 = child1 Then
			child3 = ""
			childTable3 = ""
		End If
		If child4 = child1 Then
			child4 = ""
			childTable4 = ""
		End If
		If child3 = child2 Then
			child3 = ""
			childTable3 = ""
		End If
		If child4 = child2 Then
			child4 = ""
			childTable4 = ""
		End If
		If child4 = child3 Then
			child4 = ""
			childTable4 = ""
		End If
		' Moves filled slots toward the front so the branches below can test child2, child3 and
		' child4 in order. For example, X, X, Y, "" becomes X, "", Y, "" after blanking, then X,
		' Y, "", "" after these shifts.
		If child1 = "" Then
			child1 = child2
			child2 = child3
			child3 = child4
			child4 = ""
			childTable1 = childTable2
			childTable2 = childTable3
			childTable3 = childTable4
			childTable4 = ""
		End If
		If child2 = "" Then
			child2 = child3
			child3 = child4
			child4 = ""
			childTable2 = childTable3
			childTable3 = childTable4
			childTable4 = ""
		End If
		If child3 = "" Then
			child3 = child4
			child4 = ""
			childTable3 = childTable4
			childTable4 = ""
		End If

		Try
			linkTable1 = GetLinkTable(parentTable, child1)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Same direction test as in AllLinkedRecords, repeated for each filled slot with its own
		' link table.
		If linkTable1 Like "Link" & childTable1 & "*" Then
			ParentColumn1 = "ChildID"
			ChildColumn1 = "ParentID"
		End If
		If child2 <> "" Then
			Try
				linkTable2 = GetLinkTable(parentTable, child2)
			Catch ex As Exception
				Throw New Exception(ex.Message)
			End Try
			If linkTable2 Like "Link" & childTable2 & "*" Then
				ParentColumn2 = "ChildID"
				ChildColumn2 = "ParentID"
			End If
		End If

		If child3 <> "" Then
			Try
				linkTable3 = GetLinkTable(parentTable, child3)
			Catch ex As Exception
				Throw New Exception(ex.Message)
			End Try
			If linkTable3 Like "Link" & childTable3 & "*" Then
				ParentColumn3 = "ChildID"
				ChildColumn3 = "ParentID"
			End If
		End If
		If child4 <> "" Then
			Try
				linkTable4 = GetLinkTable(parentTable, child4)
			Catch ex As Exception
				Throw New Exception(ex.Message)
			End Try
			If linkTable4 Like "Link" & childTable4 & "*" Then
				ParentColumn4 = "ChildID"
				ChildColumn4 = "ParentID"
			End If
		End If

		orderClause = "Parent.Number1, Parent.Number2, Parent.Number3, Parent.Number4, Parent.Number5, Parent.Number6"

		If child2 = "" Then
			' When a child table is the parent table itself, that child's aliases get a "2" suffix
			' so the names do not clash. For example, parent T with child T gives T_Number for the
			' parent and T2_Number for the child.
			If parentTable = childTable1 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child.Number AS " & childTable1 & "2_Number, Child.Name AS " & childTable1 & "2_Name"
			Else
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child.Number AS " & childTable1 & "_Number, Child.Name AS " & childTable1 & "_Name"
			End If

			criteriaClause = "1=1"
			fromClause = String.Format("([{0}] AS Parent LEFT JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, linkTable1, ParentColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child ON [{1}].{2}=Child.ID ", childTable1, linkTable1, ChildColumn1)
			SQLquery = String.Format("SELECT {0} FROM {1} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		ElseIf child3 = "" Then
			If parentTable = childTable1 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "2_Number, Child1.Name AS " & childTable1 & "2_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name "
			ElseIf parentTable = childTable2 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "2_Number, Child2.Name AS " & childTable2 & "2_Name "
			Else
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name "
			End If

			criteriaClause = "1=1"
			' Every link table joins on Parent.ID directly, not through the previous child. A
			' parent with 2 links in the first relation and 3 in the second therefore yields 2 × 3
			' = 6 rows. Two relations need three opening parentheses, one for each join except the
			' last.
			fromClause = String.Format("((([{0}] AS Parent LEFT JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, linkTable1, ParentColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child1 ON [{1}].{2}=Child1.ID) ", childTable1, linkTable1, ChildColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] ON Parent.ID=[{0}].{1}) ", linkTable2, ParentColumn2)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child2 ON [{1}].{2}=Child2.ID ", childTable2, linkTable2, ChildColumn2)
			SQLquery = String.Format("SELECT {0} FROM {1} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		ElseIf child4 = "" Then
			If parentTable = childTable1 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "2_Number, Child1.Name AS " & childTable1 & "2_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name "
			ElseIf parentTable = childTable2 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "2_Number, Child2.Name AS " & childTable2 & "2_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name "
			ElseIf parentTable = childTable3 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "2_Number, Child3.Name AS " & childTable3 & "2_Name "
			Else
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name "
			End If

			criteriaClause = "1=1"
			' Three relations mean six joins, so five opening parentheses, each closed after one
			' join except the last.
			fromClause = String.Format("((((([{0}] AS Parent LEFT JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, linkTable1, ParentColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child1 ON [{1}].{2}=Child1.ID) ", childTable1, linkTable1, ChildColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] ON Parent.ID=[{0}].{1}) ", linkTable2, ParentColumn2)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child2 ON [{1}].{2}=Child2.ID) ", childTable2, linkTable2, ChildColumn2)
			fromClause += String.Format("LEFT JOIN [{0}] ON Parent.ID=[{0}].{1}) ", linkTable3, ParentColumn3)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child3 ON [{1}].{2}=Child3.ID ", childTable3, linkTable3, ChildColumn3)
			SQLquery = String.Format("SELECT {0} FROM {1} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		Else
			If parentTable = childTable1 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "2_Number, Child1.Name AS " & childTable1 & "2_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name, Child4.Number AS " & childTable4 & "_Number, Child4.Name AS " & childTable4 & "_Name "
			ElseIf parentTable = childTable2 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "2_Number, Child2.Name AS " & childTable2 & "2_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name, Child4.Number AS " & childTable4 & "_Number, Child4.Name AS " & childTable4 & "_Name "
			ElseIf parentTable = childTable3 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "2_Number, Child3.Name AS " & childTable3 & "2_Name, Child4.Number AS " & childTable4 & "_Number, Child4.Name AS " & childTable4 & "_Name "
			ElseIf parentTable = childTable4 Then
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name, Child4.Number AS " & childTable4 & "2_Number, Child4.Name AS " & childTable4 & "2_Name "
			Else
				propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child1.Number AS " & childTable1 & "_Number, Child1.Name AS " & childTable1 & "_Name, Child2.Number AS " & childTable2 & "_Number, Child2.Name AS " & childTable2 & "_Name, Child3.Number AS " & childTable3 & "_Number, Child3.Name AS " & childTable3 & "_Name, Child4.Number AS " & childTable4 & "_Number, Child4.Name AS " & childTable4 & "_Name "
			End If

			criteriaClause = "1=1"
			' Four relations mean eight joins, so seven opening parentheses, closed after each
			' join but the final one.
			fromClause = String.Format("((((((([{0}] AS Parent LEFT JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, linkTable1, ParentColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child1 ON [{1}].{2}=Child1.ID) ", childTable1, linkTable1, ChildColumn1)
			fromClause += String.Format("LEFT JOIN [{0}] ON Parent.ID=[{0}].{1}) ", linkTable2, ParentColumn2)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child2 ON [{1}].{2}=Child2.ID) ", childTable2, linkTable2, ChildColumn2)
			fromClause += String.Format("LEFT JOIN [{0}] ON Parent.ID=[{0}].{1}) ", linkTable3, ParentColumn3)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child3 ON [{1}].{2}=Child3.ID) ", childTable3, linkTable3, ChildColumn3)
			fromClause += String.Format("LEFT JOIN [{0}] ON Parent.ID=[{0}].{1}) ", linkTable4, ParentColumn4)
			fromClause += String.Format("LEFT JOIN [{0}] AS Child4 ON [{1}].{2}=Child4.ID ", childTable4, linkTable4, ChildColumn4)
			SQLquery = String.Format("SELECT {0} FROM {1} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		End If
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			Else
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return myDataTable
	End Function

	''' <summary>
	''' Single-relation form of AllLinkedRecords2. It returns every parent row with the Number and
	''' Name of each linked child, or NULLs when it has none, ordered by the parent's Number parts.
	''' </summary>
	Public Function AllLinkedRecords(parentTable As String, child As String, childTable As String, relationship As String) As DataTable
		Dim propertiesClause As String = "*"
		Dim criteriaClause As String = ""
		Dim orderClause As String = ""
		Dim fromClause As String = ""
		Dim LinkTable As String = ""
		Dim SQLquery As String = ""
		Dim errormessage As String = "Failed to get related records"
		Dim ParentColumn As String = "ParentID"
		Dim ChildColumn As String = "ChildID"
		Dim myDataTable As New DataTable

		Try
			LinkTable = GetLinkTable(parentTable, child)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

		' As in CreateAllocatedbaseline, a link table named "Link" plus the child table followed
		' by anything is read with ParentID and ChildID swapped.
		If LinkTable Like "Link" & childTable & "*" Then
			ParentColumn = "ChildID"
			ChildColumn = "ParentID"
		End If

		orderClause = "Parent.Number1, Parent.Number2, Parent.Number3, Parent.Number4, Parent.Number5, Parent.Number6"

		' A self-relation gets the "2" suffix on the child aliases so they differ from the
		' parent's column names.
		If parentTable = childTable Then
			propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child.Number AS " & childTable & "2_Number, Child.Name AS " & childTable & "2_Name"
		Else
			propertiesClause = "Parent.Number AS " & parentTable & "_Number, Parent.Name AS " & parentTable & "_Name, Parent.Description AS " & parentTable & "_Description, Child.Number AS " & childTable & "_Number, Child.Name AS " & childTable & "_Name"
		End If

		criteriaClause = "1=1"
		fromClause = String.Format("([{0}] AS Parent LEFT JOIN [{1}] ON Parent.ID=[{1}].{2}) ", parentTable, LinkTable, ParentColumn)
		fromClause += String.Format("LEFT JOIN [{0}] AS Child ON [{1}].{2}=Child.ID ", childTable, LinkTable, ChildColumn)
		SQLquery = String.Format("SELECT {0} FROM {1} ORDER BY {3}", propertiesClause, fromClause, criteriaClause, orderClause)
		Try
			If DBAccess Then
				myDataTable = myAccess.GetFromAccess(SQLquery, errormessage)
			Else
				myDataTable = mySQLServer.GetFromSQLServer(SQLquery, errormessage, False)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return myDataTable
	End Function

	''' <summary>
	''' Finds the link table for a parent table and a child relation in the schema of a fresh
	''' SchemaData built from cnString. Returns the LinkTable value of the first matching row, or an
	''' empty string when no row matches.
	''' </summary>
	Public Function GetLinkTable(parentTable As String, child As String, Optional polling As Boolean = False) As String
		Dim SQLquery As String = ""
		Dim myDataTable As DataTable
		Dim DSchema As New SchemaData(cnString)

		' This is a DataView RowFilter expression, not SQL. Both values are wrapped as string
		' literals.
		SQLquery = String.Format("Category='{0}' AND [Child]='{1}'", parentTable, child)
		DSchema.sysSchema.DefaultView.RowFilter = SQLquery
		' ToTable copies the filtered rows, so the result does not change when the filter is
		' cleared below.
		myDataTable = DSchema.sysSchema.DefaultView.ToTable

		Try

			If myDataTable.Rows.Count > 0 Then
				' CStr throws on a DBNull LinkTable value, and the Catch rethrows that with its
				' message.
				Return CStr(myDataTable.Rows(0)("LinkTable"))
			Else
				Return ""
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		Finally
			' Runs in Finally so the view is left unfiltered even when reading the row throws.
			DSchema.sysSchema.DefaultView.RowFilter = String.Empty
		End Try
	End Function

	''' <summary>
	''' Returns whatever the active helper reports for tableName.
	''' </summary>
	Public Function TableExists(tableName As String) As Boolean
		Dim errormessage As String = "Failed to check if table exists"
		Dim returnValue As Boolean
		Try
			If DBAccess Then
				returnValue = myAccess.TableExistsAccess(tableName, errormessage)
			Else
				returnValue = mySQLServer.TableExistsSQLServer(tableName, errormessage)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return returnValue
	End Function
	''' <summary>
	''' No WHERE clause: every row is removed, but the table itself remains.
	''' </summary>
	Public Sub DeleteAllRecords(tablename As String)
		Dim SQLquery As String = String.Format("DELETE FROM [{0}] ", tablename)
		Dim errormessage As String = "Failed to delete all records"
		Try
			If DBAccess Then
				myAccess.SetToAccess(SQLquery, errormessage)
			Else
				mySQLServer.SetToSQLServer(SQLquery, errormessage)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Counts the rows of the self-link table that name ID as child, which is how many times the
	''' record sits under a parent of its own type. For table T and ID 5, the query counts LinkTT
	''' rows with ChildID=5.
	''' </summary>
	Public Function GetNumCopies(ByVal tablename As String, ByVal ID As Integer) As Integer
		Dim SQLquery As String = String.Format("SELECT COUNT (ChildID) FROM Link{0}{0} WHERE ChildID={1}", tablename, ID)
		Dim errormessage As String = "Failed to check number of copies"
		Dim numCopies As Integer
		Try
			If DBAccess Then
				numCopies = myAccess.ScalarAccess(SQLquery, errormessage)
			Else
				numCopies = mySQLServer.ScalarSQLServer(SQLquery, errormessage)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return numCopies
	End Function

	''' <summary>
	''' Runs the same count as GetNumCopies. The helper's result is stored in a Boolean, and polling
	''' reaches only the SQL Server helper.
	''' </summary>
	Public Function IsTopNode(ByVal tablename As String, ByVal ID As Integer, Optional ByVal polling As Boolean = False) As Boolean
		Dim SQLquery As String = String.Format("SELECT COUNT (ChildID) FROM Link{0}{0} WHERE ChildID={1}", tablename, ID)
		Dim errormessage As String = "Failed to check for top node"
		Dim topNode As Boolean = False
		Try
			If DBAccess Then
				topNode = myAccess.ExecuteScalarAccess(SQLquery, errormessage)
			Else
				topNode = mySQLServer.ExecuteScalarSQLServer(SQLquery, errormessage, polling)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return topNode
	End Function

	''' <summary>
	''' SELECT INTO creates newName with the columns and all rows of tablename.
	''' </summary>
	Public Sub CopyTable(ByVal tablename As String, ByVal newName As String)
		Dim SQLquery As String = String.Format("SELECT * INTO [{0}] FROM [{1}]", newName, tablename)
		Dim errormessage As String = "Failed to check for top node"
		Try
			If DBAccess Then
				myAccess.SetToAccess(SQLquery, errormessage)
			Else
				mySQLServer.SetToSQLServer(SQLquery, errormessage)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Reads &lt;diagramType&gt;Lock_hide for one row and returns True only when it equals 1;
	''' "FFBD" reads FFBDLock_hide. On SQL Server the value is read over a connection opened here
	''' from cnString rather than through the helper. A NULL value makes CInt throw, and that is
	''' rethrown.
	''' </summary>
	Public Function GetDiagramLock(diagramType As String, cls As String, ID As Integer) As Boolean
		'  Get FFBDLock_hide value of an diagram
		Dim cmdstring As String

		cmdstring = String.Format("SELECT {0}Lock_hide FROM  [{1}] WHERE ID={2}", diagramType, cls, ID)
		Try
			If DBAccess Then
				Return myAccess.ScalarAccess(cmdstring, "Error getting diagram lock value") = 1
			Else
				Using cn As New SqlConnection(cnString)
					cn.Open()
					Using cmd As New SqlCommand("", cn)
						cmd.CommandText = cmdstring
						Return CInt(cmd.ExecuteScalar()) = 1
					End Using
				End Using
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)

		Finally
		End Try

	End Function

	''' <summary>
	''' Writes 1 or 0 into &lt;diagramType&gt;Lock_hide for one row. Unlike most methods here it
	''' does not throw: any failure returns False, so callers must check the result.
	''' </summary>
	Public Function SetDiagramLock(diagramType As String, cls As String, ID As Integer, lock As Boolean) As Boolean
		Dim lockValue As Integer
		Dim cmdstring As String
		Dim message As String
		lockValue = 0
		If lock Then
			lockValue = 1
		End If

		message = "Error setting FFBD Diagram lock value."
		cmdstring = String.Format("UPDATE [{0}] SET {1}Lock_hide={2} where ID={3}", cls, diagramType, lockValue, ID)
		Try
			If DBAccess Then
				myAccess.SetToAccess(cmdstring, message)
			Else
				mySQLServer.SetToSQLServer(cmdstring, message)
			End If
			' Reached only when the helper returned without throwing.
			Return True
		Catch
			Return False
		Finally
		End Try
	End Function
	''' <summary>
	''' Reads the column named className from sysTableVersions. ExecuteScalar yields the value from
	''' the first row returned.
	''' </summary>
	Public Function GetClassVersion(ByVal className As String) As Integer
		Dim cmdstring As String
		Dim errormessage As String = "Failed to get class version"

		cmdstring = String.Format("SELECT [{0}] FROM  sysTableVersions", className)
		Try
			If DBAccess Then
				Return myAccess.ScalarAccess(cmdstring, errormessage)
			Else
				Using cn As New SqlConnection(cnString)
					cn.Open()
					Using cmd As New SqlCommand("", cn)
						cmd.CommandText = cmdstring
						Return CInt(cmd.ExecuteScalar())
					End Using
				End Using
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)

		Finally
		End Try

	End Function
	''' <summary>
	''' Makes the same helper call as IncrementClassVersion and returns the version it reports.
	''' </summary>
	Public Function SetClassVersion(ByVal className As String) As Integer
		Try
			If DBAccess Then
				Return myAccess.UpdateClassVersion(className)
			Else
				Return mySQLServer.UpdateClassVersion(className)
			End If

		Catch ex As Exception
			Throw New Exception(ex.Message)
		Finally
		End Try

	End Function
	''' <summary>
	''' Registers a login through the SQL Server helper. With OLE DB nothing happens, and any
	''' exception is caught by the empty Catch, so callers never see a failure.
	''' </summary>
	Public Sub AdduserName(ByVal login As String)
		Try
			If DBAccess Then

			Else
				mySQLServer.AddUserName(login)
			End If

		Catch ex As Exception
		Finally
		End Try

	End Sub

End Class
