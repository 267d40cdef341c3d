' Turns the recipients typed into a mail or announcement compose form into user names, keys and
' group lists, saves the message to the local log, and sends it as a plugin message through
' UserServices. SaveMail drives the flow: it validates, fills recipient state through GetUserkeys
' or GetAllUsersKey, prepares attachments, writes the log, updates the grids and then sends.
' GetUserkeys and GetXmppMessage share the form fields _chatgroup, _chatgroupusers, _ccchatgroup,
' _ccchatgroupusers, _cgname, _touserkey and _mailreadusers, so recipients must be resolved before
' the packet is built. Resolved recipients also travel in control Tags: txtMailUsers.Tag holds
' "names<<keys" and txtCCusers.Tag holds CC user IDs.
Imports System.IO
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.Common.Commands
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.User

Partial Public Class frmMailCompose
  Inherits Details
  Implements IMailForm

  ''' <summary>
  ''' Splits the combined To and CC text on ';' and resolves each entry in one of two ways. An entry
  ''' is treated as a group when it contains '(' or matches no user; it is then looked up as a
  ''' chat-group menu item, as the "Online Users" entry, or as a user Groupname. Any other entry is
  ''' treated as a single user. Users reached through a group are skipped when their key is already
  ''' in mailUserKeys, so a user reached twice is added once.
  ''' </summary>
  Private Sub GetUserkeys()
    Dim mailUsers As String = ""
    Dim mailUserKeys As String = ""
    Dim toMailAllUsers As String
    Dim ccuserkeys As String = ""
    Dim ccChatgroups As String = ""
    Dim ccuserwithGroup As String = ""
    Dim allUserAndGroup As String = ""
    Dim dataname As String
    Dim cgName As String

    Try
      Dim allusers As List(Of UserInfo) = UserServices.GetUserList()
      Dim foundusers() As ToolStripItem = Nothing
      Dim arrUser() As String
      Dim tname As String

      ' Only the group fields are reset here; _touserkey and _mailreadusers are appended to and
      ' are not cleared by this method.
      _chatgroupusers = ""
      _chatgroup = ""
      _ccchatgroupusers = ""
      _ccchatgroup = ""

      ' One leading and one trailing ';' are stripped from each box, so the equality test below
      ' and the ";name;" searches compare whole entries.
      If Strings.Left(txtMailUsers.Text, 1).Equals(";") Then
        txtMailUsers.Text = Strings.Mid(txtMailUsers.Text, 2)
      End If

      If Strings.Left(txtCCusers.Text, 1).Equals(";") Then
        txtCCusers.Text = Strings.Mid(txtCCusers.Text, 2)
      End If

      If Strings.Right(txtMailUsers.Text, 1).Equals(";") Then
        txtMailUsers.Text = txtMailUsers.Text.Substring(0, Len(txtMailUsers.Text) - 1)
      End If

      If Strings.Right(txtCCusers.Text, 1).Equals(";") Then
        txtCCusers.Text = txtCCusers.Text.Substring(0, Len(txtCCusers.Text) - 1)
      End If

      If txtCCusers.Text.Trim.Equals("") Then
        toMailAllUsers = txtMailUsers.Text
      Else
        ' When To and CC are identical, CC is cleared and every entry counts as a To recipient.
        If txtMailUsers.Text.Equals(txtCCusers.Text) Then
          txtCCusers.Text = ""
        End If
        toMailAllUsers = txtMailUsers.Text & ";" & txtCCusers.Text
      End If

      ' Both lists end in ';' so that a search with a ';' prepended matches whole entries only.
      ' For example, ";Ann;Bob;" contains ";Bob;" but does not contain ";Bo;".
      ccuserwithGroup = txtCCusers.Text & ";"


      allUserAndGroup = txtMailUsers.Text & ";"

      ' A lone name gets a trailing ';'. Split then yields an empty last element, which the loop
      ' skips.
      If Not toMailAllUsers.Contains(";") Then
        toMailAllUsers = toMailAllUsers & ";"
      End If

      arrUser = Split(toMailAllUsers, ";")
      For i As Integer = 0 To UBound(arrUser)
        If Not arrUser(i).Equals("") Then
          dataname = arrUser(i)
          Dim username = (From c In UserServices.GetUserList() Where c.Name = arrUser(i) Or UserServices.IsMatchFrom(c, arrUser(i)) Or UserServices.IsMatchTo(c, arrUser(i))).ToList
          If arrUser(i).Contains("(") OrElse username.Count = 0 Then
            ' When GetGroup does not know the entry, the name passed through ConvertToGroupName is
            ' used for the menu lookup and the Groupname comparisons.
            If UserServices.GetGroup(arrUser(i)) Is Nothing Then
              cgName = Common.Func.ConvertToGroupName(arrUser(i))
            Else
              cgName = arrUser(i)
            End If
            foundusers = Nothing
            Try
              ' Find with True searches nested submenus by item Name. A failure is logged and
              ' leaves foundusers Nothing, so the code falls through to the other group branches.
              foundusers = mnuChatGroups.DropDownItems.Find(cgName, True)
            Catch ex As Exception
              LogData(ex)
            End Try

            Dim isccuser As Boolean
            ' An entry counts as CC only if it is in CC and not in To. An entry listed in both
            ' boxes is treated as To.
            If (";" & ccuserwithGroup).Contains(";" & arrUser(i) & ";") AndAlso Not (";" & allUserAndGroup).Contains(";" & arrUser(i) & ";") Then
              isccuser = True
            Else
              isccuser = False
            End If

            If foundusers IsNot Nothing AndAlso foundusers.Count > 0 Then
              ' The chat-group menu item's Tag is a '|' separated list. A user is a member when
              ' its UserId or its Groupname appears in that list. For example, Tag "12|Sales"
              ' selects the user with id 12 plus every user whose Groupname is Sales.
              Dim gtag As String = foundusers.First.Tag
              If isccuser Then
                _ccchatgroup &= cgName & ";"
              Else
                _chatgroup &= cgName & ";"
              End If


              Dim arrchatgroup() As String = gtag.ToString.Split("|")

              '## group ## to replace groupname to username

              For Each item In allusers
                If (Array.IndexOf(arrchatgroup, item.UserId.ToString) > -1 OrElse Array.IndexOf(arrchatgroup, item.Groupname) > -1) Then
                  If Not (";" & mailUserKeys).Contains(";" & item.Key & ";") Then

                    ' Every newly resolved recipient adds "UserId|U;" to _mailreadusers, which
                    ' SaveMail passes to the mail log.
                    _mailreadusers &= item.UserId & "|U;"

                    mailUsers &= item.Name & ";"
                    mailUserKeys &= item.Key & ";"

                    If isccuser Then
                      _ccchatgroupusers &= item.Name & ";"
                      ' CC recipients are stored as UserID(key) in ccuserkeys, which later becomes
                      ' txtCCusers.Tag, while mailUserKeys keeps the raw Key.
                      ccuserkeys &= UserID(item.Key) & ";"
                      If Not ccChatgroups.Contains(cgName) Then
                        ccChatgroups &= cgName & ";"
                      End If
                    Else
                      _chatgroupusers &= item.Name & ";"
                      _touserkey &= UserID(item.Key) & ";"
                    End If
                  End If
                End If
              Next
            ElseIf cgName.Equals("Online Users") Then
              ' "Online Users" expands to every user whose status is not Offline, excluding the
              ' sender.
              For Each ui In allusers
                If ui.UserStatus <> UserStatus.Offline AndAlso Not ui.Key.Equals(_currentUser.Key) Then
                  If Not (";" & mailUserKeys).Contains(";" & ui.Key & ";") Then
                    _mailreadusers &= ui.UserId & "|U;"
                    mailUsers &= ui.Name & ";"
                    mailUserKeys &= ui.Key & ";"
                    If isccuser Then
                      ccuserkeys &= UserID(ui.Key) & ";"
                      ccChatgroups &= UserID(ui.Key) & ";"
                    Else
                      _touserkey &= UserID(ui.Key) & ";"
                    End If
                  End If
                End If
              Next
            Else

              For Each mailtouser In allusers

                ' A user is picked here when its Groupname equals the group name or its Name
                ' equals the typed entry; the sender is excluded.
                If mailtouser.Groupname = cgName OrElse mailtouser.Name = dataname Then
                  If Not mailtouser.Key.Equals(_currentUser.Key) Then
                    If Not (";" & mailUserKeys).Contains(";" & mailtouser.Key & ";") Then
                      _mailreadusers &= mailtouser.UserId & "|U;"
                      mailUsers &= mailtouser.Name & ";"
                      mailUserKeys &= mailtouser.Key & ";"
                      If isccuser Then
                        ccuserkeys &= UserID(mailtouser.Key) & ";"
                        If Not ccChatgroups.Contains(cgName) Then
                          ccChatgroups &= cgName & ";"
                        End If
                      Else
                        _touserkey &= UserID(mailtouser.Key) & ";"
                      End If
                    End If
                  End If
                End If
              Next

            End If
          Else
            Dim isccuser As Boolean
            If (";" & ccuserwithGroup).Contains(";" & arrUser(i) & ";") AndAlso Not (";" & allUserAndGroup).Contains(";" & arrUser(i) & ";") Then
              isccuser = True
            Else
              isccuser = False
            End If

            ' Single users are skipped when their name is already in mailUsers, compared without
            ' case; the group branches deduplicate on keys instead.
            If Not (";" & mailUsers.ToLower).Contains(";" & arrUser(i).ToLower & ";") Then
              tname = String.Empty

              Dim user = (From g As UserInfo In allusers Where g.Name = arrUser(i) Or UserServices.IsMatchFrom(g, arrUser(i)) Or UserServices.IsMatchTo(g, arrUser(i))).FirstOrDefault
              If user IsNot Nothing Then
                If user IsNot Nothing Then
                  tname = user.Key
                End If

                ' The sender is never added as their own recipient.
                If Not tname = _currentUser.Key Then
                  _mailreadusers &= user.UserId & "|U;"
                  mailUsers &= arrUser(i) & ";"
                  mailUserKeys &= tname & ";"

                  If isccuser Then
                    ccuserkeys &= UserID(tname) & ";"
                    ccChatgroups &= UserID(tname) & ";"
                  Else
                    _touserkey &= UserID(tname) & ";"
                  End If
                End If
              End If
            End If
          End If

        End If
      Next
      ' Names and keys are packed as "names<<keys", for example "Ann;Bob;<<k1;k2;". SaveMail's
      ' announcement branch splits this back on "<<".
      txtMailUsers.Tag = mailUsers & "<<" & mailUserKeys
      txtCCusers.Tag = ccuserkeys
      _cgname = ccChatgroups
      If Not _ccchatgroupusers.Equals("") Then
        ' Each chat-group name followed by ';' is removed from _cgname, and that group's member
        ' names are appended. For example, "Sales;" with members Ann and Bob becomes "Ann;Bob;".
        _ccchatgroup.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList.ForEach(Sub(s) _cgname = _cgname.Replace(s & ";", ""))
        If Not Strings.Right(_cgname, 1).Equals(";") AndAlso Not _cgname.Equals("") Then _cgname &= ";"
        _cgname &= _ccchatgroupusers
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Fills txtMailUsers.Tag in the same "names&lt;&lt;keys" format with every user, the sender
  ''' included. It also appends to _mailreadusers, but it leaves _touserkey and the CC Tag
  ''' untouched.
  ''' </summary>
  Private Sub GetAllUsersKey()
    Dim mailUsers As String = ""
    Dim mailUserKeys As String = ""
    Dim allusers As List(Of UserInfo) = UserServices.GetUserList()

    For Each mailtouser In allusers
      mailUsers &= mailtouser.Name & ";"
      _mailreadusers &= mailtouser.UserId & "|U;"
      mailUserKeys &= mailtouser.Key & ";"
    Next
    txtMailUsers.Tag = mailUsers & "<<" & mailUserKeys
  End Sub

  Private Sub tbrPrint_Click(sender As Object, e As EventArgs)
    ' Only stores the body text in _stringToPrint.
    _stringToPrint = txtMail.Text
  End Sub

  Public Function ReplaceEmojiToCode(ByVal htm As String) As String Implements IMailForm.ReplaceEmojiToCode
    Dim temp = htm

    Try
      If String.IsNullOrEmpty(htm) Then
        htm = temp
      End If
    Catch ex As Exception

    End Try

    Return htm
  End Function

  Public Function ReplaceEmojiCodeToUniCode(ByVal htm As String) As String Implements IMailForm.ReplaceEmojiCodeToUniCode
    Dim temp = htm
    Try
      If String.IsNullOrEmpty(htm) Then
        htm = temp
      End If
    Catch ex As Exception

    End Try
    Return htm
  End Function

  ''' <summary>
  ''' The send button is disabled at the start, and nothing here enables it again. Any failure is
  ''' logged and shown through UpdateErrorStatus.
  ''' </summary>
  Private Sub SaveMail()
    Dim replyformat As String
    Try
      If Not IsValidMail() Then Return

      TaggleEnableSendButton(False)

      ' The all-users shortcut is taken when IsEqualToAllUsers accepts the To Tag, or, for mail
      ' only, the CC Tag; otherwise each entry is resolved by GetUserkeys.
      If IsEqualToAllUsers(txtMailUsers.Tag.ToString()) OrElse (IsMail() AndAlso IsEqualToAllUsers(txtCCusers.Tag.ToString())) Then
        GetAllUsersKey()
      Else
        GetUserkeys()
      End If

      ' _mldate is captured once, so the log entry, the sent grid and the packet's mdate attribute
      ' all carry the same time.
      _mldate = Now

      If lsvAttach.Items.Count > 0 Then
        _files = ""
        _afiles = ""
        Dim lsv As ListViewItem
        For Each lsv In lsvAttach.Items
          ' For mail, attachments not already under MAIL_SENT_PATH are copied with
          ' CopyFileToSentBox, and the item then points at the copy. _files collects paths and
          ' _afiles collects names, each ending in ';'.
          If IsMail() AndAlso Not lsv.Tag.ToString().Contains(MAIL_SENT_PATH) Then
            lsv.Tag = CopyFileToSentBox(lsv.Tag)
            lsv.Name = Path.GetFileName(lsv.Tag)
          End If

          _files &= lsv.Tag & ";"
          _afiles &= lsv.Name & ";"

        Next
      End If

      If Strings.Left(txtMailUsers.Text, 1).Equals(";") Then
        txtMailUsers.Text = Strings.Mid(txtMailUsers.Text, 2)
      End If

      ' The trimmed body is HTML-encoded for the log and the grid; the packet body is prepared
      ' separately in GetXmppMessage.
      replyformat = Common.Func.HttpHtmlEncode(txtMail.Text.Trim())



      If IsMail() Then
        Dim mailtype As String = "S"
        If IsEqualToAllUsers(txtMailUsers.Text) Then
          DBHelper.SaveMailLog(_mldate, 0, mailtype, txtMailUsers.Text, _currentUser.Name, _messageId, replyformat, _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat, _mailreadusers, False, 0, _mpriority)
        Else
          DBHelper.SaveMailLog(_mldate, 0, mailtype, txtMailUsers.Text, _currentUser.Name, _messageId, replyformat, _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat, _mailreadusers, False, 0, _mpriority)
        End If
      Else

        If IsEqualToAllUsers(txtMailUsers.Text) Then
          DBHelper.SaveAnnouncementLog(Now, 0, "S", txtMailUsers.Text, _currentUser.Name, _messageId, replyformat, _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat, 0, False)
        Else
          ' Announcements to chosen users log the resolved names, taken as the Tag part before
          ' "<<" without its last character. For example, "Ann;Bob;<<k1;k2;" gives "Ann;Bob".
          ' Math.Max keeps the length at zero when that part is empty.
          DBHelper.SaveAnnouncementLog(Now, 0, "S", Mid(Strings.Split(txtMailUsers.Tag, "<<")(0), 1, Math.Max(Len(Strings.Split(txtMailUsers.Tag, "<<")(0)) - 1, 0)), _currentUser.Name, _messageId, replyformat, _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat, 0, False)
        End If

        PLUGIN_HOST.AddAnnouncementToRecentGrid(_messageId, False)
      End If


      ' The sent grid is updated only when a mail window is attached through _fMail.
      If _fMail IsNot Nothing Then
        _fMail.AddMailSendGrid(_messageId, Common.Modcommon.ToFullDate(_mldate), txtMailUsers.Text, txtSubject.Text, _files, _mpriority, replyformat, False, False, True, True)
      End If


      SendMail()



    Catch ex As Exception
      LogData(ex)
      UpdateErrorStatus(ex.Message)
    End Try


  End Sub

  ''' <summary>
  ''' Stores an offline copy through Saveofflinemsg, but only when _host.GetServerDisconnect returns
  ''' True. Exceptions are caught without logging. The body gets the same ReplaceAmpLT/GT and UNC
  ''' path handling as the packet body. isGroupWare is True only for POLL_SEND_USERS.
  ''' </summary>
  Private Sub SavetosendServer(ByVal mType As MESSAGE_TYPE, ByVal serverKey As String, ByVal toUsers As String)
    Try
      If _host.GetServerDisconnect Then
        Dim msg As String = txtMail.Text.Trim
        Dim isGroupWare As Boolean = False
        If mType = MESSAGE_TYPE.POLL_SEND_USERS Then
          isGroupWare = True
        End If
        msg = HtmlHelper.ReplaceAmpLT(msg)
        msg = HtmlHelper.ReplaceAmpGT(msg)

        If _host.IsConvertToNetworkPath Then
          msg = Pathing.ConvertUNCPath(msg)
        End If

        If IsMail() Then
          _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, toUsers, _currentUser.Name, _messageId, msg, _touserkey, txtSubject.Text, _mpriority, "", False, False, True, False, _files, "", "", "", "", 0L, "", isGroupWare, txtCCusers.Tag, PLUGIN_ID, serverKey, False, "", False, "", False, False)
        Else
          ' For announcements the close text is cleared unless auto-close is checked, so only a
          ' checked box stores a close value.
          If chkAutoClose.Checked = False Then
            txtClose.Text = ""
          End If
          _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, toUsers, _currentUser.Name, _messageId, msg, _touserkey, "", "", "", False, True, False, False, _files, "", "", "", "", 0L, txtClose.Text, isGroupWare, "", PLUGIN_ID, serverKey, False, "", False, "", False, False)
        End If
      End If

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Stores the offline copy first and then sends a packet addressed to serverKey, with mt and dest
  ''' set. When _touserkey is Nothing it falls back to toUsers before being sent as tou, which only
  ''' mail packets carry.
  ''' </summary>
  Private Sub SendMail(ByVal mType As MESSAGE_TYPE, ByVal serverKey As String, ByVal toUsers As String) 'to server
    Try
      SavetosendServer(mType, serverKey, toUsers)

      Dim pk As Message = GetXmppMessage()
      pk.SetAttribute(Command.mt, mType)
      pk.SetAttribute(Command.dest, toUsers)
      If _touserkey Is Nothing Then
        _touserkey = toUsers
      End If

      If IsMail() Then
        pk.SetAttribute(Command.tou, _touserkey)
      End If

      pk.To = New Jid(serverKey)
      UserServices.SendMessage(pk)

    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Private Function GetTextFormat() As String
    Dim ftext As String = String.Empty
    Dim fName As String = "Segoe UI|"
    Dim fSize As String = "14|"

    Dim fBold As String = String.Empty
    Dim fUnder As String = String.Empty
    Dim fItalic As String = String.Empty
    Dim fColor As String = "black|"

    Try
      If Not txtMail.Text.Equals("") Then
        fName = txtMail.Font.Name
        ' Font.Size is a Single converted to text, so a size of 9.75 becomes "9.75".
        fSize = txtMail.Font.Size
        If txtMail.Font.Bold Then
          fBold = "B"
        End If

        If txtMail.Font.Italic Then
          fItalic = ftext & "I"
        End If

        If txtMail.Font.Underline Then
          fUnder = "U"
        End If

        fColor = String.Format("#{0:x2}{1:x2}{2:x2}", txtMail.ForeColor.R, txtMail.ForeColor.G, txtMail.ForeColor.B)

        ftext = fName & "|" & fSize & "|" & fColor & "|" & fBold & fItalic & fUnder

        If ftext.Equals("Segoe UI|14|black|") Then
          ftext = String.Empty
        End If

        If Not String.IsNullOrEmpty(ftext) AndAlso ftext.EndsWith("|") Then ftext = Mid(ftext, 1, ftext.Length - 1)

        If IsRTL() Then
          ftext = fName & "|" & fSize & "|" & fColor & "|" & fBold & fItalic & fUnder & "R"
        End If

        Return ftext
      Else
        Return ftext
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function


  Public Function IsRTL() As Boolean
    ' Depends on the current keyboard input language, not on the text in the body.
    Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
  End Function

  Private Function GetSendingFiles() As String
    Dim sb As StringBuilder = New StringBuilder
    For Each lvi As ListViewItem In lsvAttach.Items
      ' Each attachment name is followed by ';', matching the _afiles format.
      sb.AppendFormat("{0};", lvi.Name)
    Next
    Return sb.ToString
  End Function

  Private Function GetXmppMessage() As Message
    If chkAutoClose.Checked = False Then
      txtClose.Text = ""
    End If

    ' The body is trimmed, doubled carriage returns are collapsed, entity escapes are reversed and
    ' UNC paths are converted. Emoji codes are converted only when IS_WINDOWS_10 is False.
    Dim mail = txtMail.Text.Trim

    mail = Replace(mail, vbCr & vbCr, vbCr)
    mail = HtmlHelper.ReplaceAmpLT(mail)
    mail = HtmlHelper.ReplaceAmpGT(mail)

    If _host.IsConvertToNetworkPath Then
      mail = Pathing.ConvertUNCPath(mail)
    End If
    If Not IS_WINDOWS_10 Then
      mail = ReplaceEmojiCodeToUniCode(mail)
    End If

    Dim pk As New Message()

    pk.Type = MessageType.Plugin
    pk.Body = mail
    pk.Id = Common.Func.GetUniqueAlphaNumericID()
    ' Outgoing mail and announcements use command 8 and carry a fresh unique Id as well as the
    ' form's messageid.
    pk.SetAttribute(Command.cmd, 8)
    pk.SetAttribute("messageid", _messageId)
    pk.SetAttribute(Command.pluginid, PLUGIN_ID)

    If txtCCusers.Tag Is Nothing Then
      txtCCusers.Tag = ""
    End If
    Dim cgname As String = ""
    ' toname starts as each To entry followed by ';'. Chat-group names are then swapped for their
    ' members, as _cgname does for CC. For example, "Sales;Carl" with Sales members Ann and Bob
    ' becomes "Carl;Ann;Bob;".
    txtMailUsers.Text.Split(";"c).ToList.ForEach(Sub(s) cgname &= s & ";")

    If Not _chatgroupusers.Equals("") Then
      _chatgroup.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList.ForEach(Sub(s) cgname = cgname.Replace(s & ";", ""))
      If Not Strings.Right(cgname, 1).Equals(";") AndAlso Not cgname.Equals("") Then cgname &= ";"
      cgname &= _chatgroupusers
    End If

    ' Mail packets carry attachment names, the UTC date, an empty mail flag, CC names, subject,
    ' priority, CC user IDs and the text format. Announcements carry "A" as the mail flag, the
    ' _afiles names and the close text.
    If IsMail() Then
      pk.SetAttribute(Command.files, GetSendingFiles())
      pk.SetAttribute(Command.mdate, ModCommon.UTCFormatDate(_mldate))
      pk.SetAttribute(Command.mail, "")
      pk.SetAttribute("ccname", _cgname)
      pk.SetAttribute("toname", cgname)
      pk.SetAttribute("sub", txtSubject.Text)
      pk.SetAttribute("pry", _mpriority)
      pk.SetAttribute("cc", txtCCusers.Tag.ToString)
      pk.SetAttribute("ft", GetTextFormat())
    Else
      pk.SetAttribute(Command.files, _afiles)
      pk.SetAttribute(Command.mail, "A")
      pk.SetAttribute("close", txtClose.Text)
      pk.SetAttribute("ft", GetTextFormat())

    End If

    pk.From = _currentUser.JKey
    Return pk
  End Function

  ''' <summary>
  ''' Sends a command 48 packet naming a message file and tname. The rsid and dname attributes are
  ''' added only when remoteServerID is greater than zero. The recipient is left unset when uKey is
  ''' empty, and errors are logged.
  ''' </summary>
  Private Sub SendMailRead(ByVal uKey As String, ByVal mailfile As String, ByVal tname As String, Optional ByVal remoteServerID As Long = 0, Optional ByVal fromName As String = "")
    Try
      Dim pk As New Message
      pk.Type = MessageType.Plugin
      pk.SetAttribute(Command.cmd, 48)
      pk.SetAttribute(Command.msgid, mailfile)
      pk.SetAttribute(Command.tname, tname)
      pk.SetAttribute(Command.pluginid, PLUGIN_ID)
      If remoteServerID > 0 Then
        pk.SetAttribute("rsid", remoteServerID)
        pk.SetAttribute("dname", fromName)
      End If

      pk.From = _currentUser.JKey
      If Not String.IsNullOrEmpty(uKey) Then
        pk.To = New Jid(uKey)
      End If
      UserServices.SendMessage(pk)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub


End Class
