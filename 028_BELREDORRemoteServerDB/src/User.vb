' Written from its callers (RSChatModule, FileTransfer, RActions, SActions): a local user's or this server's
' session on a partner server.
Imports BELREDOR.Plugin

Public Class User
    Public ExClient As XMPPClient
    Public Property ServerID As Long
    Public Property ServerUserID As Long
    Public Property CID As Long
    ''' <summary>The user's JID on this server.</summary>
    Public Property ServerUserJid As Jid
    ''' <summary>The name the partner server shows for the user.</summary>
    Public Property RemoteDisplayName As String

    Public ReadOnly Property MyJid As Jid
        Get
            Return ExClient?.MyJid
        End Get
    End Property

    Public ReadOnly Property isConnected As Boolean
        Get
            Return ExClient IsNot Nothing AndAlso ExClient.Authenticated
        End Get
    End Property

    Public Sub Send(el As Element)
        TraceLog.Write("RS Send: ", el)
        ExClient.Send(el)
    End Sub

    ''' <summary>Ends the stream and closes the socket: a session still signing in goes on after its stream's end.</summary>
    Public Sub Close()
        If ExClient Is Nothing Then Return
        ExClient.Close()
        ExClient.CloseConnection()
    End Sub
End Class

''' <summary>A local user's session on a partner server: what arrives there is delivered to the user here.</summary>
Public Class LocalUser
    Inherits User

    ''' <summary>The partner's bare JIDs (its rooms') by the plug-in users' that stand for them here (MessageToRemoteUser): one for
    ''' all sessions, as the plug-in users are, so a session signed in again reaches them before they write.</summary>
    Public Shared ReadOnly PartnerJids As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>Files for a partner user's account (PluginUserFile) handed on while the user has no session there (she is signed
    ''' out) or it is still signing in (at her sign-in, or as the partner restarts), by "server id_user id": they go once a
    ''' session has signed in to its end.</summary>
    Private Shared ReadOnly WaitingFiles As New Dictionary(Of String, List(Of protocol.client.Message))
    Private _signedIn As Boolean

    Public Sub Attach(client As XMPPClient)
        ExClient = client
        AddHandler client.OnMessage, Sub(s, m) Deliver(m)
        AddHandler client.OnPresence, Sub(s, p) Deliver(p)
        AddHandler client.OnIq, Sub(s, iq) Deliver(iq)
        AddHandler client.OnLogin, Sub(s)
                                       Dim files As List(Of protocol.client.Message) = Nothing
                                       Dim key = $"{ServerID}_{ServerUserID}"
                                       SyncLock WaitingFiles
                                           _signedIn = True
                                           If WaitingFiles.TryGetValue(key, files) Then WaitingFiles.Remove(key)
                                       End SyncLock
                                       If files IsNot Nothing Then files.ForEach(Sub(m) SActions.SendFile(Me, String.Empty, m))
                                   End Sub
    End Sub

    ''' <summary>The file goes from the user's session on the partner now, or once one has signed in to its end (its address
    ''' and stream host known).</summary>
    Public Shared Sub SendFile(serverID As Long, serverUserID As Long, msg As protocol.client.Message)
        Dim U As LocalUser
        SyncLock WaitingFiles
            U = RemoteServerConnectionCollection.GetUser(serverID, serverUserID)
            If U Is Nothing OrElse Not U._signedIn OrElse Not U.isConnected Then
                Dim key = $"{serverID}_{serverUserID}"
                If Not WaitingFiles.ContainsKey(key) Then WaitingFiles(key) = New List(Of protocol.client.Message)
                WaitingFiles(key).Add(msg)
                Return
            End If
        End SyncLock
        SActions.SendFile(U, String.Empty, msg)
    End Sub

    ''' <summary>The partner's user writes from his account here (of this link: its login name is his id there); one the partner
    ''' does not share with this server has none and reaches no user here, as a user not shared with a partner reaches none
    ''' there (RSChatModule.OnReceived); a room of the partner appears here as a plug-in user; the packet goes to the local user.</summary>
    Private Sub Deliver(el As protocol.XElement)
        Try
            If el.From IsNot Nothing AndAlso Not String.IsNullOrEmpty(el.From.User) Then
                Dim partner = el.From.Bare
                Dim account = PLUGIN_SERVICE_HOST.GetUsersByRemoteServerID(ServerID).FirstOrDefault(Function(a) PLUGIN_SERVICE_HOST.GetUserName(a.UserID) = el.From.User)
                If account IsNot Nothing Then
                    el.From = PLUGIN_SERVICE_HOST.GetUserJID(account.UserID)
                ElseIf Not partner.Contains("conference.") Then
                    Return
                Else
                    el.From = PLUGIN_SERVICE_HOST.CreateAndAddPluginUser(PLUGIN_ID, partner, ServerID, ServerUserID)
                    PartnerJids(el.From.Bare) = partner
                End If
            End If
            el.To = ServerUserJid
            el.SetAttribute("rsid", ServerID)
            PLUGIN_SERVICE_HOST.SendElementToUser(PLUGIN_ID, ServerUserJid, el)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class

''' <summary>This server's own link to a partner server, carrying the rscmd messages.</summary>
Public Class ServerUser
    Inherits User

    Public Property RemoteAccessKey As String
        Get
            Return ExClient.RemoteAccessKey
        End Get
        Set(value As String)
            ExClient.RemoteAccessKey = value
        End Set
    End Property

    Public Property RemoteIdentificationName As String
        Get
            Return ExClient.RemoteIdentificationName
        End Get
        Set(value As String)
            ExClient.RemoteIdentificationName = value
        End Set
    End Property

    Public Sub Attach(client As XMPPClient)
        ExClient = client
        AddHandler client.OnMessage, Sub(s, m) Call New RSChatModule().OnInternalReceived(m)
    End Sub

    ''' <summary>Hands a command on to the partner, signing in again first when the link is down.</summary>
    Public Sub ProcessMessage(msg As protocol.client.Message)
        If Not isConnected Then ExClient.Connect()
        Send(msg)
    End Sub
End Class
