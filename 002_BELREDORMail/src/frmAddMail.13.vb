' Runs the compose form for mails and announcements: it draws and opens attachments, drives the
' To/Cc recipient menus, validates and logs the outgoing message, then sends it. `_clickcc` is
' shared state that decides which list a menu pick goes into: 0 sends it to To and 1 sends it to
' Cc. Sending follows a fixed order. `lblSend_Click` makes a new `_messageId`. `SaveReplyMail`
' then validates, disables the button, loads user keys, copies attachments and writes the local
' log. After that it updates the host grid and calls `SendMail`. Any exception during sending goes
' through `UpdateErrorStatus`, which shows the message and re-enables Send.
Imports System.IO
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common.Language
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.User.UserServices

Partial Public Class frmAddMail
    Inherits Details

    ''' <summary>
    ''' Owner-draws each attachment row as an icon followed by its text. Icons are looked up by the
    ''' item's own index, so `imlfiles` is expected to hold one image per item in the same order.
    ''' When `IsWindowsXPos` is set and the text contains "...", the icon moves to +30 px and the
    ''' text to +45 px. Otherwise the icon sits at +0 px and the text at +20 px.
    ''' </summary>
    Private Sub lsvattach_DrawItem(sender As Object, e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lsvAttach.DrawItem
        Try
            If e.ItemIndex >= 0 Then
                If IsWindowsXPos AndAlso e.Item.Text.Contains("...") Then
                    ' This only checks that the image list is not empty, not that it has an image
                    ' for this particular index.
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
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A left click opens the selected file with its default shell application if the path stored
    ''' in Tag exists locally. Otherwise it passes only the bare file name, without the folder, to
    ''' `DownloadFile`. If nothing is selected, `SelectedItems(0)` throws and the exception is only
    ''' logged.
    ''' </summary>
    Private Sub lsvFiles_MouseClick(sender As Object, e As MouseEventArgs) Handles lsvFiles.MouseClick
        Try
            If (e.Button = MouseButtons.Left) Then
                Dim lFilePath As String = CStr(lsvFiles.SelectedItems(0).Tag)
                Dim lfilename As String = Path.GetFileName(lFilePath)
                If (IO.File.Exists(lFilePath)) Then
                    Process.Start(lFilePath)
                Else
                    DownloadFile(lfilename)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblcc_MouseDown(sender As Object, e As MouseEventArgs) Handles lblCc.MouseDown
        Try
            ' Tag holds a mouse-state marker ("MD", "MH" or ""), and `Refresh` forces the label to
            ' repaint with it.
            lblCc.Tag = "MD"
            lblCc.Refresh()
            Try
                ' If the user-picker window is still open for the To list, it is closed before
                ' switching to Cc, so one picker never serves both lists.
                If _clickcc = 0 AndAlso fSelectUsers IsNot Nothing Then
                    fSelectUsers.Close()
                    fSelectUsers = Nothing
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            ' From here on, menu picks in `CustomGroup_click` are appended to the Cc list instead
            ' of To.
            _clickcc = 1
            ' Group menus are disabled while either list already contains all users, since adding
            ' a group would add nothing.
            If IsContiainAllUsers(txtCCusers.Text) OrElse IsContiainAllUsers(txtMailUsers.Text) Then
                mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            ' This only ever hides these items; nothing in this handler makes them visible again.
            If Not _host.ShowDepartments Then
                mnuAllusers.Visible = False
                mnuToGroup.Visible = False
            End If
            ' The menu is shown 30 px below the label's top-left corner.
            mnuMail.Show(lblCc, New Point(0, 30))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblCc_MouseHover(sender As Object, e As EventArgs) Handles lblCc.MouseHover
        lblCc.Tag = "MH"
        lblCc.Refresh()
    End Sub
    Private Sub lblCc_MouseLeave(sender As Object, e As EventArgs) Handles lblCc.MouseLeave
        lblCc.Tag = ""
        lblCc.Refresh()
    End Sub

    Private Sub lblSend_Click(sender As Object, e As EventArgs) Handles lblSend.Click
        Try
            ' A fresh id is generated on every click, before saving, so each send attempt is
            ' logged and matched under its own id.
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
    ''' With False, Send is disabled and "Sending..." is shown in black. With True, Send is
    ''' re-enabled but the status text is left as it is. `DoEvents` lets the change paint before the
    ''' synchronous save and send work that follows.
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
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A null or empty message is ignored. Any other message is shown in red and re-enables Send so
    ''' the user can retry.
    ''' </summary>
    Private Sub UpdateErrorStatus(ByVal err As String)
        Try
            If Not String.IsNullOrEmpty(err) Then
                lblStatus.Text = err
                lblStatus.ForeColor = System.Drawing.Color.Red
                TaggleEnableSendButton(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetNewMessageID()
        Try
            ' The id is the form's Tag text plus the first block of a new GUID, which is 8 hex
            ' characters. For example, Tag "M12" with GUID "3f2a9c1b-…" gives "M123f2a9c1b". A
            ' Nothing Tag counts as empty in `Concat`.
            _messageId = String.Concat(Me.Tag, System.Guid.NewGuid().ToString.Split("-"c)(0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recipients are checked before the body, so only the first failure is reported. After a
    ''' failure, Send is re-enabled and focus moves to the matching input. If an exception occurs,
    ''' the value reached so far is returned.
    ''' </summary>
    Private Function IsValidMail() As Boolean
        Dim ret As Boolean = True
        Try
            ' In VB, comparing a String with Nothing treats Nothing as "", so this is an
            ' empty-after-trim test.
            If (txtMailUsers.Text.Trim() = Nothing) Then
                MsgBox(ChangeLanguageForText("Please specify recipients!"), MsgBoxStyle.Information, BELREDOR.Common.Modcommon.PRODUCT_NAME)
                lblSend.Enabled = True
                txtMailUser2.Focus()
                ret = False
            End If
            If ret AndAlso txtMail.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Message has no content!"), MsgBoxStyle.Information, BELREDOR.Common.Modcommon.PRODUCT_NAME)
                lblSend.Enabled = True
                webrMail.Focus()
                ret = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function
    Private Sub SaveReplyMail()
        Try
            If Not IsValidMail() Then Return
            TaggleEnableSendButton(False)
            ' The all-users key set is used when the To tag names all users. For mails only, the
            ' Cc tag can trigger it too, because announcements ignore Cc here.
            If (IsEqualToAllUsers(txtMailUsers.Tag.ToString) OrElse (IsMail() AndAlso IsEqualToAllUsers(txtCCusers.Tag.ToString))) Then
                GetAllUsersKey()
            Else
                GetUserkeys()
            End If
            ' The date is captured once so the log entry and the grid row show the same time.
            _mldate = Now
            ' Both lists are rebuilt from scratch and each entry ends with ";". For example, two
            ' files give "a.txt;b.pdf;". When there are no attachments, `_files` and `_afiles`
            ' keep whatever values they already had.
            If lsvAttach.Items.Count > 0 Then
                _files = ""
                _afiles = ""
                For Each item As ListViewItem In lsvAttach.Items
                    ' For mails, any file not already under `MAIL_SENT_PATH` is copied to the sent
                    ' box. The item's Tag and Name are then repointed at the copy, so the stored
                    ' paths refer to the sent-box files.
                    If IsMail() AndAlso Not (item.Tag.ToString.Contains(MAIL_SENT_PATH)) Then
                        item.Tag = CopyFileToSentBox(item.Tag)
                        item.Name = Path.GetFileName(item.Tag)
                    End If
                    _files = _files & item.Tag & ";"
                    _afiles = _afiles & item.Name & ";"
                Next
            End If
            If IsMail() Then
                Dim openStatus = "S"
                ' Both branches log with open status "S". The all-users branch records "All Users"
                ' as the recipient and the untrimmed body. The other branch records the raw To
                ' text and the trimmed body.
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    DBHelper.SaveMailLog(_mldate, 0, openStatus, "All Users", _currentUser.Name, _messageId, txtMail.Text,
                    _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0)

                Else

                    DBHelper.SaveMailLog(_mldate, 0, openStatus, txtMailUsers.Text, _currentUser.Name, _messageId, txtMail.Text.Trim,
                    _afiles, _files, txtSubject.Text, _cgname, txtMailUsers.Text, GetTextFormat(), _mailreadusers, False, 0)
                End If


            Else
                ' Announcements log the HTML body from the browser control rather than the plain
                ' text box.
                If IsEqualToAllUsers(txtMailUsers.Text) Then
                    DBHelper.SaveAnnouncementLog(Now, 0, "S", "All Users", _currentUser.Name, _messageId, webrMail.Document.Body.InnerHtml,
                                                         _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat(), 0, False)
                Else
                    ' The recipient is the part of the To tag before the first "<<", minus its
                    ' last character. For example, "Sales;<<…" gives "Sales".
                    DBHelper.SaveAnnouncementLog(Now, 0, "S", Mid(Split(txtMailUsers.Tag, "<<")(0), 1, Len(Split(txtMailUsers.Tag, "<<")(0)) - 1), _currentUser.Name, _messageId, webrMail.Document.Body.InnerHtml,
                                                        _afiles, _files, txtMailUsers.Text, False, "", "", GetTextFormat(), 0, False)
                End If
            End If
            ' The sent grid is updated only when a main mail form is attached.
            If _fMail IsNot Nothing Then
                Me._fMail.AddMailSendGrid(_messageId, ToFullDate(_mldate), txtMailUsers.Text, txtSubject.Text, _files, _mpriority, _
                                     txtMail.Text, False, True, False, True)
            End If
            ' Sending happens only after the local log and the grid are updated.
            SendMail()
        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only a callback whose id matches this form's current `_messageId` gets through.
    ''' `BeginInvoke` queues the delegate onto the UI thread.
    ''' </summary>
    Private Sub OnAfterMailSent(ByVal messageID As String, ByVal errorMessage As String)
        Try

            If messageID <> Me._messageId Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub CloseMe()
        Try
            ' The flag is set before `Close`, so it is already true while the closing handlers
            ' run. The form is then disposed and its tab closed.
            _isFormClose = True
            Me.Close()
            Me.Dispose(True)

            CloseTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Function GetHtmlHeaderStyle() As String
        Try
            ' Builds an inline CSS string from the template's fore color and the chat font
            ' settings. The literal "{line-height: 2pt;}" is passed as an argument rather than
            ' written into the format string, because `String.Format` would try to parse its
            ' braces. If an exception occurs, the function returns Nothing.
            Return String.Format("background-color:#ffffff;margin-top: 0px; line-height: normal; white-space: normal; word-wrap: break-word;overflow: auto;color: {0};" & _
                             "text-decoration:{1};font-style:{2};" & _
                             "font-weight:{3};FONT-FAMILY:{4};font-size:{5}pt;p {6}", _
                                             FromColor(Common.Template.FORE_COLOR), _
                                             ModCommon.CHAT_FONT_UNDERLINE, _
                                             ModCommon.CHAT_FONT_ITALIC, _
                                             ModCommon.CHAT_FONT_BOLD, _
                                             ModCommon.CHAT_FONT_NAME, _
                                             ModCommon.CHAT_FONT_SIZE, _
                                             "{line-height: 2pt;}")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Sub LoadCustomGroupsMenu()
        Try
            If Me.IsDisposed Then Return
            ' The department submenu is rebuilt on every call. It lists groups sorted by name,
            ' then a separator and an all-users entry whose text and name are both `_allUsers(1)`.
            ' If the group list is Nothing, the submenu stays empty.
            mnuToGroup.DropDownItems.Clear()
            Dim groups = UserServices.GetUserGroupsOnly
            If groups IsNot Nothing Then
                Dim newList As ToolStripMenuItem()
                newList = (From g As GroupInfo In groups Order By g.Groupname Select GetToolStripMenuItem(g)).ToArray
                mnuToGroup.DropDownItems.AddRange(newList)
                mnuToGroup.DropDownItems.Add(New ToolStripSeparator)
                mnuToGroup.DropDownItems.Add(New ToolStripMenuItem(_allUsers(1), Nothing, AddressOf mnuAllusers_Click, _allUsers(1)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Try
            mnuChatGroups.DropDownItems.Clear()
            Dim groups = DBHelper.OMDB.GetCustomGroups
            ' With no custom groups, a disabled "None" placeholder is added so the submenu is
            ' never blank.
            If groups Is Nothing OrElse groups.Count = 0 Then
                Dim tsi As New ToolStripMenuItem
                tsi.Name = "None"
                tsi.Text = "None"
                tsi.Tag = "None"
                tsi.Enabled = False
                mnuChatGroups.DropDownItems.Add(tsi)
                AddHandler tsi.Click, AddressOf CustomGroup_click
                AddHandler tsi.MouseEnter, AddressOf ContextMenu_MouseEnter
                AddHandler tsi.MouseLeave, AddressOf ContextMenu_MouseLeave
            End If
            If groups IsNot Nothing Then
                Dim customgroup2 = DBHelper.OMDB.GetCustomGroupUsers
                Dim userlist As List(Of String) = New List(Of String)
                For Each g In groups
                    ' Each custom group's member list is filtered out of one shared fetch of all
                    ' group members instead of querying per group.
                    Dim cgl As List(Of CustomGroupUser) = customgroup2.Where(Function(cgu As CustomGroupUser) cgu.CustomGroupID = g.CustomGroupID).ToList()
                    userlist.Clear()
                    Dim l As Int16 = 0
                    If cgl IsNot Nothing Then
                        ' Each member is listed by GroupName when that is set, otherwise by
                        ' ServerUserID. For example, members ("", "u7") and ("Sales", …) give the
                        ' Tag "u7|Sales" and the text "Team (2)".
                        userlist = cgl.Select(Function(cgu As CustomGroupUser) IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString).ToList()
                        l = userlist.Count
                    End If
                    Dim tsi As New ToolStripMenuItem
                    tsi.Name = g.CustomGroupName
                    tsi.Text = g.CustomGroupName & " (" & l & ")"
                    tsi.Tag = String.Join("|", userlist.ToArray)
                    mnuChatGroups.DropDownItems.Add(tsi)
                    AddHandler tsi.Click, AddressOf CustomGroup_click
                    AddHandler tsi.MouseEnter, AddressOf ContextMenu_MouseEnter
                    AddHandler tsi.MouseLeave, AddressOf ContextMenu_MouseLeave
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function GetToolStripMenuItem(g As User.GroupInfo) As ToolStripMenuItem
        Try
            ' The item text is "Name (count)", its name is the bare group name, and a click goes
            ' to `MyMenuItems_Click`. If creating the item fails, the function returns Nothing.
            Dim f As New ToolStripMenuItem(g.Groupname & " (" & g.UsersCount & ")", Nothing, AddressOf MyMenuItems_Click, g.Groupname)
            AddHandler f.MouseEnter, AddressOf ContextMenu_MouseEnter
            AddHandler f.MouseLeave, AddressOf ContextMenu_MouseLeave

            Return f
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function
    ''' <summary>
    ''' Acts as a toggle. If the item's text already appears between semicolons in the To or Cc
    ''' list, the item is removed from that panel. Otherwise it is appended with a trailing ";" to
    ''' the list chosen by `_clickcc` and shown as a recipient box. The text includes the " (n)"
    ''' count suffix.
    ''' </summary>
    Private Sub CustomGroup_click(sender As Object, e As EventArgs)
        Dim lvi As New ListViewItem
        Dim cc As Boolean = False
        Try

            Dim chat = CType(sender, ToolStripMenuItem)
            ' The disabled placeholder does nothing even if it is clicked.
            If chat.Text = "None" Then Return
            If txtMailUsers.Text.Contains(";" & chat.Text & ";") Then
                RemoveDepartment(FLPanelTo, chat.Text)
            ElseIf txtCCusers.Text.Contains(";" & chat.Text & ";") Then
                RemoveDepartment(FLPanelCC, chat.Text)
            Else
                If _clickcc = 0 Then
                    txtMailUsers.Text = txtMailUsers.Text & chat.Text & ";"
                    AddMailUserBox(chat.Text, cc)
                    txtMailUser2.Focus()
                Else
                    cc = True
                    txtCCusers.Text = txtCCusers.Text & chat.Text & ";"
                    AddMailUserBox(chat.Text, cc)
                    txtMailUserCC2.Focus()
                End If
                chat.Checked = True


            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "Code"

    Private Sub lblTo_MouseDown(sender As Object, e As MouseEventArgs) Handles lblTo.MouseDown
        Try
            lblTo.Tag = "MD"
            lblTo.Refresh()
            Try
                ' This mirrors the Cc handler: it closes a picker that is still open for Cc, then
                ' routes menu picks to To.
                If _clickcc = 1 AndAlso fSelectUsers IsNot Nothing Then
                    fSelectUsers.Close()
                    fSelectUsers = Nothing
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            _clickcc = 0
            If IsContiainAllUsers(txtMailUsers.Text) OrElse IsContiainAllUsers(txtCCusers.Text) Then
                mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            If Not _host.ShowDepartments Then
                mnuAllusers.Visible = False
                mnuToGroup.Visible = False
            End If


            mnuMail.Show(lblTo, New Point(0, 30))
        Catch ex As Exception
            LogData(ex)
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
    Private Sub txtCCusers_GotFocus(sender As Object, e As EventArgs) Handles txtCCusers.GotFocus
        dgvUsers.Visible = False
    End Sub
    Private Sub txtCCusers_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCCusers.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                ' Escape closes the form only if `CanCloseMe` allows it. Enter is suppressed so
                ' the box gets no newline or beep.
                If Not CanCloseMe(True) Then
                    Return
                End If

                Me.Close()
                e.SuppressKeyPress = True
            End If

            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
            End If
            If (e.KeyCode = Keys.Escape) Then
                e.Handled = True
            End If
            If e.KeyCode = Keys.Down Then
                If Not dgvUsers.Visible Then Return
                If Not dgvUsers.Rows.Count > 1 Then Return
                ' Down moves selection to the suggestion grid's next row and hands focus to the
                ' grid. This needs the grid to be visible and to have more than one row.
                CType(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1), Common.PlainTextAndImageCell).Selected = True
                dgvUsers.Focus()
                e.SuppressKeyPress = True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub txtCCusers_LostFocus(sender As Object, e As EventArgs) Handles txtCCusers.LostFocus
        ' Recipient keys are resolved on leaving the box, unless focus moved into the visible
        ' suggestion grid.
        If Not dgvUsers.Visible AndAlso Not txtCCusers.Text.Equals("") Then
            GetCCuserskey()
        End If
    End Sub
    Private Sub txtCCusers_TextChanged(sender As Object, e As EventArgs) Handles txtCCusers.TextChanged
    End Sub
    Private Sub txtMailUsers_GotFocus(sender As Object, e As EventArgs) Handles txtMailUsers.GotFocus
        If dgvUsers.Visible Then
            dgvUsers.Visible = False
        End If
    End Sub
    Private Sub txtMailUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMailUsers.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                If Not CanCloseMe(True) Then
                    Return
                End If
                e.SuppressKeyPress = True
                Me.Close()
            End If
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Down Then
                If Not dgvUsers.Visible Then Return
                If Not dgvUsers.Rows.Count > 1 Then Return
                ' Same Down-arrow handoff as the Cc box: select the grid's next row, then focus
                ' the grid.
                CType(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1), Common.PlainTextAndImageCell).Selected = True
                dgvUsers.Focus()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub txtMailUsers_LostFocus(sender As Object, e As EventArgs) Handles txtMailUsers.LostFocus
        ' Same as the Cc box: keys are resolved only when the box has text and focus did not move
        ' to the suggestion grid.
        If Not dgvUsers.Visible AndAlso Not txtMailUsers.Text.Equals("") Then
            GetMailuserskey()
        End If
    End Sub
    Private Sub txtMailUsers_TextChanged(sender As Object, e As EventArgs) Handles txtMailUsers.TextChanged
    End Sub
    Private Sub txtSubject_GotFocus(sender As Object, e As EventArgs) Handles txtSubject.GotFocus
        dgvUsers.Visible = False
    End Sub

    Private Sub frmAddMail_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            ' Before closing, the form removes its entry from the host's open-form collection.
            ' Mails are removed by Key. Announcements are removed by both `_messageId` and Key.
            If CanCloseMe(True) Then
                If IsMail() Then
                    _host.MailCollection.Remove(Key)
                Else
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(Key)
                End If
                Me.Close()
                e.Handled = True
            End If
        End If

    End Sub


#End Region

End Class
