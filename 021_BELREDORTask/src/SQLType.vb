''' <summary>
''' Kinds of schema change; ExecuteSqlChanges picks its existence check from this.
''' </summary>
Public Enum SQLType
    CreateTable = 0
    AddColumn
    CreateIndex
    Update
    Other
End Enum
