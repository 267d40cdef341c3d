Public Class Actions
    Private Shared _remainingData As String
    ''' <summary>
    ''' Shared by every operator connection, so the transfer, group, close and operator-to-operator
    ''' handlers check and change visitor flags one thread at a time.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    ''' <summary>
    ''' Entry point for one decoded server message on one operator's connection. Types not listed
    ''' are ignored. Any exception from a handler is logged here and never reaches the caller.
    ''' </summary>
    Public Shared Sub ProcessMessage(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Select Case msgType
                Case "SOCS"
                    ProcessStartChat(curOperator, response)
                Case "TC"
                    ProcessTransferChat(curOperator, response)
                Case "GC"
                    ProcessGroupChat(curOperator, response)
                Case "RCS"
                    ProcessRCS(curOperator, response)
                Case "OC"
                    ProcessOperatorChat(curOperator, response)
                Case "VC"
                    ProcessVisitorChat(curOperator, response)
                Case "OPC"
                    ProcessOperatorToOperatorChat(curOperator, response)
                Case "CL", "DC"
                    ProcessCloseChat(curOperator, response)
                Case "GCR"
                    ' "GCR" removes a participant from a group chat. It is ignored when no visitor
                    ' matches the chat session id.
                    Dim Vtmp As Visitor = VisitorCollection.GetUserByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
                    If Vtmp Is Nothing Then Return
                    RemoveGroupchatUser(Vtmp, curOperator, response)
                Case "OL"
                    Console.WriteLine("OL")
                Case "OT"
                    OperatorLogout(curOperator, response)
                Case "SP"
                    ProcessVisitorDetails(curOperator, response)
                Case "TM", "OM"
                    ' Typing notices from the visitor or from other operators become a typing
                    ' message in the group chat. SendTypingMessage filters out notices this client
                    ' sent itself.
                    Dim Utmp As Visitor = VisitorCollection.GetUserByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
                    SendTypingMessage(Utmp, response)
                Case "ERROR"
                    BELREDOR.Plugin.DebugLog.Write(String.Format("{0}: {1}", curOperator.DisplayName, ModCommon.GetVal(response, "msg")))
                Case "PING"
                    Pong(curOperator)
                Case Else
                    Exit Select
            End Select
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the group chat for a visitor, or reopens it. Queued chats, and calls made when no
    ''' service host exists, return Nothing. If an open visitor already has this session id, it is
    ''' returned unchanged, so a repeated start is a no-op. A closed visitor is reopened and flagged
    ''' IsContinueChat, which later makes ProcessRCS replay only the last message. directRCS is True
    ''' when ProcessRCS calls this; it skips the RCS request because that reply is already being
    ''' handled. On an exception, the visitor found or created so far is returned.
    ''' </summary>
    Private Shared Function ProcessStartChat(curOperator As [Operator], response As Object, Optional directRCS As Boolean = False) As Visitor
        Dim v As Visitor = Nothing
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            ' A missing "isqueue" field reads as False, so only chats marked as queued are
            ' skipped.
            Dim isQueue As Boolean = ModCommon.GetVal(response, "isqueue", False)
            If isQueue OrElse ModCommon.PLUGIN_SERVICE_HOST Is Nothing Then Return v
            v = VisitorCollection.GetUserByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
            If v IsNot Nothing Then
                ' Only a closed chat is reopened. An open one returns right away and never reaches
                ' the CreateGroupChat call below.
                If v.IsCloseChat Then
                    v.IsContinueChat = True
                Else
                    Return v
                End If
                v.IsCloseChat = False
            Else
                v = CreateVisitor(curOperator, response)
            End If
            Dim deskInfo As New DeskInformation()
            Dim names As String = String.Empty
            ' Key addressed to the visitor's own resource. For example, a bare key K and the
            ' display name "Ann" give "K/Ann".
            Dim groupchatKey As String = GetGroupchatKeyWithResource(v.GroupChatKey, v.DisplayName)
            ' "VC" messages leave the subject alone. "RCS" replies carry the visitor fields plus a
            ' details array. Other start messages use the plain name, loc and country fields
            ' without details.
            If msgType <> "VC" Then
                If msgType = "RCS" Then
                    v.Subject = FormSubject(v.DisplayName, ModCommon.GetVal(response, "visitoremail"), ModCommon.GetVal(response, "visitorcity"), ModCommon.GetVal(response, "visitorcountry"), ModCommon.GetVals(response, "visitordetails"))
                Else
                    v.Subject = FormSubject(ModCommon.GetVal(response, "name"), ModCommon.GetVal(response, "visitoremail"), ModCommon.GetVal(response, "loc"), ModCommon.GetVal(response, "country"), Nothing)
                End If
            End If
            ' The names argument is still empty here, so the chat is created with no extra
            ' participant list.
            PLUGIN_SERVICE_HOST.CreateGroupChat(PLUGIN_ID, groupchatKey, SERVER_ID, curOperator.ServerUserID, deskInfo.Title, names, deskInfo.ChatLogo)
            If directRCS Then Return v
            ' Asks the server to send the RCS reply, which ProcessRCS uses to fill in details and
            ' replay history.
            RCS(curOperator, ModCommon.GetVal(response, "chatsession_id"))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return v
    End Function

    ''' <summary>
    ''' Handles a chat transfer between operators. The sending operator's connection posts the
    ''' transfer note, closes its chat and drops the visitor. The receiving operator's connection
    ''' replaces the old record with a new transfer visitor. Either way, a chat that was closed is
    ''' reopened and an RCS request follows.
    ''' </summary>
    Private Shared Sub ProcessTransferChat(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim isQueue As Boolean = ModCommon.GetVal(response, "isqueue", False)
            If isQueue OrElse ModCommon.PLUGIN_SERVICE_HOST Is Nothing Then Return
            ' Uses the unconditional lookup variant, so a record is found here even in cases where
            ' GetUserByChatSessionID would not return it.
            Dim v As Visitor = VisitorCollection.GetUserWithoutConditionByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
            If v IsNot Nothing Then
                If Not v.IsCloseChat Then
                    SyncLock _lock
                        ' This connection belongs to the operator handing the chat away. It posts
                        ' the transfer text as a notice, but only if the visitor is still stored.
                        ' It then closes the chat and forgets the visitor without requesting RCS.
                        If ModCommon.GetVal(response, "from_operator_id") = curOperator.UserID Then
                            If VisitorCollection.CheckUserExists(v.GroupChatKey) Then
                                PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, v.GroupChatKey, SERVER_ID, curOperator.ServerUserID, ChatMessage(ModCommon.GetVal(response, "msg"), Date.Now, True))
                            End If
                            PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, v.GroupChatKey, SERVER_ID)
                            VisitorCollection.Remove(v.GroupChatKey)
                            Return
                        ElseIf ModCommon.GetVal(response, "to_operator_id") = curOperator.UserID Then
                            ' This connection belongs to the operator taking the chat. The old
                            ' record is flagged deleted and a fresh one is built. CreateVisitor
                            ' marks it IsTransferChat and keys it by display name only.
                            v.IsDeleted = True
                            v = Nothing
                            v = CreateVisitor(curOperator, response)
                            Console.WriteLine("This is auto transfer chat")
                        End If
                    End SyncLock
                End If
                ' Runs for closed visitors, and for open ones whose message names neither side of
                ' the transfer. It clears the closed flag before RCS is requested.
                v.IsCloseChat = False
            Else
                ' When the visitor is unknown locally, the operator handing the chat away has
                ' nothing to close. Only other operators create a record.
                If ModCommon.GetVal(response, "from_operator_id") = curOperator.UserID Then Return
                v = CreateVisitor(curOperator, response)
            End If
            RCS(curOperator, ModCommon.GetVal(response, "chatsession_id"))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an operator to a visitor chat. For an open visitor, the first call turns the chat into
    ''' a group chat. It adds the new operator by name, and invites them directly if they are
    ''' connected here, or adds a participant endpoint if not. It can also post a follow-up pair of
    ''' messages. A closed or unknown visitor is reopened or created, then an RCS request is sent.
    ''' </summary>
    Private Shared Sub ProcessGroupChat(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim isQueue As Boolean = ModCommon.GetVal(response, "isqueue", False)
            If isQueue OrElse ModCommon.PLUGIN_SERVICE_HOST Is Nothing Then Return
            Dim v As Visitor = VisitorCollection.GetUserByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
            If v IsNot Nothing Then
                SyncLock _lock
                    If Not v.IsCloseChat Then
                        Dim toOperatorID As String = ModCommon.GetVal(response, "to_operator_id")
                        Dim toOperatorName As String = ModCommon.GetVal(response, "to_operator_name")
                        Dim oper As [Operator] = OperatorCollection.GetUserByOperatorID(toOperatorID)
                        If v.GroupChatUsers Is Nothing Then
                            v.GroupChatUsers = New List(Of String)()
                        End If
                        ' On the first conversion the user list is seeded with the visitor name
                        ' and the first operator's name. Operators(0) is the operator that created
                        ' the record in CreateVisitor.
                        If Not v.IsGroupChat Then
                            v.IsGroupChat = True
                            v.GroupChatUsers.Add(v.DisplayName)
                            v.GroupChatUsers.Add(OperatorCollection.GetUser(v.Operators(0)).DisplayName)
                        End If
                        Dim bareKey As String = ModCommon.ToBareKey(v.GroupChatKey)
                        ' The list is matched by display name, so a name already present is
                        ' neither re-invited nor re-added.
                        If Not v.GroupChatUsers.Contains(toOperatorName) Then
                            v.GroupChatUsers.Add(toOperatorName)
                            Dim key As String = GetGroupchatKeyWithResource(bareKey, toOperatorName)
                            ' Operators not connected through this plugin join as a participant
                            ' endpoint under their own resource key. Local operators are recorded
                            ' in Operators and invited by server user id.
                            If oper Is Nothing Then
                                PLUGIN_SERVICE_HOST.AddUserInGroupChat(PLUGIN_ID, key, SERVER_ID, v.ServerUserID)
                            Else
                                If Not v.Operators.Contains(oper.ServerUserID) Then
                                    v.Operators.Add(oper.ServerUserID)
                                End If
                                PLUGIN_SERVICE_HOST.InviteServerUserInGroupChat(PLUGIN_ID, key, SERVER_ID, v.ServerUserID, oper.ServerUserID)
                            End If
                        End If
                        ' With "isfollow", the "msg" text is posted as a notice and "message1" as
                        ' a normal message, both under the new operator's resource key.
                        If ModCommon.GetVal(response, "isfollow", False) Then
                            Dim groupchatKey As String = GetGroupchatKeyWithResource(bareKey, toOperatorName)
                            PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, groupchatKey, SERVER_ID, v.ServerUserID, ChatMessage(ModCommon.GetVal(response, "msg"), Date.Now, True))
                            PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, groupchatKey, SERVER_ID, v.ServerUserID, ChatMessage(ModCommon.GetVal(response, "message1"), Date.Now))
                        End If
                        ' An open group chat is fully handled here, so no RCS request is sent.
                        Return
                    End If
                    ' Reached only for a closed visitor. The chat is reopened and falls through to
                    ' the RCS request.
                    v.IsCloseChat = False
                End SyncLock
            Else
                v = CreateVisitor(curOperator, response)
            End If
            RCS(curOperator, ModCommon.GetVal(response, "chatsession_id"))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the server's RCS reply. It creates the visitor if needed, and on the first reply
    ''' refreshes the subject, rebuilds transfer or group chats and asks for page details. It then
    ''' replays earlier messages.
    ''' </summary>
    Private Shared Sub ProcessRCS(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim chatsessionID As String = ModCommon.GetVal(response, "chatsession_id")
            ' A missing "istcp" reads as False, so only replies flagged istcp are processed.
            If ModCommon.GetVal(response, "istcp", False) = False Then Return
            Dim name As String = String.Empty
            Dim v As Visitor = VisitorCollection.GetUserByChatSessionID(chatsessionID)
            Dim isNewChat As Boolean
            If v Is Nothing Then
                isNewChat = True
                ' isNewChat doubles as the directRCS flag, so ProcessStartChat creates the chat
                ' without sending another RCS request.
                v = ProcessStartChat(curOperator, response, isNewChat)
                If v Is Nothing Then Return
            End If
            ' IsReceivedRCS makes the setup below run once per visitor, even if more RCS replies
            ' arrive.
            If Not v.IsReceivedRCS Then
                v.IsReceivedRCS = True
                Dim visitorname As String = ModCommon.GetVal(response, "visitorname")
                Dim visitorDetails As Object = ModCommon.GetVals(response, "visitordetails")
                ' The subject is rebuilt when none exists yet, or whenever the reply carries a
                ' details array.
                If String.IsNullOrEmpty(v.Subject) OrElse visitorDetails IsNot Nothing Then
                    v.Subject = FormSubject(visitorname, ModCommon.GetVal(response, "visitoremail"), ModCommon.GetVal(response, "visitorcity"), ModCommon.GetVal(response, "visitorcountry"), visitorDetails)
                End If
                ' Transfer visitors were keyed by display name only, so they are renamed to the
                ' real visitor name, re-keyed to that resource, and get a new group chat.
                If v.IsTransferChat Then
                    v.DisplayName = visitorname
                    v.GroupChatKey = GetGroupchatKeyWithResource(ModCommon.ToBareKey(v.GroupChatKey), visitorname)
                    Dim deskInfo As New DeskInformation()
                    Dim names As String = GetGroupchatKeyWithResource(v.GroupChatKey, v.DisplayName)
                    PLUGIN_SERVICE_HOST.CreateGroupChat(PLUGIN_ID, names, SERVER_ID, curOperator.ServerUserID, deskInfo.Title, name, deskInfo.ChatLogo)
                ElseIf v.IsGroupChat Then
                    AddGroupChatUsers(curOperator, v, response)
                End If
                ' Reopened chats already have their page details, so the GP request is only sent
                ' for chats that were not reopened.
                If Not v.IsContinueChat Then
                    GetVisitorDetails(curOperator, v)
                End If
            End If
            ' A reopened chat replays only the last earlier message, right away, and skips the
            ' delayed full replay.
            If v.IsContinueChat Then
                v.PreviousMessages = ConvertLastPreviousMessage(response)
                If v.PreviousMessages IsNot Nothing AndAlso v.PreviousMessages.Count > 0 Then
                    SendPreviousMessage(New String() {v.GroupChatKey})
                End If
                Return
            End If
            v.PreviousMessages = ConvertToPreviousMessage(response)
            If v.PreviousMessages IsNot Nothing AndAlso v.PreviousMessages.Count > 0 Then
                ' The replay is queued with a delay value of 1 for an existing visitor, or 5 when
                ' the visitor was created by this reply. The task is keyed by chat session id.
                Dim second As Integer = 1
                If isNewChat Then
                    second = 5
                End If
                ToDoIntervalTask.Add(v.ChatSettionId, New IntervalTaskArgDelegate(AddressOf SendPreviousMessage), CShort(second), New String() {v.GroupChatKey})
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles "CL" and "DC" close messages. Marking the visitor closed under the lock means only
    ''' the first close message for a session does any work. The chat is closed on the host and the
    ''' server is told to drop the connection. Removal of the record is deferred so that a chat
    ''' reopened in the meantime survives.
    ''' </summary>
    Private Shared Sub ProcessCloseChat(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim v As Visitor
            Dim groupchatKey As String
            Dim from As Boolean = ModCommon.GetVal(response, "from").Equals("O")
            SyncLock _lock
                ' The lookup and the IsCloseChat check-and-set happen under the lock, so two close
                ' messages for one session cannot both pass.
                v = VisitorCollection.GetUserByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
                If v Is Nothing OrElse v.IsCloseChat Then Return
                v.IsCloseChat = True
                If v.IsGroupChat Then
                    ' In a group chat the close targets the resource of the participant named in
                    ' the message. It falls back to the stored key when no name is given.
                    groupchatKey = GetGroupchatKeyWithResource(v, response)
                Else
                    groupchatKey = v.GroupChatKey
                End If
            End SyncLock
            If Not String.IsNullOrEmpty(groupchatKey) Then
                SendOperatorRemoveConnection(curOperator, v.ChatSettionId)
                PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, groupchatKey, SERVER_ID)
                If v.IsGroupChat Then
                    ' When the visitor closes a group chat, every remaining participant endpoint
                    ' except this operator's is closed as well. groupchatKey ends up holding the
                    ' last key closed in the loop.
                    If ModCommon.GetVal(response, "from") = "V" Then
                        If v.GroupChatUsers IsNot Nothing Then
                            v.GroupChatUsers.Remove(ModCommon.GetVal(response, "name"))
                            Dim bareKey As String = ModCommon.ToBareKey(v.GroupChatKey)
                            For Each u As String In v.GroupChatUsers
                                If Not u.ToLower().Equals(curOperator.DisplayName.ToLower()) Then
                                    groupchatKey = GetGroupchatKeyWithResource(bareKey, u)
                                    PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, groupchatKey, SERVER_ID)
                                End If
                            Next
                        End If
                    ElseIf v.GroupChatUsers.Count > 0 Then
                        Return
                    End If
                End If
                ' RemoveVisitor runs after a delay value of 120. It looks up the visitor by the
                ' key passed here, and removes it only if it is still marked closed.
                ToDoIntervalTask.Add(groupchatKey, New IntervalTaskArgDelegate(AddressOf RemoveVisitor), CShort(120), New String() {groupchatKey})
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the server's "SP" answer to GetVisitorDetails. It appends the first page URL to the
    ''' chat subject, once per visitor.
    ''' </summary>
    Private Shared Sub ProcessVisitorDetails(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim v As Visitor = VisitorCollection.GetUserByChatSessionID(ModCommon.GetVal(response, "chatsession_id"))
            If v Is Nothing OrElse v.IsReceivedVisitorDetails Then Return
            v.IsReceivedVisitorDetails = True
            Dim subject As String = v.Subject
            ' If the message has no usable first "msg" entry or "url", the inner catch swallows
            ' the error and the existing subject is kept.
            Try
                subject = FormSubject(v.Subject, ModCommon.GetVal(ModCommon.GetVals(response, "msg")(0), "url"))
            Catch ex As Exception
            End Try
            PLUGIN_SERVICE_HOST.SetSubject(PLUGIN_ID, v.GroupChatKey, v.ServerUserID, subject)
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Relays an operator's message ("OC") into the visitor's group chat under that operator's
    ''' resource key. Messages marked is_om_client "1" were sent from this client and are not posted
    ''' again. An unknown session triggers an RCS request instead.
    ''' </summary>
    Private Shared Sub ProcessOperatorChat(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim chatsessionID As String = ModCommon.GetVal(response, "chatsession_id")
            If PLUGIN_SERVICE_HOST Is Nothing OrElse ModCommon.GetVal(response, "is_om_client") = "1" Then Return
            Dim v As Visitor = VisitorCollection.GetUserByChatSessionID(chatsessionID)
            If v Is Nothing Then
                RCS(curOperator, chatsessionID)
                Return
            Else
                Dim groupChatKey As String = GetGroupchatKeyWithResource(v, response)
                ' Only one connection relays each message, so it is not posted twice. In a group
                ' chat that is the first operator's connection; otherwise it is the visitor's
                ' owning operator. A group chat with an empty Operators list is relayed by every
                ' connection.
                If v.IsGroupChat Then
                    If v.Operators.Count > 0 Then
                        If Not v.Operators(0) = curOperator.ServerUserID Then
                            Return
                        End If
                    End If
                ElseIf Not (v.ServerUserID = curOperator.ServerUserID) Then
                    Return
                End If
                PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, groupChatKey, SERVER_ID, curOperator.ServerUserID, ChatMessage(ModCommon.GetVal(response, "msg")))
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Relays a visitor message ("VC") into the group chat. It uses the same one-connection rule as
    ''' ProcessOperatorChat, and uses the visitor's server user id as sender. An unknown session
    ''' starts the chat first; that message itself is not posted.
    ''' </summary>
    Private Shared Sub ProcessVisitorChat(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim chatsessionID As String = ModCommon.GetVal(response, "chatsession_id")
            If PLUGIN_SERVICE_HOST Is Nothing Then Return
            Dim v As Visitor = VisitorCollection.GetUserByChatSessionID(chatsessionID)
            If v Is Nothing Then
                ProcessStartChat(curOperator, response)
                Return
            Else
                If v.IsGroupChat Then
                    If v.Operators.Count > 0 Then
                        If Not v.Operators(0) = curOperator.ServerUserID Then
                            Return
                        End If
                    End If
                ElseIf Not (v.ServerUserID = curOperator.ServerUserID) Then
                    Return
                End If
                Dim groupChatKey As String = GetGroupchatKeyWithResource(v, response)
                Dim msg As String = ModCommon.GetVal(response, "msg")
                ' File messages carry a path or URL in "msg". It is passed to the host's SendFile
                ' with the last path segment as the file name, aimed at the group chat key.
                If ModCommon.GetVal(response, "isFile", False) Then
                    PLUGIN_SERVICE_HOST.SendFile(CStr(PLUGIN_SERVICE_HOST.GetCompanyID()), SERVER_ID, New Jid(groupChatKey), New Jid(ToBareKey(groupChatKey)), msg, IO.Path.GetFileName(msg), 0, chatsessionID, isChatRoom:=True, chatroomKey:=groupChatKey, pluginID:=PLUGIN_ID, isDownloadFile:=True)
                Else
                    PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, groupChatKey, SERVER_ID, v.ServerUserID, ChatMessage(msg))
                End If
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles direct chat between two operators ("OPC"). The conversation is modelled as a Visitor
    ''' flagged IsOperatorToOperatorChat. Its session id is built from both ids, so each side ends
    ''' up with the same key.
    ''' </summary>
    Private Shared Sub ProcessOperatorToOperatorChat(curOperator As [Operator], response As Object)
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim operatorId As String = ModCommon.GetVal(response, "user_id")
            Dim displayName As String = ModCommon.GetVal(response, "name")
            Dim chatsessionID As String = ModCommon.GetVal(response, "chatsession_id")

            ' The smaller of the two ids, by string comparison, goes first. Session "B" from user
            ' "A" gives "A_B", and session "A" from user "B" also gives "A_B".
            If chatsessionID > operatorId Then
                chatsessionID = String.Format("{0}_{1}", operatorId, chatsessionID)
            Else
                chatsessionID = String.Format("{0}_{1}", chatsessionID, operatorId)
            End If

            ' This check comes after the id is built. Messages this client sent itself
            ' (is_om_client "1") are dropped.
            If PLUGIN_SERVICE_HOST Is Nothing OrElse ModCommon.GetVal(response, "is_om_client") = "1" Then Return
            Dim v As Visitor

            SyncLock _lock
                v = VisitorCollection.GetUserByChatSessionID(chatsessionID)
                Dim targetOperator As [Operator] = OperatorCollection.GetUserByOperatorID(operatorId)

                If targetOperator IsNot Nothing Then
                    ' For an operator connected here, the host's display name replaces the name
                    ' from the message. That name is used for the record and for the resource key.
                    displayName = PLUGIN_SERVICE_HOST.GetUserDisplayname(targetOperator.ServerUserID)
                End If

                If v Is Nothing Then
                    ' A message from oneself with no existing record is only written to the
                    ' console.
                    If targetOperator IsNot Nothing AndAlso targetOperator.ServerUserID = curOperator.ServerUserID Then
                        Console.WriteLine(ModCommon.GetVal(response, "msg"))
                        Return
                    End If

                    v = New Visitor()
                    v.Operators.Add(curOperator.ServerUserID)
                    v.ServerUserID = curOperator.ServerUserID
                    v.ChatSettionId = chatsessionID
                    v.DisplayName = displayName
                    v.IsOperatorToOperatorChat = True
                    v.UserID = ModCommon.GetVal(response, "user_id")
                    ' The first operator in Operators and ServerUserID are the current operator.
                    ' The target, if local, is added second, which is the index
                    ' InviteServerUserInGroupChat(args) reads.
                    v.GroupChatKey = PLUGIN_SERVICE_HOST.CreateGroupChatKey(PLUGIN_ID, v.ChatSettionId, v.DisplayName)

                    VisitorCollection.Add(v.GroupChatKey, v)
                    Dim deskInfo As New DeskInformation()
                    PLUGIN_SERVICE_HOST.CreateGroupChat(PLUGIN_ID, v.GroupChatKey, SERVER_ID, curOperator.ServerUserID, deskInfo.Title, "", deskInfo.ChatLogo)

                    If targetOperator IsNot Nothing Then
                        v.Operators.Add(targetOperator.ServerUserID)
                        ' The invite and the first message are both queued with a delay value of 1
                        ' after the chat is created. They use separate task keys: "Invite_" plus
                        ' the session id, and the session id alone.
                        ToDoIntervalTask.Add(String.Format("Invite_{0}", chatsessionID), New IntervalTaskArgDelegate(AddressOf InviteServerUserInGroupChat), CShort(1), New String() {v.GroupChatKey})
                    End If

                    If Not String.IsNullOrEmpty(ModCommon.GetVal(response, "msg")) Then
                        ToDoIntervalTask.Add(chatsessionID, New IntervalTaskArgDelegate(AddressOf SendToServiceHostMessage), CShort(1), New String() {v.GroupChatKey, ModCommon.GetVal(response, "msg")})
                    End If
                Else
                    ' On an existing chat opened by another operator, a local target is added and
                    ' invited once. That message returns without being posted.
                    If targetOperator IsNot Nothing AndAlso v.Operators.Count = 1 AndAlso Not v.Operators(0) = curOperator.ServerUserID Then
                        v.Operators.Add(targetOperator.ServerUserID)
                        PLUGIN_SERVICE_HOST.InviteServerUserInGroupChat(PLUGIN_ID, v.GroupChatKey, SERVER_ID, v.ServerUserID, targetOperator.ServerUserID)
                        Return
                    End If
                    ' Only the owning operator's connection posts into the chat. Other connections
                    ' print the text and stop.
                    If Not (curOperator.ServerUserID = v.ServerUserID) Then
                        Console.WriteLine(ModCommon.GetVal(response, "msg"))
                        Return
                    End If
                    Dim groupchatKey As String = GetGroupchatKeyWithResource(ModCommon.ToBareKey(v.GroupChatKey), displayName)
                    PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, groupchatKey, SERVER_ID, v.ServerUserID, ChatMessage(ModCommon.GetVal(response, "msg")))
                End If
            End SyncLock
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds and stores a new Visitor owned by the current operator. Its key comes from the
    ''' session id and the name, and the type field adjusts it. It returns Nothing after logging if
    ''' anything fails.
    ''' </summary>
    Private Shared Function CreateVisitor(curOperator As [Operator], response As Object) As Visitor
        Try
            Dim msgType As String = ModCommon.GetVal(response, "type")
            Dim v As New Visitor()
            v.ServerUserID = curOperator.ServerUserID
            v.ChatSettionId = ModCommon.GetVal(response, "chatsession_id")
            v.DisplayName = ModCommon.GetVal(response, "name")
            v.GroupChatKey = PLUGIN_SERVICE_HOST.CreateGroupChatKey(PLUGIN_ID, v.ChatSettionId, v.DisplayName)
            v.Operators.Add(curOperator.ServerUserID)

            Select Case msgType
                Case "TC"
                    v.IsTransferChat = True
                    ' Transfer visitors are keyed by display name only. ProcessRCS later re-keys
                    ' them to the visitor's real name.
                    v.GroupChatKey = PLUGIN_SERVICE_HOST.CreateGroupChatKey(PLUGIN_ID, v.DisplayName)
                    ' Clears "msg" on the shared response object, so later reads of "msg" from
                    ' this message return an empty string.
                    ModCommon.SetVal(response, "msg", "")
                Case "GC"
                    v.IsGroupChat = True
                    ModCommon.SetVal(response, "msg", "")
                Case "RCS"
                    ' RCS replies carry the name in "visitorname", so the key is rebuilt from it.
                    v.DisplayName = ModCommon.GetVal(response, "visitorname")
                    v.GroupChatKey = PLUGIN_SERVICE_HOST.CreateGroupChatKey(PLUGIN_ID, v.ChatSettionId, v.DisplayName)
                Case Else
            End Select
            VisitorCollection.Add(v.GroupChatKey, v)
            Return v
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the HTML chat subject. It has the encoded name, then the email in an orange span,
    ''' then one grey "name: value" line for each detail whose name and value are both non-empty,
    ''' then a grey location/country line. Lines are joined with CRLF. On an exception, whatever was
    ''' built so far is returned.
    ''' </summary>
    Private Shared Function FormSubject(name As String, email As String, location As String, country As String, visitorDetails As Object) As String
        Dim contact As New Text.StringBuilder()
        Try
            If Not String.IsNullOrEmpty(location) Then
                ' Commas are removed and one trailing comma is added. "Springfield, East" becomes
                ' "Springfield East," and then "Springfield East, Country" on the grey line.
                location = String.Format("{0},", System.Net.WebUtility.HtmlEncode(location.Replace(",", "")))
            End If

            contact.Append(System.Net.WebUtility.HtmlEncode(name))
            If Not String.IsNullOrEmpty(email) Then
                contact.Append(vbCrLf).AppendFormat("<span style='color:#FF7F00'>{0}</span>", System.Net.WebUtility.HtmlEncode(email))
            End If
            If visitorDetails IsNot Nothing Then
                For Each s As Object In visitorDetails
                    Dim vdName As String = ModCommon.GetVal(s, "name")
                    Dim vdValue As String = ModCommon.GetVal(s, "value")
                    If Not String.IsNullOrEmpty(vdName) AndAlso Not String.IsNullOrEmpty(vdValue) Then
                        contact.Append(vbCrLf).AppendFormat("<span style='color:grey'>{0}: {1}</span>", System.Net.WebUtility.HtmlEncode(vdName), System.Net.WebUtility.HtmlEncode(vdValue))
                    End If
                Next
            End If
            ' With only a country the line reads " Country", with a leading space, because
            ' location is empty.
            If Not String.IsNullOrEmpty(location) OrElse Not String.IsNullOrEmpty(country) Then
                contact.Append(vbCrLf).AppendFormat("<span style='color:grey'>{0} {1}</span>", location, System.Net.WebUtility.HtmlEncode(country))
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return contact.ToString()
    End Function

    ''' <summary>
    ''' Appends the encoded page URL as a grey line under the existing subject, which is assumed to
    ''' be HTML already.
    ''' </summary>
    Private Shared Function FormSubject(subject As String, url As String) As String
        Return String.Format("{0}{1}<span style='color:grey'>{2}</span>", subject, vbCrLf, System.Net.WebUtility.HtmlEncode(url))
    End Function

    ''' <summary>
    ''' Sends a "GP" request. The server's "SP" reply is handled by ProcessVisitorDetails.
    ''' </summary>
    Private Shared Sub GetVisitorDetails(curOperator As [Operator], V As Visitor)
        Try
            Dim resp As New DeskResponseToServer()
            resp.from = "O"
            resp.type = "GP"
            resp.chatsession_id = V.ChatSettionId
            resp.accesstoken = curOperator.AccessToken
            resp.msg = "Pages Details"
            curOperator.Send(ToJsonByte(resp))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On an "OT" logout notice, closes the leaving user's resource endpoints in every stored
    ''' visitor chat, and removes that user from group chat lists.
    ''' </summary>
    Private Shared Sub OperatorLogout(curOperator As [Operator], response As Object)
        Try
            For Each V As Visitor In VisitorCollection.GetUsers()
                Dim bareKey As String = ModCommon.ToBareKey(V.GroupChatKey)
                ' DisplayName is lowercased, but the message name is compared as given, so this
                ' branch matches only a lowercase name.
                If V.DisplayName.ToLower() = ModCommon.GetVal(response, "name") Then
                    Dim groupChatKey As String = GetGroupchatKeyWithResource(bareKey, ModCommon.GetVal(response, "name"))
                    PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, groupChatKey, SERVER_ID)
                End If
                If V.IsGroupChat AndAlso V.GroupChatUsers IsNot Nothing Then
                    ' The list is copied first, so Remove inside the loop does not change the
                    ' collection being enumerated.
                    Dim arr As String() = New String(V.GroupChatUsers.Count - 1) {}
                    V.GroupChatUsers.CopyTo(arr)
                    For Each s As String In arr
                        If s = ModCommon.GetVal(response, "name") Then
                            V.GroupChatUsers.Remove(s)
                            Dim groupChatKey As String = GetGroupchatKeyWithResource(bareKey, s)
                            PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, groupChatKey, SERVER_ID)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a list holding only the newest earlier message, or an empty list when "previousmsg"
    ''' is absent. An empty array makes the last-index lookup throw, which is logged and returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function ConvertLastPreviousMessage(response As Object) As List(Of DeskPreviousMessageResponse)
        Try
            Dim lastMessage As New List(Of DeskPreviousMessageResponse)()
            If ModCommon.GetVals(response, "previousmsg") IsNot Nothing Then
                Dim messages As List(Of DeskPreviousMessageResponse) = ConvertToPreviousMessage(response)
                lastMessage.Add(messages(messages.Count - 1))
            End If
            Return lastMessage
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps each "previousmsg" entry to a DeskPreviousMessageResponse in order. It returns an empty
    ''' list when the field is absent, and Nothing after logging on failure.
    ''' </summary>
    Private Shared Function ConvertToPreviousMessage(response As Object) As List(Of DeskPreviousMessageResponse)
        Try
            Dim previousMessages As New List(Of DeskPreviousMessageResponse)()
            If ModCommon.GetVals(response, "previousmsg") IsNot Nothing Then
                For Each s As Object In ModCommon.GetVals(response, "previousmsg")
                    Dim m As New DeskPreviousMessageResponse()
                    m.type = ModCommon.GetVal(s, "type")
                    m.oid = ModCommon.GetVal(s, "oid")
                    m.msg = ModCommon.GetVal(s, "msg")
                    m.time = ModCommon.GetVal(s, "time")
                    m.name = ModCommon.GetVal(s, "name")
                    m._id = ModCommon.GetVal(s, "_id")
                    previousMessages.Add(m)
                Next
            End If
            Return previousMessages
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds a group chat from an RCS reply. The user list becomes the operator names from
    ''' "operatordetails" followed by the visitor name. The visitor is re-keyed to its own resource,
    ''' the chat is created, and every other participant except this operator is added under its own
    ''' resource key.
    ''' </summary>
    Private Shared Sub AddGroupChatUsers(curOperator As [Operator], V As Visitor, response As Object)
        Try
            Dim listUsers As New List(Of String)()
            Dim visitorname As String = ModCommon.GetVal(response, "visitorname")
            Dim operatorDetails As Object = ModCommon.GetVals(response, "operatordetails")

            If operatorDetails IsNot Nothing Then
                For Each s As Object In ModCommon.GetVals(operatorDetails, "name")
                    listUsers.Add(s.ToString())
                Next
            End If
            listUsers.Add(visitorname)

            ' Count is at least one here, because the visitor name is always appended.
            If listUsers.Count > 0 Then
                Dim bareKey As String = ModCommon.ToBareKey(V.GroupChatKey)
                V.DisplayName = visitorname
                V.GroupChatUsers = listUsers
                V.GroupChatKey = GetGroupchatKeyWithResource(bareKey, visitorname)
                Dim deskInfo As New DeskInformation()
                PLUGIN_SERVICE_HOST.CreateGroupChat(PLUGIN_ID, V.GroupChatKey, SERVER_ID, curOperator.ServerUserID, deskInfo.Title, "", deskInfo.ChatLogo, "")
                For Each s As String In listUsers
                    ' The visitor and the current operator are skipped. The comparison ignores
                    ' case.
                    If Not V.DisplayName.ToLower().Equals(s.ToLower()) Then
                        If Not s.ToLower().Equals(curOperator.DisplayName.ToLower()) Then
                            Dim groupChatKey As String = GetGroupchatKeyWithResource(bareKey, s)
                            PLUGIN_SERVICE_HOST.AddUserInGroupChat(PLUGIN_ID, groupChatKey, SERVER_ID, V.ServerUserID)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queued by ProcessOperatorToOperatorChat. It invites the second entry in Operators once the
    ''' chat exists, and does nothing if the record is gone by then.
    ''' </summary>
    Private Shared Sub InviteServerUserInGroupChat(args As String())
        Try
            Dim V As Visitor = VisitorCollection.GetUser(args(0))
            If V Is Nothing Then Return
            PLUGIN_SERVICE_HOST.InviteServerUserInGroupChat(PLUGIN_ID, V.GroupChatKey, SERVER_ID, V.ServerUserID, V.Operators(1))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a "GCR" removal. When "to_operator_id" is present, the removed participant is that
    ''' operator, named by "to_operator_name" or the host's display name. A local operator is taken
    ''' out of Operators, and if none remain, every participant endpoint is closed and the record
    ''' dropped. Finally the removed user's name leaves the list and its resource endpoint is
    ''' closed.
    ''' </summary>
    Private Shared Sub RemoveGroupchatUser(V As Visitor, curOperator As [Operator], response As Object)
        Try
            Dim bareKey As String = ModCommon.ToBareKey(V.GroupChatKey)
            Dim displayName As String = ModCommon.GetVal(response, "name")
            Dim toOperator As String = ModCommon.GetVal(response, "to_operator_id")
            Dim toServerUserID As Int64 = V.ServerUserID
            Dim key As String
            Dim toOperatorUserDisplayName As String = String.Empty

            If Not String.IsNullOrEmpty(toOperator) Then
                If Not String.IsNullOrEmpty(ModCommon.GetVal(response, "to_operator_name")) Then
                    displayName = ModCommon.GetVal(response, "to_operator_name")
                End If
                Dim op As [Operator] = OperatorCollection.GetUserByOperatorID(toOperator)
                If op IsNot Nothing Then
                    ' The host's display name, when available, is used for the resource key closed
                    ' at the end. The list entry is still removed by the name from the message.
                    toOperatorUserDisplayName = PLUGIN_SERVICE_HOST.GetUserDisplayname(op.ServerUserID)
                    toServerUserID = op.ServerUserID
                    V.Operators.Remove(op.ServerUserID)
                    If V.Operators.Count = 0 Then
                        For Each s As String In V.GroupChatUsers
                            key = GetGroupchatKeyWithResource(bareKey, s)
                            PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, key, SERVER_ID)
                        Next
                        V.GroupChatUsers.Clear()
                        VisitorCollection.Remove(V.GroupChatKey)
                    End If
                End If
            End If

            V.GroupChatUsers.Remove(displayName)

            If Not String.IsNullOrEmpty(toOperatorUserDisplayName) Then
                displayName = toOperatorUserDisplayName
            End If

            key = GetGroupchatKeyWithResource(bareKey, displayName)
            PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, key, SERVER_ID)
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delayed replay target. args(0) is the visitor's group chat key. It does nothing if the
    ''' visitor was removed before the task ran.
    ''' </summary>
    Private Shared Sub SendPreviousMessage(arg As String())
        Try
            Dim v As Visitor = VisitorCollection.GetUser(arg(0))
            If v Is Nothing Then Return
            SendPreviousMessage(v)
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts every stored earlier message into the chat under its sender's resource key, then
    ''' clears the list so history is replayed only once.
    ''' </summary>
    Private Shared Sub SendPreviousMessage(V As Visitor)
        Try
            ' The bare key comes from the collection by chat session id, not from the visitor's
            ' current key.
            Dim bareKey As String = VisitorCollection.GetUserGroupChatKey(V.ChatSettionId)

            If V.PreviousMessages Is Nothing OrElse V.PreviousMessages.Count = 0 Then Return
            If V.PreviousMessages.Count = 1 Then
                ' A single replayed message, as used for reopened chats, is stamped with a fixed
                ' date literal instead of its own time.
                V.PreviousMessages(0).time = CStr(#1/1/1900#)
            End If

            For Each m As DeskPreviousMessageResponse In V.PreviousMessages
                Dim key As String = GetGroupchatKeyWithResource(bareKey, m.name)
                If m.type Is Nothing Then m.type = String.Empty
                ' Message times are parsed with CDate and shown in local time. Type "n", in any
                ' case, sets the third ChatMessage argument to True.
                PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, key, SERVER_ID, V.ServerUserID, ChatMessage(m.msg, CDate(m.time).ToLocalTime(), m.type.ToLower().Equals("n")))
            Next
            V.PreviousMessages = Nothing
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces whatever resource the key has with displayName. A bare key K and "Bob" give
    ''' "K/Bob".
    ''' </summary>
    Private Shared Function GetGroupchatKeyWithResource(groupchatKey As String, displayName As String) As String
        Return String.Format("{0}/{1}", ToBareKey(groupchatKey), displayName)
    End Function

    ''' <summary>
    ''' Uses the resource of the participant named in the response, and falls back to the visitor's
    ''' stored key when the name is empty.
    ''' </summary>
    Private Shared Function GetGroupchatKeyWithResource(V As Visitor, response As Object) As String
        Dim key As String
        If Not String.IsNullOrEmpty(ModCommon.GetVal(response, "name")) Then
            key = GetGroupchatKeyWithResource(ModCommon.ToBareKey(V.GroupChatKey), ModCommon.GetVal(response, "name"))
        Else
            key = V.GroupChatKey
        End If
        Return key
    End Function

    ''' <summary>
    ''' Delayed send for operator-to-operator chats. args(0) is the group chat key and args(1) the
    ''' text. The sender is the visitor record's server user id.
    ''' </summary>
    Private Shared Sub SendToServiceHostMessage(args As Object())
        Try
            PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, CStr(args(0)), SERVER_ID, VisitorCollection.GetUser(CStr(args(0))).ServerUserID, ChatMessage(CStr(args(1))))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delayed cleanup from ProcessCloseChat. It skips records that were reopened, because a reopen
    ''' clears IsCloseChat.
    ''' </summary>
    Private Shared Sub RemoveVisitor(args As String())
        Try
            Dim key As String = args(0)
            Dim v As Visitor = VisitorCollection.GetUser(key)
            If v Is Nothing OrElse Not v.IsCloseChat Then Return
            VisitorCollection.Remove(key)
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops every visitor owned by this operator. The host chat is closed only when a host exists,
    ''' but the record is removed either way.
    ''' </summary>
    Public Shared Sub CloseAllGroupChat(curOperator As [Operator])
        Try
            Dim visitors As Visitor() = VisitorCollection.GetUsers()
            If visitors IsNot Nothing Then
                visitors = visitors.Where(Function(v) v.ServerUserID = curOperator.ServerUserID).ToArray()
                For Each V As Visitor In visitors
                    If PLUGIN_SERVICE_HOST IsNot Nothing Then
                        PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, V.GroupChatKey, SERVER_ID)
                    End If
                    VisitorCollection.Remove(V.GroupChatKey)
                Next
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The is_om_client "1" marker makes SendTypingMessage ignore the echo when the server relays
    ''' this notice back.
    ''' </summary>
    Public Shared Sub OperatorTypingMessage(curOperator As [Operator], chatSessionId As String)
        Try
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "OM"
            response.chatsession_id = chatSessionId
            response.accesstoken = curOperator.AccessToken
            response.msg = String.Format("{0} is typing the message...", curOperator.DisplayName)
            response.is_om_client = "1"
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an operator message in 800-byte chunks. Each chunk is queued with delay value n+1 so
    ''' they go out in order. For example, 2000 bytes give chunks 0 and 1 at delays 1 and 2 and a
    ''' 400-byte rest at delay 3. A message under 800 bytes is sent at once.
    ''' </summary>
    Public Shared Sub OperatorMsgToVisitor(curOperator As [Operator], chatSessionId As String, msg As String)
        Try
            Dim bytes As Byte() = StringToBytes(msg)
            Dim msgSize As Int16 = 800

            Dim sect As Int16 = bytes.Length \ msgSize
            Dim rest As Int16 = bytes.Length Mod msgSize
            Dim bytesIndex As Int64

            Dim tmp As Byte()
            Dim m As String
            ' A fresh id prefixes every chunk's task key, so chunks of different messages never
            ' collide.
            Dim id As String = GetUniqueAlphaNumericID()

            For s As Int64 = 0 To sect - 1
                tmp = New Byte(msgSize - 1) {}
                Buffer.BlockCopy(bytes, bytesIndex, tmp, 0, msgSize)
                bytesIndex += msgSize
                m = BytesToString(tmp)

                ToDoIntervalTask.Add(String.Format("{0}_{1}", id, s), New IntervalTaskArgDelegate(AddressOf SendOpratorMessage), CShort(s + 1), New String() {curOperator.ServerUserID.ToString(), chatSessionId, m})
            Next

            ' A rest of zero, as with exactly 1600 bytes, sends only the full chunks.
            If rest > 0 Then
                msgSize = rest
                tmp = New Byte(msgSize - 1) {}
                Buffer.BlockCopy(bytes, bytesIndex, tmp, 0, msgSize)
                m = BytesToString(tmp)
                If sect > 0 Then
                    ToDoIntervalTask.Add(String.Format("{0}_{1}", id, sect), New IntervalTaskArgDelegate(AddressOf SendOpratorMessage), CShort(sect + 1), New String() {curOperator.ServerUserID.ToString(), chatSessionId, m})
                Else
                    SendOpratorMessage(curOperator, chatSessionId, m)
                End If
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delayed chunk send. args holds the server user id string, the chat session id and the text.
    ''' It does nothing if the operator is no longer known.
    ''' </summary>
    Private Shared Sub SendOpratorMessage(args As String())
        Try
            Dim curOperator As [Operator] = OperatorCollection.GetUser(args(0))
            If curOperator Is Nothing Then Return
            SendOpratorMessage(curOperator, args(1), args(2))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one operator message to the visitor window ("OC", chatwindow_type "V"). The
    ''' is_om_client "1" marker makes ProcessOperatorChat skip the echo.
    ''' </summary>
    Private Shared Sub SendOpratorMessage(curOperator As [Operator], chatSessionId As String, msg As String)
        Try
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "OC"
            response.chatsession_id = chatSessionId
            response.accesstoken = curOperator.AccessToken
            response.msg = msg
            response.chatwindow_type = "V"
            response.is_om_client = "1"
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an "OPC" message to another operator. The target id comes from ModCommon.ToUserID. The
    ''' target name is the record's display name, replaced by the operator's own name when that
    ''' operator is connected here.
    ''' </summary>
    Public Shared Sub OperatorMsgToOperator(curOperator As [Operator], V As Visitor, displayName As String, msg As String)
        Try
            Dim target As String = ModCommon.ToUserID(V.ChatSettionId, curOperator.UserID)
            Dim targetName As String = V.DisplayName

            Dim response As New DeskOperatorChatResponseToServer()
            Dim oper As [Operator] = OperatorCollection.GetUserByOperatorID(target)

            If oper IsNot Nothing Then
                targetName = oper.DisplayName
            End If

            response.from = "O"
            response.type = "OPC"
            response.chatwindow_type = "O"
            response.operatornames = targetName
            response.user_id = curOperator.UserID
            response.chatsession_id = target
            response.accesstoken = curOperator.AccessToken
            response.msg = msg
            response.is_om_client = "1"
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub Ping(curOperator As [Operator])
        Try
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "PING"
            response.accesstoken = curOperator.AccessToken
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers a server PING only while the operator is online on the host, so an offline operator
    ''' sends no PONG.
    ''' </summary>
    Public Shared Sub Pong(curOperator As [Operator])
        Try
            If Not PLUGIN_SERVICE_HOST.IsUserOnline(curOperator.ServerUserID) Then Return
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "PONG"
            response.accesstoken = curOperator.AccessToken
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles an operator closing a chat from the client. Direct operator chats and single chats
    ''' are closed and removed. In a group chat the operator leaves; if no operator remains, every
    ''' participant endpoint is closed and the record dropped, otherwise the server is told with a
    ''' GCR notice.
    ''' </summary>
    Public Shared Sub OperatorCloseChat(curOperator As [Operator], chatSessionId As String)
        Try
            Dim v As Visitor = VisitorCollection.GetUserByChatSessionID(chatSessionId)
            If v IsNot Nothing Then
                If v.IsOperatorToOperatorChat OrElse Not v.IsGroupChat Then
                    PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, v.GroupChatKey, SERVER_ID)
                    VisitorCollection.Remove(v.GroupChatKey)
                    If v.IsOperatorToOperatorChat Then
                        Return
                    End If
                ElseIf v.IsGroupChat Then
                    Dim bareKey As String = ModCommon.ToBareKey(v.GroupChatKey)
                    Dim totals As Int16 = CShort((v.GroupChatUsers.Count - 1))
                    ' The operator leaves both lists first, so the Count checks below see only the
                    ' participants who remain.
                    v.Operators.Remove(curOperator.ServerUserID)
                    v.GroupChatUsers.Remove(curOperator.DisplayName)
                    If v.Operators.Count = 0 Then
                        Dim totalUsers As Int16 = CShort((v.GroupChatUsers.Count))
                        Dim groupchatKey As String
                        For Each s As String In v.GroupChatUsers
                            If Not s.ToLower().Equals(curOperator.DisplayName.ToLower()) Then
                                groupchatKey = GetGroupchatKeyWithResource(bareKey, s)
                                PLUGIN_SERVICE_HOST.CloseGroupChat(PLUGIN_ID, groupchatKey, SERVER_ID)
                            End If
                        Next
                        v.GroupChatUsers.Clear()
                        VisitorCollection.Remove(v.GroupChatKey)
                        ' A leaving notice is sent only when other users were still listed.
                        ' Otherwise the chat just ends.
                        If totalUsers > 1 Then
                            LeftGroupchat(curOperator, v.ChatSettionId)
                            Return
                        End If
                    Else
                        LeftGroupchat(curOperator, v.ChatSettionId)
                    End If
                End If
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends "GCR" with this operator's id as to_operator_id. When the server relays it,
    ''' RemoveGroupchatUser handles it.
    ''' </summary>
    Private Shared Sub LeftGroupchat(curOperator As [Operator], chatSessionId As String)
        Try
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "GCR"
            response.chatsession_id = chatSessionId
            response.accesstoken = curOperator.AccessToken
            response.to_operator_id = curOperator.UserID
            response.msg = String.Format("{0} have been exit from Group Chat", curOperator.DisplayName)
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    Public Shared Sub OperatorSignout(curOperator As [Operator])
        Try
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "OT"
            response.accesstoken = curOperator.AccessToken
            response.msg = "User Ended"
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server for the RCS reply for a session. Unlike the other requests, no "from" field
    ''' is set.
    ''' </summary>
    Private Shared Sub RCS(curOperator As [Operator], chatSessionID As String)
        Try
            Dim response As New DeskResponseToServer()
            response.type = "RCS"
            response.chatsession_id = chatSessionID
            response.msg = "Response to assigned operator in another exe"
            response.accesstoken = curOperator.AccessToken
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts a typing message under the sender's resource key. Notices marked is_om_client "1" come
    ''' from this client and are skipped.
    ''' </summary>
    Private Shared Sub SendTypingMessage(V As Visitor, response As Object)
        Try
            If ModCommon.GetVal(response, "is_om_client") = "1" Then Return
            Dim key As String = GetGroupchatKeyWithResource(ToBareKey(V.GroupChatKey), ModCommon.GetVal(response, "name"))
            PLUGIN_SERVICE_HOST.SendGroupChatMessage(PLUGIN_ID, key, SERVER_ID, V.ServerUserID, TypingMessage())
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the host status to the offline flag. Disable counts as not offline, and every other
    ''' status counts as offline.
    ''' </summary>
    Public Shared Sub SendAppearAsOffline(curOperator As [Operator], status As BELREDOR.Plugin.ServerUserStatusType)
        Try
            Dim isOffline As Boolean
            Select Case status
                Case BELREDOR.Plugin.ServerUserStatusType.Disable
                    isOffline = False
                Case Else
                    isOffline = True
            End Select
            SendAppearAsOffline(curOperator, isOffline)
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends "CS" only when APPEAR_OFFLINE is enabled and the flag differs from the last value
    ''' sent, which PreviousStatus stores. The status is "A" for offline and "1" for online. force
    ''' "0" is added when going online while the operator still has visitor chats.
    ''' </summary>
    Public Shared Sub SendAppearAsOffline(curOperator As [Operator], isOffline As Boolean)
        Try
            If Not APPEAR_OFFLINE OrElse curOperator.PreviousStatus = isOffline Then Return
            curOperator.PreviousStatus = isOffline
            Dim response As New DeskStatusResponseToServer()
            response.from = "O"
            response.type = "CS"
            response.accesstoken = curOperator.AccessToken
            response.status = CStr(IIf(isOffline, "A", "1"))
            If Not isOffline AndAlso CheckVisitorsAvailable(curOperator) Then
                response.force = "0"
            End If
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends "RC" so the server drops this operator's connection to the chat session.
    ''' ProcessCloseChat calls it before closing the host chat.
    ''' </summary>
    Public Shared Sub SendOperatorRemoveConnection(curOperator As [Operator], chatsessionID As String)
        Try
            Dim response As New DeskResponseToServer()
            response.from = "O"
            response.type = "RC"
            response.accesstoken = curOperator.AccessToken
            response.chatsession_id = chatsessionID
            curOperator.Send(ToJsonByte(response))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when any stored visitor chat lists this operator among its Operators.
    ''' Operator-to-operator chats are not counted.
    ''' </summary>
    Private Shared Function CheckVisitorsAvailable(curOperator As [Operator]) As Boolean
        Try
            Dim visitors As Visitor() = VisitorCollection.GetUsers()
            If visitors IsNot Nothing AndAlso visitors.Count > 0 AndAlso visitors IsNot Nothing AndAlso visitors.Count > 0 Then
                For Each V As Visitor In visitors
                    If Not V.IsOperatorToOperatorChat AndAlso V.Operators.Contains(curOperator.ServerUserID) Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Adds another operator to a visitor chat from the client. It turns the chat into a group chat
    ''' on first use. It invites the new operator and sends "GC" to the server, unless that display
    ''' name is already listed, in which case nothing is sent. When the server's "GC" comes back,
    ''' ProcessGroupChat finds the name present and does not invite again.
    ''' </summary>
    Public Shared Sub AddUserInChat(curOperator As [Operator], newOperator As [Operator], V As Visitor)
        Try
            Dim resp As New DeskAddUserResponseToServer()
            resp.from = "O"
            resp.type = "GC"
            resp.accesstoken = curOperator.AccessToken
            resp.chatsession_id = V.ChatSettionId
            resp.name = curOperator.DisplayName
            resp.msg = String.Format("{0} have been added by {1}", newOperator.DisplayName, curOperator.DisplayName)
            resp.to_operator_id = newOperator.UserID
            resp.from_operator_id = curOperator.UserID
            resp.to_operator_name = newOperator.DisplayName
            resp.is_operator_group_chat = CStr(False)

            If V.GroupChatUsers Is Nothing Then
                V.GroupChatUsers = New List(Of String)()
            End If
            If Not V.IsGroupChat Then
                V.IsGroupChat = True
                V.GroupChatUsers.Add(V.DisplayName)
                V.GroupChatUsers.Add(OperatorCollection.GetUser(V.Operators(0)).DisplayName)
            End If

            Dim bareKey As String = ModCommon.ToBareKey(V.GroupChatKey)
            If V.GroupChatUsers.Contains(newOperator.DisplayName) Then
                Return
            End If
            V.GroupChatUsers.Add(newOperator.DisplayName)
            PLUGIN_SERVICE_HOST.InviteServerUserInGroupChat(PLUGIN_ID, V.GroupChatKey, SERVER_ID, V.ServerUserID, newOperator.ServerUserID)
            curOperator.Send(ToJsonByte(resp))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a file to the visitor as an "OC" message flagged isFile. It uses the URL string
    ''' returned by FileUploadManager.GetURLToken for the configured FileUploadURL. It returns False
    ''' only when that option is empty. An exception is logged and the function still returns True.
    ''' </summary>
    Public Shared Function SendFile(curOperator As [Operator], chatSessionId As String, path As String) As Boolean
        Try
            Dim url As String = ConfigOpt.GetOption("FileUploadURL", "")
            If String.IsNullOrEmpty(url) Then
                BELREDOR.Plugin.DebugLog.Write("FileUploadURL is empty")
                Return False
            End If
            Dim urls As String = FileUploadManager.GetURLToken(curOperator.AccessToken, url, path)
            Dim resp As New DeskFileResponseToServer()
            resp.from = "O"
            resp.type = "OC"
            resp.chatsession_id = chatSessionId
            resp.accesstoken = curOperator.AccessToken
            resp.msg = urls
            resp.chatwindow_type = "V"
            resp.is_om_client = "1"
            resp.isFile = True
            curOperator.Send(ToJsonByte(resp))
        Catch ex As Exception
            BELREDOR.Plugin.DebugLog.Write(ex)
        End Try
        Return True
    End Function

End Class
