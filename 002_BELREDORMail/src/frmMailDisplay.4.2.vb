Imports System.Runtime.InteropServices
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.Mail.ModCommon
Imports BELREDOR.Packet
Imports BELREDOR.OMDB
Imports System.Runtime.CompilerServices
Imports BELREDOR.User

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm
    ''' <summary>
    ''' Log table name passed to SendMailRead when a received mail is marked as read.
    ''' </summary>
    Private _tablename As String

    ''' <summary>
    ''' Folder that received-mail attachments are read from; DisplayMail keeps only each stored file
    ''' name and joins it to this folder.
    ''' </summary>
    Private _mailInboxPath As String

    Private _receiveddate As DateTime
    ''' <summary>
    ''' Sender identity: the current user's JKey in the sent view, or a Jid built from the matching
    ''' user's key in the received view, left Nothing when the sender name matches no known user.
    ''' </summary>
    Private _fromJid As Jid

    ''' <summary>
    ''' Read by GetUserLabel to choose label colours for the sent-mail view.
    ''' </summary>
    Private _mailsent As Boolean

    ''' <summary>
    ''' Remote server id of the displayed received mail, copied from the log record.
    ''' </summary>
    Private _remoteServerID As Long

    ''' <summary>
    ''' Declares the Win32 shell32 function that returns an icon handle for the file's associated
    ''' program; index is passed by reference because the function can write to it.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ExtractAssociatedIcon", CharSet:=CharSet.Auto)>
    Public Shared Function ExtractAssociatedIcon(hInst As IntPtr, iconPath As StringBuilder, ByRef index As Short) As IntPtr
    End Function

    ''' <summary>
    ''' Loads one mail from the given log table and fills the form: sender, date, subject, HTML
    ''' body, attachment list and recipient panels. The sent branch shows the current user as sender
    ''' and expands group recipients; the received branch resolves the sender by name and marks an
    ''' unread mail as read. A missing mail returns before any control is touched, and any exception
    ''' is logged rather than raised.
    ''' </summary>
    Public Sub DisplayMail(messageid As String, tablename As String, mailsent As Boolean)
        Dim filesreceived As String = ""
        Dim usersToReceived As String = ""
        Dim userread As String()
        Dim isunread As String = ""
        Try
            _tusers = ""
            ToUsers = ""
            Dim mail As OMDB.DTO.UserLog = DBHelper.OMLOGDB.GetMail(tablename, messageid)

            If mail Is Nothing Then
                Return
            End If
            ' Hides the optional CC and attachment panels so that only sections refilled below
            ' become visible again; the recipient flow panels are emptied because both branches
            ' append to them.
            pnlToolBar.Visible = False
            PnlccToUsers.Visible = False
            pnlFileReceived.Visible = False
            pnlTop.Visible = True
            webrMail.Visible = True
            FLPanelUsers.Controls.Clear()
            FLPanelCCUsers.Controls.Clear()
            AdjustMailSpace()
            ' Clearing these containers removes any recipient flow panel added by an earlier call,
            ' and the fixed children are re-added in this order because docked controls lay out by
            ' z-order.
            If (_mailsame = True) Then
                pnlrrUsers.Controls.Clear()
                pnlrrUsers.Controls.Add(pnllsvrusers)
                pnlrrUsers.Controls.Add(lblSto)
                pnlrrUsers.Controls.Add(pnlLine)

                pnlccUsers.Controls.Clear()
                pnlccUsers.Controls.Add(pnllsvccusers)
                pnlccUsers.Controls.Add(lblccSto)
                pnlccUsers.Controls.Add(pnlccLine)
            End If
            imlfiles.Images.Clear()
            lsvFiles.Items.Clear()

            lblSender.Text = ""
            lblSenton1.Text = ""

            _tusers = ""
            If (mailsent = True) Then

                _receiveddate = ConvertDateString(mail.CreatedTime)
                lblSenton1.Text = _receiveddate
                lblSender.Text = _currentUser.Name
                lblSender.Tag = _currentUser.Key
                lblPhoto.Image = BELREDOR.Common.Modcommon.CropToCircle(_host.GetUsersPhoto(UserID(_currentUser.Key), ""), 21)
                ToUsers = mail.ToName

                Dim mailToList = mail.ToName.Split(";").ToList
                ' Each semicolon-separated recipient is converted to its group-name form and
                ' appended with a trailing semicolon.
                mailToList.ForEach(Sub(s) TogUsers &= s.ConvertToGroupName & ";")

                Dim usersToReceivedMail As String() = mail.ToName.Split(";")

                ' A parenthesised entry marks a group. Each one is replaced by the users whose
                ' ParentGroups contain the group name; if there are none, by the user names joined
                ' on UserId to the custom group's ServerUserID; otherwise the entry is kept as
                ' written. For example "Ann;Sales (3)" becomes "Ann;" followed by each member name
                ' and a semicolon.
                If ToUsers.Contains("(") Then
                    Dim userList = UserServices.GetUserList
                    ToUsers = ""
                    For Each s In usersToReceivedMail
                        If s.Contains("(") Then

                            Dim groupName = s.ConvertToGroupName

                            Dim users = UserServices.GetUserList.Where(Function(u) u.ParentGroups.Contains(groupName)).ToList
                            If users IsNot Nothing AndAlso users.Count > 0 Then
                                ToUsers &= String.Join(";", users.Select(Function(u) u.Name).ToArray) & ";"
                            Else
                                Dim groupId As Long = DBHelper.OMDB.GetCustomGroupIDByName(groupName.Trim)
                                Dim usersgroup = DBHelper.OMDB.GetCustomGroupUsers(CInt(groupId))
                                If usersgroup.Count > 0 Then
                                    ToUsers &= String.Join(";", userList.Join(usersgroup, Function(u) u.UserId, Function(cg) cg.ServerUserID, Function(u, cg) u.Name).ToArray()) & ";"
                                Else
                                    ToUsers &= s & ";"
                                End If
                            End If
                        Else
                            ToUsers &= s & ";"
                        End If
                    Next
                End If
                ' Ensures the list ends in a semicolon, so a plain "Ann" becomes "Ann;".
                If Not (Strings.Right(ToUsers, 1).Equals(";")) Then ToUsers = ToUsers + ";"

                _fromJid = _currentUser.JKey

                lblSubjd.Text = mail.Subject

                ' Only the &lt; and &gt; entities are decoded for the subject label; other
                ' entities stay as stored.
                lblSubjd.Text = Replace(lblSubjd.Text, "&lt;", "<")
                lblSubjd.Text = Replace(lblSubjd.Text, "&gt;", ">")
                If Not lblSubjd.Text.Equals("") Then Text = String.Format("{0} - Mail", lblSubjd.Text)

                CompactPhotoCenterIfNoSubject()
                ' In the sent view the stored format first has its template fore colour
                ' substituted. An empty format falls back to a CSS string built from the chat font
                ' settings, so the div below always has a style.
                txtformat = BELREDOR.Common.Template.ReplaceTemplateForeColor(mail.MsgFormat)
                If Not txtformat.Trim.Equals("") Then
                    txtformat = ApplyTextStyle(txtformat)
                Else
                    txtformat = String.Format("COLOR:  {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt",
                               FromColor(BELREDOR.Common.Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE)
                End If

                Dim msgmail = mail.Message

                ' The body passes through PRE wrapping with direction, registered-sign
                ' replacement, link conversion, local-path conversion and emoji images in this
                ' order; the received branch applies the same steps but replaces the registered
                ' sign last.
                msgmail = msgmail.ReplaceToPRE(txtformat, msgmail.IsRTL)
                msgmail = msgmail.ReplaceRegisteredSign()
                msgmail = msgmail.ConvertUrlsToLinks()
                msgmail = msgmail.ConvertLocalPath()

                msgmail = ReplaceEmojiSymbolToImage(msgmail)
                Me.LoadWebrMailforDisplayMail()
                ' The body is written only when the browser document has a body, and it is wrapped
                ' in a div carrying the text style.
                If webrMail.Document?.Body IsNot Nothing Then webrMail.Document.Body.InnerHtml = "<div  style='" & txtformat & "'>" & msgmail & "</div><br />"
                _messageId = messageid

                If mail.FilesAttached Is Nothing Then mail.FilesAttached = ""
                If mail.Files_Attached_Path Is Nothing Then mail.Files_Attached_Path = ""
                ' A non-empty attachment path list is preferred over the plain attached-files
                ' field; nulls are turned into empty strings first so the Equals and Trim calls do
                ' not fail.
                If Not mail.Files_Attached_Path.Equals("") Then
                    filesreceived = mail.Files_Attached_Path
                Else
                    filesreceived = mail.FilesAttached
                End If

                If filesreceived.Trim <> "" Then
                    filesreceived = filesreceived.ConvertHTMLToCharacter
                    ' A single attachment gets a trailing semicolon, so "C:\a\b.txt" splits into
                    ' "C:\a\b.txt" and "", the file name is "b.txt" and its folder "C:\a\". The
                    ' loop stops at the first blank entry.
                    If Not (filesreceived.Contains(";")) Then filesreceived = filesreceived + ";"

                    Dim text As String() = filesreceived.Split(";")

                    Dim i As Integer
                    Dim name As String
                    Dim path As String
                    For i = 0 To UBound(text)
                        If text(i).Trim = "" Then Exit For
                        path = Mid(text(i), 1, InStrRev(text(i), "\"))
                        name = Mid(text(i), InStrRev(text(i), "\") + 1)

                        ' Each file is handled in its own Try, so one failing icon or item is
                        ' logged and the remaining attachments are still listed.
                        Try
                            Dim objIcon As Icon = Nothing
                            If IO.File.Exists(text(i)) Then objIcon = Icon.ExtractAssociatedIcon(text(i))
                            If objIcon Is Nothing Then objIcon = My.Resources.mail_32_new
                            ' The image key "icn" plus the index ties each list item to its icon.
                            ' A file that is not on disk gets the built-in mail icon.
                            imlfiles.Images.Add("icn" & i, objIcon)
                            Dim fn As String = TrimFile(name)
                            Dim li As ListViewItem = lsvFiles.Items.Add(fn, "icn" & i)
                            li.Tag = path & name
                            li.Name = name
                        Catch ex As Exception
                            LogData(ex)
                        End Try
                        ' After the loop the list's Tag holds the folder of the last listed
                        ' attachment.
                        lsvFiles.Tag = path
                    Next

                    ResizeFileReceivedPanel()
                End If
                _tusers = mail.CCname

                ' The recipient panel shows the read-users list when present, otherwise the
                ' original To list.
                If mail.readusers Is Nothing OrElse mail.readusers.Equals("") Then
                    usersToReceived = mail.ToName

                Else
                    usersToReceived = mail.readusers
                End If

                Dim isunread2 = mail.readusers

                usersname = ""

                If Not String.IsNullOrEmpty(usersToReceived) Then
                    usersToReceivedMail = Split(usersToReceived, ";")
                    AddMailSentUsersToFlowLayoutPanel(usersToReceivedMail.ToList)
                End If

                ' Layout is suspended while the flow panel is moved into its docked host, so the
                ' panel is laid out once on ResumeLayout.
                FLPanelUsers.SuspendLayout()
                Try
                    lblSto.Visible = True
                    pnllsvrusers.Dock = DockStyle.Fill
                    pnllsvrusers.Controls.Add(FLPanelUsers)

                    PnlToUsers.Visible = True
                Catch ex As Exception
                    LogData(ex)
                End Try
                FLPanelUsers.ResumeLayout()


                FLPanelCCUsers.SuspendLayout()

                Try
                    ' The CC section is shown only when the CC flow panel already holds entries.
                    If FLPanelCCUsers.Controls.Count > 0 Then
                        lblccSto.Visible = True
                        pnllsvccusers.Dock = DockStyle.Fill
                        pnllsvccusers.Controls.Add(FLPanelCCUsers)
                        FLPanelCCUsers.AutoScroll = True
                        PnlccToUsers.Visible = True
                    End If
                Catch ex As Exception
                    LogData(ex)
                End Try
                FLPanelCCUsers.ResumeLayout()

                pnlTop.SuspendLayout()
                ' The top panel height is recalculated for the filled sections before
                ' AdjustMailSpace sizes the rest of the form.
                pnlTop.Height = GetPanelTopHeight(True)

                AdjustMailSpace()
                pnlTop.ResumeLayout()
            Else
                _receiveddate = ConvertDateString(mail.CreatedTime)
                lblSenton1.Text = _receiveddate
                lblSender.Text = mail.FromName

                ' The sender is looked up by display name. An unknown name leaves both the label
                ' Tag and _fromJid as Nothing.
                Dim u As UserInfo = UserServices.GetUserByName(mail.FromName)
                Dim sender As String = Nothing
                _fromJid = Nothing
                If u IsNot Nothing Then
                    sender = u.Key
                    _fromJid = New Jid(u.Key)
                End If

                lblSender.Tag = sender

                If Not String.IsNullOrEmpty(lblSender.Tag) OrElse Not String.IsNullOrEmpty(mail.FromName) Then
                    Dim uid As Long = 0
                    ' Without a known key the uid stays 0, and the photo is requested using the
                    ' sender name instead.
                    If Not String.IsNullOrEmpty(lblSender.Tag) Then uid = UserID(lblSender.Tag.ToString)
                    lblPhoto.Image = BELREDOR.Common.Modcommon.CropToCircle(_host.GetUsersPhoto(uid, mail.FromName), 21)
                End If

                lblSubjd.Text = mail.Subject

                lblSubjd.Text = Replace(lblSubjd.Text, "&lt;", "<")
                lblSubjd.Text = Replace(lblSubjd.Text, "&gt;", ">")
                If Not lblSubjd.Text.Equals("") Then Text = String.Format("{0} - Mail", lblSubjd.Text)

                CompactPhotoCenterIfNoSubject()
                ' In the received view the stored format is used without the template colour
                ' substitution.
                txtformat = mail.MsgFormat
                _messageId = mail.MessageID

                If Not txtformat.Trim.Equals("") Then
                    txtformat = ApplyTextStyle(txtformat)
                Else
                    txtformat = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt",
                              FromColor(BELREDOR.Common.Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE)
                End If

                Dim msgmail = mail.Message
                msgmail = msgmail.ReplaceToPRE(txtformat, msgmail.IsRTL)
                msgmail = msgmail.ConvertUrlsToLinks()
                msgmail = msgmail.ConvertLocalPath()
                msgmail = ReplaceEmojiSymbolToImage(msgmail)
                msgmail = msgmail.ReplaceRegisteredSign()

                Me.LoadWebrMailforDisplayMail()
                If webrMail.Document?.Body IsNot Nothing Then webrMail.Document.Body.InnerHtml = "<div style='" & txtformat & "'>" & msgmail & "</div><br />"

                If mail.FilesAttached Is Nothing Then mail.FilesAttached = ""

                filesreceived = mail.FilesAttached
                If Not (filesreceived.Trim = "") Then
                    filesreceived = filesreceived.ConvertHTMLToCharacter
                    If Not (filesreceived.Contains(";")) Then filesreceived = filesreceived + ";"

                    Dim text As String() = filesreceived.Split(";")

                    lsvFiles.Items.Clear()

                    Dim i As Integer
                    Dim name As String
                    Dim path As String
                    For i = 0 To UBound(text)
                        If text(i).Trim = "" Then Exit For
                        ' Received attachments are always shown from the inbox folder, keeping
                        ' only the stored file name: "D:\x\r.pdf" becomes the inbox path plus
                        ' "\r.pdf".
                        path = _mailInboxPath & "\"
                        name = Mid(text(i), InStrRev(text(i), "\") + 1)
                        Dim fpath = path & name


                        Dim objIcon As Icon = Nothing
                        If IO.File.Exists(fpath) Then objIcon = Icon.ExtractAssociatedIcon(fpath)
                        If objIcon Is Nothing Then objIcon = My.Resources.mail_32_new
                        imlfiles.Images.Add("icn" & i, objIcon)
                        Dim fn As String = TrimFile(name)
                        Dim li As ListViewItem = lsvFiles.Items.Add(fn, "icn" & i)
                        li.Tag = fpath
                        li.Name = name
                        lsvFiles.Tag = path
                    Next

                    ResizeFileReceivedPanel()
                End If

                ' _tusers was emptied at the start, so it now holds just the CC names.
                _tusers += mail.CCname

                If mail.readusers Is Nothing OrElse mail.readusers.Equals("") Then
                    mail.readusers = String.Empty
                    If mailsent Then
                        usersToReceived = String.Format("{0};{1}", mail.FromName, mail.ToName)
                    Else
                        ' When no read-users list is stored, the recipients are the To list
                        ' without the sender's own name: To "Ann;Bob" with sender "Ann" gives
                        ' "Bob".
                        usersToReceived = mail.ToName
                        usersToReceived = String.Join(";", usersToReceived.Split(";"c).Where(Function(s) s <> lblSender.Text).ToArray())
                    End If
                Else
                    ' usersToReceived is still empty at this point, so it simply takes the stored
                    ' read-users list.
                    usersToReceived += mail.readusers
                End If


                isunread = mail.IsUnread

                userread = Split(usersToReceived, ";")

                AddMailInboxNameToFloatLayoutPanel(userread.ToList)

                lblSto.Visible = True
                _remoteServerID = mail.RemoteServerID

                _from = mail.FromName

                pnllsvrusers.Dock = DockStyle.Fill
                pnllsvrusers.Controls.Add(FLPanelUsers)
                PnlToUsers.Visible = True


                If Not (String.IsNullOrEmpty(_tusers)) Then
                    userread = Split(_tusers, ";")
                    AddMailInboxNameToCCFloatLayoutPanel(userread.ToList)
                End If

                Try
                    If FLPanelCCUsers.Controls.Count > 0 Then
                        lblccSto.Visible = True
                        pnllsvccusers.AutoScroll = True
                        pnllsvccusers.Dock = DockStyle.Fill
                        pnllsvccusers.Controls.Add(FLPanelCCUsers)
                        PnlccToUsers.Visible = True
                    End If
                Catch ex As Exception
                    LogData(ex)
                End Try

                Try
                    ' Any IsUnread value other than "false" (case-insensitive) counts as unread.
                    ' The mail list and unread count are updated, and a read notice is sent for
                    ' the sender and this table.
                    If Not (isunread.ToLower().Equals("false")) Then
                        If _fMail IsNot Nothing Then _fMail.ChangeUnreadMail(mail.MessageID)
                        _host.ChangeUnreadMailCount()
                        ServerKey(_currentUser.Key)

                        SendMailRead(lblSender.Tag, mail.MessageID, _tablename, mail.RemoteServerID, mail.FromName)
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
            ' At most one pending action flag is consumed, in the order reply, reply all, forward,
            ' print. It is reset before its menu item is clicked, so the action runs once after
            ' the mail is shown.
            If ReplyClick = True Then
                ReplyClick = False
                Me.mnuReply.PerformClick()
            ElseIf ReplyAllClick = True Then
                ReplyAllClick = False
                Me.mnuReplyAll.PerformClick()
            ElseIf ForwardClick = True Then
                ForwardClick = False
                Me.mnuForward.PerformClick()
            ElseIf PrintClick = True Then
                PrintClick = False
                Me.mnuPrint.PerformClick()
            End If

            Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub


    ''' <summary>
    ''' Builds one recipient label whose text ends in a semicolon. The non-default view gets extra
    ''' top and bottom padding.
    ''' </summary>
    Private Function GetUserLabel(name As String, color1 As Color) As Windows.Forms.Label
        Dim lbl As New Windows.Forms.Label()
        lbl.AutoSize = True
        lbl.Margin = New Windows.Forms.Padding(0, 0, 0, 2)
        lbl.Padding = New Windows.Forms.Padding(0, 2, 0, 0)
        If Not (_defaultView) Then
            lbl.Padding = New Windows.Forms.Padding(0, 5, 0, 2)
        End If

        lbl.Text = name & ";"

        ' In the sent view a Black colour1 is shown in the template fore colour and any other
        ' colour in dark gray; the received view always uses the template colour.
        If _mailsent Then
            If color1 = Color.Black Then
                lbl.ForeColor = BELREDOR.Common.Template.FORE_COLOR
            Else
                lbl.ForeColor = Color.DarkGray
            End If
        Else
            lbl.ForeColor = BELREDOR.Common.Template.FORE_COLOR
        End If
        Return lbl
    End Function

    ''' <summary>
    ''' Expects only Label children. When a label sits below the first row (Top greater than 0) and
    ''' the flow panel is less than 5 pixels above its minimum height, the height is doubled. The
    ''' check stops at the first such label, so the height grows at most once per call.
    ''' </summary>
    Private Sub CheckAndSetUsersHeight(pnl As Windows.Forms.Panel, flp As Windows.Forms.FlowLayoutPanel)
        Try
            For Each lbl As Windows.Forms.Label In flp.Controls
                If lbl.Top > 0 Then
                    If flp.Height < flp.MinimumSize.Height + 5 Then
                        flp.Height += flp.Height
                    End If
                    Exit For
                End If
            Next

        Catch ex As Exception
            Common.LogData(ex)
        End Try
    End Sub

