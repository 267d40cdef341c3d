Imports BELREDOR.Common
Imports BELREDOR.Plugin

Partial Public Class TicketDetail
    Inherits Details

    ''' <summary>
    ''' Builds a DeskSubject from the "ticketid" and "data" fields; being Shared, it reads and
    ''' changes no state of the open view.
    ''' </summary>
    Public Shared Sub ParseSubject(response As Object)
        Try
            Dim subject As DeskSubject = New DeskSubject() With {
                .ID = CStr(ModCommon.GetVal(response, "ticketid")),
                .Subject = CStr(ModCommon.GetVal(response, "data"))
            }
            If subject.Subject = "success" Then
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnMessageReceived(response As Object)
        Try
            ' ToUpper makes the match case-insensitive, so "gtd" and "GTD" reach the same handler;
            ' if GetVal yields Nothing, the call throws and the Catch below logs it.
            Dim [type] As String = ModCommon.GetVal(response, "type").ToUpper()
            ' A type not listed here falls through with no action and no log entry.
            Select Case [type]
                Case "STD"
                    ParseSubject(response)
                Case "SNOTT"
                    ProcessStopScreen([type], response)
                Case "SNOTS"
                    ProcessScreen([type], response)
                ' Both codes carry a full ticket detail, so both go to ParseTicket; "CHKASSISTA",
                ' "OL" and "OT" likewise share ParseAssigneeOnline.
                Case "GTD", "GCONTLREP"
                    ParseTicket(response)
                Case "CHKASSISTA"
                    ParseAssigneeOnline(response)
                Case "SAVREP"
                    ProcessReply([type], response)
                Case "GREP"
                    ProcessPreviousMessage(response)
                Case "RTN"
                    ProcessChatReply(response)
                    ' The upload check receives the whole response, not only the reply part that
                    ' ProcessChatReply reads.
                    DeskActions.CheckUploadFile(response)
                Case "RMSN"
                    'Reply Mail Success Notification
                    ParseReplyMailSuccessNotification(response)
                Case "TN"
                    'Typing Notification
                    ParseTypingMessage(response)
                Case "ASN"
                    'Assign Notification
                    ParseAssigneeTicketNotification(response)
                Case "CCN"
                    'CC Notification
                    ParseCCNotification(response)
                Case "GCRD"
                    'Get Canned Response Detail
                    LoadCannedResponseDetail(response)
                Case "GCONT"
                    'Get Contact's Recent Tickets
                    ParseContactsRecentTickets(response)
                Case "RSEN"
                    'Seen Notification
                    ParseMessageSeenNotification(response)
                Case "DVD", "BE"
                    ' The flag is set before parsing, so it stays True even if ParseVisitorDetails
                    ' fails.
                    _isReceivedVisitorDetails = True
                    ParseVisitorDetails(response)
                Case "TSN"
                    ParseTicketStatusNotification(response)
                Case "GMTL"
                    AppendMergeTickets(response)
                Case "SAVMER"
                    ProcessSaveMergeTicket(response)
                Case "CL"
                    ParseChatClose(response)
                Case "OL", "OT"
                    ParseAssigneeOnline(response)
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a saved reply sent back by the server; unlike the chat handlers, the ticket id and
    ''' message id sit inside the nested "data" object rather than at the top level.
    ''' </summary>
    Private Sub ProcessReply([type] As String, response As Object)
        Try
            Dim objData As Object = ModCommon.GetVals(response, "data")
            Dim responseTicketID As String = CStr(ModCommon.GetVal(objData, "ticket_id"))
            If responseTicketID <> _ticketID Then
                Return
            End If
            Dim replyID As String = CStr(ModCommon.GetVal(objData, "cmsgid"))
            ' Example: cmsgid "42" gives the key "My_42"; a pending task with that key means this
            ' client sent the reply, which is what makes it editable.
            Dim taskID As String = String.Format("My_{0}", replyID)
            Dim reply As TicketReply = DeskActions.ParseTicketReply(objData)
            If reply Is Nothing Then
                Return
            End If
            reply.CanEdit = ToDoTask.CheckTaskExists(taskID)
            AppendHtml(GetMessage(reply, ""))
            DeskActions.CheckUploadFile(response)
            ' For the client's own reply, the "My_" task is replaced by one keyed by the server's
            ' reply Id, so a later chat or screen message with that Id is removed from the task
            ' list instead of being appended again.
            If reply.CanEdit Then
                ToDoTask.Remove(taskID)
                DeskActions.SendReplyMailSuccess(reply.Id)
                ToDoTask.Add(reply.Id, responseTicketID, "", Nothing)
            End If
            ' After a saved reply, the status dropdown is refreshed from the current ticket state.
            Select Case [type]
                Case "SAVREP", "STD"
                    UpdateStatusInDropdown()
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessChatReply(response As Object)
        Try
            ' The ticket id is read from the top level here, and the reply itself from
            ' "replydata".
            Dim responseTicketID As String = CStr(ModCommon.GetVal(response, "ticketid"))
            If responseTicketID <> _ticketID Then
                Return
            End If
            Dim reply As TicketReply = DeskActions.ParseTicketReply(ModCommon.GetVals(response, "replydata"))
            If reply Is Nothing Then
                Return
            End If
            ' A task keyed by this reply Id marks a reply already shown by ProcessReply; the task
            ' is consumed and nothing is rendered.
            If ToDoTask.CheckTaskExists(reply.Id) Then
                ToDoTask.Remove(reply.Id)
                Return
            End If

            ' The client message id is copied from the outer response because the parsed reply
            ' data does not supply it.
            reply.CMsgID = CStr(ModCommon.GetVal(response, "cmsgid"))
            AppendHtml(GetMessage(reply, ""))
            ' A reply whose sender is not flagged IsOP clears the typing indicator in the page.
            If reply.From IsNot Nothing AndAlso Not reply.From.IsOP Then
                webTicket.Document.InvokeScript("clearoperatortypingmessage")
            End If
            ' New content may leave unread ids pending, so a seen notice is attempted straight
            ' away.
            SendSeenMessages()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessScreen([type] As String, response As Object)
        Try
            Dim responseTicketID As String = CStr(ModCommon.GetVal(response, "ticketid"))
            If responseTicketID <> _ticketID Then
                Return
            End If
            Dim objReply As Object = ModCommon.GetVals(response, "replydata")
            ' False marks a screen-share start; ProcessStopScreen passes True, and both render
            ' through GetScreenShare instead of GetMessage.
            Dim reply As TicketReply = DeskActions.ParseTicketScreen(response, False)
            If reply Is Nothing Then
                Return
            End If
            If ToDoTask.CheckTaskExists(reply.Id) Then
                ToDoTask.Remove(reply.Id)
                Return
            End If

            reply.CMsgID = CStr(ModCommon.GetVal(response, "cmsgid"))
            AppendHtml(GetScreenShare(reply))
            If reply.From IsNot Nothing AndAlso Not reply.From.IsOP Then
                webTicket.Document.InvokeScript("clearoperatortypingmessage")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessStopScreen([type] As String, response As Object)
        Try
            Dim responseTicketID As String = CStr(ModCommon.GetVal(response, "ticketid"))
            If responseTicketID <> _ticketID Then
                Return
            End If
            Dim objReply As Object = ModCommon.GetVals(response, "replydata")
            Dim reply As TicketReply = DeskActions.ParseTicketScreen(response, True)
            If reply Is Nothing Then
                Return
            End If
            If ToDoTask.CheckTaskExists(reply.Id) Then
                ToDoTask.Remove(reply.Id)
                Return
            End If

            reply.CMsgID = CStr(ModCommon.GetVal(response, "cmsgid"))
            AppendHtml(GetScreenShare(reply))
            If reply.From IsNot Nothing AndAlso Not reply.From.IsOP Then
                webTicket.Document.InvokeScript("clearoperatortypingmessage")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an older page of messages above the ones already shown.
    ''' </summary>
    Private Sub ProcessPreviousMessage(response As Object)
        Try
            Dim objData As Object = ModCommon.GetVals(response, "data")
            Dim messages As List(Of TicketReply) = New List(Of TicketReply)()
            For Each msg As Object In objData
                Dim reply As TicketReply = DeskActions.ParseTicketReply(msg)
                If reply IsNot Nothing Then
                    ' Inserting at index 0 reverses the server order: server order C, B, A becomes
                    ' A, B, C.
                    messages.Insert(0, reply)
                End If
            Next
            ' The loader belongs to the previous page number; with _pageNo 3, loader 2 is hidden.
            HidePrevMessageLoader(CShort(_pageNo - 1))
            InsertHtml(GetTicketChatMessages(messages))
            ' A batch of four or more messages adds a link to fetch more; a smaller batch adds
            ' none.
            If messages.Count >= 4 Then
                InsertHtml(GetShowPreviousMessageLink())
            End If
            ' This runs before _firstMessageID is updated, so it scrolls to the message that was
            ' at the top before the insert, keeping the reader's place.
            ScrollToElement()
            If messages.Count > 0 Then
                _firstMessageID = messages(0).Id
            End If
            SendSeenMessages()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ScrollToElement()
        Try
            ' Message elements in the page are addressed as "m_" followed by the message id.
            webTicket.Document.InvokeScript("scrolltoelement", New String() {String.Format("m_{0}", _firstMessageID)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ScrollToBottom()
        Try
            webTicket.Document.InvokeScript("scrolltobottom")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseReplyMailSuccessNotification(response As Object)
        Try
            Dim replyID As String = CStr(ModCommon.GetVal(response, "_id"))
            ' Without an "_id" there is no message to clear, so the notification is ignored.
            If String.IsNullOrEmpty(replyID) Then
                Return
            End If
            webTicket.Document.InvokeScript("cleareditmessage", New String() {replyID})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a full ticket detail: it caches its fields in this view, updates the page and tab,
    ''' and runs any recent-tickets request left waiting for this ticket.
    ''' </summary>
    Private Sub ParseTicket(response As Object)
        Try
            Dim tkt As ServerTicketDetail = DeskActions.ParseTicketDetail(response)
            If tkt Is Nothing Then
                Return
            End If

            ToggleTicketLoadingStatus(False)

            ' The cached list entry is fetched only to decide, below, whether the send box gets
            ' focus.
            Dim ticket As ServerTicket = TicketCollections.GetTicket(tkt.ID)
            ModCommon.DCLIENT.MergeTicketPageCount = 0

            _currentStatus = tkt.Status
            _pageNo = tkt.PageNo
            _visitorID = tkt.From.Id
            _fromEmail = tkt.From.Email
            ' Reset first so an address from a previously loaded detail does not survive when the
            ' new one has no ToEmails; only the first address is kept.
            _toEmail = String.Empty
            If tkt.ToEmails IsNot Nothing AndAlso tkt.ToEmails.Count > 0 Then
                _toEmail = tkt.ToEmails(0).Address
            End If
            _entityID = tkt.EntityId
            _assignee = tkt.Assignee
            _departmentID = tkt.DepartmentId
            _followers = tkt.Followers
            _cUpdateOn = tkt.CUpdatedOn
            _ticketCode = tkt.TicketCode
            _src = tkt.Source
            ' The source is also written to a module-wide value that other code reads.
            ModCommon.REPLY_SOURCE = _src
            OtherTicketsCount = tkt.OtherTicketCount
            _mergedwith = tkt.MergedWith

            ' "0" is passed to the page when MergedWith is set and non-empty, "1" otherwise.
            If _mergedwith IsNot Nothing AndAlso Not _mergedwith.Equals("") Then
                webTicket.Document.InvokeScript("togglereplycontainer", New String() {"0"})
            Else
                webTicket.Document.InvokeScript("togglereplycontainer", New String() {"1"})
            End If
            _cc = DeskActions.ConvertTicketEmailToSendTicketEmail(tkt.CC)
            _appUrl = tkt.NodeAppUrl

            LoadTicketDetail(tkt)
            ChangeStatusInSubmit()
            ' Focus is moved only for a ticket found in the cache and not flagged IsNewTicket.
            If ticket IsNot Nothing AndAlso Not ticket.IsNewTicket Then
                SetFocusToSendbox()
            End If
            Me.Text = String.Format("#{0}", tkt.TicketCode)
            DeskModule.PLUGIN_HOST.ChangeTabTitle(Key, Me.Text, Key, Me)
            SendSeenMessages()
            ' A pending "GCONT_<ticket id>" task is a recent-tickets request that waited for this
            ' detail; its Arg2 is passed on as a Short.
            Dim taskid As String = String.Format("GCONT_{0}", TicketID)
            If ToDoTask.CheckTaskExists(taskid) Then
                Dim task As TaskInfo = ToDoTask.GetTask(taskid)
                If task IsNot Nothing Then
                    DeskActions.RequestRecentTickets(TicketID, VisitorID, CShort(task.Arg2))
                    DeskActions.RequestRecentContactTags(TicketID, _fromEmail)
                End If
                ' The task is removed even when GetTask returned Nothing, so it cannot fire on a
                ' later load.
                ToDoTask.Remove(taskid)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports unread ids only while this view is the active one, and clears the list after sending
    ''' so each id goes out once; while inactive, the ids stay queued for the next call.
    ''' </summary>
    Private Sub SendSeenMessages()
        Try
            Dim defaultView As Boolean = DeskModule.PLUGIN_HOST.GetDefaultView()

            If _unreadMessageIds IsNot Nothing AndAlso _unreadMessageIds.Count > 0 Then
                ' AndAlso binds tighter than OrElse: default view needs the detail for this ticket
                ' active, the other view needs this window's handle active.
                If defaultView AndAlso DeskModule.PLUGIN_HOST.IsActivePluginInDetail(_ticketID) OrElse
                    Not defaultView AndAlso DeskModule.PLUGIN_HOST.IsActiveDirectPluginWindow(Me.Handle) Then
                    DeskActions.SendSeenMessages(_ticketID, _unreadMessageIds)
                    _unreadMessageIds.Clear()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseTypingMessage(response As Object)
        Try
            Dim userID As String = CStr(ModCommon.GetVal(response, "user_id"))
            ' Typing events from the current user are ignored.
            If userID = ModCommon.DCLIENT.UserID Then
                Return
            End If
            Dim name As String = CStr(ModCommon.GetVal(response, "name"))
            Dim sender As String = CStr(ModCommon.GetVal(response, "sender"))
            Dim msg As String = CStr(ModCommon.GetVal(response, "msg"))
            ' isOP is True only for sender "V"; a missing sender makes Equals throw, which is
            ' logged.
            Dim isOP As Boolean = sender.Equals("V")
            ShowTypingMessage(name, isOP, msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseAssigneeTicketNotification(response As Object)
        Try
            Dim responseTicketID As String = CStr(ModCommon.GetVal(response, "ticketid"))
            Dim replyData As Object = ModCommon.GetVals(response, "replydata")
            ' The new assignee id is read from replydata.from.toid.
            Dim assigneeID As String = CStr(ModCommon.GetVal(ModCommon.GetVals(replyData, "from"), "toid"))
            If String.IsNullOrEmpty(responseTicketID) OrElse String.IsNullOrEmpty(assigneeID) OrElse responseTicketID <> _ticketID Then
                Return
            End If
            ' If the operator is not in the local collection, neither the assignee badge nor the
            ' reply is shown.
            Dim op As DeskOperator = OperatorCollections.GetOperator(assigneeID)
            If op Is Nothing Then
                Return
            End If
            Dim photo As String = ModCommon.GetUserPhotoImageTag(op)
            webTicket.Document.InvokeScript("assignassignee", New String() {assigneeID, photo})
            Dim reply As TicketReply = DeskActions.ParseTicketReply(replyData)
            If reply Is Nothing Then
                Return
            End If
            ' Unlike the other handlers, which pass "", this passes the assignee id to GetMessage.
            AppendHtml(GetMessage(reply, assigneeID))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseCCNotification(response As Object)
        Try
            ' The CC list is replaced as a whole: _cc is overwritten and the page's followers are
            ' cleared and re-added, so both match the latest notification.
            Dim ccs As List(Of TicketEmail) = DeskActions.GetCC(response)
            _cc = DeskActions.ConvertTicketEmailToSendTicketEmail(ccs)
            webTicket.Document.InvokeScript("removeallfollowers")
            AddFollowers(ccs)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParseMessageSeenNotification(response As Object)
        Try
            Dim seens As List(Of TicketSeen) = DeskActions.GetTicketSeenList(ModCommon.GetVals(response, "replyids"))
            If seens Is Nothing OrElse seens.Count = 0 Then
                Return
            End If
            For Each seen As TicketSeen In seens
                ' An entry with an ID adds a user to that message's seen list; an entry without
                ' one only marks the message seen with its read date.
                If Not String.IsNullOrEmpty(seen.ID) Then
                    'if messageId found then append
                    If webTicket.Document.InvokeScript("seenusersexists", New String() {seen.MessageID}) = "1" Then
                        Dim html As String = GetSeenLi(seen.ID, seen.ReadOn)
                        If Not String.IsNullOrEmpty(html) Then
                            webTicket.Document.InvokeScript("addseenuser", New String() {seen.MessageID, html})
                        End If
                    Else
                        Dim temp_seens As List(Of TicketSeen) = New List(Of TicketSeen)()
                        temp_seens.Add(seen)
                        Dim html As String = GetSeenHMTL(temp_seens)
                        If Not String.IsNullOrEmpty(html) Then
                            webTicket.Document.InvokeScript("insertseenusers", New String() {seen.MessageID, html})
                        End If
                    End If
                Else
                    webTicket.Document.InvokeScript("updatetoseenmsg", New String() {seen.MessageID, CStr(HtmlHelper.GetDateString(seen.ReadOn))})
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
