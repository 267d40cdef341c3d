' Holds one task status row: id, name, text and background colours, closed flag, modification
' date, source and remote server id.
Namespace Global.BELREDOR
Public Class OTTaskStatusArgs
    Public Sub New()

    End Sub

    Public TaskStatusId As Long
    Public TaskStatusName As String
    Public TextColor As String

    Public BgColor As String

    Public IsClosed As Boolean
    Public SystemDefined As String = String.Empty
    Public ModifiedDate As DateTime
    Public Source As String
    Public RemoteServerID As Long

End Class
End Namespace
