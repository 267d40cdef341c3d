Namespace DB.SQLite
    ''' <summary>
    ''' One schema step. SqlType decides which of the name fields SqlManager checks before it runs
    ''' Sql.
    ''' </summary>
    Public Class NewSqlChanges
        Public TableName As String
        Public ColumnName As String
        Public IndexName As String
        Public Sql As String
        Public Version As Integer
        Public SqlType As SQLType
    End Class
End Namespace
