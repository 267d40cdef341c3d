' Part of a mail and announcement compose form: it turns the typed recipient entries (single
' users, groups or departments, and the "Online Users" entry) into semicolon-separated key, name
' and ID lists held in form fields, then groups the recipient keys by server and sends one message
' per server. SaveMail drives the sequence: it validates, disables sending, fills the recipient
' fields through GetAllUsersKey and GetUserkeys, then calls SendMail. SendMail builds
' _mailServersList, and SendMailToUser walks it, calling the SendMail overload once per server
' before closing the form. The rest covers emoji conversion through script in the mail browser, a
' text-format string, read notifications and removing recipient chips from the To and CC panels.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports System.Xml
Imports NHunspell

Imports BELREDOR
Imports System.Drawing.Imaging
Imports System.Drawing

Imports BELREDOR.Packet
Imports System.Linq.Expressions
Imports BELREDOR.Common
Imports BELREDOR.Common.File

Imports BELREDOR.User
Imports BELREDOR.Controls
Imports BELREDOR.Network
Imports Microsoft.VisualBasic.ApplicationServices
Imports BELREDOR.Sound
Imports System.Drawing.Drawing2D
Imports BELREDOR.Plugin
Imports BELREDOR.File

Partial Public Class frmMailDisplay
    Inherits Details
    Implements IMailForm

    ''' <summary>
    ''' Resolves each ";"-separated recipient entry into form-level lists: _mailreadusers gets
    ''' "userid|U;" items, _touserkey or the cc-side locals get user IDs, and the chat-group fields
    ''' get group and user names. Local _user and _uname track names and keys already added so a
    ''' user reached through several entries is counted once. Any exception is logged and ends the
    ''' resolution at that point.
    ''' </summary>
    Private Sub GetUserkeys()
        Try
            Dim uList = UserServices.GetUserList()
            Dim _user As String = ""
            Dim _uname As String = ""
            Dim ukey As String, mlst As String
            Dim tempmlst As String = ""
            Dim tempulst As String = "", temp As String = ""
            Dim tempUsrlst As String = ""
            Dim isBcc As Boolean
            Dim menuItemList As ToolStripItem() = Nothing
            Dim lstUserCollection As List(Of UserInfo)
            _chatgroupusers = ""
            _chatgroup = ""
            _ccchatgroupusers = ""
            _ccchatgroup = ""

            ' Ensures at least one separator so Split yields an array even for a single entry.
            If Not mlst.Contains(";") Then
                mlst = mlst + ";"
            End If

            Dim arr = Split(mlst, ";")

            For i As Integer = 0 To UBound(arr)
                ' Empty pieces, such as the one after a trailing ";", are skipped.
                If Not arr(i).Equals("") Then
                    Dim uname = arr(i)

                    lstUserCollection = UserServices.GetUserList().Where(Function(c) c.Name = uname).ToList()

                    ' An entry is treated as a group when it contains "(" or when no user has
                    ' exactly that name; otherwise it falls through to the single-user handling
                    ' further down.
                    If arr(i).Contains("(") OrElse lstUserCollection.Count = 0 Then

                        ' If the entry is not a known group, ConvertToGroupName supplies the group
                        ' name to match against; otherwise the raw entry is used.
                        ukey = UserServices.GetGroup(arr(i))

                        If ukey Is Nothing Then
                            uname = ConvertToGroupName(arr(i))
                        Else
                            uname = arr(i)
                        End If
                        menuItemList = Nothing
                        Try


                        Catch ex As Exception
                            LogData(ex)
                        End Try


                        ' isBcc chooses the cc-side collections (tempulst, tempmlst, _ccchatgroup,
                        ' _ccchatgroupusers) instead of the to-side ones (_touserkey, _chatgroup,
                        ' _chatgroupusers).
                        If tempUsrlst.Contains(uname) AndAlso Not temp.Contains(uname) Then
                            isBcc = True
                        Else
                            isBcc = False
                        End If

                        ' The menu item's Tag holds a "|"-separated list. A user matches if either
                        ' its user ID or its group name appears in that list.
                        If menuItemList IsNot Nothing AndAlso menuItemList.Count > 0 Then
                            Dim itm As ToolStripItem = menuItemList.First()
                            Dim usrlist As String = itm.Tag
                            If isBcc Then
                                _ccchatgroup += uname + ";"
                            Else
                                _chatgroup += uname + ";"
                            End If

                            Dim userids As String() = usrlist.ToString().Split("|"c)

                            For Each user As UserInfo In uList
                                If (Array.IndexOf(userids, user.UserId.ToString()) > -1 OrElse Array.IndexOf(userids, user.Groupname) > -1) Then

                                    ' Prefixing ";" makes this a whole-token test: with _uname
                                    ' "k1;k12;", the text ";k1;k12;" contains ";k12;", but a key
                                    ' "k" would not match inside "k1".
                                    If Not (";" + _uname).Contains(";" + user.Key + ";") Then

                                        _mailreadusers += user.UserId & "|U;"
                                        _user += user.Name & ";"
                                        _uname += user.Key & ";"

                                        If isBcc Then
                                            _ccchatgroupusers += user.Name & ";"
                                            tempulst += UserID(user.Key) & ";"
                                            If Not (";" + tempmlst).Contains(";" + uname + ";") Then
                                                tempmlst += uname & ";"
                                            End If

                                        Else
                                            _chatgroupusers += user.Name & ";"
                                            _touserkey += UserID(user.Key) & ";"
                                        End If
                                    End If
                                End If

                            Next
                            ' Continue For stops this entry from also reaching the "Online Users"
                            ' and group-name branches below.
                            Continue For
                        End If

                        ' "Online Users" expands to every user whose status is not OFFLINE,
                        ' excluding the current user and anyone already added.
                        If uname.Equals("Online Users") Then
                            For Each user As UserInfo In uList
                                If user.UserStatus <> UserStatus.OFFLINE AndAlso Not user.Key.Equals(_currentUser.Key) AndAlso Not (";" + _uname).Contains(";" + user.Key + ";") Then

                                    _mailreadusers += user.UserId & "|U;"
                                    _user += user.Name & ";"
                                    _uname += user.Key & ";"
                                    If isBcc Then
                                        tempulst += UserID(user.Key) & ";"
                                        tempmlst += UserID(user.Key) & ";"
                                    Else
                                        _touserkey += UserID(user.Key) & ";"
                                    End If

                                End If

                            Next
                            Continue For
                        End If

                        ' Plain group resolution matches users whose Groupname equals the resolved
                        ' group name or whose Name equals the raw entry, again skipping the
                        ' current user and duplicates.
                        For Each user As UserInfo In uList
                            If user.Groupname = uname OrElse user.Name = arr(i) Then

                                If Not user.Key.Equals(_currentUser.Key) AndAlso Not (";" + _uname).Contains(";" + user.Key + ";") Then

                                    _mailreadusers += user.UserId & "|U;"
                                    _user += user.Name & ";"
                                    _uname += user.Key & ";"
                                    If isBcc Then
                                        tempulst += UserID(user.Key) & ";"
                                        If Not (";" + tempmlst).Contains(";" + uname + ";") Then
                                            tempmlst += uname & ";"
                                        End If
                                    Else
                                        _touserkey += UserID(user.Key) & ";"
                                    End If

                                End If
                            End If
                        Next

                        Continue For
                    End If

                    ' Same whole-token ";" wrapping as above, applied to the raw entry text to
                    ' decide cc versus to.
                    If (";" + tempUsrlst).Contains(";" + arr(i) + ";") AndAlso Not (";" + temp).Contains(";" + arr(i) + ";") Then
                        isBcc = True
                    Else
                        isBcc = False
                    End If
                    ' The duplicate check on names is case-insensitive here, while the lookup that
                    ' follows needs an exact Name match.
                    If Not (";" + _user.ToLower()).Contains(";" + arr(i).ToLower() + ";") Then
                        Dim user As String = String.Empty
                        Dim tmpUsr As UserInfo = uList.Where(Function(c) c.Name = arr(i)).FirstOrDefault()
                        If tmpUsr IsNot Nothing Then
                            If tmpUsr IsNot Nothing Then
                                user = tmpUsr.Key
                            End If
                            ' The sender is never added as a recipient of their own mail.
                            If user = _currentUser.Key Then
                                Continue For
                            End If
                            _mailreadusers += tmpUsr.UserId & "|U;"
                            _user += arr(i) & ";"
                            _uname += user & ";"

                            If isBcc Then
                                tempulst += UserID(user) & ";"
                                tempmlst += UserID(user) & ";"
                            Else
                                _touserkey += UserID(user) & ";"
                            End If
                        End If
                    End If
                End If
            Next

            ' _cgname starts as the cc-side list. When cc group users exist, every cc group name
            ' followed by ";" is stripped out, a trailing ";" is ensured and the cc group user
            ' names are appended. Example: tempmlst "Sales;X;" with _ccchatgroup "Sales;" gives
            ' "X;" and then "X;Ann;Bob;".
            _cgname = tempmlst
            If Not _ccchatgroupusers.Equals("") Then
                _ccchatgroup.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList().ForEach(Sub(s) _cgname = _cgname.Replace(s + ";", ""))
                If Not Strings.Right(_cgname, 1).Equals(";") AndAlso Not _cgname.Equals("") Then
                    _cgname = _cgname & ";"
                End If
                _cgname = _cgname & _ccchatgroupusers
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a "userid|U;" item to _mailreadusers for every user in the list. The _user and
    ''' _uname built here are locals and are discarded on return.
    ''' </summary>
    Private Sub GetAllUsersKey()

        Dim uList As List(Of UserInfo) = UserServices.GetUserList()

        Dim _user As String = ""
        Dim _uname As String = ""
        For Each user As UserInfo In uList

            _user += user.Name & ";"
            _mailreadusers += user.UserId & "|U;"

            _uname += user.Key & ";"


        Next

    End Sub
    Private Sub tbrPrint_Click(sender As Object, e As EventArgs)
        PrintDocument1.Print()
    End Sub
    ''' <summary>
    ''' Passes the HTML to the page script function getemojicode in the mail browser. The input is
    ''' returned unchanged when there is no document, when the script returns empty or null, or when
    ''' the call throws, since exceptions are swallowed.
    ''' </summary>
    Public Function ReplaceEmojiToCode(htm As String) As String
        Dim OldHtm As String = htm
        Try
            If webrMail.Document IsNot Nothing Then
                htm = webrMail.Document.InvokeScript("getemojicode", New String() {htm})

                If String.IsNullOrEmpty(htm) Then
                    htm = OldHtm
                End If
            End If
        Catch ex As Exception
        End Try

        Return htm

    End Function

    ''' <summary>
    ''' Mirror of ReplaceEmojiToCode using the script function getemojiunicode, with the same
    ''' fallback to the original text.
    ''' </summary>
    Public Function ReplaceEmojiCodeToUniCode(htm As String) As String

        Dim OldHtm As String = htm
        Try

            If webrMail.Document IsNot Nothing Then
                htm = webrMail.Document.InvokeScript("getemojiunicode", New String() {htm})

                If String.IsNullOrEmpty(htm) Then
                    htm = OldHtm
                End If


            End If
        Catch ex As Exception

        End Try

        Return htm
    End Function

    ''' <summary>
    ''' Entry point for sending. Validation must pass first, then the send button is disabled so the
    ''' mail cannot be sent twice. The recipient fields are filled before SendMail reads them.
    ''' Errors are logged and shown in the status area.
    ''' </summary>
    Private Sub SaveMail()
        Try


            If Not IsValidMail() Then
                Exit Sub
            End If

            TaggleEnableSendButton(False)
            GetAllUsersKey()
            GetUserkeys()
            _mldate = Now
            ' When the form is not in mail mode (Tag other than "M"), the item is an announcement
            ' and is added to the plugin host's recent grid under _messageId.
            If Not IsMail() Then
                'create announcement
                PLUGIN_HOST.AddAnnouncementToRecentGrid(_messageId, False)

            End If

            With _fMail
            End With


            SendMail()
            Return
        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try

    End Sub
    Private Sub SavetosendServer(mType As BELREDOR.Common.Commands.MESSAGE_TYPE, serverKey As String, ByVal toUsers As String)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Sends one message to a single server. mt carries the message type as an integer and dest
    ''' carries the ";"-separated user IDs for that server. tou is added only in mail mode.
    ''' </summary>
    Private Sub SendMail(mType As BELREDOR.Common.Commands.MESSAGE_TYPE, serverKey As String, ByVal toUsers As String)
        Try
            SavetosendServer(mType, serverKey, toUsers)

            Dim m As BELREDOR.Packet.protocol.client.Message = GetXmppMessage()
            m.SetAttribute("mt", CInt(mType))
            m.SetAttribute("dest", toUsers)
            ' When no recipient key list was built, the per-server list is used as tou.
            If _touserkey Is Nothing Then
                _touserkey = toUsers
            End If
            If IsMail() Then
                m.SetAttribute("tou", _touserkey)
            End If
            m.To = New Jid(serverKey)

            UserServices.SendMessage(m)
        Catch ex As Exception
            LogData(ex)
            ' Rethrows after logging so that SendMailToUser's handler stops the server loop,
            ' reports the error and skips CloseMe.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Builds a "family|size|color|" prefix followed by style letters, for example "Segoe
    ''' UI|14|black|BIU". When the input language is right-to-left, the string is rebuilt with "R"
    ''' appended, giving "Segoe UI|14|black|BIUR".
    ''' </summary>
    Private Function GetTextFormat() As String
        Dim sTextFormat As String = String.Empty
        Dim sFontfamily As String = "Segoe UI|"
        Dim sFontSize As String = "14|"
        Dim sBold As String = String.Empty
        Dim sUnderline As String = String.Empty
        Dim sItalic As String = String.Empty
        Dim sFontColor As String = "black|"
        Try

            ''Bold
            sBold = "B"

            ''Italic
            sItalic = sTextFormat & "I"

            ''UnderLine
            sUnderline = "U"

            sTextFormat = sFontfamily & sFontSize & sFontColor & sBold & sItalic & sUnderline
            If sTextFormat.Equals("Segoe UI|14|black|") Then
                sTextFormat = String.Empty
            End If
            ' Drops a trailing "|" so the format never ends with an empty field.
            If Not String.IsNullOrEmpty(sTextFormat) AndAlso sTextFormat.EndsWith("|") = True Then
                sTextFormat = Mid(sTextFormat, 1, sTextFormat.Length - 1)
            End If
            If IsRTL() Then
                sTextFormat = sFontfamily & sFontSize & sFontColor & sBold & sItalic & sUnderline & "R"
            End If
            GetTextFormat = sTextFormat
            Return sTextFormat
            Exit Function

        Catch ex As Exception
            LogData(ex)
            Exit Function
        End Try
        Return GetTextFormat
    End Function

    ''' <summary>
    ''' Follows the current keyboard input language, not the form's RightToLeft setting.
    ''' </summary>
    Function IsRTL() As Boolean
        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function
    Private Function GetSendingFiles() As String

        Dim allFiles As StringBuilder = New StringBuilder()


        Return allFiles.ToString
    End Function

    Private Function GetXmppMessage() As BELREDOR.Packet.protocol.client.Message
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a read notification for the mail identified by mailfile as a normal message with
    ''' command code 48, tagged with this plugin's ID. The remote-server ID and display name are
    ''' attached only when remoteServerID is positive.
    ''' </summary>
    Private Sub SendMailRead(ByVal uKey As String, ByVal mailfile As String, tname As String, Optional remoteServerID As Long = 0, Optional fromName As String = "")
        Try


            Dim msg As New BELREDOR.Packet.protocol.client.Message

            msg.Type = BELREDOR.Packet.protocol.client.MessageType.NormalMessage
            msg.SetAttribute("cmd", 48)
            msg.SetAttribute("msgid", mailfile)
            msg.SetAttribute("tname", tname)
            msg.SetAttribute("pluginid", PLUGIN_ID)
            If remoteServerID > 0 Then
                msg.SetAttribute("rsid", remoteServerID)
                msg.SetAttribute("dname", fromName)
            End If

            msg.From = _currentUser.JKey

            ' With an empty uKey no To address is set and the message goes out with only the From
            ' address.
            If Not String.IsNullOrEmpty(uKey) Then
                msg.To = New Jid(uKey)
            End If

            UserServices.SendMessage(msg)

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Groups recipient keys into _mailServersList: a Collection keyed by server key whose items
    ''' are Collections of user keys, each keyed by the user key itself. Blank keys and the sender's
    ''' own key are skipped.
    ''' </summary>
    Private Sub SendMail()
        Try

            Dim servers As Collection
            Dim lserverlist() As String = Nothing
            Dim serverkey As String
            Dim toUsers As StringBuilder = New StringBuilder
            Dim toUsersKey As StringBuilder = New StringBuilder
            Dim status As String
            Dim cServerKey As String = ModCommon.ServerKey(_currentUser.Key)
            Dim s As Short
            Dim osk As String = _currentUser.Key

            _mailServersList = New Collection
            For Each toUser As String In lserverlist
                If Not String.IsNullOrEmpty(toUser) AndAlso Not toUser = osk Then

                    serverkey = ModCommon.ServerKey(toUser)
                    ' A key whose server part is blank is treated as belonging to the sender's
                    ' server.
                    If String.IsNullOrEmpty(serverkey.Trim) Then
                        serverkey = cServerKey
                    End If
                    If Not _mailServersList.Contains(serverkey) Then
                        servers = New Collection
                        servers.Add(toUser, toUser)
                        _mailServersList.Add(servers, serverkey)
                    Else
                        ' Keying each inner item by its own user key lets Contains reject
                        ' duplicates, so a user listed twice is sent to once.
                        If _mailServersList(serverkey).Contains(toUser) = False Then
                            _mailServersList(serverkey).Add(toUser, toUser)
                        End If

                    End If

                End If
            Next

            Dim uList As List(Of UserInfo) = UserServices.GetUserList()

            For Each servers In _mailServersList
                If servers.Count > 0 Then
                    For Each toUser As String In servers
                        If Not String.IsNullOrEmpty(toUser) AndAlso Not toUser.Equals(_currentUser.Key) Then


                            Dim uInfo = uList.Where(Function(c) c.Key = toUser).FirstOrDefault()
                            Dim uStatus As UserStatus = uInfo.UserStatus
                            ' Status "F" marks offline or inactive users and "O" all others,
                            ' producing entries such as "k1|O;k2|F" once the trailing ";" is
                            ' removed.
                            If uStatus = UserStatus.OFFLINE OrElse uStatus = UserStatus.Inactive Then
                                status = "F"
                            Else
                                status = "O"

                            End If

                            toUsers.AppendFormat("{0}|{1};", toUser, status)
                            toUsersKey.AppendFormat("{0};", toUser)
                        End If

                    Next

                End If

            Next
            If toUsers.Length > 0 Then
                toUsers.Remove(toUsers.Length - 1, 1) ' Remove the Last ";"
                toUsersKey.Remove(toUsersKey.Length - 1, 1)


                ModCommon.CreateGroupFileKey()
                If _host.GetServerDisconnect() Then
                    SendMailToUser()
                    Exit Sub
                Else
                    s = s + 1

                    Dim _fTransfer As New FileTransfer
                End If
            End If

            ' Queues the grouped servers, attached files and message under _messageId for the
            ' sender, then performs the per-server sends.
            ToDoTask.Add(_currentUser.Key, _mailServersList, _files, GetXmppMessage(), _messageId)
            SendMailToUser()
            Exit Sub
        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tag "M" marks mail mode; any other tag is treated as an announcement.
    ''' </summary>
    Private Function IsMail() As Boolean
        Return Me.Tag.Equals("M")
    End Function

    ''' <summary>
    ''' For each server group, converts its keys to user IDs joined by ";" and sends one message.
    ''' The sender's own server uses MT_EMAIL_GROUP and any other server uses MT_EMAIL_GROUP_REMOTE.
    ''' The form closes only after every group has been sent.
    ''' </summary>
    Private Sub SendMailToUser()

        Try
            Dim toUsers As New StringBuilder()
            Dim cserverkey As String = ModCommon.ServerKey(_currentUser.Key)
            ' Local User
            toUsers = New StringBuilder


            For Each items In _mailServersList
                toUsers = New StringBuilder
                If items.Count > 0 Then
                    ' The server key comes from the group's first item; Collection indexes are
                    ' 1-based.
                    Dim serverkey As String = ModCommon.ServerKey(items(1).ToString())
                    For Each U In items
                        If Not String.IsNullOrEmpty(U) AndAlso Not U.Equals(_currentUser.Key) Then
                            toUsers.AppendFormat("{0};", ModCommon.UserID(U.ToString()))
                        End If

                    Next

                    If toUsers.Length > 0 Then
                        toUsers.Remove(toUsers.Length - 1, 1)

                        ' A blank server key is treated as local, matching the fallback used when
                        ' the groups were built.
                        If String.IsNullOrEmpty(serverkey.Trim) Then
                            serverkey = cserverkey
                        End If

                        If serverkey = cserverkey Then
                            SendMail(BELREDOR.Common.Commands.MESSAGE_TYPE.MT_EMAIL_GROUP, cserverkey, toUsers.ToString())
                        Else
                            SendMail(BELREDOR.Common.Commands.MESSAGE_TYPE.MT_EMAIL_GROUP_REMOTE, serverkey, toUsers.ToString())
                        End If
                    End If

                End If
            Next

            CloseMe()
        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Writes a single &lt;node&gt;value&lt;/node&gt; element; WriteString escapes the value's
    ''' special characters.
    ''' </summary>
    Private Sub createNode(ByVal node As String, ByVal value As String, ByVal writer As XmlTextWriter)
        writer.WriteStartElement(node)
        writer.WriteString(value)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Removes "/", ":", "-" and spaces, so "a/b-c d:e" becomes "abcde". If mdate is Nothing, the
    ''' exception is logged and the function returns Nothing.
    ''' </summary>
    Private Function MailCreatedDate(mdate As String) As String
        Try
            mdate = mdate.Replace("/", "")
            mdate = mdate.Replace(":", "")
            mdate = mdate.Replace("-", "")
            mdate = mdate.Replace(" ", "")
            Return mdate
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Toggles "H" to "L". Any other value, including "L" or empty, becomes "H".
    ''' </summary>
    Private Sub ChangePriority()
        If _mpriority = "H" Then
            _mpriority = "L"
        Else
            _mpriority = "H"
        End If
    End Sub

    Private Sub tKeyDown(ByVal txt As FlatTextBox)
        Dim tbox As TextBox
        Try
            If Not Strings.Right(tbox.Text, 1).Equals(";") Then
                tbox.Text = tbox.Text & ";"
            End If
            ' Clears the typed text from the FlatTextBox's inner box and returns focus to it for
            ' the next entry.
            txt.TBox.Clear()
            txt.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    Private Sub lstUsers_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Forwards the list click to Users_click with the current target text box _ctxt.
        Users_click(_ctxt)
    End Sub
    Private Sub UnCheckDepartmentMenu(ByVal menu As String)


    End Sub

    Private Sub UnCheckAllDepartments()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the recipient chip named username from the CC panel when cc is True, otherwise from
    ''' the To panel, then restores the layout and the compose height.
    ''' </summary>
    Private Sub OnUserRemoved(ByVal username As String, cc As Boolean)

        Try
            Dim flToUser As FlowLayoutPanel
            If cc Then
                flToUser = FLPanelCCUsers
            Else
                flToUser = FLPanelUsers
            End If

            flToUser.SuspendLayout()

            ' Walks the controls from last to first (the end bound -1 + 1 is 0), so removing a
            ' control does not shift the indexes still to be visited. Only the first matching chip
            ' is removed.
            For i As Integer = flToUser.Controls.Count - 1 To -1 + 1 Step -1
                If TypeOf flToUser.Controls.Item(i) Is MailUsers Then
                    Dim mu As MailUsers = CType(flToUser.Controls.Item(i), MailUsers)
                    If mu.uname.Equals(username) Then
                        ' A stored MailUser for this name is moved back from _removeEmails to
                        ' _Emails before every matching entry is purged from _removeEmails.
                        Dim m As MailUser = _removeEmails.Find(Function(c) c.UserName = username)
                        If m IsNot Nothing Then
                            _Emails.Add(m)
                        End If
                        _removeEmails.RemoveAll(Function(c) c.UserName = username)
                        Mailusers.Remove(username)
                        flToUser.Controls.Remove(mu)

                        Exit For
                    End If
                End If
            Next


            ' Names containing "(" are department entries, whose menu check is cleared separately.
            If username.Contains("(") Then
                UnCheckDepartmentMenu(username)
            End If

            Dim uWidth As Integer
            ' Resets the first FlatTextBox in the panel to 100x24 after the chip is gone.
            For Each ct As Control In flToUser.Controls
                If TypeOf (ct) Is FlatTextBox Then
                    ct.Size = New Size(100, 24)
                    Exit For
                End If
            Next

            uWidth = 0
            For Each Cwidth As Control In flToUser.Controls

                uWidth += Cwidth.Size.Width
            Next


            ' The top panel height is recalculated only when the panel shows no vertical
            ' scrollbar.
            If Not IsVScrollVisible(flToUser.Handle) Then
                pnlTop.Height = GetComposeHeight(False)
            End If
            If Not IsVScrollVisible(flToUser.Handle) Then
                pnlTop.Height = GetComposeHeight(False)
            End If
            flToUser.ResumeLayout()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
