Imports System.IO
Imports BELREDOR.Packet.util
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol.advanced
Imports IOFile = System.IO.File
Imports BELREDOR.Packet.protocol.iq
Imports BELREDOR.Plugin
Imports Newtonsoft.Json

''' <summary>
''' The switching (file) server role, written from its callers: application servers sign in to it (flag 30 over
''' the network, 49 in-process, as LSActions does for the log role), file offers (SI) go from it to users through
''' their application server, and the SOCKS5 bytestream connections that carry one hash are joined: a second
''' connection on a hash is relayed to the first, a file the server itself offers (SendSiIq) is streamed to
''' the connection that comes for its hash, and a drive file the server takes is written from it (DriveFileActions),
''' as is a file kept for a signed-out user (TakeOfflineFile), which is offered to that user at its next sign-in.
''' Offline file descriptions are JSON files under OfflineMessages/&lt;company&gt;/&lt;user&gt;/File/Info.
''' </summary>
Public Class SSActions
    Private Shared ReadOnly _lock As New Object()
    Private Shared ReadOnly _waiting As New Dictionary(Of String, OMConnection)
    Private Shared ReadOnly _serverFiles As New Dictionary(Of String, String)
    ' The SI ids of the files this server offers (SendSiIq, SendOfflineFiles): their accept gets the server's stream host.
    Private Shared ReadOnly _serverOffers As New HashSet(Of String)
    ' The files kept for a signed-out user that are on their way (AcceptOfflineFile), by hash.
    Private Shared ReadOnly _offlineUploads As New Dictionary(Of String, OfflineUpload)

    Private Class OfflineUpload
        Public Info As OfflineFileInfo
        Public Stored As String
        Public Size As Long
        Public Dest As String
        Public ToJid As Jid
    End Class

    Public Shared Sub ProcessAnonymousData(uConnection As OMConnection, b() As Byte)
        Dim data As String = BytesToString(b)
        Try
            If uConnection IsNot Nothing AndAlso uConnection.Authenticated AndAlso TypeOf uConnection Is FileSocket Then
                ProcessConnection(uConnection, data)
                Return
            End If
            Dim flag As Short = Convert.ToInt32(Convert.ToChar(Left$(data, 1)))
            data = data.Substring(1)
            Select Case flag
                Case 30 : ApplicationServerLogin(CType(uConnection, XmppConnection), data, New SApplicationServer)
                Case 49 : DirectApplicationServerLogin(data, New DirectSApplicationServer)
            End Select
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile($"*** Error in SS ProcessAnonymousData ({data}): {ex.Message}")
        End Try
    End Sub

    Private Shared Sub ApplicationServerLogin(uConnection As XmppConnection, data As String, applicationServer As SApplicationServer)
        uConnection.Authenticated = True
        AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
        applicationServer.setConnection(uConnection)
        uConnection.StartPushStream()
        applicationServer.Key = data
        applicationServer.ServerIP = uConnection.RemoteEndPoint.Address.ToString()
        applicationServer.ServerPort = uConnection.RemoteEndPoint.Port.ToString()
        AddApplicationServer(data, applicationServer)
        applicationServer.Send(StringToBytes(Convert.ToChar(31)))
    End Sub

    Private Shared Sub DirectApplicationServerLogin(data As String, applicationServer As DirectSApplicationServer)
        applicationServer.Authenticated = True
        applicationServer.Key = data
        applicationServer.ServerIP = gLOCALIPADDRESS
        applicationServer.ServerPort = LSConfigure.ListenApplicationServerPort
        AddApplicationServer(data, applicationServer)
        gSSCon.ProcessAnonymousData(StringToBytes(Convert.ToChar(31)))
    End Sub

    Private Shared Sub AddApplicationServer(key As String, applicationServer As SApplicationServer)
        Console.WriteLine($"SSLogin New AS {applicationServer.ServerIP}:{applicationServer.ServerPort}=>{key}")
        If SASCollection.CheckApplicationServerExists(key) Then
            SASCollection.GetApplicationServer(key).CloseConnection()
            SASCollection.Remove(key)
        End If
        SASCollection.Add(key, applicationServer)
    End Sub

    ''' <summary>
    ''' A bytestream connection gave its hash: the server's own file goes out on it, or it waits for the other
    ''' side of the transfer, or it is joined to the side that waits.
    ''' </summary>
    Private Shared Sub ProcessConnection(c As OMConnection, hash As String)
        ' A receiver's connection string carries more after the hash, "||"-separated (as 009's relay reads it).
        hash = hash.Split({"||"}, StringSplitOptions.None)(0)
        If DriveFileActions.TakeDriveFile(c, hash) OrElse TakeOfflineFile(c, hash) Then
            AnonymousConnections.Remove(c.AnonymousConnectionId)
            Return
        End If
        Dim other As OMConnection = Nothing, filePath As String = Nothing
        SyncLock _lock
            If _serverFiles.TryGetValue(hash, filePath) Then
                _serverFiles.Remove(hash)
            ElseIf _waiting.TryGetValue(hash, other) Then
                _waiting.Remove(hash)
            Else
                _waiting(hash) = c
                Return
            End If
        End SyncLock
        AnonymousConnections.Remove(c.AnonymousConnectionId)
        If filePath IsNot Nothing Then
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       Try
                                                           c.Send(IOFile.ReadAllBytes(filePath))
                                                           ' A file kept for a signed-out user is handed over once: it and its description are deleted.
                                                           If filePath.StartsWith(gOFFLINEPATH) Then DeleteOfflineFile(filePath)
                                                       Catch ex As Exception
                                                           Global.BELREDOR.ValvaTec.Func.AppendFile("SS-SendServerFile", ex)
                                                       End Try
                                                   End Sub)
            Return
        End If
        AnonymousConnections.Remove(other.AnonymousConnectionId)
        AddHandler c.Received, Sub(s, b) other.Send(b)
        AddHandler other.Received, Sub(s, b) c.Send(b)
        AddHandler c.Disconnected, Sub(s, e) other.CloseConnection()
        AddHandler other.Disconnected, Sub(s, e) c.CloseConnection()
    End Sub

    ''' <summary>
    ''' Elements an application server sends: a drive file's download request is answered with the server's offer of
    ''' the file, a drive file's offer with the server's accept, an offer to a signed-out user with serverfirst with the server's
    ''' accept (AcceptOfflineFile), as is an offer to a partner server's user (his plug-in user or his account); another file offer, its accept, the sender's stream hosts, the stream host used and a
    ''' decline go on to the other side; the accept of the server's own offer brings the server's relay to the receiver, and
    ''' a decline of a file kept for the user deletes it.
    ''' </summary>
    Public Shared Sub ProcessData(user As XUser, e As Element)
        Try
            If TypeOf e Is client.Message AndAlso e.HasAttribute("drivefile") Then
                DriveFileActions.SendDriveFile(CType(e, client.Message))
                Return
            End If
            Dim iq As client.IQ = TryCast(e, client.IQ), stored As String = Nothing
            If iq Is Nothing OrElse iq.To Is Nothing Then Return
            Dim si As SI = iq.SelectSingleElement(Of SI)()
            If si IsNot Nothing AndAlso iq.Type = client.IqType.set AndAlso iq.HasAttribute("drivefile") Then
                SendToUser(iq.From, DriveFileActions.AcceptDriveFile(iq, si))
            ElseIf si IsNot Nothing AndAlso iq.Type = client.IqType.set AndAlso (iq.HasAttribute("serverfirst") AndAlso Not IsOnline(iq.To) OrElse iq.To.Server.StartsWith(GROUPFILE) OrElse IsPartnerUser(iq.To)) Then
                SendToUser(iq.From, AcceptOfflineFile(iq, si))
            ElseIf si IsNot Nothing AndAlso iq.Type = client.IqType.set Then
                SendToUser(iq.To, iq)
            ElseIf si IsNot Nothing AndAlso iq.Type = client.IqType.result AndAlso TakeServerOffer(If(si.Id, iq.Id)) Then
                ' The accept of a file the server offers itself: the receiver gets the server's relay as its stream host. (A
                ' user's accept goes on to the sender, who names the stream hosts itself.)
                Dim bs As New ByteStreamIq(client.IqType.set) With {.From = iq.To, .To = iq.From}
                bs.Query.Sid = If(si.Id, iq.Id)
                bs.Query.AddStreamHost(New StreamHost(New Jid(ServiceDiscoItems.Streamer), gLOCALIPADDRESS, CInt(LSConfigure.ListenSwitchingServerPort)))
                SendToUser(iq.From, bs)
            ElseIf iq.Type = client.IqType.set AndAlso TypeOf iq.Query Is ByteStream AndAlso IsOfflineUpload(CType(iq.Query, ByteStream).Sid) Then
                ' The sender's stream hosts for a file kept for a signed-out user: the server's relay is the one used.
                Dim used As New ByteStreamIq(client.IqType.result) With {.Id = iq.Id, .From = iq.To, .To = iq.From}
                used.Query.Sid = CType(iq.Query, ByteStream).Sid
                used.Query.StreamHostUsed = New StreamHostUsed(New Jid(ServiceDiscoItems.Streamer))
                SendToUser(iq.From, used)
            ElseIf iq.Type = client.IqType.error AndAlso iq.HasAttribute("offline") AndAlso TakeServerFile(iq.GetAttribute("filekey"), stored) Then
                ' The decline (018 RejectFile) of a file kept for the user (SendOfflineFiles): it goes no further.
                DeleteOfflineFile(stored)
            Else
                SendToUser(iq.To, iq)
            End If
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("SS-ProcessData", ex)
        End Try
    End Sub

    ''' <summary>Answers a query to the relay service with this server's switching-server address and port.</summary>
    Public Shared Sub SendStreamHost(c As XmppConnection, iq As client.IQ)
        Dim host As String = If(String.IsNullOrEmpty(LSConfigure.SwitchingServer), gLOCALIPADDRESS, LSConfigure.SwitchingServer)
        Dim bs = CType(iq.Query, ByteStream)
        bs.AddStreamHost(New StreamHost(iq.To, host, CInt(LSConfigure.ListenSwitchingServerPort)))
        c.Send(iq.ToResult)
    End Sub

    Private Shared Function IsOnline(toJid As Jid) As Boolean
        Dim lu = TryCast(LSUserCollection.GetUser(toJid.Bare), MultiUser)
        Return lu IsNot Nothing AndAlso lu.GetConnectionCount("") > 0
    End Function

    ''' <summary>A partner server's user: his plug-in user here, or his account here (a user with the partner's rsid).</summary>
    Private Shared Function IsPartnerUser(toJid As Jid) As Boolean
        Dim u = LSUserCollection.GetUser(toJid.Bare)
        Return TypeOf u Is PluginUser OrElse TypeOf u Is MultiUser AndAlso CType(u, MultiUser).RemoteServerID > 0
    End Function

    Private Shared Function TakeServerOffer(sid As String) As Boolean
        SyncLock _lock
            Return _serverOffers.Remove(sid)
        End SyncLock
    End Function

    ''' <summary>The file of the server's offer by its hash (filekey), taken out of those to send.</summary>
    Private Shared Function TakeServerFile(hash As String, ByRef stored As String) As Boolean
        SyncLock _lock
            Return hash IsNot Nothing AndAlso _serverFiles.TryGetValue(hash, stored) AndAlso _serverFiles.Remove(hash)
        End SyncLock
    End Function

    ''' <summary>A kept file and its description (File\Info\&lt;sid&gt;@D@&lt;name without extension&gt;.txt) are deleted.</summary>
    Private Shared Sub DeleteOfflineFile(stored As String)
        IOFile.Delete(stored)
        IOFile.Delete(Path.Combine(Path.GetDirectoryName(stored), "Info", Path.GetFileNameWithoutExtension(stored) & ".txt"))
    End Sub

    Private Shared Function IsOfflineUpload(sid As String) As Boolean
        SyncLock _lock
            Return _offlineUploads.Values.Any(Function(up) up.Info.SIID = sid)
        End SyncLock
    End Function

    ''' <summary>
    ''' A file offered to a signed-out user with serverfirst (the sender keeps files on the server) is taken by the server:
    ''' its accept (offline) picks the bytestream method; the file comes on the relay connection that brings the offer's
    ''' hash (unencrypted: the accept asks for no encryption) and is kept under the user's offline folder as File\&lt;sid&gt;@D@&lt;name&gt;.
    ''' </summary>
    Private Shared Function AcceptOfflineFile(iq As client.IQ, si As SI) As client.IQ
        Dim info As New OfflineFileInfo With {.FromKey = iq.From.Bare, .FromResource = iq.From.Resource, .SIID = si.Id, .Filename = si.File.Name,
            .OrginalHash = iq.GetAttribute("hash"), .MessageID = iq.GetAttribute("messageid"), .FileDescription = iq.GetAttribute("fdescription"), .CustomFolder = iq.GetAttribute("folder")}
        SyncLock _lock
            _offlineUploads(info.OrginalHash) = New OfflineUpload With {.Info = info, .Size = si.File.Size, .Dest = iq.GetAttribute("dest"), .ToJid = iq.To,
                .Stored = Path.Combine(GetOfflineUserDirectory(iq.To.User, gCOMPANYID), "File", si.Id & "@D@" & si.File.Name)}
        End SyncLock
        Dim accept As New SIIq(client.IqType.result) With {.Id = iq.Id, .From = iq.To, .To = iq.From}
        accept.SetAttribute("offline", "true")
        accept.SI.Id = si.Id
        Dim method As New x.Field With {.Var = "stream-method"}
        method.AddValue("http://jabber.org/protocol/bytestreams")
        Dim data As New x.Data With {.Type = x.XDataFormType.submit}
        data.AddField(method)
        accept.SI.FeatureNeg = New FeatureNeg With {.Data = data}
        Return accept
    End Function

    ''' <summary>The connection that brings a kept file's hash: once its size has come the file and its description are kept.</summary>
    Private Shared Function TakeOfflineFile(c As OMConnection, hash As String) As Boolean
        Dim up As OfflineUpload = Nothing
        SyncLock _lock
            If Not _offlineUploads.TryGetValue(hash, up) Then Return False
            _offlineUploads.Remove(hash)
        End SyncLock
        ReceiveUpload(c, up.Stored, up.Size, Sub()
                                                 If up.Dest IsNot Nothing Then KeepGroupFile(up) Else If Not SendToPluginUser(up) Then SaveOfflineFileInfo(gCOMPANYID, Path.GetFileName(Path.GetDirectoryName(Path.GetDirectoryName(up.Stored))), up.Info)
                                             End Sub)
        Return True
    End Function

    ''' <summary>A file kept for a plug-in user or an account of a partner server's user goes to the interlink plug-in
    ''' (PluginUserFile, cmd 73) with the link (rsid), the sender and the stored path, and the plug-in sends it on to the partner;
    ''' False for another user, whose file is kept as an offline file.</summary>
    Private Shared Function SendToPluginUser(up As OfflineUpload) As Boolean
        If Not IsPartnerUser(up.ToJid) Then Return False
        Dim pu = CType(LSUserCollection.GetUser(up.ToJid.Bare), MUser)
        Dim m As New client.Message With {.Type = client.MessageType.custom, .From = New Jid(up.Info.FromKey), .To = up.ToJid, .Body = up.Stored}
        m.SetAttribute("cmd", 73)
        m.SetAttribute("rsid", pu.RemoteServerID)
        If Not String.IsNullOrEmpty(up.Info.MessageID) Then m.SetAttribute("messageid", up.Info.MessageID)
        If TypeOf pu Is PluginUser Then PluginAction.SendInternalMessage(CType(pu, PluginUser).PluginID, m) Else PluginAction.SendInternalMessageForLinkedUser(UserID(up.Info.FromKey), m)
        Return True
    End Function

    ''' <summary>An upload's stream host: its bytes are stored in the file until size bytes came, then done runs and the
    ''' connection closes; a broken upload's file is deleted.</summary>
    Friend Shared Sub ReceiveUpload(c As OMConnection, stored As String, size As Long, done As Action)
        Directory.CreateDirectory(Path.GetDirectoryName(stored))
        Dim stream As New FileStream(stored, FileMode.Create), received As Long, gate As New Object
        AddHandler c.Received, Sub(s, b)
                                   SyncLock gate
                                       If stream Is Nothing Then Return
                                       stream.Write(b, 0, b.Length)
                                       received += b.Length
                                       If received < size Then Return
                                       stream.Close()
                                       stream = Nothing
                                   End SyncLock
                                   done()
                                   c.CloseConnection()
                               End Sub
        AddHandler c.Disconnected, Sub(s, e)
                                       SyncLock gate
                                           If stream Is Nothing Then Return
                                           stream.Close()
                                           stream = Nothing
                                       End SyncLock
                                       IOFile.Delete(stored)
                                   End Sub
    End Sub

    ''' <summary>A group file (to &lt;server&gt;_HHmmss@groupfile, dest "user id|status;...") is kept for each dest user, and offered to those signed in.</summary>
    Private Shared Sub KeepGroupFile(up As OfflineUpload)
        For Each d In up.Dest.Split(";"c)
            Dim toJid = CreateJID(FormatUserKey(gASKEY, UserID(d.Split("|"c)(0))))
            IOFile.Copy(up.Stored, Path.Combine(Directory.CreateDirectory(Path.Combine(GetOfflineUserDirectory(toJid.User, gCOMPANYID), "File")).FullName, Path.GetFileName(up.Stored)), True)
            Dim infoPath = SaveOfflineFileInfo(gCOMPANYID, toJid.User, up.Info)
            If IsOnline(toJid) Then SendOfflineFiles(toJid, Path.GetFileName(infoPath))
        Next
        IOFile.Delete(up.Stored)
    End Sub

    ''' <summary>
    ''' At a user's sign-in each file kept for it is offered as an offline file (which the client takes at
    ''' once) from its sender; the server's relay sends it and drops it with its description, which stays until then, so a
    ''' file not answered is offered again at the next sign-in. A group file just kept is offered alone (infoName: its description).
    ''' A partner server's user (his session here signs in with his sign-in there) gets it from the interlink plug-in
    ''' instead (SendToPluginUser), which sends it from the sender's session on the partner (once she has one, if she is
    ''' signed out): it is handed on, and its description dropped, as his session signs in.
    ''' </summary>
    Public Shared Sub SendOfflineFiles(toJid As Jid, Optional infoName As String = "*.txt")
        Try
            Dim infoDir = GetFileInfoPath(gCOMPANYID, toJid.User)
            If Not Directory.Exists(infoDir) Then Return
            For Each infoPath In Directory.GetFiles(infoDir, infoName)
                Dim info = GetOfflineFileInfo(infoPath)
                Dim stored = If(info Is Nothing, "", Path.Combine(Path.GetDirectoryName(infoDir), info.SIID & "@D@" & info.Filename))
                If Not IOFile.Exists(stored) Then IOFile.Delete(infoPath) : Continue For
                If SendToPluginUser(New OfflineUpload With {.Info = info, .Stored = stored, .ToJid = toJid}) Then IOFile.Delete(infoPath) : Continue For
                Dim siIQ = GetSiIq(New OfflineFileSIInfo With {.FromJid = CreateJID(info.FromKey, info.FromResource), .ToJid = toJid, .Filename = info.Filename,
                    .FileLength = New FileInfo(stored).Length, .OfflineEvent = True, .MessageID = info.MessageID, .CustomFolder = info.CustomFolder, .CreatedTime = info.CreatedTime, .OrginalHash = info.OrginalHash}, "")
                If Not String.IsNullOrEmpty(info.FileDescription) Then siIQ.SetAttribute("fdescription", info.FileDescription)
                SyncLock _lock
                    _serverFiles(siIQ.GetAttribute("hash")) = stored
                    _serverOffers.Add(siIQ.SI.Id)
                End SyncLock
                SendToUser(toJid, siIQ)
            Next
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("SendOfflineFiles", ex)
        End Try
    End Sub

    Private Shared Sub SendToUser(toJid As Jid, el As Element)
        Dim aServer = SASCollection.GetApplicationServer(ServerKey(toJid.Bare))
        If aServer Is Nothing Then aServer = SASCollection.GetApplicationServer(gASKEY)
        If aServer IsNot Nothing Then aServer.Send(el)
    End Sub

    Public Shared Function BuildHash(sid As String, fJid As Jid, tJid As Jid) As String
        Return BuildHash(sid, fJid.ToString(), tJid.ToString())
    End Function

    ''' <summary>A room or group-file transfer is keyed by its sid alone, a one-to-one transfer by sid, from and to.</summary>
    Public Shared Function BuildHash(sid As String, f As String, t As String) As String
        If f.Contains("conference.") OrElse t.Contains("conference.") OrElse f.Contains("groupfile.") OrElse t.Contains("groupfile.") Then Return Hash.Sha1Hash(sid)
        Return Hash.Sha1Hash(sid + f + t)
    End Function

    Public Shared Function GetOfflineUserDirectory(userID As String, companyID As Long) As String
        Return Path.Combine(gOFFLINEPATH, companyID.ToString(), userID)
    End Function

    Public Shared Function GetFileInfoPath(companyID As Long, toKey As String) As String
        Return Path.Combine(GetOfflineUserDirectory(toKey, companyID), "File", "Info")
    End Function

    ''' <summary>
    ''' Writes the description of an offline file and returns its path: under the receiver's Info folder, or
    ''' with inTemp under the server's Temp folder, from where the caller copies it to each receiver.
    ''' </summary>
    Public Shared Function SaveOfflineFileInfo(companyID As Long, toKey As String, oFileInfo As OfflineFileInfo, Optional inTemp As Boolean = False) As String
        Dim dir As String = If(inTemp, Path.Combine(gTEMPPATH, "File", "Info"), GetFileInfoPath(companyID, toKey))
        Directory.CreateDirectory(dir)
        If String.IsNullOrEmpty(oFileInfo.CreatedTime) Then oFileInfo.CreatedTime = Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
        Dim fullName As String = Path.Combine(dir, String.Format("{0}@D@{1}.txt", oFileInfo.SIID, Path.GetFileNameWithoutExtension(oFileInfo.Filename)))
        IOFile.WriteAllText(fullName, JsonConvert.SerializeObject(oFileInfo))
        Return fullName
    End Function

    Public Shared Function GetOfflineFileInfo(infoFullPath As String) As OfflineFileInfo
        Try
            If Not IOFile.Exists(infoFullPath) Then Return Nothing
            Return JsonConvert.DeserializeObject(Of OfflineFileInfo)(IOFile.ReadAllText(infoFullPath))
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("GetOfflineFileInfo", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>The description of an offline file by the stored file's name (SIID@D@name), under the user's Info folder.</summary>
    Public Shared Function GetOfflineFileInfo(companyID As Long, toKey As String, fileName As String) As OfflineFileInfo
        Return GetOfflineFileInfo(Path.Combine(GetFileInfoPath(companyID, toKey), Path.GetFileNameWithoutExtension(fileName) & ".txt"))
    End Function

    ''' <summary>Tells a user (through its application server) that the server holds files for it.</summary>
    Public Shared Sub SendRequestToFindOnlineUser(companyID As Long, toKey As String, filePath As String, isChatRoom As Boolean, hash As String, fromJid As Jid, isRetry As Boolean, messageID As String)
        Try
            Dim nMsg As New client.Message() With {.Type = client.MessageType.OpenMobile, .To = CreateJID(toKey), .From = fromJid}
            nMsg.SetAttribute("mt", 5)
            nMsg.SetAttribute("cmd", 10)
            nMsg.SetAttribute("dest", nMsg.To.ToString())
            nMsg.SetAttribute("cid", companyID)
            If Not String.IsNullOrEmpty(hash) Then nMsg.SetAttribute("hash", hash)
            If Not String.IsNullOrEmpty(messageID) Then nMsg.SetAttribute("messageid", messageID)
            SendToUser(nMsg.To, nMsg)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("SendRequestToFindOnlineUser", ex)
        End Try
    End Sub

    ''' <summary>The file offer for a file the server holds; offline is set to "true" for an offline offer.</summary>
    Public Shared Function GetSiIq(info As OfflineFileSIInfo, ByRef offline As String) As SIIq
        Dim si As New SIIq(client.IqType.set) With {.From = info.FromJid, .To = info.ToJid}
        If Not String.IsNullOrEmpty(info.FromDisplayName) Then si.SetAttribute("fdname", info.FromDisplayName)
        si.SI.File = New Global.BELREDOR.Packet.protocol.advanced.File(info.Filename, info.FileLength) With {.Range = New Range()}
        Dim field As New x.Field(x.FieldType.list_single) With {.Var = "stream-method"}
        field.AddOption().SetValue("http://jabber.org/protocol/bytestreams")
        Dim data As New x.Data(x.XDataFormType.form)
        data.AddField(field)
        si.SI.FeatureNeg = New FeatureNeg With {.Data = data}
        si.SI.Profile = "http://jabber.org/protocol/si/profile/file-transfer"
        si.SI.Id = Guid.NewGuid().ToString()
        si.SetAttribute("hash", BuildHash(si.SI.Id, info.FromJid, info.ToJid))
        If info.OfflineEvent Then offline = "true"
        If Not String.IsNullOrEmpty(offline) Then si.SetAttribute("offline", offline)
        If Not String.IsNullOrEmpty(info.CustomFolder) Then si.SetAttribute("folder", info.CustomFolder)
        If info.SilentMode Then si.SetAttribute("silent", True)
        If Not String.IsNullOrEmpty(info.MessageID) Then si.SetAttribute("messageid", info.MessageID)
        If Not String.IsNullOrEmpty(info.ReplyMessageID) Then si.SetAttribute("replymessageid", info.ReplyMessageID)
        If info.ClientUpdate Then si.SetAttribute("cu", True)
        If Not String.IsNullOrEmpty(info.CreatedTime) Then si.SetAttribute("dt", info.CreatedTime)
        If Not String.IsNullOrEmpty(info.SessionID) Then si.SetAttribute("sid", info.SessionID)
        If info.IsRetryFile Then si.SetAttribute("retryfile", "1")
        If info.IsLogFile OrElse info.IsDownloadFile Then si.SetAttribute("downloadfile", "1")
        If info.IsDownloadEventsAsFile Then si.SetAttribute("eventsasfile", "1")
        If info.IsDownloadNotesAsFile Then si.SetAttribute("notesasfile", "1")
        If info.IsDriveFile Then
            si.SetAttribute("drivefile", "1")
            si.SetAttribute("drivevkey", info.DriveVersionKey)
            If info.IsDriveTrashFile Then si.SetAttribute("trash", "1")
            If info.IsDriveVersionFile Then si.SetAttribute("version", "1")
        End If
        If Not String.IsNullOrEmpty(info.ChatroomKey) Then si.SetAttribute("chatroomkey", info.ChatroomKey)
        If Not String.IsNullOrEmpty(info.PluginID) Then
            si.SetAttribute("pluginid", info.PluginID)
            si.SetAttribute("mail", info.Mail)
        End If
        If Not String.IsNullOrEmpty(info.OrginalHash) Then
            si.SetAttribute("orghash", info.OrginalHash)
        ElseIf Not String.IsNullOrEmpty(info.SIID) Then
            si.SetAttribute("orghash", BuildHash(info.SIID, info.FromJid, info.ToJid))
        End If
        Return si
    End Function

    ''' <summary>Offers a file the server holds to a user; the file goes out on the connection that brings its hash.</summary>
    Public Shared Sub SendSiIq(u As BELREDOR.OMUser.User, info As OfflineFileSIInfo, Optional ByRef siIQ As SIIq = Nothing)
        Dim offline As String = String.Empty
        siIQ = GetSiIq(info, offline)
        SyncLock _lock
            _serverFiles(siIQ.GetAttribute("hash")) = info.FullPath
            _serverOffers.Add(siIQ.SI.Id)
        End SyncLock
        If u IsNot Nothing Then u.Send(siIQ) Else SendToUser(info.ToJid, siIQ)
    End Sub

    ''' <summary>
    ''' The offer of a file sent through the Web API. The further flags of this form (download, log, plug-in and
    ''' drive options) come all unset from its callers; the last one is the message the file replies to.
    ''' </summary>
    Public Shared Sub SendSiIq(u As BELREDOR.OMUser.User, fJid As Jid, tJid As Jid, fullPath As String, fileName As String, flength As Long, companyID As Long, sessionID As String, isChatRoom As Boolean, dt As String, orgHash As String, ByRef siIQ As SIIq, ParamArray options() As Object)
        SendSiIq(u, New OfflineFileSIInfo With {.FromJid = fJid, .ToJid = tJid, .FullPath = fullPath, .Filename = fileName, .FileLength = flength, .CompanyID = CInt(companyID),
                 .SessionID = sessionID, .ChatRoom = isChatRoom, .CreatedTime = dt, .OrginalHash = orgHash, .ChatroomKey = CStr(options(0)), .ReplyMessageID = CStr(options(options.Length - 1))}, siIQ)
    End Sub

    ''' <summary>
    ''' Finds a file of a room or user log in the company's file log of that month (stored as hash_name by the
    ''' Web API) and gives its path.
    ''' </summary>
    Public Shared Function CheckDownloadFileExists(companyID As Long, key As String, monthDate As Date, hash As String, fileName As String, subFolder As String, ByRef userFileFullPath As String) As Boolean
        Dim dir As String = Path.Combine(CompanyLogCollection.GetCompanyFileLog(companyID), companyID.ToString(), gIStoreLog.GetDirName(monthDate), key, subFolder)
        userFileFullPath = Path.Combine(dir, String.Format("{0}_{1}", hash, fileName))
        Return IOFile.Exists(userFileFullPath)
    End Function
End Class
