''' <summary>
''' Each test builds a fresh template database and runs once for Access and once for the SqlClient
''' back end. State is built through SchemaData, DropDownData and DataRecord, and sometimes edited
''' directly with Run. Results are checked on the same object and on a newly constructed SchemaData,
''' so the assertions cover what reached the database and not only an in-memory copy. Relationship
''' checks lean on the sysSchema layout shown in AddsAndDeletesRelationships: category,
''' relationship, a third field, child entity and link table.
''' </summary>
Public Class SchemaTests
    <Theory, InlineData(True), InlineData(False)>
    Public Sub KeepsDropDownLists(access As Boolean)
        Dim cn = Fresh(access)
        ' The rows are inserted directly, so the reader must handle lists it did not write; Item1
        ' onward hold a list's entries slot by slot.
        Run(cn, "INSERT INTO sysCombo (ID, Item1) VALUES ('Colour', 'Red')", "INSERT INTO sysCombo (ID, Item1) VALUES ('Shape', 'Round')")
        Dim lists As New DropDownData(cn)
        Assert.Equal({"Colour", "Shape"}, lists.GetListOfNames())
        lists.UpdateItems("Colour", New List(Of String) From {"Red", "Green"})
        ' Growing from two entries to four checks that an update can fill more slots than the
        ' previous one used.
        lists.UpdateItems("Colour", New List(Of String) From {"Red", "Green", "Blue", "Grey"})
        Assert.Equal({"Red", "Green", "Blue", "Grey"}, lists.GetDropDownItems("Colour"))
        lists.UpdateItems("Colour", New List(Of String) From {"Teal"})
        Assert.Equal({"Teal"}, lists.GetDropDownItems("Colour"))
        Assert.True(IsDBNull(Value(cn, "SELECT Item3 FROM sysCombo WHERE ID='Colour'")))
        Run(cn, "UPDATE sysCombo SET Item1 = NULL, Item3 = 'Square' WHERE ID='Shape'")
        Assert.Equal({"Square"}, lists.GetDropDownItems("Shape"))
        ' GetComboList is expected to give an empty string for Shape's null Item1 but to drop the
        ' null Item2, while Colour, whose Item1 is set, gets no empty entry.
        Assert.Equal({"", "Square"}, New SchemaData(cn).GetComboList("Shape"))
        Assert.Equal({"Teal"}, New SchemaData(cn).GetComboList("Colour"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub AnswersSchemaQueries(access As Boolean)
        Dim cn = Fresh(access)
        WithItems(cn)
        Dim schema As New SchemaData(cn)
        schema.AddRelationship("Function", "Item", "Input", "Input To")
        Assert.Equal({"Function", "Item"}, schema.categories)
        ' Forward names come before inverse names, and Comprises appears once although both
        ' entities carry it.
        Assert.Equal({"Comprises", "Performs", "Input", "Performed By", "Input To"}, schema.relationList)
        Assert.Equal("Input", schema.relations("Function")("Input"))
        Dim itemRels = schema.Relationships("Item")
        ' Keys come back in name order, and each value is the third sysSchema field: the child for
        ' the first relationship of a pair, the relationship name for later ones.
        Assert.Equal({"Comprises", "Input To", "Performed By"}, itemRels.Keys)
        Assert.Equal({"Item", "Input", "Function"}, itemRels.Values)
        Assert.Equal("Item", schema.GetChildObject("Function", "Performs"))
        Assert.Null(schema.GetChildObject("Function", "Missing"))
        Assert.Equal("Performs", schema.GetRelationship("Function", "Item"))
        Assert.Contains("Category=Function Child=Missing", Assert.ThrowsAny(Of Exception)(Function() schema.GetRelationship("Function", "Missing")).Message)
        Assert.Equal("Item", schema.GetChildMap("Function", "Input"))
        ' Six rows, three per entity (Comprises, Performs and Input for Function; Comprises,
        ' Performed By and Input To for Item), each carrying its category's rank: Function 1, Item
        ' 2.
        Assert.Equal({1, 1, 1, 2, 2, 2}, schema.RefreshData().Rows.Cast(Of DataRow).Select(Function(row) CInt(row("Rank"))))
        If access Then
            Run(cn, "INSERT INTO sysCombo (ID, Item1) VALUES ('Colour', 'Red')")
            schema.ReadData()
            Assert.Equal({"Red"}, schema.GetComboList("Colour"))
        End If
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub AddsAndDeletesEntities(access As Boolean)
        Dim cn = Fresh(access)
        Dim schema As New SchemaData(cn)
        ' A new entity is expected to get its self-link table LinkXX, both lock columns and a
        ' version of 0.
        schema.AddNewEntity("X")
        schema.AddRelationship("Function", "X", "Uses", "Used By")
        Dim data As New DataRecord(cn)
        Assert.True(data.TableExists("LinkXX"))
        Assert.Contains("FFBDLock_hide", schema.GetProperties("X"))
        Assert.Contains("InterfaceLock_hide", schema.GetProperties("X"))
        Assert.Equal(0, data.GetClassVersion("X"))
        Assert.Equal({"Function", "X"}, schema.categories)
        ' Deleting X must remove its table, its self-link, the link to Function, its relationships
        ' and its column in sysTableVersions, which has one column per entity.
        schema.DeleteEntity("X")
        Assert.Equal({"Function"}, New SchemaData(cn).categories)
        Assert.Equal({"Comprises"}, New SchemaData(cn).Relationships("Function").Keys)
        For Each table In {"X", "LinkXX", "LinkFunctionX"}
            Assert.False(data.TableExists(table))
        Next
        Assert.Equal({"Function"}, Run(cn, "SELECT * FROM sysTableVersions").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub AddsAndRemovesProperties(access As Boolean)
        Dim cn = Fresh(access)
        Dim schema As New SchemaData(cn)
        ' The template's Function has these five properties in this order, so Skip(5) below
        ' isolates the added ones.
        Assert.Equal({"Number", "Name", "Description", "FFBDLock_hide", "InterfaceLock_hide"}, schema.GetProperties("Function"))
        schema.AddProperty("Function", "Colour")
        schema.AddProperty("Function", "cmbShape")
        Assert.Equal({"Colour", "cmbShape"}, schema.GetProperties("Function").Skip(5))
        Assert.Equal({"cmbShape"}, New DropDownData(cn).GetListOfNames())
        schema.RemoveProperty("Function", "Colour")
        Assert.Equal({"cmbShape"}, schema.GetProperties("Function").Skip(5))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub AddsAndDeletesRelationships(access As Boolean)
        Dim cn = Fresh(access)
        Dim data = WithItems(cn)
        Dim schema As New SchemaData(cn)
        schema.AddNewEntity("Part")
        schema.AddRelationship("Function", "Part", "Performs", "Performed By")
        schema.AddRelationship("Function", "Item", "Output", "Output From")
        schema.AddRelationship("Function", "Function", "Triggers", "Triggered By")
        ' Drops the first column of each sysSchema row and joins the rest, so each string reads
        ' category/relationship/third field/child/link table.
        Dim rows = Function() Run(cn, "SELECT * FROM sysSchema ORDER BY Category, Relationship").Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", r.ItemArray.Skip(1))).ToArray()
        ' Function already Performs on Item, so Performs to Part is stored as Performs2. Output
        ' joins an already related pair, so its table is named after the relationship
        ' (LinkFunctionOutput), not LinkFunctionItem. Triggers on Function itself yields two rows
        ' sharing LinkFunctionTriggers.
        Assert.Equal({
            "Function/Comprises/Function/Function/LinkFunctionFunction",
            "Function/Output/Output/Item/LinkFunctionOutput",
            "Function/Performs/Item/Item/LinkFunctionItem",
            "Function/Performs2/Part/Part/LinkFunctionPart",
            "Function/Triggered By/Triggered By/Function/LinkFunctionTriggers",
            "Function/Triggers/Triggers/Function/LinkFunctionTriggers",
            "Item/Comprises/Item/Item/LinkItemItem",
            "Item/Output From/Output/Function/LinkFunctionOutput",
            "Item/Performed By/Function/Function/LinkFunctionItem",
            "Part/Comprises/Part/Part/LinkPartPart",
            "Part/Performed By/Function/Function/LinkFunctionPart"}, rows())
        For Each table In {"LinkFunctionItem", "LinkFunctionPart", "LinkFunctionOutput", "LinkFunctionTriggers"}
            Assert.True(data.TableExists(table))
        Next
        ' The pair is already related in the other direction, so adding Item to Function is
        ' refused.
        Assert.Equal("These entities are already related!", Assert.ThrowsAny(Of Exception)(Sub() schema.AddRelationship("Item", "Function", "Uses", "Used By")).Message)
        ' Passing the pair in reverse order still removes LinkFunctionItem.
        schema.DeleteRelationship("Item", "Function")
        schema.DeleteRelationship("Function", "Part")
        Assert.False(data.TableExists("LinkFunctionItem"))
        Assert.False(data.TableExists("LinkFunctionPart"))
        Assert.DoesNotContain(rows(), Function(r) r.EndsWith("LinkFunctionItem") OrElse r.EndsWith("LinkFunctionPart"))
        Assert.DoesNotContain("Performs", schema.Relationships("Function").Keys)
        ' A pair with no link table throws rather than doing nothing.
        Assert.StartsWith("Error: No relationship table found.", Assert.ThrowsAny(Of Exception)(Sub() schema.DeleteRelationship("Item", "Part")).Message)
        schema.AddNewEntity("Step")
        ' Three parents each relating Led By to Step give Led By, Led By2 and Led By3, so
        ' numbering of repeats starts at 2.
        For Each parent In {"Function", "Item", "Part"}
            schema.AddRelationship(parent, "Step", "Leads", "Led By")
        Next
        Assert.Equal({"Comprises", "Led By", "Led By2", "Led By3"}, New SchemaData(cn).Relationships("Step").Keys.Order())
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub ChangesRank(access As Boolean)
        Dim cn = Fresh(access)
        Dim schema As New SchemaData(cn)
        schema.AddNewEntity("Item")
        schema.AddNewEntity("Part")
        ' Reloading gives an instance whose categories run Function, Item, Part.
        schema = New SchemaData(cn)
        ' A step of -1 moves Item from second to first.
        schema.ChangeRank("Item", -1)
        Assert.Equal({"Item", "Function", "Part"}, schema.categories)
        schema.ChangeRank("Item", -1)
        schema.ChangeRank("Part", 1)
        Assert.Equal({"Item", "Function", "Part"}, New SchemaData(cn).categories)
        ' Function moves from second to last.
        schema.ChangeRank("Function", 1)
        Assert.Equal({"Item", "Part", "Function"}, New SchemaData(cn).categories)
    End Sub
End Class
