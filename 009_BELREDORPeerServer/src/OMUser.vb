' Keeps a shared registry of users keyed by string, and defines the peer user that handles parsed
' stream elements. Init must run before any other registry member, because each of them
' dereferences the shared dictionary. A PeerUser hands each element to the matching PeerActions
' routine according to its exact runtime type. On disconnect or end of stream, it removes itself
' from the registry, closes its connection and runs offline processing. Lookups filter the result
' of the dictionary's Copy and split users into temporary and permanent ones.
Imports BELREDOR.Common.Func
Imports OM.Packet.protocol
Imports OM.Packet.protocol.stream

Friend Class PeerUserCollection

    ''' <summary>
    ''' Add(userID, ...) stores a user under its Key, while PeerUser.onDisconnected removes by the
    ''' connection's SessionId.
    ''' </summary>
    Protected Shared _users As SafeDictionary(Of String, User)

    Public Shared Sub Init()
        _users = New SafeDictionary(Of String, User)
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal user As User)
        ' A key that is already present is ignored silently, so the first user registered under
        ' that key stays.
        If Not _users.ContainsKey(key) Then _users.Add(key, user)
    End Sub

    ''' <summary>
    ''' Builds the user, derives its JID from the key and registers it. If any step throws, the
    ''' error is logged and the partly set-up user is still returned, possibly unregistered. With a
    ''' duplicate key the new user is returned but not stored.
    ''' </summary>
    Public Shared Function Add(ByVal userID As Long, ByVal userKey As String, ByVal displayName As String) As PeerUser
        Dim newUser As New PeerUser
        Try
            newUser.User_Id = userID
            newUser.Key = userKey
            newUser.Display_Name = displayName
            newUser.SetJID()
            Add(newUser.Key, newUser)
        Catch ex As Exception
            LogData("LSUserCollection-Add", ex)
        End Try
        Return newUser
    End Function

    Public Shared Sub Remove(ByVal key As String)
        Try
            _users.Remove(key)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function CheckUserExists(ByVal key As String) As Boolean
        Return _users.ContainsKey(key)
    End Function

    Public Shared Function GetUser(ByVal key As String) As User
        Dim u As User = Nothing
        Try
            If CheckUserExists(key) Then u = _users.Item(key)
        Catch ex As Exception
        End Try
        Return u
    End Function

    Public Shared Function GetUsers() As User()
        ' Returns permanent users only, filtered from the result of Copy.
        Return _users.Copy.Where(Function(u) Not u.IsTempUser).ToArray
    End Function

    Public Shared Function GetUsers(ByVal userID As Long) As User()
        ' Also drops each user whose User_Id equals userID. And evaluates both conditions, unlike
        ' AndAlso.
        Return _users.Copy.Where(Function(u) Not u.IsTempUser And u.User_Id <> userID).ToArray
    End Function

    Public Shared Function GetUsersCount() As Integer
        ' Counts temporary and permanent users alike, unlike GetUsers.
        Return _users.Count
    End Function

    ''' <summary>
    ''' Compares names case-insensitively through ToLower and returns the first match. A Nothing
    ''' name, a non-PeerUser entry, or a Nothing Display_Name reached before a match raises an
    ''' exception inside the Try, and the result is then Nothing.
    ''' </summary>
    Public Shared Function GetUserByName(ByVal name As String) As User
        Dim usr As User = Nothing
        Try

            Dim users() As User = GetUsers()
            name = name.ToLower
            usr = users.Where(Function(u) CType(u, PeerUser).Display_Name.ToLower = name).FirstOrDefault
        Catch
        End Try

        Return usr
    End Function

    Public Shared Function GetTempUsers() As User()
        Return _users.Copy.Where(Function(u) u.IsTempUser).ToArray
    End Function

    Public Shared Function GetTempUsers(Of T)() As User()
        ' GetType.Equals matches the exact type T, so subclasses of T are not returned.
        Return _users.Copy.Where(Function(u) u.GetType.Equals(GetType(T)) AndAlso u.IsTempUser).ToArray
    End Function

    Public Shared Function GetTempUsersCount() As Integer
        Return _users.Copy.Where(Function(u) u.IsTempUser).Count
    End Function

    Public Shared Sub ClearAll()
        If _users IsNot Nothing Then _users.Clear()
    End Sub

    Public Shared Sub Dispose()
        ' Connections are closed over the Copy result. A failure to close one user's connection is
        ' swallowed and does not stop the loop.
        Dim l As User() = _users.Copy
        For Each usr As User In l
            Try
                usr.CloseConnection()
            Catch
            End Try
        Next
        _users.Clear()
    End Sub

End Class

