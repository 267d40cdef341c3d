Namespace DB.SQLite

  ''' <summary>
  ''' Members count up from 0 in order, so reordering changes their Integer values.
  ''' </summary>
  Public Enum DataType As Integer
    text
    [integer] '' 1='yes', 0='no'
    blob ' byte()
    datetime
    dec      ' decimal in SQL, value also integer
  End Enum
End Namespace
