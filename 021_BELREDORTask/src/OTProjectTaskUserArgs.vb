' Holds one follower entry for a task, with its ids, a Type code from TaskUserType and a Key, and
' also declares those type codes.
Namespace Global.BELREDOR
Public Class OTProjectTaskUserArgs
    Public ProjectTaskUserID As Long

    Public EntityId As Long
    Public ServerTaskID As Long

    Public UserID As Long

    Public Type As String
    Public Key As String

End Class

Public Class TaskUserType
    Public Const CHATROOM As String = "C"
    Public Const DEPARTMENT As String = "D"
    ''' <summary>
    ''' This code is two letters while the other three are one, so any fixed-width check on Type
    ''' must allow for it.
    ''' </summary>
    Public Const OUTPUT_TIME As String = "OT"
    Public Const USER As String = "U"
End Class
End Namespace
