' Shows the notes list of a plugin window. It loads notes from the local database into a grid and
' keeps that grid sorted with starred notes first and the newest first. While a search is active
' it copies matching rows into a filtered grid, and in grid view it mirrors the visible grid into
' a tile panel. The first cell of each row carries the note's message id in its Tag, and opening,
' deleting, starring, sharing and sticky actions all find rows and notes through that id. Sync
' runs on thread-pool threads and returns to the UI through BeginInvoke or Invoke before any grid
' is touched, and every handler attached in AddControlsHandler during Load is detached in
' RemoveControlsHandler when the form closes.
Imports System.ComponentModel
Imports System.Threading
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports System.Xml.Linq
Imports BELREDOR.User
Imports BELREDOR.File
Imports BELREDOR.Plugin
Imports PluginEventHandlers = BELREDOR.Plugin.EventHandlers

Public Class frmNotes
    ''' <summary>
    ''' User chooser opened by Send to. It is kept while open so a second click brings it forward,
    ''' and it is cleared when it closes or when a selection is made.
    ''' </summary>
    Public fSelectUsers As SelectedUsersMaster
    ''' <summary>
    ''' Set in Initiate under the root path. MoveNotesFolderToDB imports the files in this folder
    ''' and then deletes them.
    ''' </summary>
    Dim _notesPath As String    'path of notes stored in drive
    ''' <summary>
    ''' Joins a note's title and its preview inside the single cell value. RenderCellText splits on
    ''' it, and the tile panel is given the same separator in InitViewToggle, so all three must
    ''' agree.
    ''' </summary>
    Dim _sep As String = ">D>"
    ''' <summary>
    ''' The right-click handlers set it from the hit test and put it back to -1 once the row is
    ''' selected.
    ''' </summary>
    Dim _rindex As Integer = -1  'When user eighter hover or select a row, its value is > -1
    ''' <summary>
    ''' When False the delete icon is drawn at half opacity and hovering does not swap its image. It
    ''' becomes True once a note is opened or a row is selected.
    ''' </summary>
    Dim opacitydeletenote As Boolean = False
    Dim _scrollbarTimer As System.Windows.Forms.Timer            'Timer to show hide scrollbar control
    ''' <summary>
    ''' Step index into the fade table of ScrollbarTimerElapsed. A value of -1 means no fade is
    ''' running, so the first tick lands on step 0.
    ''' </summary>
    Dim _scrollbarToggleValue As Short = -1
    ''' <summary>
    ''' Overlay scrollbars for the list grid, the filter grid and the tile panel.
    ''' SuppressSlimScrollBars makes either the two grid bars or the tile bar active, never both.
    ''' </summary>
    Private _slimScrollNotes As BELREDOR.Common.SlimGridScrollBar
    Private _slimScrollFilter As BELREDOR.Common.SlimGridScrollBar
    Private _slimScrollTile As BELREDOR.Common.SlimGridScrollBar
    ''' <summary>
    ''' State of the Ctrl+N chord: the key of the first press and the time it happened. Keys.None
    ''' means no press is pending.
    ''' </summary>
    Dim _parentPluginKey As Keys
    Dim _parentPluginKeyTime As Date
    ''' <summary>
    ''' Message id of the note the context menu was last opened for. ToggleStarNote acts on this id
    ''' rather than on the current row.
    ''' </summary>
    Dim _messageid As String = ""

    ''' <summary>Current view mode: <c>list</c> (rows + scrollbar) or <c>grid</c> (tile cards). User preference.</summary>
    Private _viewMode As String = VIEW_LIST
    ''' <summary>
    ''' Values stored under the NotesView setting. LoadViewMode compares the saved text with
    ''' VIEW_GRID.
    ''' </summary>
    Private Const VIEW_LIST As String = "list"
    Private Const VIEW_GRID As String = "grid"
    ''' <summary>
    ''' Height of every row in both grids. After the 3-pixel card margins above and below, each card
    ''' is 82 pixels tall.
    ''' </summary>
    Private Const NOTE_ROW_HEIGHT As Integer = 88
    ''' <summary>
    ''' Passed to ToggleToolTip during Initiate, so the grids' built-in cell tooltips stay off.
    ''' </summary>
    Private Const SHOW_NOTE_ROW_TOOLTIP As Boolean = False
    ''' <summary>
    ''' Inset of the card inside each cell: 8 pixels on each side horizontally and 3 vertically,
    ''' plus 5 more on the right so the card clears the overlay scrollbar.
    ''' </summary>
    Private Const CARD_MARGIN_X As Integer = 8
    Private Const CARD_MARGIN_Y As Integer = 3
    Private Const CARD_SCROLL_GUTTER As Integer = 5

    ''' <summary>
    ''' These fonts are built once and reused for every painted cell instead of being created on
    ''' each paint.
    ''' </summary>
    Private _cardTitleFont As Font = NotesCardStyle.TitleFont(9.75F)
    Private _cardDetailFont As New Font("Segoe UI", 9.0F, FontStyle.Regular)
    Private _cardMetaFont As New Font("Segoe UI", 8.25F, FontStyle.Regular)
    Private _rowStyleFont As New Font("Trebuchet MS", 9.0F, FontStyle.Regular)

    Public Sub New()
        InitializeComponent()
        ' Double buffering on the form, on its child controls and on both grids reduces flicker
        ' from the owner-drawn cards.
        DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvNotes)
        Moddoublebuffer.DoubleBuffered(dgvFilterNotes)

        ' The tooltip, the three icons and the name describe this plugin to its host. PluginName
        ' takes the same value as Name.
        ToolTipText = "Notes"
        Icon = My.Resources.notes_unsel_light
        DarkIcon = My.Resources.notes_unsel
        SelectedIcon = My.Resources.notes_sel
        Name = "Notes"
        PluginName = Name
    End Sub

    ''' <summary>
    ''' Runs on the list's HideTitle event. In right-side mode the titles are dropped and the search
    ''' panel is held open at its full 40-pixel height with focus in the box. Otherwise the titles
    ''' come back.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                lblNotes.Visible = False
                lblSearch.Visible = False
                pnlSearchNote.Height = 40
                txtSearch.Focus()
            Else
                lblSearch.Visible = True
                lblNotes.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmNotes_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Handlers are detached first so that events raised after closing no longer reach this
            ' form. The grid and the fade timer are released after that.
            RemoveControlsHandler()
            dgvNotes.Dispose()
            EndScrollbarTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the Initiate event. It sets the notes folder and hooks the search and focus events,
    ''' which RemoveControlsHandler detaches later. It also makes sure the folder exists.
    ''' </summary>
    Private Sub frmNotes_Initiate() Handles Me.Initiate
        _notesPath = IO.Path.Combine(_rootPath, "Notes")
        AddHandler Me.SearchOpen, AddressOf OnSearchOpen
        AddHandler Me.SearchKey, AddressOf OnsearchKey
        AddHandler Me.FocusList, AddressOf OnFocusList
        ToggleToolTip(SHOW_NOTE_ROW_TOOLTIP)
        CreateDir(_notesPath)
        _host.ChangeUnreadMailCount()   'to show the unread mail count
        ' The delete icon starts at half opacity, with no hover effect, until a note is picked.
        opacitydeletenote = False
        lblDeleteNote.Image = ChangeOpacity(My.Resources.delete2, 0.5)
    End Sub

    ''' <summary>
    ''' Sync and reload run on a thread-pool thread so the server round trip does not block the UI.
    ''' ReloadNotes marshals back to the UI thread before it changes controls.
    ''' </summary>
    Public Sub OnSyncList()
        Try
            If IsDisposed Then Exit Sub
            ThreadPool.QueueUserWorkItem(Sub() ReloadNotes())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hooked to the plugin's SyncCompleted event, so the status label is changed through
    ''' BeginInvoke instead of directly.
    ''' </summary>
    Private Sub OnSyncCompleted()
        Try
            BeginInvoke(New MethodInvoker(Sub() ToggleSyncStatus(False)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSearch()
        Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lblAddNote_Click(sender As Object, e As EventArgs) Handles lblAddNote.Click
        addnote()
    End Sub

    ''' <summary>
    ''' Only one new-note window exists at a time, under the fixed key NewNote. If that window is
    ''' already open it is activated, either through the note form itself or through the detail view
    ''' depending on _defaultView, and no second window is created. The search box is collapsed
    ''' first in both cases.
    ''' </summary>
    Private Sub addnote()
        Try
            HideSearchBox()
            Dim c As frmAddNote
            Dim activeWindowKey As String = "NewNote"
            If _host.NotesCollection().ContainsKey(activeWindowKey) = True Then
                If _defaultView = False Then
                    SetActiveWindow(activeWindowKey)
                Else
                    c = CType(_host.NotesCollection().Item(activeWindowKey), frmAddNote)
                    SetDetailActiveWindow(activeWindowKey)
                End If
                Exit Sub
            End If

            c = New frmAddNote
            ShowDetailScreen(c, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Nothing is relabeled when no language is loaded. The leading &amp; makes the first letter of
    ''' each menu item its access key.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount = 0 Then
                Exit Sub
            End If
            lblNotes.Text = ChangeLanguageForText("Notes")
            mnuSendNotes.Text = "&" + ChangeLanguageForText("Send to...")
            mnuNewNote.Text = "&" + ChangeLanguageForText("New Note")
            mnuDeleteNote.Text = "&" + ChangeLanguageForText("Delete Note")
            mnuShareNote.Text = "&" + ChangeLanguageForText("Share Note...")
            mnuSyncNote.Text = "&" + ChangeLanguageForText("Sync Note")
            mnuStickyNote.Text = "&" + ChangeLanguageForText("Sticky Note")
            mnuStarNote.Text = "&" + ChangeLanguageForText("Star Note")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The custom column must be inserted before LoadNotes, because AddNotesToGrid casts cell 0 of
    ''' each new row to NotesTextAndImageCell. The filter grid gets its own column afterwards. Send,
    ''' delete and share stay disabled until a row is right-clicked. The scrollbars are created
    ''' before InitViewToggle so that the restored view mode can suppress the right ones.
    ''' </summary>
    Private Sub frmNotes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The search panel starts collapsed. The grow and shrink timers move its height
            ' between 0 and 40 pixels.
            pnlSearchNote.Height = 0
            txtSearch.WaterMarkText = "Search Notes"
            ChangeLanguage()
            dgvNotes.AllowUserToAddRows = False
            dgvFilterNotes.AllowUserToAddRows = False
            dgvNotes.Tag = "N"
            dgvNotes.CellBorderStyle = DataGridViewCellBorderStyle.None
            dgvNotes.AllowUserToAddRows = False

            Dim col As TextAndImageColumn = New TextAndImageColumn(TextAndImageType.Notes)
            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            col.ReadOnly = True
            col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvNotes.Columns.Insert(0, col)
            dgvNotes.AllowUserToAddRows = False
            LoadNotes()
            ' Imports leftover note files on a background thread, after the database rows are
            ' already shown.
            ThreadMoveNotesFolderToDB()

            dgvFilterNotes.Tag = "N"
            dgvFilterNotes.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            Dim col1 As TextAndImageColumn = New TextAndImageColumn(TextAndImageType.Notes)
            col1.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            col1.ReadOnly = True
            col1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            dgvFilterNotes.Columns.Insert(0, col1)
            dgvFilterNotes.AllowUserToAddRows = False
            mnuSendNotes.Enabled = False
            mnuDeleteNote.Enabled = False
            mnuShareNote.Enabled = False
            SetTemplateColor()
            AddControlsHandler()
            InitSlimScrollBars()
            'Add Tooltip to lblAddNote, lblSearch and lblDeleteNote control
            ToolTip1.SetToolTip(lblAddNote, ChangeLanguageForText("New Note") + " Ctrl+N+N")
            ToolTip1.SetToolTip(lblSearch, ChangeLanguageForText("Search Note"))
            ToolTip1.SetToolTip(lblDeleteNote, ChangeLanguageForText("Delete Note"))
            InitViewToggle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended around the whole recolor and resumed outside the Try, so a failure
    ''' partway through still resumes layout.
    ''' </summary>
    Private Sub SetTemplateColor()
        SuspendLayout()
        Try
            pnlTop.BackColor = Template.LEFT_BG_COLOR
            pnlSearchNote.BackColor = Template.LEFT_BG_COLOR
            dgvFilterNotes.BackgroundColor = Template.LEFT_BG_COLOR
            dgvFilterNotes.GridColor = Template.LEFT_BG_COLOR
            dgvFilterNotes.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvFilterNotes.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvNotes.BackgroundColor = Template.LEFT_BG_COLOR
            dgvNotes.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvNotes.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
            If _slimScrollNotes IsNot Nothing Then _slimScrollNotes.ApplyTheme()
            If _slimScrollFilter IsNot Nothing Then _slimScrollFilter.ApplyTheme()
            If _slimScrollTile IsNot Nothing Then _slimScrollTile.ApplyTheme()
            tileNotes.BackColor = Template.LEFT_BG_COLOR
            tileNotes.Invalidate()
            lblViewToggle.BackColor = Template.LEFT_BG_COLOR
            lblViewToggle.Invalidate()
            pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            txtSearch.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.TBox.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.TPanel.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.ForeColor = Template.PLUGIN_SEARCH_BOX_FORE_COLOR
            lblCloseSearch.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    Private Sub ThreadMoveNotesFolderToDB()
        Try
            If IsDisposed Then Exit Sub
            ' Queues the folder import so that file reads and database inserts stay off the UI
            ' thread.
            ThreadPool.QueueUserWorkItem(Sub() MoveNotesFolderToDB())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Imports each file whose name ends in nte. The file text is split on &lt;D&lt;: the first
    ''' part becomes the title and the second the description. Each note is stored as a new database
    ''' row with a fresh message id and revision -1. Empty files and files without the separator are
    ''' skipped here but are still deleted by the second loop. Afterwards message ids are updated in
    ''' the database and the list is reloaded from it.
    ''' </summary>
    Private Sub MoveNotesFolderToDB()
        Try
            If IsDisposed Then Exit Sub
            Dim dir As New IO.DirectoryInfo(_notesPath)
            Dim files As IO.FileInfo() = dir.GetFiles()
            For Each file As IO.FileInfo In files
                If file.Name.Substring(file.Name.Length - 3, 3) = "nte" AndAlso IO.File.Exists(file.FullName) Then
                    Dim title As String
                    Dim description As String
                    Using sr As IO.StreamReader = IO.File.OpenText(file.FullName)
                        Dim myText As String = sr.ReadToEnd()
                        If String.IsNullOrEmpty(myText) Then Continue For
                        Dim aTitleNDetail As String() = Split(myText, "<D<")
                        If aTitleNDetail.Length > 1 Then
                            title = aTitleNDetail(0)
                            description = aTitleNDetail(1)
                        Else
                            Continue For
                        End If
                    End Using
                    Dim note As New OMDB.DTO.Notes
                    note.Title = title
                    note.Description = description
                    note.LastModifiedDate = Now
                    note.LastModifiedBy = UserServices.GetCurrentUser.UserId
                    note.IsDeleted = False
                    note.Revision = -1
                    note.UserID = UserServices.GetCurrentUser.UserId
                    note.MessageID = NotesModule.GetUniqueAlphaNumericID()
                    note.NoteID = NotesModule.OMDB.AddNote(note)
                    ' Invoke waits for the UI thread, so the row exists before the next file is
                    ' read. dgvNotes.RowCount is read inside the lambda, which makes it the index
                    ' the new row receives.
                    Invoke(New MethodInvoker(Sub() AddNotesToGrid(title, description, dgvNotes.RowCount, note.MessageID, , note.IsStickyNotes.Value, , , , note.IsStar.Value)))
                End If
            Next
            'Even if title is empty we will delete that note
            For Each file As IO.FileInfo In files
                If file.Name.Substring(file.Name.Length - 3, 3) = "nte" Then
                    DeleteFile(file.FullName)
                End If
            Next
            NotesModule.OMDB.UpdateMessageIdForNotes(UserServices.GetCurrentUser.UserId)
            If IsDisposed Then Exit Sub
            ' Still on the worker thread. ReloadNotes reaches the UI only through
            ' BeginInvoke-based calls.
            ReloadNotes()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called from worker threads. It first shows the sync indicator. For a first-time user whose
    ''' local store is empty, it requests the notes as files and stops. With an ApiSyncServer it
    ''' syncs shared notes and then the user's own notes, and reloads the grid if either call
    ''' reports a change. With any other server it starts that server's threaded sync for all notes
    ''' (-1) and returns with the indicator still shown.
    ''' </summary>
    Public Sub ReloadNotes()
        Try
            If Not Created Then Exit Sub
            ToggleSyncStatus(True)
            If AM_NEW_USER Then
                ' The flag is cleared before the count check, so this first-run path is taken at
                ' most once.
                AM_NEW_USER = False
                Dim count As Integer = NotesModule.OMDB.GetNotesCount
                If count = 0 Then
                    RequestNotesAsFile()
                    Exit Sub
                End If
            End If
            If ISYNC_SERVER.GetType().Equals(GetType(ApiSyncServer)) Then
                Dim arg As New SyncArg With {.PluginHost = PLUGIN_HOST, .PluginID = PLUGIN_ID, .DBPath = OM_DB_PATH}
                Dim resultArgNotes As SharedNotesResultArg = ISYNC_SERVER.SynchronizeSharedNotesWithServer(arg)
                ' Or does not short-circuit, so the user's own notes are synchronized even when
                ' the shared-notes call has already succeeded.
                If ISYNC_SERVER.SynchronizeNotesWithServer(arg) Or (resultArgNotes IsNot Nothing AndAlso resultArgNotes.Success) Then
                    ThreadReloadNotes(resultArgNotes)
                End If
                ToggleSyncStatus(False)
            Else
                ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, -1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The reload runs on the UI thread. It passes on the comma-separated ModifiedNotes list from
    ''' the shared sync, or an empty string when there is none. The indicator is hidden even when
    ''' the form is no longer created.
    ''' </summary>
    Public Sub ThreadReloadNotes(resultArgNotes As SharedNotesResultArg)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              If Me.Created Then
                                                  LoadNotes(If(resultArgNotes IsNot Nothing, resultArgNotes.ModifiedNotes, ""))
                                              End If
                                              ToggleSyncStatus(False)
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds dgvNotes from the database for the current user and sorts it. It then closes any
    ''' open note tab and sticky form whose note is no longer in the list, and reselects the row of
    ''' the active window. Nothing happens before the form is created.
    ''' </summary>
    Private Sub LoadNotes(Optional modifiedNotes As String = "")
        If Me.Created Then
            Try
                If dgvNotes.Rows.Count > 0 Then
                    dgvNotes.Rows.Clear()
                End If

                Dim arrmodifiednotes As String() = Nothing

                dgvNotes.ClearSelection()
                If String.IsNullOrEmpty(modifiedNotes) = False Then
                    arrmodifiednotes = modifiedNotes.Split(",")
                End If

                Dim currentUser As UserInfo = UserServices.GetCurrentUser()
                Dim lst As List(Of OMDB.DTO.Notes) = NotesModule.OMDB.GetNotesList(currentUser.UserId, "", currentUser.Name)
                If lst IsNot Nothing Then
                    For Each ns1 As OMDB.DTO.Notes In lst
                        AddNotesToGrid(ns1.Title, ns1.Description, dgvNotes.RowCount, ns1.MessageID, arrmodifiednotes, ns1.IsStickyNotes.Value, ns1.LastModifiedDate, False, ns1.RemoteServerID.Value, ns1.IsStar.Value)
                    Next
                End If
                SortNotes(dgvNotes)
                dgvNotes.ClearSelection()
                'Close the notes which has no notes in list
                If _host.NotesCollection.Count > 0 Then
                    ' The keys are copied to an array first so that entries can be removed from
                    ' NotesCollection inside the loop.
                    Dim arr(_host.NotesCollection.Keys.Count - 1) As String
                    _host.NotesCollection.Keys.CopyTo(arr, 0)
                    For Each key As String In arr
                        ' Each window key is passed through TrimNotesKey before it is compared
                        ' with message ids. When the database returns no list at all, every open
                        ' note window is closed.
                        If lst Is Nothing OrElse lst.Where(Function(n) n.MessageID = TrimNotesKey(key)).Count <= 0 Then
                            _host.CloseTab(key, False)
                            CloseStickyForms(key)
                            _host.NotesCollection.Remove(key)
                        End If
                    Next
                End If
                SelectActiveRow()
            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Counts the starred rows. Because the sort keeps starred notes first, this count is also the
    ''' index of the first unstarred row. For example, with 3 starred notes an unstarred note is
    ''' moved to index 3.
    ''' </summary>
    Private Function GetStarNotesCount() As Integer
        Try
            Dim count As Integer = 0
            For Each r As DataGridViewRow In dgvNotes.Rows
                If CType(dgvNotes(0, r.Index), NotesTextAndImageCell).IsStar Then
                    count = count + 1
                End If
            Next
            Return count
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Appends one note row and returns True, or returns False if anything failed. notesc must be
    ''' the index the new row will get, which callers pass as RowCount before the call. The cell
    ''' value is the title, then _sep, then at most the first 60 characters of the tag-stripped
    ''' detail. NotesTitle keeps the full detail for search, and the Tag receives the message id
    ''' that every later lookup uses.
    ''' </summary>
    Public Function AddNotesToGrid(title As String, notesdetail As String, notesc As Integer, notesid As String, Optional aModifiedNotes As String() = Nothing, Optional isstickynotes As Boolean = False, Optional lastmodifieddate As Date = Nothing, Optional ByVal newnote As Boolean = False, Optional remoteServerID As Long = 0, Optional isstarnote As Boolean = False) As Boolean
        Try
            Dim row As String() = New String() {ConvertToNoSubject(title) + _sep + ConvertToNoDetails(Mid(RemoveHTMLTag(notesdetail), 1, 60))}
            dgvNotes.Rows.Add(row)

            Dim dfntNotesTextfnt As Font = _rowStyleFont
            dgvNotes.Rows(notesc).Height = NOTE_ROW_HEIGHT
            dgvNotes(0, notesc).ReadOnly = True
            dgvNotes(0, notesc).Style.ForeColor = Color.FromArgb(72, 113, 248)
            dgvNotes(0, notesc).Style.Font = dfntNotesTextfnt
            CType(dgvNotes(0, notesc), NotesTextAndImageCell).NotesTitle = notesdetail
            dgvNotes.Rows(notesc).Selected = False
            dgvNotes.Item(0, notesc).Tag = notesid
            ' For a note shared with more than one user, the star comes from the current user's
            ' own entry and overrides the isstarnote argument. A missing entry or an unset value
            ' counts as unstarred.
            Dim dbNoteId As Integer = NotesModule.OMDB.GetNoteidByMessageID(notesid)
            Dim lstNotesUser As List(Of NotesUser) = NotesModule.OMDB.GetNotesUserList(dbNoteId)
            If lstNotesUser IsNot Nothing AndAlso lstNotesUser.Count > 1 Then
                Dim objnotesUserInfo As NotesUser = lstNotesUser.Where(Function(u) u.UserID = UserServices.GetCurrentUser.UserId).FirstOrDefault()
                If objnotesUserInfo IsNot Nothing AndAlso objnotesUserInfo.IsStar.GetValueOrDefault Then
                    isstarnote = True
                Else
                    isstarnote = False
                End If
            End If
            CType(dgvNotes(0, notesc), NotesTextAndImageCell).IsStar = isstarnote
            ' A NotesUsersCount above 1 makes RenderCellText draw the shared icon.
            CType(dgvNotes(0, notesc), NotesTextAndImageCell).NotesUsersCount = If(lstNotesUser IsNot Nothing, lstNotesUser.Count, 0)
            CType(dgvNotes(0, notesc), NotesTextAndImageCell).LastModifiedDate = lastmodifieddate
            CType(dgvNotes(0, notesc), NotesTextAndImageCell).Stickynotes = isstickynotes
            CType(dgvNotes(0, notesc), NotesTextAndImageCell).RemoteServerID = remoteServerID

            ' A freshly created note goes to index 0 when starred, or right after the starred
            ' block when not. This puts it at the top of its group without a full sort.
            If newnote Then
                If CType(dgvNotes(0, notesc), NotesTextAndImageCell).IsStar() = False Then
                    Dim cnt As Integer = GetStarNotesCount()
                    MoveRowToTop(notesc, cnt)
                Else
                    MoveRowToTop(notesc, 0)
                End If

            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Breaks text into lines of a little over 70 characters at spaces. Each word is added with a
    ''' trailing space, and once the pending line passes 70 characters it is flushed with a newline.
    ''' A final tail shorter than 8 characters is joined onto the previous line by removing that
    ''' line's two-character newline. For example, after a 72-character line, a tail of "and so " (7
    ''' characters) is appended without a break. On failure the original text is returned.
    ''' </summary>
    Friend Function SplitToolTip(ByVal strOrig As String) As String
        Try
            Dim strBreak As String = " "
            Dim strIns As String = vbNewLine
            Dim strItem As String
            Dim strTemp As String = String.Empty
            Dim strBuilder As String = String.Empty
            Try
                Dim arrs() As String
                arrs = strOrig.Split(strBreak)
                For Each strItem In arrs
                    strTemp += (strItem & strBreak)
                    If Len(strTemp) > 70 Then
                        strBuilder += (strTemp & strIns)
                        strTemp = String.Empty
                    End If
                Next
                If Len(strTemp) < 8 Then
                    If strBuilder.Equals("") = False Then
                        strBuilder = strBuilder.Substring(0, strBuilder.Length - 2)
                    End If
                End If
                Return strBuilder & strTemp
            Catch ex As Exception
                LogData(ex)
                Return strOrig
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Fills the filter grid with the rows of dgvNotes whose cell text (title plus preview) or full
    ''' detail contains the search text, ignoring case. Each copied cell keeps the star, user count,
    ''' date, sticky flags and remote id. Its final Tag is the same message id as in dgvNotes, so
    ''' lookups work on either grid. The results are sorted and the first one is selected, so Enter
    ''' in the search box opens it.
    ''' </summary>
    Public Sub AddFilterNotesToGrid(str As String)
        Try
            dgvFilterNotes.Rows.Clear()

            ' idx is the index of the next row to add, and it is refreshed after each Add.
            Dim idx As Integer = dgvFilterNotes.RowCount
            For Each drow As DataGridViewRow In dgvNotes.Rows
                If dgvNotes(0, drow.Index).Value.ToString.ToLower.Contains(str.ToLower) OrElse CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).NotesTitle.ToString.ToLower.Contains(str.ToLower) Then
                    dgvFilterNotes.Rows.Add(dgvNotes(0, drow.Index).Value)
                    Dim dfntNotesTextfnt As Font = _rowStyleFont
                    dgvFilterNotes.Rows(idx).Height = NOTE_ROW_HEIGHT
                    dgvFilterNotes(0, idx).ReadOnly = True
                    dgvFilterNotes(0, idx).Style.ForeColor = Color.FromArgb(72, 113, 248)
                    dgvFilterNotes(0, idx).Style.Font = dfntNotesTextfnt
                    dgvFilterNotes.Rows(idx).Selected = False
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).IsStar = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).IsStar
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).NotesUsersCount = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).NotesUsersCount
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).NotesTitle = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).NotesTitle
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).LastModifiedDate = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).LastModifiedDate
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).IsSticky = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).IsSticky
                    dgvFilterNotes(0, idx).Tag = "Notes"
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).Stickynotes = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).Stickynotes
                    CType(dgvFilterNotes(0, idx), NotesTextAndImageCell).RemoteServerID = CType(dgvNotes(0, drow.Index), NotesTextAndImageCell).RemoteServerID
                    dgvFilterNotes(0, idx).Tag = dgvNotes(0, drow.Index).Tag
                    idx = dgvFilterNotes.RowCount
                End If
            Next
            If dgvFilterNotes.RowCount > 0 Then
                SortNotes(dgvFilterNotes)
                dgvFilterNotes(0, 0).Selected = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Orders rows for DataGridView.Sort. Starred notes come before unstarred ones. Within each
    ''' group the most recently modified note comes first, and notes with equal dates are ordered by
    ''' String.Compare on NotesTitle. For example, for two unstarred notes modified at 09:00 and
    ''' 11:00, CompareTo is negative for the first, so the method returns 1 and the 11:00 note sorts
    ''' above. Any failure is logged and the pair is treated as equal.
    ''' </summary>
    Public Class CDataGridViewComparer
        Inherits Object
        Implements IComparer

        Private m_Col As Integer
        Private filter As Boolean = False

        Public Sub New()
        End Sub

        Public Sub New(ByVal column As Integer, filtter As Boolean)
            m_Col = column
            filter = filtter
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim DataGridViewRow1 As DataGridViewRow = CType(x, DataGridViewRow)
            Dim DataGridViewRow2 As DataGridViewRow = CType(y, DataGridViewRow)
            Try
                Dim note As NotesTextAndImageCell = CType(DataGridViewRow1.Cells(0), NotesTextAndImageCell)

                Dim notes1date As Date = CType(DataGridViewRow1.Cells(0), NotesTextAndImageCell).LastModifiedDate
                Dim notes2date As Date = CType(DataGridViewRow2.Cells(0), NotesTextAndImageCell).LastModifiedDate

                Dim nres As Int16 = notes1date.CompareTo(notes2date)
                'If note 1 is star but not note 2
                If note.IsStar AndAlso CType(DataGridViewRow2.Cells(0), NotesTextAndImageCell).IsStar = False Then
                    Return -1
                    'If note 1 is not star but note 2
                ElseIf note.IsStar = False AndAlso CType(DataGridViewRow2.Cells(0), NotesTextAndImageCell).IsStar = True Then
                    Return 1
                    'Note 1 and note 2 both are star then we compare
                ElseIf note.IsStar AndAlso CType(DataGridViewRow2.Cells(0), NotesTextAndImageCell).IsStar Then
                    If nres < 0 Then
                        Return 1
                    ElseIf nres = 0 Then
                        Return String.Compare(note.NotesTitle, CType(DataGridViewRow2.Cells(0), NotesTextAndImageCell).NotesTitle)
                    Else
                        Return -1
                    End If
                    'We will come here when none of the note is star
                Else
                    If nres < 0 Then
                        Return 1
                    ElseIf nres = 0 Then
                        Return String.Compare(note.NotesTitle, CType(DataGridViewRow2.Cells(0), NotesTextAndImageCell).NotesTitle)
                    Else
                        Return -1
                    End If
                End If

            Catch ex As Exception
                LogData(ex)
            End Try
            Return 0
        End Function
    End Class
    ''' <summary>
    ''' Sorts a grid with the star-then-date comparer. When the tile view is showing, the tiles are
    ''' then rebuilt from the reordered rows.
    ''' </summary>
    Public Sub SortNotes(dgv As DataGridView)
        dgv.Sort(New CDataGridViewComparer(0, False))    '0 = column index
        RefreshTileView()
    End Sub


    ''' <summary>
    ''' fileName is the message id stored in the row Tag. When a search is showing, the filter grid
    ''' row is updated in place. The main row is updated and then moved to the front of its group:
    ''' index 0 if starred, or right after the starred block if not.
    ''' </summary>
    Public Sub EditNotesToGrid(title As String, details As String, fileName As String)
        Try
            If dgvFilterNotes.Visible Then
                'if search is applied then update dgvFilterNotes as well
                Dim fltrNoteIndex As Short = GetRowIndex(fileName, dgvFilterNotes)
                If fltrNoteIndex > -1 Then
                    dgvFilterNotes(0, fltrNoteIndex).Value = ConvertToNoSubject(title) + _sep + ConvertToNoDetails(RemoveHTMLTag(details))
                    dgvFilterNotes.Rows(fltrNoteIndex).Selected = True
                    dgvFilterNotes.Refresh()
                End If
            End If

            'Update notes list
            Dim noteIndex As Integer = GetRowIndex(fileName, dgvNotes)

            If noteIndex = -1 Then Exit Sub
            dgvNotes(0, noteIndex).Value = ConvertToNoSubject(title) + _sep + ConvertToNoDetails(RemoveHTMLTag(details))

            If CType(dgvNotes(0, noteIndex), NotesTextAndImageCell).IsStar = False Then
                Dim cnt As Integer = GetStarNotesCount()
                MoveRowToTop(noteIndex, cnt)
            Else
                MoveRowToTop(noteIndex, 0)
            End If
            RefreshTileView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Selects the grid row of the note whose window is active in the host. Nothing happens when no
    ''' window key is active.
    ''' </summary>
    Private Sub SelectActiveRow()
        Try
            Dim key As String = TrimNotesKey(PLUGIN_HOST.GetActiveWindowKey)
            If String.IsNullOrEmpty(key) Then Exit Sub
            SelectRow(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hooked to the SelectTab event. The key is matched directly against the row Tags.
    ''' </summary>
    Private Sub SelectRow(key As String)
        Try
            Dim noteIndex As Short = GetRowIndex(key, dgvNotes)
            If noteIndex > -1 Then
                dgvNotes.Rows(noteIndex).Selected = True
                dgvNotes.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hooked to the ClosedTab and UnselectTab events. The row is repainted only if it was
    ''' selected.
    ''' </summary>
    Private Sub UnselectRow(key As String)
        Try
            Dim noteIndex As Short = GetRowIndex(key, dgvNotes)
            If noteIndex > -1 AndAlso dgvNotes.Rows(noteIndex).Selected Then
                dgvNotes.Rows(noteIndex).Selected = False
                dgvNotes.Refresh()
            End If
        Catch ex As Exception : LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Sets the box's RightToLeft from its text, but only when the direction actually changes.
    ''' Switching direction can leave text selected, so if nothing was selected before, the
    ''' selection is cleared again.
    ''' </summary>
    Private Sub ChecktextboxRTL(txtbox As FlatTextBox, Optional isFullRTL As Boolean = False)
        Try
            Dim rtltext As System.Windows.Forms.RightToLeft = ModCommon.CheckRTL(txtbox.TBox.Text, isFullRTL)
            If txtbox.TBox.RightToLeft <> rtltext Then
                Dim mLen As Int16 = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = rtltext
                If mLen = 0 AndAlso txtbox.TBox.SelectionLength > 0 Then
                    txtbox.TBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row and reinserts it at insertindex, then selects it. The row object moves
    ''' together with its cell state.
    ''' </summary>
    Private Function MoveRowToTop(rowindex As Integer, insertindex As Integer)
        Try
            Dim tRow As DataGridViewRow
            tRow = dgvNotes.Rows(rowindex)
            dgvNotes.Rows.Remove(tRow)
            dgvNotes.Rows.Insert(insertindex, tRow)
            dgvNotes.Rows(insertindex).Selected = True
            dgvNotes.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Linear search of the Tags in column 0 for the given message id. It returns the first
    ''' matching index, or -1 when there is no match or on any error.
    ''' </summary>
    Private Function GetRowIndex(ByVal fName As String, ByVal dgv As DataGridView) As Short
        Try
            For Each drow As DataGridViewRow In dgv.Rows
                Dim tagValue As Object = dgv(0, drow.Index).Tag
                If tagValue IsNot Nothing AndAlso tagValue.Equals(fName) Then
                    Return CType(drow.Index, Short)
                End If
            Next
        Catch ex As Exception
            LogData("GetRowIndex", ex)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Draws the whole cell as a rounded card, with the title on one line, a wrapped preview, the
    ''' modified date at the bottom, and star and shared icons. The cell value is split on _sep
    ''' after &amp;amp; and &amp;nbsp; are turned back into text. The fill and border colors follow
    ''' selection first and hover second.
    ''' </summary>
    Private Sub RenderCellText(dgv As DataGridView, color1 As Color, color2 As Color, e As DataGridViewCellPaintingEventArgs)
        Try
            Dim notesCell As NotesTextAndImageCell = TryCast(dgv(e.ColumnIndex, e.RowIndex), NotesTextAndImageCell)
            If notesCell Is Nothing Then Exit Sub
            Dim notesdetails As String() = Split(e.FormattedValue.ToString().Replace("&amp;", "&").Replace("&nbsp;", " "), _sep)
            Dim title As String = String.Empty, detail As String = String.Empty
            If notesdetails.Length > 0 Then title = notesdetails(0).Trim
            If notesdetails.Length > 1 Then detail = notesdetails(1).Trim

            Using backGroundBrush As New SolidBrush(Template.LEFT_BG_COLOR)
                e.Graphics.FillRectangle(backGroundBrush, e.CellBounds)
            End Using

            ' The card rectangle sits inside the cell. For an 88-pixel row and a 300-pixel-wide
            ' cell, it is 279 by 82 pixels. Cards narrower than 60 pixels or shorter than 30 are
            ' left as plain background.
            Dim r As New Rectangle(e.CellBounds.X + CARD_MARGIN_X, e.CellBounds.Y + CARD_MARGIN_Y, e.CellBounds.Width - CARD_MARGIN_X * 2 - CARD_SCROLL_GUTTER, e.CellBounds.Height - CARD_MARGIN_Y * 2)
            If r.Width < 60 OrElse r.Height < 30 Then Exit Sub

            Dim fill As Color = NotesCardStyle.CardBackColor
            Dim border As Color = NotesCardStyle.CardBorderColor
            If dgv.Rows(e.RowIndex).Selected Then
                fill = NotesCardStyle.CardSelectedBackColor
                border = NotesCardStyle.CardSelectedBorderColor
            ElseIf notesCell.mrow Then
                fill = NotesCardStyle.CardHoverBackColor
                border = NotesCardStyle.CardHoverBorderColor
            End If

            Using fillBrush As New SolidBrush(fill)
                GraphicsHelper.FillRoundedRectangle(e.Graphics, r, fillBrush, 6)
            End Using
            ' Antialiasing is turned on only for the border and restored afterwards, so later
            ' drawing on this Graphics is unaffected.
            Dim priorSmooth = e.Graphics.SmoothingMode
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using borderPen As New Pen(border)
                Using path = GraphicsHelper.RoundedRectangle(New Rectangle(r.X, r.Y, r.Width - 1, r.Height - 1), 6)
                    e.Graphics.DrawPath(borderPen, path)
                End Using
            End Using
            e.Graphics.SmoothingMode = priorSmooth

            Const pad As Integer = 9
            Dim starInset As Integer = 0
            ' On a starred card the title line gives up 20 pixels on the right for the 14-pixel
            ' star.
            If notesCell.IsStar Then starInset = 20

            'Title (excludes star).
            Dim titleFlags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
            If Common.Func.IsRTL(title) Then titleFlags = titleFlags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            Dim titleRect As New Rectangle(r.X + pad, r.Y + 6, r.Width - pad * 2 - starInset, 19)
            TextRenderer.DrawText(e.Graphics, title, _cardTitleFont, titleRect, NotesCardStyle.TitleColor, Color.Transparent, titleFlags)

            'Detail (wrapped preview).
            Dim detailFlags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
            If Common.Func.IsRTL(detail) Then detailFlags = detailFlags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            ' Vertical bands: the title runs from 6 to 25 pixels below the card top. The detail
            ' runs from 26 pixels down to one pixel above the date band, which starts 21 pixels
            ' above the bottom. For an 82-pixel card the detail gets 82 - 21 - 26 - 1 = 34 pixels.
            Dim metaBandTop As Integer = r.Bottom - 21
            Dim detailTop As Integer = r.Y + 26
            Dim detailHeight As Integer = Math.Max(0, metaBandTop - detailTop - 1)
            Dim detailRect As New Rectangle(r.X + pad, detailTop, r.Width - pad * 2, detailHeight)
            NotesCardStyle.DrawWrappedText(e.Graphics, detail, _cardDetailFont, detailRect, NotesCardStyle.DetailColor, detailFlags)

            'Meta row: date. Share icon sits here too when the note is shared
            Dim metaText As String = NotesCardStyle.FormatNoteDate(notesCell.LastModifiedDate, False)
            ' The date area stops 22 pixels short of the right edge, leaving room for the 15-pixel
            ' share icon drawn in the same band.
            Dim dateRect As New Rectangle(r.X + pad, metaBandTop, r.Width - pad * 2 - 22, 16)
            TextRenderer.DrawText(e.Graphics, metaText, _cardMetaFont, dateRect, NotesCardStyle.MetaColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)

            'Star
            If notesCell.IsStar Then
                e.Graphics.DrawImage(My.Resources.stary, r.Right - pad - 14, r.Y + 7, 14, 14)
            End If

            'Shared indicator (only if more than 1 user shared)
            If notesCell.NotesUsersCount > 1 Then
                e.Graphics.DrawImage(My.Resources.share_notes1, r.Right - pad - 15, r.Bottom - 22, 15, 15)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected rows of whichever grid is showing. The current user must own the note
    ''' (CheckRole) or be its only user with role R, and must confirm. For each row, the note is
    ''' deleted in the database, its tab and sticky forms are closed, and it is removed from
    ''' NotesCollection. The lost-focus handler is removed before the tab closes. Each distinct
    ''' remote server id is then synchronized.
    ''' </summary>
    Private Sub deletenote()
        Try

            Dim dgv As DataGridView
            If dgvFilterNotes.Visible Then
                dgv = dgvFilterNotes
            Else
                dgv = dgvNotes
            End If
            If dgv.SelectedRows.Count = 0 Then
                Exit Sub
            End If

            If CheckRole() OrElse CheckUsersCountAndRoleToDelete() Then
                If MsgBox(ChangeLanguageForText("Are you sure to delete the selected item?"), MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.Yes Then
                    Dim row As DataGridViewRow
                    Dim key As String
                    Dim index As Integer
                    Dim id As Long = 0
                    Dim title As String = String.Empty
                    Dim idList As New List(Of Long)()
                    Dim currentUserId As Long = UserServices.GetCurrentUser().UserId
                    For Each row In dgv.SelectedRows
                        NotesModule.OMDB.DeleteNote(dgv(0, row.Index).Tag, currentUserId, 0, "")
                        title = dgv(0, row.Index).Tag
                        index = row.Index
                        key = GetNotesKey(dgv(0, row.Index).Tag)
                        id = CType(dgv(0, row.Index), NotesTextAndImageCell).RemoteServerID
                        ' Each remote id is added only once, so a server id is synchronized a
                        ' single time however many rows share it.
                        If idList.Where(Function(id1) id1 = id).Count = 0 Then idList.Add(id)
                        If _host.NotesCollection.ContainsKey(key) Then
                            Dim addnotefrm As frmAddNote = CType(_host.NotesCollection.Item(key), frmAddNote)
                            If addnotefrm IsNot Nothing Then addnotefrm.RemoveLostFocusHandler()
                        End If
                        _host.CloseTab(key, False)
                        CloseStickyForms(key)
                        If _host.NotesCollection.ContainsKey(key) Then
                            _host.NotesCollection.Remove(key)
                        End If
                    Next
                    ' While a search is showing, the matching rows are removed from dgvNotes and
                    ' search mode ends, which empties the filter grid.
                    If dgvFilterNotes.Visible Then
                        'First delete it from filter notes
                        For Each drow As DataGridViewRow In dgvNotes.Rows
                            If title.Equals(dgvNotes(0, drow.Index).Tag) Then
                                dgvNotes.Rows.RemoveAt(drow.Index)
                            End If
                        Next
                        HideFilterNotes()
                    Else
                        dgv.Rows.RemoveAt(index)
                    End If
                    If idList.Count > 0 Then
                        For Each nid As Long In idList
                            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, nid)
                        Next
                    Else
                        ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, -1)
                    End If
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub starnote()
        Try
            Dim dgv As DataGridView
            If dgvFilterNotes.Visible Then
                dgv = dgvFilterNotes
            Else
                dgv = dgvNotes
            End If
            If dgv.SelectedRows.Count = 0 Then
                Exit Sub
            End If

            Dim row As DataGridViewRow
            Dim key As String
            Dim index As Integer
            Dim id As Long = 0
            Dim title As String = String.Empty
            Dim idList As New List(Of Long)()
            Dim currentUserId As Long = UserServices.GetCurrentUser().UserId
            For Each row In dgv.SelectedRows
                NotesModule.OMDB.DeleteNote(dgv(0, row.Index).Tag, currentUserId, 0, "")
                title = dgv(0, row.Index).Tag
                index = row.Index
                key = GetNotesKey(dgv(0, row.Index).Tag)
                id = CType(dgv(0, row.Index), NotesTextAndImageCell).RemoteServerID
                If idList.Where(Function(id1) id1 = id).Count = 0 Then idList.Add(id)
                If _host.NotesCollection.ContainsKey(key) Then
                    Dim addnotefrm As frmAddNote = CType(_host.NotesCollection.Item(key), frmAddNote)
                    If addnotefrm IsNot Nothing Then addnotefrm.RemoveLostFocusHandler()
                End If
                _host.CloseTab(key, False)
                CloseStickyForms(key)
                If _host.NotesCollection.ContainsKey(key) Then
                    _host.NotesCollection.Remove(key)
                End If
            Next
            If dgvFilterNotes.Visible Then
                'First delete it from filter notes
                For Each drow As DataGridViewRow In dgvNotes.Rows
                    If title.Equals(dgvNotes(0, drow.Index).Tag) Then
                        dgvNotes.Rows.RemoveAt(drow.Index)
                    End If
                Next
                HideFilterNotes()
            Else
                dgv.Rows.RemoveAt(index)
            End If
            If idList.Count > 0 Then
                For Each nid As Long In idList
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, nid)
                Next
            Else
                ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, -1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row with this message id from the main grid and leaves search mode, which
    ''' empties the filter grid.
    ''' </summary>
    Public Sub DeleteNotesDetail(ByVal msgid As String)
        Try
            For Each ndrow In dgvNotes.Rows
                If msgid.Equals(dgvNotes(0, ndrow.Index).Tag) Then
                    dgvNotes.Rows.RemoveAt(ndrow.Index)
                End If
            Next
            HideFilterNotes()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the plain-text form of the note's HTML description for the row at rowindex of the
    ''' visible grid. Returns nothing on failure.
    ''' </summary>
    Private Function GetNotesMessage(ByVal rowindex As Integer) As String
        Try
            Dim dgv As DataGridView

            If dgvNotes.Visible Then
                dgv = dgvNotes
            Else
                dgv = dgvFilterNotes
            End If
            Return HTMLToText(NotesModule.OMDB.GetNoteByMessageID(dgv(0, rowindex).Tag).Description)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The collapse animation starts only when the panel is fully open and right-side mode is off;
    ''' in right-side mode the panel stays open. Search mode ends in both cases.
    ''' </summary>
    Private Sub HideSearchBox()
        Try
            If PLUGIN_HOST.IsRightSidePluginEnabled() = False AndAlso pnlSearchNote.Height >= 40 Then
                TmrDecrease.Enabled = True
            End If
            HideFilterNotes()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the box holds a search, clearing it raises TextChanged, which goes through
    ''' OnSearchNotes and re-enters this method while the filter grid is still visible. The inner
    ''' call swaps the grids, so the outer Visible check then has nothing left to do. ApplyViewMode
    ''' points the tiles back at dgvNotes.
    ''' </summary>
    Private Sub HideFilterNotes()
        Try
            txtSearch.TBox.Text = String.Empty
            If dgvFilterNotes.Visible Then
                dgvNotes.Visible = True
                dgvFilterNotes.Visible = False
                dgvFilterNotes.Rows.Clear()
                ApplyViewMode()
            End If
            ' Focus goes to the list only in list view, where the grid is what the user sees.
            If Not tileNotes.Visible Then
                dgvNotes.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the note whose message id is in the row's Tag and raises the delete icon to full
    ''' opacity. Then, even after a failure, it reselects the row of whichever window is now active.
    ''' </summary>
    Private Sub displaynote(rowindex As Integer, dgv As DataGridView, openshare As Boolean)
        Try
            OpenNote(dgv(0, rowindex).Tag, openshare)
            opacitydeletenote = True
            lblDeleteNote.Image = ChangeOpacity(My.Resources.delete2, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
        SelectActiveRow()
    End Sub

    Private Sub SetActiveWindow(kkey As String)
        Try
            Dim frmNote As frmAddNote = CType(_host.NotesCollection.Item(kkey), frmAddNote)
            If frmNote IsNot Nothing Then
                frmNote.SetMeActive()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvNotes_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvNotes.CellMouseClick
        ' A click on a cell opens that note.
        displaynote(e.RowIndex, dgvNotes, False)
    End Sub

    Private Sub dgvFilterNotes_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvFilterNotes.CellMouseClick
        displaynote(e.RowIndex, dgvFilterNotes, False)
    End Sub

    Private Sub dgvFilterNotes_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvFilterNotes.CellPainting
        ' RenderCellText draws the whole cell, so e.Handled stops the default painting on top of
        ' it.
        RenderCellText(dgvFilterNotes, Color.Black, Color.Gray, e)
        e.Handled = True
    End Sub

    Private Sub dgvNotes_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvNotes.CellPainting
        ' Same owner drawing for the main list.
        RenderCellText(dgvNotes, Color.Black, Color.Gray, e)
        e.Handled = True
    End Sub

    Private Sub lblDeleteNote_Click(sender As Object, e As EventArgs) Handles lblDeleteNote.Click
        deletenote()
    End Sub

    ''' <summary>
    ''' mrow marks the hovered row so RenderCellText uses the hover colors, and only that cell is
    ''' invalidated. The hovered index is kept in _rindex.
    ''' </summary>
    Private Sub dgvNotes_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvNotes.CellMouseEnter
        CType(dgvNotes(0, e.RowIndex), NotesTextAndImageCell).mrow = True
        _rindex = e.RowIndex
        dgvNotes.InvalidateCell(dgvNotes(0, e.RowIndex))
        ChangeToolTip(sender, e.RowIndex)
    End Sub

    Private Sub dgvFilterNotes_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvFilterNotes.CellMouseEnter
        CType(dgvFilterNotes(0, e.RowIndex), NotesTextAndImageCell).mrow = True
        _rindex = e.RowIndex
        dgvFilterNotes.InvalidateCell(dgvFilterNotes(0, e.RowIndex))
        ChangeToolTip(sender, e.RowIndex)
    End Sub

    Private Sub dgvNotes_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvNotes.CellMouseLeave
        ' Clears the hover flag, repaints the cell and hides any tooltip.
        CType(dgvNotes(0, e.RowIndex), NotesTextAndImageCell).mrow = False
        dgvNotes.InvalidateCell(dgvNotes(0, e.RowIndex))
        HideToolTip(sender)
    End Sub

    Private Sub dgvFilterNotes_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvFilterNotes.CellMouseLeave
        CType(dgvFilterNotes(0, e.RowIndex), NotesTextAndImageCell).mrow = False
        dgvFilterNotes.InvalidateCell(dgvFilterNotes(0, e.RowIndex))
        HideToolTip(sender)
    End Sub

    ''' <summary>
    ''' Handles a right click on the filter grid. It selects the row under the pointer and makes it
    ''' current, so CheckRole and the menu read that note. It then enables send, delete and share by
    ''' ownership, ticks star and sticky from the cell, stores the message id, and shows the menu.
    ''' </summary>
    Private Sub dgvFilterNotes_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvFilterNotes.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                _rindex = dgvFilterNotes.HitTest(e.X, e.Y).RowIndex
                If _rindex >= 0 Then
                    dgvFilterNotes.ClearSelection()
                    CType(dgvFilterNotes(0, _rindex), NotesTextAndImageCell).mrow = False
                    dgvFilterNotes.Rows(_rindex).Selected = True
                    dgvFilterNotes.CurrentCell = dgvFilterNotes(0, _rindex)
                    opacitydeletenote = True
                    lblDeleteNote.Image = ChangeOpacity(My.Resources.delete2, 1)
                    _rindex = -1
                End If

                'Check user list count and role to delete/move
                If Not dgvFilterNotes.CurrentRow Is Nothing Then
                    If dgvFilterNotes.SelectedRows.Count > 0 OrElse CType(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).mrow Then
                        mnuSendNotes.Enabled = True
                        'Check notes is own by the user or not
                        If CheckRole() Then
                            mnuDeleteNote.Enabled = True
                            mnuShareNote.Enabled = True
                        Else
                            mnuShareNote.Enabled = False
                            mnuDeleteNote.Enabled = False
                        End If
                    End If
                Else
                    mnuSendNotes.Enabled = False
                    mnuDeleteNote.Enabled = False
                    mnuShareNote.Enabled = False
                End If
                If CType(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar Then
                    mnuStarNote.Checked = True
                Else
                    mnuStarNote.Checked = False
                End If
                If CType(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky Then
                    mnuStickyNote.Checked = True
                Else
                    mnuStickyNote.Checked = False
                End If
                _messageid = dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index).Tag
                mnuNotes.Show(dgvFilterNotes, New Point(e.X, e.Y))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the note has exactly one user entry and that entry's role is R. The
    ''' delete paths accept this as an alternative to ownership. The note is taken from the current
    ''' row of the visible grid.
    ''' </summary>
    Private Function CheckUsersCountAndRoleToDelete() As Boolean
        Try
            Dim msgId As String
            If dgvFilterNotes.Visible Then
                msgId = dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index).Tag
            Else
                msgId = dgvNotes(0, dgvNotes.CurrentRow.Index).Tag
            End If
            Dim objNotes As OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(msgId)
            If objNotes IsNot Nothing Then
                Dim lst As List(Of NotesUser) = NotesModule.OMDB.GetNotesUserList(objNotes.NoteID)
                If lst IsNot Nothing AndAlso lst.Count = 1 AndAlso lst(0).Role = "R" Then
                    Return True
                End If
            End If
            Return False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks the database whether the current user owns the note in the current row of the visible
    ''' grid.
    ''' </summary>
    Private Function CheckRole() As Boolean
        Try
            Dim msgId As String
            If dgvFilterNotes.Visible Then
                msgId = dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index).Tag
            Else
                msgId = dgvNotes(0, dgvNotes.CurrentRow.Index).Tag
            End If
            Dim userInfo As UserInfo = UserServices.GetCurrentUser()
            Return NotesModule.OMDB.CheckOwnerRoleOfNotes(msgId, userInfo.UserId, userInfo.Name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Handles a right click on the main grid. The menu items are reset to hidden or disabled
    ''' first, so a click on empty space leaves star, sticky, send, share and delete off. With a row
    ''' selected, star and sticky appear with their current ticks and send is enabled. Delete and
    ''' share need ownership, and delete alone is also allowed when the user is the note's only user
    ''' with role R.
    ''' </summary>
    Private Sub dgvNotes_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvNotes.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                _rindex = dgvNotes.HitTest(e.X, e.Y).RowIndex
                If _rindex >= 0 Then
                    dgvNotes.ClearSelection()
                    CType(dgvNotes(0, _rindex), NotesTextAndImageCell).mrow = False
                    dgvNotes.Rows(_rindex).Selected = True
                    dgvNotes.CurrentCell = dgvNotes(0, _rindex)
                    opacitydeletenote = True
                    lblDeleteNote.Image = ChangeOpacity(My.Resources.delete2, 1)
                    _rindex = -1
                End If
                mnuStarNote.Visible = False   'By default
                mnuStickyNote.Visible = False   'By default
                mnuSendNotes.Enabled = False  'By default
                mnuShareNote.Enabled = False  'By default
                mnuDeleteNote.Enabled = False  'By default
                If Not dgvNotes.CurrentRow Is Nothing Then
                    'Check user list count and role to delete/move
                    If CType(dgvNotes(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).mrow OrElse dgvNotes.SelectedRows.Count > 0 Then
                        mnuSendNotes.Enabled = True
                        mnuStarNote.Visible = True
                        mnuStickyNote.Visible = True
                        mnuStarNote.Checked = False
                        mnuStickyNote.Checked = False

                        'Check notes is own by the user or not
                        If CheckRole() Then
                            mnuDeleteNote.Enabled = True
                            mnuShareNote.Enabled = True
                        ElseIf CheckUsersCountAndRoleToDelete() Then
                            mnuDeleteNote.Enabled = True    'Can only delete if users count is one and user is sharing mode
                        End If
                        If CType(dgvNotes(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar Then
                            mnuStarNote.Checked = True
                        End If

                        If CType(dgvNotes(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky Then
                            mnuStickyNote.Checked = True
                        End If
                        _messageid = dgvNotes(0, dgvNotes.CurrentRow.Index).Tag
                    End If
                End If
                mnuNotes.Show(dgvNotes, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the user chooser on first use, picking frmSelectUsersNew when _host.IsMaxUsers() is
    ''' True. Later clicks show and raise the same instance until OnClose or OnSelectedUsers drops
    ''' it.
    ''' </summary>
    Private Sub mnuSendNotes_Click(sender As Object, e As EventArgs) Handles mnuSendNotes.Click
        Try
            If fSelectUsers Is Nothing Then
                If _host.IsMaxUsers() Then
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

    Private Sub OnClose(ByVal fUsers As SelectedUsersMaster)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub

    ''' <summary>
    ''' userKeys is semicolon-separated. One key opens a direct chat and several keys open a group
    ''' chat, each prefilled with the plain text of the current note. An empty display-name list
    ''' does nothing. The chooser is disposed afterwards, so the next Send creates a new one.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            If displayNames.Trim.Equals("") Then Exit Sub
            Dim userList As String() = userKeys.Split(";")
            Dim count As Integer = userList.Count

            If count = 1 Then
                _host.ShowChatForm(userKeys, GetNotesMessage(GetVisibleGrid().CurrentRow.Index))
            ElseIf count > 1 Then
                _host.ShowGroupChatForm(userList, GetNotesMessage(GetVisibleGrid().CurrentRow.Index))
            End If
            HideFilterNotes()
            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuNewNote_Click(sender As Object, e As EventArgs) Handles mnuNewNote.Click
        addnote()
    End Sub

    Private Sub mnuDeleteNote_Click(sender As Object, e As EventArgs) Handles mnuDeleteNote.Click
        deletenote()
    End Sub

    ''' <summary>
    ''' Shared by both grids. Alt+N starts a new note, and Ctrl with a letter switches host tabs or
    ''' opens host dialogs. Without modifiers: Escape closes the host search from the filter grid,
    ''' Delete deletes the selection, and Enter opens the current row. A letter restarts the search
    ''' with that letter when the panel is open, or asks the host to open its search box with it.
    ''' </summary>
    Private Sub dgvNotes_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvNotes.KeyDown, dgvFilterNotes.KeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.N
                        addnote()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            ElseIf e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        PLUGIN_HOST.ShowUserList()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.I
                        PLUGIN_HOST.ShowPluginInformation()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.S
                        PLUGIN_HOST.ShowSettings()
                        e.SuppressKeyPress = True
                        Exit Sub
                    ' Ctrl+N is a two-press chord. The first press only arms it. A second press
                    ' opens a new note when less than 600 ms in total have elapsed, such as
                    ' 0.45 s. A slower second press switches
                    ' to the notes list tab.
                    Case Keys.N
                        If _parentPluginKey = Keys.None Then
                            _parentPluginKey = Keys.N
                            _parentPluginKeyTime = Now
                            e.SuppressKeyPress = True
                            Exit Sub
                        Else
                            Dim ts As TimeSpan = Now - _parentPluginKeyTime
                            If ts.TotalMilliseconds < 600 Then
                                addnote()
                            Else
                                PLUGIN_HOST.ChangeNotesListTab()
                                e.SuppressKeyPress = True
                            End If
                        End If
                        ' The chord state is reset after the second press whichever way it went,
                        ' so a third press starts a new chord.
                        _parentPluginKeyTime = #1/1/1900#
                        _parentPluginKey = Keys.None
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.P
                        PLUGIN_HOST.ChangeReportListTab()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.M
                        PLUGIN_HOST.ChangeMailListTab()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.D
                        PLUGIN_HOST.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.E
                        PLUGIN_HOST.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.W
                        PLUGIN_HOST.ChangeWallListTab()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.T
                        PLUGIN_HOST.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            Select Case e.KeyCode
                Case Keys.Escape
                    If sender.name.Equals(dgvFilterNotes.Name) Then _host.HideSearchBox()
                    e.SuppressKeyPress = True
                Case Keys.Delete
                    deletenote()
                    e.SuppressKeyPress = True
                Case Keys.A To Keys.Z
                    If pnlSearchNote.Height >= 40 Then
                        ' A letter's key code is its uppercase character code, hence ToLower for
                        ' the search text. The caret is placed after the letter so typing
                        ' continues.
                        Dim str As String = ChrW(e.KeyCode)
                        txtSearch.TBox.Text = str.ToLower()
                        txtSearch.TBox.SelectionStart = Len(txtSearch.TBox.Text)
                        txtSearch.TBox.SelectionLength = 0
                        OnSearchNotes(ChrW(e.KeyCode))
                    Else
                        _host.ShowSearchBox(ChrW(e.KeyCode))
                    End If
                Case Keys.Enter
                    If sender.name.Equals(dgvFilterNotes.Name) Then
                        displaynote(dgvFilterNotes.CurrentRow.Index, dgvFilterNotes, False)
                    Else
                        displaynote(dgvNotes.CurrentRow.Index, dgvNotes, False)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the share dialog for the current row of the visible grid, passing that row's star
    ''' state.
    ''' </summary>
    Private Sub mnuShareNote_Click(sender As Object, e As EventArgs) Handles mnuShareNote.Click
        Try
            Dim msgId As String
            Dim isStar As Boolean = False
            If dgvFilterNotes.Visible Then
                msgId = dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index).Tag
                isStar = CType(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar
            Else
                msgId = dgvNotes(0, dgvNotes.CurrentRow.Index).Tag
                isStar = CType(dgvNotes(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar
            End If
            OpenSharedNotesPopup(msgId, isStar, Nothing, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFocusList()
        dgvNotes.Focus()
    End Sub

    ''' <summary>
    ''' Handles the host search's open action. It opens the current filter row, then returns to the
    ''' full list and closes the host search box.
    ''' </summary>
    Private Sub OnSearchOpen()
        If Not dgvFilterNotes.CurrentRow Is Nothing Then
            displaynote(dgvFilterNotes.CurrentRow.Index, dgvFilterNotes, False)
            If dgvFilterNotes.Visible Then
                dgvNotes.Visible = True
                dgvFilterNotes.Visible = False
                dgvFilterNotes.Rows.Clear()
                _host.HideSearchBox()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A Down arrow in the search box moves the selection one row down in the filter grid and
    ''' focuses it, as long as the current row is not the last.
    ''' </summary>
    Private Sub OnsearchKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.KeyCode = Keys.Down Then
                If dgvFilterNotes.CurrentRow.Index + 1 < dgvFilterNotes.Rows.Count Then
                    dgvFilterNotes.Focus()
                    Dim rindex = dgvFilterNotes.CurrentRow.Index
                    dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index + 1).Selected = True
                    dgvFilterNotes(0, rindex).Selected = False
                    dgvFilterNotes.Refresh()
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Whitespace-only text leaves search mode. Any other text refilters and shows the filter grid,
    ''' and ApplyViewMode points the tiles at it.
    ''' </summary>
    Private Sub OnSearchNotes(searchText As String)
        Try
            If String.IsNullOrEmpty(searchText.Trim) Then
                If dgvFilterNotes.Visible Then
                    HideFilterNotes()
                End If
            Else
                txtSearch.TBox.ForeColor = Template.PLUGIN_SEARCH_BOX_FORE_COLOR
                AddFilterNotesToGrid(searchText)
                dgvNotes.Visible = False
                dgvFilterNotes.Visible = True
                ApplyViewMode()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleToolTip(val As Boolean)
        dgvNotes.ShowCellToolTips = val
        dgvFilterNotes.ShowCellToolTips = val
    End Sub

    Public Sub HideToolTip()
        ' IIf evaluates both arguments, but only the visible grid is passed on.
        HideToolTip(IIf(dgvNotes.Visible, dgvNotes, dgvFilterNotes))
    End Sub

    Private Sub HideToolTip(dgv As DataGridView)
        Try
            NotesToolTip.Hide(dgv)
            NotesToolTip.RemoveAll()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only hides the tooltip. With cell tooltips off, a newly hovered row shows none.
    ''' </summary>
    Public Sub ChangeToolTip(dgv As DataGridView, rindex As Integer)
        Try
            HideToolTip(dgv)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mnuSyncNote_Click(sender As Object, e As EventArgs) Handles mnuSyncNote.Click
        Try
            ' The flag is set before the background reload is queued.
            IsSyncNotes = True
            OnSyncList()
        Catch ex As Exception
            LogData("mnuSyncNote", ex)
        End Try
    End Sub

    Private Sub ToggleSyncStatus(val As Boolean)
        ' Can be called from any thread. It does nothing until the window handle exists.
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(Sub() lblSyncStatus.Visible = val))

    End Sub

    Private Sub lblSearch_MouseClick(sender As Object, e As MouseEventArgs)
        ShowSearch()
    End Sub

    ''' <summary>
    ''' The watermark text is ignored. The direction is rechecked only when the box becomes empty or
    ''' holds one character, so the first character typed decides it.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtSearch.TBox.Text.Trim.Equals(txtSearch.WaterMarkText) Then Exit Sub
            If txtSearch.TBox.Text = "" OrElse txtSearch.TBox.Text.Length = 1 Then
                ChecktextboxRTL(txtSearch)
            End If
            OnSearchNotes(txtSearch.TBox.Text)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Grows the search panel by 5 pixels a tick until it reaches 40, the open height. From 0 this
    ''' takes 8 ticks.
    ''' </summary>
    Private Sub TmrIncrease_Tick(sender As Object, e As EventArgs) Handles TmrIncrease.Tick
        Try
            pnlSearchNote.Height = pnlSearchNote.Height + 5
            If pnlSearchNote.Height >= 40 Then
                TmrIncrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shrinks the panel by 5 pixels a tick. Steps of 5 from 40 reach exactly 0, where the timer
    ''' stops.
    ''' </summary>
    Private Sub TmrDecrease_Tick(sender As Object, e As EventArgs) Handles TmrDecrease.Tick
        Try
            pnlSearchNote.Height = pnlSearchNote.Height - 5
            If pnlSearchNote.Height = 0 Then
                TmrDecrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the search panel. A fully open panel collapses and leaves search mode. Otherwise the
    ''' panel restarts from 0 with focus in the box.
    ''' </summary>
    Private Sub lblSearch_Click(sender As Object, e As EventArgs) Handles lblSearch.Click
        Try
            If pnlSearchNote.Height >= 40 Then
                HideSearchBox()
            Else
                pnlSearchNote.Height = 0
                txtSearch.Focus()
                TmrIncrease.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        HideSearchBox()
    End Sub

    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc
    End Sub

    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub

    ''' <summary>
    ''' Escape collapses the search. Enter opens the first selected row of the visible grid and then
    ''' collapses the search.
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                HideSearchBox()
            ElseIf e.KeyCode = Keys.Enter Then
                Dim dgv As DataGridView
                If dgvFilterNotes.Visible Then
                    dgv = Me.dgvFilterNotes
                Else
                    dgv = Me.dgvNotes
                End If
                If dgv.SelectedRows.Count > 0 Then
                    displaynote(dgv.SelectedRows(0).Index, dgv, False)
                End If
                HideSearchBox()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The close button shows while the box has focus. After focus leaves, it stays visible unless
    ''' the text equals the watermark.
    ''' </summary>
    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = True
        SetSearchBorderColor()
    End Sub

    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = Not txtSearch.TBox.Text.Trim.Equals(txtSearch.WaterMarkText)
        SetSearchBorderColor()
    End Sub

    ''' <summary>
    ''' Called once from Load. Each AddHandler here has a matching RemoveHandler in
    ''' RemoveControlsHandler, so events raised after the form closes do not reach it.
    ''' </summary>
    Public Sub AddControlsHandler()
        Try
            AddHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            AddHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            AddHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            AddHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            AddHandler [List].HideTitle, AddressOf OnHideTitle
            AddHandler EventHandlers.ClosedTab, AddressOf UnselectRow
            AddHandler EventHandlers.SelectTab, AddressOf SelectRow
            AddHandler EventHandlers.UnselectTab, AddressOf UnselectRow
            AddHandler EventHandlers.ChangedStarNote, AddressOf UpdateStarNotesInGrid
            AddHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            AddHandler PluginEventHandlers.ReloadNotes, AddressOf ThreadReloadNotes
            AddHandler PluginEventHandlers.SyncCompleted, AddressOf OnSyncCompleted
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler EventHandlers.ClosedStickyNote, AddressOf OnClosedStickyNote
            ' The grid's vertical scrollbar (its second child control) is watched so that the
            ' scrollbar overlay can follow its visibility.
            AddHandler dgvNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first row whose Tag contains the message id gets the new sticky flag. The match is a
    ''' substring test.
    ''' </summary>
    Private Sub OnClosedStickyNote(ByVal messageID As String, isStickyopen As Boolean)
        Try
            Dim dgv As DataGridViewRow = (From r As DataGridViewRow In dgvNotes.Rows.Cast(Of DataGridViewRow)()
                                          Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Tag.ToString().Contains(messageID)).FirstOrDefault()
            If dgv IsNot Nothing Then
                CType(dgvNotes(0, dgv.Index), NotesTextAndImageCell).IsSticky = isStickyopen
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors AddControlsHandler and the handlers added in Initiate. The Controls.Count checks
    ''' avoid indexing a grid whose child controls are gone.
    ''' </summary>
    Private Sub RemoveControlsHandler()
        Try
            RemoveHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            RemoveHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            RemoveHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            RemoveHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            RemoveHandler SearchOpen, AddressOf OnSearchOpen
            RemoveHandler SearchKey, AddressOf OnsearchKey
            RemoveHandler FocusList, AddressOf OnFocusList
            RemoveHandler EventHandlers.ClosedTab, AddressOf UnselectRow
            RemoveHandler EventHandlers.SelectTab, AddressOf SelectRow
            RemoveHandler EventHandlers.UnselectTab, AddressOf UnselectRow
            RemoveHandler EventHandlers.ChangedStarNote, AddressOf UpdateStarNotesInGrid
            RemoveHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            RemoveHandler PluginEventHandlers.ReloadNotes, AddressOf ThreadReloadNotes
            RemoveHandler PluginEventHandlers.SyncCompleted, AddressOf OnSyncCompleted
            RemoveHandler EventHandlers.ClosedStickyNote, AddressOf OnClosedStickyNote
            RemoveHandler [List].HideTitle, AddressOf OnHideTitle
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            If dgvNotes.Controls.Count > 1 Then RemoveHandler dgvNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvFilterNotes.Controls.Count > 1 Then RemoveHandler dgvFilterNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reapplies the theme colors and the search border color, with layout suspended.
    ''' </summary>
    Private Sub OnThemeChange()
        SuspendLayout()
        Try
            SetTemplateColor()
            SetSearchBorderColor()
        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Wires up the view toggle control + tooltip and restores the persisted view mode.
    ''' </summary>
    Private Sub InitViewToggle()
        ' The tile panel gets the same separator that RenderCellText splits on, so it parses cell
        ' values the same way.
        Try
            tileNotes.Separator = _sep
            ToolTip1.SetToolTip(lblViewToggle, ChangeLanguageForText("List view") & " / " & ChangeLanguageForText("Grid view"))
            _viewMode = LoadViewMode()
            ApplyViewMode()
        Catch ex As Exception
            LogData("InitViewToggle", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the saved mode. Only "grid", after trimming and lowering case, gives grid view, so "
    ''' Grid " also does. Any other value, a missing value or a read failure falls back to list.
    ''' </summary>
    Private Function LoadViewMode() As String
        Try
            Dim saved As String = NotesModule.OMDB.GetSettingsValue("NotesView", VIEW_LIST, False)
            If Not String.IsNullOrEmpty(saved) AndAlso saved.Trim.ToLower = VIEW_GRID Then Return VIEW_GRID
        Catch ex As Exception
            LogData("LoadViewMode", ex)
        End Try
        Return VIEW_LIST
    End Function

    Private Sub SaveViewMode()
        Try
            NotesModule.OMDB.SaveSettingstoDB("NotesView", _viewMode)
        Catch ex As Exception
            LogData("SaveViewMode", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tiles mirror whichever grid is showing, so in search mode they show the filter results.
    ''' </summary>
    Private Function TileSourceGrid() As DataGridView
        If dgvFilterNotes.Visible Then Return dgvFilterNotes
        Return dgvNotes
    End Function

    ''' <summary>
    ''' Grid view lays the tile panel over the grids, rebuilds it from the source grid, hides the
    ''' older scrollbar overlay, and moves the active overlay scrollbar to the tile panel. List view
    ''' hides the tiles. The toggle is repainted so its highlighted half follows the mode.
    ''' </summary>
    Private Sub ApplyViewMode()
        Try
            If _viewMode = VIEW_GRID Then
                tileNotes.SourceGrid = TileSourceGrid()
                tileNotes.Visible = True
                tileNotes.BringToFront()
                tileNotes.RefreshTiles()
                If lblHideScrollbar.Visible Then lblHideScrollbar.Visible = False
                SuppressSlimScrollBars(True)
            Else
                tileNotes.Visible = False
                SuppressSlimScrollBars(False)
            End If
            lblViewToggle.Invalidate()
        Catch ex As Exception
            LogData("ApplyViewMode", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tiles are rebuilt only while they are visible. ApplyViewMode rebuilds them when grid view is
    ''' shown again.
    ''' </summary>
    Private Sub RefreshTileView()
        Try
            If tileNotes.Visible Then tileNotes.RefreshTiles()
        Catch ex As Exception
            LogData("RefreshTileView", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a capsule outline: a half circle as tall as the rectangle on each end, joined by
    ''' straight edges. For a 48 by 20 rectangle the arcs are 20 pixels across and the top edge runs
    ''' from x+10 to x+38.
    ''' </summary>
    Private Shared Function PillPath(r As Rectangle) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath
        Dim dia As Integer = r.Height
        Dim mid As Integer = r.Height \ 2
        path.AddArc(New Rectangle(r.X, r.Y, dia, dia), 90, 180)
        path.AddLine(r.X + mid, r.Y, r.Right - mid, r.Y)
        path.AddArc(New Rectangle(r.Right - dia, r.Y, dia, dia), 270, 180)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Draws the toggle as a 48 by 20 pill with a list zone from x 5 to 25 and a grid zone from x
    ''' 25 to 45. Only the zone of the current mode is filled.
    ''' </summary>
    Private Sub lblViewToggle_Paint(sender As Object, e As PaintEventArgs) Handles lblViewToggle.Paint
        Try
            e.Graphics.Clear(Template.LEFT_BG_COLOR)
            Dim pill As New Rectangle(2, 3, 48, 20)
            Dim priorSmooth = e.Graphics.SmoothingMode
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using b As New SolidBrush(NotesCardStyle.CardBackColor)
                Using path = PillPath(pill)
                    e.Graphics.FillPath(b, path)
                End Using
            End Using
            Using pen As New Pen(NotesCardStyle.CardBorderColor)
                Using path = PillPath(New Rectangle(pill.X, pill.Y, pill.Width - 1, pill.Height - 1))
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using
            e.Graphics.SmoothingMode = priorSmooth
            DrawViewToggleZone(e.Graphics, New Rectangle(pill.X + 3, pill.Y + 3, 20, 14), False, _viewMode = VIEW_LIST)
            DrawViewToggleZone(e.Graphics, New Rectangle(pill.X + 23, pill.Y + 3, 20, 14), True, _viewMode = VIEW_GRID)
        Catch ex As Exception
            LogData("lblViewToggle_Paint", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The active zone gets a tinted capsule and a stronger ink, chosen for the dark or light
    ''' theme. The icon is a 10 by 10 block placed 5 pixels in and 2 pixels down. Grid view shows
    ''' four 4-pixel squares 6 pixels apart, and list view shows three 10 by 2 bars 4 pixels apart.
    ''' </summary>
    Private Sub DrawViewToggleZone(g As Graphics, zone As Rectangle, isGrid As Boolean, active As Boolean)
        Try
            Dim fg As Color = Template.PLUGIN_FORE_COLOR3
            If active Then
                Dim fill As Color, ink As Color
                If Template.IS_DARK_THEME Then
                    fill = NotesCardStyle.Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, 0.55F)
                    ink = Color.White
                Else
                    fill = NotesCardStyle.Blend(Color.White, Template.SELECT_BLUE_COLOR, 0.18F)
                    ink = NotesCardStyle.Shade(Template.SELECT_BLUE_COLOR, -40)
                End If
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Using b As New SolidBrush(fill)
                    Using path = PillPath(zone)
                        g.FillPath(b, path)
                    End Using
                End Using
                g.SmoothingMode = Drawing2D.SmoothingMode.Default
                fg = ink
            End If

            Using b As New SolidBrush(fg)
                Dim ix As Integer = zone.X + 5
                Dim iy As Integer = zone.Y + 2
                If isGrid Then
                    g.FillRectangle(b, ix, iy, 4, 4)
                    g.FillRectangle(b, ix + 6, iy, 4, 4)
                    g.FillRectangle(b, ix, iy + 6, 4, 4)
                    g.FillRectangle(b, ix + 6, iy + 6, 4, 4)
                Else
                    g.FillRectangle(b, ix, iy, 10, 2)
                    g.FillRectangle(b, ix, iy + 4, 10, 2)
                    g.FillRectangle(b, ix, iy + 8, 10, 2)
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An X of 25 or more is the grid half, which matches where the grid zone is drawn. Clicking
    ''' the active half does nothing. A change is saved before it is applied.
    ''' </summary>
    Private Sub lblViewToggle_MouseDown(sender As Object, e As MouseEventArgs) Handles lblViewToggle.MouseDown
        Try
            Dim newMode As String = VIEW_LIST
            If e.X >= 25 Then newMode = VIEW_GRID
            If newMode = _viewMode Then Exit Sub
            _viewMode = newMode
            SaveViewMode()
            ApplyViewMode()
        Catch ex As Exception
            LogData("lblViewToggle_MouseDown", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Row indexes from the tile panel refer to TileSourceGrid, so the row is selected there before
    ''' the note opens.
    ''' </summary>
    Private Sub tileNotes_TileClicked(rowIndex As Integer, e As MouseEventArgs) Handles tileNotes.TileClicked
        Try
            SelectTileRow(rowIndex)
            displaynote(rowIndex, TileSourceGrid(), False)
        Catch ex As Exception
            LogData("tileNotes_TileClicked", ex)
        End Try
    End Sub
    ''' <summary>
    ''' A negative rowIndex means an empty area, so selection is skipped but the menu still opens.
    ''' </summary>
    Private Sub tileNotes_TileRightClicked(rowIndex As Integer, e As MouseEventArgs) Handles tileNotes.TileRightClicked
        Try
            If rowIndex >= 0 Then SelectTileRow(rowIndex)
            ShowNotesMenuFromTile(rowIndex, e)
        Catch ex As Exception
            LogData("tileNotes_TileRightClicked", ex)
        End Try
    End Sub
    Private Sub tileNotes_TileHovered(rowIndex As Integer) Handles tileNotes.TileHovered
        Try
            NotesToolTip.SetToolTip(tileNotes, String.Empty)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Makes the tile's row the selected and current row of the source grid, which CheckRole and
    ''' the delete, share and sticky handlers read. A failure to set CurrentCell is ignored so that
    ''' the selection still stands. Out-of-range indexes do nothing.
    ''' </summary>
    Private Sub SelectTileRow(rowIndex As Integer)
        Try
            Dim src As DataGridView = TileSourceGrid()
            If rowIndex < 0 OrElse rowIndex >= src.RowCount Then Exit Sub
            src.ClearSelection()
            src.Rows(rowIndex).Selected = True
            Try
                src.CurrentCell = src(0, rowIndex)
            Catch ex As Exception
            End Try
            opacitydeletenote = True
            lblDeleteNote.Image = ChangeOpacity(My.Resources.delete2, 1)
            tileNotes.Invalidate()
        Catch ex As Exception
            LogData("SelectTileRow", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same menu rules as a grid right click. For empty space nothing note-specific is
    ''' usable. For a note, star and sticky take their ticks from the cell and send is enabled;
    ''' delete and share need ownership, and delete alone is allowed for a note's only user with
    ''' role R. _messageid is set for ToggleStarNote.
    ''' </summary>
    Private Sub ShowNotesMenuFromTile(rowIndex As Integer, e As MouseEventArgs)
        Try
            Dim src As DataGridView = TileSourceGrid()
            Dim notesCell As NotesTextAndImageCell = Nothing
            If rowIndex >= 0 AndAlso rowIndex < src.RowCount Then
                notesCell = TryCast(src(0, rowIndex), NotesTextAndImageCell)
            End If
            If notesCell Is Nothing Then
                mnuStarNote.Visible = False
                mnuStickyNote.Visible = False
                mnuSendNotes.Enabled = False
                mnuShareNote.Enabled = False
                mnuDeleteNote.Enabled = False
                mnuNotes.Show(tileNotes, New Point(e.X, e.Y))
                Exit Sub
            End If

            mnuStarNote.Visible = True
            mnuStickyNote.Visible = True
            mnuSendNotes.Enabled = True
            mnuShareNote.Enabled = False
            mnuDeleteNote.Enabled = False
            If CheckRole() Then
                mnuDeleteNote.Enabled = True
                mnuShareNote.Enabled = True
            ElseIf CheckUsersCountAndRoleToDelete() Then
                mnuDeleteNote.Enabled = True
            End If
            mnuStarNote.Checked = notesCell.IsStar
            mnuStickyNote.Checked = notesCell.IsSticky
            _messageid = CType(notesCell, DataGridViewCell).Tag
            mnuNotes.Show(tileNotes, New Point(e.X, e.Y))
        Catch ex As Exception
            LogData("ShowNotesMenuFromTile", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Creates three overlay scrollbars, 13 pixels wide and hidden until needed. The grid bars draw
    ''' over the content, while the tile bar attaches to the panel without that option.
    ''' lblHideScrollbar is kept hidden from here on, because ToggleHideScrollbarControl exits early
    ''' once _slimScrollNotes exists.
    ''' </summary>
    Private Sub InitSlimScrollBars()
        Try
            _slimScrollNotes = New SlimGridScrollBar
            _slimScrollNotes.UseTheme = True
            _slimScrollNotes.AutoHide = True
            _slimScrollNotes.OverlayContent = True
            _slimScrollNotes.BarWidth = 13
            _slimScrollNotes.Attach(dgvNotes)

            _slimScrollFilter = New SlimGridScrollBar
            _slimScrollFilter.UseTheme = True
            _slimScrollFilter.AutoHide = True
            _slimScrollFilter.OverlayContent = True
            _slimScrollFilter.BarWidth = 13
            _slimScrollFilter.Attach(dgvFilterNotes)

            _slimScrollTile = New SlimGridScrollBar
            _slimScrollTile.UseTheme = True
            _slimScrollTile.AutoHide = True
            _slimScrollTile.BarWidth = 13
            _slimScrollTile.AttachPanel(tileNotes)

            lblHideScrollbar.Visible = False
            SuppressSlimScrollBars(_viewMode = VIEW_GRID)
        Catch ex As Exception
            LogData("InitSlimScrollBars", ex)
        End Try
    End Sub
    ''' <summary>
    ''' True means grid view: both grid bars are suppressed and the tile bar is active. False is the
    ''' reverse, so exactly one side is live.
    ''' </summary>
    Private Sub SuppressSlimScrollBars(value As Boolean)
        Try
            If _slimScrollNotes IsNot Nothing Then _slimScrollNotes.Suppressed = value
            If _slimScrollFilter IsNot Nothing Then _slimScrollFilter.Suppressed = value
            If _slimScrollTile IsNot Nothing Then _slimScrollTile.Suppressed = Not value
        Catch ex As Exception
            LogData("SuppressSlimScrollBars", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hovering over either grid or over the overlay label brings the overlay in.
    ''' </summary>
    Private Sub dgvNotes_MouseHover(sender As Object, e As EventArgs) Handles dgvNotes.MouseHover, dgvFilterNotes.MouseHover, lblHideScrollbar.MouseHover
        Try
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MouseLeave also fires when the pointer moves onto a child control such as a scrollbar. The
    ''' overlay is therefore faded out only when the pointer is really outside the visible grid.
    ''' </summary>
    Private Sub dgvNotes_MouseLeave(sender As Object, e As EventArgs) Handles dgvNotes.MouseLeave, dgvFilterNotes.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            If dgv.IsDisposed Then Exit Sub
            Dim p1 As Point = dgv.PointToClient(Cursor.Position)
            Dim w As Integer = dgv.Width
            Dim h As Integer = dgv.Height
            If p1.X <= 0 OrElse p1.X >= w OrElse p1.Y <= 0 OrElse p1.Y >= h Then
                ToggleHideScrollbarControl(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts or redirects the overlay fade. A hide that starts from rest waits 150 ms for its
    ''' first step; all other steps take 50 ms. Showing while the overlay is already visible just
    ''' resets its color and stops any fade. If a fade is already running, only the direction in Tag
    ''' changes and the step count carries on.
    ''' </summary>
    Public Sub StartScrollbarTimer(isShow As Boolean)
        Try
            Dim interval As Short = 50
            If isShow = False AndAlso _scrollbarToggleValue = -1 Then
                interval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Exit Sub
            End If
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Exit Sub
            End If

            _scrollbarTimer = New System.Windows.Forms.Timer
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = interval
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the step index to -1 so the next fade starts from its first step, and drops the
    ''' timer.
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Exit Sub
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            BeginInvoke(New MethodInvoker(AddressOf ScrollbarTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Performs one fade step. The step index walks from 0 to 3 through the alphas 0, 85, 170 and
    ''' 255. Showing uses them in that order, and hiding uses them in reverse (index 3 minus step).
    ''' After the fourth step the label's final visibility is set and the timer ends. The interval
    ''' becomes 50 ms after the first tick.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try
            _scrollbarTimer.Interval = 50
            Dim isShow As Boolean = CType(_scrollbarTimer.Tag, Boolean)
            Dim toggleValue As Short() = New Short() {0, 85, 170, 255}
            Dim last As Short = toggleValue.Length
            _scrollbarToggleValue += 1
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(toggleValue(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else ' start from full to remove scrollbar control
                lblHideScrollbar.BackColor = Color.FromArgb(toggleValue((last - _scrollbarToggleValue) - 1), Template.LEFT_BG_COLOR)
            End If

            If _scrollbarToggleValue >= last - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function GetVisibleGrid() As DataGridView
        Dim dgv As DataGridView = Nothing
        If dgvFilterNotes.Visible Then dgv = dgvFilterNotes Else dgv = dgvNotes
        Return dgv
    End Function
    ''' <summary>
    ''' Once the overlay scrollbars exist, this only keeps lblHideScrollbar hidden. Before that, a
    ''' request made while the grid has no scrollbar hides the label at once. With useTimer False
    ''' the label is set directly, and otherwise the fade timer runs.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(val As Boolean, Optional useTimer As Boolean = True)
        Try
            If _slimScrollNotes IsNot Nothing Then
                If lblHideScrollbar.Visible Then lblHideScrollbar.Visible = False
                Exit Sub
            End If
            Dim dgv As DataGridView = GetVisibleGrid()
            If val AndAlso Not dgv.Controls(1).Visible Then
                'Change from true to false takes time so we manually make it hide
                lblHideScrollbar.Visible = False
            ElseIf useTimer = False Then
                lblHideScrollbar.Visible = val
            Else
                StartScrollbarTimer(val)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs when a grid's vertical scrollbar appears or disappears.
    ''' </summary>
    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            'if scrollbar is visible and grid is not hovered then we need to show flat scrollbar controll
            'If flat scrollbar control is showing then we need to check if the mouse is not hovering on dgv, if not hovering then we need to hide this control
            CheckMouseInsideGrid()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the pointer is outside the visible grid, the label follows the scrollbar: shown when
    ''' the scrollbar is shown and hidden when it is not. When the pointer is inside, the label is
    ''' hidden. Changes here are immediate, without the fade.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            Dim p1 As Point = dgv.PointToClient(Cursor.Position)
            Dim w As Integer = dgv.Width
            Dim h As Integer = dgv.Height
            If p1.X <= 0 OrElse p1.X >= w OrElse p1.Y <= 0 OrElse p1.Y >= h Then
                If dgv.Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not dgv.Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            Else
                If lblHideScrollbar.Visible Then ToggleHideScrollbarControl(False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetSearchBorderColor()
        Try
            If txtSearch.TBox.Focused Then
                pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
            Else
                pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAddNote_MouseHover(sender As Object, e As EventArgs) Handles lblAddNote.MouseHover
        lblAddNote.Image = My.Resources.add2_blue
    End Sub

    Private Sub lblAddNote_MouseLeave(sender As Object, e As EventArgs) Handles lblAddNote.MouseLeave
        lblAddNote.Image = My.Resources.add2
    End Sub

    ''' <summary>
    ''' The hover swap happens only once the icon is at full opacity, so the half-opacity image
    ''' stays until a note is picked.
    ''' </summary>
    Private Sub lblDeleteNote_MouseHover(sender As Object, e As EventArgs) Handles lblDeleteNote.MouseHover
        If opacitydeletenote = True Then
            lblDeleteNote.Image = My.Resources.delete2_blue
        End If
    End Sub

    Private Sub lblDeleteNote_MouseLeave(sender As Object, e As EventArgs) Handles lblDeleteNote.MouseLeave
        If opacitydeletenote = True Then
            lblDeleteNote.Image = My.Resources.delete2
        End If
    End Sub

    Private Sub lblSearch_MouseHover(sender As Object, e As EventArgs) Handles lblSearch.MouseHover
        lblSearch.Image = My.Resources.search2_blue
    End Sub

    Private Sub lblSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblSearch.MouseLeave
        lblSearch.Image = My.Resources.search2
    End Sub
    Private Sub mnuStarNote_Click(sender As Object, e As EventArgs) Handles mnuStarNote.Click
        ToggleStarNote()
    End Sub
    ''' <summary>
    ''' Flips the star of the note in _messageid. A note with more than one user keeps a separate
    ''' star for each user, so the current user's entry is flipped, with an unset value counting as
    ''' unstarred. Otherwise the note's own flag is flipped. The new state is then stored, applied
    ''' to the grids, and sent together with the shared flag, and the tiles are redrawn. A missing
    ''' note ends in the logged exception.
    ''' </summary>
    Public Sub ToggleStarNote()
        Try
            If String.IsNullOrEmpty(_messageid) Then Exit Sub
            Dim notes As OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(_messageid)
            Dim lstnotesuser As List(Of NotesUser) = NotesModule.OMDB.GetNotesUserList(notes.NoteID)
            Dim isStar As Boolean = False
            Dim isSharedNote As Boolean
            If lstnotesuser IsNot Nothing AndAlso lstnotesuser.Count > 1 Then
                Dim objnotesuser As NotesUser = lstnotesuser.Where(Function(u) u.UserID = UserServices.GetCurrentUser.UserId).FirstOrDefault()

                If objnotesuser IsNot Nothing Then
                    If objnotesuser.IsStar.HasValue = False Then
                        objnotesuser.IsStar = False
                    End If
                    isStar = Not objnotesuser.IsStar.Value
                End If
                isSharedNote = True
            Else
                isStar = Not notes.IsStar.Value
                isSharedNote = False
            End If
            SaveStarNotesInDb(NotesModule.OMDB, _messageid, isStar)
            UpdateStarNotesInGrid(_messageid, isStar)
            SendStarNotes(_messageid, isStar, isSharedNote)
            RefreshTileView()
        Catch ex As Exception
            LogData("StarNoteClick", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first row of dgvNotes whose Tag contains the message id. The match is a
    ''' substring test, not equality.
    ''' </summary>
    Private Function GetGridRowByMessageID(messageID As String) As DataGridViewRow
        Try
            Return (From r As DataGridViewRow In dgvNotes.Rows.Cast(Of DataGridViewRow)()
                    Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Tag.Contains(messageID)).FirstOrDefault()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetFilterGridRowByMessageID(messageID As String) As DataGridViewRow
        Try
            ' Returns Nothing while search is not showing, so callers skip the filter grid.
            If dgvFilterNotes.Visible = False Then Return Nothing
            Return (From r As DataGridViewRow In dgvFilterNotes.Rows.Cast(Of DataGridViewRow)()
                    Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Tag.Contains(messageID)).FirstOrDefault()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The change is queued onto the UI thread because this method also handles ChangedStarNote
    ''' events. dgvNotes is re-sorted only when the star actually changed, so starred notes stay
    ''' first. The filter row only has its flag and its painting updated.
    ''' </summary>
    Private Sub UpdateStarNotesInGrid(ByVal messageID As String, ByVal isStar As Boolean)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Dim dgv As DataGridViewRow = GetGridRowByMessageID(messageID)
                                              If dgv IsNot Nothing AndAlso CType(dgvNotes(0, dgv.Index), NotesTextAndImageCell).IsStar <> isStar Then
                                                  CType(dgvNotes(0, dgv.Index), NotesTextAndImageCell).IsStar = isStar
                                                  dgvNotes.Refresh()
                                                  SortNotes(dgvNotes)
                                              End If
                                              dgv = GetFilterGridRowByMessageID(messageID)
                                              If dgv IsNot Nothing AndAlso CType(dgvFilterNotes(0, dgv.Index), NotesTextAndImageCell).IsStar <> isStar Then
                                                  CType(dgvFilterNotes(0, dgv.Index), NotesTextAndImageCell).IsStar = isStar
                                                  dgvFilterNotes.Refresh()
                                              End If
                                              RefreshTileView()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A user count above 1 shows the shared icon. A null list counts as 0.
    ''' </summary>
    Private Sub OnSavedSharedNotes(ByVal messageID As String, isShared As Boolean, shareNotesUsers As List(Of NotesUser))
        Try
            Dim dgv As DataGridViewRow = GetGridRowByMessageID(messageID)
            Dim notescount As Integer = 0
            If shareNotesUsers Is Nothing = False Then
                notescount = shareNotesUsers.Count
            End If
            If dgv IsNot Nothing Then
                CType(dgvNotes(0, dgv.Index), NotesTextAndImageCell).NotesUsersCount = notescount
                dgvNotes.Refresh()
            End If

            dgv = GetFilterGridRowByMessageID(messageID)
            If dgv IsNot Nothing Then
                CType(dgvFilterNotes(0, dgv.Index), NotesTextAndImageCell).NotesUsersCount = notescount
                dgvFilterNotes.Refresh()
            End If
            RefreshTileView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the sticky flag of the current row. If no sticky form is registered in
    ''' Util.StickyNotesForms under the note's key, one is opened; otherwise the open one is closed.
    ''' A new form takes the note's locked state from the database, and ShowSticky(True) runs first
    ''' when STICKY_NOTES_TASK is Nothing. The new state is then ticked in the menu and raised as an
    ''' event with the bare message id.
    ''' </summary>
    Private Sub mnuStickyNote_Click(sender As Object, e As EventArgs) Handles mnuStickyNote.Click
        Try
            Dim messageID As String, isSticky As Boolean = False
            If dgvFilterNotes.Visible Then
                messageID = GetNotesKey(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index).Tag)
                isSticky = CType(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky
                CType(dgvFilterNotes(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky = Not isSticky
                'Update the common var(messageid, isstick)
            Else
                messageID = GetNotesKey(dgvNotes(0, dgvNotes.CurrentRow.Index).Tag)
                isSticky = CType(dgvNotes(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky
                CType(dgvNotes(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky = Not isSticky
            End If
            Dim objStickynotes As StickyNotes = CType(Util.StickyNotesForms(messageID), StickyNotes)
            If objStickynotes Is Nothing Then
                Dim objnotes As OMDB.DTO.Notes = NotesModule.OMDB.GetNoteByMessageID(TrimNotesKey(messageID))
                objStickynotes = New StickyNotes(messageID, False, objnotes.IsLockedStickyNotes.Value, "")
                If STICKY_NOTES_TASK Is Nothing Then ShowSticky(True)
                objStickynotes.Show()
                objStickynotes.BringToFront()
            Else
                objStickynotes.CloseStickyNotes(False, True)
            End If

            mnuStickyNote.Checked = Not isSticky
            EventHandlers.RaiseCheckedStickyNote(TrimNotesKey(messageID), mnuStickyNote.Checked)
            RefreshTileView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
