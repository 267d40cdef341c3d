' Holds the compose window's event logic: it localizes captions, accepts dragged user ids and
' files, recolours the header area, reshapes the recipient panels and closes the window on Esc.
' Activation, deactivation, clicks, drag-leave and a one-shot timer all call
' DisablePanelforDragDrop, which switches pnlhtml on or off outside the default view. The To and
' CC recipients are kept as ";"-terminated id lists in txtMailUsers and txtCCusers. IsUserExists,
' DragUserName and ChangeMailUserSize read those lists, and ChangeMailUserSize rebuilds the
' MailUsers boxes from them.
Imports System.IO
Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Template

Partial Public Class frmAddMail
    Inherits Plugin.Details

#Region " PLUGIN Methods"
    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the designer captions stay as they are. A failure on any
            ' caption is logged, and the captions after it keep their old text.
            If PLUGIN_HOST.LanguageCount = 0 Then
                Exit Sub
            End If
            lblsec.Text = ChangeLanguageForText("Seconds")
            chkAutoClose.Text = ChangeLanguageForText("Auto close this announcement after")
            lblSto.Text = ChangeLanguageForText("To:")
            lblccSto.Text = ChangeLanguageForText("Cc:")
            mnuAllusers.Text = ChangeLanguageForText("All Users")
            mnuToGroup.Text = ChangeLanguageForText("Departments")
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuSelectUsers.Text = ChangeLanguageForText("Selected Users")
            lblSubjd.Text = ChangeLanguageForText("Subject")
            lblSubject.Text = ChangeLanguageForText("Subject :")
            mnuRemoveFile.Text = ChangeLanguageForText("Remove file")
            tbrAttach.ToolTipText = ChangeLanguageForText("Attach Files")
            tbrEmotion.ToolTipText = ChangeLanguageForText("Emotion")
            tbrPresetMsg.ToolTipText = ChangeLanguageForText("Preset Messages")
            tbrFont.ToolTipText = ChangeLanguageForText("Font")
            tbrPriority.ToolTipText = ChangeLanguageForText("Priority")
            tbrPause.ToolTipText = ChangeLanguageForText("Pause")
            mnuPrint.Text = ChangeLanguageForText("Print")
            mnuSave.Text = ChangeLanguageForText("Save")
            mnuReply.Text = ChangeLanguageForText("Reply")
            mnuReplyAll.Text = ChangeLanguageForText("ReplyAll")
            mnuForward.Text = ChangeLanguageForText("Forward")
            mnuDelete.Text = ChangeLanguageForText("Delete")
            mnuclose.Text = ChangeLanguageForText("Close")
            mnuToday.Text = ChangeLanguageForText("Today")
            mnuYesterday.Text = ChangeLanguageForText("Yesterday")
            mnuLast3days.Text = ChangeLanguageForText("Last 3 Days")
            mnuLast7Days.Text = ChangeLanguageForText("Last 7 Days")
            mnuLast1Month.Text = ChangeLanguageForText("Last 1 Month")
            mnuLast3Months.Text = ChangeLanguageForText("Last 3 Months")
            mnuAllHistory.Text = ChangeLanguageForText("All")
            mnuCutSend.Text = ChangeLanguageForText("Cut")
            mnuCopySend.Text = ChangeLanguageForText("Copy")
            mnuPasteSend.Text = ChangeLanguageForText("Paste")
            mnuDeleteSend.Text = ChangeLanguageForText("Delete")
            mnuSelectAllSend.Text = ChangeLanguageForText("SelectAll")
            mnuCopyReceive.Text = ChangeLanguageForText("Copy")
            mnuSelectAll.Text = ChangeLanguageForText("SelectAll")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmAddMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Clicking the form, leaving a drag and activating the form all enable the html panel
        ' again.
        DisablePanelforDragDrop(True)
    End Sub

    Private Sub frmAddMail_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
        DisablePanelforDragDrop(True)
    End Sub

    Private Sub frmAddMail_EnablePanelForDragDrop(ByVal state As Boolean) Handles Me.EnablePanelForDragDrop
        pnlhtml.Enabled = state
    End Sub

    Public Sub StartTimer()
        ' Only one timer exists at a time, so repeated calls do not stack tick handlers.
        If _closeTimer Is Nothing Then
            _closeTimer = New Timer()
            _closeTimer.Enabled = True
            _closeTimer.Interval = 1000 '--1sec
            AddHandler _closeTimer.Tick, AddressOf TimerElapsed
        End If
    End Sub
    Public Sub EndTimer()
        If Not _closeTimer Is Nothing Then
            _closeTimer.Enabled = False
            _closeTimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Acts as a one-shot delay: the first tick, about one second after StartTimer, ends the timer.
    ''' The panel is re-enabled only if no drag is in progress.
    ''' </summary>
    Private Sub TimerElapsed()
        EndTimer()
        If dragging = False Then
            DisablePanelforDragDrop(True)
        End If
    End Sub

    Private Sub frmAddMail_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If _defaultView = False Then
            If IsAnnouncement() Then
                _host.SetActiveWindowKey(Key)
            End If
        End If
        DisablePanelforDragDrop(True)
    End Sub
    ''' <summary>
    ''' Deactivate passes False, so outside the default view pnlhtml is enabled only while the form
    ''' is active. Only a True call resets minwin.
    ''' </summary>
    Public Sub DisablePanelforDragDrop(ByVal st As Boolean)
        If st = True Then
            minwin = False
        End If
        If _defaultView = False Then
            pnlhtml.Enabled = st
        End If
    End Sub

    Private Sub frmAddMail_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        DisablePanelforDragDrop(False)
    End Sub

    Private Function IsUserExists(ByVal uid As String) As Boolean
        Try
            ' A ";" is prepended so the first id also has a delimiter on both sides. For
            ' "ab;abc;", checking "abc" searches ";ab;abc;" for ";abc;" and finds it, while "a"
            ' gives ";a;" and is not found. If an exception is caught, the function falls through
            ' and returns False.
            If String.Format(";{0}", txtMailUsers.Text).Contains(String.Format(";{0};", uid)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub DragUserName(ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            ' The dropped text is expected to start with the user id, followed by TEXT_SEPARATOR.
            ' Text without the separator is ignored.
            Dim seldItem As String = e.Data.GetData(DataFormats.Text)
            If seldItem.Contains(TEXT_SEPARATOR) Then
                Dim userStr As String() = Split(seldItem, TEXT_SEPARATOR)
                ' The id is rejected if it is already in either list, so a user can be in To or in
                ' CC but never in both.
                If IsUserExists(userStr(0)) = False AndAlso Not String.Format(";{0}", txtCCusers.Text).Contains(String.Format(";{0};", userStr(0))) Then
                    ' The target list is chosen by the control under the drop point. If that
                    ' control's grandparent is tagged "CC", the user goes to CC, otherwise to To.
                    If FindControlAtPoint(Me, Me.PointToClient(New System.Drawing.Point(e.X, e.Y))).Parent.Parent.Tag = "CC" Then
                        AddMailUserBox(userStr(0), True)
                        txtCCusers.Text &= userStr(0) & ";"
                    Else
                        AddMailUserBox(userStr(0), False)
                        txtMailUsers.Text &= userStr(0) & ";"
                    End If
                    ' The id is recorded, with the trailing ";" the checks above rely on, in the
                    ' list of the panel it went to, so a second drop into either panel is rejected.
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmAddMail_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Try
            ' Text data is checked first. A drag that carries both text and files is handled only
            ' as a user drop.
            If e.Data.GetDataPresent(DataFormats.StringFormat) Then
                DragUserName(e)
                Exit Sub
            End If
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                ' When the host blocks files, file drops are ignored entirely.
                If _host.IsFileBlock Then
                    Exit Sub
                End If
                Dim attachFiles() As String = e.Data.GetData("FileDrop", True)
                For Each fleNmae As String In attachFiles
                    Dim icn As Icon = Icon.ExtractAssociatedIcon(fleNmae)
                    ' The image key uses the item count before the item is added, so it matches
                    ' the new item's index. With two attachments already listed, the third gets
                    ' "icn2".
                    imlfiles.Images.Add("icn" & lsvAttach.Items.Count, icn)
                    Dim str As String = TrimFile(Path.GetFileName(fleNmae))
                    Dim lvi As ListViewItem = lsvAttach.Items.Add(str, str, "icn" & lsvAttach.Items.Count)
                    ' Tag holds the full path for later use, Name holds the bare file name, and
                    ' the visible text is the trimmed name.
                    lvi.Tag = Path.GetDirectoryName(fleNmae) & "\" & Path.GetFileName(fleNmae)
                    lvi.Name = Path.GetFileName(fleNmae)
                Next
                pnlAttach.Visible = True
                Adjustfilespace()
                pnlCompose.Height = pnlTop.Height
                DisablePanelforDragDrop(True)
                pnlhtml.Enabled = True
                txtMail.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmAddMail_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' File drags get Copy and user-name text gets Move. Any other data leaves the effect at
        ' None, so no drop follows.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            dragging = True
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) Then
            dragging = True
            e.Effect = DragDropEffects.Move
        End If
    End Sub

    Public Sub ChangeBackgroundforAnnouncement(ByVal clr As System.Drawing.Color)
        Try
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Function ChangeBGColorForAPI() As String
        Try
            Dim colorcode As String = _apiColor
            ' Falls back to the default colour when none is set. Six bare hex digits get a "#"
            ' prefix, so "C7EDFC" becomes "#C7EDFC", while the default and values already starting
            ' with "#" pass unchanged.
            If String.IsNullOrEmpty(_apiColor) Then
                colorcode = "#C7EDFC"
            End If
            If IsValidFormatHtmlColor(colorcode) Then
                colorcode = String.Format("#{0}", colorcode)
            End If
            ' FromHtml throws on a string it cannot parse. The exception is logged, and the
            ' function then returns Nothing instead of the colour string.
            Dim bgColor As Drawing.Color = Drawing.ColorTranslator.FromHtml(colorcode)
            ChangeBGColorForAPI = colorcode
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Protected Shared Function IsValidFormatHtmlColor(ByVal inputColor As String) As Boolean
        ' Matches exactly six hex digits with no "#", because the pattern is anchored at both
        ' ends.
        Return System.Text.RegularExpressions.Regex.Match(inputColor, "^[A-Fa-f0-9]{6}$").Success
    End Function
    Private Sub ChangeBGColor(ByVal clr As Drawing.Color)
        Try
            ' If a document is loaded, its background takes the colour. If not, a default styled
            ' empty page is loaded instead, and that page does not receive the colour here.
            If webrMail.Document Is Nothing = False Then
                webrMail.Document.BackColor = clr
            End If
            If webrMail.Document Is Nothing Then
                webrMail.DocumentText = "<html><body style=""margin-top: 3px; line-height: 12pt; word-wrap: break-word;overflow: auto;" _
                       & "FONT-FAMILY: Segoe UI;font-size:10pt;p {line-height: 2pt;}""></body></html>"
            End If

            ' The header strip uses the shared CHAT_TAB_SEP colour, and every other header control
            ' takes the passed colour.
            pnlHeader.BackColor = CHAT_TAB_SEP
            pnlHeaderTop.BackColor = clr
            pnlDisplay.BackColor = clr
            pnlphotocenter.BackColor = clr
            lblSenton1.BackColor = clr
            lblDArrow.BackColor = clr
            lblSender.BackColor = clr
            lblSubjd.BackColor = clr
            lblHeaderTitle.BackColor = clr
            lsvFiles.BackColor = clr
            pnlDUsername.BackColor = clr
            lblPhoto.BackColor = clr

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeDefaultview()
        Try
            ' Runs only in the default view. A To panel of 72 or more is cut to 55. A panel
            ' between 32 and 71 is cut to 31 unless it is exactly 55. For example, 80 becomes 55,
            ' 55 stays, and 40 becomes 31. The CC panel follows the same thresholds but takes the
            ' To panel's width.
            If _defaultView = True Then
                If pnlto.Size.Height >= 72 Then
                    pnlto.Size = New Size(pnlto.Size.Width, 55)
                    If pnlCC.Size.Height >= 72 Then
                        pnlCC.Size = New Size(pnlto.Size.Width, 55)
                    End If
                    txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)
                    For Each c As Control In FLPanelTo.Controls
                        If TypeOf c Is MailUsers Then
                            CType(c, MailUsers).Size = New Size(c.Size.Width, 20)
                        End If
                    Next
                ElseIf pnlto.Size.Height > 31 Then
                    If pnlto.Size.Height <> 55 Then
                        pnlto.Size = New Size(pnlto.Size.Width, 31)
                        If pnlCC.Size.Height > 31 Then
                            If pnlCC.Size.Height <> 55 Then
                                pnlCC.Size = New Size(pnlto.Size.Width, 31)
                            End If
                        End If
                        txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)
                        For Each c As Control In FLPanelTo.Controls
                            If TypeOf c Is MailUsers Then
                                CType(c, MailUsers).Size = New Size(c.Size.Width, 20)
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function webrmail_onkeypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            ' Esc removes this window from the host's collection and closes it. An announcement is
            ' removed both by message id and by key. Other keys also end with the default result
            ' of False.
            If pEvtObj.keyCode = 27 Then 'Esc
                If IsMail() = True Then
                    _host.MailCollection().Remove(Key)
                Else
                    _host.AnnouncementCollection.Remove(_messageId)
                    _host.AnnouncementCollection.Remove(Key)
                End If
                Me.Close()
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub HideEmojiwindow()
        Try
            ' Holding Shift keeps the emoji window open, for example to pick several emoji.
            ' Otherwise it is disposed, so a new instance is needed before it can be shown again.
            If ModifierKeys = Keys.Shift Then
                Exit Sub
            End If
            emo.Hide()
            emo.Dispose()
            txtMail.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeMailUserSize()
        Try
            ' Rebuilds every recipient box from the text lists. The rebuild is skipped when the To
            ' list is empty, or when FLPanelTo holds only one control.
            If txtMailUsers.Text.Equals("") Then Exit Sub
            Dim lastSelect As String = txtMailUsers.Tag
            Dim temp() As String
            Dim msgUsers As String = txtMailUsers.Text
            ' The ";" is added only to the local copy of the To list, but for CC it is appended to
            ' txtCCusers itself.
            If Not Strings.Right(txtMailUsers.Text, 1).Equals(";") Then
                msgUsers = msgUsers & ";"
            End If
            Dim lastSelect2 As String = txtCCusers.Tag
            Dim msgUsers2 As String = txtCCusers.Text
            If FLPanelTo.Controls.Count = 1 Then Exit Sub


            temp = Split(msgUsers, ";")
            txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)
            ' Boxes are removed from the last index down, so removing one does not shift the
            ' indices still to be visited.
            For i = FLPanelTo.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPanelTo.Controls(i) Is MailUsers Then
                    FLPanelTo.Controls.Remove(FLPanelTo.Controls(i))
                End If
            Next
            ' Splitting a ";"-terminated list leaves an empty last element. "a;b;" gives "a", "b"
            ' and "", with UBound 2, so the loop stops at index 1 to skip the empty element.
            For idx = 0 To UBound(temp) - 1

                AddMailUserBox(temp(idx), False)
            Next
            If txtCCusers.Text.Equals("") Then Exit Sub
            If Not Strings.Right(txtCCusers.Text, 1).Equals(";") Then
                txtCCusers.Text &= ";"
            End If
            Dim temp2() As String
            temp2 = Split(txtCCusers.Text, ";")
            txtMailUserCC2.Size = New Size(txtMailUserCC2.Size.Width, 24)
            For i = FLPanelCC.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPanelCC.Controls(i) Is MailUsers Then
                    FLPanelCC.Controls.Remove(FLPanelCC.Controls(i))
                End If
            Next
            For idx = 0 To UBound(temp2) - 1

                AddMailUserBox(temp2(idx), True)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmAddMail_Initiate() Handles Me.Initiate
        Try
            ' Initialisation is delegated to MailInitiate, and any failure is only logged.
            MailInitiate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
