' Holds one starred message with the sender's name, the text, an optional file name and path, and
' group chat or chatroom flags.
Namespace OMDB.Model
Public Class om_starred_messages
    Public Property log_id As Long
    Public Property created_time As Date
    Public Property user_id As Long
    Public Property type As String
    Public Property message_id As String
    Public Property message As String
    Public Property is_file As Boolean
    Public Property file_name As String
    Public Property file_path As String
    Public Property is_groupchat As Boolean
    Public Property is_chatroom As Boolean
    Public Property groupchat_key As String
    Public Property updated_time As Date
    Public Property from_name As String
    ''' <summary>
    ''' Only is_offline is Nullable; the other flags default to False and the times to Date.MinValue
    ''' until they are assigned.
    ''' </summary>
    Public Property is_offline As Nullable(Of Boolean)

End Class
End Namespace
