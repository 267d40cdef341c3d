' Runs the note editor's secondary behaviour: search highlighting, right-to-left layout, deleting,
' sharing and sending a note, sticky-note and star state, a self-hiding reminder banner, autosave,
' link conversion and the revision-history panel. The subject is a text box and the body is an
' HTML document in webNote, driven through ExecCommand and named page scripts. Autosave compares
' current content with the snapshots kept in the controls' Tag properties. Both timers raise
' Elapsed off the UI thread, so each handler marshals back with BeginInvoke before touching
' controls. A timer field that is Nothing means that timer is not running.
Imports BELREDOR.Common
Imports BELREDOR.User
Imports System.Threading
Imports System.Timers
Imports OM.DL.DTO
Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin
Imports OM.Packet

Partial Public Class frmAddNote
    Inherits Details

#Region "Public Decleartions"
    ''' <summary>
    ''' Notes list form; its row for a note is removed when the note is deleted here.
    ''' </summary>
    Public _fNotes As frmNotes
    ''' <summary>
    ''' The one user picker this editor may have open. It is set back to Nothing when the picker
    ''' reports a selection or closes, so the next Send opens a fresh one.
    ''' </summary>
    Public fSelectUsers As SelectedUsersMaster
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Hides the reminder banner after 5 seconds. Nothing while no banner is pending.
    ''' </summary>
    Private _rnotificationTimer As Timers.Timer
    ''' <summary>
    ''' One-shot autosave timer. Nothing means no save is scheduled, which lets StartAutoSaveTimer
    ''' ignore repeated lost-focus events.
    ''' </summary>
    Private _autoSaveTimer As Timers.Timer
#End Region

