''' <summary> Values the peer (LAN) file server and its clients share. </summary>
Public Class Constants
    ''' <summary> This machine's LAN address; the peer server fills it in when it starts. </summary>
    Public Shared LOCAL_IP_ADDRESS As String
    Public Shared PEER_FILE_SERVER_PORT As Integer = 15223
End Class
