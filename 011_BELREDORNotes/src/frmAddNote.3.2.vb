' Partial form class that edits one note: the body in an embedded browser, a subject box,
' role-dependent toolbar items and a find panel. CheckRole turns the stored note, the current
' user's role and the note's user list into permission flags and icon state. EditValues loads
' another note into the same form, and SaveNotes inserts or updates through OMDB, re-keys the form
' in the host's NotesCollection, refreshes the list grid and sticky notes, then starts a server
' sync. Key, _havePermission, _sharedUserList, _sharedNote and _isStar are shared by these paths.
' The find panel's key handlers use _highlight and _nextFind to choose between FindNext and
' FindPrevious.
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Common

Partial Public Class frmAddNote
    Inherits BELREDOR.Plugin.Details

#Region " Public method "
    ''' <summary>
    ''' Starts from the full-permission defaults of ResetValues and then narrows them. NoteID 0 is a
    ''' note not yet inserted, so it keeps the defaults.
    ''' </summary>
    Public Sub CheckRole()
        Try
            ResetValues()
            If NoteID = 0 Then Exit Sub
            Dim oNotes = OMDB.GetNote(NoteID)
            ' SaveNotes writes UserID 0 for notes with more than one user, so a missing note or a
            ' positive UserID is handled as unshared and no role lookup is made.
            If oNotes Is Nothing OrElse oNotes.UserID > 0 Then
                Me.lblShare.Image = My.Resources.user3
                Exit Sub
            End If
            Dim oInfo = User.UserServices.GetCurrentUser
            Me.NotesRole = OMDB.GetRoleOfNotes(NoteID, oInfo.UserId, oInfo.Name)
            ' "O" allows editing and sharing, and "W" allows editing without sharing. Every other
            ' value, including "R" and an empty role, is read-only here, although CanWrite treats
            ' only "R" as read-only.
            Select Case Me.NotesRole
                Case "O"
                    Me.lblShare.Visible = True
                    Me.lblStar.Visible = True
                    Me.lblFont.Visible = True
                    Me._havePermission = True
                    Me.mnuShareNote.Enabled = True
                    Me.mnucut.Enabled = True
                    Me.mnuPaste.Enabled = True
                Case "W"
                    Me.lblShare.Visible = False
                    Me.lblStar.Visible = True
                    Me.lblFont.Visible = True
                    Me._havePermission = True
                    Me.mnuShareNote.Enabled = False
                    Me.mnucut.Enabled = True
                    Me.mnuPaste.Enabled = True
                Case Else
                    Me.mnuShareNote.Enabled = False
                    Me.mnucut.Enabled = False
                    Me.mnuPaste.Enabled = False
                    Me.lblShare.Visible = False
                    Me.lblStar.Visible = True
                    Me.lblFont.Visible = False
                    Me._havePermission = False
            End Select
            ' A list of one entry or none means only the current user, so the note is unshared.
            ' Otherwise the share label is made visible even for "W" or read-only roles. With role
            ' "W" and 3 users, for example, the shared icon shows but mnuShareNote stays disabled.
            _sharedUserList = OMDB.GetNotesUserList(NoteID)
            If _sharedUserList.Count <= 1 Then
                Me.lblShare.Image = My.Resources.user3
                Me._sharedNote = False
            Else
                Me.lblShare.Visible = True
                Me._sharedNote = True
                Me.lblShare.Image = My.Resources.share_notes
                ' The star comes from the current user's own row. A Nothing IsStar counts as
                ' False, and for unshared notes _isStar keeps whatever the caller set.
                Dim noteUser = _sharedUserList.Where(Function(u) u.UserID = User.UserServices.GetCurrentUser.UserId).FirstOrDefault
                If (noteUser IsNot Nothing AndAlso If(noteUser.IsStar, False)) Then
                    Me._isStar = True
                Else
                    Me._isStar = False
                End If
                ToggleStarIcon()
            End If
            HideFontIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Private method "
    Private Function CanWrite() As Boolean
        Return Me.NotesRole <> "R"
    End Function

    ''' <summary>
    ''' Restores the defaults that CheckRole then narrows: full permission, every menu enabled,
    ''' share label shown, not shared, empty role.
    ''' </summary>
    Private Sub ResetValues()
        Try
            _sharedNote = False
            Me.IsEditnote = False
            Me.NotesRole = String.Empty
            mnuShareNote.Enabled = True
            mnucut.Enabled = True
            mnuPaste.Enabled = True
            lblShare.Visible = True
            _havePermission = True
            ' Setting this to Nothing makes ShareNotes reload the list from OMDB and sends
            ' SaveNotes down its unshared branch until CheckRole fills it again.
            _sharedUserList = Nothing
            HideFontIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Public method "
    ''' <summary>
    ''' Reuses this open form for a different note. Pending edits are saved under the old note
    ''' first, and the old Key is used for the tab rename and the collection removal before Key is
    ''' replaced.
    ''' </summary>
    Public Sub EditValues(noteKey As String, noteTitle As String, subject As String, messageID As String, notes As String, nID As Integer, _
                          isSticky As Boolean, isStar As Boolean, msgformat As String, Optional remoteServerID As Long = 0)
        Try
            If IsNotesModified() Then
                SaveNotes()
            End If
            _host.ChangeTabTitle(Me.Key, noteTitle, noteKey, Me)
            _host.NotesCollection.Remove(Me.Key)
            Me.Key = noteKey
            ' The form text is HTML-encoded while lblTitle gets the raw title, the same split
            ' SaveNotes uses.
            Me.Text = BELREDOR.Common.Func.HttpHtmlEncode(noteTitle)
            Me.NoteID = nID
            Me.txtSubject.Text = subject
            ' The Tag holds the subject as last loaded or saved; SaveNotes compares it with
            ' FullText to decide whether the tab title must change.
            Me.txtSubject.Tag = subject
            Me._noteMessageID = messageID
            Me._isSticky = isSticky
            Me._isStar = isStar
            ' The body is emptied before AddLineBreak writes the new note's text into it.
            Me.webNote.Document.Body.InnerHtml = ""
            Me.lblTitle.Text = noteTitle
            ' CheckRole reads NoteID, so it must follow the assignment above. It leaves _isStar as
            ' passed unless the note turns out to be shared.
            CheckRole()
            AddLineBreak(notes, True)

            ToggleStickyIcon()
            ToggleStarIcon()
            ' The form is registered again under its new key only after the new content is loaded.
            Me._host.NotesCollection.Add(Me.Key, Me)
            CheckNotesRTL()
            Me._remoteServerID = remoteServerID
            FocusSubject()
            ' A hidden details panel means the history view is showing, so it is switched back and
            ' its history data is disposed.
            If Not Me.pnlNotesDetails.Visible Then
                ToggleNotesHistoryPanel()
                DisposeNotesHistory()
            End If
            SetHeaderTitle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Event Implementations "
    ''' <summary>
    ''' Runs when the plugin initiates the form: the browser handlers are reset before the browser
    ''' is loaded, and the form is registered under its Key.
    ''' </summary>
    Private Sub frmAddNote_Initiate() Handles Me.Initiate
        Try
            RemoveWebbrowserControlHandler()
            LoadWebbrowser()
            _fNotes = TryCast(_listForm, frmNotes)
            Try
                ' The Contains check stops the same key from being added twice. The inner Try lets
                ' the layout code below still run if registration fails.
                If Not _host.NotesCollection.Contains(Me.Key) Then
                    _host.NotesCollection.Add(Me.Key, Me)
                End If
            Catch ex As Exception
                LogData("frmAddNote_Initiate1", ex)
            End Try
            ' In the default view the host's main window is activated. Otherwise the padding and a
            ' 42-pixel header are set for the separate window layout.
            If _defaultView Then
                _host.ActivateMain()
            Else
                Me.lblSubject.Padding = New Padding(0, 6, 0, 0)
                Me.lblShare.Padding = New Padding(0, 2, 0, 0)
                Me.lblFont.Padding = New Padding(0, 2, 0, 0)
                Me.pnltxtSubject.Padding = New Padding(0, 6, 0, 0)
                Me.pnlTopNotes.Height = 42
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Public method "
    ''' <summary>
    ''' Replaces the whole body HTML rather than adding to it: URLs are turned into links, the
    ''' message goes through HtmlHelper, and link positions are recorded only after the new markup
    ''' is in place.
    ''' </summary>
    Public Sub AppendHtml(msg As String)
        Try
            If webNote.IsDisposed Then Exit Sub

            msg = ConvertUrlsToLinks(msg)
            webNote.Document.Body.InnerHtml = HtmlHelper.ReplaceMessage(msg)
            RecordLinkPositions()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Public method "
    ''' <summary>
    ''' Saves the note. A new note is inserted and the form is re-keyed to its generated message ID;
    ''' an existing note is reloaded by message ID and updated. In both cases the Tags, sticky notes
    ''' and server sync are updated afterwards.
    ''' </summary>
    Public Sub SaveNotes(Optional stickyclose As Boolean = True, Optional showErrorMessage As Boolean = True)
        Dim oNotes As BELREDOR.OMDB.DTO.Notes
        Try
            ' The auto-save timer is stopped first so it cannot start a second save while this one
            ' runs. Saving also stops here when the user lacks permission or the form is disposed.
            StopAutoSaveTimer()
            If Me._havePermission = False OrElse Me.IsDisposed OrElse webNote.IsDisposed Then Exit Sub
            ClearHighlights()
            webNote.Focus()
            ' Nothing is saved when both the subject and the body are empty. For example, a
            ' subject of "  " with body "text" is saved, but "  " with an empty body is not.
            If ((txtSubject.FullText Is Nothing OrElse String.IsNullOrEmpty(txtSubject.FullText.Trim))) Then
                If webNote.Document.Body IsNot Nothing AndAlso String.IsNullOrEmpty(webNote.Document.Body.InnerText) Then Exit Sub
            End If
            _fNotes = TryCast(PLUGIN_HOST.GetListForm(), frmNotes)
            ' Only the check-and-set is locked. The flag is cleared after the Try block, so a
            ' logged exception still releases it.
            SyncLock _lock
                If _savingNotes Then Exit Sub
                _savingNotes = True
            End SyncLock
            lblSavingStatus.StartStatusTimer()
            Me.Text = GetNotesSubject(Func.HttpHtmlEncode(txtSubject.FullText))
            Me.lblTitle.Text = GetNotesSubject(txtSubject.FullText)
            If IsNewNote() Then
                oNotes = New BELREDOR.OMDB.DTO.Notes
                oNotes.Title = txtSubject.FullText
                oNotes.Description = webNote.Document.Body.InnerHtml
                oNotes.LastModifiedDate = Now
                oNotes.LastModifiedBy = User.UserServices.GetCurrentUser.UserId
                oNotes.Revision = -1
                ' With more than one user the note record gets UserID 0 and no star, and stars are
                ' kept per user through AddNotesUser. Otherwise the list is emptied and the
                ' current user owns the note and its star.
                If _sharedUserList IsNot Nothing AndAlso _sharedUserList.Count > 1 Then
                    oNotes.UserID = 0
                    oNotes.IsStar = False
                Else
                    If _sharedUserList IsNot Nothing Then _sharedUserList.Clear()
                    oNotes.UserID = User.UserServices.GetCurrentUser.UserId
                    oNotes.IsStar = _isStar
                End If
                oNotes.IsStickyNotes = _isSticky
                oNotes.IsLockedStickyNotes = _islockedSticky
                oNotes.MessageID = GetUniqueAlphaNumericID()
                ' AddNote supplies the NoteID, while the MessageID is generated locally just above
                ' and becomes the basis of the new key.
                oNotes.NoteID = OMDB.AddNote(oNotes)
                Me.NoteID = oNotes.NoteID
                Me._noteMessageID = oNotes.MessageID

                ' Remove uses the current Key, so it must run before Key changes. The tab is then
                ' renamed from the old key to the new one.
                _host.NotesCollection.Remove(Me.Key)
                Dim removeKey = Me.Key
                Dim addKey = GetNotesKey(Me._noteMessageID)
                Me.Key = addKey
                _host.NotesCollection.Add(Me.Key, Me)
                _host.ChangeTabTitle(removeKey, GetNotesSubject(oNotes.Title), addKey, Me)
                txtSubject.Text = oNotes.Title
                ' Reloading the saved HTML through AppendHtml converts its URLs to links and
                ' records their positions.
                AppendHtml(oNotes.Description)

                If _isSticky = True Then
                    StickyHelper.ShowStickyNotes(oNotes.MessageID, _islockedSticky, _sharedNote, oNotes.MsgFormat)
                End If
                OMDB.AddNotesUser(oNotes.NoteID, _sharedUserList, _isStar, User.UserServices.GetCurrentUser.UserId)
                If _fNotes IsNot Nothing Then
                    ' The new row goes at index RowCount, which is after the last existing row.
                    _fNotes.AddNotesToGrid(oNotes.Title, oNotes.Description, _fNotes.dgvNotes.RowCount, oNotes.MessageID, Nothing, False, oNotes.LastModifiedDate, True, 0, oNotes.IsStar)
                End If
                pnlTopNotes.Tag = String.Empty
            Else
                If Not String.IsNullOrEmpty(_noteMessageID) Then
                    ' The stored record is reloaded and only the edited fields are overwritten, so
                    ' its other columns keep their stored values.
                    oNotes = OMDB.GetNoteByMessageID(_noteMessageID)
                    oNotes.Title = txtSubject.FullText
                    oNotes.Description = webNote.Document.Body.InnerHtml
                    oNotes.LastModifiedDate = Now
                    oNotes.IsStickyNotes = _isSticky
                    oNotes.IsLockedStickyNotes = _islockedSticky
                    oNotes.LastModifiedBy = User.UserServices.GetCurrentUser.UserId
                    oNotes.Revision = -1
                    If _sharedUserList IsNot Nothing AndAlso _sharedUserList.Count > 1 Then
                        oNotes.UserID = 0
                        oNotes.IsStar = False
                    Else
                        If _sharedUserList IsNot Nothing Then _sharedUserList.Clear()
                        oNotes.UserID = User.UserServices.GetCurrentUser.UserId
                        oNotes.IsStar = _isStar
                    End If
                    OMDB.UpdateNote(oNotes)
                    ' The user list is written again only for a local note (_remoteServerID 0)
                    ' that CheckRole marked as shared.
                    If _remoteServerID = 0 AndAlso _sharedNote = True AndAlso _sharedUserList IsNot Nothing Then
                        OMDB.AddNotesUser(oNotes.NoteID, _sharedUserList, _isStar, User.UserServices.GetCurrentUser.UserId)
                    End If
                    If _fNotes IsNot Nothing Then
                        _fNotes.EditNotesToGrid(txtSubject.FullText, webNote.Document.Body.InnerHtml, _noteMessageID)
                    End If
                    ' The tab title changes only when the subject differs from the value held in
                    ' its Tag since the last load or save.
                    If txtSubject.Tag <> txtSubject.FullText Then
                        _host.ChangeTabTitle(Me.Key, GetNotesSubject(oNotes.Title), Me.Key, Me)
                    End If
                End If
            End If
            ' The Tags now hold exactly what was saved, so later comparisons against them see no
            ' change.
            txtSubject.Tag = txtSubject.FullText
            webNote.Tag = webNote.Document.Body.InnerHtml
            StickyHelper.UpdateStickyNotes(Me.Key, txtSubject.FullText, webNote.Document.Body.InnerHtml, "")
            ' UserID 0 marks a shared note, so the shared-notes sync runs for it and the
            ' normal-notes sync runs otherwise.
            If oNotes.UserID = 0 Then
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
#End Region

#Region " Public method "
    ''' <summary>
    ''' Returns the start index of each non-overlapping match from searchStart onward. Because
    ''' MatchCase is not passed, matching ignores case. For example, "aa" in "aaaa" from 0 gives 0
    ''' and 2, and an empty search text gives an empty list.
    ''' </summary>
    Public Function FindAll(rtb As RichTextBox, txtToSearch As String, searchStart As Int32) As List(Of Int32)
        Dim list As New List(Of Int32)
        If txtToSearch.Length <= 0 Then Return list
        ' Find the first match from the searchStart location.
        Dim indexToText As Int32 = rtb.Find(txtToSearch, searchStart, RichTextBoxFinds.None)
        While indexToText >= 0
            list.Add(indexToText)
            ' Start the search on the character after the last found match.
            indexToText = rtb.Find(txtToSearch, indexToText + txtToSearch.Length, RichTextBoxFinds.None)
        End While

        Return list
    End Function