#Region "Search Notes"
    Private Sub pnlSearch_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlSearch.Paint
        Using borderPen As New Pen(ColorTranslator.FromHtml("#323232"))
            ' DrawRectangle covers width+1 by height+1 pixels, so one is taken off each size to
            ' keep the right and bottom border lines inside the panel.
            Dim rect As Rectangle = New Rectangle(Me.pnlSearch.ClientRectangle.X, Me.pnlSearch.ClientRectangle.Y, Me.pnlSearch.ClientRectangle.Width - 1, Me.pnlSearch.ClientRectangle.Height - 1)
            e.Graphics.DrawRectangle(borderPen, rect)
        End Using
    End Sub

    ''' <summary>
    ''' The rtb argument is not used; clearing goes through the web page's unhighlight script, and
    ''' only when a highlight has been recorded.
    ''' </summary>
    Private Sub ClearHighlights(ByVal rtb As RichTextBox)
        If _highlight Then
            _highlight = False
            webNote.Document.InvokeScript("unhighlight")
        End If
    End Sub

    ''' <summary>
    ''' Marks every non-overlapping match of word with a yellow background and records each start
    ''' offset in found. Each search resumes after the end of the previous match, so searching "aa"
    ''' in "aaa" finds only offset 0.
    ''' </summary>
    Public Sub HighlightText(ByVal rtb As RichTextBox, ByVal word As String)

        Try
            ' The flag is set before the empty-word check, so a later ClearHighlights still runs
            ' the unhighlight script even when nothing was found.
            _highlight = True
            found.Clear()

            If word = String.Empty Then Return

            Dim location As Integer = rtb.Find(word, 0, RichTextBoxFinds.None)
            Do While location >= 0
                found.Add(location)
                rtb.[Select](location, word.Length)
                rtb.SelectionBackColor = Color.Yellow
                location = rtb.Find(word, location + word.Length, RichTextBoxFinds.None)
            Loop

            ' Collapses the selection so the last match is not left selected. The caret stays at
            ' that match's start.
            rtb.SelectionLength = 0

        Catch ex As Exception
            LogData("HighlightText", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any key press in the subject marks the note as edited.
    ''' </summary>
    Private Sub txtSubject_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtSubject.KeyPress
        IsEditnote = True
    End Sub


    Private Sub txtSubject_TextChanged(sender As Object, e As EventArgs) Handles txtSubject.TextChanged
        CheckNotesSubjectRTL()
    End Sub

    ''' <summary>
    ''' Runs on every subject change. The property is assigned only when the computed direction
    ''' differs, so the same value is not reapplied on each keystroke.
    ''' </summary>
    Private Sub CheckNotesSubjectRTL(Optional isFullRTL As Boolean = False)

        Dim RTL As RightToLeft = CheckRTL(txtSubject.Text, isFullRTL)

        If Not txtSubject.RightToLeft = RTL Then
            txtSubject.RightToLeft = RTL
        End If

    End Sub

    Private Sub CheckNotesDescRTL(Optional isFullRTL As Boolean = False)

        Try

            ' Before the page has loaded, Document or Body can be Nothing; the direction is then
            ' left alone.
            If webNote.Document IsNot Nothing AndAlso webNote.Document.Body IsNot Nothing AndAlso webNote.Document.Body.InnerText IsNot Nothing Then

                If CheckWebbrowserRTL(webNote.Document.Body.InnerText, isFullRTL) Then
                    webNote.Document.InvokeScript("changertldirection")
                Else
                    webNote.Document.InvokeScript("changeltrdirection")
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub CheckNotesRTL(Optional isFullRTL As Boolean = False)
        Try
            CheckNotesDescRTL(isFullRTL)
            CheckNotesSubjectRTL(isFullRTL)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empty content asks Common.Func.IsRTL with no argument. Otherwise isFullRTL chooses IsFullRTL
    ''' or IsRTL on the content. Any exception is logged and the result falls back to
    ''' RightToLeft.No.
    ''' </summary>
    Private Function CheckRTL(content As String, Optional isFullRTL As Boolean = False) As RightToLeft
        Dim RTL As RightToLeft = RightToLeft.No

        Try

            Dim isRtl As Boolean
            If String.IsNullOrEmpty(content) Then
                isRtl = Common.Func.IsRTL()
            Else
                isRtl = If(isFullRTL, Common.Func.IsFullRTL(content), Common.Func.IsRTL(content))
            End If

            If isRtl Then
                RTL = RightToLeft.Yes
            Else
                RTL = RightToLeft.No
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return RTL
    End Function

    ''' <summary>
    ''' Uses the same decision as CheckRTL but returns a Boolean for the page scripts instead of a
    ''' RightToLeft value.
    ''' </summary>
    Private Function CheckWebbrowserRTL(content As String, Optional isFullRTL As Boolean = False) As Boolean

        Dim RTL As RightToLeft = RightToLeft.No
        Try
            Dim isRtl As Boolean
            If String.IsNullOrEmpty(content) Then
                isRtl = Common.Func.IsRTL()
            Else
                isRtl = If(isFullRTL, Common.Func.IsFullRTL(content), Common.Func.IsRTL(content))
            End If
            Return isRtl
        Catch ex As Exception
            LogData(ex)
        End Try
        Return RTL
    End Function

    ''' <summary>
    ''' A keyboard language switch rechecks both subject and body using the full-RTL test.
    ''' </summary>
    Private Sub frmAddNote_InputLanguageChanged(sender As Object, e As System.Windows.Forms.InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        CheckNotesRTL(True)
    End Sub

    ''' <summary>
    ''' Returns the run of characters around position that is bounded by spaces or line feeds. For
    ''' "ab cd" at position 3, the backward scan stops at index 2 (start 3) and the forward scan
    ''' reaches the end (end 5), giving "cd". At position 2, which is the space, the result is "ab".
    ''' A position outside the string throws at the first index; the exception is swallowed and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function GetWord(ByVal input As String, ByVal position As Integer) As String
        Dim result As String
        Try
            Dim ch As Char = input(position)

            Dim startIndex As Integer = 0
            Dim endIndex As Integer = input.Length
            For i As Integer = position - 1 To 0 Step -1
                Dim c As Char = input(i)
                If c = " "c OrElse c = ControlChars.Lf Then
                    startIndex = i + 1
                    Exit For
                End If
            Next

            For i As Integer = position To input.Length - 1
                Dim c As Char = input(i)
                If c = " "c OrElse c = ControlChars.Lf Then
                    endIndex = i
                    Exit For
                End If
            Next

            result = input.Substring(startIndex, endIndex - startIndex).Replace(vbLf, "")

        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes only after a Yes answer. The order is: database row, then the open tab, then the
    ''' host's cached entry, then the list row, then a background sync with the server.
    ''' </summary>
    Private Sub mnuDeleteNote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim ans As MsgBoxResult

            ans = MsgBox(ModCommon.ChangeLanguageForText("Are you sure to delete  this note?"), MsgBoxStyle.YesNo, PRODUCT_NAME)
            If (ans = MsgBoxResult.Yes) Then
                Dim noteid As String = TrimNotesKey(Key)
                NotesModule.OMDB.DeleteNote(noteid, UserServices.GetCurrentUser().UserId, 0L, "")
                _host.CloseTab(Key, False)
                ' Checked first because the tab may have no cached entry in NotesCollection.
                If _host.NotesCollection.ContainsKey(Key) Then
                    _host.NotesCollection.Remove(Key)
                End If
                _fNotes.DeleteNotesDetail(noteid)
                ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, -1L)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a note by message id and returns its description as plain text. Any failure, such
    ''' as a lookup that finds nothing, yields Nothing.
    ''' </summary>
    Private Function GetNotesMessage(ByVal msgid As String) As String
        Dim msg As String
        Try
            Dim note As OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(msgid)
            msg = HTMLToText(note.Description)
        Catch ex As Exception

        End Try
        Return msg
    End Function

    Private Sub mnuShareNote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShareNote.Click
        Try
            Me.ShareNotes(Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' User keys are separated by ';'. A single key opens a one-to-one chat and several keys open a
    ''' group chat, each prefilled with the note's text.
    ''' </summary>
    Private Sub OnSelectedUsers(fUsers As SelectedUsersMaster, displayNames As String, userKeys As String)
        Try
            ' With no display names, the method returns before disposing the picker, so the picker
            ' stays assigned.
            If (displayNames.Trim.Equals("")) Then Return
            Dim usersList As String() = userKeys.Split(";"c)

            Dim usercnt As Integer = usersList.Count

            If (usercnt = 1) Then
                _host.ShowChatForm(userKeys, GetNotesMessage(TrimNotesKey(Key)))
            Else
                If (usercnt > 1) Then
                    _host.ShowGroupChatForm(usersList, GetNotesMessage(TrimNotesKey(Key)))
                End If
            End If
            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnClose(fUsers As SelectedUsersMaster)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub

    ''' <summary>
    ''' At most one picker exists. A second click re-shows the existing one instead of creating
    ''' another. IsMaxUsers chooses between the two picker forms.
    ''' </summary>
    Private Sub mnuSendNotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendNotes.Click
        Try
            If (fSelectUsers Is Nothing) Then
                If (_host.IsMaxUsers()) Then
                    fSelectUsers = New frmSelectUsersNew("", _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                Else
                    fSelectUsers = New frmSelectUsers("", _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                End If
                AddHandler fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                AddHandler fSelectUsers.OnClose, AddressOf OnClose
                fSelectUsers.Show()
            Else
                fSelectUsers.Show()
                fSelectUsers.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Reminder Notification"
    Private Sub StopRemindNotificationTimer()
        If _rnotificationTimer IsNot Nothing Then
            _rnotificationTimer.[Stop]()
            Me._rnotificationTimer.Enabled = False
            ' The timer field is set back to Nothing, so the next reminder creates a fresh timer.
            RemoveHandler _rnotificationTimer.Elapsed, New System.Timers.ElapsedEventHandler(Sub() ThreadRemindNotificationTimerElapsed())
            Me._rnotificationTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The timer keeps the default AutoReset, but the first Elapsed stops it through
    ''' NotificationReminderTimerElapsed, so the banner hides once after about 5 seconds.
    ''' </summary>
    Protected Sub StartRemindNotificationTimer()
        If Me._rnotificationTimer Is Nothing Then
            Me._rnotificationTimer = New Timers.Timer
            Me._rnotificationTimer.Enabled = True
            Me._rnotificationTimer.Interval = 5000
            AddHandler _rnotificationTimer.Elapsed, New System.Timers.ElapsedEventHandler(Sub() ThreadRemindNotificationTimerElapsed())
        End If
    End Sub


    ''' <summary>
    ''' Custom drawing happens only while Tag holds "Reminder", which DisplayReminderNotification
    ''' sets and the timer clears. Back and fore colours are made transparent so the label's own
    ''' rendering is invisible under the drawn version.
    ''' </summary>
    Private Sub lblnotifyRemind_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles lblnotifyRemind.Paint

        Try
            If (lblnotifyRemind.Tag.Contains("Reminder")) Then
                Me.lblnotifyRemind.BackColor = Color.Transparent
                Me.lblnotifyRemind.ForeColor = Color.Transparent
                ' The text rectangle starts 6 pixels in so the words clear the rounded corner of
                ' radius 10.
                Dim rectBackground As RectangleF = New RectangleF(6, 1, Me.lblnotifyRemind.Width, Me.lblnotifyRemind.Height)
                ' A light grey fill at alpha 75 for the rounded background, and an opaque mid-grey
                ' brush for the text.
                Dim myBrush As SolidBrush = New SolidBrush(Color.FromArgb(75, 215, 215, 215))
                Dim myBrush1 As SolidBrush = New SolidBrush(Color.FromArgb(255, 170, 170, 170))

                Dim newStringFormat As New StringFormat()
                newStringFormat.Alignment = StringAlignment.Near

                Dim myFont As New Font(lblnotifyRemind.Font.Name, lblnotifyRemind.Font.Size, FontStyle.Regular)
                Using myPen As New Pen(Color.LightYellow, 1)
                    Call GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(Me.lblnotifyRemind.ClientRectangle.X, Me.lblnotifyRemind.ClientRectangle.Y, _
                                                    Me.lblnotifyRemind.ClientRectangle.Width, Me.lblnotifyRemind.ClientRectangle.Height), myBrush, 10)
                    e.Graphics.DrawString(lblnotifyRemind.Text, lblnotifyRemind.Font, myBrush1, rectBackground, newStringFormat)
                End Using
                myBrush.Dispose()
                myBrush1.Dispose()
                newStringFormat.Dispose()
                myFont.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Clearing Tag also turns off the custom paint above.
    ''' </summary>
    Private Sub NotificationReminderTimerElapsed()
        Try
            StopRemindNotificationTimer()
            lblnotifyRemind.Text = ""
            lblnotifyRemind.Tag = ""
            lblnotifyRemind.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadRemindNotificationTimerElapsed()
        Try
            ' Elapsed fires on a pool thread after the form may already be gone; BeginInvoke on a
            ' disposed form would fail.
            If (IsDisposed) Then Return
            BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub()
                                                                  NotificationReminderTimerElapsed()
                                                              End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the text in the banner, brings it above other controls and starts the 5-second hide
    ''' timer. A call while a timer is already running does not restart it, so the banner hides 5
    ''' seconds after the first call.
    ''' </summary>
    Public Sub DisplayReminderNotification(ByVal str As String)
        Try
            lblnotifyRemind.Text = str
            lblnotifyRemind.Tag = "Reminder"
            lblnotifyRemind.TextAlign = ContentAlignment.MiddleLeft
            lblnotifyRemind.Visible = True
            lblnotifyRemind.Padding = New Padding(0, 0, 10, 0)
            lblnotifyRemind.BringToFront()
            lblnotifyRemind.Font = New Font("Segoe UI", 10.25, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            lblnotifyRemind.ForeColor = Color.Gray
            lblnotifyRemind.Invalidate()
            StartRemindNotificationTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub mnucut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnucut.Click
        Me.webNote.Document.ExecCommand("cut", False, Nothing)
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPaste.Click
        PasteMessage()
    End Sub

    Private Sub mnuselectall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuselectall.Click
        Me.webNote.Document.ExecCommand("selectall", False, Nothing)
    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Me.webNote.Document.ExecCommand("copy", False, Nothing)
    End Sub

    ''' <summary>
    ''' Clears only the local sticky flag and the menu check mark; no sticky window is closed here.
    ''' </summary>
    Public Sub ClearStickyNotes()
        _isSticky = False
        ToggleStickyIcon()
    End Sub

    ''' <summary>
    ''' "NewNote" is the key of a note that has not yet been saved.
    ''' </summary>
    Private Function IsNewNote() As Boolean
        Return Key.Equals("NewNote")
    End Function

    ''' <summary>
    ''' Turning sharing off swaps the image but leaves lblShare's visibility unchanged; turning it
    ''' on also makes the label visible.
    ''' </summary>
    Public Sub ChangeShareIcon(ByVal isshare As Boolean)
        Try
            If isshare = False Then
                lblShare.Image = My.Resources.user3
                _sharedNote = False
            Else
                lblShare.Visible = True
                _sharedNote = True
                lblShare.Image = My.Resources.share_notes
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeStarIcon(ByVal isstar As Boolean)
        Try
            _isStar = isstar
            ToggleStarIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleStarIcon()
        Try
            If _isStar Then
                lblStar.Image = My.Resources.stary
            Else
                lblStar.Image = My.Resources.stary_g
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleStickyIcon()
        Try
            mnuStickyNotes.Checked = _isSticky
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuStickyNotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStickyNotes.Click
        ClickStickyNotes()
    End Sub

    ''' <summary>
    ''' An unsaved note has no sticky window yet, so only the flag is toggled. It also makes sure
    ''' _host is set. For a saved note, the open sticky window for Key is closed if there is one,
    ''' otherwise a new one is created and shown. The result is then broadcast with the trimmed key.
    ''' </summary>
    Public Sub ClickStickyNotes()
        Try
            If (IsNewNote()) Then
                _isSticky = Not _isSticky
                ToggleStickyIcon()
                If _host Is Nothing Then _host = PLUGIN_HOST
                Return

            End If

            Dim stickyForm As StickyNotes = DirectCast(Util.StickyNotesForms(Key), StickyNotes)
            If IsNothing(stickyForm) Then
                stickyForm = New StickyNotes(Key, False, _islockedSticky, "")
                ' The sticky host is started first when no sticky task is running yet.
                If (IsNothing(STICKY_NOTES_TASK)) Then
                    StickyHelper.ShowSticky(True)
                End If
                stickyForm.Show()
                stickyForm.BringToFront()
                _isSticky = True
            Else
                _isSticky = False
                stickyForm.CloseStickyNotes(False, True)
            End If
            ToggleStickyIcon()

            EventHandlers.RaiseClosedStickyNote(TrimNotesKey(Key), _isSticky)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCloseSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

#End Region

#Region "AutoSave"
    ''' <summary>
    ''' True only with edit permission, while the form and browser are alive, and when the trimmed
    ''' subject or the body HTML differs from the snapshot kept in each control's Tag. Any exception
    ''' is logged and treated as unmodified.
    ''' </summary>
    Private Function IsNotesModified() As Boolean
        Try
            If (_havePermission AndAlso (Not Me.IsDisposed AndAlso Not Me.webNote.IsDisposed)) Then

                If (Not String.IsNullOrEmpty(txtSubject.Text) OrElse webNote.Document IsNot Nothing) Then
                    If (txtSubject.Text.Trim <> txtSubject.Tag.Trim OrElse webNote.Document.Body.InnerHtml <> webNote.Tag) Then
                        Return True
                    End If
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Schedules one save 1 second after focus leaves, and only when there are changes. AutoReset
    ''' is False, so it fires once. It returns early if a save is already scheduled.
    ''' </summary>
    Public Sub StartAutoSaveTimer()
        Try
            If (Me.IsDisposed) Then Return
            If (Not _autoSaveTimer Is Nothing) Then Return
            If (Not IsNotesModified()) Then Return
            _autoSaveTimer = New Timers.Timer
            _autoSaveTimer.Enabled = True
            _autoSaveTimer.AutoReset = False
            _autoSaveTimer.Interval = 1000
            AddHandler _autoSaveTimer.Elapsed, New System.Timers.ElapsedEventHandler(Sub() ThreadAutoSaveTimerElapsed())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub StopAutoSaveTimer()
        Try
            If (_autoSaveTimer Is Nothing) Then Return
            _autoSaveTimer.[Stop]()
            Me._autoSaveTimer.Enabled = False
            RemoveHandler _autoSaveTimer.Elapsed, New System.Timers.ElapsedEventHandler(Sub() ThreadAutoSaveTimerElapsed())
            Me._autoSaveTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadAutoSaveTimerElapsed()
        Try
            If (Me.IsDisposed) Then Return
            ' The disposed check is repeated inside the callback because the form can close
            ' between queuing and running it.
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub()
                                                                      If (Not Me.IsDisposed) Then
                                                                          AutoSaveTimerElapsed()
                                                                      End If
                                                                  End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer before saving so that a later change can schedule a new save.
    ''' </summary>
    Private Sub AutoSaveTimerElapsed()
        Try
            StopAutoSaveTimer()
            SaveNotes(True, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmAddNote_BeforeClose() Handles Me.BeforeClose
        Try
            If (IsNotesModified()) Then
                SaveNotes(True, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Also bound to the form's LostFocus. It returns while focus is still in the subject or the
    ''' body, so moving between the two editors does not schedule a save.
    ''' </summary>
    Private Sub txtSubject_LostFocus(sender As Object, e As System.EventArgs) Handles txtSubject.LostFocus, Me.LostFocus
        Try
            If (txtSubject.Focused OrElse webNote.Focused) Then Return
            If (IsNotesModified()) Then
                StartAutoSaveTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveLostFocusHandler()

        Try
            RemoveHandler Me.LostFocus, AddressOf txtSubject_LostFocus
            RemoveHandler txtSubject.LostFocus, AddressOf txtSubject_LostFocus

        Catch ex As Exception
            LogData("RemoveLostFocusHandler", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The lost-focus handlers are removed first so focus changes during closing cannot schedule a
    ''' timer save alongside the direct save.
    ''' </summary>
    Private Sub frmAddNote_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try

            RemoveLostFocusHandler()
            If (IsNotesModified()) Then
                SaveNotes(True, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#End Region

#Region "KeyPress Events"


    Public Shared Function ConvertUrlsToLinks(ByVal msg As String) As String
        Dim sPattern As String = "<a\b[^>]*>(?<url>(.*?))</a>"
        Dim r As New Regex(sPattern, RegexOptions.IgnoreCase)

        Try
            ' A space is put before each &nbsp; so the URL pattern ends before the entity. The
            ' space is removed again after linking.
            msg = r.Replace(msg, "$2").Replace("&nbsp;", " &nbsp;")

            '' Replace the original message url with the html link string
            Dim sPattern1 As String = "((www\.|(http|https|ftp|sftp|news|file)+\:\/\/)[&#95;.a-z0-9-_]+[\.a-z0-9\/&#95;:_@=.+?,##!%&~-]*[^.|\'|\""|\# |!|\(|?|,| |>|<|;|\)|\n|\r|\r\n|\s]*)"
            Dim r1 As New Regex(sPattern1, RegexOptions.IgnoreCase)
            Return r1.Replace(msg, "<a href=""$1"">$1</a>").Replace("href=""www", "href=""http://www").Replace(" &nbsp;", "&nbsp;")
        Catch
            Return msg
        End Try
    End Function

    ''' <summary>
    ''' Same stripping and matching, but links are built by BuildLinkForMatch. Its final character
    ''' class lacks \s.
    ''' </summary>
    Public Function ConvertUrlsToLinks2(ByVal msg As String) As String
        Dim sPattern As String = "<a\b[^>]*>(?<url>(.*?))</a>"
        Dim r As New Regex(sPattern, RegexOptions.IgnoreCase)

        Try
            ' Unlike ConvertUrlsToLinks, the spaces added before &nbsp; are not removed
            ' afterwards.
            msg = r.Replace(msg, "$2").Replace("&nbsp;", " &nbsp;")

            '' Replace the original message url with the html link string
            Dim sPattern1 As String = "((www\.|(http|https|ftp|sftp|news|file)+\:\/\/)[&#95;.a-z0-9-_]+[\.a-z0-9\/&#95;:_@=.+?,##!%&~-]*[^.|\'|\""|\# |!|\(|?|,| |>|<|;|\)|\n|\r|\r\n]*)"
            Dim r1 As New Regex(sPattern1, RegexOptions.IgnoreCase)

            Return r1.Replace(msg, AddressOf BuildLinkForMatch)

        Catch
            Return msg
        End Try
    End Function

    Private Shared Function BuildLinkForMatch(ByVal m As Match) As String
        Dim url As String = m.Groups(1).Value
        Dim prefix As String = If(url.StartsWith("www", StringComparison.OrdinalIgnoreCase), "https://", "")
        Return "<a  " & " href=""" & prefix & url & """ >" & url & "</a>"
    End Function

#End Region

#Region "View History Revision Of Notes"


    ''' <summary>
    ''' Any earlier history view is disposed before a new one is created for this note's message id.
    ''' The new view is embedded as a non-top-level child filling pnlHistory.
    ''' </summary>
    Private Sub mnuNotesHistory_Click(sender As Object, e As EventArgs) Handles mnuNotesHistory.Click
        Try
            ToggleNotesHistoryPanel(True)
            DisposeNotesHistory()
            Dim fNotesHistory As New NotesHistory(_noteMessageID)
            fNotesHistory.TopLevel = False
            fNotesHistory.Dock = DockStyle.Fill
            fNotesHistory.Show()
            AddHandler fNotesHistory.FormClosed, AddressOf OnNotesHistoryClosed
            AddHandler fNotesHistory.OnRestoreRevision, AddressOf OnRestoreRevision
            pnlHistory.Controls.Add(fNotesHistory)
            pnlHistory.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblMoreMenu_Click(sender As Object, e As EventArgs) Handles lblMoreMenu.Click
        ' Positions the menu to the left of the label: with a menu width of 150, x is -140, so the
        ' menu's right edge sits 10 pixels past the label's left edge and 23 pixels down.
        Me.mnuNotesMoreMenus.Show(lblMoreMenu, New Point(-1 * mnuNotesMoreMenus.Width + 10, 23))
    End Sub

    ''' <summary>
    ''' Unhooks both events before disposing so the closed view holds no references to this form.
    ''' The panel is then emptied and hidden, and focus returns to the subject.
    ''' </summary>
    Private Sub OnNotesHistoryClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        Try
            Dim fNotesHistory As NotesHistory = DirectCast(sender, NotesHistory)
            RemoveHandler fNotesHistory.FormClosed, AddressOf OnNotesHistoryClosed
            RemoveHandler fNotesHistory.OnRestoreRevision, AddressOf OnRestoreRevision
            fNotesHistory.Dispose()
            pnlHistory.Controls.Clear()
            ToggleNotesHistoryPanel(False)
            FocusSubject()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


End Class
