' Describes one schema change: its SQL, its target table, column or index, and its kind.
Namespace Global.BELREDOR
Public Class OTNewSqlChanges
    Public TableName As String
    Public ColumnName As String
    Public IndexName As String
    Public Sql As String
    Public Version As Integer
    Public SqlType As SQLType
End Class
End Namespace
