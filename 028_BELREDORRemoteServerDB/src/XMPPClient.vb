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

    ''' <summary>
    ''' A sign-in with a login type sends it after the user name and password, with this plug-in's ID and the
    ''' partner's name and key, as 024 reads them (CSActions, IsValidIdentificationName); a server link ("RS") adds
    ''' this server's own name and key, which the partner keeps for the link (CSConnection.RemoteServerLogin).
    ''' </summary>
    Private Sub OnSasl(sender As Object, args As SaslEventArgs) Handles MyBase.OnSaslStart
        If String.IsNullOrEmpty(LoginType) Then Return
        args.Auto = False
        args.Mechanism = Nothing
        Dim fields As New List(Of String) From {"", Username, Password, LoginType, PLUGIN_ID, RemoteIdentificationName, RemoteAccessKey}
        If LoginType = "RS" Then fields.AddRange({GetMyIdentificationName(), ACCESS_KEY})
        Send(New protocol.stream.Auth(protocol.stream.MechanismType.CUSTOM_AUTH, Convert.ToBase64String(Encoding.UTF8.GetBytes(String.Join(vbNullChar, fields)))))
    End Sub
End Class
