Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports BELREDOR.CALTANIA.DTO
Imports System.IO
Imports BELREDOR.ValvaTec


''' <summary>
''' Builds an HTML transcript of chat history in a string buffer from CSV log records of one-to-one
''' chats, group chats and chat rooms. The public AppendLog and AppendChatRoomLog overloads load
''' records for a date range or a message ID. They walk the records in order, writing a date header
''' whenever the local day changes. The private overloads write the markup for each message and
''' header. The fields _prevName, _prevDate, _startChat, _newName and _clrbk carry state between
''' these calls, so each loader resets them before its loop and updates them after each message.
''' GetLogList returns the HTML with local paths and double quotes rewritten, and ClearLog empties
''' it.
''' </summary>
Public Class ViewLog

    ''' <summary>
    ''' Receives every piece of markup through AppendChatLog(msg). Most of the public loaders' catch
    ''' blocks replace it with an empty builder, so a failed load leaves no partial transcript.
    ''' </summary>
    Private _logs As New StringBuilder
    ''' <summary>
    ''' Display name of the last message written. IsLastUser compares it with the next sender to
    ''' decide whether that sender's header can be left out.
    ''' </summary>
    Private _prevName As String
    ''' <summary>
    ''' Time of the last message written. #1/1/1900# is the "nothing written yet" sentinel, and the
    ''' loaders test it through Year = 1900.
    ''' </summary>
    Private _prevDate As Date
    ''' <summary>
    ''' Other party of the current one-to-one block. When a message names neither this person nor
    ''' the viewer, AppendChatLog starts a new block.
    ''' </summary>
    Private _newName As String
    ''' <summary>
    ''' When True, the next writer starts a new block (header and background switch), and IsLastUser
    ''' returns False so the sender header is always shown.
    ''' </summary>
    Private _startChat As Boolean
    ''' <summary>
    ''' Flips between "whitebk" and "greybk" each time a block or day starts. It is used as the div
    ''' id that shades blocks, and "greybk" also makes reply quotes use "white".
    ''' </summary>
    Private _clrbk As String = "whitebk"
    ''' <summary>
    ''' Group chat key of the last group message written. When the next message's key differs, a new
    ''' group block with its own participant header begins.
    ''' </summary>
    Private _prevGroupchatKey As String
    ''' <summary>
    ''' Filled by the list overload of AppendLog and reused by AppendGroupChatLog to turn user IDs
    ''' into display names, so group rendering depends on that load happening first.
    ''' </summary>
    Private _aUsers As User()

    ''' <summary>
    ''' Only the buffer is reset. _clrbk keeps its value, so the shading alternation carries on into
    ''' the next report, while the loaders reset the other state themselves.
    ''' </summary>
    Public Sub ClearLog()
        _logs.Clear()
        _logs = New StringBuilder()
    End Sub

    ''' <summary>
    ''' Takes the raw buffer through four rewrites in a fixed order. The \" to ' step has to run
    ''' before backslashes become slashes, or \" would turn into /'. Example with current directory
    ''' C:\App: C:\App\client\img.png loses the C:\App\client prefix, leaving \img.png, which then
    ''' becomes /img.png.
    ''' </summary>
    Public Function GetLogList()
        Dim LogList As String = _logs.ToString
        ' Regex.Escape makes the directory's backslashes and dots literal, and the trailing \\ is
        ' a regex-escaped single backslash before "client". With IgnoreCase the match does not
        ' depend on the path's letter case.
        Dim catchClient As String = String.Format("{0}\\client", Regex.Escape(Environment.CurrentDirectory))
        Dim reg2 As New Regex(catchClient, RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)
        LogList = reg2.Replace(LogList, "")
        ' Matches a backslash followed by a double quote, as found in escaped attribute text, and
        ' turns each pair into a single quote.
        Dim reg As New Regex("\\""", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)
        LogList = reg.Replace(LogList, "'")
        LogList = LogList.Replace("""", "'")
        LogList = LogList.Replace("\", "/")

        Return LogList
    End Function

    ''' <summary>
    ''' Returns without appending anything when the ID is 0 or no room is found. Otherwise it hands
    ''' the room's key and name to the full overload with no user filter and no download URL.
    ''' </summary>
    Public Sub AppendChatRoomLog(ByVal startDate As Date, ByVal endDate As Date, ByVal chatroomID As Long,
        ByVal companyID As Long)

        Try
            If chatroomID = 0 Then Return

            Dim objChatRoom As BELREDOR.CALTANIA.DTO.ChatRoom = gLS.GetChatRoomByRoomID(chatroomID)

            If objChatRoom Is Nothing Then Return

            AppendChatRoomLog(startDate, endDate, objChatRoom.RoomKey, objChatRoom.RoomName, "", companyID, "")

        Catch ex As Exception
            _logs = New StringBuilder
            Func.AppendFile("AppendChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the full overload, which falls back to an OfflineMessages folder, this one appends
    ''' nothing unless the "LP" setting of gCOMPANYID has a value and the key is non-empty. It
    ''' passes fileDownloadUrl on, so file messages become links.
    ''' </summary>
    Public Sub AppendChatRoomLog(ByVal chatroomKey As String, ByVal startDate As Date, ByVal endDate As Date,
            ByVal fileDownloadUrl As String)
        Try
            Dim companyID = gCOMPANYID
            Dim s As Settings = gLS.GetSettings(companyID, "LP")
            If s Is Nothing OrElse String.IsNullOrEmpty(s.Value) OrElse String.IsNullOrEmpty(chatroomKey) Then Return

            Dim objChatRoom As BELREDOR.CALTANIA.DTO.ChatRoom = gLS.GetChatRoomByRoomKey(chatroomKey)

            If objChatRoom Is Nothing Then Return

            AppendChatRoomLog(startDate, endDate, objChatRoom.RoomKey, objChatRoom.RoomName, "", companyID, fileDownloadUrl)

        Catch ex As Exception
            _logs = New StringBuilder
            Func.AppendFile("AppendChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads up to totalMessage records around messageID for the user and searchUserID
    ''' conversation, then renders them through the list overload. This catch logs without clearing
    ''' the buffer, and errors inside the list overload are handled there.
    ''' </summary>
    Public Sub AppendLog(ByVal companyID As Long, ByVal userID As Long, ByVal searchUserID As Long,
        ByVal messageID As String, ByVal startDate As Date, ByVal totalMessage As Short)

        Try
            Dim targetpath As String = System.IO.Path.Combine(CsvLog.GetCompanyLogPath(companyID), companyID, userID)
            Dim outShouldGetMessageFromServer As Boolean
            Dim csvLogs As List(Of CsvLogDetails) = CsvLog.ReadLog(companyID, userID, messageID, 0, totalMessage, searchUserID, startDate, False, outShouldGetMessageFromServer, #1/1/1900#, "", #1/1/1900#)
            AppendLog(companyID, userID, csvLogs)

        Catch ex As Exception
            Func.AppendFile("AppendLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The numeric company and user IDs become path segments under the company log path, for
    ''' example base\5\42. Records between startDate and endDate are read from that folder.
    ''' </summary>
    Public Sub AppendLog(ByVal startDate As Date, ByVal endDate As Date, ByVal userID As Long, ByVal companyID As Long)
        Try
            Dim chatLogs As List(Of CsvLogDetails) = CsvLog.ReadLog(System.IO.Path.Combine(CsvLog.GetCompanyLogPath(companyID), companyID, userID), startDate, endDate)
            AppendLog(companyID, userID, chatLogs)

        Catch ex As Exception
            _logs = New StringBuilder
            Func.AppendFile("AppendLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one user's one-to-one records in order and injects each day's group chats right
    ''' after that day's date header. fromName is the viewing user's display name, and it stays
    ''' empty when userID is 0 or not found.
    ''' </summary>
    Public Sub AppendLog(ByVal companyID As Long, ByVal userID As Long, ByVal chatLogs As List(Of CsvLogDetails))
        Dim closestreamOrfromName As String
        Dim closestreamOrtoName As String
        Dim IsEdited As Boolean

        Try
            Dim fromName As String = String.Empty
            ' A Nothing list returns before the user lookup, leaving the buffer untouched.
            If chatLogs Is Nothing Then Return
            _aUsers = gLS.GetUserListWithPhoto(companyID)

            If userID > 0 Then
                fromName = _aUsers.Where(Function(u) u.UserID = userID).Select(Function(u) u.DisplayName).FirstOrDefault()
            End If
            ' Group chat records are set aside once. They are rendered as a batch per day when
            ' that day's header is written, not at their own place in the stream.
            Dim groupChatLogs As List(Of CsvLogDetails) = chatLogs.Where(Function(m) m.IsGroupChat = "1").ToList()

            ' Resetting to the sentinels guarantees the first rendered record gets a date header.
            _prevDate = #1/1/1900#
            _prevGroupchatKey = String.Empty
            Dim photoKey As String
            For Each log As CsvLogDetails In chatLogs
                Try
                    ' Reaction and vote records are never rendered and do not move the date state.
                    If CBoolean(log.IsReactedMessage) OrElse CBoolean(log.IsVotedMessage) Then Continue For


                    Dim da = ConvertDateString(log.CreatedTime)
                    ' Day boundaries follow the local calendar, because each stored time is
                    ' converted to local time before any comparison.
                    Dim chattime As Date = da.ToLocalTime

                    ' Example: a previous message at 23:50 and this one at 00:10 the next local
                    ' day give DateDiff 1, so a new header is written. The test runs before the
                    ' group-chat skip below, so a day with only group messages still gets its
                    ' header.
                    If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, chattime.Date) <> 0 Then
                        _startChat = True
                        AppendChatLog("<div  class=""logdateorange"">" & chattime.ToString("dd/MM/yyyy") & "</div><div class=""datebox""> <span class=""datefont"">" & chattime.ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(chattime) & "</span></div><br><br>")
                        _prevName = String.Empty
                        ' After the group batch runs, AppendGroupChatLog leaves _prevDate at that
                        ' day's last group message. Later group records of the same day therefore
                        ' do not trigger the batch again.
                        _prevDate = #1/1/1900#

                        Dim groupChatsOf1Date As List(Of CsvLogDetails) = groupChatLogs.Where(Function(m) ConvertDateString(m.CreatedTime).ToLocalTime.Date = chattime.Date).ToList()
                        AppendGroupChatLog(fromName, groupChatsOf1Date)
                    End If
                    ' Group records were already written in the day batch, so here they are only
                    ' skipped.
                    If CBoolean(log.IsGroupChat) Then Continue For

                    photoKey = String.Empty
                    Dim toName = String.Empty
                    Dim msg As String = StringHelper.ReplaceNewlineToBR(log.Message)
                    msg = Emotions.ReplaceEmotionSymbolToImage(msg)

                    ' Several recipients are separated by ";" and their names joined with "; ", so
                    ' "12;15" becomes "Ann; Bob". IDs not found in _aUsers are dropped from the
                    ' list.
                    If log.UserID.Contains(";") Then
                        Dim uids() As String = log.UserID.Split(";"c)
                        toName = String.Join("; ", _aUsers.Where(Function(u) uids.Contains(u.UserID)).Select(Function(u) u.DisplayName).ToArray)
                    Else
                        toName = _aUsers.Where(Function(u) u.UserID = log.UserID).Select(Function(u) u.DisplayName).FirstOrDefault()
                    End If
                    ' Falls back to the name stored in the record when no known user matches, then
                    ' to an empty string so the Contains calls below cannot fail on Nothing.
                    If String.IsNullOrEmpty(toName) Then
                        toName = log.DisplayName
                    End If
                    If toName Is Nothing Then toName = String.Empty
                    IsEdited = False

                    ' Edited plain messages get the "@Edited: " prefix here. Edited replies are
                    ' prefixed in AppendChatLog after the quoted text is separated from the reply.
                    If CBoolean(log.IsEdit) Then
                        IsEdited = True
                        If String.IsNullOrEmpty(log.ReplyMessageID) Then 'If Not Reply then
                            msg = ConvertToEditedMessage(msg)
                        End If 'Edit with Reply msg has a separated editedtime in log
                    End If

                    ' A deleted record's text is replaced entirely by the deletion marker built
                    ' from the original record, if one is found.
                    If CBoolean(log.IsDelete) Then
                        msg = ConvertToDeletedMessage(chatLogs, log.MessageID)
                    End If


                    ' For Type "S" the viewer is the from side. For any other type the names swap
                    ' so the other party is the from side.
                    If log.Type.Equals("S") Then
                        closestreamOrfromName = fromName
                        closestreamOrtoName = toName
                    Else
                        closestreamOrfromName = toName
                        closestreamOrtoName = fromName
                    End If
                    ' A photo is looked up only for a single recipient, using the first ID. A
                    ' non-numeric ID makes CLng throw, and the per-record catch then logs and
                    ' skips just that record.
                    If Not toName.Contains(";") Then
                        Dim rightUserID As Long
                        If log.UserID.Contains(";") Then
                            rightUserID = CLng(log.UserID.Split(";"c)(0))
                        Else
                            rightUserID = CLng(log.UserID)
                        End If
                        Dim rightPhoto As Photo = _aUsers.Where(Function(u) u.UserID = rightUserID).Select(Function(u) u.UserPhoto).FirstOrDefault()
                        If rightPhoto IsNot Nothing Then
                            photoKey = rightPhoto.PhotoKey
                        End If
                    End If
                    AppendChatLog(chattime, fromName, closestreamOrfromName, closestreamOrtoName, msg, photoKey, CBoolean(log.IsCustomMessage), log.MailType, log.FilesAttached, CBoolean(log.IsSecure), companyID, CBoolean(log.IsApiNotify), log.ApiColor, log.MailSubject _
                     , log.ReplyMessageID, IsEdited)
                    ' Stores the from side and time so IsLastUser can merge the next message from
                    ' the same person in the same minute.
                    _prevName = closestreamOrfromName
                    _prevDate = chattime
                Catch ex As Exception
                    Func.AppendFile("AppendLog-For", ex)
                End Try
            Next
            ' Makes whatever is appended next, such as another loader's output, open a fresh
            ' block.
            _startChat = True
        Catch ex As Exception
            _logs = New StringBuilder
            Func.AppendFile("AppendLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every other writer builds its markup and funnels it through here into _logs.
    ''' </summary>
    Private Sub AppendChatLog(ByVal msg As String)
        _logs.Append(msg)
    End Sub

    ''' <summary>
    ''' Writes one one-to-one message and, when a new block begins, its header. The caller, not this
    ''' method, updates _prevName and _prevDate afterwards.
    ''' </summary>
    Private Sub AppendChatLog(ByVal chattime As Date, ByVal currentDisplayname As String, ByVal fromName As String, ByVal toName As String,
                              ByVal msg As String, ByVal photoKey As String, ByVal isAnnouncement As Boolean,
                              ByVal mailType As String, ByVal attachedFiles As String, ByVal isSecure As Boolean, ByVal companyID As Long, ByVal isApiNotify As Boolean?, ByVal apiColor As String, ByVal mailsubject As String _
                              , Optional replyMessageID As String = "", Optional ByVal isEdited As Boolean = False)

        Dim closestreamOrfromName As String
        Dim notificationMsg As String = String.Empty
        ' RTL is detected on the text as passed in, before any reply text replaces it.
        Dim isRTL As Boolean = Func.IsRTL(msg)
        Dim replyMessage As String = String.Empty
        Dim jsonMsg As JsonMessage

        Try
            Dim bulletImage As String = HtmlHelper.GetBulletImage("", "read")

            ' Picks whichever name is not the viewer. With viewer "Ann", from "Ann" and to "Bob",
            ' the other party is "Bob".
            If currentDisplayname.Equals(fromName) Then
                closestreamOrfromName = toName
            Else
                closestreamOrfromName = fromName
            End If

            ' A new block starts when the other party is neither the block's current _newName nor
            ' the viewer. `Not x = y` compares first and then negates.
            If Not _startChat AndAlso Not _newName = currentDisplayname _
                        And Not _newName = closestreamOrfromName Then _startChat = True

            ' Announcements and mail always open their own block.
            If isAnnouncement Then
                _startChat = True
            End If
            ' Computed before _startChat is cleared, so the first message of a new block always
            ' shows its "Says:" header.
            Dim skipHeader As Boolean = IsLastUser(fromName, chattime.ToString("hh:mm tt"))
            If _startChat Then
                Dim text As String
                _startChat = False
                _newName = closestreamOrfromName

                If _clrbk = "whitebk" Then _clrbk = "greybk" Else _clrbk = "whitebk"

                If isAnnouncement Then
                    ' Clearing _newName means the next ordinary message compares against an empty
                    ' name and so opens a new block.
                    _newName = String.Empty
                    ' Mail type "A" gets the announcement banner and icon, and any other type gets
                    ' the mail banner. The direction depends on whether the viewer is the sender.
                    If mailType.Equals("A") Then
                        'Announcement
                        If currentDisplayname.Equals(fromName) Then
                            text = "Announcement To: " & toName
                        Else
                            text = "Announcement From: " & fromName
                        End If
                        AppendChatLog("<div id=""" & _clrbk & """><div  class=""logfromname"">" & _
                                    HtmlHelper.EmbedImageToHtmlImage(My.Resources.Resources.ann3, "ac1.png", "", "bottom", 0, 0) & "   " & text & "</div></div><br>")
                    Else
                        'Mail
                        If currentDisplayname.Equals(fromName) Then
                            text = "Mail To: " & toName
                        Else
                            text = "Mail From: " & fromName
                        End If
                        AppendChatLog("<div id=""" & _clrbk & """><div  class=""logfromname"">" & _
                                   HtmlHelper.EmbedImageToHtmlImage(My.Resources.Resources.emaill, "ac3.png", "", "bottom", 0, 0) & "   " & text & "</div></div><br>")
                    End If
                Else
                    ' The ordinary block header shows the other party's photo and name.
                    AppendChatLog("<div id=""" & _clrbk & """><div  class=""logfromname "">" & HtmlHelper.GetUserImage(photoKey, companyID, "middle") & "   " & closestreamOrfromName & "</div></div><br>")
                End If

            End If
            ' When the record is a reply, GetReplyMessage builds the quoted part. If jsonMsg comes
            ' back set, its Message becomes the body, with the edit prefix added here because
            ' AppendLog skipped it for replies.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessage = HtmlHelper.GetReplyMessage(jsonMsg, msg, 0, "", replyMessageID, IIf(_clrbk = "greybk", "white", ""))
                If jsonMsg IsNot Nothing Then
                    If isEdited Then
                        msg = ConvertToEditedMessage(jsonMsg.Message)
                    Else
                        msg = jsonMsg.Message
                    End If
                End If
            End If

            ' The announcement or mail body adds optional subject and attachment lines, then
            ' either API notification markup or a bulleted body with the full timestamp.
            If isAnnouncement Then
                Dim files As String = String.Empty
                Dim mailSubjectTxt As String = String.Empty
                If Not String.IsNullOrEmpty(mailsubject) Then
                    mailSubjectTxt = "<div id=""" & _clrbk & """ class=""msg_body""> Subject : " & mailsubject & "</div>"
                End If
                If Not String.IsNullOrEmpty(attachedFiles) Then
                    files = "<div id=""" & _clrbk & """ class=""msg_body""> Files Attached : " & attachedFiles & "</div>"
                End If
                If isApiNotify = True Then
                    notificationMsg &= ApiNotification.GetNotificationMessage(fromName, chattime, msg, apiColor, "", True)
                    fromName = String.Empty
                    AppendChatLog(notificationMsg)
                Else
                    AppendChatLog(mailSubjectTxt & files &
                                "<div id=""" & _clrbk & """> <span class=""bullet"">" & bulletImage & "</span><span  class=""msg_body"">" & msg & "</span>" &
                                "<div class=""msg_time"">" & ToFullDateTimeFormat(chattime) & "</div><br /><br /><br></div>")
                End If
            ElseIf isSecure Then
                ' Secure messages get no reply quote and no RTL attribute. Their body is framed by
                ' dashes, so "hi" shows as "-----hi-----".
                AppendChatLog("<div id=""" & _clrbk & """>" & IIf(Not skipHeader, "<span class=""nickname"" >" & fromName & " Says: </span><div class=""msg_time"">" & ToFullDateTimeFormat(chattime) & "</div><br />", ""))
                msg = "-----" & msg & "-----"
                AppendChatLog("<div class=""msg_leftgc"">" & msg & "</div><br /></div>")
            Else
                If isApiNotify = True Then
                    notificationMsg &= ApiNotification.GetNotificationMessage(fromName, chattime, msg, apiColor, "", True)
                    fromName = String.Empty
                    AppendChatLog(notificationMsg)
                Else
                    ' The header is left out when the same sender posted in the same minute. The
                    ' reply quote comes before the body, and dir='rtl' is added for right-to-left
                    ' text.
                    AppendChatLog("<div id=""" & _clrbk & """>" & IIf(Not skipHeader, "<span class=""nickname"">" & fromName & " Says: </span><div class=""msg_time"">" & ToFullDateTimeFormat(chattime) & "</div><br />", "") &
                               "<div  class=""bullet"">" & bulletImage & "</div><div  class=""msg_body"" " &
                               IIf(isRTL, "dir='rtl'", "") & ">" & replyMessage & msg & "</div><br /></div>")
                End If
            End If

        Catch ex As Exception
            Func.AppendFile("AppendChatLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a room's records in a date range, optionally only one display name's messages.
    ''' Records are read from logPath\companyID\roomKey, where logPath is the "LP" setting or
    ''' CurrentDirectory\OfflineMessages when that setting is missing or empty.
    ''' </summary>
    Public Sub AppendChatRoomLog(ByVal startDate As Date, ByVal endDate As Date, ByVal roomKey As String,
                                 ByVal roomName As String, ByVal userDisplayName As String, ByVal companyID As Long,
                                 Optional ByVal fileDownloadUrl As String = "")
        Try
            Dim s As Settings = gLS.GetSettings(companyID, "LP")
            Dim logPath As String
            If s Is Nothing OrElse String.IsNullOrEmpty(s.Value) Then
                logPath = System.IO.Path.Combine(Environment.CurrentDirectory, "OfflineMessages")
            Else
                logPath = s.Value
            End If

            Dim chatLogs As List(Of CsvLogDetails) = CsvLog.ReadLog(System.IO.Path.Combine(logPath, companyID, roomKey), startDate, endDate)
            If chatLogs Is Nothing Then Return

            ' Get only message of a user if userDisplayName is set
            If Not String.IsNullOrEmpty(userDisplayName.Trim) Then chatLogs = chatLogs.Where(Function(u) u.DisplayName = userDisplayName).ToList()

            ' The participant list, for example "Ann, Bob", appears once in the room banner.
            Dim roomUsers As List(Of ChatRoomUser) = gLS.GetChatRoomUserWithDisplayname(roomKey)

            Dim presentUsers As String = String.Join(", ", roomUsers.Select(Function(u) u.UserDisplayName).ToArray)

            Dim hasFileDownloadUrl As Boolean = Not String.IsNullOrEmpty(fileDownloadUrl)
            ' Resetting to the sentinels ensures a date header, and the banner test below, fire on
            ' the first record.
            _prevName = String.Empty
            _prevDate = #1/1/1900#
            _prevGroupchatKey = String.Empty
            For Each log As CsvLogDetails In chatLogs
                If CBoolean(log.IsReactedMessage) OrElse CBoolean(log.IsVotedMessage) Then Continue For

                Dim da = ConvertDateString(log.CreatedTime)
                Dim chattime = da.ToLocalTime

                ' The same local-day test as in AppendLog. Each new day also flips the shading.
                If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, chattime.Date) <> 0 Then
                    _startChat = True
                    AppendChatLog("<div  class=""logdateorange"">" & chattime.ToString("dd/MM/yyyy") & "</div><div class=""datebox""> <span class=""datefont"">" & chattime.ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(chattime) & "</span></div><br><br>")

                    If _clrbk = "whitebk" Then _clrbk = "greybk" Else _clrbk = "whitebk"

                    ' The banner is written only before the first day's messages, while _prevDate
                    ' still holds the sentinel. "Sales" with Ann and Bob shows "Sales:  Ann, Bob".
                    If _prevDate.Year = 1900 Then
                        If Not String.IsNullOrEmpty(roomName) Then
                            roomName = roomName & ":  "
                        End If
                        AppendChatLog("<div id=""" & _clrbk & """><div  class=""logfromName"">" &
                                          HtmlHelper.EmbedImageToHtmlImage(My.Resources.Resources.hash_dark_20, "hash_dark_20.png", "", "middle", 0, 0) & "   " &
                                          roomName & presentUsers & "</div></div><br>")
                    End If
                End If
                ' File messages become links carrying the URL-encoded room key, message ID and
                ' file name, plus the date in yyyy/MM/dd form with the invariant culture, so it
                ' does not depend on the user's locale.
                If CBoolean(log.IsFile) Then
                    If hasFileDownloadUrl Then
                        ' Records are rewritten in place. A later deletion marker that quotes an
                        ' earlier record therefore shows that record's already-rewritten text.
                        log.Message = $"<a href='{fileDownloadUrl}&roomKey={Uri.EscapeDataString(roomKey)}&createdDate={chattime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)}&hash={Uri.EscapeDataString(log.MessageID)}&fileName={Uri.EscapeDataString(ConvertFileName(log.Message))}' target='_blank'>{log.Message}</a>"
                    End If
                End If

                ' Edited replies are prefixed in the reply branch below instead.
                If CBoolean(log.IsEdit) AndAlso String.IsNullOrEmpty(log.ReplyMessageID) Then
                    log.Message = ConvertToEditedMessage(log.Message)
                End If

                If CBoolean(log.IsDelete) Then
                    log.Message = ConvertToDeletedMessage(chatLogs, log.MessageID)
                End If
                Dim replyMessage As String = String.Empty
                If Not String.IsNullOrEmpty(log.ReplyMessageID) Then
                    Dim jsonMsg As JsonMessage = Nothing
                    replyMessage = HtmlHelper.GetReplyMessage(jsonMsg, log.Message, 0, "", log.ReplyMessageID, IIf(_clrbk = "greybk", "white", ""))
                    If jsonMsg IsNot Nothing Then
                        If CBoolean(log.IsEdit) Then
                            log.Message = ConvertToEditedMessage(jsonMsg.Message)
                        Else
                            log.Message = jsonMsg.Message
                        End If
                    End If
                End If

                ' The quoted reply markup is placed directly before the message body.
                AppendChatRoomLog(chattime, log.DisplayName, replyMessage & log.Message)
            Next

        Catch ex As Exception
            Func.AppendFile("AppendChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the part between "[File:" and the last "-" that still allows a match, trimmed, or
    ''' the input unchanged when there is no match. Example: "[File:a-b.pdf - 3 KB]" gives
    ''' "a-b.pdf".
    ''' </summary>
    Public Shared Function ConvertFileName(content As String) As String
        Dim fileContent As String = content
        Dim m As Match = Regex.Match(content, "\[File:(?<filename>.*)-\s*.*\]", RegexOptions.IgnoreCase)
        If m.Success Then
            fileContent = m.Groups("filename").Value.Trim
        End If

        Return fileContent
    End Function

    Private Function ConvertToEditedMessage(msg As String) As String
        Return String.Format("@Edited: {0}", msg)
    End Function

    Private Function ConvertToDeletedMessage(chatLogs As List(Of CsvLogDetails), messageID As String) As String
        Try

            Dim msg As String = "@Deleted"
            If chatLogs IsNot Nothing AndAlso Not String.IsNullOrEmpty(messageID) Then
                Dim findedLog = chatLogs.FirstOrDefault(Function(log) log.MessageID = messageID AndAlso log.IsDelete = "" AndAlso log.IsEdit = "")
                If findedLog IsNot Nothing Then
                    msg = String.Format("{0}: [[{1}]]", msg, findedLog.Message)
                End If
            End If

            Return msg
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes one room message. It shows the header unless IsLastUser reports the same sender in
    ''' the same minute, and converts emoticons here because the room loader does not. RTL is tested
    ''' before that conversion.
    ''' </summary>
    Private Sub AppendChatRoomLog(ByVal chatTime As Date, ByVal FromName As String, ByVal msg As String)

        Dim gUsers As String = ""
        Try
            Dim bulletImage As String = HtmlHelper.GetBulletImage("", "read")
            Dim skipHeader As Boolean = IsLastUser(FromName, chatTime.ToString("hh:mm tt"))
            Dim isRTL As Boolean = Func.IsRTL(msg)


            Dim message = Emotions.ReplaceEmotionSymbolToImage(msg)

            AppendChatLog(("<div id=""" & _clrbk & """>" &
                            IIf(Not skipHeader, "<span class=""nickname"" >" & FromName & " Says: </span><div class=""msg_time"">" & ToFullDateTimeFormat(chatTime) & "</div><br />", "") &
                               "<div  class=""bullet" & gUsers & """>" & bulletImage & "</div><div class=""msg_body"" ") &
                               IIf(isRTL, "dir='rtl'", "") & (">" & message & "</div><br /></div>"))

            ' Updates the merge state itself and clears _startChat, so only the first message
            ' after a day header is forced to show its header.
            _prevName = FromName
            _prevDate = chatTime
            _startChat = False

        Catch ex As Exception
            Func.AppendFile("AppendChatRoomLog2", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one day's group chat messages, grouped by GroupChatKey, each group under a header
    ''' listing its participants and an optional subject. currentDisplayname is the viewer, who is
    ''' always listed first.
    ''' </summary>
    Private Sub AppendGroupChatLog(ByVal currentDisplayname As String, ByVal gChatMessages As List(Of CsvLogDetails))
        Try
            Dim gUsers As String = String.Empty
            Dim gUserNames As String = String.Empty
            Dim fromName As String
            Dim subject As String = String.Empty
            Dim filename As String = String.Empty
            ' Starting from empty state makes the first record open a group block and show its
            ' sender header.
            _startChat = True
            _prevName = String.Empty
            _prevDate = #1/1/1900#
            _prevGroupchatKey = String.Empty
            For Each groupChatMsg As CsvLogDetails In gChatMessages
                If CBoolean(groupChatMsg.IsReactedMessage) OrElse CBoolean(groupChatMsg.IsVotedMessage) Then Continue For

                ' Missing flags become "False", which CBoolean reads as false just like an empty
                ' value.
                If groupChatMsg.IsGroupChatSubject Is Nothing Then groupChatMsg.IsGroupChatSubject = CStr(False)
                If groupChatMsg.IsRightsideNotify Is Nothing Then groupChatMsg.IsRightsideNotify = CStr(False)
                Dim da = ConvertDateString(groupChatMsg.CreatedTime)
                Dim chattime As Date = da.ToLocalTime
                ' A key different from the last written group opens a new block. The participant
                ' list, subject and icon name are rebuilt for that key.
                If Not _prevGroupchatKey.Equals(groupChatMsg.GroupChatKey) Then
                    _startChat = True
                    gUsers = String.Empty
                    subject = String.Empty
                    filename = String.Empty
                    'Lookup Users here
                    Dim ids As String() = (From m In gChatMessages
                               Where (m.GroupChatKey = groupChatMsg.GroupChatKey And m.Type = "R")
                               Select m.UserID).Distinct.ToArray


                    ' Recipients stored with user ID "0" have no user entry, so their recorded
                    ' DisplayName is added instead.
                    Dim uu As String() = (From m In gChatMessages
                              Where (m.GroupChatKey = groupChatMsg.GroupChatKey And m.Type = "R" And m.UserID = "0")
                              Select m.DisplayName).Distinct.ToArray

                    ' Example: viewer "Ann", known recipients "Bob, Cy" and an unknown "Dee" give
                    ' "Ann, Bob, Cy, Dee".
                    gUserNames = String.Join(", ", _aUsers.Where(Function(u) ids.Contains(u.UserID)).Select(Function(u) u.DisplayName).ToArray)
                    If Not String.IsNullOrEmpty(gUserNames) Then
                        gUsers = String.Format("{0}, {1}", currentDisplayname, gUserNames)
                    Else
                        gUsers = currentDisplayname
                    End If
                    If Not uu Is Nothing AndAlso uu.Length > 0 Then
                        gUserNames = String.Join(", ", uu)
                        If Not String.IsNullOrEmpty(gUserNames) Then
                            gUsers = String.Format("{0}, {1}", gUsers, gUserNames)
                        End If

                    End If

                    ' The subject record may come anywhere in the batch. Its PluginID names the
                    ' icon file "{PluginID}.png", and its text is wrapped in a subject div with
                    ' newlines turned into <br>.
                    Dim subjectMsg As CsvLogDetails = gChatMessages.FirstOrDefault(Function(m) m.GroupChatKey = groupChatMsg.GroupChatKey _
                                                                                           And CBoolean(m.IsGroupChatSubject))

                    If subjectMsg IsNot Nothing Then
                        filename = String.Format("{0}.png", subjectMsg.PluginID)
                        If Not String.IsNullOrEmpty(subjectMsg.Message) Then
                            subject = String.Format("<div id='subject'>{0}</div>", subjectMsg.Message)
                            subject = StringHelper.ReplaceNewlineToBROnly(subject)
                        End If

                    End If

                End If

                ' Subject records only feed the header and are never written as messages.
                If Not CBoolean(groupChatMsg.IsGroupChatSubject) Then
                    If groupChatMsg.Type.Equals("S") Then
                        ' Type "S" records belong to the viewer. Others take the known user's
                        ' name, falling back to the name stored in the record.
                        fromName = currentDisplayname
                    Else
                        fromName = _aUsers.Where(Function(u) u.UserID = groupChatMsg.UserID).Select(Function(u) u.DisplayName).FirstOrDefault()
                        If String.IsNullOrEmpty(fromName) Then
                            fromName = groupChatMsg.DisplayName
                        End If
                    End If

                    If CBoolean(groupChatMsg.IsEdit) AndAlso String.IsNullOrEmpty(groupChatMsg.ReplyMessageID) Then 'If Not Reply then
                        groupChatMsg.Message = ConvertToEditedMessage(groupChatMsg.Message)
                    End If 'Edit with Reply msg has a separated editedtime in log

                    If CBoolean(groupChatMsg.IsDelete) Then
                        groupChatMsg.Message = ConvertToDeletedMessage(gChatMessages, groupChatMsg.MessageID)
                    End If

                    ' The key is stored only after a message is actually written, so a group whose
                    ' only record is its subject does not block the next group's header.
                    AppendGroupChatLog(chattime, fromName, groupChatMsg.Message, gUsers, subject, filename, CBoolean(groupChatMsg.IsRightsideNotify))
                    _prevGroupchatKey = groupChatMsg.GroupChatKey
                    _prevName = groupChatMsg.DisplayName
                    _prevDate = chattime
                End If
            Next
        Catch ex As Exception
            Func.AppendFile("AppendGroupChatLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one group message. On a new block it first writes the participant header with the
    ''' default group icon, or the plugin icon from gTEMPPATH when that file exists.
    ''' </summary>
    Private Sub AppendGroupChatLog(ByVal chatTime As Date, ByVal FromName As String, ByVal msg As String, ByVal gUsers As String, Optional subject As String = "", Optional filename As String = "", Optional isRightsideNotify As Boolean = False)
        Dim MessageWithEmotions As String
        Dim gChatUsers As String = ""
        Try
            Dim bulletImage As String = HtmlHelper.GetBulletImage("", "read")

            Dim skipHeader As Boolean = IsLastUser(FromName, chatTime.ToString("hh:mm tt"))
            Dim isRTL As Boolean = Func.IsRTL(msg)
            If _startChat Then
                _startChat = False
                If _clrbk = "whitebk" Then _clrbk = "greybk" Else _clrbk = "whitebk"

                Dim groupChatImg As String = HtmlHelper.EmbedImageToHtmlImage(My.Resources.Resources.GC1, "gc1.png", "", "middle", 0, 0)
                If Not String.IsNullOrEmpty(filename) Then
                    Dim pluginImage As String = Path.Combine(gTEMPPATH, filename)
                    If File.Exists(pluginImage) Then
                        ' Start at 24×24, passed to ImageHandler.GetAvgSize before the icon is
                        ' embedded with those dimensions.
                        Dim pluginIconWidth As Short = 24
                        Dim pluginIconHeight As Short = 24
                        ImageHandler.GetAvgSize(pluginImage, pluginIconWidth, pluginIconHeight)
                        groupChatImg = HtmlHelper.EmbedImageToHtmlImage(pluginImage, "", "middle", pluginIconWidth, pluginIconHeight)
                    End If
                End If

                AppendChatLog("<div id=""" & _clrbk & """><div  class=""logfromName"">" & groupChatImg & "   " & gUsers & "</div></div><br>")

                If Not String.IsNullOrEmpty(subject) Then
                    AppendChatLog(subject)
                End If

            End If

            MessageWithEmotions = Emotions.ReplaceEmotionSymbolToImage(msg)
            ' Right-side notifications are written as plain text between separators, with no
            ' sender header, bullet or emoticon conversion.
            If isRightsideNotify Then
                AppendChatLog("<div class='sep'></div><div id=""" & _clrbk & """ class=""msg_leftgc"" >" & msg & "</div><div class='sep'></div>")
            Else
                AppendChatLog(("<div id=""" & _clrbk & """>" &
                            IIf(Not skipHeader, "<span class=""nickname"" >" & FromName & " Says: </span><div class=""msg_time"">" & ToFullDateTimeFormat(chatTime) & "</div><br />", "") &
                            "<div  class=""bullet" & gChatUsers & """>" & bulletImage & "</div><div class=""msg_body"" "
                            ) &
                            IIf(isRTL, "dir='rtl'", "") &
                            (">" & MessageWithEmotions & "</div><br /></div>"))
            End If
        Catch ex As Exception
            Func.AppendFile("AppendGroupChatLog2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for the same name at the same 12-hour minute. 10:15:05 and 10:15:50 both
    ''' give "10:15 AM". Each day change sets _startChat first, so equal times on different days
    ''' never merge.
    ''' </summary>
    Private Function IsLastUser(ByVal displayName As String, ByVal chatTime As String) As Boolean
        If _startChat Then Return False
        Return _prevName.Equals(displayName) AndAlso _prevDate.ToString("hh:mm tt").Equals(chatTime)
    End Function

    ''' <summary>
    ''' Only the exact string "1" counts as true, so "True", "0", "" and Nothing all give False.
    ''' </summary>
    Private Function CBoolean(ByVal val As String) As Boolean
        If String.IsNullOrEmpty(val) Then Return False
        Return val.Equals("1")
    End Function

End Class
