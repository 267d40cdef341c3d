' Writes and reads chat log rows for file transfers, mail and announcements in month-named tables
' chosen by GetTableName. It also keeps a shared list of failed file transfers and tracks
' per-message file rename records. DBHelper.Init must run first, since every DBHelper method goes
' through the shared OMLOGDB repository it creates. The save methods turn their arguments into a
' UserLog or OfflineMessage, pick the table from the item's creation time, and log rather than
' rethrow any exception. The readers and updaters without a table argument use the current month's
' table.
Imports System.Globalization
Imports BELREDOR.OMDB.DTO
Imports OM.Packet

Public Class DBHelper
    ''' <summary>
    ''' Both repositories are set by Init and stay Nothing until then, so any DBHelper call made
    ''' before Init fails on its first repository use.
    ''' </summary>
    Public Shared OMDB As OMDB.OMRepository
    Public Shared OMLOGDB As OMDB.OMLogRepository
    Public Shared Sub Init()
        OMDB = New OMDB.OMRepository(OM_DB_PATH)
        OMLOGDB = New OMDB.OMLogRepository(OM_LOG_DB_PATH)
    End Sub

    ''' <summary>
    ''' Saves or refreshes the log row of a one-to-one file transfer, keyed by filehash inside the
    ''' month table of createdTime. A new row is inserted only when that table has no row for the
    ''' user and hash and isUserOfflineFile is False. Otherwise the existing row's mode, unread
    ''' flag, name, path, size, image size and error text are updated. Because the table follows
    ''' createdTime, the same hash arriving with a time in another month gets a fresh insert there.
    ''' </summary>
    Public Shared Sub SaveFileLog(createdTime As Date, userID As Long, fileType As FileType, ToName As String, FromName As String, filename As String, filepath As String, filesize As String, filemode As String, filehash As String, isOfflineFile As Boolean, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional isUnread As Boolean = False, Optional minFileName As String = "", Optional fileDescription As String = "", Optional errorMessage As String = "", Optional isUserOfflineFile As Boolean = False, Optional remoteServerID As Long = 0, Optional replyMessageID As String = "")
        Try
            ' Nothing is written while chat logging is off, not even an update of an existing row.
            If CHATLOG_SAVE = False Then Return
            Dim type As String
            ' Only FileType.Send maps to "S"; every other value is stored as a received "R" row.
            If fileType.Equals(FileType.Send) Then
                type = "S"
            Else
                type = "R"
            End If

            ' An offline file is always recorded as unread, whatever the caller passed.
            If isOfflineFile = True Then isUnread = True

            ' Names holding a straight or curly apostrophe are stored in the form
            ' ConvertCharacterToHTML returns; other names are stored unchanged.
            If filename.Contains("'") OrElse filename.Contains("’") Then
                filename = BELREDOR.Common.Func.ConvertCharacterToHTML(filename)
            End If

            Dim tableName As String = CStr(GetTableName(createdTime))
            ' CInt on userID throws for values outside the Int32 range, which lands in the Catch
            ' and skips the save.
            If OMLOGDB.CheckFileLogTable(tableName, CInt(userID), filehash) Is Nothing AndAlso isUserOfflineFile = False Then
                ' Only the insert path marks rows unread when the connection is not authenticated;
                ' the update below keeps the caller's flag.
                If XMPPCON.Authenticated = False Then
                    isUnread = True
                End If
                ' The hash doubles as MessageID, and errorMessage is kept in the Subject column.
                OMLOGDB.InsertFileTable(tableName, New UserLog With {.CreatedTime = ToStandardDateString(createdTime), .UserID = userID, .Type = type, .FromName = FromName, .ToName = ToName, .FileName = filename, .FilePath = filepath, .FileSize = filesize, .FileMode = filemode, .MessageID = filehash, .IsAnnouncement = False, .IsFile = True, .IsUnread = isUnread, .ImageWidth = imageWidth, .ImageHeight = imageHeight, .MinFileName = minFileName, .FileDescription = fileDescription, .Subject = errorMessage, .RemoteServerID = remoteServerID, .ReplyMessageID = replyMessageID})
            Else
                OMLOGDB.UpdateFileLogMessage(tableName, filehash, filemode, isUnread, filename, filepath, filesize, imageWidth, imageHeight, errorMessage)
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed, so callers cannot tell whether the row was
            ' written.
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a file entry for a recipient who is offline. The recipient ID goes into UserID,
    ''' Message is empty and IsFile is True. Unlike the log savers it ignores CHATLOG_SAVE, and any
    ''' failure is only logged.
    ''' </summary>
    Public Shared Sub SaveOfflineMsg(createdTime As Date, FromID As Long, ToID As Long, ToName As String, FromName As String, messageId As String, Optional filename As String = "", Optional filepath As String = "", Optional filesize As String = "", Optional filemode As String = "")
        Try
            OMLOGDB.AddOfflineMsg(New OfflineMessage With {.CreatedTime = createdTime, .FromID = FromID, .UserID = ToID, .FromName = FromName, .ToName = ToName, .Message = String.Empty, .MessageID = messageId, .IsFile = True, .FileName = filename, .FilePath = filepath, .FileSize = filesize, .FileMode = filemode})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group counterpart of SaveFileLog, keyed by group chat key and hash. Rows carry UserID 0, an
    ''' empty ToName and the sender's display name, and the file name is also written as the Message
    ''' text.
    ''' </summary>
    Public Shared Sub SaveGroupFileLog(createdTime As Date, gkey As String, fileType As FileType, dispName As String, filename As String, filepath As String, filesize As String, filemode As String, filehash As String, fileIndex As Short, isChatRoom As Boolean, isOffline As Boolean, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional minFileName As String = "", Optional isUnread As Boolean = False, Optional fileDescription As String = "", Optional errorMessage As String = "", Optional isUserOfflineFile As Boolean = False, Optional remoteServerID As Long = 0, Optional replyMessageID As String = "")
        Try
            Dim tableName As String = CStr(GetTableName(createdTime))
            Dim type As String
            If fileType.Equals(FileType.Send) Then
                type = "S"
            Else
                type = "R"
            End If

            ' Offline group files become unread before the logging switch is checked.
            If isOffline = True Then isUnread = True
            ' With chat logging off, plain group chats write nothing. Chat rooms are still logged,
            ' but with the file name blanked in both Message and FileName.
            If CHATLOG_SAVE = False Then
                If isChatRoom = False Then
                    Return
                Else
                    filename = String.Empty
                End If
            End If

            ' Unlike SaveFileLog, this check returns a Boolean; True, or a True isUserOfflineFile,
            ' sends the call to the update path.
            If isUserOfflineFile = False AndAlso OMLOGDB.CheckGroupChatMessageLogTable(tableName, gkey, filehash) = False Then
                OMLOGDB.InsertFileTable(tableName, New UserLog With {.CreatedTime = ToStandardDateString(createdTime), .UserID = 0, .Type = type, .Message = filename, .FromName = dispName, .ToName = String.Empty, .FileName = filename, .FilePath = filepath, .FileSize = filesize, .FileMode = filemode, .MessageID = filehash, .GroupChatKey = gkey, .IsGroupChat = True, .IsChatRoom = isChatRoom, .IsFile = True, .IsUnread = isUnread, .ImageWidth = imageWidth, .ImageHeight = imageHeight, .MinFileName = minFileName, .FileDescription = fileDescription, .Subject = errorMessage, .RemoteServerID = remoteServerID, .ReplyMessageID = replyMessageID})
            Else
                OMLOGDB.UpdateFileLogMessage(tableName, filehash, filemode, isOffline, filename, filepath, filesize, imageWidth, imageHeight, errorMessage)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a sent ("S") or received ("R") mail (002) in the month table of its date. The typed
    ''' recipients (usersText) and the priority have no column there and are not kept.
    ''' </summary>
    Public Shared Sub SaveMailLog(createdTime As Date, userID As Long, type As String, toName As String, fromName As String, messageID As String, message As String, filesAttached As String, filesAttachedPath As String, subject As String, ccName As String, usersText As String, msgFormat As String, readUsers As String, isUnread As Boolean, remoteServerID As Long, Optional priority As String = "")
        ' Every call inserts a new row, with no check for an existing message ID and no
        ' CHATLOG_SAVE gate, so saving the same mail twice gives two rows.
        Try
            OMLOGDB.InsertFileTable(CStr(GetTableName(createdTime)), New UserLog With {.CreatedTime = ToStandardDateString(createdTime), .UserID = userID, .Type = type, .ToName = toName, .FromName = fromName, .MessageID = messageID, .Message = message, .FilesAttached = filesAttached, .Files_Attached_Path = filesAttachedPath, .Subject = subject, .CCname = ccName, .MsgFormat = msgFormat, .readusers = readUsers, .IsUnread = isUnread, .IsMail = True, .RemoteServerID = remoteServerID})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records an announcement (002) like a mail; a notification sent through the API keeps its color
    ''' and title. usersText and isLatestAnnouncement are not kept.
    ''' </summary>
    Public Shared Sub SaveAnnouncementLog(createdTime As Date, userID As Long, type As String, toName As String, fromName As String, messageID As String, message As String, filesAttached As String, filesAttachedPath As String, usersText As String, isApiNotify As Boolean, apiColor As String, apiTitle As String, msgFormat As String, remoteServerID As Long, isLatestAnnouncement As Boolean)
        Try
            ' As with a mail save, the row is always inserted and never deduplicated, and IsUnread
            ' is not set here.
            OMLOGDB.InsertFileTable(CStr(GetTableName(createdTime)), New UserLog With {.CreatedTime = ToStandardDateString(createdTime), .UserID = userID, .Type = type, .ToName = toName, .FromName = fromName, .MessageID = messageID, .Message = message, .FilesAttached = filesAttached, .Files_Attached_Path = filesAttachedPath, .IsApiNotify = isApiNotify, .ApiColor = apiColor, .ApiTitle = apiTitle, .MsgFormat = msgFormat, .IsAnnouncement = True, .RemoteServerID = remoteServerID})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks a log row up by hash in the current month's table only, so a file logged in an earlier
    ''' month is not found. The last two repository arguments are fixed at True and 0.
    ''' </summary>
    Public Shared Function GetFileLogMessage(userID As Long, hash As String, Optional roomKey As String = "", Optional isAnnouncement As Boolean = False, Optional isMail As Boolean = False) As UserLog
        Return OMLOGDB.GetLogMessage(CStr(GetTableName), userID, hash, roomKey, isAnnouncement, isMail, True, 0)
    End Function

    ''' <summary>
    ''' Finds a file row by hash and file name, again only in the current month's table.
    ''' </summary>
    Public Shared Function GetFileLog(ByVal hash As String, ByVal fileName As String) As UserLog
        Return OMLOGDB.GetFileLogMessage(CStr(GetTableName), hash, fileName)
    End Function

    ''' <summary>
    ''' Uses the current month's table; call the overload below with a table name to reach older
    ''' months.
    ''' </summary>
    Public Shared Function GetLogMessage(userID As Long, currentUserID As Long, messageID As String) As UserLog
        Return GetLogMessage(CStr(GetTableName), userID, currentUserID, messageID)
    End Function

    Public Shared Function GetLogMessage(tableName As String, userID As Long, currentUserID As Long, messageID As String) As UserLog
        ' Omitted arguments take the repository's defaults, and currentUserID goes in the last
        ' position.
        Return OMLOGDB.GetLogMessage(tableName, userID, messageID, , , , , currentUserID)
    End Function

    ''' <summary>
    ''' Current-month shortcut for the overload below; the Boolean it returns is whatever the
    ''' repository's update returns.
    ''' </summary>
    Public Shared Function UpdateLogMessage(userID As Long, currentUserID As Long, messageID As String, message As String, Optional fileAttachedPath As String = "") As Boolean
        Return UpdateLogMessage(CStr(GetTableName), userID, currentUserID, messageID, message, fileAttachedPath)
    End Function

    Public Shared Function UpdateLogMessage(tableName As String, userID As Long, currentUserID As Long, messageID As String, message As String, Optional fileAttachedPath As String = "") As Boolean
        Return OMLOGDB.UpdateLogMessage(tableName, userID, messageID, message, currentUserID, fileAttachedPath)
    End Function

    ''' <summary>
    ''' Builds the month table name as "M" followed by the four-digit year and two-digit month, so a
    ''' time in the third month of year Y gives "M" &amp; Y &amp; "03". The invariant culture keeps
    ''' Gregorian digits even when the user's culture uses another calendar. The return type is
    ''' undeclared (Object), hence the CStr at each call site.
    ''' </summary>
    Public Shared Function GetTableName(createdTime As Date)
        Return String.Format("M{0}", createdTime.ToString("yyyyMM", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Uses local Now, so reads made just around a month boundary can land in either month's table.
    ''' </summary>
    Private Shared Function GetTableName()
        Return GetTableName(Now)
    End Function
End Class

''' <summary>
''' Manages the shared list of failed transfers, matched by message ID plus file name. Add does not
''' check for duplicates, so the same pair can be listed more than once, and RemoveFailedFile then
''' drops only the first match.
''' </summary>
Public Class FailedFileActions
    Public Shared Sub AddFailedFile(messageId As String, fileName As String, fromJid As Jid, folder As String, type As String)
        Try
            Util.FailedFileCollections.Add(New FailedFileDetails With {.MessageID = messageId, .FileName = fileName, .FromJID = fromJid, .Folder = folder, .Type = type})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveFailedFile(messageId As String, fileName As String)
        Try
            Dim failedFile As FailedFileDetails = GetFailedFile(messageId, fileName)
            If failedFile IsNot Nothing Then
                Util.FailedFileCollections.Remove(failedFile)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False both when nothing matches and when the query throws.
    ''' </summary>
    Public Shared Function CheckFailedFileExists(ByVal messageID As String, ByVal fileName As String) As Boolean
        Dim result As Boolean
        Try
            result = (From f In Util.FailedFileCollections Where f.MessageID = messageID AndAlso f.FileName = fileName).Count > 0
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Gives Nothing when no entry matches or the lookup fails.
    ''' </summary>
    Public Shared Function GetFailedFile(messageID As String, fileName As String) As FailedFileDetails
        Dim result As FailedFileDetails
        Try
            result = (From f In Util.FailedFileCollections Where f.MessageID = messageID AndAlso f.FileName = fileName).FirstOrDefault
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Return result
    End Function

    Public Shared Function ClearAllFiledFiles()
        Try
            Util.FailedFileCollections.Clear()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
End Class

''' <summary>
''' Groups file rename records by message ID in a shared dictionary. _hasMessageFile becomes True on
''' each Add and is recomputed from the count on Remove. RemoveMessageFile changes neither the flag
''' nor the dictionary, even when a message's list becomes empty.
''' </summary>
Public Class MessageFileCollection
    Private Shared _hasMessageFile As Boolean
    Private Shared _messageFileDict As New BELREDOR.ValvaTec.SafeDictionary(Of String, MessageFile)

    Public Shared ReadOnly Property HasUsers As Boolean
        Get
            Return _hasMessageFile
        End Get
    End Property

    ''' <summary>
    ''' A second Add for the same message ID appends to the existing MessageFile rather than
    ''' replacing it.
    ''' </summary>
    Public Shared Sub Add(messageID As String, mFileInfo As MessageFileInfo)
        Dim mf As MessageFile = GetMessageFile(messageID)
        If mf Is Nothing Then
            mf = New MessageFile
            mf.AddMessageFile(mFileInfo)
            _messageFileDict.Add(messageID, mf)
        Else
            mf.AddMessageFile(mFileInfo)
        End If
        _hasMessageFile = True
    End Sub

    Public Shared Sub Remove(messageID As String)
        _messageFileDict.Remove(messageID)
        _hasMessageFile = _messageFileDict.Count > 0
    End Sub

    Public Shared Function CheckMessageFileExists(messageID As String) As Boolean
        Return _messageFileDict.ContainsKey(messageID)
    End Function

    ''' <summary>
    ''' Any exception from the lookup, such as for an absent key, is swallowed and yields Nothing.
    ''' Add relies on this to decide whether to create a new entry.
    ''' </summary>
    Public Shared Function GetMessageFile(messageID As String) As MessageFile
        Dim mFile As MessageFile = Nothing
        Try
            mFile = _messageFileDict.Item(messageID)
        Catch ex As Exception
        End Try

        Return mFile
    End Function

    Public Shared Sub RemoveMessageFile(messageID As String, orgFileName As String)
        Try
            Dim mFile As MessageFile = GetMessageFile(messageID)
            If mFile IsNot Nothing Then
                ' Only the first record whose OldFilename equals orgFileName is removed.
                Dim mfi = (From f In mFile.MessageFileInfoList Where f.OldFilename = orgFileName).FirstOrDefault
                If mfi IsNot Nothing Then
                    mFile.MessageFileInfoList.Remove(mfi)
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dictionary's Copy result as an array, in whatever order that method gives.
    ''' </summary>
    Public Shared Function GetMessageFiles() As MessageFile()
        Return _messageFileDict.Copy
    End Function

    Public Shared Function GetMessageFileCounts() As Integer
        Return _messageFileDict.Count
    End Function
End Class

''' <summary>
''' The list is created in the constructor, so AddMessageFile can append straight away.
''' </summary>
Public Class MessageFile
    Public MessageFileInfoList As List(Of MessageFileInfo)

    Public Sub New()
        MessageFileInfoList = New List(Of MessageFileInfo)
    End Sub

    Public Sub AddMessageFile(mFileInfo As MessageFileInfo)
        MessageFileInfoList.Add(mFileInfo)
    End Sub
End Class

''' <summary>
''' OldFilename is the value RemoveMessageFile matches on.
''' </summary>
Public Class MessageFileInfo
    Public FilePath As String
    Public OldFilename As String
    Public NewFilename As String
End Class
