' Named custom group record with an overridable property that references one om_custom_group_user.
Namespace OMDB.Model
Partial Public Class om_custom_group
    Public Property custom_group_id As Long
    Public Property custom_group_name As String
    Public Overridable Property groupusers As om_custom_group_user
End Class
End Namespace
