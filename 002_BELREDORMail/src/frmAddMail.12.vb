' Handles the recipient, attachment, countdown and toolbar actions of the mail and announcement
' details form. Recipients chosen in the user selector, in the department menu items or through
' the all-users item are written to the To or CC text box, with _clickcc choosing which. Each of
' these also rebuilds the MailUsers boxes in the matching flow panel and keeps Mailusers cleared
' to match. Attachments come from an open-file dialog into lsvAttach, with icons in imlfiles, and
' lsvFiles is owner-drawn from that image list by item index. Save, print, reply, forward and
' delete act on the shown message through the _fMail grids, the plugin host and the database
' helper, and a timer closes the form once _stoptime passes.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.File
Imports BELREDOR.User
Imports System.Drawing.Drawing2D

#End Region

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

#Region "Events"

#Region "In-Page Control Events"
    ''' <summary>
    ''' On selected users to add, call the api function to enter their names respectively into the list box
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            Dim users() As String
            Dim bCC As Boolean = False
            EditMail = True
            If Mailusers.Contains(_allUsers(0)) Then
                Mailusers.Remove(_allUsers(0))
            End If
            If Mailusers.Contains(_allUsers(1)) Then
                Mailusers.Remove(_allUsers(1))
            End If
            Dim fTo As FlowLayoutPanel
            ' A _clickcc of 0 sends the selection to the To field and FLPanelTo. Any other value
            ' sends it to CC and FLPanelCC and sets bCC for AddMailUserBox.
            If _clickcc = 0 Then
                txtMailUsers.Tag = userKeys
                txtMailUsers.Text = displayNames
                fTo = FLPanelTo
            Else
                txtCCusers.Tag = userKeys
                txtCCusers.Text = displayNames
                fTo = FLPanelCC
                bCC = True
            End If
            users = Split(displayNames, ";")
            ' Walks backwards so that removing a control does not shift the indices still to be
            ' visited. Only MailUsers boxes are removed and disposed; other controls in the panel
            ' stay.
            For i As Integer = fTo.Controls.Count - 1 To 0 Step -1
                If TypeOf fTo.Controls.Item(i) Is MailUsers Then
                    Dim c As Control = fTo.Controls.Item(i)
                    fTo.Controls.Remove(c)
                    c.Dispose()
                End If
            Next
            Mailusers.Clear()
            ' An empty key string means nothing was selected. The panel is left empty and focus
            ' moves to the input box, without disposing fSelectUsers.
            If userKeys.Equals("") Then
                If bCC Then
                    txtMailUserCC2.Focus()
                Else
                    txtMailUser2.Focus()
                End If
                Return
            End If
            ' Adds one box per name from displayNames split on ';'. For example, 'Ann;Raj' gives
            ' two boxes in the chosen panel.
            For k As Integer = 0 To UBound(users)
                AddMailUserBox(users(k), bCC)
            Next
            If bCC Then
                txtMailUserCC2.Focus()
            Else
                txtMailUser2.Focus()
            End If
            ' The selector form is released only after a non-empty selection has been applied.
            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle click event for removing departments if department already added
    ''' </summary>
    Private Sub RemoveDepartment(fpnl As FlowLayoutPanel, mnutext As String)
        Try
            ' Scans from the end and closes the first MailUsers box whose label text equals
            ' mnutext exactly, then stops, so an earlier box with the same label stays.
            For i As Integer = fpnl.Controls.Count - 1 To 0 Step -1
                If TypeOf fpnl.Controls.Item(i) Is MailUsers Then
                    Dim mu As MailUsers = fpnl.Controls.Item(i)
                    If mu.lblUserName.Text.Equals(mnutext) Then
                        mu.CloseUser()
                        Return
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispaly user departments in relevant textboxes
    ''' </summary>
    Private Sub MyMenuItems_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim tsm As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            Dim isCC As Boolean = False
            ' A department already present as ';name;' in the To or CC text acts as a toggle off
            ' and its box is removed. The text box string itself is not changed on this path.
            If txtMailUsers.Text.Contains(";" & tsm.Text & ";") Then
                RemoveDepartment(FLPanelTo, tsm.Text)
            ElseIf txtCCusers.Text.Contains(";" & tsm.Text & ";") Then
                RemoveDepartment(FLPanelCC, tsm.Text)
            Else
                If _clickcc = 0 Then
                    ' Makes sure a separator is in place before appending. For example, 'Sales'
                    ' becomes 'Sales;' and then 'Sales;HR;', so the name ends up wrapped in
                    ' semicolons for the check above.
                    If Not Strings.Right(txtMailUsers.Text, 1).Equals(";") Then
                        txtMailUsers.Text &= ";"
                    End If
                    txtMailUsers.Text &= tsm.Text & ";"
                    AddMailUserBox(tsm.Text, isCC)
                    txtMailUser2.Focus()
                Else
                    If Not Strings.Right(txtCCusers.Text, 1).Equals(";") Then
                        txtCCusers.Text &= ";"
                    End If
                    isCC = True
                    txtCCusers.Text &= tsm.Text & ";"
                    AddMailUserBox(tsm.Text, isCC)
                    txtMailUserCC2.Focus()
                End If
                ' Checked is set only on the add path; the remove path above leaves the menu
                ' item's Checked state unchanged.
                tsm.Checked = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "clickevent"

    ''' <summary>
    ''' Handle click event for the all users menu item to add all users
    ''' </summary>
    Private Sub mnuAllusers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAllusers.Click
        Try
            ' The clicked item's caption is used as the all-users value written to the text box
            ' and its tag.
            AddAllUsers(CType(sender, ToolStripMenuItem).Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes and disposes every MailUsers box in flp, walking backwards so index shifts do not
    ''' skip a control. Other controls, such as the input box, stay.
    ''' </summary>
    Private Sub RemoveAddedUsers(flp As FlowLayoutPanel)
        Try
            For i As Integer = flp.Controls.Count - 1 To 0 Step -1
                If TypeOf flp.Controls.Item(i) Is MailUsers Then
                    Dim c As Control = flp.Controls.Item(i)
                    flp.Controls.Remove(c)
                    c.Dispose()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Call the add all user api to add all users
    ''' </summary>
    Private Sub AddAllUsers(allUser As String)
        Try
            Dim bCC As Boolean = False
            Dim fp As FlowLayoutPanel
            ' Returns early when the target field already holds the all-users entry, so the panels
            ' are not rebuilt again.
            If _clickcc = 0 Then
                If IsContiainAllUsers(txtMailUsers.Text) Then
                    Return
                End If
                ' All users replaces the whole To list and clears the CC field, and the CC branch
                ' does the reverse, so the entry ends up in only one field.
                txtMailUsers.Text = allUser
                txtMailUsers.Tag = allUser
                txtMailUser2.Focus()
                fp = FLPanelTo
                txtCCusers.Text = String.Empty
                txtCCusers.Tag = String.Empty
            Else
                If IsContiainAllUsers(txtCCusers.Text) Then
                    Return
                End If
                bCC = True
                txtCCusers.Text = allUser
                txtCCusers.Tag = allUser
                txtMailUserCC2.Focus()
                fp = FLPanelCC
                txtMailUsers.Text = String.Empty
                txtMailUsers.Tag = String.Empty
            End If
            ' Both panels are emptied, not only the target one, to match the cleared opposite
            ' field.
            RemoveAddedUsers(FLPanelTo)
            RemoveAddedUsers(FLPanelCC)
            Mailusers.Clear()
            EditMail = True
            AddMailUserBox(allUser, bCC)

            ' If the target panel shows no vertical scrollbar and the To panel has grown to 50
            ' pixels or more, it shrinks back to 576 by 28. If that shrink makes the scrollbar
            ' appear, the panel is set to 55 instead; otherwise pnlTop is recomputed through
            ' GetPanelTopHeight(False).
            If Not IsVScrollVisible(fp.Handle) Then
                If Not bCC Then
                    If Me.pnlto.Size.Height >= 50 Then
                        Me.pnlto.Size = New Size(576, 28)
                        If IsVScrollVisible(fp.Handle) Then
                            Me.pnlto.Size = New Size(576, 55)
                        Else
                            Me.pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            End If

            ' Runs the same shrink-and-check steps for the CC panel. bCC decides which of the two
            ' blocks can act.
            If Not IsVScrollVisible(fp.Handle) Then
                If bCC Then
                    If Me.pnlCC.Size.Height >= 50 Then
                        Me.pnlCC.Size = New Size(576, 28)
                        If IsVScrollVisible(fp.Handle) Then
                            Me.pnlCC.Size = New Size(576, 55)
                        Else
                            Me.pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            End If

            'Unchecks the All Departments after selecting All Users
            UnCheckAllDepartments()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "Functions"

    ''' <summary>
    ''' Frees a native icon handle. Icon.FromHandle does not take ownership of the handle, so
    ''' disposing the Icon alone would leave the handle allocated.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Case-insensitive comparison through String.Compare with ignoreCase set to True. Two Nothing
    ''' values compare as equal.
    ''' </summary>
    Private Function IsStringEqual(ByVal tagText As String, ByVal tagType As String) As Boolean
        If String.Compare(tagText, tagType, True) <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs an MSHTML editing command on the range only when the range exists and the command is
    ''' both supported and currently enabled; otherwise it does nothing. Any COM error is logged.
    ''' </summary>
    Private Sub ExecuteCommandRange(range As IHTMLTxtRange, ByVal command As String, ByVal data As Object)
        Try
            If range IsNot Nothing Then
                If range.queryCommandSupported(command) AndAlso range.queryCommandEnabled(command) Then
                    range.execCommand(command, False, data)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle click event for the attach toolbar item
    ''' </summary>
    Private Sub tbrAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrAttach.Click
        AttachFile()
    End Sub

    Private Sub AttachFile()
        Try
            With ofdMail
                .Title = ChangeLanguageForText("Select file to send")
                .RestoreDirectory = True
                .Multiselect = True
                .FileName = ""
                ' Multiselect lets one dialog add several files, and nothing is added unless the
                ' user confirms with OK.
                Dim ds As DialogResult = .ShowDialog()
                lsvAttach.Scrollable = True
                Dim ict16 As Icon
                If ds = Windows.Forms.DialogResult.OK Then
                    For Each fl As String In .FileNames
                        EditMail = True
                        Dim sb As New StringBuilder(fl)
                        Dim hIcon As IntPtr
                        Dim hIcon16 As UShort
                        ' The icon handle from ExtractAssociatedIcon is wrapped and added to
                        ' imlfiles under the key 'icn' plus the current item count. Both the
                        ' wrapper and the native handle are then released.
                        hIcon = ExtractAssociatedIcon(Handle, sb, hIcon16)
                        ict16 = System.Drawing.Icon.FromHandle(hIcon)
                        imlfiles.Images.Add("icn" & lsvAttach.Items.Count, ict16)
                        ict16.Dispose()
                        DestroyIcon(hIcon)
                        ' Duplicates are found by file name alone, through the item Name key, so
                        ' the same name from two folders is listed once.
                        If lsvAttach.Items.Find(Path.GetFileName(fl), False).Count = 0 Then
                            Dim fi As String = TrimFile(Path.GetFileName(fl))
                            ' The shown text comes from TrimFile, while Tag keeps the full path
                            ' and Name keeps the plain file name used by the duplicate check.
                            Dim lsvItem As ListViewItem = Me.lsvAttach.Items.Add(fi, fi, "icn" & lsvAttach.Items.Count)
                            lsvItem.Tag = Path.GetDirectoryName(fl) & "\" & Path.GetFileName(fl)
                            lsvItem.Name = Path.GetFileName(fl)
                        End If
                    Next
                    pnlAttach.Visible = True
                    ' After the list changes, the attachment area is resized and pnlCompose takes
                    ' pnlTop's height.
                    Adjustfilespace()
                    pnlCompose.Height = pnlTop.Height
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tests the WS_VSCROLL bit of the window style read through GetWindowLong with GWL_STYLE. The
    ''' bit is set while the window shows its vertical scrollbar.
    ''' </summary>
    Public Function IsVScrollVisible(ByVal Hwnd As Long) As Boolean
        If ((GetWindowLong(Hwnd, GWL_STYLE) And WS_VSCROLL) = WS_VSCROLL) Then
            IsVScrollVisible = True
        Else
            IsVScrollVisible = False
        End If
    End Function

    ''' <summary>
    ''' Same style-bit test, this time for WS_HSCROLL.
    ''' </summary>
    Public Function IsHScrollVisible(ByVal Hwnd As Long) As Boolean
        IsHScrollVisible = ((GetWindowLong(Hwnd, GWL_STYLE) And WS_HSCROLL) <> 0)
    End Function

    Private Sub tbrDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Deletes from whichever grid is active: the sent grid and path when that grid is visible,
        ' the inbox grid and path otherwise.
        If _fMail.dgvMailSent.Visible Then
            _fMail.DeleteMail(_fMail.dgvMailSent, _mailSentPath)
        Else
            _fMail.DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
        End If
    End Sub

    Private Sub tmraClose_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmraClose.Tick
        ' On Error Resume Next makes a failing statement in the tick be skipped rather than raise
        ' an error.
        On Error Resume Next
        Dim tsec As Long, tmin As Long, thr As Long
        Dim ndtime As DateTime = Now
        ' Once _stoptime has passed, the timer is switched off before the form closes, so the
        ' closing steps run only once.
        If ndtime > _stoptime Then
            tbrlbltmr.Text = "0:00:00"
            tbrlbltmr.Text = "Closing..."
            tmraClose.Enabled = False
            Me.Close()
            CloseTab()
        Else
            ' Splits the remaining seconds into h:mm:ss. For example, 3725 seconds gives 62
            ' minutes and 5 seconds, then 1 hour and 2 minutes, shown as 1:02:05.
            tsec = DateDiff("s", ndtime, _stoptime)
            tmin = tsec \ 60
            tsec = tsec - (tmin * 60)
            thr = tmin \ 60
            tmin = tmin - thr * 60
            tbrlbltmr.Text = Format(thr, "") & ":" & Format(tmin, "00") & ":" & Format(tsec, "00")
        End If
    End Sub

    Private Sub tbrPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrPause.Click
        Try
            ' A countdown already showing zero while running cannot be paused.
            If tbrlbltmr.Text = "0:00:00" AndAlso tmraClose.Enabled Then
                Return
            End If
            ' Pausing only stops the timer; the label keeps the remaining time for a later resume.
            If tmraClose.Enabled Then
                tmraClose.Enabled = False
                tbrPause.Image = My.Resources.Play
                tbrPause.ToolTipText = "Play"
            Else
                tbrPause.Image = My.Resources.Pause
                tbrPause.ToolTipText = "Pause"
                ' Resuming parses the label as h:mm:ss and sets _stoptime to now plus that
                ' remainder. For example, '0:04:30' gives a stop time four and a half minutes
                ' after the click.
                Dim strTime() As String = Split(tbrlbltmr.Text, ":")
                _hours = CLng(strTime(0))
                _minutes = CLng(strTime(1))
                _seconds = CLng(strTime(2))
                _stoptime = Now
                _stoptime = DateAdd("h", _hours, _stoptime)
                _stoptime = DateAdd("n", _minutes, _stoptime)
                _stoptime = DateAdd("s", _seconds, _stoptime)
                tmraClose.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub tbrSave_Click(sender As Object, e As EventArgs)
        ' Writes a small RTF file: a bold header with the product name, then the date and sender,
        ' an attachment line only when _files is not empty, then the message text.
        sfdAnnounce.Filter = "RTF Files|*.rtf"
        sfdAnnounce.FilterIndex = 2
        sfdAnnounce.DefaultExt = "*.rtf"
        sfdAnnounce.RestoreDirectory = True
        If sfdAnnounce.ShowDialog() = DialogResult.OK Then
            Dim sb As New StringBuilder()
            sb.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME.ToUpper() & " ANNOUNCEMENT \b0}\line")
            sb.AppendLine("-----------------------------------------------------\line")
            sb.AppendLine("\b Date: \b0")
            sb.AppendLine(_receiveddate & "\line")
            sb.AppendLine("\b Announcement From: \b0")
            If _files <> "" Then
                sb.AppendLine(_from & "\line")
                sb.Append("\b Files Attached:  \b0 ")
                sb.Append(_files & "\par")
            Else
                sb.AppendLine(_from & "\par")
            End If
            ' Backslashes are escaped before braces, so the backslashes added in front of braces
            ' are not doubled again. Unescaped braces or backslashes would be read as RTF groups
            ' or control words.
            sb.AppendLine(_rmsg.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}"))
            sb.AppendLine("}")
            System.IO.File.WriteAllText(sfdAnnounce.FileName, sb.ToString())
        End If
    End Sub

    Private Sub mnuPrint_Click(sender As Object, e As EventArgs) Handles mnuPrint.Click
        Try
            Dim strMail As New StringBuilder
            ' The header wording differs for mail and announcements. Either way it is plain HTML
            ' placed ahead of the message body taken from webrMail.
            If IsMail() Then
                strMail.AppendLine(String.Format("<div> {0} MAIL <BR>", PRODUCT_NAME.ToUpper()))
            Else
                strMail.AppendLine(String.Format("<div> {0} ANNOUNCEMENT <BR>", PRODUCT_NAME.ToUpper()))
            End If
            strMail.AppendLine("-----------------------------------------------------<BR>")
            If IsMail() Then
                strMail.AppendLine("Date: ")
                strMail.AppendLine(lblSenton1.Text & "<BR>")
                strMail.AppendLine("Subject: ")
                strMail.AppendLine(lblSubjd.Text & "<BR>")
                Dim mailFrom As String = ""
                ' For a sent mail, recipients are read from the labels in both recipient panels,
                ' joined with commas, and the last comma is cut off. For a received mail, the
                ' sender label is used instead.
                If _mailsent Then
                    strMail.AppendLine("Mail To: ")
                    ' Every control in both recipient panels is cast to Label. Any other control
                    ' type throws, and the handler below logs the error and ends printing.
                    For Each uh As Label In FLPanelUsers.Controls
                        mailFrom &= uh.Text & ","
                    Next
                    For Each uh As Label In FLPanelCCUsers.Controls
                        mailFrom &= uh.Text & ","
                    Next
                    If mailFrom.EndsWith(",") Then
                        mailFrom = Mid(mailFrom.Trim, 1, mailFrom.Length - 1)
                    End If
                Else
                    strMail.AppendLine("Mail From: ")
                    mailFrom = lblSender.Text
                End If
                If _files <> "" Then
                    strMail.AppendLine(mailFrom & "<BR>")
                    strMail.Append("Files Attached: ")
                    ' Strings.Left drops the last character of _files, so 'a.txt;b.txt;' prints as
                    ' 'a.txt;b.txt'. An empty _files never reaches this line because of the check
                    ' above.
                    strMail.Append(Strings.Left(_files, _files.Length - 1) & "<BR><BR><div>")
                Else
                    strMail.AppendLine(mailFrom & "<BR>")
                End If
            Else
                strMail.AppendLine("Date: ")
                strMail.AppendLine(_receiveddate & "<BR>")
                strMail.AppendLine("Announcement From: ")
                If _fileattach <> "" Then
                    strMail.AppendLine(_from & "<BR>")
                    strMail.Append("Files Attached: ")
                    strMail.Append(Strings.Left(_fileattach, _fileattach.Length - 1) & "<BR><BR><div>")
                Else
                    strMail.AppendLine(_from & "<BR><BR><div>")
                End If
            End If
            ' The print browser's body is reset, filled with the header, and then given the
            ' displayed message body before the print dialog opens.
            WebPrint.Document.Body.InnerHtml = ""
            WebPrint.Document.Body.InnerHtml = strMail.ToString()
            WebPrint.Document.Body.InnerHtml &= webrMail.Document.Body.InnerHtml
            WebPrint.ShowPrintDialog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        Try
            sfdAnnounce.Filter = "RTF Files|*.rtf"
            sfdAnnounce.FilterIndex = 2
            sfdAnnounce.DefaultExt = "*.rtf"
            sfdAnnounce.RestoreDirectory = True
            If sfdAnnounce.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim sb As New StringBuilder()
                sb.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME & " ANNOUNCEMENT \b0}\line")
                sb.AppendLine("-----------------------------------------------------\line")
                sb.AppendLine("\b Date: \b0")
                sb.AppendLine(_receiveddate & "\line")
                sb.AppendLine("\b Announcement From: \b0")
                ' The attachment list loses its last character through Mid before output, the same
                ' trimming as in printing.
                If Not _fileattach.Trim.Equals("") Then
                    sb.AppendLine(_from & "\line")
                    sb.Append("\b Files Attached:  \b0 ")
                    sb.AppendLine(Mid(_fileattach, 1, Len(_fileattach) - 1) & "\line")
                Else
                    sb.AppendLine(_from & "\line")
                End If
                ' Non-breaking-space entities and paragraph tags are stripped from _rmsg itself,
                ' so saving also changes the stored message text.
                _rmsg = _rmsg.Replace("&nbsp;", " ")
                _rmsg = _rmsg.Replace("<P>", "").Replace("</P>", "")
                ' Backslashes and braces in the text are escaped, so it is kept as written.
                Dim rtfText As String = _rmsg.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
                ' Each <BR> becomes an RTF line break by swapping it for '|' and splitting there.
                ' For example, 'Hi<BR>All' yields the lines 'Hi\line' and 'All\line'.
                If _rmsg.Contains("<BR>") Then
                    Dim b() As String = rtfText.Replace("<BR>", "|").Split("|")
                    For i As Integer = 0 To UBound(b)
                        sb.AppendLine(b(i) & "\line")
                    Next
                Else
                    sb.AppendLine(rtfText & "\line")
                End If
                sb.AppendLine("}")
                System.IO.File.WriteAllText(sfdAnnounce.FileName, sb.ToString())
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle click event for the reply toolbar item
    ''' </summary>
    Private Sub mnuReply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReply.Click
        Try
            ' Announcements are answered in chat. The chat window opens for the sender and, if the
            ' sender resolves to a known user, a reply quoting the announcement text is shown.
            If IsAnnouncement() Then
                _host.OpenChatWindow(lblSender.Text)
                Dim u As UserInfo = UserServices.GetUserByName(lblSender.Text)
                If u IsNot Nothing Then
                    _host.ShowReplyMessage(u.UserId, _messageId, String.Format("{0}: {1}", ChangeLanguageForText("Announcement"), _rmsg), _receiveddate)
                End If
            Else
                ' For mail, the recipient input box is resized when the sent list is active, and
                ' then the reply compose view is shown.
                If frmMail.IsMailSent() Then
                    txtMailUser2.Size = New Size(171, 24)
                End If
                ShowComposeMail(True, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle click event for the forward toolbar item
    ''' </summary>
    Private Sub mnuForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuForward.Click
        Try
            ShowComposeMail(False, False)
            txtMailUser2.Focus()
            txtMailUsers.SelectionStart = 0
            ' When IsValidMergeAnnouncement holds, the form grows by 200 pixels and the host
            ' closes only this entry, by Key.
            If IsValidMergeAnnouncement() Then
                Me.BodyHeight += 200
                Me.Height = Me.BodyHeight
                _host.ClosedMeOnly(Key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delete the mail from the database
    ''' </summary>
    ''' <param name="dgv">Sent or Inbox grid view</param>
    ''' <param name="mpath">Attach path for mails and announcments</param>
    Private Sub DeleteMail(dgv As DataGridView, mpath As String)
        Try
            ' Nothing is removed unless the user answers Yes. The database row goes first, then
            ' the grid row whose first cell Tag equals _msgid.
            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                DBHelper.OMLOGDB.DeleteMail(_tablename, _msgid)
                For i As Integer = dgv.Rows.Count - 1 To 0 Step -1
                    If _msgid.Equals(dgv(0, i).Tag) Then
                        'removing the attached file when deleting mail from inbox
                        If Not CType(dgv(0, i), MailTextAndImageCell).File.Trim.Equals("") AndAlso _mailsent = False Then
                            Dim b() As String = CType(dgv(0, i), MailTextAndImageCell).File.Split(";")
                            For k As Integer = 0 To UBound(b) - 1
                                ' A name that resolves outside mpath, for example one containing
                                ' '..', fails IsPathInFolder and is not deleted.
                                If Not b(k).Trim.Equals("") AndAlso IsPathInFolder(mpath, b(k)) Then
                                    Common.Func.DeleteFile(mpath & "\" & b(k))
                                End If
                            Next
                        End If
                        dgv.Rows.RemoveAt(i)
                        ' Only the first matching row is removed.
                        Exit For
                    End If
                Next
                ' After the delete, the form closes and the host tab keyed 'M_' plus the message
                ' id is closed.
                Me.Close()
                _host.CloseTab(String.Format("M_{0}", _msgid), False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths with Path.GetFullPath and forces the base to end in a separator, so
    ''' 'D:\Mail' does not match 'D:\MailOld\x'. A fileName of '..\x.txt' resolves to 'D:\x.txt' and
    ''' fails the prefix test, and any resolution error returns False.
    ''' </summary>
    Private Function IsPathInFolder(ByVal folder As String, ByVal fileName As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(folder & "\")
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = Path.GetFullPath(folder & "\" & fileName)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Try
            ' Uses this form's DeleteMail on the sent grid when it is visible and on the inbox
            ' grid otherwise.
            If _fMail.dgvMailSent.Visible Then
                DeleteMail(_fMail.dgvMailSent, _mailSentPath)
            Else
                DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets which menu items are visible, then shows the menu under the arrow label. Announcements
    ''' hide reply-all, delete and grouping, and the grouping item comes back, checked from the
    ''' host, only for an existing announcement in the default view. Mail hides Save, and this
    ''' handler does not make hidden items visible again.
    ''' </summary>
    Private Sub lblDArrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDArrow.Click
        Try
            If IsAnnouncement() Then
                mnuReplyAll.Visible = False
                mnuDelete.Visible = False
                mnuGroupAnnouncements.Visible = False
                mnuGroupAnnouncementsSep.Visible = False
                If Not IsNewAnnouncement() AndAlso PLUGIN_HOST.GetDefaultView Then
                    mnuGroupAnnouncements.Checked = PLUGIN_HOST.GetGroupAnnouncement()
                    mnuGroupAnnouncements.Visible = True
                    mnuGroupAnnouncementsSep.Visible = True
                End If

            Else
                mnuSave.Visible = False
            End If
            mnuToolBar.Show(Me.lblDArrow, New Point(0, 20))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens one save dialog per attachment, suggesting the item's Name. For announcements the
    ''' source file is deleted after a successful copy, and a failed copy is logged before the loop
    ''' moves on to the next file.
    ''' </summary>
    Private Sub lnkSaveAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSaveAttach.Click
        For Each lvw As ListViewItem In lsvFiles.Items
            Dim SrcPath As String = lvw.Tag
            Dim Extention As String = System.IO.Path.GetExtension(SrcPath)
            With sfdMailAttach
                .Filter = "All files (*.*) |*.*"
                .FilterIndex = 2
                .RestoreDirectory = True
                .FileName = lvw.Name
                Dim x As DialogResult = .ShowDialog()
                If x = Windows.Forms.DialogResult.OK Then
                    Try
                        System.IO.File.Copy(SrcPath, .FileName, True)
                        If Not IsMail() Then
                            Common.Func.DeleteFile(SrcPath)
                        End If
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Owner drawing takes the image by item index, so imlfiles must hold images in the same order
    ''' as the lsvFiles items. On Windows XP, names shortened with '...' are drawn with the icon 30
    ''' pixels in and the text 45 pixels in. Otherwise the icon sits at the left edge and the text
    ''' 20 pixels in.
    ''' </summary>
    Private Sub lsvFiles_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles lsvFiles.DrawItem
        Try
            If e.ItemIndex >= 0 Then
                If IsWindowsXPos AndAlso e.Item.Text.Contains("...") Then
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left + 30, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvFiles.Font, New Point(e.Bounds.Left + 45, e.Bounds.Top), lsvFiles.ForeColor, lsvFiles.BackColor, TextFormatFlags.LeftAndRightPadding)
                Else
                    If imlfiles.Images.Count > 0 Then
                        e.Graphics.DrawImage(imlfiles.Images(e.ItemIndex), e.Bounds.Left, e.Bounds.Top)
                    End If
                    TextRenderer.DrawText(e.Graphics, e.Item.Text, lsvFiles.Font, New Point(e.Bounds.Left + 20, e.Bounds.Top), lsvFiles.ForeColor, lsvFiles.BackColor, TextFormatFlags.Default)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
