' Runs the compose window's interactive behaviour: it resizes the To and CC recipient panels,
' opens, removes and drag-drops attachments, handles keyboard shortcuts in the body and recipient
' boxes, switches the spell-check language, and requests attachment downloads and records them
' once finished. A right-click stores the clicked attachment in _lvw, and the remove menu item
' later reads it. _downloadList holds pending downloads by original file name: DownloadFile adds
' each name and DownloadFileCompleted removes it. Body text and size changes queue CheckLength and
' the right-to-left check through BeginInvoke. EditValues moves the form to a new key in the
' host's MailCollection.
Imports System.IO
Imports System.Text.RegularExpressions
Imports NHunspellExtender
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.OMDB
Imports BELREDOR.User

Partial Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

#Region "Methods"

    ''' <summary>
    ''' Adds up the widths of the controls in each recipient flow panel, then shrinks or grows the
    ''' outer panel. Example: CC at height 55 with controls totalling 300 px in a 400 px flow panel
    ''' shrinks to 31. To shrinks to 28 instead. Collapse is tested before expand; a panel that just
    ''' shrank fails the expand width test, so it never does both in one call.
    ''' </summary>
    Private Sub ChangeMailInputBox()
        Try
            Dim TotalWidth As Integer = 0
            Dim TotalToWidth As Integer = 0

            ' Layout is only recomputed for a visible form; a hidden form keeps its current panel
            ' heights until a later call.
            If Not Me.Visible Then Return

            For Each ctl As Control In FLPanelCC.Controls
                TotalWidth += ctl.Size.Width
            Next
            For Each ctl As Control In FLPanelTo.Controls
                TotalToWidth += ctl.Size.Width
            Next

            If Me.pnlCC.Size.Height >= 55 AndAlso TotalWidth < FLPanelCC.Size.Width Then
                Me.pnlCC.Size = New Size(Me.pnlCC.Size.Width, 31)
            End If

            If Me.pnlto.Size.Height >= 55 AndAlso TotalToWidth < FLPanelTo.Size.Width Then
                Me.pnlto.Size = New Size(Me.pnlto.Size.Width, 28)
            End If

            If Me.pnlCC.Size.Height <= 31 AndAlso TotalWidth > FLPanelCC.Size.Width Then
                Me.pnlCC.Size = New Size(Me.pnlCC.Size.Width, 55)
            End If
            If Me.pnlto.Size.Height <= 28 AndAlso TotalToWidth > FLPanelTo.Size.Width Then
                Me.pnlto.Size = New Size(Me.pnlto.Size.Width, 55)
            End If

            ' Auto-scroll is refreshed after the heights may have changed, so it matches the new
            ' panel sizes.
            UpdateToCcAutoScroll()
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the clicked attachment by passing its Tag, the full path stored when the file was
    ''' dropped, to Process.Start, which opens it with its associated program. With nothing
    ''' selected, Item(0) throws and the exception is logged.
    ''' </summary>
    Private Sub lsvAttach_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lsvAttach.MouseClick
        Dim itm As ListViewItem
        Try
            If e.Button = MouseButtons.Left Then
                itm = lsvAttach.SelectedItems.Item(0)
                Process.Start(itm.Tag)
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A right-click on an item stores it in _lvw for mnuRemoveFile_Click and shows the remove menu
    ''' at the cursor. A right-click on empty space shows nothing and leaves _lvw unchanged.
    ''' </summary>
    Private Sub lsvAttach_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lsvAttach.MouseDown
        Dim info As ListViewHitTestInfo
        Try
            If e.Button = MouseButtons.Right Then
                info = lsvAttach.HitTest(e.Location)

                If Not info.Item Is Nothing Then
                    _lvw = info.Item

                    mnuRemoveMailfile.Show(lsvAttach, e.Location)
                End If
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the item saved in _lvw by the right-click handler. When the list becomes empty it
    ''' hides the attachment panel and recomputes the top height; every branch makes the same
    ''' GetPanelTopHeight(False) call. pnlCompose is then set to the top panel's height in every
    ''' case.
    ''' </summary>
    Private Sub mnuRemoveFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemoveFile.Click
        Try
            ' The icons are drawn by item index (lsvattach_DrawItem), so the removed item's icon
            ' leaves the image list with it and the later items keep their own icons.
            Dim iconIndex As Integer = _lvw.Index
            ' The index is read first because a ListViewItem that is no longer in a list reports
            ' Index -1.
            lsvAttach.Items.Remove(_lvw)
            ' The bounds check stops RemoveAt from throwing when the image list has fewer entries
            ' than the item list.
            If iconIndex >= 0 AndAlso iconIndex < imlfiles.Images.Count Then imlfiles.Images.RemoveAt(iconIndex)
            If lsvAttach.Items.Count = 0 Then
                pnlAttach.Visible = False
                If Not _defaultView Then
                    If IsMail() Then
                        pnlTop.Height = GetPanelTopHeight(False)
                    Else
                        pnlTop.Height = GetPanelTopHeight(False)
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                Else
                    If IsMail() Then
                        pnlTop.Height = GetPanelTopHeight(False)
                    Else
                        pnlTop.Height = GetPanelTopHeight(False)
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            End If

            pnlCompose.Height = pnlTop.Height
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unregisters the form from the host: mail under Key, an announcement under both its message
    ''' id and Key. Because of the inner Try, a failure while unregistering or closing the tab is
    ''' logged and the form still closes.
    ''' </summary>
    Private Sub ClosedReceivedAnnouncement()
        Try
            Try
                If IsMail() Then
                    _host.MailCollection.Remove(Me.Key)
                Else
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(Me.Key)
                End If
                If _defaultView Then
                    _host.CloseTab(Me.Text, False)
                End If
            Catch ex As System.Exception
                LogData(ex)
            End Try
            Me.Close()
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMail_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles txtMail.DragEnter
        ' Files dropped on the body are copied in as attachments.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    ''' <summary>
    ''' Each dropped file gets its associated icon under the key "icn" plus the current item count,
    ''' and the new item uses that same key. Example: with two items present, the icon and the item
    ''' both use "icn2". Tag keeps the directory and file name joined by a backslash, Name keeps the
    ''' bare file name, and the displayed text is trimmed. The Finally block re-enables the panels
    ''' and refocuses the body even after errors.
    ''' </summary>
    Private Sub txtMail_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles txtMail.DragDrop
        If _host.IsFileBlock Then Return
        Dim files() As String

        files = CType(e.Data.GetData(DataFormats.FileDrop, True), String())
        ' An exception on one file is logged and the remaining dropped files are still added.
        Try

            For Each file As String In files
                Try

                    ' ExtractAssociatedIcon throws for a file it cannot read, such as a dropped
                    ' folder; the inner Catch logs it and moves to the next file.
                    Dim icn As Icon = Icon.ExtractAssociatedIcon(file)

                    imlfiles.Images.Add("icn" & lsvAttach.Items.Count, icn)

                    Dim shortfile As String = TrimFile(Path.GetFileName(file))
                    ' The count is read before Add, so the key matches the one given to the icon
                    ' just added.
                    Dim lItem As ListViewItem = lsvAttach.Items.Add(shortfile, shortfile, "icn" & lsvAttach.Items.Count)
                    lItem.Tag = Path.GetDirectoryName(file) & "\" & Path.GetFileName(file)
                    lItem.Name = Path.GetFileName(file)
                    pnlAttach.Visible = True
                    Adjustfilespace()

                Catch ex As System.Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As System.Exception
            LogData(ex)
        Finally
            DisablePanelforDragDrop(True)
            pnlhtml.Enabled = True
            txtMail.Focus()
        End Try

    End Sub

    ''' <summary>
    ''' Focusing the body hides the recipient suggestion grid.
    ''' </summary>
    Private Sub txtMail_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtMail.GotFocus
        dgvUsers.Visible = False
    End Sub

    ''' <summary>
    ''' Alt+S saves and suppresses the key. Escape closes only when CanCloseMe(True) allows it.
    ''' Shift+Enter and Ctrl+Enter append a carriage return at the end of the text, not at the
    ''' caret, because AppendText always writes at the end. Exceptions here are swallowed without
    ''' logging.
    ''' </summary>
    Private Sub txtMail_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtMail.KeyDown
        Try
            If e.Alt = True Then

                Select Case e.KeyCode

                    Case Keys.S
                        SaveMail()
                        e.SuppressKeyPress = True
                        Return
                End Select
            End If


            If e.KeyCode = Keys.Escape Then
                If CanCloseMe(True) = False Then Return
                Me.Close()
            End If

            If e.Shift AndAlso e.KeyCode = Keys.Return Then
                txtMail.AppendText(Chr(13))
            End If

            If e.Control AndAlso Not e.Alt AndAlso e.KeyCode = Keys.Return Then
                txtMail.AppendText(Chr(13))
            End If

            ' Ctrl+Z is handled in txtMail_PreviewKeyDown, so the text box's own undo is skipped.
            If e.Control AndAlso Not e.Alt AndAlso e.KeyCode = Keys.Z Then
                e.SuppressKeyPress = True
            End If

            ' Every key that gets this far sets EditMail, including arrow and other non-editing
            ' keys.
            EditMail = True
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' On right-click the Copy item is always shown, while Paste is hidden when the host disallows
    ''' pasting.
    ''' </summary>
    Private Sub txtMail_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles txtMail.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                mnuCopySend.Visible = True

                If _host.IsDisallowPaste Then
                    mnuPasteSend.Visible = False
                Else
                    mnuPasteSend.Visible = True
                End If

                Me.mnuMailSend.Show(txtMail, New Point(e.X, e.Y))
            End If
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' Set while CheckLength runs, so a nested call returns at once.
    ''' </summary>
    Private _inCheckLength As Boolean

    ''' <summary>
    ''' Measures the whole text in the box's font and compares it with the client area. A vertical
    ''' scroll bar is used when the text is taller than the box, or when the client height is below
    ''' the measured width-to-height ratio. No scroll bar is used when the text fits both ways.
    ''' Width overflow alone leaves the setting unchanged.
    ''' </summary>
    Private Sub CheckLength()
        Try
            If _inCheckLength = True Then
                Exit Sub
            Else
                _inCheckLength = True
            End If
            With txtMail

                Dim Text As Size = System.Windows.Forms.TextRenderer.MeasureText(.Text, .Font)
                Dim VertAny As Boolean = .ClientSize.Height < Text.Height
                Dim HorizAny As Boolean = .ClientSize.Width < Text.Width

                If (Not VertAny) Then VertAny = .ClientSize.Height < (CType(Text.Width, Double) / CType(Text.Height, Double))
                If VertAny And HorizAny Then

                    ' The caret position is saved before ScrollBars changes and restored after
                    ' DeselectAll, so switching scroll bars does not move the caret or leave text
                    ' selected.
                    Dim m_txtStartSelect As Integer = txtMail.SelectionStart
                    .ScrollBars = ScrollBars.Vertical
                    txtMail.DeselectAll()
                    txtMail.SelectionStart = m_txtStartSelect

                ElseIf (Not VertAny) And (Not HorizAny) Then

                    .ScrollBars = ScrollBars.None

                ElseIf VertAny And (Not HorizAny) Then

                    Dim m_txtStartSelect As Integer = txtMail.SelectionStart
                    .ScrollBars = ScrollBars.Vertical
                    txtMail.DeselectAll()
                    txtMail.SelectionStart = m_txtStartSelect

                ElseIf (Not VertAny) And HorizAny Then

                    ' Not needed 

                End If

            End With
            _inCheckLength = False
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles shortcuts before the text box sees them. Ctrl+Backspace deletes the previous word.
    ''' Ctrl+V and Shift+Insert are blocked when the host disallows pasting; otherwise
    ''' TrimClipboardText runs before the paste. Ctrl+C puts only the selection on the clipboard as
    ''' plain text. Alt+S saves only while Key is "NewMail".
    ''' </summary>
    Private Sub txtMail_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles txtMail.PreviewKeyDown
        Try
            If e.Alt = True Then

                Select Case e.KeyCode

                    Case Keys.S
                        If Key = "NewMail" Then
                            SaveMail()
                            e.IsInputKey = False
                            Return
                        End If
                End Select
            End If

            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.Back
                        RemoveWord(txtMail)
                        e.IsInputKey = False
                        Return
                End Select
            End If

            ' Key codes 113 to 123 are F2 to F12. Example: Ctrl+F5 has code 116 and sends "Ctrl+"
            ' followed by BuildFunctionKey(116).
            If e.Control AndAlso (e.KeyCode >= 113 AndAlso e.KeyCode <= 123) AndAlso Not e.Alt Then
                SendPresetMessage("Ctrl+" & BuildFunctionKey(e.KeyCode))
            ElseIf e.Control AndAlso (e.KeyCode >= 65 AndAlso e.KeyCode <= 90) AndAlso Not e.Alt Then
                SendPresetMessage("Ctrl+" & Chr(e.KeyCode))
            End If

            If e.Control AndAlso e.KeyCode = Keys.X AndAlso Not e.Alt Then
                txtMail.Cut()
                Return
            End If

            If e.Control AndAlso e.KeyCode = Keys.Z AndAlso Not e.Alt Then
                txtMail.Undo()
            End If

            If e.Shift AndAlso e.KeyCode = Keys.Insert AndAlso _host.IsDisallowPaste Then
                e.IsInputKey = False
                Return
            End If


            If e.Control AndAlso e.KeyCode = Keys.V AndAlso Not e.Alt Then
                If _host.IsDisallowPaste Then
                    e.IsInputKey = False
                    Return
                End If

                TrimClipboardText()
            End If

            If e.Control AndAlso e.KeyCode = Keys.C AndAlso Not e.Alt Then
                Clipboard.SetData(DataFormats.Text, txtMail.SelectedText)
            End If

            If e.Control AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt Then
                txtMail.SelectAll()
            End If

            ' Alt is not tested here, so Alt+F5 sends the same preset as a plain F5.
            If Not e.Shift AndAlso Not e.Control AndAlso e.KeyCode >= 113 AndAlso e.KeyCode <= 123 Then
                SendPresetMessage(BuildFunctionKey(e.KeyCode))
            End If

            ' Ctrl+Shift with F2 to F12 also matched the Ctrl branch above, so it sends both the
            ' "Ctrl+" and the "Shift+" presets.
            If e.Shift AndAlso e.KeyCode >= 113 AndAlso e.KeyCode <= 123 Then
                SendPresetMessage("Shift+" & BuildFunctionKey(e.KeyCode))
            End If

            If e.Alt AndAlso e.KeyCode = Keys.Back Then
                SendPresetMessage("Alt+Bksp")
                Return
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replacing the selection with an empty string deletes it; with no selection the text is
    ''' unchanged.
    ''' </summary>
    Private Sub mnuDeleteSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeleteSend.Click
        txtMail.SelectedText = ""
    End Sub

    ''' <summary>
    ''' Moves the form to an existing stored mail. It removes the form from MailCollection under its
    ''' old key, clears the recipients, sets Key to "M_" plus the message id (id 42 gives "M_42"),
    ''' renames the tab, adds the form back under the new key and refreshes the header. The old key
    ''' is saved first because ChangeTabTitle needs it to find the tab. Failures to remove or add
    ''' are logged and the method carries on.
    ''' </summary>
    Public Sub EditValues(ByVal msgid As String, ByVal tablename As String, ByVal mailsent1 As Boolean)
        Dim prevkey As String = Key

        Try
            _host.MailCollection.Remove(Key)
        Catch ex As System.Exception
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

        _host.ChangeTabTitle(prevkey, Text, String.Format("M_{0}", _msgid), Me)

        Try
            _host.MailCollection.Add(Key, Me)
        Catch ex As System.Exception
            LogData(ex)
        End Try
        SetHeaderTitle()

    End Sub

    Private Sub RemoveWord(ByVal box As TextBox)
        Try
            ' Define "Ctrl+Backspace"-equivalent.
            Dim RegexBackspace As New Regex("(^\W)?\w*\W*$", RegexOptions.Compiled)
            ' Only the text before the caret is searched, so the $ anchor falls at the caret.
            ' Example: "hello world  " with the caret at 13 matches "world  " at index 6, which
            ' leaves "hello " with the caret at 6.
            Dim match As Match = RegexBackspace.Match(box.Text, 0, box.SelectionStart)
            If match.Success Then
                ' Remove the previous word and position the cursor at start of selection.
                box.Text = box.Text.Remove(match.Index, match.Length)
                box.SelectionStart = match.Index
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both TextChanged and Resize. BeginInvoke defers the length and direction checks
    ''' until the current event finishes. It needs a window handle, so nothing is queued before the
    ''' form is created.
    ''' </summary>
    Private Sub txtMail_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtMail.TextChanged, txtMail.Resize
        Try
            If Not Me.Created Then Return

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 CheckLength()

                                                 CheckSendBoxRTL(False)
                                             End Sub))
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When files are not kept on the server, the sender given by _uid must be online. If the
    ''' sender is offline or inactive, a message is shown and nothing is requested. If the user
    ''' lookup returns Nothing, the request still proceeds. Requests are tracked by original file
    ''' name, so clicking the same attachment again sends nothing until the download completes.
    ''' </summary>
    Private Sub DownloadFile(ByVal fileName As String)
        Try
            If PLUGIN_HOST.IsSaveFileOnServer() = False Then
                Dim usr As UserInfo = UserServices.GetUser(_uid)
                If usr IsNot Nothing AndAlso (usr.UserStatus = UserStatus.Offline OrElse usr.UserStatus = UserStatus.Inactive) Then
                    MessageBox.Show(String.Format("{0} " & ChangeLanguageForText("is not online! Try again later"), usr.Name), PRODUCT_NAME)
                    Exit Sub
                End If
            End If
            Dim downFileName As String = MailModule.GetOrgFileName(fileName)

            If _downloadList Is Nothing Then _downloadList = New List(Of String)
            If Not _downloadList.Contains(downFileName) Then
                _downloadList.Add(downFileName)

                SendDownloadFileRequest(fileName)
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SendDownloadFileRequest(ByVal fileName As String)
        Try
            Dim mailLocation As String = String.Empty
            If IsMail() Then
                ' Only mail gets a location, "MailSent" or "MailInbox"; announcements pass an
                ' empty string.
                mailLocation = IIf(_mailsent, "MailSent", "MailInbox")
            End If
            MailActions.SendDownloadFileRequest(_messageId, fileName, _fromJid, Tag, mailLocation, _receiveddate, _remoteServerID, _from)
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds up the Progress of every FileWorker. numWorkers holds the worker count times 100, the
    ''' total reached when every worker reports 100.
    ''' </summary>
    Public Sub UpdateProgressBar()
        Try
            If FileWorkers Is Nothing Then Return
            Dim numWorkers As Short = CShort(FileWorkers.Count) * 100, progress As Short
            For Each workerKey As String In FileWorkers.Keys
                Dim worker As FileWorker = FileWorkers.Item(workerKey)
                progress += worker.Progress
            Next

        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the file out of _downloadList so it can be requested again, then rewrites the mail's
    ''' stored attachment list through UpdateDownloadFile.
    ''' </summary>
    Public Sub DownloadFileCompleted(ByVal fileFullPath As String)
        Try
            'Remove the file from _downloadList collection
            Dim filename As String = Path.GetFileName(fileFullPath)
            RemoveDownloadFile(filename)

            Dim cnt As Integer = FileWorkers.Count
            Dim downloadFileName As String = MailModule.GetOrgFileName(filename)

            Dim mailLocation As String = If(_mailsent, _mailSentPath, _mailInboxPath)

            'Update DB
            UpdateDownloadFile(filename)
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveDownloadFile(ByVal filename As String)
        Try
            If _downloadList Is Nothing Then Return
            ' The original name is used to remove the entry, as DownloadFile used it to add, so
            ' the downloaded name still finds the pending entry. Removing a name that is not in
            ' the list does nothing.
            _downloadList.Remove(MailModule.GetOrgFileName(filename))
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' FilesAttached holds file names separated by semicolons. An entry whose original name matches
    ''' the downloaded file is replaced: sent mail stores the new name combined with _mailSentPath,
    ''' received mail the bare new name. Other entries are kept, blank ones are dropped, and every
    ''' entry is written followed by a semicolon. Example: "a.txt;b.doc" with b.doc downloaded into
    ''' the inbox becomes "a.txt;" plus the new name plus ";". Announcements are skipped.
    ''' </summary>
    Private Sub UpdateDownloadFile(ByVal newFileName As String)
        Try
            If Not IsAnnouncement() Then
                Dim fileColumn As String = DBHelper.OMLOGDB.GetMail(_tablename, _msgid).FilesAttached

                Dim filenames2 As String() = fileColumn.Split(";"c)
                Dim sb As New Text.StringBuilder
                Dim downFileName As String = MailModule.GetOrgFileName(newFileName)

                'Gather al existing file names
                For Each file2 As String In filenames2
                    If Not String.IsNullOrEmpty(file2.Trim) Then
                        If MailModule.GetOrgFileName(file2) = downFileName Then
                            If _mailsent Then
                                sb.AppendFormat("{0};", Path.Combine(_mailSentPath, newFileName))
                            Else
                                sb.AppendFormat("{0};", newFileName)
                            End If

                            'Append downloaded file name
                        Else
                            sb.AppendFormat("{0};", file2)
                        End If
                    End If
                Next

                DBHelper.OMLOGDB.UpdateFileInMail(_tablename, _msgid, sb.ToString())
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Private Function ChangeSpellCheckLanguage() As Boolean
        Try
            If _host.GetSpellCheck Then
                ' Keeps only the language part of the input culture, so "en-US" becomes "en".
                Dim spellLanguage As String = InputLanguage.CurrentInputLanguage.Culture.ToString().Split("-")(0)

                ' An unchanged language, or none (Mono's input language has no culture), leaves the
                ' function returning False, which makes the caller re-enable the text box.
                If spellLanguage.Equals(_defaultlang) Then Exit Try
                _defaultlang = spellLanguage

                ' _defaultlang has already been updated, so an empty language is remembered and
                ' the checker is left as it was.
                If Not String.IsNullOrEmpty(spellLanguage) Then
                    NHunspellTextBoxExtender1.DisableTextBoxBase(txtMail)

                    NHunspellTextBoxExtender1.ChangeSpellCheckLanguage()

                    NHunspellTextBoxExtender1.SetSpellCheckEnabled(txtMail, True)
                    ' True is returned only after the checker has been switched to a new,
                    ' non-empty language; every other path returns False.
                    Return True
                End If
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' When spell checking is on, a language switch is tried first; if none happened, the existing
    ''' checker is re-attached to the body. When it is off, the checker is detached.
    ''' </summary>
    Private Sub frmMailCompose_DoggleSpellCheck() Handles Me.DoggleSpellCheck
        If _host.GetSpellCheck Then

            If Not ChangeSpellCheckLanguage() Then

                NHunspellTextBoxExtender1.EnableTextBoxBase(New TextBoxBase() {txtMail})
            End If


        Else

            NHunspellTextBoxExtender1.DisableTextBoxBase(txtMail)

        End If

    End Sub

    Private Sub CenterReceivedFileItems()
        Try
            pnlTop.Height = GetPanelTopHeight(False)
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMailUser2_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        If dgvUsers.Visible Then dgvUsers.Visible = False

    End Sub

    ''' <summary>
    ''' Scans the recipient panel from the end for the input box and closes the control just before
    ''' it, which is the last recipient added. If the input box is the panel's first control,
    ''' nothing is removed. The scan stops at the first input box it finds.
    ''' </summary>
    Private Sub UserRemovedOnBackSpace(ByVal cc As Boolean)
        Try
            If cc Then

                For i As Integer = FLPanelCC.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPanelCC.Controls(i) Is FlatTextBox Then
                        If i - 1 < 0 Then Exit Sub

                        Dim usr As BELREDOR.Mail.MailUsers = CType(FLPanelCC.Controls(i - 1), BELREDOR.Mail.MailUsers)
                        usr.CloseUser()
                        Exit Sub

                    End If
                Next
            Else

                For i As Integer = FLPanelTo.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPanelTo.Controls(i) Is FlatTextBox Then
                        If i - 1 < 0 Then Exit Sub

                        Dim usr As BELREDOR.Mail.MailUsers = CType(FLPanelTo.Controls(i - 1), BELREDOR.Mail.MailUsers)
                        usr.CloseUser()
                        Exit Sub
                    End If
                Next

            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Backspace in an empty To box removes the last To recipient. Enter hands the typed text to
    ''' tKeyDown. Down moves the suggestion-grid selection one row and focuses the grid. Example:
    ''' with three rows and row 1 current, row 2 becomes selected; on row 2 nothing happens.
    ''' </summary>
    Private Sub txtMailUser2_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Try
            If e.Alt Then

                Select Case e.KeyCode
                    Case Keys.S
                        If Key = "NewMail" Then
                            SaveMail()
                            e.SuppressKeyPress = True
                            Return
                        End If

                End Select
            End If

            Select Case e.KeyCode

                Case Keys.Escape
                    If CanCloseMe(True) = False Then Return

                    e.SuppressKeyPress = True
                    Me.Close()

                Case Keys.Back
                    If txtMailUser2.TBox.Text.Equals("") Then
                        UserRemovedOnBackSpace(False)
                        e.SuppressKeyPress = True
                    End If

                Case Keys.Enter
                    tKeyDown(txtMailUser2)
                    e.SuppressKeyPress = True

                Case Keys.Down
                    If Not dgvUsers.Visible Then Exit Select
                    If dgvUsers.Rows.Count < 2 OrElse dgvUsers.CurrentCell.RowIndex >= dgvUsers.Rows.Count - 1 Then Exit Select

                    CType(dgvUsers(Col.TextBefore, dgvUsers.CurrentCell.RowIndex + 1), BELREDOR.Common.PlainTextAndImageCell).Selected = True

                    dgvUsers.Focus()
                    e.SuppressKeyPress = True

            End Select
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both recipient boxes pass themselves to TtextChanged, so To and CC share one suggestion
    ''' routine.
    ''' </summary>
    Private Sub txtMailUserCC2_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        TtextChanged(txtMailUserCC2)
    End Sub

    Private Sub txtMailUser2_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        TtextChanged(txtMailUser2)
    End Sub

    Private Sub txtMailUserCC2_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        dgvUsers.Visible = False
    End Sub

    ''' <summary>
    ''' Same behaviour as the To box handler, but Backspace removes the last CC recipient.
    ''' </summary>
    Private Sub txtMailUserCC2_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Try
            If e.Alt Then

                Select Case e.KeyCode

                    Case Keys.S
                        If Key = "NewMail" Then
                            SaveMail()
                            e.SuppressKeyPress = True
                            Return
                        End If

                End Select
            End If


            If e.KeyCode = Keys.Escape Then
                If CanCloseMe(True) = False Then Return

                Me.Close()
                e.SuppressKeyPress = True
            End If

            If e.KeyCode = Keys.Back Then
                If txtMailUserCC2.TBox.Text.Equals("") Then
                    UserRemovedOnBackSpace(True)
                    e.SuppressKeyPress = True
                End If
            End If

            If e.KeyCode = Keys.Enter Then
                tKeyDown(txtMailUserCC2)
                e.SuppressKeyPress = True
            End If

            ' Escape is also marked handled, so controls further up do not process it.
            If e.KeyCode = Keys.Escape Then e.Handled = True
            If e.KeyCode = Keys.Down Then
                If Not dgvUsers.Visible Then Return
                If dgvUsers.Rows.Count < 2 OrElse dgvUsers.CurrentCell.RowIndex >= dgvUsers.Rows.Count - 1 Then Return

                CType(dgvUsers(Col.TextBefore, dgvUsers.CurrentCell.RowIndex + 1), BELREDOR.Common.PlainTextAndImageCell).Selected = True

                dgvUsers.Focus()
                e.SuppressKeyPress = True
            End If


        Catch ex As System.Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub pnlto_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlto.Resize

    End Sub

    Private Sub frmMailCompose_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver


    End Sub

#End Region

End Class
