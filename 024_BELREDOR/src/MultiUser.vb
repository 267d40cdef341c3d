' Tracks one user's XMPP connections, dispatches their incoming stream elements to registered
' handlers, and runs sign-out when a connection ends. When a connection is added, setConnection
' either links the user into plugins or tells the plugins about the extra session. Signout,
' reached from onDisconnected and OnStreamEnd, removes the connection and reports push and network
' state to the CS. If other non-temporary connections remain, it hands the network ID to the next
' connection; if none remain, it runs offline processing now or after a 30-second delay. That
' delay and the one-second close after a failed login share the single _signoutTimer field, and
' StopSignoutTimer is called before either timer is created.
Imports BELREDOR
Imports BELREDOR.Packet.Jid
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.field
Imports BELREDOR.Packet.protocol.Node
Imports BELREDOR.Packet.protocol.stream
Imports BELREDOR.Plugin
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet.protocol.field.message
Imports System.Timers
Imports BELREDOR.OMUser
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.Web.UI

Public Class MultiUser
    Inherits MUser

    ''' <summary>
    ''' Set to ShowType.NONE by the constructor; nothing else in this class changes it.
    ''' </summary>
    Dim _UserStatus As ShowType
#Region "Property"
    Property UserStatus() As ShowType
        Get
            Return _UserStatus
        End Get
        Set(ByVal value As ShowType)
            _UserStatus = value
        End Set
    End Property
#End Region

    Public Sub New()
        UserStatus = ShowType.NONE
    End Sub

#Region "Event"
    Event StatusChange(ByVal u As MultiUser, ByVal userID As Int64, ByVal e As BELREDOR.Packet.protocol.client.Presence)
    Event Logout(ByVal u As MultiUser, ByVal userID As Int64)

    Delegate Sub PushNotificationDelegate(ByVal fromName As String, ByVal toJID As BELREDOR.Packet.Jid, ByVal mesage As BELREDOR.Packet.protocol.client.Message)
#End Region

    ''' <summary>
    ''' Holds whichever timer is pending: the one-shot delayed sign-out from Signout or the close
    ''' timer from EnableTimer. StopSignoutTimer stops it and sets it to Nothing, so only one timer
    ''' is live at a time.
    ''' </summary>
    Private _signoutTimer As System.Timers.Timer

