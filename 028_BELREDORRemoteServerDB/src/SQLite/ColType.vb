' Column kinds in the SQLite namespace: text, date-time, integer, decimal and BLOB.
Namespace SQLite
Public Enum ColType
    Text
    DateTime
    [Integer]
    [Decimal]
    BLOB
End Enum
End Namespace
