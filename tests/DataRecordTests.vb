''' <summary>
''' Runs every DataRecord case twice through xUnit's InlineData: with access True on an Access
''' connection string and with False on a SQL Server one, each made by Fresh. Most cases add
''' Function rows through NewFunction or CreateRecord, call DataRecord, then check the result
''' through DataRecord's own readers or directly with Value and Run. Cases that need Item or further
''' relationships set them up first through WithItems or SchemaData, and later cases expect
''' LinkFunctionItem to exist after WithItems. Each case makes its own Fresh call, and the cases
''' expect IDs to start at 1.
''' </summary>
Public Class DataRecordTests
    <Theory, InlineData(True), InlineData(False)>
    Public Sub KeepsPreferencesAndUsers(access As Boolean)
        Dim cn = Fresh(access)
        Dim data As New DataRecord(cn)
        data.AdduserName("ann")
        data.AdduserName("bob")
        ' Polling is set with no user name, yet ann's row is expected to hold it.
        data.SetPreferences("Polling", "1")
        ' The apostrophe checks that a quote inside a value is stored and read back intact.
        data.SetPreferences("DiagramPath", "/diagrams/ann's", "ann")
        Dim prefs = data.GetPreferences("ann").Rows(0)
        Assert.Equal("1", CStr(prefs("Polling")))
        Assert.Equal("/diagrams/ann's", CStr(prefs("DiagramPath")))
        ' The Access run ends here, and the checks below run on SQL Server only.
        If Not access Then
            ' bob, who set nothing, is expected to read an empty path, not DBNull.
            Assert.Equal("", CStr(data.GetPreferences("bob").Rows(0)("DiagramPath")))
            data.SetPreferences("Login", "cy")
            Assert.Equal(1, CInt(Value(cn, "SELECT COUNT(*) FROM sysLogin WHERE Login='cy'")))
            Assert.Equal("", CStr(data.GetPreferences("nobody").Rows(0)("DiagramPath")))
            ' After every DiagramPath in sysPreferences is cleared, ann's path must still come
            ' back through GetPreferences.
            Run(cn, "UPDATE sysPreferences SET DiagramPath = NULL")
            Assert.Equal("/diagrams/ann's", CStr(data.GetPreferences("ann").Rows(0)("DiagramPath")))
        End If
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub CreatesARecordWithTheNextIDAndItsNumberParts(access As Boolean)
        Dim cn = Fresh(access)
        Dim data As New DataRecord(cn)
        ' The ID of 99 passed in is not used: the first record gets 1, and sysUID then holds 2,
        ' which the next record takes.
        Dim id = data.CreateRecord("Function", Props("Name", "Steer", "Number", "1.2", "entityType", "Function", "ID", 99, "calcDepth", 3))
        Assert.Equal(1, id)
        Assert.Equal(2, CInt(Value(cn, "SELECT UID FROM sysUID")))
        Dim row = data.GetProperties("Function", id).Rows(0)
        ' Number "1.2" splits at its dots into Number1 = 1 and Number2 = 2, and Number3 stays
        ' DBNull.
        Assert.Equal({1, 2}, {CInt(row("Number1")), CInt(row("Number2"))})
        Assert.True(IsDBNull(row("Number3")))
        ' Six parts, 1.2.3.4.5.6, fill the columns up to Number6, which holds 6.
        Assert.Equal(2, NewFunction(data, "Six", "1.2.3.4.5.6"))
        Assert.Equal(6, CInt(data.GetProperties("Function", 2).Rows(0)("Number6")))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub ReadsRecordsBack(access As Boolean)
        Dim data As New DataRecord(Fresh(access))
        ' Second is made first and takes ID 1, so First has ID 2.
        Dim second = NewFunction(data, "Second", "2")
        Dim first = NewFunction(data, "First", "1.5")
        Dim record = data.GetProperties("Function", first)
        Assert.Equal("First", CStr(record.Rows(0)("Name")))
        Assert.False(record.Columns.Contains("Diagram_FFBD"))
        Assert.Equal("Second", CStr(data.GetRecord("Function", Props("Name", ""), second).Rows(0)("Name")))
        ' First, made later, comes before Second, so the default order is not by ID.
        Assert.Equal({"First", "Second"}, Column(data.GetRecords("Function"), "Name"))
        ' Here "Name DESC", "Number1 < 3" and "ID, Name" give the order, the filter and the
        ' columns, hence the reversed names and the two columns.
        Dim some = data.GetRecords("Function", "Name DESC", "Number1 < 3", "ID, Name")
        Assert.Equal({"Second", "First"}, Column(some, "Name"))
        Assert.Equal(2, some.Columns.Count)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub SearchesByNameDescriptionOrID(access As Boolean)
        Dim data As New DataRecord(Fresh(access))
        NewFunction(data, "Steer", "1")
        Dim rudder = data.CreateRecord("Function", Props("Name", "Rudder", "Description", "Turns the boat", "Number", "2"))
        ' Steer takes ID 1 and Rudder ID 2: "tee" falls inside Steer's name, "boat" inside
        ' Rudder's description, and "2" is both Rudder's ID and its Number.
        Assert.Equal({"Steer"}, Column(data.SelectSearch("Function", "tee"), "Name"))
        Assert.Equal({"Rudder"}, Column(data.SelectSearch("Function", "boat"), "Name"))
        Assert.Equal({"Rudder"}, Column(data.SelectSearch("Function", CStr(rudder)), "Name"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub UpdatesARecordAndItsClassVersion(access As Boolean)
        Dim data As New DataRecord(Fresh(access))
        Dim id = NewFunction(data, "Steer", "1")
        ' UpdateRecord is expected to return the class version it leaves: 1 after this update and
        ' 2 after the next, as GetClassVersion confirms below.
        Assert.Equal(1, data.UpdateRecord("Function", Props("Name", "Helm", "Number", "3.4.5", "Diagram_FFBD", Nothing), id))
        ' Going from 3.4.5 back to 3 must clear Number2 rather than keep the old 4.
        Assert.Equal(2, data.UpdateRecord("Function", Props("Name", "Helm", "Number", "3"), id))
        Dim row = data.GetProperties("Function", id).Rows(0)
        Assert.Equal({"Helm", "3", "3"}, {CStr(row("Name")), CStr(row("Number")), CStr(row("Number1"))})
        Assert.True(IsDBNull(row("Number2")))
        Assert.Equal(2, data.GetClassVersion("Function"))
        Assert.Equal(3, data.SetClassVersion("Function"))
        Assert.Equal(3, data.GetClassVersion("Function"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub SavesAWholeTable(access As Boolean)
        Dim cn = Fresh(access)
        Dim data As New DataRecord(cn)
        NewFunction(data, "Edited", "1")
        NewFunction(data, "Deleted", "2")
        Dim table = Run(cn, "SELECT * FROM [Function]")
        ' AcceptChanges marks the loaded rows unchanged, so only the edit, the delete and the add
        ' below count as changes for UpdateRecord.
        table.AcceptChanges()
        table.Rows(0)("Name") = "Renamed"
        table.Rows(1).Delete()
        ' The values fill the first three columns in order, and the check below needs the third to
        ' be Name.
        table.Rows.Add(9, "3", "Added")
        ' The local named console hides the Console type, hence System.Console below; Console.Out
        ' is restored in Finally even if UpdateRecord throws.
        Dim console As New IO.StringWriter
        Dim out = System.Console.Out
        System.Console.SetOut(console)
        Try
            data.UpdateRecord("Function", table)
        Finally
            System.Console.SetOut(out)
        End Try
        ' Renamed, with ID 1, comes first, the deleted row is gone, and the added row follows.
        Assert.Equal({"Renamed", "Added"}, Column(Run(cn, "SELECT Name FROM [Function] ORDER BY ID"), "Name"))
        Assert.Contains("Update Complete", console.ToString())
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub DeletesRecords(access As Boolean)
        Dim data As New DataRecord(Fresh(access))
        Dim gone = NewFunction(data, "Gone", "1")
        NewFunction(data, "Kept", "2")
        data.DeleteRecord("Function", gone)
        Assert.Equal({"Kept"}, Column(data.GetRecords("Function"), "Name"))
        data.DeleteAllRecords("Function")
        Assert.Empty(data.GetRecords("Function").Rows)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub SavesReadsAndRemovesDiagrams(access As Boolean)
        Dim cn = Fresh(access)
        Dim data As New DataRecord(cn)
        Dim id = NewFunction(data, "Steer", "1")
        For Each kind In {"FFBD", "Interfaces"}
            ' Payloads of 250 and 137 bytes, counting up from 0, must read back byte for byte for
            ' each kind.
            Dim bytes = Enumerable.Range(0, If(kind = "FFBD", 250, 137)).Select(Function(i) CByte(i Mod 256)).ToArray()
            data.SaveDiagram("Function", New IO.MemoryStream(bytes), id, kind)
            Dim back As New IO.MemoryStream
            data.GetDiagram("Function", New IO.BinaryWriter(back), id, kind)
            Assert.Equal(bytes, back.ToArray())
        Next
        ' Removing FFBD must null only Diagram_FFBD and leave Diagram_Interfaces set.
        data.RemoveDiagram("Function", id, "FFBD")
        Assert.True(IsDBNull(Value(cn, "SELECT Diagram_FFBD FROM [Function]")))
        Assert.False(IsDBNull(Value(cn, "SELECT Diagram_Interfaces FROM [Function]")))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub LocksDiagrams(access As Boolean)
        Dim data As New DataRecord(Fresh(access))
        Dim id = NewFunction(data, "Steer", "1")
        Assert.False(data.GetDiagramLock("FFBD", "Function", id))
        Assert.True(data.SetDiagramLock("FFBD", "Function", id, True))
        ' Locking and then unlocking Interface must leave the FFBD lock set, so each kind's lock
        ' is kept on its own.
        data.SetDiagramLock("Interface", "Function", id, True)
        data.SetDiagramLock("Interface", "Function", id, False)
        Assert.True(data.GetDiagramLock("FFBD", "Function", id))
        Assert.False(data.GetDiagramLock("Interface", "Function", id))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub CreatesAndDeletesLinks(access As Boolean)
        Dim cn = Fresh(access)
        Dim data As New DataRecord(cn)
        Dim count = Function() CInt(Value(cn, "SELECT COUNT(*) FROM LinkFunctionFunction"))
        Dim link = Sub(parent As Integer, child As Integer) data.CreateLinkRecord("LinkFunctionFunction", Props("parentID", parent, "childID", child))
        Assert.True(data.CreateLinkRecord("LinkFunctionFunction", Props("parentID", 1, "childID", 2)))
        ' Creating the same link twice still returns True but leaves one row.
        Assert.True(data.CreateLinkRecord("LinkFunctionFunction", Props("parentID", 1, "childID", 2)))
        Assert.Equal(1, count())
        data.DeleteLinkRecord("LinkFunctionFunction", 1, 2)
        Assert.Equal(0, count())
        ' With the links (1,2), (1,3) and (4,2), deleting parent 1's children leaves (4,2), and
        ' deleting the link to child 2 then leaves none.
        link(1, 2) : link(1, 3) : link(4, 2)
        data.DeleteAllLinksToChildren("LinkFunctionFunction", 1)
        Assert.Equal(1, count())
        data.DeleteLinkToParent("LinkFunctionFunction", 2)
        Assert.Equal(0, count())
        ' Plain SQL writes two identical rows, and DeleteComprisedRecord is expected to remove
        ' just one of them, which leaves a count of 1.
        Run(cn, "INSERT INTO LinkFunctionFunction (ParentID, ChildID) VALUES (5, 6)", "INSERT INTO LinkFunctionFunction (ParentID, ChildID) VALUES (5, 6)")
        data.DeleteComprisedRecord("LinkFunctionFunction", 5, 6)
        Assert.Equal(1, count())
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub FollowsTheHierarchy(access As Boolean)
        Dim cn = Fresh(access)
        Dim data = WithItems(cn)
        ' Call lets the new SchemaData's method run without a variable, and the Triggers
        ' relationship gives the LinkFunctionTriggers table used below.
        Call New SchemaData(cn).AddRelationship("Function", "Function", "Triggers", "Triggered By")
        Dim top = NewFunction(data, "Top", "1")
        Dim part = NewFunction(data, "Part", "1.1")
        Dim item = NewFunction(data, "Rudder", "1", "Item")
        data.CreateLinkRecord("LinkFunctionFunction", Props("parentID", top, "childID", part))
        data.CreateLinkRecord("LinkFunctionTriggers", Props("parentID", top, "childID", part))
        data.CreateLinkRecord("LinkFunctionItem", Props("parentID", part, "childID", item))
        ' Top is linked to Part both through LinkFunctionFunction and through Triggers: the
        ' relationship name picks the table, and Triggered By reads it from the child's side.
        Assert.Equal({"Part"}, Column(data.GetRelatedRecords("Function", "Function", "Function", top), "Name"))
        Assert.Equal({"Part"}, Column(data.GetRelatedRecords("Function", "Triggers", "Function", top), "Name"))
        Assert.Equal({"Top"}, Column(data.GetRelatedRecords("Function", "Triggered By", "Function", part), "Name"))
        Assert.Equal({"Rudder"}, Column(data.GetRelatedRecords("Function", "Item", "Item", part, True), "Name"))
        Assert.Equal({"Part"}, Column(data.GetRelatedRecords("Item", "Function", "Function", item), "Name"))
        ' Part, linked under Top, is expected to have one copy and not to be a top node, while Top
        ' is one.
        Assert.Equal({"Top"}, Column(data.GetParentRecords("Function", part), "Name"))
        Assert.Equal(1, data.GetNumCopies("Function", part))
        Assert.True(data.IsTopNode("Function", top))
        Assert.False(data.IsTopNode("Function", part))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub ReportsAllocations(access As Boolean)
        Dim cn = Fresh(access)
        Dim data = WithItems(cn)
        Dim schema As New SchemaData(cn)
        For Each entity In {"Component", "Requirement"}
            schema.AddNewEntity(entity)
            schema.AddRelationship("Function", entity, "Uses " & entity, "Used By")
        Next
        Dim f = NewFunction(data, "Steer", "1")
        data.CreateLinkRecord("LinkFunctionItem", Props("parentID", f, "childID", NewFunction(data, "Rudder", "1", "Item")))
        data.CreateLinkRecord("LinkFunctionRequirement", Props("parentID", f, "childID", NewFunction(data, "Safe", "1", "Requirement")))
        NewFunction(data, "Idle", "2")
        ' Both Functions come back, Idle with an empty Item_Name, so a Function without a link
        ' keeps its row.
        Dim one = data.AllLinkedRecords("Function", "Item", "Item", "Performs")
        Assert.Equal({"Rudder", ""}, Column(one, "Item_Name"))
        Assert.Equal({"Rudder", ""}, Column(data.AllLinkedRecords2("Function", "Item", "Item"), "Item_Name"))
        Dim two = data.AllLinkedRecords2("Function", "Item", "Item", "Item", "Item", "Requirement", "Requirement")
        Assert.Equal({"Safe", ""}, Column(two, "Requirement_Name"))
        ' The Function-to-Function pair is named Function2, and since no Function links to another
        ' here, that column is empty in both rows.
        Dim four = data.AllLinkedRecords2("Function", "Function", "Function", "Item", "Item", "Component", "Component", "Requirement", "Requirement")
        Assert.Equal({"Steer", "Idle"}, Column(four, "Function_Name"))
        Assert.Equal({"", ""}, Column(four, "Function2_Name"))
        Assert.Equal({"Rudder", ""}, Column(four, "Item_Name"))
        Assert.Equal({"Safe", ""}, Column(four, "Requirement_Name"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub MakesBaselinesAndCopies(access As Boolean)
        Dim cn = Fresh(access)
        Dim data = WithItems(cn)
        Dim f = NewFunction(data, "Steer", "1")
        data.CreateLinkRecord("LinkFunctionItem", Props("parentID", f, "childID", NewFunction(data, "Rudder", "1", "Item")))
        ' The baseline must be listed by SchemaData and must hold the allocated Item.
        data.CreateAllocatedbaseline("Performs", "Function", "Item", "Item", "Baseline1")
        Assert.Equal({"Baseline1"}, New SchemaData(cn).baselines)
        Assert.Equal({"Rudder"}, Column(Run(cn, "SELECT * FROM Baseline1"), "Item_Name"))
        data.CopyTable("Function", "FunctionCopy")
        Assert.Equal({"Steer"}, Column(Run(cn, "SELECT Name FROM FunctionCopy"), "Name"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub LooksUpTablesAndLinkTables(access As Boolean)
        Dim data = WithItems(Fresh(access))
        Assert.True(data.TableExists("LinkFunctionItem"))
        Assert.False(data.TableExists("Missing"))
        Assert.Equal("LinkFunctionItem", data.GetLinkTable("Function", "Item"))
        ' A pair with no link table gives an empty string, not an error.
        Assert.Equal("", data.GetLinkTable("Function", "Missing"))
    End Sub
End Class
