' Turns the To and CC recipient text of the mail or announcement compose form into recipient
' names, user keys and read-tracking entries, and then saves, queues and sends the message.
' SaveMail drives the flow: it resolves recipients through GetAllUsersKey or GetUserkeys, copies
' attachments, writes the database log and then calls SendMail. SendMail stores an offline copy
' through SavetosendServer and sends the packet built by GetXmppMessage. These steps share state
' through form fields (_touserkey, _mailreadusers, _cgname, the chat-group strings) and through
' the Tag properties of the two recipient text boxes, so recipient resolution has to run before
' the message is built.
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports Path = System.IO.Path


Partial Public Class frmMailCompose
    Inherits Details
    Implements IMailForm

    ''' <summary>
    ''' Walks every ";"-separated To and CC entry and expands groups and single users into
    ''' recipients. It writes names and keys to txtMailUsers.Tag as "names&lt;&lt;keys", CC user IDs
    ''' to txtCCusers.Tag, CC display names to _cgname, and appends "UserId|U;" read-tracking
    ''' entries to _mailreadusers and To user IDs to _touserkey.
    ''' </summary>
    Private Sub GetUserkeys()
        Try
            Dim msu As String = ""
            Dim chatu As String = ""
            Dim mcu As String
            Dim mu As String
            Dim groupnames As String = ""
            Dim allUsers = UserServices.GetUserList()
            Dim mtoArr() As String
            Dim cgname As String = ""
            Dim cmu As String = ""
            Dim ccuserselect As String = ""
            Dim isccselect As Boolean
            Dim tuname As String
            Dim stoIndex As Integer
            Dim mTargetGroup As List(Of UserInfo)
            Dim dgmenu() As ToolStripItem = Nothing
            ' These four chat-group strings are cleared on each call. GetXmppMessage and the tail
            ' of this method read them to swap group names for member names.
            _chatgroupusers = ""
            _chatgroup = ""
            _ccchatgroupusers = ""
            _ccchatgroup = ""

            ' Leading and trailing ";" are stripped so that Split yields no empty entry at either
            ' end and the whole-entry checks below line up.
            If Strings.Left(txtMailUsers.Text, 1).Equals(";") Then
                txtMailUsers.Text = Mid(txtMailUsers.Text, 2)
            End If

            If Strings.Left(txtCCusers.Text, 1).Equals(";") Then
                txtCCusers.Text = Mid(txtCCusers.Text, 2)
            End If
            If Strings.Right(txtMailUsers.Text, 1).Equals(";") Then
                txtMailUsers.Text = txtMailUsers.Text.Substring(0, Len(txtMailUsers.Text) - 1)
            End If
            If Strings.Right(txtCCusers.Text, 1).Equals(";") Then
                txtCCusers.Text = txtCCusers.Text.Substring(0, Len(txtCCusers.Text) - 1)
            End If
            If txtCCusers.Text.Trim().Equals("") Then
                mcu = txtMailUsers.Text
            Else


                ' A CC list identical to the To list is dropped, so those recipients are resolved
                ' once, as To.
                If txtMailUsers.Text.Equals(txtCCusers.Text) Then
                    txtCCusers.Text = ""
                End If

                mcu = txtMailUsers.Text & ";" & txtCCusers.Text
            End If
            ' A ";" is appended to both lists so that an entry can be tested as ";name;" against
            ' ";" & list. For example, with To "Ann" and CC "Bob", cmu is "Bob;" and ccuserselect
            ' is "Ann;". Bob matches ";Bob;" only in the CC list, so he counts as CC.
            cmu = txtCCusers.Text & ";"
            ccuserselect = txtMailUsers.Text & ";"

            If Not mcu.Contains(";") Then
                mcu = mcu & ";"
            End If

            mtoArr = Split(mcu, ";")
            For stoIndex = 0 To UBound(mtoArr)
                If Not mtoArr(stoIndex).Equals("") Then

                    tuname = mtoArr(stoIndex)

                    ' A name that contains "(" or matches no user name exactly is treated as a
                    ' group. Otherwise it is treated as a single user.
                    mTargetGroup = (From u In UserServices.GetUserList Where u.Name = tuname).ToList()
                    If mtoArr(stoIndex).Contains("(") OrElse mTargetGroup.Count = 0 Then
                        ' An entry that GetGroup does not recognise is passed through
                        ' ConvertToGroupName before the chat-group menu lookup.
                        If (UserServices.GetGroup(mtoArr(stoIndex)) Is Nothing) Then
                            mu = ConvertToGroupName(mtoArr(stoIndex))
                        Else
                            mu = mtoArr(stoIndex)
                        End If
                        dgmenu = Nothing
                        Try
                            ' Find searches the whole menu tree for items whose Name equals mu. A
                            ' failed lookup is only logged, and the entry then falls through to
                            ' the Online Users or group-name branch.
                            dgmenu = mnuChatGroups.DropDownItems.Find(mu, True)
                        Catch ex As Exception
                            LogData(ex)
                        End Try


                        ' A group counts as CC only when its entry is in the CC text but not in
                        ' the To text, matched as whole ";"-delimited entries as for single users
                        ' below.
                        If (";" & cmu).Contains(";" & mtoArr(stoIndex) & ";") AndAlso Not (";" & ccuserselect).Contains(";" & mtoArr(stoIndex) & ";") Then
                            isccselect = True
                        Else
                            isccselect = False
                        End If

                        If dgmenu IsNot Nothing AndAlso dgmenu.Count > 0 Then
                            ' The menu item's Tag is a "|"-separated list. A user joins when
                            ' either their UserId or their Groupname appears in it.
                            Dim temptag As String = dgmenu.First().Tag
                            If isccselect Then
                                _ccchatgroup += mu & ";"
                            Else
                                _chatgroup += mu & ";"
                            End If

                            Dim garray() = temptag.ToString().Split("|"c)
                            For Each ug In allUsers
                                If Array.IndexOf(garray, ug.UserId.ToString()) > -1 OrElse Array.IndexOf(garray, ug.Groupname) > -1 Then
                                    ' groupnames holds the keys already added, so a user reached
                                    ' through several groups or entries is counted once.
                                    If Not (";" & groupnames).Contains(";" & ug.Key & ";") Then
                                        _mailreadusers += ug.UserId & "|U;"
                                        msu += ug.Name & ";"
                                        groupnames += ug.Key & ";"
                                        If isccselect Then
                                            _ccchatgroupusers += ug.Name & ";"
                                            chatu += UserID(ug.Key) & ";"
                                            ' The chat-group name is added to the CC name list
                                            ' only the first time one of its members is added.
                                            If Not cgname.Contains(mu) Then
                                                cgname += mu & ";"
                                            End If
                                        Else
                                            _chatgroupusers += ug.Name & ";"
                                            _touserkey += UserID(ug.Key) & ";"
                                        End If

                                    End If

                                End If
                            Next
                        Else
                            ' "Online Users" expands to every user whose status is not Offline,
                            ' apart from the current user.
                            If mu.Equals("Online Users") Then
                                For Each u In allUsers
                                    If Not u.UserStatus = UserStatus.Offline Then
                                        If (Not u.Key.Equals(_currentUser.Key)) AndAlso Not (";" & groupnames).Contains(";" & u.Key & ";") Then
                                            _mailreadusers += u.UserId & "|U;"
                                            msu += u.Name & ";"
                                            groupnames += u.Key & ";"
                                            If isccselect Then
                                                chatu += UserID(u.Key) & ";"
                                                cgname += UserID(u.Key) & ";"
                                            Else
                                                _touserkey += UserID(u.Key) & ";"
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                For Each ug In allUsers
                                    ' For an ordinary group, a user matches by Groupname equal to
                                    ' the resolved group name, or by a Name equal to the raw
                                    ' entry.
                                    If ug.Groupname = mu OrElse ug.Name = tuname Then
                                        If Not ug.Key.Equals(_currentUser.Key) AndAlso Not (";" & groupnames).Contains(";" & ug.Key & ";") Then
                                            _mailreadusers += ug.UserId & "|U;"
                                            msu += ug.Name & ";"
                                            groupnames += ug.Key & ";"
                                            If isccselect Then
                                                chatu += UserID(ug.Key) & ";"
                                                If Not cgname.Contains(mu) Then
                                                    cgname += mu & ";"
                                                End If
                                            Else
                                                _touserkey += UserID(ug.Key) & ";"
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Else
                        If (";" & cmu).Contains(";" & mtoArr(stoIndex) & ";") AndAlso Not (";" & ccuserselect).Contains(";" & mtoArr(stoIndex) & ";") Then
                            isccselect = True
                        Else
                            isccselect = False
                        End If
                        ' The entry is skipped when that name is already in msu, compared
                        ' case-insensitively, so a duplicate To/CC name adds nothing.
                        If Not (";" & msu.ToLower()).Contains(";" & mtoArr(stoIndex).ToLower() & ";") Then
                            Dim mtokey As String = String.Empty
                            ' Only the first user with this exact name is used.
                            Dim utodetail = From u In allUsers Where u.Name = mtoArr(stoIndex)
                            Dim userdetail = utodetail.FirstOrDefault()
                            If userdetail IsNot Nothing Then
                                If Not userdetail Is Nothing Then
                                    mtokey = userdetail.Key
                                End If

                                ' The sender is never added as a recipient of their own message.
                                If mtokey <> _currentUser.Key Then
                                    _mailreadusers += userdetail.UserId & "|U;"
                                    msu += mtoArr(stoIndex) & ";"
                                    groupnames += mtokey & ";"
                                    If isccselect Then
                                        chatu += UserID(mtokey) & ";"
                                        cgname += UserID(mtokey) & ";"
                                    Else
                                        _touserkey += UserID(mtokey) & ";"
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next

            ' SaveMail splits this Tag on "<<" to recover the name list for announcements.
            txtMailUsers.Tag = msu & "<<" & groupnames
            txtCCusers.Tag = chatu
            _cgname = cgname

            ' When CC chat groups produced members, each group name is removed from _cgname and
            ' the member names are appended. A separating ";" is added first only if _cgname is
            ' non-empty and lacks one.
            If Not _ccchatgroupusers.Equals("") Then
                Dim lst = _ccchatgroup.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
                lst.ForEach(Sub(s)
                                _cgname = _cgname.Replace(s & ";", "")
                            End Sub)

                If Not Strings.Right(_cgname, 1).Equals(";") AndAlso Not _cgname.Equals("") Then
                    _cgname += ";"
                End If
                _cgname += _ccchatgroupusers
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Used when the recipient list equals all users. Every user, the current user included, goes
    ''' into the Tag and the read-tracking list, in the same "names&lt;&lt;keys" format as
    ''' GetUserkeys.
    ''' </summary>
    Private Sub GetAllUsersKey()
        Dim msu As String = ""
        Dim groupnames As String = ""
        Dim allUsers As List(Of UserInfo)
        allUsers = UserServices.GetUserList()
        For Each u In allUsers
            msu += u.Name & ";"
            _mailreadusers += u.UserId & "|U;"
            groupnames += u.Key & ";"
        Next
        txtMailUsers.Tag = msu & "<<" & groupnames
    End Sub


    Private Sub tbrPrint_Click(sender As Object, e As EventArgs)
        ' Only records the text to print; the printing itself reads _stringToPrint.
        _stringToPrint = txtMail.Text
    End Sub
    Public Function ReplaceEmojiToCode(ByVal htm As String) As String
        Dim originalHtml As String = htm
        Try
            If String.IsNullOrEmpty(htm) Then
                htm = originalHtml
            End If
        Catch
        End Try
        Return htm
    End Function

    Public Function ReplaceEmojiCodeToUniCode(ByVal htm As String) As String
        Dim originalHtml As String = htm
        Try
            If String.IsNullOrEmpty(htm) Then
                htm = originalHtml
            End If
        Catch
        End Try
        Return htm
    End Function

    ''' <summary>
    ''' Saves and sends the composed message. Validation failure returns before anything changes,
    ''' and the send button is disabled before any work starts.
    ''' </summary>
    Private Sub SaveMail()
        Dim mbody As String
        Try
            If Not IsValidMail() Then
                Return
            End If
            TaggleEnableSendButton(False)
            ' The first check reads txtMailUsers.Tag and the second reads txtCCusers.Tag; the CC
            ' Tag is consulted only for mail. A match makes every user a recipient, skipping
            ' per-entry resolution.
            If IsEqualToAllUsers(txtMailUsers.Tag.ToString()) OrElse (IsMail() AndAlso IsEqualToAllUsers(txtCCusers.Tag.ToString())) Then
                GetAllUsersKey()
            Else
                GetUserkeys()
            End If

            ' One timestamp is shared by the database log, the grid entry, the offline copy and
            ' the packet's mdate attribute.
            _mldate = Now()

            If lsvAttach.Items.Count > 0 Then
                _files = ""
                _afiles = ""
                ' _files collects the attachment paths and _afiles their display names, both
                ' ";"-terminated and rebuilt from scratch.
                For Each lvi As ListViewItem In lsvAttach.Items
                    If IsMail() Then
                        ' Mail attachments are copied into the sent box once. A Tag path already
                        ' under MAIL_SENT_PATH is kept, so saving again does not copy again. The
                        ' item's Name is then set to the copied file's name.
                        If Not lvi.Tag.ToString().Contains(MAIL_SENT_PATH) Then
                            lvi.Tag = CopyFileToSentBox(lvi.Tag)
                            lvi.Name = Path.GetFileName(lvi.Tag)
                        End If
                    End If
                    _files = _files & lvi.Tag & ";"
                    _afiles = _afiles & lvi.Name & ";"
                Next

            End If

            If Strings.Left(txtMailUsers.Text, 1).Equals(";") Then
                txtMailUsers.Text = Mid(txtMailUsers.Text, 2)
            End If

            ' The stored body is HTML-encoded, unlike the network body built in GetXmppMessage.
            mbody = HttpHtmlEncode(txtMail.Text.Trim())
            If IsMail() Then
                Dim msgStatus As String = "S"
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    DBHelper.SaveMailLog(_mldate, 0, msgStatus, txtMailUsers.Text, _currentUser.Name, _messageId, mbody, _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0)
                Else
                    DBHelper.SaveMailLog(_mldate, 0, msgStatus, txtMailUsers.Text, _currentUser.Name, _messageId, mbody, _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0)
                End If

            Else
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    DBHelper.SaveAnnouncementLog(Now(), 0, "S", txtMailUsers.Text, _currentUser.Name, _messageId, mbody, _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat(), 0, False)
                Else
                    ' Announcement recipients come from the name half of the Tag, minus its final
                    ' ";". For example, "Ann;Bob;<<k1;k2;" gives "Ann;Bob". Math.Max keeps the
                    ' length at zero when the name half is empty.
                    Dim ugrp As String() = Split(CStr(txtMailUsers.Tag), "<<")
                    DBHelper.SaveAnnouncementLog(Now(), 0, "S", Mid(ugrp(0), 1, Math.Max(Len(ugrp(0)) - 1, 0)), _currentUser.Name, _messageId, mbody, _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat(), 0, False)
                End If
                PLUGIN_HOST.AddAnnouncementToRecentGrid(_messageId, False)

            End If

            ' The sent grid is updated only when a mail list window is attached.
            If _fMail IsNot Nothing Then

                _fMail.AddMailSendGrid(_messageId, BELREDOR.Common.Modcommon.ToFullDate(_mldate), Me.txtMailUsers.Text, Me.txtSubject.Text, Me._files, Me._mpriority, mbody, False, False, True, True)


            End If

            ' Sending comes last, after the log and grid entries exist. Any exception is logged
            ' and shown through UpdateErrorStatus.
            SendMail()

        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stores an offline copy of the message, but only when the host reports the server as
    ''' disconnected.
    ''' </summary>
    Private Sub SavetosendServer(ByVal mType As Common.Commands.MESSAGE_TYPE, ByVal serverKey As String, ByVal toUsers As String)
        Try
            If _host.GetServerDisconnect() Then
                Dim mbody As String = txtMail.Text.Trim()
                Dim is2w As Boolean = False
                ' The chat-group mail type is passed on as the is2w flag.
                If mType = Common.Commands.MESSAGE_TYPE.CHAT_GROUP_MAIL Then
                    is2w = True
                End If
                ' The body gets the same "&lt;"/"&gt;" and optional UNC-path conversion as the
                ' live packet, but not the carriage-return collapsing or the emoji conversion.
                mbody = HtmlHelper.ReplaceAmpLT(mbody)
                mbody = HtmlHelper.ReplaceAmpGT(mbody)
                If _host.IsConvertToNetworkPath() Then
                    mbody = Pathing.ConvertUNCPath(mbody)
                End If

                If IsMail() Then
                    _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, toUsers, _currentUser.Name, _messageId, mbody, _touserkey, Me.txtSubject.Text, Me._mpriority, "", False, False, True, False, _files, "", "", "", "", 0, "", is2w, CStr(txtCCusers.Tag), PLUGIN_ID, serverKey, False, "", False, "", False, False)
                Else
                    ' For announcements, the auto-close text is saved only when auto-close is
                    ' checked.
                    If Not chkAutoClose.Checked Then
                        txtClose.Text = ""
                    End If
                    _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, toUsers, _currentUser.Name, _messageId, mbody, _touserkey, "", "", "", False, True, False, False, _files, "", "", "", "", 0, txtClose.Text, is2w, "", PLUGIN_ID, serverKey, False, "", False, "", False, False)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Saves the offline copy first, then addresses the packet from GetXmppMessage to the server
    ''' JID and sends it.
    ''' </summary>
    Private Sub SendMail(ByVal mType As Common.Commands.MESSAGE_TYPE, ByVal serverKey As String, ByVal toUsers As String)
        Try
            SavetosendServer(mType, serverKey, toUsers)
            Dim mm As Message = GetXmppMessage()

            ' "mt" carries the numeric message type, and "dest" carries the raw recipient string.
            mm.SetAttribute("mt", CInt(mType))
            mm.SetAttribute("dest", toUsers)


            ' If recipient resolution never set _touserkey, the destination string stands in as
            ' the "tou" user list, which is sent only for mail.
            If _touserkey Is Nothing Then
                _touserkey = toUsers
            End If
            If IsMail() Then
                mm.SetAttribute("tou", _touserkey)
            End If

            mm.[To] = New Jid(serverKey)
            UserServices.SendMessage(mm)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetTextFormat() As String
        Dim result As String = String.Empty
        Dim f_tmp As String = "Segoe UI|"
        Dim fontsize As String = "14|"
        Dim fontstyle As String = String.Empty
        Dim underline As String = String.Empty
        Dim fontstyle_tmp As String = String.Empty
        Dim color As String = "black|"

        Try
            ' Empty text returns an empty string. If an exception is caught, it is logged and the
            ' function returns Nothing.
            If Not txtMail.Text.Equals("") Then
                f_tmp = txtMail.Font.Name
                fontsize = txtMail.Font.Size
                If txtMail.Font.Bold Then fontstyle = "B"
                If txtMail.Font.Italic Then fontstyle_tmp = result & "I"
                If txtMail.Font.Underline Then underline = "U"

                ' The colour is written as lowercase hex RGB, so pure red becomes "#ff0000".
                color = String.Format("#{0:x2}{1:x2}{2:x2}", txtMail.ForeColor.R, txtMail.ForeColor.G, txtMail.ForeColor.B)

                result = f_tmp & "|" & fontsize & "|" & color & "|" & fontstyle & fontstyle_tmp & underline

                If result.Equals("Segoe UI|14|black|") Then
                    result = String.Empty
                End If

                If Not String.IsNullOrEmpty(result) AndAlso result.EndsWith("|") Then
                    result = Mid(result, 1, result.Length - 1)
                End If
                ' The RTL form is rebuilt from its parts, so the style slot's "|" is present
                ' again, as in "Segoe UI|9|#ff0000|R".
                If IsRTL() Then
                    result = f_tmp & "|" & fontsize & "|" & color & "|" & fontstyle & fontstyle_tmp & underline & "R"
                End If

                Return result
            Else
                Return result
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Decides from the current keyboard input language's culture, not from the text itself.
    ''' </summary>
    Public Function IsRTL() As Boolean
        ' Is RTL?
        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function

    ''' <summary>
    ''' Returns the attachment names, each followed by ";". An empty attachment list gives "".
    ''' </summary>
    Private Function GetSendingFiles() As String
        Dim fs As New System.Text.StringBuilder
        For Each lvi As ListViewItem In lsvAttach.Items
            fs.AppendFormat("{0};", lvi.Name)
        Next
        Return fs.ToString()
    End Function

    ''' <summary>
    ''' Builds the outgoing packet, command 8, with the cleaned body and the attributes that differ
    ''' between mail and announcement.
    ''' </summary>
    Private Function GetXmppMessage() As Message

        Dim tousers As String = ""
        If Not chkAutoClose.Checked Then
            txtClose.Text = ""
        End If

        Dim mbody As String = txtMail.Text.Trim()
        ' Collapses pairs of carriage returns in one pass, so a run of four becomes two.
        mbody = Replace(mbody, ControlChars.Cr & ControlChars.Cr, ControlChars.Cr)
        mbody = HtmlHelper.ReplaceAmpLT(mbody)
        mbody = HtmlHelper.ReplaceAmpGT(mbody)
        If _host.IsConvertToNetworkPath() Then
            mbody = Pathing.ConvertUNCPath(mbody)
        End If
        ' Emoji code conversion is applied only when the IS_WINDOWS_10 flag is off.
        If Not IS_WINDOWS_10 Then
            mbody = ReplaceEmojiCodeToUniCode(mbody)
        End If
        Dim mm As New Message

        mm.Type = MessageType.normal
        mm.Body = mbody
        mm.Id = GetUniqueAlphaNumericID()

        mm.SetAttribute("cmd", 8)
        mm.SetAttribute("messageid", _messageId)
        mm.SetAttribute("pluginid", PLUGIN_ID)
        If txtCCusers.Tag Is Nothing Then
            txtCCusers.Tag = ""
        End If

        tousers = ""
        ' Each To entry is added once, unless it appears as a whole entry in the CC Tag string.
        txtMailUsers.Text.Split(New [Char]() {";"c}).ToList().ForEach(Sub(s)
                                                                          If Not tousers.Contains(s & ";") AndAlso Not ((";" & txtCCusers.Tag.ToString()).Contains(";" & s & ";")) Then
                                                                              tousers += s & ";"
                                                                          End If
                                                                      End Sub)

        ' Chat-group names in the To list are replaced by the member names that GetUserkeys
        ' gathered, with a ";" added between them when needed.
        If Not _chatgroupusers.Equals("") Then
            Dim lst = _chatgroup.Split(New [Char]() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            lst.ForEach(Sub(s)
                            tousers = tousers.Replace(s & ";", "")
                        End Sub)
            If Not Strings.Right(tousers, 1).Equals(";") AndAlso Not tousers.Equals("") Then
                tousers += ";"
            End If
            tousers += _chatgroupusers
        End If

        If IsMail() Then
            mm.SetAttribute("files", GetSendingFiles)
            mm.SetAttribute("mdate", UTCFormatDate(_mldate))
            ' The "mail" attribute separates the two kinds: empty for mail and "A" for
            ' announcements. Announcements also send their display names as files and their
            ' auto-close text.
            mm.SetAttribute("mail", "")
            mm.SetAttribute("ccname", _cgname)
            mm.SetAttribute("toname", tousers)
            mm.SetAttribute("sub", txtSubject.Text)
            mm.SetAttribute("pry", _mpriority)
            mm.SetAttribute("cc", txtCCusers.Tag.ToString())
            mm.SetAttribute("ft", GetTextFormat())
        Else
            mm.SetAttribute("files", _afiles)
            mm.SetAttribute("mail", "A")
            mm.SetAttribute("close", txtClose.Text)
            mm.SetAttribute("ft", GetTextFormat())
        End If

        mm.[From] = _currentUser.JKey

        Return mm

    End Function

    ''' <summary>
    ''' Sends a command 48 notice naming the message and tname to a user. rsid and dname are
    ''' attached only when remoteServerID is above 0, and To is set only when uKey is non-empty.
    ''' Failures are logged.
    ''' </summary>
    Private Sub SendMailRead(ByVal uKey As String, ByVal mailfile As String, ByVal tname As String, Optional ByVal remoteServerID As Long = 0, Optional ByVal fromName As String = "")
        Try
            Dim mm As New Message
            mm.Type = MessageType.normal
            mm.SetAttribute("cmd", 48)
            mm.SetAttribute("msgid", mailfile)
            mm.SetAttribute("tname", tname)
            mm.SetAttribute("pluginid", PLUGIN_ID)
            If remoteServerID > 0 Then
                mm.SetAttribute("rsid", remoteServerID)
                mm.SetAttribute("dname", fromName)
            End If
            mm.From = _currentUser.JKey

            If Not String.IsNullOrEmpty(uKey) Then
                mm.[To] = New Jid(uKey)
            End If
            UserServices.SendMessage(mm)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
