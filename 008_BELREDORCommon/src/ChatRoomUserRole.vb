''' <summary>
''' Defines the one-letter role codes (owner, admin, member) that chat room participants carry.
''' </summary>
Public Class ChatRoomUserRole
    Public Const Owner = "O"
    Public Const Admin = "A"
    Public Const Member = "M"
End Class
