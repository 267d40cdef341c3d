Namespace Global.BELREDOR
''' <summary>
''' Holds a project's task count; its Source field starts as Nothing, not empty.
''' </summary>
Public Class OTProjectTaskCountArgs
    Public ProjectID As Long
    Public ProjectName As String
    Public TaskCount As Integer

    Public Source As String
    Public RoomKey As String
    Public RemoteServerID As Long

End Class
End Namespace
