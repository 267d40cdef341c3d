Namespace BELREDOR.CALTANIA.Model
''' <summary>
''' Holds one restriction record: a non-nullable id, two optional group ids, and two text fields.
''' </summary>
Public Class om_group_restriction
    Public Property restriction_id As Long
    Public Property group_id As Nullable(Of Long)
    Public Property restriction_group_id As Nullable(Of Long)
    Public Property temp_id As String
    Public Property type As String
End Class
End Namespace
