''' <summary>
''' String codes for a chat room member's role: owner, admin or member.
''' </summary>
Friend Class ChatRoomUserRole
    Public Const Owner As String = "O"
    Public Const Admin As String = "A"
    Public Const Member As String = "M"
End Class
