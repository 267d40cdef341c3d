' Runs the commands of a form that shows one mail or announcement. It saves an announcement as
' RTF, prints a header plus the body through a second browser control, and handles reply, forward,
' delete and attachment saving. It also checks and sends a reply, then closes the form or shows
' the error once the send-completion callback reports back. It builds menu items for user groups
' and custom groups. Shared fields such as _messageId, _msgid, _files, _fileattach, _rmsg and
' _mailsent, together with IsMail and IsAnnouncement, decide which branch each handler takes.
Imports System.IO
Imports System.Text
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports BELREDOR.Packet

Partial Public Class frmMailDisplay
    Inherits Details
    Implements IMailForm

    ''' <summary>
    ''' Writes the announcement as a small RTF document: a bold header, the date and sender, an
    ''' optional attachment line, then the message text. The closing brace appended at the end
    ''' balances the opening "{\rtf1" group.
    ''' </summary>
    Private Sub tbrSave_Click(sender As Object, e As EventArgs)
        sfdAnnounce.Filter = "RTF Files|*.rtf"
        sfdAnnounce.FilterIndex = 2
        sfdAnnounce.DefaultExt = "*.rtf"
        sfdAnnounce.RestoreDirectory = True
        If sfdAnnounce.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
            Return
        End If
        Dim str As System.Text.StringBuilder = New System.Text.StringBuilder()
        ' PRODUCT_NAME is upper-cased here. The opening brace starts the RTF group that the final
        ' AppendLine("}") closes.
        str.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME.ToUpper() & " ANNOUNCEMENT \b0}\line")
        str.AppendLine("-----------------------------------------------------\line")
        str.AppendLine("\b Date: \b0")
        str.AppendLine(Me._receiveddate & "\line")
        str.AppendLine("\b Announcement From: \b0")
        ' With attachments, the sender ends with \line and the file list ends the paragraph with
        ' \par. Without attachments, the sender line itself ends the paragraph.
        If (Me._files <> "") Then
            str.AppendLine(_from + "\line")
            str.Append("\b Files Attached:  \b0 ")
            str.Append(_files + "\par")
        Else
            str.AppendLine(_from + "\par")
        End If
        ' Backslashes and braces in the text are escaped, so it is kept as written.
        str.AppendLine(Me._rmsg.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}"))
        str.AppendLine("}")
        File.WriteAllText(sfdAnnounce.FileName, str.ToString())
    End Sub
    ''' <summary>
    ''' Builds an HTML header from either mail or announcement fields, puts it into the WebPrint
    ''' browser, appends the displayed body from webrMail, and opens the print dialog. Every field
    ''' value is HTML-encoded so that characters like &lt; or &amp; print literally.
    ''' </summary>
    Private Sub mnuPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        Try
            Dim sb As New StringBuilder

            If IsMail() Then
                sb.AppendLine(String.Format("<div> {0} MAIL <BR>", PRODUCT_NAME.ToUpper()))
            Else
                sb.AppendLine(String.Format("<div> {0} ANNOUNCEMENT <BR>", PRODUCT_NAME.ToUpper()))
            End If
            sb.AppendLine("-----------------------------------------------------<BR>")
            ' Mail headers show date and subject. A sent mail lists every To and CC label as
            ' recipients; a received mail shows only the sender.
            If IsMail() Then
                sb.AppendLine("Date: ")
                sb.AppendLine(System.Net.WebUtility.HtmlEncode(lblSenton1.Text) + "<BR>")
                sb.AppendLine("Subject: ")
                sb.AppendLine(System.Net.WebUtility.HtmlEncode(lblSubjd.Text) + "<BR>")
                Dim strto As String = ""
                If _mailsent Then
                    sb.AppendLine("Mail To: ")
                    For Each lbl As Label In Me.FLPanelUsers.Controls
                        strto &= lbl.Text & ","
                    Next
                    For Each lbl As Label In Me.FLPanelCCUsers.Controls
                        strto &= lbl.Text & ","
                    Next
                    ' Removes the trailing comma left by the loops. For example, "ann,bob,"
                    ' becomes "ann,bob". If neither panel has labels, strto stays "" and nothing
                    ' is cut.
                    If (strto.EndsWith(",")) Then
                        strto = Mid(strto.Trim(), 1, strto.Length - 1)
                    End If
                Else
                    sb.AppendLine("Mail From: ")
                    strto = lblSender.Text
                End If
                strto = System.Net.WebUtility.HtmlEncode(strto)
                If (Me._files <> "") Then
                    sb.AppendLine(strto & "<BR>")
                    sb.Append("Files Attached: ")
                    ' Strings.Left drops the final character of _files before display. The same is
                    ' done to _fileattach below.
                    sb.Append(System.Net.WebUtility.HtmlEncode(Strings.Left(_files, _files.Length - 1)) + "<BR><BR><div>")
                Else
                    sb.AppendLine(strto & "<BR>")
                End If
            Else
                sb.AppendLine("Date: ")
                sb.AppendLine(System.Net.WebUtility.HtmlEncode(CStr(Me._receiveddate)) & "<BR>")
                sb.AppendLine("Announcement From: ")
                ' The announcement branch tests _fileattach rather than _files, so the two fields
                ' are kept separately for mails and announcements.
                If _fileattach <> "" Then
                    sb.AppendLine(System.Net.WebUtility.HtmlEncode(_from) + "<BR>")
                    sb.Append("Files Attached: ")
                    sb.Append(System.Net.WebUtility.HtmlEncode(Strings.Left(_fileattach, (_fileattach.Length - 1))) + "<BR><BR><div>")
                Else
                    sb.AppendLine(System.Net.WebUtility.HtmlEncode(_from) + "<BR><BR><div>")
                End If
            End If
            'if body not loaded,load before print
            If WebPrint.Document Is Nothing Then
                ' When WebPrint has no document yet, it is given a blank styled page. This is
                ' needed because Body.InnerHtml can only be set once a document exists.
                WebPrint.DocumentText = "<html><body style=" & Chr(34) & "margin-top: 3px; overflow: auto;FONT-FAMILY: Segoe UI;font-size:10pt;" & Chr(34) & "></body></html>"
                ' Waits for that page, at most 5 seconds: a browser without an engine never loads it.
                Dim waitUntil As Date = Now.AddSeconds(5)
                ' Pumps messages with DoEvents so the browser can load on the UI thread. The loop
                ' exits on a complete document or after five seconds, whichever comes first.
                Do While (WebPrint.Document Is Nothing OrElse WebPrint.ReadyState <> WebBrowserReadyState.Complete) AndAlso Now < waitUntil
                    Application.DoEvents()
                Loop
            End If
            ' The body is cleared before the new header is written. The mail body is then appended
            ' only when webrMail actually has a loaded body.
            WebPrint.Document.Body.InnerHtml = ""
            WebPrint.Document.Body.InnerHtml = sb.ToString()
            If (Not webrMail.Document Is Nothing) AndAlso (Not webrMail.Document.Body Is Nothing) Then WebPrint.Document.Body.InnerHtml &= webrMail.Document.Body.InnerHtml
            WebPrint.ShowPrintDialog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves an announcement as RTF like tbrSave_Click, but also turns simple HTML into RTF.
    ''' &amp;nbsp; becomes a space, &lt;P&gt; tags are dropped, and each &lt;BR&gt; becomes a \line.
    ''' These replacements are written back into _rmsg, so they persist after the save.
    ''' </summary>
    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        Try
            sfdAnnounce.Filter = "RTF Files|*.rtf"
            sfdAnnounce.FilterIndex = 2
            sfdAnnounce.DefaultExt = "*.rtf"
            sfdAnnounce.RestoreDirectory = True
            If sfdAnnounce.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim str As System.Text.StringBuilder = New System.Text.StringBuilder()
                str.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME + " ANNOUNCEMENT \b0}\line")
                str.AppendLine("-----------------------------------------------------\line")
                str.AppendLine("\b Date: \b0")
                str.AppendLine(Me._receiveddate & "\line")
                str.AppendLine("\b Announcement From: \b0")
                ' Attachment text is cut by one character with Mid. For example, "a.txt;" becomes
                ' "a.txt". A blank or whitespace-only _fileattach skips the attachment line.
                If Not _fileattach.Trim().Equals("") Then
                    str.AppendLine(_from + "\line")
                    str.Append("\b Files Attached:  \b0 ")
                    str.AppendLine(Mid(_fileattach, 1, Len(_fileattach) - 1) + "\line")
                Else
                    str.AppendLine(_from + "\line")
                End If
                _rmsg = _rmsg.Replace("&nbsp;", " ")
                _rmsg = _rmsg.Replace("<P>", "").Replace("</P>", "")
                ' Backslashes and braces in the text are escaped, so it is kept as written.
                Dim rtfText As String = _rmsg.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
                If _rmsg.Contains("<BR>") Then
                    ' Escaping runs before the split and leaves <BR> unchanged. So "a<BR>b"
                    ' becomes the lines "a\line" and "b\line".
                    Dim strarr As String() = rtfText.Replace("<BR>", "|").Split("|"c)
                    For i As Integer = 0 To UBound(strarr)
                        str.AppendLine(strarr(i) + "\line")
                    Next
                Else
                    str.AppendLine(rtfText + "\line")
                End If
                str.AppendLine("}")
                File.WriteAllText(sfdAnnounce.FileName, str.ToString())
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' For an announcement, this opens a chat with the sender and, if that user is found, shows the
    ''' announcement text as a quoted reply. For a mail, it opens frmMailCompose in mode 0 as a
    ''' detail form.
    ''' </summary>
    Private Sub mnuReply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReply.Click
        Try
            If (IsAnnouncement()) Then
                _host.OpenChatWindow(Me.lblSender.Text)
                ' If no user matches the sender label, the chat window is still opened, but no
                ' quoted reply is shown.
                Dim u As UserInfo = UserServices.GetUserByName(Me.lblSender.Text)
                If (Not (u Is Nothing)) Then
                    _host.ShowReplyMessage(u.UserId, Me._messageId, String.Format("{0}: {1}", ChangeLanguageForText("Announcement"), Me._rmsg), Me._receiveddate)
                End If
            Else
                Dim cm As New frmMailCompose(Me, 0)
                _host.ShowDetailForm(cm, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both branches open frmMailCompose in mode 2. An announcement forward is marked by setting
    ''' the compose form's Tag to "A".
    ''' </summary>
    Private Sub mnuForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuForward.Click
        Try
            If IsAnnouncement() Then
                Dim detailform = New frmMailCompose(Me, 2)
                detailform.Tag = "A"
                _host.ShowDetailForm(detailform, False, False)
            Else
                Dim cm As New frmMailCompose(Me, 2)
                _host.ShowDetailForm(cm, False, False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks for confirmation, deletes the record from _tablename in the log database, then removes
    ''' the matching grid row. Finally it closes this form and its tab, keyed "M_" plus _msgid; for
    ''' example, id "X1" closes tab "M_X1".
    ''' </summary>
    Private Sub DeleteMail(ByVal dgv As DataGridView, ByVal mpath As String)
        Try
            If (MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes) Then
                DBHelper.OMLOGDB.DeleteMail(_tablename, _msgid)
                Dim i As Integer
                ' Scans rows from the bottom up, so RemoveAt does not shift rows still to be
                ' visited. Exit For stops after the first row whose cell Tag equals _msgid.
                For i = dgv.Rows.Count - 1 To 0 Step -1

                    If _msgid.Equals(dgv(0, i).Tag) Then

                        If CType(dgv(0, i), MailTextAndImageCell).file.Trim().Equals("") = False Then
                            ' Attachment files on disk are deleted only for received mail
                            ' (_mailsent False). Sent mail keeps its files in mpath.
                            If (_mailsent = False) Then
                                Dim AttachFiles As String() = CType(dgv(0, i), MailTextAndImageCell).file.Split(";"c)
                                ' The file list is split on ";" and the loop stops before the last
                                ' element, so the part after the final semicolon is never deleted.
                                ' Blank names are skipped.
                                For k As Integer = 0 To UBound(AttachFiles) - 1
                                    If AttachFiles(k).Trim.Equals("") = False Then
                                        Func.DeleteFile(mpath + "\" + AttachFiles(k))
                                    End If
                                Next

                            End If
                        End If
                        dgv.Rows.RemoveAt(i)
                        Exit For
                    End If
                Next
                Me.Close()
                _host.CloseTab(String.Format("M_{0}", _msgid), False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the sent grid and sent-mail folder when the sent grid is visible. Otherwise it uses
    ''' the inbox grid and inbox folder.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Try
            If _fMail.dgvMailSent.Visible Then
                Me.DeleteMail(_fMail.dgvMailSent, _mailSentPath)
            Else
                Me.DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets which drop-down menu items are visible before showing the toolbar menu under the arrow
    ''' label. Announcements hide reply-all and delete and use 180×22 items; mails hide save and use
    ''' 100×20 items.
    ''' </summary>
    Private Sub lblDArrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDArrow.Click
        Try
            If IsAnnouncement() Then
                Me.mnuReplyAll.Visible = False
                Me.mnuDelete.Visible = False

                ' The group-announcements item and its separator are hidden first. They are shown
                ' again only when this is not a new announcement and the host's default view is
                ' active.
                Me.mnuGroupAnnouncements.Visible = False
                Me.mnuGroupAnnouncementsSep.Visible = False
                Me.mnuAutoPlayAnnouncement.Visible = False

                'GroupAnnouncements
                If Not Me.IsNewAnnouncement() AndAlso PLUGIN_HOST.GetDefaultView() Then
                    Me.mnuGroupAnnouncements.Checked = PLUGIN_HOST.GetGroupAnnouncement()
                    Me.mnuGroupAnnouncements.Visible = True
                    Me.mnuGroupAnnouncementsSep.Visible = True
                End If

                'AutoPlayAnnouncement 
                Me.mnuAutoPlayAnnouncement.Checked = PLUGIN_HOST.GetAutoPlayAnnouncement()
                Me.mnuAutoPlayAnnouncement.Visible = True

                Me.SetMenuItemSize(180, 22)
            Else
                Me.mnuSave.Visible = False
                Me.SetMenuItemSize(100, 20)
            End If

            Me.mnuToolBar.Show(Me.lblDArrow, New Point(0, 20))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Offers a save dialog for each attachment in turn, prefilled with the item's Name. Each file
    ''' is copied from the path in the item's Tag.
    ''' </summary>
    Private Sub lnkSaveAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSaveAttach.Click
        Dim _strp As String
        For Each a As ListViewItem In Me.lsvFiles.Items
            _strp = a.Tag
            Dim _str As String = Path.GetExtension(_strp)
            Me.sfdMailAttach.Filter = "All files (*.*) |*.*"
            Me.sfdMailAttach.FilterIndex = 2
            Me.sfdMailAttach.RestoreDirectory = True
            Me.sfdMailAttach.FileName = a.Name
            If Me.sfdMailAttach.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Try
                    ' File.Copy is called without overwrite, so an existing target throws and is
                    ' only logged. For announcements, the source file is deleted after a
                    ' successful copy.
                    File.Copy(_strp, Me.sfdMailAttach.FileName)
                    If Not IsMail() Then Func.DeleteFile(_strp)
                Catch ex As Exception
                    LogData(ex)
                End Try
            End If
        Next

    End Sub
    ''' <summary>
    ''' Owner-draws each attachment entry, with the icon taken from imlfiles at the same index as
    ''' the item. This relies on the image list being filled in the same order as the list view.
    ''' </summary>
    Private Sub lsvFiles_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lsvFiles.DrawItem
        Try
            If e.ItemIndex >= 0 Then

                ' On Windows XP, truncated names containing "..." are drawn further right: icon at
                ' +30 and text at +45. Otherwise the icon sits at the left edge and the text at
                ' +20.
                If (IsWindowsXPos AndAlso e.Item.Text.Contains("...")) Then
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images.Item(e.ItemIndex), e.Bounds.Left + 30, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvFiles.Font, New Point(e.Bounds.Left + 45, e.Bounds.Top), lsvFiles.ForeColor, lsvFiles.BackColor, TextFormatFlags.LeftAndRightPadding)
                Else
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images.Item(e.ItemIndex), e.Bounds.Left, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvFiles.Font, New Point(e.Bounds.Left + 20, e.Bounds.Top), lsvFiles.ForeColor, lsvFiles.BackColor, TextFormatFlags.Default)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A left click opens the selected attachment with its associated program when the file exists
    ''' locally. Otherwise DownloadFile is called with the file name. With no selected item, Item(0)
    ''' throws and the exception is logged.
    ''' </summary>
    Private Sub lsvFiles_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lsvFiles.MouseClick
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim filePath As String =
                    Me.lsvFiles.SelectedItems.Item(0).Tag
                Dim fileName As String = Path.GetFileName(filePath)
                If File.Exists(filePath) Then
                    Process.Start(filePath)
                Else
                    DownloadFile(fileName)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only False changes the UI, showing a black "Sending..." status. DoEvents lets that status
    ''' repaint before the caller goes on to send.
    ''' </summary>
    Private Sub TaggleEnableSendButton(ByVal val As Boolean)
        Try
            If val = False Then
                tlpStatus.Visible = True
                lblStatus.ForeColor = Color.Black
                lblStatus.Text = ChangeLanguageForText("Sending...")
            End If
            Application.DoEvents()
        Catch EX As Exception
            LogData(EX)
        End Try
    End Sub
    ''' <summary>
    ''' A null or empty message leaves the status unchanged. Otherwise the text is shown in red.
    ''' </summary>
    Private Sub UpdateErrorStatus(ByVal err As String)
        Try
            If Not String.IsNullOrEmpty(err) Then
                lblStatus.Text = err
                lblStatus.ForeColor = Color.Red
                Me.TaggleEnableSendButton(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the id from the form Tag plus the first dash-separated group of a new GUID, which is
    ''' eight hex characters. A Tag of "A" gives "A" followed by those eight characters.
    ''' </summary>
    Private Sub SetNewMessageID()
        Try
            _messageId = Me.Tag & Guid.NewGuid().ToString().Split("-"c)(0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Recipients are checked before content, so only the first problem is reported. The body
    ''' counts as empty when the browser has no document or body, or when its text is only
    ''' whitespace.
    ''' </summary>
    Private Function IsValidMail() As Boolean
        Dim res As Boolean = True

        Try
            If Me.FLPanelUsers.Controls.Count = 0 AndAlso Me.FLPanelCCUsers.Controls.Count = 0 Then
                MsgBox(ChangeLanguageForText("Please specify recipients!"), vbInformation, PRODUCT_NAME)
                res = False
            ElseIf Me.webrMail.Document Is Nothing OrElse Me.webrMail.Document.Body Is Nothing OrElse String.IsNullOrWhiteSpace(Me.webrMail.Document.Body.InnerText) Then
                MsgBox(ChangeLanguageForText("Message has no content!"), vbInformation, PRODUCT_NAME)
                Me.webrMail.Focus()
                res = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Order matters here: validate, show the sending status, load user keys, stamp _mldate, clear
    ''' _files, then call SendMail. Any exception is logged and its message is shown in the red
    ''' status.
    ''' </summary>
    Private Sub SaveReplyMail()
        Try
            If Not IsValidMail() Then
                Return
            End If
            Me.TaggleEnableSendButton(False)
            Me.GetAllUsersKey()
            Me.GetUserkeys()
            _mldate = Now()
            _files = ""
            Me.SendMail()
        Catch ex As Exception
            LogData(ex)
            Me.UpdateErrorStatus(ex.Message)
        End Try

    End Sub


    'the function is used to handle mail error when process send a mail done
    Private Sub OnAfterMailSent(ByVal messageID As String, ByVal errorMessage As String)
        Try
            ' Callbacks for other messages are ignored. The work is then posted to the UI thread
            ' with BeginInvoke, because the callback may arrive from another thread.
            If messageID <> _messageId Then Return


            BeginInvoke(New MethodInvoker(Sub()

                            ' For sent and unsent mail alike, success closes the form and an error
                            ' shows the message in the status. Only the unsent, non-mail success
                            ' path also removes _messageId from the host's announcement
                            ' collection.
                            If _mailsent Then

                                If String.IsNullOrEmpty(errorMessage) Then
                                    Me.CloseMe()

                                Else
                                    UpdateErrorStatus(errorMessage)
                                End If


                            Else
                                If String.IsNullOrEmpty(errorMessage) Then
                                    If Not IsMail() Then
                                        Me._host.AnnouncementCollection().Remove(Me._messageId)
                                    End If
                                    CloseMe()

                                Else
                                    Me.UpdateErrorStatus(errorMessage)
                                End If
                            End If

                        End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' _isFormClose is set before Close runs, then the form is disposed and the base class closes
    ''' its tab.
    ''' </summary>
    Private Sub CloseMe()
        Try
            Me._isFormClose = True
            Me.Close()
            Me.Dispose(True)
            MyBase.CloseTab()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns an inline CSS string built from the template colour and chat font settings. The "p
    ''' {...}" rule is passed as a format argument because literal braces in the format string would
    ''' be read as placeholders. On an exception, the result is Nothing.
    ''' </summary>
    Public Function GetHtmlHeaderStyle() As String
        Try
            Return String.Format("background-color:#ffffff;margin-top: 0px; line-height: normal; white-space: normal; word-wrap: break-word;overflow: auto;color: {0};text-decoration:{1};font-style:{2};font-weight:{3};FONT-FAMILY:{4};font-size:{5}pt;p {6}", FromColor(Template.FORE_COLOR), CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE, "{line-height: 2pt;}")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The first block maps user groups, sorted by name, to menu items through
    ''' GetToolStripMenuItem. The second block builds one item per custom group. When there are no
    ''' custom groups, it builds a disabled "None" item instead.
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        Try
            If Me.IsDisposed Then Return

            Dim groupItems As List(Of GroupInfo) = UserServices.GetUserGroupsOnly()
            If groupItems IsNot Nothing Then
                Dim ar As ToolStripMenuItem() =
                groupItems.OrderBy(Function(g) g.Groupname).[Select](Function(g) GetToolStripMenuItem(g)).ToArray()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Try

            Dim groups As List(Of CustomGroup) = DBHelper.OMDB.GetCustomGroups()
            If groups Is Nothing OrElse groups.Count = 0 Then
                Dim mnue As New ToolStripMenuItem With {.Name = "None", .Text = "None", .Tag = "None", .Enabled = False}
                AddHandler mnue.Click, AddressOf CustomGroup_click
                AddHandler mnue.MouseEnter, AddressOf ContextMenu_MouseEnter
                AddHandler mnue.MouseLeave, AddressOf ContextMenu_MouseLeave
            End If

            If groups IsNot Nothing Then

                Dim customGroupUsers As List(Of CustomGroupUser) = DBHelper.OMDB.GetCustomGroupUsers()
                Dim friends As List(Of CustomGroupUser)
                Dim groupUserNames As List(Of String) = New List(Of String)()
                For Each group As CustomGroup In groups
                    'materialised grouping
                    friends = customGroupUsers.Where(Function(cgu) cgu.CustomGroupId = group.CustomGroupId).ToList()
                    groupUserNames.Clear()
                    Dim i As Int16 = 0
                    If friends IsNot Nothing Then
                        ' Each member is shown by GroupName, falling back to ServerUserID when
                        ' GroupName is empty. The names are joined with "|" into the item Tag, and
                        ' their count goes in the text; for example, three members give "Team
                        ' (3)".
                        groupUserNames =
                        friends.[Select](Function(cgu) IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName).ToString()).ToList()

                        i = CShort(groupUserNames.Count)
                    End If
                    Dim grp As New ToolStripMenuItem With {
                        .Name = group.CustomGroupName,
                        .Text = group.CustomGroupName & " (" & i & ")",
                        .Tag = String.Join("|", groupUserNames.ToArray())}

                    AddHandler grp.Click, AddressOf CustomGroup_click
                    AddHandler grp.MouseEnter, AddressOf ContextMenu_MouseEnter
                    AddHandler grp.MouseLeave, AddressOf ContextMenu_MouseLeave
                Next
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function GetToolStripMenuItem(ByVal g As GroupInfo) As ToolStripMenuItem
        Try
            ' The item text shows the group name and user count. The name itself goes into the
            ' constructor's name argument, and MyMenuItems_Click is the click handler.
            Dim newContact As New ToolStripMenuItem(g.Groupname & " (" & g.UsersCount & ")", Nothing, AddressOf MyMenuItems_Click, g.Groupname)
            AddHandler newContact.MouseEnter, AddressOf ContextMenu_MouseEnter
            AddHandler newContact.MouseLeave, AddressOf ContextMenu_MouseLeave
            Return newContact
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The disabled "None" item is ignored. _clickcc of 0 adds the group to the To box; any other
    ''' value adds it as CC. The clicked item is then checked.
    ''' </summary>
    Private Sub CustomGroup_click(ByVal sender As Object, ByVal e As EventArgs)

        Dim u As New ListViewItem()
        Dim cc As Boolean = False
        Try

            Dim w As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            If w.Text = "None" Then Return
            If _clickcc = 0 Then
                Me.AddMailUserBox(w.Text, cc)
            Else
                cc = True
                Me.AddMailUserBox(w.Text, cc)
            End If
            w.Checked = True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the form only when CanCloseMe(True) allows it. Before closing, the form is
    ''' removed from the host collection: mail by Key, announcements by both _messageId and Key.
    ''' </summary>
    Private Sub frmMailDisplay_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape AndAlso Me.CanCloseMe(True) Then
            If IsMail() Then
                _host.MailCollection.Remove(MyBase.Key)
            Else
                _host.AnnouncementCollection.Remove(Me._messageId)
                _host.AnnouncementCollection.Remove(MyBase.Key)
            End If
            Me.Close()
            e.Handled = True
        End If
    End Sub
End Class
