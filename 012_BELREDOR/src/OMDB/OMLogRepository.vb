Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model

Namespace OMDB
''' <summary>
''' The message log database: chat, mail and file entries in one table per month, M&lt;yyyyMM&gt;,
''' plus the om_offline_message queue of OMLogEntities.
''' </summary>
Public Class OMLogRepository

    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Columns of a month table, as column:UserLog property. The ALTER list in
    ''' OMLogEntities.GetSqlChanges upgrades older month tables to the same set.
    ''' </summary>
    Private Const MONTH_COLUMNS As String = "created_time:CreatedTime,user_id:UserID,type:Type,from_name:FromName,to_name:ToName,msg_format:MsgFormat," &
        "message_id:MessageID,subject:Subject,cc_name:CCname,readusers:readusers,message:Message,is_html:IsHtml,is_unread:IsUnread,is_edit:IsEdit," &
        "is_announcement:IsAnnouncement,is_mail:IsMail,is_file:IsFile,files_attached:FilesAttached,files_attached_path:Files_Attached_Path," &
        "file_name:FileName,file_path:FilePath,file_size:FileSize,file_mode:FileMode,is_groupchat:IsGroupChat,is_voicecall:IsVoiceCall," &
        "groupchat_key:GroupChatKey,is_chatroom:IsChatRoom,is_api_notify:IsApiNotify,api_color:ApiColor,api_title:ApiTitle,img_width:ImageWidth," &
        "img_height:ImageHeight,is_delivered:IsDelivered,is_server_delivered:IsServerDelivered,min_file_name:MinFileName," &
        "is_groupchat_subject:IsGroupchatSubject,is_rightside_notify:IsRightsideNotify,message_read_date:MessageReadDate,is_plugin_file:IsPluginFile," &
        "updated_date:UpdatedDate,reply_message_id:ReplyMessageID,is_peer:IsPeer,is_acknowledgement:IsAcknowledgement," &
        "acknowledged_users:AcknowledgedUsers,is_acknowledged:IsAcknowledged,file_description:FileDescription," &
        "is_viewed_acknowledge:IsViewedAcknowledge,seen_date:SeenDate,remoteserver_id:RemoteServerID,reacted_users:ReactedUsers," &
        "is_multiple_ans:IsMultipleAns,voted_users:VotedUsers"

    Private Const CREATE_MONTH_TABLE As String = "CREATE TABLE IF NOT EXISTS [{0}] ( [log_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, [created_time] DATETIME, " &
        "[user_id] INTEGER, [type] CHAR(1), [from_name] NTEXT, [to_name] NTEXT, [msg_format] NVARCHAR(250), [message_id] NVARCHAR(100), [subject] NTEXT, " &
        "[cc_name] NTEXT, [readusers] TEXT, [message] NTEXT, [is_html] BOOLEAN, [is_unread] BOOLEAN, [is_edit] BOOLEAN, [is_announcement] BOOLEAN, " &
        "[is_mail] BOOLEAN, [is_file] BOOLEAN, [files_attached] NTEXT, [files_attached_path] NTEXT, [file_name] NTEXT, [file_path] NTEXT, " &
        "[file_size] NVARCHAR(20), [file_mode] NVARCHAR(50), [is_groupchat] BOOLEAN, [is_voicecall] BOOLEAN, [groupchat_key] NVARCHAR(100), " &
        "[is_chatroom] BOOLEAN, [is_api_notify] BOOLEAN, [api_color] NVARCHAR(20), [api_title] NVARCHAR(100), [img_width] INTEGER, " &
        "[img_height] INTEGER, [is_delivered] BOOLEAN, [is_server_delivered] BOOLEAN, [min_file_name] TEXT, [is_groupchat_subject] BOOLEAN, " &
        "[is_rightside_notify] BOOLEAN, [message_read_date] DATETIME, [is_plugin_file] BOOLEAN, [updated_date] DATETIME, " &
        "[reply_message_id] NVARCHAR(50), [is_peer] BOOLEAN, [is_acknowledgement] BOOLEAN, [acknowledged_users] TEXT, [is_acknowledged] BOOLEAN, " &
        "[file_description] TEXT, [is_viewed_acknowledge] BOOLEAN, [seen_date] DATETIME, [remoteserver_id] INTEGER, [reacted_users] TEXT, " &
        "[is_multiple_ans] BOOLEAN, [voted_users] TEXT );"

    Private Shared ReadOnly _columns As String()() = MONTH_COLUMNS.Split(","c).Select(Function(c) c.Split(":"c)).ToArray()

    Public Sub New(ByVal dbPath As String)
        _connectionString = String.Format("Data Source={0}", dbPath)
        Call (New Provider.InstallService).Initialize()
    End Sub

