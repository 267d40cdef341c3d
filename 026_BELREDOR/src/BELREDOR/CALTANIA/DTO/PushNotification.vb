' Two records: a server with its IP address, and a user's push registration with its keys,
' operating system and online flag.
Namespace BELREDOR.CALTANIA.DTO
Public Class Server
    Public Property ServerID As Long
    Public Property ServerIP As String
    Public Property UpdatedDate As Date
End Class
Public Class PushNotification
    Public Property PushNotificationID As Long
    Public Property UserID As Long
    Public Property RegisterKey As String
    ''' <summary>
    ''' Keeps a second registration key alongside RegisterKey, so each user record can carry two
    ''' separate tokens.
    ''' </summary>
    Public Property VoiceRegisterKey As String
    Public Property OperatingSystem As String
    Public Property UpdatedDate As Date
    Public Property IsOnline As Boolean
End Class
End Namespace
