''' <summary>A user as the host knows it.</summary>
Public Class UserInfo
    Public Property UserId As Long
    Public Property Id As Long
    Public Property Key As String
    Public Property JKey As Jid
    Public Property Name As String
    Public Property DisplayName As String
    Public Property Groupname As String
    Public Property GroupsString As String
    Public Property ParentGroups As List(Of String)
    Public Property AccessGroup As String
    Public Property Status As String
    Public Property UserStatus As UserStatus
    Public Property Rank As Integer
    Public Property ServerUserID As Long
    Public Property IsDeletedUser As Boolean
End Class

Public Class GroupInfo
    Public Property ID As Long
    Public Property GroupID As Long
    Public Property UserGroupId As Long
    Public Property Groupname As String
    Public Property UsersCount As Integer
    Public Property IsDeletedUser As Boolean
End Class

Public Class UserFullInfo
    Public Property Name As String
    Public Property Email As String
    Public Property Phone As String
    Public Property CompanyName As String
End Class

Public Class ChatRoomInfo
    Public Enum ChatRoomType
        Group
        Channel
    End Enum

    Public Property ChatRoomID As Long
    Public Property ChatRoomKey As String
    Public Property ChatRoomName As String
    Public Property PhotoPath As String
    Public Property AdminOnlyChat As Boolean
    Public Property RemoteServerID As Long
    Public Property GroupType As ChatRoomType
    Public Property IsDeletedUser As Boolean
End Class

Public Class ChatRoomUserInfo
    Public Property ServerUserID As Long
    Public Property UserDisplayName As String
End Class