#Region " Month tables "
    Public Sub CreateMonthTable(ByVal tableName As String)
        Execute(String.Format(CREATE_MONTH_TABLE, tableName))
    End Sub

    Public Function GetAllMonthTablesDescendingOrder() As List(Of TableLog)
        Try
            Using db As New OMLogEntities(_connectionString)
                Return db.Database.SqlQuery(Of TableLog)("Select name As MonthTableName FROM sqlite_master WHERE type='table' AND name LIKE 'M%' ORDER BY name DESC").ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rows of one month table that match the condition; Nothing when the table is missing.
    ''' </summary>
    Private Function SelectLogs(ByVal tableName As String, ByVal where As String, ParamArray values() As Object) As List(Of UserLog)
        Try
            Dim fields As String = String.Join(", ", _columns.Select(Function(c) If(c(0) = "created_time", "CAST(created_time AS TEXT)", c(0)) & " AS " & c(1)))
            Using db As New OMLogEntities(_connectionString)
                Return db.Database.SqlQuery(Of UserLog)(String.Format("SELECT {0}, date(created_time) AS CreatedDateOnly, NULL AS IsReactMessage, NULL AS IsVoteMessage, '{1}' AS TableName FROM [{1}] WHERE {2} ORDER BY created_time DESC", fields, tableName, where), values).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    Private Function Execute(ByVal sql As String, ParamArray values() As Object) As Integer
        Using db As New OMLogEntities(_connectionString)
            Return db.Database.ExecuteSqlCommand(sql, values)
        End Using
    End Function

    ''' <summary>
    ''' Adds one entry to the month table, creating the table on its first entry.
    ''' </summary>
    Public Sub InsertFileTable(ByVal tableName As String, ByVal log As UserLog)
        CreateMonthTable(tableName)
        Dim values = _columns.Select(Function(c) GetType(UserLog).GetProperty(c(1)).GetValue(log)).ToArray()
        Execute(String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", tableName, String.Join(", ", _columns.Select(Function(c) c(0))),
                              String.Join(", ", Enumerable.Range(0, _columns.Length).Select(Function(i) "@p" & i))), values)
    End Sub
#End Region

