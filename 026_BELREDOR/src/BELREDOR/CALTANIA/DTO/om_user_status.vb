' Entity row recording a user's status text and optional status date.
Namespace BELREDOR.CALTANIA.DTO
Public Class om_user_status
    Public Property user_status_id As Integer
    Public Property user_id As Integer
    Public Property status As String
    Public Property status_date As Date?
End Class
End Namespace
