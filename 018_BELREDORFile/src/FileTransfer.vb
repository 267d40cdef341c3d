Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports BELREDOR.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.x
Imports OM.Packet.protocol.client
Imports BELREDOR.Client
Imports BELREDOR.User
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports BELREDOR.Common.Func

<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public Class FileTransfer

#Region "Data Members "
    ''' <summary>
    ''' The file element from the incoming stream-initiation offer. Its Name seeds FileName and its
    ''' Size becomes the expected length. For an encrypted offer, HandleStreamHost falls back to
    ''' this size when the sender later reports the stream as unencrypted.
    ''' </summary>
    Public Ffile As advanced.File
    Public _from As Jid
    Public _to As Jid
    ''' <summary>
    ''' Whole-number percentage, truncated rather than rounded: 4,096 of 10,240 bytes gives 40.0 and
    ''' is reported as 40, while 5,000 of 10,240 gives 48.8 and is reported as 48.
    ''' </summary>
    Public PProgress As Integer
    ''' <summary>
    ''' On sending this is the source path handed to SetFileName. On receiving it starts as the
    ''' offered name and Init rewrites it to the name the file is saved under. GetFullPath combines
    ''' it with GetPath.
    ''' </summary>
    Public FileName As String = Nothing
    ''' <summary>
    ''' Path of the encrypted temporary copy written by EncryptFile. When _isEncFile is set,
    ''' SendFile streams this file instead of FileName and deletes it once a read returns zero
    ''' bytes.
    ''' </summary>
    Public EncFileName As String = String.Empty
    Public SilentMode As Boolean
    ''' <summary>
    ''' These outcome flags are read by SaveLog, which picks one status in a fixed order: TimeOut,
    ''' then LargerFile, then Failed, then Cancelled, then NoDevicesFound (sending only). The
    ''' disconnect handlers check Cancelled, so a cancelled transfer is not also marked Failed.
    ''' </summary>
    Public Cancelled As Boolean = False
    Public FType As FileType
    Public TimeOut As Boolean = False
    Public Failed As Boolean = False
    Public LargerFile As Boolean = False
    Public NoDevicesFound As Boolean = False
    Public RetryCnt As Short
    Public ParentKey As String
    ''' <summary>
    ''' Set from whichever of the notes, events, users or user-leaves attributes is present. When
    ''' several are present, the last one checked in Init wins.
    ''' </summary>
    Public PluginDownloadFileType As String
    Public ErrorMessage As String = String.Empty

    ''' <summary>
    ''' Set only on the receive path, once the byte count reaches the expected length. SaveLog uses
    ''' it to skip a late "Pending" row, and UpdateForwardFilename uses it to act only on finished
    ''' receives.
    ''' </summary>
    Private _isCompleted As Boolean
    Private _createdTime As DateTime
    ''' <summary>
    ''' _hash is the key under which this transfer sits in Util.FileForms and is the value sent as
    ''' "hash" or "filekey". _saveHash is the key written to the log; it differs when an original
    ''' hash is carried over for retries, downloads or drive edits. _newHash is built from a fresh
    ''' GUID on the receiving side and handed back to a group sender.
    ''' </summary>
    Private _hash As String
    Private _newHash As String
    Private _saveHash As String
    Private _startDateTime As DateTime
    Private _iFileRouter As IFileRouter
    Private _descriptionChanged As Boolean = False
    ''' <summary>
    ''' Expected number of bytes on the wire: the plain file size, or for an encrypted receive the
    ''' encrypted size from "encfilesize". Completion, failure and progress all compare
    ''' _bytesTransmitted against it.
    ''' </summary>
    Public _fileLength As Long
    Private _fileFullSize As String
    ''' <summary>
    ''' Running count of bytes read for sending or written on receiving. It is never reset within
    ''' one transfer, so a value below _fileLength at disconnect means the transfer stopped early.
    ''' </summary>
    Private _bytesTransmitted As Long = 0
    ''' <summary>
    ''' On sending, the same stream is reused across SendFile calls, so each chunk continues from
    ''' the stream's current position. On receiving, it is the target file opened in
    ''' m_s5Sock_OnConnect.
    ''' </summary>
    Private _fileStream As FileStream
    Private _lastProgressUpdate As DateTime
    ''' <summary>
    ''' The stream id. On sending it serves as both the SI id and the IQ id so the reply can be
    ''' matched. On receiving, OnIq accepts only bytestream queries whose Sid equals it.
    ''' </summary>
    Private _sId As String
    Private _newSId As String
    ''' <summary>
    ''' The SI element and full IQ of a received offer. Acceptfile and RejectFile reply to _siIq's
    ''' sender and id. _streamHostIq holds the sender's bytestream IQ, whose id the streamhost-used
    ''' reply reuses.
    ''' </summary>
    Private _si As advanced.SI
    Private _siIq As protocol.client.IQ
    Private _streamHostIq As protocol.client.IQ
    Private _streamHost As advanced.StreamHost
    ''' <summary>
    ''' Candidate stream hosts for the receiving side, consumed front to back by
    ''' NextSocksConnection. Each failed connection attempt dequeues the next host until the queue
    ''' is empty.
    ''' </summary>
    Private _streamHostQueue As New Queue(Of advanced.StreamHost)
    ''' <summary>
    ''' Separates the two kinds of receive-side disconnect. Before it is set, a disconnect means the
    ''' host could not be used and the next host is tried; after it is set, a disconnect ends the
    ''' transfer.
    ''' </summary>
    Private _isConnected As Boolean
    Private _multiFile As Boolean
    ''' <summary>
    ''' Folder name chosen by the sender. GetPath uses it only when it resolves inside the storage
    ''' root, and a client update deletes it before receiving.
    ''' </summary>
    Private _customFolder As String
    Private _isOffline As Boolean
    Private _isUserOfflineFile As Boolean
    Private _messageID As String
    ''' <summary>
    ''' Marks that the offer has been accepted. Until then, OnIq only parks the matching stream host
    ''' IQ in _streamHostIq so that Acceptfile can replay it.
    ''' </summary>
    Private _isAccept As Boolean
    Private _updateClient As Boolean
    Private _isDownloadLogs As Boolean
    Private _isDownloadOfflineFile As Boolean
    Private _isDownloadProfile As Boolean
    Private _isDownloadRoomProfile As Boolean
    Private _isUploadProfile As Boolean
    Private _isUploadRoomProfile As Boolean
    Private _isCalendarFile As Boolean
    ''' <summary>
    ''' One-shot timer (AutoReset is off) that either closes the transfer as timed out or, on the
    ''' streamhost path, drops a pending connection. EndTimer detaches it and ResetTimer restarts
    ''' its countdown.
    ''' </summary>
    Private _connectionTimer As System.Timers.Timer
    ''' <summary>
    ''' Once set, SaveLog writes nothing, so CloseFile logs a transfer at most once even when
    ''' reached several times. Init can preset it when the caller has already written the row.
    ''' </summary>
    Private _isWrittenLog As Boolean
    ''' <summary>
    ''' Last percentage passed to FileProgress, so the event fires only when the whole-number
    ''' percentage changes.
    ''' </summary>
    Private _prevProgress As Long
    Private _isChatRoom As Boolean
    Private _encKey As String
    Private _isEncFile As Boolean
    ''' <summary>
    ''' Position of the file within a multi-file chatroom send. SaveLog writes a group log row only
    ''' when this is 1 or lower.
    ''' </summary>
    Private _fileIndex As Short
    Private _isGroupFile As Boolean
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
    Private _isRemoteServer As Boolean
    Private _retrySendFile As Short
    Private _isViewCentralLog As Boolean
    Private _isReportLog As Boolean
    Private _remainingFilesCount As Short
    Private _sourceFrom As String = String.Empty
    Private _isDriveFile As Boolean
    Private _isDriveModifyFile As Boolean
    Private _driveVersionKey As String = String.Empty
    Private _driveFromKey As String = String.Empty
    Private _driveCreatedBy As Long = 0
    Private _driveCreatedByName As String = String.Empty
    Private _isDriveTrashFile As Boolean
    Private _isDriveVersionFile As Boolean
    Private _remoteServerID As Long
    Private _isAnnouncementMail As Boolean
    ''' <summary>
    ''' Nullable, so "not set" differs from False. SaveLog's If tests treat Nothing as false. Either
    ''' SnoozeUnread or an "unread" attribute sets it.
    ''' </summary>
    Private _isUnread As Boolean?
    Private _replyMessageID As String

    ''' <summary>
    ''' Serializes the pack and unpack calls and the temporary-file writes in EncryptFile and
    ''' DecryptFile.
    ''' </summary>
    Private ReadOnly _lock As New Object
    Friend WithEvents sfdMoveFile As SaveFileDialog
#End Region

#Region "Events"
    ''' <summary>
    ''' Status text such as "Waiting", "Sending..." or "Receiving...". FileCompleted fires from
    ''' CloseFile only while this transfer is still registered in Util.FileForms, which limits it to
    ''' once.
    ''' </summary>
    Public Event FileStatus(ByVal status As String)
    Public Event FileProgress(ByVal progress As Short)
    Public Event FileSize(ByVal size As Long)
    Public Event FileCompleted(ByVal fTransfer As FileTransfer)

    Public Const CHAT_ROOM As String = "chatroom"
    ''' <summary>
    ''' Callbacks for receives that need special handling. The first Init overload stores them, and
    ''' they are invoked with the saved file's full path after the last byte arrives. Offline-file
    ''' and report-log callbacks are also invoked on failure.
    ''' </summary>
    Public Delegate Sub UpdateClientDelegate(ByVal filePath As String)
    Public Delegate Sub PluginDownloadFileDelegate(ByVal iq As protocol.client.IQ)

    Public Delegate Sub DownloadLogsDelegate(ByVal filePath As String, ByVal isViewcentrallog As Boolean, ByVal fromJid As Jid, ByVal reminaingFilesCount As Short, ByVal isReportLog As Boolean, ByVal pluginID As String)
    Public Delegate Sub DownloadOfflineFileDelegate(ByVal filePath As String)
    Public Delegate Sub DownloadProfileDelegate(ByVal filePath As String)
    Public Delegate Sub DownloadRoomProfileDelegate(ByVal filePath As String)

    Private _updateClientEvent As UpdateClientDelegate
    Private _pluginDownloadFileDelegate As PluginDownloadFileDelegate
    Private _downloadLogsDelegate As DownloadLogsDelegate
    Private _downloadOfflineFileDelegate As DownloadOfflineFileDelegate
    Private _downloadProfileDelegate As DownloadProfileDelegate
    Private _downloadRoomProfileDelegate As DownloadRoomProfileDelegate

#End Region

#Region "Public Properties"

    Public ReadOnly Property CreatedTime
        Get
            Return _createdTime
        End Get
    End Property

    Public ReadOnly Property Hash()
        Get
            Return _hash
        End Get
    End Property

    ''' <summary>
    ''' Falls back to _hash when no separate save key is set; SetSaveHash lets callers change the
    ''' logged key afterwards.
    ''' </summary>
    Public ReadOnly Property SaveHash()
        Get
            Return IIf(Not String.IsNullOrEmpty(_saveHash), _saveHash, _hash)
        End Get
    End Property

    Public Sub SetSaveHash(ByVal hash As String)
        _saveHash = hash
    End Sub

    Public ReadOnly Property MessageID
        Get
            Return _messageID
        End Get
    End Property

    Public ReadOnly Property IsForwardMessage
        Get
            Return _isForwardMessage
        End Get
    End Property


    ''' <summary>
    ''' A shortened name exists only when Init trimmed a stem longer than 50 characters or a drive
    ''' edit supplied one. Otherwise the file-name part of FileName is used. This is the name placed
    ''' in the outgoing SI file element.
    ''' </summary>
    Public ReadOnly Property MinFileName()
        Get
            Return IIf(String.IsNullOrEmpty(_minFileName), System.IO.Path.GetFileName(FileName), _minFileName)
        End Get
    End Property

    Public Property OfflineFile As Boolean
        Set(ByVal value As Boolean)
            _isOffline = value
        End Set
        Get
            Return _isOffline
        End Get
    End Property
    Public ReadOnly Property IsCompleted As Boolean
        Get
            Return _isCompleted
        End Get
    End Property

    Public ReadOnly Property UserOfflineFile() As Boolean
        Get
            Return _isUserOfflineFile
        End Get
    End Property

    Public ReadOnly Property SID As String
        Get
            Return _sId
        End Get
    End Property

    Public ReadOnly Property IsDownloadFile As Boolean
        Get
            Return _isDownloadFile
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

    Public ReadOnly Property IsChatRoom As Boolean
        Get
            Return _isChatRoom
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

    Public ReadOnly Property IsDownloadOfflineFile As Boolean
        Get
            Return _isDownloadOfflineFile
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

    Public ReadOnly Property IsDriveFile As Boolean
        Get
            Return _isDriveFile
        End Get
    End Property

    Public ReadOnly Property DriveVersionKey As String
        Get
            Return _driveVersionKey
        End Get
    End Property

    Public ReadOnly Property DriveFromKey As String
        Get
            Return _driveFromKey
        End Get
    End Property

    Public ReadOnly Property DriveCreatedBy As Long
        Get
            Return _driveCreatedBy
        End Get
    End Property

    Public ReadOnly Property DriveCreatedByName As String
        Get
            Return _driveCreatedByName
        End Get
    End Property

    Public ReadOnly Property IsDriveTrashFile As Boolean
        Get
            Return _isDriveTrashFile
        End Get
    End Property

    Public ReadOnly Property IsDriveVersionFile As Boolean
        Get
            Return _isDriveVersionFile
        End Get
    End Property

    Public ReadOnly Property RemoteServerID As Long
        Get
            Return _remoteServerID
        End Get
    End Property

    Public WriteOnly Property SnoozeUnread() As Boolean
        Set(ByVal value As Boolean)
            _isUnread = value
        End Set
    End Property

    Public ReadOnly Property ReplyMessageID() As String
        Get
            Return _replyMessageID
        End Get
    End Property
