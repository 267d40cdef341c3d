' Holds one group chat member, linked to its chat by the groupchat_key strings rather than by an
' object reference.
Namespace OMDB.Model
Public Class om_groupchat_user

    Public Property groupchat_user_id As Long
    Public Property groupchat_key As String
    Public Property groupchat_new_key As String
    Public Property display_name As String
    Public Property created_date As Nullable(Of DateTime)
    Public Property am_owner As Nullable(Of Boolean)

End Class
End Namespace
