''' <summary>
''' The library's start: on each back end, a fresh database from Template.sql opened as a caller
''' opens it; an entity and a relationship added; a Function and an Item created and linked; and
''' the Item read back through GetRelatedRecords.
''' </summary>
Module Program
    Sub Main()
        For Each access In {True, False}
            Dim backEnd = If(access, "Access", "SQL Server")
            Dim cnString = NewDatabase.Create(IO.Path.Combine(IO.Path.GetTempPath(), "zalsavex-example-" & backEnd.Replace(" ", "") & ".db"), access)
            Dim schema As New SchemaData(cnString)
            schema.AddNewEntity("Item")
            schema.AddRelationship("Function", "Item", "Performs", "Performed By")
            Dim data As New DataRecord(cnString)
            Dim functionID = data.CreateRecord("Function", New Dictionary(Of String, Object) From {{"Name", "Steer"}, {"Description", "Keeps the course"}, {"Number", "1"}})
            Dim itemID = data.CreateRecord("Item", New Dictionary(Of String, Object) From {{"Name", "Rudder"}, {"Description", "Turns the boat"}, {"Number", "1.1"}})
            data.CreateLinkRecord(data.GetLinkTable("Function", "Item"), New Dictionary(Of String, Object) From {{"parentID", functionID}, {"childID", itemID}})
            For Each row As DataRow In data.GetRelatedRecords("Function", "Item", "Item", functionID).Rows
                Console.WriteLine("{0}: Function {1} performs Item {2} {3} (ID {4}): {5}", backEnd, functionID, row("Number"), row("Name"), row("ID"), row("Description"))
            Next
        Next
    End Sub
End Module
