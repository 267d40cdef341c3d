Namespace Global.BELREDOR
''' <summary>
''' A plain field bag for one project; BgColor and Source start as empty strings, not Nothing.
''' </summary>
Public Class OTProjectArgs
    Public ProjectID As Long
    Public ProjectName As String
    Public BgColor As String = String.Empty
    Public ModifiedDate As DateTime
    Public Source As String = String.Empty
    Public RemoteServerID As Long
End Class
End Namespace
