' Sends a composed mail and manages the To and CC recipient boxes of the compose form. SendMail
' groups recipient keys by server key into _mailServersList, and SendMailToUser later walks that
' map, making one SendMail call per server group. When attachments exist, SendMail first starts
' file transfers, or saves offline records if the server is disconnected. Each recipient is kept
' twice: as an entry in the semicolon-separated text of txtMailUsers or txtCCusers, and as a
' MailUsers chip in FLPanelTo or FLPanelCC, with the Mailusers collection blocking duplicate
' chips. Adding a chip moves the matching MailUser from _Emails to _removeEmails, removing it
' moves it back, and panel heights grow or shrink to follow the chip panel's scrollbar.
Imports BELREDOR.File
Imports System.Text


Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details


#Region "Functions"

    Private Sub SendMail()
        ' Counts transfers actually started and is passed to each FileTransfer.Init as its
        ' ordinal: the first existing file gets 1, the second 2, and missing files use no number.
        Dim noofattach As Short
        Try

            Dim sb As New StringBuilder(), sbOff As New StringBuilder()
            Dim nodeColln As Microsoft.VisualBasic.Collection
            Dim srv As String
            Dim destuser As String
            ' The sender's server key, used for recipients whose own server key is blank, so they
            ' are grouped under the sender's server.
            Dim finduser As String = ModCommon.ServerKey(_currentUser.Key)
            Dim v_userKey As String = _currentUser.Key
            _mailServersList = New Microsoft.VisualBasic.Collection()
            ' The Tag must contain "<<", or index (1) fails and the catch reports the error. A
            ' trailing ";" yields an empty last element, which the IsNullOrEmpty test skips.
            Dim _users() As String = Split(Split(txtMailUsers.Tag, "<<")(1), ";")
            For f As Integer = 0 To _users.Length - 1
                destuser = _users(f)
                If Not String.IsNullOrEmpty(destuser) AndAlso destuser <> v_userKey Then
                    ' Example: users a and b on server S plus user c with a blank server key give
                    ' {S: [a, b], sender's server: [c]}.
                    srv = ModCommon.ServerKey(destuser)
                    If String.IsNullOrEmpty(srv.Trim) Then
                        srv = finduser
                    End If

                    ' A VB Collection raises an error when a key is added twice, so both checks
                    ' are needed. Repeated keys in the Tag collapse into one entry per group.
                    If Not _mailServersList.Contains(srv) Then
                        nodeColln = New Microsoft.VisualBasic.Collection
                        nodeColln.Add(destuser, destuser)
                        _mailServersList.Add(nodeColln, srv)
                    Else
                        If _mailServersList.Item(srv).Contains(destuser) = False Then
                            _mailServersList.Item(srv).Add(destuser, destuser)
                        End If
                    End If
                End If
            Next

            If lsvAttach.Items.Count > 0 Then
                Dim st As BELREDOR.User.UserStatus
                Dim _onu As String
                ' Fetched once so that each recipient's status is looked up from the same list.
                Dim usr As List(Of BELREDOR.User.UserInfo) = BELREDOR.User.UserServices.GetUserList
                For Each nodeColln In _mailServersList
                    If nodeColln.Count > 0 Then
                        For Each user As Object In nodeColln
                            destuser = user
                            If Not String.IsNullOrEmpty(destuser) AndAlso Not destuser.Equals(_currentUser.Key) Then
                                ' Takes the status of the first user whose Key matches the
                                ' recipient key.
                                st = usr.Where(Function(id) id.Key = destuser).FirstOrDefault.UserStatus
                                ' Inactive and Offline both count as "F". Every other status
                                ' counts as "O".
                                If st = BELREDOR.User.UserStatus.Inactive OrElse st = BELREDOR.User.UserStatus.Offline Then
                                    _onu = "F"
                                Else
                                    _onu = "O"
                                End If
                                ' Example: a online and b offline give sb = "a|O;b|F;" and sbOff =
                                ' "a;b;". Both builders grow together, so the trimming below
                                ' removes one ";" from each.
                                sb.AppendFormat("{0}|{1};", destuser, _onu)
                                sbOff.AppendFormat("{0};", destuser)
                            End If
                        Next
                    End If

                Next
                If sb.Length > 0 Then
                    sb.Remove(sb.Length - 1, 1)
                    sbOff.Remove(sbOff.Length - 1, 1)

                    ' One group file key is shared by every attachment of this mail.
                    Dim _j As BELREDOR.Packet.Jid = ModCommon.CreateGroupFileKey()
                    ' While disconnected, one offline record is saved per attachment with its Name
                    ' and its Tag path. The folder argument is "" for form Tag "A" and "MailInbox"
                    ' otherwise, and IsMail flags form Tag "M".
                    If _host.GetServerDisconnect Then
                        For Each itm As ListViewItem In lsvAttach.Items
                            _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, sbOff.ToString(), _currentUser.Name, _messageId, sb.ToString(), IIf(Me.Tag.Equals("A"), "", "MailInbox"), _j.ToString, "", "", False, IIf(Me.Tag.Equals("A"), True, False), IsMail(), True, "", itm.Name, itm.Tag, "", "", 0, "", True, "", "", "", False, "", False, "", False, False)
                        Next
                        ' After the offline records, the mail itself still goes out per server
                        ' group before the early return.
                        SendMailToUser()
                        Exit Sub
                    Else
                        For Each fitem As ListViewItem In lsvAttach.Items
                            ' The item Tag holds the file path. Files that no longer exist are
                            ' skipped with no message.
                            If IO.File.Exists(fitem.Tag) Then

                                noofattach += 1
                                Dim ft As FileTransfer : ft = New FileTransfer()
                                ' All transfers share _j, _messageId and both recipient strings,
                                ' so the receiving side can tie the files to one mail.
                                ft.Init(_j, fitem.Tag, IIf(Me.Tag.Equals("A"), "", "MailInbox"), True, _messageId, False, sbOff.ToString(), sb.ToString(), 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, noofattach, False, False, False, False, False, "", "", True, 0)
                            End If
                        Next
                    End If
                End If
                ' This runs whenever attachments exist, even when no recipient was collected, except
                ' after a mail sent above while disconnected, which is not queued to be sent again.
                ToDoTask.Add(_currentUser.Key, _mailServersList, _files, GetXmppMessage(), _messageId)
            Else
                ' With no attachments there is nothing to transfer, so the mail goes out directly.
                SendMailToUser()
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    Private Function IsMail() As Boolean
        Return Me.Tag.Equals("M")
    End Function

    ''' <summary>
    ''' Walks _mailServersList and makes one SendMail call per non-empty group, then closes the
    ''' form. The group's server is recomputed from its first user key, since Collection indexes
    ''' start at 1. Users are converted with ModCommon.UserID and joined with ";". A group on the
    ''' sender's server, or with a blank key, goes as MESSAGE_TYPE.MAIL to finduser, and any other
    ''' group goes as MAIL_SERVER_SERVER to its server. CloseMe runs even if no group had
    ''' recipients, but an exception skips it and leaves the form open.
    ''' </summary>
    Private Sub SendMailToUser()
        Try
            Dim sb As New StringBuilder
            Dim finduser As String = ModCommon.ServerKey(_currentUser.Key)
            Dim srv As String
            Dim sb1 As New StringBuilder
            For Each nodeColln As Object In _mailServersList
                sb1 = New StringBuilder
                If nodeColln.Count > 0 Then
                    srv = ModCommon.ServerKey(nodeColln.Item(1).ToString)
                    For Each user As Object In nodeColln
                        If Not String.IsNullOrEmpty(user) AndAlso Not user.Equals(_currentUser.Key) Then
                            sb1.AppendFormat("{0};", ModCommon.UserID(user.ToString))
                        End If
                    Next
                    If sb1.Length > 0 Then
                        ' Drops the trailing ";" so the list reads "id1;id2".
                        sb1.Remove(sb1.Length - 1, 1)

                        If String.IsNullOrEmpty(srv.Trim) Then
                            srv = finduser
                        End If
                        If srv = finduser Then
                            SendMail(Common.Commands.MESSAGE_TYPE.MAIL, finduser, sb1.ToString)
                        Else
                            SendMail(Common.Commands.MESSAGE_TYPE.MAIL_SERVER_SERVER, srv, sb1.ToString)
                        End If

                    End If
                End If

            Next
            CloseMe()
        Catch ex As Exception
            Common.Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes &lt;node&gt;value&lt;/node&gt; at the writer's current position. WriteString escapes
    ''' characters such as &lt; and &amp; in the value.
    ''' </summary>
    Private Sub createNode(ByVal node As String, ByVal value As String, ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement(node)
        writer.WriteString(value)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Strips "/", ":", "-" and spaces from a date-time string, leaving its digits in order; for
    ''' example "12/34 56:78-9" becomes "123456789". If mdate is Nothing, Replace throws, the error
    ''' is logged, and the function returns Nothing.
    ''' </summary>
    Private Function MailCreatedDate(ByVal mdate As String) As String
        Try
            mdate = mdate.Replace("/", "")
            mdate = mdate.Replace(":", "")
            mdate = mdate.Replace("-", "")
            mdate = mdate.Replace(" ", "")

            Return mdate
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' The priority is read again from the button's checked state on every click.
    ''' </summary>
    Private Sub tbrPriority_Click(sender As Object, e As EventArgs) Handles tbrPriority.Click
        ChangePriority()
    End Sub


    Private Sub ChangePriority()
        ' A checked button (it checks on click) means priority "H". Anything else means "L".
        If tbrPriority.Checked Then
            _mpriority = "H"
        Else
            _mpriority = "L"
        End If
    End Sub

    ''' <summary>
    ''' Commits the highlighted suggestion in dgvUsers, taken from column 0 of the current row. It
    ''' goes to the To list when the box is txtMailUser2 and to the CC list for any other box.
    ''' </summary>
    Private Sub tKeyDown(txt As FlatTextBox)
        Try

            Dim lst As TextBox
            Dim iscc As Boolean
            If txt.Name.Equals("txtMailUser2") Then
                lst = txtMailUsers
                iscc = False
            Else
                lst = txtCCusers
                iscc = True
            End If
            ' A trailing ";" lets the whole-entry test below match the last name too; empty text
            ' becomes ";".
            If Not Microsoft.VisualBasic.Right(lst.Text, 1).Equals(";") Then
                lst.Text = lst.Text & ";"
            End If
            If dgvUsers.CurrentRow Is Nothing Then Exit Sub
            ' Example: text "a;b;" is tested as ";a;b;", which contains ";b;", so choosing b again
            ' only clears the box and hides the grid.
            If (";" & lst.Text).Contains(";" & dgvUsers(0, dgvUsers.CurrentRow.Index).Value & ";") Then
                txt.TBox.Clear()
                dgvUsers.Visible = False
                txt.Focus()
                Exit Try
            End If
            ' The text is extended before the chip is added; AddMailUserBox still skips the chip
            ' if Mailusers already holds the name.
            lst.Text = lst.Text & dgvUsers(0, dgvUsers.CurrentRow.Index).Value & ";"
            AddMailUserBox(dgvUsers(0, dgvUsers.CurrentRow.Index).Value, iscc)
            txt.TBox.Clear()
            txt.TBox.Focus()
            dgvUsers.Visible = False
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to Users_click with the entry box held in _ctxt.
    ''' </summary>
    Private Sub lstUsers_Click(sender As Object, e As EventArgs)
        Users_click(_ctxt)
    End Sub

    ''' <summary>
    ''' Looks the item up by its converted group name among the direct items of mnuToGroup, then
    ''' mnuChatGroups. If neither has it, it falls back to an exact text match and unchecks only the
    ''' first match found. The GetType test accepts exact ToolStripMenuItem items only, so
    ''' separators and subclasses are passed over.
    ''' </summary>
    Private Sub UnCheckDepartmentMenu(menu As String)
        Try
            Dim mnuitem As ToolStripMenuItem = mnuToGroup.DropDownItems.Find(Common.Func.ConvertToGroupName(menu), False).FirstOrDefault
            If mnuitem Is Nothing Then
                mnuitem = mnuChatGroups.DropDownItems.Find(Common.Func.ConvertToGroupName(menu), False).FirstOrDefault
            End If
            If Not mnuitem Is Nothing Then
                mnuitem.Checked = False
            Else
                For Each mnu As ToolStripItem In mnuToGroup.DropDownItems
                    If mnu.GetType.Equals(GetType(ToolStripMenuItem)) AndAlso mnu.Text.Equals(menu) Then
                        CType(mnu, ToolStripMenuItem).Checked = False
                        Exit Sub
                    End If
                Next
                For Each mnu As ToolStripItem In mnuChatGroups.DropDownItems
                    If mnu.GetType.Equals(GetType(ToolStripMenuItem)) AndAlso mnu.Text.Equals(menu) Then
                        CType(mnu, ToolStripMenuItem).Checked = False
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the check on every item of exact type ToolStripMenuItem in both group menus; other
    ''' item types are left alone.
    ''' </summary>
    Private Sub UnCheckAllDepartments()
        Try
            For Each mnu As ToolStripItem In mnuToGroup.DropDownItems
                If mnu.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    CType(mnu, ToolStripMenuItem).Checked = False
                End If
            Next
            For Each mnu As ToolStripItem In mnuChatGroups.DropDownItems
                If mnu.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    CType(mnu, ToolStripMenuItem).Checked = False
                End If
            Next
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Handles a chip's RemoveUser event and undoes what AddMailUserBox did: text entry, Tag entry,
    ''' chip, Mailusers key, and the MailUser's move to _removeEmails. It then shrinks the panel if
    ''' the remaining chips fit, and returns focus to the matching entry box.
    ''' </summary>
    Private Sub OnUserRemoved(ByVal username As String, ByVal cc As Boolean)
        Try
            Dim lst As TextBox, autotxt As FlatTextBox, _flpanel As FlowLayoutPanel
            If cc Then
                lst = txtCCusers
                _flpanel = FLPanelCC
                autotxt = txtMailUserCC2
            Else
                lst = txtMailUsers
                autotxt = txtMailUser2
                _flpanel = FLPanelTo
            End If
            ' Layout is suspended so the chip removal and resizing below are laid out once, at
            ' ResumeLayout.
            _flpanel.SuspendLayout()
            If Not Microsoft.VisualBasic.Right(lst.Text, 1).Equals(";") Then
                lst.Text = lst.Text & ";"
            End If

            ' The Tag gets a trailing ";" only when it is not empty, matching how the text is
            ' prepared above.
            If Not lst.Tag.Equals("") AndAlso Not Microsoft.VisualBasic.Right(lst.Tag, 1).Equals(";") Then
                lst.Tag = lst.Tag & ";"
            End If

            ' Removal runs only when the name is a whole entry of the text; otherwise no chip is
            ' removed, but the resizing below still runs.
            If (";" & lst.Text).Contains(";" & username & ";") Then
                lst.Text = RemoveListEntry(lst.Text, username)
                ' Only whole entries are removed. The Tag is reset to "" on the next line if it
                ' comes back as Nothing.
                lst.Tag = RemoveListEntry(lst.Tag, username)
                If lst.Tag Is Nothing Then lst.Tag = ""
                ' Names containing "(" are treated as group entries whose menu check must be
                ' cleared.
                If username.Contains("(") Then
                    UnCheckDepartmentMenu(username)
                End If
                ' Walks backwards so removing a control does not shift the indexes still to be
                ' visited; only the first matching chip is removed.
                For count As Integer = _flpanel.Controls.Count - 1 To 0 Step -1
                    If TypeOf (_flpanel.Controls(count)) Is MailUsers Then
                        Dim mu As MailUsers = DirectCast(_flpanel.Controls(count), MailUsers)
                        If mu.uname.Equals(username) Then
                            ' Returns the MailUser to _Emails, reversing the move made when the
                            ' chip was added.
                            Dim nmail As MailUser = _removeEmails.Find(Function(mail) mail.name.Equals(username))
                            If Not nmail Is Nothing Then
                                _Emails.Add(nmail)
                            End If
                            _removeEmails.RemoveAll(Function(id) id.name.Equals(username))
                            Mailusers.Remove(username)
                            _flpanel.Controls.Remove(mu)
                            Exit For
                        End If
                    End If

                Next

            End If
            ' Resets the first entry box to 100x24, undoing the widened width set in
            ' AddMailUserBox.
            For Each ctrl As Control In _flpanel.Controls
                If TypeOf ctrl Is FlatTextBox Then
                    ctrl.Size = New Size(100, 24)
                    Exit For
                End If
            Next

            ' The total width of every control, used to judge whether all of them now fit on one
            ' row.
            Dim ctrlw As Integer = 0
            For Each ctrl As Control In _flpanel.Controls
                ctrlw += ctrl.Size.Width
            Next
            ' The To panel shrinks only when the chip panel no longer scrolls or only two controls
            ' remain. It must also be at least 50 tall, with a total width under the panel width.
            ' It drops to 28, or to 55 if the scrollbar comes back. Example: pnlto at 78 with
            ' controls totalling 400 in a 560 panel becomes 28.
            If Not IsVScrollVisible(_flpanel.Handle) OrElse _flpanel.Controls.Count = 2 Then
                If Not cc Then
                    If pnlto.Size.Height >= 50 AndAlso ctrlw < _flpanel.Width Then
                        pnlto.Size = New Size(576, 28)
                        If IsVScrollVisible(_flpanel.Handle) Then
                            pnlto.Size = New Size(576, 55)
                        Else
                            pnlTop.Height = GetComposeHeight(False)
                        End If
                    End If
                End If
            End If

            ' The same shrink rule applied to the CC panel.
            If Not IsVScrollVisible(_flpanel.Handle) OrElse _flpanel.Controls.Count = 2 Then
                If cc Then
                    If pnlCC.Size.Height >= 50 AndAlso ctrlw < _flpanel.Width Then
                        pnlCC.Size = New Size(576, 28)
                        If IsVScrollVisible(_flpanel.Handle) Then
                            pnlCC.Size = New Size(576, 55)
                        Else
                            pnlTop.Height = GetComposeHeight(False)
                        End If
                    End If
                End If
            End If
            UpdateToCcAutoScroll()
            _flpanel.ResumeLayout()
            If cc Then
                txtMailUserCC2.Focus()
            Else
                txtMailUser2.Focus()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a chip for username to the To or CC panel and keeps the entry box as the panel's last
    ''' control. A name equal to the current user's Name is blanked, so only the entry box is put
    ''' back.
    ''' </summary>
    Private Sub AddMailUserBox(ByVal username As String, ByVal cc As Boolean)

        Try
            If Not _currentUser Is Nothing AndAlso username.Trim.Equals(_currentUser.Name) Then
                username = String.Empty
            End If
            ' Mailusers is keyed by name, so a name that already has a chip is ignored.
            If Mailusers.Contains(username) Then
                Exit Sub
            End If

            Dim autotxt As FlatTextBox, _flpanel As FlowLayoutPanel
            If cc Then

                _flpanel = FLPanelCC
                autotxt = txtMailUserCC2

            Else
                _flpanel = FLPanelTo

                autotxt = txtMailUser2

            End If
            autotxt.Size = New Size(150, 22)
            ' Removed here and re-added after the new chip, so the entry box always follows the
            ' chips.
            _flpanel.Controls.Remove(autotxt)
            If Not String.IsNullOrEmpty(username) Then
                Dim mu As New MailUsers(username, cc)
                ' Clicking remove on the chip calls OnUserRemoved with its name and list flag.
                AddHandler mu.RemoveUser, AddressOf OnUserRemoved
                mu.Dock = DockStyle.None
                _flpanel.Controls.Add(mu)
                _flpanel.Controls.Add(autotxt)
                Mailusers.Add(username, username)
                ' Moves the matching MailUser from _Emails to _removeEmails; OnUserRemoved moves
                ' it back.
                Dim snmail As MailUser = _Emails.Find(Function(mail) mail.name.Equals(username))
                If Not snmail Is Nothing Then
                    _removeEmails.Add(snmail)
                End If
                _Emails.RemoveAll(Function(id) id.name.Equals(username))

                For Each ctrl As Control In _flpanel.Controls
                    If TypeOf ctrl Is FlatTextBox Then
                        ctrl.Size = New Size(100, 24)
                        ' The entry box fills the rest of the row. Example: panel width 560, box
                        ' Left 300, chip width 120 gives 560 - (300 + 120 + 20) = 120, which is
                        ' kept. With Left 420 the result is 0, below 50, so the box falls back to
                        ' 100.
                        ctrl.Width = _flpanel.Width - (ctrl.Left + mu.Size.Width + 20)
                        If ctrl.Width >= 50 Then

                        Else
                            ctrl.Size = New Size(100, 24)

                        End If
                        Exit For
                    End If
                Next
            Else
                _flpanel.Controls.Add(autotxt)
            End If
            UpdateToCcAutoScroll()
            ' Once the To chips make the panel scroll, pnlto grows to 78 if it is shorter and
            ' holds more than two controls. pnlTop and pnlCompose are then resized to match.
            If _flpanel.VerticalScroll.Visible AndAlso autotxt.Name.Equals("txtMailUser2") Then
                If pnlto.Size.Height < 78 AndAlso _flpanel.Controls.Count > 2 Then
                    pnlto.Size = New Size(576, 78)
                    pnlTop.Height = GetPanelTopHeight(False)
                    pnlCompose.Height = pnlTop.Height
                End If
            End If
            ' The same growth rule for the CC panel.
            If _flpanel.VerticalScroll.Visible AndAlso autotxt.Name.Equals("txtMailUserCC2") Then
                If pnlCC.Size.Height < 78 AndAlso _flpanel.Controls.Count > 2 Then
                    pnlCC.Size = New Size(576, 78)
                    pnlTop.Height = GetPanelTopHeight(False)
                    pnlCompose.Height = pnlTop.Height
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends username and ";" to the To or CC text unless it is already a whole entry. Wrapping
    ''' the text in ";" on both sides lets the test match the first and last names.
    ''' </summary>
    Private Sub ChangeUsersInTextbox(ByVal username As String, ByVal cc As Boolean)
        If cc Then
            If Not (";" & txtCCusers.Text & ";").Contains(";" & username & ";") Then
                txtCCusers.Text = txtCCusers.Text & username & ";"
            End If
        Else
            If Not (";" & txtMailUsers.Text & ";").Contains(";" & username & ";") Then
                txtMailUsers.Text = txtMailUsers.Text & username & ";"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same as tKeyDown for a click on the suggestion grid, but exits when the grid has no
    ''' rows and adds the chip before extending the text.
    ''' </summary>
    Private Sub Users_click(ByVal txtb As FlatTextBox)
        Try
            If dgvUsers.RowCount = 0 Then Exit Sub
            Dim iscc As Boolean = False
            Dim lst As TextBox, _flowPanelId As FlowLayoutPanel
            If txtb.Name.Equals("txtMailUser2") Then
                _flowPanelId = FLPanelTo
                lst = txtMailUsers
            Else
                iscc = True
                _flowPanelId = FLPanelCC
                lst = txtCCusers

            End If


            If Not Microsoft.VisualBasic.Right(lst.Text, 1).Equals(";") Then
                lst.Text = lst.Text & ";"
            End If
            ' Example: text "a;b;" is tested as ";a;b;"; choosing b again only clears the box and
            ' hides the grid.
            If (";" & lst.Text).Contains(";" & dgvUsers(0, dgvUsers.CurrentRow.Index).Value & ";") Then
                txtb.TBox.Clear()
                dgvUsers.Visible = False
                txtb.Focus()
                Exit Sub
            End If

            Dim su As String = txtb.TBox.Text
            AddMailUserBox(dgvUsers(0, dgvUsers.CurrentRow.Index).Value, iscc)

            lst.Text = lst.Text & dgvUsers(0, dgvUsers.CurrentRow.Index).Value & ";"


            txtb.TBox.Clear()
            txtb.TBox.Focus()
            dgvUsers.Visible = False
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
End Class
