Namespace BELREDOR.CALTANIA.DTO
''' <summary>
''' Data of the server's tables om_chat_room, om_chat_room_user, om_device_info and om_api, as the
''' server (024) reads and writes them through LSDb.
''' </summary>
Public Class ChatRoom
    Public Property ChatRoomID As Long
    Public Property CompanyID As Long?
    Public Property RoomName As String = String.Empty
    Public Property RoomKey As String = String.Empty
    Public Property UpdatedDate As Date?
    Public Property LeaveRoom As Boolean?
    Public Property AdminOnlyChat As Boolean?
    Public Property PhotoKey As String = String.Empty
    Public Property PinMessage As String
    ''' <summary>When the reading user last saw the room (rooms read for one user).</summary>
    Public Property LastSeenDate As Date?
    Public Property ChatRoomUserList As List(Of ChatRoomUser)
    ''' <summary>The ids of the room's active users (rooms read by key list).</summary>
    Public Property Members As Long()
End Class

Public Class ChatRoomUser
    Public Property ChatRoomUserID As Long
    Public Property ChatRoomID As Long?
    Public Property UserID As Long?
    Public Property UserKey As String = String.Empty
    Public Property Role As String = String.Empty
    Public Property IsActive As Boolean?
    Public Property IsNotify As Boolean?
    Public Property LastSeenDate As Date?
    Public Property RoomKey As String = String.Empty
    Public Property RoomName As String = String.Empty
    Public Property UserDisplayName As String = String.Empty
    Public Property UserLoginName As String = String.Empty
    Public Property UserStatus As String = String.Empty
End Class

Public Class DeviceInfo
    Public Property DeviceInfoID As Long
    Public Property UserID As Long
    Public Property DeviceID As String
    Public Property AccessKey As String
    Public Property DeviceInfo As String
    Public Property CreatedDate As Date
    Public Property LastLoginDate As Date
    Public Property LoginAttemptCount As Long
    Public Property IsMobile As Boolean?
End Class

Public Class API
    Public Property APIKeyID As Long
    Public Property CompanyID As Long?
    Public Property Name As String
    Public Property APIKey As String
    Public Property Permissions As String = String.Empty
    Public Property Comments As String
    Public Property IsDefault As Boolean?
    Public Property Template As String
End Class
End Namespace
