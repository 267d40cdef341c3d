Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.PeerServer.ModCommon
Imports BELREDOR.Common.Func

''' <summary>
''' Turns incoming client.Message elements into rows of per-user CSV logs, and replays those rows to
''' a connected user on request. ProcessData sorts messages by type. One-to-one messages go through
''' LogMessage and SaveMessageLog, raw ones through LogSecureMessage and group chat through
''' LogGroupMessage; custom ones are parsed for mt, dest and cmd and dispatched again to
''' SendLogMessage, OtherProcess or LogCustomMessage. Each logging path calls the optional-argument
''' SaveLog once per owner, which packs a LogMessage for the other SaveLog; that SaveLog marks the
''' row S or R and writes it to the owner's file. SendLogMessage reads rows back, rebuilds and sends
''' them, clears unread flags and ends with a cmd 61 summary.
''' </summary>
Friend Class LSActions

#Region "Process Data"
    Private Shared ReadOnly _lock As New Object
    Public Shared Sub ProcessData(user As User, e As Element)
        Dim flag As Commands.MESSAGE_TYPE
        Dim CAD As Commands.CAD
        Try
            ' The test compares exact runtime types, so only elements whose type is client.Message
            ' itself are handled; any other element, including a subclass, falls through and
            ' nothing is logged.
            If e.[GetType]() = GetType(client.Message) Then
                Dim m As client.Message = DirectCast(e, client.Message)
                Select Case m.Type
                    Case client.MessageType.normal, client.MessageType.chat
                        LogMessage(m)
                        Exit Select
                    Case client.MessageType.raw
                        LogSecureMessage(m)
                        Exit Select
                    Case client.MessageType.groupchat
                        LogGroupMessage(m)
                        Exit Select
                    Case client.MessageType.custom
                        Dim dest As String = String.Empty
                        Dim body As String = String.Empty
                        If DirectCast(m, Element).HasAttribute("mt") Then
                            ' CUShort throws on a non-numeric mt, which lands in the catch below
                            ' and drops the whole message after the error is logged; with no mt
                            ' attribute, flag keeps its default zero value.
                            flag = CType(CUShort(DirectCast(m, Element).GetAttribute("mt")), Commands.MESSAGE_TYPE)
                        End If
                        If DirectCast(m, Element).HasAttribute("dest") Then
                            dest = DirectCast(m, Element).GetAttribute("dest")
                        End If
                        If DirectCast(m, Element).HasAttribute("cmd") Then
                            ' The Int32 is converted implicitly to the CAD enum; for example
                            ' cmd="65" becomes CAD 65, which OtherProcess routes to
                            ' CheckUnreadMessageExists.
                            CAD = Convert.ToInt32(DirectCast(m, Element).GetAttribute("cmd"))
                        End If
                        ' body only feeds the data argument, which the second overload uses just
                        ' in its error text; the handlers below read m.Body and the other
                        ' attributes from m directly.
                        If m.Body IsNot Nothing Then
                            body = m.Body
                        End If
                        ProcessData(user, flag, dest, CAD, body, m)
                        Exit Select
                    Case client.MessageType.Offline
                        LogOfflineMessage(m)
                        Exit Select
                End Select
            End If
        Catch ex As Exception
            LogData("*** Error in Log ProcessData: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a parsed custom message by its mt value: SEND_LOG_MESSAGE replays stored logs to the
    ''' user, Log hands cmd and dest to OtherProcess, LOG_OFFLINE_MESSAGE goes to LogOfflineMessage,
    ''' and any other value is logged as a custom message.
    ''' </summary>
    Public Shared Sub ProcessData(user As User, flag As Commands.MESSAGE_TYPE, dest As String, cmd As Commands.CAD, data As String, m As client.Message)
        Try
            Select Case flag
                Case Commands.MESSAGE_TYPE.SEND_LOG_MESSAGE
                    SendLogMessage(user, m)
                Case Commands.MESSAGE_TYPE.Log
                    OtherProcess(user, cmd, dest, m)
                    Exit Select
                Case Commands.MESSAGE_TYPE.LOG_OFFLINE_MESSAGE
                    LogOfflineMessage(m)
                Case Else
                    ' A custom message without a body is dropped here with no row written for
                    ' anyone.
                    If m.Body IsNot Nothing Then
                        LogCustomMessage(m)
                    End If
            End Select
        Catch ex As Exception
            LogData(String.Format("*** Error in LS Process Data ({0}_{1}_{2}): {3}", user.Key, flag, data, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Executes the command carried in cmd for a Log-type custom message; cmd is compared against
    ''' the named NoOperation member and against the raw numbers 45, 65 and 10, and any other value
    ''' does nothing.
    ''' </summary>
    Private Shared Sub OtherProcess(CUser As User, [cmd] As Commands.CAD, dest As String, m As client.Message)
        Try
            Select Case [cmd]
                Case Commands.CAD.NoOperation
                    Console.WriteLine(String.Format("LS NOOperation - {0}", Now()))
                    Exit Select
                Case 45
                    Dim cid As Long = CLng(DirectCast(m, Element).GetAttribute("cid"))
                    ' Deletion is keyed only by dest, the dest attribute read in the first
                    ' ProcessData overload.
                    CsvLog.DeleteChatRoomLog(dest)
                    Exit Select
                Case 65
                    ' Answers the sender with whether the recipient's log holds matching rows; see
                    ' CheckUnreadMessageExists.
                    CheckUnreadMessageExists(CUser, m)
                    Exit Select
                Case 10
                    Exit Select
            End Select
        Catch ex As Exception
            LogData(String.Format("*** Error in LS OtherProcess ({0}_{1}): {2}", CUser.User_Id, [cmd], ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Runs SaveLog on the caller's thread, so the caller waits for the CSV write; an exception is
    ''' logged and swallowed here.
    ''' </summary>
    Private Shared Sub ThreadChatLog(log As LogMessage)
        Try
            SaveLog(log)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts one LogMessage into a CsvLogDetails row in the file of log.UserID, the owner. The
    ''' row's UserID is always the other party, and Type records the owner's direction.
    ''' </summary>
    Private Shared Sub SaveLog(log As LogMessage)
        Try
            Dim logDetails As New CsvLogDetails()
            ' The stamp is the write time in UTC, not a time carried by the message;
            ' SendLogMessage later turns it into the dt attribute.
            logDetails.CreatedTime = ToStandardDateString(Now.ToUniversalTime())

            ' Check Sender of this message
            If log.UserID = log.FromID Then
                ' Worked case: user 7 sends to 9. For owner 7, UserID=FromID=7, so file 7 gets
                ' UserID 9, Type S. For owner 9, UserID 9 differs from FromID 7, so file 9 gets
                ' UserID 7, Type R.
                logDetails.UserID = log.ToId
                logDetails.Type = "S"
            Else
                ' In group and custom paths FromID can be "0" or a sender who is not the owner, so
                ' such rows are R rows whose UserID is that sender.
                logDetails.UserID = log.FromID
                logDetails.Type = "R"
            End If

            ' An empty FromName leaves DisplayName at its default; SendLogMessage relies on a
            ' non-empty DisplayName to build group senders and the dname attribute.
            If Not String.IsNullOrEmpty(log.FromName) Then
                logDetails.DisplayName = log.FromName
            End If

            logDetails.Message = log.Message
            logDetails.MessageID = log.MessageID
            ' Flags are stored through CBit and read back in SendLogMessage with CBoolean, so both
            ' helpers must stay in step with the CSV format.
            logDetails.IsUnread = CBit(log.IsUnread)
            logDetails.IsFile = CBit(log.IsFile)
            logDetails.GroupChatKey = log.GroupChatKey
            logDetails.IsGroupChat = CBit(log.IsGroupChat)
            logDetails.IsCustomMessage = CBit(log.IsCustomMessage)
            logDetails.MailType = log.MailType
            logDetails.MailSubject = log.MailSubject
            logDetails.FilesAttached = log.FilesAttached
            logDetails.PluginID = log.PluginID
            logDetails.FromServerKey = log.FromServerKey
            logDetails.IsEdit = CBit(log.IsEdit)
            logDetails.IsDelete = CBit(log.IsDelete)
            logDetails.IsSecure = CBit(log.IsSecure)
            logDetails.AutoClose = log.AutoClose
            logDetails.IsApiNotify = CBit(log.IsApiNotify)
            logDetails.ApiColor = log.ApiColor
            logDetails.IsApiAlert = CBit(log.IsApiAlert)
            logDetails.IsDelivered = CBit(log.IsDelivered)
            logDetails.IsGroupChatSubject = CBit(log.IsGroupChatSubject)
            logDetails.MailToUsers = log.MailToUsers
            logDetails.MailCCUsers = log.MailCCUsers
            logDetails.IsRightsideNotify = CBit(log.IsRightsideNotify)
            logDetails.IsVoiceCall = CBit(log.IsVoiceCall)
            logDetails.IsPluginFile = CBit(log.IsPluginFile)
            logDetails.ReplyMessageID = log.ReplyMessageID
            logDetails.IsAcknowledgementMessage = CBit(log.IsAcknowledgementMessage)
            logDetails.ApiTitle = log.ApiTitle
            logDetails.AtNotificationUser = log.AtNotificationUser
            logDetails.IsAtNotification = CBit(log.IsAtNotification)
            logDetails.FileDescription = log.FileDescription
            logDetails.IsHTML = CBit(log.IsHTML)
            logDetails.MailToNames = log.MailToNames
            logDetails.MailCCNames = log.MailCCNames
            logDetails.RemoteServerID = log.RemoteServerID
            logDetails.IsReactedMessage = CBit(log.IsReactedMessage)
            logDetails.TableName = log.TableName
            logDetails.IsVotedMessage = CBit(log.IsVotedMessage)
            ' The file key is the owner's numeric id, so each participant's copy lands in a
            ' separate log.
            CsvLog.WriteLog(CStr(log.UserID), logDetails)
        Catch ex As Exception
            LogData("SaveLog : ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects every column as an optional argument and forwards one LogMessage. companyID and
    ''' userID go through CInt, and since this overload has no catch, a non-numeric value throws
    ''' into the caller's catch. For example, an empty uid in LogCustomMessage stops its loop and
    ''' the sender's copy.
    ''' </summary>
    Private Shared Sub SaveLog(companyID As String, userID As [String], fromUserID As String, toUserID As String, message As String, Optional messageId As String = "", Optional isUnread As Boolean = False,
                               Optional isFile As Boolean = False, Optional groupChatKey As String = "", Optional isGroupChat As Boolean = False,
                               Optional isCustomMessage As Boolean = False, Optional mailType As String = "", Optional mailSubject As String = "",
                               Optional attachedFiles As String = "", Optional pluginID As String = "", Optional fromServerKey As String = "",
                               Optional isEdit As Boolean = False, Optional isDelete As Boolean = False, Optional isSecure As Boolean = False,
                               Optional autoClose As String = "", Optional isApiNotify As Boolean = False, Optional apiColor As String = "", Optional apiAlert As Boolean = False,
                               Optional fromName As String = "", Optional isDelivered As Boolean = False, Optional isGroupChatSubject As Boolean = False,
                               Optional mailToUsers As String = "", Optional mailCCUsers As String = "", Optional isRightsideNotify As Boolean = False, Optional isVoiceCall As Boolean = False,
                               Optional isPluginFile As Boolean = False, Optional replyMessageID As String = "", Optional isAcknowledgementMessage As Boolean = False,
                               Optional apiTitle As String = "", Optional atNotificationUser As String = "", Optional isAtNotification As Boolean = False,
                               Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional mailToNames As String = "", Optional mailCCNames As String = "",
                               Optional remoteServerID As String = "", Optional isReactedMessage As Boolean = False, Optional tableName As String = "", Optional isVotedMessage As Boolean = False)
        ' Only CompanyID and UserID become numbers; FromID and ToId stay strings, so ToId can hold
        ' a recipient list such as "12;15;" from LogCustomMessage or "12;15" from LogGroupMessage.
        ThreadChatLog(New LogMessage() With { _
            .Message = message, .ToId = toUserID, .CompanyID = CInt(companyID), _
            .UserID = CInt(userID), .FromID = fromUserID, .MessageID = messageId, _
            .IsUnread = isUnread, .GroupChatKey = groupChatKey, .IsGroupChat = isGroupChat, _
            .IsFile = isFile, .IsCustomMessage = isCustomMessage, .MailType = mailType, _
            .MailSubject = mailSubject, .FilesAttached = attachedFiles, .PluginID = pluginID, _
            .FromServerKey = fromServerKey, .IsEdit = isEdit, .IsDelete = isDelete, _
            .IsSecure = isSecure, .AutoClose = autoClose, .IsApiNotify = isApiNotify, _
            .ApiColor = apiColor, .IsApiAlert = apiAlert, .FromName = fromName, _
            .IsDelivered = isDelivered, .IsGroupChatSubject = isGroupChatSubject, .MailToUsers = mailToUsers, _
            .MailCCUsers = mailCCUsers, .IsRightsideNotify = isRightsideNotify, .IsVoiceCall = isVoiceCall, _
            .IsPluginFile = isPluginFile, .ReplyMessageID = replyMessageID, .IsAcknowledgementMessage = isAcknowledgementMessage, _
            .ApiTitle = apiTitle, .AtNotificationUser = atNotificationUser, .IsAtNotification = isAtNotification, _
            .FileDescription = fileDescription, .IsHTML = isHtml, .MailToNames = mailToNames, _
            .MailCCNames = mailCCNames, .RemoteServerID = remoteServerID, .IsReactedMessage = isReactedMessage, _
            .TableName = tableName, .IsVotedMessage = isVotedMessage})
    End Sub


    Private Shared Function ToCSV(data As String) As String
        data = Replace(data, ",", " ")
        Return """" & Replace(data, """", """""") & """"
    End Function

    ''' <summary>
    ''' Logs a one-to-one message twice, first into the recipient's file and then, in most cases,
    ''' into the sender's file. The copies differ only in the unread data dropped for the sender.
    ''' </summary>
    Private Shared Sub LogMessage(m As client.Message)
        Dim unread As Boolean
        Try
            ' A message without a body is kept only when its x:Event marks a reaction or a vote;
            ' plain event-only messages such as delivery notices return here unlogged.
            If m.Body Is Nothing Then
                Dim e As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])
                If e IsNot Nothing AndAlso (e.Reacted OrElse e.Voted) Then
                Else
                    Return
                End If
            End If

            ' Both JID users must be numeric; CInt throws otherwise and the catch drops the
            ' message before any row is written.
            Dim fromUserId As Integer = CInt(DirectCast(m, XElement).From.[User])
            Dim toUserId As Integer = CInt(DirectCast(m, XElement).[To].[User])

            ' The recipient's copy is written while the ur attribute is still present, so its
            ' unread state and the sender's server key are recorded.
            SaveMessageLog(toUserId, m)

            ' The sender's copy is skipped when tooffline is present or when a user messages
            ' themself, which would otherwise write the same file twice.
            If Not DirectCast(m, Element).HasAttribute("tooffline") AndAlso Not unread AndAlso toUserId <> fromUserId Then
                ' Removing ur makes SaveMessageLog record the sender's copy as read with no
                ' fromServerKey. Example: 7 to 9 with ur="1" gives an unread row in file 9 and a
                ' read row in file 7. The attribute stays removed from m afterwards.
                DirectCast(m, Element).RemoveAttribute("ur")
                SaveMessageLog(fromUserId, m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Logs only sealed-chat start and stop notices: a raw message without the se attribute writes
    ''' nothing.
    ''' </summary>
    Private Shared Sub LogSecureMessage(m As client.Message)
        ' cid stays 0 when the message has no cid attribute, and the rows are written with company
        ' "0".
        Dim cid As Long
        Try
            Dim fromUserId As Integer = CInt(DirectCast(m, XElement).From.[User])
            Dim toUserId As Integer = CInt(DirectCast(m, XElement).[To].[User])
            Dim body As String = [String].Empty
            Dim messageId As String = DirectCast(m, Packet.protocol.Packet).Id
            If DirectCast(m, Element).HasAttribute("se") Then
                If DirectCast(m, Element).HasAttribute("cid") Then
                    cid = CLng(DirectCast(m, Element).GetAttribute("cid"))
                End If
                ' Exactly "1" gives the start text; any other se value, empty included, gives the
                ' end text.
                If DirectCast(m, Element).GetAttribute("se").Equals("1") Then
                    body = "Sealed Chat Initiated"
                Else
                    body = "Sealed Chat Terminated"
                End If
                ' Owner is the sender, so SaveLog writes an S row into the sender's file; the next
                ' call writes the matching R row into the recipient's file under the same message
                ' id.
                SaveLog(cid.ToString(), fromUserId.ToString(), fromUserId.ToString(), toUserId.ToString(), body, messageId, isSecure:=True)
                ' Both rows carry isSecure, which SendLogMessage checks so that secure rows keep
                ' their unread flag after replay.
                SaveLog(cid.ToString(), toUserId.ToString(), fromUserId.ToString(), toUserId.ToString(), body, messageId, isSecure:=True)
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub LogReadMessage(m As client.Message)
        Try
            Threading.ThreadPool.QueueUserWorkItem(AddressOf SaveReadMessage, m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SaveReadMessage(m As client.Message)
        Try
            Dim readLog As New CsvMessageReadLogDetails()
            Dim fromUserId As Long = CLng(DirectCast(m, XElement).[To].[User])
            Dim toUserId As Long = CLng(DirectCast(m, XElement).From.[User])
            Dim evt As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])

            Dim cid As Long = 0
            If DirectCast(m, Element).HasAttribute("cid") Then
                cid = CLng(DirectCast(m, Element).GetAttribute("cid"))
            End If
            readLog.MessageID = evt.Id
            readLog.CreatedTime = ToStandardDateString(Now.ToUniversalTime())

            CsvLog.WriteMessageReadLog(fromUserId.ToString(), "S", readLog)
            ' To user 
            CsvLog.WriteMessageReadLog(toUserId.ToString(), "R", readLog)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the row for one owner of a one-to-one message from the message's attributes and
    ''' children and passes it to SaveLog. LogMessage calls it once per participant with the same m,
    ''' so any attribute changed between calls changes the second row.
    ''' </summary>
    Private Shared Sub SaveMessageLog(userId As Long, m As client.Message)
        Try
            Dim isUnread As Boolean = False
            Dim isFile As Boolean = False
            Dim isAcknowledgement As Boolean = False
            Dim cid As Long
            Dim fromUserId As Integer = CInt(DirectCast(m, XElement).From.[User])
            Dim toUserId As Integer = CInt(DirectCast(m, XElement).[To].[User])
            Dim body As String = m.Body
            Dim messageId As String = DirectCast(m, Packet.protocol.Packet).Id
            Dim subject As String = String.Empty
            Dim isDelete As Boolean = False
            Dim isEdit As Boolean = False
            Dim autoClose As String = String.Empty
            Dim isApiNotify As Boolean = False
            Dim apiColor As String = [String].Empty
            Dim apiAlert As Boolean = False
            Dim isDelivered As Boolean = False
            Dim rasid As String = [String].Empty
            Dim returedSid As String = [String].Empty
            Dim fileDescription As String = [String].Empty
            Dim isHTML As Boolean = False
            Dim isVoiceCall As Boolean = False

            ' reply message id
            Dim replyMessageID As String = [String].Empty

            ' rid is copied as the reply target; an absent rid leaves replyMessageID empty.
            If DirectCast(m, Element).HasAttribute("rid") Then
                replyMessageID = DirectCast(m, Element).GetAttribute("rid")
            End If

            If DirectCast(m, Element).HasAttribute("ishtml") Then
                isHTML = DirectCast(m, Element).GetAttribute("ishtml").Equals("1")
            End If

            If DirectCast(m, Element).HasAttribute("ack") Then
                isAcknowledgement = DirectCast(m, Element).GetAttribute("ack").Equals("1")
            End If

            ' Only the exact value "1" counts as unread. Whenever ur is present, the sender's
            ' server part is kept as fromServerKey, which SendLogMessage uses to rebuild the
            ' peer's JID.
            If DirectCast(m, Element).HasAttribute("ur") Then
                isUnread = DirectCast(m, Element).GetAttribute("ur").Equals("1")
                'from remote server
                rasid = DirectCast(m, XElement).From.Server
            End If

            ' Only fi="1" marks a file; a replace child below may override this from the file
            ' attribute.
            If DirectCast(m, Element).HasAttribute("fi") Then
                isFile = DirectCast(m, Element).GetAttribute("fi").Equals("1")
            End If

            If DirectCast(m, Element).HasAttribute("fdescription") Then
                fileDescription = DirectCast(m, Element).GetAttribute("fdescription")
            End If

            'check for reacted message
            Dim isReacted As Boolean = False
            Dim isVoted As Boolean = False
            Dim tableName As [String] = [String].Empty
            ' The event id replaces the packet id. A reaction takes its body from rm and a vote
            ' from vm; any other event marks the row delivered.
            If DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])) IsNot Nothing Then
                Dim xEvent As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])
                messageId = xEvent.Id
                If xEvent.Reacted = True Then
                    body = DirectCast(m, Element).GetAttribute("rm")
                    isReacted = True
                ElseIf xEvent.Voted = True Then
                    body = DirectCast(m, Element).GetAttribute("vm")
                    isVoted = True
                Else
                    ' Delivered rows are turned by SendLogMessage into displayed receipts instead
                    ' of ordinary messages.
                    isDelivered = True
                End If
            End If


            ' Create and Add advanced extension
            If DirectCast(m, Element).SelectSingleElement("replace") IsNot Nothing Then
                ' This runs after the event check, so when both are present the replace id is the
                ' one stored. For example, replace id="a1" with an empty body yields a delete row
                ' with MessageID a1.
                messageId = DirectCast(m, Element).SelectSingleElement("replace").GetAttribute("id")
                ' An empty or missing body at this point means delete, otherwise edit; for
                ' reactions and votes the body tested is the rm or vm text.
                If [String].IsNullOrEmpty(body) Then
                    ' Delete message
                    isDelete = True
                Else
                    isEdit = True
                End If
                If DirectCast(m, Element).HasAttribute("file") Then
                    isFile = DirectCast(m, Element).GetAttribute("file").Equals("1")
                End If

            End If

            ' Without a cid attribute, cid stays 0 and the row is written with company "0".
            If DirectCast(m, Element).HasAttribute("cid") Then
                cid = CLng(DirectCast(m, Element).GetAttribute("cid"))
            End If


            ' Presence alone sets the voice call flag, so call="0" also counts.
            If DirectCast(m, Element).HasAttribute("call") Then
                isVoiceCall = True
            End If

            'if message is reply to someother message then it will come from server
            returedSid = String.Empty
            ' rsid is stored as RemoteServerID unchanged; an absent attribute leaves it empty.
            If DirectCast(m, Element).HasAttribute("rsid") Then
                returedSid = DirectCast(m, Element).GetAttribute("rsid")
            End If
            tableName = String.Empty
            'For voted or reacted message
            If isReacted OrElse isVoted Then
                ' mtable is kept only for reacted or voted rows; other rows always get an empty
                ' table name.
                If DirectCast(m, Element).HasAttribute("mtable") Then
                    tableName = DirectCast(m, Element).GetAttribute("mtable")
                End If
            End If

            ' The owner is userId while from and to stay as in the message, which lets SaveLog
            ' decide S or R; subject, mail and group fields are always empty for this path.
            SaveLog(cid.ToString(), userId.ToString(), fromUserId.ToString(), toUserId.ToString(), body, messageId, isUnread, isFile, _
            groupChatKey:="", isGroupChat:=False, isCustomMessage:=False, mailType:="", _
            mailSubject:=subject, attachedFiles:=String.Empty, pluginID:=String.Empty, fromServerKey:=rasid, _
            isEdit:=isEdit, isDelete:=isDelete, isSecure:=False, autoClose:=autoClose, isApiNotify:=isApiNotify, apiColor:=apiColor, _
            apiAlert:=apiAlert, fromName:=[String].Empty, isDelivered:=isDelivered, isGroupChatSubject:=False, mailToUsers:=[String].Empty, _
            mailCCUsers:=[String].Empty, isRightsideNotify:=False, isVoiceCall:=isVoiceCall, isPluginFile:=False, replyMessageID:=replyMessageID, _
            isAcknowledgementMessage:=isAcknowledgement, apiTitle:=[String].Empty, atNotificationUser:=[String].Empty, isAtNotification:=False, fileDescription:=fileDescription, _
            isHtml:=isHTML, mailToNames:=[String].Empty, mailCCNames:=[String].Empty, remoteServerID:=returedSid, isReactedMessage:=isReacted, _
            tableName:=tableName, isVotedMessage:=isVoted)

        Catch ex As Exception
            LogData("*** Error in LogMessage: ", ex)
        End Try
    End Sub

    ' LogMessage will log OTO & OTG messages 
    ' SaveCustomMessageLog will log MToM & MToG messages
    Private Shared Sub SaveCustomMessageLog(userId As Long, m As client.Message, isSender As Boolean)
        Try
            Dim fromUserID As Integer = CInt(DirectCast(m, XElement).From.[User])
            Dim body As String = m.Body

            Dim fileAttached As String = String.Empty
            Dim mailType As String = String.Empty
            Dim mailSubject As String = String.Empty
            Dim pluginID As String = String.Empty
            Dim cid As Long
            Dim isUnread As Boolean = False
            Dim isFile As Boolean = False


            Dim messageId As String

            If DirectCast(m, Element).HasAttribute("ur") Then
                isUnread = DirectCast(m, Element).GetAttribute("ur").Equals("1")
            End If

            If DirectCast(m, Element).HasAttribute("fi") Then
                isFile = DirectCast(m, Element).GetAttribute("fi").Equals("1")
            End If

            If DirectCast(m, Element).HasAttribute("cid") Then
                cid = CLng(DirectCast(m, Element).GetAttribute("cid"))
            End If

            If DirectCast(m, Element).HasAttribute("messageid") Then
                messageId = DirectCast(m, Element).GetAttribute("messageid")
            Else
                messageId = DirectCast(m, Packet.protocol.Packet).Id
            End If
            If DirectCast(m, Element).HasAttribute("pluginid") Then
                pluginID = DirectCast(m, Element).GetAttribute("pluginid")
            End If

            If DirectCast(m, Element).HasAttribute("mail") Then ' Mail Option
                ' Mail Type
                If DirectCast(m, Element).GetAttribute("mail") IsNot Nothing AndAlso DirectCast(m, Element).GetAttribute("mail").Equals("A") Then
                    mailType = "A"
                Else
                    mailSubject = DirectCast(m, Element).GetAttribute("sub")
                    If [String].IsNullOrEmpty(mailSubject) Then
                        mailSubject = [String].Empty
                    End If
                End If

            End If

            ' log from user 
            SaveLog(cid.ToString(), userId.ToString(), fromUserID.ToString(), userId.ToString(), m.Body, messageId:=messageId, isFile:=False, _
            isUnread:=False, groupChatKey:="", isGroupChat:=False, isCustomMessage:=True, mailType:=mailType, _
            mailSubject:=mailSubject, attachedFiles:=fileAttached, pluginID:=pluginID, fromServerKey:=String.Empty, _
            isEdit:=False, isDelete:=False, isSecure:=False, autoClose:=String.Empty, isApiNotify:=False, apiColor:=String.Empty, _
            apiAlert:=False, fromName:=[String].Empty, isDelivered:=False, isGroupChatSubject:=False, mailToUsers:=[String].Empty, _
            mailCCUsers:=[String].Empty, isRightsideNotify:=False, isVoiceCall:=False, isPluginFile:=False, replyMessageID:=String.Empty, _
            isAcknowledgementMessage:=False, apiTitle:=[String].Empty, atNotificationUser:=[String].Empty, isAtNotification:=False, fileDescription:=String.Empty, _
            isHtml:=False, mailToNames:=[String].Empty, mailCCNames:=[String].Empty, remoteServerID:=String.Empty, _
            isReactedMessage:=False, tableName:=[String].Empty, isVotedMessage:=False)
        Catch ex As Exception
            LogData("*** Error in SaveCustomMessageLog: ", ex)
        End Try
    End Sub

    ' MToM Messages
    Private Shared Sub LogCustomMessage(m As client.Message)
        ' Logs a custom message to many users: one row per listed recipient, then one row for the
        ' sender whose ToId is the joined recipient list. Mail, file, plugin and auto-close data
        ' come from attributes, and the same message id is shared by every row.
        Try
            Dim fromUserID As Integer
            Dim tto As [String]
            Dim groupUsers As String()
            Dim uid As String
            Dim isUnread As Boolean
            Dim sb As New StringBuilder()
            Dim mailType As [String] = String.Empty
            Dim mailSubject As String = String.Empty
            Dim attachedFiles As String = String.Empty
            Dim pluginID As String = String.Empty
            Dim cid As Long
            Dim messageId As String
            Dim autoClose As String = String.Empty
            Dim isApiNotify As Boolean = False
            Dim apiColor As String = [String].Empty
            Dim apiAlert As Boolean = False
            Dim senderDisplayName As String = [String].Empty
            Dim mailToUsers As String = [String].Empty
            Dim mailCCUsers As String = [String].Empty
            Dim returedSid As String = [String].Empty
            Dim toName As String = [String].Empty
            Dim ccName As String = [String].Empty

            ' With no From, fromUserID stays 0, dname becomes the sender name on recipient rows,
            ' and the sender's own copy goes into file "0".
            If DirectCast(m, XElement).From IsNot Nothing Then
                fromUserID = CInt(DirectCast(m, XElement).From.[User])
            Else
                If DirectCast(m, Element).HasAttribute("dname") Then
                    senderDisplayName = DirectCast(m, Element).GetAttribute("dname")
                End If
            End If

            If DirectCast(m, Element).HasAttribute("cid") Then
                cid = CLng(DirectCast(m, Element).GetAttribute("cid"))
            End If

            ' A messageid attribute overrides the packet id, so rows keep the id the client chose
            ' rather than the transport id.
            If DirectCast(m, Element).HasAttribute("messageid") Then
                messageId = DirectCast(m, Element).GetAttribute("messageid")
            Else
                messageId = DirectCast(m, Packet.protocol.Packet).Id
            End If
            If DirectCast(m, Element).HasAttribute("pluginid") Then
                pluginID = DirectCast(m, Element).GetAttribute("pluginid")
            End If

            ' mail="A" records only the mail type. Any other mail value records subject, to and cc
            ' ids and names instead. rsid is read only when a mail attribute exists.
            If DirectCast(m, Element).HasAttribute("mail") Then ' Mail Option
                ' Mail Type
                If DirectCast(m, Element).GetAttribute("mail") IsNot Nothing AndAlso DirectCast(m, Element).GetAttribute("mail").Equals("A") Then
                    mailType = "A"
                Else
                    mailSubject = DirectCast(m, Element).GetAttribute("sub")
                    If [String].IsNullOrEmpty(mailSubject) Then
                        mailSubject = [String].Empty
                    End If
                    If DirectCast(m, Element).HasAttribute("tou") Then
                        mailToUsers = DirectCast(m, Element).GetAttribute("tou")
                    End If
                    If DirectCast(m, Element).HasAttribute("cc") Then
                        mailCCUsers = DirectCast(m, Element).GetAttribute("cc")
                    End If
                    If DirectCast(m, Element).HasAttribute("toname") Then
                        toName = DirectCast(m, Element).GetAttribute("toname")
                    End If
                    If DirectCast(m, Element).HasAttribute("ccname") Then
                        ccName = DirectCast(m, Element).GetAttribute("ccname")
                    End If
                End If
                If DirectCast(m, Element).HasAttribute("rsid") Then
                    returedSid = DirectCast(m, Element).GetAttribute("rsid")
                End If

            End If

            ' files and close are stored as given; SendLogMessage sends them back as the files and
            ' close attributes.
            If DirectCast(m, Element).HasAttribute("files") Then
                attachedFiles = DirectCast(m, Element).GetAttribute("files")
            End If

            If DirectCast(m, Element).HasAttribute("close") Then
                autoClose = DirectCast(m, Element).GetAttribute("close")
            End If

            ' cdest takes priority over dest and is removed from m after being read, so later
            ' handling of the same element sees only dest.
            If DirectCast(m, Element).HasAttribute("cdest") Then
                tto = DirectCast(m, Element).GetAttribute("cdest")
                DirectCast(m, Element).RemoveAttribute("cdest")
            Else
                tto = DirectCast(m, Element).GetAttribute("dest")
            End If

            ' Entries are separated by ";". When neither cdest nor dest exists, tto is Nothing and
            ' Split throws, so nothing is logged. The sender row written after the loop uses sb,
            ' with its trailing semicolon, as ToId.
            groupUsers = tto.Split(New Char() {";"c})

            For Each member As [String] In groupUsers
                ' Each entry is "uid" or "uid-flag". "12-0" logs user 12 as unread, "12-1" as
                ' read, and a bare "12" as unread. Every entry, empty ones included, is passed to
                ' SaveLog as the owner.
                Dim splitedUserID As [String]() = member.Split(New Char() {"-"c})
                uid = splitedUserID(0)
                If splitedUserID.Length > 1 Then
                    isUnread = splitedUserID(1).Equals("0")
                Else
                    isUnread = True
                End If

                ' appen each user to show send to user id
                sb.AppendFormat("{0};", uid)

                ' log from user
                SaveLog(cid.ToString(), uid, fromUserID.ToString(), uid, m.Body, messageId:=messageId, isGroupChat:=False, _
                isUnread:=isUnread, groupChatKey:="", isFile:=False, isCustomMessage:=True, mailType:=mailType, _
                mailSubject:=mailSubject, attachedFiles:=attachedFiles, pluginID:=pluginID, _
                isEdit:=False, isDelete:=False, isSecure:=False, autoClose:=autoClose, _
                isApiNotify:=False, apiColor:=String.Empty, apiAlert:=False, fromName:=senderDisplayName, isDelivered:=False, _
                isGroupChatSubject:=False, mailToUsers:=mailToUsers, mailCCUsers:=mailCCUsers, _
                isRightsideNotify:=False, isVoiceCall:=False, isPluginFile:=False, _
                replyMessageID:=[String].Empty, isAcknowledgementMessage:=False, _
                apiTitle:=[String].Empty, atNotificationUser:=[String].Empty, isAtNotification:=False, _
                fileDescription:=String.Empty, isHtml:=False, mailToNames:=toName, mailCCNames:=ccName, _
                remoteServerID:=returedSid, isReactedMessage:=False, tableName:=[String].Empty, isVotedMessage:=False)
            Next

            ' SaveLog from CUser
            SaveLog(cid.ToString(), fromUserID.ToString(), fromUserID.ToString(), sb.ToString(), m.Body, messageId:=messageId, isGroupChat:=False, _
            isUnread:=False, groupChatKey:="", isFile:=False, isCustomMessage:=True, mailType:=mailType, _
            mailSubject:=mailSubject, attachedFiles:=attachedFiles, pluginID:=pluginID, _
            isEdit:=False, isDelete:=False, isSecure:=False, autoClose:=String.Empty, isApiNotify:=False, apiColor:=String.Empty, _
            apiAlert:=False, fromName:=[String].Empty, isDelivered:=False, isGroupChatSubject:=False, mailToUsers:=mailToUsers, _
            mailCCUsers:=mailCCUsers, isRightsideNotify:=False, isVoiceCall:=False, isPluginFile:=False, replyMessageID:=[String].Empty, _
            isAcknowledgementMessage:=False, apiTitle:=[String].Empty, atNotificationUser:=[String].Empty, isAtNotification:=False, fileDescription:=String.Empty, _
            isHtml:=False, mailToNames:=toName, mailCCNames:=ccName, remoteServerID:=returedSid, _
            isReactedMessage:=False, tableName:=[String].Empty, isVotedMessage:=False)
        Catch ex As Exception
            LogData("*** Error in LogCustomMessage: ", ex)
        End Try
    End Sub

    ' MToG Messages
    Private Shared Sub LogChatRoomMessage(m As client.Message)
        Dim isAcknowledgement As Boolean = False
        Dim isHTML As Boolean = False
        Try

            If m.Body Is Nothing Then
                If DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])) IsNot Nothing Then
                    Dim evt As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])
                    If evt.Reacted = True OrElse evt.Voted = True Then
                    Else
                        Return
                    End If
                End If
            End If


            Dim cid As Integer

            cid = CInt(DirectCast(m, Element).GetAttribute("cid"))

            Dim cdest As String = DirectCast(m, XElement).[To].Bare


            Dim logDetails As New CsvLogDetails()

            '++++++new to receive ack from client++++++++++++++++++++++
            Dim returedMID As String = DirectCast(m, Packet.protocol.Packet).Id
            Dim replyMessageID As String = [String].Empty

            If DirectCast(m, Element).HasAttribute("ack") Then
                isAcknowledgement = DirectCast(m, Element).GetAttribute("ack").Equals("1")
            End If

            If DirectCast(m, Element).HasAttribute("ishtml") Then
                isHTML = DirectCast(m, Element).GetAttribute("ishtml").Equals("1")
            End If

            If DirectCast(m, Element).HasAttribute("rid") Then
                replyMessageID = DirectCast(m, Element).GetAttribute("rid")
            End If


            'Create and Add advanced extension
            If DirectCast(m, Element).SelectSingleElement("replace") IsNot Nothing Then
                returedMID = DirectCast(m, Element).SelectSingleElement("replace").GetAttribute("id")
                If [String].IsNullOrEmpty(m.Body) Then
                    logDetails.IsDelete = 1
                Else
                    logDetails.IsEdit = 1
                End If
                If DirectCast(m, Element).HasAttribute("file") Then
                    logDetails.IsFile = CBit(DirectCast(m, Element).GetAttribute("file").Equals("1"))
                End If

            End If
            '++++++new to receive ack from client++++++++++++++++++++++

            ' check for reacted message
            Dim msgBody As String = m.Body
            Dim isReactedMessage As Boolean = CheckReactedMessage(m, returedMID, msgBody)
            Dim isVotededMessage As Boolean = CheckVotedMessage(m, returedMID, msgBody)
            Dim fileDescription As String = [String].Empty
            If DirectCast(m, Element).HasAttribute("fdescription") Then
                fileDescription = DirectCast(m, Element).GetAttribute("fdescription")
            End If

            Dim tableName As [String] = [String].Empty
            'For voted or reacted message
            If isReactedMessage OrElse isVotededMessage Then
                If DirectCast(m, Element).HasAttribute("mtable") Then
                    tableName = DirectCast(m, Element).GetAttribute("mtable")
                End If
            End If

            ' log for other devices of CUser

            logDetails.CreatedTime = ToStandardDateString(Now.ToUniversalTime())
            logDetails.MessageID = returedMID
            logDetails.DisplayName = DirectCast(m, XElement).[To].Resource
            logDetails.Message = msgBody
            logDetails.ReplyMessageID = replyMessageID
            logDetails.IsAcknowledgementMessage = CBit(isAcknowledgement)
            If DirectCast(m, Element).HasAttribute("fi") Then
                logDetails.IsFile = CBit(DirectCast(m, Element).GetAttribute("fi").Equals("1"))
            End If

            If DirectCast(m, Element).HasAttribute("call") Then
                logDetails.IsVoiceCall = CBit(DirectCast(m, Element).GetAttribute("call").Equals("1"))
            End If
            If DirectCast(m, Element).HasAttribute("rsid") Then
                logDetails.RemoteServerID = DirectCast(m, Element).GetAttribute("rsid")
            End If
            logDetails.FileDescription = fileDescription
            logDetails.IsHTML = CBit(isHTML)
            logDetails.IsReactedMessage = CBit(isReactedMessage)
            logDetails.TableName = tableName
            logDetails.IsVotedMessage = CBit(isVotededMessage)
            CsvLog.AlwaysWriteLog(cdest, logDetails)
        Catch ex As Exception
            LogData("*** Error in SaveChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the x:Event child for a reaction. messageID is overwritten with the event id whenever
    ''' an event exists, even if it is not a reaction. content becomes the rm attribute only when it
    ''' is one. Returns False when there is no event or an error is caught.
    ''' </summary>
    Private Shared Function CheckReactedMessage(m As client.Message, ByRef messageID As String, ByRef content As String) As Boolean
        Try
            ' log for other devices of CUser
            If DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])) IsNot Nothing Then
                Dim evt As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])
                messageID = evt.Id
                If evt.Reacted = True Then
                    content = DirectCast(m, Element).GetAttribute("rm")
                    Return True
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same pattern for votes, with vm as the content. When called after CheckReactedMessage on the
    ''' same variables, an event flagged both ways ends up with the vm text as the body.
    ''' </summary>
    Private Shared Function CheckVotedMessage(m As client.Message, ByRef messageID As String, ByRef content As String) As Boolean
        Try
            ' log for other devices of CUser
            If DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])) IsNot Nothing Then
                Dim evt As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])
                messageID = evt.Id
                If evt.Voted = True Then
                    content = DirectCast(m, Element).GetAttribute("vm")
                    Return True
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ' MToG Xmpp
    Private Shared Sub LogGroupMessage(m As client.Message)
        ' Logs a group message into each member's file plus the sender's. A message with a delay
        ' child is logged instead as one offline copy for its addressee.
        Try
            ' A bodyless message is dropped only when it has an event that is neither a reaction
            ' nor a vote; bodyless messages without any event continue, which lets subject-only
            ' messages reach the subject handling below.
            If m.Body Is Nothing Then
                If DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])) IsNot Nothing Then
                    Dim evt As x.[Event] = DirectCast(DirectCast(m, Element).SelectSingleElement(GetType(x.[Event])), x.[Event])
                    If evt.Reacted = True OrElse evt.Voted = True Then
                    Else
                        Return
                    End If
                End If
            End If

            Dim uid As Long
            Dim groupUsers As String() = Nothing
            ' dest lists the members; when it is absent, groupUsers stays Nothing and the member
            ' loop below throws into the catch, so nothing is logged.
            Dim tto As String = DirectCast(m, Element).GetAttribute("dest")
            ' The bare To JID becomes the group key on every row; the delay branch replaces it
            ' with the bare From JID.
            Dim toServerKey As String = DirectCast(m, XElement).[To].Bare 'sender - web/server
            Dim isUnread As Boolean
            ' Unlike SaveMessageLog, any fi attribute, whatever its value, marks the rows as file
            ' rows unless a replace child overrides it.
            Dim isFile As Boolean = DirectCast(m, Element).HasAttribute("fi")
            ' The To resource is stored as fromName, which SendLogMessage uses with the group key
            ' to rebuild the sender's JID.
            Dim senderResource As [String] = DirectCast(m, XElement).[To].Resource
            Dim cid As Long
            Dim fromUserID As Long = 0
            If DirectCast(m, XElement).From IsNot Nothing Then
                ' A missing or non-numeric From user leaves fromUserID at 0, which suppresses the
                ' sender's own copy at the end.
                Long.TryParse(DirectCast(m, XElement).From.[User], fromUserID)
            End If

            If DirectCast(m, Element).HasAttribute("cid") Then
                cid = CLng(DirectCast(m, Element).GetAttribute("cid"))
            End If

            Dim ResourceDetails As String() = Nothing
            Dim messageId As String = DirectCast(m, Packet.protocol.Packet).Id
            ' nofrom also suppresses the sender's own copy, even when fromUserID is valid.
            Dim noFrom As Boolean = DirectCast(m, Element).HasAttribute("nofrom")

            Dim plugins As [String] = [String].Empty
            Dim isSubject As Boolean = False
            Dim rightSideNotify As Boolean = DirectCast(m, Element).HasAttribute("rightnotify")
            Dim replyMessageID As String = [String].Empty
            Dim isAcknowledgement As Boolean = False
            ' The atnotification value is copied only into member rows; the sender's row always
            ' gets an empty one.
            Dim atNotify As String = DirectCast(m, Element).GetAttribute("atnotification")
            Dim fileDescription As String = [String].Empty
            Dim isEdit As Boolean = False
            Dim isDelete As Boolean = False


            If tto IsNot Nothing Then
                groupUsers = tto.Split(New Char() {";"c})
            End If

            If DirectCast(m, Element).HasAttribute("rid") Then
                replyMessageID = DirectCast(m, Element).GetAttribute("rid")
            End If

            ' A subject change is logged as text: the subject replaces the body on m, and pluginid
            ' is read only in this case. Member rows are flagged isGroupChatSubject while the
            ' sender row is not.
            If m.Subject IsNot Nothing Then
                isSubject = True
                m.Body = m.Subject
                plugins = DirectCast(m, Element).GetAttribute("pluginid")
            End If

            If DirectCast(m, Element).HasAttribute("fdescription") Then
                fileDescription = DirectCast(m, Element).GetAttribute("fdescription")
            End If

            'Create and Add advanced extension
            If DirectCast(m, Element).SelectSingleElement("replace") IsNot Nothing Then
                ' The replace id becomes the message id, and an empty body marks a delete,
                ' otherwise an edit.
                messageId = DirectCast(m, Element).SelectSingleElement("replace").GetAttribute("id")
                If [String].IsNullOrEmpty(m.Body) Then
                    isDelete = True
                Else
                    isEdit = True
                End If
                If DirectCast(m, Element).HasAttribute("file") Then
                    isFile = DirectCast(m, Element).GetAttribute("file").Equals("1")
                End If
            End If

            ' Presence of call or pfi alone sets the voice call or plugin file flag.
            Dim isVoiceCall As Boolean = DirectCast(m, Element).HasAttribute("call")

            Dim isPluginFile As Boolean = DirectCast(m, Element).HasAttribute("pfi")

            If DirectCast(m, Element).HasAttribute("ack") Then
                isAcknowledgement = DirectCast(m, Element).GetAttribute("ack").Equals("1")
            End If

            Dim isHTML As Boolean = False
            If DirectCast(m, Element).HasAttribute("ishtml") Then
                isHTML = DirectCast(m, Element).GetAttribute("ishtml").Equals("1")
            End If


            Dim strReturnUsers As New StringBuilder()
            Dim retVal As [String] = [String].Empty
            If DirectCast(m, Element).HasAttribute("rsid") Then
                retVal = DirectCast(m, Element).GetAttribute("rsid")
            End If
            Dim msgBody As [String] = m.Body
            'v2.09 - For Reacted or voting message
            Dim isReactedMessage As Boolean = CheckReactedMessage(m, messageId, msgBody)
            Dim isVotededMessage As Boolean = CheckVotedMessage(m, messageId, msgBody) 'v3.15 - for voting Message
            Dim tableName As [String] = [String].Empty
            If isReactedMessage OrElse isVotededMessage Then
                If DirectCast(m, Element).HasAttribute("mtable") Then
                    tableName = DirectCast(m, Element).GetAttribute("mtable")
                End If
            End If

            ' A delayed message is stored once, for the To user only. From and to are "0", so
            ' SaveLog files it as an R row with UserID "0". The group key and sender name come
            ' from the From JID, and unread is always False.
            If DirectCast(m, Element).SelectSingleElement("delay") IsNot Nothing Then
                ' log Offline Group chat message
                Dim useridTo As Long = CLng(DirectCast(m, XElement).[To].[User])
                toServerKey = DirectCast(m, XElement).From.Bare
                senderResource = DirectCast(m, XElement).From.Resource

                SaveLog(cid.ToString(), useridTo.ToString(), "0", "0", msgBody, messageId:=messageId, isUnread:=False, _
                isFile:=isFile, groupChatKey:=toServerKey, isGroupChat:=True, isCustomMessage:=False, mailType:=[String].Empty, _
                mailSubject:=[String].Empty, attachedFiles:=[String].Empty, pluginID:=[String].Empty, fromServerKey:=[String].Empty, _
                isEdit:=isEdit, isDelete:=isDelete, isSecure:=False, autoClose:=[String].Empty, isApiNotify:=False, apiColor:=[String].Empty, _
                apiAlert:=False, fromName:=senderResource, isDelivered:=False, isGroupChatSubject:=False, mailToUsers:=[String].Empty, _
                mailCCUsers:=[String].Empty, isRightsideNotify:=False, isVoiceCall:=isVoiceCall, isPluginFile:=isPluginFile, replyMessageID:=[String].Empty, _
                isHtml:=isHTML, isAcknowledgementMessage:=False, apiTitle:=[String].Empty, atNotificationUser:=[String].Empty, _
                isAtNotification:=False, fileDescription:=[String].Empty, mailToNames:=[String].Empty, mailCCNames:=[String].Empty, remoteServerID:=retVal, _
                isReactedMessage:=isReactedMessage, tableName:=tableName, isVotedMessage:=isVotededMessage)
            Else

                ' Example: dest "12-0;15-1;abc" logs user 12 as unread and 15 as read. "abc" fails
                ' TryParse, so uid is 0 and no row is written, yet "0;" still goes into the list,
                ' giving "12;15;0".
                For Each member As [String] In groupUsers
                    isUnread = False
                    ResourceDetails = member.Split(New Char() {"-"c})
                    [Long].TryParse(ResourceDetails(0), uid)
                    strReturnUsers.AppendFormat("{0};", uid)
                    If ResourceDetails.Length > 1 Then
                        isUnread = ResourceDetails(1).Equals("0")
                    End If

                    ' log from user
                    If uid > 0 Then
                        ' Only members with a positive id get a row; each row is owned by the
                        ' member and records the sender, so SaveLog files it as an R row.
                        SaveLog(cid.ToString(), uid.ToString(), fromUserID.ToString(), uid.ToString(), msgBody, messageId:=messageId, isGroupChat:=True, _
                        isUnread:=isUnread, groupChatKey:=toServerKey, isFile:=isFile, pluginID:=plugins, _
                        isEdit:=isEdit, isDelete:=isDelete, isSecure:=False, autoClose:=[String].Empty, isApiNotify:=False, apiColor:=[String].Empty, _
                        apiAlert:=False, fromName:=senderResource, isDelivered:=False, isGroupChatSubject:=isSubject, mailToUsers:=[String].Empty, _
                        mailCCUsers:=[String].Empty, isRightsideNotify:=rightSideNotify, isVoiceCall:=isVoiceCall, isPluginFile:=isPluginFile, replyMessageID:=replyMessageID, _
                        isAcknowledgementMessage:=isAcknowledgement, apiTitle:=[String].Empty, atNotificationUser:=atNotify, isAtNotification:=False, _
                        fileDescription:=fileDescription, isHtml:=isHTML, mailToNames:=[String].Empty, mailCCNames:=[String].Empty, _
                        remoteServerID:=retVal, isReactedMessage:=isReactedMessage, tableName:=tableName, isVotedMessage:=isVotededMessage)
                    End If
                Next
                ' The trailing ";" is trimmed here, whereas LogCustomMessage keeps it in the
                ' sender's ToId.
                If strReturnUsers.Length > 0 Then
                    strReturnUsers.Remove(strReturnUsers.Length - 1, 1)
                End If
                ' The sender's copy lists every member id, including zeros from unparsable
                ' entries, and is skipped when nofrom is present or the sender id is not positive.
                If fromUserID > 0 AndAlso Not noFrom Then
                    SaveLog(cid.ToString(), fromUserID.ToString(), fromUserID.ToString(), strReturnUsers.ToString(), msgBody, messageId:=messageId, isGroupChat:=True, _
                    isUnread:=False, groupChatKey:=toServerKey, isFile:=isFile, _
                    isEdit:=isEdit, isDelete:=isDelete, isSecure:=False, autoClose:=[String].Empty, isApiNotify:=False, apiColor:=[String].Empty, _
                    apiAlert:=False, fromName:=senderResource, isDelivered:=False, isGroupChatSubject:=False, mailToUsers:=[String].Empty, _
                    mailCCUsers:=[String].Empty, isRightsideNotify:=rightSideNotify, isVoiceCall:=isVoiceCall, isPluginFile:=isPluginFile, replyMessageID:=replyMessageID, _
                    isAcknowledgementMessage:=isAcknowledgement, apiTitle:=[String].Empty, atNotificationUser:=[String].Empty, isAtNotification:=False, _
                    fileDescription:=fileDescription, isHtml:=isHTML, mailToNames:=[String].Empty, mailCCNames:=[String].Empty, _
                    remoteServerID:=retVal, isReactedMessage:=isReactedMessage, tableName:=tableName, isVotedMessage:=isVotededMessage)
                End If
            End If


        Catch ex As Exception
            LogData("*** Error in LogGroupMessage: ", ex)
        End Try
    End Sub

    ' Offline Message
    Private Shared Sub LogOfflineMessage(m As client.Message)
    End Sub

