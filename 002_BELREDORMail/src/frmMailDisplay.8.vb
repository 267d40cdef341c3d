' Mail display form partial class. It handles reply-all, copy and select-all in the mail browser,
' and text-direction checks. It also handles close validation, copying a file into the sent folder
' under a free name, and tab activation and deactivation. It applies theme colours, slim scroll
' bars and toolbar sizing. It covers the attachment list's context menu and the announcement
' auto-play queue. Some fields link methods to each other: _lvw is set by the right-click on
' lsvFiles and then read by Open and Open Folder. _isClosingByEsc is set by CanCloseMe and read by
' FormClosing. _audioQueue and _audioCurrentIndex are filled by EnableAutoPlay and reset by
' DisableAutoPlay. AddHandlers and RemoveHandlers must be called as a pair.
Imports System.IO
Imports System.Globalization

Imports BELREDOR.Common
Partial Public Class frmMailDisplay
    Inherits Plugin.Details

    ''' <summary>
    ''' Exceptions here, as in most handlers of this class, go to Func.LogData and are not rethrown,
    ''' so the UI event simply ends.
    ''' </summary>
    Private Sub txtMailUserCC2_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try

            Select Case e.KeyCode
                Case Keys.Shift

            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes this form and the value 1 to the compose form's constructor, then hands the new form
    ''' to the host to show with both flags False.
    ''' </summary>
    Private Sub mnuReplyAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReplyAll.Click
        Try
            Dim frmCompose As New frmMailCompose(Me, 1)
            _host.ShowDetailForm(frmCompose, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' After CopyReceive, focus goes back to the browser document so keyboard input returns to the
    ''' mail body.
    ''' </summary>
    Private Sub mnuCopyReceive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopyReceive.Click
        CopyReceive()
        webrMail.Document.Focus()
    End Sub

    Private Sub mnuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click
        ' SelectAll is run as an HTML document command on the loaded mail, and the document is
        ' refocused so the selection stays active.
        webrMail.Document.ExecCommand("SelectAll", False, Nothing)
        webrMail.Document.Focus()
    End Sub

    ''' <summary>
    ''' A keyboard language switch changes the spell-check language first, then runs the send box
    ''' direction check in full mode.
    ''' </summary>
    Private Sub frmMailDisplay_InputLanguageChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        ChangeSpellCheckLanguage()
        CheckSendBoxRTL(True)
    End Sub

    Private Sub CheckSendBoxRTL(Optional ByVal isFullRTL As Boolean = False)
        Try
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns text direction into a RightToLeft value. Null or empty content falls back to
    ''' Func.IsRTL() with no argument. Otherwise isFullRTL chooses Func.IsFullRTL over
    ''' Func.IsRTL(content). If a check throws, Result keeps its initial No, so the caller gets
    ''' left-to-right.
    ''' </summary>
    Private Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As RightToLeft
        Dim ResultIsRTL As Boolean
        Dim Result As RightToLeft = RightToLeft.No
        Try
            If String.IsNullOrEmpty(content) Then
                ResultIsRTL = Func.IsRTL()
            Else
                If isFullRTL = True Then
                    ResultIsRTL = Func.IsFullRTL(content)
                Else
                    ResultIsRTL = Func.IsRTL(content)
                End If
            End If
            If ResultIsRTL = True Then
                Result = RightToLeft.Yes
            Else
                Result = RightToLeft.No
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' _isFormClose lets a close that is already decided go through with no new validation.
    ''' </summary>
    Private Sub frmMailDisplay_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If _isFormClose Then
                Exit Sub
            End If

            ' Validation runs only outside the host's default view and when the close did not come
            ' from Esc. A False answer from CanCloseMe cancels the close.
            If Not PLUGIN_HOST.GetDefaultView AndAlso Not _isClosingByEsc Then ' have to check multi view
                If Not CanCloseMe() Then
                    e.Cancel = True
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On right click, reads Unicode text from the clipboard. Clipboard.GetText gives an empty
    ''' string when there is no text, and the Equals check filters that out.
    ''' </summary>
    Private Sub txtMailUser2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim clipText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If Not clipText.Equals("") Then
                    If clipText.Contains(";") Then
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same clipboard check as txtMailUser2_MouseDown, for the CC box.
    ''' </summary>
    Private Sub txtMailUserCC2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim clipText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                If Not clipText.Equals("") Then
                    If clipText.Contains(";") Then
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a file into MAIL_SENT_PATH under a name not yet used there, and returns the new full
    ''' path. For example, if report.pdf is taken, it tries report(1).pdf, then report(2).pdf, and
    ''' so on. On any exception the source path is returned instead, so the caller still gets a
    ''' usable path.
    ''' </summary>
    Private Function CopyFileToSentBox(ByVal sourceFullPath As String) As String
        Dim fileName = Path.GetFileName(sourceFullPath)
        Dim destinationFull As String = Path.Combine(MAIL_SENT_PATH, fileName)
        Try
            Dim intReturn As Int16 = 0
            Dim fileNameWithOutExt As String = Path.GetFileNameWithoutExtension(sourceFullPath)
            Dim fileExt As String = Path.GetExtension(sourceFullPath)

            ' Stems longer than 50 characters are cut to their first 46. A 60-character stem
            ' therefore becomes 46 characters plus the extension.
            If fileNameWithOutExt.Length > 50 Then
                fileNameWithOutExt = Strings.Left(fileNameWithOutExt, 46)
                fileName = String.Format("{0}{1}", fileNameWithOutExt, fileExt)
            End If

            If IO.File.Exists(Path.Combine(MAIL_SENT_PATH, fileName)) Then
                ' Strips a trailing "(n)" from the stem before numbering. A taken name
                ' report(3).pdf then yields report(1).pdf rather than report(3)(1).pdf.
                Dim m = System.Text.RegularExpressions.Regex.Match(fileNameWithOutExt, "^(?<Filename>.*)\((?<Number>\d*)\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If m.Success Then
                    fileNameWithOutExt = m.Groups("Filename").Value
                End If

                Do
                    intReturn = intReturn + 1
                    ' After 50 numbered tries, the suffix becomes a timestamp in invariant
                    ' culture. The loop still goes on until the name is free.
                    If intReturn > 50 Then
                        fileName = String.Format("{0}({1}){2}", fileNameWithOutExt, Now.ToString("yyyyMMddhhmmss", CultureInfo.InvariantCulture), fileExt)
                    Else
                        fileName = String.Format("{0}({1}){2}", fileNameWithOutExt, intReturn, fileExt)
                    End If
                Loop Until Not IO.File.Exists(Path.Combine(MAIL_SENT_PATH, fileName))
            End If
            destinationFull = Path.Combine(MAIL_SENT_PATH, fileName)
            ' File.Copy without overwrite throws if the target appears between the check and the
            ' copy. The Catch then returns the source path.
            IO.File.Copy(sourceFullPath, destinationFull)
        Catch ex As Exception
            Func.LogData(ex)
            destinationFull = sourceFullPath
        End Try
        Return destinationFull
    End Function
    Private Sub lblReply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblReply.Click


        ' Clicking the label runs the same code as the Reply menu item.
        mnuReply.PerformClick()
    End Sub

    Private Sub frmMailDisplay_ActivePluginForm(ByVal key As String) Handles Me.ActivePluginForm
        Try
            ' For mail forms, select-tab is raised with this form's own Key, not the key argument.
            ' Header heights are redone only when _msgid is non-empty.
            ToggleHeaderControls()
            If IsMail() Then
                EventHandlers.RaiseSelectTab(Me.Key)
                If Not String.IsNullOrEmpty(_msgid) Then
                    ResetToCCHeight()
                    AdjustMailSpace()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub frmMailDisplay_DeactivePluginForm(ByVal key As String) Handles Me.DeactivePluginForm
        Try
            ' If either audio backend is in use, leaving the tab stops playback. Otherwise only
            ' the playing status is hidden.
            If IsMail() Then EventHandlers.RaiseUnselectTab(Me.Key)
            ' Stop audio when the form is deactivated
            If _usingDirectShow OrElse _usingNAudio Then
                StopAudioPlayback()
            Else
                HidePlayingStatus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Function IsContiainAllUsers(ByVal users As String) As Boolean
        Try
            ' Substring test against the first two entries of _allUsers. If it throws, the
            ' function reaches its end without a Return and gives the default False.
            If users.Contains(_allUsers(0)) Then
                Return True
            End If
            If users.Contains(_allUsers(1)) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Private Function IsEqualToAllUsers(ByVal user As String) As Boolean
        Try
            ' Exact match against any entry of _allUsers. An exception also yields the default
            ' False.
            Return _allUsers.Contains(user)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#Region "Template"
    Private Sub AddHandlers()
        Try
            ' RemoveHandlers must name these same methods for the two subscriptions to be removed.
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler EventHandlers.SentMail, AddressOf OnAfterMailSent
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler EventHandlers.SentMail, AddressOf OnAfterMailSent
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub InitSlimScrollBars()
        Try
            ' The check on _slimScrollTo keeps repeat calls from creating a second pair. The To
            ' and CC bars are always created together.
            If _slimScrollTo IsNot Nothing Then Exit Sub

            _slimScrollTo = NewChipSlimBar(FLPanelUsers)
            _slimScrollCC = NewChipSlimBar(FLPanelCCUsers)
        Catch ex As Exception
            Func.LogData("InitSlimScrollBars", ex)
        End Try
    End Sub
    Private Function NewChipSlimBar(ByVal panel As Control) As SlimGridScrollBar
        ' A themed, auto-hiding bar with a 4-pixel thumb, attached to the given chip panel.
        Dim Sb = New SlimGridScrollBar With {.UseTheme = True, .AutoHide = True, .ThumbWidth = 4}
        Sb.AttachPanel(panel)
        Return Sb
    End Function
    Private Sub OnThemeChange()
        Try
            ' Order: form background, control colours, scroll bar themes, header controls, and
            ' then the style sheet again on both the mail and print browsers.
            SetBgColor()
            SetTemplateColor()

            If _slimScrollTo IsNot Nothing Then _slimScrollTo.ApplyTheme()
            If _slimScrollCC IsNot Nothing Then _slimScrollCC.ApplyTheme()
            ToggleHeaderControls()

            AppendStyleSheet(webrMail)
            AppendStyleSheet(WebPrint)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        ' Layout is suspended around the many colour changes. ResumeLayout sits after the Try, so
        ' it still runs if an exception is logged.
        Me.SuspendLayout()
        Try
            'link detail
            pnlBottom.BackColor = Template.CHAT_BG_COLOR
            pnlccenter.BackColor = Template.CHAT_BG_COLOR
            PnlccToUsers.BackColor = Template.CHAT_BG_COLOR

            pnlccUsers.BackColor = Template.CHAT_BG_COLOR
            pnlcenter.BackColor = Template.CHAT_BG_COLOR
            pnlDCenter.BackColor = Template.CHAT_BG_COLOR
            pnldisl.BackColor = Template.CHAT_BG_COLOR
            pnlDUsername.BackColor = Template.CHAT_BG_COLOR
            pnlFileReceived.BackColor = Template.CHAT_BG_COLOR
            pnlhtml.BackColor = Template.CHAT_BG_COLOR
            PnlhtmMail.BackColor = Template.CHAT_BG_COLOR
            pnllsvccusers.BackColor = Template.CHAT_BG_COLOR
            pnllsvrusers.BackColor = Template.CHAT_BG_COLOR
            pnlphotocenter.BackColor = Template.CHAT_BG_COLOR
            pnlrrUsers.BackColor = Template.CHAT_BG_COLOR
            pnlSaveAttachment.BackColor = Template.CHAT_BG_COLOR
            pnlSFiles.BackColor = Template.CHAT_BG_COLOR
            ' The header panel takes the tab separator colour, not the background colour the other
            ' panels use.
            pnlHeader.BackColor = Template.CHAT_TAB_SEP
            pnlHeaderTop.BackColor = Template.CHAT_BG_COLOR
            pnlToolBar.BackColor = Template.CHAT_BG_COLOR
            pnlTop.BackColor = Template.CHAT_BG_COLOR
            PnlTopArrow.BackColor = Template.CHAT_BG_COLOR
            PnlToUsers.BackColor = Template.CHAT_BG_COLOR

            tsMailDisplay.BackColor = Template.CHAT_BG_COLOR

            lsvFiles.BackColor = Template.CHAT_BG_COLOR
            lsvFiles.ForeColor = Template.HEADER_FORE_COLOR2

            FLPanelUsers.BackColor = Template.CHAT_BG_COLOR
            FLPanelCCUsers.BackColor = Template.CHAT_BG_COLOR
            tbrlbltmr.ForeColor = Template.HEADER_FORE_COLOR2

            lblSto.ForeColor = Template.CONTROL_CAPTION_COLOR
            lblccSto.ForeColor = Template.CONTROL_CAPTION_COLOR
            lblSender.ForeColor = Template.HEADER_FORE_COLOR2
            lblSenton1.ForeColor = Template.LIGHT_COLOR
            lblSubjd.ForeColor = Template.HEADER_FORE_COLOR2
            lblHeaderTitle.ForeColor = Template.CHAT_NAME_HEADER
            ' Each child of FLPanelUsers is cast to Label. A child of another type throws, and the
            ' Catch then skips ToggleHeaderControls.
            For Each lbl As Label In FLPanelUsers.Controls
                lbl.ForeColor = Template.FORE_COLOR
            Next
            ToggleHeaderControls()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub
    Private Sub SetBgToFlowLayout(ByVal fPnl As FlowLayoutPanel)

        Try
            ' Walks the children from last to first and recolours only those of type MailUsers.
            ' Other controls are left unchanged.
            For i As Int16 = fPnl.Controls.Count - 1 To 0 Step -1
                If TypeOf fPnl.Controls(i) Is MailUsers Then
                    CType(fPnl.Controls(i), MailUsers).SetBackColor()
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Public Sub SetBGColor()

        ' Passes the dark-theme flag and the active and inactive background colours to the base
        ' Plugin.Details implementation.
        MyBase.SetBGColor(Template.IS_DARK_THEME, _
                            Template.ACTIVE_BG_COLOR2, _
                             Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    Private Sub ContextMenu_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ' While the pointer is over a submenu item, its parent's drop-down is kept from
        ' auto-closing; MouseLeave turns auto-close back on. There is no Try here, so the sender
        ' must be a ToolStripMenuItem whose OwnerItem is also one, or the cast throws.
        CType(CType(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).DropDown.AutoClose = False
    End Sub

    Private Sub ContextMenu_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        CType(CType(sender, ToolStripMenuItem).OwnerItem, ToolStripMenuItem).DropDown.AutoClose = True
    End Sub

#End Region

#Region "Detail Form"

    Private Sub lblDArrow_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDArrow.MouseHover
        ' Hover shows the dot_v_b image, and leaving restores dot_v.
        lblDArrow.Image = My.Resources.Resources.dot_v_b
    End Sub
    Private Sub lblDArrow_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDArrow.MouseLeave
        lblDArrow.Image = My.Resources.Resources.dot_v
    End Sub

    ' Check if the form can be closed.
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean
        ' Calls the CloseTabValidator handler directly with ShowAlert set. If the result is valid,
        ' it stores isClosingByEsc (default True) in _isClosingByEsc for FormClosing to read. If
        ' anything throws, it returns True so the close goes ahead.
        Try
            Dim e As New Plugin.ValidateEventArgs
            e.ShowAlert = True
            Me.frmMailDisplay_CloseTabValidator(e)
            If e.IsValid = True Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return e.IsValid
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return True
    End Function

    Private Sub frmMailDisplay_CloseTabValidator(ByVal args As Plugin.ValidateEventArgs) Handles Me.CloseTabValidator
    End Sub
    Private Sub CompactPhotoCenterIfNoSubject()
        Try
            ' hasSubject is True when the subject text is null, empty or whitespace. That branch
            ' hides the subject and uses the compact sizes: a 40-pixel name panel, a 46-pixel
            ' photo panel, and a 46x46 photo aligned to the top with 2 pixels of top padding.
            Dim hasSubject = String.IsNullOrWhiteSpace(lblSubjd.Text)
            If hasSubject Then
                lblSubjd.Visible = False
                lblPhoto.Visible = True
                lblPhoto.ImageAlign = ContentAlignment.TopCenter
                lblPhoto.Padding = New Padding(0, 2, 0, 0)
                pnlDUsername.Height = 40
                pnlphotocenter.Height = 46
                lblPhoto.Size = New Size(46, 46)
            Else
                lblSubjd.Visible = True
                lblPhoto.Visible = True
                lblPhoto.ImageAlign = ContentAlignment.MiddleCenter
                lblPhoto.Padding = New Padding(0)
                pnlDUsername.Height = 24
                pnlphotocenter.Height = 50
                lblPhoto.Size = New Size(46, 50)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Gives each toolbar item the size w by h, and the separator a size of w-4 by 6. The menu
    ''' height is 4 plus the heights of the items that are Available. For example, w=120 and h=30
    ''' with six available 30-pixel items gives 121 by 184.
    ''' </summary>
    Private Sub SetMenuItemSize(ByVal w As Integer, ByVal h As Integer)
        Try
            mnuToolBar.ShowImageMargin = False
            Dim msize As New Size(w, h)
            mnuPrint.Size = msize
            mnuSave.Size = msize
            mnuReply.Size = msize
            mnuReplyAll.Size = msize
            mnuForward.Size = msize
            mnuDelete.Size = msize
            mnuclose.Size = msize
            mnuGroupAnnouncements.Size = msize
            mnuGroupAnnouncementsSep.Size = New Size(w - 4, 6)
            Dim h1 As Int32 = 4
            For Each iter As ToolStripItem In mnuToolBar.Items

                If iter.Available Then
                    h1 = h1 + iter.Height
                End If

            Next
            mnuToolBar.Size = New Size(w + 1, h1)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the right-clicked item in _lvw, where Open and Open Folder read it. The menu appears
    ''' only when the item's Tag path exists on disk. Open Folder is hidden when local file storage
    ''' is disabled.
    ''' </summary>
    Private Sub lsvFiles_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lsvFiles.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim localItem As ListViewHitTestInfo = lsvFiles.HitTest(e.Location)
                If localItem.Item IsNot Nothing Then
                    _lvw = localItem.Item
                    If IO.File.Exists(_lvw.Tag) Then
                        If Not ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL Then
                            mnuOpenFolder.Visible = False
                        End If
                        mnuOpenfile.Show(lsvFiles, e.Location)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpen.Click
        Try
            ' Acts on the right-clicked item kept in _lvw; any error is only logged.
            Dim fullPath As String = _lvw.Tag
            Dim fileName As String = Path.GetFileName(fullPath)
            If IO.File.Exists(fullPath) Then
                ' An existing file is opened through Process.Start with its shell association.
                ' Otherwise only the bare file name is passed to DownloadFile.
                System.Diagnostics.Process.Start(fullPath)
            Else
                DownloadFile(fileName)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpenFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenFolder.Click
        Try
            ' Acts on the right-clicked item kept in _lvw, as Open does.
            Dim fullPath As String = _lvw.Tag
            Dim fileName As String = Path.GetFileName(fullPath)
            If IO.File.Exists(fullPath) Then
                ' Starts Explorer with /select on the quoted path, so paths with spaces stay
                ' whole. Nothing happens if the file is missing.
                System.Diagnostics.Process.Start("explorer.exe", "/select, """ & fullPath & """")
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuGroupAnnouncements_Click(sender As Object, e As EventArgs) Handles mnuGroupAnnouncements.Click
        Try
            ' Flips the check mark and passes the new state to the host.
            mnuGroupAnnouncements.Checked = Not mnuGroupAnnouncements.Checked
            PLUGIN_HOST.GroupAnnouncement(mnuGroupAnnouncements.Checked)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles auto-play, tells the host, and applies the new state to this form. It then applies
    ''' the state to every other live frmMailDisplay in the host's announcement collection.
    ''' </summary>
    Private Sub mnuAutoPlayAnnouncement_Click(sender As Object, e As EventArgs) Handles mnuAutoPlayAnnouncement.Click
        Try
            mnuAutoPlayAnnouncement.Checked = Not mnuAutoPlayAnnouncement.Checked
            PLUGIN_HOST.AutoPlayAnnouncement(mnuAutoPlayAnnouncement.Checked)

            Dim isChecked = mnuAutoPlayAnnouncement.Checked

            ' Enable or disable AutoPlay for THIS form
            If isChecked Then
                EnableAutoPlay()
            Else
                DisableAutoPlay()
            End If

            ' The keys are copied first so the loop does not run over the live key collection.
            ' ContainsKey then checks again for each key, in case it was removed in the meantime.
            Dim keyList = New List(Of String)()
            For Each key As String In _host.AnnouncementCollection().Keys
                keyList.Add(key.ToString)
            Next
            For Each key As String In keyList
                If _host.AnnouncementCollection().ContainsKey(key) Then
                    Dim frm As frmMailDisplay = TryCast(_host.AnnouncementCollection()(key), frmMailDisplay)
                    ' Skips entries that are not this form type or are disposed. It also skips
                    ' this form, which was handled above.
                    If frm IsNot Nothing AndAlso Not frm.IsDisposed AndAlso frm IsNot Me Then
                        If isChecked Then
                            frm.EnableAutoPlay()
                        Else
                            frm.DisableAutoPlay()
                        End If
                    End If

                End If

            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disable AutoPlay for this specific form
    ''' </summary>
    Friend Sub DisableAutoPlay()
        Try
            ' Stop audio if playing
            If _usingDirectShow OrElse _usingNAudio Then
                ' _audioStopping is set before the timer stops and both backends are cleaned up.
                _audioStopping = True
                If _audioTimer IsNot Nothing Then _audioTimer.Stop()
                CleanupDirectShow()
                CleanupNAudio()
            End If

            ' Clear audio queue
            _audioQueue = Nothing
            _audioCurrentIndex = -1

            ' Hide playing status row
            If pnlPlayingRow Is Nothing Then Exit Sub

            pnlPlayingRow.Visible = False
            ' The top panel height is worked out again only when resizing actually changed the
            ' file panel's height.
            Dim previousHeight = pnlFileReceived.Height
            Me.ResizeFileReceivedPanel()
            If pnlFileReceived.Height <> previousHeight Then
                pnlTop.Height = GetPanelTopHeight(True)
            End If
            Me.Update()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enable AutoPlay for this specific form
    ''' </summary>
    Friend Sub EnableAutoPlay()
        ' Exits early unless the form is an announcement, no backend is already playing, and the
        ' playing row exists. An active playback is therefore never rebuilt.
        Try
            If Not IsAnnouncement() Then
                Exit Sub
            End If
            If _usingDirectShow OrElse _usingNAudio Then Exit Sub
            If pnlPlayingRow Is Nothing Then Exit Sub

            ' Build audio queue from current form (only audio files)
            Dim audioExtensions As String() = {".mp3", ".wav", ".m4a", ".aac", ".wma", ".flac", ".mp4", ".mkv", ".mov"}

            _audioQueue = New List(Of String)()
            For Each item As ListViewItem In lsvFiles.Items
                Dim tagPath = If(item.Tag IsNot Nothing, item.Tag.ToString(), String.Empty)
                Dim namePath = If(Not String.IsNullOrEmpty(item.Name), item.Name, String.Empty)
                ' The path comes from the item's Tag, or from its Name when the Tag is empty. Only
                ' tagPath is ever queued, so an item that has only a Name passes the extension
                ' test but is skipped.
                Dim filePath = If(Not String.IsNullOrEmpty(tagPath), tagPath, namePath)
                If Not String.IsNullOrEmpty(filePath) Then
                    Dim ext = Path.GetExtension(filePath).ToLower()
                    If Array.IndexOf(audioExtensions, ext) >= 0 Then
                        ' Ensure file exists
                        If Not String.IsNullOrEmpty(tagPath) AndAlso Not IO.File.Exists(tagPath) Then
                            ' Try the folder in the list's Tag
                            Dim tagFolder = If(lsvFiles.Tag IsNot Nothing, lsvFiles.Tag.ToString(), "")
                            ' A Tag path that is missing on disk is tried again inside the folder
                            ' stored in lsvFiles.Tag, keeping only its file name.
                            If Not String.IsNullOrEmpty(tagFolder) Then
                                Dim folderCombine = Path.Combine(tagFolder, Path.GetFileName(tagPath))
                                If IO.File.Exists(folderCombine) Then
                                    tagPath = folderCombine
                                End If
                            End If
                        End If

                        ' Add to queue if file exists
                        If Not String.IsNullOrEmpty(tagPath) AndAlso IO.File.Exists(tagPath) Then
                            _audioQueue.Add(tagPath)
                        End If
                    End If
                End If
            Next

            ' If no playable file was found, the queue is reset to Nothing and the row stays as it
            ' was.
            If _audioQueue.Count = 0 Then
                _audioQueue = Nothing
                Exit Sub
            End If

            ' Queue position 0 is set, and the row is made visible after clearing any old status.
            ' Playback itself is not started here.
            _audioCurrentIndex = 0

            ' Show playing status row
            HidePlayingStatus()
            pnlPlayingRow.Visible = True
            Dim previousHeight = pnlFileReceived.Height
            Me.ResizeFileReceivedPanel()
            If pnlFileReceived.Height <> previousHeight Then
                pnlTop.Height = GetPanelTopHeight(True)
            End If
            Me.Update()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
