' Sorts SQL statements into create table, add column, create index, update or other.
Namespace SQLite
Public Enum SQLType
    CreateTable
    AddColumn
    CreateIndex
    Update
    Other
End Enum
End Namespace
