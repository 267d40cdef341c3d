' The interlink client as 028's callers use it (AddRemoteServer, LocalUser, ServerUser, FileTransfer): 017's XMPPClient
' with the partner server's name and key, the login type and a test mode, connecting to ServerIP:ServerPort as set.
Public Class XMPPClient
    Inherits BELREDOR.Client.XMPPClient

    Public Property RemoteIdentificationName As String
    Public Property RemoteAccessKey As String
    ''' <summary>"RS" server link, "RSU" a user's session, "RST" a connection test (024 LoginTypes).</summary>
    Public Property LoginType As String
    ''' <summary>A test connection closes as soon as it is signed in.</summary>
    Public Property IsAuthTestConnection As Boolean
    Public Property Args As String()

    Public Overrides Function Connect() As Boolean
        Return Connect(ServerIP, ServerPort)
    End Function

    Private Sub OnStatusChange(sender As Object, s As ConnectionState, details As String) Handles MyBase.ServerStatusChange
        If IsAuthTestConnection AndAlso s = ConnectionState.Authenticated Then Close()
    End Sub
End Class
