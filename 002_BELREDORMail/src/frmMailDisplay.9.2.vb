' Code-behind for a mail display tab hosted as a plugin detail form: menu and label handlers,
' closing rules, theme colouring, header layout, the attachment context menu and audio autoplay
' for announcement messages. Several members share state. _lvw is set by the attachment list's
' right-click handler and read by Open and Open folder. _isClosingByEsc is set by CanCloseMe and
' read in FormClosing. _audioQueue and _audioCurrentIndex are built by EnableAutoPlay or
' AutoPlayAudioAttachments and cleared by DisableAutoPlay. AddHandlers and RemoveHandlers
' subscribe and unsubscribe the theme-change and sent-mail events as a pair.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Devices
Imports BELREDOR.Common
Imports BELREDOR.File
Imports BELREDOR.OMDB
Imports BELREDOR.Packet
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Text.RegularExpressions

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details

#Region "Menus"

    ''' <summary>
    ''' Opens a compose form built from this display form with the value 1 as its second argument,
    ''' and shows it through the host with both flags False; a failure is only logged.
    ''' </summary>
    Private Sub mnuReplyAll_Click(sender As Object, e As EventArgs) Handles mnuReplyAll.Click
        Try
            Dim frmReply As New frmMailCompose(Me, 1)
            _host.ShowDetailForm(frmReply, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyReceive_Click(sender As Object, e As EventArgs) Handles mnuCopyReceive.Click
        ' Focus goes back to the browser document afterwards so keyboard input stays in the mail
        ' view.
        CopyReceive()
        Me.webrMail.Document.Focus()
    End Sub

    Private Sub mnuSelectAll_Click(sender As Object, e As EventArgs) Handles mnuSelectAll.Click
        ' Runs the browser's SelectAll command on the whole HTML document of the mail view, then
        ' refocuses it so the selection can be copied at once.
        Me.webrMail.Document.ExecCommand("SelectAll", False, Nothing)
        Me.webrMail.Document.Focus()
    End Sub


#End Region

#Region "Form Events"

    Private Sub frmMailDisplay_InputLanguageChanged(ByVal sender As Object, ByVal e As InputLanguageChangedEventArgs) Handles MyBase.InputLanguageChanged
        ' When the keyboard input language changes, spell-check follows the new language and the
        ' send box direction is rechecked with the full right-to-left option.
        ChangeSpellCheckLanguage()
        CheckSendBoxRTL(True)
    End Sub

    Private Sub CheckSendBoxRTL(Optional ByVal isFullRTL As Boolean = False)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty or null content falls back to IsRTL() with no argument; otherwise fullRTL picks
    ''' IsFullRTL over IsRTL(content). The result starts as No, so an exception raised during the
    ''' test returns No.
    ''' </summary>
    Private Function CheckRTL(ByVal content As String, Optional ByVal fullRTL As Boolean = False) As RightToLeft
        Dim isRight As Boolean
        Dim _rtl As RightToLeft = RightToLeft.No

        Try
            If String.IsNullOrEmpty(content) Then
                isRight = IsRTL()
            Else
                If fullRTL Then
                    isRight = IsFullRTL(content)
                Else
                    isRight = IsRTL(content)
                End If
            End If

            If isRight Then
                _rtl = RightToLeft.Yes
            Else
                _rtl = RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return _rtl
    End Function

    Private Sub frmMailDisplay_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Closing proceeds without a prompt when the form is already marked closed, when the
            ' host reports the default view, or when the Esc path was already validated.
            ' CanCloseMe runs last, so its validator and alert are reached only when none of these
            ' holds. Only a failed validation sets Cancel; an exception leaves the close going
            ' ahead.
            If _isFormClose Then Exit Sub

            If ModCommon.PLUGIN_HOST.GetDefaultView() Then Exit Sub

            If _isClosingByEsc OrElse CanCloseMe(True) Then Exit Sub

            e.Cancel = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub txtMailUser2_MouseDown(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim text As String = Windows.Forms.Clipboard.GetText(TextDataFormat.UnicodeText)

                If Not text.Equals("") AndAlso text.Contains(";") Then

                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub txtMailUserCC2_MouseDown(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim text As String = Windows.Forms.Clipboard.GetText(TextDataFormat.UnicodeText)
                If Not text.Equals("") AndAlso text.Contains(";") Then
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a file into the sent-mail folder under a name that does not clash and returns the new
    ''' path; on any failure the source path is returned instead, so the caller always gets a usable
    ''' path.
    ''' </summary>
    Private Function CopyFileToSentBox(ByVal sourceFullPath As String) As String
        Dim fileName As String = IO.Path.GetFileName(sourceFullPath)
        Dim path As String = IO.Path.Combine(ModCommon.MAIL_SENT_PATH, fileName)

        Try
            Dim index As Int16 = 0
            Dim fName As String = IO.Path.GetFileNameWithoutExtension(sourceFullPath)
            Dim ext As String = IO.Path.GetExtension(sourceFullPath)

            ' Base names over 50 characters are cut to their first 46, with the extension kept: a
            ' 60-character name plus ".pdf" becomes 46 characters plus ".pdf".
            If fName.Length > 50 Then
                fName = Strings.Left(fName, 46)
                fileName = String.Format("{0}{1}", fName, ext)
                path = IO.Path.Combine(ModCommon.MAIL_SENT_PATH, fileName)
            End If

            ' This first check uses the name after any shortening, as do the numbered names in
            ' the loop below.
            If IO.File.Exists(path) Then
                ' A trailing "(n)" is stripped so numbering restarts from the base name instead of
                ' stacking: "report(2).pdf" taken gives fName "report", then tries
                ' "report(1).pdf", "report(2).pdf" and so on. Because \d* allows no digits, a bare
                ' "()" suffix is stripped too.
                Dim _match As Match = Regex.Match(fName, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)
                If _match.Success Then
                    fName = _match.Groups("Filename").Value
                End If
                Do
                    index += 1
                    ' From the 51st try on, the counter is replaced by the current time formatted
                    ' with the invariant culture, and the loop still runs until the name is free.
                    If index > 50 Then
                        fileName = String.Format("{0}({1}){2}", fName, Now.ToString("yyyyMMddhhmmss", Globalization.CultureInfo.InvariantCulture), ext)
                    Else
                        fileName = String.Format("{0}({1}){2}", fName, index, ext)
                    End If
                Loop Until Not IO.File.Exists(IO.Path.Combine(ModCommon.MAIL_SENT_PATH, fileName))
            End If
            ' Rebuilt from fileName so both the unchanged and the renamed cases end with the final
            ' target.
            path = IO.Path.Combine(ModCommon.MAIL_SENT_PATH, fileName)
            ' File.Copy without overwrite throws if the target exists; the Catch then returns the
            ' source path.
            IO.File.Copy(sourceFullPath, path)
        Catch ex As Exception
            LogData(ex)
            path = sourceFullPath
        End Try
        Return path
    End Function


    Private Sub lblReply_Click(sender As Object, e As EventArgs) Handles lblReply.Click
        ' The reply label shares the reply menu item's handler by clicking it.
        mnuReply.PerformClick()
    End Sub

#Region "Plugin Form Implementation"

    Private Sub frmMailDisplay_ActivePluginForm(formKey As String) Handles Me.ActivePluginForm
        Try
            ' Header controls are refreshed on every activation; the selected-tab event and the CC
            ' layout work run only for mail. The CC height is reset before the mail space is
            ' recomputed, and only when a message id is loaded.
            ToggleHeaderControls()
            If IsMail() Then
                EventHandlers.RaiseSelectTab(MyBase.Key)
                If Not String.IsNullOrEmpty(_msgid) Then
                    ResetToCCHeight()
                    AdjustMailSpace()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmMailDisplay_DeactivePluginForm(formKey As String) Handles Me.DeactivePluginForm
        Try
            If IsMail() Then
                ' Mail tabs report deselection; any audio playing through DirectShow or NAudio is
                ' stopped, otherwise only the playing status is hidden.
                EventHandlers.RaiseUnselectTab(MyBase.Key)
            End If
            '' Stop audio when tab becomes inactive
            If _usingDirectShow OrElse _usingNAudio Then
                StopAudioPlayback()
            Else
                HidePlayingStatus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Only the first two entries of _allUsers are checked, each as a substring, so a longer user
    ''' string that contains either one also counts.
    ''' </summary>
    Private Function IsContiainAllUsers(ByVal users As String) As Boolean
        Try
            If users.Contains(_allUsers(0)) Then Return True
            If users.Contains(_allUsers(1)) Then Return True
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the substring test above, this needs the whole string to equal one entry of
    ''' _allUsers.
    ''' </summary>
    Private Function IsEqualToAllUsers(ByVal user As String) As Boolean
        Try
            Return _allUsers.Contains(user)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Functions/Routines"

    ''' <summary>
    ''' Each call adds one subscription per event, so it should be paired with one RemoveHandlers
    ''' call. AddressOf on the same method gives equal delegates, which lets RemoveHandler find
    ''' them.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler EventHandlers.SentMail, AddressOf OnAfterMailSent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler EventHandlers.SentMail, AddressOf OnAfterMailSent
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recolours the form and its panels, then re-appends the style sheet to both the mail view and
    ''' the print browser so their HTML picks up the new theme.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            SetTemplateColor()
            ToggleHeaderControls()

            AppendStyleSheet(Me.webrMail)
            AppendStyleSheet(Me.WebPrint)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        ' Layout is suspended so the many colour changes cause a single layout pass; ResumeLayout
        ' sits after the Catch, so it runs even when an assignment throws.
        Me.SuspendLayout()
        Try
            Me.pnlBottom.BackColor = Template.CHAT_BG_COLOR

            Me.pnlccenter.BackColor = Template.CHAT_BG_COLOR
            Me.PnlccToUsers.BackColor = Template.CHAT_BG_COLOR
            Me.pnlccUsers.BackColor = Template.CHAT_BG_COLOR
            Me.pnlcenter.BackColor = Template.CHAT_BG_COLOR
            Me.pnlDCenter.BackColor = Template.CHAT_BG_COLOR
            Me.pnldisl.BackColor = Template.CHAT_BG_COLOR
            Me.pnlDUsername.BackColor = Template.CHAT_BG_COLOR
            Me.pnlFileReceived.BackColor = Template.CHAT_BG_COLOR
            Me.pnlhtml.BackColor = Template.CHAT_BG_COLOR

            Me.PnlhtmMail.BackColor = Template.CHAT_BG_COLOR
            Me.pnllsvccusers.BackColor = Template.CHAT_BG_COLOR
            Me.pnllsvrusers.BackColor = Template.CHAT_BG_COLOR
            Me.pnlphotocenter.BackColor = Template.CHAT_BG_COLOR
            Me.pnlrrUsers.BackColor = Template.CHAT_BG_COLOR
            Me.pnlSaveAttachment.BackColor = Template.CHAT_BG_COLOR
            Me.pnlSFiles.BackColor = Template.CHAT_BG_COLOR

            ' The header takes the tab separator colour, unlike the other panels, which take the
            ' chat background.
            Me.pnlHeader.BackColor = Template.CHAT_TAB_SEP
            Me.pnlHeaderTop.BackColor = Template.CHAT_BG_COLOR
            Me.pnlToolBar.BackColor = Template.CHAT_BG_COLOR
            Me.pnlTop.BackColor = Template.CHAT_BG_COLOR
            Me.PnlTopArrow.BackColor = Template.CHAT_BG_COLOR
            Me.PnlToUsers.BackColor = Template.CHAT_BG_COLOR
            Me.tsMailDisplay.BackColor = Template.CHAT_BG_COLOR


            Me.lsvFiles.BackColor = Template.CHAT_BG_COLOR
            Me.lsvFiles.ForeColor = Template.HEADER_FORE_COLOR2

            Me.FLPanelUsers.BackColor = Template.CHAT_BG_COLOR
            Me.FLPanelCCUsers.BackColor = Template.CHAT_BG_COLOR


            Me.tbrlbltmr.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblSto.ForeColor = Template.CONTROL_CAPTION_COLOR
            Me.lblccSto.ForeColor = Template.CONTROL_CAPTION_COLOR
            Me.lblSender.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblSenton1.ForeColor = Template.LIGHT_COLOR
            Me.lblSubjd.ForeColor = Template.HEADER_FORE_COLOR2
            Me.lblHeaderTitle.ForeColor = Template.CHAT_NAME_HEADER

            ' Each child of FLPanelUsers is treated as a Label; a child of another type raises an
            ' invalid cast that the Catch logs, ending the loop and skipping ToggleHeaderControls.
            For Each lbl As Label In FLPanelUsers.Controls
                lbl.ForeColor = Template.FORE_COLOR
            Next
            ToggleHeaderControls()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Only MailUsers children are recoloured; other control types in the panel are left as they
    ''' are.
    ''' </summary>
    Private Sub SetBgToFlowLayout(ByVal fPnl As FlowLayoutPanel)
        Try

            For i As Int16 = fPnl.Controls.Count - 1 To 0 Step -1
                If TypeOf fPnl.Controls(i) Is MailUsers Then
                    DirectCast(fPnl.Controls(i), MailUsers).SetBackColor()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Overloads Sub SetBGColor()
        ' Passes the theme's dark flag, the active and inactive background colours and an empty
        ' string to the base implementation.
        MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub
    Private Sub ContextMenu_MouseEnter(sender As Object, e As EventArgs)
        ' Keeps the parent dropdown open while the pointer is over a submenu item; MouseLeave
        ' restores AutoClose. The sender must be a ToolStripMenuItem whose OwnerItem is also one,
        ' and there is no Try, so another type throws to the caller.
        Dim mnu As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim mnuItem As ToolStripMenuItem = DirectCast(mnu.OwnerItem, ToolStripMenuItem)
        mnuItem.DropDown.AutoClose = False
    End Sub
    Private Sub ContextMenu_MouseLeave(sender As Object, e As EventArgs)
        Dim mnu As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim mnuItem As ToolStripMenuItem = DirectCast(mnu.OwnerItem, ToolStripMenuItem)
        mnuItem.DropDown.AutoClose = True
    End Sub

    Private Sub lblDArrow_MouseHover(sender As Object, e As EventArgs) Handles lblDArrow.MouseHover
        ' Swaps in the hover image; MouseLeave restores the normal one.
        lblDArrow.Image = My.Resources.dot_v_b
    End Sub

    Private Sub lblDArrow_MouseLeave(sender As Object, e As EventArgs) Handles lblDArrow.MouseLeave
        lblDArrow.Image = My.Resources.dot_v
    End Sub
    ''' <summary>
    ''' Runs the close-tab validator directly with an alert requested. When it passes, the
    ''' isClosingByEsc flag is stored so a later FormClosing exits early. An exception returns True,
    ''' so errors never block closing.
    ''' </summary>
    Private Function CanCloseMe(Optional isClosingByEsc As Boolean = True) As Boolean
        Try
            Dim e As New ValidateEventArgs()
            e.ShowAlert = True
            Call frmMailDisplay_CloseTabValidator(e)
            If e.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return e.IsValid
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function
    Private Sub frmMailDisplay_CloseTabValidator(args As BELREDOR.Plugin.ValidateEventArgs) Handles MyBase.CloseTabValidator
    End Sub


    Private Sub CompactPhotoCenterIfNoSubject()
        Try
            ' With no subject the subject label is hidden and the photo is top-aligned with 2
            ' pixels of padding: username panel 40, photo panel 46, photo 46×46. With a subject:
            ' 24, 50 and 46×50.
            If String.IsNullOrWhiteSpace(lblSubjd.Text) Then
                lblSubjd.Visible = False
                lblPhoto.Visible = True
                lblPhoto.ImageAlign = ContentAlignment.TopCenter
                lblPhoto.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
                pnlDUsername.Height = 40
                pnlphotocenter.Height = 46
                lblPhoto.Size = New Size(46, 46)
            Else
                lblSubjd.Visible = True
                lblPhoto.Visible = True
                lblPhoto.ImageAlign = ContentAlignment.MiddleCenter
                lblPhoto.Padding = New System.Windows.Forms.Padding(0)
                pnlDUsername.Height = 24
                pnlphotocenter.Height = 50
                lblPhoto.Size = New Size(46, 50)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetMenuItemSize(ByVal w As Integer, ByVal h As Integer)
        Dim _sz As Size
        Dim _H As Integer
        Try
            ' Every listed item gets the same w×h size and the separator gets w−4 by 6. The
            ' dropdown height is 4 plus the heights of the available items. For example, with h =
            ' 30 and only the eight sized items and the separator available, it is 4 + 8×30 + 6 =
            ' 250, and the width is w+1.
            mnuToolBar.ShowImageMargin = False
            _sz = New Size(w, h)

            Me.mnuPrint.Size = _sz
            Me.mnuSave.Size = _sz
            Me.mnuReply.Size = _sz
            Me.mnuReplyAll.Size = _sz
            Me.mnuForward.Size = _sz
            Me.mnuDelete.Size = _sz
            Me.mnuclose.Size = _sz

            Me.mnuGroupAnnouncements.Size = _sz
            Me.mnuGroupAnnouncementsSep.Size = New Size(w - 4, 6)

            ' Measure the visible item heights to size the dropdown.
            _H = 4
            For Each item As ToolStripItem In mnuToolBar.Items
                If item.Available Then _H += item.Height
            Next
            mnuToolBar.Size = New Size(w + 1, _H)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Attachment"
    Private Sub lsvFiles_MouseDown(sender As Object, e As MouseEventArgs) Handles lsvFiles.MouseDown
        Try
            ' Only a right-click over an item whose Tag names an existing file shows the menu. The
            ' item is kept in _lvw for the Open and Open folder handlers, and Open folder is
            ' hidden when local log and file storage is off.
            If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub
            ' Check if the pointer is over a ListViewItem.
            Dim hti As ListViewHitTestInfo = lsvFiles.HitTest(e.[Location])
            If hti.Item Is Nothing Then Exit Sub
            _lvw = hti.Item
            If IO.File.Exists(_lvw.Tag) = False Then Exit Sub

            If ModCommon.ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL = False Then
                mnuOpenFolder.Visible = False
            End If
            mnuOpenfile.Show(lsvFiles, e.Location)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        Try
            ' Acts on the right-clicked item kept in _lvw; any error is only logged.
            Dim sPath As String = CType(_lvw.Tag, String)
            Dim fileName As String = IO.Path.GetFileName(sPath)
            ' The menu only appears for existing files, so the download branch covers a file that
            ' disappeared between the right-click and this click. An existing file opens in its
            ' associated application.
            If IO.File.Exists(sPath) Then
                Process.Start(sPath)
            Else
                DownloadFile(fileName)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpenFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenFolder.Click
        Try
            ' Acts on the right-clicked item kept in _lvw, as Open does.
            Dim sPath As String = CType(_lvw.Tag, String)
            Dim fileName As String = IO.Path.GetFileName(sPath)
            If IO.File.Exists(sPath) Then
                'Creating new process for explore file on window
                Dim argument As String = "/select, """ + sPath + """"
                Process.Start("explorer.exe", argument)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "MediaPlayer"

    Private Sub mnuGroupAnnouncements_Click(sender As Object, e As EventArgs) Handles mnuGroupAnnouncements.Click
        Try
            'toggle the new state
            Me.mnuGroupAnnouncements.Checked = Not Me.mnuGroupAnnouncements.Checked
            'save it to db
            ModCommon.PLUGIN_HOST.GroupAnnouncement(Me.mnuGroupAnnouncements.Checked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuAutoPlayAnnouncement_Click(sender As Object, e As EventArgs) Handles mnuAutoPlayAnnouncement.Click
        Dim enable As Boolean
        Try
            'toggle the new state
            Me.mnuAutoPlayAnnouncement.Checked = Not Me.mnuAutoPlayAnnouncement.Checked
            'save to db and cache
            ModCommon.PLUGIN_HOST.AutoPlayAnnouncement(Me.mnuAutoPlayAnnouncement.Checked)
            enable = Me.mnuAutoPlayAnnouncement.Checked
            '
            'set val for each announcement form
            'means - update each tab too
            If enable Then
                EnableAutoPlay()
            Else
                DisableAutoPlay()
            End If
            '
            'update ctab too
            Dim keyList As New List(Of String)
            For Each tabKey As String In _host.AnnouncementCollection().Keys
                keyList.Add(tabKey.ToString())
            Next
            For Each tabKey As String In keyList
                If _host.AnnouncementCollection().ContainsKey(tabKey) Then
                    Dim tab As frmMailDisplay = TryCast(_host.AnnouncementCollection()(tabKey), frmMailDisplay)
                    If tab IsNot Nothing AndAlso Not tab.IsDisposed AndAlso tab IsNot Me Then
                        '' Call EnableAutoPlay/DisableAutoPlay to update the other tabs
                        If enable Then
                            tab.EnableAutoPlay()
                        Else
                            tab.DisableAutoPlay()
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables autoplay mode and stops any playing audio
    ''' </summary>
    Friend Sub DisableAutoPlay()
        Try
            ' Stop playback when autoplay is disabled
            If _usingDirectShow OrElse _usingNAudio Then
                ' The stopping flag is raised first; then the timer is stopped and both the
                ' DirectShow and NAudio cleanups run, whichever one was in use.
                _audioStopping = True
                If _audioTimer IsNot Nothing Then _audioTimer.Stop()
                CleanupDirectShow()
                CleanupNAudio()
            End If

            ' Clear the audio queue and reset index
            _audioQueue = Nothing
            ' The queue and index are reset even when nothing was playing, so a later autoplay
            ' rebuilds from scratch.
            _audioCurrentIndex = -1

            ' Without a player row the method ends before any layout work.
            If pnlPlayingRow Is Nothing Then Exit Sub

            '' Hide the player row
            pnlPlayingRow.Visible = False

            ' Resize FileReceived panel and mail window after hiding player
            Dim oldHeight As Integer = pnlFileReceived.Height
            ' The top panel is recomputed only when hiding the row actually changed the file
            ' panel's height.
            ResizeFileReceivedPanel()
            If pnlFileReceived.Height <> oldHeight Then
                pnlTop.Height = GetPanelTopHeight(True)
            End If

            ' Update UI
            Update()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enables autoplay mode and shows the player for the attachments
    ''' </summary>
    Friend Sub EnableAutoPlay()
        Dim audioExtensions() As String
        Dim oldHeight As Integer
        Try
            ' Runs only for announcements, only while no player is active, so a playing queue is
            ' never replaced, and only when the player row exists.
            If Not IsAnnouncement() Then Exit Sub

            ' Skip if DirectShow or NAudio is already playing
            If _usingDirectShow OrElse _usingNAudio Then Exit Sub
            If pnlPlayingRow Is Nothing Then Exit Sub

            ' Extensions are compared lower-cased, and the list includes video containers as well
            ' as audio formats.
            audioExtensions = New String() {".mp3", ".wav", ".m4a", ".aac", ".wma", ".flac", ".mp4", ".mkv", ".mov"}

            '' Build queue of audio/video files
            _audioQueue = New List(Of String)()
            For Each lvw As ListViewItem In lsvFiles.Items
                Dim itemTagPath As String = If(lvw.Tag IsNot Nothing, lvw.Tag.ToString(), String.Empty)
                Dim itemNameTemp As String = If(Not String.IsNullOrEmpty(lvw.Name), lvw.Name, String.Empty)
                ' The extension comes from the Tag path, or from the item Name when the Tag is
                ' empty; items with neither are skipped. An item known only by Name can pass the
                ' extension test but is never queued here, because queuing needs a Tag path.
                Dim pathToCheck As String = If(Not String.IsNullOrEmpty(itemTagPath), itemTagPath, itemNameTemp)
                If String.IsNullOrEmpty(pathToCheck) Then Continue For

                Dim ext As String = IO.Path.GetExtension(pathToCheck).ToLower()
                If Array.IndexOf(audioExtensions, ext) >= 0 Then
                    '' If tag has path but file doesn't exist yet, try to find in Received folder
                    If Not String.IsNullOrEmpty(itemTagPath) AndAlso Not IO.File.Exists(itemTagPath) Then
                        ' Falls back to the folder kept in the list's own Tag: a missing Tag path
                        ' ending in "a.mp3" is retried as that folder combined with "a.mp3".
                        Dim receivedFolder As String = If(lsvFiles.Tag IsNot Nothing, lsvFiles.Tag.ToString(), "")
                        If Not String.IsNullOrEmpty(receivedFolder) Then
                            Dim possibleReceivedPath As String = IO.Path.Combine(receivedFolder, IO.Path.GetFileName(itemTagPath))
                            If IO.File.Exists(possibleReceivedPath) Then
                                itemTagPath = possibleReceivedPath
                            End If
                        End If
                    End If

                    If Not String.IsNullOrEmpty(itemTagPath) AndAlso IO.File.Exists(itemTagPath) Then
                        _audioQueue.Add(itemTagPath)
                    End If
                End If
            Next

            ' Only show control if we have files
            If _audioQueue.Count = 0 Then
                _audioQueue = Nothing
                Exit Sub
            End If
            _audioCurrentIndex = 0

            HidePlayingStatus()

            '' Show the player row
            pnlPlayingRow.Visible = True

            ' Resize FileReceived panel and mail window after showing player
            oldHeight = pnlFileReceived.Height
            ResizeFileReceivedPanel()
            If pnlFileReceived.Height <> oldHeight Then
                pnlTop.Height = GetPanelTopHeight(True)
            End If

            ' Update UI
            Update()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Automatically plays the first audio attachment if autoplay is enabled
    ''' </summary>
    Private Sub AutoPlayAudioAttachments()
        Dim audioExtensions() As String
        Dim orgFile As String
        Try
            ' Needs an announcement, the host's autoplay setting on, no active player, and no
            ' queue built yet. An existing queue, for example one from EnableAutoPlay, makes it
            ' exit without starting playback.
            If Not IsAnnouncement() Then Exit Sub
            If Not ModCommon.PLUGIN_HOST.GetAutoPlayAnnouncement() Then Exit Sub

            ' Skip if DirectShow or NAudio is already playing
            If _usingDirectShow OrElse _usingNAudio Then Exit Sub

            '' Don't rebuild queue if it's already built (e.g., from EnableAutoPlay)
            If _audioQueue IsNot Nothing AndAlso _audioQueue.Count > 0 Then
                Exit Sub
            End If

            audioExtensions = New String() {".mp3", ".wav", ".m4a", ".aac", ".wma", ".flac", ".mp4", ".mkv", ".mov"}

            '' Build queue of audio/video files
            _audioQueue = New List(Of String)()
            For Each lvw As ListViewItem In lsvFiles.Items
                Dim itemTagPath As String = If(lvw.Tag IsNot Nothing, lvw.Tag.ToString(), String.Empty)
                Dim itemNameTemp As String = If(Not String.IsNullOrEmpty(lvw.Name), lvw.Name, String.Empty)
                Dim pathToCheck As String = If(Not String.IsNullOrEmpty(itemTagPath), itemTagPath, itemNameTemp)
                If String.IsNullOrEmpty(pathToCheck) Then Continue For

                Dim ext As String = IO.Path.GetExtension(pathToCheck).ToLower()
                If Array.IndexOf(audioExtensions, ext) >= 0 Then
                    '' Check multiple locations for the file
                    If Not String.IsNullOrEmpty(itemTagPath) AndAlso Not IO.File.Exists(itemTagPath) Then
                        '' File doesn't exist at Tag location, check Received folder
                        Dim receivedFolder As String = If(lsvFiles.Tag IsNot Nothing, lsvFiles.Tag.ToString(), "")
                        If Not String.IsNullOrEmpty(receivedFolder) Then
                            Dim possibleReceivedPath As String = IO.Path.Combine(receivedFolder, IO.Path.GetFileName(itemTagPath))
                            If IO.File.Exists(possibleReceivedPath) Then
                                itemTagPath = possibleReceivedPath
                            End If
                        End If
                    End If

                    If Not String.IsNullOrEmpty(itemTagPath) AndAlso IO.File.Exists(itemTagPath) Then
                        '' File exists, add to queue
                        _audioQueue.Add(itemTagPath)
                    ElseIf Not String.IsNullOrEmpty(itemNameTemp) Then
                        '' File doesn't exist anywhere, try to download it
                        Try
                            ' _downloadList is keyed by GetOrgFileName, so repeated calls send one
                            ' download request per original file. Errors are swallowed so one
                            ' failed request does not stop the queue build.
                            If _downloadList Is Nothing Then _downloadList = New List(Of String)()
                            orgFile = GetOrgFileName(itemNameTemp)
                            If Not _downloadList.Contains(orgFile) Then
                                _downloadList.Add(orgFile)
                                SendDownloadFileRequest(itemNameTemp)
                            End If
                        Catch
                            '' Ignore errors downloading
                        End Try
                    End If
                End If
            Next

            ' Only play if we have files
            If _audioQueue.Count = 0 Then
                Exit Sub
            End If
            _audioCurrentIndex = 0
            ' Playback starts at the first queued file as soon as the queue has any entries.
            PlayAudioAtIndex(0)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
