' Runs the compose form's attachment list, recipient menus, send and delete actions. Attaching a
' file extracts the file's icon into imlfiles under the key "icn" plus the item count, and the
' owner-drawn list looks icons up by item index, so both must stay in the same order. Clicking the
' To or Cc label sets _clickcc, which later decides whether a chosen group goes to txtMailUsers or
' txtCCusers. Sending makes a new _messageId first, then validates, saves and sends.
' OnAfterMailSent only reports errors whose id still matches that _messageId, so a result from an
' earlier send is dropped.
#Region " Imports "

Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
#End Region

Partial Public Class frmMailCompose
    Inherits Plugin.Details

#Region "Private Function"

    ''' <summary>
    ''' Maps to the user32 DestroyIcon export and frees the native icon handle that
    ''' ExtractAssociatedIcon returns.
    ''' </summary>
    Private Declare Function DestroyIconHandle Lib "user32.dll" Alias "DestroyIcon" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Lets the user pick one or more files and adds each one that isn't already listed, with its
    ''' shell icon, full path and a shortened display name.
    ''' </summary>
    Private Sub AttachFile()
        Dim iconIndex As UShort
        Try
            With ofdMail
                .Title = ChangeLanguageForText("Select file to send")
                .RestoreDirectory = True
                .Multiselect = True
                .FileName = ""
                Dim res As DialogResult = .ShowDialog()
                lsvAttach.Scrollable = True
                If res = DialogResult.OK Then
                    For Each fn As String In .FileNames
                        EditMail = True
                        ' Duplicates are found by item key, and the key is the bare file name, so
                        ' two files with the same name in different folders count as one.
                        If lsvAttach.Items.Find(IO.Path.GetFileName(fn), False).Count = 0 Then
                            Dim newstring As New Text.StringBuilder(fn)
                            ' iconIndex is never set, so it keeps its default of 0 when it is
                            ' passed in.
                            Dim hIcon As IntPtr = ExtractAssociatedIcon(Me.Handle, newstring, iconIndex)
                            Dim iconOfFile As Icon = Icon.FromHandle(hIcon)
                            ' The key is built before the item is added, so it matches the one
                            ' used below: with 2 items listed, the icon is stored as "icn2" and
                            ' the new item, still seeing a count of 2, uses "icn2".
                            imlfiles.Images.Add("icn" & Me.lsvAttach.Items.Count, iconOfFile)
                            ' The native handle is released once its icon has been added to the
                            ' image list.
                            DestroyIconHandle(hIcon)
                            Dim fi = TrimFile(IO.Path.GetFileName(fn))
                            Dim i = lsvAttach.Items.Add(fi, fi, "icn" & lsvAttach.Items.Count)
                            ' Tag holds the full path, rebuilt from directory and name.
                            ' SaveReplyMail later reads it as the file to send, or to copy into
                            ' the sent box.
                            i.Tag = IO.Path.GetDirectoryName(fn) + "\" + IO.Path.GetFileName(fn)
                            i.Name = IO.Path.GetFileName(fn)
                        End If
                    Next
                    pnlAttach.Visible = True
                    Adjustfilespace()
                    ' The panel is shown and file spacing recalculated only after the dialog
                    ' returns OK, even when every chosen file was a duplicate.
                    pnlCompose.Height = pnlTop.Height
                End If
            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the window style bits and reports whether WS_VSCROLL is set. The handle is narrowed to
    ''' Integer for GetWindowLong.
    ''' </summary>
    Public Function IsVScrollVisible(ByVal Hwnd As Long) As Boolean
        If (GetWindowLong(CInt(Hwnd), GWL_STYLE) And WS_VSCROLL) = WS_VSCROLL Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsHScrollVisible(ByVal Hwnd As Long) As Boolean
        ' A non-zero masked style counts as True, so any set WS_HSCROLL bit means a horizontal
        ' scrollbar.
        If (GetWindowLong(CInt(Hwnd), GWL_STYLE) And WS_HSCROLL) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Deletes from whichever grid is showing: the sent grid if it is visible, otherwise the inbox
    ''' with its own storage path.
    ''' </summary>
    Private Sub tbrDelete_Click(sender As Object, e As EventArgs)
        If _fMail.dgvMailSent.Visible Then
            _fMail.DeleteMail(_fMail.dgvMailSent, _mailSentPath)
        Else
            _fMail.DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
        End If
    End Sub
    ''' <summary>
    ''' Builds an RTF announcement header: bold labels are switched on with \b and off with \b0,
    ''' \line breaks lines, and \par ends the paragraph before the body text.
    ''' </summary>
    Private Sub tbrSave_Click(sender As Object, e As EventArgs)

        Dim sbrmsg As New Text.StringBuilder

        sbrmsg.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME.ToUpper() + " ANNOUNCEMENT \b0 \line")
        sbrmsg.AppendLine("-----------------------------------------------------\line")
        sbrmsg.AppendLine("\b Date: \b0")
        sbrmsg.AppendLine(_receiveddate & "\line")
        sbrmsg.AppendLine("\b Announcement From: \b0")
        ' With attachments, the sender line ends in \line and a bold "Files Attached" label plus
        ' the file list follows. Without them, the sender line closes the paragraph directly.
        If _files <> "" Then
            sbrmsg.AppendLine(_from + "\line")
            sbrmsg.Append("\b Files Attached:  \b0}")
            sbrmsg.Append(_files + "\par")
        Else
            sbrmsg.AppendLine(_from + "\par")
        End If

        sbrmsg.AppendLine(_rmsg)

    End Sub