#Region " Chat and file log "
    Public Function CheckFileLogTable(ByVal tableName As String, ByVal userID As Long, ByVal fileHash As String) As UserLog
        Return FirstLog(SelectLogs(tableName, "message_id = @p0 AND user_id = @p1 AND is_file = 1", fileHash, userID))
    End Function

    Public Function CheckGroupChatMessageLogTable(ByVal tableName As String, ByVal groupChatKey As String, ByVal messageID As String) As Boolean
        Return FirstLog(SelectLogs(tableName, "message_id = @p0 AND groupchat_key = @p1", messageID, groupChatKey)) IsNot Nothing
    End Function

    Public Function UpdateFileLogMessage(ByVal tableName As String, ByVal fileHash As String, ByVal fileMode As String, ByVal isUnread As Boolean, ByVal fileName As String,
                                         ByVal filePath As String, ByVal fileSize As String, ByVal imageWidth As Long, ByVal imageHeight As Long, ByVal errorMessage As String) As Boolean
        Return Execute(String.Format("UPDATE [{0}] SET file_mode = @p1, is_unread = @p2, file_name = @p3, file_path = @p4, file_size = @p5, img_width = @p6, img_height = @p7, subject = @p8 WHERE message_id = @p0 AND is_file = 1", tableName),
                       fileHash, fileMode, isUnread, fileName, filePath, fileSize, imageWidth, imageHeight, errorMessage) > 0
    End Function

    ''' <summary>
    ''' One entry by message ID: in the room when roomKey is given, else with userID (0 for any user)
    ''' or currentUserID; the flags narrow it to announcements, mails or files.
    ''' </summary>
    Public Function GetLogMessage(ByVal tableName As String, ByVal userID As Long, ByVal messageID As String, Optional ByVal roomKey As String = "",
                                  Optional ByVal isAnnouncement As Boolean = False, Optional ByVal isMail As Boolean = False,
                                  Optional ByVal isFile As Boolean = False, Optional ByVal currentUserID As Long = 0) As UserLog
        Return FirstLog(SelectLogs(tableName, "message_id = @p0 AND (CASE WHEN @p1 = '' THEN (@p2 = 0 OR user_id IN (@p2, @p3)) ELSE groupchat_key = @p1 END) " &
                                   "AND (@p4 = 0 OR is_announcement = 1) AND (@p5 = 0 OR is_mail = 1) AND (@p6 = 0 OR is_file = 1)",
                                   messageID, If(roomKey, ""), userID, currentUserID, isAnnouncement, isMail, isFile))
    End Function

    Public Function GetFileLogMessage(ByVal tableName As String, ByVal fileHash As String, ByVal fileName As String) As UserLog
        Return FirstLog(SelectLogs(tableName, "message_id = @p0 AND file_name = @p1 AND is_file = 1", fileHash, fileName))
    End Function

    ''' <summary>
    ''' Stores an edited message text and marks the entry edited.
    ''' </summary>
    Public Function UpdateLogMessage(ByVal tableName As String, ByVal userID As Long, ByVal messageID As String, ByVal message As String,
                                     ByVal currentUserID As Long, Optional ByVal fileAttachedPath As String = "") As Boolean
        Return Execute(String.Format("UPDATE [{0}] SET message = @p1, is_edit = 1, updated_date = @p2, files_attached_path = @p3 WHERE message_id = @p0 AND (@p4 = 0 OR user_id IN (@p4, @p5))", tableName),
                       messageID, message, Now, fileAttachedPath, userID, currentUserID) > 0
    End Function

    Public Function GetAnnouncementLogforRecentTab(ByVal messageID As String, ByVal tableName As String) As UserLog
        Return FirstLog(SelectLogs(tableName, "message_id = @p0 AND is_announcement = 1", messageID))
    End Function

    Public Sub AddOfflineMsg(ByVal msg As OfflineMessage)
        Using db As New OMLogEntities(_connectionString)
            db.AddToom_Offline_Message(New om_offline_message With {
                .createdtime = If(msg.CreatedTime, Now), .fromid = If(msg.FromID, 0), .userid = If(msg.UserID, 0), .pluginid = If(msg.PluginID, 0),
                .fromname = msg.FromName, .toname = msg.ToName, .ccusers = msg.CCusers, .messageid = msg.MessageID, .format = msg.Format,
                .plugin = msg.Plugin, .serverkey = msg.Serverkey, .message = msg.Message, .subject = msg.Subject, .priority = msg.Priority,
                .readusers = msg.ReadUsers, .isunread = If(msg.IsUnread, False), .ischatroom = If(msg.IsChatRoom, False), .isedit = If(msg.IsEdit, False),
                .isannouncement = If(msg.IsAnnouncement, False), .ismail = If(msg.IsMail, False), .isfile = If(msg.IsFile, False), .mtype = If(msg.MType, False),
                .filesattached = msg.FilesAttached, .filename = msg.FileName, .filepath = msg.FilePath, .filesize = msg.FileSize, .filemode = msg.FileMode,
                .autoclose = msg.AutoClose, .sid = msg.SID, .isretryfile = If(msg.IsRetryFile, False), .reply_message_id = msg.ReplyMessageID,
                .is_acknowledgement = If(msg.IsAcknowledgement, False), .is_react_message = If(msg.IsReactMessage, False), .action_type = msg.ActionType})
            db.SaveChanges()
        End Using
    End Sub
#End Region

#Region " Mail "
    Public Function GetMail(ByVal tableName As String, ByVal messageID As String) As UserLog
        Return FirstLog(SelectLogs(tableName, "message_id = @p0 AND is_mail = 1", messageID))
    End Function

    ''' <summary>
    ''' Sent ("S") or received ("R") mails of the month, newest first. A search text matches the
    ''' subject, message or names; searchUserID also matches the entry's user.
    ''' </summary>
    Public Function GetMails(ByVal tableName As String, ByVal logType As String, Optional ByVal searchValue As String = "", Optional ByVal searchUserID As Long = 0) As List(Of UserLog)
        Return SelectLogs(tableName, "is_mail = 1 AND type = @p0 AND (@p1 = '' OR subject LIKE @p2 OR message LIKE @p2 OR from_name LIKE @p2 OR to_name LIKE @p2 OR (@p3 > 0 AND user_id = @p3))",
                          logType, If(searchValue, ""), "%" & searchValue & "%", searchUserID)
    End Function

    ''' <summary>
    ''' Mails of the month that were queued with priority "H".
    ''' </summary>
    Public Function GetHighPriorityMailIDs(ByVal tableName As String, ByVal logType As String) As List(Of String)
        Try
            Using db As New OMLogEntities(_connectionString)
                Return db.Database.SqlQuery(Of String)(String.Format("SELECT message_id FROM [{0}] WHERE is_mail = 1 AND type = @p0 AND message_id IN (SELECT messageid FROM om_offline_message WHERE priority = 'H')", tableName), logType).ToList()
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return New List(Of String)
        End Try
    End Function

    Public Function UpdateFileInMail(ByVal tableName As String, ByVal messageID As String, ByVal filesAttached As String) As Boolean
        Return Execute(String.Format("UPDATE [{0}] SET files_attached = @p1 WHERE message_id = @p0 AND is_mail = 1", tableName), messageID, filesAttached) > 0
    End Function

    Public Function UpdateReadMail(ByVal tableName As String, ByVal messageID As String) As Boolean
        Return Execute(String.Format("UPDATE [{0}] SET is_unread = 0 WHERE message_id = @p0 AND is_mail = 1", tableName), messageID) > 0
    End Function

    ''' <summary>
    ''' In the sender's readusers list ("id|U;" per recipient) the reader's entry becomes "id|R;".
    ''' </summary>
    Public Function UpdateReadUserMail(ByVal tableName As String, ByVal messageID As String, ByVal userID As Long) As Boolean
        Return Execute(String.Format("UPDATE [{0}] SET readusers = substr(replace(';' || readusers, @p1, @p2), 2) WHERE message_id = @p0 AND is_mail = 1", tableName),
                       messageID, String.Format(";{0}|U;", userID), String.Format(";{0}|R;", userID)) > 0
    End Function

    Public Function DeleteMail(ByVal tableName As String, ByVal messageID As String) As Boolean
        Return Execute(String.Format("DELETE FROM [{0}] WHERE message_id = @p0 AND is_mail = 1", tableName), messageID) > 0
    End Function
#End Region

    Private Shared Function FirstLog(ByVal logs As List(Of UserLog)) As UserLog
        Return If(logs Is Nothing, Nothing, logs.FirstOrDefault())
    End Function

End Class
End Namespace