#Region "check mail key"

    ''' <summary>
    ''' Walks the semicolon-separated names held in name and removes, with its trailing semicolon,
    ''' each non-empty entry that is not a known user, not "Online Users", not an all-users name and
    ''' not a group found from a parenthesised entry. Errors are logged.
    ''' </summary>
    Private Sub GetCCuserskey()
        Dim name As String
        Dim text As String()
        Try
            Dim foundGroup As GroupInfo = Nothing
            Dim tarr As System.Collections.Generic.List(Of GroupInfo) = UserServices.GetGroupList
            Dim resultItems As ToolStripItem() = Nothing

            ' Appending a semicolon before splitting guarantees a final empty entry, which the
            ' Equals check skips.
            name += ";"
            text = Split(name, ";")

            Dim i As Integer

            For i = 0 To UBound(text)
                If Not (text(i).Equals("")) Then
                    If UserServices.GetUserByName(text(i)) Is Nothing Then
                        If resultItems Is Nothing OrElse resultItems.Count = 0 Then
                            If Not (text(i).Equals("Online Users")) Then
                                If text(i).Contains("(") Then
                                    foundGroup = UserServices.GetGroup(text(i).ConvertToGroupName)
                                End If
                                If foundGroup Is Nothing AndAlso Not (IsEqualToAllUsers(text(i))) Then
                                    name = name.Replace(text(i) & ";", "")
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same filtering as GetCCuserskey to its own name list: entries that match no
    ''' user, group, "Online Users" or all-users name are removed with their semicolon.
    ''' </summary>
    Private Sub GetMailuserskey()
        Dim name As String
        Dim text As String()
        Try
            Dim foundGroup As GroupInfo = Nothing
            Dim tarr As System.Collections.Generic.List(Of GroupInfo) = UserServices.GetGroupList
            Dim resultItems As ToolStripItem() = Nothing

            name += ";"
            text = Split(name, ";")

            Dim i As Integer

            For i = 0 To UBound(text)
                If Not (text(i).Equals("")) Then
                    If UserServices.GetUserByName(text(i)) Is Nothing Then
                        If resultItems Is Nothing OrElse resultItems.Count = 0 Then
                            If Not (text(i).Equals("Online Users")) Then
                                If text(i).Contains("(") Then
                                    foundGroup = UserServices.GetGroup(text(i).ConvertToGroupName)
                                End If
                                If foundGroup Is Nothing AndAlso Not (IsEqualToAllUsers(text(i))) Then
                                    name = name.Replace(text(i) & ";", "")
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
