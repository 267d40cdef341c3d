' Represents a plugin as a temporary, already-authenticated server user whose connection is a
' PluginXmppConnection. setConnection subscribes to that connection's message, presence and IQ
' events. Each handler filters the element, resolves the sending user from the user collection and
' passes the element to PluginMessageGrabber.OnElement under PluginID, along with the chat key,
' the sender ID, this user's ServerUserID and the remote server ID. The socket and stream
' callbacks inherited from MUser are overridden with empty bodies.
Imports System.Threading
Imports BELREDOR
Imports BELREDOR.OMUser
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol
Imports BELREDOR.ValvaTec
Imports BELREDOR.Plugin
Imports OM.Packet

Public Class PluginUser
    Inherits MUser

    Public Property PluginID As String
    Public Property ServerUserID As Long
    Public Property UserName As String

    ''' <summary>
    ''' Builds the key "T{n}@" followed by gASKEY, n counting up over the server's run, e.g. 4
    ''' becomes 5. It does not restart at 1 once no temp user is counted: a user is counted only
    ''' when added, so two users built together would both get T1.
    ''' </summary>
    Public Sub New()
        Init()
        Key = String.Format("T{0}@{1}", Interlocked.Increment(gTEMPUSERCOUNT), gASKEY)

        ' Jid is built from the finished key, so it must follow the Key assignment.
        Jid = New BELREDOR.Packet.Jid(Key)
    End Sub

    Public Sub New(k As String)
        Init()
        Key = k
        Jid = New BELREDOR.Packet.Jid(Key)
    End Sub

    Private ReadOnly Property IsChatRoom As Boolean
        Get
            Return Key.Contains("conference.")
        End Get
    End Property

    Private Sub Init()
        IsTempUser = True
        Authenticated = True
    End Sub

    Public Overloads Sub setConnection(c As PluginXmppConnection)
        ' Handlers are added on each call and never removed here, so passing the same connection
        ' twice delivers each event twice.
        AddHandler c.OnMessage, AddressOf Plugin_OnMessage
        AddHandler c.OnPresence, AddressOf Plugin_OnPresence
        AddHandler c.OnIq, AddressOf Plugin_OnIq
        MyBase.setConnection(c)
    End Sub

    Private Sub Plugin_OnMessage(sender As PluginXmppConnection, msg As client.Message)
        Try
            If msg.HasAttribute("noreturn") Then Exit Sub
            If msg.Subject IsNot Nothing Then Exit Sub
            Dim chatroom As Boolean = msg.HasAttribute("chatroom")
            Dim u As User = Nothing
            Dim r As String = Nothing, chatKey As String = Nothing
            Dim downloadFile As Boolean = False
            Dim createChatroom As Boolean = False
            If msg.From IsNot Nothing Then
                r = msg.From.Resource
                chatKey = msg.From.Bare
            End If
            ' dname falls back to the recipient's resource only for a chat-room user with no
            ' display name; in every other case the display name is written, even when it is
            ' empty.
            If String.IsNullOrEmpty(Display_Name) AndAlso IsChatRoom Then
                msg.SetAttribute("dname", msg.To.Resource)
            Else
                msg.SetAttribute("dname", Display_Name)
            End If

            Dim cmd As Constants.Cmd
            If msg.HasAttribute("cmd") Then
                ' With no cmd attribute, cmd keeps 0, and an unparseable value also leaves 0, so
                ' both are handled as command value 0.
                Integer.TryParse(msg.GetAttribute("cmd"), cmd)
            End If
            Select Case cmd
                Case Constants.Cmd.SendOfflineFileReq
                    msg.Body = msg.GetAttribute("fpath")
                    downloadFile = msg.HasAttribute("downloadfile")
                    If Not downloadFile Then
                        If Not chatroom Then
                            ' For a one-to-one file offer, the stored offline-file record must
                            ' exist. Its original sender then replaces From, and its hash is
                            ' attached as orghash.
                            Dim ff As OfflineFileInfo = SSActions.GetOfflineFileInfo(C_Id, msg.To.User, IO.Path.GetFileName(msg.Body))
                            If ff Is Nothing Then Exit Sub
                            msg.SetAttribute("orghash", ff.OrginalHash)
                            msg.From = modCommon.CreateJID(ff.FromKey, ff.FromResource)
                        End If
                        msg.SetAttribute("fsid", Split(IO.Path.GetFileName(msg.Body), "@D@")(0))
                        ' r and chatKey are read again here because From may have just been
                        ' replaced.
                        r = msg.From.Resource
                        chatKey = msg.From.Bare
                    End If
                Case Constants.Cmd.MessageDeliveryReceipt
                    r = msg.From.Bare
                    chatKey = msg.GetAttribute("chatroomkey")
                Case Constants.Cmd.CreateChatroom
                    createChatroom = True
                    chatKey = msg.From.Bare
                    ' Body "alice;bob", with alice found as user 17 and dname "Room", becomes
                    ' "alice||17;bob||;Room||". Unknown names get an empty ID, and the trailing
                    ' separator is cut off.
                    Dim groupUsers As String() = msg.Body.Split(";"c)
                    Dim sb As New Text.StringBuilder
                    For Each guser In groupUsers
                        Dim _user As MUser = LSUserCollection.GetUserByName(guser)
                        If _user IsNot Nothing Then
                            ' The first member found becomes the sender; if no member is found,
                            ' the message is dropped further down.
                            If u Is Nothing Then u = _user
                            sb.AppendFormat("{0}||{1};", guser, _user.User_Id)
                        Else
                            sb.AppendFormat("{0}||;", guser)
                        End If
                    Next
                    If msg.HasAttribute("dname") Then
                        sb.AppendFormat("{0}||;", msg.GetAttribute("dname"))
                    End If
                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 1, 1)
                        msg.Body = sb.ToString
                    End If

                Case Constants.Cmd.TypingNotifictionOnMessage
                    u = LSUserCollection.GetUser(msg.From.Bare)
            End Select
            ' For chat-room messages the sender is always looked up by the bare From, replacing
            ' any user found above.
            If chatroom Then
                u = LSUserCollection.GetUser(msg.From.Bare)
            Else
                If Not createChatroom AndAlso u Is Nothing Then
                    ' Ordinary addresses resolve by key, using the resource, or the bare address
                    ' when the resource is empty. Conference addresses instead resolve the
                    ' resource by user name.
                    If downloadFile OrElse Not msg.From.Bare.Contains("conference.") Then
                        If String.IsNullOrEmpty(r) AndAlso msg.From IsNot Nothing Then
                            r = msg.From.Bare
                        End If
                        If Not String.IsNullOrEmpty(r) Then
                            u = LSUserCollection.GetUser(r)
                        End If
                    Else
                        u = LSUserCollection.GetUserByName(r)
                    End If
                End If

            End If
            If u Is Nothing Then Exit Sub
            If msg.SelectSingleElement("delay") IsNot Nothing Then Exit Sub
            ' u.User_Id is passed as the sender and ServerUserID as the owning user. chatKey is
            ' the bare From unless a command above replaced it.
            PluginMessageGrabber.OnElement(PluginID, chatKey, u.User_Id, ServerUserID, RemoteServerID, msg)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("Plugin_OnMessage", ex)
        End Try
    End Sub

    Private Sub Plugin_OnPresence(sender As PluginXmppConnection, pres As Presence)
        Try
            Select Case pres.Type
                Case PresenceType.available
                    ' Available presences are forwarded only for conference addresses whose
                    ' resource names a known user, and then with ServerUserID as both sender and
                    ' owner. Other available presences, and presence types other than these two,
                    ' are ignored.
                    Dim f = pres.From.ToString.Contains("conference.")
                    If pres.HasAttribute("chatroom") Then Exit Sub
                    If f Then
                        Dim u = LSUserCollection.GetUserByName(pres.From.Resource)
                        If u Is Nothing Then Exit Sub
                        PluginMessageGrabber.OnElement(PluginID, pres.From.ToString, ServerUserID, ServerUserID, RemoteServerID, pres)
                        Exit Sub
                    End If

                Case PresenceType.unavailable
                    Dim u = LSUserCollection.GetUserByName(pres.From.Resource)
                    ' When the departing resource matches no user name, the plugin's own
                    ' ServerUserID is used as the sender, so every unavailable presence is
                    ' forwarded.
                    Dim senderUserID = ServerUserID
                    If u IsNot Nothing Then
                        senderUserID = u.User_Id
                    End If

                    PluginMessageGrabber.OnElement(PluginID, pres.From.ToString, senderUserID, ServerUserID, RemoteServerID, pres)
                    Exit Sub
            End Select
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("Plugin_OnPresence", ex)
        End Try
    End Sub

    Private Sub Plugin_OnIq(sender As PluginXmppConnection, iq As client.IQ)
        Try
            Dim r = iq.From.Resource
            ' The resource is tried first as a user key, then as a user name; an IQ from an
            ' unknown resource is dropped.
            Dim u = LSUserCollection.GetUser(r)
            If u Is Nothing Then u = LSUserCollection.GetUserByName(r)
            If u Is Nothing Then Exit Sub
            PluginMessageGrabber.OnElement(PluginID, iq.From.ToString, u.User_Id, ServerUserID, RemoteServerID, iq)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("Plugin_OnIq", ex)
        End Try

    End Sub

    Protected Overrides Sub onDisconnected(s As OMSockets.OMConnection, e As EventArgs)

    End Sub
    Protected Overrides Sub OnReceived(s As OMSockets.OMConnection, b() As Byte)

    End Sub

    Protected Overrides Sub OnStreamElement(sender As OMSockets.OMConnection, e As protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamEnd(sender As OMSockets.OMConnection, e As protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamError(sender As OMSockets.OMConnection, ex As Exception)

    End Sub

    Protected Overrides Sub OnStreamStart(sender As OMSockets.OMConnection, e As protocol.Node)

    End Sub

End Class
