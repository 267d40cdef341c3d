' Partial form code that turns the To and CC boxes into recipient lists, records a mail or
' announcement locally, and builds and sends the chat-type packet that carries it. SaveMail drives
' the flow. It first resolves recipients through GetAllUsersKey or GetUserkeys, which fill shared
' fields (_touserkey, _mailreadusers, _cgname, _chatgroup, _chatgroupusers) and the Tag of each
' recipient box. It then saves logs and attachments and calls SendMail. GetXmppMessage and
' SendMail read those fields and Tags, so recipient resolution has to run before a message is
' built; otherwise they use stale or empty values.
Imports System.IO
Imports System.Drawing.Printing
Imports BELREDOR.User
Imports BELREDOR.Common
Imports BELREDOR.Common.Extensions
Imports BELREDOR.Packet.protocol.client
Imports System.Text

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Removes every entry from the To box that is not a known user name, a matching chat-group
    ''' menu item, "Online Users", a known group or the all-users token. The cleaned list is written
    ''' back without a trailing ";".
    ''' </summary>
    Private Sub GetMailuserskey()
        Try
            Dim sUserList() As String
            Dim u As UserInfo = Nothing
            Dim g As GroupInfo = Nothing
            UserServices.GetGroupList()
            Dim i As Integer
            Dim usrName As String = txtMailUsers.Text
            Dim cg As ToolStripItem() = Nothing

            ' The appended ";" makes every entry, the last one included, ";"-terminated, so the
            ' ";name;" search below can match it.
            usrName = usrName + ";"

            sUserList = Split(usrName, ";")

            For i = 0 To UBound(sUserList)
                If Not sUserList(i).Equals("") Then
                    u = UserServices.GetUserByName(sUserList(i))
                    If u Is Nothing Then
                        cg = Nothing
                        g = Nothing
                        If sUserList(i).Contains("(") Then
                            cg = mnuChatGroups.DropDownItems.Find(ConvertToGroupName(sUserList(i)), True)
                        End If
                        ' Chat-group and group lookups run only for entries containing "(",
                        ' because those are the only ones passed through ConvertToGroupName.
                        If cg Is Nothing OrElse cg.Count = 0 Then
                            If Not sUserList(i).Equals("Online Users") Then
                                If sUserList(i).Contains("(") Then
                                    g = UserServices.GetGroup(ConvertToGroupName(sUserList(i)))
                                End If
                                If g Is Nothing AndAlso Not IsEqualToAllUsers(sUserList(i)) Then
                                    ' Wrapping in ";" before Replace matches whole entries only,
                                    ' so removing "an" does not touch "ann". Example: "ann;x(y);"
                                    ' becomes ";ann;" after Replace, then "ann;" after
                                    ' Substring(1).
                                    usrName = (";" + usrName).Replace(";" + sUserList(i) + ";", ";").Substring(1)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' When every entry was removed, usrName is "" (";bob;" became ";" and then ""), so Mid
            ' with length -1 is avoided.
            If usrName.Equals("") Then
                txtMailUsers.Text = ""
            Else
                txtMailUsers.Text = Mid(usrName, 1, Len(usrName) - 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expands the To and CC entries into individual users and stores them in the shared fields.
    ''' Each chat group, group or "Online Users" entry is expanded to its members, and the users
    ''' string keeps any member from being added twice. The method clears the four chat-group fields
    ''' but only appends to _mailreadusers and _touserkey.
    ''' </summary>
    Private Sub GetUserkeys()
        Dim users As String = ""
        Dim chatgroupx As String
        Dim mailressx As String = ""
        Dim allUsers As String
        Dim ccUsers As String = ""
        Dim ccallUsers As String = ""
        Dim ccupr As String = ""
        Dim toupr As String = ""
        Dim isCC As Boolean
        Try
            Dim luser As List(Of UserInfo) = UserServices.GetUserList()
            Dim csv As ToolStripItem() = Nothing
            _chatgroupusers = ""
            _chatgroup = ""
            _ccchatgroupusers = ""
            _ccchatgroup = ""
            ' Leading and trailing ";" are stripped from both boxes so Split produces no empty
            ' first or last entry and the exact To/CC comparison below works.
            If Strings.Left(txtMailUsers.Text, 1).Equals(";") Then txtMailUsers.Text = Mid(txtMailUsers.Text, 2)
            If Strings.Left(txtCCusers.Text, 1).Equals(";") Then txtCCusers.Text = Mid(txtCCusers.Text, 2)
            If Strings.Right(txtMailUsers.Text, 1).Equals(";") Then
                txtMailUsers.Text = txtMailUsers.Text.Substring(0, Len(txtMailUsers.Text) - 1)
            End If
            If Strings.Right(txtCCusers.Text, 1).Equals(";") Then
                txtCCusers.Text = txtCCusers.Text.Substring(0, Len(txtCCusers.Text) - 1)
            End If
            If txtCCusers.Text.Trim.Equals("") Then
                allUsers = txtMailUsers.Text
            Else
                ' An identical CC list would only repeat the To recipients, so CC is emptied.
                If txtMailUsers.Text.Equals(txtCCusers.Text) Then
                    txtCCusers.Text = ""
                End If
                allUsers = txtMailUsers.Text + ";" + txtCCusers.Text
            End If
            ' ccUsers and toupr get a trailing ";" so the ";name;" containment tests can match the
            ' last entry.
            ccUsers = txtCCusers.Text + ";"
            toupr = txtMailUsers.Text + ";"
            If Not allUsers.Contains(";") Then allUsers = allUsers + ";"
            Dim usrName() As String = Split(allUsers, ";")
            For i As Integer = 0 To UBound(usrName)
                If Not usrName(i).Equals("") Then
                    Dim uname As String = usrName(i)
                    Dim u = From o In UserServices.GetUserList() Where o.Name.Equals(usrName(i))
                    Dim lu As List(Of UserInfo) = u.ToList
                    ' An entry is treated as a group when it contains "(" or matches no user name
                    ' exactly. It is used as-is if it is already a known group name, and otherwise
                    ' converted with ConvertToGroupName.
                    If usrName(i).Contains("(") OrElse lu.Count = 0 Then
                        If UserServices.GetGroup(usrName(i)) Is Nothing Then
                            chatgroupx = ConvertToGroupName(usrName(i))
                        Else
                            chatgroupx = usrName(i)
                        End If
                        csv = Nothing
                        Try
                            csv = mnuChatGroups.DropDownItems.Find(chatgroupx, True)
                        Catch ex As Exception
                            LogData(ex)
                        End Try
                        ' An entry counts as CC only if it is in the CC list and not in the To
                        ' list. Example: To "a" and CC "a;b" make "a" a To entry and "b" a CC
                        ' entry.
                        If (";" + ccUsers).Contains(";" + usrName(i) + ";") AndAlso Not (";" + toupr).Contains(";" + usrName(i) + ";") Then
                            isCC = True
                        Else
                            isCC = False
                        End If
                        If Not csv Is Nothing AndAlso csv.Count > 0 Then
                            Dim s As String
                            s = csv.First.Tag
                            If isCC Then
                                _ccchatgroup = _ccchatgroup + chatgroupx + ";"
                            Else
                                _chatgroup = _chatgroup + chatgroupx + ";"
                            End If
                            ' The Tag of the first matching chat-group menu item holds
                            ' "|"-separated values. A user is included when either the UserId or
                            ' the Groupname appears among them.
                            Dim ex() = s.ToString.Split("|")
                            For Each ln As UserInfo In luser
                                If Array.IndexOf(ex, ln.UserId.ToString) > -1 OrElse Array.IndexOf(ex, ln.Groupname) > -1 Then
                                    ' The users string of keys is the dedupe set shared by all
                                    ' branches, so a user reached through two entries is recorded
                                    ' once.
                                    If Not (";" + users).Contains(";" + ln.Key + ";") Then
                                        _mailreadusers = _mailreadusers + ln.UserId.ToString + "|U;"
                                        mailressx = mailressx + ln.Name + ";"
                                        users = users + ln.Key + ";"
                                        If isCC Then
                                            _ccchatgroupusers = _ccchatgroupusers + ln.Name + ";"
                                            ccallUsers = ccallUsers & UserID(ln.Key) & ";"
                                            ' For CC chat groups, ccupr stores the group name once
                                            ' rather than member IDs. The members' names go to
                                            ' _ccchatgroupusers and are added to _cgname after the
                                            ' loop.
                                            If Not ccupr.Contains(chatgroupx) Then
                                                ccupr = ccupr + chatgroupx + ";"
                                            End If
                                        Else
                                            _chatgroupusers = _chatgroupusers + ln.Name + ";"
                                            _touserkey = _touserkey & UserID(ln.Key) & ";"
                                        End If
                                    End If
                                End If
                            Next
                        ElseIf chatgroupx.Equals("Online Users") Then
                            ' "Online Users" expands to every user whose status is not OFFLINE,
                            ' except the current user. In CC, member IDs are added to ccupr
                            ' directly instead of a group name.
                            For Each mu As UserInfo In luser
                                If mu.UserStatus <> UserStatus.OFFLINE Then
                                    If Not mu.Key.Equals(_currentUser.Key) Then
                                        If Not (";" + users).Contains(";" + mu.Key + ";") Then
                                            _mailreadusers = _mailreadusers + mu.UserId.ToString + "|U;"
                                            mailressx = mailressx + mu.Name + ";"
                                            users = users + mu.Key + ";"
                                            If isCC Then
                                                ccallUsers = ccallUsers & UserID(mu.Key) & ";"
                                                ccupr = ccupr & UserID(mu.Key) & ";"
                                            Else
                                                _touserkey = _touserkey & UserID(mu.Key) & ";"
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            ' Fallback for a group with no chat-group menu item: includes users
                            ' whose Groupname equals the group, or whose Name equals the original
                            ' entry, except the current user.
                            For Each ln As UserInfo In luser
                                If ln.Groupname = chatgroupx OrElse ln.Name = uname Then
                                    If Not ln.Key.Equals(_currentUser.Key) Then
                                        If Not (";" + users).Contains(";" + ln.Key + ";") Then
                                            _mailreadusers = _mailreadusers + ln.UserId.ToString + "|U;"
                                            mailressx = mailressx + ln.Name + ";"
                                            users = users + ln.Key + ";"
                                            If isCC Then
                                                ccallUsers = ccallUsers & UserID(ln.Key) & ";"
                                                If Not ccupr.Contains(chatgroupx) Then
                                                    ccupr = ccupr + chatgroupx + ";"
                                                End If
                                            Else
                                                _touserkey = _touserkey & UserID(ln.Key) & ";"
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Else
                        If (";" + ccUsers).Contains(";" + usrName(i) + ";") AndAlso Not (";" + toupr).Contains(";" + usrName(i) + ";") Then
                            isCC = True
                        Else
                            isCC = False
                        End If
                        ' A plain user name is skipped if it was already collected, compared
                        ' case-insensitively. The user is then found by a case-insensitive name
                        ' match, and the current user is never added.
                        If Not (";" + mailressx.ToLower).Contains(";" + usrName(i).ToLower + ";") Then
                            Dim uKey As String = String.Empty
                            Dim lu2 As List(Of UserInfo) = luser
                            Dim u1 = From o In lu2 Where o.Name.ToLower.Equals(usrName(i).ToLower)

                            Dim uInfo As UserInfo = u1.FirstOrDefault()
                            If uInfo IsNot Nothing Then
                                If uInfo IsNot Nothing Then uKey = uInfo.Key
                                If Not uKey = _currentUser.Key Then
                                    _mailreadusers = _mailreadusers + uInfo.UserId.ToString + "|U;"
                                    mailressx = mailressx + usrName(i) + ";"
                                    users = users + uKey + ";"
                                    If isCC Then
                                        ccallUsers = ccallUsers & UserID(uKey) & ";"
                                        ccupr = ccupr & UserID(uKey) & ";"
                                    Else
                                        _touserkey = _touserkey & UserID(uKey) & ";"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' The Tag format is "names<<keys", for example "ann;bob;<<k1;k2;". SaveMail later
            ' splits it on "<<".
            txtMailUsers.Tag = mailressx + "<<" + users
            txtCCusers.Tag = ccallUsers
            _cgname = ccupr

            ' When CC includes chat groups, their names are removed from _cgname and replaced by
            ' their member names. Example: "team;" with members "ann;bob;" becomes "ann;bob;".
            If Not _ccchatgroupusers.Equals("") Then
                _ccchatgroup.Split(";").ToList.ForEach(Sub(s)
                                                           If Not s.Equals("") Then _cgname = _cgname.Replace(s + ";", "")
                                                       End Sub)
                If Not Strings.Right(_cgname, 1).Equals(";") Then
                    If Not _cgname.Equals("") Then
                        _cgname = _cgname + ";"
                    End If
                End If
                _cgname = _cgname + _ccchatgroupusers
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Puts every user from UserServices into the To Tag and _mailreadusers, including the current
    ''' user. Unlike GetUserkeys, it does not set _touserkey or the CC fields.
    ''' </summary>
    Private Sub GetAllUsersKey()
        Dim lu As List(Of UserInfo) = UserServices.GetUserList
        Dim mailressx As String = ""
        Dim users As String = ""
        For Each u As UserInfo In lu
            mailressx = mailressx + u.Name + ";"
            _mailreadusers = _mailreadusers + u.UserId.ToString + "|U;"
            users = users + u.Key + ";"
        Next
        txtMailUsers.Tag = mailressx + "<<" + users
    End Sub

    ''' <summary>
    ''' The body text is stored in _stringToPrint before PrintDocument1.Print() starts the print
    ''' job.
    ''' </summary>
    Private Sub tbrPrint_Click(ByVal sender As Object, ByVal e As EventArgs)
        _stringToPrint = txtMail.Text
        PrintDocument1.Print()


    End Sub
    ''' <summary>
    ''' Asks the page script "getemojicode" in webrMail to rewrite the text. The input comes back
    ''' unchanged when there is no document, the script returns null or empty, or the call throws.
    ''' </summary>
    Public Function ReplaceEmojiToCode(ByVal htm As String) As String
        Dim rText = htm
        Try
            If Not webrMail.Document Is Nothing Then
                htm = webrMail.Document.InvokeScript("getemojicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = rText
                End If
            End If
        Catch ex As Exception
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Same fallback pattern as ReplaceEmojiToCode, but calls the "getemojiunicode" script.
    ''' </summary>
    Public Function ReplaceEmojiCodeToUniCode(ByVal htm As String) As String
        Dim rText = htm
        Try
            If Not webrMail.Document Is Nothing Then
                htm = webrMail.Document.InvokeScript("getemojiunicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = rText
                End If
            End If
        Catch ex As Exception
        End Try
        Return htm
    End Function

    ''' <summary>
    ''' Sends the composed item. Order matters: validate, disable Send, resolve recipients, stamp
    ''' _mldate, collect attachments, save the log, update the grids, then send.
    ''' </summary>
    Private Sub SaveMail()
        Try

            If Not IsValidMail() Then Exit Sub

            TaggleEnableSendButton(False)
            ' The Tags are read before any resolution runs in this method, so txtMailUsers.Tag
            ' (and txtCCusers.Tag for mail) must already be set. If a Tag is Nothing, ToString
            ' throws, and the exception is logged and shown as an error status.
            If IsEqualToAllUsers(txtMailUsers.Tag.ToString) OrElse _
                (IsMail() AndAlso IsEqualToAllUsers(txtCCusers.Tag.ToString)) Then
                GetAllUsersKey()
            Else
                GetUserkeys()
            End If
            _mldate = Now
            If lsvAttach.Items.Count > 0 Then
                For Each lm As ListViewItem In lsvAttach.Items
                    ' For mail, attachments not yet under MAIL_SENT_PATH are copied into the sent
                    ' box, and the item's Tag and Name are pointed at the copy. _files collects
                    ' paths and _afiles collects names, each ";"-terminated.
                    If IsMail() AndAlso Not lm.Tag.ToString.Contains(MAIL_SENT_PATH) Then
                        lm.Tag = CopyFileToSentBox(lm.Tag)
                        lm.Name = Path.GetFileName(lm.Tag)

                    End If
                    _files = _files & lm.Tag & ";"
                    _afiles = _afiles & lm.Name & ";"
                Next
            End If
            If Strings.Left(txtMailUsers.Text, 1).Equals(";") Then txtMailUsers.Text = Mid(txtMailUsers.Text, 2)
            ' The HTML-encoded body is what is stored in the logs and the send grid. The packet
            ' itself is built later from the raw text.
            Dim htmlText As String = HttpHtmlEncode(txtMail.Text.Trim)
            If IsMail() Then
                Dim iStatus As String = "S"
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    SaveMailLog(_mldate, 0, iStatus, txtMailUsers.Text, _currentUser.Name, _messageId, htmlText, _afiles, _files, _
                                txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat, _mailreadusers, False, 0)
                Else
                    SaveMailLog(_mldate, 0, iStatus, txtMailUsers.Text, _currentUser.Name, _messageId, htmlText, _afiles, _files, _
                                txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat, _mailreadusers, False, 0)
                End If
            Else
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    SaveAnnouncementLog(Now, 0, "S", txtMailUsers.Text, _currentUser.Name, _messageId, htmlText, _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat, 0, False)
                Else
                    ' For a named announcement, the stored recipients are the names half of the
                    ' Tag without its last ";". Example: "ann;bob;<<k1;k2;" gives "ann;bob".
                    SaveAnnouncementLog(Now, 0, "S", Mid(Split(txtMailUsers.Tag, "<<")(0), 1, Len(Split(txtMailUsers.Tag, "<<")(0)) - 1), _currentUser.Name, _messageId, htmlText, _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat, 0, False)
                End If
                PLUGIN_HOST.AddAnnouncementToRecentGrid(_messageId, False)
            End If

            If Not _fMail Is Nothing Then
                _fMail.AddMailSendGrid(_messageId, BELREDOR.Common.Modcommon.ToFullDate(_mldate), txtMailUsers.Text, txtSubject.Text, _files, _mpriority, htmlText, False, False, True, True)
            End If

            SendMail()

        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the message for offline delivery, but only when _host reports the server as
    ''' disconnected. Any exception here is swallowed, so SendMail still goes on to send the packet.
    ''' </summary>
    Private Sub SavetosendServer(mType As Common.Commands.MESSAGE_TYPE, serverKey As String, toUsers As String)
        Try
            If _host.GetServerDisconnect Then

                Dim htmlText As String = txtMail.Text.Trim
                Dim isAdminMsg As Boolean = False
                If mType = Common.Commands.MESSAGE_TYPE.ADMINANNOUNCEMENT Then
                    isAdminMsg = True
                End If
                ' The body is escaped with ReplaceAmpLT and ReplaceAmpGT, and UNC-converted when
                ' the host asks, matching the body prepared in GetXmppMessage.
                htmlText = ReplaceAmpLT(htmlText)
                htmlText = ReplaceAmpGT(htmlText)
                If _host.IsConvertToNetworkPath Then
                    htmlText = Pathing.ConvertUNCPath(htmlText)
                End If

                If IsMail() Then

                    _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, toUsers, _currentUser.Name, _messageId, htmlText, _touserkey, txtSubject.Text, _mpriority, "", False, False, True, False, _files, "", "", "", "", 0, "", isAdminMsg, txtCCusers.Tag, PLUGIN_ID, serverKey, False, "", False, "", False, False)
                Else
                    ' An announcement's close value is cleared unless auto-close is checked. Mail
                    ' stores the subject, the priority and the CC Tag instead.
                    If Not chkAutoClose.Checked Then txtClose.Text = ""
                    _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, toUsers, _currentUser.Name, _messageId, htmlText, _touserkey, "", "", "", False, True, False, False, _files, "", "", "", "", 0, txtClose.Text, isAdminMsg, "", PLUGIN_ID, serverKey, False, "", False, "", False, False)
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Stores the offline copy first, then sends the packet to the server Jid. The "mt" attribute
    ''' carries the real message type, and "dest" carries the recipient string.
    ''' </summary>
    Private Sub SendMail(ByVal mType As Common.Commands.MESSAGE_TYPE, serverKey As String, toUsers As String)
        Try
            SavetosendServer(mType, serverKey, toUsers)
            Dim xMsg = GetXmppMessage()
            xMsg.SetAttribute("mt", mType)
            xMsg.SetAttribute("dest", toUsers)
            ' If recipient resolution never set _touserkey, the destination string is used as the
            ' To key list. Only mail packets carry it, as "tou".
            If _touserkey Is Nothing Then _touserkey = toUsers
            If IsMail() Then xMsg.SetAttribute("tou", _touserkey)

            xMsg.To = New BELREDOR.Packet.Jid(serverKey)
            UserServices.SendMessage(xMsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function GetTextFormat() As String
        Dim txtformat As String = String.Empty
        Dim fontname As String = "Segoe UI|"
        Dim fontsize As String = "14" + "|"
        Dim fontstyle As String = String.Empty
        Dim fontline As String = String.Empty
        Dim style As String = String.Empty
        Dim fontcolor As String = "black" + "|"
        Try
            If Not txtMail.Text.Equals("") Then
                fontname = txtMail.Font.Name
                ' fontsize is replaced by the bare numeric size, so the "|" in its default is
                ' dropped and the separator is added when the string is assembled.
                fontsize = txtMail.Font.Size
                If txtMail.Font.Bold Then fontstyle = "B"
                If txtMail.Font.Italic Then style = txtformat + "I"
                If txtMail.Font.Underline Then fontline = "U"
                fontcolor = String.Format("#{0:x2}{1:x2}{2:x2}", txtMail.ForeColor.R, txtMail.ForeColor.G, txtMail.ForeColor.B)
                txtformat = fontname + "|" + fontsize + "|" + fontcolor + "|" + fontstyle + style + fontline
                If txtformat.Equals("Segoe UI|14|black|") Then txtformat = String.Empty
                If Not String.IsNullOrEmpty(txtformat) AndAlso txtformat.EndsWith("|") Then
                    txtformat = Mid(txtformat, 1, txtformat.Length - 1)
                End If

                ' When the input language is right-to-left, the string is rebuilt with "R"
                ' appended and is not trimmed. Example: "Segoe UI|14|#000000|R".
                If IsRTL() Then
                    txtformat = fontname + "|" + fontsize + "|" + fontcolor + "|" + fontstyle + style + fontline + "R"
                End If
                Return txtformat
            Else
                Return txtformat
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks the culture of the current keyboard input language, not the text or the form
    ''' settings.
    ''' </summary>
    Public Function IsRTL() As Boolean
        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function
    ''' <summary>
    ''' Joins the attachment item Names, each followed by ";", for example "a.txt;b.pdf;". With no
    ''' attachments it returns "".
    ''' </summary>
    Private Function GetSendingFiles() As String
        Dim strFiles As New StringBuilder

        For Each s As ListViewItem In lsvAttach.Items
            strFiles.AppendFormat("{0};", s.Name)
        Next

        Return strFiles.ToString
    End Function
    ''' <summary>
    ''' Builds the outgoing packet from the body and the state left by recipient resolution. The
    ''' "cmd" attribute is always the MAIL value. Mail and announcement packets differ only in the
    ''' attributes set at the end.
    ''' </summary>
    Private Function GetXmppMessage() As Message
        If Not chkAutoClose.Checked Then txtClose.Text = ""
        Dim txt = txtMail.Text.Trim
        ' Replace collapses each non-overlapping CR pair, so three CRs in a row become two rather
        ' than one.
        txt = Replace(txt, vbCr & vbCr, vbCr)
        txt = ReplaceAmpLT(txt)
        txt = ReplaceAmpGT(txt)
        If _host.IsConvertToNetworkPath Then
            txt = Pathing.ConvertUNCPath(txt)
        End If
        ' Emoji codes are converted to Unicode only when IS_WINDOWS_10 is false.
        If Not IS_WINDOWS_10 Then
            txt = ReplaceEmojiCodeToUniCode(txt)
        End If
        Dim xMsg = New Message
        xMsg.Type = MessageType.chat
        xMsg.Body = txt
        xMsg.Id = Common.Func.GetUniqueAlphaNumericID()
        xMsg.SetAttribute("cmd", CInt(Common.Commands.MESSAGE_TYPE.MAIL))
        xMsg.SetAttribute("messageid", _messageId)
        xMsg.SetAttribute("pluginid", PLUGIN_ID)

        ' Defaulting the CC Tag to "" lets the later "cc" attribute call ToString without
        ' throwing.
        If txtCCusers.Tag Is Nothing Then txtCCusers.Tag = ""
        Dim toUsers As String = ""
        ' Every To entry, including group names, is mapped through UserID. When To chat groups
        ' were expanded, their mapped names and then their member names are added as well.
        txtMailUsers.Text.Split(";").ToList.ForEach(Sub(s)
                                                        toUsers = toUsers & UserID(s) & ";"
                                                    End Sub)
        If Not _chatgroupusers.Equals("") Then
            _chatgroup.Split(";").ToList.ForEach(Sub(s)
                                                     toUsers = toUsers & UserID(s) & ";"
                                                 End Sub)
            If Not Strings.Right(toUsers, 1).Equals(";") Then
                If Not toUsers.Equals("") Then
                    toUsers = toUsers + ";"
                End If
            End If
            toUsers = toUsers + _chatgroupusers
        End If
        If IsMail() Then
            xMsg.SetAttribute("files", GetSendingFiles)
            xMsg.SetAttribute("mdate", UTCFormatDate(_mldate))
            xMsg.SetAttribute("mail", "")
            xMsg.SetAttribute("ccname", _cgname)
            xMsg.SetAttribute("toname", toUsers)
            xMsg.SetAttribute("sub", txtSubject.Text)
            xMsg.SetAttribute("pry", _mpriority)
            xMsg.SetAttribute("cc", txtCCusers.Tag.ToString)
            xMsg.SetAttribute("ft", GetTextFormat)
        Else
            xMsg.SetAttribute("files", _afiles)
            xMsg.SetAttribute("mail", "A")
            xMsg.SetAttribute("close", txtClose.Text)
            xMsg.SetAttribute("ft", GetTextFormat)
        End If
        xMsg.From = _currentUser.JKey
        Return xMsg


    End Function
    ''' <summary>
    ''' Sends a MAILREAD notice for a message ID. Remote-server fields are added only when
    ''' remoteServerID is positive, and the To address is set only when uKey is non-empty.
    ''' </summary>
    Private Sub SendMailRead(ByVal uKey As String, ByVal mailfile As String, ByVal tname As String, Optional remoteServerID As Long = 0, Optional fromName As String = "")
        Try
            Dim xMsgDel = New BELREDOR.Packet.protocol.client.Message
            xMsgDel.Type = BELREDOR.Packet.protocol.client.MessageType.chat
            xMsgDel.SetAttribute("cmd", CInt(Common.Commands.MESSAGE_TYPE.MAILREAD))
            xMsgDel.SetAttribute("msgid", mailfile)
            xMsgDel.SetAttribute("tname", tname)
            xMsgDel.SetAttribute("pluginid", PLUGIN_ID)

            If remoteServerID > 0 Then
                xMsgDel.SetAttribute("rsid", remoteServerID)
                xMsgDel.SetAttribute("dname", fromName)
            End If
            xMsgDel.From = _currentUser.JKey
            If Not String.IsNullOrEmpty(uKey) Then xMsgDel.To = New BELREDOR.Packet.Jid(uKey)
            UserServices.SendMessage(xMsgDel)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
