' Stores chat message records as monthly CSV files, one directory per folder name, and reads them
' back by anchor message, count, user, age or date range. Writers escape commas, line breaks and
' quotes with marker tokens, then LINQtoCSV appends rows to a file named from the UTC year and
' month. Readers split raw lines on commas, walk them newest-first with ReverseLineReader, and
' undo the escaping field by field. Unread records go under the offline root, which ReadAllLogs
' drains and can delete, and all other records go under the log root. Every append in this process
' is serialized by one shared lock, while reads take no lock.
Imports System.IO
Imports BELREDOR.FileReader
Imports BELREDOR.Common
Imports System.Globalization

Friend Class CsvLog

    ''' <summary>
    ''' Shared by every append in every folder, so two threads in this process never write to the
    ''' same monthly file at once.
    ''' </summary>
    Private Shared ReadOnly _lock As Object = New Object()

    Public Shared Sub WriteLog(ByVal folderName As String, ByVal logD As CsvLogDetails)
        Try
            Dim logPath As String
            ' Only the exact text "1" routes a record to the offline root; any other value,
            ' including empty, sends it to the log root.
            If logD.IsUnread.Equals("1") Then
                logPath = ModCommon.OFFLINE_PATH
            Else
                logPath = ModCommon.LOG_PATH
            End If
            logPath = Path.Combine(logPath, folderName)
            WriteMessageLog(logPath, logD)
        Catch ex As Exception
            Func.LogData("WriteLog", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Skips the unread check, so even an unread record lands in the regular log folder.
    ''' </summary>
    Public Shared Sub AlwaysWriteLog(ByVal folderName As String, ByVal logD As CsvLogDetails)
        Try
            WriteMessageLog(Path.Combine(ModCommon.LOG_PATH, folderName), logD)
        Catch ex As Exception
            Func.LogData("AlwaysWriteLog", ex)
        End Try
    End Sub
    Private Shared Sub WriteMessageLog(ByVal logPath As String, ByVal logD As CsvLogDetails)
        Try
            Dim CreatedTime As String
            Dim currentTime As Date
            currentTime = Now.ToUniversalTime
            ' The six-digit year-and-month text names the file, so every record written in one UTC
            ' month is appended to the same CSV.
            CreatedTime = currentTime.ToString("yyyyMM", CultureInfo.InvariantCulture)
            Dim LogFName As String
            LogFName = String.Format("{0}.csv", CreatedTime)
            LogFName = Path.Combine(logPath, LogFName)
            ' Free-text fields are escaped so that the readers' plain Split on commas keeps the
            ' columns aligned; the other fields are written unchanged.
            logD.MessageID = WriteReplaceData(logD.MessageID)
            logD.Message = WriteReplaceData(logD.Message)
            logD.DisplayName = WriteReplaceData(logD.DisplayName)
            logD.FilesAttached = WriteReplaceData(logD.FilesAttached)
            ' Every record written through this path gets IsPeer set to "1", whatever the caller
            ' supplied.
            logD.IsPeer = CStr(1)
            Dim logList As New List(Of CsvLogDetails)
            logList.Add(logD)
            WriteLog(Of CsvLogDetails)(LogFName, logList)
        Catch ex As Exception
            Func.LogData("AlwaysWriteLog", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records read markers in files named with a type prefix before the month, for example type
    ''' "S" gives S plus yyyyMM.csv. The directory-scanning ReadLog skips names starting with S or
    ''' R, so those prefixes keep such files out of message reads.
    ''' </summary>
    Public Shared Sub WriteMessageReadLog(ByVal folderName As String, ByVal type As String, ByVal logD As CsvMessageReadLogDetails)
        Try
            Dim logPath As String = Path.Combine(ModCommon.LOG_PATH, folderName)
            Dim CreatedTime As String
            Dim currentTime As Date
            currentTime = Now.ToUniversalTime
            CreatedTime = currentTime.ToString("yyyyMM", CultureInfo.InvariantCulture)
            Dim LogFName As String
            LogFName = String.Format("{0}{1}.csv", type, CreatedTime)
            LogFName = Path.Combine(logPath, LogFName)
            Dim createdDate As String = logD.CreatedTime
            Dim logList As New List(Of CsvMessageReadLogDetails)
            ' A comma-separated ID list becomes one row per ID, all with the same CreatedTime. For
            ' example, "a,b" writes two rows, and an empty list still writes one row with an empty
            ' ID.
            For Each aMsgID In logD.MessageID.Split(","c)
                aMsgID = WriteReplaceData(aMsgID)
                logList.Add(New CsvMessageReadLogDetails With {.MessageID = aMsgID, .CreatedTime = createdDate})
            Next
            WriteLog(Of CsvMessageReadLogDetails)(LogFName, logList)
        Catch ex As Exception
            Func.LogData("AlwaysWriteLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The directory is created inside the lock, so creating it and appending to the file happen as
    ''' one step. StreamWriter in append mode creates the file if it is missing.
    ''' </summary>
    Private Shared Sub WriteLog(Of T)(logFullPath As String, newList As List(Of T))
        Dim logPath As String = Path.GetDirectoryName(logFullPath)
        Try
            SyncLock _lock
                If Not Directory.Exists(logPath) Then
                    Directory.CreateDirectory(logPath)
                End If
                Using logWriter As IO.TextWriter = New StreamWriter(logFullPath, True)
                    Dim cc As New LINQtoCSV.CsvContext
                    cc.Write(newList, logWriter, GetOutputFileDescription)
                End Using
            End SyncLock
        Catch ex As UnauthorizedAccessException
            Func.LogData("ChatLog", ex)
        Catch ex As Exception
            Func.LogData("WriteLog2", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the folder's whole directory, including every monthly file, but only under the log
    ''' root; offline copies stay. A missing folder is simply a no-op.
    ''' </summary>
    Public Shared Sub DeleteChatRoomLog(ByVal folderName As String)
        Try
            Dim logPath As String
            logPath = ModCommon.LOG_PATH
            logPath = Path.Combine(logPath, folderName)
            If Directory.Exists(logPath) Then
                Directory.Delete(logPath, True)
            End If
        Catch ex As Exception
            Func.LogData("*** Error in DeleteChatRoomLog", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the given date exactly as passed, without converting to UTC as the writers do, so
    ''' callers must pass a UTC date to hit the file the writers chose.
    ''' </summary>
    Public Shared Function GetFilePath(ByVal folderName As String, fileDate As Date) As String
        Dim CreatedTime As String
        CreatedTime = fileDate.ToString("yyyyMM", CultureInfo.InvariantCulture)
        Dim LogFName As String
        LogFName = String.Format("{0}.csv", CreatedTime)
        Dim logPath As String
        logPath = ModCommon.LOG_PATH
        Return Path.Combine(logPath, folderName, LogFName)
    End Function
    ''' <summary>
    ''' Pages backwards through monthly files, starting from the month of startingDate. It stops
    ''' when the inner reader reports a match, when the remaining count reaches zero, or after at
    ''' most two files that were actually read.
    ''' </summary>
    Public Shared Function ReadLog(ByVal folderName As String, ByVal messageID As String,
                                   ByVal maxDays As Int16, ByVal totMessage As Int16,
                                   ByVal searchUserID As Long,
                                   ByVal startingDate As Date, ByVal isFullLog As Boolean) As List(Of CsvLogDetails)
        Try
            Dim isMatched, lastMessageIDMatched As Boolean
            Dim newdRDet As List(Of CsvLogDetails)
            Dim logFName As String
            Dim logPath As String = ModCommon.LOG_PATH
            Dim tDRDet As New List(Of CsvLogDetails)
            Dim endDate As Date
            Dim folderCount As Int16
            Dim messageYear As Short
            Dim messageMonth As Short
            Dim fileYear As Short
            Dim fileMonth As Short
            Dim currentDate As Date = startingDate
            Dim endMonth As Short
            Dim messageCount2 As Int16 = totMessage
            Dim dirPath As String
            dirPath = Path.Combine(logPath, folderName)
            If Not Directory.Exists(dirPath) Then Return Nothing
            ' Names are yyyyMM, so sorting by name in descending order visits the newest month
            ' first. Files prefixed S or R hold read markers and are left out.
            Dim getFiles As FileInfo() = _
                (From f In Directory.GetFiles(dirPath, "*", SearchOption.TopDirectoryOnly)
                 Where Not Path.GetFileName(f).StartsWith("S") AndAlso Not Path.GetFileName(f).StartsWith("R")
                 Select New FileInfo(f)).OrderByDescending(Function(f) f.Name).ToArray()
            If getFiles Is Nothing OrElse getFiles.Count = 0 Then Return Nothing
            ' With no anchor, the inner reader counts from the newest row instead of first looking
            ' for a message ID.
            If String.IsNullOrEmpty(messageID) Then
                lastMessageIDMatched = True
            End If
            For Each aFile In getFiles
                folderCount = folderCount + 1
                logFName = aFile.FullName
                messageYear = currentDate.Year
                messageMonth = currentDate.Month
                Dim logMonth As String
                logMonth = Right(Path.GetFileNameWithoutExtension(aFile.Name), 2)
                Integer.TryParse(logMonth, fileMonth)
                Dim logYear As String
                logYear = Left(Path.GetFileNameWithoutExtension(aFile.Name), 4)
                Integer.TryParse(logYear, fileYear)
                ' Files newer than currentDate's month are skipped. currentDate steps back only
                ' after a file is read, so skipped files do not use up the two-file allowance.
                If fileYear > messageYear Then
                ElseIf fileYear = messageYear AndAlso fileMonth > messageMonth Then
                Else
                    ' The remaining count and the ByRef flags are passed through.
                    ' lastMessageIDMatched carries over, so an anchor found in a newer file lets
                    ' counting continue in older ones.
                    newdRDet = ReadLog(logFName, messageID, maxDays, messageCount2, searchUserID, isMatched, lastMessageIDMatched, endDate)
                    If newdRDet IsNot Nothing Then
                        ' Each file's rows come back oldest-first, and older files are read later,
                        ' so prepending keeps the combined list in time order.
                        tDRDet.InsertRange(0, newdRDet)
                    End If
                    If isMatched Then Exit For
                    If Not isMatched Then
                        endMonth = currentDate.Month
                        currentDate = DateAdd(DateInterval.Month, -1, currentDate)
                        If searchUserID > 0 OrElse totMessage > 0 Then
                            ' Asks the next file only for what is still missing. For example,
                            ' totMessage 50 with 30 rows gathered asks for 20; a result of zero or
                            ' less stops the loop.
                            messageCount2 = totMessage - tDRDet.Count
                            If messageCount2 > 0 Then
                            Else
                                Exit For
                            End If
                        End If
                        If maxDays > 0 Then
                            ' endDate is the age cut that the inner reader computed from the
                            ' newest row. If that cut falls in the month just read, older files
                            ' cannot qualify.
                            If endDate.Month = endMonth Then
                                Exit For
                            ElseIf folderCount >= 2 Then
                                Exit For
                            Else
                            End If
                        Else
                            ' With no age limit, reading stops after two files. Unless a full log
                            ' was requested, the collected rows are discarded and Nothing is
                            ' returned.
                            If folderCount >= 2 Then
                                If isFullLog Then
                                    Exit For
                                Else
                                    tDRDet = Nothing
                                    Exit For
                                End If
                            Else
                            End If
                        End If
                    End If
                End If
            Next
            Return tDRDet
        Catch ex As Exception
            Func.LogData("*** Error in ReadLog", ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the current UTC month's file and falls back to the previous month only when the
    ''' current file is missing or yields no rows.
    ''' </summary>
    Public Shared Function ReadLog(ByVal folderName As String,
                                   ByVal maxDays As Int16, ByVal totMessage As Int16,
                                   ByVal searchUserID As Long) As List(Of CsvLogDetails)
        Try
            Dim isMatched, lastMessageIDMatched As Boolean
            Dim dRDet As List(Of CsvLogDetails)
            Dim logFName As String
            Dim endDate As Date
            Dim currentDate As Date = Now.ToUniversalTime

            ' No anchor message, so counting starts from the newest row.
            lastMessageIDMatched = True
            logFName = ModCommon.LOG_PATH
            logFName = Path.Combine(logFName, folderName, String.Format("{0}.csv", currentDate.ToString("yyyyMM", CultureInfo.InvariantCulture)))
            dRDet = ReadLog(logFName, "", maxDays, totMessage, searchUserID, isMatched, lastMessageIDMatched, endDate)
            If dRDet Is Nothing OrElse dRDet.Count = 0 Then
                currentDate = DateAdd(DateInterval.Month, -1, currentDate)
                logFName = Path.Combine(ModCommon.LOG_PATH, folderName, String.Format("{0}.csv", currentDate.ToString("yyyyMM", CultureInfo.InvariantCulture)))
                dRDet = ReadLog(logFName, "", maxDays, totMessage, searchUserID, isMatched, lastMessageIDMatched, endDate)
            End If
            Return dRDet
        Catch ex As Exception
            Func.LogData("*** Error in ReadLog2", ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' logPath here is the folder directory itself. The loop runs while the calendar-month
    ''' difference to eDate is zero or more. For example, sDate on day 31 of month 1 and eDate in
    ''' month 2 reads month 1, then month 2 (AddMonths clamps the day), then stops when the
    ''' difference reaches -1.
    ''' </summary>
    Public Shared Function ReadLog(ByVal logPath As String, ByVal sDate As Date, ByVal eDate As Date) As List(Of CsvLogDetails)
        Try
            Dim newdRDet As List(Of CsvLogDetails)
            Dim totDRDet As New List(Of CsvLogDetails)

            Dim currentDate As Date = sDate
            Do While DateDiff(DateInterval.Month, currentDate.Date, eDate.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0
                newdRDet = ReadLog(logPath, currentDate.ToString("yyyyMM", CultureInfo.InvariantCulture), sDate.Date, eDate.Date)
                If newdRDet IsNot Nothing Then
                    totDRDet.AddRange(newdRDet)
                End If
                currentDate = currentDate.AddMonths(1)
            Loop
            Return totDRDet
        Catch ex As Exception
            Func.LogData("ReadLog", ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Keeps only lines whose first column parses as a date within sDate to eDate. Times are
    ''' dropped before comparing, so every row on eDate's day counts. A missing file gives Nothing,
    ''' while a file with no hits gives an empty list.
    ''' </summary>
    Private Shared Function ReadLog(ByVal logPath As String, ByVal monthYear As String,
                                 ByVal sDate As Date, ByVal eDate As Date) As List(Of CsvLogDetails)
        Dim dRecord As Object
        Dim dRDet As New List(Of CsvLogDetails)
        Try
            Dim currentTime As Date
            currentTime = Now.ToUniversalTime
            logPath = Path.Combine(logPath, String.Format("{0}.csv", monthYear))
            If Not File.Exists(logPath) Then Return Nothing
            Dim rReader As New ReverseLineReader(logPath)
            Dim newLogDetails As CsvLogDetails
            Dim aLine As String()
            For Each aText In rReader
                Try
                    aLine = aText.Split(","c)
                    If IsDate(aLine(0)) AndAlso _
                        (ToDateTime(aLine(0)).Date >= sDate AndAlso _
                        ToDateTime(aLine(0)).Date <= eDate) Then
                        dRecord = AssignCSVLogDetails(aLine)
                        newLogDetails = CType(dRecord, CsvLogDetails)
                        dRDet.Add(newLogDetails)
                    End If
                Catch ex As Exception
                    Func.LogData("ReadLog2-While", ex)
                End Try
            Next
            ' The reverse reader yields newest-first, and reversing restores file order, oldest
            ' first.
            If dRDet.Count > 1 Then dRDet.Reverse()
        Catch ex As Exception
            Func.LogData("ReadLog2", ex)
        End Try
        Return dRDet
    End Function
    ''' <summary>
    ''' Maps columns by position, so this order must match the column order the writer produces.
    ''' Columns 0 to 5 must exist; a shorter line throws here, is logged, and returns a partly
    ''' filled record. Later columns are optional, so shorter rows load with those fields left at
    ''' their defaults.
    ''' </summary>
    Private Shared Function AssignCSVLogDetails(ByVal aLine() As String) As Object
        Dim newLogDetails1 As New CsvLogDetails
        Try
            Dim aLineLength As Int16 = aLine.Length
            With newLogDetails1
                .CreatedTime = aLine(0)
                .UserID = aLine(1)
                .Type = aLine(2)
                .DisplayName = ReadReplaceData(aLine(3))
                .MessageID = ReadReplaceData(aLine(4))
                .Message = ReadReplaceData(aLine(5))
                If aLineLength > 6 Then .IsUnread = aLine(6)
                If aLineLength > 7 Then .GroupChatKey = aLine(7)
                If aLineLength > 8 Then .IsGroupChat = aLine(8)
                If aLineLength > 9 Then .IsFile = aLine(9)
                If aLineLength > 10 Then .IsCustomMessage = aLine(10)
                If aLineLength > 11 Then .MailType = aLine(11)
                If aLineLength > 12 Then .MailSubject = ReadReplaceData(aLine(12))
                If aLineLength > 13 Then .FilesAttached = ReadReplaceData(aLine(13))
                If aLineLength > 14 Then .PluginID = aLine(14)
                If aLineLength > 15 Then .FromServerKey = ReadReplaceData(aLine(15))
                If aLineLength > 16 Then .IsEdit = aLine(16)
                If aLineLength > 17 Then .IsDelete = aLine(17)
                If aLineLength > 18 Then .IsSecure = aLine(18)
                If aLineLength > 19 Then .AutoClose = ReadReplaceData(aLine(19))
                If aLineLength > 20 Then .IsApiNotify = aLine(20)
                If aLineLength > 21 Then .ApiColor = ReadReplaceData(aLine(21))
                If aLineLength > 22 Then .IsApiAlert = ReadReplaceData(aLine(22))
                If aLineLength > 23 Then .IsDelivered = ReadReplaceData(aLine(23))
                If aLineLength > 24 Then .IsGroupChatSubject = ReadReplaceData(aLine(24))
                If aLineLength > 25 Then .MailToUsers = ReadReplaceData(aLine(25))
                If aLineLength > 26 Then .MailCCUsers = ReadReplaceData(aLine(26))
                If aLineLength > 27 Then .IsRightsideNotify = ReadReplaceData(aLine(27))
                If aLineLength > 28 Then .IsVoiceCall = ReadReplaceData(aLine(28))
                If aLineLength > 29 Then .IsPluginFile = ReadReplaceData(aLine(29))
                If aLineLength > 30 Then .ReplyMessageID = ReadReplaceData(aLine(30))
                If aLineLength > 31 Then .IsAcknowledgementMessage = ReadReplaceData(aLine(31))
                If aLineLength > 32 Then .ApiTitle = ReadReplaceData(aLine(32))
                If aLineLength > 33 Then .AtNotificationUser = ReadReplaceData(aLine(33))
                If aLineLength > 34 Then .IsAtNotification = ReadReplaceData(aLine(34))
                If aLineLength > 35 Then .FileDescription = ReadReplaceData(aLine(35))
                If aLineLength > 36 Then .IsHTML = ReadReplaceData(aLine(36))
                If aLineLength > 37 Then .IsPeer = ReadReplaceData(aLine(37))
                If aLineLength > 38 Then .MailToNames = ReadReplaceData(aLine(38))
                If aLineLength > 39 Then .MailCCNames = ReadReplaceData(aLine(39))
                If aLineLength > 40 Then .RemoteServerID = ReadReplaceData(aLine(40))
                If aLineLength > 41 Then .IsReactedMessage = ReadReplaceData(aLine(41))
                If aLineLength > 42 Then .TableName = ReadReplaceData(aLine(42))
                If aLineLength > 43 Then .IsVotedMessage = ReadReplaceData(aLine(43))
            End With
        Catch ex As Exception
            Func.LogData("AssignCSVLogDetails", ex)
        End Try
        Return newLogDetails1
    End Function
    ''' <summary>
    ''' Drains the offline folder. Files are read in the order GetFiles returns them, rows are
    ''' appended, and each file is deleted after its read when deleteFile is set. The directory
    ''' itself is deleted last.
    ''' </summary>
    Public Shared Function ReadAllLogs(ByVal folderName As String, _
                                       Optional ByVal searchUserID As Long = 0, _
                                       Optional ByVal totMessages As Long = 0, Optional deleteFile As Boolean = True) As List(Of CsvLogDetails)
        Try
            Dim isMatched, lastMessageIDMatched As Boolean
            Dim endDate As Date
            Dim currentDate As Date = Now.ToUniversalTime
            Dim newdRDet As List(Of CsvLogDetails)
            Dim dRDet As New List(Of CsvLogDetails)
            Dim fi As FileInfo
            Dim logDir As DirectoryInfo
            Dim messageCount As Int16 = 0

            Dim dirPath As String
            dirPath = Path.Combine(ModCommon.OFFLINE_PATH, folderName)
            If Not Directory.Exists(dirPath) Then Return Nothing

            logDir = New DirectoryInfo(dirPath)
            Dim flNames As FileInfo() = logDir.GetFiles("*.*")
            ' A user or count search starts counting at once. The flag carries over between files, while
            ' the count limit applies per file.
            If searchUserID > 0 OrElse totMessages > 0 Then lastMessageIDMatched = True
            For Each fi In flNames
                ' A per-file Try lets one failing file or delete leave the remaining files to be
                ' processed.
                Try
                    ' messageCount is always 0 and goes in as maxDays, so offline reads never
                    ' apply an age cut.
                    newdRDet = ReadLog(fi.FullName, "", messageCount, CShort(totMessages), searchUserID, isMatched, lastMessageIDMatched, endDate)
                    If newdRDet IsNot Nothing AndAlso newdRDet.Count > 0 Then
                        dRDet.AddRange(newdRDet)
                    End If
                    If deleteFile Then
                        fi.Delete()
                    End If
                Catch ex As Exception
                    Func.LogData("*** Error in ReadAllLogs2", ex)
                End Try
            Next fi
            Try
                If deleteFile Then
                    Directory.Delete(dirPath, True)
                End If
            Catch ex As Exception
                Func.LogData("*** Error in ReadAllLogs3", ex)
            End Try
            Return dRDet
        Catch ex As Exception
            Func.LogData("*** Error in ReadAllLogs", ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' This reader does the work for every count, anchor and age search. isMatched is reset on each
    ''' call and tells the caller to stop. lastMessageIDMatched and endDate carry state between
    ''' files. Rows are gathered newest-first and returned oldest-first, with Nothing returned when
    ''' the file is missing.
    ''' </summary>
    Private Shared Function ReadLog(ByVal logPath As String, ByVal messageID As String, ByVal maxDays As Int16,
                                    ByVal totMessage As Int16, ByVal searchUserID As Long,
                                    ByRef isMatched As Boolean, ByRef lastMessageIDMatched As Boolean, ByRef endDate As Date) As List(Of CsvLogDetails)

        Dim logDetails As List(Of CsvLogDetails)
        Dim aLine As String()
        Dim messageCount As Int16
        Dim cutDate As Date
        Dim isLimitReached As Boolean
        Try
            isMatched = False
            Dim currentTime As Date
            currentTime = Now
            currentTime = currentTime.ToUniversalTime
            If Not File.Exists(logPath) Then Return Nothing
            Dim rReader As New ReverseLineReader(logPath)
            logDetails = New List(Of CsvLogDetails)
            Dim searchByMsgID As Boolean = Not String.IsNullOrEmpty(messageID)
            ' This default cut counts back from the current time. It is replaced below, either by
            ' the caller's endDate or by a cut measured from this file's newest row.
            currentTime = DateAdd(DateInterval.Day, maxDays * -1, Now)
            currentTime = currentTime.ToUniversalTime
            cutDate = currentTime.Date
            ' A year above 1900 means an earlier file already fixed the cut, so that same cut is
            ' reused and not recomputed from this file.
            If maxDays > 0 AndAlso endDate.Year > 1900 Then
                isLimitReached = True
                cutDate = endDate
            End If
            ' A count or user search always goes through the anchor branch, even with no message
            ' ID, so the counting logic below applies.
            If (Not searchByMsgID) AndAlso (searchUserID > 0 OrElse totMessage > 0) Then
                searchByMsgID = True
            End If
            For Each aText In rReader
                aLine = aText.Split(","c)
                ' A line needs more than four columns so that the message-ID column at index 4
                ' exists.
                If aLine.Length > 4 Then
                    Try
                        ' The cut is measured from the newest row, not from now. For example,
                        ' maxDays 7 with a newest row on day 20 gives a cut on day 13, and that
                        ' cut is handed back through endDate.
                        If Not isLimitReached AndAlso maxDays > 0 Then
                            isLimitReached = True
                            currentTime = DateAdd(DateInterval.Day, maxDays * -1, ToDateTime(aLine(0)))
                            cutDate = currentTime.Date
                            endDate = cutDate
                        End If
                        If searchByMsgID Then
                            If searchUserID > 0 OrElse totMessage > 0 Then
                                'Check Message ID befor reading from logs by message count or user id
                                If Not lastMessageIDMatched AndAlso aLine(4).Equals(messageID) Then
                                    lastMessageIDMatched = True
                                    Continue For
                                ElseIf Not lastMessageIDMatched Then
                                    Continue For
                                Else
                                    ' Val compares the user column as a number. Rows by other
                                    ' users are skipped without raising the count.
                                    If searchUserID = 0 OrElse searchUserID = Val(aLine(1)) Then
                                        messageCount = messageCount + 1
                                        ' Trace with totMessage 3: rows one to three are counted
                                        ' and kept. The fourth raises the count to 4, sets
                                        ' isMatched and exits, so exactly three rows are returned.
                                        If messageCount <= totMessage Then
                                            'Continue reading current file until reached totMessage count
                                        Else
                                            isMatched = True
                                            Exit For
                                        End If
                                    Else
                                        'Continue reading current file to get total messages which entered
                                        'by the specified user,
                                        Continue For
                                    End If
                                End If
                            Else
                                ' In an anchor-only search, rows newer than the anchor are
                                ' collected and the anchor row is not. With maxDays, the first row
                                ' older than the cut also stops the read.
                                If aLine(4).Equals(messageID) Then
                                    isMatched = True
                                    Exit For
                                ElseIf maxDays > 0 Then
                                    If ToDateTime(aLine(0)) < cutDate Then
                                        isMatched = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        Dim aLineLength As Int16 = aLine.Length
                        Dim logD1 As CsvLogDetails = AssignCSVLogDetails(aLine)
                        ' In a user search, custom and group-chat rows are dropped. The count they
                        ' added above is undone, so they do not use up the quota.
                        If searchUserID > 0 Then
                            If CsvCommon.CBoolean(logD1.IsCustomMessage) OrElse CsvCommon.CBoolean(logD1.IsGroupChat) Then
                                messageCount = messageCount - 1
                                Continue For
                            End If
                        End If
                        logDetails.Add(logD1)
                    Catch ex As Exception
                    End Try
                End If
            Next
            ' Reversing the newest-first rows gives the caller oldest-first order.
            If logDetails.Count > 1 Then logDetails.Reverse()
            Return logDetails
        Catch ex As Exception
            Func.LogData("*** Error in ReadLog2", ex)
        End Try
        Return Nothing
    End Function
    Private Shared Function GetInputFileDescription() As Object
        Dim inputFileDescription As New LINQtoCSV.CsvFileDescription
        With inputFileDescription
            .SeparatorChar = ","c
            ' the default
            .EnforceCsvColumnAttribute = True
            .QuoteAllFields = True
            .FirstLineHasColumnNames = False
            ' for added safety, explicitly set whether or not there are column names on the first line;
            ' otherwise, the library by default auto-detects the presence of the headers by comparing them to
            ' the property names or Column attributes
        End With
        Return inputFileDescription
    End Function
    Private Shared Function GetOutputFileDescription() As Object
        Dim outputFileDescription As New LINQtoCSV.CsvFileDescription
        With outputFileDescription
            .SeparatorChar = ","c
            ' Only properties that carry a column attribute are written. Because there is no
            ' header row, repeated appends never put header lines in the middle of a file.
            .EnforceCsvColumnAttribute = True
            ' ensure we export data only for those properties with a ColumnAttribute
            .FirstLineHasColumnNames = False
            ' LINQtoCSV uses this culture when it formats non-string values, so any dates or
            ' numbers written in those fields follow that culture's format.
            .FileCultureName = "nl-NL"
        End With
        Return outputFileDescription
    End Function
    Private Shared Function WriteReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        ' CRLF is replaced before the lone CR and LF, so one Windows line break becomes a single
        ' marker rather than two. For example, a,b plus CRLF plus c becomes a>C>b>CRLF>c. Null
        ' becomes an empty string.
        Return msg.Replace(",", ">C>").Replace(Chr(13) + Chr(10), ">CRLF>").Replace(Chr(10), ">CRLF>").Replace(Chr(13), ">CRLF>").Replace("""", ">DOQS>")
    End Function
    Private Shared Function ReadReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        ' Literal quotes are stripped before >DOQS> is turned back into a quote; doing it the
        ' other way round would delete the restored quotes. Every >CRLF> comes back as vbNewLine,
        ' so a lone LF that was written reads back as a full newline.
        Return msg.Replace(">C>", ",").Replace(">CRLF>", vbNewLine).Replace("""", "").Replace(">DOQS>", """")
    End Function
End Class
