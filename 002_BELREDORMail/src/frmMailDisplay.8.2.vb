' Shows one received or sent mail or announcement in a form hosted by `_host`, and handles
' closing, printing and attachment downloads. Load applies language, theme, tooltips and layout,
' then calls `DisplayMail` when a message id is set. `EditValues` and `ClosedReceivedAnnouncement`
' keep the host's mail and announcement collections in step with the form's `Key`. Downloads flow
' through `DownloadFile` (deduplicated by original file name in `_downloadList`),
' `SendDownloadFileRequest`, `UpdateProgressBar` (summed over `FileWorkers`) and
' `DownloadFileCompleted`. Completion updates the attachment list, writes the new path back to the
' mail record and may queue media for playback.
Imports System.Text
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing.Printing


Imports BELREDOR.Packet
Imports BELREDOR.User
Imports BELREDOR.Common
Imports BELREDOR.Common.Common
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Plugin
Imports BELREDOR.File

Partial Public Class frmMailDisplay
    Inherits Details
    Implements IMailForm
    ''' <summary>
    ''' The setup order matters here: the user role and handlers come first, then language and
    ''' layout, and `DisplayMail` runs only after the layout is in place. Every exception is logged
    ''' rather than rethrown, so a failing step skips the rest of the setup.
    ''' </summary>
    Private Sub frmMailDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ToolTip1.SetToolTip(lblReply, ChangeLanguageForText("Reply Mail"))
            SetTemplateColor()
            Me.AllowDrop = True
            lsvFiles.Sorting = SortOrder.None
            lsvFiles.ListViewItemSorter = Nothing

            userrole = _host.GetCurrentUserRole()
            ' A missing role counts as "U", so `userrole` is never null after this point.
            If (String.IsNullOrEmpty(userrole)) Then userrole = "U"
            Dim islocaluser As Boolean = userrole.Equals("U")
            AddHandlers()


            Me.ctrlSvMoveTab.SetToolTip(ChangeLanguageForText("Switch Tab"))
            ToolTip1.SetToolTip(lblHeaderClose, "Close")

            ChangeLanguage()
            LoadCustomGroupsMenu()
            Me.AllowDrop = True
            Dim tx As New TextAndImageColumn(TextAndImageType.TEXT_AND_ICON)
            tx.Image = My.Resources.Resources.useronline1
            tx.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            tx.ReadOnly = True
            tx.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            lnkSaveAttach.TabStop = False
            ' Keeps the form's right edge inside the virtual screen with a 20 px margin. Example:
            ' screen width 1920, Width 800 and Left 1300 give 2100 > 1920, so Left becomes 1100.
            If Left + Me.Width > SystemVirtualScreenWidth() Then
                Me.Left = SystemVirtualScreenWidth() - Me.Width - 20
            End If
            ' Caps the attachment progress bar at 10 px high; a shorter bar is left as it is.
            If pbarFileAttachment.Height > 10 Then
                pbarFileAttachment.Height = 10
            End If
            frmMailDisplay_DoggleSpellCheck()

            CenterReceivedFileItems()
            ' The "New Mail" title always passes the outer test, because its text differs from
            ' "New Announcement". A "New Announcement" title resets the header height only when
            ' the item is not an announcement or the form is in default view.
            If Not IsAnnouncement() OrElse _defaultView OrElse Me.Text <> "New Announcement" Then
                If Me.Text.Equals("New Announcement") Then pnlTop.Height = GetPanelTopHeight(False)
                If Me.Text.Equals("New Mail") Then pnlTop.Height = GetPanelTopHeight(False)
            End If
            CheckSendBoxRTL(False)
            ChangeSpellCheckLanguage()
            tsMailDisplay.Renderer = New ToolStripSystemRendererEx
            ' An empty `_msgid` leaves the form blank; `EditValues` sets the id when the form is
            ' reused.
            If Not String.IsNullOrEmpty(_msgid) Then
                DisplayMail(_msgid, _tablename, _mailsent)
            End If
            lblHeaderClose.Visible = _defaultView
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub




    ''' <summary>
    ''' Drops the history menu 20 px below the label's top-left corner.
    ''' </summary>
    Private Sub lblViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblViewLog.Click
        Try
            mnuHistory.Show(Me.lblViewLog, New Point(0, 20))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Maps Windows virtual-key codes 113–123 (`Keys.F2` to `Keys.F12`) to their labels. Any other
    ''' code falls out of the Select and the function returns Nothing.
    ''' </summary>
    Private Function BuildFunctionKey(ByVal pkeycode As Integer) As String
        Select Case pkeycode
            Case 113
                Return "F2"
            Case 114
                Return "F3"
            Case 115
                Return "F4"
            Case 116
                Return "F5"
            Case 117
                Return "F6"
            Case 118
                Return "F7"
            Case 119
                Return "F8"
            Case 120
                Return "F9"
            Case 121
                Return "F10"
            Case 122
                Return "F11"
            Case 123
                Return "F12"
        End Select
    End Function

    ''' <summary>
    ''' The sender must be a `DynamicToolStripMenuItem`, or `CType` throws `InvalidCastException`;
    ''' the item's `Tag` is passed on as the preset shortcut key.
    ''' </summary>
    Private Sub PresetMsg_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim dynamic As DynamicToolStripMenuItem = CType(sender, DynamicToolStripMenuItem)
        SendPresetMessage(dynamic.Tag)
    End Sub

    Public Sub ShowPresetMsgInMenu()
        Try
            DBHelper.OMDB.GetPresetMessages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Settings_click(ByVal sender As Object, ByVal e As System.EventArgs)
        _host.ShowSettings()
    End Sub
    ''' <summary>
    ''' Database failures are logged and not reported to the caller.
    ''' </summary>
    Public Sub SendPresetMessage(ByVal shortcutkey As String)
        Try
            DBHelper.OMDB.GetPresetMsg(shortcutkey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a screen point that places a control of `ctlW` × `ctlH` 10 px inside the form's
    ''' bottom-right corner. Example: Right 1000, Bottom 700 and a 200×100 control give (790, 590).
    ''' After a logged exception the function returns an empty Point.
    ''' </summary>
    Private Function GetChatToolLocation(ByVal ctlW As Int16, ByVal ctlH As Int16) As System.Drawing.Point
        Dim ptIni As System.Drawing.Point
        ptIni = New System.Drawing.Point
        Try
            ptIni.X = Me.Right - ctlW - 10
            ptIni.Y = Me.Bottom - ctlH - 10
            Return ptIni
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns quietly when the browser has no document yet. Otherwise it passes an empty
    ''' stylesheet name and the foreground colour (as an HTML colour string) to the page's
    ''' `settheme` script.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then
                Return
            End If
            Dim ctlStyleSheet As String = String.Empty
            wBrowser.Document.InvokeScript("settheme", {ctlStyleSheet, ColorTranslator.ToHtml(FORE_COLOR)})
            Dim htmlDoc As mshtml.IHTMLDocument2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)

            ' Creating the sheet at index `styleSheets.length` adds it last, so its theme rules
            ' win over earlier sheets of equal specificity.
            Dim cssObject As Object = CType(htmlDoc.createStyleSheet("", htmlDoc.styleSheets.length), mshtml.IHTMLStyleSheet2)

            cssObject.cssText = HtmlHelper.GetThemeCss()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The document must already be loaded; a null `Document` throws here and is logged. The base
    ''' styles go in at index 0, so the sheets added later by `AppendStyleSheet` override them.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Dim wbname As String
        Try
            wbname = wBrowser.Name
            Dim htmlDoc As mshtml.IHTMLDocument2 = CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim cssObject As Object = CType(htmlDoc.createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            cssObject.cssText = HtmlHelper.GetStyles() + vbCrLf + Emojicss.GetEmojiMenuCSS()
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = scriptEl.DomElement
            element.text = HtmlHelper.GetJavascript() + vbCrLf + EmojiMenu.Getemojijs() + vbCrLf + EmojiMenu.ShowEmoji()
            ' The script element is appended before `emojishow2` is invoked so that the function
            ' is defined when it is called.
            head.AppendChild(scriptEl)
            If wBrowser.Document IsNot Nothing Then
                wBrowser.Document.InvokeScript("emojishow2")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any exception from `DisablePanelforDragDrop` is swallowed without logging.
    ''' </summary>
    Private Sub TextBoxFocus()
        Try

            DisablePanelforDragDrop(True)
        Catch ex As Exception
            Exit Sub

        End Try

    End Sub


    ''' <summary>
    ''' One handler serves three separator panels; the sender cast means it only works for Panel
    ''' senders.
    ''' </summary>
    Private Sub pnlAnnline_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlLineFiles.Paint, pnlAnnline.Paint, pnlToolStripLine.Paint
        Try
            Dim pnl As Panel = CType(sender, Panel)
            DrawLine(pnl, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a 1 px line across the full width on the bottom pixel row, for example at y = 4 for a
    ''' panel 5 px high.
    ''' </summary>
    Private Sub DrawLine(ByVal pnl As Panel, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            Using p As New Pen(CONTROL_SEP_COLOR, 1.0F)
                e.Graphics.DrawLine(p, 0, pnl.Height - 1, pnl.Width, pnl.Height - 1)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub pnlLine_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlLine.Paint
        Try
            ' The line under the recipients moves: `pnlLine` draws nothing when CC users exist or
            ' for announcements, while `pnlccLine` draws exactly when CC users exist.
            If FLPanelCCUsers.Controls.Count > 0 OrElse IsAnnouncement() Then Return
            DrawLine(pnlLine, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub pnlcenter_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlcenter.Paint
        ' Only a title of exactly "Announcement" gets the centre separator.
        If Me.Text.Equals("Announcement") Then
            DrawLine(pnlcenter, e)
        End If
    End Sub

    ''' <summary>
    ''' Only the exact `&lt;br&gt;` and `&lt;BR&gt;` become line breaks; forms like `&lt;br/&gt;` or
    ''' `&lt;Br&gt;` are removed with no newline. The non-greedy pattern strips each tag on its own,
    ''' so "a&lt;br&gt;&lt;b&gt;x&lt;/b&gt;" becomes "a", CRLF, "x". A null argument throws.
    ''' </summary>
    Public Function RemoveHTMLTag(ByVal html As String) As String
        html = html.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf)
        Return Regex.Replace(html, "<.*?>", "")
    End Function

    Public Function TrimClipboardText() As String
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Private Sub pnlccLine_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlccLine.Paint
        If FLPanelCCUsers.Controls.Count > 0 Then DrawLine(pnlccLine, e)
    End Sub


    ''' <summary>
    ''' Escape closes the view, and errors during that close are swallowed. The Ctrl shortcuts below
    ''' fire only when Alt is not also held.
    ''' </summary>
    Private Sub webrMail_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webrMail.PreviewKeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ClosedReceivedAnnouncement()
            End Select
        Catch ex As Exception
        End Try
        If (e.Control AndAlso Not e.Alt) Then
            Select Case e.KeyCode
                Case Keys.A
                    webrMail.Document.ExecCommand("SelectAll", False, Nothing)
                Case Keys.C
                    CopyReceive()

            End Select
        End If
    End Sub

    ''' <summary>
    ''' `pos` is in the container's client coordinates and is shifted into each child's coordinates
    ''' by subtracting its Left and Top. Example: a child at (10,20) and pos (15,25) recurse with
    ''' (5,5). The first visible child in `Controls` order that contains the point wins, and the
    ''' search descends to the deepest one. Nothing is returned when no child contains the point.
    ''' </summary>
    Public Shared Function FindControlAtPoint(ByVal container As Control, ByVal pos As Point) As Control
        Dim child As Control
        For Each child In container.Controls
            If child.Visible Then
                If child.Bounds.Contains(pos) Then
                    Dim foundcontrol As Control = FindControlAtPoint(child, New Point(pos.X - child.Left, pos.Y - child.Top))
                    If foundcontrol Is Nothing Then
                        Return child
                    Else
                        Return foundcontrol
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub frmMailDisplay_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            ' "New Announcement" keeps its window state and "New Mail" resets the header height.
            ' Every other title drops TopMost once the form is first shown.
            Select Case Me.Text
                Case "New Announcement"
                Case "New Mail"
                    pnlTop.Height = GetPanelTopHeight(False)
                Case Else
                    Me.TopMost = False
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub frmMailDisplay_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Hiding the form stops active DirectShow or NAudio playback; when neither is in use it
        ' only hides the playing status.
        If Not Me.Visible Then
            If _usingDirectShow OrElse _usingNAudio Then
                StopAudioPlayback()
            Else
                HidePlayingStatus()
            End If
        End If
        ' These steps run on every visibility change, both show and hide. The grey background
        ' applies only when there is a sender, the form is in default view and `colorchange` is
        ' set.
        pnlhtml.Enabled = True
        ChangeDefaultview()
        If _from <> "" Then
            If _defaultView Then
                If colorchange Then
                    ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
                End If
            End If
        End If
        If webrMail.Visible Then
            webrMail.Document.Focus()
        End If
    End Sub

    Private Sub frmMailDisplay_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' Minimizing turns off the drag-drop panel and records the state in `minwin`; the
            ' other window states need no extra handling here.
            If Me.WindowState = FormWindowState.Minimized Then
                DisablePanelforDragDrop(False)
                minwin = True
            Else
                Select Case Me.WindowState
                    Case FormWindowState.Maximized
                    Case FormWindowState.Normal
                End Select
            End If
            ChangeMailInputBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeMailInputBox()
        Try
            If Me.Visible Then
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ClosedReceivedAnnouncement()
        Try
            ' The inner Try makes sure `Me.Close` still runs when removing from the host
            ' collections or closing the tab fails.
            Try
                If IsMail() Then
                    _host.MailCollection.Remove(Key)
                Else
                    ' Announcements are removed under both `_messageId` and `Key`, so the entry
                    ' goes whichever id it was stored under.
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(Key)
                End If
                ' Only the default (tabbed) view owns a host tab that must be closed.
                If _defaultView = True Then _host.CloseTab(Me.Text, False)
            Catch ex As Exception
                LogData(ex)
            End Try
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuclose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuclose.Click
        Try
            ' A merged announcement is first closed only for this form on the host side, then goes
            ' through the normal close path.
            If IsValidMergeAnnouncement() Then
                _host.ClosedMeOnly(Key)
            End If
            ClosedReceivedAnnouncement()
        Catch ex As Exception
            LogData(ex)
        End Try
        Exit Sub

    End Sub


    Private Sub CheckLength()
    End Sub
    ''' <summary>
    ''' Splits `_stringToPrint` into pages. `MeasureString`, with word trimming and a layout one
    ''' font line shorter than the margins, returns in `printLen` how many characters fit. Those are
    ''' drawn and the rest is kept for the next page. Example: 5000 characters with 1800 fitting
    ''' prints 0–1799 and leaves 3200 with `HasMorePages` set. The text is used up as pages print,
    ''' so it must be set again before each print job.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Try
            Dim printLen As Integer
            Dim stringForPage As String
            Dim printFont As Font = Me.Font
            Dim strFormat As StringFormat
            Dim Item As ListViewItem
            strFormat = New StringFormat()
            Dim rectPrintArea As New RectangleF(e.MarginBounds.Left,
                e.MarginBounds.Top, e.MarginBounds.Width,
                e.MarginBounds.Height)
            Dim rectSizeF As New SizeF(e.MarginBounds.Width,
                       e.MarginBounds.Height - printFont.GetHeight(e.Graphics))
            strFormat.Trimming = StringTrimming.Word
            e.Graphics.MeasureString(_stringToPrint, printFont,
                   rectSizeF, strFormat,
                   printLen, 1)
            stringForPage = _stringToPrint.Substring(0, printLen)
            e.Graphics.DrawString(stringForPage, printFont,
                Brushes.Black, rectPrintArea, strFormat)
            If printLen < _stringToPrint.Length Then
                _stringToPrint = _stringToPrint.Substring(printLen)
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Exit Sub
    End Sub

    Public Sub EditValues(ByVal msgid As String, ByVal tablename As String, ByVal mailsent1 As Boolean)
        ' The old key is captured before `Key` is replaced, because the host tab is renamed from
        ' it.
        Dim tempfromkey As String = Key
        Try
            _host.MailCollection.Remove(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
        Mailusers.Clear()
        _cgname = ""
        TogUsers = ""
        _msgid = msgid
        _tablename = tablename
        _mailsent = mailsent1
        ' The key scheme is "M_" plus the message id, for example "M_42" for id "42"; it is used
        ' both for the collection entry and the tab.
        Key = String.Format("M_{0}", _msgid)
        ImageKey = "Mail"
        Me.Tag = "M"
        Me.Text = "Mail"
        _mailsame = True
        _host.ChangeTabTitle(tempfromkey, Me.Text, String.Format("M_{0}", _msgid), Me)
        Try
            ' A failed add, such as a duplicate key, is logged and the form still updates its
            ' header.
            _host.MailCollection.Add(Key, Me)
        Catch ex As Exception
            LogData(ex)
        End Try
        SetHeaderTitle()

    End Sub
    ''' <summary>
    ''' Deletes the word before the caret. The pattern is matched only on text from 0 to
    ''' `SelectionStart`, so `$` anchors at the caret. Example: "hello world " with the caret at 12
    ''' matches "world " at 6, leaving "hello " with the caret at 6.
    ''' </summary>
    Private Sub RemoveWord(ByVal box As TextBox)
        Try
            Dim wordPartern As New Regex("(^\W)?\w*\W*$", RegexOptions.Compiled)
            Dim match As Match = wordPartern.Match(box.Text, 0, box.SelectionStart)
            If match.Success Then
                box.Text = box.Text.Remove(match.Index, match.Length)
                box.SelectionStart = match.Index
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DownloadFile(ByVal fileName As String)
        Try
            ' When files are not stored on the server, the sender must be online to serve them; an
            ' offline or disconnected sender gets a message and no request.
            If Not PLUGIN_HOST.IsSaveFileOnServer() Then
                Dim userInfo As User.UserInfo = UserServices.GetUser(_uid)
                If userInfo IsNot Nothing Then
                    Select Case userInfo.UserStatus
                        Case UserStatus.Offline, UserStatus.Disconnected
                            MessageBox.Show(String.Format("{0} " + ChangeLanguageForText("is not online! Try again later"), userInfo.Name), PRODUCT_NAME)
                            Return
                    End Select
                End If
            End If
            Dim orgFilename As String = GetOrgFileName(fileName)
            If _downloadList Is Nothing Then
                _downloadList = New List(Of String)
            End If
            ' Requests are deduplicated by original file name, so a second click on the same
            ' attachment does nothing until `RemoveDownloadFile` clears the entry on completion.
            If _downloadList.Contains(orgFilename) Then
                Return
            Else
                _downloadList.Add(orgFilename)
                SendDownloadFileRequest(fileName)
            End If
            Return
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The folder name is "MailSent" or "MailInbox" only for mails; announcements send an empty
    ''' folder name.
    ''' </summary>
    Public Sub SendDownloadFileRequest(ByVal fileName As String)
        Try
            Dim folderName As String = String.Empty
            If IsMail() Then
                folderName = IIf(_mailsent, "MailSent", "MailInbox")
            End If
            MailActions.SendDownloadFileRequest(_messageId, fileName, _fromJid, Tag, folderName, _receiveddate, _remoteServerID, _from)
            Exit Sub
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each worker adds 100 to the bar's maximum and its `Progress` to the value. Example: three
    ''' workers at 100, 50 and 0 give Maximum 300 and Value 150. Without a `FileWorkers` collection
    ''' nothing changes.
    ''' </summary>
    Public Sub UpdateProgressBar()
        Try
            If FileWorkers Is Nothing Then Return
            Dim totalItem As Int16 = FileWorkers.Count * 100
            If pbarFileAttachment.Maximum <> totalItem Then pbarFileAttachment.Maximum = totalItem
            If Not pbarFileAttachment.Visible Then pbarFileAttachment.Visible = True
            Dim totalProgress As Int16 = 0
            For Each fileId As String In FileWorkers.Keys
                Dim worker As FileWorker = CType(FileWorkers(fileId), FileWorker)
                totalProgress = totalProgress + worker.Progress
            Next
            pbarFileAttachment.Value = totalProgress
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Completion frees the dedup entry and hides the bar once no workers remain. It then finds the
    ''' list item with the same original name and points its Tag at the saved file: the full path
    ''' for announcements, or the sent or inbox folder plus the file name for mails.
    ''' </summary>
    Public Sub DownloadFileCompleted(ByVal fileFullPath As String)
        Try
            Dim actualFileName As String = Path.GetFileName(fileFullPath)
            RemoveDownloadFile(actualFileName)
            If FileWorkers.Count = 0 Then
                pbarFileAttachment.Value = 0
                pbarFileAttachment.Visible = False
            End If
            Dim orgFileName As String = GetOrgFileName(actualFileName)
            Dim folderName As String
            ' Pointing the Tag at the saved file lets later opens of the attachment use the local
            ' copy.
            If _mailsent Then folderName = _mailSentPath Else folderName = _mailInboxPath
            For Each itm As ListViewItem In lsvFiles.Items
                If GetOrgFileName(itm.Name) = orgFileName Then
                    itm.Text = TrimFile(actualFileName)
                    itm.Name = actualFileName
                    If IsAnnouncement() Then
                        itm.Tag = fileFullPath
                    Else
                        itm.Tag = Path.Combine(folderName, actualFileName)
                    End If
                    Exit For
                End If
            Next
            UpdateDownloadFile(actualFileName)

            ' Auto-play audio/video announcement files
            If IsAnnouncement() AndAlso PLUGIN_HOST.GetAutoPlayAnnouncement() Then
                ' Extensions are lower-cased before comparing, and the queue ignores a path
                ' already present. Playback starts at index 0 only when nothing is playing (no
                ' DirectShow, no NAudio, playing row hidden); otherwise the file waits in the
                ' queue.
                Dim ext As String = Path.GetExtension(fileFullPath).ToLower()
                Dim mediaExts() As String = {".mp3", ".wav", ".m4a", ".aac", ".wma", ".flac", ".mp4", ".mkv", ".mov"}
                If Array.IndexOf(mediaExts, ext) >= 0 Then
                    If _audioQueue Is Nothing Then _audioQueue = New List(Of String)()
                    If Not _audioQueue.Contains(fileFullPath) Then _audioQueue.Add(fileFullPath)
                    If Not _usingDirectShow AndAlso Not _usingNAudio AndAlso Not pnlPlayingRow.Visible Then
                        _audioCurrentIndex = 0
                        PlayAudioAtIndex(0)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keyed by the original file name, so it removes the same entry `DownloadFile` added even if
    ''' the saved name differs.
    ''' </summary>
    Public Sub RemoveDownloadFile(ByVal filename As String)
        Try
            If _downloadList Is Nothing Then Return
            _downloadList.Remove(GetOrgFileName(filename))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the mail's semicolon-separated `FilesAttached` list. The entry with the same
    ''' original name as the new file is replaced: a sent mail stores the full sent-folder path, an
    ''' inbox mail only the file name. Empty entries are dropped and every kept entry ends with ";",
    ''' so "a;;b", where b matches new name n, becomes "a;n;" for an inbox mail. Announcements are
    ''' not stored this way and are skipped.
    ''' </summary>
    Private Sub UpdateDownloadFile(ByVal newFileName As String)
        Try
            If IsAnnouncement() Then Return
            Dim arrFiles As String() = DBHelper.OMLOGDB.GetMail(_tablename, _msgid).FilesAttached.Split(";")
            Dim sb As New StringBuilder
            Dim newOriginalFileName As String = GetOrgFileName(newFileName)
            For Each fileName As String In arrFiles
                If String.IsNullOrEmpty(fileName.Trim()) Then Continue For
                If GetOrgFileName(fileName) = newOriginalFileName Then
                    If _mailsent Then
                        sb.AppendFormat("{0};", Path.Combine(_mailSentPath, newFileName))
                    Else
                        sb.AppendFormat("{0};", newFileName)
                    End If
                    Continue For
                End If
                sb.AppendFormat("{0};", fileName)
            Next
            DBHelper.OMLOGDB.UpdateFileInMail(_tablename, _msgid, sb.ToString())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when spell check is off or the input language has not changed. Otherwise it
    ''' keeps the neutral part of the culture ("en-US" gives "en"), stores it in `_defaultlang` and
    ''' returns True. After a logged exception it returns False.
    ''' </summary>
    Private Function ChangeSpellCheckLanguage() As Boolean
        Try
            Dim spellcheck As Boolean = _host.GetSpellCheck()
            If Not spellcheck Then Return False
            Dim lang As String = InputLanguage.CurrentInputLanguage.Culture.ToString().Split("-")(0)
            If lang.Equals(_defaultlang) Then
                Return False
            Else
                _defaultlang = lang
                If Not String.IsNullOrEmpty(lang) Then
                End If
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs on the `DoggleSpellCheck` event as well as from Load, so a language switch is picked up
    ''' whenever spell checking is toggled.
    ''' </summary>
    Private Sub frmMailDisplay_DoggleSpellCheck() Handles Me.DoggleSpellCheck
        If _host.GetSpellCheck() Then
            ChangeSpellCheckLanguage()
        End If
    End Sub

    Private Sub CenterReceivedFileItems()
    End Sub

    Private Sub UserRemovedOnBackSpace(ByVal cc As Boolean)
    End Sub

    Private Sub frmMailDisplay_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
    End Sub


    Private Sub txtMailUser2_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.V
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub txtMailUserCC2_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Back
                Case Keys.Delete

                Case Keys.V

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
