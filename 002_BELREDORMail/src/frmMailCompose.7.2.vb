' Shows a stored mail read-only and tidies the recipient boxes of this mail form. DisplayMail
' fetches a log record from the mail database and hides the compose panels. It then takes one of
' two paths. For sent mail, it expands group recipients into member names and lists the read
' users. For received mail, it resolves the sender, points attachments at the local inbox folder
' and updates unread counts. Both paths style the body, fill the attachment image list with file
' icons and resize the top header panel. The remaining routines build recipient labels, place the
' font picker and drop unknown names from the To and CC boxes.
Imports NAudio
Imports NAudio.Wave

Imports BELREDOR
Imports BELREDOR.User
Imports OM.Group
Imports BELREDOR.File
Imports OM.Packet
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO

Imports System.IO
Imports System.Data.OleDb

Imports System.Management
Imports System.Text
Imports System.Runtime.InteropServices


Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details


#Region "Public Functions"
    ''' <summary>
    ''' Display Mail By Message ID
    ''' </summary>
    ''' <param name="messageid">Message ID</param>
    ''' <param name="tablename">Table Name For InsertMail, SentMail and DeletedMail</param>
    ''' <param name="mailsent">Check sent mail or inserted mail</param>
    Public Sub DisplayMail(ByVal messageid As String, ByVal tablename As String, ByVal mailsent As Boolean)
        Dim filename As String = ""
        Dim CC As String = ""
        Dim file() As String, file1() As String
        Dim strToUsers As String = ""
        Dim c As Integer
        Dim item As ListViewItem
        Dim log As BELREDOR.OMDB.DTO.UserLog
        Try

            ' Recipient state is cleared before the lookup, so an unknown message id still leaves
            ' no recipients from a previously shown mail.
            _tusers = ""
            ToUsers = ""
            log = DBHelper.OMLOGDB.GetMail(tablename, messageid)

            ' A missing record returns before any panel is touched, so the form keeps whatever it
            ' showed before.
            If log Is Nothing Then Exit Sub

            pnlToolBar.Visible = False
            pnlCompose.Visible = False
            pnlTop.Visible = True
            txtMail.Visible = False
            AdjustMailSpace()

            imlfiles.Images.Clear()
            lsvAttach.Items.Clear()
            lblTo.Text = ""
            _tusers = ""

            ' True selects the sent-mail view. False selects the inbox view, which also resolves
            ' the sender and changes unread state.
            If mailsent = True Then
                _receiveddate = BELREDOR.Common.Modcommon.ConvertDateString(log.CreatedTime)
                ToUsers = log.ToName

                ' Each semicolon-separated recipient is also collected in group-name form in
                ' TogUsers. TogUsers is not cleared here, so repeated calls keep appending to it.
                Dim lstUsername As List(Of String) = log.ToName.Split(";").ToList()
                lstUsername.ForEach(Sub(s)
                                        TogUsers = TogUsers & ConvertToGroupName(s) & ";"
                                    End Sub)
                Dim totolusername() As String = log.ToName.Split(";")

                ' A "(" marks a group entry. Only then is ToUsers rebuilt entry by entry, and
                ' plain names are copied through unchanged.
                If ToUsers.Contains("(") = True Then
                    Dim userList As List(Of UserInfo) = UserServices.GetUserList()
                    ToUsers = ""
                    For Each totol In totolusername
                        If totol.Contains("(") Then
                            Dim groupName As String = ConvertToGroupName(totol)
                            ' Members are found first by access group. If none match, the custom
                            ' group of the same name is tried by joining its ServerUserID to
                            ' UserId. If both are empty, the raw entry is kept.
                            Dim listUsers As List(Of UserInfo) = UserServices.GetUserList.Where(Function(u) u.AccessGroup = groupName).ToList()
                            If listUsers IsNot Nothing AndAlso listUsers.Count > 0 Then
                                ToUsers &= String.Join(";", listUsers.Select(Function(u) u.Name).ToArray()) & ";"
                            Else
                                Dim cgroupid As Long = DBHelper.OMDB.GetCustomGroupIDByName(groupName.Trim())
                                Dim listCgroup As List(Of CustomGroupUser) = DBHelper.OMDB.GetCustomGroupUsers(cgroupid)
                                If listCgroup.Count > 0 Then
                                    ToUsers &= String.Join(";", (From u In userList Join cg In listCgroup On u.UserId Equals cg.ServerUserID Select u.Name).ToArray()) & ";"
                                Else
                                    ToUsers &= totol & ";"
                                End If
                            End If
                        Else
                            ToUsers &= totol & ";"
                        End If
                    Next
                End If

                ' ToUsers always ends with ";" after this, even when the source name list had no
                ' trailing separator.
                If Microsoft.VisualBasic.Right(ToUsers, 1).Equals(";") = False Then
                    ToUsers = ToUsers & ";"
                End If

                _fromJid = _currentUser.JKey

                ' Sent mail gets its stored format passed through ReplaceTemplateForeColor before
                ' styling. An empty format falls back to a style string built from the chat font
                ' settings and FORE_COLOR.
                txtformat = ReplaceTemplateForeColor(log.MsgFormat)
                If Not txtformat.Trim.Equals("") Then
                    txtformat = ApplyTextStyle(txtformat)
                Else
                    txtformat = String.Format("COLOR:  {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt", FromColor(FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE)
                End If
                ' The body goes through PRE wrapping (right-to-left aware), registered-sign
                ' replacement, link conversion, local-path conversion and emoji images, in that
                ' order.
                Dim body As String = log.Message
                body = HtmlHelper.ReplaceToPRE(body, txtformat, BELREDOR.Common.Func.IsRTL(body))
                body = HtmlHelper.ReplaceRegisteredSign(body)
                body = ConvertUrlsToLinks(body)
                body = ConvertLocalPath(body)

                body = ReplaceEmojiSymbolToImage(body)
                LoadWebrMailforDisplayMail()

                _messageId = messageid

                If log.FilesAttached Is Nothing Then log.FilesAttached = ""
                If log.Files_Attached_Path Is Nothing Then log.Files_Attached_Path = ""
                ' The stored attachment path list takes priority, and the plain attachment list is
                ' used only when the path list is empty.
                If log.Files_Attached_Path.Equals("") = False Then
                    filename = log.Files_Attached_Path
                Else
                    filename = log.FilesAttached
                End If

                If filename.Trim <> "" Then
                    filename = Func.ConvertHTMLToCharacter(filename)
                    ' A lone name gets a trailing ";" so Split still yields it as the first
                    ' element. The loop stops at the first blank entry, which is normally the one
                    ' after the final separator.
                    If filename.Contains(";") = False Then filename = filename & ";"
                    file = filename.Split(";"c)
                    For c = 0 To UBound(file)
                        Dim fname As String, filepath As String
                        If file(c).Trim.Equals("") Then Exit For

                        ' Here fname receives the folder and filepath receives the bare file name.
                        ' For "C:\a\b.txt", InStrRev gives 5, so fname is "C:\a\" and filepath is
                        ' "b.txt". With no backslash, fname is "" and filepath is the whole entry.
                        fname = Mid(file(c), 1, InStrRev(file(c), "\", , CompareMethod.Binary))
                        filepath = Mid(file(c), InStrRev(file(c), "\", , CompareMethod.Binary) + 1)
                        Try
                            Dim ico As Icon
                            ico = Nothing
                            ' The file's own shell icon is used only when the file exists locally.
                            ' Otherwise the mail resource icon stands in, so every entry gets an
                            ' image under key "icn" plus its index.
                            If IO.File.Exists(file(c)) = True Then
                                ico = Icon.ExtractAssociatedIcon(file(c))
                            End If
                            If ico Is Nothing Then
                                ico = My.Resources.mail_32_new
                            End If

                            imlfiles.Images.Add("icn" & c, ico)
                            TrimFile(filepath)
                            If item IsNot Nothing Then
                                item.Tag = fname & filepath
                                item.Name = filepath
                            End If
                        Catch ex As Exception
                            ' A failure on one attachment is logged and the loop moves on to the
                            ' next entry.
                            LogData(ex)
                        End Try
                    Next
                End If

                _tusers = log.CCname

                ' The read-user list is shown when recorded. Otherwise the whole To list is shown.
                If log.readusers Is Nothing OrElse log.readusers.Equals("") Then
                    CC = log.ToName
                Else
                    CC = log.readusers
                End If

                usersname = ""

                If CC IsNot Nothing AndAlso String.IsNullOrEmpty(CC) = False Then
                    file = Split(CC, ";")
                    AddMailSentUsersToFlowLayoutPanel(file.ToList)
                End If

                ' Layout is suspended while the header height is recomputed, so the panel and mail
                ' space are resized in one pass.
                pnlTop.SuspendLayout()
                pnlTop.Height = GetPanelTopHeight(True)
                AdjustMailSpace()
                pnlTop.ResumeLayout()
            Else
                _receiveddate = BELREDOR.Common.Modcommon.ConvertDateString(log.CreatedTime)
                Dim senderJid As Jid
                ' The sender is looked up by display name. If no user matches, _fromJid stays
                ' Nothing.
                Dim senderUser As UserInfo = BELREDOR.User.UserServices.GetUserByName(log.FromName)
                _fromJid = Nothing
                If senderUser IsNot Nothing Then
                    senderJid = New Jid(senderUser.Key)
                    _fromJid = senderJid
                End If
                ' Unlike the sent path, the inbox path styles the stored format directly, without
                ' the template fore-color replacement.
                txtformat = log.MsgFormat
                _messageId = log.MessageID

                If txtformat.Trim.Equals("") = False Then
                    txtformat = ApplyTextStyle(txtformat)
                Else

                    txtformat = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt", FromColor(FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE)
                End If
                Dim body As String = log.Message
                body = HtmlHelper.ReplaceToPRE(body, txtformat, BELREDOR.Common.Func.IsRTL(body))
                body = ConvertUrlsToLinks(body)
                body = ConvertLocalPath(body)
                body = ReplaceEmojiSymbolToImage(body)
                body = HtmlHelper.ReplaceRegisteredSign(body)
                LoadWebrMailforDisplayMail()
                If log.FilesAttached Is Nothing Then log.FilesAttached = ""
                filename = log.FilesAttached
                If filename.Trim <> "" Then
                    filename = Func.ConvertHTMLToCharacter(filename)
                    If filename.Contains(";") = False Then filename = filename & ";"
                    file = filename.Split(";"c)
                    For c = 0 To UBound(file)
                        Dim fname As String, filepath As String, fullfilepath As String
                        If file(c).Trim.Equals("") Then Exit For
                        ' Only the file name is kept from the stored entry, and it is rebuilt
                        ' under the local inbox folder. For example, "D:\x\report.pdf" becomes the
                        ' inbox path plus "\report.pdf".
                        fname = _mailInboxPath & "\"
                        filepath = Mid(file(c), InStrRev(file(c), "\", , CompareMethod.Binary) + 1)
                        fullfilepath = fname & filepath

                        Dim ico As Icon
                        ico = Nothing
                        If IO.File.Exists(fullfilepath) = True Then
                            ico = Icon.ExtractAssociatedIcon(fullfilepath)
                        End If
                        If ico Is Nothing Then
                            ico = My.Resources.mail_32_new
                        End If
                        imlfiles.Images.Add("icn" & c, ico)
                        TrimFile(filepath)
                        If item IsNot Nothing Then
                            item.Tag = fullfilepath
                            item.Name = filepath
                        End If
                    Next
                    pnlTop.SuspendLayout()

                    pnlTop.ResumeLayout()
                End If
                ' _tusers was cleared at the start, so this leaves it equal to the record's CC
                ' names.
                _tusers = _tusers & log.CCname

                ' Without read users the To list is shown. Otherwise CC, still empty at this
                ' point, takes the read-user list.
                If log.readusers Is Nothing OrElse log.readusers.Equals("") Then
                    log.readusers = String.Empty
                    If mailsent = True Then
                        CC = String.Format("{0};{1}", log.FromName, log.ToName)
                    Else
                        CC = log.ToName
                    End If
                Else
                    CC = CC & log.readusers
                End If
                ' IsUnread is compared as text. Any value other than "false", in any letter case,
                ' counts as unread and triggers the count updates below.
                strToUsers = log.IsUnread

                file1 = Split(CC, ";")

                AddMailInboxNameToFloatLayoutPanel(file1.ToList())

                _remoteServerID = log.RemoteServerID
                _from = log.FromName

                ' CC names get their own layout panel, and only when the record has any.
                If String.IsNullOrEmpty(_tusers) = False Then
                    file1 = Split(_tusers, ";")
                    AddMailInboxNameToCCFloatLayoutPanel(file1.ToList())
                End If

                ' Unread handling has its own handler, so a failure there is logged without
                ' skipping the header resize that follows.
                Try
                    If strToUsers.ToLower.Equals("false") = False Then
                        If _fMail IsNot Nothing Then
                            _fMail.ChangeUnreadMail(log.MessageID)
                        End If
                        _host.ChangeUnreadMailCount()
                        ServerKey(_currentUser.Key)

                    End If
                Catch ex As Exception
                    LogData(ex)
                End Try

                pnlTop.SuspendLayout()
                pnlTop.Height = GetPanelTopHeight(True)
                AdjustMailSpace()
                pnlTop.ResumeLayout()
            End If
            RemoveSeparatorInLastControl()
            ' Only the first set flag in this chain is cleared, checked in the order reply,
            ' reply-all, forward, print.
            If ReplyClick = True Then
                ReplyClick = False
            ElseIf ReplyAllClick = True Then
                ReplyAllClick = False
            ElseIf ForwardClick = True Then
                ForwardClick = False
            ElseIf PrintClick = True Then
                PrintClick = False
            End If


            Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one recipient label with a trailing ";". Top padding grows from 2 to 5 when the
    ''' non-default view is active. In the sent view, only black-marked names get FORE_COLOR and all
    ''' others turn dark gray. The inbox view always uses FORE_COLOR.
    ''' </summary>
    Private Function GetUserLabel(ByVal name As String, ByVal color1 As Color) As Label
        Dim l As New Label
        l.AutoSize = True
        l.Margin = New Padding(0, 0, 0, 2)
        l.Padding = New Padding(0, 2, 0, 0)
        If (_defaultView = False) Then
            l.Padding = New Padding(0, 5, 0, 2)
        End If
        l.Text = name & ";"

        If _mailsent = True Then
            If color1 = Color.Black Then
                l.ForeColor = FORE_COLOR
            Else
                l.ForeColor = Color.DarkGray
            End If
        Else
            l.ForeColor = FORE_COLOR
        End If

        Return l
    End Function

    ''' <summary>
    ''' Grows the recipient panel when its labels wrap. A label with Top above zero sits on a later
    ''' row. If the panel is still within 5 pixels of its minimum height, its height doubles, for
    ''' example from 20 to 40. The loop stops at the first wrapped label. Every control in the panel
    ''' is read as a Label, so any other control type ends the loop in the exception handler.
    ''' </summary>
    Private Sub CheckAndSetUsersHeight(ByVal pnl As Panel, ByVal flp As FlowLayoutPanel)
        Try

            For Each lbl As Label In flp.Controls

                If lbl.Top > 0 Then
                    If flp.Height < flp.MinimumSize.Height + 5 Then
                        flp.Height += flp.Height
                    End If

                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#Region "Mail Function"
    ''' <summary>
    ''' Opens the font picker at the cursor, then moves it under the toolbar. When the form is
    ''' hosted, the vertical offset depends on the view. Mail with no attachments adds 90, a
    ''' 30-pixel attachment panel adds 135 and a taller one adds 162. A non-mail view adds 63.
    ''' </summary>
    Private Sub tbrFont_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbrFont.Click
        Try
            Dim f As New frmFont(Me)


            ' The picker is shown before it is positioned, so it briefly appears at its default
            ' location.
            f.Show()
            f.Location = Cursor.Position

            If Me.ParentForm IsNot Nothing Then
                If IsMail() = True Then

                    If lsvAttach.Items.Count = 0 Then
                        f.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + tsMailCompose.Height + 90)
                    ElseIf pnlAttach.Height = 30 Then
                        f.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + tsMailCompose.Height + 135)
                    Else
                        f.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + tsMailCompose.Height + 162)
                    End If
                Else
                    f.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + 63)
                End If
            Else

                ' Without a parent form, the position is taken from this form's own Left and Top
                ' rather than from screen coordinates.
                f.Location = New Point(Left + 43, Top + pnlTop.Height + tsMailCompose.Height + 28)
            End If

            f.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes unrecognised entries from the CC box. Known user names stay. So do "Online Users"
    ''' and names IsEqualToAllUsers accepts, as well as parenthesised entries that match a
    ''' chat-group menu item or a known group. Everything else is cut out of the text.
    ''' </summary>
    Private Sub GetCCuserskey()
        Try
            Dim group As GroupInfo = Nothing
            Dim m As String()
            Dim i As Integer
            Dim b As ToolStripItem() = Nothing
            Dim strbuf As String
            Dim grlist As List(Of GroupInfo) = BELREDOR.User.UserServices.GetGroupList()

            strbuf = Me.txtCCusers.Text
            ' The appended ";" makes every entry, including the last, end with a separator. That
            ' lets Replace(name & ";") remove an entry wherever it sits. For "alice;bogus", the
            ' buffer becomes "alice;bogus;", then "alice;" and finally "alice".
            strbuf += ";"
            m = Split(strbuf, ";")
            For i = 0 To UBound(m)
                If m(i).Equals("") Then Continue For
                Dim iuser As UserInfo = BELREDOR.User.UserServices.GetUserByName(m(i))
                If iuser IsNot Nothing Then Continue For
                If m(i).Contains("(") = True Then
                    b = mnuChatGroups.DropDownItems.Find(ConvertToGroupName(m(i)), True)
                End If

                ' b and group are not reset per entry, so a match found for an earlier entry still
                ' counts for later ones.
                If b Is Nothing OrElse b.Count = 0 Then
                    If m(i).Equals("Online Users") Then Continue For
                    If m(i).Contains("(") = True Then
                        group = UserServices.GetGroup(ConvertToGroupName(m(i)))
                    End If
                    If group Is Nothing Then
                        If IsEqualToAllUsers(m(i)) = True Then

                        Else
                            strbuf = strbuf.Replace(m(i) & ";", "")
                        End If
                    End If
                End If
            Next
            ' The trailing separator is stripped before writing back. An all-empty result clears
            ' the box.
            If strbuf.Equals("") = True Then
                Me.txtCCusers.Text = ""
            Else
                Me.txtCCusers.Text = Mid(strbuf, 1, Len(strbuf) - 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies the same filtering to the To box as GetCCuserskey applies to the CC box, with
    ''' identical keep and remove rules.
    ''' </summary>
    Private Sub GetMailuserskey()
        Try
            Dim group As GroupInfo = Nothing

            Dim m As String()
            Dim i As Integer
            Dim b As ToolStripItem() = Nothing
            Dim strbuf As String
            Dim grlist As List(Of GroupInfo) = BELREDOR.User.UserServices.GetGroupList()

            strbuf = Me.txtMailUsers.Text
            strbuf += ";"
            m = Split(strbuf, ";")
            For i = 0 To UBound(m)
                If m(i).Equals("") Then Continue For
                Dim iuser As UserInfo = BELREDOR.User.UserServices.GetUserByName(m(i))
                If iuser IsNot Nothing Then Continue For
                If m(i).Contains("(") = True Then
                    b = mnuChatGroups.DropDownItems.Find(ConvertToGroupName(m(i)), True)
                End If
                If b Is Nothing OrElse b.Count = 0 Then
                    If m(i).Equals("Online Users") Then Continue For
                    If m(i).Contains("(") = True Then
                        group = UserServices.GetGroup(ConvertToGroupName(m(i)))
                    End If
                    If group Is Nothing Then
                        If IsEqualToAllUsers(m(i)) = True Then

                        Else
                            strbuf = strbuf.Replace(m(i) & ";", "")
                        End If
                    End If
                End If
            Next
            ' The text is written back without the trailing ";" added for the Replace step.
            If strbuf.Equals("") = True Then
                Me.txtMailUsers.Text = ""
            Else
                Me.txtMailUsers.Text = Mid(strbuf, 1, Len(strbuf) - 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