#End Region

    ''' <summary>
    ''' Asks for confirmation, deletes the record from the log table, removes the matching grid row
    ''' and its received attachment files, then closes the mail view and its host tab.
    ''' </summary>
    Private Sub DeleteMail(ByVal dgv As DataGridView, ByVal mpath As String)
        Try
            Dim res As DialogResult = MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo)
            If res = Windows.Forms.DialogResult.Yes Then
                DBHelper.OMLOGDB.DeleteMail(_tablename, _msgid)
                ' Rows are scanned from the bottom, so RemoveAt never shifts a row that has not
                ' been checked yet. The loop stops at the first row whose column-0 Tag equals
                ' _msgid.
                For K = dgv.Rows.Count - 1 To 0 Step -1
                    If _msgid.Equals(dgv.Item(0, K).Tag) Then
                        ' Attachment files are deleted from disk only for received mail. For sent
                        ' mail only the row and the database record go.
                        If Not DirectCast(dgv.Item(0, K), MailTextAndImageCell).file.Trim.Equals("") AndAlso Not _mailsent Then
                            Dim files As String() = DirectCast(dgv.Item(0, K), MailTextAndImageCell).file.Split(";"c)
                            ' The bound UBound - 1 skips the last split element. For
                            ' "a.doc;b.pdf;" the split gives three parts, and the empty third one
                            ' is never visited.
                            For M = 0 To UBound(files) - 1
                                If Not files(M).Trim().Equals("") Then Call DeleteFile(mpath & "\" & files(M))
                            Next
                        End If
                        dgv.Rows.RemoveAt(K)
                        Exit For
                    End If
                Next
                _fMail.Close()
                ' The host tab is keyed by the message id, so _msgid "X1" closes tab "M_X1".
                Me._host.CloseTab(String.Format("M_{0}", _msgid), False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "ListView"

    ''' <summary>
    ''' Owner-draws each attachment: the icon at the item's index in imlfiles, with the text to its
    ''' right.
    ''' </summary>
    Private Sub lsvattach_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs)
        Try
            If e.ItemIndex >= 0 Then
                ' On XP, shortened names containing "..." are drawn 30 pixels further right, with
                ' the text at +45 instead of +20.
                If IsWindowsXPos AndAlso e.Item.Text.Contains("...") Then
                    If imlfiles.Images.Count > 0 Then e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left + 30, e.Bounds.Top)
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvAttach.Font, New Point(e.Bounds.Left + 45, e.Bounds.Top), lsvAttach.ForeColor, lsvAttach.BackColor, TextFormatFlags.Default)
                Else
                    If imlfiles.Images.Count > 0 Then e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left, e.Bounds.Top)
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvAttach.Font, New Point(e.Bounds.Left + 20, e.Bounds.Top), lsvAttach.ForeColor, lsvAttach.BackColor, TextFormatFlags.Default)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Switches recipient entry to Cc and opens the recipient menu under the label.
    ''' </summary>
    Private Sub lblcc_MouseDown(sender As Object, e As MouseEventArgs)
        Try
            lblCc.Tag = "MD"
            lblCc.Refresh()
            Try
                ' A user picker left open from the To field (_clickcc 0) is closed before
                ' switching, so it cannot keep adding to the wrong field.
                If _clickcc = 0 Then
                    If fSelectUsers IsNot Nothing Then
                        fSelectUsers.Close()
                        fSelectUsers = Nothing
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            ' CustomGroup_click reads 1 as "add to Cc".
            _clickcc = 1
            ' Once "all users" is in either field, group menus are disabled, since adding groups
            ' on top of everyone would add nothing.
            If (IsContiainAllUsers(txtCCusers.Text) OrElse IsContiainAllUsers(txtMailUsers.Text)) Then
                Me.mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                Me.mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            ' When the host hides departments, the All Users and group menus are hidden as well as
            ' disabled.
            If Not _host.ShowDepartments() Then
                mnuAllusers.Visible = False
                mnuToGroup.Visible = False
            End If
            Me.mnuMail.Show(lblCc, New Point(0, 30))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblCc_MouseHover(sender As Object, e As EventArgs)
        lblCc.Tag = "MH"
        lblCc.Refresh()
    End Sub
    Private Sub lblCc_MouseLeave(sender As Object, e As EventArgs)
        lblCc.Tag = ""
        lblCc.Refresh()
    End Sub

#Region "Send Mail"

    ''' <summary>
    ''' A new message id is made before saving, so each send has its own id and late results from
    ''' earlier sends are ignored.
    ''' </summary>
    Private Sub lblSend_Click(sender As Object, e As EventArgs)
        Try
            SetNewMessageID()

            If _replymail Then
                SaveReplyMail()
            Else
                SaveMail()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passing False locks the Send label and shows "Sending..." in black. Passing True only
    ''' unlocks it, so the status text stays as it was.
    ''' </summary>
    Private Sub TaggleEnableSendButton(ByVal val As Boolean)
        Try
            If Not val Then
                lblSend.Cursor = Cursors.No
                lblSend.Enabled = False
                tlpStatus.Visible = True
                lblStatus.ForeColor = Color.Black
                lblStatus.Text = ChangeLanguageForText("Sending...")
            Else
                lblSend.Enabled = True
                lblSend.Cursor = Cursors.Hand
            End If
            ' Pumps pending messages so the status change paints before the save and send that
            ' follow.
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A null or empty message changes nothing. Any other text is shown in red and Send is
    ''' re-enabled so the user can retry.
    ''' </summary>
    Private Sub UpdateErrorStatus(ByVal err As String)
        Try
            If Not String.IsNullOrEmpty(err) Then
                lblStatus.Text = err
                lblStatus.ForeColor = Color.Red
                TaggleEnableSendButton(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetNewMessageID()
        Try
            ' The id is the form Tag followed by the first group of a new GUID, which is 8 hex
            ' digits. A Tag of "T" gives "T" plus those 8 characters.
            _messageId = String.Format("{0}{1}", Me.Tag, Guid.NewGuid().ToString.Split("-"c)(0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Save Mail"
    ''' <summary>
    ''' Requires at least one recipient and non-blank body text, warns on the first one that fails,
    ''' and re-enables Send. If an exception is caught, it returns the recipient result.
    ''' </summary>
    Private Function IsValidMail() As Boolean
        Dim bret As Boolean = True
        Try
            ' In VB, comparing a string to Nothing with = treats Nothing as an empty string, so an
            ' empty or all-space field fails here.
            If txtMailUsers.Text.Trim() = Nothing Then
                MsgBox(ChangeLanguageForText("Please specify recipients!"), MsgBoxStyle.Information, PRODUCT_NAME)
                lblSend.Enabled = True
                txtMailUser2.Focus()
                bret = False
            End If
            If Not (bret) Then
                Return False
            End If

            If (txtMail.Text.Trim().Equals("")) Then
                MsgBox(ChangeLanguageForText("Message has no content!"), MsgBoxStyle.Information, PRODUCT_NAME)
                lblSend.Enabled = True
                Return (False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return bret
    End Function
    ''' <summary>
    ''' Steps run in order: validate, lock Send, resolve recipient keys, stamp the time, collect
    ''' attachments, save the log, add the row to the sent grid, and send last.
    ''' </summary>
    Private Sub SaveReplyMail()
        Try
            If Not IsValidMail() Then Exit Sub
            TaggleEnableSendButton(False)
            ' Everyone's keys are fetched if To is "all users", or if Cc is "all users" and
            ' IsMail() is true. Otherwise only the listed users' keys are fetched.
            If (IsEqualToAllUsers(Me.txtMailUsers.Tag.ToString()) OrElse (IsMail() AndAlso IsEqualToAllUsers(Me.txtCCusers.Tag.ToString()))) Then
                Call GetAllUsersKey()
            Else
                Call GetUserkeys()
            End If
            _mldate = Now
            If lsvAttach.Items.Count > 0 Then

                _files = ""
                _afiles = ""
                For Each lstr As System.Windows.Forms.ListViewItem In lsvAttach.Items
                    ' Attachments that aren't already in the sent folder are copied there, and the
                    ' item's Tag and Name are set to the copy.
                    If IsMail() AndAlso Not lstr.Tag.ToString.Contains(MAIL_SENT_PATH) Then
                        lstr.Tag = CopyFileToSentBox(lstr.Tag)
                        lstr.Name = IO.Path.GetFileName(lstr.Tag)
                    End If

                    ' Both lists end in ";". Files a.txt and b.txt give _afiles "a.txt;b.txt;",
                    ' while _files holds their full paths in the same form.
                    _files = _files & lstr.Tag & ";"
                    _afiles = _afiles + lstr.Name + ";"

                Next
            End If
            If IsMail() Then
                Dim mtype As String = "S"
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    ' With all users addressed, the recipient column stores the literal "All
                    ' Users" rather than the typed text.
                    DBHelper.SaveMailLog(_mldate, 0, mtype, "All Users", _currentUser.Name, Me._messageId, Me.txtMail.Text, _afiles, _files, txtSubject.Text, _cgname, Me.txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0, _mpriority)
                Else
                    DBHelper.SaveMailLog(_mldate, 0, mtype, Me.txtMailUsers.Text, _currentUser.Name, _messageId, Me.txtMail.Text.Trim(), Me._afiles, _files, Me.txtSubject.Text, _cgname, Me.txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0, _mpriority)
                End If
            Else
                If IsEqualToAllUsers(txtMailUsers.Text) Then

                Else

                End If
            End If
            If _fMail IsNot Nothing Then
                _fMail.AddMailSendGrid(_messageId, _mldate.ToFullDate(), txtMailUsers.Text, txtSubject.Text, _files, _mpriority, txtMail.Text, False, True, False, True)
            End If
            SendMail()
        Catch ex As Exception
            LogData(ex)
            ' A failure is logged and its message shown in red, and Send is unlocked.
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

#End Region

#Region "Send"
    ''' <summary>
    ''' Can be raised off the UI thread. Results for other message ids are ignored, and the status
    ''' update is queued to the form's thread through BeginInvoke.
    ''' </summary>
    Private Sub OnAfterMailSent(ByVal messageID As String, ByVal errorMessage As String)
        Try
            If messageID <> _messageId Then Exit Sub

            BeginInvoke(New MethodInvoker(Sub()
                                              UpdateErrorStatus(errorMessage)
                                          End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseMe()
        Try
            ' The close flag is set before Close runs. After that, the form is disposed and the
            ' base class closes its tab.
            _isFormClose = True
            Me.Close()
            Me.Dispose(True)
            MyBase.CloseTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Public Function GetHtmlHeaderStyle() As String
        Dim ret As String
        Try
            ' The trailing "{line-height: 2pt;}" is passed as an argument because literal braces
            ' inside a format string would need escaping. If formatting throws, the method returns
            ' Nothing.
            ret = String.Format("background-color:#ffffff;margin-top: 0px; line-height: normal; white-space: normal; word-wrap: break-word;overflow: auto;color: {0};text-decoration:{1};font-style:{2};font-weight:{3};FONT-FAMILY:{4};font-size:{5}pt;p {6}", _
                                FromColor(Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE, "{line-height: 2pt;}")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function

#End Region


#Region "Custom Groups"
    ''' <summary>
    ''' Rebuilds both group menus. Each has its own Try, so a failure loading one still lets the
    ''' other load.
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        Try
            If Me.IsDisposed Then Exit Sub
            Me.mnuToGroup.DropDownItems.Clear()
            Dim grpList = UserServices.GetUserGroupsOnly()
            If grpList IsNot Nothing Then
                ' Groups are sorted by name and get an "All Users" entry after a separator, whose
                ' text and tag both come from _allUsers(1).
                Dim groupmenu As ToolStripMenuItem() = grpList.OrderBy(Function(g) g.Groupname).Select(Function(g) GetToolStripMenuItem(g)).ToArray()
                Me.mnuToGroup.DropDownItems.AddRange(groupmenu)
                Me.mnuToGroup.DropDownItems.Add(New ToolStripSeparator())
                Me.mnuToGroup.DropDownItems.Add(New ToolStripMenuItem(_allUsers(1), Nothing, AddressOf mnuAllusers_Click, _allUsers(1)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Try

            mnuChatGroups.DropDownItems.Clear()
            Dim customGroupList = DBHelper.OMDB.GetCustomGroups()
            ' A disabled "None" item stands in for an empty list. CustomGroup_click returns early
            ' when it sees that text.
            If customGroupList Is Nothing OrElse customGroupList.Count = 0 Then
                Dim objMI As New ToolStripMenuItem
                objMI.Name = "None"
                objMI.Text = "None"
                objMI.Tag = "None"
                objMI.Enabled = False
                mnuChatGroups.DropDownItems.Add(objMI)
                AddHandler objMI.Click, AddressOf CustomGroup_click
                AddHandler objMI.MouseEnter, AddressOf ContextMenu_MouseEnter
                AddHandler objMI.MouseLeave, AddressOf ContextMenu_MouseLeave
            End If
            If customGroupList IsNot Nothing Then
                Dim tmptcgu = DBHelper.OMDB.GetCustomGroupUsers()
                Dim tmptcg As List(Of CustomGroupUser)
                Dim tmptArr As New List(Of String)
                Dim tmpCount As Int16
                For Each _cg In customGroupList
                    tmptcg = tmptcgu.Where(Function(cgu) cgu.CustomGroupKey = _cg.CustomGroupKey).ToList()
                    tmptArr.Clear()
                    tmpCount = 0
                    If tmptcg IsNot Nothing Then
                        ' Each member is listed by group name when it has one, otherwise by server
                        ' user ID.
                        tmptArr = tmptcg.Select(Function(cgu) IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString()).ToList()
                        tmpCount = tmptArr.Count
                    End If
                    Dim objMI As New ToolStripMenuItem
                    objMI.Name = _cg.CustomGroupName
                    ' The caption shows the member count, so a group "Ops" with 3 members reads
                    ' "Ops (3)". The Tag joins the members with "|".
                    objMI.Text = _cg.CustomGroupName & " (" & tmpCount & ")"
                    objMI.Tag = String.Join("|", tmptArr.ToArray())
                    mnuChatGroups.DropDownItems.Add(objMI)
                    AddHandler objMI.Click, AddressOf CustomGroup_click
                    AddHandler objMI.MouseEnter, AddressOf ContextMenu_MouseEnter
                    AddHandler objMI.MouseLeave, AddressOf ContextMenu_MouseLeave
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Makes a group menu item whose caption carries the user count and whose name is the group
    ''' name. If creation fails, it returns Nothing.
    ''' </summary>
    Private Function GetToolStripMenuItem(ByVal g As GroupInfo) As ToolStripMenuItem
        Dim ret As ToolStripMenuItem = Nothing
        Try
            Dim objMI As New ToolStripMenuItem(g.Groupname & " (" & g.UsersCount & ")", Nothing, AddressOf MyMenuItems_Click, g.Groupname)
            AddHandler objMI.MouseEnter, AddressOf ContextMenu_MouseEnter
            AddHandler objMI.MouseLeave, AddressOf ContextMenu_MouseLeave
            ret = objMI
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Toggles a custom group as a recipient. If the field already holds ";caption;", the group is
    ''' removed; otherwise it is added to To or Cc, depending on _clickcc.
    ''' </summary>
    Private Sub CustomGroup_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim lstr As New System.Windows.Forms.ListViewItem
        Dim IsCCuser As Boolean = False
        Try
            Dim cmnus As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            If (cmnus.Text = "None") Then
                Exit Sub
            End If
            If txtMailUsers.Text.Contains(";" & cmnus.Text & ";") Then
                RemoveDepartment(FLPanelTo, cmnus.Text)
                Return
            ElseIf txtCCusers.Text.Contains(";" & cmnus.Text & ";") Then
                RemoveDepartment(FLPanelCC, cmnus.Text)
                Return
            Else
                If _clickcc = 0 Then
                    ' The menu caption, count included, is what gets appended: "Ops (3)" becomes
                    ' "Ops (3);".
                    txtMailUsers.Text += cmnus.Text & ";"
                    AddMailUserBox(cmnus.Text, IsCCuser)
                    txtMailUser2.Focus()
                Else
                    IsCCuser = True
                    txtCCusers.Text += cmnus.Text & ";"
                    AddMailUserBox(cmnus.Text, IsCCuser)
                    txtMailUserCC2.Focus()
                End If
                cmnus.Checked = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' The To counterpart of lblcc_MouseDown: closes a picker opened for Cc, sets _clickcc to 0 and
    ''' shows the same menu.
    ''' </summary>
    Private Sub lblTo_MouseDown(sender As Object, e As MouseEventArgs)
        Try
            lblTo.Tag = "MD"
            lblTo.Refresh()
            Try
                If _clickcc = 1 Then
                    If fSelectUsers IsNot Nothing Then
                        fSelectUsers.Close()
                        fSelectUsers = Nothing
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            _clickcc = 0
            If (IsContiainAllUsers(txtMailUsers.Text) OrElse IsContiainAllUsers(txtCCusers.Text)) Then
                Me.mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                Me.mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            If Not _host.ShowDepartments() Then
                mnuAllusers.Visible = False
                mnuToGroup.Visible = False
            End If
            Me.mnuMail.Show(lblTo, New Point(0, 30))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblTo_MouseHover(sender As Object, e As EventArgs)
        lblTo.Tag = "MH"
        lblTo.Refresh()
    End Sub
    Private Sub lblTo_MouseLeave(sender As Object, e As EventArgs)
        lblTo.Tag = "ML"
        lblTo.Refresh()
    End Sub

    Private Sub txtCCusers_GotFocus(sender As Object, e As EventArgs)
        dgvUsers.Visible = False
    End Sub

    ''' <summary>
    ''' Escape closes the form if CanCloseMe allows it. Enter is suppressed so it adds nothing to
    ''' the field. Down moves into the suggestion grid.
    ''' </summary>
    Private Sub txtCCusers_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                If Not CanCloseMe(True) Then Exit Sub
                Me.Close()
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
            End If
            If e.KeyCode = Keys.Down Then

                If Not dgvUsers.Visible Then Exit Sub
                ' The grid needs at least two rows to move down. With no current cell, the first
                ' row is selected; past the last row, nothing happens.
                If dgvUsers.Rows.Count < 2 Then Exit Sub
                Dim nextRow As Integer = If(dgvUsers.CurrentCell Is Nothing, 0, dgvUsers.CurrentCell.RowIndex + 1)
                If nextRow >= dgvUsers.Rows.Count Then Exit Sub
                DirectCast(dgvUsers(0, nextRow), PlainTextAndImageCell).Selected = True
                dgvUsers.Focus()
                e.SuppressKeyPress = True
                Exit Sub
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtCCusers_LostFocus(sender As Object, e As EventArgs)
        ' Cc keys are resolved only when the suggestion grid is hidden and the Cc field has text.
        If Not dgvUsers.Visible AndAlso Not txtCCusers.Text.Equals("") Then
            GetCCuserskey()
        End If
    End Sub

    Private Sub txtCCusers_TextChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Hides the user suggestion grid when the To field gets focus.
    ''' </summary>
    Private Sub txtMailUsers_GotFocus(sender As Object, e As EventArgs)
        If dgvUsers.Visible Then
            dgvUsers.Visible = False
        End If
    End Sub

End Class
