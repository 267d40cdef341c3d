Imports BELREDOR.Common

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details


#Region "****  Private members  ***"

#End Region

#Region "****  Custom Properties  ***"


    ''' <summary>
    ''' Sending mails to users, server wise
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendMail()
        ' Builds _mailServersList fresh on each call: a Collection keyed by server key whose items
        ' are Collections of recipient keys keyed by themselves, so each recipient appears once
        ' per server. Any exception, including a Tag with no "<<", is logged and shown through
        ' UpdateErrorStatus instead of propagating.
        Try
            Dim server As String
            Dim users As Collection
            Dim tmpUsers As New System.Text.StringBuilder()
            Dim tmp1 As New System.Text.StringBuilder
            Dim buddyStatus As String
            Dim serverKey As String = ModCommon.ServerKey(_currentUser.Key)
            Dim _loginId As String = _currentUser.Key
            _mailServersList = New Collection

            ' Recipients come from txtMailUsers.Tag, not its visible text: the part after the
            ' first "<<" is split on ";". Index 1 throws when the Tag has no "<<", which the Catch
            ' below handles.
            Dim _tempUsers As String() = Split(Split(txtMailUsers.Tag, "<<")(1), ";")

            For Each _tu As String In _tempUsers
                ' Empty pieces (such as the one after a trailing ";") and the sender's own key are
                ' skipped.
                If Not String.IsNullOrEmpty(_tu) = True AndAlso _tu <> _loginId Then
                    server = ModCommon.ServerKey(_tu)
                    ' A recipient whose key yields a blank server is grouped under the sender's
                    ' server.
                    If String.IsNullOrEmpty(server.Trim()) Then server = serverKey

                    ' The Contains checks guard the keyed Add calls, which would throw on a
                    ' duplicate key, so a recipient repeated in the Tag is silently ignored.
                    If Not _mailServersList.Contains(server) Then
                        users = New Collection
                        users.Add(Item:=_tu, Key:=_tu)
                        _mailServersList.Add(Item:=users, Key:=server)
                    Else
                        If _mailServersList(server).Contains(_tu) = False Then
                            _mailServersList(server).Add(_tu, _tu)
                        End If
                    End If
                End If
            Next

            ' Attachments change the whole path; without any, the mail goes straight to
            ' SendMailToUser.
            If lsvAttach.Items.Count > 0 Then
                Dim userList As List(Of User.UserInfo) = User.UserServices.GetUserList()
                Dim _userStatus As User.UserStatus
                For Each _servers As Collection In _mailServersList
                    If _servers.Count > 0 Then
                        For Each _tu As String In _servers
                            If Not String.IsNullOrEmpty(_tu) = True AndAlso Not _tu.Equals(_currentUser.Key) Then
                                ' Busy and SteppedOut recipients are marked "F", every other
                                ' status "O".
                                _userStatus = userList.Where(Function(u) u.Key = _tu).FirstOrDefault().UserStatus
                                If _userStatus = User.UserStatus.SteppedOut OrElse _userStatus = User.UserStatus.Busy Then
                                    buddyStatus = "F"
                                Else
                                    buddyStatus = "O"
                                End If

                                ' Two parallel lists are built: tmpUsers as "key|status;" pairs
                                ' and tmp1 as plain "key;". For recipients a and b, with b busy,
                                ' they read "a|O;b|F" and "a;b" once the trailing ";" is removed
                                ' below.
                                tmpUsers.AppendFormat("{0}|{1};", _tu, buddyStatus)
                                tmp1.AppendFormat("{0};", _tu)
                            End If
                        Next
                    End If
                Next

                ' Nothing is saved or transferred when every recipient was filtered out; the
                ' queueing below still runs.
                If tmpUsers.Length > 0 Then

                    tmpUsers.Remove(tmpUsers.Length - 1, 1)
                    tmp1.Remove(tmp1.Length - 1, 1)

                    ' One group key is shared by every attachment of this mail, whether saved
                    ' offline or transferred.
                    Dim gid As Packet.Jid = ModCommon.CreateGroupFileKey()
                    ' While disconnected, each attachment is stored as an offline message carrying
                    ' both recipient lists, the item's Name and its path in Tag. Mail kind "A" is
                    ' saved with an empty folder and a true flag, any other kind under
                    ' "MailInbox".
                    If _host.GetServerDisconnect() Then
                        For Each lt As ListViewItem In lsvAttach.Items
                            _host.Saveofflinemsg(_mldate, _currentUser.UserId, 0, tmp1.ToString(), _currentUser.Name, _messageId, tmpUsers.ToString(), IIf(Me.Tag.Equals("A"), "", "MailInbox"), gid.ToString(), "", "", False, IIf(Me.Tag.Equals("A"), True, False), IsMail(), True, "", lt.Name, lt.Tag, "", "", 0, "", True, "", "", "", False, "", False, "", False, False)
                        Next
                        SendMailToUser()
                        Exit Sub
                    Else
                        Dim _count As Int16 = 0
                        For Each lt As ListViewItem In lsvAttach.Items
                            ' Attachments whose path no longer exists are skipped without error,
                            ' and _count numbers only the files actually started: with three items
                            ' where the second is missing, the transfers get "1" and "2".
                            If (System.IO.File.Exists(lt.Tag)) Then
                                _count += 1
                                Dim lst As File.FileTransfer = New File.FileTransfer
                                lst.Init(gid, lt.Tag, IIf(Me.Tag.Equals("A"), "", "MailInbox"), True, _messageId, False, tmp1.ToString(), tmpUsers.ToString(), 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, CStr(_count), False, False, False, False, False, "", "", True, 0)
                            End If
                        Next
                    End If
                End If
                ' Queues the mail with the server map, files and message for this sender. This
                ' runs whether the attachments were started as transfers or skipped; a mail sent
                ' above while disconnected is not queued to be sent again.
                ToDoTask.Add(_currentUser.Key, _mailServersList, _files, GetXmppMessage(), _messageId)
            Else
                SendMailToUser()
            End If
        Catch ex As Exception
            Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' True only for mail kind "M"; passed along with the offline save.
    ''' </summary>
    Private Function IsMail() As Boolean
        Return Me.Tag.Equals("M")
    End Function

    ''' <summary>
    ''' Sends one message per server group built by SendMail, then closes the form with CloseMe, so
    ''' _mailServersList must already be filled. Each group's server is recomputed from its first
    ''' member (Collection indexes start at 1), and a blank result falls back to the sender's
    ''' server.
    ''' </summary>
    Private Sub SendMailToUser()
        Try
            Dim _tmpMsg As New System.Text.StringBuilder
            Dim _serverKey As String = ModCommon.ServerKey(_currentUser.Key)

            _tmpMsg = New System.Text.StringBuilder()

            For Each _servers As Object In _mailServersList
                _tmpMsg = New System.Text.StringBuilder()
                If _servers.Count > 0 Then
                    Dim server As String = ModCommon.ServerKey(_servers(1).ToString())
                    For Each _tu As Object In _servers
                        If Not String.IsNullOrEmpty(_tu) = True AndAlso Not _tu.Equals(_currentUser.Key) Then
                            ' Recipients are sent as ModCommon.UserID values joined by ";", while
                            ' the grouping itself uses full keys.
                            _tmpMsg.AppendFormat("{0};", ModCommon.UserID(_tu.ToString()))
                        End If
                    Next

                    If _tmpMsg.Length > 0 Then
                        _tmpMsg.Remove(_tmpMsg.Length - 1, 1)
                        If String.IsNullOrEmpty(server.Trim()) Then server = _serverKey
                        ' The sender's own server gets a MailTo message; any other server gets a
                        ' ReplyTo message addressed to that server. A group left empty after
                        ' dropping the sender sends nothing.
                        If server = _serverKey Then
                            SendMail(Commands.MESSAGE_TYPE.MailTo, _serverKey, _tmpMsg.ToString)
                        Else
                            SendMail(Commands.MESSAGE_TYPE.ReplyTo, server, _tmpMsg.ToString)
                        End If
                    End If
                End If
            Next
            ' CloseMe runs after the loop even when no group sent anything, but not when an
            ' exception is caught.
            CloseMe()
        Catch ex As Exception
            Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one element with text content, e.g. node "to" and value "x" produce
    ''' &lt;to&gt;x&lt;/to&gt;; the writer must be at a point where an element is allowed.
    ''' </summary>
    Private Sub createNode(ByVal node As String, ByVal value As String, ByVal writer As Xml.XmlTextWriter)
        writer.WriteStartElement(node)

        writer.WriteString(value)

        writer.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Strips "/", ":", "-" and spaces to leave a compact stamp; any other characters remain. If
    ''' mdate is Nothing the Replace call throws, the error is logged and the function returns
    ''' Nothing.
    ''' </summary>
    Private Function MailCreatedDate(ByVal mdate As String) As String
        Try
            mdate = mdate.Replace("/", "")
            mdate = mdate.Replace(":", "")
            mdate = mdate.Replace("-", "")
            mdate = mdate.Replace(" ", "")
            Return mdate
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub tbrPriority_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbrPriority.Click
        ChangePriority()
    End Sub

    Private Sub ChangePriority()
        ' Priority is "H" while the button is checked (it checks on click), otherwise "L".
        If tbrPriority.Checked = True Then
            _mpriority = "H"
        Else
            _mpriority = "L"
        End If
    End Sub

    ''' <summary>
    ''' Commits the suggestion grid's current row to the To list when the typing box is txtMailUser2
    ''' and to CC otherwise. The list text is kept as ";"-terminated entries, and the test prefixes
    ''' a ";" to match whole names only: "ann;bob;" becomes ";ann;bob;", which contains ";bob;" but
    ''' not ";bo;".
    ''' </summary>
    Private Sub tKeyDown(ByVal txt As FlatTextBox)
        Try
            Dim txtMail As TextBox
            Dim isCC As Boolean
            If txt.Name.Equals("txtMailUser2") Then
                txtMail = txtMailUsers
                isCC = False
            Else
                txtMail = txtCCusers
                isCC = True
            End If
            ' Runs before the grid check, so an empty list gains a lone ";" even when nothing is
            ' added.
            If Not Microsoft.VisualBasic.Right(txtMail.Text, 1).Equals(";") Then txtMail.Text += ";"

            If Me.dgvUsers.CurrentRow Is Nothing Then
                Exit Sub
            End If

            If (";" + txtMail.Text).Contains(";" & dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentRow.Index).Value & ";") Then
                txt.TBox.Clear()
                dgvUsers.Visible = False
                txt.Focus()
            Else
                ' Here the text is appended before AddMailUserBox, the reverse of Users_click.
                ' AddMailUserBox may still add no chip, for the sender's own name or a name
                ' already in Mailusers.
                txtMail.Text = txtMail.Text & dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentRow.Index).Value & ";"
                AddMailUserBox(dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentRow.Index).Value, isCC)
                txt.TBox.Clear()
                txt.TBox.Focus()
                dgvUsers.Visible = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes the grid click to the typing box held in _ctxt.
    ''' </summary>
    Private Sub lstUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Users_click(_ctxt)
    End Sub

	''' <summary>
	''' Clears the check on a group menu item for a removed recipient. Lookup first goes by item
	''' name (via Func.ConvertToGroupName), the To-group menu before the chat groups; only if
	''' neither matches does it scan items by exact display text, stopping at the first hit.
	''' </summary>
	Private Sub UnCheckDepartmentMenu(menu As String)
		Try
			Dim _mnu As ToolStripMenuItem = mnuToGroup.DropDownItems.Find(Func.ConvertToGroupName(menu), False).FirstOrDefault()
			If _mnu Is Nothing Then _mnu = mnuChatGroups.DropDownItems.Find(Func.ConvertToGroupName(menu), False).FirstOrDefault()
			If Not _mnu Is Nothing Then
				_mnu.Checked = False
			Else
				For Each _menu As ToolStripItem In mnuToGroup.DropDownItems
					' GetType().Equals matches the exact ToolStripMenuItem type only, so
					' separators and subclasses are never touched.
					If _menu.GetType().Equals(GetType(ToolStripMenuItem)) AndAlso _menu.Text.Equals(menu) Then
						DirectCast(_menu, ToolStripMenuItem).Checked = False
						Exit Sub
					End If
				Next
				For Each _menu As ToolStripItem In mnuChatGroups.DropDownItems
					If _menu.GetType().Equals(GetType(ToolStripMenuItem)) AndAlso _menu.Text.Equals(menu) Then
						DirectCast(_menu, ToolStripMenuItem).Checked = False
						Exit Sub
					End If
				Next
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Clears every group check in both menus, using the same exact-type test.
	''' </summary>
	Private Sub UnCheckAllDepartments()

		Try
			For Each _menu As ToolStripItem In mnuToGroup.DropDownItems
				If _menu.GetType().Equals(GetType(ToolStripMenuItem)) Then DirectCast(_menu, ToolStripMenuItem).Checked = False
			Next
			For Each _menu As ToolStripItem In mnuChatGroups.DropDownItems
				If _menu.GetType().Equals(GetType(ToolStripMenuItem)) Then DirectCast(_menu, ToolStripMenuItem).Checked = False
			Next
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

    ''' <summary>
    ''' Handles a chip's RemoveUser event and undoes AddMailUserBox for one name: the entry leaves
    ''' the text box and its Tag, the chip leaves the panel, the name leaves Mailusers, and its
    ''' MailUser goes back from _removeEmails to _Emails. SuspendLayout/ResumeLayout bracket the
    ''' changes so the panel lays out once.
    ''' </summary>
    Private Sub OnUserRemoved(ByVal username As String, ByVal cc As Boolean)
        Try
            Dim txtMail As TextBox
            Dim flp As FlowLayoutPanel
            Dim txt As FlatTextBox

            If cc = True Then
                txtMail = txtCCusers
                flp = FLPanelCC
                txt = txtMailUserCC2
            Else
                txtMail = txtMailUsers
                txt = txtMailUser2
                flp = FLPanelTo
            End If
            flp.SuspendLayout()
            ' Both the text and a non-empty Tag are forced to end with ";" so the last entry can
            ' be matched like the others.
            If Not Strings.Right(txtMail.Text, 1).Equals(";") Then txtMail.Text += ";"
            If Not txtMail.Tag.Equals("") AndAlso Not Strings.Right(txtMail.Tag, 1).Equals(";") Then txtMail.Tag &= ";"

            If (";" + txtMail.Text).Contains(";" + username + ";") Then
                ' Only whole entries are removed.
                txtMail.Text = RemoveListEntry(txtMail.Text, username)
                txtMail.Tag = RemoveListEntry(txtMail.Tag, username)
                ' Keeps Tag a string, since the Tag.Equals call on the next removal would throw on
                ' Nothing.
                If Nothing Is txtMail.Tag Then txtMail.Tag = ""

                ' Names containing "(" are treated as groups, and their menu check is cleared.
                If username.Contains("(") Then UnCheckDepartmentMenu(username)

                ' Walks the controls backward so a removal cannot shift indexes still to be
                ' visited; only the first chip with the name is removed.
                For t As Integer = flp.Controls.Count - 1 To 0 Step -1
                    If TypeOf flp.Controls(t) Is MailUsers Then
                        Dim mUser As MailUsers = flp.Controls(t)
                        If mUser.uname.Equals(username) Then
                            Dim _u As MailUser = _removeEmails.Find(Function(_email) _email.name = username)
                            If Not _u Is Nothing Then _Emails.Add(_u)
                            _removeEmails.RemoveAll(Function(_email) _email.name = username)
                            Mailusers.Remove(username)
                            flp.Controls.Remove(mUser)
                            Exit For
                        End If
                    End If
                Next
            End If
            For Each txt2 As Control In flp.Controls
                If TypeOf txt2 Is FlatTextBox Then

                    ' The typing box goes back to width 100 before the widths are summed.
                    txt2.Size = New Size(100, 24)
                    Exit For
                End If
            Next

            ' When all controls fit in one row and the panel is not scrolling, or only two
            ' controls remain, an expanded To panel (50 or taller) drops back to 28 high. It then
            ' goes to 55 if that still shows a scrollbar; otherwise pnlTop is recomputed by
            ' GetComposeHeight.
            Dim totalwidth As Integer = 0
            For Each _ctl As Control In flp.Controls
                totalwidth += _ctl.Size.Width
            Next

            If Not IsVScrollVisible(flp.Handle) OrElse flp.Controls.Count = 2 Then
                If Not cc = True Then
                    If pnlto.Size.Height >= 50 AndAlso totalwidth < flp.Width Then
                        pnlto.Size = New Size(576, 28)
                        If IsVScrollVisible(flp.Handle) = True Then
                            pnlto.Size = New Size(576, 55)
                        Else
                            pnlTop.Height = GetComposeHeight(False)
                        End If
                    End If
                End If
            End If

            ' Same shrink rule for the CC panel; each block acts only for its own cc value.
            If Not IsVScrollVisible(flp.Handle) OrElse flp.Controls.Count = 2 Then
                If cc = True Then
                    If pnlCC.Size.Height >= 50 AndAlso totalwidth < flp.Width Then
                        pnlCC.Size = New Size(576, 28)
                        If IsVScrollVisible(flp.Handle) = True Then
                            pnlCC.Size = New Size(576, 55)
                        Else
                            pnlTop.Height = GetComposeHeight(False)
                        End If
                    End If
                End If
            End If
            UpdateToCcAutoScroll()
            flp.ResumeLayout()
            ' Focus returns to the typing box of the list that was edited.
            If cc = True Then
                Me.txtMailUserCC2.Focus()
            Else
                Me.txtMailUser2.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a removable chip for username to the To or CC panel and records it. Mailusers is one
    ''' collection for both panels, so a name already chipped in To gets no CC chip and vice versa.
    ''' The sender's own display name is turned into an empty name, which adds no chip and only
    ''' re-adds the typing box.
    ''' </summary>
    Private Sub AddMailUserBox(ByVal username As String, ByVal cc As Boolean)
        Try
            If Not _currentUser Is Nothing AndAlso username.Trim.Equals(_currentUser.Name) Then username = String.Empty
            If Mailusers.Contains(username) Then Exit Sub

            Dim flp As FlowLayoutPanel
            Dim txt As FlatTextBox

            If cc Then
                flp = FLPanelCC
                txt = txtMailUserCC2
            Else
                flp = FLPanelTo
                txt = txtMailUser2
            End If
            txt.Size = New Size(150, 22)
            ' Removing and re-adding the typing box after the new chip keeps it last in the flow,
            ' after all chips.
            flp.Controls.Remove(txt)

            If Not String.IsNullOrEmpty(username) Then
                Dim mu As New MailUsers(username, cc)
                AddHandler mu.RemoveUser, AddressOf OnUserRemoved
                mu.Dock = DockStyle.None
                flp.Controls.Add(mu)
                flp.Controls.Add(txt)

                ' Mailusers is keyed by name, and the Contains check above keeps this Add from
                ' throwing on a duplicate. The matching MailUser then moves from _Emails to
                ' _removeEmails while the chip exists; OnUserRemoved moves it back.
                Mailusers.Add(username, username)
                Dim _u As MailUser = _Emails.Find(Function(_email) _email.name = username)
                If Not _u Is Nothing Then _removeEmails.Add(_u)
                _Emails.RemoveAll(Function(_email) _email.name = username)
                For Each txt2 As Control In flp.Controls
                    If TypeOf txt2 Is FlatTextBox Then
                        txt2.Size = New Size(100, 24)
                        ' Stretches the typing box over the rest of the row. With a 500-wide
                        ' panel, the box at Left 300 and a 120-wide chip, it becomes 500 - (300 +
                        ' 120 + 20) = 60; at Left 350 the result 10 is under 50, so it stays 100.
                        txt2.Width = flp.Width - (txt2.Left + mu.Size.Width + 20)
                        If txt2.Width >= 50 Then
                        Else
                            txt2.Size = New Size(100, 24)
                        End If
                        Exit For
                    End If
                Next
            Else
                flp.Controls.Add(txt)
            End If
            UpdateToCcAutoScroll()
            ' Once a panel scrolls and holds more than the chip-plus-box pair, its outer panel
            ' grows to 78 high, and pnlTop and pnlCompose are resized to match.
            If flp.VerticalScroll.Visible = True Then
                If txt.Name.Equals("txtMailUser2") Then
                    If pnlto.Size.Height < 78 AndAlso flp.Controls.Count > 2 Then
                        pnlto.Size = New Size(576, 78)
                        pnlTop.Height = GetPanelTopHeight(False)
                        pnlCompose.Height = pnlTop.Height
                    End If
                End If
                If txt.Name.Equals("txtMailUserCC2") Then
                    If pnlCC.Size.Height < 78 AndAlso flp.Controls.Count > 2 Then
                        pnlCC.Size = New Size(576, 78)
                        pnlTop.Height = GetPanelTopHeight(False)
                        pnlCompose.Height = pnlTop.Height
                    End If
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a name to the CC or To text only when it is not already a whole entry. Wrapping both
    ''' sides with ";" lets the first and last entries match, so adding "bob" to "ann;bob" leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub ChangeUsersInTextbox(ByVal username As String, ByVal cc As Boolean)
        If cc = True Then
            If Not (";" + txtCCusers.Text + ";").Contains(";" + username + ";") Then
                txtCCusers.Text += username + ";"
            End If
        Else
            If Not (";" + txtMailUsers.Text + ";").Contains(";" + username + ";") Then
                txtMailUsers.Text += username + ";"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same commit as tKeyDown for a grid click, but the chip is added before the text is appended.
    ''' An empty grid exits before CurrentRow is read.
    ''' </summary>
    Private Sub Users_click(ByVal txtb As FlatTextBox)
        Try
            If dgvUsers.RowCount = 0 Then Exit Sub

            Dim txtMail As TextBox
            Dim flp As FlowLayoutPanel
            Dim cc As Boolean = False

            If txtb.Name.Equals("txtMailUser2") Then
                flp = FLPanelTo
                txtMail = txtMailUsers
            Else
                cc = True
                flp = FLPanelCC
                txtMail = txtCCusers
            End If
            If Not Strings.Right(txtMail.Text, 1).Equals(";") Then txtMail.Text += ";"

            If (";" + txtMail.Text).Contains(";" & dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentRow.Index).Value & ";") Then
                txtb.TBox.Clear()
                dgvUsers.Visible = False
                txtb.Focus()
            Else
                Dim txtMailUser As String = txtb.TBox.Text
                AddMailUserBox(dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentRow.Index).Value, cc)

                txtMail.Text = txtMail.Text & dgvUsers.Item(Col.TextBefore, dgvUsers.CurrentRow.Index).Value & ";"
                txtb.TBox.Clear()
                txtb.TBox.Focus()
                dgvUsers.Visible = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region


End Class
