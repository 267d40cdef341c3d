' Written from its callers (RSChatModule, RActions, SActions): the live links to partner servers and the
' users' sessions on them, and the partner's users as this server knows them.
Imports BELREDOR.Plugin

Public Class RemoteServerConnection
    Public Property ServerID As Long
    Public Property ServerIP As String
    Public Property ServerUser As ServerUser
    Public ReadOnly Users As New SafeDictionary(Of Long, LocalUser)

    Public ReadOnly Property Authenticated As Boolean
        Get
            Return ServerUser IsNot Nothing AndAlso ServerUser.isConnected
        End Get
    End Property

    Public Sub Send(el As Element)
        ServerUser.Send(el)
    End Sub

    Public Sub Close()
        For Each u In Users.Copy()
            u.Close()
        Next
        Users.Clear()
        If ServerUser Is Nothing Then Return
        ServerUser.Close()
    End Sub
End Class

Public Class RemoteServerConnectionCollection
    Private Shared ReadOnly _connections As New SafeDictionary(Of Long, RemoteServerConnection)

    Public Shared Sub Add(c As RemoteServerConnection)
        DeleteRemoteServer(c.ServerID)
        _connections.Add(c.ServerID, c)
    End Sub

    Public Shared Function GetRemoteServerConnection(serverID As Long) As RemoteServerConnection
        If _connections.ContainsKey(serverID) Then Return _connections(serverID)
        Return Nothing
    End Function

    Public Shared Function GetRemoteServerConnections() As RemoteServerConnection()
        Return _connections.Copy()
    End Function

    Public Shared Function GetUser(serverID As Long, serverUserID As Long) As LocalUser
        Dim c = GetRemoteServerConnection(serverID)
        If c Is Nothing OrElse Not c.Users.ContainsKey(serverUserID) Then Return Nothing
        Return c.Users(serverUserID)
    End Function

    ''' <summary>Drops the link to a partner server, its users' sessions and its users shown here.</summary>
    Public Shared Sub DeleteRemoteServer(serverID As Long)
        Dim c = GetRemoteServerConnection(serverID)
        If c Is Nothing Then Return
        _connections.Remove(serverID)
        c.Close()
        PLUGIN_SERVICE_HOST?.RemoveAllPluginUsers(serverID)
    End Sub

    Public Shared Sub Dispose()
        For Each c In GetRemoteServerConnections()
            DeleteRemoteServer(c.ServerID)
        Next
    End Sub
End Class

Public Class RemoteServerCollection
    Private Shared ReadOnly _users As New SafeDictionary(Of Long, List(Of RemoteUser))

    ''' <summary>Replaces the partner's user list (RActions.ProcessRSDetailsResponse).</summary>
    Public Shared Sub SetRemoteUsers(serverID As Long, users As List(Of RemoteUser))
        _users.Remove(serverID)
        _users.Add(serverID, users)
    End Sub

    Public Shared Function GetRemoteUsers(serverID As Long) As List(Of RemoteUser)
        If _users.ContainsKey(serverID) Then Return _users(serverID)
        Return New List(Of RemoteUser)
    End Function

    Public Shared Function GetRemoteUserByLocalName(serverID As Long, localName As String) As RemoteUser
        Return GetRemoteUsers(serverID).FirstOrDefault(Function(u) u.LocalDisplayName = localName OrElse u.LoginName = localName)
    End Function
End Class
