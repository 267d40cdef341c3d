' Lowercase SQLite data type names: text, integer, blob, datetime and dec.
Namespace SQLite
Public Enum DataType
    text
    [integer]
    blob
    datetime
    dec
End Enum
End Namespace
