Imports Microsoft.VisualBasic.ControlChars
Imports NHunspellExtender
Imports BELREDOR.Common.Func
Imports BELREDOR.File
Imports BELREDOR.OMDB
Imports OM.Packet
Imports OM.Packet.PacketHelper
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.User.UserInfo
Imports BELREDOR.Common
Imports System.IO
Imports BELREDOR.File.DLMULTI
Imports BELREDOR.File.DLSingle
Imports System.Data.SqlClient

Imports Microsoft.VisualBasic

Imports System.Linq
Imports System.Management
Imports BELREDOR.OMDB.DTO

Partial Public Class frmAddMail
    Inherits Details

    ''' <summary>
    ''' Fills the form in read-only view with the mail stored under messageid in tablename and takes
    ''' one of two paths. With mailsent True the current user is shown as sender and group
    ''' recipients are expanded. Otherwise the sender is looked up by name, attachments are resolved
    ''' against the inbox folder and an unread mail is marked as read. Both paths finish by firing
    ''' at most one pending Reply, Reply All, Forward or Print request. Any exception is logged and
    ''' swallowed.
    ''' </summary>
    Public Sub DisplayMail(ByVal messageid As String, ByVal tablename As String, ByVal mailsent As Boolean)

        Dim receivedusers As String

        Dim sUsers() As String

        Dim strData As String

        Dim arr() As String

        Dim files_Attached As String = ""
        Dim message As String

        Dim nickName, fileName, filepath As String

        Try
            ' Recipient state is cleared before the lookup, so a missing row still leaves no
            ' recipients from an earlier mail behind.
            _tusers = ""

            ToUsers = ""

            ' When no row matches, the method returns before any control is touched and the form
            ' keeps whatever it showed before.
            Dim row As UserLog = DBHelper.OMLOGDB.GetMail(tablename, messageid)

            If row Is Nothing Then
                Exit Sub
            End If

            ' Switches from compose layout to display layout: the toolbar, compose panel and plain
            ' text box are hidden, and the HTML view shows the body.
            Me.pnlToolBar.Visible = False

            Me.PnlccToUsers.Visible = False
            pnlFileReceived.Visible = False
            Me.pnlCompose.Visible = False
            pnlTop.Visible = True
            txtMail.Visible = False
            webrMail.Visible = True
            FLPanelUsers.Controls.Clear()
            FLPanelCCUsers.Controls.Clear()
            Me.AdjustMailSpace()
            ' When _mailsame is set, each recipient container is rebuilt with only its list panel,
            ' caption label and separator line, which removes any other controls added for an
            ' earlier mail.
            If _mailsame Then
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
            Me.lsvAttach.Items.Clear()
            Me.lsvFiles.Items.Clear()
            lblSender.Text = ""
            lblSenton1.Text = ""
            lblTo.Text = ""
            _tusers = ""
            ' Sent mail: the current user is the sender, and recipients come from ToName, or from
            ' readusers when that is filled.
            If mailsent Then

                _receiveddate = ConvertDateString(row.CreatedTime)
                lblSenton1.Text = _receiveddate

                'Mail Sender Settings
                lblSender.Text = _currentUser.Name
                ' The tag keeps the user key, which UserID turns into the id used to fetch the
                ' sender photo.
                lblSender.Tag = _currentUser.Key


                'Load sender photo in pictureBox
                lblPhoto.Image = CropToCircle(_host.GetUsersPhoto(UserID(_currentUser.Key), ""), 21)

                ToUsers = row.ToName

                ' Each ToName entry is appended to TogUsers after ConvertToGroupName and a ";", so
                ' an entry like "A;B" adds two terms.
                Dim arrTov As List(Of String) = row.ToName.Split(";"c).ToList()
                arrTov.ForEach(Sub(s)
                                   TogUsers += ConvertToGroupName(s) + ";"
                               End Sub)

                'Load multi users photo in folw layout panel if user in Special chars( ":'". etc.,)
                Dim aToUsers As String() = row.ToName.Split(";"c)

                ' Entries containing "(" are treated as groups and expanded into member names; all
                ' other entries are copied unchanged. ToUsers is rebuilt from scratch only when at
                ' least one such entry exists.
                If ToUsers.Contains("(") Then
                    Dim allUsers As List(Of UserInfo) = UserServices.GetUserList()
                    ToUsers = ""

                    For Each name As String In aToUsers
                        If name.Contains("(") Then
                            Dim gName As String = ConvertToGroupName(name)
                            ' Members of a regular group are the users whose GroupsString contains
                            ' the converted group name.
                            Dim lo As List(Of UserInfo) = (From us In UserServices.GetUserList().ToList Where us.GroupsString.Contains(gName)).ToList()
                            Dim customGroupId As Long
                            Dim cgUsers As List(Of CustomGroupUser)
                            If (lo IsNot Nothing AndAlso lo.Count > 0) Then
                                ToUsers += String.Join(";", (From u In lo Select uName = u.Name).ToArray()) + ";"
                            Else
                                ' With no regular group members, the name is looked up as a custom
                                ' group, and its member ids are joined with the full user list to
                                ' get display names.
                                customGroupId = DBHelper.OMDB.GetCustomGroupIDByName(gName.Trim())
                                cgUsers = DBHelper.OMDB.GetCustomGroupUsers(CInt(customGroupId))

                                If cgUsers.Count > 0 Then

                                    ToUsers += String.Join(";", (From u In allUsers Join cg In cgUsers On u.UserId Equals cg.ServerUserID Select uName = u.Name).ToArray()) + ";"
                                Else
                                    ' A group name that matches neither kind of group is kept as
                                    ' written.
                                    ToUsers += name + ";"
                                End If
                            End If
                        Else
                            ToUsers += name + ";"
                        End If
                    Next
                End If

                ' Keeps ToUsers terminated by ";" so later splitting and appending see the same
                ' shape on both paths.
                If Not Strings.Right(ToUsers, 1).Equals(";") Then
                    ToUsers += ";"
                End If

                _fromJid = _currentUser.JKey

                lblSubjd.Text = row.Subject

                ' Only the &lt; and &gt; entities are decoded in the subject; other HTML entities
                ' stay as stored.
                lblSubjd.Text = Strings.Replace(lblSubjd.Text, "&lt;", "<")

                lblSubjd.Text = Strings.Replace(lblSubjd.Text, "&gt;", ">")

                If Not lblSubjd.Text.Equals("") Then
                    Me.Text = String.Format("{0} - Mail", lblSubjd.Text)
                End If

                ' Only sent mail passes the stored format through ReplaceTemplateForeColor before
                ' styling; the received path uses MsgFormat as stored.
                txtformat = Template.ReplaceTemplateForeColor(row.MsgFormat)

                If Not txtformat.Trim.Equals("") Then
                    txtformat = ApplyTextStyle(txtformat)
                Else
                    ' With no stored format, a CSS style string is built from the template fore
                    ' color and the chat font settings.
                    txtformat = String.Format("COLOR:  {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt",
                                            FromColor(Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE)
                End If

                Dim body As String = row.Message

                ' The body goes through a fixed pipeline: wrap in PRE with the style and text
                ' direction, replace the registered sign, turn URLs and local paths into links,
                ' then swap emoji symbols for images.
                body = HtmlHelper.ReplaceToPRE(body, txtformat, Common.Func.IsRTL(body))

                body = HtmlHelper.ReplaceRegisteredSign(body)

                body = Pathing.ConvertUrlsToLinks(body)

                body = Pathing.ConvertLocalPath(body)

                body = ReplaceEmojiSymbolToImage(body)

                ' Prepares the browser document before the body is assigned through
                ' webrMail.Document.Body.
                LoadWebrMailforDisplayMail()

                webrMail.Document.Body.InnerHtml = "<div  style='" + txtformat + "'>" + body + "</div><br />"

                _messageId = messageid

                If row.FilesAttached Is Nothing Then row.FilesAttached = ""
                If row.Files_Attached_Path Is Nothing Then row.Files_Attached_Path = ""

                'Add Attach files
                If Not String.IsNullOrEmpty(row.Files_Attached_Path) Then
                    files_Attached = row.Files_Attached_Path
                Else
                    files_Attached = row.FilesAttached
                End If

                If files_Attached.Trim <> "" Then

                    files_Attached = ConvertHTMLToCharacter(files_Attached)

                    ' A single entry without ";" gets one appended, so "C:\a\b.txt" splits into
                    ' "C:\a\b.txt" and "", and the empty entry ends the loop.
                    If files_Attached.Contains(";") = False Then files_Attached = files_Attached & ";"
                    Dim f() As String = files_Attached.Split(";"c)

                    For fi As Integer = 0 To UBound(f) Step 1
                        ' Parsing stops at the first empty entry, so anything after a ";;" in the
                        ' list is never shown.
                        If f(fi).Trim = "" Then Exit For
                        ' Splits at the last backslash: "C:\a\b.txt" gives filepath "C:\a\" and
                        ' nickName "b.txt". With no backslash InStrRev returns 0, so filepath is
                        ' "" and nickName is the whole entry.
                        filepath = Mid(f(fi), 1, InStrRev(f(fi), "\", , vbBinaryCompare))
                        nickName = Mid(f(fi), InStrRev(f(fi), "\", , vbBinaryCompare) + 1)
                        Try
                            Dim iconForFile As Icon = Nothing
                            If System.IO.File.Exists(f(fi)) Then iconForFile = Drawing.Icon.ExtractAssociatedIcon(f(fi))
                            ' Files missing on disk get the bundled mail icon instead of their
                            ' shell icon.
                            If iconForFile Is Nothing Then iconForFile = My.Resources.Resources.mail_32_new
                            ' Image keys "icn0", "icn1"… follow the entry index, which links each
                            ' list item to its icon.
                            imlfiles.Images.Add("icn" & fi, iconForFile)

                            fileName = TrimFile(nickName)

                            With lsvFiles.Items.Add(fileName, "icn" & fi)
                                .Tag = filepath & nickName
                                .Name = nickName
                            End With

                        Catch ex As Exception
                            LogData(ex)
                        End Try
                        ' The list's tag ends up holding the folder of the last parsed attachment.
                        Me.lsvFiles.Tag = filepath
                    Next

                    ' One attachment row uses a 32-pixel panel; more than one item, or any visible
                    ' scrollbar, enlarges it to 65.
                    If lsvFiles.Items.Count > 0 Then
                        lsvFiles.Scrollable = True
                        pnlFileReceived.Visible = True
                        pnlFileReceived.Height = 32
                    End If

                    If lsvFiles.Items.Count > 1 OrElse ScrollbarDetecter.IsVerticalScrollBarVisible(lsvFiles) OrElse ScrollbarDetecter.IsHorizontalScrollBarVisible(lsvFiles) Then
                        pnlFileReceived.Height = 65
                    End If

                End If

                ' CC names are kept in _tusers for the CC panel.
                _tusers = row.CCname

                ' Readers recorded in readusers take priority; otherwise the To list is shown.
                If row.readusers Is Nothing OrElse row.readusers.Equals("") Then
                    strData = row.ToName
                Else
                    strData = row.readusers
                End If

                receivedusers = row.readusers

                usersname = ""
                If Not String.IsNullOrEmpty(strData) Then
                    arr = Strings.Split(strData, ";")

                    'Fill the FloatLayoutPanel With the previous resieved users
                    AddMailSentUsersToFlowLayoutPanel(arr.ToList())
                End If

                ' Layout is suspended while the user flow panel is placed into its host panel, so
                ' it is arranged once on resume.
                Me.FLPanelUsers.SuspendLayout()

                Try
                    lblSto.Visible = True
                    pnllsvrusers.Dock = DockStyle.Fill
                    pnllsvrusers.Controls.Add(FLPanelUsers)
                    PnlToUsers.Visible = True
                Catch ex As Exception
                    LogData(ex)
                End Try

                Me.FLPanelUsers.ResumeLayout()

                FLPanelCCUsers.SuspendLayout()

                Try
                    ' The CC area is shown only when the CC flow panel already holds labels.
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

                Me.pnlTop.SuspendLayout()
                ' The top panel height is recomputed after the recipient panels are filled,
                ' because their content sets how much space is needed.
                Me.pnlTop.Height = Me.GetPanelTopHeight(True)
                Me.AdjustMailSpace()
                Me.pnlTop.ResumeLayout()

            Else

                ' Received mail: the sender comes from row.FromName, and the attachments live in
                ' the local inbox folder.
                _receiveddate = ConvertDateString(row.CreatedTime)

                lblSenton1.Text = _receiveddate

                'Mail Sender Settings
                lblSender.Text = row.FromName
                Dim sender = UserServices.GetUserByName(row.FromName)

                'Sender Key
                Dim skey As String

                ' _fromJid stays Nothing when FromName matches no known user, and lblSender.Tag
                ' then carries no key.
                _fromJid = Nothing

                'Get Sender Key 

                If sender IsNot Nothing Then
                    skey = sender.Key
                    _fromJid = New Jid(sender.Key)
                End If

                lblSender.Tag = skey

                Dim senderUserId As Long = 0

                ' A photo is requested when either a key or a sender name exists. Without a key
                ' the id stays 0 and only the name is passed to GetUsersPhoto.
                If Not String.IsNullOrEmpty(CStr(lblSender.Tag)) OrElse Not String.IsNullOrEmpty(row.FromName) Then
                    If Not String.IsNullOrEmpty(CStr(lblSender.Tag)) Then senderUserId = UserID(lblSender.Tag.ToString)
                    lblPhoto.Image = CropToCircle(_host.GetUsersPhoto(senderUserId, row.FromName), 21)
                End If

                lblSubjd.Text = row.Subject

                lblSubjd.Text = Strings.Replace(lblSubjd.Text, "&lt;", "<")

                lblSubjd.Text = Strings.Replace(lblSubjd.Text, "&gt;", ">")

                If Not lblSubjd.Text.Equals("") Then
                    Me.Text = String.Format("{0} - Mail", lblSubjd.Text)
                End If

                ' Unlike the sent path, _messageId comes from the row rather than from the
                ' messageid argument.
                txtformat = row.MsgFormat

                _messageId = row.MessageID

                If Not txtformat.Trim.Equals("") Then
                    txtformat = ApplyTextStyle(txtformat)
                Else
                    txtformat = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt",
                                FromColor(Template.FORE_COLOR), ModCommon.CHAT_FONT_UNDERLINE, ModCommon.CHAT_FONT_ITALIC, ModCommon.CHAT_FONT_BOLD, ModCommon.CHAT_FONT_NAME, ModCommon.CHAT_FONT_SIZE)
                End If

                message = row.Message

                ' The same pipeline as for sent mail, except that emoji replacement runs before
                ' the registered sign replacement.
                message = HtmlHelper.ReplaceToPRE(message, txtformat, Common.Func.IsRTL(message))
                message = Pathing.ConvertUrlsToLinks(message)
                message = Pathing.ConvertLocalPath(message)

                message = ReplaceEmojiSymbolToImage(message)
                message = HtmlHelper.ReplaceRegisteredSign(message)
                LoadWebrMailforDisplayMail()

                webrMail.Document.Body.InnerHtml = "<div style='" & txtformat & "'>" & message & "</div><br />"

                Dim Folderpath As String, File1 As String

                If row.FilesAttached Is Nothing Then row.FilesAttached = ""

                ' Only FilesAttached is read here; the stored directory of each entry is dropped
                ' and the file name is joined to _mailInboxPath.
                files_Attached = row.FilesAttached

                If files_Attached.Trim <> "" Then

                    files_Attached = ConvertHTMLToCharacter(files_Attached)

                    If files_Attached.Contains(";") = False Then files_Attached = files_Attached & ";"

                    Dim f() As String = files_Attached.Split(";"c)

                    Me.lsvFiles.Items.Clear()

                    For fi As Integer = 0 To UBound(f) Step 1

                        If f(fi).Trim = "" Then Exit For

                        ' For example, with _mailInboxPath "D:\inbox", the entry "C:\x\r.pdf"
                        ' resolves to "D:\inbox\r.pdf".
                        Folderpath = _mailInboxPath & "\"

                        File1 = Mid(f(fi), InStrRev(f(fi), "\", , vbBinaryCompare) + 1)

                        Dim filepaths As String = Folderpath & File1

                        Dim iconForFile As Icon = Nothing
                        If System.IO.File.Exists(filepaths) Then iconForFile = Drawing.Icon.ExtractAssociatedIcon(filepaths)
                        If iconForFile Is Nothing Then iconForFile = My.Resources.Resources.mail_32_new
                        imlfiles.Images.Add("icn" & fi, iconForFile)

                        Dim rFileName As String = TrimFile(File1)

                        With Me.lsvFiles.Items.Add(rFileName, "icn" & fi)

                            .Tag = filepaths
                            .Name = File1

                        End With

                        Me.lsvFiles.Tag = Folderpath
                    Next

                    If lsvFiles.Items.Count > 0 Then
                        lsvFiles.Scrollable = True
                        pnlFileReceived.Visible = True
                        pnlFileReceived.Height = 32
                    End If

                    ' Here the panel grows to 65 only when a scrollbar is actually visible,
                    ' checked through the list's window handle.
                    If lsvFiles.Items.Count >= 1 AndAlso (IsVScrollVisible(CLng(lsvFiles.Handle)) OrElse IsHScrollVisible(CLng(lsvFiles.Handle))) Then
                        Me.pnlTop.SuspendLayout()
                        pnlFileReceived.Height = 65
                        Me.pnlTop.ResumeLayout()
                    End If

                End If

                ' _tusers was cleared at the start, so it now equals the CC name list.
                _tusers = _tusers & row.CCname

                If row.readusers Is Nothing OrElse row.readusers.Equals("") Then
                    row.readusers = String.Empty

                    If mailsent Then
                        receivedusers = String.Format("{0};{1}", row.FromName, row.ToName)
                    Else
                        receivedusers = row.ToName
                        ' With no readers recorded, the To list is shown without the sender:
                        ' ToName "A;B;C" with sender "B" gives "A;C".
                        receivedusers = String.Join(";", receivedusers.Split(";"c).Where(Function(s) s <> lblSender.Text).ToArray())
                    End If
                Else
                    ' receivedusers has not been assigned on this path, so the concatenation
                    ' yields just readusers.
                    receivedusers += row.readusers
                End If

                sUsers = Strings.Split(receivedusers, ";")


                Dim mailIsUnread As String = row.IsUnread

                'Fill the FloatLayoutPanel With the previous resieved users
                AddMailInboxNameToFloatLayoutPanel(sUsers.ToList())

                lblSto.Visible = True

                _remoteServerID = row.RemoteServerID
                _from = row.FromName

                pnllsvrusers.Dock = DockStyle.Fill
                pnllsvrusers.Controls.Add(FLPanelUsers)

                PnlToUsers.Visible = True

                'Fill the FloatLayoutPanel With the previous resieved CC users
                If Not String.IsNullOrEmpty(_tusers) Then
                    ' The CC names are split on ";" and handed to the CC flow panel filler.
                    sUsers = Strings.Split(_tusers, ";")
                    AddMailInboxNameToCCFloatLayoutPanel(sUsers.ToList())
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
                    ' It refreshes the mail list entry and the unread counter, then sends a read
                    ' notice to the sender key, message id, table, remote server and sender name.
                    If Not mailIsUnread.ToLower.Equals("false") Then
                        If _fMail IsNot Nothing Then
                            _fMail.ChangeUnreadMail(row.MessageID)

                        End If

                        _host.ChangeUnreadMailCount()

                        ModCommon.ServerKey(_currentUser.Key)

                        SendMailRead(CStr(lblSender.Tag), row.MessageID, _tablename, row.RemoteServerID, row.FromName)
                    End If

                Catch ex As Exception
                    LogData(ex)
                End Try

                Me.pnlTop.SuspendLayout()
                Me.pnlTop.Height = Me.GetPanelTopHeight(True)
                Me.AdjustMailSpace()
                Me.pnlTop.ResumeLayout()

            End If
            Me.RemoveSeparatorInLastControl()

            ' Pending actions run one at a time in the order Reply, Reply All, Forward, Print.
            ' Each flag is cleared before its click, so a request fires once, after the mail is
            ' fully loaded.
            If ReplyClick Then
                ReplyClick = False
                mnuReply.PerformClick()

            ElseIf ReplyAllClick Then
                ReplyAllClick = False
                mnuReplyAll.PerformClick()
            ElseIf ForwardClick Then
                ForwardClick = False
                mnuForward.PerformClick()
            ElseIf PrintClick Then
                PrintClick = False
                mnuPrint.PerformClick()
            End If

            Me.Refresh()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one recipient label showing the name followed by ";". In sent view, a Black color1
    ''' gets the template color and any other color is shown dark gray; in received view every label
    ''' uses the template color.
    ''' </summary>
    Private Function GetUserLabel(ByVal name As String, ByVal color1 As Color) As Label
        Dim _lblName As New Label

        _lblName.AutoSize = True
        _lblName.Margin = New Padding(0, 0, 0, 2)
        _lblName.Padding = New Padding(0, 2, 0, 0)

        ' Outside the default view the label gets extra top and bottom padding.
        If Not _defaultView Then
            _lblName.Padding = New Padding(0, 5, 0, 2)
        End If

        _lblName.Text = name + ";"

        If _mailsent Then
            If color1 = Color.Black Then
                _lblName.ForeColor = Template.FORE_COLOR
            Else
                _lblName.ForeColor = Color.DarkGray
            End If
        Else
            _lblName.ForeColor = Template.FORE_COLOR
        End If

        Return _lblName
    End Function

    ''' <summary>
    ''' Grows the flow panel when its labels wrap past the first row. Each child is cast to Label,
    ''' and an exception from a different control is logged.
    ''' </summary>
    Private Sub CheckAndSetUsersHeight(ByVal pnl As Panel, ByVal flp As FlowLayoutPanel)

        Try

            For Each ctrl As Label In flp.Controls

                ' A label with Top above 0 means the flow has wrapped; only the first such label
                ' is checked.
                If ctrl.Top > 0 Then

                    ' The height doubles only while it is under MinimumSize.Height + 5: with a
                    ' minimum of 20, a height of 20 becomes 40, and a later call leaves 40
                    ' unchanged.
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


    ''' <summary>
    ''' Opens the font picker owned by this form, then moves it from the cursor position to a spot
    ''' near the editor.
    ''' </summary>
    Private Sub tbrFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrFont.Click
        Try

            Dim frmFont As New frmFont(Me)
            frmFont.Show()
            ' The cursor position is only a first placement; the branches below overwrite it.
            frmFont.Location = Cursor.Position

            If Me.ParentForm IsNot Nothing Then
                If IsMail() Then
                    ' The offset below the compose toolbar depends on the attachment area: 90 with
                    ' no attachments, 135 when pnlAttach is 30 high, and 162 otherwise.
                    If lsvAttach.Items.Count = 0 Then
                        frmFont.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + tsMailCompose.Height + 90)
                    Else

                        If pnlAttach.Height = 30 Then
                            frmFont.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + tsMailCompose.Height + 135)
                        Else
                            frmFont.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + tsMailCompose.Height + 162)
                        End If

                    End If
                Else
                    frmFont.Location = New Point(pnlTop.PointToScreen(Me.Location).X + 10, pnlTop.PointToScreen(Me.Location).Y + 63)
                End If
            Else
                ' Without a parent form, the position is taken from this form's own Left and Top
                ' plus the heights of the top panel and toolbar.
                frmFont.Location = New Point(Left + 43, Me.Top + pnlTop.Height + tsMailCompose.Height + 28)
            End If

            frmFont.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Cleans txtCCusers so that it keeps only entries that resolve to a known user, a chat group
    ''' menu item, "Online Users", a group, or the all-users name. Everything else is removed and
    ''' the result is written back without a trailing ";".
    ''' </summary>
    Private Sub GetCCuserskey()
        Try
            Dim arr() As String
            Dim i As Integer

            Dim grouplist As GroupInfo = Nothing
            UserServices.GetGroupList()
            Dim tStr As String

            Dim gr As System.Windows.Forms.ToolStripItem() = Nothing

            tStr = txtCCusers.Text

            ' The extra ";" terminates the last entry so every name is bounded by semicolons;
            ' empty pieces from doubled separators are skipped.
            tStr += ";"
            arr = Split(tStr, ";")
            For i = 0 To UBound(arr) Step 1
                gr = Nothing
                grouplist = Nothing
                If Not arr(i).Equals("") Then
                    If UserServices.GetUserByName(arr(i)) Is Nothing Then

                        If arr(i).Contains("(") Then
                            ' Names containing "(" are first matched against the chat group menu
                            ' items by converted group name.
                            gr = mnuChatGroups.DropDownItems.Find(ConvertToGroupName(arr(i)), True)
                        End If

                        If gr Is Nothing OrElse gr.Count = 0 Then
                            If Not arr(i).Equals("Online Users") Then

                                If arr(i).Contains("(") Then
                                    grouplist = UserServices.GetGroup(ConvertToGroupName(arr(i)))
                                End If

                                ' An entry is dropped only if it is not a user, not a matching
                                ' menu group, not "Online Users", not a known group and not the
                                ' all-users name.
                                If grouplist Is Nothing AndAlso Not IsEqualToAllUsers(arr(i)) Then
                                    ' A leading ";" lets Replace match whole entries: "Ann;Zed;"
                                    ' with Zed unknown becomes ";Ann;Zed;", then ";Ann;", then
                                    ' "Ann;".
                                    tStr = (";" & tStr).Replace(";" & arr(i) & ";", ";").Substring(1)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' If every entry was removed tStr is "", which clears the box; otherwise the trailing
            ' ";" is cut off before writing back.
            If tStr.Equals("") Then
                txtCCusers.Text = ""
            Else
                txtCCusers.Text = Mid(tStr, 1, Len(tStr) - 1)
            End If
        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub
End Class
