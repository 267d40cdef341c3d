' Connects a desk's operators to the chat server through the plugin host's IChatModule contract.
' Connect looks up the operator's stored account and signs it in through an AnonymousOperator; if
' that connection first reports Broken, a ReconnectOperator is queued. Disconnect closes every
' chat the operator takes part in before signing out and dropping it from OperatorCollection.
' Incoming packets reach OnReceived, which pairs the operator from OperatorCollection with the
' visitor from VisitorCollection by group chat key and routes the packet by plugin type to
' Actions. The host and plugin ID stored in Init are shared module state that UserStatusChange
' reads later.
Imports System.Collections.Generic
Imports System.Data
Imports BELREDOR.Desk.DB.SQLite
Imports OM.Packet
Imports BELREDOR.Plugin

Public Class DeskChatModule
    Implements IChatModule

    Public Sub Init(ByVal pluginHost As IPluginServiceHost, ByVal pluginID As String) _
    Implements IChatModule.Init
        ' Failures are only logged, so Init returns normally even if storing the host or
        ' ModCommon.Init fails.
        Try
            PLUGIN_SERVICE_HOST = pluginHost
            PLUGIN_ID = pluginID
            ModCommon.Init()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Function ValidateUser(ByVal serverUserID As Long) As Boolean Implements IChatModule.ValidateUser
        ' Any exception during the lookup yields False, the same answer as for an unknown user.
        Try

            Dim quser As DeskUser = New DeskUser
            Return quser.CheckUserExistsByOMUserID(serverUserID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        Return False
    End Function

    Public Sub Connect(ByVal companyID As Long, ByVal serverUserID As Long, ByVal serverUserJid As Jid) Implements IChatModule.Connect
        Try
            Dim quser As DeskUser = New DeskUser
            Dim dt As DataTable = quser.GetUserByOMUserID(serverUserID)
            ' A Nothing table means there is no desk user for this ID, and the call does nothing;
            ' only the first row of the table is read.
            If (dt IsNot Nothing) Then
                ' An operator already in OperatorCollection is not connected a second time; the
                ' call is traced and ends.
                Dim quick As [Operator] = OperatorCollection.GetUser(serverUserID)
                If (quick IsNot Nothing) Then
                    TraceLog.Write(String.Format("Connect-AlreadyExists: {0}", serverUserID))
                    Return
                End If

                Dim op As AnonymousOperator = New AnonymousOperator()
                ' The handler is attached before op.Connect so that a status change raised while
                ' connecting is seen.
                AddHandler op.ServerStatusChange, AddressOf OnServerStatusChange

                Dim strPassword As String = String.Empty

                ' A stored password is first treated as encrypted text; if DecryptStr gives an
                ' empty result, the stored value is used as it stands, so both encrypted and plain
                ' entries work. An empty stored value connects with an empty password.
                If Not String.IsNullOrEmpty(dt.Rows(0)("password")) Then
                    strPassword = DecryptStr(dt.Rows(0)("password"))
                    If String.IsNullOrEmpty(strPassword) Then
                        strPassword = dt.Rows(0)("password")
                    End If

                End If

                ' desk.cfg is read again, so the chat service stored since the start is the one reached.
                AssignServerIp()
                op.Connect(serverUserID, dt.Rows(0)("username"), strPassword, "", 0L)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Shared Sub OnServerStatusChange(ByVal sender As AnonymousOperator, ByVal socket As WinClientSocket, ByVal s As ConnectionState, ByVal details As String)
        Try
            ' The handler detaches itself on the first status change of any kind, so each
            ' AnonymousOperator is watched only once. Only a Broken state leads to a
            ' ReconnectOperator, which is filled from the failed operator's ID, name and password
            ' and keyed by its server user ID.
            RemoveHandler sender.ServerStatusChange, AddressOf OnServerStatusChange
            Select Case s
                Case ConnectionState.Broken
                    Dim r As ReconnectOperator = New ReconnectOperator()
                    r.ServerUserId = sender.ServerUserID
                    r.UserName = sender.Username
                    r.Password = sender.Password
                    ReconnectOperatorCollection.Add(sender.ServerUserId, r)
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub Disconnect(ByVal serverUserID As Long) Implements IChatModule.Disconnect
        Try
            TraceLog.Write(String.Format("Disconnect-serverUserID: {0}", serverUserID))
            Dim quick As [Operator] = OperatorCollection.GetUser(serverUserID)
            ' An unknown operator ends the call after the trace line.
            If (quick Is Nothing) Then Return
            TraceLog.Write(String.Format("Disconnect: {0}", quick.DisplayName))
            Dim visitors As Visitor() = VisitorCollection.GetUsers()

            If visitors IsNot Nothing AndAlso visitors.Count() > 0 Then
                If visitors IsNot Nothing AndAlso visitors.Count() > 0 Then
                    For Each visitor As Visitor In visitors
                        ' Each chat that lists this operator is closed for it. A one-to-one chat
                        ' is then removed from VisitorCollection, while a group chat is removed
                        ' only if its Operators list is empty at that point.
                        If visitor.Operators.Contains(serverUserID) Then
                            Actions.OperatorCloseChat(quick, visitor.ChatSettionId)
                            If Not visitor.IsGroupChat OrElse (visitor.IsGroupChat AndAlso visitor.Operators.Count = 0) Then
                                VisitorCollection.Remove(visitor.GroupChatKey)
                            End If
                        End If
                    Next
                End If
            End If
            ' Removal from OperatorCollection comes last, so IsUserConnected still reports the
            ' operator until signout and closing the connection are done.
            Actions.OperatorSignout(quick)

            quick.CloseConnection()
            OperatorCollection.Remove(serverUserID)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The server hands over the packet; a chat message's body is the text for the visitor. How typing, close, file
    ''' and invite are marked in a packet is set by no code in the repository, so they come only through the overload.
    ''' </summary>
    Public Sub OnReceived(pluginID As String, groupChatKey As String, serverUserID As Long, parentServerUserID As Long, serverID As Long, ele As Element) Implements IChatModule.OnReceived
        ' Only a chat message with a non-empty body is passed on, as a Message, to the overload;
        ' any other element is dropped.
        Dim m = TryCast(ele, BELREDOR.Packet.protocol.client.Message)
        If m IsNot Nothing AndAlso Not String.IsNullOrEmpty(m.Body) Then OnReceived(pluginID, Plugin.PluginType.Message, groupChatKey, serverUserID, m.Body)
    End Sub

    Public Sub OnReceived(ByVal pluginID As String, ByVal pluginType As Plugin.PluginType,
                          ByVal groupChatKey As String, ByVal serverUserID As Long, ByVal msg As String)
        Try
            Dim _operator As [Operator] = OperatorCollection.GetUser(serverUserID)
            Dim visitor As Visitor = VisitorCollection.GetUser(groupChatKey)
            ' Both the operator, found by ID, and the visitor, found by group chat key, must
            ' exist; otherwise the packet is dropped after a console note.
            If _operator Is Nothing Then
                Console.WriteLine("U is nothing")
                Return
            End If
            If visitor Is Nothing Then
                Console.WriteLine("V is nothing")
                Return
            End If
            Select Case pluginType
                Case Plugin.PluginType.Message

                    ' In an operator-to-operator chat the text goes to the other operator,
                    ' addressed with the resource made from the group chat key; otherwise it goes
                    ' to the visitor's chat session.
                    If visitor.IsOperatorToOperatorChat Then
                        Actions.OperatorMsgToOperator(_operator, visitor, ToResource(groupChatKey), msg)
                    Else
                        Actions.OperatorMsgToVisitor(_operator, visitor.ChatSettionId,
                             msg)

                        ' IsMessageUpdated makes the message date be written to the database once
                        ' per Operator object, on its first message to a visitor, rather than on
                        ' every message.
                        If Not _operator.IsMessageUpdated Then
                            _operator.IsMessageUpdated = True
                            Dim quser As DeskUser = New DeskUser
                            quser.UpdateMessageDate(_operator.ServerUserID)
                        End If

                    End If
                Case Plugin.PluginType.Typing
                    Actions.OperatorTypingMessage(_operator, visitor.ChatSettionId)
                Case Plugin.PluginType.CloseChat

                    Actions.OperatorCloseChat(_operator, visitor.ChatSettionId)
                Case Plugin.PluginType.SendFile
                    Actions.SendFile(_operator, visitor.ChatSettionId, msg)
                Case Plugin.PluginType.InviteAgent
                    ' For an invite, msg carries the key of the invited operator; if no operator
                    ' matches it, the call ends without adding anyone.
                    Dim user As [Operator] = OperatorCollection.GetUser(msg)
                    If (user Is Nothing) Then Return

                    Actions.AddUserInChat(_operator, user, visitor)

            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub UserStatusChange(ByVal serverUserID As Long, ByVal e As BELREDOR.Packet.protocol.client.Presence) _
    Implements IChatModule.UserStatusChange
        Try
            ' The status is always read from the host, but it is forwarded to SendAppearAsOffline
            ' only when APPEAR_OFFLINE is set and the operator is connected.
            Dim status As ServerUserStatusType = PLUGIN_SERVICE_HOST.GetUserStatus(serverUserID)

            If Not APPEAR_OFFLINE Then Return
            Dim _operator As [Operator] = OperatorCollection.GetUser(serverUserID)
            If _operator Is Nothing Then Return
            Actions.SendAppearAsOffline(_operator, status)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub Reset() Implements IChatModule.Reset
        ' Reset does nothing but call AssignServerIp; connected operators are not touched here.
        AssignServerIp()
    End Sub

    ' The members of the newer contract for partner servers (028); the Desk has no partner servers.
    Public Sub OnInternalReceived(e As Element) Implements IChatModule.OnInternalReceived
    End Sub

    ''' <summary>
    ''' These members answer as if the identity or server were unknown, returning False, an empty
    ''' name, Nothing and an empty user list.
    ''' </summary>
    Public Function CheckUserExistsByIdentificationName(identificationName As String, omUserID As Long) As Boolean Implements IChatModule.CheckUserExistsByIdentificationName
        Return False
    End Function

    Public Function GetIdentificationName() As String Implements IChatModule.GetIdentificationName
        Return String.Empty
    End Function

    Public Function GetRemoteServerDetails() As RemoteServerDetails Implements IChatModule.GetRemoteServerDetails
        Return Nothing
    End Function

    Public Function GetSyncUsers(serverID As Long) As Long() Implements IChatModule.GetSyncUsers
        Return New Long() {}
    End Function

    ''' <summary>
    ''' serverID is not consulted; a user counts as connected while its ID is in OperatorCollection,
    ''' from which Disconnect removes it.
    ''' </summary>
    Public Function IsUserConnected(serverID As Long, userID As Long) As Boolean Implements IChatModule.IsUserConnected
        Return OperatorCollection.GetUser(userID) IsNot Nothing
    End Function
End Class
