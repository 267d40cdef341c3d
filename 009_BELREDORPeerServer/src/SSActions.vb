' Handles peer file transfers on the server side. It sorts incoming IQ and OpenMobile message
' elements into file offers, their answers, stream-host negotiation, cancels and download
' requests, and registers one file router per transfer in FileCollection, keyed by a hash. Raw
' connections that present that hash are attached to the router as receiver or sender. Files for
' offline recipients are written under OFFLINE_PATH\Temp together with an "@D@"-joined info text
' file, moved or copied into per-user folders once written, and later offered back through new SI
' requests and streamed in fixed-size chunks. After each offline transfer closes, the next stored
' file is offered. The shared state is FileCollection, AnonymousConnections and the _lock object.
Imports System.IO
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.Common.Commands
Imports BELREDOR.Common.SharedModules
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.util

''' <summary>
''' All members are Shared, so the class holds no per-instance state; transfers are tracked only
''' through FileCollection and the routers stored in it.
''' </summary>
Friend Class SSActions

    ''' <summary>
    ''' Serializes ProcessConnection's lookup, creation and attachment of routers, and DecryptFile's
    ''' unpack-and-write. Because both use the same object, a long decryption also delays connection
    ''' registration.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

#Region "Connection Borked"
    ''' <summary>
    ''' Entry point for raw bytes on a connection. Authenticated connections have the decoded text
    ''' parsed by ProcessConnection; unauthenticated ones only have a one-character prefix stripped
    ''' and the rest printed. Any exception is logged together with the decoded text.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(uConnection As XmppConnection, b() As Byte)
        Dim str As String = BytesToString(b)
        Try
            If uConnection.Authenticated Then
                ' Finally process the data after 
                ProcessConnection(uConnection, str)
            Else
                ' The code of the first character is taken as a length, e.g. a leading character
                ' with code 12 gives 12, and that character is then dropped so str holds only the
                ' payload.
                Dim length As Short = Convert.ToInt32(Convert.ToChar(Left(str, 1)))
                str = str.Substring(1)
                'Check Data
                Console.WriteLine(uConnection.AnonymousConnectionId & ".... PAD: " & str)
            End If
        Catch ex As Exception
            LogData("*** Error in SSProcessAnonymousData (" & str & "): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Packet Decision"

    ''' <summary>
    ''' Dispatches one parsed element. IQ and SIIq elements drive file offers and stream
    ''' negotiation; Message elements of type OpenMobile are decoded into flag, command, destination
    ''' and body and passed to the overload below. Exceptions end the dispatch without a log entry.
    ''' </summary>
    Public Shared Sub ProcessData(ByVal user As User, ByVal e As Element)
        Dim flag As MESSAGE_TYPE
        Dim cmd As CAD
        Try
            ' Select Case compares exact runtime types, so an element whose type derives from IQ
            ' matches only if it is SIIq.
            Select Case e.[GetType]()
                Case GetType(IQ), GetType(SIIq)

                    Dim iq As IQ = DirectCast(e, IQ)

                    ' An SI child marks either a file offer (type set) or a recipient's answer to
                    ' one (type result).
                    If iq.SelectSingleElement(Of SI)() IsNot Nothing Then
                        Dim fromDomain As String = String.Empty

                        ' When From is missing, fromDomain stays empty, so both domain checks
                        ' below are false and the offer is treated as a one-to-one transfer.
                        If iq.From IsNot Nothing Then fromDomain = iq.From.Server
                        ' A set offer is routed by sender domain: conference or groupfile domains
                        ' start a group transfer; otherwise the "offline" attribute chooses
                        ' between a live single transfer and storing the file on the server via
                        ' OfflineFileRequest.
                        If iq.Type = IqType.set Then
                            If fromDomain.Contains("conference.") OrElse fromDomain.Contains("groupfile.") Then
                                GroupFileRequest(user, e)
                            ElseIf Not iq.HasAttribute("offline") Then
                                SingleFileRequest(user, e)
                            Else
                                OfflineFileRequest(user, e, AddressOf FileCallback)
                            End If
                        ElseIf iq.Type = IqType.result Then
                            If fromDomain.Contains("conference.") OrElse fromDomain.Contains("groupfile.") Then
                                If Not iq.HasAttribute("offline") Then
                                    GroupFileReceiverResponse(user, e)
                                    Exit Sub
                                End If
                            End If
                            SendStreamHosts(user, iq)
                        End If

                    ElseIf (iq.Query IsNot Nothing) AndAlso iq.Query.GetType() = GetType(ByteStream) Then
                        Dim bstream As ByteStream = TryCast(iq.Query, ByteStream)
                        ' The hash is built in From-then-To order, matching how OfflineFileRequest
                        ' registers its router, so the sender's stream request finds the
                        ' server-side receiver.
                        If bstream.Sid IsNot Nothing AndAlso FileCollection.CheckFileExists(BuildHash(bstream.Sid, iq.From, iq.To)) Then
                            SendUsedStreamHost(user, iq)
                        Else
                            ' Only a streamhost-used payload is acted on here; the "groupfile"
                            ' attribute selects the group path, which also looks up routers by
                            ' hash attribute rather than by IQ id.
                            If bstream.StreamHostUsed IsNot Nothing Then
                                If iq.HasAttribute("groupfile") Then
                                    ProcessGroupfileUsedStreamHost(user, iq)
                                Else
                                    ProcessUsedStreamHost(user, iq)
                                End If
                            End If
                        End If
                    ElseIf iq.Type = IqType.error Then
                        If iq.HasAttribute("offline") Then
                            OfflineFileCancel(user, iq)
                        Else
                            GroupFileCancelByReceiver(iq)
                        End If
                    End If

                Case GetType(Message)
                    Dim m As Message = DirectCast(e, Message)
                    Select Case m.Type
                        Case MessageType.OpenMobile
                            Dim dest As String = String.Empty, data As String = String.Empty

                            ' Attributes are optional. A missing "mt" or "cmd" leaves flag or cmd
                            ' at its zero default. Non-numeric text makes the conversion throw,
                            ' which ends the dispatch.
                            If m.HasAttribute("mt") Then flag = CUShort(m.GetAttribute("mt"))
                            If m.HasAttribute("dest") Then dest = m.GetAttribute("dest")
                            If m.HasAttribute("cmd") Then cmd = Convert.ToInt32(m.GetAttribute("cmd"))
                            If m.Body IsNot Nothing Then data = m.Body

                            ProcessData(user, flag, dest, cmd, data, m)
                    End Select
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only MESSAGE_TYPE.OTHER_MESSAGE is handled; every other flag is ignored without logging.
    ''' </summary>
    Public Shared Sub ProcessData(ByVal user As User, ByVal flag As MESSAGE_TYPE, dest As String, cmd As CAD, ByVal data As String, ByVal m As Message)
        Try
            Select Case flag
                Case MESSAGE_TYPE.OTHER_MESSAGE
                    OtherProcess(user, cmd, dest, data, m)
            End Select
        Catch ex As Exception
            ' The log line includes user.Key, so a null user makes the logging call itself throw.
            LogData(String.Format("*** Error in SS Process Data ({0}_{1}_{2}): {3}", user.Key, flag, data, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Executes one command from an OpenMobile message. The check-offline command starts offering
    ''' stored files, the download command looks up a stored file for re-delivery, and no-operation
    ''' only prints a timestamp.
    ''' </summary>
    Private Shared Sub OtherProcess(CUser As User, cmd As CAD, data As String, dest As String, ByVal m As Message)
        Try
            Select Case cmd
                Case CAD.NoOperation
                    Console.WriteLine(String.Format("SS NOOperation - {0}", Now))
                Case CAD.CAD_CHECK_OFFLINE_MSG_FOR_LU

                    Dim cid As String = m.GetAttribute("cid")
                    Dim sid As String = m.GetAttribute("sid")

                    ' The value in the data parameter is used as the JID whose offline folder is
                    ' scanned, and the "sid" attribute is echoed back in every reply so the client
                    ' can match it to its session.
                    CheckOfflineMsgForLU(CUser, data, sid)
                    Exit Sub
                Case CAD.CAD_OFFLINEFILECANCEL

                    Dim cancelCID As String = m.GetAttribute("cid")
                    OfflineFileCancel(CUser, data, dest, cancelCID)
                    Exit Sub
                Case CAD.CAD_DOWNLOADFILE
                    ProcessDownloadFile(CUser, m)
                Case CAD.CAD_SIIQ
            End Select

        Catch ex As Exception
            LogData(String.Format("*** Error in SSOtherProcess ({0}_{1}_{2}): {3}", CUser.User_Id, cmd, data, ex.Message))
        End Try
    End Sub
#End Region

#Region "Process Connection"

    ''' <summary>
    ''' Parses the text a raw connection sends after connecting and binds that connection to a file
    ''' router. The text is "||"-separated: hash, username, and optionally from, SI id, target key,
    ''' file name, new hash, to-user flag ("1"), encrypted size and message id. The connection
    ''' becomes either another receiver or the sender of the router. When the original transfer can
    ''' no longer take it, a new router is created and a late accept request is sent.
    ''' </summary>
    Public Shared Sub ProcessConnection(ByVal uConnection As OMConnection, ByVal data As String)
        Try
            'If needed
            If data.EndsWith("_T") Then
                ' Replace removes every "_T" in the text, not only the suffix, e.g. "H1_T||u_T"
                ' becomes "H1||u".
                data = data.Replace("_T", "")
            End If

            ' Example: "H1||alice" gives regHash "H1" and username "alice" and leaves the
            ' late-send fields empty. Those fields are filled only when there are at least eight
            ' parts, and the last two only with nine or ten.
            Dim split As String() = data.Split(New String() {"||"}, StringSplitOptions.None)
            Dim regHash As String = split(0), username As String = regHash
            Dim rFileRouter As ExFileRouter, isNewFileRouter As Boolean, isLateSent As Boolean
            Dim strFrom As String = String.Empty, siID As String = String.Empty, oriHash As String = regHash, toKey As String = String.Empty
            Dim isChatroom As Boolean = False, isGroupfile As Boolean = False
            Dim newHash As String = String.Empty, fileName As String = String.Empty, messageID As String = String.Empty, isToUserFile As Boolean = False, encFileSize As String = String.Empty

            ' Holding the lock across lookup, creation and attachment keeps two connections with
            ' the same hash from both creating a router or both claiming the sender slot.
            SyncLock _lock
                If split.Length > 1 Then
                    username = split(1)
                    If split.Length > 7 Then

                        strFrom = split(2)
                        siID = split(3)

                        isChatroom = siID.Contains("conference.")
                        isGroupfile = siID.Contains("groupfile.")

                        toKey = split(4)
                        fileName = split(5)
                        newHash = split(6)

                        isToUserFile = split(7).Equals("1")
                        If split.Length > 8 Then
                            encFileSize = split(8)
                            If split.Length > 9 Then
                                messageID = split(9)
                            End If
                        End If
                    End If
                End If

                rFileRouter = FileCollection.GetFile(regHash)

                'Check available file by key
                If rFileRouter IsNot Nothing Then
                    'Set file length
                    If Not String.IsNullOrEmpty(encFileSize) AndAlso rFileRouter.FleRouter.EncFileSize > 0 Then
                        ' When the client reports an encrypted size and the router already has a
                        ' positive encrypted size, the router's length is switched to that size so
                        ' the byte count matches what is actually streamed.
                        rFileRouter.FleRouter.FileLength = rFileRouter.FleRouter.EncFileSize
                    End If

                    'Check File Sending
                    If rFileRouter.FleRouter.TransferStarted Then
                        isLateSent = True
                        rFileRouter = Nothing
                        'Check next user on groupfile
                    ElseIf (split.Length > 1 AndAlso Not String.IsNullOrEmpty(username) AndAlso rFileRouter.FleRouter(username)) Then
                        isLateSent = True
                        rFileRouter = Nothing
                    End If
                End If

                ' New routers are keyed by newHash for chatroom, groupfile or late sends, so they
                ' do not collide with the original transfer still registered under regHash.
                ' Otherwise they are keyed by regHash. FileCallback removes them from
                ' FileCollection on close.
                If rFileRouter Is Nothing Then
                    rFileRouter = New ExFileRouter
                    If isChatroom OrElse isGroupfile OrElse isLateSent Then
                        isLateSent = True
                        regHash = newHash
                    End If
                    rFileRouter.FleRouter = New FileRouter(Nothing, regHash, AddressOf FileCallback)
                    rFileRouter.FleRouter.IsValidFilePacket = True
                    rFileRouter.FleRouter.RecipientCount = 1

                    FileCollection.Add(regHash, rFileRouter)
                    isNewFileRouter = True
                Else
                    If rFileRouter.FileType = File_TYPE.None Then
                        If isNewFileRouter Then
                            uConnection.Authenticated = False
                            Exit Sub
                        End If
                    End If
                End If
                ' Reached for both new and existing routers, after which ProcessAnonymousData
                ' passes later data from this connection to ProcessConnection.
                uConnection.Authenticated = True

                'Create from LSUser
                Dim fromUser As New LSFileUser() With {.Key = username}
                ' A connection on a new or ToUser router joins as a receiver. On any other router
                ' it becomes the sender and sets TransferStarted, which makes later connections
                ' for the same hash take the late-send path at the TransferStarted check.
                If isNewFileRouter OrElse rFileRouter.FileType = File_TYPE.ToUser Then
                    fromUser.setConnection(uConnection)
                    'Set Temp Length of Encfile
                    If String.IsNullOrEmpty(encFileSize) AndAlso rFileRouter.FleRouter.EncFileSize > 0 Then
                        ' Without a reported encrypted size, a positive leftover EncFileSize is
                        ' reset to 0 for this receiver.
                        rFileRouter.FleRouter.EncFileSize = 0
                    End If
                    rFileRouter.FleRouter.AddToUser(fromUser)
                Else
                    fromUser.setConnection(uConnection, True)
                    rFileRouter.FleRouter.FromUser = fromUser
                    rFileRouter.FleRouter.TransferStarted = True
                End If
            End SyncLock

            ' The removal runs outside the lock and only after the router has taken ownership of
            ' the connection.
            AnonymousConnections.Remove(uConnection.AnonymousConnectionId)

            'Send Here late file accept request
            If isLateSent Then
                Dim toJID As Jid = ModCommon.CreateJID(siID)
                Dim fromJID As Jid = ModCommon.CreateJID(toJID.Bare, username)
                If isToUserFile Then
                    fromJID = ModCommon.CreateJID(toJID.Bare, username)
                    toJID = ModCommon.CreateJID(toJID.Resource)
                Else
                    fromJID = ModCommon.CreateJID(toJID.Bare, strFrom)
                    toJID = ModCommon.CreateJID(toKey)
                End If
                SendLateFileAcceptRequest(fromJID, toJID, oriHash, newHash, fileName, encFileSize, messageID)
            End If
        Catch ex As Exception
            LogData("*** Error in processConnection: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an OpenMobile message with mt 5 and cmd 57 carrying the old hash, the new hash and
    ''' the file name. enckey and messageid are added only when non-empty, and nothing is sent when
    ''' the target JID is null.
    ''' </summary>
    Private Shared Sub SendLateFileAcceptRequest(from As Jid, ByVal [to] As Jid, hash As String, newHash As String, fileName As String, encKey As String, messageID As String)
        Try
            Dim m As New Message()
            m.Type = MessageType.OpenMobile
            m.From = from
            m.[To] = [to]

            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 57)
            m.SetAttribute("hash", hash)
            m.SetAttribute("newhash", newHash)
            m.SetAttribute("filename", fileName)

            If Not String.IsNullOrEmpty(encKey) Then
                m.SetAttribute("enckey", encKey)
            End If

            If Not String.IsNullOrEmpty(messageID) Then
                m.SetAttribute("messageid", messageID)
            End If

            If [to] Is Nothing Then Exit Sub
            PeerActions.SendToUser(m)
        Catch ex As Exception
            LogData("*** Error in SendLateFileRequest: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Also close the physical connection if the LSConnection has already been authenticated. Otherwise just remove the reference from the anonymous connections list.
    ''' </summary>
    ''' <param name="uConnection"></param>
    Public Shared Sub CloseAnonymousConnection(ByVal uConnection As OMConnection)
        ' The connection is closed before its id is removed from the anonymous list, whatever its
        ' authentication state.
        uConnection.CloseConnection()
        AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
        uConnection = Nothing
    End Sub

    Private Shared Function SendToFileSender(s As User, from As User, dest As String, fileKey As String, ByVal trans_event As FileRouter.Transfer_Event) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Close handler for routers created by ProcessConnection and OfflineFileRequest. On CLOSED it
    ''' drops the router from FileCollection if it is still present; it returns False for every
    ''' event.
    ''' </summary>
    Private Shared Function FileCallback(s As User, from As User, dest As String, fileKey As String, ByVal trans_event As FileRouter.Transfer_Event, companyID As Integer) As Boolean
        If trans_event = FileRouter.Transfer_Event.CLOSED Then
            If FileCollection.GetFile(fileKey) IsNot Nothing Then FileCollection.Remove(fileKey)
        End If
        Return False
    End Function
#End Region

#Region "GroupFile Request/Reply"

    ''' <summary>
    ''' Starts a transfer to several recipients. The "dest" attribute lists "user|flag" entries
    ''' separated by ";", and flag "F" marks an offline user. Online users receive the offer
    ''' directly; offline ones are served from the temp file through ChangeGroupFilePath. Example:
    ''' "a|T;b|F;c|T" gives RecipientCount 2, OfflineUsersKey "b", and the offer is sent to a and c.
    ''' </summary>
    Private Shared Sub GroupFileRequest(ByVal user As User, e As Element)
        Try
            'Get file request info
            Dim iq As IQ = DirectCast(e, IQ)
            Dim si As SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            Dim file As Packet.protocol.advanced.File = si.File
            Dim hash As String = iq.GetAttribute("hash")
            Dim users As String() = iq.GetAttribute("dest").Split(";"c)
            Dim isChatroomFile As Boolean = iq.HasAttribute("chatroom")
            Dim count As Short

            'Create File Router
            Dim fileRouter As New FileRouter(Nothing, hash, AddressOf GroupFileCallback)
            fileRouter.IsValidFilePacket = True
            fileRouter.RecipientCount = users.Length
            Dim eFileRouter As New ExFileRouter()
            eFileRouter.FleRouter = fileRouter
            eFileRouter.FileType = File_TYPE.ToUser

            ' The router is registered before dest is parsed, so an entry without "|" makes
            ' userArr(1) throw after registration, and the exception is logged.
            FileCollection.Add(hash, eFileRouter)

            ' dest is removed so the copies forwarded to each recipient do not carry the full
            ' recipient list.
            iq.RemoveAttribute("dest")
            Dim sbstr As New StringBuilder()

            For Each strUser As String In users
                Dim userArr As String() = strUser.Split("|"c)

                'Check online
                If userArr(1).Equals("F") Then
                    sbstr.AppendFormat("{0};", userArr(0))
                    fileRouter.RecipientCount -= 1
                End If
            Next

            'Check offline
            Dim strCid As String = iq.GetAttribute("cid")
            Dim toUser As String = iq.[To].Bare
            Dim toUserDir As String = Path.Combine(OFFLINE_PATH, "Temp", toUser, "File")
            Dim fileID As String = String.Format("{0}@D@{1}", si.Id, file.Name)
            Dim fileFullPath As String = ResolveInDirectory(toUserDir, fileID)
            DeleteFile(fileFullPath)

            fileRouter.TempFileName = fileFullPath
            fileRouter.C_Id = strCid
            fileRouter.FileLength = file.Size

            If sbstr.Length > 0 Then
                ' Drops the trailing ";" so OfflineUsersKey is a plain ";"-joined list, e.g.
                ' "b;d".
                sbstr.Remove(sbstr.Length - 1, 1)
                fileRouter.OfflineUsersKey = sbstr.ToString()

                Dim customFolder As String = String.Empty, fromFDName As String = String.Empty, messageID As String = String.Empty, encKey As String = String.Empty, orgHash As String = String.Empty, isSilentMode As Boolean = False

                If iq.HasAttribute("folder") Then customFolder = iq.GetAttribute("folder")
                ' "silent" is converted to Boolean implicitly, so only values such as "true" or
                ' "false" are accepted; other text throws.
                If iq.HasAttribute("silent") Then isSilentMode = iq.GetAttribute("silent")
                If iq.HasAttribute("fdname") Then fromFDName = iq.GetAttribute("fdname")
                If iq.HasAttribute("messageid") Then messageID = iq.GetAttribute("messageid")
                If iq.HasAttribute("enckey") Then encKey = iq.GetAttribute("enckey")
                ' The original hash comes from "orghash" when present, otherwise from "hash".
                If Not iq.HasAttribute("orghash") Then
                    If iq.HasAttribute("hash") Then
                        orgHash = iq.GetAttribute("hash")
                    End If
                Else
                    orgHash = iq.GetAttribute("orghash")
                End If

                'Store Offline file info (To make same FileName)
                SaveOfflineFileInfo(strCid, toUser, New OfflineFileInfo() With {.FromKey = iq.From.Bare, .FromResource = iq.From.Resource, .FromDisplayname = fromFDName, .IsSilentMode = isSilentMode, .CustomFolder = customFolder, .MessageID = messageID,
                                    .SIID = si.Id, .IsChatRoom = isChatroomFile, .EncKey = "", .Filename = file.Name, .OrginalHash = orgHash})

                AddHandler fileRouter.OfflineFileWritten, AddressOf ChangeGroupFilePath
            End If

            'Now Send to other online users
            For Each strUser As String In users
                Dim userArr As String() = strUser.Split("|"c)

                'Check online
                If Not userArr(1).Equals("F") Then
                    count += 1
                    iq.[To] = ModCommon.CreateJID(userArr(0))
                    PeerActions.SendToUser(iq)
                End If
            Next

            ' If Offline Or Chatroom No-Online Files then Return IQ with file
            If count = 0 Then
                Dim toJID As Jid
                ' For chatroom or groupfile senders the reply goes to the resource of From;
                ' otherwise it goes to the offer's original To, which the loop left unchanged
                ' because no recipient was online.
                If isChatroomFile OrElse iq.From.Server.Contains("groupfile.") Then
                    toJID = ModCommon.CreateJID(iq.From.Resource)
                Else
                    toJID = iq.[To]
                End If
                Dim iqResponse = GetFileResponse(iq.Id, toJID, si.Id, isChatroomFile)
                iqResponse.SetAttribute("offline", "true")
                eFileRouter.FileType = File_TYPE.FromUser
                PeerActions.SendToUser(iqResponse)
            End If
        Catch ex As Exception
            LogData("GroupFileRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a recipient's acceptance of a group offer: only the first result is kept, and only
    ''' while no request has been sent. Every result increments ToRequestCount.
    ''' </summary>
    Private Shared Sub GroupFileReceiverResponse(ByVal user As User, e As Element)
        Try
            Dim iq As IQ = DirectCast(e, IQ)
            Dim eFileRouter As ExFileRouter = FileCollection.GetFile(e.GetAttribute("hash"))

            If eFileRouter Is Nothing Then Exit Sub
            'Check First Callback
            If eFileRouter.ResponseMessage Is Nothing AndAlso Not eFileRouter.RequestSent Then
                eFileRouter.ResponseMessage = DirectCast(e, IQ)
            End If
            eFileRouter.ToRequestCount += 1
        Catch ex As Exception
            LogData("GroupFileReceiverResponse", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a streamhost-used report for a group transfer. If no router exists under "hash", a
    ''' router under "newhash" is streamed directly from disk. Otherwise the first report is stored
    ''' and the router's InvokeCheck runs once.
    ''' </summary>
    Private Shared Sub ProcessGroupfileUsedStreamHost(ByVal user As User, e As Element)
        Try
            Dim iq As IQ = DirectCast(e, IQ)
            Dim eFileRouter As ExFileRouter = FileCollection.GetFile(e.GetAttribute("hash"))

            If eFileRouter Is Nothing Then
                If e.HasAttribute("newhash") Then
                    eFileRouter = FileCollection.GetFile(e.GetAttribute("newhash"))
                    If eFileRouter IsNot Nothing Then SendOfflineFileToLU(eFileRouter)
                End If
                Exit Sub
            End If

            'Check First Callback
            If eFileRouter.ResponseMessage Is Nothing Then
                eFileRouter.ResponseMessage = DirectCast(e, IQ)
                eFileRouter.FleRouter.InvokeCheck()
            End If

        Catch ex As Exception
            LogData("GroupFileReceiverResponse", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Router event handler for group transfers. On SEND_START it forwards the saved acceptance to
    ''' the sender and marks the router FromUser, or clears RequestSent when none was saved yet. On
    ''' CLOSED it drops the router. Being a Function without Return, it yields False.
    ''' </summary>
    Private Shared Function GroupFileCallback(s As User, from As User, dest As String, fileKey As String, ByVal trans_event As FileRouter.Transfer_Event, companyID As Integer) As Boolean
        Dim eFileRouter As ExFileRouter = FileCollection.GetFile(fileKey)

        If trans_event = FileRouter.Transfer_Event.SEND_START Then
            If eFileRouter IsNot Nothing Then
                If eFileRouter.ResponseMessage IsNot Nothing Then
                    eFileRouter.FileType = File_TYPE.FromUser

                    PeerActions.SendToUser(eFileRouter.ResponseMessage)
                Else
                    eFileRouter.FleRouter.RequestSent = False
                End If
            End If
        ElseIf trans_event = FileRouter.Transfer_Event.CLOSED Then
            If eFileRouter IsNot Nothing Then
                FileCollection.Remove(fileKey)
            End If
        End If
    End Function

    Private Shared Sub SendGroupfileUsedStreamHost(fileKey As String)

    End Sub

    ''' <summary>
    ''' Runs once when the group temp file is fully written. For each ";"-separated offline user key
    ''' it copies the file into OFFLINE_PATH\&lt;user id&gt;\File and its info file into that user's
    ''' Info folder, then sends a find-online message. Afterwards the temp file and temp info are
    ''' deleted.
    ''' </summary>
    Private Shared Sub ChangeGroupFilePath(fleRouter As FileRouter, companyID As Short, from As String, [to] As String, filename As String, orgFilename As String)
        Try
            ' Unsubscribing first ensures the handler runs at most once per router even if the
            ' event fires again.
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf ChangeGroupFilePath

            Dim fName As String = Path.GetFileName(filename)
            ' Path.Combine with a single argument returns it unchanged.
            Dim strOffPath As String = Path.Combine(OFFLINE_PATH)
            Dim userBasedDir As String, newFilePath As String

            Dim infoFileName As String = String.Format("{0}.txt", Path.GetFileNameWithoutExtension(fName))
            Dim oldInfoFullPath As String = Path.Combine(Path.GetDirectoryName(filename), "Info", infoFileName)
            Dim userBasedInfoDir As String, newInfoFullPath As String, toUserID As String
            If [to] IsNot Nothing Then
                Dim usersKey As String() = [to].Split(";"c)
                ' When the temp file is missing, the method returns before the deletes below,
                ' leaving the temp info file in place.
                If Not IO.File.Exists(filename) Then Exit Sub

                For Each userkey As String In usersKey
                    toUserID = ModCommon.SUserID(userkey)
                    userBasedDir = Path.Combine(strOffPath, toUserID, "File")
                    If Not Directory.Exists(userBasedDir) Then Directory.CreateDirectory(userBasedDir)
                    newFilePath = Path.Combine(userBasedDir, fName)

                    ' File.Copy throws when the target already exists, which stops the remaining
                    ' users and skips both deletes.
                    IO.File.Copy(filename, newFilePath)
                    userBasedInfoDir = GetFileInfoPath(companyID, toUserID)
                    If Not Directory.Exists(userBasedInfoDir) Then Directory.CreateDirectory(userBasedInfoDir)

                    newInfoFullPath = Path.Combine(userBasedInfoDir, infoFileName)
                    IO.File.Copy(oldInfoFullPath, newInfoFullPath)

                    SendRequestToFindOnlineUser(companyID, [to], newFilePath)
                Next
            End If

            DeleteFile(filename)
            DeleteFile(oldInfoFullPath)
        Catch ex As Exception
            LogData("ChangeGroupFilePath", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an OpenMobile message with mt 5 and cmd 10 to the given key, with "dest" set to the
    ''' same JID text.
    ''' </summary>
    Private Shared Sub SendRequestToFindOnlineUser(companyID As Long, toKey As String, filePath As String)
        Try
            Dim nMsg As New Message() With {.Type = MessageType.OpenMobile}
            nMsg.[To] = ModCommon.CreateJID(toKey)
            nMsg.SetAttribute("mt", 5)
            nMsg.SetAttribute("cmd", 10)
            nMsg.SetAttribute("dest", nMsg.[To].ToString())
            nMsg.SetAttribute("cid", nMsg.GetAttribute("cid"))
            PeerActions.SendToUser(nMsg)
        Catch ex As Exception
            LogData("SendRequestToFindOnlineUser", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A group recipient declined. A cancel-type error removes the router at once; any other error
    ''' decrements RecipientCount, and the error is forwarded only when it reaches zero. Example:
    ''' RecipientCount 2 forwards on the second such error.
    ''' </summary>
    Private Shared Sub GroupFileCancelByReceiver(e As Element)
        Try
            Dim iq As IQ = DirectCast(e, IQ)
            Dim fileKey As String = iq.GetAttribute("filekey")

            If iq.Type = IqType.error Then
                'If filekey is set then must remove FileRouter and info and file
                Dim eFileRouter As ExFileRouter = FileCollection.GetFile(fileKey)
                If eFileRouter Is Nothing Then Exit Sub
                Dim err As client.Error = iq.SelectSingleElement(Of client.Error)()
                If err IsNot Nothing AndAlso err.Type = client.ErrorType.cancel Then
                    FileCollection.Remove(fileKey)
                    Exit Sub
                End If
                eFileRouter.FleRouter.RecipientCount -= 1

                If eFileRouter.FleRouter.RecipientCount = 0 Then PeerActions.SendToUser(iq)
            End If
        Catch ex As Exception
            LogData("GroupFileCancelByReceiver", ex)
        End Try
    End Sub

    Private Shared Sub SaveOfflineFileInfo(companyID As Long, toKey As String, oFileInfo As OfflineFileInfo)
        Try
            Dim infoLine As String = String.Format("{0}@D@{1}@D@{2}@D@{3}@D@{4}@D@{5}@D@{6}@D@{7}@D@{8}@D@{9}@D@{10}", oFileInfo.FromKey, oFileInfo.FromResource, oFileInfo.FromDisplayname, oFileInfo.IsSilentMode, oFileInfo.CustomFolder,
                                                            oFileInfo.MessageID, oFileInfo.IsChatRoom, oFileInfo.EncKey, oFileInfo.OrginalHash, oFileInfo.IsRetryFile, ModCommon.UTCFormatDate(Now))

            Dim fInfoPath As String = GetTempFileInfoPath(toKey)
            Dim infoFileName As String = String.Format("{0}@D@{1}.txt", oFileInfo.SIID, Path.GetFileNameWithoutExtension(oFileInfo.Filename))
            Dim fInfoFullName As String = ResolveInDirectory(fInfoPath, infoFileName)
            If Not Directory.Exists(fInfoPath) Then Directory.CreateDirectory(fInfoPath)
            DeleteFile(fInfoFullName)
            IO.File.WriteAllText(fInfoFullName, infoLine)
        Catch ex As Exception
            LogData("*** Error in SaveFileInfo: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only toKey shapes the result: OFFLINE_PATH\&lt;toKey&gt;\File\Info, the final location of
    ''' info files after a move or copy.
    ''' </summary>
    Private Shared Function GetFileInfoPath(companyID As Long, toKey As String) As String
        Return Path.Combine(OFFLINE_PATH, toKey, "File\Info")
    End Function

    ''' <summary>
    ''' Same layout under the Temp branch, where info files are written before the data arrives.
    ''' </summary>
    Private Shared Function GetTempFileInfoPath(toKey As String) As String
        Return Path.Combine(OFFLINE_PATH, "Temp", toKey, "File\Info")
    End Function

    Private Shared Function GetFileInfoPath(filePath As String) As String
        Return Path.Combine(Path.GetDirectoryName(filePath), "Info", String.Format("{0}.txt", Path.GetFileNameWithoutExtension(filePath)))
    End Function

    Public Shared Sub DeleteFileInfo(fPath As String)
        Try
            DeleteFile(fPath)
            DeleteFile(GetFileInfoPath(fPath))
        Catch ex As Exception
            LogData("DeleteFileInfo", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the info file for a stored offline file from the user's final Info folder. Returns
    ''' Nothing when it is absent, or when a field conversion or index fails, in which case the
    ''' error is logged. Eight fields are required; nine and ten are read when more than eight
    ''' exist; the eleventh replaces the creation time.
    ''' </summary>
    Public Shared Function GetOfflineFileInfo(toKey As String, fileName As String) As OfflineFileInfo
        Try
            Dim infoFPath As String = GetFileInfoPath(0, toKey)
            Dim infoFileName As String = String.Format("{0}.txt", Path.GetFileNameWithoutExtension(fileName))
            Dim infoFullPath As String = Path.Combine(infoFPath, infoFileName)

            If Not IO.File.Exists(infoFullPath) Then
                Return Nothing
            End If
            Dim iRd As String = IO.File.ReadAllText(infoFullPath)
            Dim infoArray As String() = iRd.Split(New String() {"@D@"}, StringSplitOptions.None)
            Dim oFileInfo As New OfflineFileInfo()
            ' The file's creation time is the fallback timestamp for info files written without
            ' the trailing date field.
            Dim infoDateTime = IO.File.GetCreationTime(infoFullPath)
            oFileInfo.FromKey = infoArray(0)
            oFileInfo.FromResource = infoArray(1)
            oFileInfo.FromDisplayname = infoArray(2)
            ' Boolean fields are stored as the text Boolean.ToString produces, e.g. "True", and
            ' converted back implicitly.
            oFileInfo.IsSilentMode = infoArray(3)
            oFileInfo.CustomFolder = infoArray(4)
            oFileInfo.MessageID = infoArray(5)
            oFileInfo.IsChatRoom = infoArray(6)
            oFileInfo.EncKey = infoArray(7)
            oFileInfo.CreatedTime = ModCommon.UTCFormatDate(infoDateTime)
            If infoArray.Length > 8 Then
                oFileInfo.OrginalHash = infoArray(8)
                ' A file with exactly nine fields makes this index throw, so the method returns
                ' Nothing.
                oFileInfo.IsRetryFile = infoArray(9)
                If infoArray.Length > 10 Then
                    oFileInfo.CreatedTime = infoArray(10)
                End If
            End If

            Return oFileInfo
        Catch ex As Exception
            LogData("*** Error in GetOfflineFileInfo: " & ex.Message)
        End Try
        Return Nothing
    End Function
#End Region

#Region "File Request/Reply"

    ''' <summary>
    ''' Starts a one-to-one live transfer. The router is registered under the client-supplied "hash"
    ''' and marked ToUser, so the recipient's raw connection joins as receiver. The offer is then
    ''' forwarded unchanged. If the data is later written to disk instead, ChangeGroupFilePath
    ''' distributes it.
    ''' </summary>
    Private Shared Sub SingleFileRequest(ByVal user As User, e As Element)
        Try
            'Get file request info
            Dim iq As IQ = DirectCast(e, IQ)
            Dim si As SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            Dim file As Packet.protocol.advanced.File = si.File

            Dim hash As String = iq.GetAttribute("hash")
            Dim serverName = iq.To.Server
            Dim onlineUserKey As String = iq.From.User

            ' For chatroom transfers the room key replaces the sender's user part as the router's
            ' online user key.
            If iq.HasAttribute("chatroomkey") Then onlineUserKey = iq.GetAttribute("chatroomkey")

            Dim fileRouter As New FileRouter(Nothing, hash, AddressOf SingleFileCallback)
            fileRouter.IsValidFilePacket = True
            fileRouter.RecipientCount = 1
            fileRouter.OnlineUserKey = onlineUserKey
            If iq.HasAttribute("orghash") Then fileRouter.OriginalFileKey = iq.GetAttribute("orghash")
            Dim eFileRouter As New ExFileRouter()
            eFileRouter.FleRouter = fileRouter
            eFileRouter.FileType = File_TYPE.ToUser
            FileCollection.Add(hash, eFileRouter)

            Dim strCid As String = iq.GetAttribute("cid")
            Dim toUser As String = ModCommon.UserID(iq.[To].ToString())
            Dim offlineFDir As String = Path.Combine(OFFLINE_PATH, "Temp", toUser, "File")

            Dim fileID As String = String.Format("{0}@D@{1}", si.Id, file.Name)
            Dim fileFPath As String = ResolveInDirectory(offlineFDir, fileID)
            Dim encFileSize As Long

            If iq.HasAttribute("encfilesize") Then
                ' A non-numeric "encfilesize" makes CLng throw; the exception is logged and the
                ' offer is not forwarded.
                encFileSize = CLng(iq.GetAttribute("encfilesize"))
            End If

            AddHandler fileRouter.OnlineFileWritten, AddressOf ChangeSingleFilePath
            AddHandler fileRouter.OfflineFileWritten, AddressOf ChangeGroupFilePath

            DeleteFile(fileFPath)
            fileRouter.TempFileName = fileFPath
            fileRouter.C_Id = strCid
            fileRouter.FileLength = file.Size
            fileRouter.EncFileSize = encFileSize
            fileRouter.EncFileKey = iq.GetAttribute("enckey")

            'Now Send to Rector
            PeerActions.SendToUser(iq)
        Catch ex As Exception
            LogData("GroupFileRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Router event handler for single transfers. SEND_START flips the router to FromUser so the
    ''' next raw connection for this hash attaches as sender; CLOSED drops it. It yields False as a
    ''' Function without Return.
    ''' </summary>
    Private Shared Function SingleFileCallback(s As User, from As User, dest As String, fileKey As String, ByVal trans_event As FileRouter.Transfer_Event, companyID As Integer) As Boolean
        Dim eFileRouter As ExFileRouter = FileCollection.GetFile(fileKey)
        If trans_event = FileRouter.Transfer_Event.SEND_START Then
            If eFileRouter IsNot Nothing Then
                eFileRouter.FileType = File_TYPE.FromUser
            End If
        ElseIf trans_event = FileRouter.Transfer_Event.CLOSED Then
            If eFileRouter IsNot Nothing Then FileCollection.Remove(fileKey)
        End If
    End Function

    Private Shared Sub ChangeSingleFilePath(fleRouter As FileRouter, companyID As Short, from As String, [to] As String, filename As String, orgFilename As String)

    End Sub

    ''' <summary>
    ''' Reads the whole source file, unpacks it with a Common.Packet built from the router's
    ''' EncFileKey, and writes the result. The unpack and write run under _lock, so only one
    ''' decryption runs at a time.
    ''' </summary>
    Private Shared Sub DecryptFile(fleRouter As FileRouter, sourceFile As String, destFile As String)
        Try
            Dim ebuffer As Byte() = ReadAllBytes(sourceFile)
            Dim buffer As Byte()
            Dim pk As New Common.Packet("raga", fleRouter.EncFileKey)

            SyncLock _lock
                buffer = pk.UnPack(ebuffer)
                WriteAllBytes(destFile, buffer)
            End SyncLock
        Catch ex As Exception
            LogData("DecryptFile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a file in one call while allowing other processes to keep it open for writing. An
    ''' empty file gives an empty array. A length beyond Int32 makes CInt throw, and Nothing is
    ''' returned.
    ''' </summary>
    Private Shared Function ReadAllBytes(fName As String) As Byte()
        Try
            Dim Returnbuffer As Byte() = Nothing
            Using fs As New FileStream(fName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Returnbuffer = New Byte(CInt(fs.Length - 1)) {}
                fs.Read(Returnbuffer, 0, CInt(fs.Length))
            End Using

            Return Returnbuffer
        Catch ex As Exception
            LogData("ChangeFilePath", ex)
        End Try
        Return Nothing
    End Function

    Private Shared Sub WriteAllBytes(fName As String, b As Byte())
        Try
            Dim FI As New FileInfo(fName)
            Using fs As FileStream = FI.OpenWrite()
                fs.Write(b, 0, b.Length)
            End Using
        Catch ex As Exception
            LogData("WriteAllBytes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a file for an offline recipient with the server acting as receiver. The router is
    ''' keyed by BuildHash(SI id, From, To), marked FromUser, and points at a temp path. An
    ''' offline-marked result tells the sender to open a stream. Once written, the file is moved to
    ''' the user's folder, or deleted when "nodevice" is present.
    ''' </summary>
    Private Shared Sub OfflineFileRequest(user As User, e As Element, RequestSenderDelegate As FileRouter.MessageToSender)
        Try
            Dim iq As IQ = DirectCast(e, IQ)
            Dim si As SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            Dim file As Packet.protocol.advanced.File = si.File

            ' BuildHash
            Dim newHash As String = BuildHash(si.Id, iq.From, iq.[To])
            Dim toUserID As String = ModCommon.UserID(iq.[To].ToString())
            Dim toUserKey = iq.[To].ToString()
            Dim fromUserKey = iq.[From].Bare
            Dim fromUserResource = iq.[From].Resource
            'Check File care FolderName ...
            Dim customFolder As String = String.Empty, fromFDName As String = String.Empty, messageID As String = String.Empty, encKey As String = String.Empty, orgHash As String = String.Empty, isSilentMode As Boolean = False
            Dim cID = iq.GetAttribute("cid")
            Dim isLateSent As Boolean = False
            Dim isNoDevice As Boolean = iq.HasAttribute("nodevice")

            If iq.HasAttribute("folder") Then customFolder = iq.GetAttribute("folder")
            If iq.HasAttribute("silent") Then isSilentMode = iq.GetAttribute("silent")
            If iq.HasAttribute("fdname") Then fromFDName = iq.GetAttribute("fdname")
            If iq.HasAttribute("messageid") Then messageID = iq.GetAttribute("messageid")
            If iq.HasAttribute("orghash") Then
                orgHash = iq.GetAttribute("orghash")
            ElseIf iq.HasAttribute("hash") Then
                orgHash = iq.GetAttribute("hash")
            End If
            If iq.HasAttribute("retryfile") Then
                isLateSent = True
            End If

            Dim offUserDir As String = Path.Combine(OFFLINE_PATH, "Temp", toUserID, "File")
            If Not Directory.Exists(offUserDir) Then Directory.CreateDirectory(offUserDir)
            ' With "nodevice" no info file is written, which matches DeleteTempFile discarding the
            ' data afterwards.
            If Not isNoDevice Then SaveOfflineFileInfo(cID, toUserID, New OfflineFileInfo() With {.FromKey = fromUserKey, .FromResource = fromUserResource, .FromDisplayname = fromFDName, .IsSilentMode = isSilentMode, .CustomFolder = customFolder,
                                   .MessageID = messageID, .SIID = si.Id, .IsChatRoom = False, .EncKey = encKey, .Filename = file.Name, .OrginalHash = orgHash, .IsRetryFile = isLateSent})

            Dim fName As String = String.Format("{0}@D@{1}", si.Id, file.Name)
            Dim userBasedDir As String = Path.Combine(OFFLINE_PATH, toUserID, "File")

            If Not Directory.Exists(userBasedDir) Then Directory.CreateDirectory(userBasedDir)
            ' userBasedDir is reused for the final file path, OFFLINE_PATH\<user id>\File\<SI
            ' id>@D@<name>, later stored as OrgFileName for ChangeFilePath.
            userBasedDir = ResolveInDirectory(userBasedDir, fName)

            Dim fRouter As New FileRouter(user, newHash, RequestSenderDelegate)
            If isNoDevice Then
                AddHandler fRouter.OfflineFileWritten, AddressOf DeleteTempFile
            Else
                AddHandler fRouter.OfflineFileWritten, AddressOf ChangeFilePath
            End If
            fRouter.C_Id = cID
            fRouter.LSUserFrom = iq.From.Bare.ToString()
            fRouter.ToUserKey = toUserKey

            Dim fullpath As String = ResolveInDirectory(offUserDir, fName)
            DeleteFile(fullpath)
            fRouter.FileName = fullpath
            fRouter.OrgFileName = userBasedDir
            fRouter.FileLength = file.Size

            Dim eFileRouter As New ExFileRouter()
            eFileRouter.FleRouter = fRouter
            eFileRouter.FileType = File_TYPE.FromUser
            FileCollection.Add(newHash, eFileRouter)
            Dim toJID As Jid = iq.From
            Dim iqResponse = GetFileResponse(iq.Id, toJID, si.Id, False)
            iqResponse.SetAttribute("offline", "true")

            PeerActions.SendToUser(iqResponse)
        Catch ex As Exception
            LogData("*** Error in OfflineFileRequest: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an SI result that accepts the offer by submitting a feature-negotiation form whose
    ''' stream-method field selects the bytestreams protocol. It returns Nothing on failure, after
    ''' logging.
    ''' </summary>
    Private Shared Function GetFileResponse(id As String, [to] As Jid, siID As String, isChatRoom As String) As SIIq
        Try
            Dim m As New SIIq()
            m.Id = id
            m.[To] = [to]
            m.Type = IqType.result
            m.SI.Id = siID

            m.SI.FeatureNeg = New FeatureNeg()
            Dim data As New x.Data() With {.Type = x.XDataFormType.submit}

            Dim field1 As New x.Field() With {.Var = "stream-method"}

            field1.AddValue("http://jabber.org/protocol/bytestreams")

            data.AddField(field1)
            m.SI.FeatureNeg.Data = data

            Return m
        Catch ex As Exception
            LogData("*** Error in GetFileResponse: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs once when an offline file has been fully written. It moves the temp file to
    ''' OrgFileName, moves its info file into the user's final Info folder, then notifies through
    ''' SendRequestToFindOnlineUser. A missing info file makes the move throw, and no notification
    ''' is sent.
    ''' </summary>
    Private Shared Sub ChangeFilePath(fleRouter As FileRouter, companyID As Short, from As String, [to] As String, filename As String, orgFilename As String)
        Try
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf ChangeFilePath

            Dim toUserID As String = ModCommon.UserID([to])
            If IO.File.Exists(filename) Then
                Dim orgDir = Path.GetDirectoryName(orgFilename)

                If Not Directory.Exists(orgDir) Then Directory.CreateDirectory(orgDir)
                IO.File.Move(filename, orgFilename)
            End If
            Dim userDir = GetFileInfoPath(companyID, toUserID)
            If Not Directory.Exists(userDir) Then Directory.CreateDirectory(userDir)
            Dim infoFN = String.Format("{0}.txt", Path.GetFileNameWithoutExtension(filename))
            Dim oldInfoFPath As String = Path.Combine(Path.GetDirectoryName(filename), "Info", infoFN)
            Dim newInfoPath = Path.Combine(userDir, infoFN)
            IO.File.Move(oldInfoFPath, newInfoPath)

            SendRequestToFindOnlineUser(companyID, [to], orgFilename)
        Catch ex As Exception
            LogData("ChangeFilePath", ex)
        End Try
    End Sub
#End Region

#Region "Send Stream Hosts"

    ''' <summary>
    ''' Answers a recipient's acceptance by offering the server's streamer as the single stream
    ''' host. The router is found with To and From swapped, because the acceptance travels back from
    ''' recipient to sender. Example: an offer from A to B hashed as (sid, A, B) is matched by the
    ''' result from B to A.
    ''' </summary>
    Private Shared Sub SendStreamHosts(user As User, iq As IQ)
        Dim byteStreamIQ As New ByteStreamIq()

        ' SI is known to be present because ProcessData only calls this for IQs with an SI child.
        ' No exception handling exists here, so errors reach ProcessData.
        Dim si As SI = iq.SelectSingleElement(Of SI)()
        Dim file As ExFileRouter = FileCollection.GetFile(BuildHash(si.Id, iq.[To], iq.[From]))
        If file Is Nothing Then Exit Sub

        ' Storing the bytestream IQ id lets ProcessUsedStreamHost match the peer's streamhost-used
        ' reply, which carries the same id.
        file.ID = byteStreamIQ.Id

        ' For chatroom or groupfile traffic the stream request goes to the local user named by
        ' From's resource, sent from a JID built from From's bare part and To's bare part.
        If iq.HasAttribute("chatroom") OrElse iq.From.Server.Contains("groupfile.") Then  'If Chatroom file then change to reciever jid to local user jid
            byteStreamIQ.[To] = ModCommon.CreateJID(iq.From.Resource)
            byteStreamIQ.From = ModCommon.CreateJID(iq.From.Bare, iq.[To].Bare)
        Else
            byteStreamIQ.[To] = iq.From
            byteStreamIQ.From = iq.[To]
        End If

        byteStreamIQ.Type = IqType.set
        byteStreamIQ.Query.Sid = si.Id
        byteStreamIQ.Query.AddStreamHost(New Jid(ServiceDiscoItems.Streamer), LOCAL_IP_ADDRESS, PEER_FILE_SERVER_PORT)
        PeerActions.SendToUser(byteStreamIQ)
    End Sub

#End Region

#Region "Used Stream Hosts"

    ''' <summary>
    ''' Acknowledges a sender's stream request for a server-held router, with a result of the same
    ''' id and swapped addresses naming the streamer JID as the host used.
    ''' </summary>
    Private Shared Sub SendUsedStreamHost(user As User, iq As IQ)
        Try
            Dim m As New ByteStreamIq(IqType.result)
            Dim sHostjid As New Jid(ServiceDiscoItems.Streamer)
            m.Id = iq.Id
            m.From = iq.[To]
            m.[To] = iq.From
            m.Query.StreamHostUsed = New StreamHostUsed(sHostjid)

            PeerActions.SendToUser(m)
        Catch ex As Exception
            LogData("SendUsedStreamHost", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans all routers linearly for the id stored by SendStreamHosts; on a match, the stored file
    ''' is streamed from disk.
    ''' </summary>
    Private Shared Sub ProcessUsedStreamHost(user As User, iq As IQ)
        Dim eFileRouter As ExFileRouter = (From f In FileCollection.GetFiles() Where f.ID = iq.Id).FirstOrDefault()
        If eFileRouter IsNot Nothing Then SendOfflineFileToLU(eFileRouter)
    End Sub
#End Region

#Region "Send Offline File To LU"

    ''' <summary>
    ''' Returns the immediate subfolders of OFFLINE_PATH whose name equals userID exactly, joined by
    ''' line feeds. Since names in one folder are unique, this is at most one path. Returns an empty
    ''' string when the root or the folder is missing, or after a logged error.
    ''' </summary>
    Public Shared Function GetOfflineUserDirectory(userID As String) As String
        Dim str As New StringBuilder()
        ' Find user location
        Dim offOffPath As String = Path.Combine(OFFLINE_PATH)
        Try
            If Not Directory.Exists(offOffPath) Then
                Return ""
            End If
            Dim dInfo As New DirectoryInfo(offOffPath)
            For Each dirInfo As DirectoryInfo In dInfo.GetDirectories()
                If dirInfo.Name.Equals(userID) Then
                    str.Append(dirInfo.FullName).Append(vbLf)
                End If
            Next
        Catch ex As Exception
            LogData("GetOfflineUserDirectory: " & ex.Message)
        End Try
        Return str.ToString()
    End Function

    Public Shared Sub CheckOfflineMsgForLU(u As User, uJid As String, Optional sessionID As String = "")
        Dim fileOffered As Boolean
        Try
            Dim uDir As String = ""

            uDir = GetOfflineUserDirectory(ModCommon.UserID(uJid))
            If Not String.IsNullOrEmpty(uDir) Then
                Dim dirPathArr As String() = uDir.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each dir As String In dirPathArr
                    uDir = dir

                    If Not Directory.Exists(uDir) Then Continue For
                    If Not Directory.Exists(uDir & "\File") Then Continue For
                    Dim dirinfo As New DirectoryInfo(uDir & "\File")
                    Dim files As FileInfo() = dirinfo.GetFiles("*.*")
                    If files.Length <= 0 Then Continue For
                    For Each fi As FileInfo In files
                        Try
                            ' A file that cannot be opened for reading is skipped: the per-file
                            ' catch logs it and moves to the next.
                            Using fs = fi.OpenRead()
                                If fi.Name.Split(New String() {"@D@"}, StringSplitOptions.None).Length > 1 Then
                                    fileOffered = SendSiIq(u, uJid, uDir, fi.Name, fi.Length, sessionID)
                                End If
                            End Using
                            If fileOffered Then
                                Exit Sub
                            End If
                        Catch ex As Exception
                            LogData("CheckOfflineMsgForLU-File: " & ex.Message)
                        End Try
                    Next
                Next
            End If
            If Not fileOffered Then
                'Finally send noMsg Available 
                Dim finalMsg As New Message() With {.Type = MessageType.OpenMobile}
                finalMsg.[To] = ModCommon.CreateJID(uJid)
                finalMsg.SetAttribute("mt", 5)
                finalMsg.SetAttribute("cmd", 43)
                If Not String.IsNullOrEmpty(sessionID) Then
                    finalMsg.SetAttribute("sid", sessionID)
                End If
                PeerActions.SendToUser(finalMsg)
            End If
        Catch ex As Exception
            LogData("CheckOfflineMsgForLU: " & ex.Message)
        End Try
    End Sub

    Private Shared Function SendSiIq(u As User, userjid As String, path As String, fname As String, flength As Long, sessionID As String) As Boolean
        Dim si As New SIIq()
        Dim jidU As New Jid(userjid)
        Dim infoFromKey = jidU
        Dim fromKey = infoFromKey
        Dim info = GetOfflineFileInfo(ModCommon.UserID(userjid), fname)

        If info Is Nothing Then Return False
        Dim arr As String() = fname.Split(New String() {"@D@"}, StringSplitOptions.None)
        ' The offer appears to come from the original sender's key and resource as recorded in the
        ' info file.
        fromKey = New Jid([String].Format("{0}/{1}", info.FromKey, info.FromResource))
        Dim fromDisplayName As String = info.FromDisplayname
        Dim messageID As String = info.MessageID
        Dim offlineFileSIInfo As New OfflineFileSIInfo() With {.FromJid = fromKey, .ToJid = jidU, .FromDisplayName = fromDisplayName, .MessageID = messageID, .SIID = arr(0), .CustomFolder = info.CustomFolder, .SilentMode = info.IsSilentMode,
            .Filename = arr(1), .FullPath = IO.Path.Combine(path, "File", fname), .OfflineEvent = True, .FileLength = flength, .ClientUpdate = False, .ChatRoom = info.IsChatRoom, .CreatedTime = info.CreatedTime, .OrginalHash = info.OrginalHash,
            .IsRetryFile = info.IsRetryFile, .SessionID = sessionID}

        SendSiIq(u, offlineFileSIInfo)
        Return True
    End Function

    ''' <summary>
    ''' Overload for download re-delivery: all data comes from parameters instead of an info file,
    ''' and IsLogFile is set so the file stays on disk after sending.
    ''' </summary>
    Private Shared Function SendSiIq(u As User, fJid As Jid, tJid As Jid, fullPath As String, fileName As String, flength As Long, companyID As String, sessionID As String, isChatRoom As Boolean, dt As String, orgHash As String, Optional chatroomKey As String = "", Optional pluginID As String = "", Optional mail As String = "", Optional messageID As String = "", Optional isDownloadFile As Boolean = False) As Boolean
        Dim si As New SIIq()
        Dim offlineFileSIInfo As New OfflineFileSIInfo() With {.FromJid = fJid, .ToJid = tJid, .Filename = fileName, .FullPath = fullPath, .OfflineEvent = True, .FileLength = flength, .ClientUpdate = False, .ChatRoom = isChatRoom, .CompanyID = companyID,
             .CreatedTime = dt, .OrginalHash = orgHash, .SessionID = sessionID, .IsLogFile = True, .ChatroomKey = chatroomKey, .PluginID = pluginID, .Mail = mail, .MessageID = messageID, .IsDownloadFile = isDownloadFile}
        SendSiIq(u, offlineFileSIInfo)
        Return True
    End Function

    ''' <summary>
    ''' Builds and sends an SI file-transfer offer, then registers the matching server-side router.
    ''' A fresh GUID becomes the SI id. The router is keyed by BuildHash(id, from, to) so
    ''' SendStreamHosts finds it when the recipient's result comes back with addresses swapped.
    ''' </summary>
    Private Shared Sub SendSiIq(u As User, offFileInfo As OfflineFileSIInfo)
        'Send Offline File si request to LU
        Dim si As New SIIq()
        Dim toJid As Jid = offFileInfo.ToJid
        Dim fromJid As Jid = offFileInfo.FromJid
        Dim fromFDname As String = offFileInfo.FromDisplayName
        Dim msgID As String = offFileInfo.MessageID
        si.From = fromJid
        si.[To] = toJid
        si.Type = IqType.[set]

        If Not String.IsNullOrEmpty(fromFDname) Then
            si.SetAttribute("fdname", fromFDname)
        End If

        Dim file As New Packet.protocol.advanced.File(offFileInfo.Filename, offFileInfo.FileLength)
        file.Range = New Range()

        Dim featureNeg As New FeatureNeg()
        Dim data As New x.Data(x.XDataFormType.form)

        Dim field1 As New x.Field(x.FieldType.list_single) With {.Var = "stream-method"}

        field1.AddOption().SetValue("http://jabber.org/protocol/bytestreams")

        data.AddField(field1)
        featureNeg.Data = data

        si.SI.File = file
        si.SI.FeatureNeg = featureNeg
        si.SI.Profile = "http://jabber.org/protocol/si/profile/file-transfer"
        Dim id As String = Guid.NewGuid().ToString()
        si.SI.Id = id

        Dim fHash As String = BuildHash(id, fromJid, toJid)
        If Not String.IsNullOrEmpty(offFileInfo.CustomFolder) Then
            si.SetAttribute("folder", offFileInfo.CustomFolder)
        End If

        If offFileInfo.SilentMode Then
            si.SetAttribute("silent", offFileInfo.SilentMode)
        End If

        If Not String.IsNullOrEmpty(msgID) Then
            si.SetAttribute("messageid", msgID)
        End If

        ' Optional attributes are added only when set, so clients must treat a missing attribute
        ' as false or empty.
        If offFileInfo.ClientUpdate Then si.SetAttribute("cu", offFileInfo.ClientUpdate)
        si.SetAttribute("offline", "true")
        si.SetAttribute("hash", fHash)
        If Not String.IsNullOrEmpty(offFileInfo.CreatedTime) Then si.SetAttribute("dt", offFileInfo.CreatedTime)
        If Not String.IsNullOrEmpty(offFileInfo.SessionID) Then si.SetAttribute("sid", offFileInfo.SessionID)
        If offFileInfo.IsRetryFile Then si.SetAttribute("retryfile", "1")
        ' Download and log files are marked with "downloadfile" so the client can tell them apart
        ' from offline deliveries.
        If offFileInfo.IsLogFile Then
            si.SetAttribute("downloadfile", "1")

            If Not String.IsNullOrEmpty(offFileInfo.ChatroomKey) Then si.SetAttribute("chatroomkey", offFileInfo.ChatroomKey)
        End If

        If Not String.IsNullOrEmpty(offFileInfo.PluginID) Then
            si.SetAttribute("pluginid", offFileInfo.PluginID)
            si.SetAttribute("mail", offFileInfo.Mail)
        End If

        ' Without a stored original hash, one is derived from the original SI id and the current
        ' addresses. Otherwise the recorded hash is kept.
        If Not String.IsNullOrEmpty(offFileInfo.OrginalHash) Then
            si.SetAttribute("orghash", offFileInfo.OrginalHash)
        ElseIf Not String.IsNullOrEmpty(offFileInfo.SIID) Then
            Dim orgHash As String = BuildHash(offFileInfo.SIID, fromJid, toJid)
            si.SetAttribute("orghash", orgHash)
        End If

        ' AddressOf picks the six-argument SendOfflineFileToLU overload because it matches the
        ' router's callback signature; that overload chains to the next offline file on close.
        Dim fRouter As New FileRouter(u, fHash, AddressOf SendOfflineFileToLU)
        fRouter.FileName = offFileInfo.FullPath
        fRouter.LSUserFrom = toJid.ToString()
        fRouter.C_Id = offFileInfo.CompanyID
        fRouter.RecipientCount = 1
        Dim eFileRouter As New ExFileRouter()
        eFileRouter.FleRouter = fRouter
        eFileRouter.FileType = File_TYPE.ToUser
        eFileRouter.ClientUpdate = offFileInfo.ClientUpdate
        eFileRouter.SessionID = offFileInfo.SessionID
        eFileRouter.IsLogFile = offFileInfo.IsLogFile
        eFileRouter.IsDownloadFile = offFileInfo.IsDownloadFile
        FileCollection.Add(fHash, eFileRouter)
        PeerActions.SendToUser(si)
    End Sub

    ''' <summary>
    ''' Streams a stored file to the attached receiver in 1019-byte chunks, checking IsCancelFile
    ''' before each chunk. Example: 2500 bytes are sent as 1019, 1019 and 462. An empty file sends
    ''' nothing but is still marked completed. Afterwards the file and its info are deleted unless
    ''' the router is a client update, a late send or a log file, including after a cancel or error.
    ''' </summary>
    Private Shared Function SendOfflineFileToLU(eFileRouter As ExFileRouter) As Boolean
        Try
            Dim f As FileRouter = Nothing
            If eFileRouter IsNot Nothing Then f = eFileRouter.FleRouter
            If f Is Nothing Then Return False
            Dim fileName As String = f.FileName
            If Not IO.File.Exists(fileName) Then Return False
            ' The initial value of total does not affect what is sent.
            Dim min As Integer = 1019, lngth As Long, buff As Byte()
            Dim length1 As Integer, total As Long = 1
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                fs.Position = 0
                Using reader As New BinaryReader(fs)
                    lngth = reader.BaseStream.Length
                    For i As Long = 1 To lngth \ min
                        If eFileRouter.IsCancelFile Then
                            reader.Close()
                            fs.Close()
                            Exit For
                        Else
                            buff = reader.ReadBytes(min)
                            f.sendtoSingleUser(buff)
                        End If
                        total += 1
                    Next
                    If Not eFileRouter.IsCancelFile Then
                        If lngth Mod min <> 0 Then
                            length1 = CInt(lngth Mod min)
                            buff = New Byte(length1 - 1) {}
                            buff = reader.ReadBytes(length1)
                            f.sendtoSingleUser(buff)
                        End If
                    End If
                End Using
            End Using
            If Not eFileRouter.IsCancelFile Then
                eFileRouter.IsCompleted = True
            End If
        Catch ex As Exception
            LogData("*** Error in SendOfflineFileToLU-FildSending: " & ex.Message)
        End Try
        Try
            If Not eFileRouter.ClientUpdate AndAlso Not eFileRouter.LateSend AndAlso Not eFileRouter.IsLogFile Then DeleteFileInfo(eFileRouter.FleRouter.FileName)
        Catch ex As Exception
            LogData("*** Error in SendOfflineFileToLU: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Close handler for offered files. It removes the router, and for ordinary offline files it
    ''' offers the next stored file to dest. A ToUser transfer that did not complete ends the chain.
    ''' A router missing from FileCollection makes the FileType check throw, and the error is
    ''' logged.
    ''' </summary>
    Private Shared Function SendOfflineFileToLU(s As User, from As User, dest As String, fileKey As String, ByVal trans_event As FileRouter.Transfer_Event, companyID As Integer) As Boolean
        Try
            If trans_event = FileRouter.Transfer_Event.CLOSED Then
                Dim eRouter As ExFileRouter = FileCollection.GetFile(fileKey)
                Dim clientUpdate = False, lateFile = False, isDownFile As Boolean = False
                'Remove File Router without check delete file
                If eRouter IsNot Nothing Then
                    clientUpdate = eRouter.ClientUpdate
                    lateFile = eRouter.LateSend
                    isDownFile = eRouter.IsDownloadFile
                End If
                FileCollection.Remove(fileKey)
                If Not clientUpdate AndAlso Not lateFile AndAlso Not isDownFile Then
                    If eRouter.FileType = File_TYPE.ToUser AndAlso Not eRouter.IsCompleted Then
                        Exit Function
                    End If

                    CheckOfflineMsgForLU(s, dest, eRouter.SessionID)
                End If
            End If
        Catch ex As Exception
            LogData("*** Error in SendOfflineFileToLU: " & ex.Message)
        End Try
    End Function
#End Region

#Region "File Cancel"
    Private Shared Sub OfflineFileCancel(u As User, msg As String, d As String, companyID As Integer)

    End Sub

    ''' <summary>
    ''' Receiver cancelled an offline transfer. IsCancelFile stops the streaming loop; for ordinary
    ''' files the data file (or temp file) and its info are deleted. The router is removed, and
    ''' unless it was a late send or an incomplete ToUser transfer, the next stored file is offered
    ''' to the canceller.
    ''' </summary>
    Private Shared Sub OfflineFileCancel(u As User, iq As IQ)
        Try
            Dim fileKey As String = iq.GetAttribute("filekey")
            Dim eFileRouter As ExFileRouter = FileCollection.GetFile(fileKey)
            If eFileRouter IsNot Nothing Then
                eFileRouter.IsCancelFile = True

                'Remove File Router without check delete file
                If Not eFileRouter.ClientUpdate AndAlso Not eFileRouter.LateSend Then
                    Dim delFile As String = String.Empty
                    ' FileName is used for routers that serve stored files; TempFileName is used
                    ' for routers that receive uploads.
                    If Not String.IsNullOrEmpty(eFileRouter.FleRouter.FileName) Then
                        delFile = eFileRouter.FleRouter.FileName
                    ElseIf Not String.IsNullOrEmpty(eFileRouter.FleRouter.TempFileName) Then
                        delFile = eFileRouter.FleRouter.TempFileName
                    End If

                    DeleteFile(delFile)
                    DeleteFile(GetFileInfoPath(eFileRouter.FleRouter.FileName))
                End If
                FileCollection.Remove(fileKey)
                If eFileRouter.LateSend Then Exit Sub

                If eFileRouter.FileType = File_TYPE.ToUser AndAlso Not eFileRouter.IsCompleted Then
                    Exit Sub
                End If

                CheckOfflineMsgForLU(u, iq.From.ToString(), eFileRouter.SessionID)
            End If
        Catch ex As Exception
            LogData("*** Error in OfflineFileCancel: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Used when the sender marked "nodevice": once written, the temp file and its info file are
    ''' deleted instead of being moved. The handler unsubscribes itself so it runs once.
    ''' </summary>
    Private Shared Sub DeleteTempFile(fleRouter As FileRouter, companyID As Short, from As String, [to] As String, filename As String, orgFilename As String)
        Try
            RemoveHandler fleRouter.OfflineFileWritten, AddressOf DeleteTempFile

            Dim fName As String = Path.GetFileName(filename)
            Dim infoFileName As String = String.Format("{0}.txt", Path.GetFileNameWithoutExtension(fName))
            Dim oldInfoFullPath As String = Path.Combine(Path.GetDirectoryName(filename), "Info", infoFileName)
            DeleteFile(filename)
            DeleteFile(oldInfoFullPath)
        Catch ex As Exception
            LogData("ChangeGroupFilePath", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Uses each JID's full text, including the resource, so the same SI id from a different
    ''' resource gives a different key.
    ''' </summary>
    Private Shared Function BuildHash(sid As String, fJid As Jid, tJid As Jid) As String
        Return BuildHash(sid, fJid.ToString(), tJid.ToString())
    End Function

    ''' <summary>
    ''' Returns Path.Combine(baseDir, name) only when its full path stays under baseDir, otherwise
    ''' it throws. The trailing separator on the root keeps a sibling such as "File2" from passing
    ''' as inside "File". Example: name "..\..\x" or an absolute path resolves outside and throws.
    ''' </summary>
    Private Shared Function ResolveInDirectory(baseDir As String, name As String) As String
        Dim combined As String = Path.Combine(baseDir, name)
        Dim root As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(combined)
        If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Path is outside the target directory.", "name")
        End If
        Return combined
    End Function

    ''' <summary>
    ''' Group and conference traffic is keyed by the SI id alone, so every participant's request
    ''' maps to one router. One-to-one traffic hashes sid+from+to, so direction matters: (sid, A, B)
    ''' and (sid, B, A) give different keys.
    ''' </summary>
    Private Shared Function BuildHash(sid As String, f As String, t As String) As String
        Dim newHash As String = ""
        ' Chat Room File case
        If f.Contains("conference.") OrElse t.Contains("conference.") OrElse f.Contains("groupfile.") OrElse t.Contains("groupfile.") Then
            newHash = Hash.Sha1Hash(sid)
        Else
            newHash = Hash.Sha1Hash(sid + f + t)
        End If
        Return newHash
    End Function

#Region "Log Server DownLoad Files"

    ''' <summary>
    ''' Re-delivers a stored file on request. It looks the file up under the recipient (or chatroom
    ''' key), then for one-to-one traffic under the sender. If neither is found, the request is
    ''' forwarded unchanged. If found, the file is offered back to the requester as a download.
    ''' </summary>
    Private Shared Sub ProcessDownloadFile(u As User, m As Message)
        Try
            Dim cid As String, fHash As String, msgDT As Date, fileName As String, toUserKey As String, companyID As String, dt As String = String.Empty
            Dim chatroomKey As String = String.Empty
            Dim isChatroom As Boolean
            cid = m.GetAttribute("cid")
            fHash = m.GetAttribute("hash")
            msgDT = Now
            fileName = m.GetAttribute("filename")
            toUserKey = m.[To].User
            companyID = m.[To].Server
            Dim pluginID As String = String.Empty, mail As String = String.Empty, messageID As String = String.Empty

            If m.HasAttribute("dt") Then
                dt = m.GetAttribute("dt")
                ' The "dt" value is parsed as an ISO 8601 date for the lookup and also passed on
                ' unchanged to the offer.
                msgDT = Time.ISO_8601Date(dt)
            End If

            If m.HasAttribute("chatroomkey") Then
                isChatroom = True
                toUserKey = m.GetAttribute("chatroomkey")
                chatroomKey = toUserKey
            End If

            ' Plugin requests use the message id both as the lookup hash and as the message id of
            ' the offer.
            If m.HasAttribute("pluginid") Then
                pluginID = m.GetAttribute("pluginid")
                fHash = m.Id
                mail = m.GetAttribute("mail")
                messageID = m.Id
            End If

            Dim userFileFullPath As String = String.Empty

            If CheckDownloadFileExists(cid, toUserKey, msgDT, fHash, fileName, userFileFullPath) = False Then
                If Not m.[To].Server.Contains("groupfile.") AndAlso Not m.[To].Server.Contains("conference.") Then
                    If CheckDownloadFileExists(cid, m.From.User, msgDT, fHash, fileName, userFileFullPath) = False Then
                        PeerActions.SendToUser(m)
                        Exit Sub
                    End If
                Else
                    PeerActions.SendToUser(m)
                    Exit Sub
                End If
            End If

            ' For chatrooms, the offer's sender is rebuilt from the room key and the bare To
            ' address.
            If isChatroom Then m.[To] = ModCommon.CreateJID(toUserKey, m.[To].Bare)
            Dim filet = New FileInfo(userFileFullPath)
            ' From and To are swapped, so the file is offered from the addressed side back to the
            ' requester, with the download flag set so it is kept after sending.
            SendSiIq(u, m.[To], m.From, userFileFullPath, fileName, filet.Length, cid, m.GetAttribute("sid"), isChatroom, dt, fHash, chatroomKey, pluginID, mail, messageID, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function CheckDownloadFileExists(companyID As Long, key As String, monthDate As Date, hash As String, fileName As String, ByRef userFileFullPath As String) As Object
        Return Nothing
    End Function
#End Region

End Class
