Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports BELREDOR.ValvaTec

''' <summary>
''' The log server's CSV chat logs (the shape of 009's peer-server CsvLog, per company). History rows
''' (CsvLogDetails) go to [company log path]\companyID\folder, one file per period named by gIStoreLog
''' (yyyyMM.csv or yyyyMMdd.csv); unread rows and offline-message ids to gOFFLINEPATH\companyID\folder.
''' Other rows share the folder under a type prefix: read receipts "A", "S", "R", "GA"; offline ids "O";
''' activity "AL"; starred messages "SL". Text fields are escaped on write (no commas, quotes or line
''' breaks stay in a row) and restored on read.
''' </summary>
Friend Class CsvLog
    Private Const ActivityType As String = "AL"
    Private Const StarType As String = "SL"
    Private Const OfflineIDType As String = "O"
    Private Shared ReadOnly _lock As New Object

#Region "Paths and files"
    ''' <summary>The company's log settings; read once from its "LP" setting when not loaded yet.</summary>
    Public Shared Function GetCompanyLogIfNotCreate(companyID As Long) As CompanyLog
        Dim c = CompanyLogCollection.GetCompanyLog(companyID)
        If c Is Nothing Then
            Dim s = gLS.GetSettings(companyID, "LP")
            c = New CompanyLog With {.CompanyID = companyID, .LogPath = If(s Is Nothing, String.Empty, s.Value), .FileLogPath = String.Empty}
            CompanyLogCollection.Add(companyID, c)
        End If
        Return c
    End Function

    Public Shared Function GetCompanyLogPath(companyID As Long) As String
        Return GetCompanyLogIfNotCreate(companyID).LogPath
    End Function

    Private Shared Function LogFolder(companyID As Long, folderName As String) As String
        Return Path.Combine(GetCompanyLogPath(companyID), CStr(companyID), folderName)
    End Function

    Private Shared Function OfflineFolder(companyID As Long, folderName As String) As String
        Return Path.Combine(gOFFLINEPATH, CStr(companyID), folderName)
    End Function

    Private Shared Function CurrentFile(folder As String, Optional type As String = "") As String
        Return Path.Combine(folder, gIStoreLog.GetFileName(Now.ToUniversalTime, type))
    End Function

    ''' <summary>The files of one type in a folder, oldest first (type "" = history files).</summary>
    Private Shared Function TypeFiles(folder As String, type As String) As FileInfo()
        If Not Directory.Exists(folder) Then Return {}
        Return (From f In New DirectoryInfo(folder).GetFiles("*.csv")
                Let n = Path.GetFileNameWithoutExtension(f.Name)
                Where n.StartsWith(type) AndAlso n.Length > type.Length AndAlso n.Substring(type.Length).All(Function(ch) Char.IsDigit(ch))
                Order By f.Name Select f).ToArray()
    End Function

    Public Shared Function GetLogFiles(folder As String) As FileInfo()
        Return TypeFiles(folder, "")
    End Function

    Public Shared Function GetActivityLogFiles(folder As String) As FileInfo()
        Return TypeFiles(folder, ActivityType)
    End Function

    Public Shared Function GetStarredMessageLogFiles(folder As String) As FileInfo()
        Return TypeFiles(folder, StarType)
    End Function
#End Region

#Region "Rows"
    Private Shared Function Columns(t As Type) As List(Of MemberInfo)
        Return (From m In t.GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                Let a = m.GetCustomAttribute(Of LINQtoCSV.CsvColumnAttribute)()
                Where a IsNot Nothing Order By a.FieldIndex Select m).ToList()
    End Function

    Private Shared Sub SetValue(m As MemberInfo, row As Object, value As String)
        If TypeOf m Is FieldInfo Then DirectCast(m, FieldInfo).SetValue(row, value) Else DirectCast(m, PropertyInfo).SetValue(row, value)
    End Sub

    Private Shared Function GetValue(m As MemberInfo, row As Object) As String
        Return CStr(If(TypeOf m Is FieldInfo, DirectCast(m, FieldInfo).GetValue(row), DirectCast(m, PropertyInfo).GetValue(row)))
    End Function

    ''' <summary>Appends the rows (escaped in place) to the file, without a header line.</summary>
    Private Shared Sub WriteRows(Of T)(fullPath As String, rows As List(Of T))
        Try
            Dim cols = Columns(GetType(T))
            For Each r In rows
                For Each c In cols
                    SetValue(c, r, WriteReplaceData(GetValue(c, r)))
                Next
            Next
            SyncLock _lock
                Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
                Using w As TextWriter = New StreamWriter(fullPath, True)
                    Call New LINQtoCSV.CsvContext().Write(rows, w, New LINQtoCSV.CsvFileDescription With {.SeparatorChar = ","c, .EnforceCsvColumnAttribute = True, .FirstLineHasColumnNames = False, .FileCultureName = "nl-NL"})
                End Using
            End SyncLock
        Catch ex As Exception
            Func.AppendFile("CsvLog.WriteRows", ex)
        End Try
    End Sub

    ''' <summary>The rows of a file in file order (columns by FieldIndex; short rows leave the rest empty).</summary>
    Private Shared Function ReadRows(Of T As New)(fullPath As String) As List(Of T)
        Dim list As New List(Of T)
        If Not File.Exists(fullPath) Then Return list
        Dim cols = Columns(GetType(T))
        Dim lines As String()
        SyncLock _lock
            lines = File.ReadAllLines(fullPath)
        End SyncLock
        For Each line In lines
            If line.Length = 0 Then Continue For
            Dim f = line.Split(","c)
            Dim row As New T
            For i = 0 To Math.Min(f.Length, cols.Count) - 1
                SetValue(cols(i), row, ReadReplaceData(f(i)))
            Next
            list.Add(row)
        Next
        Return list
    End Function

    Private Shared Sub RewriteRows(Of T)(fullPath As String, rows As List(Of T))
        SyncLock _lock
            File.Delete(fullPath)
        End SyncLock
        If rows.Count > 0 Then WriteRows(fullPath, rows)
    End Sub

    Private Shared Function WriteReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        Return msg.Replace(",", ">C>").Replace(Chr(13) + Chr(10), ">CRLF>").Replace(Chr(10), ">CRLF>").Replace(Chr(13), ">CRLF>").Replace("""", ">DOQS>")
    End Function

    Public Shared Function ReadReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        Return msg.Replace(">C>", ",").Replace(">CRLF>", vbNewLine).Replace("""", "").Replace(">DOQS>", """")
    End Function

    Private Shared Function RowDate(text As String) As Date
        Dim d As Date
        ConvertDateTimeStringAndAssign(text, d)
        Return d
    End Function
#End Region

#Region "Write"
    ''' <summary>An unread row ("1") goes to the offline queue, any other to history.</summary>
    Public Shared Sub WriteLog(companyID As Long, folderName As String, logD As CsvLogDetails)
        If logD.IsUnread = "1" Then
            WriteMessageLog(OfflineFolder(companyID, folderName), logD)
        Else
            AlwaysWriteLog(companyID, folderName, logD)
        End If
    End Sub

    Public Shared Sub AlwaysWriteLog(companyID As Long, folderName As String, logD As CsvLogDetails)
        WriteMessageLog(LogFolder(companyID, folderName), logD)
    End Sub

    Public Shared Sub WriteMessageLog(folder As String, logD As CsvLogDetails)
        WriteRows(CurrentFile(folder), New List(Of CsvLogDetails) From {logD})
    End Sub

    ''' <summary>One read-receipt row per comma-separated message id, in the file of the type given.</summary>
    Public Shared Sub WriteMessageReadLog(companyID As Long, folderName As String, type As String, logD As CsvMessageReadLogDetails)
        Dim rows = (From id In If(logD.MessageID, "").Split(","c)
                    Select New CsvMessageReadLogDetails With {.MessageID = id, .CreatedTime = logD.CreatedTime, .UserID = logD.UserID}).ToList()
        WriteRows(CurrentFile(LogFolder(companyID, folderName), type), rows)
    End Sub

    Public Shared Sub WriteMessageActivityLog(companyID As Long, folderName As String, type As String, logD As CsvMessageActivityLogDetails)
        logD.Type = type
        WriteRows(CurrentFile(LogFolder(companyID, folderName), ActivityType), New List(Of CsvMessageActivityLogDetails) From {logD})
    End Sub

    Public Shared Sub WriteStarMessageLog(companyID As Long, folderName As String, logD As CsvStarLogDetails)
        WriteRows(CurrentFile(LogFolder(companyID, folderName), StarType), New List(Of CsvStarLogDetails) From {logD})
    End Sub

    ''' <summary>Removes the message from the user's starred messages.</summary>
    Public Shared Sub DeleteStarMessageLog(companyID As Long, folderName As String, messageID As String, messageDate As Date)
        For Each f In GetStarredMessageLogFiles(LogFolder(companyID, folderName))
            Dim rows = ReadRows(Of CsvStarLogDetails)(f.FullName)
            If rows.RemoveAll(Function(r) r.MessageID = messageID) > 0 Then RewriteRows(f.FullName, rows)
        Next
    End Sub

    Public Shared Sub WriteOfflineMessageIDLog(companyID As Long, folderName As String, messageID As String)
        WriteRows(CurrentFile(OfflineFolder(companyID, folderName), OfflineIDType), New List(Of CsvMessageOfflineLogDetails) From {New CsvMessageOfflineLogDetails With {.MessageID = messageID}})
    End Sub

    ''' <summary>Keeps each version of a note as a CSV file under Notes\noteID and lists it in that folder's revision log.</summary>
    Public Shared Sub WriteNotesLog(companyID As Long, noteID As Long, logD As CsvNotesLogDetails, revision As RevisionNote)
        Dim folder = LogFolder(companyID, Path.Combine("Notes", CStr(noteID)))
        revision.Filename = Now.ToUniversalTime.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture) & ".csv"
        WriteRows(Path.Combine(folder, revision.Filename), New List(Of CsvNotesLogDetails) From {logD})
        ShareNotesLog.SaveRevisionLog(folder, revision)
    End Sub

    Public Shared Sub DeleteChatRoomLog(companyID As Long, folderName As String)
        For Each folder In {LogFolder(companyID, folderName), OfflineFolder(companyID, folderName)}
            Try
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Catch ex As Exception
                Func.AppendFile("DeleteChatRoomLog", ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Marks a logged message as deleted (a copy of its row with IsDelete "1" and no text), when it is in
    ''' the folder's history and, with gEditDeleteMinutes set, no older than that.
    ''' </summary>
    Public Shared Sub CheckCanDeleteMessage(companyID As Long, folderName As String, messageID As String, m As BELREDOR.Packet.protocol.client.Message)
        Dim folder = LogFolder(companyID, folderName)
        For Each f In GetLogFiles(folder).Reverse().Take(2)
            Dim row = ReadRows(Of CsvLogDetails)(f.FullName).LastOrDefault(Function(r) r.MessageID = messageID)
            If row Is Nothing Then Continue For
            If gEditDeleteMinutes > 0 AndAlso RowDate(row.CreatedTime).AddMinutes(gEditDeleteMinutes) < Now.ToUniversalTime Then Return
            row.IsDelete = "1"
            row.Message = String.Empty
            row.CreatedTime = ToStandardDateString(Now.ToUniversalTime)
            WriteMessageLog(folder, row)
            Return
        Next
    End Sub
#End Region

#Region "Read"
    ''' <summary>History rows of the file logPath\fileName.csv created between sDate and eDate (whole days).</summary>
    Public Shared Function ReadLog(logPath As String, fileName As String, sDate As Date, eDate As Date) As List(Of CsvLogDetails)
        Return ReadRows(Of CsvLogDetails)(Path.Combine(logPath, fileName & ".csv")).Where(Function(r)
                                                                                            Dim d = RowDate(r.CreatedTime).Date
                                                                                            Return d >= sDate.Date AndAlso d <= eDate.Date
                                                                                        End Function).ToList()
    End Function

    Public Shared Function ReadLog(logPath As String, sDate As Date, eDate As Date) As List(Of CsvLogDetails)
        Return gIStoreLog.ReadLog(logPath, sDate, eDate)
    End Function

    ''' <summary>
    ''' A page of a folder's history, oldest first, from startingDate's period back: with totMessage or
    ''' searchUserID, at most totMessage rows (of that user) before messageID (or the newest); without, the rows
    ''' since messageID (only the newest file when nothing limits the read and isFullLog is False); either within
    ''' the last maxDays and between fromDate and toDate. callGroupChatKey keeps only that call's rows.
    ''' shouldGetMessageFromServer tells the client that older rows remain.
    ''' </summary>
    Public Shared Function ReadLog(companyID As Long, folderName As String, messageID As String, maxDays As Short, totMessage As Short, searchUserID As Long,
                                   startingDate As Date, isFullLog As Boolean, ByRef shouldGetMessageFromServer As Boolean, fromDate As Date,
                                   callGroupChatKey As String, toDate As Date) As List(Of CsvLogDetails)
        Try
            shouldGetMessageFromServer = False
            Dim files = GetLogFiles(LogFolder(companyID, folderName)).Reverse().ToList()
            If files.Count = 0 Then Return Nothing
            If startingDate.Year > 1900 Then files = files.Where(Function(f) gIStoreLog.GetFileDate(Path.GetFileNameWithoutExtension(f.Name)) <= startingDate).ToList()
            Dim result As New List(Of CsvLogDetails)
            ' With a count or a user, messageID is where the page before starts; without, where the rows since end.
            Dim pageBack = totMessage > 0 OrElse searchUserID > 0
            Dim anchorFound = String.IsNullOrEmpty(messageID) OrElse Not pageBack
            Dim cutDate As Date = Date.MinValue
            For Each f In files
                Dim rows = ReadRows(Of CsvLogDetails)(f.FullName)
                rows.Reverse()
                For Each r In rows
                    Dim created = RowDate(r.CreatedTime)
                    If Not pageBack AndAlso Not String.IsNullOrEmpty(messageID) AndAlso r.MessageID = messageID Then Return Finish(result)
                    If Not anchorFound Then
                        anchorFound = (r.MessageID = messageID)
                        Continue For
                    End If
                    If maxDays > 0 Then
                        If cutDate = Date.MinValue Then cutDate = created.Date.AddDays(-maxDays)
                        If created < cutDate Then shouldGetMessageFromServer = True : Return Finish(result)
                    End If
                    If fromDate.Year > 1900 AndAlso created < fromDate Then Return Finish(result)
                    If toDate.Year > 1900 AndAlso created > toDate Then Continue For
                    If Not String.IsNullOrEmpty(callGroupChatKey) AndAlso r.GroupChatKey <> callGroupChatKey Then Continue For
                    If searchUserID > 0 AndAlso (Val(r.UserID) <> searchUserID OrElse r.IsCustomMessage = "1" OrElse r.IsGroupChat = "1") Then Continue For
                    If totMessage > 0 AndAlso result.Count >= totMessage Then shouldGetMessageFromServer = True : Return Finish(result)
                    result.Add(r)
                Next
                ' With no limit at all only the newest file is read, unless the full log is asked for.
                If Not isFullLog AndAlso Not pageBack AndAlso maxDays = 0 AndAlso fromDate.Year <= 1900 AndAlso String.IsNullOrEmpty(messageID) Then
                    shouldGetMessageFromServer = files.Count > 1
                    Exit For
                End If
            Next
            Return Finish(result)
        Catch ex As Exception
            Func.AppendFile("CsvLog.ReadLog", ex)
        End Try
        Return Nothing
    End Function

    Private Shared Function Finish(Of T)(rows As List(Of T)) As List(Of T)
        rows.Reverse()
        Return rows
    End Function

    ''' <summary>The queued offline rows of a folder (of searchUserID, at most totMessages when given); the files are deleted when asked.</summary>
    Public Shared Function ReadAllOfflineMessage(companyID As Long, folderName As String, Optional searchUserID As Long = 0, Optional totMessages As Long = 0, Optional deleteFile As Boolean = True) As List(Of CsvLogDetails)
        Dim folder = OfflineFolder(companyID, folderName)
        Dim result As New List(Of CsvLogDetails)
        For Each f In GetLogFiles(folder)
            result.AddRange(ReadRows(Of CsvLogDetails)(f.FullName).Where(Function(r) searchUserID = 0 OrElse Val(r.UserID) = searchUserID))
            If deleteFile Then f.Delete()
        Next
        If totMessages > 0 AndAlso result.Count > totMessages Then result = result.Skip(result.Count - CInt(totMessages)).ToList()
        Return result
    End Function

    Public Shared Function OfflineMessageIDReadLog(fullPath As String) As List(Of CsvMessageOfflineLogDetails)
        Return ReadRows(Of CsvMessageOfflineLogDetails)(fullPath)
    End Function

    ''' <summary>The offline message ids queued for a user; the sender's own read leaves them, the receiver's clears them.</summary>
    Public Shared Function ReadAllOfflineMessageIDLogs(companyID As Long, folderName As String, Optional isSender As Boolean = False) As List(Of CsvMessageOfflineLogDetails)
        Dim result As New List(Of CsvMessageOfflineLogDetails)
        For Each f In TypeFiles(OfflineFolder(companyID, folderName), OfflineIDType)
            result.AddRange(ReadRows(Of CsvMessageOfflineLogDetails)(f.FullName))
            If Not isSender Then f.Delete()
        Next
        Return result
    End Function

    ''' <summary>True when the message is in the folder's history of dt's period or in its offline queue.</summary>
    Public Shared Function CheckMessageExists(companyID As Long, folderName As String, messageID As String, toID As Long, dt As Date) As Boolean
        Dim name = gIStoreLog.GetFileName(dt)
        For Each folder In {LogFolder(companyID, folderName), OfflineFolder(companyID, folderName)}
            If ReadRows(Of CsvLogDetails)(Path.Combine(folder, name)).Any(Function(r) r.MessageID = messageID) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when a row of the file contains the text; messageCount counts those rows.</summary>
    Public Shared Function CheckMessageExists(fullPath As String, searchText As String, ByRef messageCount As Integer) As Boolean
        messageCount = ReadRows(Of CsvLogDetails)(fullPath).Where(Function(r) r.Message.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0).Count()
        Return messageCount > 0
    End Function

    ''' <summary>True when the user (fromUserID) wrote a message holding the text in the folder between startTime and endTime.</summary>
    Public Shared Function CheckMessageContains(companyID As Long, folderName As String, text As String, startTime As Date, endTime As Date,
                                                fromUserID As Long, isUser As Boolean, userFullname As String) As Boolean
        Dim logs = gIStoreLog.ReadLog(LogFolder(companyID, folderName), startTime, endTime)
        If logs Is Nothing Then Return False
        Return logs.Any(Function(r)
                            Dim d = RowDate(r.CreatedTime)
                            Return d >= startTime AndAlso d <= endTime AndAlso Val(r.UserID) = fromUserID AndAlso r.IsDelete <> "1" AndAlso
                                   r.Message.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0
                        End Function)
    End Function

    ''' <summary>
    ''' A page of rows of one type, newest first in the files and returned oldest first: with a count, at most
    ''' count rows before lastID (or the newest); without, the rows since lastID; either within the last maxDays
    ''' and from fromDate to toDate.
    ''' moreRows is True when older rows remain.
    ''' </summary>
    Private Shared Function ReadPage(Of T As New)(files As IEnumerable(Of FileInfo), getID As System.Func(Of T, String), getDate As System.Func(Of T, Date), lastID As String,
                                                  maxDays As Short, count As Short, fromDate As Date, toDate As Date, ByRef moreRows As Boolean) As List(Of T)
        Dim result As New List(Of T)
        Dim pageBack = count > 0
        Dim anchorFound = String.IsNullOrEmpty(lastID) OrElse Not pageBack
        Dim cutDate As Date = Date.MinValue
        moreRows = False
        For Each f In files.Reverse()
            Dim rows = ReadRows(Of T)(f.FullName)
            rows.Reverse()
            For Each r In rows
                If Not pageBack AndAlso Not String.IsNullOrEmpty(lastID) AndAlso getID(r) = lastID Then Return Finish(result)
                If Not anchorFound Then
                    anchorFound = (getID(r) = lastID)
                    Continue For
                End If
                Dim d = getDate(r)
                If maxDays > 0 Then
                    If cutDate = Date.MinValue Then cutDate = d.Date.AddDays(-maxDays)
                    If d < cutDate Then moreRows = True : Return Finish(result)
                End If
                If fromDate.Year > 1900 AndAlso d < fromDate Then Return Finish(result)
                If toDate.Year > 1900 AndAlso d > toDate Then Continue For
                If count > 0 AndAlso result.Count >= count Then moreRows = True : Return Finish(result)
                result.Add(r)
            Next
        Next
        Return Finish(result)
    End Function

    ''' <summary>Read receipts of one type (rmtype) in a folder, paged before lastMessageID; msgUID keeps only that user's.</summary>
    Public Shared Function MessageIDReadLog(companyID As Long, rmtype As String, folderName As String, lastMessageID As String, maxDays As Short, ackDate As Date,
                                            ByRef result As Boolean, msgUID As String, isGroup As Boolean, count As Short, fromDate As Date, toDate As Date) As List(Of CsvMessageReadLogDetails)
        Dim files = TypeFiles(LogFolder(companyID, folderName), rmtype).Where(Function(f) ackDate.Year <= 1900 OrElse gIStoreLog.GetFileDate(Path.GetFileNameWithoutExtension(f.Name).Substring(rmtype.Length)) <= ackDate)
        Dim rows = ReadPage(Of CsvMessageReadLogDetails)(files, Function(r) r.MessageID, Function(r) RowDate(r.CreatedTime), lastMessageID, maxDays, count, fromDate, toDate, result)
        If Not String.IsNullOrEmpty(msgUID) Then rows = rows.Where(Function(r) r.UserID = msgUID).ToList()
        Return rows
    End Function

    ''' <summary>Activity rows of a folder (of userID when given and not a group), paged before lastMessageID, between the creation dates given.</summary>
    Public Shared Function ActivityReadLog(companyID As Long, folderName As String, userID As String, lastMessageID As String, maxDays As Short, toCreationDate As Date,
                                           ByRef result As Boolean, level As String, isGroup As Boolean, count As Short, fromCreationDate As Date, toChatThreadDate As Date,
                                           fromDate As Date, chatThreadDate As Date) As List(Of CsvMessageActivityLogDetails)
        Dim rows = ReadPage(Of CsvMessageActivityLogDetails)(GetActivityLogFiles(LogFolder(companyID, folderName)), Function(r) r.MessageID, Function(r) RowDate(r.CreatedTime),
                                                             lastMessageID, maxDays, count, If(fromCreationDate.Year > 1900, fromCreationDate, fromDate), toCreationDate, result)
        If Not isGroup AndAlso Not String.IsNullOrEmpty(userID) AndAlso userID <> folderName Then rows = rows.Where(Function(r) r.UserID = userID OrElse r.GroupChatKey = userID).ToList()
        Return rows
    End Function

    ''' <summary>The user's starred messages: those starred after createDate when given, else a page of 20 before lastMessageID.</summary>
    Public Shared Function ReadStarredMessage(companyID As Long, folderName As String, lastMessageID As String, ByRef matched As Boolean, createDate As Date) As List(Of CsvStarLogDetails)
        Dim files = GetStarredMessageLogFiles(LogFolder(companyID, folderName))
        If createDate.Year > 1900 Then
            Return files.SelectMany(Function(f) ReadRows(Of CsvStarLogDetails)(f.FullName)).Where(Function(r) RowDate(r.CreatedTime) > createDate).ToList()
        End If
        Return ReadPage(Of CsvStarLogDetails)(files, Function(r) r.MessageID, Function(r) RowDate(r.CreatedTime), lastMessageID, 0, 20, #1/1/1900#, #1/1/1900#, matched)
    End Function
#End Region

    ''' <summary>
    ''' Moves history and activity files older than a company's ArchiveDays from its log path to its archive
    ''' path (same companyID\folder layout).
    ''' </summary>
    Public Shared Sub ArchiveChatLogs()
        For Each c In CompanyLogCollection.GetCompanyLogs()
            Try
                If c.ArchiveDays <= 0 OrElse String.IsNullOrEmpty(c.ArchiveLogPath) OrElse Not c.IsSaveLog Then Continue For
                Dim root = Path.Combine(c.LogPath, CStr(c.CompanyID))
                If Not Directory.Exists(root) Then Continue For
                Dim cut = Now.ToUniversalTime.Date.AddDays(-c.ArchiveDays)
                For Each folder In Directory.GetDirectories(root)
                    For Each f In GetLogFiles(folder).Concat(GetActivityLogFiles(folder))
                        Dim name = Path.GetFileNameWithoutExtension(f.Name)
                        If gIStoreLog.GetFileDate(name.TrimStart(ActivityType.ToCharArray())) >= cut OrElse f.LastWriteTimeUtc >= cut Then Continue For
                        Dim target = Path.Combine(c.ArchiveLogPath, CStr(c.CompanyID), Path.GetFileName(folder))
                        Directory.CreateDirectory(target)
                        SyncLock _lock
                            f.MoveTo(Path.Combine(target, f.Name))
                        End SyncLock
                    Next
                Next
            Catch ex As Exception
                Func.AppendFile("ArchiveChatLogs", ex)
            End Try
        Next
    End Sub
End Class

''' <summary>Which of a user's logs a read goes to (OfflineMessageCron reads the online log with no day limit).</summary>
Public Enum CsvLogFile As Short
    Online = 0
    Offline = 1
End Enum
