' Displays one mail (received or sent) or one announcement, and acts on it from the toolbar. The
' actions are print, save as RTF, reply, forward, delete, and opening or saving attachments. Print
' and Save build their output from the fields that describe the item (_files or _fileattach,
' _from, _receiveddate, _rmsg), so those must be filled before either menu is used. Delete ties
' the database row, the matching grid row, the attachment files and the host tab together through
' _msgid. Sending is asynchronous: SaveReplyMail validates, shows "Sending..." and sends, and
' OnAfterMailSent later matches _messageId on the UI thread to show an error or close the window.
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports System.IO
Imports BELREDOR.Plugin

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details
    Implements IMailForm

    ''' <summary>
    ''' Key of the shown mail: used for the database delete, matched against the Tag of column-0
    ''' cells to find the grid row, and used to build the host tab key "M_" + _msgid.
    ''' </summary>
    Private _msgid As String
    ''' <summary>
    ''' Base folder handed to DeleteMail when the sent-mail grid is the visible one.
    ''' </summary>
    Private _mailSentPath As String

#Region "Init Form"

#Region "Print"
    ''' <summary>
    ''' Builds an HTML header, puts it into the print browser, appends the body of webrMail and
    ''' opens the print dialog, so the printout is the header followed by the displayed message.
    ''' </summary>
    Private Sub mnuPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        Try
            Dim sb As New StringBuilder
            If IsMail() Then
                sb.AppendLine(String.Format("<div> {0} MAIL <BR>", PRODUCT_NAME.ToUpper))
            Else
                sb.AppendLine(String.Format("<div> {0} ANNOUNCEMENT <BR>", PRODUCT_NAME.ToUpper))
            End If
            sb.AppendLine("-----------------------------------------------------<BR>")
            If IsMail() Then
                sb.AppendLine("Date: ")
                sb.AppendLine(System.Net.WebUtility.HtmlEncode(lblSenton1.Text) + "<BR>")
                sb.AppendLine("Subject: ")
                sb.AppendLine(System.Net.WebUtility.HtmlEncode(lblSubjd.Text) + "<BR>")
                Dim usersTo As String = ""
                ' A sent mail lists its recipients (To labels, then CC labels); a received mail
                ' shows only its sender.
                If _mailsent Then
                    sb.AppendLine("Mail To: ")
                    For Each c As Label In FLPanelUsers.Controls
                        usersTo += c.Text + ","
                    Next
                    For Each b As Label In FLPanelCCUsers.Controls
                        usersTo += b.Text + ","
                    Next
                    ' Every name was followed by a comma, so the last one is cut: labels "ann" and
                    ' "bob" give "ann,bob," and then "ann,bob".
                    If usersTo.EndsWith(",") Then
                        usersTo = Mid(usersTo.Trim, 1, usersTo.Length - 1)
                    End If
                Else
                    sb.AppendLine("Mail From: ")
                    usersTo = lblSender.Text
                End If
                ' Strings.Left with _files.Length - 1 drops the final character. It is only
                ' reached when _files is not empty, because a negative length would make Left
                ' throw.
                If _files <> "" Then
                    sb.AppendLine(System.Net.WebUtility.HtmlEncode(usersTo) + "<BR>")
                    sb.Append("Files Attached: ")
                    sb.Append(System.Net.WebUtility.HtmlEncode(Strings.Left(_files, _files.Length - 1)) + "<BR><BR><div>")
                Else
                    sb.AppendLine(System.Net.WebUtility.HtmlEncode(usersTo) + "<BR>")
                End If
            Else
                sb.AppendLine("Date: ")
                sb.AppendLine(_receiveddate + "<BR>")
                sb.AppendLine("Announcement From: ")
                ' Same layout as the mail header, but built from the announcement fields, and the
                ' attachment list comes from _fileattach.
                If _fileattach <> "" Then
                    sb.AppendLine(System.Net.WebUtility.HtmlEncode(_from) + "<BR>")
                    sb.Append("Files Attached: ")
                    sb.Append(System.Net.WebUtility.HtmlEncode(Strings.Left(_fileattach, _fileattach.Length - 1)) + "<BR><BR><div>")
                Else
                    sb.AppendLine(System.Net.WebUtility.HtmlEncode(_from) + "<BR><BR><div>")
                End If
            End If
            ' The print browser has no document until it first loads, so a blank styled body is
            ' loaded first to give Body a target; the wait for it is at most 5 seconds, since a
            ' browser without an engine never loads it.
            If WebPrint.Document Is Nothing Then
                WebPrint.DocumentText = "<html><body style=" + Chr(34) + "margin-top: 3px; overflow: auto;FONT-FAMILY: Segoe UI;font-size:10pt;" + Chr(34) + "></body></html>"
                Dim waitUntil As Date = Now.AddSeconds(5)
                Do While (WebPrint.Document Is Nothing OrElse WebPrint.ReadyState <> WebBrowserReadyState.Complete) AndAlso Now < waitUntil
                    Application.DoEvents()
                Loop
            End If
            ' The body is replaced rather than appended, so a second print does not repeat the
            ' header of the first.
            WebPrint.Document.Body.InnerHtml = ""
            WebPrint.Document.Body.InnerHtml = sb.ToString
            ' Without a loaded document or body in webrMail, only the header is printed.
            If Not webrMail.Document Is Nothing Then
                If Not webrMail.Document.Body Is Nothing Then
                    WebPrint.Document.Body.InnerHtml += webrMail.Document.Body.InnerHtml
                End If
            End If
            WebPrint.ShowPrintDialog()
        Catch ex As Exception
            ' Errors are only logged; the user sees no message and no print dialog opens.
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Save As"
    ''' <summary>
    ''' Writes the announcement as an RTF file; mail windows hide this menu item in lblDArrow_Click.
    ''' </summary>
    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        Try
            sfdAnnounce.Filter = "RTF Files|*.rtf"
            sfdAnnounce.FilterIndex = 2
            sfdAnnounce.DefaultExt = "*.rtf"
            sfdAnnounce.RestoreDirectory = True
            If sfdAnnounce.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim sRTF As New StringBuilder
                ' The RTF group opens with the ANSI code page 1252 header and a bold title, and is
                ' closed by the final "}" appended before the file is written.
                sRTF.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " + PRODUCT_NAME + " ANNOUNCEMENT \b0}\line")
                sRTF.AppendLine("-----------------------------------------------------\line")
                sRTF.AppendLine("\b Date: \b0")
                sRTF.AppendLine(_receiveddate + "\line")
                sRTF.AppendLine("\b Announcement From: \b0")
                ' As in printing, the last character of _fileattach is dropped with Mid(..., Len -
                ' 1).
                If Not _fileattach.Trim.Equals("") Then
                    sRTF.AppendLine(_from + "\line")
                    sRTF.Append("\b Files Attached:  \b0 ")
                    sRTF.AppendLine(Mid(_fileattach, 1, Len(_fileattach) - 1) + "\line")
                Else
                    sRTF.AppendLine(_from + "\line")
                End If
                ' These replacements are written back into _rmsg, so the stripped text is also
                ' what a later Reply sends.
                _rmsg = _rmsg.Replace("&nbsp;", " ")
                _rmsg = _rmsg.Replace("<P>", "").Replace("</P>", "")
                ' Backslashes and braces in the text are escaped, so it is kept as written.
                Dim rtfText As String = _rmsg.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
                ' Only the uppercase "<BR>" splits lines: "Hi<BR>All" becomes the two RTF lines
                ' "Hi\line" and "All\line".
                If _rmsg.Contains("<BR>") Then
                    Dim lines() As String = rtfText.Replace("<BR>", "|").Split("|")
                    For i As Integer = 0 To UBound(lines)
                        sRTF.AppendLine(lines(i) + "\line")
                    Next
                Else
                    sRTF.AppendLine(rtfText + "\line")
                End If
                sRTF.AppendLine("}")

                ' WriteAllText replaces any file already at the chosen path.
                IO.File.WriteAllText(sfdAnnounce.FileName, sRTF.ToString)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Reply"
    ''' <summary>
    ''' For an announcement, opens a chat with the sender and, if the name resolves to a user, posts
    ''' a reply quoting the announcement text with a localized "Announcement:" prefix. For a mail,
    ''' opens a compose form in mode 0 as a detail form.
    ''' </summary>
    Private Sub mnuReply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReply.Click
        Try
            If IsAnnouncement() Then
                _host.OpenChatWindow(lblSender.Text)
                Dim senderInfo As UserInfo = UserServices.GetUserByName(lblSender.Text)
                If senderInfo IsNot Nothing Then
                    _host.ShowReplyMessage(senderInfo.UserId, _messageId, $"{ChangeLanguageForText("Announcement")}: {_rmsg}", _receiveddate)
                End If
            Else
                Dim frmMC As New frmMailCompose(Me, 0)
                _host.ShowDetailForm(frmMC, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Forward"
    Private Sub mnuForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuForward.Click
        Try
            If IsAnnouncement() Then
                ' The "A" Tag tells the compose form that the forwarded item is an announcement;
                ' both branches otherwise use mode 2.
                Dim frmAC As New frmMailCompose(Me, 2)

                frmAC.Tag = "A"
                _host.ShowDetailForm(frmAC, False, False)
            Else
                Dim frmMC As New frmMailCompose(Me, 2)
                _host.ShowDetailForm(frmMC, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' After confirmation, deletes the database row, the attachment files, and the row in the given
    ''' grid, then closes this window and its host tab. When dgv is Nothing, only the database row
    ''' and the received files go.
    ''' </summary>
    Private Sub DeleteMail(ByVal dgv As DataGridView, ByVal mpath As String)
        Try
            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                DBHelper.OMLOGDB.DeleteMail(_tablename, _msgid)
                ' The received files the window shows go with the mail, also where no list shown holds its row.
                If Not _mailsent Then lsvFiles.Items.Cast(Of ListViewItem)().ToList().ForEach(Sub(li) Common.Func.DeleteFile(li.Tag))
                ' If(dgv?.Rows.Count, 0) gives 0 for a missing grid, so the loop does not run. The
                ' search goes bottom-up and stops at the first match.
                For i As Integer = If(dgv?.Rows.Count, 0) - 1 To 0 Step -1
                    If _msgid.Equals(dgv(0, i).Tag) Then
                        With CType(dgv(0, i), MailTextAndImageCell)
                            If Not .file.Trim.Equals("") AndAlso Not _mailsent Then
                                ' The file list ends with ";", so its last split element is empty
                                ' and is skipped by stopping at UBound - 1: "a.txt;b.pdf;" splits
                                ' into three parts and deletes a.txt and b.pdf.
                                Dim filelist() As String = .file.Split(";")
                                For k As Integer = 0 To UBound(filelist) - 1
                                    If Not filelist(k).Trim.Equals("") Then
                                        Common.Func.DeleteFile(mpath + "\" + filelist(k))
                                    End If
                                Next
                            End If
                        End With
                        ' The row is removed only after its files are deleted, because the cell
                        ' holding the file list belongs to that row.
                        dgv.Rows.RemoveAt(i)
                        Exit For
                    End If
                Next
                ' The tab key must match the one the host opened, "M_" plus the same message id.
                Me.Close()
                _host.CloseTab("M_" + _msgid, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Try
            ' The visible grid decides both the folder and the attachment path used for the
            ' delete. A window that popped up before the mail list was made takes the list shown, or none.
            Dim fMail = If(_fMail, TryCast(_host.GetListForm(), frmMail))
            ' With no list form, fMail?.dgvMailSent.Visible is Nothing, which If treats as False,
            ' so the inbox branch runs and receives a Nothing grid.
            If fMail?.dgvMailSent.Visible Then
                DeleteMail(fMail.dgvMailSent, _mailSentPath)
            Else
                DeleteMail(fMail?.dgvMailInbox, _mailInboxPath)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#End Region

#Region "Attachments"

    ''' <summary>
    ''' Adjusts the toolbar menu to the item type, then drops it below the arrow label.
    ''' </summary>
    Private Sub lblDArrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDArrow.Click
        Try
            If IsAnnouncement() Then

                mnuReplyAll.Visible = False
                mnuDelete.Visible = False
                mnuGroupAnnouncements.Visible = False
                mnuGroupAnnouncementsSep.Visible = False
                mnuAutoPlayAnnouncement.Visible = False

                ' Grouping is offered only for an announcement that is not new and when the host
                ' is in its default view; the auto-play toggle is shown for every announcement.
                If Not IsNewAnnouncement() AndAlso PLUGIN_HOST.GetDefaultView() Then
                    mnuGroupAnnouncements.Checked = PLUGIN_HOST.GetGroupAnnouncement
                    mnuGroupAnnouncements.Visible = True
                    mnuGroupAnnouncementsSep.Visible = True
                End If

                mnuAutoPlayAnnouncement.Checked = PLUGIN_HOST.GetAutoPlayAnnouncement
                mnuAutoPlayAnnouncement.Visible = True

                ' Announcement entries get larger items (180x22) than mail entries (100x20).
                Me.SetMenuItemSize(180, 22)
            Else
                mnuSave.Visible = False
                Me.SetMenuItemSize(100, 20)
            End If
            mnuToolBar.Show(lblDArrow, New Point(0, 20))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Offers one save dialog per attachment in list order, and cancelling skips only that file. A
    ''' copy error, such as an existing target (File.Copy does not overwrite), is logged and the
    ''' loop goes on.
    ''' </summary>
    Private Sub lnkSaveAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSaveAttach.Click
        For Each itm As ListViewItem In lsvFiles.Items
            Dim filePath As String = itm.Tag
            Dim ext As String = IO.Path.GetExtension(filePath)
            sfdMailAttach.Filter = "All files (*.*) |*.*"
            sfdMailAttach.FilterIndex = 2
            sfdMailAttach.RestoreDirectory = True
            sfdMailAttach.FileName = itm.Name
            If sfdMailAttach.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    IO.File.Copy(filePath, sfdMailAttach.FileName)
                    ' For announcements, the source file is deleted after a successful copy, so
                    ' the save moves it.
                    If Not IsMail() Then
                        Common.Func.DeleteFile(filePath)
                    End If
                Catch ex As Exception
                    LogData(ex)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Owner-draws each attachment row: the icon is taken from imlfiles at the same index as the
    ''' item, and the text is drawn to its right.
    ''' </summary>
    Private Sub lsvFiles_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lsvFiles.DrawItem
        Try
            If e.ItemIndex >= 0 Then
                ' On Windows XP, names shortened with "..." are drawn further right (icon at +30,
                ' text at +45) than other names (icon at 0, text at +20).
                If IsWindowsXPos AndAlso e.Item.Text.Contains("...") Then
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left + 30, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, Me.lsvFiles.Font, New Point(e.Bounds.Left + 45, e.Bounds.Top), Me.lsvFiles.ForeColor, Me.lsvFiles.BackColor, TextFormatFlags.LeftAndRightPadding)
                Else
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, Me.lsvFiles.Font, New Point(e.Bounds.Left + 20, e.Bounds.Top), Me.lsvFiles.ForeColor, Me.lsvFiles.BackColor, TextFormatFlags.Default)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A left click opens the first selected attachment with its associated program if the file
    ''' exists locally, and otherwise downloads it by file name. With nothing selected, Item(0)
    ''' throws and the error is logged.
    ''' </summary>
    Private Sub lsvFiles_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lsvFiles.MouseClick
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim filename As String = lsvFiles.SelectedItems.Item(0).Tag
                Dim txt As String = IO.Path.GetFileName(filename)

                If IO.File.Exists(filename) Then
                    Process.Start(filename)
                Else
                    DownloadFile(txt)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Outbox"

    ''' <summary>
    ''' Only False changes the display, showing the black "Sending..." status. DoEvents lets that
    ''' label repaint before the synchronous work that follows in SaveReplyMail.
    ''' </summary>
    Private Sub TaggleEnableSendButton(ByVal isEnabled As Boolean)
        Try
            If Not isEnabled Then
                tlpStatus.Visible = True
                lblStatus.ForeColor = Color.Black
                lblStatus.Text = ChangeLanguageForText("Sending...")
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' An empty error text leaves the status untouched, which is how OnAfterMailSent tells success
    ''' from failure.
    ''' </summary>
    Private Sub UpdateErrorStatus(ByVal errorText As String)
        Try
            If Not String.IsNullOrEmpty(errorText) Then
                lblStatus.Text = errorText
                lblStatus.ForeColor = Color.Red
                TaggleEnableSendButton(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Mail Send"
    ''' <summary>
    ''' Tag followed by the first group of a new GUID: a Tag of "X" and a GUID of "3f2a9c1b-..."
    ''' give "X3f2a9c1b". OnAfterMailSent compares callbacks with this id.
    ''' </summary>
    Private Sub SetNewMessageID()
        Try
            _messageId = Me.Tag & Guid.NewGuid.ToString.Split("-")(0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks recipients first, then body text; only the first failure is reported. If a check
    ''' itself throws, the result stays True.
    ''' </summary>
    Private Function IsValidMail() As Boolean
        Dim result As Boolean = True
        Try
            If FLPanelUsers.Controls.Count = 0 AndAlso FLPanelCCUsers.Controls.Count = 0 Then
                MsgBox(ChangeLanguageForText("Please specify recipients!"), MsgBoxStyle.Information, PRODUCT_NAME)
                result = False
            ElseIf webrMail.Document Is Nothing OrElse webrMail.Document.Body Is Nothing OrElse String.IsNullOrWhiteSpace(webrMail.Document.Body.InnerText) Then
                MsgBox(ChangeLanguageForText("Message has no content!"), MsgBoxStyle.Information, PRODUCT_NAME)
                webrMail.Focus()
                result = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Order matters: validate, show the sending status, gather the user keys, stamp _mldate, clear
    ''' _files, then send. Any exception is shown in red in the status line.
    ''' </summary>
    Private Sub SaveReplyMail()
        Try
            If Not IsValidMail() Then
                Exit Sub
            End If
            TaggleEnableSendButton(False)
            GetAllUsersKey()
            GetUserkeys()
            _mldate = Now
            _files = ""
            Dim isM As Boolean
            isM = IsMail()
            SendMail()
        Catch ex As Exception
            LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Callbacks for other messages are ignored. The work is marshalled to the UI thread with
    ''' BeginInvoke, and a callback with no error closes the window.
    ''' </summary>
    Private Sub OnAfterMailSent(ByVal messageID As String, ByVal errorMessage As String)
        Try
            If messageID <> _messageId Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 UpdateErrorStatus(errorMessage)
                                                 If String.IsNullOrEmpty(errorMessage) Then
                                                     CloseMe()
                                                 End If
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' _isFormClose is set before Close so close handling can tell a programmatic close; the form
    ''' is then disposed and its tab closed.
    ''' </summary>
    Private Sub CloseMe()
        Try
            _isFormClose = True
            Me.Close()
            Me.Dispose(True)
            MyBase.CloseTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The "p {line-height: 2pt;}" rule is passed as an argument because braces written in the
    ''' format string would be read as placeholders. Colour and font come from the template and chat
    ''' settings.
    ''' </summary>
    Public Function GetHtmlHeaderStyle() As String Implements IMailForm.GetHtmlHeaderStyle
        Try
            Return String.Format("background-color:#ffffff;margin-top: 0px; line-height: normal; white-space: normal; word-wrap: break-word;overflow: auto;color: {0};text-decoration:{1};font-style:{2};font-weight:{3};FONT-FAMILY:{4};font-size:{5}pt;p {6}", FromColor(Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE, "{line-height: 2pt;}")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Stops if the form is already disposed. Builds menu items for the user groups (sorted by
    ''' name), and for custom groups, each labelled "Name (count)"; a disabled "None" item is made
    ''' when there are no custom groups.
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        Try
            If Me.IsDisposed Then Return

            Dim usergroups As List(Of GroupInfo) = UserServices.GetUserGroupsOnly()

            If usergroups IsNot Nothing Then
                usergroups.OrderBy(Function(g) g.Groupname).Select(Function(g) GetToolStripMenuItem(g)).ToArray()

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Dim customgroupusers As List(Of CustomGroupUser)
        Try
            Dim lstCustomGroups As List(Of CustomGroup) = DBHelper.OMDB.GetCustomGroups

            If lstCustomGroups Is Nothing OrElse lstCustomGroups.Count = 0 Then
                Dim mnu As ToolStripMenuItem = New ToolStripMenuItem() With {.Name = "None", .Text = "None", .Tag = "None", .Enabled = False}
                AddHandler mnu.Click, AddressOf CustomGroup_click
                AddHandler mnu.MouseEnter, AddressOf ContextMenu_MouseEnter
                AddHandler mnu.MouseLeave, AddressOf ContextMenu_MouseLeave
            End If
            If lstCustomGroups IsNot Nothing Then
                Dim allcustomgroupusers = DBHelper.OMDB.GetCustomGroupUsers()
                Dim users As List(Of String) = New List(Of String)

                For Each custGroup As CustomGroup In lstCustomGroups
                    ' All membership rows are read once, then filtered per group by CustomGroupID.
                    customgroupusers = allcustomgroupusers.Where(Function(x) x.CustomGroupID = custGroup.CustomGroupID).ToList()
                    users.Clear()
                    Dim userCount As Int16 = 0
                    If customgroupusers IsNot Nothing Then
                        ' Each member is named by GroupName when set, otherwise by ServerUserID:
                        ' members (GroupName "", ServerUserID "u1") and (GroupName "Sales") give
                        ' the Tag "u1|Sales" and the text "Team (2)".
                        users = customgroupusers.Select(Function(cgu) IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString).ToList()
                        userCount = users.Count
                    End If
                    Dim groupMenu As ToolStripMenuItem = New ToolStripMenuItem() With {.Name = custGroup.CustomGroupName, .Text = custGroup.CustomGroupName & " (" & userCount & ")", .Tag = String.Join("|", users.ToArray)}
                    AddHandler groupMenu.Click, AddressOf CustomGroup_click
                    AddHandler groupMenu.MouseEnter, AddressOf ContextMenu_MouseEnter
                    AddHandler groupMenu.MouseLeave, AddressOf ContextMenu_MouseLeave
                Next

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The item's name is the group name, and clicks go to MyMenuItems_Click.
    ''' </summary>
    Private Function GetToolStripMenuItem(g As GroupInfo) As ToolStripMenuItem
        Try
            Dim mnuGroup As New ToolStripMenuItem(g.Groupname & " (" & g.UsersCount & ")", Nothing, New EventHandler(AddressOf MyMenuItems_Click), g.Groupname)
            AddHandler mnuGroup.MouseEnter, AddressOf ContextMenu_MouseEnter
            AddHandler mnuGroup.MouseLeave, AddressOf ContextMenu_MouseLeave
            Return mnuGroup
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Adds the clicked group, by its menu text, to the To box when _clickcc is 0 and to the CC box
    ''' otherwise, then checks the item; the "None" entry does nothing.
    ''' </summary>
    Private Sub CustomGroup_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim mUser As ListViewItem = New ListViewItem
        Dim isCC As Boolean = False
        Try
            Dim menutemp As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            Dim strUsers As String
            If menutemp.Text = "None" Then Exit Sub

            If _clickcc = 0 Then
                AddMailUserBox(menutemp.Text, isCC)
            Else
                isCC = True
                AddMailUserBox(menutemp.Text, isCC)
            End If
            menutemp.Checked = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes only when CanCloseMe(True) agrees. A mail is removed from the host's mail
    ''' collection by Key; an announcement is removed under both _messageId and Key, since either
    ''' may be the stored key.
    ''' </summary>
    Private Sub frmMailDisplay_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            If Me.CanCloseMe(True) Then
                If IsMail() Then
                    _host.MailCollection.Remove(MyBase.Key)
                Else
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(MyBase.Key)
                End If
                Me.Close()
                e.Handled = True
            End If
        End If
    End Sub


#Region "Properties"
#End Region

End Class
