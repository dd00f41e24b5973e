''' <summary>
''' The one Access connection that OLEDBAccess runs on for DataRecord and SchemaData. The caller
''' assigns and opens it before it builds either on an Access connection string.
''' </summary>
Public Class AccessConnection
    Public Shared connAccess As OleDb.OleDbConnection
End Class
