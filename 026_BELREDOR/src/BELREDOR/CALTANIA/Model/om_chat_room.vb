' Describes a chat room and its member rows in ChatRoomUser; each om_chat_room_user points back to
' its room through ChatRoom.
Namespace BELREDOR.CALTANIA.Model
Public Class om_chat_room

    ''' <summary>
    ''' The constructor fills ChatRoomUser with an empty set, so a new room can take members without
    ''' a null check.
    ''' </summary>
    Public Sub New()
        ChatRoomUser = New HashSet(Of om_chat_room_user)
    End Sub

    Public Property chat_room_id As Long
    Public Property company_id As Long?

    Public Property room_name As String
    Public Property room_key As String
    Public Property updated_date As Date?
    Public Property leave_room As Boolean?
    Public Property admin_only_chat As Boolean?
    Public Property photo_key As String
    Public Property pin_message As String

    Public Overridable Property ChatRoomUser As ICollection(Of om_chat_room_user)

End Class
End Namespace
