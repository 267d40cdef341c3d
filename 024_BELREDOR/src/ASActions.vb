Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Microsoft.VisualBasic
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.ValvaTec.Constants
Imports BELREDOR.OMUser
Imports BELREDOR.OMLS
Imports BELREDOR.OMUser.XUser
Imports BELREDOR.Plugin
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.PluginService
Imports OM.IOSPushNotification

''' <summary>
''' Routes traffic arriving from client connections and keeps the per-user state that routing needs.
''' ProcessAnonymousData first registers a fresh connection as an UnauthUser under a unique session
''' id. ProcessData then dispatches on a flag, and OtherProcess dispatches further on a command
''' value, to local helpers, to outbound links (gCSCon, gLSCon, gSSCon), to local users in
''' LSUserCollection or to linked servers in RemoteASCollection. The shared collections also carry
''' the rest of the state: register keys and push-notification connections on MultiUser objects,
''' voice-call records in VoiceCallCollection, and group-chat membership. Offline_Process undoes a
''' user's presence at sign-out, and two lock objects serialize push-connection creation and offline
''' delivery.
''' </summary>
Public Class ASActions
    ''' <summary>
    ''' Taken only by AddPushConnection, so its existence check and its add happen as one step.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    ''' <summary>A line of the offline kind is handed or kept, and a user's kept lines asked for, one at a time.</summary>
    Friend Shared ReadOnly OfflineLock As New Object

    ''' <summary>
    ''' Turns the first data of an anonymous connection into an unauthenticated user. The connection
    ''' leaves AnonymousConnections, is bound to a new UnauthUser and gets a session id not already
    ''' in UnauthUserCollection. Only a successful Add lets the bytes reach the stream parser.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(ByVal uConnection As BELREDOR.OMSockets.OMConnection, ByVal b() As Byte)
        Try
            If uConnection Is Nothing Then
                Return
            End If

            Dim uu As New UnauthUser

            ' The connection is flagged before the session-id check and the Add, so a refused
            ' connection is closed while already flagged.
            uConnection.Authenticated = True
            BELREDOR.OMSockets.AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
            uu.setConnection(uConnection)

            ' Must run before the Add because the collection is keyed by SessionId, which this
            ' call may replace.
            CheckSessionIdAlreadyExists(uConnection)

            ' A False result from Add means the key could not be stored, so the connection is
            ' closed rather than left without an owner.
            If UnauthUserCollection.Add(uConnection.SessionId, uu) Then
                ' The cast to XmppConnection throws for any other OMConnection kind, and the
                ' handler below swallows that failure like the rest.
                CType(uConnection, BELREDOR.OMSockets.XmppConnection).PushStreamData(b)
            Else
                uConnection.CloseConnection()
            End If
 
        Catch ex As Exception
            ' Exceptions whose message contains the null-reference text are dropped without
            ' logging; every other exception goes to the log file.
            If ex.Message.Contains("Object reference not set to an instance of an object") = False Then
                Func.AppendFile(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Gives the connection a session id not yet used in UnauthUserCollection, trying at most six
    ''' times. Each hit replaces SessionId with CreateSessionId and checks again, and the first miss
    ''' ends the loop.
    ''' </summary>
    Private Shared Sub CheckSessionIdAlreadyExists(ByVal uConnection As BELREDOR.OMSockets.OMConnection)
        Try
            If gTrace Then
                TraceLog.Write("CheckSessionIdAlreadyExists: " & uConnection.SessionId)
            End If

            Dim exist As Boolean = False
            ' The loop runs i = 0 to 5, six checks in all. "exist" ends True only when every check
            ' hit an existing id.
            For i As Short = 0 To 5
                If UnauthUserCollection.CheckUserExists(uConnection.SessionId) Then
                    uConnection.SessionId = uConnection.CreateSessionId()
                    exist = True
                Else
                    exist = False
                    Exit For
                End If
            Next

            If exist Then
                ' Reached only after six collisions in a row. The user stored under the newest
                ' SessionId is told to close its connection.
                UnauthUserCollection.GetUser(uConnection.SessionId).CloseConnection()

                If TRACE_LOG Then
                    Func.AppendFile("CheckSessionIdAlreadyExists-Closed: " & uConnection.SessionId)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Convenience overload: it routes with no connection object and pushFire False. Branches that
    ''' read the connection (the CTF.ls and CTF.ss flags, for example) throw inside the full
    ''' overload and are logged there. Anything that escapes is swallowed here.
    ''' </summary>
    Public Shared Function ProcessData(ByVal CUser As BELREDOR.OMUser.User, ByVal flag As UShort, ByVal dest As String, ByVal cmd As CAD, ByVal e As BELREDOR.Packet.protocol.client.Message) As Boolean
        Try
            ASActions.ProcessData(CUser, Nothing, flag, dest, cmd, e, False)
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Builds a task message for one of a user's connections and routes it as if that connection
    ''' had sent it. The path runs through OtherProcess and CheckRSIDAndSendInternalMessage (no
    ''' rsid, so False), then reaches the CAD.JsonData case and TaskActions.Process.
    ''' </summary>
    Public Shared Function ProcessCalendarData(ByVal [to] As String, ByVal message As String, ByVal connectionid As String, ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String, ByVal param5 As String)
        Try
            Dim msg As New BELREDOR.Packet.protocol.client.Message
            ' The message is an _ipacket with mt set to cfile and cmd set to JsonData. The task
            ' type string serves as both the message Id and the tasktype attribute.
            msg.Type = BELREDOR.Packet.protocol.client.MessageType._ipacket
            msg.Id = message
            msg.From = [to].CreateJID
            msg.SetAttribute("mt", protocol.client.MessageType.cfile)
            msg.SetAttribute("cmd", CAD.JsonData)
            msg.SetAttribute("tasktype", message)

            Dim jmsg As New JsonCalendarMessage
            ' param1 to param5 map in order to source, startdate, enddate, TaskMode and Taskkey.
            ' The user id comes from the target JID itself.
            jmsg.source = param1
            jmsg.userid = [to].UserID()

            jmsg.startdate = param2
            jmsg.enddate = param3
            jmsg.TaskMode = param4
            jmsg.Taskkey = param5

            msg.Body = ObjectToJson(Of JsonCalendarMessage)(jmsg)
            ' If no user is found for the bare key, the next line throws and the empty handler
            ' hides it, so nothing is routed and nothing is logged.
            Dim mu As MultiUser = LSUserCollection.GetUser([to].ToBareKey)
            ' An unknown connectionid gives Nothing here. CheckRSIDAndSendInternalMessage then
            ' fails while reading the session id, logs it and returns False, and routing still
            ' continues.
            Dim muserc As WebXmppConnection = mu.GetConnection(connectionid)
            ASActions.ProcessData(mu, muserc, CTF.OtherProcess, "", CAD.JsonData, msg)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Main dispatcher: the flag picks the destination, and cmd and dest are read only by the
    ''' branches that need them. CUser is typed as User but is handed to helpers that take MUser or
    ''' MultiUser, so a user of another kind fails in that helper. Any failure is logged and nothing
    ''' is rethrown.
    ''' </summary>
    Public Shared Function ProcessData(ByVal CUser As BELREDOR.OMUser.User,
                                       ByVal c As BELREDOR.OMSockets.XmppConnection,
                                       ByVal flag As UShort,
                                       ByVal dest As String,
                                       ByVal cmd As CAD,
                                       ByVal e As BELREDOR.Packet.protocol.client.Message,
                                       Optional ByVal pushFire As Boolean = False) As Boolean
        Try
            Select Case flag
                Case CTF.cs
                    SendToCS(e)
                Case CTF.logger, CTF.cs_logger
                    ' Delivers to the addressee on this server or on a linked one. cmd 0 means the
                    ' same-connection rule for file downloads in SendtoUser never applies here.
                    SendtoUser(CUser, c, e, 0, pushFire)
                Case CTF.AS
                    ' The bare part of the recipient JID is used directly as the server key to
                    ' look up in RemoteASCollection.
                    SendToRemote(CUser, e.To.Bare.ToString, e)
                Case CTF.OtherProcess
                    OtherProcess(CUser, c, e, dest, cmd)
                Case CTF.MultiUsers, CTF.cs_MultiUsers
                    ' dest holds the recipients as a ';'-separated list of user ids.
                    SendtoMultiUsers(CUser, dest, cmd, e)
                Case CTF.Process_OfflineMessage
                    Process_OfflineMessage(CUser, dest, e)
                Case CTF.ls
                    ' Marks this connection as one that may take kept offline lines directly.
                    ' Process_OfflineMessage looks for this flag before it hands a line to the
                    ' user.
                    c.ValidConnection = True
                    e.SetAttribute("cid", CUser.C_Id)

                    ' An sid already on the message is kept, so a message relayed for another
                    ' session keeps its original sid. Only a missing one is filled from this
                    ' connection.
                    If e.HasAttribute("sid") = False Then
                        e.SetAttribute("sid", c.SessionId)
                    End If

                    ' A message carrying rsid goes to the plug-in route instead of gLSCon.
                    If e.HasAttribute("rsid") Then
                        PluginAction.SendInternalMessage(e)
                    Else
                        SendToLS(e)
                    End If
                Case CTF.ss
                    ' Unlike the CTF.ls branch, this branch overwrites any sid already present
                    ' with the sending connection's session.
                    e.SetAttribute("sid", c.SessionId)
                    SendToCS(e)
            End Select
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

#Region " Other Process "
    ''' <summary>
    ''' Second-level dispatcher for CTF.OtherProcess, keyed by cmd. Listed commands go to their
    ''' handlers. Any other command is first offered to the plug-in route when it carries rsid, then
    ''' matched against a second list. Commands found in neither list are dropped silently.
    ''' </summary>
    Private Shared Sub OtherProcess(ByVal CUser As BELREDOR.OMUser.User,
                    ByVal c As BELREDOR.OMSockets.XmppConnection,
                    ByVal e As BELREDOR.Packet.protocol.client.Message,
                    ByVal dest As String,
                    ByVal cmd As CAD)
        Try
            Select Case cmd
                Case CAD.login_ok
                    Login_Linkserver(CUser, e)
                ' These commands are accepted and dropped without any action.
                Case CAD.LOGOUT_OK, CAD.LOGIN_DIRECT_OK, CAD.LOGIN_FAILED
                Case CAD.KEEP_ALIVE
                    ' A keep-alive from a call with no connection object is ignored instead of
                    ' throwing.
                    If c IsNot Nothing Then
                        c.SetLastActiveTime()
                    End If
                Case CAD.register_key
                    ProcessRegisterKey(CUser, c, e)
                Case CAD.Request_Offline_Message
                    ' The message is stamped with company id and session, and From is copied into
                    ' To so the reply returns to the requester.
                    e.SetAttribute("cid", CUser.C_Id)
                    e.SetAttribute("sid", c.SessionId)
                    e.To = e.From
                    CSConnection.RequestOfflineMessage(e)
                Case CAD.DOWNLOAD_FILE
                    ' Only a download that carries both rsid and drivefile goes to the plug-in
                    ' route. Any other download, including one with rsid alone, is handled here.
                    If e.HasAttribute("rsid") AndAlso e.HasAttribute("drivefile") AndAlso CheckRSIDAndSendInternalMessage(CUser, c, e) Then
                        Return
                    End If

                    ProcessDownloadFile(CUser, c, e)
                Case CAD.AddUsersToMUC
                    ' sid is filled before the rsid check so the internal message still carries
                    ' the sender's session.
                    If e.HasAttribute("sid") = False Then
                        e.SetAttribute("sid", c.SessionId)
                    End If
                    ' A request marked rssinglechat stays local even when it carries rsid.
                    If e.HasAttribute("rsid") AndAlso e.HasAttribute("rssinglechat") = False Then
                        If CheckRSIDAndSendInternalMessage(CUser, c, e) Then
                            Return
                        End If
                    End If
                    MUC.AddUsersToMUC(CUser, c, e)
                Case CAD.EXPAnswerBroadcast
                    ' Only an MUser gets the answer forwarded. The keep-alive timestamp is
                    ' refreshed in every case and throws if c is Nothing.
                    Dim u1 As BELREDOR.OMUser.MUser = TryCast(CUser, BELREDOR.OMUser.MUser)
                    If u1 IsNot Nothing Then
                        SendtoUser(u1, c, e)
                    End If
                    c.SetLastActiveTime()
                Case CAD.RequestTempGroupChats
                    RequestTempGroupChats(CUser, c, e)
                Case CAD.FORWARD_DATA_OTHER_USER
                    e.SetAttribute("sid", c.SessionId)
                    ' The cast throws for a user that is not a MultiUser, and OtherProcess's
                    ' handler logs it.
                    CType(CUser, MultiUser).Send(c, e)
                Case CAD.WhatsappMessage
                    CUser.Send(e)
                Case CAD.SignoutAllDevices
                    ProcessSignoutAllDevices(CUser, e)
                Case CAD.LeaveGroupChat
                    ProcessLeaveGroupChat(CUser, e)
                Case CAD.PushConnectionState
                    ProcessPushConnectionState(CUser, c, e)
                Case CAD.ClientScreenshot
                    ClientScreenshot.ProcessClientScreenshot(e)
                Case CAD.ChatroomNotify
                    ProcessChatroomNotify(CUser, c, e)
                Case CAD.DeviceHistory
                    ProcessDeviceHistory(CUser, c, e)
                Case CAD.ClearDeviceAccessKey
                    ClearDeviceAccessKey(CUser, c, e)
                Case CAD.RequestActiveVoiceCalls
                    RequestActiveVoiceCalls(CUser, c, e)
                Case CAD.InviteUsersToMUC
                    MUC.InviteUsersToMUC(CUser, c, e)
                Case CAD.RequestDeviceInfo
                    SendtoUser(CUser, c, e)
                Case CAD.ResponseDeviceInfo
                    ResponseDeviceInfo(CUser, c, e)
                Case CAD.SignoutOtherDevice
                    SignoutOtherDevice(CUser, c, e)
                Case CAD.RequestNotesSteps
                    NotesActions.ProcessNotesSteps(CUser, c, e)
                Case CAD.RequestNotesHistory
                    NotesActions.ProcessNotesHistory(CUser, c, e)
                Case CAD.ThirdPartyVideoConference
                    PluginAction.ProcessThirdPartyVideoConference(CUser, c, e)
                Case CAD.VoiceCodecSettings
                    ResponseVoiceCodecSettings(CUser, c, e)
                Case CAD.LastSeenRoomUsers
                    ProcessLastSeenRoomUsers(CUser, c, e)
                Case CAD.UserCalendar
                    UserCalendarActions.Process(CUser, c, e)
                Case CAD.RequestTag
                    ProcessTag(CUser, c, e)
                Case CAD.ShutDown
                    SitDwon(CUser, c, e)
                Case CAD.ClientSettings
                    ClientSettingsActions.Process(CUser, c, e)
                Case CAD.Report
                    ReportActions.Process(CUser, c, e)
                Case CAD.TerminalClient
                    ProcessTerminalClient(CUser, c, e)
                Case CAD.SendLeavesToAll
                    Dim timeZone As String = e.GetAttribute("tz")
                    ' Without a tz attribute the request does nothing. With one, From is set to
                    ' the sender's JID and the leaves are checked for the user id taken from To.
                    If String.IsNullOrEmpty(timeZone) = False Then
                        e.From = CType(CUser, MultiUser).Jid
                        LeaveActions.CheckAndSendLeavesToAll(UserID(e.To), c, timeZone)
                    End If
                Case Else
                    ' Every command not matched above reaches this point. A message with rsid is
                    ' handed to PluginAction and stops here, but the helper also fills a missing
                    ' sid even when it returns False.
                    If CheckRSIDAndSendInternalMessage(CUser, c, e) Then
                        Return
                    End If

                    Select Case cmd
                        ' 87: the plug-ins granted to the user (CSActions.SendPluginDetails).
                        Case CAD.VoiceCallAccepted, CAD.GroupVoiceCallAccepted, CAD.REQUEST_CHAT_STATUS, CAD.ADD_CONTACT,
                             CAD.CHANGE_ONLINE_STATUS, CAD.CONTACT_PHOTO, CAD.NOTIFY_ACC, CAD.LOGOUT_ALL_DEVICES, 87
                            ' This group is stamped with the company id and forwarded through
                            ' SendToCS.
                            e.SetAttribute("cid", CUser.C_Id)
                            SendToCS(e)
                        Case CAD.RegisterDepartment, CAD.SEARCH_USER, CAD.SET_DND, CAD.ReceiveSMSPrivateNumber,
                             CAD.AllowShareDrive, CAD.DriveFolders, CAD.VideoSpeaker, CAD.UnsendChatMessage
                            ' Same stamping as the group above, but forwarded through SendToSS.
                            e.SetAttribute("cid", CUser.C_Id)
                            SendToSS(e)
                        Case CAD.UPDATE_PROFILE_PIC, CAD.PUSH_MESSAGE_SILENT, CAD.GROUPCHAT_INVITE_USER
                            ' Same stamping again, forwarded through the plain SendToLS overload.
                            e.SetAttribute("cid", CUser.C_Id)
                            SendToLS(e)

                        Case CAD.REQUEST_SYNC_NOTES
                            NotesActions.ProcessSharedNotesSteps(CUser, c, e)
                        Case CAD.SetStarNotes
                            NotesActions.ProcessStarNotes(CUser, c, e)
                        Case CAD.JsonData
                            TaskActions.Process(CUser, c, e)
                        Case CAD.GetDriveFiles
                            DriveFileActions.ProcessDriveFiles(CUser, c, e)
                        Case CAD.GetTrash
                            DriveFileActions.ProcessDriveTrashFiles(CUser, c, e)
                        Case CAD.GetLatestVersionKey
                            DriveFileActions.ProcessDriveFileVersionKey(CUser, c, e)
                        Case CAD.DriveFileAction
                            DriveFileActions.ProcessDriveFileAction(CUser, c, e)
                        Case CAD.DeleteDriveFile
                            DriveFileActions.DeleteDriveFile(CUser, c, e)
                        Case CAD.GetAllDriveFileVersions
                            DriveFileActions.ProcessDriveFileVersions(CUser, c, e)
                        Case CAD.AllowShareFile
                            DriveFileActions.ProcessDriveFileAllowShare(CUser, c, e)
                        Case CAD.DriveFileMove
                            DriveFileActions.ProcessDriveFilesMove(CUser, c, e)
                        Case CAD.RegisterAbsenceMessage
                            LeaveActions.Process(CUser, c, e)
                        Case CAD.VideoSpeakerTrack
                            ' The original goes out first, and a pin or unpin notice is then
                            ' posted to the room.
                            SendToCS(e)
                            SendPinMessageNotify(CUser, c, e)
                        Case 147 ' the calendar's and task list's first events request (001 ModPacket.EventsFileRequest, 021 Actions.RequestEventsAsFile)
                            TaskActions.RequestDownloadEventsAsFile(CUser, e)
                        Case 133 ' a new user's first notes request (001 ReminderActions.RequestNotesAsFile, 011 Actions.RequestNotesAsFile)
                            NotesActions.RequestDownloadNotesAsFile(CUser, e)
                        Case CAD.GetWorkflowJson  'workflow
                            WorkflowActions.Process(CUser, c, e)
                    End Select
            End Select


        Catch ex As Exception
            ' The log line carries the user id, the command and the Base64 text of the message, so
            ' a failing packet can be found again.
            Func.AppendFile(String.Format("*** Error in OtherProcess ({0}_{1}_{2}): {3}", CUser.User_Id, cmd, e.TextBase64, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Sends a message carrying rsid through PluginAction.SendInternalMessage and reports True.
    ''' Otherwise it reports False. A missing sid is filled from c in both cases, and a missing From
    ''' is filled only for an MUser. If c is Nothing and sid is absent, it logs and returns False.
    ''' </summary>
    Private Shared Function CheckRSIDAndSendInternalMessage(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal e As BELREDOR.Packet.protocol.client.Message) As Boolean
        Try
            If e.HasAttribute("sid") = False Then
                e.SetAttribute("sid", c.SessionId)
            End If

            If e.HasAttribute("rsid") Then
                Dim uu As BELREDOR.OMUser.MUser = TryCast(CUser, BELREDOR.OMUser.MUser)
                If e.From Is Nothing AndAlso uu IsNot Nothing Then
                    e.From = uu.Jid
                End If

                PluginAction.SendInternalMessage(e)
                Return True
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

        Return False
    End Function


#End Region

#Region " Login "
    ''' <summary>
    ''' Sends the raw login text to gCSCon as a cmd_direct, labelled with the connection's anonymous
    ''' id as a string. Errors are swallowed.
    ''' </summary>
    Public Shared Function Login_Process(ByVal uConnection As BELREDOR.OMSockets.OMConnection, ByVal data As String, ByVal CUser As BELREDOR.OMUser.User) As Boolean
        Try
            gCSCon.SendToCS(MESSAGE_TYPE.cmd_direct, uConnection.AnonymousConnectionId.ToString, data)
        Catch ex As Exception
        End Try
    End Function

#End Region


#Region " either connected Company Settings "
    ''' <summary>
    ''' Adds or removes one device register key in the user's comma-joined RegisterKey. It also
    ''' records the device's keys on this connection and may drop the user when nothing else keeps
    ''' it alive. Example: RegisterKey "k1,k2" with body "k3" gives "k1,k2,k3", and the same message
    ''' with clear and body "k2" gives "k1".
    ''' </summary>
    Private Shared Sub ProcessRegisterKey(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim os As String = String.Empty
            Dim hash As String = m.Body

            ' Implicit conversion from User. It throws for other user kinds, and the exception is
            ' logged below.
            Dim uu As MultiUser = CUser
            Dim clear As Boolean = m.HasAttribute("clear")
            Dim voiceKey As String = m.GetAttribute("voicekey")
            If String.IsNullOrEmpty(voiceKey) Then
                voiceKey = String.Empty
            End If

            m.From = uu.Jid

            ' A message naming the OS records it as this connection's Version. It also removes the
            ' temporary push connection stored under the same key, because the device itself is
            ' now connected.
            If m.HasAttribute("os") Then
                os = m.GetAttribute("os")
                c.Version = os

                RemovePushConnection(uu, os, m.Body)
            End If


            Dim rKeys As List(Of String)

            ' An empty RegisterKey gives an empty list instead of one empty entry from Split.
            If String.IsNullOrEmpty(uu.RegisterKey) = False Then
                rKeys = Strings.Split(uu.RegisterKey, ",").ToList
            Else
                rKeys = New List(Of String)
            End If

            If clear = True Then
                ' List.Remove deletes only the first matching entry. Duplicates cannot build up
                ' because a key is added only when Contains is False.
                rKeys.Remove(m.Body)
                c.MobileKey = String.Empty
                c.MobileVoiceKey = String.Empty
            Else
                c.MobileKey = m.Body
                c.MobileVoiceKey = voiceKey

                If rKeys.Contains(m.Body) = False Then
                    rKeys.Add(m.Body)
                End If
            End If

            uu.RegisterKey = String.Join(",", rKeys.ToArray)
            ' Called after RegisterKey is rewritten, so the check sees the updated key list.
            uu.CheckMobileConnection()

            If String.IsNullOrEmpty(uu.RegisterKey) Then
                'set when conncected after timeout, or removed register key from device, offline, disappeared in userlist on web
                uu.DisplayMobileStatusOnline = False
            End If

            ' Forwarded with From set to the user's JID, so the key change is recorded for that
            ' user.
            SendToCS(m)

            ' With pushconn set, no mobile-status display and no connections of any kind, the user
            ' is removed from LSUserCollection first and disposed after.
            If m.HasAttribute("pushconn") AndAlso uu.DisplayMobileStatusOnline = False AndAlso uu.GetAllConnectionCount = 0 Then
                LSUserCollection.Remove(uu.Key())
                uu.FinalizeDispose()
            End If
        Catch ex As Exception
            Func.AppendFile("ProcessRegisterKey", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag becomes True only for the body "1"; any other body clears it. Offline_Process reads
    ''' it: a set flag withholds the offline Show and adds clearpush.
    ''' </summary>
    Private Shared Sub ProcessSignoutAllDevices(ByVal CUser As BELREDOR.OMUser.User, ByVal e As BELREDOR.Packet.protocol.client.Message)
        Try
            CType(CUser, MultiUser).SingoutAllDevices = e.Body.Equals("1")
        Catch ex As Exception
            Func.AppendFile("ProcessSignoutAllDevices", ex)
        End Try
    End Sub

    Private Shared Sub ProcessLeaveGroupChat(ByVal CUser As BELREDOR.OMUser.User, ByVal e As BELREDOR.Packet.protocol.client.Message)

    End Sub

    ''' <summary>
    ''' Replies on the asking connection with every group-chat key for the user. The keys found by
    ''' MUC come first, then the user's pending GroupChats, which are cleared so each pending key is
    ''' sent once. Example: "r1,r2" plus ["t1"] gives "r1,r2,t1". Duplicates are kept.
    ''' </summary>
    Private Shared Sub RequestTempGroupChats(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            ' The type check is exact, so only an UnauthUser itself is refused here.
            If CUser.GetType.Equals(GetType(UnauthUser)) Then
                Return
            End If

            Dim uu As MultiUser = CUser
            Dim gropupchatKeys As String = MUC.GetAllGroupchatKeysForUser(uu.Jid)

            If uu.GroupChats IsNot Nothing AndAlso uu.GroupChats.Count > 0 Then
                Dim tmpKey As String = String.Join(",", uu.GroupChats.ToArray)

                If String.IsNullOrEmpty(gropupchatKeys) = False Then
                    gropupchatKeys = String.Format("{0},{1}", gropupchatKeys, tmpKey)
                Else
                    gropupchatKeys = tmpKey
                End If

                uu.GroupChats.Clear()
            End If

            ' When neither source gives a key, no reply is sent.
            If String.IsNullOrEmpty(gropupchatKeys) Then
                Return
            End If

            m.Body = gropupchatKeys
            c.Send(m)
        Catch ex As Exception
            Func.AppendFile("RequestTempGroupChats", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the active voice calls the user can see: the user's own record, the records of every
    ''' group chat the user belongs to, and the records of any rooms named in the rooms attribute.
    ''' Each call becomes "FromKey|VoiceKey|flag" and the entries are joined by ';'. A room named in
    ''' both sources is listed twice.
    ''' </summary>
    Private Shared Sub RequestActiveVoiceCalls(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim uu As MultiUser = CUser
            Dim calls As New List(Of VoiceCallUser)
            Dim uc As VoiceCallUser = VoiceCallCollection.GetUser(CUser.Key)

            ' The MUC key string is split on ','. An empty string still gives one empty key.
            Dim ocalls As VoiceCallUser() = VoiceCallCollection.GetUsers(MUC.GetAllGroupchatKeysForUser(uu.Jid).Split(","), CUser.User_Id)
            Dim sList As New StringBuilder

            Dim rooms As String = m.GetAttribute("rooms")

            If uc IsNot Nothing Then
                calls.Add(uc)
            End If

            If ocalls IsNot Nothing AndAlso ocalls.Count > 0 Then
                calls.AddRange(ocalls)
            End If

            If String.IsNullOrEmpty(rooms) = False Then
                Dim vcalls As VoiceCallUser() = VoiceCallCollection.GetUsers(rooms.Split(","), CUser.User_Id)
                If vcalls IsNot Nothing AndAlso vcalls.Count > 0 Then
                    calls.AddRange(vcalls)
                End If
            End If

            If calls.Count > 0 Then
                ' The loop reuses uc as its variable, so the user's own record is overwritten once
                ' the list has been built.
                For Each uc In calls
                    For Each cCall As VoiceCallUserDetail In uc.VoiceCalls
                        sList.AppendFormat("{0}|{1}|{2};", cCall.FromKey, cCall.VoiceKey, Func.CBit(cCall.IsChatroom))
                    Next
                Next
            End If

            ' Drops the ';' that follows the last entry, so two calls give "a|v1|1;b|v2|0".
            If sList.Length > 0 Then
                sList.Remove(sList.Length - 1, 1)
            End If

            ' The rooms attribute is removed before the reply goes back on the same connection.
            m.RemoveAttribute("rooms")
            m.Body = sList.ToString
            c.Send(m)
        Catch ex As Exception
            Func.AppendFile("RequestTempGroupChats", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates VoiceCallCollection from call signals, keyed by the K attribute. R="1" is checked
    ''' first; a message whose R has another value falls through to the A and C checks. The A and C
    ''' branches pass the two parties in opposite orders.
    ''' </summary>
    Public Shared Sub ProcessVoiceMessage(ByVal u As BELREDOR.OMUser.XUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim key As String = m.GetAttribute("K")
            Dim [to] As String = m.To.Bare
            Dim from As String
            Dim chatroom As Boolean = m.HasAttribute("chatroom")

            ' Without a From, the sending user's own key stands in as the caller.
            If m.From IsNot Nothing Then
                from = m.From.Bare
            Else
                from = CType(u, BELREDOR.OMUser.User).Key
            End If

            If m.HasAttribute("R") AndAlso m.GetAttribute("R").Equals("1") Then
                VoiceCallCollection.Add([to], from, key, chatroom)
            ElseIf m.HasAttribute("A") Then
                VoiceCallCollection.Remove(from, [to], key)
            ElseIf m.HasAttribute("C") Then
                VoiceCallCollection.Remove([to], from, key)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records or clears that this user declined the group call named by gkey. A message addressed
    ''' to the user's own bare key changes nothing. A="1" clears the entry; any other value, or no A
    ''' at all, adds it.
    ''' </summary>
    Public Shared Sub ProcessVoiceMessageDeclinedUser(ByVal u As BELREDOR.OMUser.XUser, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            If ToBareKey(CType(u, BELREDOR.OMUser.User).Key) = m.To.Bare Then
                Return
            End If


            Dim key As String = CType(u, BELREDOR.OMUser.User).Key
            Dim gkey As String = m.GetAttribute("gkey")

            If m.HasAttribute("A") AndAlso m.GetAttribute("A").Equals("1") Then
                VoiceCallCollection.RemoveDeclinedUser(gkey, key)
            Else
                VoiceCallCollection.AddDeclinedUser(gkey, key)
            End If

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a file-download message. The target's session moves to tsid and sid becomes the
    ''' sender's. The company id comes from CUser when there is one, and only from the cid attribute
    ''' otherwise. Then exactly one route is taken: the store connection, a plug-in or remote user,
    ''' or normal user delivery.
    ''' </summary>
    Private Shared Sub ProcessDownloadFile(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal e As BELREDOR.Packet.protocol.client.Message)
        Try
            If e.From Is Nothing Then
                e.From = CType(CUser, MultiUser).Jid
            End If

            ' The target session is kept as tsid before sid is overwritten. SendtoUser uses tsid
            ' to reach that single session.
            If e.HasAttribute("sid") Then
                e.SetAttribute("tsid", e.GetAttribute("sid"))
            End If

            If c IsNot Nothing Then
                e.SetAttribute("sid", c.SessionId)
            End If

            Dim cid As Long
            If e.HasAttribute("cid") Then
                Long.TryParse(e.GetAttribute("cid"), cid)
            End If

            If CUser IsNot Nothing Then
                cid = CUser.C_Id
            End If

            Dim remoteserver As Boolean = e.HasAttribute("remoteserver")

            ' For a remote-server download sent to a room JID, the resource part is resolved to a
            ' local user, and that user's JID becomes the target.
            If remoteserver AndAlso e.To.Bare.Contains("conference.") AndAlso String.IsNullOrEmpty(e.To.Resource) = False Then
                Dim ru As MUser = LSUserCollection.GetUserByName(e.To.Resource)

                If ru IsNot Nothing Then
                    e.To = ru.Jid
                End If
            End If

            ' A plug-in download with a display name and no direct user target creates the missing
            ' remote user and switches to the remote route.
            If e.HasAttribute("rsid") AndAlso e.HasAttribute("dname") Then
                If e.To Is Nothing OrElse
                   (e.To IsNot Nothing AndAlso e.To.Bare.Contains("conference.")) Then

                    PluginAction.CreatePluginUserForMissingRemoteUser(CUser, e)
                    remoteserver = True
                End If
            End If

            ' Companies that save files, and every drive file, go to gSSCon stamped with cid and
            ' the sender's session as esid. This path wins over the remote route.
            If CompanyLogCollection.IsSaveFile(cid) OrElse e.HasAttribute("drivefile") = True Then
                e.SetAttribute("cid", cid)

                If c IsNot Nothing Then
                    e.SetAttribute("esid", c.SessionId)
                End If
                gSSCon.Send(e)
            ElseIf remoteserver Then
                SendToPluginUser(e.To, e)
            Else
                ' Passing CAD.DOWNLOAD_FILE lets SendtoUser answer a user downloading their own
                ' file on this same connection.
                SendtoUser(CUser, c, e, CAD.DOWNLOAD_FILE)
            End If

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

#End Region

#Region " Send Conncetion "
    ''' <summary>
    ''' Each send wrapper below logs and swallows any exception, so callers never learn that a send
    ''' failed.
    ''' </summary>
    Public Shared Sub SendToCS(ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            gCSCon.SendToCS(e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Typed overload: passes the MESSAGE_TYPE on to gLSCon.SendToLS. The untyped overload below
    ''' uses gLSCon.Send instead.
    ''' </summary>
    Public Shared Sub SendToLS(ByVal mt As MESSAGE_TYPE, ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            gLSCon.SendToLS(mt, e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendToLS(ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            gLSCon.Send(e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendToSS(ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            gSSCon.SendToSS(e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
#End Region


#Region " Offline "
    ''' <summary>
    ''' Takes a user offline. Voice calls are removed and an unavailable presence is built and
    ''' announced, either through SendToCS or to every other local user. Then the logout event is
    ''' raised, room membership is trimmed, and the user is dropped or disposed unless mobile
    ''' delivery keeps it. Return Nothing in a Boolean function gives False, which is the result
    ''' when CUser is Nothing or an error is logged.
    ''' </summary>
    Public Shared Function Offline_Process(ByVal CUser As BELREDOR.OMUser.User, _
                                           Optional SameUser As Boolean = False, _
                                           Optional delaySeconds As Integer = 0, _
                                           Optional networkID As Int16 = 0, _
                                           Optional isMobile As Boolean = False, _
                                           Optional deviceID As String = "") As Boolean

        Try
            If CUser Is Nothing Then
                If TRACE_LOG Then
                    Func.AppendFile("Offline_Process - cuser is nothing")
                End If

                Return Nothing
            End If

            ' Voice calls are removed before anything else, even for users the User_Id check below
            ' skips.
            VoiceCallCollection.RemoveVoiceCall(CUser.Key)

            ' The cast to MUser throws for any other user kind, and the handler logs it.
            Dim uu As MultiUser = CType(CUser, MUser)

            If TRACE_LOG Then
                Func.AppendFile("Offline_Process: " & uu.Display_Name & ", " & uu.User_Id & ", " & CUser.User_Id)
            End If

            Dim e As New BELREDOR.Packet.protocol.client.Presence()
            e.From = uu.Jid
            e.Type = protocol.client.PresenceType.unavailable

            ' The offline Show is set only for a user with a register key who has not asked to
            ' sign out of all devices. Every other user gets a bare unavailable presence.
            If String.IsNullOrEmpty(uu.RegisterKey) = False AndAlso uu.SingoutAllDevices = False Then
                e.Show = protocol.client.ShowType.offline
            End If

            If delaySeconds > 0 Then
                e.SetAttribute("delayseconds", delaySeconds)
            End If

            ' A zero networkID argument means that the user's own NetworkID is used.
            If networkID = 0 Then
                networkID = uu.NetworkID
            End If

            uu.IsTerminalClient = False
            ' Network fields are added only when the network id is positive. Device id and mobile
            ' flag go with them only when deviceID is given.
            If networkID > 0 Then
                e.SetAttribute("nid", networkID)
                e.SetAttribute("tclient", 0)

                If String.IsNullOrEmpty(deviceID) = False Then
                    e.SetAttribute("deviceid", deviceID)
                    e.SetAttribute("ismob", Func.CBit(isMobile))
                End If
            End If

            ' Users with User_Id 0 or less only get a trace line. None of the steps below run for
            ' them.
            If CUser.User_Id > 0 Then
                ' A user kept alive by mobile-status display or a mobile connection stays in the
                ' collection with offline status. Any other user is removed.
                If uu.DisplayMobileStatusOnline = False AndAlso uu.HaveMobileConnection = False Then
                    LSUserCollection.Remove(CUser.Key)
                Else
                    uu.UserStatus = BELREDOR.Packet.protocol.client.ShowType.offline
                End If

                If TRACE_LOG Then
                    Func.AppendFile("Offline_Process-TempUser: " & uu.IsTempUser & "," & uu.User_Id)
                End If

                ' Temporary users are never announced.
                If uu.IsTempUser = False Then
                    ' The presence goes to gCSCon when it is connected. Otherwise it is sent to
                    ' every other local user through SendGroupMsg.
                    If gCSCon IsNot Nothing AndAlso gCSCon.isConnected Then
                        e.SetAttribute("cid", CUser.C_Id)

                        If uu.SingoutAllDevices Then
                            e.SetAttribute("clearpush", "1")
                        End If

                        If TRACE_LOG Then
                            Func.AppendFile("Offline_Process-SendToCS: " & e.ToString)
                        End If

                        SendToCS(e)
                    Else
                        SendGroupMsg(CUser.User_Id, e)
                    End If
                End If

                uu.RaiseLogout()

                ' Without mobile-status display, non-temporary users leave every room. With it,
                ' they leave only the rooms that MUC.RemoveUserFromRSSingleChatMUCOnly handles.
                If uu.DisplayMobileStatusOnline = False Then
                    If uu.IsTempUser = False Then
                        MUC.RemoveUserFromMUC(uu.Jid)
                    End If

                    If uu.HaveMobileConnection = False Then
                        Dim userId As Long = CUser.User_Id

                        If TRACE_LOG Then
                            Func.AppendFile("Offline_Process-Before-FinalizeDispose: " & userId)
                        End If
                        ' Disposed only when no mobile connection remains. The id is read
                        ' beforehand so the trace lines after disposal can still name the user.
                        CUser.FinalizeDispose()

                        If TRACE_LOG Then
                            Func.AppendFile("Offline_Process-After-FinalizeDispose: " & userId)
                        End If
                    End If
                Else
                    If uu.IsTempUser = False Then
                        MUC.RemoveUserFromRSSingleChatMUCOnly(uu.Jid)
                    End If
                End If

            Else
                If TRACE_LOG Then
                    Func.AppendFile("Offline_Process-not executed: " & uu.Display_Name & ", " & uu.User_Id & ", " & CUser.User_Id)
                End If
            End If

            Return True
        Catch ex As Exception
            Func.AppendFile("*** Error in Offline_Process: " & ex.Message)
        End Try

        Return Nothing
    End Function


#End Region

#Region " SendtoUser "
    ''' <summary>
    ''' Delivers a message to its addressee. Room JIDs are mapped to a user through MUC, messages
    ''' for another server go to SendToRemote, and local users get it only when live, when pushFire
    ''' is set or when they are plug-in users. An unknown local addressee gets nothing.
    ''' </summary>
    Private Shared Sub SendtoUser(ByVal CUser As BELREDOR.OMUser.MUser,
                                  ByVal c As BELREDOR.OMSockets.XmppConnection,
                                  ByVal msg As BELREDOR.Packet.protocol.client.Message,
                                  Optional ByVal cmd As CAD = 0,
                                  Optional ByVal pushFire As Boolean = False)
        Try
            If msg.To Is Nothing Then
                Return
            End If

            If msg.From Is Nothing Then
                msg.From = CUser.Jid
            End If


            ' If MUC finds no user key for the room JID, the room JID stays as the target.
            If msg.To.Bare.Contains("conference.") Then
                Dim key As Jid = MUC.GetUserKeyFromMUC(msg.To)

                If key IsNot Nothing Then
                    msg.To = key
                End If
            End If

            Dim svrKey As String = ServerKey(msg.To.Bare)

            ' The server part of the address decides the route. Any key other than gASKEY sends
            ' the message to that linked server.
            If gASKEY.Equals(svrKey) = False Then
                SendToRemote(CUser, svrKey, msg)
                Return
            End If

            Dim tu As BELREDOR.OMUser.MUser = LSUserCollection.GetUser(msg.To.Bare.ToString)
            Dim mu As MultiUser = TryCast(tu, MultiUser)
            Dim pluginUser As Boolean = IsPluginUser(msg.To.Bare)
            If tu IsNot Nothing Then
                ' A local user found without live connections still gets the message when pushFire
                ' or plug-in status allows it. A user that is an MUser but not a MultiUser counts
                ' as having no connections.
                If (mu IsNot Nothing AndAlso mu.GetConnectionCount > 0) OrElse pushFire OrElse pluginUser Then
                    ' tsid sends the message to that one session instead of all of the user's
                    ' sessions.
                    If msg.HasAttribute("tsid") Then '' on multiconnections for sending the online file message send to client
                        tu.Send(msg.GetAttribute("tsid"), msg)
                    Else
                        ' A user downloading their own file gets it back on the connection that
                        ' asked. Anything else goes to all of the user's connections.
                        If CUser IsNot Nothing AndAlso tu.User_Id = CUser.User_Id AndAlso cmd = CAD.DOWNLOAD_FILE Then
                            tu.Send(c, msg)
                        Else
                            tu.Send(msg)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Func.AppendFile("*** Error in SendtoUser", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one element to each user id in a ';'-separated list. Every id is resolved on this
    ''' server through gASKEY. A user with live connections gets the element directly, and a message
    ''' for a user without them goes the offline route. Example: "12;15" with 12 online and 15
    ''' offline sends e to 12 and an offline copy to 15.
    ''' </summary>
    Private Shared Sub SendtoMultiUsers(ByVal CUser As BELREDOR.OMUser.User, _
                                        ByVal sUsers As String, _
                                        ByVal cmd As CAD, ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            Dim tempArr As String() = sUsers.Split(";")
            Dim sName As String = String.Empty
            ' The dest list is removed before any copy is sent.
            e.RemoveAttribute("dest")
            For Each userID As String In tempArr
                Try
                    ' Each user is handled in its own Try, so a bad id or a failed send does not
                    ' stop the rest of the list.
                    Dim tu As MultiUser = LSUserCollection.GetUser(FormatUserKey(gASKEY, userID))

                    If tu IsNot Nothing AndAlso tu.GetConnectionCount > 0 Then
                        tu.Send(e)
                    ElseIf TypeOf e Is protocol.client.Message Then
                        ' A user not signed in: her copy goes the offline route (flag 17), handed over at her next sign-in.
                        Dim om = CType(e.Clone(), protocol.client.Message)
                        om.To = CreateJID(FormatUserKey(gASKEY, userID), "")
                        Process_OfflineMessage(CUser, userID, om)
                    End If
                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Answers a device-info request. The body is extended to "body||NetworkID||remote IP||IPv4
    ''' address||rsid||terminal flag" and sent back through SendtoUser. An empty body becomes "||"
    ''' first. rsid is this connection's session only when From and To name the same user.
    ''' </summary>
    Private Shared Sub ResponseDeviceInfo(ByVal cuser As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try


            Dim remoteIP = c.RemoteEndPoint().Address.ToString()
            Dim localIP = GetIPV4Address(c.RemoteEndPoint().Address)
            Dim body As String = m.Body
            Dim rsid As String = String.Empty

            If m.From IsNot Nothing AndAlso m.To IsNot Nothing AndAlso m.From.User = m.To.User Then
                rsid = c.SessionId
            End If


            If String.IsNullOrEmpty(body) Then
                body = "||"
            End If


            '-- add network id into message body
            body = String.Format("{0}||{1}||{2}||{3}||{4}||{5}", body, c.NetworkID, remoteIP, localIP, rsid, Func.CBit(c.IsTerminalClient))
            m.Body = body



            SendtoUser(cuser, c, m)
        Catch ex As Exception

            ' The message is logged before the exception, so the failing packet can be found.
            Func.AppendFile(m.ToString)
            Func.AppendFile(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Signs out one of the user's devices and clears that device's access key. An empty body means
    ''' the requesting connection itself: no stream failure is sent, and the user id may come from
    ''' From when the user's own is 0. A body naming a session id sends an aborted SASL failure to
    ''' that connection instead. An unknown session id does nothing.
    ''' </summary>
    Private Shared Sub SignoutOtherDevice(ByVal cuser As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim sessionID As String = m.Body
            Dim uid As Long = cuser.User_Id
            Dim deviceID As String

            If String.IsNullOrEmpty(sessionID) Then 'Me
                deviceID = c.DeviceID

                If uid = 0 AndAlso m.From IsNot Nothing Then
                    uid = m.From.User
                End If
            Else 'Others device
                Dim oc As BELREDOR.OMSockets.XmppConnection = cuser.GetConnection(sessionID)

                If oc Is Nothing Then
                    Return
                End If

                Dim f As protocol.stream.SASLFailure = New protocol.stream.SASLFailure(protocol.stream.SASLFailureType.aborted)
                deviceID = oc.DeviceID

                oc.Send(f)
            End If

            ' The key is cleared only when both a positive user id and a device id are known.
            If uid > 0 AndAlso String.IsNullOrEmpty(deviceID) = False Then
                gLS.ClearDevicesAccessKeyMeOnly(uid, deviceID)
            End If

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replies with the company's VoiceCodecSettings value. If no setting exists, the body goes
    ''' back unchanged, after Swap, on the asking connection.
    ''' </summary>
    Private Shared Sub ResponseVoiceCodecSettings(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try

            If gTrace Then
                TraceLog.Write("ResponseVoiceCodecSettings")
            End If

            Dim sttp As BELREDOR.CALTANIA.DTO.Settings = gLS.GetSettingsByBigType(gCOMPANYID, "VoiceCodecSettings")
            If sttp IsNot Nothing Then
                m.Body = sttp.Value
            End If
            m.Swap()
            c.Send(m)
        Catch ex As Exception
            Func.AppendFile(ex)

        End Try
    End Sub

#Region " Send Group "
    ''' <summary>
    ''' Exclude uid
    ''' </summary>
    Public Shared Sub SendGroupMsg(ByVal uid As Long, ByVal bData() As Byte, ByVal messageType As MESSAGE_TYPE)
        ' Broadcast in raw bytes. The payload is packed once with SUPack, and the same buffer goes
        ' to every user except uid. Logout_LinkServer passes 0, so only users whose id is 0 are
        ' skipped there.
        Try
            Dim uArr As BELREDOR.OMUser.User() = LSUserCollection.GetUsers

            Dim uu As BELREDOR.OMUser.User
            Dim b() As Byte = Func.SUPack(messageType, bData)

            For i As Integer = 0 To UBound(uArr)
                ' Each send has its own Try, so one failed user does not stop the broadcast.
                Try
                    uu = uArr(i)
                    If uu Is Nothing Then
                        Continue For
                    End If

                    If uu.User_Id = uid Then
                        Continue For
                    End If

                    uu.Send(b)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in SendGroupMsg: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Element broadcast with the same uid exclusion. Each target is cast to MUser, and a cast or
    ''' send failure is swallowed for that user only.
    ''' </summary>
    Public Shared Sub SendGroupMsg(ByVal uid As Long, ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            Dim uArr As BELREDOR.OMUser.User() = LSUserCollection.GetUsers

            Dim uu As BELREDOR.OMUser.User

            For i As Integer = 0 To UBound(uArr)
                Try
                    uu = uArr(i)
                    If uu Is Nothing Then
                        Continue For
                    End If

                    If uu.User_Id = uid Then
                        Continue For
                    End If

                    CType(uu, BELREDOR.OMUser.MUser).Send(e)
                Catch ex As Exception

                End Try

            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in SendGroupMsg: " & ex.Message)
        End Try
    End Sub
#End Region

#Region " Offline Msg "

    ''' <summary>
    ''' Marks a message with ur="1" and the sender's company id, then gives it the offline route.
    ''' The recipient gets it directly, packed as DB_Process_Offline, when one of their connections
    ''' is marked ValidConnection. Otherwise it goes to gLSCon with that type to be kept.
    ''' </summary>
    Private Shared Sub Process_OfflineMessage(ByVal CUser As BELREDOR.OMUser.User,
                                       ByVal dest As String,
                                       ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try


            msg.SetAttribute("ur", "1")

            If CUser IsNot Nothing Then
                msg.SetAttribute("cid", CUser.C_Id)
            End If
            ' A user whose session is bound takes it now, as the log role hands a kept one over; it is kept only for a
            ' user without one, whose roster request (which follows his bind) hands it over; the two go one at a time, so a
            ' line kept as he signs in is kept before his request asks for it.
            SyncLock OfflineLock
                Dim tu = TryCast(LSUserCollection.GetUser(msg.To.Bare.ToString), MultiUser)
                ' The check walks a copy of the connection list, so connections added or removed
                ' meanwhile do not break the scan. A missing To throws, and the failure is logged.
                If tu IsNot Nothing AndAlso tu.UserConnections.Copy.Any(Function(uc) uc.ValidConnection) Then
                    ' Leaving with Return inside SyncLock still releases OfflineLock.
                    tu.Send(XmppPack(MESSAGE_TYPE.DB_Process_Offline, msg))
                    Return
                End If
                SendToLS(MESSAGE_TYPE.DB_Process_Offline, msg)
            End SyncLock

        Catch ex As Exception
            Func.AppendFile("*** Error in Process_OfflineMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only an _ipacket with no body is handled: it is stamped with cid and mt set to cfile and
    ''' handed to SendToLogServer. A chat message, and any other type, returns without further
    ''' action here.
    ''' </summary>
    Public Shared Sub StoreOfflineMessage(ByVal u As BELREDOR.OMUser.MUser, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Select Case msg.Type
                Case protocol.client.MessageType.chat
                    If msg.Body Is Nothing Then
                        Return
                    End If
                Case protocol.client.MessageType._ipacket
                    If msg.Body IsNot Nothing Then
                        Return
                    End If

                    msg.SetAttribute("cid", CType(u, BELREDOR.OMUser.User).C_Id)
                    msg.SetAttribute("mt", BELREDOR.Packet.protocol.client.MessageType.cfile)
                    SendToLogServer(msg)
            End Select
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a server-delivered receipt for messageId to user u, stamped "ut" with the current UTC
    ''' time. The file and error flags are added as "1" only when asked. A Nothing u sends nothing.
    ''' </summary>
    Public Shared Sub SendDeliveredEvent(ByVal u As MUser, ByVal messageId As String, ByVal from As Jid, ByVal [to] As Jid, Optional ByVal isFile As Boolean = False, Optional ByVal isError As Boolean = False)
        Try
            If u Is Nothing Then
                Return
            End If

            Dim m As New BELREDOR.Packet.protocol.client.Message
            m.Type = protocol.client.MessageType.chat
            m.From = from
            m.To = [to]
            m.XEvent = New BELREDOR.Packet.protocol.x.Event
            m.XEvent.ServerDelivered = True
            m.XEvent.Id = messageId
            m.SetAttribute("ut", Now.ToUniversalTime)
            If isFile Then
                m.SetAttribute("file", "1")
            End If

            If isError Then
                m.SetAttribute("error", "1")
            End If

            u.Send(m)

        Catch ex As Exception
            Func.AppendFile(String.Format("*** Error in SendOfflineEvent : {0}", ex.Message))
        End Try
    End Sub


    ''' <summary>
    ''' Deletes a stored offline file once it is no longer needed. Info files under File\Info name
    ''' the stored file, and the one whose OrginalHash equals the message id is chosen. Its base
    ''' name (fileMD5) picks the data file in File, and both files are deleted. Only the first match
    ''' counts. Example: File\Info\abc.x matching the id deletes File\abc.* and the info file.
    ''' </summary>
    Public Shared Sub DeleteOfflineFile(ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If msg Is Nothing OrElse msg.[To] Is Nothing Then
                Return
            End If

            ' A file attribute with any value other than "1" stops here. A message with no file
            ' attribute goes on.
            If msg.HasAttribute("file") AndAlso msg.GetAttribute("file").ToString().Equals("1") = False Then
                Return
            End If

            Dim messageId As String = MessageHandler.GetMessageId(msg)
            Dim uid As Long = msg.To.ToString.UserID

            ' A To whose user id parses to 0 has no offline directory, so nothing is deleted.
            If uid = 0 Then
                Return
            End If

            ''directory
            Dim directory As String = SSActions.GetOfflineUserDirectory(uid, gCOMPANYID)
            If String.IsNullOrEmpty(directory) OrElse IO.Directory.Exists(directory) = False Then
                Return
            End If

            Dim infoDirectory As String = IO.Path.Combine(directory, "File\Info")
            Dim fileDirectory As String = IO.Path.Combine(directory, "File")

            If IO.Directory.Exists(infoDirectory) = False Then
                Return
            End If


            Dim di As New IO.DirectoryInfo(infoDirectory)
            Dim fileList As IO.FileInfo() = di.GetFiles("*.*")
            Dim info As OfflineFileInfo
            Dim offlineFile As String = String.Empty
            Dim fileMD5 As String = String.Empty

            If fileList.Length > 0 Then
                For Each fileItem In fileList
                    info = SSActions.GetOfflineFileInfo(fileItem.FullName)
                    If info IsNot Nothing AndAlso String.IsNullOrEmpty(info.OrginalHash) = False AndAlso _
                        info.OrginalHash = messageId Then
                        offlineFile = fileItem.FullName
                        fileMD5 = IO.Path.GetFileNameWithoutExtension(fileItem.Name)
                        Exit For
                    End If
                Next

                If String.IsNullOrEmpty(offlineFile) = False Then
                    di = New IO.DirectoryInfo(fileDirectory)
                    fileList = di.GetFiles("*.*")

                    ' The info file is deleted only together with a data file of the same base
                    ' name. An info match with no data file leaves both in place.
                    If fileList.Length > 0 Then
                        For Each fileItem In fileList
                            If fileMD5 = IO.Path.GetFileNameWithoutExtension(fileItem.Name) Then
                                IO.File.Delete(fileItem.FullName)
                                IO.File.Delete(offlineFile)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards an element to a linked server by its key. When that server is not connected, a
    ''' plain Message goes to StoreOfflineMessage, and any other element is dropped. The check uses
    ''' GetType.Equals, so it matches Message exactly and excludes subclasses.
    ''' </summary>
    Public Shared Sub SendToRemote(ByVal u As MUser, ByVal serverKey As String, ByVal msg As BELREDOR.Packet.protocol.Element)
        Try
            Dim svr As BELREDOR.OMUser.User = RemoteASCollection.GetApplicationServer(serverKey)

            If svr IsNot Nothing Then
                CType(svr, BELREDOR.VelneLix.RemoteAS).Send(msg)
            ElseIf msg.GetType.Equals(GetType(protocol.client.Message)) Then
                StoreOfflineMessage(u, msg)
            End If

        Catch ex As Exception
            Func.AppendFile(String.Format("*** Error in SendToRemote ({0}): {1}", msg.ToString, ex.Message))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Delivers to a plug-in user. For room JIDs that are not registered users, the lookup falls
    ''' back to the resource part as a user name. No match sends nothing.
    ''' </summary>
    Public Shared Sub SendToPluginUser(ByVal toJiD As Jid, ByVal ele As BELREDOR.Packet.protocol.Element)
        Try
            Dim tu As BELREDOR.OMUser.MUser = LSUserCollection.GetUser(toJiD.Bare)

            If tu Is Nothing AndAlso toJiD.Bare.Contains("conference.") Then
                tu = LSUserCollection.GetUserByName(toJiD.Resource)
            End If

            If tu Is Nothing Then
                Return
            End If

            tu.Send(ele)
        Catch ex As Exception
            Func.AppendFile("SendFileToPluginUser", ex)
        End Try
    End Sub


#Region " Linkserver "

    ''' <summary>
    ''' Turns an incoming link-server login into a RemoteAS registered under its key. The body must
    ''' be "port^serverKey". A shorter body fails at the index and is logged. The connection moves
    ''' from the login user to the new RemoteAS and leaves UnauthUserCollection. An existing server
    ''' with the same key is taken offline before the new one is added. Then SYS_HELLO is sent.
    ''' </summary>
    Public Shared Function Login_Linkserver(ByVal aServer As XUser, ByVal msg As BELREDOR.Packet.protocol.client.Message) As Boolean
        Try
            Dim raddress As String = CType(aServer.GetRemoteIp, String)
            Dim vals As String() = Strings.Split(msg.Body, "^")
            Dim port As String = vals(0)
            Dim serverKey As String = vals(1)
            Dim svr As New BELREDOR.VelneLix.RemoteAS(raddress, port, serverKey)

            Func.AppendFile(String.Format("{0} {1} {2} - Login Success.", raddress, port, serverKey))

            CType(aServer, BELREDOR.OMUser.User).RemoveConnection()

            Dim uc As XmppConnection = aServer.GetConnection

            aServer.RemoveConnection(uc)

            svr.setConnection(uc)
            UnauthUserCollection.Remove(aServer.GetConnection.SessionId)

            If RemoteASCollection.CheckApplicationServerExists(serverKey) Then
                Func.AppendFile(String.Format("Same Linkserver: {0}", serverKey))
                ' The old server is told to go offline before Add replaces it under the same key.
                RemoteASCollection.GetApplicationServer(serverKey).OfflineLS()
            End If

            RemoteASCollection.Add(serverKey, svr)

            svr.Send(XmppPack(MESSAGE_TYPE.cmd_direct, CAD.SYS_HELLO))
        Catch ex As Exception
            Func.AppendFile("*** Error in Login_RemoteAS: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Tells every local user that the server with this key has gone, then drops it from
    ''' RemoteASCollection. The payload is the SYS_QUIT character followed by the key and ';', as in
    ''' SYS_QUIT+"srvA;".
    ''' </summary>
    Public Shared Function Logout_LinkServer(ByVal key As String) As Boolean
        Try
            SendGroupMsg(0, Func.StringToBytes(Convert.ToChar(CAD.SYS_QUIT) & key & ";"), MESSAGE_TYPE.cmd_direct)

            RemoteASCollection.Remove(key)
        Catch ex As Exception
            Func.AppendFile("*** Error in Offline_RemoteAS: " & ex.Message)
        End Try
    End Function

    Public Shared Function GetRemoteASCount() As Integer
        Try
            ' On an exception the function logs and returns 0, the Integer default.
            Return RemoteASCollection.GetApplicationServersCount
        Catch ex As Exception
            Func.AppendFile("*** Error in GetRemoteASCount: " & ex.Message)
        End Try
    End Function

    Public Shared Sub DisconnectAllUsers()
        Try
            If TRACE_LOG Then
                Func.AppendFile("ASActions-DisconnectAllUsers")
            End If

            ' Hands disconnection of every local user to LSUserCollection.Dispose.
            LSUserCollection.Dispose()
        Catch ex As Exception
            Func.AppendFile("*** Error in DisconnectAllUsers: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connections of each user in the array. The type test is exact, so subclasses of
    ''' MultiUser use the single-connection close. A user that fails to close is skipped without
    ''' logging.
    ''' </summary>
    Public Shared Sub DisconnectAllUsers(ByVal users As BELREDOR.OMUser.User())
        Try
            If users Is Nothing OrElse users.Count = 0 Then
                Return
            End If

            If TRACE_LOG Then
                Func.AppendFile("DisconnectAllUsers")
            End If

            Dim oUser As BELREDOR.OMUser.User

            For j As Integer = 0 To UBound(users)
                Try
                    oUser = users(j)

                    If oUser Is Nothing Then
                        Continue For
                    End If

                    If oUser.GetType.Equals(GetType(MultiUser)) Then
                        CType(oUser, MultiUser).CloseConnections()
                    Else
                        oUser.CloseConnection()
                    End If

                Catch ex As Exception

                End Try

            Next

            users = Nothing
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same closing rules as the array overload, for users looked up by id. Ids with no local user
    ''' are skipped.
    ''' </summary>
    Public Shared Sub DisconnectUsers(ByVal users As List(Of Long))
        Try
            If users Is Nothing OrElse users.Count = 0 Then
                Return
            End If

            Dim oUser As BELREDOR.OMUser.User

            For Each uid As Long In users
                Try
                    oUser = LSUserCollection.GetUserByID(uid)

                    If oUser Is Nothing Then
                        Continue For
                    End If

                    If oUser.GetType.Equals(GetType(MultiUser)) Then
                        CType(oUser, MultiUser).CloseConnections()
                    Else
                        oUser.CloseConnection()
                    End If
                Catch ex As Exception

                End Try
            Next

            users = Nothing
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the object that can reach a key. Room keys use GroupServerKey and all other keys use
    ''' ServerKey. Local keys give the LSUserCollection entry, or Nothing when checkConnectionCnt is
    ''' set and it has no connections. Other keys give the linked server. Any exception, such as a
    ''' non-MultiUser during the count check, gives Nothing.
    ''' </summary>
    Public Shared Function GetXUser(ByVal uKey As String, Optional ByVal checkConnectionCnt As Boolean = False) As XUser
        Try
            Dim tu As XUser
            Dim serverKey As String

            If uKey.Contains("conference.") Then
                serverKey = GroupServerKey(uKey)
            Else
                serverKey = ServerKey(uKey)
            End If

            If gASKEY.Equals(serverKey) Then
                tu = LSUserCollection.GetUser(uKey)

                If tu IsNot Nothing AndAlso checkConnectionCnt Then
                    If CType(tu, MultiUser).GetConnectionCount = 0 Then
                        tu = Nothing
                    End If
                End If
            Else
                tu = RemoteASCollection.GetApplicationServer(serverKey)
            End If

            Return tu
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' True only for a local user with at least one connection. On an exception the result is the
    ''' default False.
    ''' </summary>
    Public Shared Function CheckUserExists(ByVal key As String) As Boolean
        Try
            Dim tu As MultiUser = LSUserCollection.GetUser(key)

            If tu IsNot Nothing AndAlso tu.GetConnectionCount > 0 Then
                Return True
            Else

                Return False
            End If
        Catch ex As Exception
            Func.AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)
        End Try
    End Function

#End Region

#Region "MobileUserDefaultLogin"

    ''' <summary>
    ''' Registers every mobile user of this company that has valid push registrations as an offline
    ''' user. When push notifications are on, it also gives each registration a push connection. A
    ''' null DisplayMobileStatusOnline in the client settings counts as False.
    ''' </summary>
    Public Shared Sub MobileUserDefaultLogin()
        Try
            If TRACE_LOG Then
                Func.AppendFile("MobileUserDefaultLogin")
            End If

            Dim companyId As Long = gCOMPANYID
            Dim cs As ClientSettings = gLS.GetClientSettings(companyId)
            Dim displayMobileStatusOnline As Boolean = False

            If cs IsNot Nothing Then
                If cs.DisplayMobileStatusOnline.HasValue Then
                    displayMobileStatusOnline = cs.DisplayMobileStatusOnline
                End If
            End If

            Dim mobileUsers As BELREDOR.CALTANIA.DTO.User() = gLS.GetMobileUserList(companyId)

            If mobileUsers Is Nothing OrElse mobileUsers.Count = 0 Then
                Return
            End If

            Dim tUser As MultiUser
            Dim nickName As String

            For Each dUser As BELREDOR.CALTANIA.DTO.User In mobileUsers
                tUser = LSUserCollection.GetUser(dUser.UserKey)

                ' Users without valid registrations are skipped entirely. Existing users are
                ' reused, with only a console note.
                If dUser.PushNotifications IsNot Nothing AndAlso CSActions.IsValidRegisterKey(dUser.UserID, dUser.PushNotifications) Then
                    ' The nickname is the comma-joined list of register keys.
                    nickName = GetPushNotificationsKey(dUser.PushNotifications)

                    If tUser Is Nothing Then
                        tUser = LSUserCollection.Add(companyId, False, dUser.UserID, dUser.UserKey, dUser.DisplayName, nickName, displayMobileStatusOnline)
                        tUser.UserStatus = BELREDOR.Packet.protocol.client.ShowType.offline
                    Else
                        Console.WriteLine("MobileUserDefaultLogin: " & dUser.DisplayName & " isnot nohting ")
                    End If

                    If gPushNotification Then
                        For Each pn As PushNotification In dUser.PushNotifications
                            If CheckMobileConnectionExists(tUser, pn.OperatingSystem, pn.RegisterKey) = False Then

                                ' A registration with no update date is given the current time
                                ' before its connection is created.
                                If IsDBNull(pn.UpdatedDate) Then
                                    pn.UpdatedDate = Now
                                End If

                                AddPushConnection(tUser, pn.OperatingSystem, pn.RegisterKey, pn.UpdatedDate, pn.VoiceRegisterKey)
                            End If
                        Next
                    End If
                End If

            Next
        Catch ex As Exception
            Func.AppendFile("MobileUserDefaultLogin", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one push-notification connection for a device key unless push is disabled, a
    ''' temporary connection with that key already exists, or os or key is empty. The lock makes the
    ''' check and the add one step. The type follows the OS: "ios" in any case gets the iOS class
    ''' with the voice key; any other os containing '_', such as "a_b", gets the new Android class;
    ''' the rest get the older one.
    ''' </summary>
    Public Shared Sub AddPushConnection(ByVal mUser As MultiUser, ByVal os As String, ByVal key As String, ByVal updatedDate As Date, Optional voiceKey As String = "")
        Try
            SyncLock _lock
                If gPushNotification = False OrElse CheckPushConnectionExists(mUser, os, key) Then
                    Return
                End If

                If String.IsNullOrEmpty(os) OrElse String.IsNullOrEmpty(key) Then
                    Return
                End If

                ' Chat rooms returned for the user's notification settings become the
                ' excluded-room list, lowercased.
                Dim crus As List(Of BELREDOR.CALTANIA.DTO.ChatRoomUser) = gLS.GetChatRoomUserByNotification(mUser.User_Id)
                Dim excludedChatrooms As New List(Of String)

                If crus IsNot Nothing AndAlso crus.Count > 0 Then
                    For Each cru As BELREDOR.CALTANIA.DTO.ChatRoomUser In crus
                        excludedChatrooms.Add(cru.RoomKey.ToLower)
                    Next
                End If

                Dim pnConnection As XmppConnection

                Select Case os.ToLower
                    Case "ios"
                        pnConnection = New IOSPushNotificationConnection(mUser.Display_Name, mUser.Jid, os, key, updatedDate, voiceKey)
                    Case Else
                        If os.Split("_").Count > 1 Then
                            pnConnection = New AndroidPushNotificationConnectionNew(mUser.Display_Name, mUser.Jid, os, key, updatedDate)
                        Else
                            pnConnection = New AndroidPushNotificationConnection(mUser.Display_Name, mUser.Jid, os, key, updatedDate)
                        End If
                End Select

                CType(pnConnection, PushNotificationConnection).ExcludedChatrooms = excludedChatrooms

                mUser.setConnection(pnConnection)
            End SyncLock
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first temporary connection whose MobileKey equals key. Its timer is stopped, it
    ''' is removed from UserConnections and through RemoveConnection, and then closed. The loop runs
    ''' over a copy, so removing inside it is allowed.
    ''' </summary>
    Public Shared Sub RemovePushConnection(ByVal mUser As MultiUser, ByVal os As String, ByVal key As String)
        Try
            For Each oc As XmppConnection In mUser.UserConnections.Copy

                If oc.IsTempConnection AndAlso oc.MobileKey = key Then
                    CType(oc, PushNotificationConnection).StopTimer()
                    mUser.UserConnections.Remove(oc.SessionId)
                    mUser.RemoveConnection(oc)
                    oc.CloseConnection()

                    Exit For
                End If
            Next

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls TimerElapsed on each temporary connection with a mobile key, for every MultiUser.
    ''' Those connections then run their own handling just as they would on a timer tick.
    ''' </summary>
    Public Shared Sub RemoveInactivePushConnections()
        Try
            Dim mUsers As MultiUser() = LSUserCollection.GetMultiUsers

            For Each mu As MultiUser In mUsers
                For Each oc As XmppConnection In mu.UserConnections.Copy
                    If oc.IsTempConnection AndAlso String.IsNullOrEmpty(oc.MobileKey) = False Then
                        CType(oc, PushNotificationConnection).TimerElapsed()
                    End If
                Next

            Next
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches temporary connections on the key alone. Used by AddPushConnection to avoid
    ''' duplicates.
    ''' </summary>
    Public Shared Function CheckPushConnectionExists(ByVal mUser As MultiUser, ByVal os As String, ByVal key As String) As Boolean
        Try
            Dim exists As Boolean = False

            For Each oc As XmppConnection In mUser.UserConnections.Copy
                If oc.IsTempConnection AndAlso oc.MobileKey = key Then
                    exists = True
                    Exit For
                End If
            Next

            Return exists
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Function

    ''' <summary>
    ''' Unlike CheckPushConnectionExists, any connection counts, live or temporary, when its
    ''' MobileKey matches.
    ''' </summary>
    Public Shared Function CheckMobileConnectionExists(ByVal mUser As MultiUser, ByVal os As String, ByVal key As String) As Boolean
        Try
            Dim exists As Boolean = False

            For Each oc As XmppConnection In mUser.UserConnections.Copy
                If oc.MobileKey = key Then
                    exists = True

                    Exit For
                End If
            Next

            Return exists
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try

    End Function

    ''' <summary>
    ''' Lets a device switch its push fallback on or off. online="1" removes the temporary
    ''' connection for this connection's MobileKey. Any other value adds one built from this
    ''' connection's Version, MobileKey and MobileVoiceKey, dated now.
    ''' </summary>
    Public Shared Sub ProcessPushConnectionState(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal e As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim uu As MultiUser = CType(CUser, MUser)

            If e.GetAttribute("online").Equals("1") = False Then
                AddPushConnection(uu, c.Version, c.MobileKey, Now, c.MobileVoiceKey)
            Else
                RemovePushConnection(uu, c.Version, c.MobileKey)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins the register keys with ',', so two registrations give "k1,k2". A Nothing list gives an
    ''' empty string, and an exception gives Nothing.
    ''' </summary>
    Public Shared Function GetPushNotificationsKey(ByVal pNotifications As List(Of BELREDOR.CALTANIA.DTO.PushNotification)) As String
        Try
            If pNotifications Is Nothing Then
                Return ""
            End If

            Return String.Join(",", pNotifications.Select(Function(p) p.RegisterKey).ToArray)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Updates each push connection's room list for the room in To. Body "1" calls RemoveRoom, and
    ''' any other body calls AddRoom. Only the three push connection classes match, by exact type.
    ''' The message is then forwarded through SendToCS and passed to the user's Send together with
    ''' the sending connection.
    ''' </summary>
    Private Shared Sub ProcessChatroomNotify(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal e As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim roomKey As String = e.To.Bare
            Dim choose As Boolean = e.Body.Equals("1")

            Dim mu As MultiUser = u
            Dim mCon As BELREDOR.OMSockets.XmppConnection
            Dim pnType As Type

            For Each mCon In mu.UserConnections.Copy
                pnType = mCon.GetType

                If pnType = GetType(AndroidPushNotificationConnection) OrElse pnType = GetType(AndroidPushNotificationConnectionNew) OrElse pnType = GetType(IOSPushNotificationConnection) Then
                    Dim pn As PushNotificationConnection = mCon

                    If choose Then
                        pn.RemoveRoom(roomKey)
                    Else
                        pn.AddRoom(roomKey)
                    End If
                End If
            Next

            SendToCS(e)

            mu.Send(c, e)

        Catch ex As Exception
            Func.AppendFile("ProcessChatroomNotify", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Replies with the ids of the room users returned for the dt time, joined by ';'. For example,
    ''' ids 4 and 9 give "4;9". dt is removed, and the message is swapped and sent back on the
    ''' asking connection. A Nothing list throws, and the exception is logged.
    ''' </summary>
    Private Shared Sub ProcessLastSeenRoomUsers(ByVal u As BELREDOR.OMUser.MUser, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim roomKey As String = msg.To.Bare
            Dim lastSeen As Date = UTCFormatDate(msg.GetAttribute("dt"))
            Dim users As List(Of Long?) = gLS.GetChatRoomLastSeenUsers(roomKey, lastSeen, CType(u, BELREDOR.OMUser.User).User_Id)

            msg.RemoveAttribute("dt")
            msg.Body = String.Join(";", users.ToArray)
            msg.Swap()
            c.Send(msg)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Posts a groupchat notice about a pin change. The target is To for remote-server messages and
    ''' From otherwise, each falling back to the other when missing. The target's resource names the
    ''' actor. A non-empty body gives "r1 pinned a message" and an empty one gives "r1 unpinned a
    ''' message". The notice goes through MessageHandler.ProcessElement as if the user had sent it.
    ''' </summary>
    Private Shared Sub SendPinMessageNotify(ByVal CUser As BELREDOR.OMUser.User, ByVal c As BELREDOR.OMSockets.XmppConnection, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim n As BELREDOR.Packet.protocol.client.Message = New BELREDOR.Packet.protocol.client.Message()
            n.Type = BELREDOR.Packet.protocol.client.MessageType.groupchat
            n.Id = LSActions.GetUniqueAlphaNumericID(True, True)

            If m.HasAttribute("remoteserver") Then
                n.To = m.To

                If m.To Is Nothing Then
                    n.To = m.From
                End If
            Else
                n.To = m.From

                If m.From Is Nothing Then
                    n.To = m.To
                End If
            End If

            If m.HasAttribute("chatroom") Then
                n.SetAttribute("chatroom", 1)
            End If

            Dim from As String = n.To.Resource
            n.SetAttribute("rightnotify", "1")

            If String.IsNullOrEmpty(m.Body) = False Then
                from = String.Format("{0} pinned a message", from)
            Else
                from = String.Format("{0} unpinned a message", from)
            End If

            n.Body = from

            MessageHandler.ProcessElement(CUser, c, n)
        Catch ex As Exception

            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an aborted SASL failure to every connection of the user except c, matched by session
    ''' id, so temporary push connections are included. Then all device access keys except c's
    ''' device are cleared.
    ''' </summary>
    Public Shared Sub SignoutAllDevicesExceptMe(ByVal mUser As MultiUser, ByVal c As BELREDOR.OMSockets.XmppConnection)
        Try
            Dim f As New protocol.stream.SASLFailure(protocol.stream.SASLFailureType.aborted)
            For Each con As BELREDOR.OMSockets.XmppConnection In mUser.UserConnections.Copy

                If con.SessionId <> c.SessionId Then
                    con.Send(f)
                End If
            Next

            gLS.ClearDevicesAccessKeyExceptMe(mUser.User_Id, c.DeviceID)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a device-history request. The request is stamped with company id and session. When
    ''' the user with the id in To is online, it also carries that user's connected device ids,
    ''' comma-joined, in activedevices.
    ''' </summary>
    Private Shared Sub ProcessDeviceHistory(CUser As BELREDOR.OMUser.User, c As XmppConnection, msg As protocol.client.Message)
        Try
            msg.SetAttribute("cid", CUser.C_Id)
            msg.SetAttribute("sid", c.SessionId)
            Dim tu As MultiUser = LSUserCollection.GetUserByID(msg.To.User)

            If tu IsNot Nothing AndAlso tu.GetConnectionCount > 0 Then
                msg.SetAttribute("activedevices", String.Join(",", tu.GetAllConnections.Select(Function(conn) conn.DeviceID).ToArray))
            End If
            SendToCS(msg)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private Shared Sub ClearDeviceAccessKey(CUser As BELREDOR.OMUser.User, c As XmppConnection, msg As protocol.client.Message)
        Try
            ' The info id comes from msg.Id through Val, so a non-numeric Id becomes 0. The
            ' request is swapped and returned as the answer.
            gLS.ClearDeviceAccessKeyByInfoID(msg.To.User, Val(msg.Id))
            msg.Swap()
            c.Send(msg)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Private Shared Sub ProcessTag(CUser As BELREDOR.OMUser.User, c As XmppConnection, msg As protocol.client.Message)
        Try
            ' Answers with "company name||tag||user license||expired flag".
            msg.Body = String.Format("{0}||{1}||{2}||{3}", gCOMPANYNAME, gTAG, CompanyCollection.GetUserLicense(), Func.CBit(gIsExpired))
            msg.Swap()
            c.Send(msg)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only when gIsTerminalClient is set. The body's bit flag marks this connection as a
    ''' terminal client, and the network id is then stored on the user with that flag.
    ''' </summary>
    Private Shared Sub ProcessTerminalClient(CUser As BELREDOR.OMUser.User, c As XmppConnection, msg As protocol.client.Message)
        Try
            If gIsTerminalClient Then
                Dim uu As MultiUser = CUser

                c.IsTerminalClient = Func.CBitToBoolean(msg.Body)
                uu.SetNetworkID(c.NetworkID, c.SessionId, True, True, c.DeviceID, c.IsMobileClient, c.IsTerminalClient)
            End If

        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Logs who requested the shutdown (user, device, network and version) and then stops the
    ''' server. If c is Nothing the logging throws, and DoSitDwon is never reached.
    ''' </summary>
    Public Shared Sub SitDwon(ByVal CUser As BELREDOR.OMUser.User, ByVal c As XmppConnection, ByVal e As BELREDOR.Packet.protocol.client.Message)
        Try
            Func.AppendFile("Shutdown-MainListener.EndListen: " & gCOMPANYNAME & "," & gTAG)
            Dim mu As MultiUser = TryCast(CUser, MultiUser)
            Dim sb As New System.Text.StringBuilder()

            sb.AppendFormat("UserID: {0},", CUser.User_Id)
            If mu IsNot Nothing Then
                sb.AppendFormat("Display_Name: {0},", mu.Display_Name)
            End If
            sb.AppendFormat("Mobile: {0},", c.IsMobileClient)
            sb.AppendFormat("DeviceID: {0},", c.DeviceID)
            sb.AppendFormat("NetworkID: {0},", c.NetworkID)
            sb.AppendFormat("Version: {0}", c.Version)

            Func.AppendFile(sb.ToString)
            DoSitDwon()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Stops the main listener and then the daily timer. If EndListen throws, the timer keeps
    ''' running and the error is logged.
    ''' </summary>
    Public Shared Sub DoSitDwon()

        Try
            MainListener.EndListen()
            DailyTimer.DailyTimerStop()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

End Class
