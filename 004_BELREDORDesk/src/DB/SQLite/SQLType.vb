Namespace DB.SQLite
  ''' <summary>
  ''' Kinds of schema statements; Other covers any statement not listed here.
  ''' </summary>
  Public Enum SQLType
    CreateTable
    AddColumn
    CreateIndex
    Update
    Other
  End Enum
End Namespace
