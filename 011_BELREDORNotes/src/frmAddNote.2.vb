' Provides the editor form for a single note: it loads a note, decides what the current user may
' do with it, saves it to the OMDB store and searches inside its text. EditValues switches the
' form to another note. It first saves pending changes, then moves the form to the new key in the
' host's notes collection, then calls CheckRole, which runs ResetValues and sets controls from the
' role letter and the shared-user count. SaveNotes either inserts a new note and moves the form to
' a key built from the new message ID, or updates the stored note; after either it refreshes the
' list form's grid and sticky notes and starts a server sync. Search is driven by the txtSearchLog
' and arrow handlers, which call FindNext/FindPrevious and script functions in the browser
' document. The fields NoteID, Key, _sharedUserList, _havePermission and _isStar carry state
' between these paths.
Imports BELREDOR.Plugin
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports OM.Packet
Imports BELREDOR.Common

Imports System.Diagnostics
Imports System.ComponentModel

Imports System.Xml.Xsl
Imports System.Runtime.InteropServices

Imports BELREDOR.Notes.NotesModule
Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details
    ''' <summary>
    ''' Sets permissions and share/star icons for the current NoteID. ResetValues runs first, so
    ''' every early return leaves the default of full permission with sharing enabled.
    ''' </summary>
    Public Sub CheckRole()
        Try
            ResetValues()
            ' NoteID 0 is an unsaved note, which keeps the full permissions just reset.
            If NoteID = 0 Then
                Return
            End If
            Dim note As BELREDOR.OMDB.DTO.Notes = NotesModule.OMDB.GetNote(NoteID)
            ' SaveNotes stores UserID 0 only when more than one user is on the note, so a positive
            ' UserID marks a personal note that needs no role lookup. A note missing from the
            ' store is handled the same way.
            If note Is Nothing OrElse note.UserID > 0 Then
                lblShare.Image = My.Resources.user3
                Return
            End If
            Dim user As BELREDOR.User.UserInfo = UserServices.GetCurrentUser()
            NotesRole = NotesModule.OMDB.GetRoleOfNotes(NoteID, CInt(user.UserId), user.Name)
            ' "O" gets every control including sharing. "W" can edit but not share. Any other
            ' letter, including the "R" that CanWrite checks, is read-only: cut, paste and the
            ' font icon are off, and SaveNotes returns early because _havePermission is False. The
            ' star stays visible for every role.
            Select Case NotesRole
                Case "O"
                    lblShare.Visible = True
                    lblStar.Visible = True
                    lblFont.Visible = True
                    _havePermission = True
                    mnuShareNote.Enabled = True
                    mnucut.Enabled = True
                    mnuPaste.Enabled = True
                Case "W"
                    lblShare.Visible = False
                    lblStar.Visible = True
                    lblFont.Visible = True
                    _havePermission = True
                    mnuShareNote.Enabled = False
                    mnucut.Enabled = True
                    mnuPaste.Enabled = True
                Case Else
                    mnuShareNote.Enabled = False
                    mnucut.Enabled = False
                    mnuPaste.Enabled = False
                    lblShare.Visible = False
                    lblStar.Visible = True
                    lblFont.Visible = False
                    _havePermission = False
            End Select

            ' The reloaded list is kept for SaveNotes and ShareNotes. A count of 0 or 1 is treated
            ' as not shared.
            _sharedUserList = NotesModule.OMDB.GetNotesUserList(NoteID)
            If _sharedUserList.Count <= 1 Then
                lblShare.Image = My.Resources.user3
                _sharedNote = False
            Else
                ' For a shared note the share icon is shown whatever the role, so for "W" or
                ' read-only users it reflects the shared state rather than a permission.
                lblShare.Visible = True
                _sharedNote = True
                lblShare.Image = My.Resources.share_notes
                ' The star is stored per user on the shared-user rows. A missing row for the
                ' current user, or a null IsStar, both count as not starred.
                Dim userStar As BELREDOR.OMDB.DTO.NotesUser = _
                    _sharedUserList.Where(Function(u As BELREDOR.OMDB.DTO.NotesUser) u.UserID = UserServices.GetCurrentUser().UserId).FirstOrDefault()

                If userStar IsNot Nothing AndAlso userStar.IsStar.HasValue Then
                    If userStar.IsStar.Value Then
                        _isStar = True

                    Else
                        _isStar = False

                    End If

                Else
                    _isStar = False

                End If

                ToggleStarIcon()
            End If
            ' Runs after the role switch, so whatever it sets for the font icon takes precedence
            ' over the role settings.
            HideFontIcon()

        Catch ex As Exception

            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Any value other than "R" counts as writable, including the empty string that ResetValues
    ''' leaves before a role is loaded.
    ''' </summary>
    Private Function CanWrite() As Boolean
        Return NotesRole <> "R"
    End Function


    ''' <summary>
    ''' Returns the form to the unshared, fully permitted default and drops the cached user list, so
    ''' ShareNotes and CheckRole load it again from the store.
    ''' </summary>
    Private Sub ResetValues()
        Try
            _sharedNote = False
            IsEditnote = False
            NotesRole = String.Empty
            mnuShareNote.Enabled = True
            mnucut.Enabled = True
            mnuPaste.Enabled = True
            lblShare.Visible = True
            _havePermission = True
            _sharedUserList = Nothing
            HideFontIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses this form for another note. Unsaved changes of the current note are saved first, and
    ''' the tab and collection entry are moved from the old Key to noteKey. CheckRole must run after
    ''' _isStar is assigned and before the icon toggles, because for shared notes it replaces
    ''' _isStar with the user's own star flag.
    ''' </summary>
    Public Sub EditValues(ByVal noteKey As String, ByVal noteTitle As String, ByVal subject As String _
                          , ByVal messageID As String, ByVal notes As String, ByVal nID As Integer, ByVal isSticky As Boolean, ByVal isStar As Boolean, ByVal msgformat As String, Optional ByVal remoteServerID As Long = 0)
        Try
            If IsNotesModified() Then
                SaveNotes(True, True)
            End If

            ' ChangeTabTitle needs both the old and the new key, so it is called before Key is
            ' reassigned. The form is added back to the collection under the new key near the end
            ' of this method.
            _host.ChangeTabTitle(Key, noteTitle, noteKey, Me)
            _host.NotesCollection().Remove(Key)
            Key = noteKey
            ' The form text gets the HTML-encoded title, while lblTitle gets the raw title.
            Me.Text = HttpHtmlEncode(noteTitle)
            Me.NoteID = nID
            txtSubject.Text = subject
            ' Tag holds the last saved subject. SaveNotes compares it with FullText to decide
            ' whether the tab title must change.
            txtSubject.Tag = subject
            _noteMessageID = messageID
            _isSticky = isSticky
            _isStar = isStar
            ' The body is emptied so the new note's content is written into a blank document.
            webNote.Document.Body.InnerHtml = ""
            lblTitle.Text = noteTitle
            CheckRole()
            AddLineBreak(notes, True)
            Me.ToggleStickyIcon()
            Me.ToggleStarIcon()
            _host.NotesCollection().Add(Key, Me)
            CheckNotesRTL(False)
            _remoteServerID = remoteServerID
            FocusSubject()

            ' If the details panel is hidden, the history view is showing; it is closed and
            ' disposed so the newly loaded note appears in the details view.
            If Not pnlNotesDetails.Visible Then
                ToggleNotesHistoryPanel(False)
                DisposeNotesHistory()
            End If
            SetHeaderTitle()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recreates the browser control and links _fNotes to the list form. The Contains check keeps
    ''' the form from being added twice under the same key. In the default view the host's main
    ''' window is activated; otherwise paddings are adjusted and the top panel is fixed at 42 pixels
    ''' high.
    ''' </summary>
    Private Sub frmAddNote_Initiate() Handles Me.Initiate
        Try

            RemoveWebbrowserControlHandler()
            LoadWebbrowser()

            _fNotes = TryCast(_listForm, frmNotes)
            Try
                If Not _host.NotesCollection().Contains(Key) Then
                    _host.NotesCollection().Add(Key, Me)
                End If
            Catch ex As Exception
                LogData("frmAddNote_Initiate1", ex)
            End Try


            If (_defaultView) Then
                _host.ActivateMain()
            Else
                lblSubject.Padding = New Padding(0, 6, 0, 0)
                lblShare.Padding = New Padding(0, 2, 0, 0)
                lblFont.Padding = New Padding(0, 2, 0, 0)
                pnltxtSubject.Padding = New Padding(0, 6, 0, 0)
                pnlTopNotes.Height = 42
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Despite its name, it replaces the whole body rather than appending to it. URLs are first
    ''' turned into links and passed through HtmlHelper, then link positions are recorded again so
    ''' they match the new content. It returns silently once the browser is disposed.
    ''' </summary>
    Public Sub AppendHtml(ByVal msg As String)
        Try


            If Me.webNote.IsDisposed Then


                Return
            End If
            msg = ConvertUrlsToLinks(msg)

            webNote.Document.Body.InnerHtml = HtmlHelper.ReplaceMessage(msg)

            RecordLinkPositions()


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves either a new note or an existing one. It stops without saving when the user lacks
    ''' permission, when the form or browser is disposed, or when both subject and body are empty.
    ''' </summary>
    Public Sub SaveNotes(Optional stickyclose As Boolean = True, Optional showErrorMessage As Boolean = True)

        Dim note As BELREDOR.OMDB.DTO.Notes = Nothing
        Try
            ' The auto-save timer is stopped on every attempt, including attempts that return
            ' early below.
            StopAutoSaveTimer()
            If Not _havePermission Then

                Exit Sub
            End If

            If Me.IsDisposed OrElse webNote.IsDisposed Then

                Exit Sub
            End If


            ' Search highlights are cleared before the body HTML is read later in this method.
            ClearHighlights()
            webNote.Focus()

            ' A save is skipped only when the subject is blank and the body has no text. For
            ' example, subject "  " with an empty body returns here, but a blank subject with any
            ' body text goes on to save.
            If txtSubject.FullText Is Nothing OrElse String.IsNullOrEmpty(txtSubject.FullText.Trim()) Then

                If webNote.Document.Body IsNot Nothing AndAlso String.IsNullOrEmpty(webNote.Document.Body.InnerText) Then

                    Exit Sub
                End If

            End If

            _fNotes = TryCast(NotesModule.PLUGIN_HOST.GetListForm(), frmNotes)

            ' Checking and setting the flag under _lock lets only one save run at a time, and a
            ' second call during a save returns at once. The flag is cleared after the Try block,
            ' so a logged exception also releases it.
            SyncLock _lock
                If _savingNotes Then
                    Exit Sub
                End If
                _savingNotes = True
            End SyncLock

            lblSavingStatus.StartStatusTimer()
            ' Same title handling as EditValues: encoded text for the form, raw text for the
            ' label.
            Me.Text = GetNotesSubject(HttpHtmlEncode(txtSubject.FullText))
            lblTitle.Text = GetNotesSubject(txtSubject.FullText)
            If IsNewNote() Then

                'save for new note 
                note = New BELREDOR.OMDB.DTO.Notes()
                note.Title = txtSubject.FullText
                note.Description = webNote.Document?.Body?.InnerHtml
                note.LastModifiedDate = Now()
                note.LastModifiedBy = UserServices.GetCurrentUser().UserId
                note.Revision = -1
                ' A list with more than one user makes the note shared: UserID 0 and no note-level
                ' star, because stars are kept per user through AddNotesUser. Otherwise the list
                ' is emptied and the note belongs to the current user with _isStar. For example, a
                ' list holding only the owner (count 1) is cleared, and UserID becomes the current
                ' user's ID.
                If _sharedUserList IsNot Nothing AndAlso _sharedUserList.Count > 1 Then
                    note.UserID = 0
                    note.IsStar = False
                Else
                    If _sharedUserList IsNot Nothing Then
                        _sharedUserList.Clear()
                    End If

                    note.UserID = UserServices.GetCurrentUser().UserId
                    note.IsStar = _isStar
                End If

                note.IsStickyNotes = _isSticky
                note.IsLockedStickyNotes = _islockedSticky
                ' A new note gets a fresh message ID, and the form's key is built from it with
                ' GetNotesKey.
                note.MessageID = GetUniqueAlphaNumericID()
                note.NoteID = NotesModule.OMDB.AddNote(note)
                Me.NoteID = note.NoteID
                _noteMessageID = note.MessageID


                ' Re-keys the form: the old entry is removed, the form is added under the new key,
                ' and the tab is then renamed from the old key to the new one.
                _host.NotesCollection().Remove(Key)

                Dim oldKey As String = Key
                Dim newKey As String = GetNotesKey(_noteMessageID)


                Key = newKey
                _host.NotesCollection().Add(Key, Me)

                _host.ChangeTabTitle(oldKey, GetNotesSubject(note.Title), newKey, Me)
                txtSubject.Text = note.Title
                ' Reloading the saved description through AppendHtml converts its links and
                ' records their positions.
                AppendHtml(note.Description)

                If (_isSticky) Then
                    StickyHelper.ShowStickyNotes(note.MessageID, _islockedSticky, _sharedNote, note.MsgFormat)
                End If

                ' User rows are written for every new note, using the list that the branch above
                ' may have just emptied.
                NotesModule.OMDB.AddNotesUser(note.NoteID, _sharedUserList, _isStar, UserServices.GetCurrentUser().UserId)
                If _fNotes IsNot Nothing Then
                    ' The row is appended at the grid's current RowCount. IsStar always has a
                    ' value here because both branches above assign it.
                    _fNotes.AddNotesToGrid(note.Title, note.Description, _fNotes.dgvNotes.RowCount, note.MessageID, Nothing, False, note.LastModifiedDate, True, 0, note.IsStar.Value)
                End If
                pnlTopNotes.Tag = String.Empty

            Else

                ' The existing-note path runs only when a message ID exists. It loads the stored
                ' record and overwrites its fields; if the browser body cannot be read, the stored
                ' description is kept.
                If Not String.IsNullOrEmpty(_noteMessageID) Then
                    note = NotesModule.OMDB.GetNoteByMessageID(_noteMessageID)
                    note.Title = txtSubject.FullText
                    note.Description = If(webNote.Document?.Body?.InnerHtml, note.Description)
                    note.LastModifiedDate = Now()
                    note.IsStickyNotes = _isSticky
                    note.IsLockedStickyNotes = _islockedSticky
                    note.LastModifiedBy = UserServices.GetCurrentUser().UserId
                    note.Revision = -1
                    If _sharedUserList IsNot Nothing AndAlso _sharedUserList.Count > 1 Then
                        note.UserID = 0
                        note.IsStar = False
                    Else
                        If _sharedUserList IsNot Nothing Then
                            _sharedUserList.Clear()
                        End If

                        note.UserID = UserServices.GetCurrentUser().UserId
                        note.IsStar = _isStar
                    End If

                    NotesModule.OMDB.UpdateNote(note)
                    ' User rows are written again only for shared notes whose _remoteServerID is
                    ' 0.
                    If _remoteServerID = 0 AndAlso _sharedNote AndAlso _sharedUserList IsNot Nothing Then
                        NotesModule.OMDB.AddNotesUser(note.NoteID, _sharedUserList, _isStar, UserServices.GetCurrentUser().UserId)
                    End If


                    If _fNotes IsNot Nothing Then
                        _fNotes.EditNotesToGrid(txtSubject.FullText, webNote.Document?.Body?.InnerHtml, _noteMessageID)
                    End If

                    ' The tab is renamed only when the subject differs from the last saved subject
                    ' held in Tag.
                    If txtSubject.Tag <> txtSubject.FullText Then
                        _host.ChangeTabTitle(Key, GetNotesSubject(note.Title), Key, Me)
                    End If

                End If

            End If
            ' These tags become the saved baseline that the next save compares against.
            txtSubject.Tag = txtSubject.FullText
            webNote.Tag = webNote.Document?.Body?.InnerHtml

            StickyHelper.UpdateStickyNotes(Key, txtSubject.FullText, webNote.Document?.Body?.InnerHtml, "")

            ' Notes with UserID 0, which are shared, sync through the shared-notes call with
            ' _remoteServerID; all other notes use the normal-notes sync.
            If note.UserID = 0 Then
                ISYNC_SERVER.ThreadSynchronizeShareNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, False, _remoteServerID)
            Else
                ISYNC_SERVER.ThreadSynchronizeNormalNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, False)
            End If
            lblSavingStatus.StatusTimerElapsed()
        Catch ex As Exception
            LogData(ex)
        End Try
        _savingNotes = False
    End Sub

    ''' <summary>
    ''' Collects every start index of txtToSearch in rtb from searchStart onward. Each search
    ''' restarts just past the previous match, so overlaps are skipped: "aa" in "aaaa" from 0 gives
    ''' 0 and 2. An empty search string returns an empty list, and Find returning -1 ends the loop.
    ''' </summary>
    Public Function FindAll(ByVal rtb As RichTextBox, ByVal txtToSearch As String, ByVal searchStart As Integer) As List(Of Integer)
        Dim returnList As New List(Of Integer)
        If txtToSearch.Length <= 0 Then Return returnList
        searchStart = rtb.Find(txtToSearch, searchStart, RichTextBoxFinds.None)
        While searchStart >= 0
            returnList.Add(searchStart)
            searchStart = rtb.Find(txtToSearch, searchStart + txtToSearch.Length, RichTextBoxFinds.None)
        End While
        Return returnList
    End Function


    ''' <summary>
    ''' Removes the translated "Search" placeholder when the box gains focus.
    ''' </summary>
    Private Sub txtSearchLog_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchLog.GotFocus
        If txtSearchLog.Text = ChangeLanguageForText("Search") Then txtSearchLog.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Detaches handlers and the timer, removes the form from the host collection, and raises the
    ''' closed-tab event with the note's message ID.
    ''' </summary>
    Private Sub frmAddNote_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try

            RemoveHandlers()
            StopAutoSaveTimer()
            If _host IsNot Nothing Then
                _host.NotesCollection().Remove(Key)
            End If

            EventHandlers.RaiseClosedTab(_noteMessageID)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub



    ''' <summary>
    ''' Runs the page script "unhighlight". It does nothing when no document is loaded.
    ''' </summary>
    Private Sub ClearHighlights()
        Try
            If webNote.Document Is Nothing Then
                Return
            End If
            webNote.Document.InvokeScript("unhighlight")
            _highlight = False
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Any edit to the search text drops the current highlights, so the next Enter starts a new
    ''' search. An empty box returns to the grey colour.
    ''' </summary>
    Private Sub txtSearchLog_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchLog.TextChanged
        Try


            ClearHighlights()

            If String.IsNullOrEmpty(txtSearchLog.Text) Then
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+S saves. On Enter with no active highlight, it tries FindNext, then FindPrevious; if
    ''' neither finds a match, the text turns orange-red and the handler stops. It then steps once
    ''' in the direction held by _nextFind, reversing at either end. For example, with _nextFind
    ''' True and no later match, it moves back one match and the direction becomes backward.
    ''' </summary>
    Private Sub txtSearchLog_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSearchLog.KeyDown
        Try

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes()
                        Return
                End Select
            End If

            If e.KeyCode = Keys.Enter Then
                If Not _highlight Then
                    Dim found As Boolean = FindNext(txtSearchLog.Text)

                    If Not found Then
                        found = FindPrevious(txtSearchLog.Text)
                    End If

                    If Not found Then
                        txtSearchLog.ForeColor = Color.OrangeRed
                        Return
                    Else
                        _highlight = True
                        txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                    End If
                End If


                If (_nextFind) Then
                    If (Not FindNext(txtSearchLog.Text)) Then
                        Me.FindPrevious(txtSearchLog.Text)
                        _nextFind = False
                    End If
                Else
                    If Not _nextFind Then
                        If (Not FindPrevious(txtSearchLog.Text)) Then
                            FindNext(txtSearchLog.Text)
                            _nextFind = True
                        End If

                    End If
                End If

                e.SuppressKeyPress = True
            End If


            ' Escape closes only the search panel. SuppressKeyPress keeps the key from reaching
            ' other handlers.
            If e.KeyCode = Keys.Escape Then
                CloseSearchPanel()
                e.SuppressKeyPress = True
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes highlights, clears and hides the search UI, and resets the script's record of
    ''' previous highlights so the next search starts fresh.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try


            webNote.Document.InvokeScript("unhighlight")
            _highlight = False
            txtSearchLog.Text = String.Empty
            pnlSearch.Visible = False
            pnlBottom.Visible = False
            webNote.Document.InvokeScript("resetprevhighlightslength")


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The font picker is first placed at the cursor and then moved. When the form is hosted, it is
    ''' aligned to the outer form's right edge; otherwise to this form's right edge, leaving room
    ''' for the share and more-menu icons. For example, Right 1200 with picker width 300 and two
    ''' 24-pixel icons gives X = 852.
    ''' </summary>
    Private Sub lblFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFont.Click
        Try


            Dim frmFont As New frmFont(Me)
            frmFont.Show()
            frmFont.Location = System.Windows.Forms.Cursor.Position

            If ParentForm IsNot Nothing Then
                frmFont.Location = New Point(ParentForm.ParentForm.Right - frmFont.Width - lblShare.Width - lblMoreMenu.Width, ParentForm.ParentForm.Top + lblFont.Height + 80)
            Else
                frmFont.Location = New Point(Me.Right - frmFont.Width - lblShare.Width - lblMoreMenu.Width, Me.Top + pnlTopNotes.Height + 20)
            End If
            frmFont.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub frmAddNote_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            BrowserDocumentWriteOnly()
            ChangeLanguage()
            SetTemplateColor()
            ' Pulls the form back inside the virtual screen with a 20-pixel margin. For example,
            ' with Left 1700, Width 400 and a screen width of 1920, the sum 2100 is too wide, so
            ' Left becomes 1500.
            If Left + Width > SystemVirtualScreenWidth() Then
                Left = CInt(SystemVirtualScreenWidth() - Width - 20)
            End If
            'Subject
            lblSubject.Text = "  " + ChangeLanguageForText("Subject:")

            ToolTip1.SetToolTip(lblFont, ChangeLanguageForText("Font"))
            ToolTip1.SetToolTip(lblShare, ChangeLanguageForText("Share"))
            ToolTip1.SetToolTip(lblHeaderClose, ChangeLanguageForText("Close"))
            ctrlSvMoveTab.SetToolTip(ChangeLanguageForText("Switch Tab"))
            txtSearchLog.Text = ChangeLanguageForText("Search")
            ' Preloaded _notes content is written into a cleared body.
            If _notes IsNot Nothing Then
                If webNote.Document IsNot Nothing Then
                    webNote.Document.Body.InnerHtml = String.Empty
                End If

                AddLineBreak(_notes, True)
            End If
            CheckNotesRTL(False)
            FocusSubject()


            AddHandlers()
            If IsNewNote() Then
                webNote.Document.InvokeScript("copynotesinitial")
            End If


            ' The header close button is shown only in the default view.
            lblHeaderClose.Visible = NotesModule.PLUGIN_HOST.GetDefaultView()
        Catch ex As Exception
            LogData("frmAddNote_Load", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the caret at the end of the subject with nothing selected.
    ''' </summary>
    Private Sub FocusSubject()
        txtSubject.Focus()
        txtSubject.SelectionStart = txtSubject.Text.Length
        txtSubject.SelectionLength = 0
    End Sub

    ''' <summary>
    ''' Unless forced, an open search panel is closed instead of the note, so Escape must be pressed
    ''' twice to close a note while searching. In the default view the tab is closed too.
    ''' </summary>
    Private Sub CloseNotes(Optional ByVal forceClose As Boolean = False)
        Try
            If Not forceClose Then

                If pnlSearch.Visible Then
                    CloseSearchPanel()
                    Return
                End If

            End If

            Me.Close()
            Me.Dispose(True)
            If (_defaultView) Then CloseTab()


        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Form-level Alt+S saves, and Escape goes through CloseNotes.
    ''' </summary>
    Private Sub frmAddNote_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes()
                        Return
                End Select
            End If

            If e.KeyCode = Keys.Escape Then
                CloseNotes()
                e.Handled = True
            End If

        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub



    ''' <summary>
    ''' Menu texts are translated only when the host has languages. The "&amp;" prefix makes the
    ''' first letter an access key.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If NotesModule.PLUGIN_HOST.LanguageCount() = 0 Then Return

            mnuNotesHistory.Text = ChangeLanguageForText("Notes History")
            mnuStickyNotes.Text = ChangeLanguageForText("Sticky Notes")
            mnuSendNotes.Text = "&" & ChangeLanguageForText("Send to...")
            mnucut.Text = "&" & ChangeLanguageForText("Cut")
            mnuCopy.Text = "&" & ChangeLanguageForText("Copy")
            mnuShareNote.Text = "&" & ChangeLanguageForText("Share Note...")
            mnuselectall.Text = "&" & ChangeLanguageForText("Select All")
        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+S saves. Control without Alt: Tab switches to the next tab, S saves, and F opens the
    ''' search panel with its arrows disabled until text is typed.
    ''' </summary>
    Private Sub txtSubject_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSubject.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes()
                        Return
                End Select
            End If
            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.Tab
                        PLUGIN_HOST.MoveToNextTab()
                        e.SuppressKeyPress = True
                        e.Handled = True
                    Case Keys.S
                        SaveNotes()
                    Case Keys.F
                        SearchChat(True)
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marking Tab as an input key lets KeyDown receive Ctrl+Tab. A plain Tab moves focus to the
    ''' note body instead.
    ''' </summary>
    Private Sub txtSubject_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles txtSubject.PreviewKeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Tab
                    e.IsInputKey = True
                    If Not e.Control Then
                        webNote.Focus()
                    End If
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The host is taken from the argument only when none is set. The user list is loaded only if
    ''' ResetValues has cleared it, and then the share popup opens.
    ''' </summary>
    Public Sub ShareNotes(Optional ByVal hostt As IPluginHost = Nothing)
        Try
            If _host Is Nothing Then
                _host = hostt
            End If

            If _sharedUserList Is Nothing Then
                _sharedUserList = NotesModule.OMDB.GetNotesUserList(NoteID)
            End If

            Actions.OpenSharedNotesPopup(_noteMessageID, _isStar, _sharedUserList, Me)

        Catch ex As Exception
            LogData("lblShare_Click", ex)
        End Try
    End Sub

    Private Sub lblShare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblShare.Click
        ShareNotes()
    End Sub

    ''' <summary>
    ''' Keeps the arrow buttons in step with the search text. Emptying the box disables them and
    ''' clears search state; the first typed character enables them. Each change happens only when
    ''' the state actually differs, and Escape is ignored here because KeyDown handles it.
    ''' </summary>
    Private Sub txtSearchLog_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSearchLog.KeyUp
        Try
            If e.KeyCode = Keys.Escape Then
                Return

            End If

            If txtSearchLog.Text.Equals("") AndAlso lblSearchUp.Enabled = True Then
                SearchChat(True)
                ClearHighlightText()

            ElseIf Not txtSearchLog.Text.Equals("") AndAlso lblSearchUp.Enabled = False Then
                SearchChat(False)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When no highlight is active, sets the search box colour by whether the found list has
    ''' entries and returns that result.
    ''' </summary>
    Private Function HighlightSearch() As Boolean
        Try
            If Not _highlight Then
                If found.Count = 0 Then
                    txtSearchLog.ForeColor = Color.OrangeRed
                    Return False
                Else
                    txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                    Return True
                End If
            End If
        Catch ex As Exception
            LogData("HighlightText", ex)
        End Try
    End Function

    ''' <summary>
    ''' Steps forward through matches. HighlightSearch runs first only when no highlight is active.
    ''' </summary>
    Private Sub lblSearchDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearchDown.Click
        Try
            'If not, try to highlight text
            If Not _highlight Then HighlightSearch()

            FindNext(txtSearchLog.Text)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the down button, stepping backward.
    ''' </summary>
    Private Sub lblSearchUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearchUp.Click
        Try
            'If not, try to highlight text
            If Not _highlight Then HighlightSearch()

            FindPrevious(txtSearchLog.Text)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Resets the search state; with _nextFind False, the next Enter steps backward first.
    ''' </summary>
    Private Sub ClearHighlightText(Optional ByVal isSuspand As Boolean = False)
        Try
            If Me.IsDisposed Then Return

            txtSearchLog.Tag = Nothing
            _nextFind = False
            txtSearchLog.DeselectAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' hide True disables both arrows, and False enables them. Either way the search panel is shown
    ''' if hidden and the search box takes focus.
    ''' </summary>
    Private Sub SearchChat(ByVal hide As Boolean)
        Try

            If hide Then
                lblSearchUp.Enabled = False
                lblSearchDown.Enabled = False
            Else
                lblSearchUp.Enabled = True
                lblSearchDown.Enabled = True
            End If

            If Not pnlSearch.Visible Then
                pnlBottom.Visible = True
                pnlSearch.Visible = True
                pnlSearch.BringToFront()
            End If
            txtSearchLog.Focus()
        Catch ex As Exception
            LogData("HideSearchIcons", ex)
        End Try
    End Sub

End Class
