Namespace BELREDOR.CALTANIA
''' <summary>
''' A row of om_share_user, which ClusterLinkServer names here; only the older DTO model file
''' (left out of the build) held it.
''' </summary>
Public Class om_share_user
    Public Property share_user_id As Integer
    Public Property cluster_linkserver_id As Integer
    Public Property user_id As Integer
    Public Property group_id As Integer
    Public Property is_accepted As Boolean
End Class
End Namespace
