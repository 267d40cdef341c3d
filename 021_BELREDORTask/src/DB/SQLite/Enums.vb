' Enumerations for the SQLite layer naming column kinds, data type keywords and kinds of SQL
' statement; the square brackets escape the Integer and Decimal keywords.
Namespace DB.SQLite
    Public Enum ColType
        Text
        DateTime
        [Integer]
        [Decimal]
        BLOB
    End Enum
    Public Enum DataType
        text
        [integer]
        blob
        datetime
        dec
    End Enum
    Public Enum SQLType
        CreateTable
        AddColumn
        CreateIndex
        Update
        Other
    End Enum
End Namespace
