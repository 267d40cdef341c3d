Imports System.Data.Entity
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA
Partial Friend Class SyncNotes

End Class
End Namespace
