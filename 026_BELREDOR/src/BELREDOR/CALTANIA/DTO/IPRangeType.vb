' One-letter codes separating local, remote and other IP ranges.
Namespace BELREDOR.CALTANIA.DTO
    Public Class IPRangeType
        Public Const LOCAL As String = "L"
        Public Const REMOTE As String = "R"
        Public Const Other As String = "O"
    End Class
End Namespace
