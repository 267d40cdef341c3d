' Defines the data objects used for chat rooms: the room with its settings and pending rename
' values, its members, notification and pin details, per-user chat counts, and short code
' constants for plugin and reminder kinds. Only ChatRoom holds logic, in two read-only properties
' that prefer a pending new key or name over the stored one.
Imports BELREDOR.OMDB.Model

Namespace OMDB.DTO
Public Class ChatRoom

#Region "getter setter"
    Public Property ChatRoomID As Long
    Public Property ChatRoomName As String = String.Empty
    Public Property ChatRoomKey As String = String.Empty
    ''' <summary>
    ''' Filled when a rename is pending; GetRoomName and GetRoomKey then return these instead of the
    ''' stored values.
    ''' </summary>
    Public Property NewChatRoomName As String = String.Empty
    Public Property NewChatRoomKey As String = String.Empty
    Public Property PhotoKey As String = String.Empty
    Public Property UpdatedDate As Date?
    Public Property ChatRoomNotification As Boolean? = True
    Public Property LeaveRoom As Boolean? = True
    Public Property AdminOnlyChat As Boolean? = False
    Public Property LastMessageDate As Date?
    Public Property IsRemoteServer As Boolean? = False
    Public Property RemoteServerID As Long? = 0
    Public Property IsActive As Boolean? = True
    Public Property LastMessageId As String
    ''' <summary>
    ''' Holds a single ChatRoomUser, not a collection; the member count is kept separately in
    ''' ChatRoomUsersCount.
    ''' </summary>
    Public Property ChatRoomUsers As ChatRoomUser
    Public Property ChatRoomUsersCount As Integer
    Public Property DraftMessage As String
    Public Property PinMessage As String

    ''' <summary>
    ''' Friend, so only code in this assembly can set or read the model rows behind the room's
    ''' users.
    ''' </summary>
    Friend Property IChatRoomUser As IEnumerable(Of om_chatroom_user)

#End Region


#Region "property"
    Public ReadOnly Property GetRoomKey As String
        Get
            ' IIf evaluates both arguments and returns Object, hence CStr; with NewChatRoomKey
            ' empty and ChatRoomKey "K1" the result is "K1".
            Return CStr(IIf(Not String.IsNullOrEmpty(NewChatRoomKey), NewChatRoomKey, ChatRoomKey))
        End Get
    End Property

    Public ReadOnly Property GetRoomName As String
        Get
            Return CStr(IIf(Not String.IsNullOrEmpty(NewChatRoomName), NewChatRoomName, ChatRoomName))
        End Get
    End Property


#End Region


End Class

Public Class NotifyChatRoom
    Public RoomKey As String
    Public RoomName As String
    Public RoomNotification As Boolean
End Class

Public Class ChatRoomUser

#Region "getter setter"
    Public Property ChatRoomID As Long
    Public Property ChatRoomUserID As Long
    Public Property ServerUserID As Long
    Public Property Role As String = String.Empty
    Public Property IsActive As Boolean?
    Public Property UserDisplayName As String = String.Empty
#End Region


End Class

Public Class UserRankLog
    Public Property UserID As Long
    Public Property ChatCount As Long
End Class

Public Class PinMessageDetails
    Public UserID As Long
    Public DisplayName As String
    Public MessageID As String
    Public Message As String
    Public MessageDate As String
End Class

Public Class PluginType
    Public Const Notes As String = ""
    Public Const Reminder As String = "R"
End Class

Public Class ReminderMuduleType
    Public Const TASK_REMINDER As String = "TR"
    Public Const TASK_START_DATE As String = "TS"
    Public Const TASK_DUE_DATE As String = "TD"
    Public Const OTHER_CALENDAR As String = "OC"
End Class

End Namespace
