' Runs one file transfer over the XMPP connection, either sending a local file or receiving an
' offered one, through a stream-initiation offer followed by a bytestream relayed through the
' server's stream host. Sending goes SendSiIq, SiIqResult, SendStreamHosts, SendStreamHostsResult,
' ConnectToServer and ActivateBytestream, then loops as each Sent event from the file router calls
' SentFile, which reads and sends the next 1024-byte chunk. Receiving goes Init, Acceptfile, OnIq,
' HandleStreamHost, NextSocksConnection and m_s5Sock_OnConnect, then m_s5Sock_OnReceive appends
' each block to the target file until the expected length is reached. Both full Init overloads
' register the instance in Util.FileForms under a hash, so a later transfer with the same key can
' close it, and CloseFile removes that entry and raises FileCompleted. A connection timer,
' replaced on each StartTimer call, guards each waiting step and closes the transfer when it
' elapses.
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Plugin
Imports System.Text.RegularExpressions
Imports BELREDOR.Packet

<System.Runtime.InteropServices.ComVisible(True), Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class FileTransfer
    Inherits Object

    ''' <summary>
    ''' Connection whose OnIq event the receiving Init subscribes to and CloseFile unsubscribes
    ''' from; every IQ the transfer produces is sent through it.
    ''' </summary>
    Public XMPPCON As XMPPClient
    Public Ffile As advanced.File
    Public LUser As User
    Public RUser As RemoteUser
    ''' <summary>
    ''' When sending, _from is the local JID and _to is the recipient, possibly with /om appended;
    ''' when receiving, both come from the offer IQ. BuildHash reads both, so they must be set
    ''' before any hash is built.
    ''' </summary>
    Private _from As Jid
    Private _to As Jid
    ''' <summary>
    ''' Whole-number percentage recomputed for each chunk; RaiseFileProgress reads it when its
    ''' queued work item runs.
    ''' </summary>
    Public PProgress As Integer

    ''' <summary>
    ''' When receiving, this is the directory part of the path chosen by SaveOfflineFileInfo;
    ''' GetPath returns it and m_s5Sock_OnConnect creates it. When sending, FileName holds the full
    ''' local path instead.
    ''' </summary>
    Public FilePath As String = Nothing
    Public FileName As String = Nothing
    Public EncFileName As String = String.Empty
    Public SilentMode As Boolean
    ''' <summary>
    ''' Set by the cancel methods and by a Forbidden or NotAcceptable reply to the offer; the
    ''' disconnect handlers check it so that a cancelled transfer is not also marked Failed.
    ''' </summary>
    Public Cancelled As Boolean = False
    ''' <summary>
    ''' Send or Receive, fixed by the Init overload used; the disconnect handlers and
    ''' NextSocksConnection branch on it.
    ''' </summary>
    Public FType As FileType
    ''' <summary>
    ''' Set only by TimerElapsed; once it is True, SendStreamHostsResult no longer connects.
    ''' </summary>
    Public TimeOut As Boolean = False
    ''' <summary>
    ''' Set when a connection drops before _fileLength bytes were moved and the transfer was not
    ''' cancelled, or when no stream host is left to try.
    ''' </summary>
    Public Failed As Boolean = False
    Public NoDevicesFound As Boolean = False
    Public RetryCnt As Short
    ''' <summary>
    ''' Filled from the rsdest attribute of a received offer; empty when that attribute is absent.
    ''' </summary>
    Public RemoteServerUsers As String
    Public IsDownloadCalendarFile As Boolean
    ''' <summary>
    ''' Drive file
    ''' </summary>
    Public IsDriveFile As Boolean
    ''' <summary>
    ''' This and the Drive fields below are read from a received offer only when it carries
    ''' drivefile; IsDriveFile is also set by the sending Init.
    ''' </summary>
    Public IsDriveVersionFile As Boolean
    Public IsDriveTrashFile As Boolean
    Public DriveFromKey As String
    Public DriveCreatedBy As Long
    Public DriveCreatedByName As String
    Public DriveVersionKey As String

    Public Event FileStatus(ByVal Status As String)
    ''' <summary>
    ''' Raised from a thread-pool thread, so handlers that touch UI must marshal themselves; it
    ''' fires only when the whole percentage changes.
    ''' </summary>
    Public Event FileProgress(ByVal Progress As Short)
    Public Event FileSize(ByVal Size As Long)
    ''' <summary>
    ''' Raised by CloseFile only while this instance is still registered in Util.FileForms, so
    ''' repeated CloseFile calls raise it once.
    ''' </summary>
    Public Event FileCompleted(ByVal fTransfer As FileTransfer)

    ' Offline
    Public Property IsUserOffline As Boolean

    Private _isCompleted As Boolean
    Private _createdTime As String
    ''' <summary>
    ''' Sent as the hash attribute and used as the Util.FileForms key when sending; when receiving
    ''' it comes from the offer's hash attribute, or else is built from the sid and both JIDs.
    ''' </summary>
    Private _hash As String
    ''' <summary>
    ''' Registry key on the receiving side, hashed from a fresh GUID so that it differs from _hash;
    ''' group transfers report it back as newhash.
    ''' </summary>
    Private _newHash As String
    ''' <summary>
    ''' Hash of the stored file: the offer's orghash when present, otherwise _hash. Wherever it
    ''' differs from _hash it is sent as orghash.
    ''' </summary>
    Private _saveHash As String
    Private _startDateTime As DateTime
    ''' <summary>
    ''' Socket wrapper for the current bytestream. SetFileRouter disposes the old one before it
    ''' creates a new SSL or plain router, so each caller attaches its handlers after calling
    ''' SetFileRouter.
    ''' </summary>
    Private _iFileRouter As IFileRouter
    Private _descriptionChanged As Boolean = False
    ''' <summary>
    ''' Include File entire length
    ''' </summary>
    ''' <remarks></remarks>
    Public _fileLength As Long
    ''' <summary>
    ''' Human-readable form of _fileLength, returned by GetFileSize.
    ''' </summary>
    Private _fileFullSize As String
    ''' <summary>
    ''' Running count of bytes sent or written; it is compared with _fileLength to decide completion
    ''' and failure.
    ''' </summary>
    Private _bytesTransmitted As Long = 0
    ''' <summary>
    ''' Source stream when sending and target stream when receiving; SentFile passes it back into
    ''' SendFile, so each chunk continues from the current position.
    ''' </summary>
    Private _fileStream As IO.FileStream
    Private _lastProgressUpdate As DateTime
    Private _sId As String
    Private _newSId As String
    Private _si As SI
    ''' <summary>
    ''' The original offer IQ on the receiving side; its Id and From address the acceptance, and its
    ''' From addresses the rejection.
    ''' </summary>
    Private _siIq As protocol.client.IQ
    ''' <summary>
    ''' Latest bytestream IQ matching this sid. If it arrives before acceptance, Acceptfile replays
    ''' it; its Id is reused in the StreamHostUsed reply.
    ''' </summary>
    Private _streamHostIq As protocol.client.IQ
    Private _streamHost As StreamHost
    ''' <summary>
    ''' Stream hosts still to try on the receiving side; a disconnect before connecting dequeues the
    ''' next one.
    ''' </summary>
    Private _streamHostQueue As New Queue(Of StreamHost)
    ''' <summary>
    ''' True once the receiving socket has connected and the target file is open;
    ''' m_s5Sock_OnDisconnect uses it to tell a failed host from a broken transfer.
    ''' </summary>
    Private _isConnected As Boolean
    Private _multiFile As Boolean
    ''' <summary>
    ''' Folder name in Downloads folder
    ''' </summary>
    ''' <remarks></remarks>
    Private _customFolder As String
    Private _isOffline As Boolean
    Private _messageID As String
    ''' <summary>
    ''' Gates OnIq: until the offer is accepted, bytestream IQs are only stored.
    ''' </summary>
    Private _isAccept As Boolean
    Private _updateClient As Boolean
    Private _isDownloadLogs As Boolean
    Private _isDownloadProfile As Boolean
    Private _isDownloadRoomProfile As Boolean
    Private _isUploadProfile As Boolean
    Private _isServerUploadProfile As Boolean
    Private _isCalendarFile As Boolean
    ''' <summary>
    ''' One-shot timer. EndTimer and ResetTimer act only on the timer currently referenced here.
    ''' </summary>
    Private _connectionTimer As Timers.Timer
    Private _isWrittenLog As Boolean
    ''' <summary>
    ''' Last percentage reported. Progress events fire only when PProgress differs from it, and it
    ''' returns to 0 while no bytes have moved yet.
    ''' </summary>
    Private _prevProgress As Long
    Private _isChatRoom As Boolean
    ''' <summary>
    ''' Fresh 16-character ID generated for each offer in SendSiIq; on the receiving side it goes
    ''' into the connection string only for encrypted files.
    ''' </summary>
    Private _encKey As String
    Private _isEncFile As Boolean
    ''' <summary>
    ''' Sent as indx in chat-room offers; the sending Init defaults it to 1.
    ''' </summary>
    Private _fileIndex As Short
    Private _isGroupFile As Boolean
    Private _isGroupChat As Boolean
    Private _orgFileName As String
    Private _minFileName As String
    Private _isDownloadFile As Boolean
    Private _isRetryFile As Boolean
    Private _chatroomKey As String
    Private _pluginID As String
    Private _mailType As String
    Private _destUsers As String
    Private _destUsersWithStatus As String
    Private _sessionID As String
    Private _isSecureFile As Boolean
    Private _isServerDownFile As Boolean
    Private _isSyncLog As Boolean
    Private _isScreenshot As Boolean
    Private _isForwardMessage As Boolean
    Private _fileID As String
    Private _parentHash As String
    Private _fileDescription As String
    Private _isThirdUser As Boolean '3번째 사람들 Thrid User PC To Mobile
    Private _arg1 As String 'ARG1 DeviceType iOS(Mobile OS) or Web
    Private _driveVersionKey As String
    Friend WithEvents sfdMoveFile As SaveFileDialog
    Private ReadOnly _lock As Object = New Object()
    ''' <summary>
    ''' Chunk size for SendFile; it must match the 1024-byte buffer declared there, because Read is
    ''' asked for this many bytes into that array.
    ''' </summary>
    Friend Const FILE_BUFFER_SIZE As Integer = 1024

    ''' <summary>
    ''' Attribute name that marks chat-room transfers on the offer, bytestream, reply and error IQs.
    ''' </summary>
    Public Const CHAT_ROOM As String = "chatroom"

    Public ReadOnly Property Hash As String
        Get
            Return _hash
        End Get
    End Property

    Public ReadOnly Property FromJid As Jid
        Get
            Return _from
        End Get
    End Property

    Public ReadOnly Property ToJid As Jid
        Get
            Return _to
        End Get
    End Property

    ''' <summary>
    ''' Falls back to _hash when there is no separate stored-file hash; the type is Object because
    ''' IIf returns Object.
    ''' </summary>
    Public ReadOnly Property SaveHash As Object
        Get
            Return IIf(Not String.IsNullOrEmpty(_saveHash), _saveHash, _hash)
        End Get
    End Property

    Public ReadOnly Property MessageID As Object
        Get
            Return _messageID
        End Get
    End Property

    Public ReadOnly Property IsForwardMessage As Object
        Get
            Return _isForwardMessage
        End Get
    End Property

    ''' <summary>
    ''' Display name without directories: _minFileName once TrimFileName has set it, and before that
    ''' the file-name part of FileName.
    ''' </summary>
    Public ReadOnly Property MinFileName As String
        Get
            Return IIf(String.IsNullOrEmpty(_minFileName), IO.Path.GetFileName(FileName), _minFileName)
        End Get
    End Property

    Public Property OfflineFile As Boolean
        Get
            Return _isOffline
        End Get
        Set(value As Boolean)
            _isOffline = value
        End Set
    End Property

    Public ReadOnly Property SID As String
        Get
            Return _sId
        End Get
    End Property

    Public ReadOnly Property CreatedTime As String
        Get
            Return _createdTime
        End Get
    End Property

    Public ReadOnly Property IsDownloadFile As Boolean
        Get
            Return _isDownloadFile
        End Get
    End Property

    Public ReadOnly Property IsDownloadRoomProfile As Boolean
        Get
            Return _isDownloadRoomProfile
        End Get
    End Property

    Public ReadOnly Property IsRetryFile As Boolean
        Get
            Return _isRetryFile
        End Get
    End Property

    Public ReadOnly Property IsGroupFile As Boolean
        Get
            Return _isGroupFile
        End Get
    End Property

    Public ReadOnly Property IsGroupChat As Boolean
        Get
            Return _isGroupChat
        End Get
    End Property

    Public ReadOnly Property IsChatRoom As Boolean
        Get
            Return _isChatRoom
        End Get
    End Property

    Public ReadOnly Property ChatRoomKey As String
        Get
            Return _chatroomKey
        End Get
    End Property

    Public ReadOnly Property FileDescription As String
        Get
            Return _fileDescription
        End Get
    End Property

    Public ReadOnly Property IsServerDownFile As Boolean
        Get
            Return _isServerDownFile
        End Get
    End Property

    Public ReadOnly Property IsDownloadLogs As Boolean
        Get
            Return _isDownloadLogs
        End Get
    End Property

    Public ReadOnly Property SessionID As String
        Get
            Return _sessionID
        End Get
    End Property

    Public ReadOnly Property OrgFileName As String
        Get
            Return _orgFileName
        End Get
    End Property

    Public ReadOnly Property FileID As String
        Get
            Return _fileID
        End Get
    End Property

    Public ReadOnly Property PluginID As String
        Get
            Return _pluginID
        End Get
    End Property

    Public ReadOnly Property CustomFolder As String
        Get
            Return _customFolder
        End Get
    End Property

    Public ReadOnly Property MailType As String
        Get
            Return _mailType
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the last path segment, so a value such as dir\sub\a.txt contributes just a.txt;
    ''' null or empty values pass through unchanged.
    ''' </summary>
    Private Shared Function ToFileNamePart(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return IO.Path.GetFileName(value)
    End Function

    ''' <summary>
    ''' Chooses the folder and file name for an incoming file and returns them combined; Init splits
    ''' the result into FilePath and FileName. When the online check fails, it also records an
    ''' OfflineFileInfo entry with the host, except for profile downloads.
    ''' </summary>
    Private Function SaveOfflineFileInfo(iq As IQ) As String
        Dim si As SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
        Dim file As advanced.File = si.File
        Dim fileHash As String = Func.BuildHash(si.Id, iq.From, iq.To)
        ' Holds the local user's server ID; it names the per-user folder and is the ID passed to
        ' the online check.
        Dim fromUID As String = CStr(LUser.ServerUserID)
        Dim toUID As String = iq.To.ToString()
        Dim fromResource = String.Empty
        Dim saveName As String
        Dim isSilent As Boolean
        Dim folderName As String = String.Empty
        Dim msgID As String = String.Empty
        Dim fdName As String = String.Empty
        Dim chatRoom As Boolean = Func.CBit(iq.HasAttribute(CHAT_ROOM))
        Dim chatroomID As String = iq.GetAttribute("cid")
        Dim fPath As String
        Dim orghash As String = String.Empty
        Dim retryFile As Boolean
        Dim nodevice As Boolean = iq.HasAttribute("nodevice")
        Dim synclog As Boolean
        Dim pfile As Boolean
        Dim uploadprofile As Boolean
        Dim fdescription As String = String.Empty
        Dim serverFirst As Boolean = iq.HasAttribute("serverfirst")
        Dim isOffline As Boolean = iq.HasAttribute("offline")
        Dim downloadfile As Boolean = iq.HasAttribute("downloadfile")
        Dim downloadprofile As Boolean = iq.HasAttribute("downloadprofile")
        Dim isCalF As Boolean = iq.HasAttribute("downloadcalendarfile")
        Dim roomKey As String = iq.GetAttribute("chatroomkey")

        Dim sidValue As String = String.Empty
        Dim sidE As String = String.Empty
        Dim ridE As String = String.Empty
        Dim replyMsgID As String = String.Empty

        If iq.From IsNot Nothing Then fromResource = iq.From.Resource

        If iq.HasAttribute("sid") Then sidValue = iq.GetAttribute("sid")
        If iq.HasAttribute("esid") Then sidE = iq.GetAttribute("esid")
        If iq.HasAttribute("rid") Then ridE = iq.GetAttribute("rid")
        If iq.HasAttribute("folder") Then folderName = iq.GetAttribute("folder")
        If iq.HasAttribute("silent") Then isSilent = CBool(iq.GetAttribute("silent"))
        If iq.HasAttribute("fdname") Then fdName = iq.GetAttribute("fdname")
        If iq.HasAttribute("messageid") Then msgID = iq.GetAttribute("messageid")
        ' orghash takes precedence over hash. The result becomes the prefix of the saved name for
        ' online users when no message ID is given.
        If iq.HasAttribute("orghash") Then
            orghash = iq.GetAttribute("orghash")
        ElseIf iq.HasAttribute("hash") Then
            orghash = iq.GetAttribute("hash")
        End If
        If iq.HasAttribute("retryfile") Then retryFile = True
        If iq.HasAttribute("synclog") Then synclog = True
        If iq.HasAttribute("uploadprofile") Then uploadprofile = True
        If iq.HasAttribute("fdescription") Then fdescription = iq.GetAttribute("fdescription")
        If LUser IsNot Nothing AndAlso LUser.GetType().Equals(GetType(ServerUser)) Then
            fPath = IO.Path.Combine(PLUGIN_SERVICE_HOST.GetOfflinePath(), "Temp", fromUID, "File")
            saveName = $"{ToFileNamePart(si.Id)}{"@D@"}{ToFileNamePart(file.Name)}"
        Else
            ' For other accounts, the online check chooses between an online or Temp save folder
            ' and a per-CID offline folder.
            If PLUGIN_SERVICE_HOST.IsUserOnline(fromUID) Then
                ' Calendar downloads go to Temp even when the CID keeps saved files.
                If PLUGIN_SERVICE_HOST.IsSaveFile(LUser.CID) AndAlso Not isCalF Then
                    fPath = IO.Path.Combine(PLUGIN_SERVICE_HOST.GetOnlinePath(LUser.CID, fromUID))
                Else
                    'Online user
                    fPath = IO.Path.Combine(PLUGIN_SERVICE_HOST.GetOfflinePath(), "Temp", fromUID, "File")
                End If
                If Not IO.Directory.Exists(fPath) Then IO.Directory.CreateDirectory(fPath)
                ' Online names take the form messageID_name, or orghash_name when there is no
                ' message ID; for example, message m1 and report.pdf give m1_report.pdf.
                saveName = $"{ToFileNamePart(CStr(IIf(Not String.IsNullOrEmpty(msgID), msgID, orghash)))}{"_"}{ToFileNamePart(file.Name)}"
            Else
                'Offline file
                fPath = IO.Path.Combine(PLUGIN_SERVICE_HOST.GetOfflinePath(), LUser.CID, fromUID, "File")
                If Not IO.Directory.Exists(fPath) Then IO.Directory.CreateDirectory(fPath)
                ' Profile downloads are saved but not recorded as pending offline files.
                If Not downloadprofile Then
                    ' The record keeps the offer's sender key, display name, silent flag, folder,
                    ' message ID, sid, chat-room flag, name, original hash, retry flag,
                    ' description and reply ID. FromKey keeps only the bare JID built from the
                    ' remote user's local server ID.
                    PLUGIN_SERVICE_HOST.SaveOfflineFileInfo(LUser.CID, fromUID,
                                                  New OfflineFileInfo() With
                                                  {.FromKey = CreateJID(RUser.LocalServerUserID, FromJid.Server,
                                                                        FromJid.Resource).Bare,
                                                   .FromResource = fromResource,
                                                   .FromDisplayname = fdName,
                                                   .IsSilentMode = isSilent,
                                                   .CustomFolder = folderName,
                                                   .MessageID = msgID,
                                                   .SIID = si.Id,
                                                   .IsChatRoom = chatRoom,
                                                   .EncKey = "",
                                                   .Filename = file.Name,
                                                   .OrginalHash = orghash,
                                                   .IsRetryFile = retryFile,
                                                   .FileDescription = fdescription,
                                                   .ReplyMessageID = ridE
                                                   })
                End If
                saveName = $"{ToFileNamePart(si.Id)}{"@D@"}{ToFileNamePart(file.Name)}"
            End If
        End If

        Return IO.Path.Combine(fPath, saveName)
    End Function

    ''' <summary>
    ''' Sets up the receiving side from an SI offer IQ. It copies offer attributes into fields,
    ''' computes the save path, registers under _newHash, subscribes to OnIq and accepts at once. An
    ''' exception is logged and leaves the instance partly set up.
    ''' </summary>
    Public Sub Init(ByVal U As User, ByVal R As RemoteUser, ByVal iq As IQ)
        Try
            XMPPCON = U.ExClient
            LUser = U
            RUser = R
            Dim serverFirst As Boolean = iq.HasAttribute("serverfirst")
            ' Kept for Acceptfile and RejectFile, which reply to its Id and From.
            _siIq = iq
            FType = FileType.Receive

            If iq.HasAttribute("dt") Then
                _createdTime = iq.GetAttribute("dt")
            End If

            ' An offer without an si element leaves _si as Nothing, the next line throws, and the
            ' outer Catch logs it.
            _si = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            _sId = _si.Id
            _from = iq.From
            If _from IsNot Nothing Then
                ' A sender address containing conference. marks both group file and group chat;
                ' one containing @groupfile. marks a group file only.
                _isGroupFile = _from.ToString().Contains("conference.")
                _isGroupChat = _isGroupFile

                If Not _isGroupFile Then
                    _isGroupFile = _from.ToString().Contains("@groupfile.")
                End If
            End If

            _to = iq.To

            If iq.HasAttribute("hash") Then
                _hash = iq.GetAttribute("hash")
            Else
                _hash = BuildHash()
            End If

            ' A fresh GUID gives this receiver its own registry key, distinct from _hash.
            _newSId = System.Guid.NewGuid().ToString
            _newHash = BuildHash(_newSId)
            _saveHash = _hash

            If iq.HasAttribute("orghash") Then
                _saveHash = iq.GetAttribute("orghash")
            End If

            ' Any earlier instance under the same key is closed first, so Add does not meet a
            ' duplicate; registration errors are ignored.
            Try
                If Util.FileForms.ContainsKey(_newHash) Then
                    Dim fTransfer As FileTransfer = Util.FileForms.Item(_newHash)
                    fTransfer.CloseFile(True)
                End If
                Util.FileForms.Add(_newHash, Me)
            Catch ex As Exception

            End Try

            If iq.HasAttribute(CHAT_ROOM) Then
                _isChatRoom = True
            End If

            Ffile = _si.File

            If iq.HasAttribute("folder") Then
                _customFolder = iq.GetAttribute("folder")
            End If

            If iq.HasAttribute("sid") Then
                _sessionID = iq.GetAttribute("sid")
            End If

            If iq.HasAttribute("silent") Then
                SilentMode = Func.CStrToBoolean(iq.GetAttribute("silent"))
            End If

            If iq.HasAttribute("offline") Then
                _isOffline = Func.CStrToBoolean(iq.GetAttribute("offline"))
            End If

            If iq.HasAttribute("userofflinefile") Then
                IsUserOffline = Func.CStrToBoolean(iq.GetAttribute("userofflinefile"))
            End If

            If iq.HasAttribute("downloadcalendarfile") Then
                IsDownloadCalendarFile = Func.CBitToBoolean(iq.GetAttribute("downloadcalendarfile"))
            End If

            If iq.HasAttribute("drivefile") Then
                IsDriveFile = Func.CBitToBoolean(iq.GetAttribute("drivefile"))
                If iq.HasAttribute("drivefkey") Then
                    DriveFromKey = iq.GetAttribute("drivefkey")
                End If
                If iq.HasAttribute("drivecby") Then
                    ' A non-numeric drivecby leaves DriveCreatedBy at 0.
                    Long.TryParse(iq.GetAttribute("drivecby"), DriveCreatedBy)
                End If

                If iq.HasAttribute("drivecbyname") Then
                    DriveCreatedByName = iq.GetAttribute("drivecbyname")
                End If

                If iq.HasAttribute("drivevkey") Then
                    DriveVersionKey = iq.GetAttribute("drivevkey")
                End If

                If iq.HasAttribute("version") Then
                    IsDriveVersionFile = Func.CBitToBoolean(iq.GetAttribute("version"))
                End If

                If iq.HasAttribute("trash") Then
                    IsDriveTrashFile = Func.CBitToBoolean(iq.GetAttribute("trash"))
                End If
            End If

            If iq.HasAttribute("messageid") Then
                _messageID = iq.GetAttribute("messageid")
            End If

            If iq.HasAttribute("fileid") Then
                _fileID = iq.GetAttribute("fileid")
            End If

            If iq.HasAttribute("downloadfile") Then
                _isDownloadFile = True

                If iq.HasAttribute("pluginid") Then
                    _pluginID = iq.GetAttribute("pluginid")
                End If
            End If

            If iq.HasAttribute("chatroomkey") Then
                _chatroomKey = iq.GetAttribute("chatroomkey")
            End If

            If iq.HasAttribute("fdescription") Then
                _fileDescription = iq.GetAttribute("fdescription")
            End If

            RemoteServerUsers = String.Empty
            If iq.HasAttribute("rsdest") Then
                RemoteServerUsers = iq.GetAttribute("rsdest")
            End If

            ' A retry closes any transfer still registered under _saveHash before this one goes
            ' on.
            If iq.HasAttribute("retryfile") Then
                _isRetryFile = True
                RemovePrevFile()
            End If

            If iq.HasAttribute("mail") Then
                _mailType = iq.GetAttribute("mail")
            End If

            _isForwardMessage = iq.HasAttribute("rid")
            _isSecureFile = iq.HasAttribute("otr")
            ' Needs LUser, RUser and _from, which are set above; it reads its own attributes
            ' straight from the IQ.
            Dim fullPath As String = SaveOfflineFileInfo(iq)

            FilePath = IO.Path.GetDirectoryName(fullPath)
            FileName = IO.Path.GetFileName(fullPath)
            ' _orgFileName is the computed save name, not the offered name; NextSocksConnection
            ' sends it in the connection string.
            _orgFileName = FileName
            _isDownloadLogs = iq.HasAttribute("downloadlog")
            _isDownloadProfile = iq.HasAttribute("downloadprofile")
            _isDownloadRoomProfile = iq.HasAttribute("downloadroomprofile")

            ' For encrypted files the expected byte count comes from encfilesize, otherwise from
            ' the offered size; Val yields 0 for a non-numeric value.
            If Ffile IsNot Nothing Then
                If _isEncFile Then
                    If iq.HasAttribute("encfilesize") Then
                        _fileLength = Val(iq.GetAttribute("encfilesize"))
                    End If
                Else
                    _fileLength = Ffile.Size
                End If

                _fileFullSize = ModCommon.HRSize(_fileLength)
            End If

            ' Subscribed before accepting, so a bytestream IQ that arrives right after the
            ' acceptance is still seen; CloseFile removes the handler.
            AddHandler XMPPCON.OnIq, AddressOf OnIq
            Acceptfile()

        Catch ex As Exception
            DebugLog.Write("Init-IQ", ex)
        End Try
    End Sub

    Public Sub Init(ByVal msg As protocol.client.Message)

    End Sub

    ''' <summary>
    ''' Sets up the sending side for the local file fName addressed to toU and registers the
    ''' instance under _hash. Unless isSendSIIQ is False, it sends the offer immediately.
    ''' </summary>
    Public Sub Init(ByVal U As User, ByVal R As RemoteUser, ByVal toU As Jid, ByVal fName As String,
                    Optional ByVal customFolder As String = "",
                    Optional ByVal isSilentMode As Boolean = False, Optional ByVal messageID As String = "",
                    Optional ByVal isChatRoom As Boolean = False,
                    Optional ByVal destUsers As String = "",
                    Optional ByVal destUsersWithStatus As String = "",
                    Optional ByVal fileIndex As Short = 1,
                    Optional ByVal hashKey As String = "",
                    Optional ByVal isSendSIIQ As Boolean = True,
                    Optional ByVal fsid As String = "",
                    Optional ByVal isDownloadFile As Boolean = False,
                    Optional ByVal chatroomKey As String = "",
                    Optional ByVal pluginID As String = "",
                    Optional ByVal mailType As String = "",
                    Optional ByVal sessionID As String = "",
                    Optional ByVal isRetryFile As Boolean = False,
                    Optional ByVal isSecureFile As Boolean = False,
                    Optional ByVal isServerDownfile As Boolean = False,
                    Optional ByVal isSyncLog As Boolean = False,
                    Optional ByVal isScreenshot As Boolean = False,
                    Optional ByVal isLogAlreadyWritten As Boolean = False,
                    Optional ByVal saveFile As Boolean = False,
                    Optional ByVal isForwardMessage As Boolean = False,
                    Optional ByVal createdDate As DateTime = #1/1/1900#,
                    Optional ByVal fileID As String = "",
                    Optional ByVal parentHash As String = "",
            Optional fileDescription As String = "",
            Optional isUploadProfile As Boolean = False,
            Optional isThirdUser As Boolean = False,
            Optional isOfflineFile As Boolean = False,
            Optional isServerUploadProfile As Boolean = False,
            Optional ByVal isCalendarFile As Boolean = False,
            Optional ByVal isDriveF As Boolean = False,
            Optional ByVal arg1 As String = "",
            Optional driveVersionKey As String = ""
    )
        Try
            XMPPCON = U.ExClient
            LUser = U
            RUser = R

            FType = FileType.Send

            ' A caller-supplied fsid reuses an existing stream ID; otherwise a GUID is used. The
            ' hash below depends on this value.
            If String.IsNullOrEmpty(fsid) Then
                _sId = System.Guid.NewGuid.ToString
            Else
                _sId = fsid
            End If

            _to = toU

            _isGroupFile = toU.ToString().Contains("conference.")
            _isGroupChat = _isGroupFile

            If Not _isGroupFile Then
                _isGroupFile = toU.ToString().Contains("@groupfile.")
            End If

            ' Direct, non-silent sends to a bare JID get the om resource, so alice@host becomes
            ' alice@host/om; group targets and silent sends keep the address as given.
            If Not _isGroupFile Then
                If Not isSilentMode Then
                    If Not _to.HasResource Then
                        _to = New BELREDOR.Packet.Jid(String.Format("{0}/om", toU.Bare))
                    End If
                End If
            End If

            _from = XMPPCON.MyJid
            _isChatRoom = isChatRoom
            _fileIndex = fileIndex

            ' A caller-supplied hashKey replaces the computed hash. This must come after _from and
            ' _to are set, because BuildHash reads them.
            If String.IsNullOrEmpty(hashKey) Then
                _hash = BuildHash()
            Else
                _hash = hashKey
            End If

            If (isDownloadFile OrElse isRetryFile OrElse isServerDownfile) AndAlso Not String.IsNullOrEmpty(hashKey) Then
                _saveHash = hashKey
                If isServerDownfile Then
                    _hash = hashKey
                End If
            Else
                _saveHash = _hash
            End If

            _pluginID = pluginID
            _mailType = mailType

            ' Any transfer already registered under this hash is closed together with its socket
            ' and removed before this instance takes the key.
            If Util.FileForms.ContainsKey(_hash) Then
                Dim fTransfer As FileTransfer = Util.FileForms.Item(_hash)
                fTransfer.CloseFile(True)
                Util.FileForms.Remove(_hash)
            End If

            _isDownloadFile = isDownloadFile
            ' A download first closes the transfer registered under _saveHash.
            If _isDownloadFile Then RemovePrevFile()
            Util.FileForms.Add(_hash, Me)
            _customFolder = customFolder
            _messageID = messageID
            _destUsers = destUsers
            _destUsersWithStatus = destUsersWithStatus
            _isRetryFile = isRetryFile
            _chatroomKey = chatroomKey
            _sessionID = sessionID
            _isSecureFile = isSecureFile
            _isServerDownFile = isServerDownfile
            SilentMode = isSilentMode
            _isSyncLog = isSyncLog
            _isScreenshot = isScreenshot
            _isWrittenLog = isLogAlreadyWritten
            _isForwardMessage = isForwardMessage

            ' The default createdDate of 1/1/1900 means none was given, so no dt attribute is
            ' sent.
            If createdDate.Year > 1900 Then
                _createdTime = UTCFormatDate(createdDate)
            End If

            _fileID = fileID
            _parentHash = parentHash
            _orgFileName = fName
            _fileDescription = fileDescription
            _isUploadProfile = isUploadProfile
            _isServerUploadProfile = isServerUploadProfile
            _isCalendarFile = isCalendarFile
            _isThirdUser = isThirdUser
            _isOffline = isOfflineFile
            IsDriveFile = isDriveF
            _arg1 = arg1
            _driveVersionKey = driveVersionKey

            ' FileName must be set before TrimFileName runs and before SendSiIq reads the file
            ' length from disk.
            SetFileName(fName)
            TrimFileName()

            If isSendSIIQ Then
                SendSiIq()
            End If
        Catch ex As Exception
            DebugLog.Write("Init-Multiple", ex)
        End Try
    End Sub

    Private Function TrimFileName() As String
        Try
            _minFileName = IO.Path.GetFileName(FileName)

            If IO.Path.GetFileNameWithoutExtension(FileName).Length > 50 Then
                Dim FN = IO.Path.GetFileName(FileName)
                Dim nameArr = Split(FN, "@D@")

                If nameArr.Length > 1 Then
                    FN = nameArr(1)
                    _minFileName = $"{nameArr(0)}{"@D@"}{Left(IO.Path.GetFileNameWithoutExtension(FN), 50)}{IO.Path.GetExtension(FileName)}"
                End If
            End If

            If _isDownloadFile AndAlso Not String.IsNullOrEmpty(_saveHash) Then
                _minFileName = Replace(_minFileName, _saveHash & "_", "")
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Function

    ''' <summary>
    ''' Both overloads hash a sid together with the current _from and _to, so the result changes if
    ''' either address changes.
    ''' </summary>
    Private Function BuildHash() As String
        Return BuildHash(_sId)
    End Function

    Private Function BuildHash(ByVal sid As String) As String
        Return Func.BuildHash(sid, _from, _to)
    End Function

    ''' <summary>
    ''' Disposes any previous router before creating the new one. Handlers attached to the old
    ''' router do not carry over, so each caller attaches the ones it needs afterwards.
    ''' </summary>
    Private Sub SetFileRouter(ByVal isSSL As Boolean)
        Try
            If _iFileRouter IsNot Nothing Then
                _iFileRouter.Dispose()
            End If

            If isSSL Then
                _iFileRouter = New SSLFileRouter(XMPPCON, False)
            Else
                _iFileRouter = New NonSSLFileRouter(XMPPCON)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps an already open connection in a plain router and wires the receive, disconnect and
    ''' sent handlers, so incoming data and send chaining run through the same methods as a socket
    ''' opened here.
    ''' </summary>
    Public Sub SetConnection(c As OMConnection)
        Try
            SetFileRouter(False)

            AddHandler _iFileRouter.Received, AddressOf m_s5Sock_OnReceive
            AddHandler _iFileRouter.Disconnected, AddressOf m_s5Sock_OnDisconnect
            AddHandler _iFileRouter.ErrorConnection, AddressOf m_s5Sock_OnDisconnect
            AddHandler _iFileRouter.Sent, AddressOf SentFile
            _iFileRouter.SetConnection(c)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    'Not Use Function
    Private Sub ChooseFileToSend()
        Dim ofd As New OpenFileDialog
        If (ofd.ShowDialog() = DialogResult.OK) Then
            SetFileName(ofd.FileName)
        End If
    End Sub

    Private Sub SetFileName(fname As String)
        FileName = fname
        Dim fInfo As New System.IO.FileInfo(FileName)

    End Sub

    ''' <summary>
    ''' The field is not cleared, so later blocks are skipped by the CanWrite check in
    ''' m_s5Sock_OnReceive rather than by its Nothing check.
    ''' </summary>
    Private Sub CloseFileStream()
        If _fileStream IsNot Nothing Then
            _fileStream.Close()
            _fileStream.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Throws when the file does not exist; the Catch in SendSiIq logs it and no offer is sent.
    ''' </summary>
    Private Sub SetFileLength()
        _fileLength = New IO.FileInfo(FileName).Length
    End Sub

    ''' <summary>
    ''' Builds and sends the stream-initiation offer. It holds a file element with name and length,
    ''' a negotiation form that lists only the bytestreams method, and custom attributes describing
    ''' the transfer. The IQ grabber routes the reply to SiIqResult by IQ id.
    ''' </summary>
    Private Sub SendSiIq()
        Try
            Dim siIq As New SIIq
            siIq.To = _to
            siIq.Type = IqType.set
            ' A new key is generated for each offer, even one that is then cancelled.
            _encKey = GetUniqueID()

            ' Cancellation is checked here before the file is touched, and again just before
            ' sending.
            If Cancelled Then Exit Sub

            SetFileLength()

            ' The offered name is MinFileName passed through ExcludeFileKey, so no local directory
            ' goes into the offer.
            Dim file As New advanced.File(ExcludeFileKey(MinFileName), _fileLength)

            If _descriptionChanged Then
                file.Description = String.Empty
            End If

            ' Every offer carries an empty Range element.
            file.Range = New Range

            Dim fneg As New FeatureNeg
            Dim xdata As New protocol.x.Data(protocol.x.XDataFormType.form)
            Dim xfield As protocol.x.Field = New protocol.x.Field(protocol.x.FieldType.list_single)
            xfield.Var = "stream-method"
            xfield.AddOption.SetValue("http://jabber.org/protocol/bytestreams")
            xdata.AddField(xfield)
            fneg.Data = xdata
            siIq.SI.File = file
            siIq.SI.FeatureNeg = fneg
            siIq.SI.Profile = "http://jabber.org/protocol/si/profile/file-transfer"
            siIq.SI.Id = _sId

            siIq.SetAttribute("hash", _hash)
            If Not String.IsNullOrEmpty(_customFolder) Then
                siIq.SetAttribute("folder", _customFolder)
            End If

            If SilentMode Then
                siIq.SetAttribute("silent", SilentMode)
            End If

            If _isSyncLog Then
                siIq.SetAttribute("synclog", "1")
            End If

            If _isUploadProfile Then
                siIq.SetAttribute("uploadprofile", "1")
            End If

            If _isServerUploadProfile Then
                siIq.SetAttribute("serveruploadprofile", "1")
            End If

            If _isCalendarFile Then
                siIq.SetAttribute("calendar", "1")
            End If

            If IsDriveFile Then
                siIq.SetAttribute("drivefile", "1")
                If Not String.IsNullOrEmpty(_pluginID) Then
                    siIq.SetAttribute("pluginid", _pluginID)
                End If

                ' _arg1 applies only to drive files: replace is sent as drivemodifyfile, and any
                ' other value is sent as dtype.
                If Not String.IsNullOrEmpty(_arg1) Then
                    Select Case _arg1
                        Case "replace"
                            siIq.SetAttribute("drivemodifyfile", "replace")
                        Case Else
                            siIq.SetAttribute("dtype", _arg1)
                    End Select
                End If

                If Not String.IsNullOrEmpty(_driveVersionKey) Then
                    siIq.SetAttribute("drivevkey", _driveVersionKey)
                End If

            End If

            If _isChatRoom Then
                siIq.SetAttribute(CHAT_ROOM, "1")
                siIq.SetAttribute("indx", CType(_fileIndex, Integer))
            End If

            If Not String.IsNullOrEmpty(_messageID) Then
                siIq.SetAttribute("messageid", _messageID)
            End If

            If Not String.IsNullOrEmpty(_destUsersWithStatus) Then
                siIq.SetAttribute("dest", _destUsersWithStatus)
            End If

            If Not String.IsNullOrEmpty(_fileDescription) Then
                siIq.SetAttribute("fdescription", _fileDescription)
            End If

            ' Download and retry offers add the room key, orghash when it differs from hash, the
            ' plugin ID with its mail type, and the session ID.
            If _isDownloadFile OrElse _isRetryFile Then
                If _isDownloadFile Then siIq.SetAttribute("downloadfile", "1")
                If _isRetryFile Then siIq.SetAttribute("retryfile", "1")

                If Not String.IsNullOrEmpty(_chatroomKey) Then
                    siIq.SetAttribute("chatroomkey", _chatroomKey)
                End If

                If _hash <> _saveHash Then
                    siIq.SetAttribute("orghash", _saveHash)
                End If

                If Not String.IsNullOrEmpty(_pluginID) Then
                    siIq.SetAttribute("pluginid", _pluginID)
                    siIq.SetAttribute("mail", _mailType)
                End If

                If Not String.IsNullOrEmpty(_sessionID) Then
                    siIq.SetAttribute("sid", _sessionID)
                End If
            End If

            ' Screenshots send pluginid even when it is empty.
            If _isScreenshot Then
                siIq.SetAttribute("pluginid", _pluginID)
                siIq.SetAttribute("screenshot", "1")
            End If

            If _isSecureFile Then
                siIq.SetAttribute("otr", "1")
            End If

            If _isThirdUser Then
                siIq.SetAttribute("thirduser", "1")
            End If

            If _isOffline Then
                siIq.SetAttribute("offline", _isOffline)
            End If

            ' Forwarded files carry rid, plus the creation time, file ID and parent hash when
            ' these are set.
            If _isForwardMessage Then
                siIq.SetAttribute("rid", "1")

                If Not String.IsNullOrEmpty(_createdTime) Then
                    siIq.SetAttribute("dt", _createdTime)
                End If

                If Not String.IsNullOrEmpty(_fileID) Then
                    siIq.SetAttribute("fileid", _fileID)
                End If

                If Not String.IsNullOrEmpty(_parentHash) Then
                    siIq.SetAttribute("phash", _parentHash)
                End If
            End If

            If Cancelled Then Exit Sub
            ' Waits 60 seconds for group targets and 30 seconds otherwise. This timer is not
            ' single-user-only, so silent and group sends get it too, and TimerElapsed closes the
            ' transfer if no reply comes.
            StartTimer(CType(IIf(_isGroupFile, 60000, 30000), Long), False)
            XMPPCON.IqGrabber.SendIq(siIq, AddressOf SiIqResult, Nothing)

        Catch ex As Exception
            DebugLog.Write("SendSiIq", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the peer's answer to the offer. A result copies the enc and offline flags and goes
    ''' on only if the peer's form chose bytestreams. An error coded Forbidden or NotAcceptable
    ''' counts as a cancel, and any error element closes the transfer and its socket.
    ''' </summary>
    Private Sub SiIqResult(sender As Object, iq As protocol.client.IQ, data As Object)
        EndTimer()

        If iq.Type = IqType.result Then
            If iq.HasAttribute("enc") Then
                _isEncFile = iq.GetAttribute("enc").Equals("1")
            End If

            If iq.HasAttribute("offline") Then
                _isOffline = CBool(iq.GetAttribute("offline"))
            End If

            Dim si As SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)

            If si IsNot Nothing Then
                Dim fn As FeatureNeg = si.FeatureNeg

                If SelectedByteStream(fn) Then
                    SendStreamHosts()
                End If
            End If
        ElseIf iq.Type = IqType.[error] Then
            Dim err As protocol.client.Error = iq.Error

            If err IsNot Nothing Then
                Select Case err.Code
                    Case ErrorCode.Forbidden, ErrorCode.NotAcceptable
                        Cancelled = True
                End Select

                CloseFile(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Offers the server's stream host, if the connection has one, in a bytestream set IQ carrying
    ''' the same hash, then waits up to 60 seconds for the peer to choose; the timer is skipped for
    ''' group and silent transfers.
    ''' </summary>
    Private Sub SendStreamHosts()
        Try
            StartTimer(60000, True)

            Dim bs As New ByteStreamIq
            bs.To = _to
            bs.Type = IqType.set
            bs.Query.Sid = _sId

            If _isChatRoom Then
                bs.SetAttribute(CHAT_ROOM, "1")
            End If

            If _isOffline Then
                bs.SetAttribute("offline", _isOffline)
            End If

            bs.SetAttribute("hash", _hash)

            If Not String.IsNullOrEmpty(_destUsers) Then
                bs.SetAttribute("dest", _destUsers)
            End If

            ' The session ID is repeated here only for downloads.
            If IsDownloadFile AndAlso Not String.IsNullOrEmpty(_sessionID) Then
                bs.SetAttribute("sid", _sessionID)
            End If

            If Not String.IsNullOrEmpty(XMPPCON.StreamHost) Then
                bs.Query.AddStreamHost(XMPPCON.StreamerJID, XMPPCON.StreamHost, CType(XMPPCON.StreamPort, Integer))
            End If

            XMPPCON.IqGrabber.SendIq(bs, AddressOf SendStreamHostsResult, Nothing)
        Catch ex As Exception
            DebugLog.Write("SendStreamHosts", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Connects only when the peer chose the server's streamer JID; any other chosen host is
    ''' ignored.
    ''' </summary>
    Private Sub SendStreamHostsResult(sender As Object, iq As protocol.client.IQ, data As Object)
        Try
            EndTimer()

            If iq.Type = IqType.result Then
                Dim bs As ByteStream = TryCast(iq.Query, ByteStream)

                If bs IsNot Nothing Then
                    Dim sh As Jid = bs.StreamHostUsed.Jid

                    If sh IsNot Nothing Then
                        ' Exits when TimeOut or Cancelled is True, or when NoDevicesFound is set.
                        If Not (Not Me.TimeOut AndAlso Not Me.Cancelled) OrElse NoDevicesFound Then Exit Sub

                        Select Case sh.ToString()
                            Case XMPPCON.StreamerJID.ToString()
                                ConnectToServer()
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            DebugLog.Write("SendStreamHostsResult", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the sender's socket to the relay, using ServerIP when no stream host is configured,
    ''' and passes _hash to the router as the transfer's identifier.
    ''' </summary>
    Private Sub ConnectToServer()
        Try
            ' The relay takes TLS only where the partner's stream host says so (ssl; 017 reads it into IsSSLStreamFile).
            SetFileRouter(XMPPCON.IsSSLStreamFile)
            Dim streamHost As String = XMPPCON.StreamHost

            If String.IsNullOrEmpty(streamHost) Then
                streamHost = XMPPCON.ServerIP
            End If

            ' Connected starts the data flow, Sent drives each next chunk, and Disconnected
            ' settles success or failure.
            AddHandler _iFileRouter.Sent, AddressOf SentFile
            AddHandler _iFileRouter.Connected, AddressOf ActivateBytestream
            AddHandler _iFileRouter.Disconnected, AddressOf proxySocks_OnDisconnect
            _iFileRouter.ConnectToServerBySender(streamHost, CType(XMPPCON.StreamPort, Integer), _hash)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnect on the sending side: stopping short of _fileLength without a cancel counts as
    ''' failure. On this path FType is Send, so CloseFile gets False and leaves the socket alone.
    ''' </summary>
    Private Sub proxySocks_OnDisconnect(sender As Object, e As System.EventArgs)
        If _bytesTransmitted < _fileLength Then
            If Not Cancelled Then
                Failed = True
            End If
        End If

        CloseFile(FType.Equals(FileType.Receive))
    End Sub

    ''' <summary>
    ''' Runs when the relay socket connects. It marks the socket authenticated, starts a 30-second
    ''' timer, and reads the first chunk on a thread-pool thread so the connect callback returns at
    ''' once.
    ''' </summary>
    Private Sub ActivateBytestream(fSocket As OMConnection)
        Try
            fSocket.Authenticated = True
            StartTimer(False)
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf SendFile, Nothing)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Another way to start: sending begins once an activation IQ comes back as a result.
    ''' </summary>
    Private Sub ActivateBytestreamResult(sender As Object, iq As protocol.client.IQ, dat As Object)
        If iq.Type = IqType.result Then
            SendFile(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sends one chunk per call. Given Nothing, it opens the source file (the encrypted copy when
    ''' _isEncFile is set) with shared read-write access; given the existing stream, it continues
    ''' from the last read. The next chunk goes out only after the router raises Sent. At end of
    ''' file the stream closes and no further Sent follows, so the loop stops.
    ''' </summary>
    Private Sub SendFile(ar As System.IO.FileStream)
        Try
            Dim fileContent(1023) As Byte
            Dim bytesRead As Integer
            Dim progress As Double

            If ar Is Nothing Then
                Dim sourcePath = FileName
                _startDateTime = DateTime.Now

                If _isEncFile Then sourcePath = EncFileName

                ' A missing source file ends the method quietly; the timer started in
                ' ActivateBytestream then closes the transfer as timed out, unless that timer was
                ' skipped.
                If System.IO.File.Exists(sourcePath) = False Then Exit Sub

                _fileStream = New IO.FileStream(sourcePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Else
                _fileStream = ar
            End If

            If _bytesTransmitted = 0 Then
                _prevProgress = 0
            End If

            bytesRead = _fileStream.Read(fileContent, 0, FILE_BUFFER_SIZE)
            _bytesTransmitted += bytesRead
            ' Example: a 2,048-byte file gives 50 after the first chunk and 100 after the second;
            ' an empty file reports 100 at once instead of dividing by zero.
            progress = If(_fileLength > 0, (_bytesTransmitted / _fileLength) * 100, 100)
            PProgress = Math.Truncate(progress)

            If bytesRead > 0 Then
                ' Without a live connection the chunk is read and counted but not sent, and no
                ' Sent event follows to continue the loop.
                If _iFileRouter.HasConnection() Then
                    _iFileRouter.Send(New BELREDOR.Client.Message(fileContent, 0, bytesRead))
                End If
            Else
                CloseFileStream()

                If _isEncFile Then
                    ' The encrypted copy is a temporary file and is deleted once it has been read
                    ' to the end.
                    System.IO.File.Delete(EncFileName)
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(String.Format("SendFile: {0}, {1}, {2}, {3}, {4}", _sId, _from.ToString(), _to.ToString, _hash, FileName))
        End Try
    End Sub

    ''' <summary>
    ''' Reports progress only on a whole-percent change, stops the timer, then sends the next chunk.
    ''' Once Cancelled is set, the chain stops without reading more.
    ''' </summary>
    Private Sub SentFile()
        If Cancelled Then Exit Sub

        If _prevProgress <> PProgress Then
            ThreadFileProgress(PProgress)
            _prevProgress = PProgress
        End If

        ' After the first chunk the timer is cleared, and no new one is started for each chunk.
        EndTimer()
        SendFile(_fileStream)
    End Sub

    ''' <summary>
    ''' Accepts the offer stored in _si. If a matching bytestream IQ has already arrived, it is
    ''' replayed through OnIq with _isAccept set. Otherwise, when the form has exactly one field
    ''' offering bytestreams, a result submitting bytestreams answers the offer, then up to 30
    ''' seconds are allowed for the stream hosts. Offers of any other shape are neither accepted nor
    ''' rejected.
    ''' </summary>
    Public Sub Acceptfile()

        Try

            Dim fn As FeatureNeg = _si.FeatureNeg

            If fn IsNot Nothing Then
                If _streamHostIq IsNot Nothing Then
                    _isAccept = True
                    OnIq(Nothing, _streamHostIq)
                Else
                    Dim xData As protocol.x.Data = fn.Data

                    If xData IsNot Nothing Then
                        Dim flds() As protocol.x.Field, opts() As protocol.x.Option
                        flds = xData.GetFields()

                        If flds.Length = 1 Then
                            Dim htOpts As New Dictionary(Of String, String)
                            opts = flds(0).GetOptions()

                            For Each opt As protocol.x.Option In opts
                                Dim val As String = opt.GetValue()
                                ' Duplicate option values make Add throw; the outer Catch logs it
                                ' and the offer stays unanswered.
                                htOpts.Add(val, val)
                            Next

                            If htOpts.ContainsKey("http://jabber.org/protocol/bytestreams") Then
                                Dim bs As New SIIq
                                bs.Id = _siIq.Id
                                bs.To = _siIq.From
                                bs.Type = IqType.result

                                ' The hash is sent back only for group files and profile
                                ' downloads; orghash goes back whenever the stored-file hash
                                ' differs.
                                If _isGroupFile OrElse _isDownloadProfile Then
                                    bs.SetAttribute("hash", _hash)
                                End If

                                If _hash <> _saveHash Then
                                    bs.SetAttribute("orghash", _saveHash)
                                End If

                                If _isOffline Then
                                    bs.SetAttribute("offline", _isOffline)
                                End If

                                If _isChatRoom Then
                                    bs.SetAttribute(CHAT_ROOM, "1")
                                End If

                                If _isEncFile Then
                                    bs.SetAttribute("enc", "1")
                                End If

                                If Not String.IsNullOrEmpty(_sessionID) Then
                                    bs.SetAttribute("sid", _sessionID)
                                End If

                                bs.SI.Id = _si.Id
                                bs.SI.FeatureNeg = New FeatureNeg
                                Dim xd As New protocol.x.Data
                                xd.Type = protocol.x.XDataFormType.submit
                                Dim xf As New protocol.x.Field
                                xf.Var = "stream-method"
                                xf.AddValue("http://jabber.org/protocol/bytestreams")
                                xd.AddField(xf)
                                bs.SI.FeatureNeg.Data = xd
                                _isAccept = True
                                StartTimer(True)
                                XMPPCON.Send(bs)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            DebugLog.Write("Acceptfile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sees every IQ on the connection while subscribed and keeps only bytestream queries that
    ''' carry this transfer's sid. It marks such an IQ as received; before acceptance it stores the
    ''' IQ for Acceptfile, afterwards it ends the timer and connects.
    ''' </summary>
    Public Sub OnIq(sender As Object, ByVal iq As protocol.client.IQ)

        If iq.Query IsNot Nothing AndAlso iq.Query.GetType() = GetType(ByteStream) Then
            Dim bs As ByteStream = TryCast(iq.Query, ByteStream)

            If bs.Sid = _sId Then
                iq.SetAttribute("received", "1")

                If _isAccept Then
                    EndTimer()
                    HandleStreamHost(bs, iq)
                Else
                    _streamHostIq = iq
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the single stream host this receiver connects to from the connection's own settings
    ''' (streamer JID, ServerIP and stream port) and gives it an ssl attribute, so
    ''' NextSocksConnection picks the SSL router. The hosts listed in the IQ are not queued.
    ''' </summary>
    Private Sub HandleStreamHost(bs As ByteStream, iq As protocol.client.IQ)
        Try
            If bs IsNot Nothing Then
                Dim shs As StreamHost() = bs.GetStreamHosts()
                Dim sh As New StreamHost
                sh.Jid = XMPPCON.StreamerJID
                sh.Host = XMPPCON.ServerIP
                sh.Port = CType(XMPPCON.StreamPort, Integer)
                sh.SetAttribute("ssl", 1)

                ' The sender can switch encryption off for this stream with enc=0; the expected
                ' length then returns to the offered size.
                If _isEncFile AndAlso iq.HasAttribute("enc") Then
                    If iq.GetAttribute("enc") = "0" Then
                        _isEncFile = False
                        _fileLength = Ffile.Size
                        _fileFullSize = Func.HRSize(_fileLength)
                    End If
                End If

                ' The queue is cleared and refilled, so it holds just this host when
                ' NextSocksConnection runs.
                _streamHostIq = iq
                _streamHostQueue.Clear()

                If sh IsNot Nothing OrElse _streamHostQueue.Count = 0 Then
                    _streamHostQueue.Enqueue(sh)
                End If

                NextSocksConnection()

                ' The three-second guard starts only if hosts are still queued after the dequeue,
                ' and never for group or silent transfers. When it expires,
                ' ReceivingConnectionTimeout drops an unconnected socket so the disconnect handler
                ' moves on.
                If _streamHostQueue.Count > 0 AndAlso Not _isGroupFile AndAlso Not SilentMode Then
                    StartTimer(3000, True, True)
                End If
            End If
        Catch ex As Exception
            DebugLog.Write("HandleStreamHost", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Receiving side only: dequeues the next host and connects to it through a fresh router,
    ''' sending a connection string that identifies the transfer. Online transfers send ten fields
    ''' joined by ||: hash, own bare JID, display name, sender full JID, remote JID, save name,
    ''' _newHash, chat-room bit, encryption key or empty, and message ID. Offline transfers send
    ''' only hash||own bare JID.
    ''' </summary>
    Private Sub NextSocksConnection()
        Try
            If FType = FileType.Receive AndAlso _streamHostQueue IsNot Nothing Then
                If _streamHostQueue.Count = 0 Then Exit Sub
                _streamHost = _streamHostQueue.Dequeue()

                If _streamHost IsNot Nothing Then
                    Dim connetionInfo As String = _hash

                    Dim remoteJid As String
                    ' The remote JID field is the sender's resource for group files and the
                    ' sender's bare JID otherwise.
                    If _isGroupFile Then
                        remoteJid = _from.Resource
                    Else
                        remoteJid = _from.Bare
                    End If

                    If Not _isOffline Then
                        connetionInfo = $"{connetionInfo}{"||"}{_to.Bare}{"||"}{XMPPCON.Displayname}{"||"}{_from.ToString()}{"||"}{remoteJid}{"||"}{_orgFileName}{"||"}{_newHash}{"||"}{Func.CBit(_isChatRoom)}{"||"}{IIf(_isEncFile, _encKey, "")}{"||"}{_messageID}"
                    Else
                        connetionInfo = $"{connetionInfo}{"||"}{_to.Bare}"
                    End If

                    ' The router type follows the host's ssl attribute. All four handlers are
                    ' attached after SetFileRouter because it replaces the router.
                    SetFileRouter(_streamHost.HasAttribute("ssl"))
                    AddHandler _iFileRouter.Connected, AddressOf m_s5Sock_OnConnect
                    AddHandler _iFileRouter.Received, AddressOf m_s5Sock_OnReceive
                    AddHandler _iFileRouter.Disconnected, AddressOf m_s5Sock_OnDisconnect
                    AddHandler _iFileRouter.ErrorConnection, AddressOf m_s5Sock_OnDisconnect
                    _iFileRouter.ConnectToServerByReceiver(_streamHost.Host, _streamHost.Port, connetionInfo)
                End If
            End If

        Catch ex As Exception
            DebugLog.Write("NextSocksConnection - " & _streamHost.Host, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The receiving socket has connected. It ends the timer, creates the save folder, opens the
    ''' target with FileMode.Create (replacing any file of that name), and marks the transfer
    ''' connected. Only then does it tell the sender which host was used, so the file is open before
    ''' data arrives. The closing 30-second timer starts even if an earlier step threw.
    ''' </summary>
    Private Sub m_s5Sock_OnConnect(ByVal sender As OMConnection)
        Try
            EndTimer()
            sender.Authenticated = True
            _startDateTime = DateTime.Now
            Dim folderPath As String = GetPath()
            System.IO.Directory.CreateDirectory(folderPath)
            Dim targetPath As String = Nothing
            If Not _isEncFile Then
                targetPath = IO.Path.Combine(folderPath, FileName)
            End If

            _fileStream = New IO.FileStream(targetPath, IO.FileMode.Create)
            _isConnected = True
            SendStreamHostUsedResponse(_streamHost, _streamHostIq)
        Catch ex As Exception
            DebugLog.Write("m_s5Sock_OnConnect", ex)
        End Try

        StartTimer(False)
    End Sub

    ''' <summary>
    ''' Answers the stored bytestream IQ by its id and names the chosen host, which lets the sender
    ''' connect; it repeats hash, orghash when different, newhash for group files, and the offline
    ''' and chat-room flags.
    ''' </summary>
    Private Sub SendStreamHostUsedResponse(sh As StreamHost, iq As protocol.client.IQ)
        Try
            Dim bs As New ByteStreamIq(IqType.result) With {.To = _from}
            bs.Id = iq.Id
            bs.Query.StreamHostUsed = New StreamHostUsed(sh.Jid)

            bs.SetAttribute("hash", _hash)

            If _hash <> SaveHash Then
                bs.SetAttribute("orghash", _saveHash)
            End If

            If _isGroupFile Then
                If Not String.IsNullOrEmpty(_newHash) Then bs.SetAttribute("newhash", _newHash)
            End If
            If _isOffline Then
                bs.SetAttribute("offline", _isOffline)
            End If

            If _isChatRoom Then
                bs.SetAttribute(CHAT_ROOM, "1")
            End If

            XMPPCON.Send(bs)
        Catch ex As Exception
            DebugLog.Write("SendStreamHostUsedResponse", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends each received block and restarts the timer, so the 30-second limit applies between
    ''' blocks rather than to the whole transfer. Completion is judged by count. A 3,000-byte file
    ''' in 1,024-byte blocks reports 34, 68, then 100, and completes on the third block.
    ''' </summary>
    Private Sub m_s5Sock_OnReceive(sender As Object, data As Byte())
        Try

            ResetTimer()
            Dim progress As Double

            If _bytesTransmitted = 0 Then
                _prevProgress = 0
            End If

            ' A block that arrives with no stream ever opened closes the transfer.
            If _fileStream Is Nothing Then
                CloseFile()
                Exit Sub
            End If

            ' After CloseFileStream the field still refers to a closed stream; CanWrite is then
            ' False, and the block is counted but not written.
            If _fileStream.CanWrite Then
                _fileStream.Write(data, 0, data.Length)
            End If

            _bytesTransmitted += data.Length
            progress = (_bytesTransmitted / _fileLength) * 100
            PProgress = Math.Truncate(progress)

            If _prevProgress <> PProgress Then
                ThreadFileProgress(PProgress)
                _prevProgress = PProgress
            End If

            If _bytesTransmitted >= _fileLength Then
                _isCompleted = True
                CloseFileStream()
                CloseFile()
            End If
        Catch ex As Exception
            DebugLog.Write("m_s5Sock_OnReceive", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Settles the outcome when the socket drops. When sending, a short count marks failure unless
    ''' cancelled, and the file is closed without touching the socket. When receiving after
    ''' connecting, a short count likewise marks failure and closes. A full count does nothing here,
    ''' because m_s5Sock_OnReceive has already closed the transfer.
    ''' </summary>
    Private Sub m_s5Sock_OnDisconnect(sender As Object, e As EventArgs)
        Try
            EndTimer()
            CloseFileStream()

            If FType = FileType.Send Then
                If _bytesTransmitted < _fileLength Then
                    If Not Cancelled Then
                        Failed = True
                    End If
                End If

                CloseFile(False)
                Exit Sub
            End If

            ' A disconnect before OnConnect means this host failed, so the next queued host is
            ' tried. With an empty queue, the transfer is marked failed and closed.
            If Not _isConnected Then ' Retry
                If Not Cancelled Then
                    If _streamHostQueue.Count > 0 Then
                        NextSocksConnection()
                    Else
                        Failed = True
                        CloseFile()
                    End If
                End If
            ElseIf _bytesTransmitted < _fileLength Then
                If _bytesTransmitted < _fileLength Then
                    If Not Cancelled Then
                        Failed = True
                    End If

                    CloseFile()
                End If
            End If
        Catch ex As Exception
            DebugLog.Write("m_s5Sock_OnDisconnect", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared end point for every outcome. It closes the stream, unsubscribes from OnIq, closes the
    ''' socket if asked, ends the timer and removes both registry keys. FileCompleted is raised only
    ''' if one of the keys was still registered. Exceptions are swallowed, so a failing step skips
    ''' the rest, including the event.
    ''' </summary>
    Public Sub CloseFile(Optional ByVal closeSocketConnection As Boolean = True)
        Try
            CloseFileStream()
            RemoveHandler XMPPCON.OnIq, AddressOf OnIq

            If closeSocketConnection Then
                If _iFileRouter IsNot Nothing AndAlso _iFileRouter.HasConnection() Then
                    _iFileRouter.CloseConnection()
                End If
            End If

            EndTimer()

            If ((_hash IsNot Nothing) AndAlso Util.FileForms.Contains(_hash)) OrElse ((_newHash IsNot Nothing) AndAlso Util.FileForms.Contains(_newHash)) Then
                If _hash IsNot Nothing Then Util.FileForms.Remove(_hash)
                If _newHash IsNot Nothing Then Util.FileForms.Remove(_newHash)

                RaiseEvent FileCompleted(Me)
            End If

            ' _isWrittenLog is set only while the connection is authenticated.
            If Not XMPPCON.Authenticated Then Exit Sub
            _isWrittenLog = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes and unregisters the transfer stored under _saveHash; that transfer's own CloseFile
    ''' also raises its FileCompleted.
    ''' </summary>
    Private Sub RemovePrevFile()
        Try
            If Util.FileForms.ContainsKey(_saveHash) Then
                Dim fileForm As FileTransfer = Util.FileForms.Item(_saveHash)
                fileForm.CloseFile()
                Util.FileForms.Remove(_saveHash)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the event on the thread pool, so progress handlers do not hold up the socket
    ''' callbacks or the send loop.
    ''' </summary>
    Private Sub ThreadFileProgress(ByVal progress As Integer)
        Try
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf RaiseFileProgress, progress)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raises the value PProgress holds when the work item runs, which may be newer than the queued
    ''' argument.
    ''' </summary>
    Private Sub RaiseFileProgress(ByVal progress As Integer)
        Try
            RaiseEvent FileProgress(CType(PProgress, Short))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

    End Sub

    Private Function GetPath() As String
        Return FilePath
    End Function

    Public Function GetFullPath() As String
        Return IO.Path.Combine(GetPath(), FileName)
    End Function

    Public Function GetFileSize() As String
        Return _fileFullSize
    End Function

    ''' <summary>
    ''' Lets the user pick a new location and moves the received file there. The Delete that follows
    ''' targets the old path, which Move has already emptied. Any error from either call is shown as
    ''' its stack trace in a message box.
    ''' </summary>
    Public Sub MoveReceivedFile()
        Try
            sfdMoveFile = New SaveFileDialog
            Dim path As String = GetPath()
            Dim extName As String = IO.Path.GetExtension(IO.Path.Combine(path, FileName))
            sfdMoveFile.Filter = "All files (*.*) |*.*"
            sfdMoveFile.FilterIndex = 2
            sfdMoveFile.RestoreDirectory = True
            sfdMoveFile.FileName = IO.Path.GetFileName(FileName)

            If sfdMoveFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    IO.File.Move(IO.Path.Combine(path, FileName), sfdMoveFile.FileName)
                    IO.File.Delete(IO.Path.Combine(path, FileName))
                Catch ex As Exception
                    MessageBox.Show(ex.StackTrace)
                End Try
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the received file with its associated program through the shell.
    ''' </summary>
    Public Sub OpenReceivedFile()
        Try
            Dim path As String = GetPath()
            System.Diagnostics.Process.Start(IO.Path.Combine(path, FileName))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts Explorer with /select so the received file is highlighted in its folder.
    ''' </summary>
    Public Sub ShowInFolder()
        Try
            Dim path As String = GetPath()
            Dim argument As String = "/select, " + IO.Path.Combine(path, FileName)
            System.Diagnostics.Process.Start("explorer.exe", argument)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the current FileName already exists in the save folder, replaces it with a free name. A
    ''' trailing (n) is stripped first, then name(1), name(2) and so on up to name(50) are tried.
    ''' Example: if photo(3).jpg exists, the base becomes photo and photo(1).jpg is tried first.
    ''' </summary>
    Private Sub CheckFilename()
        Dim i As Short = 0
        Dim newFilename As String = FileName
        Dim path As String = GetPath()
        Dim srcPath As String = IO.Path.Combine(path, FileName)
        Dim baseName As String = IO.Path.GetFileNameWithoutExtension(srcPath)
        Dim extName As String = IO.Path.GetExtension(srcPath)

        If IO.File.Exists(srcPath) Then

            Dim m As Match = Regex.Match(baseName, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)

            If m.Success Then
                baseName = m.Groups("Filename").Value
            End If

            Do
                i += 1

                ' After 50 tries the bracket holds the current time instead of a number, and the
                ' loop still checks that name for existence.
                If i > 50 Then
                    newFilename = String.Format("{0}({1}){2}", baseName, Now.ToString("yyyyMMddhhmmss"), extName)
                Else
                    newFilename = String.Format("{0}({1}){2}", baseName, i, extName)
                End If

            Loop While IO.File.Exists(IO.Path.Combine(path, newFilename))
        End If

        FileName = newFilename
    End Sub

    ''' <summary>
    ''' Removes a copy counter: the lazy filename group stops at the first (digits) that is followed
    ''' by a dot and word characters, so report (2).pdf becomes report.pdf. Names without such a
    ''' counter come back unchanged.
    ''' </summary>
    Private Function GetOrgFileName(fName As String) As String
        Dim rt As String = fName

        Dim m As Match = Regex.Match(fName, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)

        If m.Success Then
            rt = m.Groups("filename").Value.Trim() & IO.Path.GetExtension(fName)
        End If

        Return rt
    End Function

    ''' <summary>
    ''' Cancelled is set before rejecting and closing, so the disconnect that follows is not
    ''' reported as a failure.
    ''' </summary>
    Public Sub CancelReceivingFile()
        Try
            Cancelled = True
            RejectFile()
            CloseFile()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses the offer with a not-acceptable error of modify type; its id is the stream ID and
    ''' its filekey attribute carries the hash.
    ''' </summary>
    Private Sub RejectFile()
        Try
            Dim iq As New protocol.client.IQ
            iq.To = _siIq.From
            iq.Id = _sId
            iq.Type = IqType.error
            iq.Error = New protocol.client.Error(protocol.client.ErrorCondition.NotAcceptable)
            iq.Error.Code = ErrorCode.NotAcceptable
            iq.Error.Type = ErrorType.Modify
            iq.SetAttribute("filekey", _hash)

            If _isOffline Then
                iq.SetAttribute("offline", _isOffline)
            End If

            If _isChatRoom Then
                iq.SetAttribute(CHAT_ROOM, "1")
            End If

            XMPPCON.Send(iq)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a forbidden error of cancel type carrying the stream ID and hash, plus the destination
    ''' list for multi-user sends, then marks the transfer cancelled and closes it along with its
    ''' socket.
    ''' </summary>
    Public Sub CancelSendingFile()
        Try
            Dim iq As New protocol.client.IQ
            iq.From = _from
            iq.To = _to
            iq.Id = _sId
            iq.Type = IqType.error
            iq.Error = New protocol.client.Error(protocol.client.ErrorCondition.Forbidden)
            iq.Error.Code = ErrorCode.Forbidden
            iq.Error.Type = ErrorType.Cancel
            iq.SetAttribute("filekey", _hash)

            If _isOffline Then
                iq.SetAttribute("offline", _isOffline)
            End If

            If _isChatRoom Then
                iq.SetAttribute(CHAT_ROOM, "1")
            End If

            If Not String.IsNullOrEmpty(_destUsers) Then
                iq.SetAttribute("dest", _destUsers)
            End If

            XMPPCON.Send(iq)
            Cancelled = True
            CloseFile()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only when the negotiation carries a data form whose type is form, as an offer does,
    ''' rather than a submitted answer.
    ''' </summary>
    Private Function IsForm(fn As FeatureNeg) As Boolean
        Dim iff As Boolean = False

        Try
            If fn IsNot Nothing AndAlso fn.Data IsNot Nothing Then

                If fn.Data.Type = protocol.x.XDataFormType.form Then
                    iff = True
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return iff
    End Function

    ''' <summary>
    ''' Looks through every field for stream-method with the bytestreams value; any other answer, a
    ''' missing form or an exception returns False.
    ''' </summary>
    Private Function SelectedByteStream(fn As FeatureNeg) As Boolean
        Try

            If fn IsNot Nothing Then
                Dim xData As protocol.x.Data = fn.Data

                If xData IsNot Nothing Then
                    Dim flds() As protocol.x.Field = xData.GetFields()

                    For Each field As protocol.x.Field In flds

                        If field IsNot Nothing AndAlso field.Var = "stream-method" Then

                            If field.GetValue() = "http://jabber.org/protocol/bytestreams" Then
                                Return True
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Average rate since _startDateTime, truncated to whole bytes per second; for example,
    ''' 5,000,000 bytes over 2.5 seconds gives 2,000,000.
    ''' </summary>
    Private Function GetBytePerSecond() As Long
        Dim timeSpent As TimeSpan = DateTime.Now - _startDateTime

        Return CType(Math.Truncate(_bytesTransmitted / timeSpent.TotalSeconds), Long)
    End Function

    ''' <summary>
    ''' Same pattern as GetOrgFileName, usable without an instance; for example, a(1).txt gives
    ''' a.txt.
    ''' </summary>
    Public Shared Function CountFileName(filename As String) As String
        Dim rt As String = filename
        Dim m As Match = Regex.Match(filename, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)

        If m.Success Then
            rt = m.Groups("filename").Value.Trim() & IO.Path.GetExtension(filename)
        End If

        Return rt
    End Function

    ''' <summary>
    ''' Builds an ID of the given length from a cryptographic generator; at each position a random
    ''' bit picks a digit or a capital letter. NextRandom(rnd, 9) yields 0 to 8, giving the
    ''' characters 0 to 8, and NextRandom(rnd, 25) yields 0 to 24, giving A to Y.
    ''' </summary>
    Public Shared Function GetUniqueID(Optional ByVal length As Integer = 16) As String

        Using rnd As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            Dim result(length - 1) As Char
            Dim num As Short = 48
            Dim [char] As Short = 65

            For i As Integer = 0 To length - 1
                Dim r As Integer = NextRandom(rnd, 2)
                If (r = 0) Then
                    result(i) = ChrW(NextRandom(rnd, 9) + num)
                Else
                    result(i) = ChrW(NextRandom(rnd, 25) + [char])
                End If
            Next

            Return New String(result)
        End Using
    End Function

    ''' <summary>
    ''' Reads four random bytes as an unsigned 32-bit value and reduces it modulo maxValue, so the
    ''' result lies between 0 and maxValue minus 1; a maxValue of 0 throws.
    ''' </summary>
    Private Shared Function NextRandom(rng As System.Security.Cryptography.RandomNumberGenerator, maxValue As Integer) As Integer
        Dim buffer(3) As Byte
        rng.GetBytes(buffer)
        Return CInt(BitConverter.ToUInt32(buffer, 0) Mod CUInt(maxValue))
    End Function

    ''' <summary>
    ''' Reads the whole file into one array with shared read-write access, using a single Read for
    ''' the full length.
    ''' </summary>
    Public Function ReadAllBytes(fName As String) As Byte()
        Try
            Dim byteR() As Byte = Nothing
            Using f As New System.IO.FileStream(fName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                ReDim byteR(f.Length - 1)
                f.Read(byteR, 0, f.Length)
            End Using

            Return byteR
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes b from the start of the file through FileInfo.OpenWrite, which creates the file if
    ''' needed and does not truncate an existing one.
    ''' </summary>
    Private Sub WriteAllBytes(fName As String, b As Byte())
        Try
            Dim finfo As New System.IO.FileInfo(fName)

            Using fs As IO.FileStream = finfo.OpenWrite
                fs.Write(b, 0, b.Length)
            End Using

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Default 30-second timer whose expiry closes the transfer.
    ''' </summary>
    Public Sub StartTimer(Optional ByVal singleUserOnly As Boolean = False)
        StartTimer(30000, singleUserOnly)
    End Sub

    Public Sub StartTimer(ByVal timerInterval As Long, ByVal singleUserOnly As Boolean)
        Try
            StartTimer(timerInterval, singleUserOnly, False)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a one-shot timer. Client updates and log, profile and room-profile downloads never
    ''' get one, and single-user-only timers are skipped for group and silent transfers. The handler
    ''' is TimerElapsed, which closes the transfer, or ReceivingConnectionTimeout for stream-host
    ''' connection attempts.
    ''' </summary>
    Public Sub StartTimer(ByVal timerInterval As Long, ByVal singleUserOnly As Boolean, isStreamHostConnection As Boolean)
        Try
            If _updateClient OrElse _isDownloadLogs OrElse _isDownloadProfile OrElse _isDownloadRoomProfile Then
                Exit Sub
            End If

            If singleUserOnly Then
                If _isGroupFile OrElse SilentMode Then
                    Exit Sub
                End If
            End If

            ' The new timer replaces the reference without stopping the previous one.
            _connectionTimer = New Timers.Timer
            _connectionTimer.Enabled = True
            _connectionTimer.AutoReset = False
            _connectionTimer.Interval = timerInterval

            If Not isStreamHostConnection Then
                AddHandler _connectionTimer.Elapsed, AddressOf TimerElapsed
            Else
                AddHandler _connectionTimer.Elapsed, AddressOf ReceivingConnectionTimeout
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub EndTimer()
        Try
            If _connectionTimer Is Nothing Then
                Exit Sub
            End If

            _connectionTimer.Enabled = False
            _connectionTimer = Nothing
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stop followed by Start runs the countdown again from the full interval.
    ''' </summary>
    Public Sub ResetTimer()
        Try
            If _connectionTimer Is Nothing Then
                Exit Sub
            End If

            _connectionTimer.Stop()
            _connectionTimer.Start()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the timeout before closing, so SendStreamHostsResult and callers can tell why the
    ''' transfer ended.
    ''' </summary>
    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            TimeOut = True
            CloseFile()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops only a socket that exists and has not yet reached m_s5Sock_OnConnect; the disconnect
    ''' that follows moves on to the next host or marks failure.
    ''' </summary>
    Private Sub ReceivingConnectionTimeout(sender As Object, e As System.EventArgs)
        Try
            If _isConnected OrElse Not _iFileRouter.HasConnection() Then
                Exit Sub
            End If

            _iFileRouter.CloseConnection()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive check against jpg, jpeg, gif, png and bmp; for example, photo.PNG is
    ''' accepted, and a name without an extension is not.
    ''' </summary>
    Public Shared Function IsValidImageExtension(ByVal filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) OrElse Not IO.Path.HasExtension(filePath) Then
                Return False
            End If

            Dim validExts As String() = New String() {"jpg", "jpeg", "gif", "png", "bmp"}

            Return validExts.Contains(IO.Path.GetExtension(filePath).Substring(1).ToLower())
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
End Class