#End Region
    ''' <summary>
    ''' Response of checking unread message on chatroom when user is offline
    ''' </summary>
    ''' <param name="CUser"></param>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Private Shared Sub CheckUnreadMessageExists(CUser As User, m As client.Message)
        ' Looks up the recipient's log for rows concerning the sender and sends the same element
        ' back to CUser. available="1" is added only when the lookup returns rows; otherwise the
        ' reply carries no available attribute.
        Try
            Dim cid As Long = CLng(DirectCast(m, Element).GetAttribute("cid"))
            Dim to_user_id As Long = CLng(DirectCast(m, XElement).[To].[User])
            Dim from_user_id As Long = CLng(DirectCast(m, XElement).From.[User])

            ' Non-numeric cid, To or From values throw before the lookup, and the catch logs the
            ' element without sending any reply.
            Dim logs As List(Of CsvLogDetails) = CsvLog.ReadAllLogs(CStr(to_user_id), from_user_id, 1, False)
            ' The element is reused as the reply, with Swap applied before it is returned to
            ' CUser.
            DirectCast(m, XElement).Swap()
            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                DirectCast(m, Element).SetAttribute("available", "1")
            End If
            CUser.Send(DirectCast(m, Element))
        Catch ex As Exception
            LogData("*** Error in LogOfflineMessage (" & DirectCast(m, Node).ToString() & ") :", ex)
        End Try
    End Sub

