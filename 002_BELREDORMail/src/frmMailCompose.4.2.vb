' Handles the compose window's runtime behaviour for both mail and announcements: localized
' captions, drag-and-drop of users and files, enabling the HTML panel as the form gains or loses
' focus, close bookkeeping with the host, and sizing of the To and CC recipient panels. Recipients
' are held twice, as semicolon-terminated id lists in txtMailUsers and txtCCusers and as MailUsers
' boxes in FLPanelTo and FLPanelCC. The drag-and-drop paths check the text lists for duplicates
' and add to both stores. ChangeMailUserSize rebuilds the boxes from those lists. The fields
' _defaultView, dragging and minwin are shared by the focus, timer and drag handlers, which
' together decide when pnlhtml accepts input.
Imports System.IO
Imports System.Text
Imports System.Media
Imports NHunspellExtender
Imports System.Drawing.Drawing2D
Imports mshtml
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports BELREDOR.Plugin
Imports BELREDOR.Common

Partial Public Class frmMailCompose
    Inherits Details
    Implements IMailForm

#Region "Form Drag"
#End Region

#Region "Panel change"

#End Region


    ''' <summary>
    ''' Sets double buffering on the form, passes the form to DoubleBufferedToAllControls, then
    ''' applies Moddoublebuffer.DoubleBuffered to each named grid, flow panel and panel in turn. Any
    ''' exception is logged and the remaining calls are skipped.
    ''' </summary>
    Private Sub ControlsDoubleBuffered()
        Try
            Me.DoubleBuffered = True
            DoubleBufferedToAllControls(Me)
            Moddoublebuffer.DoubleBuffered(dgvUsers)
            Moddoublebuffer.DoubleBuffered(FLPanelTo)
            Moddoublebuffer.DoubleBuffered(FLPanelCC)
            Moddoublebuffer.DoubleBuffered(txtMailUser2)
            Moddoublebuffer.DoubleBuffered(txtMailUserCC2)
            Moddoublebuffer.DoubleBuffered(Me.pnlAttach)
            Moddoublebuffer.DoubleBuffered(Me.pnlBottom)
            Moddoublebuffer.DoubleBuffered(Me.pnlAutoClose)
            Moddoublebuffer.DoubleBuffered(Me.pnlCompose)
            Moddoublebuffer.DoubleBuffered(Me.pnlSubject)
            Moddoublebuffer.DoubleBuffered(Me.pnlToolBar)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded the designer captions stay; otherwise each caption is
            ' replaced by the lookup of its English text.
            If PLUGIN_HOST.LanguageCount() = 0 Then Return
            Me.lblsec.Text = ChangeLanguageForText("Seconds")
            Me.chkAutoClose.Text = ChangeLanguageForText("Auto close this announcement after")
            Me.mnuAllusers.Text = ChangeLanguageForText("All Users")
            Me.mnuToGroup.Text = ChangeLanguageForText("Departments")
            Me.mnuChatGroups.Text = ChangeLanguageForText("Groups")
            Me.mnuSelectUsers.Text = ChangeLanguageForText("Selected Users")
            Me.lblSubject.Text = ChangeLanguageForText("Subject :")
            Me.mnuRemoveFile.Text = ChangeLanguageForText("Remove file")
            Me.tbrAttach.ToolTipText = ChangeLanguageForText("Attach Files")
            Me.tbrEmotion.ToolTipText = ChangeLanguageForText("Emotion")
            Me.tbrPresetMsg.ToolTipText = ChangeLanguageForText("Preset Messages")
            Me.tbrFont.ToolTipText = ChangeLanguageForText("Font")
            Me.tbrPriority.ToolTipText = ChangeLanguageForText("Priority")
            Me.mnuCutSend.Text = ChangeLanguageForText("Cut")
            Me.mnuCopySend.Text = ChangeLanguageForText("Copy")
            Me.mnuPasteSend.Text = ChangeLanguageForText("Paste")
            Me.mnuDeleteSend.Text = ChangeLanguageForText("Delete")
            Me.mnuSelectAllSend.Text = ChangeLanguageForText("SelectAll")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Form Loading - Do its settings"

#End Region

    Private Sub frmMailCompose_Click(sender As Object, e As EventArgs) Handles Me.Click
        DisablePanelforDragDrop(True)
    End Sub


    Private Sub frmMailCompose_DragLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DragLeave
        DisablePanelforDragDrop(True)
    End Sub

    Private Sub frmMailCompose_EnablePanelForDragDrop(ByVal state As Boolean) Handles Me.EnablePanelForDragDrop
        pnlhtml.Enabled = state
    End Sub

    ''' <summary>
    ''' Creates a one-second timer only when none exists, so repeated calls do not stack timers. Its
    ''' first tick calls TimerElapsed, which ends it, making it a one-shot delay.
    ''' </summary>
    Public Sub StartTimer()
        If _closeTimer Is Nothing Then
            _closeTimer = New System.Windows.Forms.Timer()
            _closeTimer.Enabled = True
            _closeTimer.Interval = 1000
            AddHandler _closeTimer.Tick, Sub() TimerElapsed()
        End If
    End Sub

    Public Sub EndTimer()
        If _closeTimer IsNot Nothing Then
            _closeTimer.Enabled = False
            _closeTimer = Nothing
        End If
    End Sub

    Private Sub TimerElapsed()
        ' Ends the timer before anything else so this runs once per StartTimer; the panel is
        ' re-enabled only if no drag has started since.
        EndTimer()
        If dragging = False Then
            DisablePanelforDragDrop(True)
        End If
    End Sub

    Private Sub frmMailCompose_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        ' In the non-default view, an announcement registers its key with the host as the active
        ' window each time it is activated.
        If _defaultView = False AndAlso IsAnnouncement() = True Then _host.SetActiveWindowKey(Key)
        DisablePanelforDragDrop(True)
    End Sub


    ''' <summary>
    ''' Passing True also clears minwin. In the non-default view pnlhtml follows st, so Deactivate
    ''' disables it and Click, DragLeave and Activated enable it again; in the default view pnlhtml
    ''' is left untouched.
    ''' </summary>
    Public Sub DisablePanelforDragDrop(ByVal st As Boolean)
        If st = True Then
            minwin = False
        End If
        If _defaultView = False Then  'change for gs-1032
            pnlhtml.Enabled = st
        End If
    End Sub


    Private Sub frmMailCompose_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        DisablePanelforDragDrop(False)
    End Sub


    ''' <summary>
    ''' The text list is prefixed with ";" so every id, including the first, is bracketed by
    ''' separators. For "ab;c;", the search text ";ab;c;" contains ";c;" but not ";b;", so "b" does
    ''' not match inside "ab".
    ''' </summary>
    Private Function IsUserExists(ByVal uid As String) As Boolean
        Try
            If String.Format(";{0}", txtMailUsers.Text).Contains(String.Format(";{0};", uid)) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Private Sub DragUserName(ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            ' The dragged text holds the user id before the first TEXT_SEPARATOR; text without a
            ' separator is ignored.
            Dim dt As String = e.Data.GetData(System.Windows.Forms.DataFormats.Text)
            If dt.Contains(TEXT_SEPARATOR) Then
                Dim v = Split(dt, TEXT_SEPARATOR)
                If Not IsUserExists(v(0)) AndAlso Not String.Format(";{0}", txtCCusers.Text).Contains(String.Format(";{0};", v(0))) Then
                    ' The drop point is converted to client coordinates, and the control under it
                    ' decides the target: if that control's grandparent has Tag "CC" the id goes
                    ' to CC, otherwise to To.
                    If FindControlAtPoint(Me, Me.PointToClient(New Point(e.X, e.Y))).Parent.Parent.Tag = "CC" Then
                        AddMailUserBox(v(0), True)
                        txtCCusers.Text += v(0) & ";"
                    Else
                        AddMailUserBox(v(0), False)
                        txtMailUsers.Text += v(0) & ";"
                    End If
                    ' The id is recorded in the list of the panel it went to, and both lists are
                    ' checked above, so a second drop of the same id into either panel is rejected.
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmMailCompose_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Try
            ' Text drops are handled as recipients; file drops become attachments. Other formats
            ' do nothing because DragEnter gives them no effect.
            If e.Data.GetDataPresent(System.Windows.Forms.DataFormats.StringFormat) = True Then
                DragUserName(e)
            ElseIf e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop) = True Then
                ' When the host reports that files are blocked, the drop is discarded before any
                ' attachment is added.
                If _host.IsFileBlock() = True Then Exit Sub
                Dim files() As String = e.Data.GetData("FileDrop", True)
                Dim tempFile As String
                For Each tempFile In files
                    Dim icon As System.Drawing.Icon
                    icon = System.Drawing.Icon.ExtractAssociatedIcon(tempFile)
                    ' The image key is built from the item count before the item is added, so the
                    ' image and the new list item share the same key, e.g. "icn2" for the third
                    ' file.
                    imlfiles.Images.Add("icn" & lsvAttach.Items.Count, icon)
                    Dim smallname As String = TrimFile(Path.GetFileName(tempFile))
                    Dim lvitem As ListViewItem = lsvAttach.Items.Add(smallname, smallname, "icn" & lsvAttach.Items.Count)
                    ' The item keeps the full path in Tag for later use, and the bare file name in
                    ' Name, while the shown text is shortened by TrimFile.
                    lvitem.Tag = (Path.GetDirectoryName(tempFile) & "\" & Path.GetFileName(tempFile))
                    lvitem.Name = Path.GetFileName(tempFile)
                Next
                pnlAttach.Visible = True
                Adjustfilespace()
                ' After the attachment panel appears, the compose panel is matched to pnlTop's
                ' height, and pnlhtml is re-enabled and focus returned to the message box.
                pnlCompose.Height = pnlTop.Height  ' GS-4356
                DisablePanelforDragDrop(True)
                pnlhtml.Enabled = True
                txtMail.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ' change for gs-744  when MailTo user dragging - only work with my login user.
    Private Sub frmMailCompose_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Both accepted formats set dragging, which stops TimerElapsed from re-enabling the panel
        ' mid-drag. Files get Copy, user text gets Move, and anything else keeps no effect and
        ' cannot be dropped.
        If e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop) = True Then
            dragging = True
            e.Effect = System.Windows.Forms.DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(System.Windows.Forms.DataFormats.StringFormat) = True Then
            dragging = True
            e.Effect = System.Windows.Forms.DragDropEffects.Move
        End If
        ' end change for gs-744
    End Sub


    Private Sub frmMailCompose_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Handlers are removed first. The form then leaves the host collection; an
            ' announcement may be stored under its message id or its key, so both are removed.
            RemoveHandlers()
            If IsMail() Then
                _host.MailCollection.Remove(Key)
            Else
                _host.AnnouncementCollection().Remove(_messageId)
                _host.AnnouncementCollection().Remove(Key)
            End If
            ' The tab is closed for the default view and for forms still titled as new, unsent
            ' items; the closed-tab event is raised only for mail.
            If _defaultView OrElse Me.Text.Equals("New Announcement") OrElse Me.Text.Equals("New Mail") Then
                _host.CloseTab(Key, False)
            End If
            If IsMail() Then EventHandlers.RaiseClosedTab(Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Change Background color"
    Public Sub ChangeBackgroundforAnnouncement(ByVal clr As Color)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
    Private Function ChangeBGColorForAPI() As String
        Try

            ' An empty API color falls back to the fixed default, which already carries "#". A
            ' bare six-digit hex value gets "#" prefixed, e.g. "FFAA00" becomes "#FFAA00".
            Dim newColor As String = _apiColor 'if user send Empty will go to default color

            If String.IsNullOrEmpty(_apiColor) Then
                newColor = "#C7EDFC"

            End If

            If IsValidFormatHtmlColor(newColor) Then
                newColor = String.Format("#{0}", newColor)
            End If

            ' FromHtml throws on a string it cannot parse, so a malformed API color ends in the
            ' catch block and is logged.
            Dim newBgColor = Drawing.ColorTranslator.FromHtml(newColor)

            Return newColor

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Protected Shared Function IsValidFormatHtmlColor(inputColor As String) As Boolean
        ' Matches exactly six hex digits with no leading "#", so "#C7EDFC" fails and "c7edfc"
        ' passes.
        Return Regex.Match(inputColor, "^[A-Fa-f0-9]{6}$").Success
    End Function
    Private Sub ChangeBGColor(ByVal clr As Color)
        Try
            ' The header panel always takes the template separator color; only the title label
            ' takes the given color.
            pnlHeader.BackColor = Template.CHAT_TAB_SEP
            lblHeaderTitle.BackColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Change Defaultview - GS 1037"

    Public Sub ChangeDefaultview()
        Try
            ' In the default view a To panel taller than 78 is capped at 78 and CC is capped the
            ' same way, taking To's width. The input box is reset to 24 and each recipient box to
            ' 20.
            If _defaultView Then
                If pnlto.Size.Height > 78 Then
                    pnlto.Size = New Size(pnlto.Size.Width, 78)
                    If pnlCC.Size.Height > 78 Then
                        pnlCC.Size = New Size(pnlto.Size.Width, 78)
                    End If
                    txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)
                    For Each ctl As Control In FLPanelTo.Controls
                        If TypeOf ctl Is MailUsers Then
                            ctl.Size = New Size(ctl.Size.Width, 20)
                        End If
                    Next
                ElseIf pnlto.Size.Height > 31 Then
                    ' Outside the default view, the heights 55 and 78 that ApplyRecipientScroll
                    ' assigns for two or more rows are kept; any other height above 31 collapses
                    ' to the single-row 31.
                    If Not pnlto.Size.Height = 55 Then
                        If Not pnlto.Size.Height = 78 Then
                            pnlto.Size = New Size(pnlto.Size.Width, 31)
                            If pnlCC.Size.Height > 31 Then
                                If Not pnlCC.Size.Height = 55 Then
                                    If Not pnlCC.Size.Height = 78 Then
                                        pnlCC.Size = New Size(pnlto.Size.Width, 31)
                                    End If
                                End If
                            End If
                            txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)
                            For Each ctl As Control In FLPanelTo.Controls
                                If TypeOf ctl Is MailUsers Then
                                    ctl.Size = New Size(ctl.Size.Width, 20)


                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
    Private Function webrmail_onkeypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            ' Escape (key code 27) drops the form from the host collections in the same way as
            ' FormClosed, then closes it and returns False.
            If pEvtObj.keyCode = 27 Then
                If IsMail() Then
                    _host.MailCollection.Remove(Key)
                Else
                    _host.AnnouncementCollection().Remove(_messageId)
                    _host.AnnouncementCollection().Remove(Key)
                End If
                Me.Close()
                webrmail_onkeypress = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub HideEmojiwindow()
        Try
            ' Holding Shift keeps the emoji window open; otherwise it is hidden, disposed and
            ' focus returns to the message box.
            If Control.ModifierKeys = Keys.Shift Then Exit Sub  ' change for gs-1038
            emo.Hide()
            emo.Dispose()
            txtMail.Focus()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeMailUserSize()
        Try
            If Me.txtMailUsers.Text.Equals("") Then Exit Sub
            Dim usr As String = txtMailUsers.Tag
            Dim s() As String
            Dim newto As String = txtMailUsers.Text
            ' The To list is given a trailing ";" so Split leaves an empty last element that the
            ' loop below skips. For "a;b", Split of "a;b;" gives "a", "b" and "", UBound is 2, and
            ' boxes are added for "a" and "b" only.
            If Not Strings.Right(txtMailUsers.Text, 1).Equals(";") Then newto = newto & ";"
            Dim cc As String = txtCCusers.Tag
            Dim cc2 As String = txtCCusers.Text
            ' When the To panel holds only one control, the method returns before anything is
            ' resized or rebuilt.
            If FLPanelTo.Controls.Count = 1 Then Exit Sub
            s = Split(newto, ";")
            txtMailUser2.Size = New Size(txtMailUser2.Size.Width, 24)
            ' Only MailUsers boxes are removed, walking backwards so removals do not shift the
            ' indexes still to be visited; other controls in the panel stay.
            For i As Integer = FLPanelTo.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPanelTo.Controls(i) Is MailUsers Then
                    FLPanelTo.Controls.Remove(FLPanelTo.Controls(i))
                End If
            Next
            For i As Integer = 0 To UBound(s) - 1
                AddMailUserBox(s(i), False)
            Next
            ' Without CC recipients the CC panel is left as it is once the To boxes are rebuilt.
            If Me.txtCCusers.Text.Equals("") Then Exit Sub
            If Not Strings.Right(txtCCusers.Text, 1).Equals(";") Then txtCCusers.Text = txtCCusers.Text & ";"
            s = Split(cc2, ";")
            txtMailUserCC2.Size = New Size(txtMailUserCC2.Size.Width, 24)
            For i As Integer = FLPanelCC.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPanelCC.Controls(i) Is MailUsers Then
                    FLPanelCC.Controls.Remove(FLPanelCC.Controls(i))
                End If
            Next
            For i As Integer = 0 To UBound(s)
                AddMailUserBox(s(i), True)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Counts wrapped rows by grouping visible MailUsers boxes whose Top lies within 6 pixels of a
    ''' row already seen. Tops 3, 5, 27 and 51 give three rows, since 5 joins the row at 3. No boxes
    ''' or an error both give 1.
    ''' </summary>
    Friend Shared Function GetRecipientRowCount(ByVal flp As FlowLayoutPanel) As Integer
        Dim result As Integer
        Try
            Dim visibleRowTops As New List(Of Integer)()
            For Each ctl As Control In flp.Controls
                If ctl.Visible AndAlso TypeOf ctl Is MailUsers Then
                    Dim exists As Boolean = False
                    For Each rowTop As Integer In visibleRowTops
                        If Math.Abs(rowTop - ctl.Top) <= 6 Then
                            exists = True
                            Exit For
                        End If
                    Next
                    If Not exists Then visibleRowTops.Add(ctl.Top)
                End If
            Next
            result = Math.Max(1, visibleRowTops.Count)
        Catch ex As Exception
            LogData(ex)
            result = 1
        End Try
        Return result
    End Function

    Private Sub UpdateToCcAutoScroll()
        Try
            ApplyRecipientScroll(FLPanelTo, pnlto)
            ApplyRecipientScroll(FLPanelCC, pnlCC)

            ' Mail and announcements ask GetComposeHeight with different flags; an announcement
            ' also copies the height to pnlTop so both panels stay the same height.
            If IsMail() AndAlso pnlCompose.Visible Then
                pnlCompose.Height = GetComposeHeight(True)
            ElseIf IsAnnouncement() AndAlso pnlCompose.Visible Then
                pnlCompose.Height = GetComposeHeight(False)
                pnlTop.Height = pnlCompose.Height
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the row count to a panel height: one row gives 31, two give 55, three or more give 78.
    ''' Scrolling turns on only past three rows, so four rows stay at 78 and scroll vertically,
    ''' while horizontal scrolling is always suppressed.
    ''' </summary>
    Friend Shared Sub ApplyRecipientScroll(ByVal flp As FlowLayoutPanel, ByVal pnl As Panel)
        Try
            flp.AutoSize = False
            flp.WrapContents = True

            Dim rowCount As Integer = GetRecipientRowCount(flp)
            Dim desiredHeight As Integer

            If rowCount <= 1 Then
                desiredHeight = 31
            ElseIf rowCount <= 2 Then
                desiredHeight = 55
            Else
                desiredHeight = 78
            End If

            ' A hidden or null panel keeps its height, and the height is written only when it
            ' differs, avoiding needless relayout.
            If pnl IsNot Nothing AndAlso pnl.Visible AndAlso pnl.Height <> desiredHeight Then
                pnl.Height = desiredHeight
            End If

            flp.AutoScroll = (rowCount > 3)
            flp.HorizontalScroll.Maximum = 0
            flp.HorizontalScroll.Enabled = False
            flp.HorizontalScroll.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Mail Recip list Initiate 01042019"
    ''' <summary>
    ''' The Initiate event runs MailInitiate, and any exception it throws is logged rather than
    ''' raised.
    ''' </summary>
    Private Sub frmMailCompose_Initiate() Handles Me.Initiate
        Try
            MailInitiate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
