' Event handlers and helpers for the mail and announcement form: recipient panel sizing, the
' attachment list, editor keys and menus, printing, downloading received attachments, and spell
' checking. Some state is shared across separate events. A right-click stores the chosen
' attachment in _lvw, and the remove-menu click then deletes it. DownloadFile adds the original
' file name to _downloadList, and DownloadFileCompleted takes it off again before updating the
' list item and the stored FilesAttached value. Key identifies this form in the host's mail and
' announcement collections, so EditValues, closing and merging all remove or add entries under it.
' _stringToPrint is consumed page by page during printing.
Imports System.Drawing.Text
Imports System.Text
Imports System.Text.RegularExpressions
Imports NHunspellExtender
Imports BELREDOR.Common.ImportExport
Imports OM.Packet
Imports BELREDOR.Common
Imports BELREDOR.Common.Encryption
Imports BELREDOR.Common.Imaging
Imports BELREDOR.File
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports BELREDOR.User
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Runs on every resize. Minimizing clears the drag-drop panel state, sets minwin and clears
    ''' lblTo.Tag. Maximizing marks lblTo.Tag as "Max". Restoring leaves the tag as it was. Every
    ''' path then re-fits the recipient panels.
    ''' </summary>
    Private Sub frmAddMail_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                DisablePanelforDragDrop(False)
                minwin = True
                lblTo.Tag = ""
            Else
                If Me.WindowState = FormWindowState.Maximized Then
                    lblTo.Tag = "Max"
                End If
            End If
            ChangeMailInputBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expands or collapses the To and CC panels depending on whether their recipient controls fit
    ''' on one line. The content width is the sum of the child controls' widths, compared against
    ''' the flow panel's own width. Collapsed heights are 31 for CC and 28 for To; expanded height
    ''' is 55 for both. Example: CC children 120, 150 and 80 wide give 350; inside a 400-wide
    ''' FLPanelCC with pnlCC at 55, the panel shrinks to 31.
    ''' </summary>
    Private Sub ChangeMailInputBox()
        Try
            Dim FlpanelToWidth, FlpanelCCWidth As Integer
            FlpanelToWidth = 0
            FlpanelCCWidth = 0
            Dim ccControl As Control
            Dim toControl As Control
            ' While hidden the sizes are not meaningful, so nothing is adjusted.
            If Not Me.Visible Then Exit Sub

            For Each ccControl In FLPanelCC.Controls
                FlpanelCCWidth = FlpanelCCWidth + ccControl.Size.Width
            Next

            For Each toControl In FLPanelTo.Controls
                FlpanelToWidth = FlpanelToWidth + toControl.Size.Width
            Next

            ' Shrink checks run before grow checks. A panel just shrunk to its one-line height
            ' still fits, so the grow check below leaves it alone. A width exactly equal to the
            ' panel width triggers neither rule.
            If pnlCC.Size.Height >= 55 Then
                If FlpanelCCWidth < FLPanelCC.Size.Width Then
                    pnlCC.Size = New Size(pnlCC.Size.Width, 31)
                End If
            End If

            If pnlto.Size.Height >= 55 Then
                If FlpanelToWidth < FLPanelTo.Size.Width Then
                    pnlto.Size = New Size(pnlto.Size.Width, 28)
                End If
            End If


            If pnlCC.Size.Height <= 31 Then
                If FlpanelCCWidth > FLPanelCC.Size.Width Then
                    pnlCC.Size = New Size(pnlCC.Size.Width, 55)
                End If
            End If

            If pnlto.Size.Height <= 28 Then
                If FlpanelToWidth > FLPanelTo.Size.Width Then
                    pnlto.Size = New Size(pnlto.Size.Width, 55)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bound to MouseClick, so a single left click opens the selected attachment. Process.Start
    ''' opens the full path stored in Tag. With no selection, SelectedItems(0) throws and the
    ''' exception is only logged.
    ''' </summary>
    Private Sub lsvAttach_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lsvAttach.MouseClick
        Try
            If e.Button = MouseButtons.Left Then
                Dim File As ListViewItem
                File = lsvAttach.SelectedItems(0)
                Process.Start(File.Tag)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lsvAttach_MouseDown(sender As Object, e As MouseEventArgs) Handles lsvAttach.MouseDown
        Try
            If e.Button = MouseButtons.Right Then
                ' The hit test finds the row under the pointer, so right-clicking empty space
                ' shows no menu. The item is kept in _lvw for mnuRemoveFile_Click.
                Dim info As ListViewHitTestInfo = lsvAttach.HitTest(e.Location)
                If info.Item IsNot Nothing Then
                    _lvw = info.Item
                    mnuRemoveMailfile.Show(lsvAttach, e.Location)
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuRemoveFile_Click(sender As Object, e As EventArgs) Handles mnuRemoveFile.Click
        Try
            ' Removes the item remembered by the last right-click in lsvAttach_MouseDown.
            lsvAttach.Items.Remove(_lvw)
            If lsvAttach.Items.Count = 0 Then
                ' When the last attachment goes, the attachment panel is hidden. Every branch
                ' below sets the top panel to GetPanelTopHeight(False), whatever the view or
                ' message kind.
                pnlAttach.Visible = False
                If Not _defaultView Then

                    If IsMail() Then
                        pnlTop.Height = GetPanelTopHeight(False)
                    Else
                        pnlTop.Height = GetPanelTopHeight(False)
                        If pnlto.Size.Height >= 55 Then pnlTop.Height = GetPanelTopHeight(False)
                    End If
                Else
                    If IsMail() Then
                        pnlTop.Height = GetPanelTopHeight(False)
                    Else
                        pnlTop.Height = GetPanelTopHeight(False)
                        If pnlto.Size.Height >= 55 Then pnlTop.Height = GetPanelTopHeight(False)
                    End If
                End If
            End If
            ' The compose panel always follows the top panel's height, even when attachments
            ' remain.
            pnlCompose.Height = pnlTop.Height
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ClosedReceivedAnnouncement()
        Try
            ' The inner Try lets the form still close when removing it from the host collections
            ' or closing its tab fails.
            Try
                If IsMail() Then
                    _host.MailCollection.Remove(Key)
                Else
                    ' Announcements are removed under both _messageId and Key, because either may
                    ' be the key they were registered under. Mail uses only Key.
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(Key)
                End If
                ' The host tab is closed only in the default (tabbed) view.
                If _defaultView Then _host.CloseTab(Text, False)

            Catch ex As Exception
                LogData(ex)
            End Try
            Me.Close()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuclose_Click(sender As System.Object, e As System.EventArgs) Handles mnuclose.Click
        Try
            ' For a merged announcement, the host is told to close just this one before the form
            ' deregisters and closes itself.
            If IsValidMergeAnnouncement() Then _host.ClosedMeOnly(Key)
            ClosedReceivedAnnouncement()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtMail_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtMail.DragDrop
        ' When the host blocks files, the drop is ignored entirely.
        If _host.IsFileBlock() Then
            Return
        End If
        Dim files() As String
        files = e.Data.GetData(DataFormats.FileDrop, True)
        Try
            ' A drop without file paths leaves files as Nothing; the loop then throws and the
            ' exception is logged.
            For Each File As String In files
                Dim icn As Icon
                Dim attachedFileData As String
                icn = Icon.ExtractAssociatedIcon(File)
                ' The image key uses the item count before the item is added, so the key and the
                ' new item's index match. Example: with two items already listed, the new file
                ' gets image "icn2" and becomes item 2.
                imlfiles.Images.Add("icn" & CType(lsvAttach.Items.Count, String), icn)
                attachedFileData = TrimFile(IO.Path.GetFileName(File))
                Dim lsv As ListViewItem
                lsv = lsvAttach.Items.Add(attachedFileData, attachedFileData, "icn" & CType(lsvAttach.Items.Count, String))
                ' Tag holds the full path used to open the file, Name holds the bare file name,
                ' and the visible text is the trimmed name.
                lsv.Tag = IO.Path.GetDirectoryName(File) & "\" & IO.Path.GetFileName(File)
                lsv.Name = IO.Path.GetFileName(File)
                pnlAttach.Visible = True
                Adjustfilespace()
            Next
            DisablePanelforDragDrop(True)
            pnlhtml.Enabled = True
            txtMail.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMail_GotFocus(sender As Object, e As System.EventArgs) Handles txtMail.GotFocus
        dgvUsers.Visible = False

    End Sub


    Private Sub txtMail_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMail.KeyDown
        Try
            ' Ctrl+V (without Alt, so AltGr combinations pass) and Shift+Insert are swallowed when
            ' the host disallows pasting.
            If ((e.Control AndAlso e.KeyCode = Keys.V AndAlso Not e.Alt) OrElse (e.Shift AndAlso e.KeyCode = Keys.Insert)) AndAlso _host.IsDisallowPaste() Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveMail()
                        e.SuppressKeyPress = True
                        Return
                End Select
            End If
            ' Escape closes the form only if CanCloseMe(True) agrees; otherwise the key is dropped
            ' without marking the mail edited.
            If e.KeyCode = Keys.Escape Then
                If CanCloseMe(True) Then
                    Me.Close()
                Else
                    Return
                End If
            End If
            ' AppendText adds the carriage return at the end of the text, not at the caret.
            If e.Shift AndAlso e.KeyCode = Keys.Enter Then txtMail.AppendText(vbCr)
            If e.Control AndAlso Not e.Alt AndAlso e.KeyCode = Keys.Enter Then
                txtMail.AppendText(vbCr)
            End If
            ' Any other key that reaches here marks the mail as edited. Exceptions in this handler
            ' are discarded without logging.
            EditMail = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtMail_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles txtMail.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' The context menu opens at the click point. Its paste entry is shown only when
                ' the host permits pasting.
                mnuCopySend.Visible = True

                If _host.IsDisallowPaste() Then
                    Me.mnuPasteSend.Visible = False
                Else
                    mnuPasteSend.Visible = True
                End If
                mnuMailSend.[Show](txtMail, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Re-entrancy guard: changing ScrollBars can raise Resize, which queues this method again, so
    ''' a nested call returns at once while _inCheckLength is True.
    ''' </summary>
    Private Sub CheckLength()
        Try
            If _inCheckLength Then
                Return
            End If
            _inCheckLength = True

            ' The whole text is measured as one block with the box's font to decide which scroll
            ' bar it needs.
            With txtMail
                Dim szText As Size = TextRenderer.MeasureText(.Text, .Font)
                Dim bV As Boolean = (.ClientSize.Height < szText.Height)
                Dim bH As Boolean = (.ClientSize.Width < szText.Width)
                ' Even when the text is shorter than the box, a vertical bar is needed if the
                ' client height is below the width-to-height ratio. Example: text measuring 600 by
                ' 15 gives 40, so a 30-pixel-high box gets a vertical bar.
                If Not bV Then bV = .ClientSize.Height < (CDbl(szText.Width) / CDbl(szText.Height))

                ' Only vertical bars are ever turned on. When the text is too wide but fits in
                ' height, the current setting is left unchanged.
                If bV And bH Then
                    ' Changing ScrollBars can disturb the selection, so the caret position is
                    ' saved and put back afterwards.
                    Dim n As Integer = txtMail.SelectionStart
                    .ScrollBars = ScrollBars.Vertical
                    txtMail.DeselectAll()
                    txtMail.SelectionStart = n
                Else
                    If Not bV And Not bH Then
                        .ScrollBars = ScrollBars.None
                    Else
                        If bV And Not bH Then
                            Dim n As Integer = txtMail.SelectionStart
                            .ScrollBars = ScrollBars.Vertical
                            txtMail.DeselectAll()
                            txtMail.SelectionStart = n
                        End If
                    End If
                End If
            End With
            _inCheckLength = False
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub txtMail_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles txtMail.PreviewKeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        ' Alt+S saves from here only for a new, unsent mail, whose Key is
                        ' "NewMail".
                        If Key = "NewMail" Then
                            SaveMail()
                            e.IsInputKey = False
                            Return
                        End If
                End Select
            End If
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    ' Ctrl+Backspace deletes the word before the caret (see RemoveWord).
                    Case Keys.Back
                        RemoveWord(txtMail)
                        e.IsInputKey = False
                        Return
                End Select
            End If

            ' Ctrl with F2 to F12 or with a letter is offered to the preset-message lookup. For
            ' letters, Keys.A to Keys.Z equal the ASCII capitals, so Chr gives the letter.
            ' Example: Ctrl+K sends "Ctrl+K".
            If e.Control AndAlso e.KeyCode >= Keys.F2 AndAlso e.KeyCode <= Keys.F12 AndAlso Not e.Alt Then
                SendPresetMessage("Ctrl+" & BuildFunctionKey(e.KeyCode))
            Else
                If e.Control AndAlso e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z AndAlso Not e.Alt Then
                    SendPresetMessage("Ctrl+" & Chr(e.KeyCode))
                End If
            End If


            ' Cut, undo, copy and select-all are handled here in code after the preset lookup
            ' above. Cut returns at once, so no later shortcuts are tested for it.
            If e.Control AndAlso e.KeyCode = Keys.X AndAlso Not e.Alt Then
                txtMail.Cut()
                Return
            End If
            If e.Control AndAlso e.KeyCode = Keys.Z AndAlso Not e.Alt Then
                txtMail.Undo()
            End If

            If e.Shift AndAlso e.KeyCode = Keys.Insert AndAlso _host.IsDisallowPaste() Then
                e.IsInputKey = False
                Return
            End If
            If e.Control AndAlso e.KeyCode = Keys.V AndAlso Not e.Alt Then
                If _host.IsDisallowPaste() Then
                    e.IsInputKey = False
                    Return
                Else
                    ' A permitted paste first runs TrimClipboardText on the clipboard contents.
                    TrimClipboardText()
                End If

            End If
            If e.Control AndAlso e.KeyCode = Keys.C AndAlso Not e.Alt Then
                ' Copies only the plain text of the selection.
                Clipboard.SetData(DataFormats.Text, txtMail.SelectedText)
            End If
            If e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt Then
                txtMail.SelectAll()
            End If
            ' Plain function keys and Shift+function keys each use their own preset-message name;
            ' Alt+Backspace uses "Alt+Bksp".
            If Not e.Shift AndAlso Not e.Control AndAlso e.KeyCode >= Keys.F2 AndAlso e.KeyCode <= Keys.F12 Then
                SendPresetMessage(BuildFunctionKey(e.KeyCode))
            End If
            If e.Shift AndAlso e.KeyCode >= Keys.F2 AndAlso e.KeyCode <= Keys.F12 Then
                SendPresetMessage("Shift+" & BuildFunctionKey(e.KeyCode))
            End If
            If e.Alt AndAlso e.KeyCode = Keys.Back Then
                SendPresetMessage("Alt+Bksp")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints _stringToPrint a page at a time. That field must hold the full text before printing
    ''' starts, because each page removes the part it printed.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(ByVal sender As System.Object,
            ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
            Handles PrintDocument1.PrintPage
        Try
            ' Make a RectangleF structure the size of the 
            ' printable area of the page. 
            Dim sf As New StringFormat
            Dim chars_fitted As Integer
            Dim lines_filled As Integer
            Dim text_to_print As String
            Dim fnt As Font = txtMail.Font
            Dim rect_print As New _
            RectangleF(e.MarginBounds.Left, e.MarginBounds.Top,
           e.MarginBounds.Width,
           e.MarginBounds.Height)

            ' Figure out how much text we can fit on a page. 

            Dim rect_measure As New SizeF( _
            e.MarginBounds.Width, _
            e.MarginBounds.Height _
            - fnt.GetHeight(e.Graphics))
            ' Trim trailing partial words. 
            sf.Trimming = StringTrimming.Word
            ' The measuring height is one font line shorter than the margin area, so a line only
            ' partly visible at the bottom is not counted as printed.
            e.Graphics.MeasureString(_stringToPrint, fnt,
                    rect_measure, sf,
                    chars_fitted, lines_filled)

            ' Print as much text as we can fit on the page. 
            text_to_print = _stringToPrint.Substring(0, _
           chars_fitted)
            e.Graphics.DrawString(text_to_print, fnt,
                    Brushes.Black, rect_print, sf)

            ' Remove this text from TextToPrint so we don't print
            ' it again.
            If chars_fitted < _stringToPrint.Length Then
                ' More text remains to print. 
                ' Remove printed text from TextToPrint and print 
                ' another page.
                _stringToPrint = _stringToPrint.Substring( _
                              chars_fitted)
                ' Setting HasMorePages makes the print engine raise this event again for the
                ' remaining text. An empty string fits at once and ends the job.
                e.HasMorePages = True
            Else
                ' No more text remains to print.
                ' Allow the printing process to terminate.
                e.HasMorePages = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Private Sub mnuDeleteSend_Click(sender As Object, e As EventArgs) Handles mnuDeleteSend.Click
        ' Replacing the selection with an empty string deletes it; with nothing selected, nothing
        ' changes.
        txtMail.SelectedText = ""
    End Sub
    ''' <summary>
    ''' Re-registers this form under a new message id. The old key is dropped from the host's mail
    ''' collection and recipient state is reset. The new key is "M_" plus the id, for example "M_42"
    ''' for id 42. The tab is retitled from the old key to the new one, and the form is added back
    ''' under the new key. Each collection call has its own Try, so a missing old key does not stop
    ''' the re-keying.
    ''' </summary>
    Public Sub EditValues(msgid As String, tablename As String, mailsent1 As Boolean)
        Dim orgname As String = Key
        Try
            _host.MailCollection().Remove(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
        Mailusers.Clear()
        _cgname = ""
        TogUsers = ""
        _msgid = msgid
        _tablename = tablename
        _mailsent = mailsent1
        Key = String.Format("M_{0}", _msgid)

        ImageKey = "Mail"
        Tag = "M"
        Text = "Mail"
        _mailsame = True
        _host.ChangeTabTitle(orgname, Text, String.Format("M_{0}", _msgid), Me)
        Try
            _host.MailCollection().Add(Key, Me)
        Catch ex As Exception
            LogData(ex)
        End Try
        SetHeaderTitle()
    End Sub
    Private Sub RemoveWord(ByVal box As TextBox)
        Try
            ' Matches from a word's start to the caret: word characters, any trailing non-word
            ' characters, and an optional leading non-word character only at the very start. Match
            ' searches text 0 to SelectionStart, so $ anchors at the caret. Example: "hello world
            ' " with the caret at 13 matches "world  " at 6, leaving "hello " with the caret at 6.
            ' Text after the caret is kept.
            Dim rx As New Regex("(^\W)?\w*\W*$", RegexOptions.Compiled)
            Dim m As Match = rx.Match(box.Text, 0, box.SelectionStart)
            If m.Success Then
                box.Text = box.Text.Remove(m.Index, m.Length)
                box.SelectionStart = m.Index
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMail_TextChanged(sender As Object, e As EventArgs) Handles txtMail.TextChanged, txtMail.Resize
        Try
            ' BeginInvoke needs a window handle, so nothing is queued before the form has been
            ' created.
            If Not Created Then Return

            ' The check is deferred until the current text or size change has finished. That is
            ' also why a Resize raised from inside CheckLength comes back through this queue.
            BeginInvoke(DirectCast(Sub()
                                       CheckLength()
                                       CheckSendBoxRTL(False)
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub DownloadFile(fileName As String)
        Try
            ' When files are not saved on the server, the sender must be online to serve them. An
            ' Offline or Inactive sender gets a message and no request. A user not found proceeds
            ' anyway.
            If Not PLUGIN_HOST.IsSaveFileOnServer() Then
                Dim u As UserInfo = UserServices.GetUser(_uid)
                If u IsNot Nothing Then
                    Select Case u.UserStatus
                        Case UserStatus.Offline, UserStatus.Inactive
                            MessageBox.Show(String.Format("{0} " & ChangeLanguageForText("is not online! Try again later"), u.Name), PRODUCT_NAME)
                            Return
                    End Select
                End If
            End If
            Dim fn As String = GetOrgFileName(fileName)
            If _downloadList Is Nothing Then _downloadList = New List(Of String)
            ' Requests are deduplicated by original file name; the entry is removed again through
            ' RemoveDownloadFile when the download completes.
            If Not _downloadList.Contains(fn) Then
                _downloadList.Add(fn)
                SendDownloadFileRequest(fileName)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex.Message)
        End Try
    End Sub

    Public Sub SendDownloadFileRequest(fileName As String)
        Try
            Dim cat As String = String.Empty
            If IsMail() Then
                ' Only mail gets a category, chosen by whether it was sent or received;
                ' announcements pass an empty string.
                cat = IIf(_mailsent, "MailSent", "MailInbox")
            End If
            MailActions.SendDownloadFileRequest(_messageId, fileName, _fromJid, Me.Tag, cat, _receiveddate, _remoteServerID, _from)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateProgressBar()
        Try
            If FileWorkers Is Nothing Then Exit Sub
            ' The maximum is 100 per active worker, and the value is the sum of their Progress.
            ' Example: three workers at 100, 40 and 0 show 140 of 300. Int16 holds at most 32767,
            ' so over 327 workers overflows and the exception is logged.
            Dim maxProgress As Int16 = FileWorkers.Count * 100
            If pbarFileAttachment.Maximum <> maxProgress Then pbarFileAttachment.Maximum = maxProgress
            If pbarFileAttachment.Visible = False Then pbarFileAttachment.Visible = True
            Dim totalProgess As Int16 = 0
            Dim wk As FileWorker
            For Each workerKey As String In FileWorkers.Keys
                wk = FileWorkers(workerKey)
                totalProgess += wk.Progress
            Next
            pbarFileAttachment.Value = totalProgess
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DownloadFileCompleted(fileFullPath As String)
        Try
            Dim fileName As String = IO.Path.GetFileName(fileFullPath)
            ' Clears the dedupe entry so the same file can be requested again. The bar is reset
            ' and hidden once no workers remain.
            RemoveDownloadFile(fileName)
            If FileWorkers.Count = 0 Then
                pbarFileAttachment.Value = 0
                pbarFileAttachment.Visible = False
            End If
            Dim fn As String = GetOrgFileName(fileName)
            Dim cat As String
            If _mailsent Then
                cat = _mailSentPath
            Else
                cat = _mailInboxPath
            End If

            ' Updates the first received-file item whose original name matches. Announcements keep
            ' the full downloaded path as Tag. Mail points into the sent or inbox folder, by
            ' message direction.
            For Each lvi As ListViewItem In lsvFiles.Items
                If GetOrgFileName(lvi.Name) = fn Then
                    lvi.Text = TrimFile(fileName)
                    lvi.Name = fileName
                    If IsAnnouncement() Then
                        lvi.Tag = fileFullPath
                        Exit For
                    Else
                        lvi.Tag = IO.Path.Combine(cat, fileName)
                        Exit For
                    End If
                End If
            Next
            ' Persists the new file name in the mail record.
            UpdateDownloadFile(fileName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveDownloadFile(filename As String)
        Try
            If _downloadList Is Nothing Then Return
            _downloadList.Remove(GetOrgFileName(filename))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub UpdateDownloadFile(newFileName As String)
        Try
            If IsAnnouncement() Then Exit Sub
            ' FilesAttached is a semicolon-separated list. It is rebuilt with blank entries
            ' dropped and a trailing semicolon after each entry. The entry whose original name
            ' matches is replaced by a full path in the sent folder for sent mail, or by the bare
            ' new name for received mail. Example: "a.txt;b.pdf;" with b's download finished on
            ' received mail becomes "a.txt;<new name>;".
            Dim arrFiles() As String = DBHelper.OMLOGDB.GetMail(_tablename, _msgid).FilesAttached.Split(";")
            Dim sb As New StringBuilder
            Dim fn As String = GetOrgFileName(newFileName)
            For Each file As String In arrFiles
                If Not String.IsNullOrEmpty(file.Trim) Then
                    If GetOrgFileName(file) = fn Then
                        If _mailsent Then
                            sb.AppendFormat("{0};", IO.Path.Combine(_mailSentPath, newFileName))
                        Else
                            sb.AppendFormat("{0};", newFileName)
                        End If
                    Else
                        sb.AppendFormat("{0};", file)
                    End If
                End If
            Next
            DBHelper.OMLOGDB.UpdateFileInMail(_tablename, _msgid, sb.ToString)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Function ChangeSpellCheckLanguage() As Boolean
        Try
            If Not _host.GetSpellCheck Then Return False
            ' Only the neutral language part of the input culture is used, so "en-US" and "en-GB"
            ' both give "en".
            Dim lang As String = InputLanguage.CurrentInputLanguage.Culture.ToString.Split("-")(0)
            ' Returns False when spell checking is off, when the language has not changed, or when
            ' an exception is logged and the function ends without a Return. True means the
            ' language was switched. An empty language is still stored and returns True, but the
            ' extender is left as it was.
            If lang.Equals(_defaultlang) Then Return False
            _defaultlang = lang
            If Not String.IsNullOrEmpty(lang) Then

                ' The box is detached, the extender's language is switched, and then checking is
                ' re-enabled on txtMail.
                NHunspellTextBoxExtender1.DisableTextBoxBase(txtMail)

                NHunspellTextBoxExtender1.ChangeSpellCheckLanguage()
                NHunspellTextBoxExtender1.SetSpellCheckEnabled(txtMail, True)

            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Sub frmAddMail_DoggleSpellCheck() Handles Me.DoggleSpellCheck
        If _host.GetSpellCheck Then
            ' When the language did not change, checking must be re-enabled explicitly here. A
            ' language switch has already re-enabled it inside ChangeSpellCheckLanguage.
            If Not ChangeSpellCheckLanguage() Then
                NHunspellTextBoxExtender1.EnableTextBoxBase(New TextBoxBase() {txtMail})
            End If
        Else
            NHunspellTextBoxExtender1.DisableTextBoxBase(txtMail)
        End If
    End Sub

    Private Sub CenterReceivedFileItems()
        Try
            If lsvFiles.Items.Count = 0 Then Exit Sub
            ' Without a vertical scroll bar only the padding changes. A single item that needs a
            ' horizontal bar gets a 65-high panel and the top panel is recomputed. A single item
            ' without one gets a 32-high panel.
            If Not ScrollbarDetecter.IsVerticalScrollBarVisible(lsvFiles) Then
                pnlSFiles.Padding = New Padding(5, 7, 0, 0)
            ElseIf ScrollbarDetecter.IsHorizontalScrollBarVisible(lsvFiles) AndAlso lsvFiles.Items.Count = 1 Then
                pnlFileReceived.Height = 65
                pnlTop.Height = GetPanelTopHeight(False)
            ElseIf lsvFiles.Items.Count = 1 Then
                pnlFileReceived.Height = 32
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub txtMailUser2_GotFocus(sender As Object, e As EventArgs) Handles txtMailUser2.GotFocus
        ' Hides the recipient suggestion grid when focus moves to this box.
        If dgvUsers.Visible Then dgvUsers.Visible = False
    End Sub

    ''' <summary>
    ''' Removes the last recipient in the CC panel when cc is True, otherwise in the To panel. The
    ''' scan runs backwards to the last FlatTextBox, and the control just before it is closed as a
    ''' MailUsers entry. If the text box is first, nothing is removed. A preceding control that is
    ''' not MailUsers makes DirectCast throw, and the exception is logged.
    ''' </summary>
    Private Sub UserRemovedOnBackSpace(cc As Boolean)
        Try
            If cc Then
                For index As Integer = FLPanelCC.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPanelCC.Controls(index) Is FlatTextBox Then
                        Dim prev = index - 1
                        If prev < 0 Then Exit Sub
                        Dim ul = DirectCast(FLPanelCC.Controls(prev), MailUsers)
                        ul.CloseUser()
                        Exit For
                    End If
                Next
            Else
                For index As Integer = FLPanelTo.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPanelTo.Controls(index) Is FlatTextBox Then
                        Dim prev = index - 1
                        If prev < 0 Then Exit Sub
                        Dim ul = DirectCast(FLPanelTo.Controls(prev), MailUsers)
                        ul.CloseUser()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
