''' <summary>
''' Each test strips a fresh database back to an older layout with raw statements, runs one upgrade
''' routine, then checks the columns, rows and version values it leaves. Columns reads a table's
''' column names in select order. Access builds an OLEDBAccess that works on the shared
''' AccessConnection.connAccess. Theories run on both back ends, and the Fact tests run on Access
''' only, because they call Fresh(True).
''' </summary>
Public Class UpgradeTests
    Private Shared Function Columns(cn As String, table As String) As String()
        Return Run(cn, "SELECT * FROM " & table).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
    End Function

    Private Shared Function Access(cn As String) As OLEDBAccess
        ' The shared open Access connection is assigned to conn, so the upgrade works on the
        ' database the test just prepared.
        Return New OLEDBAccess(cn) With {.conn = AccessConnection.connAccess}
    End Function

    <Theory, InlineData(True), InlineData(False)>
    Public Sub UpgradesForPolling(access As Boolean)
        Dim cn = Fresh(access)
        Call New SchemaData(cn).AddNewEntity("Item")
        ' Removing the polling columns, sysTableVersions and the lock columns of both entities
        ' recreates the state that CheckPollingUpgradeRequired must flag.
        Run(cn, "ALTER TABLE sysPreferences DROP COLUMN Polling", "ALTER TABLE sysPreferences DROP COLUMN PollingInterval", "DROP TABLE sysTableVersions",
            "ALTER TABLE [Function] DROP COLUMN FFBDLock_hide", "ALTER TABLE [Function] DROP COLUMN InterfaceLock_hide", "ALTER TABLE Item DROP COLUMN FFBDLock_hide", "ALTER TABLE Item DROP COLUMN InterfaceLock_hide")
        Dim schema As New SchemaData(cn)
        Assert.True(schema.CheckPollingUpgradeRequired())
        Assert.True(schema.PollingUpgradeTemplate())
        ' After one upgrade the check turns False, so it reads the state the upgrade restores.
        Assert.False(schema.CheckPollingUpgradeRequired())
        Dim prefs = Run(cn, "SELECT Polling, PollingInterval FROM sysPreferences").Rows(0)
        ' PollingInterval is expected to be 0 on Access but 15 on the SqlClient back end.
        Assert.Equal({"0", If(access, "0", "15")}, {CStr(prefs(0)), CStr(prefs(1))})
        For Each table In {"[Function]", "Item"}
            ' The re-added lock columns are expected as the last two columns, after the first
            ' twelve.
            Assert.Equal({"FFBDLock_hide", "InterfaceLock_hide"}, Columns(cn, table).Skip(12))
        Next
        Assert.Equal({"ParentID", "ChildID"}, Columns(cn, "LinkItemItem"))
        Dim versions = Run(cn, "SELECT * FROM sysTableVersions")
        Assert.Equal({"Function", "Item"}, versions.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' One row holding a Long 0 for each entity.
        Assert.Equal({0L, 0L}, versions.Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub UpgradesForLogins(access As Boolean)
        Dim cn = Fresh(access)
        Run(cn, "DROP TABLE sysLogin")
        Dim schema As New SchemaData(cn)
        Assert.True(schema.LoginTableUpgrade())
        Run(cn, "INSERT INTO sysLogin (Login, DiagramPath) VALUES ('ann', '')")
        ' A second run, with the table present and holding a row, still returns True and keeps the
        ' row.
        Assert.True(schema.LoginTableUpgrade())
        Assert.Equal("ann", CStr(Value(cn, "SELECT Login FROM sysLogin")))
    End Sub

    <Fact>
    Public Sub UpgradesAccessTemplateTo2_0()
        Dim cn = Fresh(True)
        ' Rebuilds the pre-2.0 layout: a single Diagram column and no TemplateVersion.
        Run(cn, "ALTER TABLE [Function] DROP COLUMN Diagram_FFBD", "ALTER TABLE [Function] DROP COLUMN Diagram_Interfaces", "ALTER TABLE [Function] ADD COLUMN Diagram OLEOBJECT",
            "ALTER TABLE sysPreferences DROP COLUMN TemplateVersion", "INSERT INTO [Function] (ID, Name) VALUES (1, 'Steer')")
        Dim bytes As Byte() = {1, 2, 3}
        Dim cmd As New OleDb.OleDbCommand("UPDATE [Function] SET Diagram = @diagram", AccessConnection.connAccess)
        cmd.Parameters.AddWithValue("@diagram", bytes)
        cmd.ExecuteNonQuery()
        Assert.True(Access(cn).UpgradeTemplateAccess2_0())
        Assert.Equal(bytes, Value(cn, "SELECT Diagram_FFBD FROM [Function]"))
        Assert.Equal({"Diagram_FFBD", "Diagram_Interfaces"}, Columns(cn, "[Function]").Where(Function(c) c.StartsWith("Diagram")))
        Assert.Equal({"ParentID", "ChildID"}, Columns(cn, "LinkFunctionFunction"))
        Assert.Equal("2.0", CStr(Value(cn, "SELECT TemplateVersion FROM sysPreferences")))
    End Sub

    <Fact>
    Public Sub UpgradesAccessTemplateTo3_0()
        Dim cn = Fresh(True)
        Dim schema As New SchemaData(cn)
        schema.AddNewEntity("Item")
        schema.AddNewEntity("SubItem")
        schema.AddRelationship("Function", "SubItem", "Uses", "Used By")
        For Each rel In {"Performs", "Input", "Output"}
            schema.AddRelationship("Function", "Item", rel, If(rel = "Performs", "Performed By", rel & " To"))
        Next
        ' Function and Item share IDs (5) and the link rows point at them. Item is recreated with
        ' an index named PrimaryKey, and sysUID is dropped.
        Run(cn, "DROP TABLE sysUID", "DROP TABLE Item", "CREATE TABLE Item (ID INTEGER NOT NULL, Name TEXT(255))", "CREATE INDEX PrimaryKey ON Item (ID) WITH PRIMARY",
            "INSERT INTO [Function] (ID, Name) VALUES (5, 'Steer')", "INSERT INTO [Function] (ID, Name) VALUES (7, 'Turn')",
            "INSERT INTO Item (ID, Name) VALUES (5, 'Rudder')", "INSERT INTO Item (ID, Name) VALUES (6, 'Wheel')",
            "INSERT INTO LinkFunctionFunction VALUES (5, 7)", "INSERT INTO LinkFunctionItem VALUES (5, 6)",
            "INSERT INTO LinkFunctionInput VALUES (7, 5)", "INSERT INTO LinkFunctionOutput VALUES (5, 5)",
            "INSERT INTO SubItem (ID, Name) VALUES (5, 'Bolt')", "INSERT INTO LinkFunctionSubItem VALUES (7, 5)")
        Dim upgrade = Access(cn)
        Assert.Equal("PrimaryKey", upgrade.GetPrimaryKeyName("Item"))
        Assert.Equal("NoPrimaryKey", upgrade.GetPrimaryKeyName("Function"))
        Assert.True(upgrade.UpgradeTemplateAccess3_0())
        Dim ids = Function(table As String) String.Join(" ", Run(cn, "SELECT " & If(table.StartsWith("Link"), "*", "ID, Name") & " FROM " & table & " ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)))
        ' IDs are renumbered in one sequence across entities: Function 5→1 and 7→2, Item 5→3 and
        ' 6→4, then SubItem 5→5.
        Assert.Equal("1:Steer 2:Turn", ids("[Function]"))
        Assert.Equal("3:Rudder 4:Wheel", ids("Item"))
        Assert.Equal({"1:2", "1:4", "2:3", "1:3"}, {ids("LinkFunctionFunction"), ids("LinkFunctionItem"), ids("LinkFunctionInput"), ids("LinkFunctionOutput")})
        Assert.Equal("2:5", ids("LinkFunctionSubItem"))
        ' Five IDs were assigned, and sysUID is expected to hold 6.
        Assert.Equal(6, CInt(Value(cn, "SELECT UID FROM sysUID")))
        Assert.Equal("3.0", CStr(Value(cn, "SELECT TemplateVersion FROM sysPreferences")))
        Assert.Equal({"PK_Function", "PK_Item"}, {upgrade.GetPrimaryKeyName("Function"), upgrade.GetPrimaryKeyName("Item")})
    End Sub

    <Fact>
    Public Sub ReadsAccessRelationsInOrder()
        Dim cn = Fresh(True)
        WithItems(cn)
        ' Function's rows come before Item's, with Comprises first within each.
        Assert.Equal({"Comprises", "Performs", "Comprises", "Performed By"}, Column(Access(cn).GetRelations(), "Relationship"))
    End Sub
End Class
