' Sorts SQL changes into table, column, index or update kinds, with Other for anything else.
Namespace OMDB.Provider
Public Enum SQLType
    CreateTable
    AddColumn
    CreateIndex
    Update

    Other
End Enum
End Namespace
