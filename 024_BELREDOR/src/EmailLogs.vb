' Builds an HTML table of chat messages for an email body. Convert sorts the records by display
' name and skips group-chat messages that are not addressed to the current user. It adds a date
' header row whenever the local day changes, HTML-encodes the text and resolves sender names. It
' then appends one row per message and counts the rows in TotalMessages. GetLogs wraps the rows
' collected so far in a table element. Convert resets the counter and the date but not the row
' buffer, so a second call appends to the earlier rows.
Imports BELREDOR.ValvaTec
Imports BELREDOR.CALTANIA.DTO

Public Class EmailLogs
    Private _prevDate As DateTime
    Private _logs As New Text.StringBuilder
    Public TotalMessages As Int16

    Public Function GetLogs() As String
        Return String.Format("<table cellpadding='5' cellspacing='0' style='width:100%;font-family:Segoe UI;font-size:10pt;'>{0}</table>", _logs.ToString)
    End Function

    Public Sub Convert(allUsers As BELREDOR.CALTANIA.DTO.User(), curUserID As Int64, offlineMessagesInOnlineLogs As List(Of CsvLogDetails))
        Try
            ' The 1900 start date makes the first shown message get a date header.
            _prevDate = New DateTime(1900, 1, 1)
            TotalMessages = 0
            Dim logDate As DateTime
            Dim displayname As String
            Dim userIDs() As String
            Dim iUser As User

            'Sort logs by display name.
            offlineMessagesInOnlineLogs = offlineMessagesInOnlineLogs.OrderBy(Function(m) m.DisplayName).ToList

            Dim lsgc = offlineMessagesInOnlineLogs.Where(Function(m) m.IsGroupChat = "1").ToList

            For Each log In offlineMessagesInOnlineLogs
                logDate = ConvertDateString(log.CreatedTime).ToLocalTime

                ' A group-chat record is skipped unless it is an @ notification or the current
                ' user's ID is in the comma list. For example, with AtNotificationUser "12,40",
                ' user 40 keeps the message.
                If (CsvCommon.CBoolean(log.IsGroupChat) AndAlso Not CsvCommon.CBoolean(log.IsAtNotification)) AndAlso
                     Not (Not String.IsNullOrEmpty(log.AtNotificationUser) AndAlso log.AtNotificationUser.Split(CChar(",")).Contains(CStr(curUserID))) _
                Then
                    Continue For
                End If

                ' Deleted records never produce a header. They are skipped further down before
                ' _prevDate moves, so they do not affect later headers.
                If Not CsvCommon.CBoolean(log.IsDelete) AndAlso DateDiff(DateInterval.Day, _prevDate.Date, logDate.Date) <> 0 Then
                    AppendChatLog(GetDateHeader(logDate))
                End If

                ' For a reply, the stored text is replaced by what GetChildReplyMessage extracts
                ' from it.
                If Not String.IsNullOrEmpty(log.ReplyMessageID) Then
                    log.Message = PushNotificationConnection.GetChildReplyMessage(log.Message)
                End If

                ' The message is encoded before newlines become BR tags, so the tags survive.
                ' GetMessage therefore encodes only the name.
                Dim msgContent As String = StringHelper.ReplaceNewlineToBR(System.Net.WebUtility.HtmlEncode(log.Message))

                ' Several IDs such as "3;7" give the matching users' names joined with "; ", in
                ' the order of allUsers. A single non-numeric ID makes CDbl throw, which ends the
                ' whole loop.
                If log.UserID.Contains(";") Then
                    userIDs = log.UserID.Split(";"c)
                    displayname = String.Join("; ", allUsers.Where(Function(u) userIDs.Contains(CStr(u.UserID))).Select(Function(u) u.DisplayName).ToArray)
                Else
                    iUser = allUsers.Where(Function(u) u.UserID = CDbl(log.UserID)).FirstOrDefault
                    displayname = iUser?.DisplayName
                End If

                ' If the ID lookup finds no name, the record's own display name is used, and then
                ' an empty string.
                If String.IsNullOrEmpty(displayname) Then displayname = log.DisplayName
                If displayname Is Nothing Then displayname = String.Empty

                If CsvCommon.CBoolean(log.IsEdit) Then
                    msgContent = $"@Edited: {msgContent}"
                End If

                ' Deleted records are dropped after the edit marker is applied, so they are
                ' neither counted nor rendered.
                If CsvCommon.CBoolean(log.IsDelete) Then Continue For

                Dim fname As String = displayname
                Dim isAnnouncement As Boolean = CsvCommon.CBoolean(log.IsCustomMessage)

                TotalMessages += 1S
                Call AppendChatLog(logDate, fname, msgContent, isAnnouncement, log.MailType, log.FilesAttached, CsvCommon.CBoolean(log.IsSecure), CsvCommon.CBoolean(log.IsApiNotify), log.ApiColor, log.MailSubject, CsvCommon.CBoolean(log.IsGroupChat), CsvCommon.CBoolean(log.IsAtNotification))
                ' Only rendered messages move the reference date for the next header check.
                _prevDate = logDate
            Next
        Catch ex As Exception
            ' An exception ends processing, but rows that were already appended stay in the
            ' buffer.
            AppendLog(ex)
        End Try
    End Sub

    Private Sub AppendChatLog(chattime As DateTime, fromName As String, msg As String, isAnnouncement As Boolean, mailType As String, attachedFiles As String, isSecure As Boolean,
                              isApiNotify As Boolean?, apiColor As String, mailsubject As String, isGroupChat As Boolean, isAtNotification As Boolean)
        Dim classAlign As String = String.Empty
        Dim isRtl As Boolean = BELREDOR.ValvaTec.Func.IsRTL(msg)

        Try
            ' A custom message of mail type "A" is labelled as mail, and other custom messages as
            ' announcements. A group-chat message gets a group label only when it is not an @
            ' notification.
            If isAnnouncement Then
                If (mailType.Equals("A")) Then
                    fromName = String.Format("Mail - {0}", fromName)
                Else
                    fromName = String.Format("Annoucement - {0}", fromName)
                End If
            ElseIf isGroupChat AndAlso Not isAtNotification Then
                fromName = String.Format("Groupchat - {0}", fromName)
            End If
            AppendChatLog(CStr(GetMessage(chattime, fromName, msg)))
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("AppendChatLog", ex)
        End Try
    End Sub

    Private Function GetDateHeader(dt As DateTime) As String
        ' The header row spans all three columns and shows the month abbreviation, a two-digit day
        ' and a four-digit year.
        Return String.Format("<tr style='{1}'><td colspan='3' style='{2}'>{0}</td></tr>", dt.ToString("MMM dd, yyyy"), GetHeaderRowStyle(), GetTdStyle() + GetHeaderTdStyle())
    End Function

    Private Function GetMessage(dt As DateTime, name As String, msg As String)
        ' Each row holds a 12-hour time with AM/PM, the encoded sender name and the pre-encoded
        ' message. The message cell takes 80% of the width.
        Return String.Format("<tr><td style='{3}'>{0}</td><td style='{3}'>{1}</td><td style='{3}{4}'>{2}</td></tr>", dt.ToString("hh:mm tt"), System.Net.WebUtility.HtmlEncode(name), msg, GetTdStyle(), GetMessageTdStyle())
    End Function

    Private Sub AppendChatLog(log As String)
        _logs.Append(log)
    End Sub

    Private Function GetHeaderRowStyle()
        Return "font-weight:bold;background-color:#ffffff;height:50px;font-size:18px;"
    End Function

    Private Function GetTdStyle() As String
        Return "vertical-align:top;border-bottom:1px solid #DADADA;background-clip: padding-box;"
    End Function

    Private Function GetHeaderTdStyle() As String
        Return "vertical-align:middle;"
    End Function

    Private Function GetMessageTdStyle() As String
        Return "width:80%"
    End Function
End Class
