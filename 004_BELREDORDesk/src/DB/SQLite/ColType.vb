Namespace DB.SQLite
  ''' <summary>
  ''' Column types used when defining tables; BLOB columns hold byte arrays.
  ''' </summary>
  Public Enum ColType
    Text
    DateTime
    [Integer]
    [Decimal]
    BLOB '  blob也表示 byte()
  End Enum
End Namespace