#End Region

#Region "Init"

    ''' <summary>
    ''' Callbacks must be stored before the IQ is processed. The inner Init may call the plugin
    ''' delegate and may accept the file at once, after which completion relies on the stored
    ''' delegates.
    ''' </summary>
    Public Sub Init(ByVal iq As protocol.client.IQ, ByVal updateClientEvent As UpdateClientDelegate, ByVal pluginDelegate As PluginDownloadFileDelegate, ByVal downloadLogsDelegate As DownloadLogsDelegate, _
                    ByVal downloadOfflineFileDelegate As DownloadOfflineFileDelegate, ByVal downloadProfileDelegate As DownloadProfileDelegate, ByVal downloadRoomProfileDelegate As DownloadRoomProfileDelegate)
        _updateClientEvent = updateClientEvent
        _pluginDownloadFileDelegate = pluginDelegate
        _downloadLogsDelegate = downloadLogsDelegate
        _downloadOfflineFileDelegate = downloadOfflineFileDelegate
        _downloadProfileDelegate = downloadProfileDelegate
        _downloadRoomProfileDelegate = downloadRoomProfileDelegate
        Init(iq)
    End Sub

    ''' <summary>
    ''' Receive-side setup from an incoming stream-initiation offer. It reads the optional
    ''' attributes, registers the transfer under its hash, computes the local target name and
    ''' expected length, and subscribes to bytestream IQs. It accepts at once for qualifying silent
    ''' transfers and auto-accepted offline files. Anything that throws, such as an offer without an
    ''' SI element, is logged and leaves the setup partial.
    ''' </summary>
    Public Sub Init(ByVal iq As protocol.client.IQ)
        Try
            ' Read early because it only affects the auto-accept decision at the end: a
            ' server-first offer is not auto-accepted as offline unless it is also a user offline
            ' file.
            Dim isServerFirstType As Boolean = iq.HasAttribute("serverfirst")

            _siIq = iq
            FType = Common.FileType.Receive

            If iq.HasAttribute("dt") Then
                ' The "dt" attribute is a UTC timestamp converted to local time. A non-default
                ' _createdTime decides the month folder in GetPath and the row date in SaveLog.
                _createdTime = UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime
            End If

            _si = TryCast(iq.SelectSingleElement(GetType(advanced.SI)), advanced.SI)

            _sId = _si.Id
            _from = iq.From

            ' Group transfers are recognised only by the sender's Jid containing "@conference." or
            ' "@groupfile.". This flag later changes host lists, timers, hash replies and how the
            ' sender key is resolved.
            _isGroupFile = _from.ToString.Contains("@conference.")

            If Not _isGroupFile Then
                _isGroupFile = _from.ToString.Contains("@groupfile.")
            End If

            _to = XMPPCON.MyJid

            ' A sender-supplied hash is used as-is, so both ends share one key. Otherwise the hash
            ' is derived from the stream id and the two Jids, which is why _from and _to are set
            ' first.
            If iq.HasAttribute("hash") Then
                _hash = iq.GetAttribute("hash")
            Else
                _hash = BuildHash()
            End If

            ' A fresh id and hash for this receiver. The new hash goes back to a group sender in
            ' the streamhost-used reply and into the receive connection string.
            _newSId = System.Guid.NewGuid.ToString()
            _newHash = BuildHash(_newSId)

            ' The log key defaults to the transfer hash, but an "orghash" from the sender ties the
            ' row to the original file.
            _saveHash = _hash
            If iq.HasAttribute("orghash") Then
                _saveHash = iq.GetAttribute("orghash")
            End If

            ' A retry replaces an earlier transfer of the same file. RemovePrevFile closes and
            ' unregisters whatever sits under _saveHash, so "orghash" must already have been read.
            If iq.HasAttribute("retryfile") Then
                _isRetryFile = True
                RemovePrevFile()
            End If

            ' A still-registered transfer with the same hash is closed first. Its CloseFile
            ' removes it from Util.FileForms, so the Add below finds the key free.
            Try
                If Util.FileForms.ContainsKey(_hash) Then
                    CType(Util.FileForms(_hash), FileTransfer).CloseFile()
                End If

                Util.FileForms.Add(_hash, Me)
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

            If iq.HasAttribute("rid") Then
                _replyMessageID = iq.GetAttribute("rid")
            End If
            If _replyMessageID Is Nothing Then
                _replyMessageID = String.Empty
            End If

            If iq.HasAttribute("silent") Then
                SilentMode = CType(iq.GetAttribute("silent"), Boolean)
            End If

            If iq.HasAttribute("offline") Then
                _isOffline = CType(iq.GetAttribute("offline"), Boolean)
            End If

            If iq.HasAttribute("userofflinefile") Then
                _isUserOfflineFile = CType(iq.GetAttribute("userofflinefile"), Boolean)
            End If

            If iq.HasAttribute("messageid") Then
                _messageID = iq.GetAttribute("messageid")
            End If

            If iq.HasAttribute("mail") Then
                _mailType = iq.GetAttribute("mail")
            End If

            If iq.HasAttribute("fileid") Then
                _fileID = iq.GetAttribute("fileid")
            End If

            If iq.HasAttribute("pkey") Then
                ParentKey = iq.GetAttribute("pkey")
            End If

            ' An "enckey" is honoured only when bytestreams are not SSL-based. With SSL streams,
            ' the data is written as received and no decryption step runs.
            If Not XMPPCON.IsSSLStreamFile Then
                If iq.HasAttribute("enckey") Then
                    _encKey = iq.GetAttribute("enckey")
                    _isEncFile = True
                End If
            End If

            ' Any of the plugin attributes routes the offer to the plugin callback, but only when
            ' a "pluginid" is also present and a callback was supplied. The rest of Init still
            ' runs afterwards.
            Dim isPluginIQ As Boolean = False

            If iq.HasAttribute("downloadfile") Then
                _isDownloadFile = True
                isPluginIQ = True
            End If

            If iq.HasAttribute("notesasfile") Then
                isPluginIQ = True
                PluginDownloadFileType = "notesasfile"
            End If
            If iq.HasAttribute("eventsasfile") Then
                isPluginIQ = True
                PluginDownloadFileType = "eventsasfile"
            End If
            If iq.HasAttribute("usersasfile") Then
                isPluginIQ = True
                PluginDownloadFileType = "usersasfile"
            End If
            If iq.HasAttribute("userleavesasfile") Then
                isPluginIQ = True
                PluginDownloadFileType = "userleavesasfile"
            End If

            If isPluginIQ Then
                If iq.HasAttribute("pluginid") Then
                    _pluginID = iq.GetAttribute("pluginid")
                    If Not _pluginDownloadFileDelegate Is Nothing Then
                        _pluginDownloadFileDelegate.Invoke(iq)
                    End If

                End If
            End If

            If iq.HasAttribute("chatroomkey") Then
                _chatroomKey = iq.GetAttribute("chatroomkey")
            End If

            If iq.HasAttribute("fdescription") Then
                _fileDescription = iq.GetAttribute("fdescription")
            End If


            If iq.HasAttribute("sourcefrom") Then
                _sourceFrom = iq.GetAttribute("sourcefrom")
            End If

            If iq.HasAttribute("rsid") Then
                ' A missing or non-numeric "rsid" leaves the remote server id at 0.
                Long.TryParse(iq.GetAttribute("rsid"), _remoteServerID)
            End If

            If iq.HasAttribute("unread") Then
                _isUnread = iq.HasAttribute("unread")
            End If

            If _replyMessageID Is Nothing Then
                _replyMessageID = String.Empty
            End If

            ' The sender marks forwarded files by setting "rid" to "1", so the reply id doubles as
            ' the forward flag; any other value is a real reply id.
            _isForwardMessage = _replyMessageID.Equals("1")

            _isSecureFile = iq.HasAttribute("otr")

            ' Colons are stripped and any directory part dropped, so only a bare name remains. For
            ' example, "sub/a:b.txt" becomes "ab.txt".
            FileName = Path.GetFileName(Ffile.Name.Replace(":", ""))
            _orgFileName = FileName
            _isDownloadLogs = iq.HasAttribute("downloadlog")
            _isDownloadOfflineFile = iq.HasAttribute("downloadofflinefile")
            _isDownloadProfile = iq.HasAttribute("downloadprofile")
            _isDownloadRoomProfile = iq.HasAttribute("downloadroomprofile")

            _isViewCentralLog = iq.HasAttribute("viewcentrallog")
            _isReportLog = iq.HasAttribute("report")

            _isDriveFile = iq.HasAttribute("drivefile")
            If _isDriveFile Then
                _driveVersionKey = iq.GetAttribute("drivevkey")
                If _driveVersionKey Is Nothing Then
                    _driveVersionKey = String.Empty
                End If
                _driveFromKey = iq.GetAttribute("drivefkey")
                Long.TryParse(iq.GetAttribute("drivecby"), _driveCreatedBy)
                _driveCreatedByName = iq.GetAttribute("drivecbyname")

                _isDriveTrashFile = iq.HasAttribute("trash")
                _isDriveVersionFile = iq.HasAttribute("version")
            End If

            ' Only the central-log view carries a remaining-files count. A parse failure leaves 0,
            ' and the count is passed on to the log callback.
            If _isViewCentralLog Then
                Short.TryParse(iq.GetAttribute("reminaingfiles"), _remainingFilesCount)
            End If
            ' A client-update offer first clears the folder it will be saved into. The folder
            ' named by "folder" under RECEIVED_PATH is deleted recursively, but only when it
            ' resolves inside RECEIVED_PATH, so a value such as "..\Other" is skipped.
            If iq.HasAttribute("cu") Then
                Try

                    _updateClient = CType(iq.GetAttribute("cu"), Boolean)
                    Dim updateFolder = Path.Combine(ModCommon.RECEIVED_PATH, _customFolder)

                    Try
                        If IsInsideFolder(ModCommon.RECEIVED_PATH, updateFolder) AndAlso Directory.Exists(updateFolder) Then
                            Directory.Delete(updateFolder, True)
                        End If
                    Catch ex As Exception
                        BELREDOR.Common.Func.LogData(String.Format("File InitEx-Delete Directory ({0})", updateFolder), ex)
                    End Try

                Catch ex As Exception
                    BELREDOR.Common.Func.LogData("File InitEx: ", ex)
                End Try
            End If

            ' FType was set to Receive above, so this test depends only on the drive flag. The
            ' name gets the save hash as a prefix: hash "ab12" and "plan.docx" give
            ' "ab12_plan.docx". Any file already at that path is deleted so the download replaces
            ' it.
            If _isDriveFile AndAlso FType = FileType.Receive Then
                FileName = String.Format("{0}_{1}", SaveHash, FileName)

                Dim driveFullPath = IO.Path.Combine(GetPath(), FileName)
                BELREDOR.Common.Func.DeleteFile(driveFullPath)
            End If

            FileName = BELREDOR.Common.Func.CheckFilename(IO.Path.Combine(GetPath(_createdTime), FileName))

            ' For encrypted transfers the expected length is the encrypted size reported by the
            ' sender. Without "encfilesize" the length stays 0, and a zero length makes
            ' m_s5Sock_OnReceive skip progress reporting.
            If Not Ffile Is Nothing Then
                If _isEncFile Then
                    If iq.HasAttribute("encfilesize") Then
                        _fileLength = Val(iq.GetAttribute("encfilesize"))
                    End If
                Else
                    _fileLength = Ffile.Size
                End If
                _fileFullSize = BELREDOR.Common.Func.HRSize(_fileLength)
            End If

            ' User offline files are registered before any bytes arrive. They are keyed by the
            ' message id or, without one, by the save key, together with the computed target path
            ' and the sender resolved by GetFromName.
            If _isUserOfflineFile Then
                Dim chatKey As String = String.Empty
                Dim fromname As String = Me.GetFromName(chatKey)
                Dim msgID As String = IIf(Not String.IsNullOrEmpty(_messageID), _messageID, _saveHash)
                OfflineFileActions.AddOfflineFile(msgID, Me.GetFullPath(), chatKey, fromname, _createdTime, _hash, _messageID, _fileID, ParentKey)
            End If

            ' Subscribed before a possible auto-accept so the sender's stream host IQ is not
            ' missed. CloseFile and RemoveFromCollection unsubscribe it.
            AddHandler XMPPCON.OnIq, AddressOf OnIq

            ' Offline auto-accept rule. The offer must be offline; not server-first unless it is a
            ' user offline file; not a retry unless it is a user offline file; not a plugin
            ' download; and automatic download must not be turned off. For example, offline="true"
            ' with no other flags is accepted.
            Dim isOfflineAccept As Boolean = _isOffline AndAlso (Not isServerFirstType OrElse _isUserOfflineFile) AndAlso (Not _isRetryFile OrElse _isRetryFile AndAlso _isUserOfflineFile) AndAlso Not _isDownloadFile AndAlso Not IS_DONOT_FILE_AUTO_DOWNLOAD
            ' AndAlso binds tighter than OrElse, so this reads as (silent and (active, group or
            ' client update)) or the offline rule above.
            If SilentMode AndAlso (XMPPCON.IsActive OrElse _isGroupFile OrElse _updateClient) OrElse isOfflineAccept Then
                Acceptfile()
            End If

        Catch ex As Exception
            Common.Func.LogData("Init-IQ", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Send-side setup driven by a chat message that asks for an already stored group file. It
    ''' locates the local copy through the log, registers under the message's "newhash", encrypts
    ''' when a key was given, and connects straight to the proxy without an SI negotiation.
    ''' </summary>
    Public Sub Init(ByVal msg As protocol.client.Message)
        Try

            FType = Common.FileType.Send
            XMPPCON.IsActive = True
            _sId = System.Guid.NewGuid.ToString()

            _from = msg.From
            _isGroupFile = True

            _to = XMPPCON.MyJid


            Dim fname As String = msg.GetAttribute("filename")
            Dim fileHash As String = msg.GetAttribute("hash")
            _orgFileName = fname

            If Not XMPPCON.IsSSLStreamFile Then
                If msg.HasAttribute("enckey") Then
                    _encKey = msg.GetAttribute("enckey")
                    _isEncFile = True
                End If
            End If

            If msg.HasAttribute("messageid") Then
                _messageID = msg.GetAttribute("messageid")
            End If

            ' The message's "newhash" serves as both the registry key and the logged key.
            _hash = msg.GetAttribute("newhash")
            _saveHash = _hash

            SilentMode = True

            Dim usrchtln As UserLog
            Dim fpath As String = String.Empty

            ' Senders containing "groupfile.com" are matched against the semicolon-separated
            ' attached paths of the logged message. Other senders are looked up by hash and name.
            If _from.ToString.Contains("groupfile.com") Then
                usrchtln = DBHelper.GetFileLogMessage(UserID(_from.ToString), _messageID, "", True, False)

                If Not usrchtln Is Nothing Then
                    Dim filesAttachedPath As String = usrchtln.Files_Attached_Path
                    If Not String.IsNullOrEmpty(filesAttachedPath) Then
                        Dim filesAttached() As String = filesAttachedPath.Split(";")
                        Dim attachedName As String
                        Dim newFilename As String
                        Dim trimedFilename As String

                        ' Matching tolerates the names the requester may have seen: the exact
                        ' name, the name with a "(n)" counter removed, and, for stems over 50
                        ' characters, the trimmed form or the first 60 characters plus "..." plus
                        ' the extension. For example, a requested "photo(2).jpg" matches a stored
                        ' "photo.jpg".
                        Dim newUpdateFilename As String = FileTransfer.CountFileName(fname)
                        For Each attachedFile As String In filesAttached
                            If Not String.IsNullOrEmpty(attachedFile) Then
                                newFilename = String.Empty
                                trimedFilename = String.Empty

                                attachedName = System.IO.Path.GetFileName(attachedFile)
                                If System.IO.Path.GetFileNameWithoutExtension(attachedName).Length > 50 Then
                                    trimedFilename = BELREDOR.Common.Func.GetTrimFileName(attachedName, "")
                                    If attachedName.Length > 60 Then
                                        newFilename = String.Format("{0}...{1}", Left(attachedName, 60), System.IO.Path.GetExtension(attachedName))
                                    End If
                                End If

                                If attachedName.Equals(fname) OrElse newUpdateFilename.Equals(attachedName) OrElse newFilename.Equals(fname) OrElse newUpdateFilename.Equals(newFilename) OrElse trimedFilename.Equals(fname) OrElse newUpdateFilename.Equals(trimedFilename) Then
                                    fpath = attachedFile
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                usrchtln = DBHelper.GetFileLog(fileHash, fname)
                If Not usrchtln Is Nothing Then
                    fpath = usrchtln.FilePath
                End If
            End If

            ' Without a log row, nothing is registered or sent.
            If usrchtln Is Nothing Then
                Return
            End If

            ' Registration, path, optional encryption and length must all precede ConnectToServer,
            ' because the router connects with _hash and SendFile reads FileName or EncFileName.
            Util.FileForms.Add(_hash, Me)
            SetFileName(fpath)

            If _isEncFile Then
                EncryptFile()
            End If

            SetFileLength()

            ConnectToServer()

        Catch ex As Exception
            Common.Func.LogData("Init-Msg", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send-side setup for an outgoing file. It fixes the stream id, target Jid and hashes,
    ''' replaces any transfer registered under the same hash, stores every option, and works out the
    ''' displayed name. By default it then sends the SI offer; with isSendSIIQ False the caller must
    ''' start the offer later, for example through ThreadSendSiIq.
    ''' </summary>
    Public Sub Init(ByVal toU As Jid, ByVal fName As String, ByVal customFolder As String, ByVal isSilentMode As Boolean, Optional ByVal messageID As String = "", _
                    Optional ByVal isChatRoom As Boolean = False, Optional ByVal destUsers As String = "", Optional ByVal destUsersWithStatus As String = "", Optional ByVal fileIndex As Short = 1, _
                    Optional hashKey As String = "", Optional ByVal isSendSIIQ As Boolean = True, Optional fsid As String = "", Optional ByVal isDownloadFile As Boolean = False, Optional ByVal chatroomKey As String = "", _
                    Optional ByVal pluginID As String = "", Optional ByVal mailType As String = "", Optional ByVal sessionID As String = "", Optional ByVal isRetryFile As Boolean = False, Optional ByVal isSecureFile As Boolean = False, _
                    Optional ByVal isServerDownfile As Boolean = False, Optional ByVal isSyncLog As Boolean = False, Optional ByVal isScreenshot As Boolean = False, Optional ByVal isLogAlreadyWritten As Boolean = False, _
                    Optional ByVal saveFile As Boolean = False, Optional ByVal isForwardMessage As Boolean = False, Optional ByVal createdDate As DateTime = #1/1/1900#, Optional ByVal fileID As String = "", Optional ByVal parentHash As String = "", _
                    Optional ByVal fileDescription As String = "", Optional ByVal isUploadProfile As Boolean = False, Optional ByVal postAppendToTrimFile As String = "", Optional ByVal isUploadRoomProfile As Boolean = False, Optional isRemoteServer As Boolean = False, _
                    Optional ByVal isCalendarFile As Boolean = False, Optional ByVal isDriveFile As Boolean = False, Optional ByVal isDriveModifyFile As Boolean = False, Optional ByVal driveOrgFileName As String = "", Optional ByVal driveFileVersionKey As String = "", _
                    Optional ByVal isAnnouncementMail As Boolean = False, Optional remoteServerID As Long = 0)
        Try

            FType = Common.FileType.Send
            XMPPCON.IsActive = True

            ' A caller-supplied stream id lets a resend reuse the earlier id; otherwise a new GUID
            ' is used.
            If String.IsNullOrEmpty(fsid) Then
                _sId = System.Guid.NewGuid.ToString()
            Else
                _sId = fsid
            End If

            _to = toU
            _isGroupFile = toU.ToString.Contains("@conference.")

            If Not _isGroupFile Then
                _isGroupFile = toU.ToString.Contains("@groupfile.")
            End If

            ' One-to-one offers that are not silent need a full Jid, so a bare target such as
            ' "42@host" becomes "42@host/om".
            If (Not _isGroupFile AndAlso Not isSilentMode) Then
                If Not _to.HasResource Then
                    _to = New Jid(String.Format("{0}/om", toU.Bare))
                End If
            End If

            _from = XMPPCON.MyJid

            _isChatRoom = isChatRoom

            _fileIndex = fileIndex

            ' Built only after _sId, _from and _to are set, because the hash is derived from those
            ' three values.
            _hash = BuildHash()

            ' Downloads, retries, server-down files and drive edits keep the caller's hashKey as
            ' the log key, so the existing row is updated. A server-down file also uses it as the
            ' registry key. Every other send logs under the new hash.
            If isDownloadFile OrElse isRetryFile OrElse isServerDownfile OrElse isDriveModifyFile Then
                If Not String.IsNullOrEmpty(hashKey) Then
                    _saveHash = hashKey
                    If isServerDownfile Then
                        _hash = hashKey
                    End If
                Else
                    _saveHash = _hash
                End If
            Else
                _saveHash = _hash
            End If

            _pluginID = pluginID
            _mailType = mailType
            If Util.FileForms.ContainsKey(_hash) Then

                CType(Util.FileForms(_hash), FileTransfer).CloseFile()
                Util.FileForms.Remove(_hash)
            End If

            _isDownloadFile = isDownloadFile
            ' RemovePrevFile looks up _saveHash, so it must run after the save key is chosen; it
            ' closes the earlier download of the same file.
            If _isDownloadFile Then
                RemovePrevFile()
            End If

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
            _createdTime = createdDate
            _fileID = fileID
            _parentHash = parentHash
            _orgFileName = fName
            _fileDescription = fileDescription
            _isUploadProfile = isUploadProfile
            _isUploadRoomProfile = isUploadRoomProfile
            _isRemoteServer = isRemoteServer
            _remoteServerID = remoteServerID
            _isCalendarFile = isCalendarFile
            _isDriveFile = isDriveFile
            _isDriveModifyFile = isDriveModifyFile
            _driveVersionKey = driveFileVersionKey
            _isAnnouncementMail = isAnnouncementMail
            Me.SetFileName(fName)

            Dim displayFilename As String = IO.Path.GetFileName(FileName)
            ' A drive edit shows the drive's own name instead of the local file name, as both the
            ' original name and the short name.
            If _isDriveModifyFile Then
                _orgFileName = driveOrgFileName
                displayFilename = driveOrgFileName
                _minFileName = driveOrgFileName

            End If

            ' Stems longer than 50 characters get a trimmed display name, which MinFileName then
            ' offers to the receiver. postAppendToTrimFile is passed through to the trimming
            ' helper.
            If System.IO.Path.GetFileNameWithoutExtension(displayFilename).Length > 50 Then
                _minFileName = BELREDOR.Common.Func.GetTrimFileName(displayFilename, postAppendToTrimFile)
            End If

            If isSendSIIQ Then
                If saveFile Then
                    ' A "Pending" row is written before the offer so the file appears at once.
                    ' SaveLog skips such a row if the transfer has already completed.
                    SaveLog("Pending", 1, Now, True)
                End If

                SendSiIq()
            End If

        Catch ex As Exception
            Common.Func.LogData("Init-Multiple", ex)
        End Try
    End Sub

#End Region

#Region "Connection"

    Private Function BuildHash() As String
        Return BuildHash(_sId)
    End Function

    ''' <summary>
    ''' Every hash in this class comes from the shared builder using the given stream id and the
    ''' current _from and _to. Changing either Jid after hashing would yield a different key.
    ''' </summary>
    Private Function BuildHash(ByVal streamId As String) As String
        Return Client.Func.BuildHash(streamId, _from, _to)
    End Function

    ''' <summary>
    ''' Only one router is alive per transfer: the previous one is disposed before a new SSL or
    ''' plain router replaces it. Callers attach their handlers to the new instance afterwards.
    ''' </summary>
    Private Sub SetFileRouter(ByVal isSSL As Boolean)
        Try

            If Not _iFileRouter Is Nothing Then
                _iFileRouter.Dispose()
            End If

            If isSSL Then
                _iFileRouter = New SSLFileRouter(XMPPCON.IsFullSSLStreamFile)
            Else
                _iFileRouter = New NonSSLFileRouter
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Used when an existing connection is handed over. A plain router wraps it, received data and
    ''' disconnects go to the receive handlers, and each Sent event drives the next chunk through
    ''' SentFile.
    ''' </summary>
    Public Sub SetConnection(ByVal c As Client.OMConnection)
        Try
            SetFileRouter(False)
            AddHandler _iFileRouter.Received, AddressOf m_s5Sock_OnReceive
            AddHandler _iFileRouter.Disconnected, AddressOf m_s5Sock_OnDisconnect
            AddHandler _iFileRouter.ErrorConnection, AddressOf m_s5Sock_OnDisconnect
            AddHandler _iFileRouter.Sent, AddressOf SentFile
            _iFileRouter.SetConnection(c)

        Catch ex As Exception
            Client.Func.AppendFile(ex)
        End Try
    End Sub

#End Region

    Private Sub ChooseFileToSend()
        Dim ofd As New OpenFileDialog
        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SetFileName(ofd.FileName)
        End If
    End Sub

    Private Sub SetFileName(ByVal fname As String)
        FileName = fname
        Dim finfo As New FileInfo(FileName)

    End Sub

    Private Sub CloseFileStream()
        Try

            If Not _fileStream Is Nothing Then
                _fileStream.Close()
                _fileStream.Dispose()
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Measures the plain file named by FileName, never the encrypted copy. The encrypted size is
    ''' sent separately as "encfilesize".
    ''' </summary>
    Private Sub SetFileLength()
        _fileLength = New FileInfo(FileName).Length
        _fileFullSize = BELREDOR.Common.Func.HRSize(_fileLength)
    End Sub

    ''' <summary>
    ''' Queues the offer on a pool thread because SendSiIq may first encrypt the whole file in
    ''' memory.
    ''' </summary>
    Public Sub ThreadSendSiIq()
        Try
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf SendSiIq), Nothing)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds and sends the stream-initiation offer. It first tries to encrypt, which also fixes
    ''' _encKey, then describes the file and offers bytestreams as the only stream method. It adds
    ''' the attributes for each special case, starts the acceptance timer, and registers SiIqResult
    ''' for the answer.
    ''' </summary>
    Private Sub SendSiIq()
        Try
            Dim siiq As New advanced.SIIq
            siiq.To = _to
            siiq.Type = protocol.client.IqType.set
            ' A new 16-character key per offer, so a resent file is encrypted under a different
            ' key.
            _encKey = GetUniqueID(16)
            ' EncryptFile returns False for SSL streams, for files over about 400 MB, or on error.
            ' The offer then carries no "enckey" and the plain file is sent.
            Dim isEncrypt As Boolean = EncryptFile()
            If Cancelled Then
                Return
            End If

            SetFileLength()

            Dim siFile As New advanced.File(MinFileName, _fileLength)
            If _isCalendarFile Then
                siFile.SetAttribute("orgname", System.IO.Path.GetFileName(FileName))
            End If

            If _descriptionChanged Then
                siFile.Description = String.Empty
            End If
            siFile.Range = New advanced.Range
            Dim fNeg As New advanced.FeatureNeg
            Dim siData As New x.Data(XDataFormType.form)

            Dim sm As New Field(FieldType.list_single)
            sm.Var = "stream-method"
            sm.AddOption.SetValue("http://jabber.org/protocol/bytestreams")
            siData.AddField(sm)

            fNeg.Data = siData

            siiq.SI.File = siFile
            siiq.SI.FeatureNeg = fNeg
            siiq.SI.Profile = "http://jabber.org/protocol/si/profile/file-transfer"
            siiq.SI.Id = _sId
            siiq.Id = _sId

            siiq.SetAttribute("hash", _hash)

            If Not String.IsNullOrEmpty(_customFolder) Then
                siiq.SetAttribute("folder", _customFolder)
            End If

            If SilentMode Then
                siiq.SetAttribute("silent", SilentMode)
            End If

            If _isSyncLog Then
                siiq.SetAttribute("synclog", "1")
            End If

            If _isUploadProfile Then
                siiq.SetAttribute("uploadprofile", "1")
            End If

            If _isUploadRoomProfile Then
                siiq.SetAttribute("uploadroomprofile", "1")
            End If

            If _isRemoteServer Then
                siiq.SetAttribute("remoteserver", "1")
            End If

            If _remoteServerID > 0 Then
                siiq.SetAttribute("rsid", _remoteServerID)
            End If

            If _isCalendarFile Then
                siiq.SetAttribute("calendar", "1")
            End If

            If _isDriveFile Then
                If Not String.IsNullOrEmpty(_pluginID) Then
                    siiq.SetAttribute("pluginid", _pluginID)
                End If

                siiq.SetAttribute("drivefile", "1")
                If _isDriveModifyFile Then
                    siiq.SetAttribute("drivemodifyfile", "1")
                    siiq.SetAttribute("orghash", _saveHash)
                    siiq.SetAttribute("drivevkey", _driveVersionKey)
                End If
            End If

            If _isChatRoom Then
                siiq.SetAttribute(CHAT_ROOM, "1")
                siiq.SetAttribute("indx", _fileIndex)
            End If

            If Not String.IsNullOrEmpty(_messageID) Then
                siiq.SetAttribute("messageid", _messageID)
            End If

            If Not String.IsNullOrEmpty(_destUsersWithStatus) Then
                siiq.SetAttribute("dest", _destUsersWithStatus)
            End If

            If Not String.IsNullOrEmpty(_fileDescription) Then
                siiq.SetAttribute("fdescription", _fileDescription)
            End If

            If _isDownloadFile OrElse _isRetryFile Then
                If _isDownloadFile Then
                    siiq.SetAttribute("downloadfile", "1")
                End If

                If _isRetryFile Then
                    siiq.SetAttribute("retryfile", "1")
                End If

                If Not String.IsNullOrEmpty(_chatroomKey) Then
                    siiq.SetAttribute("chatroomkey", _chatroomKey)
                End If

                If _hash <> _saveHash Then
                    siiq.SetAttribute("orghash", _saveHash)
                End If

                If Not String.IsNullOrEmpty(_pluginID) Then
                    siiq.SetAttribute("pluginid", _pluginID)
                    siiq.SetAttribute("mail", _mailType)
                End If

                If Not String.IsNullOrEmpty(_sessionID) Then
                    siiq.SetAttribute("sid", _sessionID)
                End If
            End If

            If _isScreenshot Then
                siiq.SetAttribute("pluginid", _pluginID)
                siiq.SetAttribute("screenshot", "1")
            End If

            If _isSecureFile Then
                siiq.SetAttribute("otr", "1")
            End If

            If _isDownloadFile OrElse _isForwardMessage Then
                ' The default creation value has year 1900, so only a real creation time is
                ' forwarded as "dt".
                If _createdTime.Year > 1900 Then
                    siiq.SetAttribute("dt", UTCFormatDate(_createdTime))
                End If
            End If

            If _isForwardMessage Then
                siiq.SetAttribute("rid", "1")
                If Not String.IsNullOrEmpty(_fileID) Then
                    siiq.SetAttribute("fileid", _fileID)
                End If

                If Not String.IsNullOrEmpty(_parentHash) Then
                    siiq.SetAttribute("phash", _parentHash)
                End If
            End If

            If isEncrypt Then
                siiq.SetAttribute("enckey", _encKey)
                siiq.SetAttribute("encfilesize", New FileInfo(EncFileName).Length)
            End If

            ' "serverfirst" is added to interactive sends when the server-side save option is on.
            ' Silent sends and forwards never carry it.
            If SAVE_FILE_ON_SERVER AndAlso Not SilentMode AndAlso IsForwardMessage = False Then
                siiq.SetAttribute("serverfirst", "1")
            End If
            RaiseFileSizeChange(CStr(_fileLength))
            If Cancelled Then
                Return
            End If

            ' Group offers wait 60 s for an answer and direct offers 30 s; drive files get no
            ' timer. StartTimer can still decline, for example for a client update.
            If Not _isDriveFile Then
                StartTimer(IIf(Me._isGroupFile, 60000, 30000), False)
            End If

            ' siiq.Id equals _sId, and the answer carrying that id is routed to SiIqResult.
            XMPPCON.IqGrabber.SendIq(siiq, New IqCB(AddressOf SiIqResult), Nothing)
            RaiseStatusChange("Waiting")
        Catch ex As Exception
            Common.Func.LogData("SendSiIq", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the answer to the offer. On a result, it adopts the receiver's encryption and
    ''' offline flags and, if bytestreams were chosen, offers stream hosts. On an error carrying an
    ''' error element, it closes the transfer. Forbidden or NotAcceptable also set Cancelled, so the
    ''' log says "cancelled sent" rather than "file sent".
    ''' </summary>
    Private Sub SiIqResult(ByVal sender As Object, ByVal iq As protocol.client.IQ, ByVal [data] As Object)
        EndTimer()
        If iq.Type = protocol.client.IqType.result Then
            If iq.HasAttribute("enc") Then
                _isEncFile = iq.GetAttribute("enc").Equals("1")
            End If

            If iq.HasAttribute("offline") Then
                _isOffline = CType(iq.GetAttribute("offline"), Boolean)
            End If
            Dim si As advanced.SI = TryCast(iq.SelectSingleElement(GetType(advanced.SI)), advanced.SI)
            If Not si Is Nothing Then
                Dim fn As advanced.FeatureNeg = si.FeatureNeg
                If SelectedByteStream(fn) Then
                    SendStreamHosts()
                End If
            End If
        ElseIf iq.Type = protocol.client.IqType.error Then
            Dim errorC As protocol.client.Error = iq.Error
            If Not errorC Is Nothing Then

                Select Case errorC.Code
                    Case protocol.client.ErrorCode.Forbidden, protocol.client.ErrorCode.NotAcceptable
                        Cancelled = True
                End Select
                CloseFile()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Tells the receiver where to fetch the stream. Direct transfers list this client's Jid with
    ''' FILE_SERVER_IP and FILE_SERVER_PORT, and a configured proxy is added as well. The 60 s timer
    ''' is skipped for group and silent transfers.
    ''' </summary>
    Private Sub SendStreamHosts()
        Try
            StartTimer(60000, True)
            Dim siiq As New advanced.ByteStreamIq
            siiq.To = _to
            siiq.Type = protocol.client.IqType.set
            siiq.Query.Sid = _sId

            If _isChatRoom Then
                siiq.SetAttribute(CHAT_ROOM, "1")

                If _isRemoteServer Then
                    siiq.SetAttribute("remoteserver", "1")
                End If
            End If

            If _isOffline Then
                siiq.SetAttribute("offline", _isOffline)
            End If

            siiq.SetAttribute("enc", IIf(_isEncFile, "1", "0"))

            If Not String.IsNullOrEmpty(_destUsers) Then
                siiq.SetAttribute("dest", _destUsers)
            End If

            If IsDownloadFile AndAlso Not String.IsNullOrEmpty(_sessionID) Then
                siiq.SetAttribute("sid", _sessionID)
            End If

            If Not _isGroupFile Then
                siiq.Query.AddStreamHost(XMPPCON.MyJid, FILE_SERVER_IP, FILE_SERVER_PORT)
            End If

            If Not String.IsNullOrEmpty(XMPPCON.StreamHost) Then
                siiq.Query.AddStreamHost(XMPPCON.StreamerJID, XMPPCON.StreamHost, XMPPCON.StreamPort)
            End If

            XMPPCON.IqGrabber.SendIq(siiq, New IqCB(AddressOf SendStreamHostsResult), Nothing)
        Catch ex As Exception
            Client.Func.AppendFile("SendStreamHosts", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The receiver names the host it connected to. If that is this client, data goes through the
    ''' router already holding the peer's connection; if it is the proxy, this side connects there
    ''' itself. A transfer that already timed out, was cancelled or found no devices is left alone.
    ''' </summary>
    Private Sub SendStreamHostsResult(ByVal sender As Object, ByVal iq As protocol.client.IQ, ByVal [data] As Object)
        Try
            EndTimer()
            If iq.Type = protocol.client.IqType.result Then
                Dim bs As advanced.ByteStream = TryCast(iq.Query, advanced.ByteStream)
                If Not bs Is Nothing Then
                    Dim usedsh As Jid = bs.StreamHostUsed.Jid
                    If Not usedsh Is Nothing Then

                        If TimeOut OrElse Cancelled OrElse NoDevicesFound Then
                            Return
                        End If

                        Dim jidStr As String = usedsh.ToString
                        If jidStr = XMPPCON.MyJid.ToString Then

                            ' Without a connection from the peer, the transfer is closed as timed
                            ' out. Otherwise a 30 s timer starts and the first chunk is sent
                            ' directly.
                            If Not _iFileRouter.HasConnection() Then
                                TimerElapsed(Nothing, Nothing)
                            Else
                                StartTimer(False)
                                SendFile(Nothing)
                            End If
                        ElseIf jidStr = XMPPCON.StreamerJID.ToString Then
                            ConnectToServer()
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Client.Func.AppendFile("SendStreamHostsResult", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sender's path through the proxy: it picks the SSL or plain router and connects using _hash
    ''' as the key. Once connected, ActivateBytestream starts the chunk pump, and a disconnect goes
    ''' to proxySocks_OnDisconnect.
    ''' </summary>
    Private Sub ConnectToServer()
        Try

            SetFileRouter(XMPPCON.IsSSLStreamFile)

            Dim serverHost As String = XMPPCON.StreamHost

            If String.IsNullOrEmpty(serverHost) Then
                serverHost = XMPPCON.ServerIP
            End If

            ' When ModCommon.IsLatestServer is true, the router's Sent event drives SentFile;
            ' otherwise its Received event does. The next chunk follows whichever event the server
            ' produces per chunk.
            If ModCommon.IsLatestServer() Then
                AddHandler _iFileRouter.Sent, AddressOf SentFile
            Else
                AddHandler _iFileRouter.Received, AddressOf SentFile
            End If

            AddHandler _iFileRouter.Connected, AddressOf ActivateBytestream
            AddHandler _iFileRouter.Disconnected, AddressOf proxySocks_OnDisconnect

            _iFileRouter.ConnectToServerBySender(serverHost, XMPPCON.StreamPort, _hash)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A proxy disconnect before all bytes were read marks the send as failed unless it was
    ''' cancelled. The socket is closed explicitly only when this instance is receiving.
    ''' </summary>
    Private Sub proxySocks_OnDisconnect(ByVal sender As Object, ByVal e As EventArgs)

        If _bytesTransmitted < _fileLength AndAlso Not Cancelled Then
            Failed = True
        End If
        CloseFile(FType.Equals(Common.FileType.Receive))
    End Sub

    ''' <summary>
    ''' Runs once the proxy connection is up. It marks the connection authenticated, starts a 30 s
    ''' timer, and sends the first chunk on a pool thread so the connect callback returns at once.
    ''' </summary>
    Private Sub ActivateBytestream(ByVal fSocket As Client.OMConnection)
        Try

            fSocket.Authenticated = True
            StartTimer()

            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf SendFile), Nothing)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    Private Sub ActivateBytestreamResult(ByVal sender As Object, ByVal iq As protocol.client.IQ, ByVal dat As Object)

        If iq.Type = protocol.client.IqType.result Then

            RaiseStatusChange("Sending...")
            SendFile(Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Sends one chunk of up to 4,096 bytes per call; the next call comes from SentFile when the
    ''' router reports the chunk, so the file flows one chunk at a time. A Nothing argument opens
    ''' the file (the encrypted copy when encrypting) and starts the clock. Otherwise the open
    ''' stream continues where it stopped.
    ''' </summary>
    Private Sub SendFile(ByVal ar As FileStream)

        Dim attempt As Int16 = 1

        Do
            Try
                Dim b2(4095) As Byte
                Dim b3 As Long
                Dim progress As Double

                If ar Is Nothing Then
                    Dim filepath As String = FileName
                    _startDateTime = DateTime.Now
                    If _isEncFile Then
                        filepath = EncFileName
                    End If
                    _fileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Else
                    _fileStream = ar
                End If

                If _bytesTransmitted = 0 Then
                    RaiseStatusChange("Sending...")
                    _prevProgress = 0
                End If

                b3 = _fileStream.Read(b2, 0, 4096)
                ' The count grows by the bytes read, before they are sent. For a 10,000-byte file,
                ' reads of 4,096, 4,096 and 1,808 bring it to 10,000, and PProgress becomes 100.
                _bytesTransmitted += b3

                progress = (CType(_bytesTransmitted, Double) / CType(_fileLength, Double)) * 100
                PProgress = Math.Truncate(progress)

                If b3 > 0 Then
                    If _iFileRouter.HasConnection Then

                        _iFileRouter.Send(New Client.Message(b2, 0, b3))
                    End If
                Else
                    ' A zero-length read means end of file: the stream is closed and the temporary
                    ' encrypted copy is removed.
                    CloseFileStream()
                    If _isEncFile Then
                        BELREDOR.Common.Func.DeleteFile(EncFileName)
                    End If
                End If
            Catch ex As Exception
                ' Two specific stream errors restart the loop with the file reopened, for at most
                ' three attempts in total. Any other exception closes the transfer.
                Common.Func.LogData(String.Format("SendFile: {0}, {1}, {2}, {3}, {4}, {5}", _sId, _from.ToString, _to.ToString, _hash, FileName, _messageID))
                Common.Func.LogData(ex)
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.Message.Contains("Cannot access a closed file") OrElse ex.Message.Contains("Probable I/O race condition detected while copying memory") Then
                        CloseFileStream()
                        ar = Nothing
                        attempt += 1
                        Continue Do
                    End If
                End If

                CloseFile()
            End Try
            Exit Do
        Loop While attempt <= 3

    End Sub

    ''' <summary>
    ''' Called when the router reports a chunk as handled. It reports progress only when the
    ''' percentage changed, stops the timeout, and pumps the next chunk from the same stream. After
    ''' a cancel, the pump stops.
    ''' </summary>
    Private Sub SentFile()
        If Not Cancelled Then

            If _prevProgress <> PProgress Then
                ThreadFileProgress(PProgress)
                _prevProgress = PProgress
            End If

            EndTimer()
            SendFile(_fileStream)

        End If
    End Sub

    ''' <summary>
    ''' Receiver's acceptance. It records the rename mapping for the message, then either replays a
    ''' stream host IQ that arrived first, or answers the SI offer with a submit form choosing
    ''' bytestreams and waits for the host list. The form answer is sent only when the offer has
    ''' exactly one field and that field lists bytestreams.
    ''' </summary>
    Public Sub Acceptfile()
        Try
            Dim fn As advanced.FeatureNeg = _si.FeatureNeg
            Dim siiq As advanced.SIIq

            If Not fn Is Nothing Then
                Dim data As x.Data
                ' The mapping from offered name to saved name, keyed by message id, records where
                ' the renamed file was written.
                If Not String.IsNullOrEmpty(_messageID) Then
                    Dim messageFileInfo As New MessageFileInfo
                    messageFileInfo.FilePath = GetPath(_createdTime)
                    messageFileInfo.OldFilename = Ffile.Name
                    messageFileInfo.NewFilename = FileName
                    MessageFileCollection.Add(_messageID, messageFileInfo)
                End If

                ' If the sender's host list has already arrived, it is processed now through OnIq
                ' and no SI reply is sent.
                If Not _streamHostIq Is Nothing Then
                    _isAccept = True
                    OnIq(Nothing, _streamHostIq)
                    Return
                Else
                    data = fn.Data
                End If

                If Not data Is Nothing Then
                    Dim fields() As x.Field = data.GetFields
                    If fields.Length = 1 Then
                        Dim opts As New Dictionary(Of String, String)
                        For Each opt As x.Option In fields(0).GetOptions
                            Dim optValue As String = opt.GetValue
                            opts.Add(optValue, optValue)
                        Next

                        If opts.ContainsKey("http://jabber.org/protocol/bytestreams") Then
                            siiq = New advanced.SIIq
                            ' The reply reuses the offer's IQ id and goes back to its sender,
                            ' which is how the sender's SiIqResult is reached.
                            siiq.ID = _siIq.ID
                            siiq.To = _siIq.From

                            siiq.Type = protocol.client.IqType.result

                            If _isGroupFile Then
                                siiq.SetAttribute("hash", _hash)
                            End If

                            If _isOffline Then
                                siiq.SetAttribute("offline", _isOffline)
                            End If

                            If _isChatRoom Then
                                siiq.SetAttribute(CHAT_ROOM, "1")
                            End If

                            If _isEncFile Then
                                siiq.SetAttribute("enc", "1")
                            End If

                            If Not String.IsNullOrEmpty(_sessionID) Then
                                siiq.SetAttribute("sid", _sessionID)
                            End If

                            siiq.SI.ID = _si.ID

                            siiq.SI.FeatureNeg = New advanced.FeatureNeg
                            Dim formData As New x.Data
                            formData.Type = x.XDataFormType.submit

                            Dim fValue As New x.Field
                            fValue.Var = "stream-method"
                            fValue.AddValue("http://jabber.org/protocol/bytestreams")
                            formData.AddField(fValue)

                            siiq.SI.FeatureNeg.Data = formData
                            _isAccept = True

                            ' Waits for the host list with the 30 s timer, which is skipped for
                            ' group and silent transfers.
                            StartTimer(True)

                            XMPPCON.Send(siiq)

                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData("Acceptfile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared IQ handler: every subscribed transfer sees every IQ, so only bytestream queries whose
    ''' Sid matches this transfer are taken. The "received" attribute is set on the IQ object.
    ''' Before acceptance, the latest match is kept for Acceptfile.
    ''' </summary>
    Public Sub OnIq(ByVal sender As Object, ByVal iq As protocol.client.IQ)
        If (Not iq.Query Is Nothing AndAlso iq.Query.GetType() Is GetType(advanced.ByteStream)) Then
            Dim bs As advanced.ByteStream = TryCast(iq.Query, advanced.ByteStream)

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
    ''' Turns the sender's host list into a queue to try. Hosts whose IP is in the exception list
    ''' are skipped, the rest are pinged, and unreachable ones are added to the exception list.
    ''' Proxy entries are left out because this client's own proxy entry, marked "ssl" when SSL
    ''' streams are on, is appended last. For example, hosts A (answers ping), B (no answer) and the
    ''' proxy give the queue A, proxy, with B's IP remembered.
    ''' </summary>
    Private Sub HandleStreamHost(ByVal bs As advanced.ByteStream, ByVal iq As protocol.client.IQ)
        Try
            If Not bs Is Nothing Then
                Dim shs() As StreamHost = bs.GetStreamHosts()
                Dim myStreamHost As New StreamHost
                myStreamHost.Jid = XMPPCON.StreamerJID
                myStreamHost.Host = XMPPCON.ServerIP
                myStreamHost.Port = XMPPCON.StreamPort
                If XMPPCON.IsSSLStreamFile Then
                    myStreamHost.SetAttribute("ssl", 1)
                End If

                ' A sender that ended up not encrypting reports enc="0", and the expected length
                ' then reverts to the plain size from the offer.
                If _isEncFile AndAlso iq.HasAttribute("enc") AndAlso iq.GetAttribute("enc") = "0" Then
                    _isEncFile = False
                    _fileLength = Ffile.Size
                    _fileFullSize = BELREDOR.Common.Func.HRSize(_fileLength)
                End If

                _streamHostIq = iq
                _streamHostQueue.Clear()

                Dim ipAdd As String

                For Each sh As StreamHost In shs
                    ipAdd = sh.Host

                    If ipAdd IsNot Nothing Then
                        If Not ExceptionIPCollection.CheckIPExists(ipAdd) Then
                            If BELREDOR.Common.Func.NetPing(ipAdd) = True Then
                                If sh.Jid.Bare <> XMPPCON.StreamerJID.Bare Then
                                    _streamHostQueue.Enqueue(sh)
                                End If
                            Else
                                ExceptionIPCollection.Add(ipAdd)
                            End If
                        End If
                    End If
                Next

                ' Interactive direct transfers between two resources of the same account skip the
                ' peer hosts and use only the proxy.
                If Not _isGroupFile AndAlso Not SilentMode AndAlso Not _isOffline AndAlso Not _to Is Nothing AndAlso _to.BareJid.Bare = _from.BareJid.Bare Then
                    _streamHostQueue.Clear()
                End If

                If myStreamHost IsNot Nothing OrElse _streamHostQueue.Count = 0 Then
                    _streamHostQueue.Enqueue(myStreamHost)
                End If

                ' Starts the first attempt. When more hosts remain, interactive direct transfers
                ' get a 3 s timer that drops an attempt that has not connected, so the disconnect
                ' handler moves on to the next host.
                NextSocksConnection()

                If _streamHostQueue.Count > 0 AndAlso Not _isGroupFile AndAlso Not SilentMode Then
                    StartTimer(3000, True, True)
                End If

            End If


        Catch ex As Exception
            Common.Func.LogData("HandleStreamHost", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the next receiving connection; sending instances never use the queue. The connection
    ''' string starts with the transfer hash. Online transfers append the receiver, display name,
    ''' sender, sender key, original name, new hash, chatroom flag, encryption key (or empty) and
    ''' message id, joined by "||". Offline transfers send only the hash and receiver, for example
    ''' "h1||42@host".
    ''' </summary>
    Private Sub NextSocksConnection()
        Try
            If FType = Common.FileType.Send OrElse _streamHostQueue Is Nothing OrElse _streamHostQueue.Count = 0 Then
                Return
            End If

            _streamHost = _streamHostQueue.Dequeue()
            If _streamHost IsNot Nothing Then
                Dim connectionHash As String = _hash
                Dim key As String
                ' The sender key is the sender's bare Jid for direct transfers and the resource
                ' for group ones. In a conference room that is not a chatroom, the resource is
                ' treated as a user name and resolved to that user's key, or empty when the user
                ' is unknown.
                If _isGroupFile Then
                    key = _from.Resource
                    If Not Me.IsChatRoom AndAlso Not _from.ToString.Contains("@groupfile.") Then
                        Dim grpUser As UserInfo = BELREDOR.User.UserServices.GetUserByName(key)
                        If grpUser IsNot Nothing Then
                            key = grpUser.Key
                        Else
                            key = String.Empty
                        End If
                    End If
                Else
                    key = _from.Bare
                End If

                If Not _isOffline Then
                    connectionHash = String.Format("{0}||{1}||{2}||{3}||{4}||{5}||{6}||{7}||{8}||{9}", connectionHash, _to.Bare, XMPPCON.Displayname, _from.ToString, key, _orgFileName, _newHash, CBit(Me.IsChatRoom), IIf(_isEncFile, _encKey, ""), _messageID)
                Else
                    connectionHash = String.Format("{0}||{1}", connectionHash, _to.Bare)
                End If

                ' The router type follows the host: the "ssl" attribute, set only on this client's
                ' own proxy entry, selects the SSL router.
                SetFileRouter(_streamHost.HasAttribute("ssl"))

                AddHandler _iFileRouter.Connected, AddressOf Me.m_s5Sock_OnConnect
                AddHandler _iFileRouter.Received, AddressOf Me.m_s5Sock_OnReceive
                AddHandler _iFileRouter.Disconnected, AddressOf Me.m_s5Sock_OnDisconnect
                AddHandler _iFileRouter.ErrorConnection, AddressOf Me.m_s5Sock_OnDisconnect

                _iFileRouter.ConnectToServerByReceiver(_streamHost.Host, _streamHost.Port, connectionHash)
            End If

        Catch ex As Exception
            Common.Func.LogData("NextSocksConnection - " + _streamHost.Host, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The receiving connection is up: this opens the target file and tells the sender which host
    ''' was used. Encrypted data goes to a temporary file, with any stale copy deleted first; plain
    ''' data goes straight to the dated folder. FileMode.Create truncates an existing file of that
    ''' name. The 30 s timer starts even if opening failed.
    ''' </summary>
    Private Sub m_s5Sock_OnConnect(ByVal sender As OMConnection)

        Try
            EndTimer()
            sender.Authenticated = True

            _startDateTime = DateTime.Now

            Dim fullFolderPath As String = GetPath(CType(CreatedTime, DateTime))
            System.IO.Directory.CreateDirectory(fullFolderPath)

            Dim fullPath As String

            If _isEncFile Then
                System.IO.Directory.CreateDirectory(TEMP_PATH)
                fullPath = Path.Combine(TEMP_PATH, FileName)

                BELREDOR.Common.Func.DeleteFile(fullPath)

            Else
                fullPath = Path.Combine(fullFolderPath, FileName)

            End If
            _fileStream = New FileStream(fullPath, FileMode.Create)
            ' Set before replying, so any later disconnect is treated as the end of the data
            ' rather than as a host to skip.
            _isConnected = True

            SendStreamHostUsedResponse(_streamHost, _streamHostIq)

        Catch ex As Exception
            Common.Func.LogData("m_s5Sock_OnConnect", ex)
        End Try
        StartTimer()
    End Sub

    ''' <summary>
    ''' Answers the parked stream host IQ, by its id, with the host used and the hash. Group
    ''' transfers also send this receiver's new hash.
    ''' </summary>
    Private Sub SendStreamHostUsedResponse(ByVal sh As StreamHost, ByVal iq As protocol.client.IQ)

        Try
            Dim siIq As New advanced.ByteStreamIq(protocol.client.IqType.result) With {.To = _from}
            siIq.ID = iq.ID
            siIq.Query.StreamHostUsed = New StreamHostUsed(sh.Jid)
            siIq.SetAttribute("hash", _hash)

            If _isGroupFile AndAlso Not String.IsNullOrEmpty(_newHash) Then
                siIq.SetAttribute("newhash", _newHash)
            End If

            If _isOffline Then
                siIq.SetAttribute("offline", _isOffline)
            End If

            If _isChatRoom Then
                siIq.SetAttribute(CHAT_ROOM, "1")
            End If

            XMPPCON.Send(siIq)

        Catch ex As Exception
            Common.Func.LogData("SendStreamHostUsedResponse", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends each incoming chunk and restarts the inactivity timer. Once the count reaches the
    ''' expected length, the stream is closed, the data decrypted if needed, and the transfer closed
    ''' and logged. The callbacks matching the transfer's flags then receive the full path.
    ''' </summary>
    Private Sub m_s5Sock_OnReceive(ByVal sender As Object, ByVal data() As Byte)
        Try
            ResetTimer()

            If _bytesTransmitted = 0 Then
                _prevProgress = 0
                RaiseStatusChange("Receiving...")
            End If

            If _fileStream Is Nothing Then
                CloseFile()
            Else

                If _fileStream.CanWrite Then
                    _fileStream.Write(data, 0, data.Length)
                End If
                _bytesTransmitted += data.Length

                ' For 10,000 bytes, chunks of 4,096, 4,096 and 1,808 give 40, 81 and 100, each
                ' raising FileProgress once.
                If _fileLength > 0 Then
                    Dim progress As Double = (CType(_bytesTransmitted, Double) / CType(_fileLength, Double)) * 100

                    PProgress = Math.Truncate(progress)

                    If _prevProgress <> PProgress Then

                        ThreadFileProgress(PProgress)
                        _prevProgress = PProgress
                    End If
                End If

                ' The stream must be closed before DecryptFile, because decryption reads the
                ' temporary file back whole.
                If _bytesTransmitted >= _fileLength Then
                    _isCompleted = True

                    CloseFileStream()

                    If _isEncFile Then
                        DecryptFile()
                    End If
                    CloseFile()
                    If _updateClient Then
                        If Not _updateClientEvent Is Nothing Then
                            _updateClientEvent.Invoke(Me.GetFullPath)
                        End If
                    End If

                    If _isDownloadLogs Then

                        If Not _downloadLogsDelegate Is Nothing Then
                            _downloadLogsDelegate.Invoke(Me.GetFullPath, _isViewCentralLog, _from, _remainingFilesCount, _isReportLog, _pluginID)
                        End If
                    End If

                    RaiseDownloadOfflineFileDelegate()

                    If _isDownloadProfile Then
                        If Not _downloadProfileDelegate Is Nothing Then
                            _downloadProfileDelegate.Invoke(Me.GetFullPath)
                        End If
                    End If


                    If _isDownloadRoomProfile Then
                        If Not _downloadRoomProfileDelegate Is Nothing Then
                            _downloadRoomProfileDelegate.Invoke(Me.GetFullPath)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Common.Func.LogData("m_s5Sock_OnReceive", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called both on completion and from CloseFile after an incomplete offline download, so the
    ''' callback hears of both outcomes with the expected path.
    ''' </summary>
    Private Sub RaiseDownloadOfflineFileDelegate()
        Try
            If _isDownloadOfflineFile Then
                If Not _downloadOfflineFileDelegate Is Nothing Then
                    _downloadOfflineFileDelegate.Invoke(Me.GetFullPath)
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sending: a short count marks failure unless cancelled, and the transfer closes without
    ''' touching the socket. Receiving before a connection was made: the host's IP goes on the
    ''' exception list unless it is the server's, and the next host is tried; with an empty queue
    ''' nothing further happens. Receiving after connecting: a short count closes the transfer as
    ''' failed, while a complete one was already closed by m_s5Sock_OnReceive.
    ''' </summary>
    Private Sub m_s5Sock_OnDisconnect(ByVal sender As Object, ByVal e As EventArgs)
        Try

            EndTimer()
            System.Console.WriteLine("m_s5Sock_OnDisconnect: " & Now)

            CloseFileStream()
            If FType = Common.FileType.Send Then
                If _bytesTransmitted < _fileLength AndAlso Not Cancelled Then
                    Failed = True
                End If
                CloseFile(False)
            Else
                If Not _isConnected Then

                    If Not Cancelled Then
                        If Not _streamHost Is Nothing AndAlso _streamHost.Host <> XMPPCON.ServerIP Then
                            ExceptionIPCollection.Add(_streamHost.Host)
                        End If

                        NextSocksConnection()

                    End If
                Else

                    If _bytesTransmitted < _fileLength Then
                        If _bytesTransmitted < _fileLength AndAlso Not Cancelled Then
                            Failed = True
                        End If
                        CloseFile()
                    End If

                End If
            End If

        Catch ex As Exception
            Common.Func.LogData("m_s5Sock_OnDisconnect", ex)

        End Try
    End Sub

#Region "End File Streaming"

    ''' <summary>
    ''' Ends the transfer for every outcome. It can be reached several times (timer, disconnect,
    ''' cancel, completion), and the registry check together with _isWrittenLog keeps the event and
    ''' the log row to one each.
    ''' </summary>
    Public Sub CloseFile(Optional ByVal closeSocketConnection As Boolean = True)
        Try

            Dim isDeleteOrgFile As Boolean
            ' Incomplete silent receives that have a message id and a folder, and are not retries
            ' or downloads, are recorded as failed under their original name. Their rename mapping
            ' is removed and the partial file deleted. Any other close clears a failed record for
            ' the same message and name.
            If _bytesTransmitted < _fileLength AndAlso SilentMode AndAlso FType = Common.FileType.Receive AndAlso Not IsRetryFile AndAlso Not IsDownloadFile _
                AndAlso Not String.IsNullOrEmpty(MessageID) AndAlso Not String.IsNullOrEmpty(_customFolder) Then
                Dim fgroup As Jid = _from
                Dim fMailType As String = _mailType

                If _isGroupFile Then
                    fgroup = New Jid(_from.Resource)
                End If
                ' _customFolder is non-empty on this path, so an empty mail type becomes "M".
                If String.IsNullOrEmpty(fMailType) Then
                    If Not String.IsNullOrEmpty(_customFolder) Then
                        fMailType = "M"
                    Else
                        fMailType = "A"
                    End If
                End If
                FailedFileActions.AddFailedFile(MessageID, OrgFileName, fgroup, _customFolder, fMailType)
                MessageFileCollection.RemoveMessageFile(MessageID, OrgFileName)
                isDeleteOrgFile = True
                System.Console.WriteLine("_bytesTransmitted: " & _bytesTransmitted & "_fileLength: " & _fileLength)
            Else
                FailedFileActions.RemoveFailedFile(MessageID, OrgFileName)
            End If

            CloseFileStream()

            RemoveHandler XMPPCON.OnIq, AddressOf OnIq

            ' Disconnect handlers on the sending side pass False, so only a live connection is
            ' closed here.
            If closeSocketConnection AndAlso Not _iFileRouter Is Nothing AndAlso _iFileRouter.HasConnection Then
                _iFileRouter.CloseConnection()
            End If

            EndTimer()

            If isDeleteOrgFile Then
                If System.IO.File.Exists(Me.GetFullPath) Then
                    System.IO.File.Delete(Me.GetFullPath)
                End If
            End If

            ' Only the first close finds the hash registered, so FileCompleted is raised once.
            ' RemoveFromCollection removes the entry without raising it.
            If Not _hash Is Nothing AndAlso Util.FileForms.Contains(_hash) Then
                Util.FileForms.Remove(_hash)
                RaiseEvent FileCompleted(Me)
            End If

            ' Without an authenticated XMPPCON, nothing is logged and no callback runs.
            If (Not XMPPCON.Authenticated) Then

                Exit Sub
            End If

            SaveLog()

            _isWrittenLog = True

            ' An offline download that stopped short still reports to its callback.
            If _isDownloadOfflineFile AndAlso _bytesTransmitted < _fileLength AndAlso FType = Common.FileType.Receive Then
                RaiseDownloadOfflineFileDelegate()
            End If

            ' A failed report-log receive notifies the log callback with an empty path.
            If Failed AndAlso _isReportLog Then
                If Not _downloadLogsDelegate Is Nothing Then
                    _downloadLogsDelegate.Invoke(String.Empty, _isViewCentralLog, _from, _remainingFilesCount, _isReportLog, _pluginID)
                End If
            End If


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the transfer from the registry and stops IQ handling, without closing streams, logging
    ''' or raising FileCompleted.
    ''' </summary>
    Public Sub RemoveFromCollection()
        Try

            If Not _hash Is Nothing AndAlso Util.FileForms.Contains(_hash) Then
                Util.FileForms.Remove(_hash)
            End If

            RemoveHandler XMPPCON.OnIq, AddressOf OnIq

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes and unregisters the transfer stored under the save key; used when a retry or download
    ''' replaces an earlier attempt.
    ''' </summary>
    Private Sub RemovePrevFile()
        Try

            If Util.FileForms.ContainsKey(_saveHash) Then
                CType(Util.FileForms(_saveHash), FileTransfer).CloseFile()
                Util.FileForms.Remove(_saveHash)
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Progress is raised on a pool thread so handlers do not block the socket callbacks.
    ''' RaiseFileProgress reports PProgress as it stands when the work item runs, which may be newer
    ''' than the queued value.
    ''' </summary>
    Private Sub ThreadFileProgress(ByVal progress As Integer)
        Try

            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf RaiseFileProgress), progress)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    Private Sub RaiseFileProgress(ByVal progress As Integer)
        Try
            RaiseEvent FileProgress(PProgress)
        Catch ex As Exception
            Common.Func.LogData(ex)

        End Try
    End Sub

    Private Sub RaiseStatusChange(ByVal status As String)
        RaiseEvent FileStatus(status)
    End Sub

    Private Sub RaiseFileSizeChange(ByVal fSize As String)
        RaiseEvent FileSize(fSize)
    End Sub

#Region "File Management"

    ''' <summary>
    ''' Resolves the folder for this transfer. The root is RECEIVED_PATH, or TEMP_APPDATA_PATH when
    ''' local storage is off. Under it comes "Received Files", plus a "yyyyMM" subfolder created
    ''' when month-wise saving is on. The month comes from the argument, else the stored creation
    ''' time, else the current time. A custom folder replaces all this, but only if it stays inside
    ''' the root.
    ''' </summary>
    Private Function GetPath(Optional ByVal dateCreated As DateTime = #1/1/1900#) As String
        Dim fullPath As String
        Dim monthyyyy As String
        Dim rootFolder As String = RECEIVED_PATH

        If Not ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL Then
            rootFolder = TEMP_APPDATA_PATH
        End If

        If SAVE_MONTHWISE Then
            If dateCreated.Year <= 1900 Then
                If _createdTime.Year > 1900 Then
                    dateCreated = _createdTime
                Else
                    dateCreated = Now
                End If
            End If

            monthyyyy = dateCreated.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)
            fullPath = System.IO.Path.Combine(rootFolder, "Received Files")
            fullPath = System.IO.Path.Combine(fullPath, monthyyyy)
            If Not Directory.Exists(fullPath) Then
                System.IO.Directory.CreateDirectory(fullPath)
            End If

        Else
            fullPath = System.IO.Path.Combine(rootFolder, "Received Files")
        End If

        If Not String.IsNullOrEmpty(_customFolder) Then
            Dim customPath As String = System.IO.Path.Combine(rootFolder, _customFolder)
            If IsInsideFolder(rootFolder, customPath) Then
                fullPath = customPath
            End If
        End If

        Return fullPath

    End Function

    ''' <summary>
    ''' Normalizes both paths and checks, case-insensitively, that the candidate starts with the
    ''' base plus a separator. The separator stops "C:\Data" from matching "C:\DataX", and the base
    ''' itself does not count as inside. For example, "C:\Root\..\Other" resolves to "C:\Other" and
    ''' fails against base "C:\Root". An empty base means the current directory.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim separators() As Char = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
        Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder)).TrimEnd(separators) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(candidate).TrimEnd(separators)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Path.Combine returns its second part unchanged when that part is rooted, so a FileName
    ''' already holding a full path comes back as is.
    ''' </summary>
    Public Function GetFullPath(Optional ByVal createdtime As DateTime = #1/1/1900#) As String
        Return Path.Combine(GetPath(createdtime), FileName)
    End Function

    Public Function GetFileSize() As String
        Return _fileFullSize
    End Function

#End Region

#Region "User Triggers"

    ''' <summary>
    ''' Lets the user pick a destination for the received file and moves it there. Move errors are
    ''' shown to the user with their stack trace.
    ''' </summary>
    Public Sub MoveReceivedFile()
        Try

            sfdMoveFile = New SaveFileDialog
            Dim fpath As String = GetPath()
            Dim se As String = System.IO.Path.GetExtension(System.IO.Path.Combine(fpath, FileName))
            sfdMoveFile.Filter = "All files (*.*) |*.*"
            sfdMoveFile.FilterIndex = 2
            sfdMoveFile.RestoreDirectory = True
            sfdMoveFile.FileName = System.IO.Path.GetFileName(FileName)
            If (sfdMoveFile.ShowDialog() = DialogResult.OK) Then
                Try
                    System.IO.File.Move(System.IO.Path.Combine(fpath, FileName), sfdMoveFile.FileName)
                    BELREDOR.Common.Func.DeleteFile(System.IO.Path.Combine(fpath, FileName))
                Catch ex As Exception
                    MessageBox.Show(ex.StackTrace)
                End Try

            End If
        Catch ex As Exception
            Common.Func.LogData(ex)

        End Try
    End Sub

    Public Sub OpenReceivedFile()
        Try
            Process.Start(System.IO.Path.Combine(GetPath(), FileName))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to the undated "Received Files" folder under RECEIVED_PATH when the file is not
    ''' where GetPath points, then opens Explorer with the file selected.
    ''' </summary>
    Public Sub ShowInFolder()
        Try
            Dim rootFolder As String = GetPath()
            If Not System.IO.File.Exists(Path.Combine(rootFolder, FileName)) Then
                rootFolder = Path.Combine(RECEIVED_PATH, "Received Files")
            End If

            Dim param As String = "/select, """ & System.IO.Path.Combine(rootFolder, FileName) & """"
            Process.Start("explorer.exe", param)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks a free name in the current folder by appending a counter. An existing "(n)" suffix is
    ''' removed first, then "(1)", "(2)" and so on are tried; after 50 tries a timestamp replaces
    ''' the number. For example, with "report(3).pdf" taken, "report(1).pdf" is tried next. When the
    ''' name is taken, FileName becomes a bare name.
    ''' </summary>
    Private Sub CheckFilename()
        Dim cnt As Int16 = 0
        Dim withoutExtension As String
        Dim extension As String
        Dim newFilename As String = FileName
        Dim folder = GetPath()
        Dim fullPath = System.IO.Path.Combine(folder, FileName)

        withoutExtension = System.IO.Path.GetFileNameWithoutExtension(fullPath)
        extension = System.IO.Path.GetExtension(fullPath)
        If System.IO.File.Exists(fullPath) Then
            Dim nameMatch As Match = Regex.Match(withoutExtension, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)

            If nameMatch.Success Then
                withoutExtension = nameMatch.Groups("Filename").Value
            End If

            Do
                cnt = cnt + 1
                If cnt > 50 Then
                    newFilename = String.Format("{0}({1}){2}", withoutExtension, Now.ToString("yyyyMMddhhmmss", System.Globalization.CultureInfo.InvariantCulture), extension)
                Else
                    newFilename = String.Format("{0}({1}){2}", withoutExtension, cnt, extension)
                End If

            Loop While System.IO.File.Exists(System.IO.Path.Combine(folder, newFilename))
        End If
        FileName = newFilename
    End Sub

    ''' <summary>
    ''' Removes a "(n)" counter before the extension so renamed copies compare equal. For example,
    ''' "photo (2).jpg" gives "photo.jpg" because the leftover space is trimmed. Names without a
    ''' counter come back unchanged.
    ''' </summary>
    Private Function GetOrgFileName(ByVal name As String) As String
        Dim res As String = name
        Dim fn As Match = Regex.Match(name, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)

        If fn.Success Then
            res = fn.Groups("filename").Value.Trim & IO.Path.GetExtension(name)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Cancelled is set first, so the log records "cancelled received" and the disconnect handlers
    ''' do not mark the transfer failed.
    ''' </summary>
    Public Sub CancelReceivingFile()
        Try

            Cancelled = True

            RejectFile()
            CloseFile()

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the original offer's sender with a not-acceptable error using id _sId, which equals
    ''' the offer's SI id, and "filekey" set to the hash. On the sending side, SiIqResult treats
    ''' NotAcceptable as a cancel.
    ''' </summary>
    Private Sub RejectFile()

        Try
            Dim siiq As New protocol.client.IQ

            siiq.To = _siIq.From

            siiq.ID = _sId
            siiq.Type = protocol.client.IqType.error
            Dim ErrorRef As New protocol.client.Error(protocol.client.ErrorCondition.not_acceptable)
            ErrorRef.Code = protocol.client.ErrorCode.NotAcceptable
            ErrorRef.Type = protocol.client.ErrorType.modify

            siiq.Error = ErrorRef
            siiq.SetAttribute("filekey", _hash)

            If _isOffline Then
                siiq.SetAttribute("offline", _isOffline)
            End If

            If _isChatRoom Then
                siiq.SetAttribute(CHAT_ROOM, "1")
            End If

            XMPPCON.Send(siiq)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a forbidden error to the receiver with the transfer hash and, for multi-user sends,
    ''' the destination list. It then marks the transfer cancelled and closes it.
    ''' </summary>
    Public Sub CancelSendingFile()
        Try
            Dim siiq As New protocol.client.IQ
            siiq.From = _from
            siiq.To = _to

            siiq.ID = _sId
            siiq.Type = protocol.client.IqType.error
            Dim ErrorRef As New protocol.client.Error(protocol.client.ErrorCondition.forbidden)
            ErrorRef.Code = protocol.client.ErrorCode.Forbidden
            ErrorRef.Type = protocol.client.ErrorType.Cancel

            siiq.Error = ErrorRef
            siiq.SetAttribute("filekey", _hash)

            If _isOffline Then
                siiq.SetAttribute("offline", _isOffline)
            End If

            If _isChatRoom Then
                siiq.SetAttribute(CHAT_ROOM, "1")
            End If

            If Not String.IsNullOrEmpty(_destUsers) Then
                siiq.SetAttribute("dest", _destUsers)
            End If

            XMPPCON.Send(siiq)
            Cancelled = True

            CloseFile()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function IsForm(ByVal fn As advanced.FeatureNeg) As Boolean
        Dim response As Boolean = False
        Try

            If Not fn Is Nothing AndAlso Not fn.Data Is Nothing AndAlso fn.Data.Type = XDataFormType.form Then
                response = True
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
        Return response

    End Function

    ''' <summary>
    ''' True when any field is "stream-method" with the bytestreams value, the only method this
    ''' class offers.
    ''' </summary>
    Private Function SelectedByteStream(ByVal fn As advanced.FeatureNeg) As Boolean
        Try

            If Not fn Is Nothing Then
                Dim data As x.Data = fn.Data
                If Not data Is Nothing Then

                    For Each field As x.Field In data.GetFields
                        If Not field Is Nothing AndAlso (field.Var = "stream-method") AndAlso field.GetValue = "http://jabber.org/protocol/bytestreams" Then

                            Return True

                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
        Return False
    End Function


#End Region

#Region "Bytes Per Second"

    ''' <summary>
    ''' Average rate since _startDateTime, which is set when the first chunk is read or when the
    ''' receiving connection opens.
    ''' </summary>
    Private Function GetBytePerSecond() As Long
        Dim durationNow As TimeSpan = DateTime.Now - _startDateTime
        GetBytePerSecond = CLng(Fix(_bytesTransmitted / durationNow.TotalSeconds))
    End Function

    Private Function GetHRByteRateString() As String
        Dim duration As TimeSpan = DateTime.Now - _startDateTime
        Dim byteRateString As String

        If duration.TotalSeconds <> 0 Then
            byteRateString = BELREDOR.Common.Func.HRSize(Convert.ToInt64(_bytesTransmitted / duration.TotalSeconds)) + "/s"
        Else
            byteRateString = BELREDOR.Common.Func.HRSize(0) + "/s"
        End If

        Return byteRateString
    End Function

    ''' <summary>
    ''' Remaining bytes divided by the average rate. For example, 6,000,000 bytes left at 100,000
    ''' B/s gives 60 s, shown as "00h 01m 00s". A zero rate gives zero.
    ''' </summary>
    Private Function GetHRRemainingTime() As String
        Dim numCalc As Single = 0
        Dim totalLength As Single = _fileLength
        Dim totalTransferred As Single = _bytesTransmitted
        Dim byteRate As Single = Me.GetBytePerSecond
        Dim sb As New StringBuilder

        If byteRate <> 0 Then
            numCalc = (totalLength - totalTransferred) / byteRate
        End If

        Dim calcSpan As TimeSpan = TimeSpan.FromSeconds(numCalc)
        Return String.Format("{0:00}h {1:00}m {2:00}s", calcSpan.Hours, calcSpan.Minutes, calcSpan.Seconds)
    End Function

#End Region

#Region "Help Counting"
    ''' <summary>
    ''' Shared copy of GetOrgFileName's rule, used when matching a requested group file against
    ''' logged attachment names.
    ''' </summary>
    Public Shared Function CountFileName(ByVal filename As String) As String
        Dim res As String = filename
        Dim fn As Match = Regex.Match(filename, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)

        If fn.Success Then
            res = fn.Groups("filename").Value.Trim & IO.Path.GetExtension(filename)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Builds a random key from a cryptographic generator, where each character is a digit or a
    ''' capital letter with equal chance. NextSecure(rand, 9) yields 0 to 8 and NextSecure(rand, 25)
    ''' yields 0 to 24, so digits run from "0" to "8" and letters from "A" to "Y".
    ''' </summary>
    Public Shared Function GetUniqueID(Optional ByVal length As Integer = 16) As String

        Using rand As New System.Security.Cryptography.RNGCryptoServiceProvider
            Dim id(length - 1) As Char
            Dim minValue As Int16 = AscW("0"c)
            Dim maxValue As Int16 = AscW("A"c)
            For i As Integer = 0 To length - 1
                If NextSecure(rand, 2) = 0 Then
                    id(i) = ChrW(NextSecure(rand, 9) + minValue)
                Else
                    id(i) = ChrW(NextSecure(rand, 25) + maxValue)
                End If
            Next i

            Return (New String(id))
        End Using
    End Function

    ''' <summary>
    ''' Reads four random bytes as an unsigned 32-bit value and takes it modulo the bound, giving 0
    ''' to upperBound - 1.
    ''' </summary>
    Private Shared Function NextSecure(ByVal rng As System.Security.Cryptography.RandomNumberGenerator, ByVal upperBound As Integer) As Integer
        Dim randomBytes(3) As Byte
        rng.GetBytes(randomBytes)
        Return CInt(BitConverter.ToUInt32(randomBytes, 0) Mod CUInt(upperBound))
    End Function

#End Region

#Region "Encryption"
    ''' <summary>
    ''' Encrypts the whole source file in memory with _encKey and writes the result to a temporary
    ''' "&lt;hash&gt;_&lt;name&gt;" file under TEMP_PATH. It returns False without encrypting when
    ''' streams use SSL or the file is too large. Read or write errors are logged and also return
    ''' False.
    ''' </summary>
    Private Function EncryptFile() As Boolean
        Try
            Dim fname As String = System.IO.Path.Combine(GetPath(), FileName)
            Dim fInfo As New FileInfo(fname)

            If XMPPCON.IsSSLStreamFile OrElse IsValidEncryptionFile(fInfo.Length) = False Then
                Return False
            End If

            Dim unencBuffer As Byte() = ReadAllBytes(fname)
            Dim encBuffer As Byte()
            Dim key As String = _encKey

            Dim pk As New BELREDOR.Common.Packet("PACKET_SECRET_PLACEHOLDER", key)

            SyncLock _lock
                encBuffer = pk.Pack(unencBuffer)

                If String.IsNullOrEmpty(_messageID) Then
                    _messageID = String.Empty
                End If

                IO.Directory.CreateDirectory(TEMP_PATH)
                EncFileName = IO.Path.Combine(TEMP_PATH, String.Format("{0}_{1}", _hash, System.IO.Path.GetFileName(FileName)))

                ' The old copy is deleted first because WriteAllBytes opens with OpenWrite, which
                ' does not shorten an existing file.
                BELREDOR.Common.Func.DeleteFile(EncFileName)
                WriteAllBytes(EncFileName, encBuffer)
            End SyncLock

            Return True
        Catch ex As Exception
            Common.Func.LogData("EncryptFile", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rounds the size to whole megabytes of 1,048,576 bytes and allows up to 400. For example,
    ''' 400.4 MB rounds to 400 and is encrypted, while 400.6 MB rounds to 401 and is sent plain.
    ''' </summary>
    Private Function IsValidEncryptionFile(ByVal fileSize As Long)
        Dim KB As Int32 = 1024
        Dim MB As Int32 = 1024 * KB
        Dim calculatedSize As Int16 = Math.Round(fileSize / MB, 0)

        If calculatedSize <= 400 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reverse of EncryptFile on the receiving side. It reads the temporary file that
    ''' m_s5Sock_OnConnect created under TEMP_PATH, unpacks it with the key from the offer, writes
    ''' the result into the target folder, and deletes the temporary file.
    ''' </summary>
    Private Sub DecryptFile()
        Try
            Dim fname As String = System.IO.Path.Combine(TEMP_PATH, FileName)

            Dim encBuffer As Byte() = ReadAllBytes(fname)
            Dim unencBuffer As Byte()
            Dim key As String = _encKey
            Dim pk As New BELREDOR.Common.Packet("PACKET_SECRET_PLACEHOLDER", key)


            SyncLock _lock
                unencBuffer = pk.UnPack(encBuffer)
                Dim fileFullPath As String = IO.Path.Combine(GetPath(), FileName)
                WriteAllBytes(fileFullPath, unencBuffer)
            End SyncLock

            BELREDOR.Common.Func.DeleteFile(fname)
        Catch ex As Exception
            Common.Func.LogData("EncryptFile", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Reads a file into one buffer sized to its length. FileShare.ReadWrite allows the file to
    ''' stay open in other handles.
    ''' </summary>
    Public Function ReadAllBytes(ByVal fName As String) As Byte()
        Try
            Dim buffByte As Byte() = Nothing
            Using fStream As New IO.FileStream(fName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ReDim buffByte(fStream.Length - 1)
                fStream.Read(buffByte, 0, fStream.Length)
            End Using
            Return buffByte
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)

        End Try

    End Function

    ''' <summary>
    ''' Rethrows after logging, so EncryptFile's handler sees the failure and returns False.
    ''' </summary>
    Private Sub WriteAllBytes(ByVal fName As String, ByVal b As Byte())
        Try
            Dim fInfo As New IO.FileInfo(fName)
            Using fStream = fInfo.OpenWrite
                fStream.Write(b, 0, b.Length)
            End Using
        Catch ex As Exception
            Common.Func.LogData(ex)
            Throw
        End Try
    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' Default 30 s timeout, used both for acceptance waits and for receive inactivity.
    ''' </summary>
    Public Sub StartTimer(Optional ByVal singleUserOnly As Boolean = False)
        StartTimer(30000, singleUserOnly)
    End Sub


    Public Sub StartTimer(ByVal timerInterval As Long, ByVal singleUserOnly As Boolean)
        Try
            StartTimer(timerInterval, singleUserOnly, False)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a one-shot timer. No timer is created for client updates or for log, offline-file
    ''' and profile downloads, and singleUserOnly calls skip group and silent transfers. The
    ''' streamhost variant drops a pending connection instead of closing the transfer.
    ''' </summary>
    Public Sub StartTimer(ByVal timerInterval As Long, ByVal singleUserOnly As Boolean, ByVal isStreamHostConnection As Boolean)
        Try

            If _updateClient OrElse _isDownloadLogs OrElse _isDownloadOfflineFile OrElse _isDownloadProfile OrElse _isDownloadRoomProfile Then
                Return
            End If

            If singleUserOnly Then
                If _isGroupFile OrElse SilentMode Then
                    Return
                End If
            End If

            _connectionTimer = New System.Timers.Timer

            _connectionTimer.Enabled = True
            _connectionTimer.AutoReset = False

            _connectionTimer.Interval = timerInterval
            If Not isStreamHostConnection Then
                AddHandler _connectionTimer.Elapsed, AddressOf Me.TimerElapsed
            Else
                AddHandler _connectionTimer.Elapsed, AddressOf Me.ReceivingConnectionTimeout
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    Public Sub EndTimer()
        Try

            If Not _connectionTimer Is Nothing Then
                _connectionTimer.Enabled = False
                _connectionTimer = Nothing
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Restarts the running timer's countdown. It is called for every received chunk, so the
    ''' timeout measures inactivity rather than total time.
    ''' </summary>
    Public Sub ResetTimer()
        Try

            If Not _connectionTimer Is Nothing Then
                _connectionTimer.Stop()
                _connectionTimer.Start()
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' TimeOut makes SaveLog record "timeout" ahead of any other outcome.
    ''' </summary>
    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            TimeOut = True

            CloseFile(True)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes only a connection that is open but not yet marked connected. Its disconnect then
    ''' makes m_s5Sock_OnDisconnect try the next host.
    ''' </summary>
    Private Sub ReceivingConnectionTimeout(ByVal sender As Object, ByVal e As EventArgs)
        Try
            System.Console.WriteLine("ReceivingConnectionTimeout: " & Now)
            If Not _isConnected AndAlso _iFileRouter.HasConnection() Then
                System.Console.WriteLine("ReceivingConnectionTimeout2: " & Now)
                _iFileRouter.CloseConnection()
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function GetFromName(ByRef chatKey As String) As String
        Try
            Dim fromName As String = String.Empty

            If _from.ToString.Contains("@conference.") OrElse _to.ToString.Contains("@conference.") Then
                If _from.ToString.Contains("@conference.") Then
                    chatKey = _from.BareJid.ToString

                    Dim res As String = _from.Resource

                    If IsChatRoom Then
                        Dim usr As UserInfo = Nothing
                        If res Is Nothing Then
                            res = String.Empty
                        End If
                        If Not String.IsNullOrEmpty(res) Then
                            usr = UserServices.GetUser(UserID(res))
                        End If

                        If Not usr Is Nothing Then
                            fromName = usr.Name
                        Else
                            fromName = res
                        End If
                    Else
                        fromName = res
                    End If

                Else
                    chatKey = _to.BareJid.ToString
                    fromName = UserServices.GetUser(CLng(_from.User)).Name
                End If

            ElseIf Not String.IsNullOrEmpty(_chatroomKey) Then
                chatKey = _chatroomKey
                fromName = UserServices.GetUser(CLng(_from.User)).Name

            ElseIf _from.ToString.Contains("@groupfile.") Then
                chatKey = _from.Resource
                If Not String.IsNullOrEmpty(chatKey) Then
                    fromName = UserServices.GetUser(UserID(chatKey)).Name

                End If
            Else
                chatKey = _from.Bare
                If Not IsPluginUser(_from.ToString) Then
                    fromName = UserServices.GetUser(CLng(_from.User)).Name
                End If
            End If

            Return fromName

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes one log row per transfer. Nothing is written for client updates, silent non-forwarded
    ''' transfers, secure or drive files, central-log views, an empty FileName, or once a row
    ''' exists. Forwarded files instead update the stored message once received. The status comes
    ''' from the argument or the outcome flags, and successful image files get their size. The row
    ''' goes to the group or direct log.
    ''' </summary>
    Public Sub SaveLog(Optional ByVal fileStatus As String = "", Optional ByVal fileIndex As Int16 = 0, Optional ByVal createdTime As DateTime = #1/1/1900#, Optional isUnread As Boolean = False)
        Try
            If (_updateClient OrElse (SilentMode AndAlso Not _isForwardMessage) OrElse _isWrittenLog OrElse _isSecureFile OrElse _isDriveFile OrElse String.IsNullOrEmpty(FileName)) Then
                Exit Sub
            ElseIf _isForwardMessage Then
                If FType = Common.FileType.Receive AndAlso _isCompleted Then
                    UpdateForwardFilename()
                End If
                Exit Sub
            End If

            If Not String.IsNullOrEmpty(_sourceFrom) AndAlso _sourceFrom = "centralviewlog" Then
                Exit Sub
            End If

            Dim toID As Long
            Dim isGroupLog As Boolean
            Dim fromName As String = String.Empty
            Dim chatKey As String = String.Empty
            Dim isChatroomLog As Boolean = _isChatRoom

            If _from.ToString.Contains("@conference.") OrElse _to.ToString.Contains("@conference.") Then
                isGroupLog = True
                If _from.ToString.Contains("@conference.") Then
                    chatKey = _from.BareJid.ToString
                    Dim fromResource As String = _from.Resource

                    If isChatroomLog Then
                        Dim usr As UserInfo = Nothing
                        If fromResource Is Nothing Then
                            fromResource = String.Empty
                        End If
                        If Not String.IsNullOrEmpty(fromResource) Then
                            usr = UserServices.GetUser(UserID(fromResource))
                        End If

                        If Not usr Is Nothing Then
                            fromName = usr.Name
                        Else
                            fromName = fromResource
                        End If
                    Else
                        fromName = fromResource
                    End If
                Else
                    chatKey = _to.BareJid.ToString
                    fromName = UserServices.GetUser(CLng(_from.User)).Name
                End If
            ElseIf Not String.IsNullOrEmpty(_chatroomKey) Then
                isGroupLog = True
                isChatroomLog = True
                chatKey = _chatroomKey
                fromName = UserServices.GetUser(CLng(_from.User)).Name
            End If

            If FType = Common.FileType.Send Then
                If Not isGroupLog Then
                    Long.TryParse(_to.User, toID)
                End If

                If String.IsNullOrEmpty(fileStatus) Then
                    If TimeOut Then
                        fileStatus = "timeout"
                    ElseIf LargerFile Then
                        fileStatus = "larger file size"
                    ElseIf Failed Then
                        fileStatus = "failed"
                    ElseIf Cancelled Then
                        fileStatus = "cancelled sent"
                    ElseIf NoDevicesFound Then
                        fileStatus = "nodevices"
                    Else
                        fileStatus = "file sent"
                    End If

                End If

            Else
                If Not isGroupLog Then
                    Long.TryParse(_from.User, toID)
                End If

                If String.IsNullOrEmpty(fileStatus) Then
                    If TimeOut Then
                        fileStatus = "timeout"
                    ElseIf LargerFile Then
                        fileStatus = "larger file size"
                    ElseIf Failed Then
                        fileStatus = "failed"
                    ElseIf Cancelled Then
                        fileStatus = "cancelled received"
                    Else
                        fileStatus = "file received"
                    End If

                End If
            End If
            If fileStatus Is Nothing Then
                fileStatus = String.Empty
            End If

            ' A "Pending" row is not written once the transfer has finished.
            If _isCompleted AndAlso fileStatus.ToLower = "pending" Then
                Exit Sub
            End If

            Dim width As Long = 0
            Dim height As Long = 0
            If fileStatus = "file sent" OrElse fileStatus = "file received" Then
                If IsValidImageExtension(FileName) Then

                    GetImageFileSize(width, height)
                End If
            End If

            ' The argument is replaced by Now only when it is the default, and a stored creation
            ' time wins over both.
            If createdTime.Year = 1900 Then createdTime = Now()
            If _createdTime.Year > 1900 Then createdTime = _createdTime

            If isGroupLog Then
                ' Group rows are written only for the first file index.
                If _fileIndex <= 1 Then
                    ' Group alerts show when XMPPCON is not authenticated, for chatrooms on a peer
                    ' client, or when the file is marked unread.
                    Dim isShowAlerts As Boolean = Not XMPPCON.Authenticated

                    If isChatroomLog AndAlso XMPPCON.IsPeerClient Then
                        isShowAlerts = True
                    End If

                    If _isUnread Then
                        isShowAlerts = True
                    End If

                    DBHelper.SaveGroupFileLog(createdTime, chatKey, FType, fromName, System.IO.Path.GetFileName(FileName), GetFullPath(createdTime), GetFileSize, fileStatus, CStr(SaveHash), fileIndex, isChatroomLog, isShowAlerts, width, height, _minFileName, isUnread, _fileDescription, ErrorMessage, _isUserOfflineFile, _remoteServerID, _replyMessageID)
                End If
            Else
                ' Direct rows show alerts for offline files or unread marks. The other user's name
                ' is resolved from _to, and the sender's name from _from falls back to empty.
                Dim isShowAlerts As Boolean = OfflineFile

                Dim userMeet As UserInfo = Nothing
                Dim otherUserID As Long

                Long.TryParse(_to.User, otherUserID)

                If otherUserID > 0 Then
                    userMeet = UserServices.GetUser(otherUserID)
                End If

                Dim otherUsername = String.Empty
                If Not userMeet Is Nothing Then
                    otherUsername = userMeet.Name
                End If

                If _isUnread Then
                    isShowAlerts = True
                End If

                DBHelper.SaveFileLog(createdTime, toID, FType, otherUsername, If(UserServices.GetUser(CLng(_from.User))?.Name, String.Empty), System.IO.Path.GetFileName(FileName), GetFullPath(createdTime), GetFileSize, fileStatus, CStr(SaveHash), isShowAlerts, width, height, isUnread, _minFileName, _fileDescription, ErrorMessage, _isUserOfflineFile, _remoteServerID, _replyMessageID)
            End If

        Catch ex As Exception
            Common.Func.LogData("File Transfer-SaveLog", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Opens the saved image in the creation-time folder to read its size. Any error leaves width
    ''' and height unchanged.
    ''' </summary>
    Public Sub GetImageFileSize(ByRef width As Long, ByRef height As Long)
        Try
            Using bm As New Bitmap(Me.GetFullPath(CType(Me.CreatedTime, DateTime)))
                width = bm.Width
                height = bm.Height
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After a forwarded file is received under a different name or folder, this rewrites the
    ''' stored message. For sent messages, the attached path matching without "(n)" counters is
    ''' replaced by the new full path, or the path is appended. The JSON file entry then gets the
    ''' new name. For example, "C:\f\photo.jpg;C:\f\doc.pdf" with the file saved as "photo(1).jpg"
    ''' has its first entry replaced.
    ''' </summary>
    Private Sub UpdateForwardFilename()
        Try
            Dim fromUserID As Long
            Long.TryParse(_from.User, fromUserID)

            Dim logTableName As String

            If _createdTime.Year > 1900 Then
                logTableName = DBHelper.GetTableName(_createdTime)
            Else
                logTableName = DBHelper.GetTableName(Now)
            End If

            Dim msg As UserLog = DBHelper.GetLogMessage(logTableName, 0, XMPPCON.UserId, _messageID)
            If msg Is Nothing Then
                Return
            End If
            Dim filepath As String = msg.Files_Attached_Path

            If Not String.IsNullOrEmpty(filepath) Then
                filepath = System.IO.Path.GetDirectoryName(filepath)
            End If

            ' Nothing changes when the name and folder are already as stored, or when this is not
            ' a finished receive.
            If Not _isCompleted OrElse FType <> Common.FileType.Receive OrElse (FileName = OrgFileName AndAlso filepath = GetPath()) Then
                Exit Sub
            End If

            Dim messageInfo As JsonMessage = JsonToObject(Of JsonMessage)(msg.Message)
            Dim updatedFilePath As String = String.Empty

            If Not messageInfo Is Nothing Then
                If msg.Type = "S" Then
                    If Not String.IsNullOrEmpty(msg.Files_Attached_Path) Then
                        Dim filesAttachedPath() As String = msg.Files_Attached_Path.Split(";")
                        Dim filenameOnDb As String
                        Dim updateFileSuccess As Boolean

                        For index As Integer = 0 To filesAttachedPath.Length - 1
                            filenameOnDb = System.IO.Path.GetFileName(filesAttachedPath(index))
                            If GetOrgFileName(filenameOnDb) = GetOrgFileName(OrgFileName) Then
                                filesAttachedPath(index) = Me.GetFullPath
                                updateFileSuccess = True
                                Exit For
                            End If
                        Next

                        If Not updateFileSuccess Then
                            ReDim Preserve filesAttachedPath(filesAttachedPath.Length)
                            filesAttachedPath(filesAttachedPath.Length - 1) = Me.GetFullPath
                        End If

                        msg.Files_Attached_Path = String.Join(";", filesAttachedPath)
                    Else
                        msg.Files_Attached_Path = Me.GetFullPath()
                    End If


                    updatedFilePath = msg.Files_Attached_Path
                End If

                Dim messageDetail As BELREDOR.Common.JsonMessageDetails = messageInfo.UsersMessages.Where(Function(m) m.IsFile = "1" AndAlso GetOrgFileName(m.Message) = GetOrgFileName(OrgFileName)).FirstOrDefault
                If Not messageDetail Is Nothing Then
                    messageDetail.Message = FileName

                    Dim messageJson As String = ObjectToJson(Of JsonMessage)(messageInfo)

                    DBHelper.UpdateLogMessage(logTableName, fromUserID, XMPPCON.UserId, _messageID, messageJson, updatedFilePath)

                End If

            End If


        Catch ex As Exception
            Common.Func.LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Compares the extension, without its dot and lowercased, with five image types. For example,
    ''' "A.JPG" counts as an image and a name without an extension does not.
    ''' </summary>
    Public Shared Function IsValidImageExtension(ByVal filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) OrElse Not System.IO.Path.HasExtension(filePath) Then
                Return False
            End If
            Dim imageExtArr As String() = {"jpg", "jpeg", "gif", "png", "bmp"}

            Return imageExtArr.Contains(System.IO.Path.GetExtension(filePath).Substring(1).ToLower())
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
        Return False
    End Function

#End Region

End Class
