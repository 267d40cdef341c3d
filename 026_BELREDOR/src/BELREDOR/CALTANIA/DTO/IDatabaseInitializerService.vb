' Contract for classes that configure database initialization given an optional file path, plus
' the codes that choose a provider.
Namespace BELREDOR.CALTANIA.DTO
Public Interface IDatabaseInitializer
    Sub SetDatabaseInitializer(sqlcePath As String)
End Interface

Public Enum ProviderEnum As Integer
    SqlServer = 1
    SqlCE = 2
End Enum
End Namespace
