' Codes A and U separating the all-users case from the per-user case.
Namespace BELREDOR.CALTANIA.DTO
    Public Class IPRangeUserType
        Public Const ALL As String = "A"
        Public Const USER As String = "U"
    End Class
End Namespace
