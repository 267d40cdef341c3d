' Keeps a list panel of notes: note records are read from the local database into an owner-drawn
' grid, copied into a second filter grid while the user searches, and kept in step with note tabs,
' sticky windows and star and share changes arriving through shared events. Sync and migration run
' on thread-pool threads and reach the grids through Invoke or BeginInvoke. Each row has one
' NotesTextAndImageCell whose Tag holds the note's message ID, and that Tag is how rows are found,
' opened, deleted and starred. The constructor sets icons, Initiate sets the folder and base-class
' handlers, Load builds the columns and fills the grid, and FormClosed removes the handlers again.
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.IO
Imports BELREDOR.OMDB
Imports BELREDOR.User.UserServices
Imports BELREDOR.Common.Func
Imports OM.Packet


''' <summary>
''' Inherits the plugin List base, which supplies _rootPath and the SearchOpen, SearchKey, FocusList
''' and HideTitle events this form subscribes to.
''' </summary>
Public Class frmNotes
    Inherits BELREDOR.Plugin.List
    ''' <summary>
    ''' Folder under the plugin root that holds note files ending in "nte"; it is set in Initiate
    ''' and only read by MoveNotesFolderToDB.
    ''' </summary>
    Dim _notesPath As String
    Public fSelectUsers As SelectedUsersMaster
    ''' <summary>
    ''' Joins the title and the preview inside each cell's Value; RenderCellText and ChangeToolTip
    ''' split on it, so the value written in AddNotesToGrid and EditNotesToGrid must keep this exact
    ''' separator.
    ''' </summary>
    Dim _sep As String = ">D>"
    ''' <summary>
    ''' Row index of the last hovered or right-clicked row; the right-click handlers put it back to
    ''' -1 once they have selected that row.
    ''' </summary>
    Dim _rindex As Integer = -1
    ''' <summary>
    ''' Becomes True once a note has been opened or right-clicked; the delete label only swaps its
    ''' hover images while this is True, so the half-opacity image set in Initiate stays until then.
    ''' </summary>
    Dim opacitydeletenote As Boolean = False
    Dim _scrollbarTimer As Timer
    ''' <summary>
    ''' Step counter for the fade animation; -1 means idle, and ScrollbarTimerElapsed increments it
    ''' before use so the first tick reads step 0.
    ''' </summary>
    Dim _scrollbarToggleValue As Int16 = -1
    ''' <summary>
    ''' Together with the next field, remembers the first Ctrl+N press so a second press within 600
    ''' ms can be told apart from a single one.
    ''' </summary>
    Dim _parentPluginKey As Keys
    Dim _parentPluginKeyTime As DateTime
    ''' <summary>
    ''' Message ID of the row last right-clicked in either grid; ToggleStarNote reads it and does
    ''' nothing while it is empty.
    ''' </summary>
    Dim _messageid As String = ""
    ''' <summary>
    ''' Both fonts are reused by every paint call instead of being created per cell, and they are
    ''' disposed in FormClosed, so no painting may happen after close.
    ''' </summary>
    Dim _cellHeadFont As New Font("Segoe UI", 12, FontStyle.Regular)
    Dim _cellSubFont As New Font("Segoe UI", 9, FontStyle.Regular)


#Region " FORM LOAD "
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DoubleBuffered = True
        ' Every cell is drawn by hand in RenderCellText, so both grids are double buffered to keep
        ' repaints from flickering while hovering and fading.
        BELREDOR.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
        BELREDOR.Common.Moddoublebuffer.DoubleBuffered(Me.dgvNotes)
        BELREDOR.Common.Moddoublebuffer.DoubleBuffered(Me.dgvFilterNotes)


        ' Plugin metadata read by the host for its tab strip; PluginName copies Name, so both read
        ' "Notes".
        MyBase.ToolTipText = "Notes"
        MyBase.Icon = My.Resources.notes_unsel_light
        MyBase.DarkIcon = My.Resources.notes_unsel
        MyBase.SelectedIcon = My.Resources.notes_sel
        MyBase.Name = "Notes"
        MyBase.PluginName = MyBase.Name
    End Sub
    ''' <summary>
    ''' Handles List.HideTitle. With the right-side plugin layout the titles are hidden and the
    ''' search panel is pinned open at 40 px, the height the rest of this class treats as "search
    ''' open" (40 or more).
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                Me.lblNotes.Visible = False
                Me.lblSearch.Visible = False
                Me.pnlSearchNote.Height = 40

                txtSearch.Focus()
            Else
                Me.lblSearch.Visible = True
                Me.lblNotes.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handlers come off first so no shared event can reach the grid after it is disposed; then the
    ''' grid, the fade timer and the two cached fonts are released.
    ''' </summary>
    Private Sub frmNotes_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveControlsHandler()
            Me.dgvNotes.Dispose()
            Me.EndScrollbarTimer()
            _cellHeadFont.Dispose()
            _cellSubFont.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the notes folder path, hooks the base-class search and focus events (undone in
    ''' RemoveControlsHandler) and creates the folder so the later migration can list it even on a
    ''' first run.
    ''' </summary>
    Private Sub frmNotes_Initiate() Handles Me.Initiate
        Me._notesPath = Path.Combine(MyBase._rootPath, "Notes")

        AddHandler MyBase.SearchOpen, AddressOf OnSearchOpen
        AddHandler MyBase.SearchKey, AddressOf OnsearchKey
        AddHandler MyBase.FocusList, AddressOf OnFocusList

        ' Built-in cell tooltips are switched off so only NotesToolTip, filled by ChangeToolTip,
        ' appears.
        ToggleToolTip(False)
        CreateDir(Me._notesPath)
        _host.ChangeUnreadMailCount()


        opacitydeletenote = False
        ' The delete icon starts at half opacity and only becomes fully opaque once displaynote or
        ' a right-click picks a note.
        lblDeleteNote.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 0.5)

    End Sub

    ''' <summary>
    ''' Queues ReloadNotes on the thread pool so the server sync it may run does not block the UI;
    ''' nothing is queued once the form is disposed.
    ''' </summary>
    Public Sub OnSyncList()
        Try
            If IsDisposed Then Return
            Threading.ThreadPool.QueueUserWorkItem(Sub() ReloadNotes())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised when a sync finishes; hides the sync indicator on the UI thread.
    ''' </summary>
    Private Sub OnSyncCompleted()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ToggleSyncStatus(False)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSearch()
        Try
        Catch
        End Try
    End Sub

    Private Sub lblAddNote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAddNote.Click
        addnote()
    End Sub
    ''' <summary>
    ''' A note being written is kept in the host's NotesCollection under the key "NewNote", so a
    ''' second request brings that window forward instead of opening another; which activation call
    ''' is used depends on _defaultView. Exceptions are swallowed without logging.
    ''' </summary>
    Private Sub addnote()
        Try
            HideSearchBox()
            Dim frm As frmAddNote
            Dim kkey As String = "NewNote"

            If _host.NotesCollection.ContainsKey(kkey) = True Then
                If _defaultView = False Then
                    SetActiveWindow(kkey)
                Else
                    frm = _host.NotesCollection.Item(kkey)
                    SetDetailActiveWindow(kkey)

                End If

                Exit Sub
            End If

            ' No draft is open yet, so a fresh editor is shown in the detail area, which is
            ' expected to register itself under the "NewNote" key.
            frm = New frmAddNote
            ShowDetailScreen(frm, False)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Nothing is translated when no language is loaded; each menu caption gets a leading "&amp;"
    ''' so its first letter becomes the access key.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount = 0 Then
                Exit Sub
            End If
            Me.lblNotes.Text = ChangeLanguageForText("Notes")
            Me.mnuSendNotes.Text = "&" & ChangeLanguageForText("Send to...")
            Me.mnuNewNote.Text = "&" & ChangeLanguageForText("New Note")
            Me.mnuDeleteNote.Text = "&" & ChangeLanguageForText("Delete Note")
            Me.mnuShareNote.Text = "&" & ChangeLanguageForText("Share Note...")
            Me.mnuSyncNote.Text = "&" & ChangeLanguageForText("Sync Note")
            Me.mnuStickyNote.Text = "&" & ChangeLanguageForText("Sticky Note")
            Me.mnuStarNote.Text = "&" & ChangeLanguageForText("Star Note")

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The search panel starts collapsed at height 0. Each grid gets one fill-width text-and-image
    ''' column at index 0, which every lookup in this class reads as Item(0, row). Existing database
    ''' notes are shown first, then the folder migration starts on the thread pool and reloads the
    ''' list when it is done.
    ''' </summary>
    Private Sub frmNotes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.pnlSearchNote.Height = 0

            txtSearch.WaterMarkText = "Search Notes"

            ChangeLanguage()

            Me.dgvNotes.AllowUserToAddRows = False
            Me.dgvFilterNotes.AllowUserToAddRows = False
            Me.dgvNotes.Tag = "N"
            Me.dgvNotes.CellBorderStyle = DataGridViewCellBorderStyle.None
            Me.dgvNotes.AllowUserToAddRows = False
            Dim tacn As New TextAndImageColumn(TextAndImageType.TextDisplayImage)
            tacn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            tacn.ReadOnly = True
            tacn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' Inserted at index 0 because all cell access, the comparer and the paint code read
            ' column 0.
            Me.dgvNotes.Columns.Insert(0, tacn)

            Me.dgvNotes.AllowUserToAddRows = False
            ' Runs before the migration so notes already in the database appear at once; the
            ' migration later calls ReloadNotes, which rebuilds the grid.
            LoadNotes()
            ThreadMoveNotesFolderToDB()
            Me.dgvFilterNotes.Tag = "N"
            Me.dgvFilterNotes.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            Dim filtertacn As New TextAndImageColumn(TextAndImageType.TextDisplayImage)
            filtertacn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            filtertacn.ReadOnly = True
            filtertacn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.dgvFilterNotes.Columns.Insert(0, filtertacn)
            Me.dgvFilterNotes.AllowUserToAddRows = False
            ' Send, delete and share stay disabled until a right-click on a row enables them
            ' according to the user's role on that note.
            Me.mnuSendNotes.Enabled = False
            Me.mnuDeleteNote.Enabled = False
            Me.mnuShareNote.Enabled = False
            SetTemplateColor()
            AddControlsHandler()

            ToolTip1.SetToolTip(Me.lblAddNote, ChangeLanguageForText("New Note") & " " & "Ctrl+N+N")
            ToolTip1.SetToolTip(Me.lblSearch, ChangeLanguageForText("Search Note"))
            ToolTip1.SetToolTip(Me.lblDeleteNote, ChangeLanguageForText("Delete Note"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the current theme colours. Selection back colour equals the normal background, so
    ''' the background painting done in CellPainting makes selected rows look the same as the rest.
    ''' </summary>
    Private Sub SetTemplateColor()
        ' SuspendLayout sits outside the Try and ResumeLayout after it, so layout always resumes
        ' even when one of the colour assignments throws.
        Me.SuspendLayout()
        Try
            Me.pnlTop.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.pnlSearchNote.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterNotes.BackgroundColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterNotes.GridColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterNotes.DefaultCellStyle.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterNotes.DefaultCellStyle.SelectionBackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvNotes.BackgroundColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvNotes.DefaultCellStyle.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.dgvNotes.DefaultCellStyle.SelectionBackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.lblHideScrollbar.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
            Me.pnlSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            Me.txtSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_COLOR
            Me.txtSearch.TBox.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_COLOR
            Me.txtSearch.TPanel.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_COLOR
            Me.txtSearch.ForeColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_FORE_COLOR
            Me.lblCloseSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_COLOR
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Runs the folder migration off the UI thread; it is not queued once the form is disposed.
    ''' </summary>
    Private Sub ThreadMoveNotesFolderToDB()
        Try
            If IsDisposed Then Return
            Threading.ThreadPool.QueueUserWorkItem(Sub() MoveNotesFolderToDB())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread. Every file whose name ends in "nte" is read whole and split on
    ''' "&lt;D&lt;": the first part becomes the title and the second the description. Empty files
    ''' and files with no separator are skipped by the import loop. Each imported note is stored
    ''' through omdb.AddNote and added to the grid on the UI thread; the second loop then deletes
    ''' every "nte" file, and finally message IDs are updated and a full reload runs.
    ''' </summary>
    Private Sub MoveNotesFolderToDB()
        '''''''''''''' move the notes file from notes folder to database ''''''''''''''
        Try
            If IsDisposed Then Return
            Dim testDirInfo As New System.IO.DirectoryInfo(_notesPath)
            Dim testfilesInfo As System.IO.FileInfo() = testDirInfo.GetFiles()

            For Each file As FileInfo In testfilesInfo
                ' A file name shorter than three characters makes Substring throw, which ends the
                ' whole pass in the Catch before any file is deleted.
                If file.Name.Substring(file.Name.Length - 3, 3) = "nte" Then
                    If System.IO.File.Exists(file.FullName) = True Then
                        Dim title As String
                        Dim description As String
                        Using objReader As System.IO.StreamReader = System.IO.File.OpenText(file.FullName)
                            Dim allText As String = objReader.ReadToEnd()
                            If String.IsNullOrEmpty(allText) Then
                                Continue For
                            End If
                            ' For a file holding "Shopping<D<milk, eggs" the title is "Shopping"
                            ' and the description "milk, eggs"; any text after a second separator
                            ' is dropped.
                            Dim vals() As String = Split(allText, "<D<")
                            If vals.Length <= 1 Then
                                Continue For
                            End If
                            title = vals(0)
                            description = vals(1)
                        End Using

                        Dim note As New BELREDOR.OMDB.DTO.Notes
                        note.Title = title
                        note.Description = description
                        note.LastModifiedDate = Now
                        note.LastModifiedBy = GetCurrentUser.UserId
                        note.IsDeleted = False
                        ' Each imported note gets Revision -1 and a newly generated message ID,
                        ' and AddNote returns the database NoteID stored back on the object.
                        note.Revision = -1
                        note.UserID = GetCurrentUser.UserId
                        note.MessageID = GetUniqueAlphaNumericID()
                        note.NoteID = omdb.AddNote(note)
                        ' Invoke blocks this worker until the UI thread has added the row; passing
                        ' the current RowCount as the index appends the row at the end, which
                        ' AddNotesToGrid requires.
                        Me.Invoke(New MethodInvoker(Sub() AddNotesToGrid(title, description, dgvNotes.RowCount, note.MessageID, , note.IsStickyNotes, , False, , note.IsStar)))
                    End If
                End If
            Next
            ' Files are deleted only after the import loop has finished, so a failure during
            ' import leaves every file on disk for the next run.
            For Each file As FileInfo In testfilesInfo
                If file.Name.Substring(file.Name.Length - 3, 3) = "nte" Then
                    DeleteFile(file.FullName)
                End If
            Next
            ' After the database has been updated for the current user, ReloadNotes syncs with the
            ' server and rebuilds the grid, unless the form was closed meanwhile.
            omdb.UpdateMessageIdForNotes(GetCurrentUser.UserId)

            If IsDisposed Then Return
            ReloadNotes()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " GRID "

    ''' <summary>
    ''' Called on thread-pool threads from OnSyncList and MoveNotesFolderToDB, and does nothing
    ''' until the form handle exists. A new user with an empty notes table gets a request for notes
    ''' as a file instead of a sync, and the method returns there. With an ApiSyncServer the sync
    ''' runs here on the calling thread; with any other sync server the server's own threaded sync
    ''' is started.
    ''' </summary>
    Public Sub ReloadNotes()
        If Me.Created Then
            Try
                ToggleSyncStatus(True)
                ' The new-user flag is cleared before the count check, so this branch is taken at
                ' most once per flag set.
                If ModCommon.AM_NEW_USER Then
                    AM_NEW_USER = False
                    If omdb.GetNotesCount = 0 Then
                        Actions.RequestNotesAsFile()
                        Exit Sub
                    End If
                End If
                ' Shared notes are synced first and own notes second; the grid is rebuilt only
                ' when the own-notes sync reports something new or the shared sync succeeded, and
                ' the indicator is hidden either way.
                If ISYNC_SERVER.GetType.Equals(GetType(ApiSyncServer)) Then
                    Dim syncArg As New SyncArg With {
                        .PluginHost = PLUGIN_HOST,
                        .PluginID = PLUGIN_ID,
                        .DBPath = OM_DB_PATH
                    }
                    Dim alreadyDeletedSharedNotes = ISYNC_SERVER.SynchronizeSharedNotesWithServer(syncArg)
                    Dim anythingNew As Boolean = ISYNC_SERVER.SynchronizeNotesWithServer(syncArg)
                    If anythingNew Or (alreadyDeletedSharedNotes IsNot Nothing AndAlso alreadyDeletedSharedNotes.Success) Then
                        ThreadReloadNotes(alreadyDeletedSharedNotes)
                    End If

                    ToggleSyncStatus(False)
                Else
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(NotesModule.PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, -1)
                End If

            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Also handles the ReloadNotes event, which may come from any thread, so the rebuild is posted
    ''' with BeginInvoke. A Nothing argument passes Nothing as the modified list, which LoadNotes
    ''' treats like an empty string.
    ''' </summary>
    Public Sub ThreadReloadNotes(ByVal resultArgNotes As SharedNotesResultArg)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 If Me.Created Then
                                                     LoadNotes(resultArgNotes?.ModifiedNotes)
                                                 End If

                                                 ToggleSyncStatus(False)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears and rebuilds the main grid from omdb.GetNotesList for the current user, sorts it,
    ''' closes any open note tab or sticky window whose note is no longer in the list, and reselects
    ''' the row of the active window. The comma-separated modifiedNotes text is split into an array
    ''' and handed to AddNotesToGrid for each row.
    ''' </summary>
    Private Sub LoadNotes(Optional ByVal modifiedNotes As String = "")
        If Me.Created Then
            Try
                Dim notesList As List(Of BELREDOR.OMDB.DTO.Notes)
                If dgvNotes.Rows.Count > 0 Then
                    dgvNotes.Rows.Clear()
                End If
                Dim array() As String = Nothing
                dgvNotes.ClearSelection()

                If String.IsNullOrEmpty(modifiedNotes) = False Then     ''''' insert/delete shared items if needed ''''
                    array = modifiedNotes.Split(",")
                End If
                Dim currentUser = GetCurrentUser()
                notesList = omdb.GetNotesList(currentUser.UserId, "", currentUser.Name)
                If notesList IsNot Nothing Then
                    For Each note In notesList
                        AddNotesToGrid(note.Title, note.Description, dgvNotes.RowCount, note.MessageID, array, note.IsStickyNotes, note.LastModifiedDate, , note.RemoteServerID, note.IsStar)
                    Next
                End If
                ' Rows arrive in database order, so the comparer is applied once after all rows
                ' are in.
                SortNotes(Me.dgvNotes)
                dgvNotes.ClearSelection()
                If _host.NotesCollection.Count > 0 Then
                    ' Keys are copied to an array first because entries are removed from the
                    ' collection inside the loop, which would break an enumeration of the live key
                    ' collection.
                    Dim a(_host.NotesCollection.Keys.Count - 1) As String
                    _host.NotesCollection.Keys.CopyTo(a, 0)
                    For Each key In a
                        ' TrimNotesKey turns a collection key into the message ID compared against
                        ' the list; when the list is Nothing every open note window is closed.
                        If notesList Is Nothing OrElse notesList.Where(Function(n) n.MessageID = TrimNotesKey(key)).Count <= 0 Then '' close notes which no longer exist
                            _host.CloseTab(key, False)
                            StickyHelper.CloseStickyForms(key)
                            _host.NotesCollection.Remove(key)
                        End If
                    Next
                End If
                ' Keeps the highlighted row in step with whichever note window the host reports as
                ' active.
                SelectActiveRow()
            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Counts the starred rows of the main grid; callers use it as the insert position so an
    ''' unstarred note lands just after the starred block, e.g. 3 starred rows give index 3.
    ''' </summary>
    Private Function GetStarNotesCount() As Integer
        Try
            Dim starCount As Integer = 0
            For Each row As DataGridViewRow In Me.dgvNotes.Rows
                If CType(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).IsStar Then
                    starCount += 1
                End If
            Next
            Return starCount
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Appends one row and styles it. notesc must be the index of the new row (callers pass
    ''' RowCount before the add), because all styling after Rows.Add addresses row notesc rather
    ''' than the returned index. The cell Value is the converted title, the separator and up to 60
    ''' characters of the description with HTML tags removed; NotesTitle receives the full
    ''' description, not the title, and search and the comparer's tie-break read it. Returns False
    ''' after logging any exception.
    ''' </summary>
    Public Function AddNotesToGrid(ByVal title As String, ByVal notesdetail As String, ByVal notesc As Int32, ByVal notesid As String, Optional ByVal aModifiedNotes() As String = Nothing, Optional ByVal isstickynotes As Boolean = False, Optional ByVal lastmodifieddate As Date = Nothing, Optional ByVal newnote As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional ByVal isstarnote As Boolean = False) As Boolean
        Try
            Dim options As String() = {ModCommon.ConvertToNoSubject(title) & _sep & ModCommon.ConvertToNoDetails(Mid((HtmlHelper.RemoveHTMLTag(notesdetail)), 1, 60))}
            Dim newRow As Integer = dgvNotes.Rows.Add(options)
            ' A new font object is created for every row added.
            Dim stylefont As New Font("Trebuchet MS", 9, FontStyle.Regular)
            dgvNotes.Rows(notesc).Height = 60
            Me.dgvNotes.Item(0, notesc).ReadOnly = True
            Me.dgvNotes.Item(0, notesc).Style.ForeColor = Color.FromArgb(72, 113, 248)
            Me.dgvNotes.Item(0, notesc).Style.Font = stylefont
            DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).NotesTitle = notesdetail
            Me.dgvNotes.Rows(notesc).Selected = False
            Me.dgvNotes.Item(0, notesc).Tag = notesid

            ' For a shared note (more than one user entry) the star flag comes from the current
            ' user's own entry and overrides isstarnote; a missing entry or a Nothing IsStar
            ' counts as not starred.
            Dim noteid = OMDB.GetNoteidByMessageID(notesid)
            Dim notesusers = OMDB.GetNotesUserList(noteid)
            If notesusers IsNot Nothing AndAlso notesusers.Count > 1 Then               '''''for shared notes
                Dim oprole = notesusers.Where(Function(u) u.UserID = GetCurrentUser.UserId).FirstOrDefault
                If oprole?.IsStar.GetValueOrDefault(False) Then
                    isstarnote = True
                Else
                    isstarnote = False
                End If
            End If
            DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).IsStar = isstarnote
            ' The user count drives the share icon in RenderCellText, which draws it only when the
            ' count is above 1.
            DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).NotesUsersCount = If(notesusers IsNot Nothing, notesusers.Count, 0)
            DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).LastModifiedDate = lastmodifieddate
            DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).Stickynotes = isstickynotes
            DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).RemoteServerID = remoteServerID

            ' Only a newly written note is moved; an unstarred one goes to the top of the
            ' unstarred block and a starred one to the very top, matching the comparer's order
            ' without a full sort.
            If newnote Then
                If DirectCast(Me.dgvNotes.Item(0, notesc), NotesTextAndImageCell).IsStar = False Then     '''''''' move the note after star notes
                    Dim starcount As Integer = GetStarNotesCount()
                    MoveRowToTop(notesc, starcount)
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
    ''' Wraps text for a tooltip at about 70 characters: words are appended with a trailing space
    ''' and the line is flushed with a line break as soon as it passes 70 characters. A leftover
    ''' tail under 8 characters is joined to the previous line by cutting the last two characters
    ''' (the line break). E.g. a 72-character first line followed by "ok" gives that line and "ok "
    ''' on one line. Returns the input unchanged if splitting fails.
    ''' </summary>
    Friend Function SplitToolTip(ByVal strOrig As String) As String
        Try

            Dim SearchChar As String = " "
            Dim BreakAfter As String = vbNewLine

            Dim ToolTipWord As String
            Dim LineData As String = String.Empty
            Dim TotalToolTip As String = String.Empty

            Try
                ' Splits on single spaces, so runs of spaces produce empty words that still add
                ' one space each.
                Dim vals() As String = strOrig.Split(CType(SearchChar, Char))
                For Each ToolTipWord In vals
                    LineData = LineData + ToolTipWord + SearchChar
                    If Len(LineData) > 70 Then
                        TotalToolTip = TotalToolTip + LineData + BreakAfter
                        LineData = String.Empty
                    End If
                Next
                If Len(LineData) < 8 Then
                    If TotalToolTip.Equals("") = False Then
                        TotalToolTip = TotalToolTip.Substring(0, TotalToolTip.Length - 2)
                    End If
                End If
                Return TotalToolTip + LineData
            Catch ex As Exception
                LogData(ex)
                Return strOrig
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the filter grid from the rows already in the main grid, not from the database. A
    ''' row matches when its display value or its NotesTitle (the full description) contains str,
    ''' ignoring case, and all cell properties and the message ID Tag are copied across. arrnum
    ''' always holds the index the next added row will get.
    ''' </summary>
    Public Sub AddFilterNotesToGrid(ByVal str As String)
        Try
            Dim row As DataGridViewRow
            Me.dgvFilterNotes.Rows.Clear()
            Dim arrnum As Int32 = Me.dgvFilterNotes.RowCount

            For Each row In Me.dgvNotes.Rows
                If Me.dgvNotes.Item(0, row.Index).Value.ToString.ToLower().Contains(str.ToLower()) OrElse DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).NotesTitle.ToString.ToLower.Contains(str.ToLower) Then

                    Me.dgvFilterNotes.Rows.Add(Me.dgvNotes.Item(0, row.Index).Value)
                    Dim stylefont As New Font("Trebuchet MS", 9, FontStyle.Regular)
                    Me.dgvFilterNotes.Rows(arrnum).Height = 60
                    Me.dgvFilterNotes.Item(0, arrnum).ReadOnly = True
                    Me.dgvFilterNotes.Item(0, arrnum).Style.ForeColor = Color.FromArgb(72, 113, 248)
                    Me.dgvFilterNotes.Item(0, arrnum).Style.Font = stylefont
                    Me.dgvFilterNotes.Rows(arrnum).Selected = False
                    DirectCast(Me.dgvFilterNotes.Item(0, arrnum), NotesTextAndImageCell).IsStar = DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).IsStar
                    DirectCast(Me.dgvFilterNotes.Item(0, arrnum), NotesTextAndImageCell).NotesUsersCount = DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).NotesUsersCount
                    DirectCast(Me.dgvFilterNotes.Item(0, arrnum), NotesTextAndImageCell).LastModifiedDate = DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).LastModifiedDate
                    DirectCast(Me.dgvFilterNotes.Item(0, arrnum), NotesTextAndImageCell).NotesTitle = DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).NotesTitle
                    Me.dgvFilterNotes.Item(0, arrnum).Tag = "Notes"
                    DirectCast(Me.dgvFilterNotes.Item(0, arrnum), NotesTextAndImageCell).Stickynotes = DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).Stickynotes
                    DirectCast(Me.dgvFilterNotes.Item(0, arrnum), NotesTextAndImageCell).RemoteServerID = DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).RemoteServerID
                    ' The Tag is set to "Notes" first and then replaced by the source row's
                    ' message ID, which is what every later lookup reads.
                    Me.dgvFilterNotes.Item(0, arrnum).Tag = Me.dgvNotes.Item(0, row.Index).Tag
                    arrnum = Me.dgvFilterNotes.RowCount
                End If
            Next
            ' The first match is selected so Enter, the Down key and OnSearchOpen have a row to
            ' act on.
            If Me.dgvFilterNotes.RowCount > 0 Then
                SortNotes(Me.dgvFilterNotes)
                Me.dgvFilterNotes.Item(0, 0).Selected = True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts with CDataGridViewComparer: starred first, then newest first.
    ''' </summary>
    Public Sub SortNotes(ByVal dgv As DataGridView)
        dgv.Sort(New CDataGridViewComparer(0, False))
    End Sub

    ''' <summary>
    ''' fileName is the message ID matched against each row's Tag. The visible filter row gets the
    ''' new text first, then the main grid row is updated and moved to the top of its star group, so
    ''' the most recently edited note comes first. Nothing happens to the main grid when the ID is
    ''' not found.
    ''' </summary>
    Public Sub EditNotesToGrid(ByVal title As String, ByVal details As String, ByVal fileName As String)
        Try
            If Me.dgvFilterNotes.Visible Then
                Dim index As Int16 = GetRowIndex(fileName, Me.dgvFilterNotes)
                If index > -1 Then
                    Me.dgvFilterNotes.Item(0, index).Value = ModCommon.ConvertToNoSubject(title) & _sep & ModCommon.ConvertToNoDetails(HtmlHelper.RemoveHTMLTag(details))
                    Me.dgvFilterNotes.Rows(index).Selected = True
                    Me.dgvFilterNotes.Refresh()
                End If
            End If
            Dim indexNotes As Int32 = GetRowIndex(fileName, Me.dgvNotes)
            If indexNotes = -1 Then Exit Sub
            Me.dgvNotes.Item(0, indexNotes).Value = ModCommon.ConvertToNoSubject(title) & _sep & ModCommon.ConvertToNoDetails(HtmlHelper.RemoveHTMLTag(details))
            If DirectCast(Me.dgvNotes.Item(0, indexNotes), NotesTextAndImageCell).IsStar = False Then
                Dim starcount As Integer = GetStarNotesCount()
                MoveRowToTop(indexNotes, starcount)
            Else
                MoveRowToTop(indexNotes, 0)
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The active window key is reduced to a message ID by TrimNotesKey; with no active window
    ''' nothing is selected.
    ''' </summary>
    Private Sub SelectActiveRow()
        Try
            Dim key As String = TrimNotesKey(PLUGIN_HOST.GetActiveWindowKey())
            If String.IsNullOrEmpty(key) Then Exit Sub
            SelectRow(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Also handles the SelectTab event; selects the main-grid row whose Tag equals key and
    ''' repaints.
    ''' </summary>
    Private Sub SelectRow(ByVal key As String)
        Try
            Dim rowindex As Int16 = GetRowIndex(key, Me.dgvNotes)
            If rowindex > -1 Then
                Me.dgvNotes.Rows.Item(rowindex).Selected = True
                Me.dgvNotes.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the ClosedTab and UnselectTab events; repaints only when the row was actually
    ''' selected.
    ''' </summary>
    Private Sub UnselectRow(ByVal key As String)
        Try
            Dim rowindex As Int16 = GetRowIndex(key, Me.dgvNotes)
            If rowindex > -1 Then
                If Me.dgvNotes.Rows.Item(rowindex).Selected = True Then
                    Me.dgvNotes.Rows.Item(rowindex).Selected = False
                    Me.dgvNotes.Refresh()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the search box direction from its text through CheckRTL and returns when it is already
    ''' right. Changing RightToLeft can leave text selected, so when nothing was selected before the
    ''' change the selection is cleared again.
    ''' </summary>
    Private Sub ChecktextboxRTL(ByVal txtbox As FlatTextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim tmpRightToLeft As System.Windows.Forms.RightToLeft = ModCommon.CheckRTL(txtbox.TBox.Text, isFullRTL)
            If txtbox.TBox.RightToLeft = tmpRightToLeft Then
                Return
            Else
                Dim length As Int16 = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = tmpRightToLeft
                If length = 0 Then
                    If txtbox.TBox.SelectionLength > 0 Then
                        txtbox.TBox.SelectionLength = 0
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Removes the row and inserts it at insertindex, then selects it. insertindex counts positions
    ''' after the removal, e.g. with 2 starred rows an unstarred row at index 5 ends up at index 2.
    ''' </summary>
    Private Function MoveRowToTop(ByVal rowindex As Int32, ByVal insertindex As Int32)
        Try
            Dim rowToMove As DataGridViewRow = Me.dgvNotes.Rows(rowindex)
            Me.dgvNotes.Rows.Remove(rowToMove)
            Me.dgvNotes.Rows.Insert(insertindex, rowToMove)
            Me.dgvNotes.Rows(insertindex).Selected = True
            Me.dgvNotes.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Linear scan comparing each row's Tag to fName; returns the first match or -1. A row whose
    ''' Tag is Nothing makes Equals throw, which is logged and also ends in -1.
    ''' </summary>
    Private Function GetRowIndex(ByVal fName As String, ByVal dgv As DataGridView) As Int16
        Try
            For Each row As DataGridViewRow In dgv.Rows
                If dgv.Item(0, row.Index).Tag.Equals(fName) Then
                    Return row.Index
                End If
            Next
        Catch ex As Exception
            LogData("GetRowIndex", ex)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Draws a note cell by hand: the trimmed title in the 12 pt font on the first line, and the
    ''' trimmed preview in the 9 pt font 25 px lower in a box 32 px high, where word break allows
    ''' about two lines. Each string gets right-to-left flags on its own when it is RTL text. Widths
    ''' leave 45 and 75 px on the right for the icons, drawn 17×17 at 20 px from the top: share at
    ''' 32 px from the right edge, star at 52 px when the share icon is there and at 32 px
    ''' otherwise. A value without the separator throws on index 1, which is logged, leaving only
    ''' the background.
    ''' </summary>
    Private Sub RenderCellText(ByVal dgv As DataGridView, ByVal color1 As Color, ByVal color2 As Color, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)
        Try

            Dim formattedValue As String = e.FormattedValue.ToString
            Dim textlen As Integer = formattedValue.Length
            Dim msgid As String = String.Empty
            Dim notesname As String = String.Empty
            notesname = Split(formattedValue, _sep)(0)
            Dim _HeadFont As Font = _cellHeadFont
            Dim _SubFont As Font = _cellSubFont

            Dim _FFlags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
            Dim _FFlagsmsg As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
            Dim cell As NotesTextAndImageCell = CType(dgv.Item(e.ColumnIndex, e.RowIndex), NotesTextAndImageCell)
            Dim cellPadding As Integer = 10

            Dim msgbody As String = Split(formattedValue, _sep)(1)
            msgbody = msgbody.Trim()
            Dim txtPoint As New Point(e.CellBounds.X + cellPadding, e.CellBounds.Y)
            Dim str As String = formattedValue.Replace("&amp;", "&").Replace("&nbsp;", " ")
            notesname = notesname.Trim

            Dim titlesize As Size = TextRenderer.MeasureText(notesname, _HeadFont)
            Dim msgsize As Size = TextRenderer.MeasureText(msgbody, _SubFont)
            Dim msgPoint As New Point(txtPoint.X, txtPoint.Y + 25)
            ' txtPoint.X is already the cell's left edge plus 10 px padding, so the title box ends
            ' 45 px short of the grid width measured from that point.
            Dim rect As Rectangle = New Rectangle(txtPoint.X, txtPoint.Y, dgv.Width - txtPoint.X - 45, titlesize.Height)

            If Func.IsRTL(notesname) Then
                _FFlags = _FFlags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right

            End If
            TextRenderer.DrawText(e.Graphics, notesname, _HeadFont, rect, BELREDOR.Common.Template.ROW_SEL_FORE_COLOR, Color.Transparent, _FFlags)

            Dim rect2 = New Rectangle(msgPoint.X, msgPoint.Y, dgv.Width - txtPoint.X - 75, 32)

            If Func.IsRTL(msgbody) Then
                _FFlagsmsg = _FFlagsmsg Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            End If
            TextRenderer.DrawText(e.Graphics, msgbody.Trim, _SubFont, rect2, BELREDOR.Common.Template.PLUGIN_FORE_COLOR3, Color.Transparent, _FFlagsmsg)


            If cell.NotesUsersCount > 1 Then
                e.Graphics.DrawImage(My.Resources.share_notes1, e.CellBounds.Left + e.CellBounds.Width - 32, e.CellBounds.Top + 20, 17, 17)
            End If
            If cell.IsStar Then
                If cell.NotesUsersCount > 1 Then
                    e.Graphics.DrawImage(My.Resources.stary, e.CellBounds.Left + e.CellBounds.Width - 52, e.CellBounds.Top + 20, 17, 17)
                Else
                    e.Graphics.DrawImage(My.Resources.stary, e.CellBounds.Left + e.CellBounds.Width - 32, e.CellBounds.Top + 20, 17, 17)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " DELETE/STAR NOTE "
    ''' <summary>
    ''' Deletes from whichever grid is visible and only when a row is selected. The user must own
    ''' the note (CheckRole) or be its only user with role "R", and must confirm. For each selected
    ''' row the note is deleted in the database, its editor tab, sticky window and collection entry
    ''' are closed, and its remote server ID is collected once. The grid row is then removed, the
    ''' filter view is left if it was open, and a sync is started for each collected remote ID.
    ''' </summary>
    Private Sub deletenote()
        Try
            Dim dgv As DataGridView
            If Me.dgvFilterNotes.Visible Then
                dgv = Me.dgvFilterNotes
            Else
                dgv = Me.dgvNotes
            End If
            If dgv.SelectedRows.Count = 0 Then Exit Sub
            ' Both permission checks read the current row of the visible grid, not each selected
            ' row.
            If CheckRole() OrElse CheckUsersCountAndRoleToDelete() Then
                If MsgBox(ChangeLanguageForText("Are you sure to delete the selected item?"), MsgBoxStyle.YesNo, BELREDOR.Common.Modcommon.PRODUCT_NAME) = MsgBoxResult.Yes Then

                    Dim fileName, filerowindex As String
                    Dim filerowindex1 As Int32
                    fileName = String.Empty
                    Dim notesNtsIds As New List(Of Long)
                    Dim uid As Long = GetCurrentUser.UserId
                    For Each r As DataGridViewRow In dgv.SelectedRows
                        omdb.DeleteNote(dgv.Item(0, r.Index).Tag, uid, 0, "")
                        fileName = dgv.Item(0, r.Index).Tag
                        filerowindex1 = r.Index
                        filerowindex = GetNotesKey(dgv.Item(0, r.Index).Tag)
                        Dim rid As Long = DirectCast(dgv.Item(0, r.Index), NotesTextAndImageCell).RemoteServerID
                        ' Keeps each remote server ID once, so a note shared across several
                        ' selected rows is synced only once.
                        If notesNtsIds.Where(Function(id) id = rid).Count = 0 Then
                            notesNtsIds.Add(rid)
                        End If

                        ' The open editor's lost-focus handler is detached before its tab is
                        ' closed.
                        If _host.NotesCollection.ContainsKey(filerowindex) Then
                            Dim fr As frmAddNote = CType(_host.NotesCollection(filerowindex), frmAddNote)
                            If Not fr Is Nothing Then
                                fr.RemoveLostFocusHandler()
                            End If
                        End If
                        _host.CloseTab(filerowindex, False)
                        StickyHelper.CloseStickyForms(filerowindex)
                        If _host.NotesCollection.ContainsKey(filerowindex) Then
                            _host.NotesCollection.Remove(filerowindex)
                        End If
                    Next

                    ' In filter mode the main-grid row with the last processed Tag is removed and
                    ' the filter view is closed; otherwise the row at the last processed index is
                    ' removed from the visible grid.
                    If Me.dgvFilterNotes.Visible Then

                        For Each row As DataGridViewRow In Me.dgvNotes.Rows
                            If fileName.Equals(Me.dgvNotes.Item(0, row.Index).Tag) Then
                                Me.dgvNotes.Rows.RemoveAt(row.Index)
                            End If
                        Next
                        HideFilterNotes()
                    Else
                        dgv.Rows.RemoveAt(filerowindex1)

                    End If
                    ' One threaded sync per collected remote ID; -1 is passed only when no ID was
                    ' collected.
                    If notesNtsIds.Count > 0 Then
                        For Each ntsid In notesNtsIds
                            ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, ntsid)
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
            If Me.dgvFilterNotes.Visible Then
                dgv = Me.dgvFilterNotes
            Else
                dgv = Me.dgvNotes
            End If
            If dgv.SelectedRows.Count = 0 Then Exit Sub

            Dim fileName, filerowindex As String
            Dim filerowindex1 As Int32
            fileName = String.Empty
            Dim notesNtsIds As New List(Of Long)
            Dim uid As Long = GetCurrentUser.UserId
            For Each r As DataGridViewRow In dgv.SelectedRows
                omdb.DeleteNote(dgv.Item(0, r.Index).Tag, uid, 0, "")
                fileName = dgv.Item(0, r.Index).Tag
                filerowindex1 = r.Index
                filerowindex = GetNotesKey(dgv.Item(0, r.Index).Tag)
                Dim rid As Long = DirectCast(dgv.Item(0, r.Index), NotesTextAndImageCell).RemoteServerID
                If notesNtsIds.Where(Function(id) id = rid).Count = 0 Then
                    notesNtsIds.Add(rid)
                End If
                If _host.NotesCollection.ContainsKey(filerowindex) Then
                    Dim fr As frmAddNote = CType(_host.NotesCollection(filerowindex), frmAddNote)
                    If Not fr Is Nothing Then
                        fr.RemoveLostFocusHandler()
                    End If
                End If
                _host.CloseTab(filerowindex, False)
                StickyHelper.CloseStickyForms(filerowindex)
                If _host.NotesCollection.ContainsKey(filerowindex) Then
                    _host.NotesCollection.Remove(filerowindex)
                End If
            Next

            If Me.dgvFilterNotes.Visible Then

                For Each row As DataGridViewRow In Me.dgvNotes.Rows
                    If fileName.Equals(Me.dgvNotes.Item(0, row.Index).Tag) Then
                        Me.dgvNotes.Rows.RemoveAt(row.Index)
                    End If
                Next
                HideFilterNotes()
            Else
                dgv.Rows.RemoveAt(filerowindex1)

            End If
            If notesNtsIds.Count > 0 Then
                For Each ntsid In notesNtsIds
                    ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, ntsid)
                Next
            Else
                ISYNC_SERVER.ThreadSynchronizeNotesWithServer(PLUGIN_HOST, PLUGIN_ID, OM_DB_PATH, -1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every main-grid row whose Tag equals msgid and leaves the filter view, which is
    ''' rebuilt on the next search.
    ''' </summary>
    Public Sub DeleteNotesDetail(ByVal msgid As String)
        Try
            For Each row In dgvNotes.Rows
                If msgid.Equals(dgvNotes.Item(0, row.Index).Tag) Then
                    Me.dgvNotes.Rows.RemoveAt(row.Index)
                End If
            Next
            HideFilterNotes()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the note for the given row of the visible grid from the database and converts its HTML
    ''' description to plain text for sending in a chat. The grid is picked by dgvNotes.Visible
    ''' here, which matches the filter-visibility checks elsewhere because the two grids are always
    ''' swapped together. Returns Nothing on any error.
    ''' </summary>
    Private Function GetNotesMessage(ByVal rowindex As Int32) As String
        Try
            Dim dgv As DataGridView
            If dgvNotes.Visible Then
                dgv = dgvNotes
            Else
                dgv = dgvFilterNotes
            End If
            Return ModCommon.HTMLToText(omdb.GetNoteByMessageID(dgv.Item(0, rowindex).Tag).Description)
        Catch ex As Exception

        End Try
    End Function
#End Region

#Region " SHOW/HIDE NOTES "

    ''' <summary>
    ''' The collapse animation starts only in the normal layout and when the panel is fully open (40
    ''' px or more); filter mode is left in every case.
    ''' </summary>
    Private Sub HideSearchBox()
        Try
            If PLUGIN_HOST.IsRightSidePluginEnabled() = False AndAlso (Me.pnlSearchNote.Height >= 40) Then
                TmrDecrease.Enabled = True
            End If
            HideFilterNotes()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the search text fires TextChanged, which in turn calls OnSearchNotes with empty
    ''' text; the explicit swap back to the main grid covers the case where that path does nothing.
    ''' </summary>
    Private Sub HideFilterNotes()
        Try
            Me.txtSearch.TBox.Text = String.Empty
            If dgvFilterNotes.Visible Then
                dgvNotes.Visible = True
                dgvFilterNotes.Visible = False
                Me.dgvFilterNotes.Rows.Clear()
            End If
            Me.dgvNotes.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the note whose message ID is in the row's Tag and brightens the delete icon.
    ''' SelectActiveRow sits outside the Try so the highlight follows the active window even when
    ''' opening failed.
    ''' </summary>
    Private Sub displaynote(ByVal rowindex As Int32, ByVal dgv As DataGridView, ByVal openshare As Boolean)
        Try
            Actions.OpenNote(dgv.Item(0, rowindex).Tag, openshare)
            opacitydeletenote = True
            Me.lblDeleteNote.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
        SelectActiveRow()
    End Sub

    ''' <summary>
    ''' Brings the existing draft window forward; a missing or mistyped entry is logged.
    ''' </summary>
    Private Sub SetActiveWindow(ByVal kkey As String)
        Try
            Dim activeNotes As frmAddNote = CType(_host.NotesCollection.Item(kkey), frmAddNote)
            If Not activeNotes Is Nothing Then
                activeNotes.SetMeActive()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' A click on the header gives RowIndex -1, which makes displaynote fail inside its Try and
    ''' only log.
    ''' </summary>
    Private Sub dgvNotes_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvNotes.CellMouseClick
        displaynote(e.RowIndex, Me.dgvNotes, False)
    End Sub
    Private Sub dgvFilterNotes_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvFilterNotes.CellMouseClick
        displaynote(e.RowIndex, Me.dgvFilterNotes, False)
    End Sub

    ''' <summary>
    ''' Paints background, border, focus and selection only, leaving out the cell content;
    ''' RenderCellText draws the text and icons, and Handled stops the default painting from drawing
    ''' over them.
    ''' </summary>
    Private Sub dgvFilterNotes_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvFilterNotes.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(Me.dgvFilterNotes, Color.Black, Color.Gray, e)
        e.Handled = True
    End Sub
    Private Sub dgvNotes_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvNotes.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(Me.dgvNotes, Color.Black, Color.Gray, e)
        e.Handled = True
    End Sub

#Region " MOUSE EVENTS "
    Private Sub lblDeleteNote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDeleteNote.Click
        deletenote()
    End Sub
    ''' <summary>
    ''' mrow marks the hovered cell for its own painting, so the cell is invalidated to show the
    ''' change, and the tooltip is rebuilt for that row.
    ''' </summary>
    Private Sub dgvNotes_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvNotes.CellMouseEnter
        DirectCast(CType(Me.dgvNotes.Item(0, e.RowIndex), NotesTextAndImageCell), NotesTextAndImageCell).mrow = True
        _rindex = e.RowIndex
        dgvNotes.InvalidateCell(CType(Me.dgvNotes.Item(0, e.RowIndex), NotesTextAndImageCell))
        ChangeToolTip(sender, e.RowIndex)
    End Sub
    Private Sub dgvFilterNotes_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvFilterNotes.CellMouseEnter
        DirectCast(CType(Me.dgvFilterNotes.Item(0, e.RowIndex), NotesTextAndImageCell), NotesTextAndImageCell).mrow = True
        _rindex = e.RowIndex
        dgvFilterNotes.InvalidateCell(CType(Me.dgvFilterNotes.Item(0, e.RowIndex), NotesTextAndImageCell))
        ChangeToolTip(sender, e.RowIndex)
    End Sub
    ''' <summary>
    ''' Clears the hover mark on the row being left and hides the tooltip.
    ''' </summary>
    Private Sub dgvNotes_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvNotes.CellMouseLeave
        DirectCast(CType(Me.dgvNotes.Item(0, e.RowIndex), NotesTextAndImageCell), NotesTextAndImageCell).mrow = False
        dgvNotes.InvalidateCell(CType(Me.dgvNotes.Item(0, e.RowIndex), NotesTextAndImageCell))
        HideToolTip(sender)
    End Sub
    Private Sub dgvFilterNotes_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvFilterNotes.CellMouseLeave
        DirectCast(CType(Me.dgvFilterNotes.Item(0, e.RowIndex), NotesTextAndImageCell), NotesTextAndImageCell).mrow = False
        dgvFilterNotes.InvalidateCell(CType(Me.dgvFilterNotes.Item(0, e.RowIndex), NotesTextAndImageCell))
        HideToolTip(sender)
    End Sub

    ''' <summary>
    ''' On a right-click the row under the pointer becomes the only selected and current row before
    ''' the menu opens. Send is enabled when there is a selection; delete and share follow the owner
    ''' role. Star and sticky check marks copy the current row, and its message ID is kept for
    ''' ToggleStarNote. A right-click on empty space keeps the previous current row.
    ''' </summary>
    Private Sub dgvFilterNotes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvFilterNotes.MouseDown
        Try
            If e.Button = MouseButtons.Right Then
                _rindex = Me.dgvFilterNotes.HitTest(e.X, e.Y).RowIndex
                If _rindex >= 0 Then
                    Me.dgvFilterNotes.ClearSelection()
                    DirectCast(CType(Me.dgvFilterNotes.Item(0, _rindex), NotesTextAndImageCell), NotesTextAndImageCell).mrow = False
                    Me.dgvFilterNotes.CurrentCell = Me.dgvFilterNotes.Item(0, _rindex)
                    CType(Me.dgvFilterNotes.Item(0, _rindex), NotesTextAndImageCell).Selected = True
                    opacitydeletenote = True
                    Me.lblDeleteNote.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 1)
                    _rindex = -1
                End If
                If Not Me.dgvFilterNotes.CurrentRow Is Nothing Then
                    If Me.dgvFilterNotes.SelectedRows.Count > 0 OrElse DirectCast(CType(Me.dgvFilterNotes.Item(0, Me.dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell), NotesTextAndImageCell).mrow = True Then

                        Me.mnuSendNotes.Enabled = True

                        If CheckRole() Then
                            Me.mnuDeleteNote.Enabled = True
                            Me.mnuShareNote.Enabled = True
                        Else
                            Me.mnuShareNote.Enabled = False
                            Me.mnuDeleteNote.Enabled = False
                        End If
                    End If
                Else
                    Me.mnuSendNotes.Enabled = False
                    Me.mnuDeleteNote.Enabled = False
                    Me.mnuShareNote.Enabled = False
                End If
                ' With no current row, CurrentRow.Index throws here, the error is logged and the
                ' menu is not shown.
                If CType(Me.dgvFilterNotes.Item(0, Me.dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar Then
                    Me.mnuStarNote.Checked = True
                Else
                    Me.mnuStarNote.Checked = False
                End If
                If CType(Me.dgvFilterNotes.Item(0, Me.dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky Then
                    Me.mnuStickyNote.Checked = True
                Else
                    Me.mnuStickyNote.Checked = False
                End If
                _messageid = CType(Me.dgvFilterNotes.Item(0, Me.dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).Tag
                Me.mnuNotes.Show(Me.dgvFilterNotes, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only when the note exists and has exactly one user entry, whose role is "R"; a missing
    ''' note, several users or any other role give False, and so does an exception through the
    ''' function's default value.
    ''' </summary>
    Private Function CheckUsersCountAndRoleToDelete() As Boolean
        Try
            Dim notesMessageID As String
            If dgvFilterNotes.Visible Then
                notesMessageID = dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index).Tag
            Else
                notesMessageID = dgvNotes.Item(0, dgvNotes.CurrentRow.Index).Tag
            End If

            Dim notes = omdb.GetNoteByMessageID(notesMessageID)

            If notes IsNot Nothing Then
                Dim notesUsers = omdb.GetNotesUserList(notes.NoteID)
                If notesUsers IsNot Nothing AndAlso notesUsers.Count = 1 AndAlso notesUsers(0).Role = "R" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' The owner check is done by OMDB with the current user's ID and name against the message ID
    ''' of the visible grid's current row; an exception returns the default False.
    ''' </summary>
    Private Function CheckRole() As Boolean
        Try
            Dim notesMessageID As String
            If dgvFilterNotes.Visible Then
                notesMessageID = dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index).Tag
            Else
                notesMessageID = dgvNotes.Item(0, dgvNotes.CurrentRow.Index).Tag
            End If
            Dim currentUser = GetCurrentUser()
            Return OMDB.CheckOwnerRoleOfNotes(notesMessageID, currentUser.UserId, currentUser.Name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike the filter grid, everything is first reset to hidden or disabled, and a right-click
    ''' on empty space still shows the menu in that reduced state. For a selected row, send, star
    ''' and sticky are enabled; owners also get delete and share, while a sole user with role "R"
    ''' gets delete only.
    ''' </summary>
    Private Sub dgvNotes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvNotes.MouseDown
        Try
            If e.Button = MouseButtons.Right Then
                _rindex = Me.dgvNotes.HitTest(e.X, e.Y).RowIndex

                If _rindex >= 0 Then
                    Me.dgvNotes.ClearSelection()
                    DirectCast(CType(Me.dgvNotes.Item(0, _rindex), NotesTextAndImageCell), NotesTextAndImageCell).mrow = False
                    Me.dgvNotes.CurrentCell = Me.dgvNotes.Item(0, _rindex)
                    CType(Me.dgvNotes.Item(0, _rindex), NotesTextAndImageCell).Selected = True
                    opacitydeletenote = True
                    Me.lblDeleteNote.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 1)
                    _rindex = -1
                End If

                Me.mnuStarNote.Visible = False
                Me.mnuStickyNote.Visible = False
                Me.mnuSendNotes.Enabled = False
                Me.mnuShareNote.Enabled = False
                Me.mnuDeleteNote.Enabled = False
                If Not Me.dgvNotes.CurrentRow Is Nothing Then

                    If ((CType(Me.dgvNotes.Item(0, Me.dgvNotes.CurrentRow.Index), NotesTextAndImageCell).mrow = True OrElse dgvNotes.SelectedRows.Count > 0)) Then
                        Me.mnuSendNotes.Enabled = True
                        Me.mnuStarNote.Visible = True
                        Me.mnuStickyNote.Visible = True
                        Me.mnuStarNote.Checked = False
                        Me.mnuStickyNote.Checked = False

                        If CheckRole() Then
                            Me.mnuDeleteNote.Enabled = True
                            Me.mnuShareNote.Enabled = True
                        ElseIf CheckUsersCountAndRoleToDelete() Then
                            Me.mnuDeleteNote.Enabled = True
                        End If
                        If CType(Me.dgvNotes.Item(0, Me.dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar Then
                            Me.mnuStarNote.Checked = True
                        End If
                        If CType(Me.dgvNotes.Item(0, Me.dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky Then
                            Me.mnuStickyNote.Checked = True
                        End If
                        _messageid = CType(Me.dgvNotes.Item(0, Me.dgvNotes.CurrentRow.Index), NotesTextAndImageCell).Tag
                    End If

                End If
                Me.mnuNotes.Show(Me.dgvNotes, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' One user picker is kept in fSelectUsers and reused while it exists; which picker class is
    ''' built depends on IsMaxUsers. OnClose and OnSelectedUsers dispose it and set the field to
    ''' Nothing, so the next click builds a fresh one.
    ''' </summary>
    Private Sub mnuSendNotes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSendNotes.Click
        Try
            If fSelectUsers Is Nothing Then

                If _host.IsMaxUsers Then
                    fSelectUsers = New frmSelectUsersNew("", _host.GetSortType, _host.GetFilterUsersList, _host.IsDisplayMobileStatusOnline, False)
                Else
                    fSelectUsers = New frmSelectUsers("", _host.GetSortType, _host.GetFilterUsersList, _host.IsDisplayMobileStatusOnline, False)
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
    ''' userKeys is split on ";": one key opens a one-to-one chat and more keys a group chat, both
    ''' seeded with the plain text of the visible grid's current note, e.g. "a;b" gives two keys and
    ''' a group chat. Blank display names end the call before anything is opened.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            If displayNames.Trim.Equals("") Then Exit Sub
            Dim array() As String = userKeys.Split(";")
            Select Case array.Count
                Case 1
                    _host.ShowChatForm(userKeys, GetNotesMessage(GetVisibleGrid().CurrentRow.Index))
                Case Is > 1
                    _host.ShowGroupChatForm(array, GetNotesMessage(GetVisibleGrid().CurrentRow.Index))
            End Select
            HideFilterNotes()
            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuNewNote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewNote.Click
        addnote()
    End Sub
    Private Sub mnuDeleteNote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteNote.Click
        deletenote()
    End Sub
    ''' <summary>
    ''' Shared by both grids. Alt+N starts a new note; Ctrl shortcuts open host windows or switch
    ''' plugin tabs; unmodified keys handle Escape, Delete, letters and Enter.
    ''' </summary>
    Private Sub dgvNotes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvNotes.KeyDown, dgvFilterNotes.KeyDown

        Try
            If e.Alt Then                      ' ALT pressed
                Select Case e.KeyCode

                    Case Keys.N
                        addnote()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            If e.Control AndAlso e.Alt = False Then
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
                    Case Keys.N
                        ' Zero is Keys.None, meaning no earlier Ctrl+N is pending, so this press
                        ' is only recorded.
                        If _parentPluginKey = 0 Then
                            _parentPluginKey = Keys.N
                            _parentPluginKeyTime = Now
                            e.SuppressKeyPress = True
                            Exit Sub
                        Else
                            ' E.g. a second press 400 ms after the first opens a new note, while
                            ' one after 900 ms switches to the notes list tab.
                            Dim _timespan As TimeSpan = Now - _parentPluginKeyTime
                            If _timespan.TotalMilliseconds < 600 Then
                                addnote()
                            Else
                                PLUGIN_HOST.ChangeNotesListTab()
                                e.SuppressKeyPress = True
                            End If
                        End If
                        ' The pending press is cleared in both cases so the next Ctrl+N starts a
                        ' new pair.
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
                    ' Escape closes the host's search box only when pressed in the filter grid.
                    If sender.name.Equals(dgvFilterNotes.Name) = True Then
                        Me._host.HideSearchBox()
                    End If
                    e.SuppressKeyPress = True

                Case Keys.Delete
                    deletenote()
                    e.SuppressKeyPress = True

                ' Typing a letter starts a search: with the panel open the letter replaces the
                ' search text, otherwise the host opens its search box with that letter.
                Case Keys.A To Keys.Z
                    If Me.pnlSearchNote.Height >= 40 Then
                        ' Keys.A to Keys.Z share their codes with the uppercase letters, so ChrW
                        ' gives "A" to "Z"; setting the text also fires TextChanged, so
                        ' OnSearchNotes runs twice, and the case-insensitive match makes both runs
                        ' agree.
                        Dim str As String = ChrW(e.KeyCode)
                        Me.txtSearch.TBox.Text = str.ToLower()
                        Me.txtSearch.TBox.SelectionStart = Len(Me.txtSearch.TBox.Text)
                        Me.txtSearch.TBox.SelectionLength = 0
                        OnSearchNotes(ChrW(e.KeyCode))
                    Else
                        Me._host.ShowSearchBox(ChrW(e.KeyCode))
                    End If

                Case Keys.Enter
                    ' Enter opens the current row of the grid that raised the key.
                    If sender.name.Equals(dgvFilterNotes.Name) = True Then
                        displaynote(Me.dgvFilterNotes.CurrentRow.Index, Me.dgvFilterNotes, False)
                        Exit Sub
                    End If
                    displaynote(Me.dgvNotes.CurrentRow.Index, Me.dgvNotes, False)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the share popup for the visible grid's current note together with its star state.
    ''' </summary>
    Private Sub mnuShareNote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShareNote.Click
        Try
            Dim messageID As String
            Dim isstar As Boolean = False
            If dgvFilterNotes.Visible Then
                messageID = dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index).Tag
                isstar = CType(dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar
            Else
                messageID = dgvNotes.Item(0, dgvNotes.CurrentRow.Index).Tag
                isstar = CType(dgvNotes.Item(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsStar
            End If
            Actions.OpenSharedNotesPopup(messageID, isstar, Nothing, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " CONTROL EVENTS "

    Private Sub OnFocusList()
        dgvNotes.Focus()
    End Sub
    ''' <summary>
    ''' Raised by the base class when the host's search is confirmed: the current filter row is
    ''' opened, then the filter view is closed and the host hides its search box. Nothing happens
    ''' without a current row.
    ''' </summary>
    Private Sub OnSearchOpen()
        If dgvFilterNotes.CurrentRow Is Nothing Then Exit Sub
        displaynote(Me.dgvFilterNotes.CurrentRow.Index, Me.dgvFilterNotes, False)

        If Me.dgvFilterNotes.Visible = True Then
            Me.dgvNotes.Visible = True
            Me.dgvFilterNotes.Visible = False
            Me.dgvFilterNotes.Rows.Clear()
            _host.HideSearchBox()

        End If
    End Sub
    ''' <summary>
    ''' Down in the host's search box moves the selection one row down in the filter grid and
    ''' focuses it; at the last row the key is left unhandled.
    ''' </summary>
    Private Sub OnsearchKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.KeyCode = Keys.Down Then
                If (Me.dgvFilterNotes.CurrentRow.Index + 1) >= dgvFilterNotes.Rows.Count Then Exit Sub
                dgvFilterNotes.Focus()
                Dim currow As Int32 = Me.dgvFilterNotes.CurrentRow.Index
                CType(Me.dgvFilterNotes.Item(0, (Me.dgvFilterNotes.CurrentRow.Index + 1)), NotesTextAndImageCell).Selected = True
                CType(Me.dgvFilterNotes.Item(0, currow), NotesTextAndImageCell).Selected = False
                Me.dgvFilterNotes.Refresh()
                e.Handled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Blank or whitespace text leaves filter mode; any other text rebuilds the filter grid and
    ''' swaps it in place of the main grid.
    ''' </summary>
    Private Sub OnSearchNotes(ByVal searchText As String)
        Try
            If String.IsNullOrEmpty(searchText.Trim) Then
                If Me.dgvFilterNotes.Visible Then HideFilterNotes()
                Exit Sub
            End If
            txtSearch.TBox.ForeColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_FORE_COLOR
            AddFilterNotesToGrid(searchText)
            Me.dgvNotes.Visible = False
            Me.dgvFilterNotes.Visible = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " TOOL TIP "

    ''' <summary>
    ''' Turns the grids' built-in cell tooltips on or off.
    ''' </summary>
    Private Sub ToggleToolTip(ByVal val As Boolean)
        Me.dgvNotes.ShowCellToolTips = val
        Me.dgvFilterNotes.ShowCellToolTips = val
    End Sub

    ''' <summary>
    ''' Hides the tooltip on whichever grid is visible.
    ''' </summary>
    Public Sub HideToolTip()
        HideToolTip(IIf(dgvNotes.Visible, dgvNotes, dgvFilterNotes))
    End Sub
    Private Sub HideToolTip(ByVal dgv As DataGridView)
        Try
            NotesToolTip.Hide(dgv)
            NotesToolTip.RemoveAll()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds the tooltip as the title, " - " and the first 60 characters of the preview, wrapped
    ''' by SplitToolTip, and replaces the previous tooltip. Values without the separator leave the
    ''' tooltip unchanged, and errors are swallowed.
    ''' </summary>
    Public Sub ChangeToolTip(ByVal dgv As DataGridView, ByVal rindex As Int32)
        Try
            Dim ip As String = CType(dgv.Item(0, rindex), NotesTextAndImageCell).Value
            Dim array() As String = Split(ip, _sep)
            If array.Length < 2 Then Exit Sub
            Dim str As String = array(0) & " - " & Mid(array(1), 1, 60)
            str = SplitToolTip(str)
            HideToolTip(dgv)
            NotesToolTip.SetToolTip(dgv, str)
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Sets the shared IsSyncNotes flag, then starts the background reload and sync.
    ''' </summary>
    Private Sub mnuSyncNote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSyncNote.Click
        Try
            IsSyncNotes = True
            Me.OnSyncList()
        Catch ex As Exception
            LogData("mnuSyncNote", ex)
        End Try
    End Sub


#Region "Toggle Sync Status "

    ''' <summary>
    ''' Posted with BeginInvoke so thread-pool callers can use it; skipped before the handle exists,
    ''' because BeginInvoke needs one.
    ''' </summary>
    Private Sub ToggleSyncStatus(ByVal val As Boolean)
        If Me.IsHandleCreated Then
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Me.lblSyncStatus.Visible = val
                                             End Sub))
        End If
    End Sub

#End Region
    Private Sub lblSearch_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ShowSearch()
    End Sub
    ''' <summary>
    ''' Watermark text is ignored. The direction is checked only when the box is empty or holds one
    ''' character, so the first character typed decides it; every change then refilters.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Me.txtSearch.TBox.Text.Trim.Equals(Me.txtSearch.WaterMarkText) = True Then
                Exit Sub
            End If
            If Me.txtSearch.TBox.Text = "" OrElse Me.txtSearch.TBox.Text.Length = 1 Then
                ChecktextboxRTL(Me.txtSearch)
            End If
            OnSearchNotes(Me.txtSearch.TBox.Text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Grows the panel 5 px per tick and stops at 40 px or more, eight ticks from closed.
    ''' </summary>
    Private Sub TmrIncrease_Tick(sender As Object, e As EventArgs) Handles TmrIncrease.Tick
        Try
            Me.pnlSearchNote.Height = Me.pnlSearchNote.Height + 5
            If Me.pnlSearchNote.Height >= 40 Then
                TmrIncrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shrinks 5 px per tick and stops only at exactly 0, so it relies on starting from a multiple
    ''' of 5 such as 40.
    ''' </summary>
    Private Sub TmrDecrease_Tick(sender As Object, e As EventArgs) Handles TmrDecrease.Tick
        Try
            Me.pnlSearchNote.Height = Me.pnlSearchNote.Height - 5
            If Me.pnlSearchNote.Height = 0 Then
                TmrDecrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the search panel: an open panel is hidden, a closed one starts from 0 and grows with
    ''' TmrIncrease.
    ''' </summary>
    Private Sub lblSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearch.Click
        Try
            If Me.pnlSearchNote.Height >= 40 Then
                HideSearchBox()
            Else
                Me.pnlSearchNote.Height = 0
                Me.txtSearch.Focus()
                TmrIncrease.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The close label hides the search panel and leaves filter mode.
    ''' </summary>
    Private Sub lblCloseSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCloseSearch.Click
        HideSearchBox()
    End Sub
    Private Sub lblCloseSearch_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc
    End Sub
    Private Sub lblCloseSearch_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub
    ''' <summary>
    ''' Escape closes the search. Enter opens the first selected row of the visible grid, if any,
    ''' then closes the search, which also brings back the main grid.
    ''' </summary>
    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                HideSearchBox()
            ElseIf e.KeyCode = Keys.Enter Then
                Dim dgv As DataGridView
                If dgvFilterNotes.Visible = True Then
                    dgv = dgvFilterNotes
                Else
                    dgv = Me.dgvNotes
                End If
                If dgv.SelectedRows.Count > 0 Then
                    displaynote(dgv.SelectedRows.Item(0).Index, dgv, False)

                End If
                HideSearchBox()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The close button shows while the box has focus, and the border takes the active colour.
    ''' </summary>
    Private Sub txtSearch_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)

        lblCloseSearch.Visible = True
        SetSearchBorderColor()
    End Sub
    ''' <summary>
    ''' After focus leaves, the close button stays only while the box holds real text rather than
    ''' the watermark.
    ''' </summary>
    Private Sub txtSearch_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)


        lblCloseSearch.Visible = Not Me.txtSearch.TBox.Text.Trim.Equals(Me.txtSearch.WaterMarkText)
        SetSearchBorderColor()
    End Sub
    ''' <summary>
    ''' Several of these are shared events that outlive the form, so every AddHandler here has a
    ''' matching RemoveHandler in RemoveControlsHandler, called from FormClosed. The child control
    ''' at index 1 of each grid is watched for visibility changes, which drive the scrollbar cover
    ''' label.
    ''' </summary>
    Public Sub AddControlsHandler()
        Try
            AddHandler Me.txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            AddHandler Me.txtSearch.TBox.KeyDown, AddressOf Me.txtSearch_KeyDown
            AddHandler Me.txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            AddHandler Me.txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            AddHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle

            AddHandler EventHandlers.ClosedTab, AddressOf UnselectRow
            AddHandler EventHandlers.SelectTab, AddressOf SelectRow
            AddHandler EventHandlers.UnselectTab, AddressOf UnselectRow
            AddHandler EventHandlers.ChangedStarNote, AddressOf UpdateStarNotesInGrid
            AddHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            AddHandler Plugin.EventHandlers.ReloadNotes, AddressOf ThreadReloadNotes
            AddHandler Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted
            AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler EventHandlers.ClosedStickyNote, AddressOf OnClosedStickyNote

            AddHandler Me.dgvNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler Me.dgvFilterNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first main-grid row whose Tag contains messageID as a substring and records
    ''' whether its sticky window is open, which the menu check mark reads.
    ''' </summary>
    Private Sub OnClosedStickyNote(ByVal messageID As String, ByVal isStickyopen As Boolean)
        Try
            Dim row = dgvNotes.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Tag.ToString.contains(messageID)).FirstOrDefault
            If row IsNot Nothing Then
                DirectCast(dgvNotes.Item(0, row.Index), NotesTextAndImageCell).IsSticky = isStickyopen
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors AddControlsHandler; the Controls count is checked before index 1 is read so a grid
    ''' without that child does not throw.
    ''' </summary>
    Private Sub RemoveControlsHandler()
        Try
            RemoveHandler Me.txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            RemoveHandler Me.txtSearch.TBox.KeyDown, AddressOf Me.txtSearch_KeyDown
            RemoveHandler Me.txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            RemoveHandler Me.txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus

            RemoveHandler MyBase.SearchOpen, AddressOf OnSearchOpen
            RemoveHandler MyBase.SearchKey, AddressOf OnsearchKey
            RemoveHandler MyBase.FocusList, AddressOf OnFocusList

            RemoveHandler EventHandlers.ClosedTab, AddressOf UnselectRow
            RemoveHandler EventHandlers.SelectTab, AddressOf SelectRow
            RemoveHandler EventHandlers.UnselectTab, AddressOf UnselectRow
            RemoveHandler EventHandlers.ChangedStarNote, AddressOf UpdateStarNotesInGrid
            RemoveHandler EventHandlers.SavedSharedNotes, AddressOf OnSavedSharedNotes
            RemoveHandler Plugin.EventHandlers.ReloadNotes, AddressOf ThreadReloadNotes
            RemoveHandler Plugin.EventHandlers.SyncCompleted, AddressOf OnSyncCompleted
            RemoveHandler EventHandlers.ClosedStickyNote, AddressOf OnClosedStickyNote
            RemoveHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle

            RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange


            If dgvNotes.Controls.Count > 1 Then
                RemoveHandler Me.dgvNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            End If
            If dgvFilterNotes.Controls.Count > 1 Then
                RemoveHandler Me.dgvFilterNotes.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region " CHANGE THEME "
    ''' <summary>
    ''' Reapplies theme colours and the search border colour with layout suspended.
    ''' </summary>
    Private Sub OnThemeChange()
        Me.SuspendLayout()
        Try
            SetTemplateColor()
            SetSearchBorderColor()

        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub
#End Region

#Region " Hide scrollbar "

    ''' <summary>
    ''' Hovering a grid or the cover label fades the label out so the grid's scrollbar can be seen.
    ''' </summary>
    Private Sub dgvNotes_MouseHover(sender As Object, e As EventArgs) Handles dgvNotes.MouseHover, dgvFilterNotes.MouseHover, lblHideScrollbar.MouseHover
        Try
            ToggleHideScrollbarControl(False, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MouseLeave also fires when the pointer moves onto a child such as the cover label, so the
    ''' fade-in starts only when the pointer is really outside the visible grid; points on the edge
    ''' (0 or the full size) count as outside.
    ''' </summary>
    Private Sub dgvNotes_MouseLeave(sender As Object, e As EventArgs) Handles dgvNotes.MouseLeave, dgvFilterNotes.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim grid = GetVisibleGrid()
            If grid.IsDisposed Then Return

            Dim _clientpoint = grid.PointToClient(Cursor.Position)
            Dim _clientwidth = grid.Width
            Dim _clientheight = grid.Height
            If _clientpoint.X <= 0 OrElse _clientpoint.X >= _clientwidth OrElse _clientpoint.Y <= 0 OrElse _clientpoint.Y >= _clientheight Then
                ToggleHideScrollbarControl(True, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' isShow True fades the cover label in, False fades it out. The first tick of a fade-out from
    ''' idle waits 150 ms, later ticks 50 ms. A fade-in when the label is already visible just
    ''' resets its colour and stops the timer. If a fade is running, only its direction in Tag
    ''' changes and the step counter carries on.
    ''' </summary>
    Public Sub StartScrollbarTimer(ByVal isShow As Boolean)
        Try

            Dim interval = 50S
            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                interval = 150S
            ElseIf isShow Then
                If lblHideScrollbar.Visible Then
                    lblHideScrollbar.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
                    EndScrollbarTimer()
                    Return
                End If
            End If
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Return
            End If
            _scrollbarTimer = New Timer()
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = interval
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the step counter to idle, then stops and drops the timer.
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1S
            If _scrollbarTimer Is Nothing Then Return
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Posts ScrollbarTimerElapsed to the UI thread; errors are swallowed.
    ''' </summary>
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ScrollbarTimerElapsed()
                                             End Sub))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each tick advances one step and sets the label's alpha: fading in uses 0, 85, 170, 255 and
    ''' fading out the same list backwards. After the fourth tick (counter 3) the label's visibility
    ''' is set to the final state and the timer ends. E.g. a fade-out goes 255, 170, 85, 0 and then
    ''' hides the label. A direction change mid-fade keeps the counter, so the remaining steps
    ''' follow the new direction.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try

            ' Brings any longer first interval down to the normal 50 ms.
            _scrollbarTimer.Interval = 50
            Dim isShow = CBool(_scrollbarTimer.Tag)

            Dim _slidesteps As Int16() = {&H0S, &H55S, &HAAS, &HFFS}
            Dim _slidestepslength As Int16 = _slidesteps.Length
            _scrollbarToggleValue += 1S
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(_slidesteps(_scrollbarToggleValue), BELREDOR.Common.Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor = Color.FromArgb(_slidesteps(_slidestepslength - _scrollbarToggleValue - 1S), BELREDOR.Common.Template.LEFT_BG_COLOR)
            End If

            If _scrollbarToggleValue >= _slidestepslength - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
                Return
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the filter grid while it is shown, otherwise the main grid; the two are never shown
    ''' together.
    ''' </summary>
    Private Function GetVisibleGrid() As DataGridView
        Dim grd As DataGridView
        If dgvFilterNotes.Visible Then
            grd = dgvFilterNotes
        Else
            grd = dgvNotes
        End If
        Return grd
    End Function
    ''' <summary>
    ''' When a show is asked for but the grid's child 1 is hidden, the label is hidden at once.
    ''' Without the timer the label is set at once; otherwise the fade animation runs.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(ByVal val As Boolean, Optional ByVal useTimer As Boolean = True)
        Try
            Dim grid = GetVisibleGrid()
            If val AndAlso grid.Controls(1).Visible = False Then

                lblHideScrollbar.Visible = False : Exit Sub
            ElseIf useTimer = False Then
                lblHideScrollbar.Visible = val : Exit Sub
            Else
                StartScrollbarTimer(val)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called when a grid's child 1 changes visibility; re-checks the pointer position against the
    ''' visible grid.
    ''' </summary>
    Private Sub ShowScrollBars(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            CheckMouseInsideGrid()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pointer outside: the label is shown at once if child 1 is visible and the label hidden, or
    ''' hidden if child 1 is gone but the label still shows. Pointer inside: a visible label is
    ''' hidden at once.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            Dim grd As DataGridView = GetVisibleGrid()
            Dim _clientpoint = grd.PointToClient(Cursor.Position)
            Dim _clientwidth = grd.Width
            Dim _clientheight = grd.Height
            If _clientpoint.X <= 0 OrElse _clientpoint.X >= _clientwidth OrElse _clientpoint.Y <= 0 OrElse _clientpoint.Y >= _clientheight Then
                If grd.Controls(1).Visible AndAlso lblHideScrollbar.Visible = False Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf grd.Controls(1).Visible = False AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            ElseIf lblHideScrollbar.Visible Then
                ToggleHideScrollbarControl(False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Active border colour while the inner text box has focus, normal border colour otherwise.
    ''' </summary>
    Private Sub SetSearchBorderColor()
        Try
            If txtSearch.TBox.Focused Then
                pnlSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
            Else
                pnlSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " TOOLTIP IMAGE HANDLE "

    ''' <summary>
    ''' Blue image while hovering, plain image after the pointer leaves.
    ''' </summary>
    Private Sub lblAddNote_MouseHover(sender As Object, e As EventArgs) Handles lblAddNote.MouseHover
        lblAddNote.Image = My.Resources.add2_blue
    End Sub

    Private Sub lblAddNote_MouseLeave(sender As Object, e As EventArgs) Handles lblAddNote.MouseLeave
        lblAddNote.Image = My.Resources.add2
    End Sub

    ''' <summary>
    ''' Only swaps images after a note was picked, so the half-opacity image is not replaced before
    ''' that.
    ''' </summary>
    Private Sub lblDeleteNote_MouseHover(sender As Object, e As EventArgs) Handles lblDeleteNote.MouseHover
        If opacitydeletenote Then
            lblDeleteNote.Image = My.Resources.delete2_blue
        End If
    End Sub

    Private Sub lblDeleteNote_MouseLeave(sender As Object, e As EventArgs) Handles lblDeleteNote.MouseLeave
        If opacitydeletenote Then
            lblDeleteNote.Image = My.Resources.delete2
        End If
    End Sub

    Private Sub lblSearch_MouseHover(sender As Object, e As EventArgs) Handles lblSearch.MouseHover
        lblSearch.Image = My.Resources.search2_blue
    End Sub

    Private Sub lblSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblSearch.MouseLeave
        lblSearch.Image = My.Resources.search2
    End Sub

#End Region

#Region " STAR NOTE "

    Private Sub mnuStarNote_Click(sender As Object, e As EventArgs) Handles mnuStarNote.Click
        ToggleStarNote()
    End Sub

    ''' <summary>
    ''' Works on the note last right-clicked. For a shared note the current user's own star flag is
    ''' flipped, with Nothing read as not starred; for a personal note the note's flag is flipped.
    ''' If the user has no entry in a shared note, the new value is False. The new value is saved,
    ''' applied to the grid and sent on, with isShared telling SendStarNotes whether other users are
    ''' involved.
    ''' </summary>
    Public Sub ToggleStarNote()
        Try
            If String.IsNullOrEmpty(_messageid) Then Return
            Dim isChecked As Boolean = False
            Dim notes = omdb.GetNoteByMessageID(_messageid)
            ' A message ID with no database note makes NoteID throw here, which is logged under
            ' "StarNoteClick" and changes nothing.
            Dim notesUsers = omdb.GetNotesUserList(notes.NoteID)
            Dim isShared As Boolean
            If notesUsers IsNot Nothing AndAlso notesUsers.Count > 1 Then
                Dim oprole = notesUsers.Where(Function(u) u.UserID = GetCurrentUser.UserId).FirstOrDefault
                If oprole IsNot Nothing Then
                    If oprole.IsStar Is Nothing Then oprole.IsStar = False
                    isChecked = Not oprole.IsStar
                End If
                isShared = True
            Else
                isChecked = Not notes.IsStar
                isShared = False
            End If

            Actions.SaveStarNotesInDb(omdb, _messageid, isChecked)
            UpdateStarNotesInGrid(_messageid, isChecked) ''update grid
            Actions.SendStarNotes(_messageid, isChecked, isShared)      '''''' send star notes if shared

        Catch ex As Exception
            LogData("StarNoteClick", ex)
        End Try
    End Sub

    ''' <summary>
    ''' First main-grid row with a non-empty value whose Tag contains messageID as a substring;
    ''' Nothing on error.
    ''' </summary>
    Private Function GetGridRowByMessageID(ByVal messageID As String) As DataGridViewRow
        Try
            Return dgvNotes.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Tag.Contains(messageID)).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing while the filter grid is hidden, so callers update only the main grid then.
    ''' </summary>
    Private Function GetFilterGridRowByMessageID(ByVal messageID As String) As DataGridViewRow
        Try
            If dgvFilterNotes.Visible = False Then Return Nothing
            Return dgvFilterNotes.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Tag.Contains(messageID)).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Also handles the ChangedStarNote event, which can come from other threads, so the work is
    ''' posted with BeginInvoke. The main grid is re-sorted after a change so the row moves into or
    ''' out of the starred block; the filter grid is only repainted.
    ''' </summary>
    Private Sub UpdateStarNotesInGrid(ByVal messageID As String, ByVal isStar As Boolean)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim gridrow = GetGridRowByMessageID(messageID)

                                                 If gridrow IsNot Nothing Then
                                                     If DirectCast(Me.dgvNotes.Item(0, gridrow.Index), NotesTextAndImageCell).IsStar <> isStar Then
                                                         DirectCast(Me.dgvNotes.Item(0, gridrow.Index), NotesTextAndImageCell).IsStar = isStar
                                                         dgvNotes.Refresh()
                                                         SortNotes(dgvNotes)
                                                     End If
                                                 End If

                                                 gridrow = GetFilterGridRowByMessageID(messageID)
                                                 If gridrow IsNot Nothing Then
                                                     If DirectCast(Me.dgvFilterNotes.Item(0, gridrow.Index), NotesTextAndImageCell).IsStar <> isStar Then
                                                         DirectCast(Me.dgvFilterNotes.Item(0, gridrow.Index), NotesTextAndImageCell).IsStar = isStar
                                                         dgvFilterNotes.Refresh()
                                                     End If
                                                 End If

                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Order used by SortNotes: a starred row before an unstarred one; within the same star state
    ''' the later LastModifiedDate first; equal dates fall back to String.Compare on NotesTitle.
    ''' E.g. an unstarred note edited an hour after another unstarred one sorts above it, yet both
    ''' sort below any starred note.
    ''' </summary>
    Public Class CDataGridViewComparer
        Implements System.Collections.IComparer
        Private m_Col As Integer
        Private filter As Boolean = False


        ''' <summary>
        ''' Leaves the column at 0 and the filter flag False.
        ''' </summary>
        Public Sub New()
        End Sub


        Public Sub New(ByVal column As Integer, ByVal filtter As Boolean)
            m_Col = column
            Me.filter = filtter
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim dgvRow_1 As DataGridViewRow = DirectCast(x, DataGridViewRow)
            Dim dgvRow_2 As DataGridViewRow = DirectCast(y, DataGridViewRow)
            Try
                Dim cell1 As NotesTextAndImageCell = dgvRow_1.Cells(0)
                Dim notesdate1 As Date = CType(dgvRow_1.Cells(0), NotesTextAndImageCell).LastModifiedDate
                Dim notesdate2 As Date = CType(dgvRow_2.Cells(0), NotesTextAndImageCell).LastModifiedDate
                ' Positive when row 1 is newer; the branches below turn positive into -1, putting
                ' the newer row first.
                Dim datecomparisionResult As Short = notesdate1.CompareTo(notesdate2)
                If cell1.IsStar AndAlso (CType(dgvRow_2.Cells(0), NotesTextAndImageCell).IsStar = False) Then
                    Return -1
                ElseIf (cell1.IsStar = False) AndAlso CType(dgvRow_2.Cells(0), NotesTextAndImageCell).IsStar Then
                    Return 1
                ElseIf cell1.IsStar AndAlso CType(dgvRow_2.Cells(0), NotesTextAndImageCell).IsStar Then
                    If datecomparisionResult < 0 Then
                        Return 1
                    ElseIf datecomparisionResult = 0 Then
                        Return String.Compare(cell1.NotesTitle, CType(dgvRow_2.Cells(0), NotesTextAndImageCell).NotesTitle)
                    Else
                        Return -1
                    End If
                Else
                    If datecomparisionResult < 0 Then
                        Return 1
                    ElseIf datecomparisionResult = 0 Then
                        Return String.Compare(cell1.NotesTitle, CType(dgvRow_2.Cells(0), NotesTextAndImageCell).NotesTitle)
                    Else
                        Return -1
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        End Function
    End Class

#Region " SHARED NOTES "

    ''' <summary>
    ''' Sets the user count on matching rows in both grids from the saved list (0 when it is
    ''' Nothing); a count above 1 makes RenderCellText draw the share icon.
    ''' </summary>
    Private Sub OnSavedSharedNotes(ByVal messageID As String, ByVal isShared As Boolean, ByVal shareNotesUsers As List(Of BELREDOR.OMDB.DTO.NotesUser))
        Try
            Dim row = GetGridRowByMessageID(messageID)
            Dim count As Int32 = 0
            If shareNotesUsers IsNot Nothing Then
                count = shareNotesUsers.Count
            End If
            If row IsNot Nothing Then
                DirectCast(Me.dgvNotes.Item(0, row.Index), NotesTextAndImageCell).NotesUsersCount = count
                dgvNotes.Refresh()
            End If

            row = GetFilterGridRowByMessageID(messageID)
            If row IsNot Nothing Then
                DirectCast(Me.dgvFilterNotes.Item(0, row.Index), NotesTextAndImageCell).NotesUsersCount = count
                dgvFilterNotes.Refresh()
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Toggles a sticky window for the current row of the visible grid. The key comes from
    ''' GetNotesKey, and the row's sticky flag is flipped first. If no window is registered under
    ''' that key, one is created with the note's locked state from the database, the sticky host is
    ''' started when STICKY_NOTES_TASK is Nothing, and it is shown; otherwise the open window is
    ''' closed. The check mark is flipped and the change is raised with the trimmed message ID for
    ''' other listeners.
    ''' </summary>
    Private Sub mnuStickyNote_Click(sender As Object, e As EventArgs) Handles mnuStickyNote.Click
        Try
            Dim messageID As String
            Dim isSticky As Boolean = False

            If dgvFilterNotes.Visible Then
                messageID = GetNotesKey(dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index).Tag)
                isSticky = CType(dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky
                CType(dgvFilterNotes.Item(0, dgvFilterNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky = Not isSticky
            Else
                messageID = GetNotesKey(dgvNotes.Item(0, dgvNotes.CurrentRow.Index).Tag)
                isSticky = CType(dgvNotes.Item(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky
                CType(dgvNotes.Item(0, dgvNotes.CurrentRow.Index), NotesTextAndImageCell).IsSticky = Not isSticky
            End If
            Dim sn = DirectCast(Util.StickyNotesForms(messageID), StickyNotes)
            If sn Is Nothing Then
                Dim Notesdtl = OMDB.GetNoteByMessageID(TrimNotesKey(messageID))
                sn = New StickyNotes(messageID, False, Notesdtl.IsLockedStickyNotes, "")
                If STICKY_NOTES_TASK Is Nothing Then
                    StickyHelper.ShowSticky(True)
                End If
                sn.Show()
                sn.BringToFront()
            Else
                sn.CloseStickyNotes(False, True)
            End If
            mnuStickyNote.Checked = Not isSticky
            EventHandlers.RaiseCheckedStickyNote(TrimNotesKey(messageID), mnuStickyNote.Checked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
