' Pairs two user ids as one favorite entry, keyed by favorite_id.
Namespace BELREDOR.CALTANIA.Model
Public Class om_user_favorite
    Public Property favorite_id() As Long
    Public Property user_id() As Long
    Public Property favorite_user_id() As Long
End Class
End Namespace