#Region "Property"
    Sub SetJID()
        Jid = New Jid(Key)
    End Sub

    ''' <summary>
    ''' With resource "web", the JID becomes "Key/web"; the overload above uses the bare Key.
    ''' </summary>
    Sub SetJID(resource As String)
        Jid = New Jid(String.Format("{0}/{1}", Key, resource))

    End Sub
#End Region

    Sub setConnection(ByVal c As BELREDOR.OMSockets.XmppConnection)
        Try
            ' A reconnect within the delayed-signout window cancels the pending offline
            ' processing.
            StopSignoutTimer()
            MyBase.setConnection(c)
            ' Counts non-temporary connections after this one is added. A count of exactly one
            ' queues the plugin connect on the thread pool. Any higher count only sends plugins a
            ' cmd 259 message carrying the new session ID, and only if the user is already linked
            ' to a plugin.
            If GetConnectionCount() = 1 Then
                ThreadPool.QueueUserWorkItem(AddressOf PluginAction.ConnectUserIntoPlugins, Me)
            Else
                If PluginAction.IsUserLinkedToPlugin(Me.User_Id) Then
                    Dim msg = New client.Message
                    msg.Type = MessageType.chat
                    msg.From = Me.Jid
                    msg.SetAttribute("mt", 5)
                    msg.SetAttribute("cmd", 259)
                    msg.SetAttribute("sid", c.SessionId) 'Add SessionID
                    PluginAction.SendInternalMessage(msg)
                End If
            End If
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    Public Function GetAllConnectionCount() As Int16
        ' Counts a snapshot that includes temporary connections, unlike GetConnectionCount.
        Return UserConnections.Copy().Count
    End Function

    Public Function GetAllConnections() As OMSockets.XmppConnection()
        Return UserConnections.Copy()
    End Function

    Public Function GetConnectionCount(Optional ByVal escapeSessionID As String = "") As Int16

        ' Counts only non-temporary connections and also skips escapeSessionID when one is given.
        ' With a temp connection A and normal connections B and C, GetConnectionCount() returns 2
        ' and GetConnectionCount(C's session) returns 1.
        Return If(Not String.IsNullOrEmpty(escapeSessionID), UserConnections.Copy.Where(Function(c As OMSockets.XmppConnection) (Not c.IsTempConnection AndAlso c.SessionId <> escapeSessionID)).Count, UserConnections.Copy.Where(Function(c As OMSockets.XmppConnection) Not c.IsTempConnection).Count)

    End Function

    Function AvailableDesktopConnection() As Boolean
        Return UserConnections.Copy.Where(Function(c As OMSockets.XmppConnection) Not c.IsMobileClient).Count > 0
    End Function

    Function AvailableMobileConnection() As Boolean
        Return UserConnections.Copy.Where(Function(c As OMSockets.XmppConnection) c.IsMobileClient).Count > 0
    End Function

#Region "Tempusers"
    Sub UserAuthenticated(ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal data As String, Optional messageCount As Int16 = 0)
        ' The user is flagged as authenticated before the stream reset is tried, so the flag is
        ' already True even when the reset fails and the connection is signed out.
        Authenticated = True

        If c.ResetStreamParser() Then
            Dim s = New Success
            s.SetAttribute("Detail", data)
            If messageCount > 0 Then
                ' The mcnt attribute appears only when messageCount is positive; zero leaves it
                ' out.
                s.SetAttribute("mcnt", messageCount)
            End If
            c.Send(s)
        Else
            Signout(c)
        End If
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMSockets.OMConnection, ByVal e As System.EventArgs)
        If TRACE_LOG Then Func.AppendFile("*** onDisconnected: " & Display_Name & ", " & s.SessionId)
        ' The sign-out is delayed only while gCSCONNECTED is true; otherwise offline processing
        ' runs at once.
        Signout(s, IIf(gCSCONNECTED, True, False))
    End Sub

#End Region

    Sub Signout(ByVal s As OMSockets.OMConnection, Optional ByVal delaySignout As Boolean = False)
        Try
            If s Is Nothing Then Return
            If TRACE_LOG Then Func.AppendFile("*** Signout: " & Display_Name & ", " & User_Id & ", SessionID: " & s.SessionId & ",Count: " & GetConnectionCount())
            If UserConnections Is Nothing Then Return
            ' Removed by session ID first, so every connection count below already excludes this
            ' connection.
            UserConnections.Remove(s.SessionId)
            Dim c = CType(s, OMSockets.XmppConnection)

            ' These values are read before the connection is removed and closed, and are used
            ' later for the offline newsfeed presence.
            Dim networkID = c.NetworkID, deviceID = c.DeviceID, isMobileClient = c.IsMobileClient

            ' Mobile, non-temporary connections are registered as push connections stamped with
            ' the current time.
            If c.IsMobileClient AndAlso Not c.IsTempConnection Then
                ASActions.AddPushConnection(Me, c.Version, c.MobileKey, Now, c.MobileVoiceKey)
            End If

            RemoveConnection(s)

            s.CloseConnection()
            'Signout all device
            If Not delaySignout AndAlso SingoutAllDevices AndAlso UserConnections.Count > 0 Then
                Dim failure As New SASLFailure(SASLFailureType.conflict)
                For Each cws In UserConnections.Copy
                    cws.Send(failure)
                Next
                RegisterKey = String.Empty
            End If

            UpdatePushNotificationState(s)
            CheckMobileConnection()

            ' Temporary connections do not count, so a user left with only temp connections is
            ' treated as fully signed out.
            If GetConnectionCount() = 0 Then
                Try
                    If delaySignout Then

                        If TRACE_LOG Then Func.AppendFile("Signout-Delay: " & User_Id & ", " & Display_Name & ", " & s.SessionId)
                        StopSignoutTimer()
                        ' The network ID is re-sent with isSendToCSAlways True, so the CS hears it
                        ' even when nothing changed. SignoutTimerElapsed later reads the
                        ' NetworkID, DeviceID and IsMobileClient stored here.
                        If c.ValidConnection() Then
                            SetNetworkID(networkID, c.SessionId, False, True, c.DeviceID, c.IsMobileClient, c.IsTerminalClient)
                        End If
                        _signoutTimer = New Timers.Timer
                        _signoutTimer.Enabled = True
                        ' AutoReset False makes the timer fire once, 30 seconds later.
                        _signoutTimer.AutoReset = False
                        _signoutTimer.Interval = 30 * 1000
                        AddHandler _signoutTimer.Elapsed, AddressOf SignoutTimerElapsed

                        'Remove chat room if user connection is unavailable
                        If Not IsTempUser Then
                            MUC.RemoveUserFromRSSingleChatMUCOnly(Jid)
                        End If
                    Else
                        If TRACE_LOG Then Func.AppendFile("Signout-Offline_Process: " & User_Id & ", " & Display_Name & ", " & s.SessionId)
                        ASActions.Offline_Process(Me, , , networkID, c.IsMobileClient, c.DeviceID)
                    End If
                Catch ex As Exception
                    Func.AppendFile("Signout2", ex)
                End Try
            Else
                Try

                    Dim p As New client.Presence
                    p.From = [Jid]
                    p.Type = PresenceType.unavailable
                    Send(s, p)
                    ' The user's network ID moves to the next connection only when that connection
                    ' has a positive network ID and is valid; otherwise the old values stay.
                    Dim nextConnection = GetNextConnection()
                    If nextConnection IsNot Nothing AndAlso nextConnection.NetworkID > 0 AndAlso nextConnection.ValidConnection Then
                        SetNetworkID(nextConnection.NetworkID, nextConnection.SessionId, True, True, nextConnection.DeviceID, nextConnection.IsMobileClient, nextConnection.IsTerminalClient)

                    End If
                    ' Reports the departed connection's own network and device, using the values
                    ' captured before it was closed.
                    SendOfflineStatus(networkID, deviceID, isMobileClient)
                Catch ex As Exception
                    Func.AppendFile("Signout3", ex)
                End Try
            End If

        Catch ex As Exception
            Func.AppendFile("Signout", ex)
        End Try
    End Sub

    Private Sub SendOfflineStatus(ByVal networkID As Int64, Optional ByVal deviceID As String = "", Optional ByVal isMobileClient As Boolean = False)
        Try
            Dim p = New BELREDOR.Packet.protocol.client.Presence()
            p.From = Jid
            p.Type = PresenceType.newsfeed
            p.SetAttribute("nid", networkID)
            ' deviceid and ismob are sent together and only when a device ID exists; an empty
            ' deviceID gives a presence with just nid.
            If Not String.IsNullOrEmpty(deviceID) Then
                p.SetAttribute("deviceid", deviceID)
                p.SetAttribute("ismob", Func.CBit(isMobileClient))
            End If
            ASActions.SendToCS(p)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    Private Sub UpdatePushNotificationState(ByVal s As OMSockets.OMConnection)
        Try
            Dim c = CType(s, OMSockets.XmppConnection)
            ' Only mobile connections with a mobile key send anything; the CS gets cmd 79 with
            ' online 0 and the key as the body.
            If Not c.IsMobileClient OrElse String.IsNullOrEmpty(c.MobileKey) Then
                Return
            End If

            Dim m = New client.Message With {.Type = MessageType.chat}
            m.SetAttribute("cmd", 79)
            m.SetAttribute("online", "0")
            m.Body = c.MobileKey
            m.From = Jid
            ASActions.SendToCS(m)
        Catch ex As Exception
            Func.AppendFile("UpdatePushNotificationState", ex)
        End Try
    End Sub

#Region "Disconnect Timer"
    Private Sub SignoutTimerElapsed()
        Try

            If TRACE_LOG Then Func.AppendFile("SignoutTimerElapsed: " & User_Id & ", " & Display_Name)
            ' An Elapsed event can still arrive after StopSignoutTimer has cleared the field; in
            ' that case nothing is processed.
            If _signoutTimer Is Nothing Then
                If TRACE_LOG Then Func.AppendFile("SignoutTimerElapsed-_signoutTimer is nothing: " & User_Id & ", " & Display_Name)
                Return
            End If
            ' Read before StopSignoutTimer sets the field to Nothing. With the 30000 ms delay this
            ' gives 30, which is passed on as the elapsed time.
            Dim pastTime As Integer = _signoutTimer.Interval / 1000

            StopSignoutTimer()
            ' The user is looked up again by Key. If the stored user has any non-temporary
            ' connection again, the user came back during the delay and offline processing is
            ' skipped.
            Dim u = CType(LSUserCollection.GetUser(Key), MultiUser)
            If u IsNot Nothing AndAlso u.GetConnectionCount > 0 Then
                If TRACE_LOG Then Func.AppendFile("SignoutTimerElapsed-User is nothing: " & User_Id & ", " & Display_Name)
                Return
            End If
            'sign off process --send to cs
            IsTerminalClient = False
            ASActions.Offline_Process(Me, , pastTime, NetworkID, IsMobileClient, DeviceID)

            If TRACE_LOG Then Func.AppendFile("SignoutTimerElapsed-Done: " & User_Id & ", " & Display_Name)

        Catch ex As Exception
            Func.AppendFile("SignoutTimerElapsed", ex)
        End Try
    End Sub
#End Region

    Protected Overrides Sub OnReceived(ByVal s As OMSockets.OMConnection, ByVal b() As Byte)

    End Sub

    Protected Overrides Sub OnStreamElement(ByVal sender As OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            If gTrace Then TraceLog.Write("Recv << " + e.ToString)
            If TRACE_LOG Then Func.AppendFile("Recv << " + e.ToString)
            ' The type is corrected first, so the handler lookup in ProcessStreamElement sees the
            ' corrected type. A connection's elements are handled one after another, in the order they came.
            e = MyBase.CorrectType(sender, e)
            ' Each element is handled synchronously on the receiving call.
            ProcessStreamElement(New StreamElementArgs() With {.sender = sender, .e = e})
        Catch ex As Exception
            Func.AppendFile("OnStreamElement", ex)
        End Try
    End Sub

    Private Sub ProcessStreamElement(ByVal args As StreamElementArgs)
        Try
            ' Handlers are chosen by the element's runtime type; a type with no registered
            ' invokers is dropped silently.
            Dim p = HandlerStorage.GetInvokers(args.e.GetType)
            If p IsNot Nothing Then p.Invoke(Me, args.sender, args.e)
        Catch ex As Exception
            Func.AppendFile("ProcessStreamElement", ex)
        End Try
    End Sub

    Protected Overrides Sub OnStreamEnd(ByVal sender As OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            If TRACE_LOG Then Func.AppendFile("OnStreamEnd: " & User_Id & ", " & Display_Name & ", " & sender.SessionId)
            ' A closed stream always signs out without delay, unlike onDisconnected.
            Signout(sender)
        Catch ex As Exception
            Func.AppendFile("OnStreamEnd", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only logs the error; the connection is neither removed nor signed out here.
    ''' </summary>
    Protected Overrides Sub OnStreamError(ByVal sender As OMSockets.OMConnection, ByVal ex As System.Exception)
        Try
            If TRACE_LOG Then Func.AppendFile("OnStreamError: " & User_Id & ", " & Display_Name & ", " & sender.SessionId, ex)
            If gTrace Then TraceLog.Write("MultiUser-OnStreamError: " & User_Id & ", Count: " & GetConnectionCount())
        Catch ex1 As Exception
            Func.AppendFile("OnStreamError", ex1)
        End Try
    End Sub

    Protected Overrides Sub OnStreamStart(ByVal sender As OMSockets.OMConnection, ByVal e As BELREDOR.Packet.protocol.Node)
        Try
            ' The stream header goes through the same type correction and handler lookup as any
            ' other element.
            OnStreamElement(sender, e)
        Catch ex As Exception
            Func.AppendFile("OnStreamError", ex)
        End Try
    End Sub

    Sub UserAuthenticatedFail(ByVal data As String)
        Try
            If TRACE_LOG Then Func.AppendFile("UserAuthenticatedFail: " & data & "," & User_Id & ", " & Display_Name)
            Authenticated = False
            _userConnection.Authenticated = False
            ' The user is dropped from the collection before its connections are failed, so later
            ' lookups by Key no longer find it.
            LSUserCollection.Remove(Key)

            Dim s As New SASLFailure(SASLFailureType.invalid_authcid)

            ' Each connection is detached before it is sent invalid_authcid. The connections stay
            ' open until the one-second timer closes them.
            For Each c In UserConnections.Copy
                RemoveConnection(c)
                c.Send(s)
            Next
            EnableTimer()
        Catch ex As Exception
            Func.AppendFile("UserAuthenticatedFail", ex)
        End Try
    End Sub

    Private Sub EnableTimer()
        Try
            StopSignoutTimer()
            ' AutoReset is left at its default, but AnonymousTimerElapsed calls StopSignoutTimer
            ' first, so the timer acts only once.
            _signoutTimer = New Timers.Timer
            _signoutTimer.Enabled = True
            _signoutTimer.Interval = 1000
            AddHandler _signoutTimer.Elapsed, AddressOf AnonymousTimerElapsed
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Sub StopSignoutTimer()
        Try
            If _signoutTimer Is Nothing Then Return
            _signoutTimer.Stop()
            _signoutTimer.Enabled = False
            ' Clearing the field is what lets SignoutTimerElapsed tell a cancelled timer from a
            ' live one.
            _signoutTimer = Nothing
            If TRACE_LOG Then Func.AppendFile("StopSignoutTimer: " & User_Id & ", " & Display_Name)
        Catch ex As Exception
            Func.AppendFile("StopSignoutTimer", ex)
        End Try
    End Sub

    Private Sub AnonymousTimerElapsed()
        Try
            StopSignoutTimer()
            If TRACE_LOG Then Func.AppendFile("AnonymousTimerElapsed: " & User_Id & ", " & Display_Name)
            CloseConnections()
        Catch ex As Exception
        End Try
    End Sub

    Sub CloseConnections(Optional ByVal sessionID As String = "")
        Try
            If TRACE_LOG Then Func.AppendFile("CloseConnections: " & User_Id & ", " & Display_Name)
            StopSignoutTimer()
            For Each c In UserConnections.Copy
                ' An empty sessionID closes every connection; otherwise the one matching sessionID
                ' is kept open.
                If String.IsNullOrEmpty(sessionID) OrElse c.SessionId <> sessionID Then
                    c.CloseConnection()
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Sub SetNetworkID(ByVal networkID As Int16, ByVal sessionID As String, Optional ByVal isSendToCS As Boolean = True, Optional ByVal isSendToCSAlways As Boolean = False, Optional ByVal deviceID As String = "", Optional ByVal isMobile As Boolean = False, Optional ByVal isTerminalClient As Boolean = False)
        Try
            'set networkID for user
            If Not gIsEnabledIPRange Then Return
            ' Compared before the fields are overwritten. With NetworkID 3 and terminal False,
            ' calling with 3 and False sends nothing unless isSendToCSAlways is set, while calling
            ' with 4 sends cmd 99 to the CS.
            Dim sendCS As Boolean = (Me.NetworkID <> networkID OrElse Not Me.IsTerminalClient = isTerminalClient)

            Me.NetworkID = networkID
            Me.DeviceID = deviceID
            Me.IsMobileClient = isMobile
            Me.IsTerminalClient = isTerminalClient

            If (isSendToCS AndAlso sendCS) OrElse isSendToCSAlways Then
                Dim p = New client.Message
                p.Type = MessageType.chat
                p.SetAttribute("cmd", 99)
                p.SetAttribute("nid", CInt(networkID))
                p.SetAttribute("nsid", sessionID)
                p.SetAttribute("tclient", Func.CBit(isTerminalClient))
                p.Body = String.Empty
                p.From = Me.Jid
                ASActions.SendToCS(p)
            End If
        Catch ex As Exception
            Func.AppendFile("SetNetworkID", ex)
        End Try


    End Sub