#End Region

#Region " Private method "
    ''' <summary>
    ''' Load puts the translated "Search" text in this box as a placeholder.
    ''' </summary>
    Private Sub txtSearchLog_GotFocus(sender As Object, e As System.EventArgs)
        ' The placeholder is removed only when the box holds the translated text "Search".
        If txtSearchLog.Text = ChangeLanguageForText("Search") Then
            txtSearchLog.Text = String.Empty
        End If
    End Sub
#End Region

#Region " Event Implementations "
    Private Sub frmAddNote_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
            StopAutoSaveTimer()
            If _host IsNot Nothing Then
                _host.NotesCollection.Remove(Me.Key)
            End If
            EventHandlers.RaiseClosedTab(_noteMessageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Calls the page's "unhighlight" script and clears _highlight, so the next Enter in the search
    ''' box starts a fresh search. Nothing happens while no document is loaded.
    ''' </summary>
    Private Sub ClearHighlights()
        Try
            If webNote.Document Is Nothing Then Exit Sub
            webNote.Document.InvokeScript("unhighlight")
            _highlight = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Private method "
    ''' <summary>
    ''' Any edit to the search text drops the old highlights. An empty box goes back to the gray
    ''' used for a successful search.
    ''' </summary>
    Private Sub txtSearchLog_TextChanged(sender As Object, e As System.EventArgs)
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
    ''' Alt+S saves. Enter runs the search and Escape closes the find panel.
    ''' </summary>
    Private Sub txtSearchLog_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes()
                        Exit Sub
                End Select
            End If
            If e.KeyCode = Keys.Enter Then
                ' On the first Enter after a change, one search in each direction is tried. If
                ' both fail the text turns orange-red and nothing else happens; otherwise
                ' highlighting is marked active.
                If _highlight = False Then
                    If FindNext(txtSearchLog.Text) = False AndAlso FindPrevious(txtSearchLog.Text) = False Then
                        txtSearchLog.ForeColor = Color.OrangeRed
                        Exit Sub
                    Else
                        _highlight = True
                        txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                    End If
                End If
                ' _nextFind holds the direction. At the end of a direction the other one is tried
                ' and the flag flips. With _nextFind False, a first Enter calls FindNext in the
                ' check above and then FindPrevious here. If FindPrevious fails, FindNext runs and
                ' later Enters move forward.
                If _nextFind Then
                    If FindNext(txtSearchLog.Text) = False Then
                        FindPrevious(txtSearchLog.Text)
                        _nextFind = False
                    End If
                ElseIf _nextFind = False Then
                    If FindPrevious(txtSearchLog.Text) = False Then
                        FindNext(txtSearchLog.Text)
                        _nextFind = True
                    End If
                End If

                ' Keeps the Enter key from going on to the text box.
                e.SuppressKeyPress = True
            End If
            ' Escape here closes only the find panel. The form-level Escape handler calls
            ' CloseNotes, which also closes the panel first when it is visible.
            If e.KeyCode = Keys.Escape Then
                CloseSearchPanel()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Private method "
    ''' <summary>
    ''' Clears the page highlights and resets the script's record of previous highlight lengths,
    ''' then empties the search box and hides both panels.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            webNote.Document.InvokeScript("unhighlight")
            _highlight = False
            txtSearchLog.Text = String.Empty
            Me.pnlSearch.Visible = False
            Me.pnlBottom.Visible = False
            webNote.Document.InvokeScript("resetprevhighlightslength")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Event Implementations "
    ''' <summary>
    ''' The font window is shown first and then placed. Its location is set to the cursor and then
    ''' replaced: when hosted, it goes at the right edge of the outer form, left of the share and
    ''' more-menu labels; when standalone, it uses this form's own bounds.
    ''' </summary>
    Private Sub lblFont_Click(sender As Object, e As EventArgs)
        Try
            Dim f As New frmFont(Me)
            f.Show()
            f.Location = Cursor.Position
            If Me.ParentForm IsNot Nothing Then
                f.Location = New Point(Me.ParentForm.ParentForm.Right - f.Width - lblShare.Width - lblMoreMenu.Width, Me.ParentForm.ParentForm.Top + lblFont.Height + 80)
            Else
                f.Location = New Point(Me.Right - f.Width - lblShare.Width - lblMoreMenu.Width, Me.Top + pnlTopNotes.Height + 20)
            End If
            f.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Event Implementations "
    ''' <summary>
    ''' Prepares the browser document, texts and colors, then keeps the form inside the virtual
    ''' screen. For example, with a width of 1920, Left 1500 and Width 500, Left becomes 1920 - 500
    ''' - 20 = 1400.
    ''' </summary>
    Private Sub frmAddNote_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            BrowserDocumentWriteOnly()
            ChangeLanguage()
            SetTemplateColor()
            If Me.Left + Me.Width > BELREDOR.Common.Modcommon.SystemVirtualScreenWidth() Then
                Me.Left = BELREDOR.Common.Modcommon.SystemVirtualScreenWidth() - Me.Width - 20
            End If
            lblSubject.Text = "  " & ChangeLanguageForText("Subject:")
            ToolTip1.SetToolTip(lblFont, ChangeLanguageForText("Font"))
            ToolTip1.SetToolTip(lblShare, ChangeLanguageForText("Share"))
            Me.ToolTip1.SetToolTip(Me.lblHeaderClose, ChangeLanguageForText("Close"))
            ctrlSvMoveTab.SetToolTip(ChangeLanguageForText("Switch Tab"))
            txtSearchLog.Text = ChangeLanguageForText("Search")
            ' Text given at creation replaces any body content already present.
            If _notes IsNot Nothing Then
                If webNote.Document IsNot Nothing Then
                    webNote.Document.Body.InnerHtml = String.Empty
                End If
                AddLineBreak(_notes)
            End If
            CheckNotesRTL()
            FocusSubject()
            AddHandlers()
            ' The "copynotesinitial" page script runs only for a note not yet inserted.
            If IsNewNote() Then
                webNote.Document.InvokeScript("copynotesinitial")
            End If
            ' The header close label appears only in the host's default view.
            Me.lblHeaderClose.Visible = PLUGIN_HOST.GetDefaultView
        Catch ex As Exception
            LogData("frmAddNote_Load", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Puts the caret at the end of the subject with nothing selected.
    ''' </summary>
    Private Sub FocusSubject()
        txtSubject.Focus()
        txtSubject.SelectionStart = txtSubject.Text.Length
        txtSubject.SelectionLength = 0
    End Sub

#Region " Private method "
    ''' <summary>
    ''' A first Escape closes a visible find panel and a second one closes the note. forceClose
    ''' skips the panel step. In the default view the tab is also closed after the form is disposed.
    ''' </summary>
    Private Sub CloseNotes(Optional forceClose As Boolean = False)
        Try
            If forceClose = False AndAlso pnlSearch.Visible Then
                CloseSearchPanel()
            Else
                Me.Close()
                Me.Dispose(True)
                If _defaultView Then
                    CloseTab()
                End If
            End If
        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub
#End Region

#Region " Event Implementations "
    ''' <summary>
    ''' Alt+S saves from anywhere in the form, and Escape goes through CloseNotes so an open find
    ''' panel closes before the note does.
    ''' </summary>
    Private Sub frmAddNote_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes()
                        Exit Sub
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
#End Region

#Region " Private method "
    ''' <summary>
    ''' Skipped when the host has no languages. The leading "&amp;" gives each menu item a keyboard
    ''' mnemonic.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount = 0 Then Return
            Me.mnuNotesHistory.Text = ChangeLanguageForText("Notes History")
            Me.mnuStickyNotes.Text = ChangeLanguageForText("Sticky Notes")
            mnuSendNotes.Text = "&" & ChangeLanguageForText("Send to...")
            Me.mnucut.Text = "&" & ChangeLanguageForText("Cut")
            Me.mnuCopy.Text = "&" & ChangeLanguageForText("Copy")
            Me.mnuShareNote.Text = "&" & ChangeLanguageForText("Share Note...")
            Me.mnuselectall.Text = "&" & ChangeLanguageForText("Select All")
        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub
#End Region

#Region " Event Implementations "
    ''' <summary>
    ''' Both Alt+S and Ctrl+S save. Ctrl+Tab moves to the next host tab and is suppressed, and
    ''' Ctrl+F opens the find panel with its arrows disabled until text is typed.
    ''' </summary>
    Private Sub txtSubject_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        SaveNotes()
                        Exit Sub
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
#End Region

#Region " Event Implementations "
    Private Sub txtSubject_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode

                ' Marking Tab as an input key lets the KeyDown handler see Ctrl+Tab; a plain Tab
                ' moves focus into the note body.
                Case Keys.Tab
                    e.IsInputKey = True
                    If e.Control = False Then
                        webNote.Focus()
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Public method "
    ''' <summary>
    ''' The passed host is used only when none is set yet, and the user list is loaded only when
    ''' CheckRole or ResetValues left it Nothing.
    ''' </summary>
    Public Sub ShareNotes(Optional ByVal hostt As BELREDOR.Plugin.IPluginHost = Nothing)
        Try
            If Me._host Is Nothing Then
                Me._host = hostt
            End If
            If Me._sharedUserList Is Nothing Then
                Me._sharedUserList = OMDB.GetNotesUserList(NoteID)
            End If
            OpenSharedNotesPopup(Me._noteMessageID, _isStar, _sharedUserList, Me)
        Catch ex As Exception
            LogData("lblShare_Click", ex)
        End Try
    End Sub
#End Region

#Region " Event Implementations "
    Private Sub lblShare_Click(sender As Object, e As EventArgs)
        ShareNotes()
    End Sub
#End Region

#Region " Keyup "
    ''' <summary>
    ''' Keeps the arrow labels in step with the text. An emptied box disables them and clears the
    ''' search state, and the first typed character enables them again. Escape is ignored because
    ''' KeyDown already closed the panel.
    ''' </summary>
    Private Sub txtSearchLog_KeyUp(sender As Object, e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                Exit Sub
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
#End Region

#Region " Private method "
    ''' <summary>
    ''' Before any highlight, the text color shows whether the found collection is empty. When
    ''' _highlight is already True no Return runs, so the function yields False by default.
    ''' </summary>
    Private Function HighlightSearch() As Boolean
        Try
            If _highlight = False Then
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
#End Region

    ''' <summary>
    ''' Color feedback is given only before the first highlight, then the search moves forward. Any
    ''' exception is discarded without logging.
    ''' </summary>
    Private Sub lblSearchDown_Click(sender As Object, e As EventArgs)
        Try
            If _highlight = False Then
                HighlightSearch()
            End If
            FindNext(txtSearchLog.Text)
        Catch
        End Try
    End Sub

    Private Sub lblSearchUp_Click(sender As Object, e As EventArgs)
        Try
            If _highlight = False Then
                HighlightSearch()
            End If
            FindPrevious(txtSearchLog.Text)
        Catch
        End Try
    End Sub

#Region " Private method "
    ''' <summary>
    ''' Clears the stored search Tag, resets the direction to backward and removes the selection in
    ''' the search box.
    ''' </summary>
    Private Sub ClearHighlightText(Optional isSuspand As Boolean = False)
        Try
            If Me.IsDisposed Then Exit Sub
            txtSearchLog.Tag = Nothing
            _nextFind = False
            txtSearchLog.DeselectAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Private method "
    ''' <summary>
    ''' The hide flag only disables or enables the up and down labels. The panel itself is always
    ''' shown when hidden, and focus goes to the search box.
    ''' </summary>
    Private Sub SearchChat(hide As Boolean)
        Try
            If hide Then
                Me.lblSearchUp.Enabled = False
                Me.lblSearchDown.Enabled = False
            Else
                Me.lblSearchUp.Enabled = True
                Me.lblSearchDown.Enabled = True
            End If
            If Not pnlSearch.Visible Then
                Me.pnlBottom.Visible = True
                Me.pnlSearch.Visible = True
                pnlSearch.BringToFront()
            End If
            txtSearchLog.Focus()
        Catch ex As Exception
            LogData("HideSearchIcons", ex)
        End Try
    End Sub


#End Region

End Class
