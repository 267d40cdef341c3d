' Contract for any source that supplies a list of NewSqlChanges entries.
Namespace OMDB.Provider
Public Interface INewSQL

    Function GetSqlChanges() As List(Of NewSqlChanges)

End Interface
End Namespace