#Region "Raise Event"
    Sub RaiseLogout()
        Try
            ' RaiseEvent runs the handlers on the caller's thread, and any exception they throw is
            ' swallowed.
            ThreadRaiseLogout(User_Id)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ThreadRaiseLogout(ByVal userID As Int64)
        Try
            RaiseEvent Logout(Me, userID)
        Catch
        End Try
    End Sub

    Sub RaiseStatusChange(ByVal e As client.Presence)
        Try
            ThreadRaiseStatusChange(e)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ThreadRaiseStatusChange(ByVal e As client.Presence)
        Try
            ' Handlers run synchronously on the caller's thread with this user's ID, and their
            ' exceptions are ignored.
            RaiseEvent StatusChange(Me, User_Id, e)
        Catch
        End Try
    End Sub
#End Region

    Sub AddGroupChat(key As String)
        Try
            ' Skips keys already present, so a group chat is listed once however often it is
            ' added.
            If Not GroupChats.Contains(key) Then
                GroupChats.Add(key)
            End If
        Catch ex As Exception
            Func.AppendFile("AddGroupChat", ex)
        End Try
    End Sub

    Sub RemoveGroupChat(key As String)
        Try
            GroupChats.Remove(key)
        Catch ex As Exception
            Func.AppendFile("AddGroupChat", ex)
        End Try
    End Sub
End Class
