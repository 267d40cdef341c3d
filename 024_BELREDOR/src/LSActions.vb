Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.ValvaTec.Constants
Imports OM.Packet
Imports OM.Packet.Jid
Imports OM.Packet.protocol
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.serverstats
Imports OM.Packet.protocol.x
Imports BELREDOR.CALTANIA
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser

''' <summary>
''' LSActions holds only shared members. ProcessAnonymousData runs the login handshake of
''' application servers. The two ProcessData overloads route stanzas from logged-in servers either
''' to the CSV log writers (SaveLog and the CsvLog calls) or to the history readers (SendLogMessage,
''' SendReadLogMessage, SendActivityLogMessage, SendStarredMessage), which answer with rebuilt
''' stanzas. Most handlers catch their own exceptions and record them through AppendFile or
''' AppendLog, so a bad stanza ends only its own handling.
''' </summary>
Public Class LSActions


    Private Shared ReadOnly _lock As New Object

    ''' <summary>
    ''' Handles raw bytes from a connection that has not logged in yet. The bytes become text, the
    ''' first character's code picks the handshake, and the rest is passed on as the server key. For
    ''' example, a first character of code 30 followed by a key calls ApplicationServerLogin with
    ''' just that key. Any other code is ignored. An empty input makes Convert.ToChar throw; the
    ''' catch logs that together with the decoded text.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(uConnection As XmppConnection, b() As Byte)

        ' The text is decoded once here so it can also appear in the error line below.
        Dim data As String = BytesToString(b)

        Try
            ' Left$ takes at most one character and Convert.ToChar needs exactly one.
            ' Convert.ToInt32 of a Char gives its code, which is then stored in a Short.
            Dim flag As Short = Convert.ToInt32(Convert.ToChar(Left$(data, 1)))
            ' The code character is dropped so only the key reaches the login routines.
            data = data.Substring(1)

            Select Case flag
                ' A fresh LApplicationServer is made for each attempt. ApplicationServerLogin
                ' decides whether it replaces a server already registered under the same key.
                Case 30 : ApplicationServerLogin(uConnection, data, New LApplicationServer)
                ' This path uses no socket: DirectApplicationServerLogin registers the server and
                ' answers through gLSCon instead of through a connection.
                Case 49 : DirectApplicationServerLogin(data, New DirectLApplicationServer)
            End Select

        Catch ex As Exception
            AppendFile($"*** Error in LS ProcessAnonymousData ({data}): {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for stanzas from a logged-in application server. Only client.Message elements
    ''' are handled and other elements are ignored. The message type picks the log writer. Custom
    ''' and plugin messages are first unpacked into routing values and then passed to the second
    ''' overload.
    ''' </summary>
    Public Shared Sub ProcessData(user As BELREDOR.OMUser.User, e As Element)

        Try
            If TypeOf e Is client.Message Then

                ' The TypeOf test above guarantees this implicit narrowing from Element to Message
                ' succeeds.
                Dim m As client.Message = e

                Select Case m.Type
                    Case MessageType.Signal : LogMessage(user, m)
                    Case MessageType.SecureMessage : LogSecureMessage(m)
                    ' Group messages with a chatroom attribute go to the room log keyed by the
                    ' room JID. All other group messages go through the per-member fan-out in
                    ' LogGroupMessage.
                    Case MessageType.GroupMessage
                        If m.HasAttribute("chatroom") Then
                            LogChatRoomMessage(user, m)
                        Else
                            LogGroupMessage(user, m)
                        End If
                    Case MessageType.MessageStar : ThreadLogStarredMessage(m)
                    ' Routing values come from the mt, dest and cmd attributes. A missing
                    ' attribute leaves the default: flag and command stay at the zero value of
                    ' their enums, and dest and msg stay empty.
                    Case MessageType.CustomMessage, MessageType.Plugin

                        Dim toflag As Commands.MESSAGE_TYPE
                        Dim dest As String = String.Empty
                        Dim cmd As Commands.CAD
                        Dim msg As String = String.Empty


                        ' The attribute text is converted implicitly to the enum. Text that is not
                        ' a number throws, and the whole message is then dropped by the catch
                        ' below.
                        If m.HasAttribute("mt") Then toflag = m.GetAttribute("mt")
                        If m.HasAttribute("dest") Then dest = m.GetAttribute("dest")
                        If m.HasAttribute("cmd") Then cmd = Convert.ToInt32(m.GetAttribute("cmd"))
                        ' In the second overload this body is used only in the error text; the
                        ' handlers read what they need from the stanza again.
                        If Not m.Body Is Nothing Then msg = m.Body

                        ProcessData(user, toflag, dest, cmd, msg, m)

                    ' Undefined-typed messages are queued as offline messages, by the same handler
                    ' the MT_OFFLINE flag uses.
                    Case MessageType.Undefined : LogOfflineMessage(m)
                End Select
            End If
        Catch ex As Exception
            AppendFile($"*** Error in Log ProcessData: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Second dispatch step for custom and plugin messages, keyed by the mt flag. MT_TEAM is a
    ''' history request: starred history when mtype is star, chat history otherwise. MT_UPDATECLIENT
    ''' carries a command for OtherProcess, and MT_OFFLINE queues the stanza. Any other flag logs
    ''' the message as a custom message, but only when it has a body.
    ''' </summary>
    Public Shared Sub ProcessData(user As BELREDOR.OMUser.User, flag As Commands.MESSAGE_TYPE, dest As String, cmd As Commands.CAD, data As String, m As client.Message)
        Try

            Select Case flag

                Case Commands.MESSAGE_TYPE.MT_TEAM
                    ' AndAlso keeps the mtype value from being read when the attribute is absent.
                    If (m.HasAttribute("mtype") AndAlso m.GetAttribute("mtype") = "star") Then
                        SendStarredMessage(user, m)
                    Else
                        SendLogMessage(user, m)
                    End If

                Case Commands.MESSAGE_TYPE.MT_UPDATECLIENT
                    ' The cmd and dest values parsed in the first overload are passed on.
                    ' OtherProcess reads any further values from the stanza itself.
                    OtherProcess(user, cmd, dest, m)


                Case Commands.MESSAGE_TYPE.MT_OFFLINE
                    LogOfflineMessage(m)

                Case Else
                    ' A bodyless message under an unknown flag is dropped without any log entry.
                    If Not m.Body Is Nothing Then
                        LogCustomMessage(m)
                    End If
            End Select

        Catch ex As Exception
            AppendFile($"*** Error in LS Process Data ({user.Key}_{flag}_{data}): {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Runs one server command named by cmd. Commands not listed here are ignored without a log
    ''' line. The connection owner is passed on to the handlers that reply on it.
    ''' </summary>
    Private Shared Sub OtherProcess(CUser As BELREDOR.OMUser.User, cmd As CAD, dest As String, m As client.Message)
        Try
            Select Case cmd
                Case CAD.CMD_NOOP
                    ' The no-op command only writes a console line stamped with the local time.
                    Console.WriteLine($"LS NOOperation - {Now}")
                Case CAD.CMD_FINDUSER
                    ' Replays the queued offline messages of the user named in dest, then echoes
                    ' the request itself back on the same connection.
                    SendOfflineMessage(CUser, UserID(dest), m)
                Case CAD.CMD_DELETECHATROOMLOG
                    ' The room id comes from the cid attribute and the group chat key from dest;
                    ' both are passed to CsvLog.DeleteChatRoomLog.
                    Dim croomID As Long = m.GetAttribute("cid")
                    Dim gck = dest
                    CsvLog.DeleteChatRoomLog(croomID, gck)

                Case CAD.CMD_GETLOGPATH
                    ' The body carries the company log path text, which CompanyLogCollection
                    ' parses.
                    CompanyLogCollection.ProcessCompanyLogPath(m.Body)
                Case CAD.CMD_CHECKUNREADIMS
                    CheckUnreadMessageExists(CUser, m)

                Case CAD.CMD_READLOGMESSAGE
                    SendReadLogMessage(CUser, m)

                Case CAD.CMD_ACTIVITYLOGMESSAGE
                    SendActivityLogMessage(CUser, m)

                Case CAD.CMD_SAVENOTES
                    ThreadSaveNotes(m)

                ' These four commands share one writer. SaveActivityMessage picks a different
                ' activity code for each of them and writes nothing for any other command.
                Case CAD.CMD_UPDATE_USER_CATEGORY, CAD.CMD_UPDATE_ACTION_HISTORY, CAD.CMD_VOTED_GROUP_TEAM,
                     CAD.CMD_UPDATECOMPANY : SaveActivityMessage(m)
            End Select


        Catch ex As Exception
            AppendFile($"*** Error in LS OtherProcess ({CUser.User_Id}_{cmd}): {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Turns an anonymous socket into a registered application server, in this order: mark the
    ''' connection authenticated, take it out of AnonymousConnections, attach it and start its push
    ''' stream, record the key and remote address, replace any server already under the same key,
    ''' register, then send the ready character. Returns True only when every step ran. On an
    ''' exception it returns False, but earlier steps are not undone, so the connection may already
    ''' be authenticated and out of the anonymous list.
    ''' </summary>
    Private Shared Function ApplicationServerLogin(uConnection As XmppConnection, data As String, applicationServer As LApplicationServer) As Boolean
        Dim result As Boolean = False
        Dim ip As String = String.Empty
        Dim port As String
        Try
            uConnection.Authenticated = True

            ' The connection leaves the anonymous set before it is attached, so it is not held in
            ' both places.
            AnonymousConnections.Remove(uConnection.AnonymousConnectionId)

            ' The server owns the connection before its push stream starts.
            applicationServer.setConnection(uConnection)
            uConnection.StartPushStream()

            ' The whole remaining payload becomes the key, without further parsing.
            applicationServer.Key = data

            ' Address and port are kept as text on the server object. The duplicate-key log line
            ' below reads them back from the older entry.
            ip = uConnection.RemoteEndPoint.Address.ToString()
            port = uConnection.RemoteEndPoint.Port.ToString()

            applicationServer.ServerIP = ip
            applicationServer.ServerPort = port

            Console.WriteLine($"LSLogin New AS {ip}:{port}=>{applicationServer.Key}")

            ' One server per key: an older server with the same key has its connection closed and
            ' is removed before the new one is added, so LASCollection.Add never meets an existing
            ' key.
            If LASCollection.CheckApplicationServerExists(data) Then

                Dim a As LApplicationServer = CType(LASCollection.GetApplicationServer(data), LApplicationServer)

                AppendFile($"LSSame Linkserver: {a.ServerIP}:{a.ServerPort}=>{data}")

                LASCollection.GetApplicationServer(data).CloseConnection()
                LASCollection.Remove(data)

            End If

            ' Registration comes before the ready reply, so by the time the peer receives it the
            ' key already resolves in LASCollection.
            LASCollection.Add(data, applicationServer)
            ' send back that we are ready
            applicationServer.Send(Convert.ToChar(31))

            result = True
        Catch ex As Exception
            AppendFile("*** Error in LSApplicationServerLogin: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Registers an application server that runs without a socket. IP and port come from local
    ''' settings (gLOCALIPADDRESS and LSConfigure.ListenApplicationServerPort) instead of a remote
    ''' end point. The same replace-by-key rule as ApplicationServerLogin applies. The ready
    ''' character is not sent on a connection; it is turned into bytes and fed to
    ''' gLSCon.ProcessAnonymousData. Returns True when all steps ran, False after a logged
    ''' exception.
    ''' </summary>
    Private Shared Function DirectApplicationServerLogin(data As String, applicationServer As DirectLApplicationServer) As Boolean
        Dim result As Boolean = False
        Dim ip As String = gLOCALIPADDRESS
        Dim port As String = LSConfigure.ListenApplicationServerPort
        Dim localKey As String = String.Empty
        Try
            ' Authentication is set on the server object itself, since there is no XmppConnection
            ' here.
            applicationServer.Authenticated = True
            applicationServer.Key = data

            applicationServer.ServerIP = ip
            applicationServer.ServerPort = port

            Console.WriteLine($"LSLogin New AS {ip}:{port}=>{applicationServer.Key}")

            ' The same replace-by-key rule as the socket login: close the old entry, remove it,
            ' then add the new one.
            If LASCollection.CheckApplicationServerExists(data) Then

                Dim a As LApplicationServer = CType(LASCollection.GetApplicationServer(data), LApplicationServer)

                AppendFile($"LSSame Linkserver: {a.ServerIP}:{a.ServerPort}=>{data}")

                LASCollection.GetApplicationServer(data).CloseConnection()
                LASCollection.Remove(data)
            End If

            LASCollection.Add(data, applicationServer)

            ' The ready reply is delivered in-process: Convert.ToChar(31) becomes a one-character
            ' string, StringToBytes turns it into bytes, and gLSCon's anonymous-data handler
            ' receives them.
            gLSCon.ProcessAnonymousData(StringToBytes(Convert.ToChar(31)))
            result = True
        Catch ex As Exception
            AppendFile("*** Error in LSApplicationServerLogin: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Guards SaveLog. SaveLog also catches internally, so this catch only sees what escapes
    ''' SaveLog's own handler.
    ''' </summary>
    Private Shared Sub ThreadChatLog(log As LogMessage)
        Try
            SaveLog(log)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a LogMessage into one CsvLogDetails row and appends it to the log owned by log.UserID.
    ''' The row stores the other party. If the owner is the sender, the row is type S and UserID is
    ''' the receiver; otherwise it is type R and UserID is the sender. Example: owner 5, from 5, to
    ''' 9 gives an S row naming 9 in 5's log. Owner 9 with the same message gives an R row naming 5
    ''' in 9's log.
    ''' </summary>
    Private Shared Sub SaveLog(log As LogMessage)
        Try
            Dim d As New CsvLogDetails
            ' The row time is the current UTC time, not the message time. SendLogMessage later
            ' parses this text back into a date.
            d.CreatedTime = ToStandardDateString(Now.ToUniversalTime)

            If log.UserID = log.FromID Then
                d.UserID = log.ToId
                d.Type = "S"
            Else
                d.UserID = log.FromID
                d.Type = "R"
            End If

            ' A missing counterpart id is stored as 0. SendLogMessage treats a row with UserID 0
            ' and a display name as coming from no JID, and sends the name in a dname attribute
            ' instead.
            If String.IsNullOrEmpty(d.UserID) Then
                d.UserID = 0
            End If

            ' The display name is set only when one was given; otherwise the row keeps the
            ' CsvLogDetails default.
            If Not String.IsNullOrEmpty(log.FromName) Then
                d.DisplayName = log.FromName
            End If

            d.Message = log.Message
            d.MessageID = log.MessageID
            ' Booleans are stored through CBit and read back by SendLogMessage with CBoolean, so
            ' both sides must keep the same encoding.
            d.IsUnread = CBit(log.IsUnread)
            d.IsFile = CBit(log.IsFile)
            d.GroupChatKey = log.GroupChatKey
            d.IsGroupChat = CBit(log.IsGroupChat)
            d.IsCustomMessage = CBit(log.IsCustomMessage)
            d.MailType = log.MailType
            d.MailSubject = log.MailSubject
            d.FilesAttached = log.FilesAttached
            d.PluginID = log.PluginID
            d.FromServerKey = log.FromServerKey
            d.IsEdit = CBit(log.IsEdit)
            d.IsDelete = CBit(log.IsDelete)
            d.IsSecure = CBit(log.IsSecure)
            ' AutoClose is copied as text; LogCustomMessage fills it from the close attribute, and
            ' SendLogMessage replays it as close.
            d.AutoClose = log.AutoClose

            d.IsApiNotify = CBit(log.IsApiNotify)
            d.ApiColor = log.ApiColor
            d.IsApiAlert = CBit(log.IsApiAlert)

            d.IsDelivered = CBit(log.IsDelivered)
            d.IsGroupChatSubject = CBit(log.IsGroupChatSubject)

            d.MailToUsers = log.MailToUsers
            d.MailCCUsers = log.MailCCUsers

            d.IsRightsideNotify = CBit(log.IsRightsideNotify)
            d.IsVoiceCall = CBit(log.IsVoiceCall)
            d.IsPluginFile = CBit(log.IsPluginFile)
            d.ReplyMessageID = log.ReplyMessageID
            d.IsAcknowledgementMessage = CBit(log.IsAcknowledgementMessage)
            d.ApiTitle = log.ApiTitle

            d.AtNotificationUser = log.AtNotificationUser
            d.IsAtNotification = CBit(log.IsAtNotification)
            d.FileDescription = log.FileDescription
            d.IsHTML = CBit(log.IsHtml)

            d.MailToNames = log.MailToNames
            d.MailCCNames = log.MailCCNames
            d.RemoteServerID = log.RemoteServerID
            d.IsReactedMessage = CBit(log.IsReactedMessage)
            ' Writers fill TableName only for reactions, votes and deletes, from the mtable
            ' attribute.
            d.TableName = log.TableName
            d.IsVotedMessage = CBit(log.IsVotedMessage)

            ' Company id and owner id select the target log. The fields set above do not include
            ' the owner.
            CsvLog.WriteLog(log.CompanyID, log.UserID, d)

        Catch ex As Exception
            AppendFile("SaveLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a LogMessage from arguments and writes it through ThreadChatLog. Only the first five
    ''' arguments are required; each optional one defaults to empty or False. Some callers pass
    ''' arguments by position, so the order here is part of the contract. The seventh argument is
    ''' isUnread and the tenth is isGroupChat. Inserting or moving a parameter would silently change
    ''' what those positional calls store.
    ''' </summary>
    Private Shared Sub SaveLog(companyID As String,
                               userID As String,
                               fromUserID As String,
                               toUserID As String,
                               message As String,
                               Optional messageId As String = "",
                               Optional isUnread As Boolean = False,
                               Optional isFile As Boolean = False,
                               Optional groupChatKey As String = "",
                               Optional isGroupChat As Boolean = False,
                               Optional isCustomMessage As Boolean = False,
                               Optional mailType As String = "",
                               Optional mailSubject As String = "",
                               Optional attachedFiles As String = "",
                               Optional pluginID As String = "",
                               Optional fromServerKey As String = "",
                               Optional isEdit As Boolean = False,
                               Optional isDelete As Boolean = False,
                               Optional isSecure As Boolean = False,
                               Optional autoClose As String = "",
                               Optional isApiNotify As Boolean = False,
                               Optional apiColor As String = "",
                               Optional apiAlert As Boolean = False,
                               Optional fromName As String = "",
                               Optional isDelivered As Boolean = False,
                               Optional isGroupChatSubject As Boolean = False,
                               Optional mailToUsers As String = "",
                               Optional mailCCUsers As String = "",
                               Optional isRightsideNotify As Boolean = False,
                               Optional isVoiceCall As Boolean = False,
                               Optional isPluginFile As Boolean = False,
                               Optional replyMessageID As String = "",
                               Optional isAcknowledgementMessage As Boolean = False,
                               Optional apiTitle As String = "",
                               Optional atNotificationUser As String = "",
                               Optional isAtNotification As Boolean = False,
                               Optional fileDescription As String = "",
                               Optional isHtml As Boolean = False,
                               Optional mailToNames As String = "",
                               Optional mailCCNames As String = "",
                               Optional remoteServerID As String = "",
                               Optional isReactedMessage As Boolean = False,
                               Optional tableName As String = "",
                               Optional isVotedMessage As Boolean = False)


        Dim log As New LogMessage With {
            .CompanyID = companyID,
            .UserID = userID,
            .FromID = fromUserID,
            .ToId = toUserID,
            .Message = message,
            .MessageID = messageId,
            .IsUnread = isUnread,
            .GroupChatKey = groupChatKey,
            .IsGroupChat = isGroupChat,
            .IsFile = isFile,
            .IsCustomMessage = isCustomMessage,
            .MailType = mailType,
            .MailSubject = mailSubject,
            .FilesAttached = attachedFiles,
            .PluginID = pluginID,
            .FromServerKey = fromServerKey,
            .IsEdit = isEdit,
            .IsDelete = isDelete,
            .IsSecure = isSecure,
            .AutoClose = autoClose,
            .IsApiNotify = isApiNotify,
            .ApiColor = apiColor,
            .IsApiAlert = apiAlert,
            .FromName = fromName,
            .IsDelivered = isDelivered,
            .IsGroupChatSubject = isGroupChatSubject,
            .MailToUsers = mailToUsers,
            .MailCCUsers = mailCCUsers,
            .IsRightsideNotify = isRightsideNotify,
            .IsVoiceCall = isVoiceCall,
            .IsPluginFile = isPluginFile,
            .ReplyMessageID = replyMessageID,
            .IsAcknowledgementMessage = isAcknowledgementMessage,
            .ApiTitle = apiTitle,
            .AtNotificationUser = atNotificationUser,
            .IsAtNotification = isAtNotification,
            .FileDescription = fileDescription,
            .IsHtml = isHtml,
            .MailToNames = mailToNames,
            .MailCCNames = mailCCNames,
            .RemoteServerID = remoteServerID,
            .IsReactedMessage = isReactedMessage,
            .TableName = tableName,
            .IsVotedMessage = isVotedMessage
            }
        ' The write runs on the calling thread; ThreadChatLog only adds an exception guard around
        ' SaveLog.
        ThreadChatLog(log)
    End Sub

    ''' <summary>
    ''' Makes a value fit one CSV field: commas become spaces, embedded quotes are doubled, and the
    ''' result is wrapped in quotes. For example, say "hi, you" becomes "say ""hi  you""", with the
    ''' comma turned into a second space.
    ''' </summary>
    Private Shared Function ToCSV(ByVal data As String) As String

        data = Replace(data, ",", " ")

        Return """" + Replace(data, """", """""") + """"

    End Function

    ''' <summary>
    ''' Logs a one-to-one signal message. Bodyless messages are only read or acknowledgement
    ''' receipts unless they carry a reaction or vote. Deletes and retried sends are handled before
    ''' logging, and an ack request records the acknowledgement. The message is then written to the
    ''' receiver's log and, unless it was sent to oneself or marked tooffline, to the sender's log
    ''' as well.
    ''' </summary>
    Private Shared Sub LogMessage(cUser As BELREDOR.OMUser.User, m As client.Message)

        Try
            Dim fromID As Integer
            Dim toID As Integer
            Dim messageID As String
            Dim companyID As Integer
            Dim isFile As Boolean

            ' Without a body, the event decides. Displayed or acknowledge flags record a read
            ' entry. Reacted or voted messages go on to be logged as content. Everything else
            ' stops here, including a message with neither body nor event.
            If m.Body Is Nothing Then
                Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))
                If ev IsNot Nothing Then
                    If (ev.Displayed OrElse ev.Acknowledge OrElse ev.Acknowledged) Then LogReadMessage(m)
                    If ev.Reacted OrElse ev.Voted Then

                    Else
                        Return
                    End If

                Else
                    Return
                End If
            End If

            ' The user parts of the JIDs are converted implicitly to Integer. A non-numeric user
            ' part throws, and the catch logs it.
            fromID = m.From.User
            toID = m.To.User
            messageID = m.Id

            ' When an event is present, its id names the message being referred to, so it replaces
            ' the stanza id.
            If m.SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                messageID = CType(m.SelectSingleElement(GetType(x.Event)), x.Event).Id
            End If


            If m.HasAttribute("cid") Then
                companyID = m.GetAttribute("cid")
            End If

            ' A delete is processed once. The delprocessed mark set on the stanza makes a second
            ' pass skip the delete check and the echo. Either way, a delete is never written as a
            ' normal log row.
            If m.HasAttribute("deleted") Then
                If gTrace Then TraceLog.Write("LSActions-Delete Message: " & m.HasAttribute("delprocessed"))
                If Not m.HasAttribute("delprocessed") Then
                    m.SetAttribute("delprocessed", 1)

                    ' The replace child names the message being deleted and wins over the stanza
                    ' or event id.
                    If Not m.SelectSingleElement("replace") Is Nothing Then messageID = m.SelectSingleElement("replace").GetAttribute("id")
                    If gTrace Then TraceLog.Write("LSActions-Delete messageID: " & messageID)
                    CsvLog.CheckCanDeleteMessage(companyID, fromID, messageID, m)

                    ' The stanza, now marked, is sent back on the owner connection.
                    cUser.Send(m)
                End If
                Return
            End If

            ' A retry is dropped when CsvLog already has the message for this pair at the given
            ' time. Otherwise it is sent back on the owner connection and logged below as a new
            ' message.
            If m.HasAttribute("retry") Then

                Dim dt As DateTime = Now.ToUniversalTime

                ' The client's dt attribute gives the time to check; without it the check uses the
                ' current UTC time.
                If m.HasAttribute("dt") AndAlso Not String.IsNullOrEmpty(m.GetAttribute("dt")) Then dt = UTCFormatDate(m.GetAttribute("dt"))

                If CsvLog.CheckMessageExists(companyID, fromID, messageID, toID, dt) Then
                    Return
                Else
                    cUser.Send(m)
                End If
            End If


            ' With an ack attribute, acknowledgement read entries are written for both parties
            ' before the content rows.
            If m.HasAttribute("ack") Then MakeAckMessageAndSend(companyID, m.From, m.To, messageID)

            ' The receiver's row comes first. SaveMessageLog uses the ur attribute to mark that
            ' row unread and to record the sender's server key.
            SaveMessageLog(toID, m)
            If m.HasAttribute("tooffline") OrElse isFile OrElse toID = fromID Then Exit Sub
            ' The unread mark belongs only to the receiver, so it is removed from the stanza
            ' before the sender's own copy is written.
            m.RemoveAttribute("ur")
            SaveMessageLog(fromID, m)

        Catch ex As Exception
            AppendFile("*** Error in LogMessage", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Logs the start or end of a sealed chat, marked by the se attribute, as a secure row in both
    ''' parties' logs. se equal to "1" writes Sealed Chat Initiated; any other value writes Sealed
    ''' Chat Terminated; without se nothing is written. SendLogMessage never clears the unread flag
    ''' of secure rows.
    ''' </summary>
    Private Shared Sub LogSecureMessage(m As client.Message)
        Try


            Dim fromID As Integer
            Dim toID As Integer
            Dim messageID As String
            Dim companyID As Long
            Dim message As String

            fromID = m.From.User
            toID = m.To.User
            messageID = m.Id

            If Not m.HasAttribute("se") Then Return

            If m.HasAttribute("cid") Then
                companyID = m.GetAttribute("cid")
            End If

            If m.GetAttribute("se").Equals("1") Then
                message = "Sealed Chat Initiated"
            Else
                message = "Sealed Chat Terminated"
            End If

            ' The fromID-owned row is an S row naming toID. The toID-owned row below is an R row
            ' naming fromID. Both carry the same message id.
            SaveLog(companyID, fromID, fromID, toID, message, messageID, isSecure:=True)
            SaveLog(companyID, toID, fromID, toID, message, messageID, isSecure:=True)

        Catch ex As Exception
            AppendFile("*** Error in LogSecureMessage", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Wrapper that keeps a failing read-log write from stopping the caller.
    ''' </summary>
    Private Shared Sub LogReadMessage(m As client.Message)
        Try
            SaveReadMessage(m)
        Catch ex As Exception
            AppendFile("*** Error in LogReadMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records acknowledgement, reaction or vote events for a chat room in the room's read log with
    ''' flag A, keyed by the bare room JID. Plain displayed receipts are not recorded for rooms. The
    ''' event child must be present: without it ev is Nothing, and the first access throws into the
    ''' catch.
    ''' </summary>
    Private Shared Sub SaveChatRoomReadMessage(m As client.Message)
        Try
            Dim dtlog As CsvMessageReadLogDetails

            dtlog = New CsvMessageReadLogDetails
            Dim groupchatkey = m.To.Bare
            Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))
            Dim cid As Long
            If m.HasAttribute("cid") Then
                cid = m.GetAttribute("cid")
            End If
            dtlog.MessageID = ev.Id
            dtlog.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
            If m.HasAttribute("mtable") Then
                dtlog.TableName = m.GetAttribute("mtable")
            End If
            ' For an Acknowledged event with sack, one row is written before the user id is set
            ' and a second one after. The room log then holds one entry without the acknowledging
            ' user and one with it.
            If ev.Acknowledge OrElse ev.Acknowledged OrElse ev.Reacted OrElse ev.Voted Then
                Dim flag = "A"
                If ev.Acknowledged Then
                    If m.HasAttribute("sack") Then
                        CsvLog.WriteMessageReadLog(cid, groupchatkey, flag, dtlog)
                    End If
                    dtlog.UserID = m.From.User
                End If
                CsvLog.WriteMessageReadLog(cid, groupchatkey, flag, dtlog)
            End If


        Catch ex As Exception
            AppendFile("*** Error in SaveReadMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a group acknowledgement in the read log of each member and of the sender, with flag
    ''' GA. dest holds id-flag entries separated by semicolons, and only the part before the dash is
    ''' used. Example: dest 12-1;15-0 from user 7 writes the same row for 12, 15 and 7. An entry
    ''' that does not parse gives 0 from TryParse and is skipped.
    ''' </summary>
    Private Shared Sub SaveGroupChatReadMessage(m As client.Message)
        Try
            Dim dtlog As CsvMessageReadLogDetails

            dtlog = New CsvMessageReadLogDetails
            Dim groupchatkey = m.To.Bare
            Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))
            Dim dest As String
            Dim fromuser As Long
            Dim cid As Long
            Dim uinfo() As String = Nothing
            Dim usr As Long
            dest = m.GetAttribute("dest")
            ' TryParse leaves fromuser at 0 when From is missing or not numeric, and then no
            ' sender row is written.
            If Not m.From Is Nothing Then Long.TryParse(m.From.User, fromuser)

            If m.HasAttribute("cid") Then
                cid = m.GetAttribute("cid")
            End If

            If Not dest Is Nothing Then
                uinfo = dest.Split(";")
            End If
            dtlog.MessageID = ev.Id
            dtlog.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
            dtlog.GroupChatKey = groupchatkey

            If m.HasAttribute("mtable") Then
                dtlog.TableName = m.GetAttribute("mtable")
            End If

            ' Only the Acknowledged event records who acknowledged. An Acknowledge request leaves
            ' UserID empty.
            If ev.Acknowledged Then
                dtlog.UserID = m.From.User
            End If


            If Not uinfo Is Nothing Then
                For Each info As String In uinfo
                    Long.TryParse(info.Split("-")(0), usr)
                    If usr > 0 Then CsvLog.WriteMessageReadLog(cid, usr, "GA", dtlog)
                Next
            End If

            If fromuser > 0 Then CsvLog.WriteMessageReadLog(cid, fromuser, "GA", dtlog)

        Catch ex As Exception
            AppendFile("*** Error in SaveReadMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes read-receipt rows for a one-to-one message, or defers to SaveChatRoomReadMessage when
    ''' the target is on a conference server. Acknowledge events give A rows in both users' read
    ''' logs. Any other event gives an S row for the To user and an R row for the From user. Like
    ''' the room version, it needs the event child.
    ''' </summary>
    Private Shared Sub SaveReadMessage(m As client.Message)
        Try
            ' The conference. substring in the server part is the only test for a room target.
            If m.To.Server.Contains("conference.") Then
                SaveChatRoomReadMessage(m)
                Exit Sub
            End If

            Dim dtlog As CsvMessageReadLogDetails
            Dim toID As String
            Dim fromID As String
            Dim cid As Long
            dtlog = New CsvMessageReadLogDetails

            toID = m.To.User

            fromID = m.From.User

            Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))

            If m.HasAttribute("cid") Then
                cid = m.GetAttribute("cid")
            End If

            dtlog.MessageID = ev.Id
            dtlog.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
            If m.HasAttribute("mtable") Then
                dtlog.TableName = m.GetAttribute("mtable")
            End If

            ' With Acknowledged and sack, each user gets one A row without the user id and a
            ' second one with the acknowledging user as UserID.
            If ev.Acknowledge OrElse ev.Acknowledged Then
                If ev.Acknowledged Then
                    If m.HasAttribute("sack") Then
                        CsvLog.WriteMessageReadLog(cid, toID, "A", dtlog)
                        CsvLog.WriteMessageReadLog(cid, fromID, "A", dtlog)
                    End If
                    dtlog.UserID = fromID
                End If
                CsvLog.WriteMessageReadLog(cid, toID, "A", dtlog)
                CsvLog.WriteMessageReadLog(cid, fromID, "A", dtlog)
            Else
                CsvLog.WriteMessageReadLog(cid, toID, "S", dtlog)
                CsvLog.WriteMessageReadLog(cid, fromID, "R", dtlog)
            End If


        Catch ex As Exception
            AppendFile("*** Error in SaveReadMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one activity-log row to the To user's log, with a two-letter code chosen by cmd: UP
    ''' for a company update, UC for a user category, MR for action history and GR for a group vote.
    ''' Any other command leaves the code empty, and nothing is written. MessageID is the body
    ''' unless the command replaces it.
    ''' </summary>
    Private Shared Sub SaveActivityMessage(m As client.Message)
        Try
            Dim dtlog As CsvMessageActivityLogDetails
            Dim userid As String
            Dim cid As Long
            Dim cmd As Commands.CAD

            dtlog = New CsvMessageActivityLogDetails
            userid = m.To.User
            Dim dest As String = String.Empty

            If m.HasAttribute("cmd") Then cmd = Convert.ToInt32(m.GetAttribute("cmd"))

            If m.HasAttribute("cid") Then
                cid = m.GetAttribute("cid")
            End If


            dtlog.CreatedTime = ToStandardDateString(Now.ToUniversalTime)

            ' The body is the default message id. MR uses the msgid attribute instead and GR uses
            ' the stanza id.
            If Not String.IsNullOrEmpty(m.Body) Then dtlog.MessageID = m.Body

            Select Case cmd
                Case CAD.CMD_UPDATECOMPANY : dest = "UP"
                Case CAD.CMD_UPDATE_USER_CATEGORY : dest = "UC"
                ' Action history also stores who acted, the plugin id in the group-key column, and
                ' the table name from tname.
                Case CAD.CMD_UPDATE_ACTION_HISTORY
                    dest = "MR"
                    dtlog.UserID = m.From.User
                    dtlog.MessageID = m.GetAttribute("msgid")
                    dtlog.GroupChatKey = m.GetAttribute("pluginid")
                    dtlog.TableName = m.GetAttribute("tname")
                Case CAD.CMD_VOTED_GROUP_TEAM
                    dest = "GR"
                    dtlog.MessageID = m.Id
                    ' For a group vote, the group key is the bare From JID.
                    dtlog.GroupChatKey = m.From.Bare
            End Select

            If String.IsNullOrEmpty(dest) Then Exit Sub
            CsvLog.WriteMessageActivityLog(cid, userid, dest, dtlog)
        Catch ex As Exception
            AppendFile("*** Error in SaveReadMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an acknowledge event stanza for a group message and passes it to
    ''' SaveGroupChatReadMessage; no Send is made here. dest is copied so every listed member gets
    ''' the GA row. Because the event is Acknowledge and not Acknowledged, the rows carry no UserID.
    ''' </summary>
    Private Shared Sub MakeGroupChatAckMessageAndSend(companyID As Integer, fJID As Jid, tJID As Jid, messageID As String, dest As String)
        Try
            Dim m As New client.Message
            m.Type = MessageType.Signal
            m.To = tJID
            m.From = fJID
            m.XEvent = New x.Event
            m.XEvent.Acknowledge = True
            m.XEvent.Id = messageID
            m.SetAttribute("cid", companyID)
            m.SetAttribute("dest", dest)
            SaveGroupChatReadMessage(m)

        Catch ex As Exception
            AppendFile("*** Error in MakeAckMessageAndSend", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an acknowledge event stanza and passes it to SaveReadMessage. That writes an A row
    ''' for both parties, or a room row when the To JID is on a conference server. Nothing is sent
    ''' on a connection.
    ''' </summary>
    Private Shared Sub MakeAckMessageAndSend(companyID As Integer, fJID As Jid, tJID As Jid, messageID As String)
        Try
            Dim m As New client.Message
            m.Type = MessageType.Signal
            m.To = tJID
            m.From = fJID
            m.XEvent = New x.Event
            m.XEvent.Acknowledge = True
            m.XEvent.Id = messageID
            m.SetAttribute("cid", companyID)
            SaveReadMessage(m)

        Catch ex As Exception
            AppendFile("*** Error in MakeAckMessageAndSend", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns one stanza into the log row owned by userId and writes it with SaveLog. It collects
    ''' unread, file, reply, html and acknowledgement flags from attributes. An event becomes a
    ''' reaction, vote or delivered row, and a replace child becomes an edit or delete of the
    ''' replaced id. API notification fields are copied too. LogMessage calls it once for the
    ''' receiver and once for the sender.
    ''' </summary>
    Private Shared Sub SaveMessageLog(userId As Long, m As client.Message)
        Try

            Dim companyID As Long
            Dim tolog As String = String.Empty
            Dim fromID As Integer
            Dim toID As Integer
            Dim mesg As String
            Dim messageID As String
            Dim isEdit As Boolean = False
            Dim isDelete As Boolean = False

            Dim isNotify As Boolean
            Dim notifyColor As String = String.Empty
            Dim isAlert As Boolean = False
            Dim isEvent As Boolean = False
            Dim isVotedMessage As Boolean = False

            Dim replymessageID As String = String.Empty
            Dim ackmessage As Boolean = False
            Dim notifyTitle As String = String.Empty
            Dim apilable As String = String.Empty
            Dim notifyLable As String = String.Empty
            Dim isReactedMessage As Boolean = False
            Dim isHtml As Boolean = False
            Dim messageRSID As String = String.Empty
            Dim tableName As String = String.Empty

            Dim SAVED_UR As Boolean
            Dim SAVED_FILE As Boolean

            fromID = m.From.User
            toID = m.To.User
            ' The body may be Nothing for receipts, reactions, votes or deletes. The event and
            ' replace steps below take over the text or read its absence.
            mesg = m.Body
            messageID = m.Id
            replymessageID = String.Empty
            notifyTitle = String.Empty
            apilable = String.Empty
            notifyLable = String.Empty

            If m.HasAttribute("rid") Then replymessageID = m.GetAttribute("rid")
            If (m.HasAttribute("ack")) Then ackmessage = m.GetAttribute("ack").Equals("1")
            If m.HasAttribute("ishtml") Then isHtml = m.GetAttribute("ishtml").Equals("1")


            ' The sender's server part is stored only with an unread row. SendLogMessage uses it
            ' as FromServerKey to rebuild the peer JID.
            If m.HasAttribute("ur") Then
                SAVED_UR = m.GetAttribute("ur").Equals("1")
                tolog = m.From.Server
            End If
            If m.HasAttribute("fi") Then SAVED_FILE = m.GetAttribute("fi").Equals("1")

            If Not m.HasAttribute("fdescription") Then
            Else
                apilable = m.GetAttribute("fdescription")
            End If

            ' Reactions and votes carry their text in the rm or vm attribute instead of the body.
            ' Any other event becomes a delivered row with the body as is.
            If Not m.SelectSingleElement(GetType(x.Event)) Is Nothing Then
                Dim xe As x.Event = m.SelectSingleElement(GetType(x.Event))
                messageID = xe.Id

                If xe.Reacted Then
                    mesg = m.GetAttribute("rm")
                    isReactedMessage = True
                ElseIf xe.Voted Then
                    mesg = m.GetAttribute("vm")
                    isVotedMessage = True
                Else
                    isEvent = True
                End If
            End If

            ' A replace child with an empty body means delete and with text means edit; its id
            ' names the original message. For example, replace id abc with no body gives a delete
            ' row for abc.
            If Not m.SelectSingleElement("replace") Is Nothing Then
                messageID = m.SelectSingleElement("replace").GetAttribute("id")
                If String.IsNullOrEmpty(mesg) Then
                    isDelete = True
                Else
                    isEdit = True
                End If

                ' Inside a replace, the file flag comes from the file attribute and wins over an
                ' earlier fi.
                If m.HasAttribute("file") Then SAVED_FILE = m.GetAttribute("file").Equals("1")

            End If

            ' cid converts implicitly to Long; when it is absent, the company id stays 0.
            If m.HasAttribute("cid") Then
                companyID = m.GetAttribute("cid")
            End If


            ' The mere presence of call marks a voice-call row.
            Dim hasCall As Boolean = False
            hasCall = m.HasAttribute("call")

            ' The notification attributes are read only when the NOTIFY attribute exists. A
            ' missing color or title becomes empty, so no Nothing reaches the row.
            If m.HasAttribute(WebAPIConstant.NOTIFY) Then
                isNotify = m.GetAttribute(WebAPIConstant.NOTIFY).Equals("1")
                notifyColor = m.GetAttribute(WebAPIConstant.COLOR)
                If notifyColor Is Nothing Then notifyColor = String.Empty
                isAlert = "1".Equals(m.GetAttribute(WebAPIConstant.ALERT))
                notifyTitle = m.GetAttribute(WebAPIConstant.TITLE)
                If notifyTitle Is Nothing Then notifyTitle = String.Empty
            End If

            ' rsid is stored as RemoteServerID; SendLogMessage sends it back as rsid.
            If m.HasAttribute("rsid") Then
                messageRSID = m.GetAttribute("rsid")
            End If

            ' The mtable name is kept only for reactions, votes and deletes.
            If isReactedMessage OrElse isVotedMessage OrElse isDelete Then
                If m.HasAttribute("mtable") Then tableName = m.GetAttribute("mtable")
            End If

            SaveLog(companyID, userId, fromID, toID, mesg, messageID, fromServerKey:=tolog, isUnread:=SAVED_UR,
                    isFile:=SAVED_FILE, isDelete:=isDelete, isEdit:=isEdit, isDelivered:=isEvent, apiColor:=notifyColor,
                    isApiNotify:=isNotify, apiAlert:=isAlert, atNotificationUser:=notifyLable, isVoiceCall:=hasCall, remoteServerID:=messageRSID, isReactedMessage:=isReactedMessage, replyMessageID:=replymessageID, isAcknowledgementMessage:=ackmessage, apiTitle:=notifyTitle, fileDescription:=apilable, isHtml:=isHtml, tableName:=tableName, isVotedMessage:=isVotedMessage)

        Catch ex As Exception
            AppendFile("*** Error in LogMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one custom-message row with userId as both owner and receiver and the From user as
    ''' sender. The message id comes from the messageid attribute, falling back to the stanza id. A
    ''' mail value of A marks mail type A; any other mail value stores the sub attribute as the
    ''' subject instead.
    ''' </summary>
    Private Shared Sub SaveCustomMessageLog(userId As Long, m As client.Message, isSender As Boolean)
        Try
            Dim fromID As Integer
            Dim message As String
            Dim isMail As String = String.Empty
            Dim mailSubject As String = String.Empty
            Dim attachedFiles As String = String.Empty
            Dim pluginID As String = String.Empty
            Dim companyId As Long

            fromID = m.From.User
            message = m.Body

            If m.HasAttribute("ur") Then
                Dim temp As Boolean = m.GetAttribute("ur").Equals("1")
            End If

            If m.HasAttribute("fi") Then
                Dim temp As Boolean = m.GetAttribute("fi").Equals("1")
            End If

            Dim messageID As String


            If m.HasAttribute("cid") Then
                companyId = m.GetAttribute("cid")
            End If

            If m.HasAttribute("messageid") Then
                messageID = m.GetAttribute("messageid")
            Else
                messageID = m.Id

            End If

            If m.HasAttribute("pluginid") Then
                pluginID = m.GetAttribute("pluginid")
            End If

            If m.HasAttribute("mail") Then
                ' GetAttribute can return Nothing, so that is checked before Equals is called.
                If Not m.GetAttribute("mail") Is Nothing AndAlso m.GetAttribute("mail").Equals("A") Then
                    isMail = "A"
                Else
                    mailSubject = m.GetAttribute("sub")
                    If String.IsNullOrEmpty(mailSubject) Then mailSubject = String.Empty
                End If
            End If


            SaveLog(companyId, userId, fromID, userId, m.Body, messageID, isCustomMessage:=True, mailType:=isMail, mailSubject:=mailSubject, attachedFiles:=attachedFiles, pluginID:=pluginID)

        Catch ex As Exception
            AppendFile("*** Error in SaveCustomMessageLog: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a custom or plugin message once per recipient and then once for the sender. Recipients
    ''' come from cdest when present, which is then removed from the stanza, or from dest, as
    ''' semicolon-separated entries like 12-0. Mail, plugin, auto-close and notification attributes
    ''' are copied into each row. When neither cdest nor dest exists, dest is Nothing, and Split
    ''' throws into the catch.
    ''' </summary>
    Private Shared Sub LogCustomMessage(m As client.Message)
        Try
            Dim dest As String
            Dim druis() As String
            Dim fromID As Integer
            Dim isGroupChat As Boolean
            Dim sb As New Text.StringBuilder
            Dim companyID As Long
            Dim isMail As String = String.Empty
            Dim messageID As String
            Dim mailSubject As String = String.Empty
            Dim attachedFiles As String = String.Empty
            Dim pluginID As String = String.Empty
            Dim closeDate As String = String.Empty
            Dim isNotify As Boolean
            Dim notifyColor As String = String.Empty

            Dim isAlert As Boolean = False
            Dim alertTitle As String = String.Empty
            Dim notifyLable As String = String.Empty

            Dim cc As String = String.Empty
            Dim tou As String = String.Empty

            Dim fromName As String = String.Empty

            Dim toName As String = String.Empty
            Dim ccName As String = String.Empty
            Dim reactedMessage As Boolean = False
            Dim remoteServerID As String = String.Empty
            Dim votedMessage As Boolean = False

            ' Without a From JID the sender id stays 0 and the dname attribute supplies the name.
            ' Such rows are stored with UserID 0 and that display name, which SendLogMessage turns
            ' into a dname attribute.
            If Not m.From Is Nothing Then
                fromID = m.From.User
            ElseIf m.HasAttribute("dname") Then
                fromName = m.GetAttribute("dname")
            End If

            If m.HasAttribute("cid") Then
                companyID = m.GetAttribute("cid")
            End If

            ' A messageid attribute wins over the stanza id, so every row written below shares
            ' that id.
            If m.HasAttribute("messageid") Then
                messageID = m.GetAttribute("messageid")
            Else
                messageID = m.Id
            End If

            If m.HasAttribute("pluginid") Then
                pluginID = m.GetAttribute("pluginid")
            End If

            ' A mail value of A only sets the type. Any other value is a full mail with subject,
            ' to and cc users, and their names. The rsid remote server id is read only for mail
            ' messages.
            If m.HasAttribute("mail") Then
                If Not m.GetAttribute("mail") Is Nothing AndAlso m.GetAttribute("mail").Equals("A") Then
                    isMail = "A"
                Else

                    mailSubject = m.GetAttribute("sub")

                    If String.IsNullOrEmpty(mailSubject) Then mailSubject = String.Empty

                    If m.HasAttribute("tou") Then tou = m.GetAttribute("tou")

                    If m.HasAttribute("cc") Then cc = m.GetAttribute("cc")
                    If m.HasAttribute("toname") Then toName = m.GetAttribute("toname")
                    If m.HasAttribute("ccname") Then ccName = m.GetAttribute("ccname")
                End If
                If m.HasAttribute("rsid") Then
                    remoteServerID = m.GetAttribute("rsid")
                End If
            End If

            ' files is copied into FilesAttached and replayed by SendLogMessage as files.
            If m.HasAttribute("files") Then attachedFiles = m.GetAttribute("files")


            ' The close attribute is copied into AutoClose on each recipient row.
            If Not m.HasAttribute("close") Then
            Else
                closeDate = m.GetAttribute("close")
            End If

            If m.HasAttribute("cdest") Then
                dest = m.GetAttribute("cdest")
                m.RemoveAttribute("cdest")
            Else
                dest = m.GetAttribute("dest")
            End If

            druis = dest.Split(";")

            If m.HasAttribute(WebAPIConstant.NOTIFY) Then
                If m.HasAttribute(WebAPIConstant.NOTIFY) Then isNotify = CType(CBit(m.GetAttribute(WebAPIConstant.NOTIFY).Equals("1")), Boolean)
                If m.HasAttribute(WebAPIConstant.COLOR) Then notifyColor = (m.GetAttribute(WebAPIConstant.COLOR))
                If notifyColor Is Nothing Then notifyColor = String.Empty

                If m.HasAttribute(WebAPIConstant.ALERT) Then isAlert = CType(CBit(m.GetAttribute(WebAPIConstant.ALERT).Equals("1")), Boolean)
                If m.HasAttribute(WebAPIConstant.TITLE) Then alertTitle = (m.GetAttribute(WebAPIConstant.TITLE))
                If alertTitle Is Nothing Then alertTitle = String.Empty
            End If

            ' Each entry is id or id-flag, and the flag goes into the seventh SaveLog argument,
            ' isUnread. So 12-0 gives an unread row, 12-1 a read one, and a bare 12 is also
            ' unread. For dest 12-0;15-1 the rows are 12 unread and 15 read, and the sender's list
            ' becomes 12;15; with its trailing semicolon kept.
            For Each u As String In druis
                Dim info() As String = u.Split("-")
                Dim userID As String = info(0)

                If info.Length > 1 Then
                    isGroupChat = info(1).Equals("0")
                Else
                    isGroupChat = True
                End If
                sb.AppendFormat("{0};", userID)
                ' Positional call. After the message id, the values fill isUnread, isFile,
                ' groupChatKey, isGroupChat and isCustomMessage in that order. So the local
                ' isGroupChat is stored as the unread flag, and the row itself is a custom
                ' message, not a group chat.
                SaveLog(companyID, userID, fromID, userID, m.Body, messageID, isGroupChat, False, "", False, True, isMail, mailSubject, attachedFiles, pluginID, "", False, False, False, closeDate, isNotify, notifyColor, isAlert, fromName, False, False, tou, cc, False, False, False, "", False, alertTitle, "", False, "", False, toName, ccName, remoteServerID, False, "", False)
            Next
            ' A message with no sender id has no sender log to copy into.
            If fromID = 0 Then Exit Sub

            ' The sender's row gets the recipient list as its to field. The owner equals FromID,
            ' so SaveLog stores it as an S row whose UserID is that list.
            SaveLog(companyID, fromID, fromID, sb.ToString, m.Body, messageID, isCustomMessage:=True, mailType:=isMail, mailSubject:=mailSubject, attachedFiles:=attachedFiles, pluginID:=pluginID, mailToUsers:=tou, mailCCUsers:=cc, apiTitle:=alertTitle, atNotificationUser:=notifyLable, mailToNames:=toName, mailCCNames:=ccName, remoteServerID:=remoteServerID, isReactedMessage:=reactedMessage, isVotedMessage:=votedMessage)

        Catch ex As Exception
            AppendFile("*** Error in LogCustomMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a reaction from the event child. Whenever an event exists, messageID is set to its id,
    ''' even if it is not a reaction. content becomes the rm attribute only for a reaction. Returns
    ''' False with no event, no reaction, or an error.
    ''' </summary>
    Private Shared Function CheckReactedMessage(m As client.Message, ByRef messageID As String, ByRef content As String) As Boolean

        Try
            If m.SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))
                messageID = ev.Id
                If ev.Reacted Then
                    content = m.GetAttribute("rm")
                    Return True
                End If
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Same pattern for votes with the vm attribute. Called right after CheckReactedMessage, it
    ''' sets the same message id again and leaves content alone unless the event is a vote.
    ''' </summary>
    Private Shared Function CheckVotedMessage(m As client.Message, ByRef messageID As String, ByRef content As String) As Boolean
        Try

            If m.SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))
                messageID = ev.Id
                If ev.Voted Then
                    content = m.GetAttribute("vm")
                    Return True
                End If
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Logs a chat-room message into the room's own log, keyed by the bare room JID, through
    ''' CsvLog.AlwaysWriteLog. It then copies the message as an at-notification into the logs of the
    ''' users named in dest. Bodyless receipts, deletes and duplicate retries leave early; only
    ''' after that are edit, reaction, vote, ack and notification fields collected into one
    ''' CsvLogDetails row.
    ''' </summary>
    Private Shared Sub LogChatRoomMessage(cUser As BELREDOR.OMUser.User, m As client.Message)
        Dim companyID As Integer
        Dim groupchatkey As String
        Dim d As CsvLogDetails
        Dim messageid As String
        Dim replymessageid As String
        Dim requestAck As Boolean
        Dim ishtml As Boolean
        Dim filedescription As String
        Try
            ' Receipt-only stanzas: acknowledge flags go to the room read log, reactions and votes
            ' go on as content, and anything else without a body ends here.
            If m.Body Is Nothing AndAlso Not m.SelectSingleElement(GetType(x.Event)) Is Nothing Then
                Dim xe As x.Event = m.SelectSingleElement(GetType(x.Event))
                If xe.Acknowledge OrElse xe.Acknowledged Then
                    SaveChatRoomReadMessage(m)
                End If
                If xe.Reacted OrElse xe.Voted Then
                Else
                    Exit Sub
                End If
            End If

            companyID = m.GetAttribute("cid")
            groupchatkey = m.To.Bare
            d = New CsvLogDetails
            messageid = m.Id
            replymessageid = String.Empty
            requestAck = False
            filedescription = String.Empty
            ' rightnotify only needs to be present; its value is never read.
            Dim isreact As Boolean = m.HasAttribute("rightnotify")

            ' The delete is checked against the room key instead of a user, marked delprocessed so
            ' it runs once, echoed on the owner connection and not written as a row. A stanza
            ' already marked skips this block and goes on down the normal path.
            If m.HasAttribute("deleted") AndAlso Not m.HasAttribute("delprocessed") Then
                m.SetAttribute("delprocessed", 1)
                If Not m.SelectSingleElement("replace") Is Nothing Then messageid = m.SelectSingleElement("replace").GetAttribute("id")
                CsvLog.CheckCanDeleteMessage(companyID, m.To.Bare, messageid, m)
                cUser.Send(m)
                Exit Sub
            End If

            If m.HasAttribute("ack") Then requestAck = m.GetAttribute("ack").Equals("1")
            If m.HasAttribute("ishtml") Then ishtml = m.GetAttribute("ishtml").Equals("1")
            If m.HasAttribute("rid") Then replymessageid = m.GetAttribute("rid")

            ' Same rule as SaveMessageLog: a replace with an empty body marks a delete, one with
            ' text an edit, both under the replaced id.
            If Not m.SelectSingleElement("replace") Is Nothing Then
                messageid = m.SelectSingleElement("replace").GetAttribute("id")
                If String.IsNullOrEmpty(m.Body) Then
                    d.IsDelete = 1
                Else
                    d.IsEdit = 1
                End If
                If m.HasAttribute("file") Then d.IsFile = CBit(m.GetAttribute("file").Equals("1"))
            End If

            ' The retry check uses the event id when there is one, and receiver 0 because the row
            ' belongs to the room. A known message stops here; a new one is echoed and logged.
            If m.HasAttribute("retry") Then

                Dim dt As DateTime = Now.ToUniversalTime

                If Not m.SelectSingleElement(GetType(x.Event)) Is Nothing Then
                    Dim ev As x.Event = m.SelectSingleElement(GetType(x.Event))
                    messageid = ev.Id
                End If


                If m.HasAttribute("dt") AndAlso Not String.IsNullOrEmpty(m.GetAttribute("dt")) Then dt = UTCFormatDate(m.GetAttribute("dt"))

                If CsvLog.CheckMessageExists(companyID, m.To.Bare, messageid, 0, dt) Then
                    Return
                Else
                    cUser.Send(m)
                End If
            End If


            Dim msg = m.Body
            Dim isReactedMessage As Boolean = False
            Dim isVotedMessage As Boolean = False

            ' The event id, if any, replaces the message id. msg becomes the rm or vm text for
            ' reactions and votes.
            isReactedMessage = CheckReactedMessage(m, messageid, msg)
            isVotedMessage = CheckVotedMessage(m, messageid, msg)

            ' Called with the room JID as To, so SaveReadMessage hands the acknowledgement on to
            ' SaveChatRoomReadMessage.
            If m.HasAttribute("ack") Then MakeAckMessageAndSend(companyID, m.From, m.To, messageid)

            If m.HasAttribute("fdescription") Then
                filedescription = m.GetAttribute("fdescription")
            End If

            ' save table name for delete, reaction, or voting message. It is required in UI for view messages.
            Dim tableName As String = String.Empty
            If isReactedMessage OrElse isVotedMessage OrElse BELREDOR.ValvaTec.Func.CBitToBoolean(d.IsDelete) Then
                If m.HasAttribute("mtable") Then tableName = m.GetAttribute("mtable")
            End If

            d.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
            d.MessageID = messageid
            ' The resource part of the room JID is stored as the display name. SendLogMessage
            ' rebuilds the From JID from the room key and this name.
            d.DisplayName = m.To.Resource
            d.Message = msg
            d.ReplyMessageID = replymessageid
            d.IsAcknowledgementMessage = CBit(requestAck)
            If m.HasAttribute(WebAPIConstant.NOTIFY) Then
                d.IsApiNotify = CBit(m.GetAttribute(WebAPIConstant.NOTIFY).Equals("1"))
                d.ApiColor = m.GetAttribute(WebAPIConstant.COLOR)
                If d.ApiColor Is Nothing Then d.ApiColor = String.Empty
                d.IsApiAlert = CBit("1".Equals(m.GetAttribute(WebAPIConstant.ALERT)))
                d.ApiTitle = m.GetAttribute(WebAPIConstant.TITLE)
                If d.ApiTitle Is Nothing Then d.ApiTitle = String.Empty
            End If

            If m.HasAttribute("fi") Then d.IsFile = CBit(m.GetAttribute("fi").Equals("1"))
            If m.HasAttribute("call") Then d.IsVoiceCall = CBit(m.GetAttribute("call").Equals("1"))
            If m.HasAttribute("rsid") Then d.RemoteServerID = m.GetAttribute("rsid")
            d.FileDescription = filedescription
            ' isreact is a presence test, so this can only set the flag, never clear it.
            If isreact Then d.IsRightsideNotify = CBit(isreact)
            d.IsHTML = CBit(ishtml)

            d.IsReactedMessage = CBit(isReactedMessage)
            d.TableName = tableName
            d.IsVotedMessage = CBit(isVotedMessage)

            ' Room rows go through AlwaysWriteLog, not through the per-user SaveLog path.
            CsvLog.AlwaysWriteLog(companyID, groupchatkey, d)

            ' The notification copies reuse the finished row, so they carry the same text, id and
            ' display name.
            LogAtNotificationUser(companyID, m, d)

        Catch ex As Exception
            AppendLog("*** Error in SaveChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' For a message with an atnotification attribute, writes an unread group-chat row flagged
    ''' IsAtNotification into the log of each user listed in dest. The display name joins croomname
    ''' and the sender's name with a dash, or is just the sender's name when there is no room name:
    ''' room Sales and sender Ann give Sales - Ann. SendLogMessage skips these rows when it replays
    ''' history.
    ''' </summary>
    Private Shared Sub LogAtNotificationUser(companyID As Integer, m As client.Message, logDetail As CsvLogDetails)
        Try
            If Not m.HasAttribute("atnotification") Then Exit Sub
            Dim dest As String = m.GetAttribute("dest")
            If String.IsNullOrEmpty(dest) Then Exit Sub
            ' Each dest entry is used whole as the user id; no dash suffix is split off here.
            Dim ds = dest.Split(";")

            Dim title = m.GetAttribute("croomname")
            Dim groupchatkey = m.To.Bare

            Dim displayname As String

            If Not ds Is Nothing Then
                If title Is Nothing Then title = String.Empty

                For Each d In ds
                    If Not String.IsNullOrEmpty(title) Then
                        displayname = String.Format("{0} - {1}", title, logDetail.DisplayName)
                    Else
                        displayname = logDetail.DisplayName
                    End If
                    ' Positional call. After the message id come isUnread True, isFile False, the
                    ' group key, isGroupChat True, and near the end isAtNotification True. The
                    ' sender id is 0, so the row is stored as an R row with UserID 0 and the
                    ' joined display name.
                    SaveLog(companyID, d, 0, d, logDetail.Message, logDetail.MessageID, True, False, groupchatkey, True, False, "", "", "", "", "", False, False, False, "", False, "", False, displayname, False, False, "", "", False, False, False, "", False, "", "", True, "", False)
                Next

            End If

        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a group message for each member in dest and once more for the sender. When the stanza
    ''' carries a delay child, it is logged only once, under the group id. Bodyless receipts go to
    ''' the group read log, and deletes are checked and echoed once. A subject marks a plugin
    ''' message whose text moves into the body. A replace child marks an edit or delete, and an ack
    ''' request writes GA rows before the content rows.
    ''' </summary>
    Private Shared Sub LogGroupMessage(cUser As BELREDOR.OMUser.User, m As client.Message)
        Try
            Dim dest As String
            Dim druis() As String
            Dim gid As Long
            Dim groupchatkey As String
            Dim fromID As Long
            Dim toName As String
            Dim isFile As Boolean
            Dim companyID As Long
            Dim messageID As String
            Dim nofrom As Boolean
            Dim isPlugin As Boolean
            Dim pluginID As String = String.Empty
            Dim isEdit As Boolean = False
            Dim isDelete As Boolean = False

            Dim replaceID As String = String.Empty
            Dim req_ack As Boolean
            Dim isVoice As Boolean
            Dim isFileVoice As Boolean
            Dim msgRSID As String = String.Empty
            Dim notifyuser As String

            Dim ishtml As Boolean
            Dim filedescription As String = String.Empty


            ' Same early exit as the room path: acknowledge flags are stored, reactions and votes
            ' go on, and other bodyless stanzas stop.
            If m.Body Is Nothing AndAlso Not m.SelectSingleElement(GetType(x.Event)) Is Nothing Then
                Dim xe As x.Event = m.SelectSingleElement(GetType(x.Event))
                If xe.Acknowledge OrElse xe.Acknowledged Then
                    SaveGroupChatReadMessage(m)
                End If
                If xe.Reacted OrElse xe.Voted Then
                Else
                    Exit Sub
                End If

            End If

            dest = m.GetAttribute("dest")
            groupchatkey = m.To.Bare
            isFile = m.HasAttribute("fi")
            toName = m.To.Resource
            druis = Nothing
            messageID = m.Id
            nofrom = m.HasAttribute("nofrom")
            Dim isreact As Boolean = m.HasAttribute("rightnotify")
            notifyuser = m.GetAttribute("atnotification")

            If Not m.From Is Nothing Then Long.TryParse(m.From.User, fromID)

            If m.HasAttribute("cid") Then
                companyID = m.GetAttribute("cid")
            End If

            ' The delete is checked only when the sender id is known. It is marked so it runs
            ' once, echoed, and not logged as a row. An already marked stanza goes on down the
            ' normal path.
            If m.HasAttribute("deleted") AndAlso Not m.HasAttribute("delprocessed") Then
                m.SetAttribute("delprocessed", 1)
                If Not m.SelectSingleElement("replace") Is Nothing Then messageID = m.SelectSingleElement("replace").GetAttribute("id")
                If fromID > 0 Then CsvLog.CheckCanDeleteMessage(companyID, fromID, messageID, m)
                cUser.Send(m)
                Exit Sub

            End If


            If m.HasAttribute("ishtml") Then ishtml = m.GetAttribute("ishtml").Equals("1")

            If m.HasAttribute("rid") Then replaceID = m.GetAttribute("rid")

            If Not dest Is Nothing Then druis = dest.Split(";")

            ' A subject turns this into a plugin message. The subject text is copied into the body
            ' so the rows store it, and pluginid is kept. SendLogMessage turns such rows back into
            ' a subject.
            If Not m.Subject Is Nothing Then
                isPlugin = True
                m.Body = m.Subject
                pluginID = m.GetAttribute("pluginid")
            End If

            If m.HasAttribute("fdescription") Then
                filedescription = m.GetAttribute("fdescription")
            End If

            If Not m.SelectSingleElement("replace") Is Nothing Then
                messageID = m.SelectSingleElement("replace").GetAttribute("id")
                If String.IsNullOrEmpty(m.Body) Then
                    isDelete = True
                Else
                    isEdit = True
                End If
                If m.HasAttribute("file") Then isFile = m.GetAttribute("file").Equals("1")
            End If

            If m.HasAttribute("call") Then isVoice = True
            If m.HasAttribute("pfi") Then isFileVoice = True

            ' The GA rows are written with the stanza or replace id, before CheckReactedMessage
            ' may switch messageID to the event id.
            If (m.HasAttribute("ack")) Then
                req_ack = m.GetAttribute("ack").Equals("1")
                MakeGroupChatAckMessageAndSend(companyID, m.From, m.To, messageID, dest)
            End If

            Dim sb As New Text.StringBuilder

            If m.HasAttribute("rsid") Then msgRSID = m.GetAttribute("rsid")

            Dim body = m.Body
            Dim isReactedMessage As Boolean = False
            Dim isVotedMessage As Boolean = False
            isReactedMessage = CheckReactedMessage(m, messageID, body)
            isVotedMessage = CheckVotedMessage(m, messageID, body)

            ' save table name for delete, reaction, or voting message. It is required in UI for view messages.
            Dim tableName As String = String.Empty
            If isReactedMessage OrElse isVotedMessage OrElse isDelete Then
                If m.HasAttribute("mtable") Then tableName = m.GetAttribute("mtable")
            End If

            ' A stanza with a delay child is stored once, in the log owned by the group id from
            ' the To user part. The group key and name come from the From JID, sender and receiver
            ' are 0, and no per-member rows are written.
            If Not m.SelectSingleElement("delay") Is Nothing Then

                gid = m.To.User
                groupchatkey = m.From.Bare
                toName = m.From.Resource
                SaveLog(companyID, gid, 0, 0, body, messageID, isFile:=isFile, groupChatKey:=groupchatkey, isGroupChat:=True,
                        isEdit:=isEdit, isDelete:=isDelete,
                        isRightsideNotify:=isreact, isVoiceCall:=isVoice, isPluginFile:=isFileVoice,
                        replyMessageID:=replaceID, isAcknowledgementMessage:=req_ack, fileDescription:=filedescription,
                        isHtml:=ishtml, fromName:=toName, isReactedMessage:=isReactedMessage,
                        tableName:=tableName, isVotedMessage:=isVotedMessage)
                Exit Sub
            End If

            If Not druis Is Nothing AndAlso druis.Count > 0 Then

                ' Each entry is id-flag, and the flag goes to the seventh SaveLog argument,
                ' isUnread, so 12-0 is unread for 12 and 12-1 is read. Each parsed id, including 0
                ' from text that does not parse, is added to the sender's list, but only ids above
                ' 0 get a row.
                For Each d In druis

                    ' some time client is sending an empty entry like "key-;"
                    ' so lets check
                    If String.IsNullOrEmpty(d) Then Continue For
                    Dim unm As Boolean = False
                    Dim info() As String = d.Split("-")
                    Dim usr As Long
                    Long.TryParse(info(0), usr)

                    sb.AppendFormat("{0};", usr)
                    If info.Length > 1 Then unm = info(1).Equals("0")

                    If usr > 0 Then SaveLog(companyID, usr, fromID, usr, body, messageID, unm, isFile:=isFile, groupChatKey:=groupchatkey, isGroupChat:=True, pluginID:=pluginID, isEdit:=isEdit, isDelete:=isDelete, fromName:=toName, isGroupChatSubject:=isPlugin, isRightsideNotify:=isreact, isVoiceCall:=isVoice, isPluginFile:=isFileVoice, replyMessageID:=replaceID, isAcknowledgementMessage:=req_ack, atNotificationUser:=notifyuser, fileDescription:=filedescription, isHtml:=ishtml, remoteServerID:=msgRSID, isReactedMessage:=isReactedMessage, tableName:=tableName, isVotedMessage:=isVotedMessage)
                Next
                ' Drops the trailing semicolon, so dest 12-0;15-1; gives the list 12;15 for the
                ' sender's row.
                If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
            End If

            ' nofrom suppresses the sender's own copy, and so does a missing or non-numeric From.
            If fromID > 0 AndAlso Not nofrom Then SaveLog(companyID, fromID, fromID, sb.ToString, body, messageID, isFile:=isFile, groupChatKey:=groupchatkey, isGroupChat:=True, isEdit:=isEdit, isDelete:=isDelete, fromName:=toName, isRightsideNotify:=isreact, isVoiceCall:=isVoice, isPluginFile:=isFileVoice, replyMessageID:=replaceID, isAcknowledgementMessage:=req_ack, fileDescription:=filedescription, isHtml:=ishtml, remoteServerID:=msgRSID, isReactedMessage:=isReactedMessage, tableName:=tableName, isVotedMessage:=isVotedMessage)

        Catch ex As Exception
            AppendFile("*** Error in LogGroupMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exception guard around LogStarredMessage.
    ''' </summary>
    Private Shared Sub ThreadLogStarredMessage(m As client.Message)
        Try
            LogStarredMessage(m)


        Catch ex As Exception
            AppendFile("*** Error in ThreadLogStarredMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or removes a starred message in the star log of the user who starred it. A body means
    ''' star: the row keeps the original message time from dt, the star time, the type from mtype,
    ''' and room fields when the target is on a conference server. An empty body means unstar: the
    ''' star row is deleted by stanza id and dt, and an SR activity row records the removal. Without
    ''' a usable dt, the message time stays 1/1/1900.
    ''' </summary>
    Private Shared Sub LogStarredMessage(m As client.Message)
        Try
            Dim startLog As CsvStarLogDetails
            Dim companyID As Long
            Dim groupchatkey As String = String.Empty
            Dim isGroupchat As Boolean

            Dim isFile As Boolean = m.HasAttribute("fi")
            Dim displayname As String = String.Empty

            Dim messageID As String = m.Id

            ' mtype becomes the star row's Type and is replayed as mtype by SendStarredMessage.
            Dim messageType As String = m.GetAttribute("mtype")

            Dim messageDate As String = m.GetAttribute("dt")
            Dim dt As DateTime = #1/1/1900#

            If Not String.IsNullOrEmpty(messageDate) Then dt = ConvertDateString(messageDate).ToUniversalTime

            If m.HasAttribute("cid") Then
                companyID = m.GetAttribute("cid")
            End If

            Dim fromUserID As Long = m.From.User
            Dim toUserid As Long
            Dim isTeam As Boolean

            ' chatroom marks a team room. It is stored as IsChatRoom and sent back as the chatroom
            ' attribute by SendStarredMessage.
            If m.HasAttribute("chatroom") Then isTeam = True

            ' Room targets store the room key and the resource name, with receiver 0. Personal
            ' targets store the To user id.
            If m.To.Server.Contains("conference.") Then
                groupchatkey = m.To.Bare
                displayname = m.To.Resource
                toUserid = 0
                isGroupchat = True
            Else
                toUserid = m.To.User
            End If

            If m.Body Is Nothing OrElse String.IsNullOrEmpty(m.Body) Then
                CsvLog.DeleteStarMessageLog(companyID, fromUserID, m.Id, CDate(messageDate))

                ' Write to activity log
                Dim activitylog As New CsvMessageActivityLogDetails()
                activitylog.MessageID = messageID
                activitylog.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
                activitylog.UserID = toUserid
                activitylog.GroupChatKey = groupchatkey
                ' CTableName derives the table name from the message date only when dt gave a date
                ' after 1900.
                If dt.Year > 1900 Then activitylog.TableName = CTableName(dt)
                CsvLog.WriteMessageActivityLog(companyID, fromUserID, "SR", activitylog)
            Else

                startLog = New CsvStarLogDetails
                startLog.MessageCreatedTime = ToStandardDateString(dt)
                startLog.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
                startLog.UserID = toUserid
                startLog.Type = messageType
                startLog.DisplayName = displayname
                startLog.Message = m.Body
                startLog.MessageID = m.Id
                startLog.IsFile = CBit(isFile)
                startLog.GroupChatKey = groupchatkey
                startLog.IsGroupChat = CBit(isGroupchat)
                startLog.IsChatRoom = CBit(isTeam)
                CsvLog.WriteStarMessageLog(companyID, fromUserID, startLog)
            End If


        Catch ex As Exception
            AppendFile("*** Error in LogStarredMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a whole stanza as an offline message through gLS.AddOfflineMessage. Room traffic is
    ''' skipped: a From or To JID whose text contains chatroom or conference. ends the call. A
    ''' stanza with neither a sender id nor a receiver id is skipped as well. The queued text is the
    ''' full serialized stanza, which SendOfflineMessage later deserializes and sends.
    ''' </summary>
    Private Shared Sub LogOfflineMessage(m As client.Message)

        Try

            Dim offMsg As New BELREDOR.CALTANIA.DTO.OfflineMessage
            Dim cmd As Commands.CAD

            If Not m.From Is Nothing AndAlso Not m.From.User Is Nothing Then
                If m.From.ToString.Contains("chatroom") OrElse
                            m.From.ToString.Contains("conference.") Then
                    ' Do Nothing for ChatRoom because we will not do Offline Log for ChatRoom
                    Exit Sub
                Else
                    offMsg.FromID = m.From.User
                End If
            End If

            If Not m.To Is Nothing AndAlso Not m.To.User Is Nothing Then
                If m.To.ToString.Contains("chatroom") OrElse
                            m.To.ToString.Contains("conference.") Then
                    ' Do Nothing for ChatRoom because we will not do Offline Log for ChatRoom
                    Exit Sub
                Else
                    offMsg.ToID = m.To.User
                End If
            End If

            ' FromID and ToID stay 0 when the JIDs are missing or have no user part.
            If offMsg.FromID = 0 AndAlso offMsg.ToID = 0 Then
                Exit Sub
            End If

            If m.HasAttribute("cmd") Then cmd = Convert.ToInt32(m.GetAttribute("cmd"))

            ' The full XML text is stored; SendOfflineMessage changes only dest and sid when it
            ' sends it again.
            offMsg.Message = m.ToString
            offMsg.MessageDate = ToStandardDateString(Now.ToUniversalTime)

            ' For the user-category command, the entry is also marked as a client update, keyed by
            ' the file name without folder or extension. For example, a file attribute of
            ' files/abc.zip gives abc.
            If cmd = CAD.CMD_UPDATE_USER_CATEGORY Then
                offMsg.IsUpdateClient = True
                offMsg.ClientKey = IO.Path.GetFileNameWithoutExtension(m.GetAttribute("file"))
            End If


            gLS.AddOfflineMessage(offMsg)

        Catch ex As Exception
            AppendFile("*** Error in LogOfflineMessage (" & m.ToString & ") :" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Answers whether a user has unread messages in a group, with one offline-log read for the
    ''' company, the group (from the To user part) and the user (from the From user part). Swap
    ''' exchanges To and From so the stanza goes back to the asker. available=1 is set when at least
    ''' one entry was found; otherwise the stanza returns without it.
    ''' </summary>
    Private Shared Sub CheckUnreadMessageExists(CUser As LApplicationServer, m As client.Message)

        Try

            Dim cid As Long = m.GetAttribute("cid")
            Dim groupchatkey As Long = m.To.User
            Dim userid As Long = m.From.User
            Dim d As List(Of CsvLogDetails)

            d = CsvLog.ReadAllOfflineMessage(cid, groupchatkey, userid, 1, False)
            m.Swap()

            If Not d Is Nothing AndAlso d.Count > 0 Then m.SetAttribute("available", "1")
            CUser.Send(m)

        Catch ex As Exception
            AppendFile("*** Error in LogOfflineMessage (" & m.ToString & ") :" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Exception guard around SaveNotes.
    ''' </summary>
    Private Shared Sub ThreadSaveNotes(m As client.Message)
        Try
            SaveNotes(m)

        Catch ex As Exception
            AppendFile("*** Error in ThreadSaveNotes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a note: the title from title, the text from the body, and a revision stamped with the
    ''' dname attribute and the current UTC time. A missing or non-numeric cid or nid becomes 0
    ''' through TryParse.
    ''' </summary>
    Private Shared Sub SaveNotes(m As client.Message)
        Try
            Dim dtlog As CsvNotesLogDetails
            Dim dtrevision As RevisionNote
            Dim userid As Long
            Dim companyID As Long
            Dim noteID As Long

            dtlog = New CsvNotesLogDetails
            dtrevision = New RevisionNote

            userid = m.From.User

            Long.TryParse(m.GetAttribute("cid"), companyID)
            Long.TryParse(m.GetAttribute("nid"), noteID)

            dtlog.Title = m.GetAttribute("title")
            dtlog.Details = m.Body
            dtrevision.ModifiedBy = m.GetAttribute("dname")
            dtrevision.ModifiedDate = ToStandardDateString(Now.ToUniversalTime)

            CsvLog.WriteNotesLog(companyID, noteID, dtlog, dtrevision)

        Catch ex As Exception
            AppendFile("*** Error in SaveReadMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each queued offline message of user dest on the application server connection, then
    ''' echoes the request. Each stored stanza is deserialized, its dest attribute removed, and the
    ''' request's sid copied onto it. Entries that do not deserialize are skipped. The echo goes out
    ''' even when nothing was queued.
    ''' </summary>
    Private Shared Sub SendOfflineMessage(CUser As LApplicationServer, dest As Integer, msg As client.Message)
        Dim offMsg As client.Message
        Dim ds As List(Of OfflineMessage)
        Dim skey As String
        Try
            offMsg = New client.Message
            Dim j As Jid = CreateJID(FormatUserKey(CUser.Key, dest))

            skey = msg.GetAttribute("sid")

            ds = gLS.GetOfflineMessage(dest, False)

            If Not ds Is Nothing AndAlso ds.Count > 0 Then

                For Each d As OfflineMessage In ds
                    offMsg = DeSerializeElement(d.Message)
                    If Not offMsg Is Nothing Then
                        offMsg.RemoveAttribute("dest")
                        offMsg.SetAttribute("sid", skey)
                        CUser.Send(offMsg)
                    End If
                Next
            End If
            CUser.Send(msg)

        Catch ex As Exception
            AppendFile($"*** Error in SendOfflineMessage: {dest}, {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Answers a history request with one stanza per log row, then a CMD_GETLOG summary carrying
    ''' the total count, the matched flag and the last message ids. For rooms (chatroom attribute),
    ''' mid holds one entry per room and each room's log is read. Otherwise the requester's own log
    ''' is read, queued offline messages are merged in, and rows found in the offline id list are
    ''' marked unread. Attributes pick filters: mday, the tmsg count, a peer or call room in To, dt
    ''' and tdt dates, mcnt for a count-only answer, and offline for unread rows only.
    ''' </summary>
    Private Shared Sub SendLogMessage(CUser As LApplicationServer, logMessage As client.Message)

        Dim msg As client.Message
        Dim cid, uid As Integer
        Dim druid, tmp As String
        Dim lmday As Short
        Dim toUserID As Long
        Dim info() As String = Nothing

        Dim typeMessage As Short
        Dim fromJID, toJID As Jid
        Dim uidsRead As String
        Dim fromID As String
        Dim callGroupChatKey As String
        Dim file_included As Boolean
        Dim isOffline As Boolean
        Dim order_by As String
        Dim createDate As DateTime


        Dim fromDate, toDate As DateTime
        Dim isGroupChat As Boolean
        Dim isSender As Boolean
        Dim isRestent As Boolean
        Dim hasMessageCount As Boolean
        Dim syncLog As Boolean = False
        Dim isCallLog As Boolean
        Dim isSync As Boolean
        Try

            If logMessage.From Is Nothing Then Exit Sub

            ' A user part starting with T is a new-flow id. The JID is rebuilt without the T for
            ' reading logs, and such users read the log as receivers, since isSender is turned
            ' off.
            Dim newflowuserid As Boolean = logMessage.From.User.StartsWith("T")

            druid = String.Empty
            uidsRead = String.Empty
            tmp = String.Empty
            fromJID = logMessage.From
            ' Replies go to the From JID exactly as received, T prefix included, while the log
            ' reads use fromJID.
            toJID = logMessage.From
            fromID = logMessage.From.Bare

            isGroupChat = logMessage.HasAttribute("chatroom")
            createDate = Now.ToUniversalTime
            isSender = Not newflowuserid
            order_by = String.Empty
            fromDate = #1/1/1900#
            callGroupChatKey = String.Empty

            ' For T42@host/r the substring gives 42@host/r, so uid becomes 42.
            If newflowuserid Then fromJID = CreateJID(logMessage.From.ToString.Substring(1))

            uid = fromJID.User

            ' For a one-to-one request, To may name a peer, whose numeric id filters the log, or a
            ' conference room, which selects the call-log rows for that room key.
            If Not isGroupChat Then
                If Not logMessage.To Is Nothing AndAlso Not logMessage.To.ToString.Contains("chatroom") Then
                    Long.TryParse(logMessage.To.User, toUserID)

                    If logMessage.To.ToString.Contains("conference.") Then
                        callGroupChatKey = logMessage.To.Bare
                        isCallLog = True
                    End If
                End If
            End If

            If logMessage.HasAttribute("sid") Then tmp = logMessage.GetAttribute("sid")
            If logMessage.HasAttribute("cid") Then cid = logMessage.GetAttribute("cid")
            If logMessage.HasAttribute("offline") Then isOffline = logMessage.GetAttribute("offline").Equals("1")
            If logMessage.HasAttribute("mid") Then druid = logMessage.GetAttribute("mid")

            ' client is requesting for particular message
            ' this one will override the mid
            If logMessage.HasAttribute("amid") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("amid")) Then
                druid = logMessage.GetAttribute("amid")
            End If

            If String.IsNullOrEmpty(druid) Then druid = String.Empty

            ' mday and tmsg are parsed into Short variables through Integer.TryParse; they stay 0
            ' when missing or not numeric.
            If logMessage.HasAttribute("mday") Then Integer.TryParse(logMessage.GetAttribute("mday"), lmday)

            ' os=win sets file_included, which enables the offline-only shortcut and the 500-row
            ' cut further down.
            If logMessage.HasAttribute("os") AndAlso logMessage.GetAttribute("os") = "win" Then
                file_included = True
            End If

            If logMessage.HasAttribute("tmsg") Then Integer.TryParse(logMessage.GetAttribute("tmsg"), typeMessage)

            ' mcnt asks only for counts and last ids, and it also turns isSender off.
            If logMessage.HasAttribute("mcnt") Then
                isSender = False
                hasMessageCount = True
            End If

            ' synclog is echoed back as synclog=1 on every row and on the summary.
            If logMessage.HasAttribute("synclog") Then isRestent = True

            ' dt is the upper time bound, defaulting to now. tdt is the lower bound for personal
            ' logs.
            If logMessage.HasAttribute("dt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("dt")) Then createDate = UTCFormatDate(logMessage.GetAttribute("dt"))
            If logMessage.HasAttribute("tdt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("tdt")) Then fromDate = UTCFormatDate(logMessage.GetAttribute("tdt"))
            If logMessage.HasAttribute("orderby") Then order_by = logMessage.GetAttribute("orderby")

            ' Splitting an empty mid gives one empty item, so the loop still runs once, and an
            ' empty request reads the latest rows.
            Dim items() As String = druid.Split(";")

            ' Any specific filter makes this a search. That changes the cmd values on the rows,
            ' adds searchlog to the summary, and leaves out lastmsgid and lastsyncid for rooms.
            If lmday > 0 OrElse
               typeMessage > 0 OrElse
               toUserID > 0 OrElse
               isCallLog Then
                syncLog = True
            End If

            Dim dt As List(Of CsvLogDetails) = Nothing
            Dim c As CompanyLog = CompanyLogCollection.GetCompanyLog(cid)
            Dim totalCount As Long = 0

            Dim isDesc As Boolean

            Dim sb As New Text.StringBuilder

            ' isDesc is the company's IsSaveLog flag. When the company is unknown or does not save
            ' logs, the personal branch reads no log rows and only merges offline messages.
            If Not c Is Nothing Then isDesc = c.IsSaveLog
            For Each u In items

                Dim msgAtLocal As Boolean = False

                Select Case True

                    ' groupchatkey|msgid|lastmsgid|fromdate|todate
                    Case isGroupChat

                        Dim rid As String = String.Empty

                        If String.IsNullOrEmpty(u) Then

                            Continue For
                        End If

                        info = u.Split("|")

                        Dim rcount As Int16 = typeMessage

                        ' An empty second field asks for the latest rows: msgAtLocal is set and
                        ' the count defaults to 20 unless tmsg gave one. For example, an entry
                        ' Room1| reads the 20 newest rows of Room1.
                        If info.Length > 1 Then

                            rid = info(1)
                            If String.IsNullOrEmpty(info(1)) Then
                                msgAtLocal = True
                                If rcount = 0 Then rcount = 20
                            End If
                        End If

                        ' The dates are reset for each room, so the request's tdt does not apply
                        ' here. Only the fourth and fifth fields of the entry set the range.
                        fromDate = #1/1/1900#
                        toDate = #1/1/1900#

                        If info.Length > 2 Then
                            ' A non-empty third field overrides the message id taken from the
                            ' second field.
                            If Not String.IsNullOrEmpty(info(2)) Then rid = info(2)
                            If info.Length > 3 AndAlso Not String.IsNullOrEmpty(info(3)) Then fromDate = UTCFormatDate(info(3))
                            If info.Length > 4 AndAlso Not String.IsNullOrEmpty(info(4)) Then toDate = UTCFormatDate(info(4))

                        End If
                        dt = CsvLog.ReadLog(cid, info(0), rid, lmday, rcount, toUserID, createDate, msgAtLocal, isSync, fromDate, "", toDate)

                    Case Else

                        If isDesc Then

                            msgAtLocal = False

                            ' The requester's offline id list is read first, so both the default
                            ' count and the unread marks can use it.
                            Dim offlineMsgs As List(Of CsvMessageOfflineLogDetails) = CsvLog.ReadAllOfflineMessageIDLogs(cid, uid, isSender)

                            ' A plain request with no filters reads the latest 20 rows, or as many
                            ' as there are offline ids when that is more. With 35 offline ids, the
                            ' count becomes 35.
                            If String.IsNullOrEmpty(u) AndAlso lmday = 0 AndAlso
                               toUserID = 0 AndAlso typeMessage = 0 AndAlso Not isCallLog Then
                                msgAtLocal = True
                                typeMessage = 20
                                If Not offlineMsgs Is Nothing Then
                                    Dim ocount As Int16 = offlineMsgs.Count
                                    If ocount > typeMessage Then typeMessage = ocount
                                End If
                            End If

                            If Not String.IsNullOrEmpty(u) OrElse lmday > 0 OrElse toUserID > 0 OrElse typeMessage > 0 OrElse isCallLog Then
                                dt = CsvLog.ReadLog(cid, uid, u, lmday, typeMessage, toUserID, createDate, msgAtLocal, isSync, fromDate, callGroupChatKey, #1/1/1900#)
                            End If

                            ' lets check offline message. if found any offline message in read log, mark it as unread
                            If Not dt Is Nothing AndAlso dt.Count > 0 AndAlso
                                Not offlineMsgs Is Nothing AndAlso offlineMsgs.Count > 0 Then

                                ' A request with no id for one day (mday=1) from a win client
                                ' keeps only the offline rows and stops being a search.
                                If String.IsNullOrEmpty(u) AndAlso lmday = 1 Then
                                    If file_included Then
                                        isOffline = True
                                        syncLog = False

                                    End If
                                End If

                                ' Rows whose id is in the offline list get IsUnread "2", a marker
                                ' separate from the stored flag. Such rows are sent as unread but
                                ' are not rewritten as read after sending.
                                Dim mids() As String = (From offLog As CsvMessageOfflineLogDetails In offlineMsgs Select offLog.MessageID).ToArray
                                If Not mids Is Nothing AndAlso mids.Count > 0 Then
                                    Dim ls = dt.Where(Function(log) mids.Contains(log.MessageID)).ToList
                                    If Not ls Is Nothing AndAlso ls.Count > 0 Then
                                        For Each l In ls
                                            l.IsUnread = "2"
                                        Next
                                    End If
                                End If
                            End If
                        End If

                        If Not dt Is Nothing Then
                            If isOffline Then
                                ' Offline mode keeps only the rows marked 2 above.
                                dt.RemoveAll(Function(log) log.IsUnread <> "2")
                            Else
                                ' A win client asking for more than 500 rows gets none from the
                                ' log, and isSync is cleared. Offline messages are still merged
                                ' below.
                                If dt.Count > 500 Then
                                    If file_included Then
                                        dt = Nothing
                                        isSync = False
                                    End If
                                End If
                            End If
                        End If

                        ' Offline messages are merged for each personal request, even when the log
                        ' read returned nothing.
                        Dim s = CsvLog.ReadAllOfflineMessage(cid, uid, 0, 0, isSender)
                        If Not s Is Nothing AndAlso s.Count > 0 Then dt = gIStoreLog.MergeOfflineMessages(dt, s)

                End Select

                ' Nothing to send for this item; the summary still goes out after the loop.
                If dt Is Nothing Then
                    Continue For
                End If

                If dt.Count > 0 Then
                    totalCount += dt.Count
                    If order_by = "desc" Then dt.Reverse()

                    If syncLog OrElse hasMessageCount Then

                        ' Count-only mode takes the last row id and sends no rows. A personal
                        ' request stops after the first item with rows. A room adds
                        ' key|lastid|running total; and moves on to the next room.
                        If hasMessageCount Then

                            If dt.Count > 0 Then uidsRead = dt(dt.Count - 1).MessageID

                            If Not isGroupChat Then Exit For

                            sb.AppendFormat("{0}|{1}|{2};", info(0), uidsRead, totalCount)
                            Continue For
                        End If
                    End If

                    ' matched is 1 when isSync is set after the reads, and only rows that are not
                    ' unread carry the matched attribute.
                    Dim matched As Int16 = BELREDOR.ValvaTec.Func.CBit(isSync)

                    For Each dtk As CsvLogDetails In dt
                        Try

                            ' At-notification copies written by LogAtNotificationUser are not
                            ' replayed and are taken out of the total.
                            If CBoolean(dtk.IsAtNotification) Then
                                totalCount -= 1
                                Continue For
                            End If

                            Dim unreadMsg As Boolean = False
                            Dim isUnread As Boolean

                            ' Marker 2 means the row came from the offline list. It is sent as
                            ' unread and kept out of the rewrite after sending.
                            If dtk.IsUnread = "2" Then
                                isUnread = True
                                unreadMsg = True
                            Else
                                isUnread = CBoolean(dtk.IsUnread)
                            End If

                            Dim isDelivered As Boolean = CBoolean(dtk.IsDelivered)
                            Dim isReactedMessage As Boolean = CBoolean(dtk.IsReactedMessage)
                            Dim isVoteMessage As Boolean = CBoolean(dtk.IsVotedMessage)

                            msg = New client.Message With {
                                .Type = MessageType.Signal
                            }
                            msg.Id = dtk.MessageID
                            uidsRead = dtk.MessageID
                            msg.Body = dtk.Message

                            If Not String.IsNullOrEmpty(dtk.ReplyMessageID) Then msg.SetAttribute("rid", dtk.ReplyMessageID)

                            If matched = 1 Then
                                If Not isUnread Then msg.SetAttribute("matched", matched)
                            End If

                            ' Room rows come from the room key and the stored display name, go to
                            ' the requester, and carry chatroom=1.
                            If isGroupChat Then
                                msg.Type = MessageType.GroupMessage
                                msg.From = CreateJID(info(0), dtk.DisplayName)
                                msg.To = fromJID
                                msg.SetAttribute("chatroom", "1")
                                If CBoolean(dtk.IsRightsideNotify) Then msg.SetAttribute("rightnotify", "1")

                            ElseIf dtk.Type.Equals("S") Then

                                ' S rows were sent by the requester, so From is the requester and
                                ' To is rebuilt from the stored peer id and server key.
                                msg.From = fromJID
                                msg.To = CreateJID(dtk.UserID, dtk.FromServerKey, "")
                            Else
                                ' R rows normally come from the stored peer. A row with peer id 0
                                ' and a display name, as written for a custom message with no
                                ' sender, sends the name in dname and no From.
                                If Val(dtk.UserID) = 0 AndAlso Not String.IsNullOrEmpty(dtk.DisplayName) Then
                                    msg.SetAttribute("dname", dtk.DisplayName)
                                Else
                                    msg.From = CreateJID(dtk.UserID, dtk.FromServerKey, "")
                                End If

                                msg.To = fromJID
                            End If
                            If Not String.IsNullOrEmpty(tmp) Then msg.SetAttribute("sid", tmp)

                            ' API notification rows get notify=1 with the OTR attribute set to 0,
                            ' plus color, alert and title when they were stored.
                            If CBoolean(dtk.IsApiNotify) Then
                                msg.SetAttribute(WebAPIConstant.NOTIFY, "1")
                                msg.SetAttribute(WebAPIConstant.OTR, "0")

                                If Not String.IsNullOrEmpty(dtk.ApiColor) Then
                                    msg.SetAttribute(WebAPIConstant.COLOR, dtk.ApiColor)
                                End If

                                msg.SetAttribute(WebAPIConstant.ALERT, dtk.IsApiAlert)
                                If Not String.IsNullOrEmpty(dtk.ApiTitle) Then
                                    msg.SetAttribute(WebAPIConstant.TITLE, dtk.ApiTitle)
                                End If
                            End If


                            ' The peer attribute is sent only on rows that are not unread.
                            If Not isUnread AndAlso CBoolean(dtk.IsPeer) Then
                                msg.SetAttribute("peer", "1")
                            End If

                            If Not String.IsNullOrEmpty(dtk.RemoteServerID) Then
                                msg.SetAttribute("rsid", dtk.RemoteServerID)
                            End If

                            ' Custom-message rows are replayed as CMD_NEWMESSAGE. Read rows also
                            ' get cmd2 CMD_SENTMESSAGE, and unread rows get offmsg=1. Mail type A
                            ' sends only mail=A; any other type sends the subject and the to and
                            ' cc lists and names.
                            If CBoolean(dtk.IsCustomMessage) Then
                                msg.Type = MessageType.CustomMessage
                                If isUnread Then
                                    msg.SetAttribute("offmsg", "1")
                                End If
                                If dtk.MailType.Equals("A") Then
                                    msg.SetAttribute("mail", "A")
                                Else
                                    msg.SetAttribute("mail", "")
                                    msg.SetAttribute("sub", dtk.MailSubject)

                                    If Not String.IsNullOrEmpty(dtk.MailToUsers) Then msg.SetAttribute("tou", dtk.MailToUsers)
                                    If Not String.IsNullOrEmpty(dtk.MailCCUsers) Then msg.SetAttribute("cc", dtk.MailCCUsers)
                                    If Not String.IsNullOrEmpty(dtk.MailToNames) Then msg.SetAttribute("toname", dtk.MailToNames)
                                    If Not String.IsNullOrEmpty(dtk.MailCCNames) Then msg.SetAttribute("ccname", dtk.MailCCNames)
                                End If
                                If Not String.IsNullOrEmpty(dtk.FilesAttached) Then msg.SetAttribute("files", dtk.FilesAttached)
                                If Not String.IsNullOrEmpty(dtk.AutoClose) Then msg.SetAttribute("close", dtk.AutoClose)
                                msg.SetAttribute("messageid", dtk.MessageID)
                                msg.SetAttribute("pluginid", dtk.PluginID)

                                msg.SetAttribute("cmd", Commands.CAD.CMD_NEWMESSAGE)
                                If Not isUnread Then msg.SetAttribute("cmd2", Commands.CAD.CMD_SENTMESSAGE)
                            Else
                                ' Group rows from a personal log: unread ones get offmsg, read
                                ' ones get a sent cmd (the search variant when syncLog is set),
                                ' and gckey carries the group key.
                                If CBoolean(dtk.IsGroupChat) Then

                                    msg.Type = MessageType.GroupMessage
                                    If Not String.IsNullOrEmpty(dtk.DisplayName) Then msg.From = CreateJID(dtk.GroupChatKey, dtk.DisplayName)

                                    If isUnread Then
                                        msg.SetAttribute("offmsg", "1")
                                    Else
                                        If syncLog Then
                                            msg.SetAttribute("cmd", Commands.CAD.CMD_SYNC_SINGLE_SENT_MESSAGE)
                                        Else
                                            msg.SetAttribute("cmd", Commands.CAD.CMD_SENTMESSAGE)
                                        End If
                                    End If

                                    msg.SetAttribute("gckey", dtk.GroupChatKey)
                                    If CBoolean(dtk.IsRightsideNotify) Then
                                        msg.SetAttribute("rightnotify", "1")
                                    Else
                                        ' Rows stored from a plugin subject are turned back: the
                                        ' text becomes the subject and the body is cleared.
                                        If CBoolean(dtk.IsGroupChatSubject) Then

                                            msg.Subject = dtk.Message
                                            msg.Body = Nothing
                                            If Not String.IsNullOrEmpty(dtk.PluginID) Then msg.SetAttribute("pluginid", dtk.PluginID)
                                        End If
                                    End If

                                    If CBoolean(dtk.IsFile) Then msg.SetAttribute("fi", 1)
                                    If CBoolean(dtk.IsPluginFile) Then msg.SetAttribute("pfi", 1)

                                Else

                                    ' One-to-one file rows always get a sent cmd, even when
                                    ' unread, and never offmsg.
                                    If CBoolean(dtk.IsFile) Then
                                        If syncLog Then
                                            msg.SetAttribute("cmd", Commands.CAD.CMD_SYNC_SINGLE_SENT_MESSAGE)
                                        Else
                                            msg.SetAttribute("cmd", Commands.CAD.CMD_SENTMESSAGE)
                                        End If
                                        msg.SetAttribute("fi", 1)
                                    Else

                                        If isUnread Then
                                            msg.SetAttribute("offmsg", "1")
                                        Else
                                            If syncLog Then
                                                msg.SetAttribute("cmd", Commands.CAD.CMD_SYNC_SINGLE_SENT_MESSAGE)
                                            Else
                                                msg.SetAttribute("cmd", Commands.CAD.CMD_SENTMESSAGE)
                                            End If
                                        End If
                                    End If

                                End If

                            End If

                            If Not String.IsNullOrEmpty(dtk.FileDescription) Then msg.SetAttribute("fdescription", dtk.FileDescription)
                            If CBoolean(dtk.IsAcknowledgementMessage) Then msg.SetAttribute("ack", "1")
                            If CBoolean(dtk.IsVoiceCall) Then msg.SetAttribute("call", "1")

                            If CBoolean(dtk.IsHTML) Then msg.SetAttribute("ishtml", "1")

                            ' Edits and deletes are sent as a replace child holding the message
                            ' id. The id attribute is removed so only the replace names the
                            ' message.
                            If CBoolean(dtk.IsEdit) OrElse CBoolean(dtk.IsDelete) Then
                                msg.XReplace = New BELREDOR.Packet.protocol.advanced.MessageReplace
                                msg.XReplace.Id = dtk.MessageID
                                msg.RemoveAttribute("id")

                            ElseIf isReactedMessage OrElse isVoteMessage OrElse isDelivered Then
                                ' Reactions, votes and delivered receipts are sent as an event
                                ' only: children are removed and the event takes the message id.
                                ' Reactions and votes also move their text into rm or vm and drop
                                ' the body.
                                msg.RemoveAllChildNodes()
                                msg.XEvent = New x.Event

                                If isReactedMessage OrElse isVoteMessage Then

                                    If isReactedMessage Then
                                        msg.XEvent.Reacted = True
                                        msg.SetAttribute("rm", dtk.Message)
                                    ElseIf isVoteMessage Then
                                        msg.XEvent.Voted = True
                                        msg.SetAttribute("vm", dtk.Message)
                                    End If

                                    msg.Body = Nothing

                                    If Not String.IsNullOrEmpty(dtk.TableName) Then msg.SetAttribute("mtable", dtk.TableName)
                                Else
                                    msg.XEvent.Displayed = True
                                End If
                                msg.XEvent.Id = dtk.MessageID
                            End If


                            ' f carries the requester's bare JID as received.
                            msg.SetAttribute("f", fromID)
                            If isRestent Then msg.SetAttribute("synclog", 1)
                            Dim outdate As DateTime

                            ConvertDateTimeStringAndAssign(dtk.CreatedTime, outdate)

                            ' A time that parses to a year before 1900 is tried again without its
                            ' first character, since Substring(1, 1) joined with Substring(2)
                            ' equals Substring(1).
                            If outdate.Year < 1900 Then
                                dtk.CreatedTime = dtk.CreatedTime.Substring(1, 1) & dtk.CreatedTime.Substring(2)
                                ConvertDateTimeStringAndAssign(dtk.CreatedTime, outdate)
                            End If

                            ' dt is set only when the parsed value has a year above 1.
                            If outdate.Year > 1 Then msg.SetAttribute("dt", UTCFormatDate(outdate.ToLocalTime.ToUniversalTime))

                            CUser.Send(msg)

                            ' Stored unread rows, other than offline-marked, secure or delivered
                            ' ones, are rewritten with IsUnread cleared once they are sent, so the
                            ' next request returns them as read.
                            If isUnread AndAlso Not unreadMsg AndAlso Not CBoolean(dtk.IsSecure) AndAlso Not isDelivered Then
                                dtk.IsUnread = String.Empty
                                CsvLog.WriteLog(cid, uid, dtk)
                            End If
                        Catch ex As Exception
                            AppendFile("SendLogMessage-Loop: " & ex.Message)
                        End Try
                    Next

                    If isGroupChat Then
                        ' One entry per room: key|lastid|row count|matched. They are joined into
                        ' lastmsgid on the summary.
                        sb.AppendFormat("{0}|{1}|{2}|{3};", info(0), uidsRead, dt.Count, BELREDOR.ValvaTec.Func.CBit(isSync))
                    End If
                End If
            Next

            ' The summary goes to the From JID as received; its From is the request's To when
            ' there is one.
            msg = New client.Message
            msg.Id = logMessage.Id
            msg.Type = MessageType.CustomMessage
            msg.To = toJID
            If Not logMessage.To Is Nothing Then msg.From = logMessage.To
            msg.SetAttribute("cmd", CAD.CMD_GETLOG)
            msg.SetAttribute("tcnt", totalCount)
            msg.SetAttribute("matched", BELREDOR.ValvaTec.Func.CBit(isSync))

            If syncLog Then msg.SetAttribute("searchlog", "1")

            If hasMessageCount Then msg.SetAttribute("mcnt", "1")

            If isGroupChat Then

                ' Only a room request that is not a search gets lastmsgid and lastsyncid;
                ' lastsyncid echoes the mid or amid text.
                If Not syncLog Then
                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 1, 1)
                        msg.SetAttribute("lastmsgid", sb.ToString)
                    End If
                    msg.SetAttribute("lastsyncid", druid)
                End If

            Else

                ' When a sync matched but no row was sent, the last id falls back to the first
                ' comma-separated part of the requested ids.
                If isSync AndAlso String.IsNullOrEmpty(uidsRead) AndAlso Not String.IsNullOrEmpty(druid) Then
                    uidsRead = druid.Split(",")(0)
                End If

                ' lastmsgid is left out of a search that came with ids.
                If Not syncLog OrElse String.IsNullOrEmpty(druid) Then
                    If Not String.IsNullOrEmpty(uidsRead) Then msg.SetAttribute("lastmsgid", uidsRead)
                End If

                msg.SetAttribute("lastsyncid", druid)
            End If

            If isRestent Then msg.SetAttribute("synclog", 1)
            If Not String.IsNullOrEmpty(tmp) Then msg.SetAttribute("sid", tmp)
            CUser.Send(msg)

        Catch ex As Exception

            AppendFile("SendLogMessage: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Answers a read-receipt request with one CMD_READLOGMESSAGE stanza whose body lists the
    ''' matching read-log rows, separated by commas. rmtype picks the receipt type (default S), and
    ''' GA means group acknowledgements. Room and GA requests read once per mid entry. Other
    ''' requests pass the whole mid text, not the single entry, to the reader, together with msgUID
    ''' and an optional sdt-to-dt range.
    ''' </summary>
    Private Shared Sub SendReadLogMessage(CUser As LApplicationServer, logMessage As client.Message)

        Dim msg As client.Message
        Dim cid, uid As Integer

        Dim druid As String
        Dim lmday As Short
        Dim fromJID, toJID As Jid
        Dim fromID As String
        Dim fromDate, toDate, ackDate As DateTime
        Dim isGroupChat As Boolean
        Dim rmtype As String
        Dim isSync As Boolean
        Dim typeMsg As Short = 0
        Dim str As String
        Dim msgUID As String
        Dim sb As New System.Text.StringBuilder
        Try

            If logMessage.From Is Nothing Then Exit Sub

            ' user id of the new flow starts with "T"
            Dim newflowuserid As Boolean = logMessage.From.User.StartsWith("T")

            druid = String.Empty
            str = String.Empty
            fromJID = logMessage.From
            toJID = logMessage.From
            fromID = logMessage.From.Bare

            ackDate = Now.ToUniversalTime

            fromDate = #1/1/1900#
            toDate = #1/1/1900#

            rmtype = "S"
            isGroupChat = logMessage.HasAttribute("chatroom")
            msgUID = String.Empty
            ' rmtype is both passed to the reader and echoed on the reply.
            If logMessage.HasAttribute("rmtype") Then rmtype = logMessage.GetAttribute("rmtype")
            If logMessage.HasAttribute("tmsg") Then Integer.TryParse(logMessage.GetAttribute("tmsg"), typeMsg)

            isSync = rmtype.Equals("GA")

            If newflowuserid Then fromJID = CreateJID(logMessage.From.ToString.Substring(1))

            uid = fromJID.User

            If logMessage.HasAttribute("sid") Then str = logMessage.GetAttribute("sid")

            If logMessage.HasAttribute("cid") Then cid = logMessage.GetAttribute("cid")

            ' mid may hold id|uid. The part after the first bar is kept as msgUID and passed to
            ' the non-group reader.
            If logMessage.HasAttribute("mid") Then
                druid = logMessage.GetAttribute("mid")
                If Not String.IsNullOrEmpty(druid) Then
                    Dim msgInfo As String() = druid.Split("|")
                    If msgInfo.Length > 1 Then
                        msgUID = msgInfo(1)
                    End If
                End If
            End If

            ' amid replaces mid, but the msgUID taken from mid stays.
            If logMessage.HasAttribute("amid") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("amid")) Then
                druid = logMessage.GetAttribute("amid")
            End If

            If String.IsNullOrEmpty(druid) Then druid = String.Empty

            If logMessage.HasAttribute("mday") Then Integer.TryParse(logMessage.GetAttribute("mday"), lmday)

            ' dt is the upper bound and, together with sdt, also the end of the date range.
            If logMessage.HasAttribute("dt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("dt")) Then ackDate = UTCFormatDate(logMessage.GetAttribute("dt"))

            If logMessage.HasAttribute("sdt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("sdt")) Then
                fromDate = UTCFormatDate(logMessage.GetAttribute("sdt"))
                toDate = ackDate
            End If


            Dim c As CompanyLog
            Dim readByLogs As List(Of CsvMessageReadLogDetails) = Nothing
            Dim result As Boolean = False

            c = CompanyLogCollection.GetCompanyLog(cid)


            ' result is passed to each reader call and returned once as matched.
            For Each u As String In druid.Split(";")

                Select Case True

                    Case isGroupChat

                        If String.IsNullOrEmpty(u) Then Continue For

                        Dim info As String() = u.Split("|")

                        ' A non-empty fourth field replaces the message id. An entry with fewer
                        ' than three fields throws, and the outer catch ends the request without a
                        ' reply.
                        If info.Length > 3 AndAlso
                            Not String.IsNullOrEmpty(info(3)) Then
                            info(1) = info(3)
                        End If

                        ' No message id and no count means the latest 20.
                        If String.IsNullOrEmpty(info(1)) AndAlso typeMsg = 0 Then
                            typeMsg = 20
                        End If
                        readByLogs = CsvLog.MessageIDReadLog(cid, rmtype, info(0), info(1), lmday, ackDate, result, info(2), True, typeMsg,
                                                             #1/1/1900#, #1/1/1900#)

                        ' save in csv format: groupchatkey|messageid|datetime|userid
                        If Not readByLogs Is Nothing AndAlso readByLogs.Count > 0 Then
                            For Each r As CsvMessageReadLogDetails In readByLogs
                                Dim createDate As Date
                                ConvertDateTimeStringAndAssign(r.CreatedTime, createDate)
                                sb.AppendFormat("{0}|{1}|{2}|{3},", info(0), r.MessageID, UTCFormatDate(createDate.ToLocalTime.ToUniversalTime), r.UserID)

                            Next
                        End If

                    ' GA entries need at least two fields. A non-empty third field replaces the
                    ' id, and the second field goes to the reader.
                    Case isSync
                        If Not String.IsNullOrEmpty(u) Then

                            Dim info As String() = u.Split("|")

                            If info.Length > 2 AndAlso Not String.IsNullOrEmpty(info(2)) Then info(0) = info(2)

                            If String.IsNullOrEmpty(info(0)) AndAlso typeMsg = 0 Then
                                typeMsg = 20
                            End If

                            readByLogs = CsvLog.MessageIDReadLog(cid, rmtype, uid, info(0), lmday, ackDate, result, info(1), True, typeMsg,
                                                                  #1/1/1900#, #1/1/1900#)

                            ' save in csv format: messageid|datetime|userid
                            If Not readByLogs Is Nothing AndAlso readByLogs.Count > 0 Then
                                For Each r As CsvMessageReadLogDetails In readByLogs
                                    Dim createDate As Date
                                    ConvertDateTimeStringAndAssign(r.CreatedTime, createDate)
                                    sb.AppendFormat("{0}|{1}|{2},", r.MessageID, UTCFormatDate(createDate.ToLocalTime.ToUniversalTime), r.UserID)
                                Next
                            End If
                        End If

                    Case Else
                        ' The default count of 20 applies only when mid is empty.
                        If String.IsNullOrEmpty(druid) AndAlso typeMsg = 0 Then
                            typeMsg = 20
                        End If

                        readByLogs = CsvLog.MessageIDReadLog(cid, rmtype, uid, druid, lmday, ackDate, result, msgUID, False, typeMsg, fromDate, toDate)
                        If Not readByLogs Is Nothing AndAlso readByLogs.Count > 0 Then

                            For Each r As CsvMessageReadLogDetails In readByLogs
                                Dim createDate As Date
                                ConvertDateTimeStringAndAssign(r.CreatedTime, createDate)
                                sb.AppendFormat("{0}|{1}|{2},", r.MessageID, UTCFormatDate(createDate.ToLocalTime.ToUniversalTime), r.UserID)
                            Next
                        End If

                End Select

            Next

            ' The trailing comma is removed before the list becomes the body.
            If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
            msg = New client.Message

            msg.Type = MessageType.CustomMessage
            msg.To = toJID
            msg.SetAttribute("cmd", CAD.CMD_READLOGMESSAGE)
            msg.SetAttribute("rmtype", rmtype)
            msg.SetAttribute("matched", BELREDOR.ValvaTec.Func.CBit(result))
            If Not String.IsNullOrEmpty(str) Then msg.SetAttribute("sid", str)
            If isGroupChat Then msg.SetAttribute("chatroom", "1")

            msg.Body = sb.ToString
            CUser.Send(msg)

        Catch ex As Exception
            AppendFile("SendReadLogMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Answers an activity-log request with one CMD_ACTIVITYLOGMESSAGE stanza listing activity rows
    ''' separated by commas. The upper creation bound is dt or now. sdt sets the lower bound and
    ''' also ends the thread range at that upper bound, and edt can set that end directly. Room
    ''' entries are read per room, with display names looked up through gLS when remoteserver is
    ''' present. Personal entries read the requester's log with level, date and thread-key fields.
    ''' </summary>
    Private Shared Sub SendActivityLogMessage(CUser As LApplicationServer, logMessage As client.Message)

        Const alc As Date = #1/1/1900#

        Dim msg As client.Message
        Dim cid, uid As Integer

        Dim druid As String
        Dim lmday As Short
        Dim fromJID, toJID As Jid
        Dim fromID As String
        Dim fromDate, from_creationdate, msg_chatthreadkey As DateTime
        Dim isGroupChat As Boolean
        Dim rmtype As String = "S"
        Dim isSync As Boolean
        Dim msgDate As String
        Dim msg_level As String
        Dim typeMsg As Short = 0
        Dim str As String
        Dim msgUID As String
        Dim sb As New System.Text.StringBuilder
        Try

            If logMessage.From Is Nothing Then Exit Sub

            ' user id of the new flow starts with "T"
            Dim newflowuserid As Boolean = logMessage.From.User.StartsWith("T")

            druid = String.Empty
            str = String.Empty
            fromJID = logMessage.From
            toJID = logMessage.From
            fromID = logMessage.From.Bare

            Dim to_creationdate As Date = Now.ToUniversalTime
            from_creationdate = alc
            Dim to_chatthreadkey As Date = alc

            isGroupChat = logMessage.HasAttribute("chatroom")
            msg_level = String.Empty
            fromDate = alc
            If logMessage.HasAttribute("tmsg") Then Integer.TryParse(logMessage.GetAttribute("tmsg"), typeMsg)

            isSync = rmtype.Equals("GA")

            If newflowuserid Then fromJID = CreateJID(logMessage.From.ToString.Substring(1))

            uid = fromJID.User

            If logMessage.HasAttribute("sid") Then str = logMessage.GetAttribute("sid")
            If logMessage.HasAttribute("cid") Then cid = logMessage.GetAttribute("cid")

            If logMessage.HasAttribute("mid") Then druid = logMessage.GetAttribute("mid")
            If logMessage.HasAttribute("amid") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("amid")) Then druid = logMessage.GetAttribute("amid")

            If String.IsNullOrEmpty(druid) Then druid = String.Empty
            If logMessage.HasAttribute("mday") Then Integer.TryParse(logMessage.GetAttribute("mday"), lmday)
            If logMessage.HasAttribute("dt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("dt")) Then to_creationdate = UTCFormatDate(logMessage.GetAttribute("dt"))

            ' With sdt, the thread-key range ends at dt or now; edt below can override that end.
            If logMessage.HasAttribute("sdt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("sdt")) Then
                from_creationdate = UTCFormatDate(logMessage.GetAttribute("sdt"))
                to_chatthreadkey = to_creationdate
            End If

            If logMessage.HasAttribute("edt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("edt")) Then
                to_chatthreadkey = UTCFormatDate(logMessage.GetAttribute("edt"))
            End If

            Dim c As CompanyLog

            Dim readByLogs As List(Of CsvMessageActivityLogDetails) = Nothing
            Dim result As Boolean = False
            c = CompanyLogCollection.GetCompanyLog(cid)

            Dim hasRemoteServer As Boolean = logMessage.HasAttribute("remoteserver")

            ' Each semicolon item is read separately, and fromDate is reset to 1/1/1900 for each.
            For Each msgDate In druid.Split(";")
                fromDate = alc

                If isGroupChat Then

                    If Not String.IsNullOrEmpty(msgDate) Then
                        Dim msgParams As String() = msgDate.Split("|")


                        ' An entry with no message id gets the default count of 20, unless tmsg
                        ' gave one or sdt set a start date. The entry needs at least two fields,
                        ' and the reader call below needs four.
                        If String.IsNullOrEmpty(msgParams(1)) AndAlso typeMsg = 0 Then
                            If from_creationdate.Year = 1900 Then
                                typeMsg = 20
                            End If
                        End If

                        ' The fifth field is a start date, cut to its date part.
                        If (msgParams.Length > 4 AndAlso Not String.IsNullOrEmpty(msgParams(4))) Then
                            fromDate = UTCFormatDate(msgParams(4)).Date
                        End If

                        ' uid|msgid|groupname|groupid|fromdate
                        readByLogs = CsvLog.ActivityReadLog(cid, msgParams(0), msgParams(3), msgParams(1), lmday, to_creationdate, result, msgParams(2), True, typeMsg, from_creationdate, to_chatthreadkey, fromDate, alc)

                        If Not readByLogs Is Nothing AndAlso readByLogs.Count > 0 Then

                            Dim users As BELREDOR.CALTANIA.DTO.User() = Nothing
                            Dim userIDs() As String

                            ' With remoteserver set, the distinct non-empty user ids are looked up
                            ' once through gLS.GetUserList, so names can be attached per row.
                            If hasRemoteServer Then

                                userIDs = (From log As CsvMessageActivityLogDetails In readByLogs Where Not log.UserID = "" Select log.UserID).Distinct.ToArray
                                users = gLS.GetUserList(userIDs)

                            End If

                            For Each r As CsvMessageActivityLogDetails In readByLogs
                                Dim createDate As Date
                                Dim displayname As String = String.Empty

                                ConvertDateTimeStringAndAssign(r.CreatedTime, createDate)
                                If r.TableName Is Nothing Then r.TableName = String.Empty

                                ' type|msgid|datetime|userid|groupid|tablename|displayname

                                If hasRemoteServer AndAlso Not users Is Nothing Then
                                    ' The first user whose id text matches the row gives the name.
                                    ' No match leaves Nothing, which AppendFormat writes as empty.
                                    Dim u = (From usr As BELREDOR.CALTANIA.DTO.User In users Where usr.UserID.ToString = r.UserID Select dname = usr.DisplayName).FirstOrDefault
                                    displayname = u
                                End If

                                ' Room rows add the group id from the entry's fourth field and the
                                ' display name.
                                sb.AppendFormat("{0}|{1}|{2}|{3}|{4}|{5}|{6},", r.Type, r.MessageID, UTCFormatDate(createDate.ToLocalTime.ToUniversalTime), r.UserID, msgParams(3), r.TableName, displayname)
                            Next
                        End If
                    End If
                Else

                    ' No ids at all means the latest 20.
                    If String.IsNullOrEmpty(druid) AndAlso typeMsg = 0 Then typeMsg = 20

                    Dim msgParams As String() = msgDate.Split("|")
                    ' A bare id is padded to two fields so index 1 exists: abc becomes abc with an
                    ' empty message id.
                    If msgParams.Length < 2 Then msgParams = {msgDate, String.Empty}

                    ' Optional fields: the third is the level, the fifth a start date cut to its
                    ' date part, and the sixth the thread-key date in UTC.
                    If msgParams.Length > 2 Then
                        msg_level = msgParams(2)
                        If msgParams.Length > 4 Then
                            fromDate = UTCFormatDate(msgParams(4)).Date
                        End If

                        If msgParams.Length > 5 Then
                            msg_chatthreadkey = UTCFormatDate(msgParams(5)).ToUniversalTime
                        End If
                    End If


                    ' msgUID takes the second field.
                    msgUID = msgParams(1)
                    readByLogs = CsvLog.ActivityReadLog(cid, msgParams(0), uid, msgParams(1), lmday, to_creationdate, result, msg_level, False, typeMsg, from_creationdate, to_chatthreadkey, fromDate, msg_chatthreadkey)
                    If Not readByLogs Is Nothing AndAlso readByLogs.Count > 0 Then

                        For Each r As CsvMessageActivityLogDetails In readByLogs
                            Dim createDate As Date
                            ConvertDateTimeStringAndAssign(r.CreatedTime, createDate)
                            sb.AppendFormat("{0}|{1}|{2}|{3}|{4}|{5},", r.Type, r.MessageID, UTCFormatDate(createDate.ToLocalTime.ToUniversalTime), r.UserID, r.GroupChatKey, r.TableName)
                        Next
                    End If
                End If

            Next

            If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)
            msg = New client.Message

            msg.Type = MessageType.CustomMessage
            msg.To = toJID
            msg.SetAttribute("cmd", CAD.CMD_ACTIVITYLOGMESSAGE)
            msg.SetAttribute("matched", BELREDOR.ValvaTec.Func.CBit(result))
            ' lastsyncid echoes the requested ids only when there were any.
            If Not String.IsNullOrEmpty(druid) Then msg.SetAttribute("lastsyncid", druid)
            If Not String.IsNullOrEmpty(str) Then msg.SetAttribute("sid", str)
            If isGroupChat Then msg.SetAttribute("chatroom", "1")

            msg.Body = sb.ToString
            CUser.Send(msg)

        Catch ex As Exception
            AppendFile("SendReadLogMessage: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Answers a starred-messages request. It reads the requester's star log after mid and from
    ''' tdt, sends one MessageStar stanza per entry, then a CMD_GETLOG summary with tcnt, matched
    ''' and mtype=star. Room entries come from the room key and stored name, with chatroom=1 for
    ''' team rooms; others come from the stored user on the requester's server. dt holds the
    ''' original message time and dt2 the star time.
    ''' </summary>
    Private Shared Sub SendStarredMessage(CUser As LApplicationServer, logMessage As client.Message)

        Dim msg As client.Message
        Dim cid As Integer
        Dim lastMessageID As String = String.Empty
        Dim uid As String = String.Empty

        Dim fromJID As Jid
        Dim fromServerKey As String
        Dim createDate As DateTime

        Dim StarCollection As List(Of CsvStarLogDetails)
        Dim ackCount As Short
        Dim matched As Boolean
        Try
            If logMessage.From Is Nothing Then Exit Sub


            fromJID = logMessage.From
            fromServerKey = fromJID.Server
            createDate = #1/1/1900#

            Dim fromUserID As Long = fromJID.User

            If logMessage.HasAttribute("sid") Then uid = logMessage.GetAttribute("sid")
            If logMessage.HasAttribute("cid") Then cid = logMessage.GetAttribute("cid")
            If logMessage.HasAttribute("mid") Then lastMessageID = logMessage.GetAttribute("mid")

            If logMessage.HasAttribute("tdt") AndAlso Not String.IsNullOrEmpty(logMessage.GetAttribute("tdt")) Then createDate = UTCFormatDate(logMessage.GetAttribute("tdt"))


            StarCollection = Nothing
            ' matched is passed to the reader and returned on the summary.
            StarCollection = CsvLog.ReadStarredMessage(cid, fromUserID, lastMessageID, matched, createDate)

            If Not StarCollection Is Nothing AndAlso StarCollection.Count > 0 Then

                ' The count is taken before sending, so entries that fail to send are still
                ' counted in tcnt.
                ackCount = StarCollection.Count

                For Each Log As CsvStarLogDetails In StarCollection
                    Try
                        msg = New client.Message()

                        msg.Type = MessageType.MessageStar
                        If CBoolean(Log.IsGroupChat) Then
                            msg.From = CreateJID(Log.GroupChatKey, Log.DisplayName)
                            If CBoolean(Log.IsChatRoom) Then
                                msg.SetAttribute("chatroom", "1")
                            End If
                        Else
                            msg.From = CreateJID(Log.UserID, fromServerKey, String.Empty)
                        End If

                        msg.Id = Log.MessageID
                        msg.To = fromJID
                        msg.Body = Log.Message
                        msg.SetAttribute("mtype", Log.Type)
                        ' createDate is reused as the target of each date parse; the tdt value is
                        ' only needed for the read above.
                        ConvertDateTimeStringAndAssign(Log.MessageCreatedTime, createDate)
                        If createDate.Year > 1 Then msg.SetAttribute("dt", UTCFormatDate(createDate.ToLocalTime.ToUniversalTime))
                        ConvertDateTimeStringAndAssign(Log.CreatedTime, createDate)
                        If createDate.Year > 1 Then msg.SetAttribute("dt2", UTCFormatDate(createDate.ToLocalTime.ToUniversalTime))
                        If CBoolean(Log.IsFile) Then msg.SetAttribute("fi", "1")
                        If Not String.IsNullOrEmpty(uid) Then msg.SetAttribute("sid", uid)
                        CUser.Send(msg)

                    Catch ex As Exception
                        AppendFile("SendStarredMessage-Loop: " & ex.Message)
                    End Try
                Next

            End If

            msg = New client.Message
            msg.Id = logMessage.Id
            msg.Type = MessageType.CustomMessage
            msg.To = fromJID
            If Not logMessage.To Is Nothing Then msg.From = logMessage.To
            msg.SetAttribute("cmd", CAD.CMD_GETLOG)
            msg.SetAttribute("tcnt", ackCount)
            msg.SetAttribute("matched", BELREDOR.ValvaTec.Func.CBit(matched))
            If Not String.IsNullOrEmpty(uid) Then msg.SetAttribute("sid", uid)
            msg.SetAttribute("mtype", "star")
            CUser.Send(msg)
        Catch ex As Exception

            AppendFile("SendLogMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the overload below, with a random suffix from 0 to 99.
    ''' </summary>
    Public Shared Function GetUniqueAlphaNumericID(Optional includeDate As Boolean = True, Optional includeRandomNo As Boolean = True) As String
        Return GetUniqueAlphaNumericID(RandomProvider.GetThreadRandom().Next(100), includeDate, includeRandomNo)
    End Function
    ''' <summary>
    ''' Builds an id from six random characters out of A-Z and 0-9, then the local time as
    ''' yyyyMMddHHmmss, then randomNumber. With both options on and a suffix from 0 to 99, the
    ''' result is 21 or 22 characters: 6 + 14 + 1 or 2. With includeDate and includeRandomNo both
    ''' off, only the six characters remain.
    ''' </summary>
    Public Shared Function GetUniqueAlphaNumericID(randomNumber As Long, Optional includeDate As Boolean = True, Optional includeRandomNo As Boolean = True) As String
        Dim inputStr As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim strLen As Int16 = inputStr.Length
        Dim rand As Random = RandomProvider.GetThreadRandom()
        Dim a As New Text.StringBuilder

        For i = 1 To 6
            Dim s As Integer = rand.Next(0, strLen)
            a.Append(inputStr.Substring(s, 1))
        Next
        If includeDate Then
            ' InvariantCulture keeps the 14-digit stamp the same under any server culture
            ' settings.
            a.Append(Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture))
        End If

        If includeRandomNo Then
            a.Append(randomNumber)
        End If
        Return a.ToString
    End Function

End Class
