' Drives the mail compose form: attaching files, picking To and CC recipients from group menus,
' sending or replying, and deleting the open mail. Attachments live in lsvAttach, with the full
' path in each item's Tag and the icon at the same index in imlfiles, so drawing and sending both
' rely on that pairing. The _clickcc field records whether the To label (0) or the CC label (1)
' was clicked last, and the group menu handlers read it to pick the target field. Sending sets a
' fresh _messageId before saving, and OnAfterMailSent only reacts to results for that id.
Imports System.IO
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Lets the user pick one or more files and adds each file not already listed, then shows the
    ''' attachment panel and resizes the layout.
    ''' </summary>
    Private Sub AttachFile()
        Try
            Dim ofdChooseFile As OpenFileDialog = Me.ofdMail
            ofdChooseFile.Title = ChangeLanguageForText("Select file to send")
            ofdChooseFile.RestoreDirectory = True
            ofdChooseFile.Multiselect = True
            ofdChooseFile.FileName = ""
            Dim result As DialogResult = ofdChooseFile.ShowDialog()
            lsvAttach.Scrollable = True
            If result = System.Windows.Forms.DialogResult.OK Then
                For Each fil As String In ofdChooseFile.FileNames
                    EditMail = True
                    ' Duplicates are checked against the item Name, which holds the untrimmed file
                    ' name, so a file whose shown text was shortened by TrimFile is still found.
                    If lsvAttach.Items.Find(Path.GetFileName(fil), False).Count = 0 Then
                        Dim ico As Icon = Icon.ExtractAssociatedIcon(fil)
                        ' The image key uses the item count before the new item is added, so it
                        ' matches the new item's index (with two items listed, key "icn2" goes
                        ' with item 2). The draw handler depends on this by indexing imlfiles with
                        ' the item index.
                        imlfiles.Images.Add("icn" & lsvAttach.Items.Count, ico)
                        Dim fileName = TrimFile(System.IO.Path.GetFileName(fil))
                        Dim lvw As ListViewItem = lsvAttach.Items.Add(fileName, fileName, "icn" & lsvAttach.Items.Count)
                        ' The Tag keeps the full path; the sending code later copies or records
                        ' the file from here.
                        lvw.Tag = Path.GetDirectoryName(fil) & "\" & Path.GetFileName(fil)
                        lvw.Name = Path.GetFileName(fil)
                    End If
                Next
                pnlAttach.Visible = True
                Adjustfilespace()
                pnlCompose.Height = pnlTop.Height
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

#Region "Scroll bar Alingment"

    ''' <summary>
    ''' Reads the window style bits of the handle and reports whether the vertical scroll bar style
    ''' is set; the horizontal check below does the same with WS_HSCROLL.
    ''' </summary>
    Function IsVScrollVisible(ByVal Hwnd As Long) As Boolean
        If (GetWindowLong(CInt(Hwnd), GWL_STYLE) And WS_VSCROLL) = WS_VSCROLL Then
            Return True
        Else
            Return False
        End If
    End Function

    Function IsHScrollVisible(ByVal Hwnd As Long) As Boolean
        IsHScrollVisible = ((GetWindowLong(CInt(Hwnd), GWL_STYLE) And WS_HSCROLL) <> 0)
    End Function
#End Region


    ''' <summary>
    ''' Deletes from whichever list is on screen, passing the storage folder that belongs to that
    ''' list.
    ''' </summary>
    Private Sub tbrDelete_Click(sender As Object, e As EventArgs)
        If _fMail.dgvMailSent.Visible Then
            _fMail.DeleteMail(_fMail.dgvMailSent, _mailSentPath)
        Else
            _fMail.DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
        End If
    End Sub

    ''' <summary>
    ''' Builds an RTF text of the announcement: a bold product header, then the received date and
    ''' sender, then the attached file list when _files is not empty, then the message body.
    ''' </summary>
    Private Sub tbrSave_Click(sender As Object, e As EventArgs)
        Dim rFileContents As New System.Text.StringBuilder
        rFileContents.AppendLine(("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME.ToUpper & " ANNOUNCEMENT \b0 \line"))
        rFileContents.AppendLine("-----------------------------------------------------\line")
        rFileContents.AppendLine("\b Date: \b0")
        rFileContents.AppendLine(_receiveddate & "\line")
        rFileContents.AppendLine("\b Announcement From: \b0")
        If _files <> "" Then
            rFileContents.AppendLine(_from & "\line")
            rFileContents.Append("\b Files Attached:  \b0}")
            rFileContents.Append(_files & "\par")
        Else
            rFileContents.AppendLine(_from & "\par")
        End If
        rFileContents.AppendLine(_rmsg)
    End Sub


    ''' <summary>
    ''' After a Yes confirmation, removes the mail from the log table first. It then finds its grid
    ''' row, deletes any local attachment files for received mail, closes the form and closes the
    ''' matching tab.
    ''' </summary>
    Private Sub DeleteMail(ByVal dgv As DataGridView, ByVal mpath As String)
        Try
            If System.Windows.Forms.MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                DBHelper.OMLOGDB.DeleteMail(_tablename, _msgid)
                Dim row As Integer = dgv.Rows.Count - 1
                ' Walks the rows from the bottom up and stops at the first row whose first cell
                ' Tag equals _msgid, so removing that row cannot shift the rows still to be
                ' checked.
                While row >= 0
                    If _msgid.Equals(dgv.Item(0, row).Tag) Then
                        If Not DirectCast(dgv.Item(0, row), BELREDOR.Common.MailTextAndImageCell).file.Trim.Equals("") AndAlso (Not _mailsent) Then
                            Dim files() As String = DirectCast(dgv.Item(0, row), BELREDOR.Common.MailTextAndImageCell).file.Split(";"c)
                            ' The loop stops before the last element. For a list ending in ";",
                            ' that element is the empty piece after the final separator.
                            For i As Integer = 0 To UBound(files) - 1
                                If Not files(i).Trim.Equals("") Then
                                    Func.DeleteFile(mpath & "\" & files(i))
                                End If
                            Next
                        End If
                        dgv.Rows.RemoveAt(row)
                        Exit While
                    End If
                    row = (row - 1)
                End While
                Me.Close()

                '========close tab
                _host.CloseTab(String.Format("M_{0}", _msgid), False)

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Owner-draws each attachment with its icon from imlfiles at the same index, then the text to
    ''' the right of the icon.
    ''' </summary>
    Private Sub lsvattach_DrawItem(sender As Object, e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lsvAttach.DrawItem
        Try
            If e.ItemIndex >= 0 Then
                ' On Windows XP, a truncated caption ("...") is drawn further right, with the icon
                ' at +30 and the text at +45 instead of +0 and +20.
                If IsWindowsXPos AndAlso e.Item.Text.Contains("...") Then
                    'issue in windowsXP title , text overlapping 
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left + 30, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvAttach.Font, New Point(e.Bounds.Left + 45, e.Bounds.Top), lsvAttach.ForeColor, lsvAttach.BackColor, TextFormatFlags.Default)
                Else
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvAttach.Font, New Point(e.Bounds.Left + 20, e.Bounds.Top), lsvAttach.ForeColor, lsvAttach.BackColor, TextFormatFlags.Default)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the CC label as pressed, makes CC the target (_clickcc = 1) and opens the recipient
    ''' menu under the label. An open user picker is closed only when the target switches from To to
    ''' CC.
    ''' </summary>
    Private Sub lblcc_MouseDown(sender As Object, e As MouseEventArgs) Handles lblCc.MouseDown
        Try
            lblCc.Tag = "MD"
            lblCc.Refresh()
            Try
                If _clickcc = 0 Then
                    If fSelectUsers IsNot Nothing Then
                        fSelectUsers.Close()
                        fSelectUsers = Nothing
                    End If
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            _clickcc = 1
            ' Group menus are disabled while either field already holds all users, since adding a
            ' group on top of all users adds nothing.
            If IsContiainAllUsers(txtCCusers.Text) OrElse IsContiainAllUsers(txtMailUsers.Text) Then
                mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True

            End If
            If _host.ShowDepartments = False Then
                Me.mnuAllusers.Visible = False
                Me.mnuToGroup.Visible = False
            End If
            ' The menu opens 30 pixels below the label's top-left corner.
            mnuMail.Show(Me.lblCc, New System.Drawing.Point(0, 30))

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hover and leave only change the label's Tag marker and repaint, the same way MouseDown does.
    ''' </summary>
    Private Sub lblCc_MouseHover(sender As Object, e As EventArgs) Handles lblCc.MouseHover
        lblCc.Tag = "MH"
        lblCc.Refresh()

    End Sub
    Private Sub lblCc_MouseLeave(sender As Object, e As EventArgs) Handles lblCc.MouseLeave
        lblCc.Tag = ""
        lblCc.Refresh()
    End Sub

    ''' <summary>
    ''' Each send gets a new message id first, so the result callback can match this send; replies
    ''' take a separate save path.
    ''' </summary>
    Private Sub lblSend_Click(sender As Object, e As EventArgs) Handles lblSend.Click
        Try
            SetNewMessageID()
            If _replymail Then
                SaveReplyMail()
                Exit Sub
            End If
            SaveMail()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' False locks the send label and shows the "Sending..." status; True only re-enables the
    ''' label. DoEvents lets the status repaint before the caller goes on with its work.
    ''' </summary>
    Private Sub TaggleEnableSendButton(val As Boolean)
        Try
            If val = False Then
                lblSend.Cursor = Cursors.No
                lblSend.Enabled = False
                tlpStatus.Visible = True
                lblStatus.ForeColor = Color.Black
                lblStatus.Text = ChangeLanguageForText("Sending...")
            Else
                lblSend.Enabled = True
                lblSend.Cursor = Cursors.Hand
            End If
            Application.DoEvents()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An empty error is ignored. Otherwise the error is shown in red and send is re-enabled so the
    ''' user can retry.
    ''' </summary>
    Private Sub UpdateErrorStatus(err As String)
        Try
            If (Not String.IsNullOrEmpty(err)) Then
                lblStatus.Text = err
                lblStatus.ForeColor = Color.Red
                TaggleEnableSendButton(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub SetNewMessageID()
        Try
            ' The id is the form Tag followed by the first group of a new GUID, which is eight hex
            ' digits.
            _messageId = Me.Tag & Guid.NewGuid().ToString().Split("-"c)(0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Checks that there is at least one recipient and some body text. On failure it shows a
    ''' message, re-enables send and returns False.
    ''' </summary>
    Private Function IsValidMail() As Boolean
        Dim ret As Boolean = True
        Try
            ' In Visual Basic, comparing a string to Nothing with = treats Nothing as the empty
            ' string, so this catches a blank or whitespace-only field.
            If txtMailUsers.Text.Trim = Nothing Then
                MsgBox(ChangeLanguageForText("Please specify recipients!"), MsgBoxStyle.Information, PRODUCT_NAME)
                Me.lblSend.Enabled = True
                txtMailUser2.Focus()
                Return False
            End If
            If ret Then
                If txtMail.Text.Trim.Equals("") Then
                    MsgBox(ChangeLanguageForText("Message has no content!"), MsgBoxStyle.Information, PRODUCT_NAME)
                    Me.lblSend.Enabled = True
                    Return False
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Sends a reply. It validates, locks send and resolves recipient keys. It then rebuilds the
    ''' attachment lists, writes the mail log, adds the row to the sent grid and calls SendMail.
    ''' </summary>
    Private Sub SaveReplyMail()
        Try
            If Not IsValidMail() Then Exit Sub
            TaggleEnableSendButton(False)
            ' When To, or CC in mail mode, equals all users, every user key is loaded; otherwise
            ' only the chosen recipients' keys.
            If IsEqualToAllUsers(txtMailUsers.Tag.ToString()) OrElse (IsMail() AndAlso IsEqualToAllUsers(txtCCusers.Tag.ToString())) Then
                GetAllUsersKey()
            Else
                GetUserkeys()
            End If
            _mldate = Now
            ' _files collects full paths and _afiles collects file names, each ending in ";". For
            ' example, a.txt and b.pdf give _afiles "a.txt;b.pdf;".
            If lsvAttach.Items.Count > 0 Then
                _files = ""
                _afiles = ""
                For Each lvi As ListViewItem In lsvAttach.Items
                    ' In mail mode, an attachment not yet under the sent folder is copied there
                    ' first, and its Tag and Name are switched to the copy.
                    If IsMail() AndAlso Not lvi.Tag.ToString().Contains(MAIL_SENT_PATH) Then
                        lvi.Tag = CopyFileToSentBox(lvi.Tag)
                        lvi.Name = System.IO.Path.GetFileName(lvi.Tag)
                    End If
                    _files &= lvi.Tag & ";"
                    _afiles &= lvi.Name & ";"
                Next
            End If
            If IsMail() Then
                Dim status As String = "S"
                ' A send to all users is logged with "All Users" as the recipient; other sends log
                ' the To text and a trimmed body.
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    DBHelper.SaveMailLog(_mldate, 0, status, "All Users", _currentUser.Name, _messageId, txtMail.Text, _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0)
                Else
                    DBHelper.SaveMailLog(_mldate, 0, status, txtMailUsers.Text, _currentUser.Name, _messageId, txtMail.Text.Trim, _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0)
                End If
            Else
                Dim IsAllUser As Boolean = IsEqualToAllUsers(txtMailUsers.Text)
            End If
            If _fMail IsNot Nothing Then
                _fMail.AddMailSendGrid(_messageId, ToFullDate(_mldate), txtMailUsers.Text, Me.txtSubject.Text, _files, _mpriority, txtMail.Text, False, True, False, True)
            End If
            SendMail()
        Catch ex As Exception
            Func.LogData(ex)
            ' Showing the exception text also re-enables send through UpdateErrorStatus.
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Ignores results for any id other than the current _messageId, so an older send cannot close
    ''' or mark this form.
    ''' </summary>
    Private Sub OnAfterMailSent(messageID As String, errorMessage As String)
        Try
            If messageID <> _messageId Then Return
            ' Posts the outcome to the form's UI thread. An error is shown in the status bar;
            ' success closes the form.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 If Not String.IsNullOrEmpty(errorMessage) Then
                                                     UpdateErrorStatus(errorMessage)
                                                 Else
                                                     CloseMe()
                                                 End If
                                             End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets _isFormClose before Close so the flag is already true while the form closes, then
    ''' disposes the form and closes its host tab.
    ''' </summary>
    Private Sub CloseMe()
        Try
            _isFormClose = True
            Me.Close()
            Dispose(True)
            MyBase.CloseTab()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Function GetHtmlHeaderStyle() As String Implements Plugin.IMailForm.GetHtmlHeaderStyle
        Try
            ' Builds an inline CSS style from the template text color and the chat font settings.
            ' The paragraph rule is passed in as argument {6} so its braces need no escaping in
            ' the format string.
            Return String.Format("background-color:#ffffff;margin-top: 0px; line-height: normal; white-space: normal; word-wrap: break-word;overflow: auto;color: {0};text-decoration:{1};font-style:{2};font-weight:{3};FONT-FAMILY:{4};font-size:{5}pt;p {6}", FromColor(Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE, "{line-height: 2pt;}")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


#Region "Add Custom Groups"
    ''' <summary>
    ''' Rebuilds both recipient submenus. mnuToGroup gets the user groups sorted by name, a
    ''' separator and an all-users entry. mnuChatGroups gets the custom groups with member counts.
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        If (Me.IsDisposed) Then Exit Sub
        Try
            mnuToGroup.DropDownItems.Clear()
            Dim grps As List(Of User.GroupInfo) = User.UserServices.GetUserGroupsOnly()

            If grps IsNot Nothing Then

                Dim items = (From g In grps Order By g.Groupname Select GetToolStripMenuItem(g)).ToArray()
                mnuToGroup.DropDownItems.AddRange(items)
                mnuToGroup.DropDownItems.Add(New ToolStripSeparator)
                ' The all-users entry uses _allUsers(1) as both its text and its name and shares
                ' the all-users click handler.
                mnuToGroup.DropDownItems.Add(New ToolStripMenuItem(_allUsers(1), Nothing, AddressOf mnuAllusers_Click, _allUsers(1)))

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Dim usercount As Short

        Dim groups As List(Of CustomGroup)
        Dim cglist As List(Of CustomGroupUser)
        Dim grpUserList As List(Of String)
        Try
            mnuChatGroups.DropDownItems.Clear()
            groups = DBHelper.OMDB.GetCustomGroups
            ' With no custom groups, one disabled "None" item keeps the submenu from being empty;
            ' the click handler also ignores it by its text.
            If groups Is Nothing OrElse groups.Count = 0 Then
                Dim mnu As New ToolStripMenuItem
                mnu.Name = "None"
                mnu.Text = "None"
                mnu.Tag = "None"
                mnu.Enabled = False
                mnuChatGroups.DropDownItems.Add(mnu)
                AddHandler mnu.Click, AddressOf CustomGroup_click
                AddHandler mnu.MouseEnter, AddressOf ContextMenu_MouseEnter
                AddHandler mnu.MouseLeave, AddressOf ContextMenu_MouseLeave
            End If

            If groups IsNot Nothing Then
                Dim DBCustomGroupUsers As List(Of CustomGroupUser) = DBHelper.OMDB.GetCustomGroupUsers
                grpUserList = New List(Of String)
                For Each cg As CustomGroup In groups
                    cglist = (From g In DBCustomGroupUsers Where g.CustomGroupID = cg.CustomGroupID).ToList
                    grpUserList.Clear()
                    usercount = 0
                    If cglist IsNot Nothing Then
                        ' A member is shown by its group name when it has one, otherwise by its
                        ' server user id.
                        grpUserList = (From cgu In cglist Select grpUser = IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString()).ToList()
                        usercount = CShort(grpUserList.Count)
                    End If
                    Dim mnu As New ToolStripMenuItem
                    mnu.Name = cg.CustomGroupName
                    ' For example, a group "Team" with three members shows as "Team (3)" and gets
                    ' the Tag "a|b|c" with members joined by "|".
                    mnu.Text = cg.CustomGroupName & " (" & usercount & ")"
                    mnu.Tag = String.Join("|", grpUserList.ToArray())
                    mnuChatGroups.DropDownItems.Add(mnu)
                    AddHandler mnu.Click, AddressOf CustomGroup_click
                    AddHandler mnu.MouseEnter, AddressOf ContextMenu_MouseEnter
                    AddHandler mnu.MouseLeave, AddressOf ContextMenu_MouseLeave
                Next

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Makes a menu item labelled with the group name and its user count, using the group name as
    ''' the item name, and wires the shared click and hover handlers.
    ''' </summary>
    Private Function GetToolStripMenuItem(g As User.GroupInfo) As ToolStripMenuItem
        Try
            Dim tsi As New ToolStripMenuItem(g.Groupname & " (" & g.UsersCount & ")", Nothing, AddressOf MyMenuItems_Click, g.Groupname)
            AddHandler tsi.MouseEnter, AddressOf ContextMenu_MouseEnter
            AddHandler tsi.MouseLeave, AddressOf ContextMenu_MouseLeave
            Return tsi
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Toggles a custom group as a recipient. If it is already in To or CC, it is removed from that
    ''' panel. Otherwise it is added to the field _clickcc selects, and the item is checked.
    ''' </summary>
    Private Sub CustomGroup_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim lvw As New ListViewItem
        Dim iscc As Boolean = False
        Try
            Dim tstrip As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            If tstrip.Text = "None" Then
                Exit Sub
            End If
            ' The match needs a ";" on both sides of the name inside the field text.
            If txtMailUsers.Text.Contains(";" & tstrip.Text & ";") Then
                RemoveDepartment(Me.FLPanelTo, tstrip.Text)
            ElseIf txtCCusers.Text.Contains(";" & tstrip.Text & ";") Then
                RemoveDepartment(Me.FLPanelCC, tstrip.Text)
            Else
                If _clickcc = 0 Then
                    ' The appended text is the menu caption, count suffix included, followed by
                    ' ";", for example "Team (3);".
                    txtMailUsers.Text = txtMailUsers.Text & tstrip.Text & ";"
                    AddMailUserBox(tstrip.Text, iscc)
                    Me.txtMailUser2.Focus()
                Else
                    iscc = True
                    txtCCusers.Text = txtCCusers.Text & tstrip.Text & ";"
                    AddMailUserBox(tstrip.Text, iscc)
                    Me.txtMailUserCC2.Focus()
                End If
                tstrip.Checked = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Works like the CC label handler but makes To the target (_clickcc = 0), closing an open user
    ''' picker only when the target switches from CC to To.
    ''' </summary>
    Private Sub lblTo_MouseDown(sender As Object, e As MouseEventArgs) Handles lblTo.MouseDown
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
                Func.LogData(ex)
            End Try
            _clickcc = 0
            If IsContiainAllUsers(txtMailUsers.Text) OrElse IsContiainAllUsers(txtCCusers.Text) Then
                mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            If _host.ShowDepartments = False Then
                Me.mnuAllusers.Visible = False
                Me.mnuToGroup.Visible = False
            End If
            mnuMail.Show(Me.lblTo, New System.Drawing.Point(0, 30))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblTo_MouseHover(sender As Object, e As EventArgs) Handles lblTo.MouseHover
        lblTo.Tag = "MH"
        lblTo.Refresh()
    End Sub

    Private Sub lblTo_MouseLeave(sender As Object, e As EventArgs) Handles lblTo.MouseLeave
        lblTo.Tag = "ML"
        lblTo.Refresh()
    End Sub

    ''' <summary>
    ''' Hides the user suggestion grid whenever a recipient field gains focus.
    ''' </summary>
    Private Sub txtCCusers_GotFocus(sender As Object, e As EventArgs) Handles txtCCusers.GotFocus
        dgvUsers.Visible = False
    End Sub

#Region "txtUserBased On focus and LostFocus"

#Region "txtCCusers"

#Region "txtCCusers_KeyDown"
    ''' <summary>
    ''' Escape closes the form after CanCloseMe allows it. Enter is suppressed so the field gets no
    ''' line break. Down moves into the suggestion grid.
    ''' </summary>
    Private Sub txtCCusers_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCCusers.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                If Not CanCloseMe(True) Then
                    Exit Sub
                End If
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
                If dgvUsers.Visible = True Then
                    ' With fewer than two suggestions there is no next row to move to, so the key
                    ' is left alone.
                    If dgvUsers.Rows.Count < 2 Then
                        Exit Sub
                    End If
                    ' Selects the cell in the row below the current one if there is such a row,
                    ' then moves focus into the grid.
                    If dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount Then
                        CType(Me.dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                    End If
                    dgvUsers.Focus()
                    e.SuppressKeyPress = True
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "txtCCusers_LostFocus"
    ''' <summary>
    ''' Resolves CC user keys when focus leaves the field with text in it, but not while the
    ''' suggestion grid is open.
    ''' </summary>
    Private Sub txtCCusers_LostFocus(sender As Object, e As EventArgs) Handles txtCCusers.LostFocus
        If dgvUsers.Visible = False Then
            If Not txtCCusers.Text.Equals("") Then
                GetCCuserskey()
            End If
        End If
    End Sub
#End Region

    Private Sub txtCCusers_TextChanged(sender As Object, e As EventArgs) Handles txtCCusers.TextChanged
    End Sub
#End Region

#End Region

    Private Sub txtMailUsers_GotFocus(sender As Object, e As EventArgs) Handles txtMailUsers.GotFocus
        If dgvUsers.Visible = True Then dgvUsers.Visible = False
    End Sub

End Class