Friend Class PeerUser
    Inherits XUser

    Private _authenticateTimer As Timers.Timer
    Private Const AUTHENTICATED_TIMEOUT As Integer = 1000

    Public Sub SetJID()
        ' With Key "u1@srv" this gives the bare JID. SetJID("r1") below gives "u1@srv/r1".
        Me.JID = New Packet.Jid(Me.Key)
    End Sub

    Public Sub SetJID(ByVal resource As String)
        Me.JID = New Packet.Jid(String.Format("{0}/{1}", Me.Key, resource))
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        Try
            ' Removal from the registry, detaching and closing the connection all happen before
            ' offline processing runs for this user.
            If PeerUserCollection.CheckUserExists(s.SessionId) Then PeerUserCollection.Remove(s.SessionId)
            Me.RemoveConnection(s)

            Call s.CloseConnection()

            Call PeerActions.Offline_Process(Me)
        Catch ex As Exception
            LogData("UnauthUser-onDisconnected", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raw bytes are ignored; this user acts only on parsed stream elements.
    ''' </summary>
    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)

    End Sub

    Protected Overrides Sub OnStreamElement(ByVal sender As OMConnection, ByVal e As Node)

        Try

            ' The element is retyped first because each Case compares the runtime type for
            ' equality, so a subclass never falls into its base type's case. Cases with no body
            ' accept the element and do nothing, and types with no case are dropped too.
            e = CorrectType(sender, e)
            Select Case e.GetType

                Case GetType(BELREDOR.Packet.protocol.client.Stream)
                    PeerActions.ProcessStreamElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.stream.Auth)
                    PeerActions.ProcessAuthElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.iq.BindIq)
                    PeerActions.ProcessBindElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.iq.PubsubIq)
                Case GetType(BELREDOR.Packet.protocol.iq.SessionIq)
                    PeerActions.ProcessSessionElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.iq.DiscoItemsIq)
                    PeerActions.ProcessServiceDiscoItemsElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.iq.DiscoInfoIq)
                    PeerActions.ProcessServiceDiscoInfoElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.iq.RosterIq)
                    PeerActions.ProcessRosterElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.client.Presence)
                    PeerActions.ProcessPresenceElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.client.Message)
                    PeerActions.ProcessMessageElement(Me, sender, e)

                Case GetType(BELREDOR.Packet.protocol.iq.PrivateIq)
                Case GetType(BELREDOR.Packet.protocol.advanced.PingIq)
                Case GetType(BELREDOR.Packet.protocol.iq.VcardIq)

                Case GetType(BELREDOR.Packet.protocol.advanced.SIIq)
                    PeerActions.ProcessSIQElement(Me, sender, e)
                ' Only elements whose type is exactly IQ arrive here. Typed IQ subclasses without
                ' a case of their own are dropped.
                Case GetType(BELREDOR.Packet.protocol.client.IQ)
                    PeerActions.ProcessIQElement(Me, sender, e)
                Case GetType(BELREDOR.Packet.protocol.iq.VersionIq)
                Case GetType(BELREDOR.Packet.protocol.stream.StartTls)
                Case GetType(BELREDOR.Packet.protocol.stream.Proceed)
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Overrides Sub OnStreamEnd(ByVal sender As OMConnection, ByVal e As Node)
        Try
            ' End of stream is handled as a disconnect, with Nothing for the event arguments.
            Call onDisconnected(sender, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Overrides Sub OnStreamError(ByVal sender As OMConnection, ByVal ex As Exception)
    End Sub

    Protected Overrides Sub OnStreamStart(ByVal sender As OMConnection, ByVal e As Node)
        Try
            ' The opening stream node goes through the same dispatcher, where the Stream case
            ' handles it.
            Call OnStreamElement(sender, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears authentication on the user and its connection before replying with a SASL failure.
    ''' Data "E" gives temporary_auth_failure, and any other value, including Nothing, gives
    ''' not_authorized. The cast throws, and the error is logged, if the connection is not an
    ''' XmppConnection.
    ''' </summary>
    Public Sub UserAuthenticatedFail(ByVal data As String)
        Try
            Me.Authenticated = False
            _userConnection.Authenticated = False
            Dim f As SASLFailure
            Select Case data
                Case "E"
                    f = New SASLFailure(BELREDOR.Packet.protocol.stream.SASLFailureType.temporary_auth_failure)
                Case Else
                    f = New SASLFailure(BELREDOR.Packet.protocol.stream.SASLFailureType.not_authorized)
            End Select

            CType(_userConnection, XmppConnection).Send(f)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After AUTHENTICATED_TIMEOUT milliseconds (1000, about one second), the Elapsed handler runs
    ''' on a thread-pool thread. Each call creates a new timer and replaces the field.
    ''' </summary>
    Private Sub EnableTimer()
        Try
            _authenticateTimer = New Timers.Timer
            _authenticateTimer.Enabled = True
            _authenticateTimer.Interval = AUTHENTICATED_TIMEOUT
            AddHandler _authenticateTimer.Elapsed, AddressOf AnonymousTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AnonymousTimerElapsed()
        Try
            ' Stopping first keeps the timer from firing again. Failures while closing or
            ' disposing are swallowed.
            _authenticateTimer.Stop()
            _authenticateTimer.Enabled = False
            CloseConnection()
            Me.Dispose()
        Catch ex As Exception
        End Try
    End Sub

End Class
