' Reads and edits a schema that is stored as rows in sysSchema and sysCombo tables, on either an
' Access (OLE DB) or a SQL Server database. The string constructor picks the backend, sets one of
' two flags and caches both tables in memory. Every lookup (categories, relations, child maps,
' combo lists) is rebuilt from that cache on each call, with rows sorted by Rank. The editing
' methods send DDL and DML straight to the database through whichever flag is set.
' DeleteRelationship, AddRelationship and ChangeRank reload the sysSchema cache afterwards; the
' other editors leave it as it was. Every name is bracket-quoted and every text value has its
' quotes doubled by two shared helpers before it is spliced into SQL.
Imports System.Data.OleDb
Imports System.Data.SqlClient
''' <summary>
''' Every public method branches on DBAccess/DBSQLServer. When neither flag is set, every If/ElseIf
''' falls through and no database work is done.
''' </summary>
Public Class SchemaData
    ''' <summary>
    ''' Used only for the TableExists checks in DeleteRelationship and AddRelationship.
    ''' </summary>
    Dim myData As DataRecord
    ''' <summary>
    ''' Assigned only on the SQL Server path of the constructor. It stays Nothing when the database
    ''' is Access.
    ''' </summary>
    Dim mySQLServer As SQLServer
    ''' <summary>
    ''' Assigned only on the Access path of the constructor. Its conn is shared by every
    ''' OleDbCommand in this class, and none of them opens or closes it.
    ''' </summary>
    Dim myAccess As OLEDBAccess
    ''' <summary>
    ''' In-memory copy of sysSchema. Every lookup method reads from this copy, not from the
    ''' database, so it is only as fresh as the last reload.
    ''' </summary>
    Public sysSchema As DataTable
    ''' <summary>
    ''' In-memory copy of sysCombo, read by GetComboList. AddProperty never refreshes it.
    ''' </summary>
    Dim sysCombo As DataTable
    ''' <summary>
    ''' Kept so that each SQL Server operation can open its own short-lived SqlConnection inside a
    ''' Using block.
    ''' </summary>
    Dim cnString As String
    ''' <summary>
    ''' At most one of the two flags is True. The string constructor sets exactly one; the
    ''' parameterless constructor leaves both False.
    ''' </summary>
    Dim DBAccess As Boolean = False
    Dim DBSQLServer As Boolean = False

    'Metadata Properties
    Public ReadOnly Property categories(Optional ByVal polling As Boolean = False) As List(Of String)
        Get
            Try
                ' Recomputed from the cache on every read. The wrapper keeps only the message, so
                ' the original exception type and stack trace are lost to callers.
                Return GetCategories()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Distinct Relationship names across all categories, in rank order.
    ''' </summary>
    Public ReadOnly Property relationList As List(Of String)
        Get
            Try
                Return GetRelationList()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Maps each category to a dictionary of relationship name to Child, rebuilt on every read.
    ''' </summary>
    Public ReadOnly Property relations As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Try
                Return GetRelations()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Maps each category to a dictionary of Child to ChildTable. It is used only by the public
    ''' GetChildMap overload.
    ''' </summary>
    Private ReadOnly Property childMap As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Try
                Return GetChildMap()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Table names returned by the backend helper, taken from its TABLE_NAME column.
    ''' </summary>
    Public ReadOnly Property baselines As List(Of String)
        Get
            Try
                Return GetBaselines()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Both tables are downloaded immediately, so a failure to reach the database surfaces here
    ''' rather than at the first lookup.
    ''' </summary>
    Public Sub New(ByVal _cnString As String)
        'Create datarecord to check which database (SQLServer or Access)
        cnString = _cnString
        myData = New DataRecord(_cnString)
        ' OLE DB connection strings carry a Provider keyword and SqlClient strings do not, so the
        ' presence of that text alone decides the backend.
        If _cnString.Contains("Provider") Then
            myAccess = New OLEDBAccess(_cnString)
            ' The Access helper is pointed at a connection held by AccessConnection. Every later
            ' Access command in this class runs on that same object.
            myAccess.conn = AccessConnection.connAccess
            sysSchema = myAccess.GetFromAccess("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.")
            sysCombo = myAccess.GetFromAccess("SELECT * FROM [sysCombo]", "Error downloading sysCombo table.")
            DBAccess = True
        Else
            mySQLServer = New SQLServer(_cnString)
            ' The flag is set before the downloads, so it is already True if one of them throws.
            DBSQLServer = True
            sysSchema = mySQLServer.GetFromSQLServer("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.", False)
            sysCombo = mySQLServer.GetFromSQLServer("SELECT * FROM [sysCombo]", "Error downloading sysCombo table.", False)
        End If
    End Sub
    ''' <summary>
    ''' Leaves every field Nothing and both flags False. Editing and upgrade methods then do
    ''' nothing, and lookups fail on the Nothing cache.
    ''' </summary>
    Public Sub New()
        DBAccess = False
        DBSQLServer = False
    End Sub

    ''' <summary>
    ''' Reloads both caches through myAccess, which exists only after the Access path of the string
    ''' constructor has run.
    ''' </summary>
    Public Sub ReadData()
        sysSchema = myAccess.GetFromAccess("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.")
        sysCombo = myAccess.GetFromAccess("SELECT * FROM [sysCombo]", "Error downloading sysCombo table.")
    End Sub

    ''' <summary>
    ''' Returns the distinct categories in ascending Rank order, so callers can present entities in
    ''' rank sequence.
    ''' </summary>
    Private Function GetCategories() As List(Of String)

        Dim sysData As DataTable = Nothing
        Dim drSys() As DataRow
        Dim ctList As New List(Of String)

        ' An empty filter selects every row, sorted by Rank. When the table has no rows,
        ' CopyToDataTable throws InvalidOperationException, so an empty sysSchema fails here.
        drSys = sysSchema.Select("", "Rank")
        sysData = drSys.CopyToDataTable()
        ' The distinct projection keeps the first occurrence of each Category in the copied order.
        ' For example, rows (1,A),(1,A),(2,B),(3,A) give [A, B].
        sysData = sysData.DefaultView.ToTable(True, "Category")

        If sysData.Rows.Count > 0 Then
            For i As Integer = 0 To sysData.Rows.Count - 1
                ctList.Add(sysData.Rows(i)("Category"))
            Next
        End If

        Return ctList

    End Function

    ''' <summary>
    ''' With neither backend flag set, data stays an empty DataTable and an empty list is returned.
    ''' </summary>
    Private Function GetBaselines() As List(Of String)

        Dim bls As New List(Of String)
        Dim data As New DataTable

        If DBAccess Then
            Try
                data = myAccess.GetBaselineTablesAccess
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        ElseIf DBSQLServer Then
            Try
                data = mySQLServer.GetBaselineTablesSQLServer
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

        If data.Rows.Count > 0 Then
            For i As Integer = 0 To data.Rows.Count - 1
                ' Each name is read from the TABLE_NAME column of whatever table the backend
                ' helper returns.
                bls.Add(data.Rows(i)("TABLE_NAME"))
            Next
        End If

        Return bls
    End Function

    ''' <summary>
    ''' Builds category → (Relationship → Child) for every category, including categories that have
    ''' no rows of their own after filtering (their inner dictionary is empty).
    ''' </summary>
    Private Function GetRelations(Optional ByVal polling As Boolean = False) As Dictionary(Of String, Dictionary(Of String, String))

        Dim rels As New Dictionary(Of String, Dictionary(Of String, String))

        Dim ctgRels As Dictionary(Of String, String)
        Dim sysData As DataTable = Nothing
        Dim drSys() As DataRow
        ' The secondary sort on Relationship fixes the insertion order inside each category:
        ' alphabetical within equal Rank.
        drSys = sysSchema.Select("", "Rank, Relationship")
        sysData = drSys.CopyToDataTable()

        ' Reading the categories property runs GetCategories again, so the outer keys are in rank
        ' order.
        For Each ctg As String In categories(polling)
            ctgRels = New Dictionary(Of String, String)
            If sysData.Rows.Count > 0 Then
                For i As Integer = 0 To sysData.Rows.Count - 1
                    ' Dictionary.Add throws ArgumentException on a repeated key, so each
                    ' Relationship name must be unique within its Category. AddRelationship keeps
                    ' this by appending a count suffix.
                    If sysData.Rows(i)("Category") = ctg Then
                        'Add relationships to temp variable
                        ctgRels.Add(sysData.Rows(i)("Relationship"), sysData.Rows(i)("Child"))
                    End If
                Next
            End If
            ' Each category key is added once because GetCategories already returned distinct
            ' values.
            rels.Add(ctg, ctgRels)
            ctgRels = Nothing
        Next

        'Return values
        Return rels
    End Function

    ''' <summary>
    ''' Distinct Relationship values in the order they first appear among the Rank-sorted rows.
    ''' </summary>
    Private Function GetRelationList() As List(Of String)

        Dim sysData As New DataTable("Schema")
        Dim lst As New List(Of String)

        Dim drSys() As DataRow
        drSys = sysSchema.Select("", "Rank")
        ' An empty sysSchema throws at this copy, so row 0 below always exists.
        sysData = drSys.CopyToDataTable()

        ' The first row is seeded directly and the loop starts at index 1. Example: Relationship
        ' values Comprises, Input, Comprises give [Comprises, Input].
        lst.Add(sysData.Rows(0)("Relationship"))

        If sysData.Rows.Count > 0 Then
            For i As Integer = 1 To sysData.Rows.Count - 1
                ' List.Contains is a linear scan, so this is quadratic in the row count. That is
                ' acceptable for schema-sized tables.
                If Not lst.Contains(sysData.Rows(i)("Relationship")) Then
                    lst.Add(sysData.Rows(i)("Relationship"))
                End If
            Next
        End If

        Return lst

    End Function

    ''' <summary>
    ''' Same outer shape as GetRelations, but keyed by Child with ChildTable as the value, in Rank
    ''' order only.
    ''' </summary>
    Private Function GetChildMap() As Dictionary(Of String, Dictionary(Of String, String))

        Dim sysData As New DataTable("Schema")
        Dim cm As New Dictionary(Of String, Dictionary(Of String, String))

        Dim drSys() As DataRow
        drSys = sysSchema.Select("", "Rank")
        sysData = drSys.CopyToDataTable()

        For Each ctg As String In categories
            Dim MP As New Dictionary(Of String, String)
            If sysData.Rows.Count > 0 Then
                For i As Integer = 0 To sysData.Rows.Count - 1
                    If sysData.Rows(i)("Category") = ctg Then
                        ' Child must be unique within a category, otherwise Add throws. For
                        ' Input/Output rows, Child holds the relationship word, so two Input rows
                        ' in one category would collide.
                        MP.Add(sysData.Rows(i)("Child"), sysData.Rows(i)("ChildTable"))
                    End If
                Next
            End If
            cm.Add(ctg, MP)
            MP = Nothing
        Next

        Return cm

    End Function

    ''' <summary>
    ''' Looks up the ChildTable recorded for a child inside one category.
    ''' </summary>
    Public Function GetChildMap(ByVal category As String, ByVal child As String) As String
        Dim cm As Dictionary(Of String, String)
        Dim ct As String = Nothing
        Try
            ' The whole map is rebuilt on each call. An unknown category raises
            ' KeyNotFoundException, which is rethrown with only its message.
            cm = childMap.Item(category)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' Keys are unique, so at most one entry matches; the scan is equivalent to a key lookup.
        For Each d As KeyValuePair(Of String, String) In cm
            If d.Key = child Then
                ct = d.Value
            End If
        Next

        ' Returns Nothing, rather than throwing, when the category exists but the child does not.
        If Not ct Is Nothing Then
            Return ct
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns one category's Relationship → Child dictionary from a freshly built map. An unknown
    ''' category throws.
    ''' </summary>
    Public Function Relationships(ByVal category As String, Optional ByVal polling As Boolean = False) As Dictionary(Of String, String)
        Try
            Dim rels As Dictionary(Of String, Dictionary(Of String, String))
            rels = GetRelations()
            Return rels.Item(category)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Forward lookup: relationship name to Child. An unknown category throws; an unknown
    ''' relationship returns Nothing.
    ''' </summary>
    Public Function GetChildObject(ByVal category As String, ByVal relationship As String, Optional ByVal polling As Boolean = False) As String
        Dim rels As Dictionary(Of String, Dictionary(Of String, String))
        Dim dict As Dictionary(Of String, String)
        Try
            rels = GetRelations(polling)
            dict = rels.Item(category)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        If dict.ContainsKey(relationship) Then
            Return dict.Item(relationship)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reverse lookup: Child to relationship name, found by scanning the values.
    ''' </summary>
    Public Function GetRelationship(ByVal category As String, ByVal child As String, Optional ByVal polling As Boolean = False) As String
        Dim rels As Dictionary(Of String, Dictionary(Of String, String))
        Dim dict As Dictionary(Of String, String)
        Dim rel As String = Nothing

        Try
            rels = GetRelations(polling)
            dict = rels.Item(category)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        For Each d As KeyValuePair(Of String, String) In dict
            ' When several relationships in a category point to the same child (for example
            ' Performs and Performs2), the last one enumerated wins.
            If d.Value = child Then
                rel = d.Key
            End If
        Next

        If Not rel Is Nothing Then
            Return rel
        Else
            ' Unlike GetChildObject, a miss here throws, and the message carries both inputs.
            Throw New Exception("Relationship not found in schema. Category=" & category & " Child=" & child)
        End If
    End Function

    ''' <summary>
    ''' Returns a Rank-sorted copy of the cached sysSchema. No database query is made, so it
    ''' reflects only the last reload.
    ''' </summary>
    Public Function RefreshData() As DataTable
        Dim sysData As New DataTable("Schema")

        Dim drSys() As DataRow
        drSys = sysSchema.Select("", "Rank")
        sysData = drSys.CopyToDataTable()

        Return sysData
    End Function

    ''' <summary>
    ''' Creates a new entity table plus its self-link table, adds a version column for it, and
    ''' registers one "Comprises" row for it in sysSchema.
    ''' </summary>
    Public Sub AddNewEntity(ByVal newEntity As String)
        'newEntity is the name of the new entity to be added
        Dim LinkTable As String = "Link" & newEntity & newEntity
        ' Eight slots, indexes 0..7. The Access branch fills all of them; the SQL Server branch
        ' rebuilds slots 0..5.
        Dim Sql(7) As String  'New tables in database

        ' On Access, tables are created empty and given columns by the later ALTER statements. The
        ' indexes are interleaved so that each ALTER runs after its CREATE.
        Sql(0) = String.Format("CREATE TABLE {0}", SqlIdentifier(newEntity))
        Sql(2) = String.Format("CREATE TABLE {0}", SqlIdentifier(LinkTable))
        Sql(3) = String.Format("ALTER TABLE {0} ADD COLUMN ParentID INTEGER, ChildID INTEGER", SqlIdentifier(LinkTable))

        ' Access sequence: 0 create entity, 1 entity columns, 2 create link, 3 link columns, 4–5
        ' lock columns, 6 version column, 7 zero that column.
        If DBAccess Then
            'SQL to update the schema after the new entity
            'We check for errors in the table update

            Sql(1) = String.Format("ALTER TABLE {0} ADD COLUMN ID INTEGER NOT NULL PRIMARY KEY, [Number] TEXT(255), Name TEXT(255), Description MEMO, Number1 Integer, Number2 Integer, Number3 Integer, Number4 Integer, Number5 Integer, Number6 Integer, Diagram_FFBD OLEOBJECT, Diagram_Interfaces OLEOBJECT", SqlIdentifier(newEntity))
            ' These flag columns default to 0 on every entity table created here.
            Sql(4) = String.Format("ALTER TABLE {0} ADD COLUMN InterfaceLock_hide SHORT DEFAULT 0", SqlIdentifier(newEntity))
            Sql(5) = String.Format("ALTER TABLE {0} ADD COLUMN FFBDLock_hide SHORT DEFAULT 0", SqlIdentifier(newEntity))
            ' sysTableVersions gets one Integer column per entity, named after the entity.
            ' DeleteEntity drops it again.
            Sql(6) = String.Format("ALTER TABLE [sysTableVersions] ADD COLUMN {0} Integer DEFAULT 0", SqlIdentifier(newEntity))
            ' Sets every existing sysTableVersions row for the new column explicitly to 0.
            Sql(7) = String.Format("UPDATE [sysTableVersions] SET {0}=0", SqlIdentifier(newEntity))

            Dim i As Integer
            ' Statements run strictly in index order. The first failure throws, and the statements
            ' already executed are not undone.
            For i = 0 To 7
                Using myCmd As New OleDbCommand("", myAccess.conn)
                    myCmd.CommandText = Sql(i)
                    Try
                        myCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Throw New Exception("Failed to create new table: " & ex.Message)
                    Finally
                        myCmd.Dispose()
                    End Try
                End Using
            Next

            'Get max rank number from [sysSchema]
            Dim RankNo As Integer
            ' The new entity is ranked last. For example, a MAX(Rank) of 7 gives the new row Rank
            ' 8.
            Dim Sqlstr As String = "SELECT MAX(Rank) FROM sysSchema"
            Dim myRank As New OleDbCommand(Sqlstr, myAccess.conn)
            Try
                RankNo = myRank.ExecuteScalar()
            Catch ex As Exception
                Throw New Exception("Error getting maximum rank number")
            End Try

            'Add update to SQL string to add new row in [sysSchema]
            Sql(0) = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) VALUES ({0},'{1}','{2}','{3}','{4}','{5}')", RankNo + 1, SqlLiteral(newEntity), "Comprises", SqlLiteral(newEntity), SqlLiteral(newEntity), SqlLiteral("Link" & newEntity & newEntity))

            ' The registration row is a self-relationship: Category, Child and ChildTable are all
            ' the new entity, Relationship is "Comprises", and LinkTable is the self-link table.
            Try
                Dim myCmd As New OleDbCommand(Sql(0), myAccess.conn)
                myCmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Failed to add UPDATE to sysSchema: " & ex.Message)
            End Try

        ElseIf DBSQLServer Then
            ' One connection is opened for the whole SQL Server sequence and closed by Using, even
            ' when a step throws.
            Using cn As New SqlConnection(cnString)
                cn.Open()
                ' SQL Server accepts the column list inside CREATE TABLE, so entity and link
                ' tables need one statement each instead of a CREATE plus an ALTER.
                Sql(0) = String.Format("CREATE TABLE dbo.{0}", SqlIdentifier(newEntity))
                Sql(0) &= " ([ID] [int] NOT NULL PRIMARY KEY, [Number] [nvarchar](255) NULL, [Name] [nvarchar](255) NULL, [Description] [nvarchar](max) NULL, [Number1] [int] NULL, [Number2] [int] NULL, [Number3] [int] NULL, [Number4] [int] NULL, [Number5] [int] NULL, [Number6] [int] NULL, [Diagram_FFBD] [image] NULL, [Diagram_Interfaces] [image] NULL) "
                Sql(1) = String.Format("CREATE TABLE dbo.{0}", SqlIdentifier(LinkTable))
                Sql(1) &= "(ParentID int NULL, ChildID int NULL) "
                ' WITH VALUES writes the default into any existing rows as well as future ones.
                Sql(2) = String.Format("ALTER TABLE {0} ADD InterfaceLock_hide int DEFAULT 0 WITH VALUES", SqlIdentifier(newEntity))
                Sql(3) = String.Format("ALTER TABLE {0} ADD FFBDLock_hide int DEFAULT 0 WITH VALUES", SqlIdentifier(newEntity))
                Sql(4) = String.Format("ALTER TABLE [sysTableVersions] ADD {0} int DEFAULT 0 WITH VALUES", SqlIdentifier(newEntity))
                Sql(5) = String.Format("UPDATE [sysTableVersions] SET {0}=0", SqlIdentifier(newEntity))

                Using cmd As New SqlCommand("", cn)
                    ' Runs the six statements built above in order. Slots 6 and 7 left from Access
                    ' are not executed on this path.
                    For i As Integer = 0 To 5
                        cmd.CommandText = Sql(i)
                        Try
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            Throw New ApplicationException("Failed to create new table: " & ex.Message)
                        End Try
                    Next
                End Using

                Dim RankNo As Integer
                Dim Sqlstr As String = "SELECT MAX(Rank) FROM sysSchema"
                Using cmd As New SqlCommand(Sqlstr, cn)
                    Try
                        ' ExecuteScalar returns Object, which is converted implicitly to Integer.
                        RankNo = cmd.ExecuteScalar
                    Catch ex As Exception
                        Throw New Exception("Error getting maximum rank number: " & ex.Message)
                    End Try
                End Using

                ' Same registration row as the Access branch, using the same open connection.
                Sql(0) = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) VALUES ({0},'{1}','{2}','{3}','{4}','{5}')", RankNo + 1, SqlLiteral(newEntity), "Comprises", SqlLiteral(newEntity), SqlLiteral(newEntity), SqlLiteral("Link" & newEntity & newEntity))
                Using cmd As New SqlCommand(Sql(0), cn)
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Throw New Exception("Failed to add UPDATE to sysSchema: " & ex.Message)
                    End Try
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Removes an entity: every link table it takes part in, the matching sysSchema rows, its own
    ''' table, and its sysTableVersions column.
    ''' </summary>
    Public Sub DeleteEntity(ByVal entity As String)
        Dim Str As String
        Dim Sqlstr As String

        Str = String.Format("SELECT DISTINCT LinkTable FROM sysSchema WHERE Category='{0}' OR ChildTable='{0}'", SqlLiteral(entity))

        '1) Delete link tables from database
        '2) Remove any relationships with linktables
        '3) Remove entity table
        '4) Remove entity from sysTableVersions

        'Datatable for deleting relationships from sysSchema
        Dim sysData As DataTable = New DataTable()
        ' The query collects each link table in which the entity is either the Category or the
        ' ChildTable. That covers both sides of every relationship and its own self-link table.
        If DBAccess Then
            'Access Code

            Dim SchemaAdapter As OleDbDataAdapter = New OleDbDataAdapter(Str, myAccess.conn)

            Try
                ' Fills sysData with one row per distinct LinkTable value.
                SchemaAdapter.Fill(sysData)
            Catch ex As Exception
                Throw New Exception("Error getting sysSchema data: " & ex.Message)
            End Try

            'Remove relationship tables relating to entity from database and remove entries in sysSchema
            For i As Integer = 0 To sysData.Rows.Count - 1

                'Queries for deleting relationships
                Str = String.Format("DROP TABLE {0}", SqlIdentifier(sysData.Rows(i)("LinkTable")))
                ' Each link table is dropped, and then every sysSchema row naming it is deleted,
                ' which removes both the forward and reverse rows that share it.
                Dim DropLinkTable As New OleDbCommand(Str, myAccess.conn)

                Sqlstr = String.Format("DELETE FROM sysSchema WHERE LinkTable='{0}'", SqlLiteral(sysData.Rows(i)("LinkTable")))
                Dim DeleteSchemaRow As New OleDbCommand(Sqlstr, myAccess.conn)

                Try
                    ' Drop first, delete second: if the DROP fails, the sysSchema rows for that
                    ' link table are kept and the loop stops.
                    DropLinkTable.ExecuteNonQuery()
                    DeleteSchemaRow.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Error deleting row from sysSchema:" & ex.Message)
                Finally
                    DropLinkTable.Dispose()
                    DeleteSchemaRow.Dispose()
                    SchemaAdapter.Dispose()
                End Try
            Next

            'Delete entity table
            Str = String.Format("DROP TABLE {0}", SqlIdentifier(entity))
            ' The entity table is dropped only after all of its link tables are gone.
            Dim DropEntityTable As New OleDbCommand(Str, myAccess.conn)
            Try
                DropEntityTable.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Error deleting rows from sysSchema" & ex.Message)
            Finally
                DropEntityTable.Dispose()
            End Try

            'Remove entry from sysTableVersions
            Str = String.Format("ALTER TABLE sysTableVersions DROP COLUMN {0} ", SqlIdentifier(entity))
            ' The version column is removed last. The cached sysSchema is not reloaded by this
            ' method.
            Dim UPTableVersions As New OleDbCommand(Str, myAccess.conn)
            Try
                UPTableVersions.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Error deleting column from sysTableVersions" & ex.Message)
            Finally
                UPTableVersions.Dispose()
            End Try

        ElseIf DBSQLServer Then
            'SQL Server code

            Using cn As New SqlConnection(cnString)
                ' All SQL Server steps share this connection, in the same order as the Access
                ' branch.
                cn.Open()

                Dim SchemaAdapter As SqlDataAdapter = New SqlDataAdapter(Str, cn)
                Try
                    ' Same link-table query as the Access branch, run on the open connection.
                    SchemaAdapter.Fill(sysData)
                Catch ex As Exception
                    Throw New Exception("Error getting sysSchema data: " & ex.Message)
                End Try

                'Remove relationship tables relating to entity from database and remove entries in sysSchema
                For i As Integer = 0 To sysData.Rows.Count - 1

                    'Queries for deleting relationship.
                    Str = String.Format("DROP TABLE {0}", SqlIdentifier(sysData.Rows(i)("LinkTable")))
                    ' DROP and DELETE for each link table, as on Access.
                    Dim DropLinkTable As New SqlCommand(Str, cn)

                    Sqlstr = String.Format("DELETE FROM sysSchema WHERE LinkTable='{0}'", SqlLiteral(sysData.Rows(i)("LinkTable")))
                    Dim DeleteSchemaRow As New SqlCommand(Sqlstr, cn)
                    Try
                        DropLinkTable.ExecuteNonQuery()
                        DeleteSchemaRow.ExecuteNonQuery()
                    Catch ex As Exception
                        Throw New Exception("Error deleting row from sysSchema:" & ex.Message)
                    Finally
                        DropLinkTable.Dispose()
                        DeleteSchemaRow.Dispose()
                        SchemaAdapter.Dispose()
                    End Try
                Next

                'Delete entity
                Str = String.Format("DROP TABLE {0}", SqlIdentifier(entity))
                ' Entity table dropped after its link tables.
                Dim DropTable As New SqlCommand(Str, cn)
                Try
                    DropTable.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Error deleting rows from sysSchema" & ex.Message)
                Finally
                    DropTable.Dispose()
                End Try

                'Remove entry from sysTableVersions
                Str = String.Format("ALTER TABLE sysTableVersions DROP COLUMN {0} ", SqlIdentifier(entity))
                ' Version column removed last; the connection is closed in Finally and again by
                ' Using.
                Dim DropVersion As New SqlCommand(Str, cn)
                Try
                    DropVersion.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Error deleting column from sysTableVersions" & ex.Message)
                Finally
                    DropVersion.Dispose()
                    cn.Close()
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Removes one relationship between two entities by deleting both of its sysSchema rows and
    ''' dropping the shared link table.
    ''' </summary>
    Public Sub DeleteRelationship(ByVal parent As String, ByVal child As String)

        Dim FwdSql As String
        Dim RevSql As String
        Dim LinkSql As String

        ' The link table may have been named in either order, so parent-first is tried before
        ' child-first.
        If myData.TableExists("Link" & parent & child) Then
            ' Example: with LinkAB present, parent A and child B, this deletes the rows
            ' Category='A' AND LinkTable='LinkAB' and Category='B' AND LinkTable='LinkAB'. Each
            ' name is escaped separately inside the quoted link name.
            FwdSql = String.Format("DELETE FROM sysSchema WHERE Category='{0}' AND  LinkTable='Link{0}{1}'", SqlLiteral(parent), SqlLiteral(child))
            RevSql = String.Format("DELETE FROM sysSchema WHERE Category='{1}' AND  LinkTable='Link{0}{1}'", SqlLiteral(parent), SqlLiteral(child))
            LinkSql = String.Format("DROP TABLE {0}", SqlIdentifier("Link" & parent & child))
        ElseIf myData.TableExists("Link" & child & parent) Then
            ' Same statements with the two names swapped, matching a link table created as
            ' Link+child+parent.
            FwdSql = String.Format("DELETE FROM sysSchema WHERE Category='{0}' AND  LinkTable='Link{0}{1}'", SqlLiteral(child), SqlLiteral(parent))
            RevSql = String.Format("DELETE FROM sysSchema WHERE Category='{1}' AND  LinkTable='Link{0}{1}'", SqlLiteral(child), SqlLiteral(parent))
            LinkSql = String.Format("DROP TABLE {0}", SqlIdentifier("Link" & child & parent))
        Else
            ' Thrown before any database change when neither link table name exists.
            Throw New Exception("Error: No relationship table found. If you are removing an intra-class relationship, try removing the 'other side' of the relationship.")
        End If

        ' The three statements run in order: forward row, reverse row, then the link table.
        If DBAccess Then
            'Access Code
            Dim ForwardRelation As New OleDbCommand(FwdSql, myAccess.conn)
            Dim ReverseRelation As New OleDbCommand(RevSql, myAccess.conn)
            Dim LinkTable As New OleDbCommand(LinkSql, myAccess.conn)

            Try
                ForwardRelation.ExecuteNonQuery()
                ReverseRelation.ExecuteNonQuery()
                LinkTable.ExecuteNonQuery()
                ' The cache is reloaded only after all three statements succeed.
                sysSchema = myAccess.GetFromAccess("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.")
            Catch ex As Exception
                Throw New Exception("Error deleting row from sysSchema" & ex.Message)
            Finally
                ForwardRelation.Dispose()
                ReverseRelation.Dispose()
                LinkTable.Dispose()
            End Try

        ElseIf DBSQLServer Then
            'SQL Server Code
            Using cn As New SqlConnection(cnString)
                ' SQL Server follows the same order on its own connection.
                cn.Open()
                Dim ForwardRelation As New SqlCommand(FwdSql, cn)
                Dim ReverseRelation As New SqlCommand(RevSql, cn)
                Dim LinkTable As New SqlCommand(LinkSql, cn)

                Try
                    ForwardRelation.ExecuteNonQuery()
                    ReverseRelation.ExecuteNonQuery()
                    LinkTable.ExecuteNonQuery()
                    ' Cache reloaded after a successful delete, as on Access.
                    sysSchema = mySQLServer.GetFromSQLServer("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.", False)
                Catch ex As Exception
                    Throw New Exception("Error deleting row from sysSchema" & ex.Message)
                Finally
                    ForwardRelation.Dispose()
                    ReverseRelation.Dispose()
                    LinkTable.Dispose()
                    cn.Close()
                End Try
            End Using
        End If
    End Sub

    'Editing Entity Properties (add, modify, remove)
    Public Function GetProperties(ByVal entity As String) As List(Of String)
        ' Returns the column names that users may edit on an entity table.
        Dim propList As New List(Of String)
        Dim dt As New DataTable
        Dim Sql As String
        ' TOP 1 keeps the read small. The adapter still creates every column from the result
        ' schema even when the table has no rows.
        Sql = String.Format("SELECT TOP 1 * FROM {0}", SqlIdentifier(entity))

        ' With neither backend flag set, dt stays empty and an empty list is returned.
        If DBAccess Then
            Dim DataSource As OleDbDataAdapter

            DataSource = New OleDbDataAdapter(Sql, myAccess.conn)
            Try
                ' Only the column set is used; the row content is ignored.
                DataSource.Fill(dt)
                DataSource.Dispose()
            Catch ex As Exception
                Throw New ApplicationException("Failed to get property data from database: " & ex.Message)
            End Try
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim DataSource As SqlDataAdapter
                DataSource = New SqlDataAdapter(Sql, cn)
                Try
                    ' Same one-row read on a connection closed in Finally.
                    DataSource.Fill(dt)
                    DataSource.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to get property data from database: " & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If

        ' Column names are collected in table order.
        For Col As Integer = 0 To dt.Columns.Count - 1
            propList.Add(dt.Columns(Col).ToString)
        Next

        'Remove unwanted data
        propList.Remove("Number1")
        ' Hides the system columns AddNewEntity creates (Number1–6, ID, and any name matching
        ' Diagram*). Number, Name, Description, the lock columns and user columns remain. Remove
        ' is a no-op when a name is absent.
        propList.Remove("Number2")
        propList.Remove("Number3")
        propList.Remove("Number4")
        propList.Remove("Number5")
        propList.Remove("Number6")
        ' The VB Like pattern removes every column whose name starts with Diagram.
        propList.RemoveAll(Function(p) p Like "Diagram*")
        propList.Remove("ID")

        Return propList
    End Function

    ''' <summary>
    ''' Adds a TEXT column to an entity table. A name starting with "cmb" also gets a matching
    ''' sysCombo row keyed by that name.
    ''' </summary>
    Public Sub AddProperty(ByVal entity As String, ByVal prop As String)
        Dim dt As New DataTable
        Dim AddAttributeSql As String
        AddAttributeSql = String.Format("ALTER TABLE {0} ADD {1} TEXT", SqlIdentifier(entity), SqlIdentifier(prop))
        Dim AddComboListSql As String = Nothing

        ' The prefix test is ordinal, so it is case-sensitive: "cmbColour" qualifies and
        ' "CmbColour" does not.
        If prop.StartsWith("cmb", StringComparison.Ordinal) Then
            ' GetComboList later finds the list by this ID value.
            AddComboListSql = String.Format("INSERT INTO [sysCombo] (ID) VALUES ('{0}')", SqlLiteral(prop))
        End If

        If DBAccess Then
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand(AddAttributeSql, myAccess.conn)
            Try
                ' The column is added before the sysCombo row, so a failed ALTER leaves sysCombo
                ' untouched.
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch ex As Exception
                Throw New ApplicationException("Failed to add new combo list: " & ex.Message)
            End Try

            ' True only when the cmb prefix branch above built the insert statement.
            If Not AddComboListSql = Nothing Then
                Dim DataSource As OleDbDataAdapter
                DataSource = New OleDbDataAdapter(String.Format("SELECT ID FROM [sysCombo] WHERE ID='{0}'", SqlLiteral(prop)), myAccess.conn)
                Try
                    DataSource.Fill(dt)
                    ' On Access the sysCombo row is inserted only if none with that ID exists. The
                    ' cached sysCombo is not refreshed.
                    If dt.Rows.Count = 0 Then
                        Dim InsertCmd As OleDbCommand
                        InsertCmd = New OleDbCommand(AddComboListSql, myAccess.conn)
                        InsertCmd.ExecuteNonQuery()
                        InsertCmd.Dispose()
                    End If
                    DataSource.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to add new combo list: " & ex.Message)
                End Try
            End If

        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim cmd As SqlCommand
                cmd = New SqlCommand(AddAttributeSql, cn)
                Try
                    ' On SQL Server the column is added on a fresh connection.
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    cn.Close()
                    Throw New ApplicationException("Failed to update property data in database: " & ex.Message)
                End Try

                ' On this path the sysCombo insert runs without first checking for an existing ID.
                If Not AddComboListSql = Nothing Then
                    Dim AddComboCmd As SqlCommand
                    AddComboCmd = New SqlCommand(AddComboListSql, cn)
                    Try
                        AddComboCmd.ExecuteNonQuery()
                        AddComboCmd.Dispose()
                    Catch ex As Exception
                        Throw New ApplicationException("Failed to add new combo list: " & ex.Message)
                    Finally
                        cn.Close()
                    End Try
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Drops one column from an entity table. Any sysCombo row for a cmb property is left in place.
    ''' </summary>
    Public Sub RemoveProperty(ByVal entity As String, ByVal prop As String)

        Dim RemovePropertyStr As String
        ' Both names are bracket-quoted, so property names containing spaces still work.
        RemovePropertyStr = String.Format("ALTER TABLE {0} DROP COLUMN {1}", SqlIdentifier(entity), SqlIdentifier(prop))

        If DBAccess Then
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand(RemovePropertyStr, myAccess.conn)
            Try
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch ex As Exception
                Throw New ApplicationException("Failed to remove property data in database: " & ex.Message)
            End Try

        ElseIf DBSQLServer Then
            ' One short-lived connection, closed in Finally and again by Using.
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim cmd As SqlCommand
                cmd = New SqlCommand(RemovePropertyStr, cn)
                Try
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to remove property data in database: " & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
    End Sub

    'Editing Schema (add, remove entities)
    Public Sub AddRelationship(ByVal parent As String, ByVal child As String, ByVal fwdRel As String, ByVal revRel As String)

        'This line is used to rank entities
        'If relationship is "input, output", use category and relation to rank tables. Otherwise use category and childtable
        Dim Sql As String

        'Check that parent and child are not already related
        Dim tbl As New DataTable

        ' The duplicate check is skipped for self-relationships (parent = child), which may be
        ' added more than once.
        If Not parent = child Then
            ' For Input/Output, a duplicate means the parent already has a row whose Child is that
            ' word. Otherwise, a duplicate means the parent already has a row pointing at the same
            ' ChildTable.
            If fwdRel = "Input" Or fwdRel = "Output" Then
                Sql = String.Format("SELECT Category, Child FROM sysSchema WHERE Category='{0}' AND Child='{1}'", SqlLiteral(parent), SqlLiteral(fwdRel))
            Else : Sql = String.Format("SELECT Category, ChildTable FROM sysSchema WHERE Category='{0}' AND ChildTable='{1}'", SqlLiteral(parent), SqlLiteral(child))
            End If

            ' The check query fills tbl from whichever backend is active.
            If DBAccess Then

                Try
                    Dim Adapter As New OleDbDataAdapter(Sql, myAccess.conn)
                    Adapter.Fill(tbl)
                    Adapter.Dispose()
                Catch ex As Exception
                    Throw New Exception("Error getting data from sysSchema:" & ex.Message)
                End Try

            ElseIf DBSQLServer Then
                Using cn As New SqlConnection(cnString)
                    cn.Open()
                    Try
                        Dim Adapter As New SqlDataAdapter(Sql, cn)
                        Adapter.Fill(tbl)
                        Adapter.Dispose()
                        cn.Close()
                    Catch ex As Exception
                        Throw New Exception("Error getting data from sysSchema:" & ex.Message)
                    Finally
                        cn.Close()
                    End Try
                End Using
            End If

            ' Any existing row stops the whole operation before anything is written.
            If Not tbl.Rows.Count = 0 Then
                Throw New Exception("These entities are already related!")
            End If
        End If


        'Determine how (if any) to rank entities
        Sql = String.Format("SELECT DISTINCT Rank, Category FROM sysSchema")
        ' tbl is reused. After the check it holds no rows, so this Fill adds one row per distinct
        ' (Rank, Category) pair and adds a Rank column if it is missing.
        Dim RankNoParent As Integer
        Dim RankNoChild As Integer

        ' Rank rows are read from the database, not from the cache.
        If DBAccess Then
            Try
                Dim Adapter As New OleDbDataAdapter(Sql, myAccess.conn)
                Adapter.Fill(tbl)
                Adapter.Dispose()
            Catch ex As Exception
                Throw New Exception("Error getting rank numbers:" & ex.Message)
            End Try
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Try
                    Dim Adapter As New SqlDataAdapter(Sql, cn)
                    Adapter.Fill(tbl)
                    Adapter.Dispose()
                Catch ex As Exception
                    Throw New Exception("Error getting rank numbers:" & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If

        'If the child is not related to anything else, place it before the parent
        'If child is already related, place the child after the second parent
        For i As Integer = 0 To tbl.Rows.Count - 1
            ' Each new row takes its own category's current rank: RankNoParent for the forward row
            ' and RankNoChild for the reverse row. A name with no sysSchema row leaves 0.
            If tbl.Rows(i)("Category") = parent Then
                RankNoParent = tbl.Rows(i)("Rank")
            End If
            If tbl.Rows(i)("Category") = child Then
                RankNoChild = tbl.Rows(i)("Rank")
            End If
        Next

        'Add both forward and reverse relationships to sysSchema
        If fwdRel = "Input" Or fwdRel = "Output" Then
            ' Input/Output forward row: Relationship and Child are both the word, and ChildTable
            ' is the real child. Example: parent P, child D, "Input" gives Child 'Input',
            ' ChildTable 'D', LinkTable 'LinkPInput'.
            Sql = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) Values({0},'{1}','{2}','{3}','{4}','{5}')", RankNoParent, SqlLiteral(parent), SqlLiteral(fwdRel), SqlLiteral(fwdRel), SqlLiteral(child), SqlLiteral("Link" & parent & fwdRel))
        ElseIf parent = child Then
            ' A self-relationship has the same shape. The link table is named from the
            ' relationship, so a second self-relationship with a different word gets its own
            ' table.
            Sql = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) Values({0},'{1}','{2}','{3}','{4}','{5}')", RankNoParent, SqlLiteral(parent), SqlLiteral(fwdRel), SqlLiteral(fwdRel), SqlLiteral(child), SqlLiteral("Link" & parent & fwdRel))
        Else
            'Check if parent has a relationship with child already (multiplicities)
            Sql = String.Format("SELECT Category, Relationship FROM sysSchema WHERE Category='{0}' AND Relationship Like '{1}%'", SqlLiteral(parent), SqlLiteral(fwdRel))

            'Adding ability to add multiple relationships for data egress of form Relationship(1), Relationship(2)
            tbl.Clear()
            ' Counts the parent's existing relationships that begin with fwdRel, so repeated links
            ' between the same pair get distinct names.
            If DBAccess Then
                Try
                    Dim RelAdapter As New OleDbDataAdapter(Sql, myAccess.conn)
                    RelAdapter.Fill(tbl)
                    RelAdapter.Dispose()
                Catch ex As Exception
                    Throw New Exception("Error getting data:" & ex.Message)
                End Try
            ElseIf DBSQLServer Then
                Using cn As New SqlConnection(cnString)
                    cn.Open()
                    Try
                        Dim RelAdapter As New SqlDataAdapter(Sql, cn)
                        RelAdapter.Fill(tbl)
                        RelAdapter.Dispose()
                    Catch ex As Exception
                        Throw New Exception("Error getting data:" & ex.Message)
                    End Try
                End Using
            End If
            If tbl.Rows.Count > 0 Then
                ' Example: if "Performs" already exists once for the parent, the new name becomes
                ' "Performs2". Because the LIKE matches by prefix, names such as "PerformsX" also
                ' count toward the number.
                fwdRel = fwdRel & CStr(tbl.Rows.Count + 1)
            End If
            ' Ordinary forward row: Child and ChildTable are both the child entity, and LinkTable
            ' is Link+parent+child.
            Sql = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) Values({0},'{1}','{2}','{3}','{4}','{5}')", RankNoParent, SqlLiteral(parent), SqlLiteral(fwdRel), SqlLiteral(child), SqlLiteral(child), SqlLiteral("Link" & parent & child))
        End If

        ' The forward row is committed on its own. If the reverse insert later fails, this row
        ' stays.
        If DBAccess Then
            Dim NewRelationship As New OleDbCommand(Sql, myAccess.conn)
            Try
                NewRelationship.ExecuteNonQuery()
                NewRelationship.Dispose()
            Catch ex As Exception
                Throw New ApplicationException("Failed to add relationship: " & ex.Message)
            End Try
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim NewRelationship As New SqlCommand(Sql, cn)
                Try
                    NewRelationship.ExecuteNonQuery()
                    NewRelationship.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to add relationship: " & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If

        'Add reverse relationship
        If revRel = "Input To" Or revRel = "Output From" Then
            ' The reverse row for Input To/Output From stores the forward word as Child and the
            ' parent as ChildTable, and shares the forward LinkTable so that deletes by LinkTable
            ' remove both rows.
            Sql = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) Values({0},'{1}','{2}','{3}','{4}','{5}')", RankNoChild, SqlLiteral(child), SqlLiteral(revRel), SqlLiteral(fwdRel), SqlLiteral(parent), SqlLiteral("Link" & parent & fwdRel))
        ElseIf parent = child Then
            ' Reverse row of a self-relationship: Child is revRel, and LinkTable matches the
            ' forward row.
            Sql = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) Values({0},'{1}','{2}','{3}','{4}','{5}')", RankNoChild, SqlLiteral(child), SqlLiteral(revRel), SqlLiteral(revRel), SqlLiteral(parent), SqlLiteral("Link" & parent & fwdRel))
        Else
            'Check if parent has a relationship with child already (multiplicities)
            Sql = String.Format("SELECT Category, Relationship FROM sysSchema WHERE Category='{0}' AND Relationship Like '{1}%'", SqlLiteral(child), SqlLiteral(revRel))

            'Adding ability to add multiple relationships for data egress of form Relationship(1), Relationship(2)
            tbl.Clear()
            ' The reverse name gets the same count suffix treatment, counted over the child's
            ' rows.
            If DBAccess Then
                Try
                    Dim RelAdapter As New OleDbDataAdapter(Sql, myAccess.conn)
                    RelAdapter.Fill(tbl)
                    RelAdapter.Dispose()
                Catch ex As Exception
                    Throw New Exception("Error getting data:" & ex.Message)
                End Try
            ElseIf DBSQLServer Then
                Using cn As New SqlConnection(cnString)
                    cn.Open()
                    Try
                        Dim RelAdapter As New SqlDataAdapter(Sql, cn)
                        RelAdapter.Fill(tbl)
                        RelAdapter.Dispose()
                    Catch ex As Exception
                        Throw New Exception("Error getting data:" & ex.Message)
                    End Try
                End Using
            End If
            If tbl.Rows.Count > 0 Then
                revRel = revRel & CStr(tbl.Rows.Count + 1)
            End If
            ' Ordinary reverse row: Category is the child, Child and ChildTable are the parent,
            ' with the same Link+parent+child name.
            Sql = String.Format("INSERT INTO sysSchema (Rank, Category, Relationship, Child, ChildTable, LinkTable) Values({0},'{1}','{2}','{3}','{4}','{5}')", RankNoChild, SqlLiteral(child), SqlLiteral(revRel), SqlLiteral(parent), SqlLiteral(parent), SqlLiteral("Link" & parent & child))
        End If

        If DBAccess Then
            Dim ReverseRelationship As New OleDbCommand(Sql, myAccess.conn)
            Try
                ReverseRelationship.ExecuteNonQuery()
                ReverseRelationship.Dispose()
                ' The cache is reloaded after both rows exist, so lookups see the new relationship
                ' immediately.
                sysSchema = myAccess.GetFromAccess("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.")
            Catch ex As Exception
                Throw New ApplicationException("Failed to add relationship: " & ex.Message)
            End Try
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim ReverseRelationship As New SqlCommand(Sql, cn)
                Try
                    ReverseRelationship.ExecuteNonQuery()
                    ReverseRelationship.Dispose()
                    ' The SQL Server branch reloads the cache the same way.
                    sysSchema = mySQLServer.GetFromSQLServer("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.", False)
                Catch ex As Exception
                    Throw New ApplicationException("Failed to add relationship: " & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If

        Dim linkTable As String = ""

        ' The link table name is built by the same rule as the LinkTable values written above,
        ' using fwdRel after any suffix was applied.
        If fwdRel = "Input" Or fwdRel = "Output" Then
            linkTable = "Link" & parent & fwdRel
        ElseIf parent = child Then
            linkTable = "Link" & parent & fwdRel
        Else
            linkTable = "Link" & parent & child
        End If

        Sql = String.Format("CREATE TABLE {0}", SqlIdentifier(linkTable))
        Dim AddSql As String = String.Format("ALTER TABLE {0} ADD COLUMN ParentID INTEGER, ChildID INTEGER", SqlIdentifier(linkTable))

        ' The table is created only if missing. A second relationship between the same parent and
        ' child therefore shares the existing Link+parent+child table.
        If Not myData.TableExists(linkTable) Then

            If DBAccess Then
                'Create new table
                Dim cmd As New OleDbCommand("", myAccess.conn)
                ' On Access, the link table is created empty and given its two columns by the next
                ' statement.
                cmd.CommandText = Sql
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Failed to create new link table: " & ex.Message)
                Finally
                    cmd.Dispose()
                End Try

                'Add and populate columns
                cmd = New OleDbCommand("", myAccess.conn)
                cmd.CommandText = AddSql
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Failed to add columns to new link table: " & ex.Message)
                Finally
                    cmd.Dispose()
                End Try

            ElseIf DBSQLServer Then
                Using cn As New SqlConnection(cnString)
                    cn.Open()
                    ' SQL Server creates the link table with its two columns in one statement.
                    Sql = String.Format("CREATE TABLE {0}", SqlIdentifier(linkTable))
                    Sql &= " (ParentID int NULL, ChildID int NULL) "
                    Dim cmd As New SqlCommand("", cn)
                    cmd.CommandText = Sql
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        Throw New Exception("Failed to create new link table: " & ex.Message)
                    Finally
                        cmd.Dispose()
                        cn.Close()
                    End Try
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves an entity one place left (shift -1) or right (shift +1) in rank order by swapping
    ''' ranks with its neighbour.
    ''' </summary>
    Public Sub ChangeRank(ByVal entity As String, ByVal shift As Integer)

        'This function will modify the entity rank by increasing or decreasing a rank by 1.
        Dim SqlStr(1) As String
        ' "null" is a text sentinel meaning "no statement". If AdjustRank finds no neighbour, both
        ' slots keep it and nothing runs.
        SqlStr(0) = "null"
        SqlStr(1) = "null"
        Dim sysData As New DataTable("Schema")

        Dim drSys() As DataRow
        drSys = sysSchema.Select("", "Rank")
        sysData = drSys.CopyToDataTable()

        ' Reduces the cache to distinct (Category, Rank) pairs in rank order, so each neighbour is
        ' a category.
        sysData = sysData.DefaultView.ToTable(True, "Category", "Rank")

        'sysData is a datatable holding the data contained in sysSchema.  The idea is to change the rank of an entity to move the entity to the left or right of another.  
        ' In order to make this work, the rank must increase or decrease by 1.  If the rank is the same for two entities (if only a single rank number is allowed for 
        ' a category), then an integrity error will result from the SQL statement's attempt to insert data in the table

        If DBAccess Then
            Dim RankChange As OleDbCommand = Nothing
            Try

                ' Fills SqlStr with the two UPDATE statements of the swap.
                AdjustRank(sysData, entity, shift, SqlStr)
                For i As Integer = 0 To 1
                    If SqlStr(i) <> "null" Then
                        RankChange = New OleDbCommand(SqlStr(i), myAccess.conn)

                        ' The two updates run separately, without a transaction. If the second
                        ' fails, both categories are left with the same rank.
                        RankChange.ExecuteNonQuery()
                        RankChange.Dispose()

                        ' The cache is reloaded after each update, so it matches the database
                        ' after either step.
                        sysSchema = myAccess.GetFromAccess("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.")
                    End If
                Next
            Catch ex As Exception
                Throw New ApplicationException("Failed to change rank: " & ex.Message)
            Finally

            End Try
        ElseIf DBSQLServer Then
            Using cn As New SqlConnection(cnString)
                cn.Open()
                Dim RankChange As SqlCommand = Nothing
                Try
                    ' The SQL Server path builds the same two statements and runs them on one
                    ' connection.
                    AdjustRank(sysData, entity, shift, SqlStr)
                    For i As Integer = 0 To 1
                        If SqlStr(i) <> "null" Then
                            RankChange = New SqlCommand(SqlStr(i), cn)
                            RankChange.ExecuteNonQuery()
                            RankChange.Dispose()
                            sysSchema = mySQLServer.GetFromSQLServer("SELECT * FROM [sysSchema]", "Error downloading sysSchema table.", False)
                        End If
                    Next
                Catch ex As Exception
                    Throw New ApplicationException("Failed to change rank: " & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Finds the entity's row and writes two UPDATEs that exchange its Rank with the row before it
    ''' (shift -1) or after it (shift +1).
    ''' </summary>
    Private Sub AdjustRank(ByRef dt As DataTable, ByVal entity As String, ByVal shift As Integer, ByRef arrSql() As String)
        'This subroutine loops through a datatable until it finds an entity, then increase or decrease that the entity's rank by 1.
        For i As Integer = 0 To dt.Rows.Count - 1
            ' The match is on the Category column. Shift values other than -1 and 1 produce
            ' nothing.
            If dt.Rows(i)("Category") = entity Then
                If shift = -1 Then
                    'This changes the rank by -1
                    If i - 1 >= 0 Then
                        ' Example: rows (A,1),(B,2),(C,3) with ChangeRank(B,-1) give "Rank=1 WHERE
                        ' B" and "Rank=2 WHERE A", so the order becomes B, A, C.
                        arrSql(0) = String.Format("UPDATE sysSchema SET Rank={0} WHERE Category='{1}'", dt.Rows(i - 1)("Rank"), SqlLiteral(dt.Rows(i)("Category")))
                        arrSql(1) = String.Format("UPDATE sysSchema SET Rank={0} WHERE Category='{1}'", dt.Rows(i)("Rank"), SqlLiteral(dt.Rows(i - 1)("Category")))
                        ' Exit For stops at the first match that has a neighbour. An entity
                        ' already first (for -1) or last (for +1) leaves both statements as
                        ' "null".
                        Exit For
                    End If
                ElseIf shift = 1 Then
                    'this changes the rank by +1
                    If i + 1 < dt.Rows.Count Then
                        ' The mirror of the -1 case, using the row after the entity.
                        arrSql(0) = String.Format("UPDATE sysSchema SET Rank={0} WHERE Category='{1}'", dt.Rows(i + 1)("Rank"), SqlLiteral(dt.Rows(i)("Category")))
                        arrSql(1) = String.Format("UPDATE sysSchema SET Rank={0} WHERE Category='{1}'", dt.Rows(i)("Rank"), SqlLiteral(dt.Rows(i + 1)("Category")))
                        Exit For
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the values stored in the sysCombo row whose ID equals the given list name.
    ''' </summary>
    Public Function GetComboList(ByVal comboList As String) As List(Of String)

        Dim comboListArray As New List(Of String)
        Dim comboData As DataTable

        Dim drSys() As DataRow
        ' DataTable filter expressions also escape a quote by doubling it, so SqlLiteral works
        ' here too. Only the cache is searched.
        drSys = sysCombo.Select("ID='" & SqlLiteral(comboList) & "'")
        ' If no row matches, CopyToDataTable throws. Only the first matching row is used after
        ' this.
        comboData = drSys.CopyToDataTable()

        ' Column 0 is skipped. Column 1 is always represented, with "" when null, so the list has
        ' at least one entry. Example: (cmbX, null, "Red") gives ["", "Red"].
        If comboData.Rows(0)(1) Is System.DBNull.Value Then
            comboListArray.Add("")
        Else
            comboListArray.Add(comboData.Rows(0)(1))
        End If

        If comboData.Columns.Count > 1 Then
            ' From column 2 onward, null cells are skipped. Example: (cmbX, "Red", null, "Blue")
            ' gives ["Red", "Blue"].
            For n = 2 To comboData.Columns.Count - 1
                If Not comboData.Rows(0)(n) Is System.DBNull.Value Then
                    comboListArray.Add(comboData.Rows(0)(n))
                End If
            Next n
        End If

        ' Clears the row filter on the sysCombo default view. The Select above works on the table
        ' itself and does not read that filter.
        sysCombo.DefaultView.RowFilter = String.Empty

        Return comboListArray

    End Function

    ''' <summary>
    ''' Returns True when sysPreferences has no column named "Polling", meaning the upgrade is still
    ''' needed.
    ''' </summary>
    Public Function CheckPollingUpgradeRequired() As Boolean

        Dim dt As New DataTable
        ' Only the column set matters; TOP 1 limits the rows read.
        Dim SqlStr As String = "SELECT TOP 1 * from sysPreferences"
        Try

            Dim PollingColumnExists As Boolean
            If DBAccess Then

                'Try getting the sysPreferences table.
                Try
                    Dim SourceData As New OleDb.OleDbDataAdapter(SqlStr, myAccess.conn)
                    SourceData.Fill(dt)
                    SourceData.Dispose()
                Catch ex As Exception
                    Throw New ApplicationException("Failed to check upgrade status: " & ex.Message)
                End Try
                'End Access Code
            ElseIf DBSQLServer Then

                Using cn As New SqlClient.SqlConnection(cnString)
                    Try
                        ' Opening is inside the Try, so connection failures get the same message
                        ' prefix.
                        cn.Open()
                        Dim SourceData As New SqlClient.SqlDataAdapter(SqlStr, cn)
                        SourceData.Fill(dt)
                        SourceData.Dispose()
                    Catch ex As Exception
                        Throw New ApplicationException("Failed to check upgrade status: " & ex.Message)
                    End Try
                End Using
                'End SQL Server Code

            End If
            ' With neither backend flag set, dt has no columns and the method returns True.
            For Col As Integer = 0 To dt.Columns.Count - 1
                If dt.Columns(Col).ColumnName = "Polling" Then
                    PollingColumnExists = True
                End If
            Next
            If PollingColumnExists Then
                Return False
            Else
                Return True
            End If


        Catch ex As Exception
            ' Inner failures are wrapped twice, so the final message starts with this prefix
            ' followed by the inner one.
            Throw New ApplicationException("Failed to check the CA Database version: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Runs three backend upgrade steps in fixed order: polling field, lock columns, version table.
    ''' </summary>
    Public Function PollingUpgradeTemplate() As Boolean


        If DBAccess Then

            'Try to add the polling field, numeric field 1 - enabled, 0 - disabled.
            'Try to add the transaction lock fields, numeric 0/1 (hide row2) and hide.
            '    This checks if the tables already exist, and attempts to update the version control table and all user tables
            'Try to add the rms version table

            'Polling status function returns true if the polling field already exist, or after it has been added.
            Try
                ' Each step must succeed before the next one runs. A failure rethrows with its
                ' message only, and earlier steps are not undone.
                myAccess.AddPollingFieldAccess()
                myAccess.AddLockColumns()
                myAccess.CreateVersionTable()
                Return True
            Catch ex As Exception
                'Throw a standardized error here... no need to specify what and why
                Throw New Exception(ex.Message)
            End Try

        ElseIf DBSQLServer Then

            'Try to add the polling field, numeric field 1 - enabled, 0 - disabled.
            'Try to add the transaction lock fields, numeric 0/1 (hide row2) and hide.
            '    This checks if the tables already exist, and attempts to update the version control table and all user tables
            'Try to add the rms version table

            'Polling status function returns true if the polling field already exist, or after it has been added.
            Try
                ' The SQL Server path runs the same three steps in the same order.
                mySQLServer.AddPollingFieldSQLServer()
                mySQLServer.AddLockColumns()
                mySQLServer.CreateVersionTable()
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            'False should not be returned under normal operation
            Return False

        End If

    End Function

    ''' <summary>
    ''' Asks the active backend helper to create its login table. True means the call returned
    ''' without throwing.
    ''' </summary>
    Public Function LoginTableUpgrade() As Boolean

        If DBAccess Then
            Try
                ' Any exception from the helper is rethrown with only its message.
                myAccess.CreateLoginTable()
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        ElseIf DBSQLServer Then
            Try
                ' The SQL Server path behaves the same way.
                mySQLServer.CreateLoginTable()
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            'False should not be returned under normal operation
            Return False

        End If
    End Function

    ''' <summary>
    ''' Makes a value safe to place between single quotes in SQL text by doubling each quote. For
    ''' example, it's becomes it''s. Convert.ToString turns Nothing and DBNull into an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any closing bracket inside it. For example, A]B
    ''' becomes [A]]B], so the name cannot end the quoted identifier early.
    ''' </summary>
    Private Shared Function SqlIdentifier(ByVal value As Object) As String
        Return "[" & Convert.ToString(value).Replace("]", "]]") & "]"
    End Function

End Class