#Region "OLD AND UNUSED"

    ''' <summary>
    ''' Message Reslivery Reports for senders
    ''' </summary>
    ''' <param name="fJID">From User JID</param>
    ''' <param name="tJID">To User JID</param>
    ''' <param name="messageID">Report for Message ID</param>
    ''' <remarks></remarks>
    Private Shared Sub SendMessageReliveryReport(fJID As Packet.Jid, tJID As Packet.Jid, messageID As [String])
        Try
            Dim delivered As New client.Message()
            DirectCast(delivered, XElement).From = fJID
            DirectCast(delivered, XElement).[To] = tJID
            delivered.XEvent = New x.[Event]()
            delivered.XEvent.Delivered = True
            delivered.XEvent.Id = messageID
            DirectCast(delivered, Element).SetAttribute("ut", CStr(Now.ToUniversalTime()))
            PeerActions.SendToUser(DirectCast(delivered, Packet.protocol.Packet))
        Catch ex As Exception
            LogData("*** Error in SendMessageReliveryReport", ex)
        End Try
    End Sub
#End Region

#Region "Send Log"

    ''' <summary>
    ''' Replays the requesting user's stored rows. Each row is rebuilt as a client.Message whose
    ''' type, direction, cmd and flags follow the stored columns, and is sent to CUser. Rows that
    ''' were unread are then written back as read. A final custom message with cmd 61 reports how
    ''' many rows were read.
    ''' </summary>
    Private Shared Sub SendLogMessage(CUser As User, logMessage As client.Message)
        Try
            ' Without a From JID nothing is sent, not even the cmd 61 summary.
            If DirectCast(logMessage, XElement).From Is Nothing Then
                Return
            End If
            ' Group requests carry a user part starting with "T". For example "T25@host/r" becomes
            ' "25@host/r", so rows are read from file 25 while replies keep the original JID.
            Dim isGroup As Boolean = DirectCast(logMessage, XElement).From.[User].StartsWith("T")
            Dim messageDay As Int16
            Dim totalMessage As Int16
            Dim logCount As Int16

            Dim sessionID As [String] = String.Empty
            Dim messageID As [String] = String.Empty
            Dim dlrCheck As Boolean
            Dim isApiNotify As Boolean

            Dim csvLData As List(Of CsvLogDetails)

            Dim fromUser As Jid = DirectCast(logMessage, XElement).From
            ' Fix group id issue for log conversation
            If isGroup Then
                fromUser = CreateJID(DirectCast(logMessage, XElement).From.ToString().Substring(1))
            End If
            Dim fromUserID As Integer = CInt(fromUser.[User])
            Dim t_user As Jid = DirectCast(logMessage, XElement).From
            Dim cFrom As [String] = DirectCast(logMessage, XElement).From.Bare
            Dim toUserID As Long
            If DirectCast(logMessage, XElement).[To] IsNot Nothing Then
                [Long].TryParse(DirectCast(logMessage, XElement).[To].[User], toUserID)
            End If

            Dim timeStampedDate As DateTime = Now.ToUniversalTime()
            ' One-to-one requests pass True as the fourth ReadAllLogs argument and group requests
            ' pass False; an mcnt attribute below forces False as well.
            Dim isLastMsg As Boolean = Not isGroup
            Dim orderBy As [String] = String.Empty
            Dim tid As Integer
            Dim fday As String
            Dim logConGroupKey As DateTime

            ' sid, when present, is echoed on every replayed message and on the summary so the
            ' client can match them to its request.
            If DirectCast(logMessage, Element).HasAttribute("sid") Then
                sessionID = DirectCast(logMessage, Element).GetAttribute("sid")
            End If
            If DirectCast(logMessage, Element).HasAttribute("cid") Then
                tid = CInt(DirectCast(logMessage, Element).GetAttribute("cid"))
            End If

            If DirectCast(logMessage, Element).HasAttribute("mid") Then
                messageID = DirectCast(logMessage, Element).GetAttribute("mid")
            End If
            ' mid defaults to empty, so the split below always yields at least one element and the
            ' read loop always runs.
            If [String].IsNullOrEmpty(messageID) Then
                messageID = [String].Empty
            End If

            ' mday and tmsg only matter through the multiDayChat test below; non-numeric values
            ' leave them at 0.
            If DirectCast(logMessage, Element).HasAttribute("mday") Then
                fday = DirectCast(logMessage, Element).GetAttribute("mday")
                Integer.TryParse(fday, messageDay)
            End If

            If DirectCast(logMessage, Element).HasAttribute("tmsg") Then
                Dim th As [String] = DirectCast(logMessage, Element).GetAttribute("tmsg")
                Integer.TryParse(th, totalMessage)
            End If

            ' With mcnt present, rows are read and counted, but the loop exits before any is sent,
            ' so only the summary with tcnt goes out.
            If DirectCast(logMessage, Element).HasAttribute("mcnt") Then
                isLastMsg = False
                dlrCheck = True
            End If

            If DirectCast(logMessage, Element).HasAttribute("dt") AndAlso Not [String].IsNullOrEmpty(DirectCast(logMessage, Element).GetAttribute("dt")) Then
                UTCFormatDate(DirectCast(logMessage, Element).GetAttribute("dt"))
            End If

            If DirectCast(logMessage, Element).HasAttribute("orderby") Then
                orderBy = DirectCast(logMessage, Element).GetAttribute("orderby")
            End If

            ' Split of "" yields one empty element, so a request without mid still triggers
            ' exactly one read.
            Dim arrMessageIDs As [String]() = messageID.Split(New Char() {";"c})
            Dim multiDayChat As Boolean = False
            ' multiDayChat is set by a positive mday or tmsg, or by a numeric To user above 0. It
            ' makes read plain rows and file rows carry cmd 62 instead of 11.
            If messageDay > 0 OrElse totalMessage > 0 OrElse toUserID > 0 Then
                multiDayChat = True
            End If

            csvLData = Nothing
            For Each msgId As [String] In arrMessageIDs
                ' The read does not depend on msgId and always targets the requester's file.
                Dim cvData As List(Of CsvLogDetails) = CsvLog.ReadAllLogs(CStr(fromUserID), 0, 0, isLastMsg)
                If cvData IsNot Nothing AndAlso cvData.Count > 0 Then
                    If csvLData Is Nothing Then
                        csvLData = cvData
                    Else
                        csvLData.AddRange(cvData)
                    End If

                End If

                If csvLData IsNot Nothing AndAlso csvLData.Count > 0 Then
                    ' logCount is the number of rows read before any is sent; CShort throws above
                    ' 32767, and the outer catch then skips the summary.
                    logCount = CShort(csvLData.Count)
                    ' Only the exact lowercase "desc" reverses the list in place; anything else
                    ' keeps the order ReadAllLogs returned.
                    If orderBy = "desc" Then
                        csvLData.Reverse()
                    End If

                    If multiDayChat OrElse dlrCheck Then
                        If dlrCheck Then
                            Exit For
                        End If
                    End If

                    ' Each row has its own try, so a bad row is logged and skipped without
                    ' stopping the replay of the rest.
                    For Each logEntry As CsvLogDetails In csvLData
                        Try
                            Dim isClientUnread As Boolean = CBoolean(logEntry.IsUnread)
                            Dim isDelivered As Boolean = CBoolean(logEntry.IsDelivered)

                            Dim logMessages As New client.Message()
                            logMessages.Type = client.MessageType.normal
                            DirectCast(logMessages, Packet.protocol.Packet).Id = logEntry.MessageID

                            logMessages.Body = logEntry.Message

                            If Not isApiNotify Then
                                ' S rows go out as requester to peer, with the peer JID built from
                                ' the row's UserID and FromServerKey. R rows go out as peer to
                                ' requester, except when UserID is 0 and a display name exists:
                                ' then only a dname attribute names the sender.
                                If logEntry.Type.Equals("S") Then
                                    ' Set From-To User 
                                    DirectCast(logMessages, XElement).From = fromUser
                                    DirectCast(logMessages, XElement).[To] = CreateJID(logEntry.UserID, logEntry.FromServerKey, "")
                                Else
                                    If Val(logEntry.UserID) = 0 AndAlso Not [String].IsNullOrEmpty(logEntry.DisplayName) Then
                                        ' User from different group
                                        DirectCast(logMessages, Element).SetAttribute("dname", logEntry.DisplayName)
                                    Else
                                        ' Set From-To User 
                                        DirectCast(logMessages, XElement).From = CreateJID(logEntry.UserID, logEntry.FromServerKey, "")
                                    End If
                                    DirectCast(logMessages, XElement).[To] = fromUser
                                End If
                            End If

                            If Not [String].IsNullOrEmpty(sessionID) Then
                                DirectCast(logMessages, Element).SetAttribute("sid", sessionID)
                            End If

                            ' Custom rows become custom messages with cmd 8, plus cmd2 11 when
                            ' already read. mail="A" is restored alone; otherwise subject and the
                            ' non-empty to and cc lists are restored.
                            If CBoolean(logEntry.IsCustomMessage) Then ' Check Custom Message
                                logMessages.Type = client.MessageType.custom
                                If logEntry.MailType.Equals("A") Then ' Check Mail Type
                                    DirectCast(logMessages, Element).SetAttribute("mail", "A")
                                Else
                                    DirectCast(logMessages, Element).SetAttribute("mail", "")
                                    DirectCast(logMessages, Element).SetAttribute("sub", logEntry.MailSubject)
                                    If Not [String].IsNullOrEmpty(logEntry.MailToUsers) Then
                                        DirectCast(logMessages, Element).SetAttribute("tou", logEntry.MailToUsers)
                                    End If
                                    If Not [String].IsNullOrEmpty(logEntry.MailCCUsers) Then
                                        DirectCast(logMessages, Element).SetAttribute("cc", logEntry.MailCCUsers)
                                    End If
                                End If
                                If Not [String].IsNullOrEmpty(logEntry.FilesAttached) Then ' Check Attach Files
                                    DirectCast(logMessages, Element).SetAttribute("files", logEntry.FilesAttached)
                                End If
                                If Not [String].IsNullOrEmpty(logEntry.AutoClose) Then ' Check Auto Close
                                    DirectCast(logMessages, Element).SetAttribute("close", logEntry.AutoClose)
                                End If
                                DirectCast(logMessages, Element).SetAttribute("messageid", logEntry.MessageID)
                                DirectCast(logMessages, Element).SetAttribute("pluginid", logEntry.PluginID)
                                DirectCast(logMessages, Element).SetAttribute("cmd", 8)
                                If Not isClientUnread Then
                                    DirectCast(logMessages, Element).SetAttribute("cmd2", 11)
                                End If
                            ElseIf CBoolean(logEntry.IsGroupChat) Then ' Chekc Group Message
                                ' Group rows rebuild the sender JID from the group key and display
                                ' name. Unread rows carry offmsg="1" and read rows cmd 11.
                                logMessages.Type = client.MessageType.groupchat

                                If Not [String].IsNullOrEmpty(logEntry.DisplayName) Then
                                    DirectCast(logMessages, XElement).From = CreateJID(logEntry.GroupChatKey, logEntry.DisplayName)
                                End If
                                If isClientUnread Then
                                    DirectCast(logMessages, Element).SetAttribute("offmsg", "1")
                                Else
                                    DirectCast(logMessages, Element).SetAttribute("cmd", 11)
                                End If
                                DirectCast(logMessages, Element).SetAttribute("gckey", logEntry.GroupChatKey)
                                ' Right-side notices take precedence; otherwise a subject row is
                                ' sent back as Subject with no body, the reverse of the body
                                ' substitution in LogGroupMessage.
                                If CBoolean(logEntry.IsRightsideNotify) Then
                                    DirectCast(logMessages, Element).SetAttribute("rightnotify", "1")
                                ElseIf CBoolean(logEntry.IsGroupChatSubject) Then
                                    logMessages.Subject = logEntry.Message
                                    logMessages.Body = Nothing
                                    If Not [String].IsNullOrEmpty(logEntry.PluginID) Then
                                        DirectCast(logMessages, Element).SetAttribute("pluginid", logEntry.PluginID)
                                    End If
                                End If
                                If CBoolean(logEntry.IsFile) Then
                                    DirectCast(logMessages, Element).SetAttribute("fi", 1)
                                End If
                                If CBoolean(logEntry.IsPluginFile) Then
                                    DirectCast(logMessages, Element).SetAttribute("pfi", 1)
                                End If


                            ElseIf CBoolean(logEntry.IsFile) Then ' Check File Message
                                ' Example: a read one-to-one text row replayed for a request with
                                ' mday="3" gets cmd 62; the same row with no mday, no tmsg and no
                                ' numeric To gets cmd 11. File rows get the cmd even when unread,
                                ' plus fi=1.
                                If multiDayChat Then
                                    DirectCast(logMessages, Element).SetAttribute("cmd", 62)
                                Else
                                    DirectCast(logMessages, Element).SetAttribute("cmd", 11)
                                End If
                                DirectCast(logMessages, Element).SetAttribute("fi", 1)
                            Else
                                ' Unread plain rows are sent without any cmd attribute.
                                If Not isClientUnread Then
                                    If multiDayChat Then
                                        DirectCast(logMessages, Element).SetAttribute("cmd", 62)
                                    Else
                                        DirectCast(logMessages, Element).SetAttribute("cmd", 11)
                                    End If
                                End If
                            End If

                            If CBoolean(logEntry.IsVoiceCall) Then
                                DirectCast(logMessages, Element).SetAttribute("call", "1")
                            End If
                            If CBoolean(logEntry.IsHTML) Then
                                DirectCast(logMessages, Element).SetAttribute("ishtml", "1")
                            End If

                            ' Add_Extension
                            If CBoolean(logEntry.IsEdit) OrElse CBoolean(logEntry.IsDelete) Then
                                ' Edited and deleted rows are sent as replacements of the stored
                                ' id, and the packet id is removed so only the replace id
                                ' identifies the message.
                                logMessages.XReplace = New advanced.MessageReplace()
                                logMessages.XReplace.Id = logEntry.MessageID
                                DirectCast(logMessages, Element).RemoveAttribute("id")
                            ElseIf isDelivered Then
                                ' Delivered rows drop every child, body included, and go out as
                                ' displayed receipts for the stored id; an edit or delete flag
                                ' takes precedence over this.
                                DirectCast(logMessages, Node).RemoveAllChildNodes()
                                logMessages.XEvent = New x.[Event]()
                                logMessages.XEvent.Displayed = True
                                logMessages.XEvent.Id = logEntry.MessageID
                            End If
                            ' Every replayed message carries the request's bare From JID in f,
                            ' with the "T" prefix kept for group requests.
                            DirectCast(logMessages, Element).SetAttribute("f", cFrom)

                            ConvertDateTimeStringAndAssign(logEntry.CreatedTime, logConGroupKey)

                            ' dt is added only when the converted time has a year above 1, which
                            ' excludes DateTime's default value.
                            If logConGroupKey.Year > 1 Then
                                DirectCast(logMessages, Element).SetAttribute("dt", UTCFormatDate(logConGroupKey.ToLocalTime().ToUniversalTime()))
                            End If

                            CUser.Send(DirectCast(logMessages, Element))

                            ' After sending, unread rows are written back with IsUnread emptied,
                            ' so a later replay treats them as read. Secure and delivered rows
                            ' keep their flag.
                            If isClientUnread Then
                                If Not CBoolean(logEntry.IsSecure) Then
                                    If Not isDelivered Then
                                        logEntry.IsUnread = String.Empty
                                        CsvLog.WriteLog(CStr(fromUserID), logEntry)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            LogData("SendLogMessage-Loop: ", ex)
                        End Try
                    Next
                End If
                ' This Exit For ends the outer loop after its first pass, so the requester's file
                ' is read once whatever the number of ids in mid.
                Exit For
            Next

            ' The summary reuses the request id so the client can pair it with its request, and is
            ' sent even when no rows were found, with tcnt 0.
            Dim sc As New client.Message()
            DirectCast(sc, Packet.protocol.Packet).Id = DirectCast(logMessage, Packet.protocol.Packet).Id
            sc.Type = client.MessageType.custom
            ' It is addressed to the original From JID, "T" prefix included for group requests,
            ' and sent from the request's To when one exists.
            DirectCast(sc, XElement).[To] = t_user
            If DirectCast(logMessage, XElement).[To] IsNot Nothing Then
                DirectCast(sc, XElement).From = DirectCast(logMessage, XElement).[To]
            End If
            DirectCast(sc, Element).SetAttribute("cmd", 61)
            DirectCast(sc, Element).SetAttribute("tcnt", CInt(logCount))
            If DirectCast(logMessage, Element).HasAttribute("alog") Then
                DirectCast(sc, Element).SetAttribute("alog", DirectCast(logMessage, Element).GetAttribute("alog"))
            End If
            If Not [String].IsNullOrEmpty(sessionID) Then
                DirectCast(sc, Element).SetAttribute("sid", sessionID)
            End If
            CUser.Send(DirectCast(sc, Element))
        Catch ex As Exception
            LogData("SendLogMessage: ", ex)
        End Try
    End Sub

#End Region


#Region "OLD and UNUSED"
    ''' <summary>
    ''' Uses a thread-local random number below 100 as the argument to the other overload.
    ''' </summary>
    Public Shared Function GetUniqueAlphaNumericID() As [String]
        Return GetUniqueAlphaNumericID(CLng(RandomProvider.GetThreadRandom().[Next](100)))
    End Function

    ''' <summary>
    ''' Builds a 20-character id: six characters drawn from the 36 upper-case letters and digits,
    ''' followed by the 14-digit local time in yyyyMMddHHmmss form, e.g. "K3ZQ0A" plus that
    ''' timestamp.
    ''' </summary>
    Public Shared Function GetUniqueAlphaNumericID(randomNumber As Long) As [String]
        Dim validLetters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim maxLength As Int16 = CShort(validLetters.Length)
        Dim uniqueId As Random = RandomProvider.GetThreadRandom()
        Dim stringBuilder As New StringBuilder()

        ' Create Unique ID 
        For cnt As Integer = 1 To 6
            ' Next(0, 36) excludes its upper bound, so the index is 0 to 35 and Substring always
            ' stays inside validLetters.
            Dim tmpIndex As Integer = uniqueId.[Next](0, maxLength)
            stringBuilder.Append(validLetters.Substring(tmpIndex, 1))
        Next

        ' Current Date Time
        stringBuilder.Append(Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture))

        ' The timestamp is formatted with the invariant culture, so the digits and calendar do not
        ' depend on the server's culture; two ids made in the same second can differ only in the
        ' random prefix.
        Return stringBuilder.ToString()
    End Function
#End Region
End Class
