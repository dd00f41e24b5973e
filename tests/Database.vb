' AccessConnection.connAccess is shared, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Database
    ''' <summary>A fresh database from the template, opened as the library's caller opens it.</summary>
    Public Function Fresh(access As Boolean) As String
        Return NewDatabase.Create(IO.Path.Combine(IO.Path.GetTempPath(), "zalsavex-test-" & Guid.NewGuid().ToString("N") & ".db"), access)
    End Function

    ''' <summary>Runs statements of the back end's dialect on the database, and returns what the last one selects.</summary>
    Public Function Run(cnString As String, ParamArray statements() As String) As DataTable
        Dim access = cnString.Contains("Provider")
        Dim cn As DbConnection = If(access, AccessConnection.connAccess, New SqlClient.SqlConnection(cnString))
        If Not access Then cn.Open()
        Dim dt As New DataTable
        For Each statement In statements
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = statement
            dt = New DataTable
            Using reader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
        Next
        If Not access Then cn.Dispose()
        Return dt
    End Function

    Public Function Props(ParamArray pairs() As Object) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(pairs(i), pairs(i + 1))
        Next
        Return d
    End Function

    ''' <summary>The first value the statement selects.</summary>
    Public Function Value(cnString As String, sql As String) As Object
        Return Run(cnString, sql).Rows(0)(0)
    End Function

    ''' <summary>The column's values in the table's row order.</summary>
    Public Function Column(table As DataTable, name As String) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(row) Convert.ToString(row(name))).ToArray()
    End Function

    ''' <summary>Adds the entity Item and the relationship Function Performs Item.</summary>
    Public Function WithItems(cnString As String) As DataRecord
        Dim schema As New SchemaData(cnString)
        schema.AddNewEntity("Item")
        schema.AddRelationship("Function", "Item", "Performs", "Performed By")
        Return New DataRecord(cnString)
    End Function

    Public Function NewFunction(data As DataRecord, name As String, number As String, Optional table As String = "Function") As Integer
        Return data.CreateRecord(table, Props("Name", name, "Description", name & " description", "Number", number))
    End Function
End Module
