''' <summary>
''' A fresh template database is expected to hold only the Function entity and its table, and no
''' drop-down lists, on either back end.
''' </summary>
Public Class StartTests
    <Theory, InlineData(True), InlineData(False)>
    Public Sub OpensADatabase(access As Boolean)
        Dim cn = Fresh(access)
        Assert.Equal({"Function"}, New SchemaData(cn).categories)
        Assert.True(New DataRecord(cn).TableExists("Function"))
        Assert.Empty(New DropDownData(cn).GetListOfNames())
    End Sub
End Class
