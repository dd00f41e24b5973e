Public Class StartTests
    <Theory, InlineData(True), InlineData(False)>
    Public Sub OpensADatabase(access As Boolean)
        Dim cn = Fresh(access)
        Assert.Equal({"Function"}, New SchemaData(cn).categories)
        Assert.True(New DataRecord(cn).TableExists("Function"))
        Assert.Empty(New DropDownData(cn).GetListOfNames())
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub AddsAnEntityAndARelationship(access As Boolean)
        Dim cn = Fresh(access)
        Dim schema As New SchemaData(cn)
        schema.AddNewEntity("Item")
        schema.AddRelationship("Function", "Item", "Performs", "Performed By")
        Assert.Equal({"Function", "Item"}, schema.categories)
        Assert.Equal("Item", schema.GetChildObject("Function", "Performs"))
        Assert.Equal("Function", schema.GetChildObject("Item", "Performed By"))
        Assert.Equal("LinkFunctionItem", New DataRecord(cn).GetLinkTable("Item", "Function"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub LinksRecordsAndReadsThemBackRelated(access As Boolean)
        Dim cn = Fresh(access)
        Dim schema As New SchemaData(cn)
        schema.AddNewEntity("Item")
        schema.AddRelationship("Function", "Item", "Performs", "Performed By")
        Dim data As New DataRecord(cn)
        Dim f = data.CreateRecord("Function", Props("Name", "Steer", "Description", "Keeps the course", "Number", "1"))
        Dim item = data.CreateRecord("Item", Props("Name", "Rudder", "Description", "Turns the boat", "Number", "1.1"))
        Assert.True(data.CreateLinkRecord(data.GetLinkTable("Function", "Item"), Props("parentID", f, "childID", item)))
        Dim items = data.GetRelatedRecords("Function", "Item", "Item", f)
        Assert.Equal("Rudder", CStr(items.Rows.Cast(Of DataRow).Single()("Name")))
        Dim functions = data.GetRelatedRecords("Item", "Function", "Function", item)
        Assert.Equal("Steer", CStr(functions.Rows.Cast(Of DataRow).Single()("Name")))
    End Sub
End Class
