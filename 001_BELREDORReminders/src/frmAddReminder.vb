' Lets the user create or edit one reminder, choosing an action (remind me, remind a user, run an
' application, open a website, log off, shut down or reboot) and filling only the fields that
' action needs. Okreminder is the single save path: it validates with CheckValidity, writes
' through OMDB with DoAddOperation or DoEditOperation depending on MMode, refreshes the reminder
' list form, restarts the scheduler and then closes. Recipients are held in three places that must
' change together: the name list _sendUsersList, the semicolon-joined user IDs in
' txtUser.TBox.Tag, and the chip controls in FLPanelTo. _Emails and _removeEmails split the
' candidate users so the dgvUsers autocomplete skips anyone who already has a chip. Load attaches
' the event handlers through AddHandlers, and FormClosed detaches them again through
' RemoveHandlers.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.IO

Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User
Imports BELREDOR.Common
Imports OM.PlugIn
Imports OM.Packet
Imports BELREDOR.OMDB
Imports Newtonsoft.Json.Linq

Public Class frmAddReminder
    Inherits PlugIn.Details

    ''' <summary>
    ''' Plain data holder for one candidate recipient. It carries the display name the autocomplete
    ''' matches on, the user ID written into the recipient tag, and the rank that orders the
    ''' matches.
    ''' </summary>
    Public Class ReminderUser

        Private _name As String
        Private _userid As Integer
        Private _chatroomkey As String
        Private _Rank As Int64

        Public Property name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property
        Public Property userid() As Integer
            Get
                Return _userid
            End Get
            Set(ByVal value As Integer)
                _userid = value
            End Set
        End Property

        Public Property chatroomkey As String
            Get
                Return _chatroomkey
            End Get
            Set(ByVal value As String)
                _chatroomkey = value
            End Set
        End Property

        Public Property Rank As Int64
            Get
                Return _Rank
            End Get
            Set(value As Int64)
                _Rank = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Display names of the chosen recipients. GetSendUsers joins them with ";" for storage and
    ''' display, and CheckSendUsersExists does a case-sensitive lookup here to block duplicates.
    ''' </summary>
    Public _sendUsersList As New List(Of String)()
    ''' <summary>
    ''' Replaced by SetSendUsers with the user IDs parsed out of the key string that the selection
    ''' dialog returns.
    ''' </summary>
    Public _sendipList As New List(Of String)()
    ''' <summary>
    ''' Takes the value passed to the constructor, is reset in Load to the stored reminder's ID (or
    ''' 0 when none is found), and afterwards takes the ID returned by OMDB.AddReminder.
    ''' </summary>
    Private _reminderID As Long
    ''' <summary>
    ''' Key of the stored reminder, or empty for a new one. It is copied into every Reminder this
    ''' form writes and is the key UpdateReminder uses.
    ''' </summary>
    Private _messageID As String
    ''' <summary>
    ''' Action index that shortcut mode applies to cboAction before saving.
    ''' </summary>
    Public MType As Integer = 0
    ''' <summary>
    ''' "Add" sends Okreminder to DoAddOperation and any other value sends it to DoEditOperation.
    ''' Load also skips its date and combo setup when the value is exactly "Edit".
    ''' </summary>
    Public MMode As String = "Add"
    ''' <summary>
    ''' Tag of the row selected in the list grid, or -1 when no row is selected. ModifyReminders
    ''' compares it with the column 0 tags to find the row to redraw.
    ''' </summary>
    Public MRmdRowData As String
    ''' <summary>
    ''' Date key captured while the form loads. DoEditOperation compares the date being saved with
    ''' it to tell whether the date has changed.
    ''' </summary>
    Public Mdate As String
    ''' <summary>
    ''' Set by callers. For a repeating reminder whose repeat was switched off, DoEditOperation
    ''' compares it with the picker date to decide whether the list needs a refresh.
    ''' </summary>
    Public MSourceDate As String
    ''' <summary>
    ''' Set by DoEditOperation when a changed date collides with a repeating reminder. Okreminder
    ''' then shows the overwrite message and returns without refreshing anything.
    ''' </summary>
    Public Errorflag As Boolean
    Private _removeEmails As New List(Of ReminderUser)
    ''' <summary>
    ''' Reset to False at the start of each save. While it is True, Okreminder leaves the list form
    ''' untouched.
    ''' </summary>
    Public BolExist As Boolean
    ''' <summary>
    ''' When True, Load fills the form from dname, remindermsg and MType and saves at once with no
    ''' user input. A validation failure then closes the form instead of waiting for a correction.
    ''' </summary>
    Public remindershortcut As Boolean = False
    Public remindermsg As String
    ''' <summary>
    ''' Recipient for shortcut mode: "all" adds every user, "me" adds nobody, and any other value is
    ''' looked up as a user name.
    ''' </summary>
    Public dname As String
    ''' <summary>
    ''' Set by DoEditOperation when a repeating reminder is changed. Okreminder then clears the list
    ''' entry by ID instead of asking the calendar to redraw it.
    ''' </summary>
    Public MbolReferesh As Boolean
    Public OMDB As New BELREDOR.OMDB.OMRepository(OM_DB_PATH)
    ''' <summary>
    ''' Created lazily in btnUser_Click and disposed and set to Nothing by OnSelectedUsers or
    ''' OnClose, so the next click builds a fresh dialog.
    ''' </summary>
    Public fSelectUsers As Common.SelectedUsersMaster
    ''' <summary>
    ''' Holds the candidates that have no chip yet. AddReminderUserBox moves an entry to
    ''' _removeEmails and OnUserRemoved moves it back, so the autocomplete never offers a user who
    ''' is already chosen.
    ''' </summary>
    Private _Emails As New List(Of ReminderUser)() 'Object collection for current textbox
    ''' <summary>
    ''' The reminder list form. It comes from _listForm in Load or from sethost, and Okreminder
    ''' fetches it again from the host when it is Nothing or disposed.
    ''' </summary>
    Private _fReminder As frmReminder
    Private _users As List(Of BELREDOR.User.UserInfo)
    ''' <summary>
    ''' Filled once when the form is constructed. It seeds _Emails in LoadUsers and supplies every
    ''' user for the shortcut value "all".
    ''' </summary>
    Public _userslist As List(Of BELREDOR.User.UserInfo) = UserServices.GetUserList()

    Private _currentUser As UserInfo
    ''' <summary>
    ''' One font object shared by every autocomplete row, so a new font is not created on each
    ''' keystroke.
    ''' </summary>
    Private ReadOnly _rowFont As New Font("Segoe UI", 11, FontStyle.Regular)

    ''' <summary>
    ''' Builds the designer controls, applies the popup background and turns on double buffering for
    ''' the form and its panels and combos to cut flicker during the frequent relayouts. It then
    ''' sets the plugin identity the host uses.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetBGColor()

        Me.DoubleBuffered = True
        Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Common.Moddoublebuffer.DoubleBuffered(dtpAddReminder)
        Common.Moddoublebuffer.DoubleBuffered(pnlAction)
        Common.Moddoublebuffer.DoubleBuffered(pnlApplication)
        Common.Moddoublebuffer.DoubleBuffered(pnlCboAction)
        Common.Moddoublebuffer.DoubleBuffered(pnlDetails)
        Common.Moddoublebuffer.DoubleBuffered(pnlDTPReminder)
        Common.Moddoublebuffer.DoubleBuffered(pnlDTPReminder2)
        Common.Moddoublebuffer.DoubleBuffered(pnlRDate)
        Common.Moddoublebuffer.DoubleBuffered(pnlReminder)
        Common.Moddoublebuffer.DoubleBuffered(PnlSendTo)
        Common.Moddoublebuffer.DoubleBuffered(pnlTitle)
        Common.Moddoublebuffer.DoubleBuffered(pnltxtApplication)
        Common.Moddoublebuffer.DoubleBuffered(pnltxtDetails)
        Common.Moddoublebuffer.DoubleBuffered(pnltxtTitle)
        Common.Moddoublebuffer.DoubleBuffered(pnltxtWebsite)
        Common.Moddoublebuffer.DoubleBuffered(pnlUser)
        Common.Moddoublebuffer.DoubleBuffered(pnlWebsite)
        Common.Moddoublebuffer.DoubleBuffered(cboAction)
        Common.Moddoublebuffer.DoubleBuffered(cborepeat)
        Common.Moddoublebuffer.DoubleBuffered(pnlCboAction)
        Common.Moddoublebuffer.DoubleBuffered(lblAction)
        Common.Moddoublebuffer.DoubleBuffered(pnlAction)

        Icon = My.Resources.reminder3
        ' Every instance uses this same key in the host's ReminderCollection. Initiate registers a
        ' form only when the key is free, and close paths remove the entry only when it refers to
        ' this instance.
        Key = "NewReminder"
        Me.Text = "Reminder"
        ImageKey = "Reminder"
        ' cborepeat.Tag is saved as Repeat_option. It stays "0" until
        ' cboRepeat_SelectionChangeCommitted stores a user-chosen index, so an untouched combo
        ' saves "0".
        Me.Tag = "0"
        cborepeat.Tag = "0"


        SetTabImage()

    End Sub


    ''' <summary>
    ''' Load looks this ID up with OMDB.GetReminder. When a record is found, a save keeps its ID and
    ''' Key; otherwise the form behaves as a new reminder.
    ''' </summary>
    Public Sub New(reminderID As Long)
        Me.New()
        _reminderID = reminderID
    End Sub

    Private Sub SetTabImage()
        TabImage = My.Resources.c_reminder
        TabImageName = "c_reminder.png"
        PluginName = "Reminder"
    End Sub

    ''' <summary>
    ''' Runs when a chip raises RemoveUser. It drops the name from _sendUsersList and its ID from
    ''' the tag, removes the matching chip, returns the candidate to _Emails, and then shrinks
    ''' PnlSendTo back to one line when the remaining content fits.
    ''' </summary>
    Private Sub OnUserRemoved(ByVal username As String)
        Try
            Dim txtFind As FlatTextBox = Me.txtUser
            Dim sPanel As FlowLayoutPanel = Me.FLPanelTo


            sPanel.SuspendLayout()

            If (CheckSendUsersExists(username)) Then
                RemoveSendUsers(username)

                ' Walks backwards so that removing a control does not shift the index of controls
                ' still to be visited.
                For i As Integer = sPanel.Controls.Count - 1 To 0 Step -1

                    If (TypeOf sPanel.Controls(i) Is ReminderUsers) Then
                        Dim userbox As ReminderUsers = DirectCast(sPanel.Controls(i), ReminderUsers)
                        If userbox.uname.Equals(username) Then


                            Dim c As ReminderUser = _removeEmails.Find(Function(x) x.name.ToLower().Equals(username.ToLower()))
                            _Emails.Add(c) ' Adding current removed email into available emails list
                            _removeEmails.RemoveAll(Function(x) x.name.ToString().ToLower().Equals(username.ToLower()))

                            sPanel.Controls.Remove(userbox)
                            Exit For
                        End If

                    End If
                Next
            End If

            'Setting Size  textbox as per availabel space
            For Each ctrl As Control In sPanel.Controls
                ' Resets the entry box to 100x24 so that the width sum below does not include the
                ' stretched width AddReminderUserBox gave it.
                If TypeOf ctrl Is FlatTextBox Then
                    ctrl.Size = New Size(100, 24)
                    Exit For
                End If
            Next

            ' Sum of all child widths, used as a rough test of whether chips and entry box now fit
            ' on a single row.
            Dim totalWidth As Integer = 0

            For Each ctrl As Control In sPanel.Controls
                totalWidth += ctrl.Size.Width
            Next

            'Test for vertical scroll bar
            If (Not IsVScrollVisible(sPanel.Handle)) Then
                If (Me.PnlSendTo.Size.Height >= 50 AndAlso totalWidth < sPanel.Width) Then
                    Me.PnlSendTo.Size = New Size(Me.PnlSendTo.Size.Width, 34)
                    If (IsVScrollVisible(sPanel.Handle)) Then
                        Me.PnlSendTo.Size = New Size(Me.PnlSendTo.Size.Width, 55)
                    End If
                End If
            End If

            sPanel.ResumeLayout()

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Detaches handlers first, then removes the collection entry only when it is this instance, so
    ''' a different form registered under the same key stays registered.
    ''' </summary>
    Private Sub frmAddReminder_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
            If _host.ReminderCollection().ContainsKey(Key) AndAlso Object.ReferenceEquals(_host.ReminderCollection()(Key), Me) Then _host.ReminderCollection().Remove(Key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces label captions with translations. It returns at once when the host reports no
    ''' languages, leaving the designer captions in place.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If ModRemind.PHost.LanguageCount = 0 Then
                Return
            End If

            Me.lblDate1.Text = ModRemind.ChangeLanguageForText("Date:")
            Me.lblAction.Text = ModRemind.ChangeLanguageForText("Action:")

            Me.lblsend.Text = ModRemind.ChangeLanguageForText("Send to:")
            Me.lblRTitle.Text = ModRemind.ChangeLanguageForText("Title:")
            Me.lblwebsite.Text = ModRemind.ChangeLanguageForText("Website:")
            Me.lblApplication.Text = ModRemind.ChangeLanguageForText("Application:")
            Me.lblDetails.Text = ModRemind.ChangeLanguageForText("Details:")
            Me.chkRepeat.Text = ModRemind.ChangeLanguageForText("Repeat this action")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Registers the form with the host, sets the date picker to the culture's short date and short
    ''' time patterns (for example "M/d/yyyy h:mm tt" under en-US), and fixes the row panels at 369
    ''' px wide.
    ''' </summary>
    Private Sub frmAddReminder_Initiate() Handles Me.Initiate
        Try
            ' A failed registration is logged on its own so that the picker and layout setup below
            ' still run.
            Try
                If Not _host.ReminderCollection().ContainsKey(Key) Then _host.ReminderCollection().Add(Key, Me)
            Catch ex As Exception
                Func.LogData("frmAddReminder_Initiate1", ex)
            End Try
            ModRemind.ThinBorder(dtpAddReminder.Handle)
            dtpAddReminder.Format = DateTimePickerFormat.Custom
            dtpAddReminder.CustomFormat = String.Format("{0} {1}", CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)

            pnlAction.Size = New Size(369, 30)
            pnlApplication.Size = New Size(369, 30)
            pnlWebsite.Size = New Size(369, 30)
            pnlTitle.Size = New Size(369, 34)
            PnlSendTo.Size = New Size(369, 34)
            pnlRDate.Size = New Size(369, 30)
            pnlReminder.Size = New Size(369, 250)
            ' In the docked default view the action row gets vertical padding and the host's main
            ' window is activated.
            If (_defaultView) Then
                pnlAction.Padding = New Padding(0, 2, 0, 2)
                _host.ActivateMain()
            End If

            Refresh()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the word before the caret for Ctrl+Backspace. The regex only searches the text up to
    ''' the caret, and $ anchors at the caret. For "open the file" with the caret at the end, the
    ''' match is "file" at index 9, leaving "open the " with the caret at 9. For "open the " it
    ''' removes "the ". Text after the caret is kept.
    ''' </summary>
    Private Sub RemoveWord(ByVal box As FlatTextBox)
        Try
            Dim rgx As New Regex("(^\W)?\w*\W*$", RegexOptions.Compiled)
            Dim match As Match = rgx.Match(box.TBox.Text, 0, box.TBox.SelectionStart)

            If match.Success Then
                box.TBox.Text = box.TBox.Text.Remove(match.Index, match.Length)
                box.TBox.SelectionStart = match.Index
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the form and several inner controls so the shortcuts work wherever focus is. Alt+S
    ''' saves through Okreminder. Escape unregisters the form, closes and disposes it, and in the
    ''' default view also closes its tab.
    ''' </summary>
    Private Sub frmAddReminder_KeyDown(sender As Object, e As KeyEventArgs)
        Try

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        Okreminder()
                        e.SuppressKeyPress = True
                End Select
            End If

            If e.KeyCode = Keys.Escape Then
                If Object.ReferenceEquals(_host.ReminderCollection()(Key), Me) Then _host.ReminderCollection().Remove(Key)
                Close()
                Dispose(True)

                If (_defaultView) Then
                    CloseTab()
                End If
                e.Handled = True
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Commits the grid row that was double-clicked. An already chosen user only clears the entry
    ''' box. A new one gets a chip, a name entry and an ID in the tag, the three structures that
    ''' OnUserRemoved later undoes together.
    ''' </summary>
    Private Sub Users_click(txtb As FlatTextBox)
        Try
            Dim sPanel As FlowLayoutPanel = Me.FLPanelTo

            If (CheckSendUsersExists(CStr(dgvUsers(0, dgvUsers.CurrentRow.Index).Value))) Then

                txtb.TBox.Clear()
                dgvUsers.Visible = False
                txtb.Focus()

            Else
                If dgvUsers.RowCount = 0 Then Return

                Dim str As String = txtb.TBox.Text

                AddReminderUserBox(CStr(dgvUsers(0, dgvUsers.CurrentRow.Index).Value))
                AddSendUsers(CStr(dgvUsers(0, dgvUsers.CurrentRow.Index).Value))
                ' The cell Tag holds the user ID that TtextChanged stored, so the tag receives the
                ' ID while the name list receives the display text.
                AppendUserToTBoxTag(CStr((DirectCast(dgvUsers(0, dgvUsers.CurrentRow.Index), PlainTextAndImageCell).Tag)))

                txtb.TBox.Clear()
                txtb.TBox.Focus()

                dgvUsers.Visible = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the status icon and the name for one cell. The icon sits 5 px in when it is exactly 5
    ''' px wide and 3 px in otherwise. The text starts 16 px in, white on a selected row and black
    ''' otherwise. The font is disposed after each cell.
    ''' </summary>
    Private Sub RenderCellText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Try
            Dim width As Integer = e.FormattedValue.ToString().Length
            Dim txtLoc As New Point(e.CellBounds.X + 10, e.CellBounds.Y + 3)
            Using fnt As New Font("Segoe UI", 9, FontStyle.Regular)
            txtLoc = New Point(e.CellBounds.X + 16, e.CellBounds.Y + 3)
            If DirectCast(dgv(0, e.RowIndex), PlainTextAndImageCell).Image.Width = 5 Then
                e.Graphics.DrawImageUnscaled(DirectCast(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 5, e.CellBounds.Y + 6)
            Else
                e.Graphics.DrawImageUnscaled(DirectCast(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 3, e.CellBounds.Y + 6)
            End If

            If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), fnt, txtLoc, Color.White)
            Else
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), fnt, txtLoc, Color.Black)
            End If
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the grid paint the border, background and selection but not the content, then draws
    ''' icon and text itself and marks the event handled so the default content painting is skipped.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground Or DataGridViewPaintParts.Background Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus)
        RenderCellText(e, dgvUsers)
        e.Handled = True
    End Sub

    Private Sub dgvUsers_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseDoubleClick
        Users_click(txtUser)
    End Sub

    ''' <summary>
    ''' Drives the autocomplete. It takes the trimmed text after the last ";" and matches candidates
    ''' whose name starts with it or has a later word starting with it. Matches are listed by
    ''' descending Rank, each with a status icon, and the grid is placed below the send-to panel. An
    ''' empty word clears and hides the grid.
    ''' </summary>
    Private Sub TtextChanged(txtb As FlatTextBox)
        Try

            Dim iRank As Integer = 0
            Dim searchWord As String = Trim(txtb.TBox.Text)
            Dim pos As Short

            ' For "Sales Desk; fr", only "fr" is searched, so earlier typed names do not affect
            ' the match.
            If searchWord.IndexOf(";") > -1 Then
                pos = searchWord.LastIndexOf(";")
                searchWord = Trim(searchWord.Substring(pos + 1))
            End If

            If String.IsNullOrEmpty(searchWord) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Return
            End If

            ' The column is added in Load, so keystrokes that arrive before the form loads list
            ' nothing.
            If dgvUsers.ColumnCount = 0 Then Return
            ' With the leading space this matches the start of any later word. For "sa" it matches
            ' "Sales Desk" by prefix and "Front Sales" through " SA", but not "Visa Desk".
            Dim DisplayOption As String = " " & UCase(searchWord)
            Dim query = (From c In _Emails.Where(Function(c) c.name.StartsWith(searchWord, StringComparison.OrdinalIgnoreCase) OrElse UCase(c.name).Contains(DisplayOption)) Select c).OrderByDescending(Function(c) c.Rank)

            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' After the clear this is 0. The variable is then used as the index of the row just
            ' added, not as a rank.
            iRank = dgvUsers.RowCount

            For Each itm In query
                Dim row() As String = New String() {itm.name}
                dgvUsers.Rows.Add(row)

                Dim fnt4 As Font = _rowFont
                dgvUsers.Rows(iRank).Height = 20

                dgvUsers(0, iRank).ReadOnly = True
                dgvUsers(0, iRank).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(0, iRank).Style.Font = fnt4

                ' The user ID is stored on the cell so that committing a row can append it to the
                ' recipient tag.
                DirectCast(dgvUsers(0, iRank), PlainTextAndImageCell).Tag = itm.userid
                Dim u As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUser(itm.userid)

                ' Status "F" shows the offline icon, an empty status the online icon, "mobile" the
                ' mobile icon, and any other value the idle icon.
                If (u.Status.Equals("F")) Then
                    DirectCast(dgvUsers(0, iRank), PlainTextAndImageCell).Image = My.Resources.useroffline1
                Else
                    If (u.Status.Equals("")) Then
                        DirectCast(dgvUsers(0, iRank), PlainTextAndImageCell).Image = My.Resources.useronline1
                    Else
                        If (u.Status.Equals("mobile")) Then
                            DirectCast(dgvUsers(0, iRank), PlainTextAndImageCell).Image = My.Resources.mobile
                        Else
                            DirectCast(dgvUsers(0, iRank), PlainTextAndImageCell).Image = My.Resources.useridle3
                        End If

                    End If
                End If

                iRank += 1
            Next

            If Me.dgvUsers.RowCount > 0 Then
                Me.dgvUsers.Visible = True
            Else
                Me.dgvUsers.Visible = False
            End If

            ' TBox.Focus() returns True only when the box gets focus, so the grid is positioned
            ' and shown only while the entry box can be typed in.
            If Me.dgvUsers.RowCount > 0 AndAlso txtb.TBox.Focus() Then
                Dim PnlSendToHeight As Integer = PnlSendTo.Size.Height

                Dim loc As Point = txtb.PointToScreen(txtb.Location)
                ' The screen point computed above is overwritten. X is the box's left plus 85, and
                ' Y is the send-to panel height plus 60, for example 94 when the panel is 34 px
                ' high.
                loc.X = txtb.Left + 85
                loc.Y = PnlSendTo.Size.Height + 60
                dgvUsers.Location = loc
                ' Keeps the grid inside the send-to panel's right edge. At X 300 with a 200 px
                ' grid and a 450 px panel, 500 exceeds 450, so X moves to 250.
                If (dgvUsers.Location.X + dgvUsers.Size.Width > pnltxtSendTo.Size.Width) Then
                    dgvUsers.Location = New Point(dgvUsers.Location.X - ((dgvUsers.Location.X + dgvUsers.Size.Width) - pnltxtSendTo.Size.Width), dgvUsers.Location.Y)
                End If

                ' Three matches give a 75 px grid, while five or more are capped at 110 px and the
                ' grid scrolls.
                If (Me.dgvUsers.RowCount < 5) Then
                    Me.dgvUsers.Height = Me.dgvUsers.RowCount * 25
                Else
                    Me.dgvUsers.Height = 110
                End If

                Me.dgvUsers(0, 0).Selected = True
                Me.dgvUsers.BringToFront()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits the current grid row when Enter is pressed in the entry box. It does nothing when no
    ''' row is current, and only clears the box when that user is already chosen.
    ''' </summary>
    Private Sub tKeyDown(txt As FlatTextBox)
        Try

            If IsNothing(dgvUsers.CurrentRow) Then Return

            If (CheckSendUsersExists(dgvUsers(0, dgvUsers.CurrentRow.Index).Value)) Then

                txt.TBox.Clear()
                dgvUsers.Visible = False
                txt.Focus()

            Else
                AddSendUsers(dgvUsers(0, dgvUsers.CurrentRow.Index).Value)
                AppendUserToTBoxTag(CStr((DirectCast(dgvUsers(0, dgvUsers.CurrentRow.Index), PlainTextAndImageCell).Tag)))

                AddReminderUserBox(dgvUsers(0, dgvUsers.CurrentRow.Index).Value)

                txt.TBox.Clear()
                txt.TBox.Focus()

                dgvUsers.Visible = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a chip for one user and wires its RemoveUser event to OnUserRemoved. It moves the
    ''' candidate from _Emails to _removeEmails, then widens the entry box to fill the rest of the
    ''' row and grows PnlSendTo when the chips start to scroll.
    ''' </summary>
    Public Sub AddReminderUserBox(ByVal username As String)
        Try
            Dim sPanel As FlowLayoutPanel = Me.FLPanelTo
            Dim txtFind As FlatTextBox = Me.txtUser

            Dim uUser = New ReminderUsers(username)
            AddHandler uUser.RemoveUser, AddressOf OnUserRemoved

            uUser.Dock = DockStyle.None


            txtFind.Size = New Size(150, 18)
            ' Removing and re-adding the entry box keeps it as the last child, so chips always
            ' flow before it. UserRemovedOnBackSpace relies on this order.
            sPanel.Controls.Remove(txtFind)
            sPanel.Controls.Add(uUser)
            sPanel.Controls.Add(txtFind)

            ' Matching is case-insensitive. When the name is not among the candidates, Find yields
            ' Nothing; OnSelectedUsers filters such entries out when it restores the list.
            Dim uProcess As ReminderUser = _Emails.Find(Function(x) x.name.ToLower().Equals(username.ToLower()))
            _removeEmails.Add(uProcess)
            _Emails.RemoveAll(Function(x) x.name.ToString().ToLower().Equals(username.ToLower()))

            For Each ctrl As Control In sPanel.Controls
                If (TypeOf ctrl Is FlatTextBox) Then
                    ctrl.Size = New Size(100, 24)
                    ' Stretches the box to the space left on the row. For a 369 px panel, a box at
                    ' left 120 and an 80 px chip, the width is 369 - (120 + 80 + 50) = 119. A
                    ' result under 50 reverts to 100 px, which wraps the box onto the next line.
                    ctrl.Width = sPanel.Width - (ctrl.Left + uUser.Size.Width + 50)
                    If (ctrl.Width < 50) Then
                        ctrl.Size = New Size(100, 24)
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next

            ' The panel grows to 55 px only when the flow panel shows a scroll bar and holds more
            ' than the entry box and one chip.
            If (sPanel.VerticalScroll.Visible) Then
                If (PnlSendTo.Size.Height < 55 AndAlso sPanel.Controls.Count > 2) Then
                    PnlSendTo.Size = New Size(PnlSendTo.Size.Width, 55)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the chip just before the entry box, that is the last user added. When the entry box
    ''' is the first child there are no chips and nothing happens.
    ''' </summary>
    Private Sub UserRemovedOnBackSpace()
        Try
            For i As Integer = FLPanelTo.Controls.Count - 1 To 0 Step -1
                If (TypeOf FLPanelTo.Controls(i) Is FlatTextBox) Then
                    If (i - 1 < 0) Then Return
                    DirectCast(FLPanelTo.Controls(i - 1), ReminderUsers).CloseUser()
                    Exit For
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keys in the recipient box. Backspace on an empty box removes the last chip, Enter commits
    ''' the highlighted suggestion, and Down moves the selection into the grid.
    ''' frmAddReminder_KeyDown is also attached to this box, so Escape reaches both handlers.
    ''' </summary>
    Private Sub txtUser_KeyDown(sender As Object, e As KeyEventArgs)
        Try

            If e.KeyCode = Keys.Escape Then
                e.SuppressKeyPress = True
                Me.Close()
            End If

            If e.KeyCode = Keys.Back AndAlso ((txtUser.TBox).Text.Equals("")) Then
                UserRemovedOnBackSpace()
                e.SuppressKeyPress = True
            End If

            If e.KeyCode = Keys.Enter Then
                tKeyDown(txtUser)
                e.SuppressKeyPress = True
            End If

            'Setting focus to listbox if Down and Up key is pressed
            If e.KeyCode = Keys.Down Then

                ' Moving into the grid needs at least two rows, because the next row after the
                ' current cell is selected.
                If dgvUsers.Visible = False Then Return
                If dgvUsers.Rows.Count < 2 Then Return

                DirectCast(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True

                dgvUsers.Focus()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the suggestion list whenever the recipient box gets focus, so a stale list does not
    ''' stay open.
    ''' </summary>
    Private Sub txtUser_GotFocus(sender As Object, e As EventArgs) Handles txtUser.GotFocus
        If dgvUsers.Visible Then
            dgvUsers.Visible = False
        End If
    End Sub

    Private Sub txtUser_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)

        If e.KeyCode = Keys.Tab Then
            tKeyDown(txtUser)
            e.IsInputKey = True
        End If
    End Sub

    Private Sub txtUser_TextChanged(sender As Object, e As EventArgs)
        TtextChanged(txtUser)
    End Sub

    ''' <summary>
    ''' Win32 call that reads a window's style bits. GWL_STYLE (-16) selects the style word, in
    ''' which WS_VSCROLL is set while a vertical scroll bar is shown.
    ''' </summary>
    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal Hwnd As Integer, ByVal nIndex As Integer) As Integer
    Private Const GWL_STYLE = (-16)
    Private Const WS_VSCROLL = &H200000
    Private Const WS_HSCROLL = &H100000

    ''' <summary>
    ''' Reads the native style bit instead of the control's VerticalScroll property. For a style of
    ''' &amp;H56210000, the AND with &amp;H200000 is nonzero, so the result is True.
    ''' </summary>
    Public Function IsVScrollVisible(ByVal Hwnd As Int64) As Boolean
        If ((GetWindowLong(Hwnd, GWL_STYLE) And WS_VSCROLL) = WS_VSCROLL) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds the candidate list from the cached user list, copying name, ID and rank. It returns
    ''' early when candidates already exist, so a second call does not add duplicates.
    ''' </summary>
    Public Function LoadUsers()
        Try
            If _Emails.Count > 0 Then Return Nothing

            For Each c As UserInfo In _userslist
                Dim rEmail = New ReminderUser()
                rEmail.name = c.Name
                rEmail.userid = c.UserId
                rEmail.Rank = c.Rank
                _Emails.Add(rEmail)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Prepares the autocomplete column, the candidates and the handlers, keeps a floating form on
    ''' screen and translates the labels. It then follows one of two paths: shortcut mode fills the
    ''' fields and saves at once, while the normal path reads the list form and any stored reminder
    ''' to set up the date and combos.
    ''' </summary>
    Private Sub frmAddReminder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            txtDetails.TBox.Multiline = True
            dgvUsers.AllowUserToAddRows = False

            ' The grid gets its single text-and-image column here. TtextChanged and the cell
            ' painter both depend on column 0 being this type.
            Dim pUser As New TextAndImageColumn(TextAndImageType.Plain)
            pUser.Image = My.Resources.useronline1

            pUser.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            pUser.ReadOnly = True
            pUser.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvUsers.Columns.Insert(0, pUser)


            _currentUser = UserServices.GetCurrentUser()

            LoadUsers()


            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.SupportsTransparentBackColor, True)
            FLPanelTo.HorizontalScroll.Enabled = False
            FLPanelTo.HorizontalScroll.Visible = False

            Common.Moddoublebuffer.DoubleBuffered(FLPanelTo)
            AddHandlers()

            ' For a floating form, for example Left 1700 and Width 400 on a 1920 px virtual
            ' screen, 2100 exceeds 1920, so Left becomes 1500.
            If Not _defaultView AndAlso Left + Width > Modcommon.SystemVirtualScreenWidth() Then
                Left = Modcommon.SystemVirtualScreenWidth() - Width - 20
            End If

            ChangeLanguage()

            If remindershortcut Then

                LoadCboReminder()
                CheckReminderRTL()

                ' "E" never equals a numeric index, so the first committed action choice always
                ' runs ShowOptions.
                cboAction.Tag = "E"
                _users = UserServices.GetUserList()
                Me.Text = "New Reminder"
                ' Assigning -1 to this String field stores "-1".
                MRmdRowData = -1
                ShowOptions(0)

                If Not dname.Trim.Equals("") Then
                    ' "all" adds every user's name and ID but creates no chips, so the recipients
                    ' are saved without appearing in the send-to box.
                    If dname.ToLower.Equals("all") Then
                        For Each u As UserInfo In _userslist
                            AddSendUsers(u.Name)
                            If (txtUser.TBox.Tag Is Nothing) Then
                                txtUser.TBox.Tag = ""
                            End If
                            AppendUserToTBoxTag(CStr(u.UserId))
                        Next
                    Else
                        If (Not dname.ToLower.Equals("me")) Then
                            AddSendUsers(dname)

                            Dim user As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUserByName(dname)
                            AppendUserToTBoxTag(CStr(user.UserId))
                        End If
                    End If
                End If
                txtDetails.TBox.Text = remindermsg
                ' The message fills both title and details so that either the remind-me or the
                ' remind-user validation finds text.
                txtTitle.TBox.Text = remindermsg

                ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the
                ' layout stays at option 0 while the chosen action is saved.
                cboAction.SelectedIndex = MType
                Okreminder()

            Else
                _fReminder = TryCast(_listForm, frmReminder)
                _users = UserServices.GetUserList()
                Dim pDate As String = _fReminder.CalendarInterface.GetSelReminderDate()
                ' The ID is looked up, then reset to 0 and an empty key, and restored only when a
                ' record exists. A missing record is therefore saved as a new one.
                Dim savedReminder As Reminder = OMDB.GetReminder(_reminderID)
                _reminderID = 0
                _messageID = String.Empty

                If savedReminder IsNot Nothing Then
                    _reminderID = savedReminder.ReminderID
                    _messageID = savedReminder.Key
                End If

                If Not MMode.Equals("Edit") Then

                    ' With a date selected in the calendar, that date and the current list row's
                    ' tag are used. Otherwise the list's picker is moved to now and the row marker
                    ' becomes -1.
                    If (Not String.IsNullOrEmpty(pDate)) Then
                        Mdate = pDate
                        MRmdRowData = _fReminder.dgvReminder(0, _fReminder.dgvReminder.CurrentRow.Index).Tag
                    Else

                        _fReminder.SetValueToDatePicker(Now)
                        Mdate = ConvertFullDate(Now)

                        MRmdRowData = -1
                    End If

                    cboAction.Tag = "E"
                    Me.Text = "New Reminder"

                    ShowOptions(0)


                    ' A stored reminder's own time replaces the calendar date as the baseline that
                    ' DoEditOperation compares against.
                    If savedReminder IsNot Nothing Then
                        Mdate = DateKeyFormat(savedReminder.ReminderTime)
                    End If
                    LoadCboReminder()

                End If

                CheckReminderRTL()

                SetTemplateColor()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order of these items defines the action indexes 0 to 6 that ShowOptions, CheckValidity,
    ''' Okreminder and the stored Type all share, so reordering them changes what saved reminders
    ''' mean.
    ''' </summary>
    Public Sub LoadCboReminder()
        Try

            Dim cboitems As ComboBox = CType(cboAction, ComboBox)

            cboitems.Items.Clear()
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Remind Me"))
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Remind user"))
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Run application"))
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Open website"))
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Log off computer"))
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Shut down computer"))
            cboitems.Items.Add(ModRemind.ChangeLanguageForText("Reboot computer"))
            ' Set in code, so SelectionChangeCommitted does not fire and cboAction.Tag keeps
            ' whatever value the caller set.
            cboAction.SelectedIndex = 0

            Dim cboItemsRepeat As ComboBox = CType(cborepeat, ComboBox)

            cboItemsRepeat.Items.Clear()

            ' Repeat choices 0 to 3 (day, week, month, year). The committed index is kept in
            ' cborepeat.Tag and saved as Repeat_option.
            cboItemsRepeat.Items.Add(ModRemind.ChangeLanguageForText("Every Day"))
            cboItemsRepeat.Items.Add(ModRemind.ChangeLanguageForText("Every Week"))
            cboItemsRepeat.Items.Add(ModRemind.ChangeLanguageForText("Every Month"))
            cboItemsRepeat.Items.Add(ModRemind.ChangeLanguageForText("Every Year"))

            cborepeat.SelectedIndex = 0
            ' Syncs the repeat combo's enabled state with the checkbox after the combos are
            ' refilled.
            ToggleRepeatOption()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False after showing a message and focusing the field to fix. A visible picker set in
    ''' the past is rejected unless Repeat is checked. Each action then needs its own field: a
    ''' title, recipients plus details, an existing file, or a website; the power actions need
    ''' nothing. An exception is logged and yields False.
    ''' </summary>
    Private Function CheckValidity() As Boolean
        Try

            ' For example, a picker at 09:00 today checked at 10:00 is refused unless the reminder
            ' repeats.
            If dtpAddReminder.Visible AndAlso dtpAddReminder.Value < Now AndAlso (Not chkRepeat.Checked) Then
                MsgBox(ModRemind.ChangeLanguageForText("You can't add a reminder to the past"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                dtpAddReminder.Focus()
                Return False
            End If

            If cboAction.SelectedIndex = 0 OrElse cboAction.SelectedIndex = -1 Then
                If txtTitle.TBox.Text.Trim.Length = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please fill title of the reminder!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    txtTitle.TBox.Focus()
                    Return False
                Else
                    Return True
                End If
            ElseIf cboAction.SelectedIndex = 1 Then
                If GetSendUsersCount() = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please select any one of the users!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    btnUser.Focus()
                    Return False
                ElseIf txtDetails.TBox.Text.Trim.Length = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please fill details to be send!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    txtDetails.Focus()
                    Return False
                Else
                    Return True
                End If
            ElseIf cboAction.SelectedIndex = 2 Then
                If txtApplication.TBox.Text.Trim.Length = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please select any one application!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    btnBrowse.Focus()
                    Return False
                ElseIf Not System.IO.File.Exists(txtApplication.TBox.Text) Then
                    MsgBox(ModRemind.ChangeLanguageForText("File doesn't exist."), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    txtApplication.TBox.SelectionStart = 0
                    txtApplication.TBox.SelectionLength = Len(txtApplication.TBox.Text)
                    txtApplication.TBox.Focus()

                    Return False
                Else
                    Return True
                End If
            ElseIf cboAction.SelectedIndex = 3 Then
                If txtWebsite.TBox.Text.Trim.Length = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please specify any website address!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    txtWebsite.TBox.Focus()
                    Return False
                Else
                    Return True
                End If
            ElseIf cboAction.SelectedIndex = 4 OrElse cboAction.SelectedIndex = 5 OrElse cboAction.SelectedIndex = 6 Then
                Return True
            ElseIf cboAction.SelectedIndex = 7 Then
                If GetSendUsersCount() = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please select any one of the users!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    btnUser.Focus()
                    Return False

                ElseIf txtDetails.TBox.Text.Trim.Length = 0 Then
                    MsgBox(ModRemind.ChangeLanguageForText("Please fill details to be send!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                    txtDetails.Focus()
                    Return False
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hides every optional row first and then shows the rows for the chosen action. The user panel
    ''' is 140 px for title and details, 32 px for application or website, and 100 px for the power
    ''' actions, which show a warning label in place of the details box.
    ''' </summary>
    Public Sub ShowOptions(ByVal pIndex As Integer)
        Try

            pnlTitle.Visible = False
            PnlSendTo.Visible = False
            pnlApplication.Visible = False
            pnlWebsite.Visible = False
            lblShutdown.Visible = False
            pnlDetails.Visible = False
            lblDetails.Visible = False
            pnltxtDetails.Visible = False

            If (_defaultView) Then
                pnlAction.Padding = New Padding(0, 2, 0, 2)
            End If

            Select Case pIndex
                Case 0

                    If pnlUser.Height <> 140 Then
                        pnlUser.Height = 140
                    End If

                    lblImgBell.Image = My.Resources.remindme_n_20

                    lblDetails.Visible = True
                    pnltxtDetails.Visible = True
                    pnlDetails.Visible = True
                    pnlTitle.Visible = True

                Case 1
                    If pnlUser.Height <> 140 Then
                        pnlUser.Height = 140
                    End If
                    pnltxtDetails.Visible = True
                    lblImgBell.Image = My.Resources.reminduser_n_18

                    lblDetails.Visible = True
                    pnlDetails.Visible = True
                    PnlSendTo.Visible = True
                    ' Focuses the recipient box so the user can start typing names straight away.
                    txtUser.Focus()

                Case 2

                    pnlUser.Height = 32
                    pnlApplication.Visible = True
                    lblImgBell.Image = My.Resources.run_n_18

                Case 3

                    pnlUser.Height = 32
                    pnlWebsite.Visible = True
                    lblImgBell.Image = My.Resources.web_n_18

                    If txtWebsite.TBox.Text.Trim.Length = 0 Then
                        txtWebsite.TBox.Text = "http://"
                        txtWebsite.TBox.SelectionStart = 0
                        txtWebsite.TBox.SelectionLength = txtWebsite.Text.Trim.Length
                    End If

                Case 4

                    pnlUser.Height = 100
                    pnlDetails.Visible = True
                    lblShutdown.Visible = True
                    lblDetails.Visible = False
                    pnltxtDetails.Visible = False
                    lblShutdown.Text = ModRemind.ChangeLanguageForText("This option automatically log off your computer after remind you 10 seconds by the time you specified.")
                    lblImgBell.Image = My.Resources.logoff_n_18

                Case 5

                    pnlUser.Height = 100
                    pnlDetails.Visible = True
                    lblShutdown.Visible = True
                    lblDetails.Visible = False
                    pnltxtDetails.Visible = False
                    lblShutdown.Text = ModRemind.ChangeLanguageForText("This option automatically Shut down your computer after remind you 10 seconds by the time you specified.")
                    lblImgBell.Image = My.Resources.shutdown_n_18

                Case 6

                    pnlUser.Height = 100
                    pnlDetails.Visible = True
                    lblShutdown.Visible = True
                    lblDetails.Visible = False
                    pnltxtDetails.Visible = False
                    lblShutdown.Text = ModRemind.ChangeLanguageForText("This option automatically reboot your computer after remind you 10 seconds by the time you specified.")
                    lblImgBell.Image = My.Resources.reboot_n_18

            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole selection with the dialog's result. The tag becomes the returned keys,
    ''' names are rebuilt from those IDs, every chip is removed and every chosen candidate goes back
    ''' to _Emails, then chips are recreated from the display names.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As Common.SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)

        Dim sPanel As FlowLayoutPanel = Me.FLPanelTo

        txtUser.TBox.Tag = userKeys
        _sendUsersList.Clear()
        SetSendUsers(userKeys)
        ' For "Sales Desk;Front Sales;", the split gives a trailing empty entry, which the loop
        ' below skips.
        Dim names() As String = Split(displayNames, ";")

        For i As Integer = sPanel.Controls.Count - 1 To 0 Step -1
            If (TypeOf sPanel.Controls(i) Is ReminderUsers) Then
                sPanel.Controls.Remove(sPanel.Controls(i))
            End If
        Next

        ' Nothing entries are filtered out before the candidates are restored to the autocomplete
        ' pool.
        _Emails.AddRange(_removeEmails.Where(Function(x) x IsNot Nothing))
        _removeEmails.Clear()

        ' With no keys the method returns here without disposing the dialog, so the next btnUser
        ' click shows the same instance again.
        If userKeys.Equals("") Then
            txtUser.Focus()
            Return
        End If

        For lcnt As Integer = 0 To UBound(names)
            If names(lcnt).Trim.Equals("") Then Continue For
            AddReminderUserBox(names(lcnt))
        Next

        txtUser.Focus()

        fSelectUsers.Dispose()
        fSelectUsers = Nothing

    End Sub

    ''' <summary>
    ''' Disposes the dialog when it closes without a selection, so btnUser_Click creates a new one
    ''' next time.
    ''' </summary>
    Private Sub OnClose(ByVal fUsers As Common.SelectedUsersMaster)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub

    ''' <summary>
    ''' Stores the host and takes its list form as the reminder list only when that form is named
    ''' "frmReminder". A Nothing host changes nothing.
    ''' </summary>
    Public Sub sethost(hostt As Plugin.IPluginHost)
        Try
            Dim listForm As PlugIn.List

            If hostt Is Nothing Then Return

            _host = hostt
            listForm = _host.GetListForm

            If (Not listForm Is Nothing) AndAlso listForm.Name.Equals("frmReminder") Then _fReminder = _host.GetListForm
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Single save path, used by the Save label, Alt+S and shortcut mode. It validates, writes
    ''' through DoAddOperation or DoEditOperation, refreshes the list form according to the flags
    ''' those operations set, restarts the scheduler, optionally syncs with the server and closes
    ''' the form.
    ''' </summary>
    Public Sub Okreminder()

        Dim IsAddRec As Boolean, users As String, Mdatepick As String, MdateLbl As String = String.Empty
        Try

            ' Remembers the list grid's scroll position so it can be restored after the refresh
            ' below.
            If Not (_fReminder Is Nothing) Then _fReminder.ScrollRowIndex = _fReminder.dgvReminder.FirstDisplayedScrollingRowIndex

            ' Moves focus off the picker before its Value is read below.
            If dtpAddReminder.Focused Then
                ActiveControl = Nothing
            End If

            ' In shortcut mode there is no user to correct the input, so a failed validation
            ' closes the form and its tab.
            If Not CheckValidity() Then
                If remindershortcut Then
                    Me.Close()
                    Dispose(True)
                    CloseTab()
                End If
                Return
            End If


            ' These flags are set by the add and edit operations and read after them, so they are
            ' reset for every save.
            Errorflag = False
            BolExist = False
            MbolReferesh = False

            Mdatepick = DateKeyFormat(dtpAddReminder.Value)

            'Convert Label date(Like[27 Jun 2008 Friday 04:13 PM] to Date)
            Try
                ' A label that cannot be parsed is logged and leaves MdateLbl empty. The label
                ' date is only used while the picker is hidden.
                If Not String.IsNullOrEmpty(lblDate.Text) Then
                    MdateLbl = ConvertFullDateWithoutSecond(ToDateTime(lblDate.Text))
                End If
            Catch ex As Exception
                Func.LogData("Okreminder1", ex)
            End Try

            ' The picker's value is used when the picker is visible; otherwise the date shown in
            ' the label is used.
            Dim date1bycondition As String = IIf(dtpAddReminder.Visible = True, Mdatepick, MdateLbl)

            Select Case MMode
                Case "Add"

                    Select Case cboAction.SelectedIndex
                        Case -1, 0
                            ' The same argument layout is used for every action. Title and details
                            ' come from their boxes, the user-ID tag goes in only for action 1,
                            ' and the application path or URL is passed as pApplication, which the
                            ' operation stores as Details when details are empty.
                            IsAddRec = DoAddOperation(date1bycondition, txtTitle.TBox.Text, txtDetails.TBox.Text, "", "", 0, "", "", cborepeat.Tag)
                        Case 1
                            IsAddRec = DoAddOperation(date1bycondition, "", txtDetails.TBox.Text, GetSendUsers, "", 1, txtUser.TBox.Tag, "", cborepeat.Tag)

                        Case 2
                            IsAddRec = DoAddOperation(date1bycondition, "", "", "", txtApplication.TBox.Text, 2, "", "", cborepeat.Tag)
                        Case 3
                            IsAddRec = DoAddOperation(date1bycondition, "", "", "", txtWebsite.TBox.Text, 3, "", "", cborepeat.Tag)
                        Case 4
                            IsAddRec = DoAddOperation(date1bycondition, "", "", "", "", 4, "", "", cborepeat.Tag)
                        Case 5
                            IsAddRec = DoAddOperation(date1bycondition, "", "", "", "", 5, "", "", cborepeat.Tag)
                        Case 6
                            IsAddRec = DoAddOperation(date1bycondition, "", "", "", "", 6, "", "", cborepeat.Tag)
                    End Select

                Case Else

                    ' Edit mode uses the same layout per action, with 0 passed as the item index.
                    Select Case cboAction.SelectedIndex

                        Case 0
                            IsAddRec = DoEditOperation(date1bycondition, txtTitle.TBox.Text, txtDetails.TBox.Text, "", "", 0, "", 0, "", cborepeat.Tag)
                        Case 1
                            IsAddRec = DoEditOperation(date1bycondition, "", txtDetails.TBox.Text, GetSendUsers, "", 1, txtUser.TBox.Tag, 0, "", cborepeat.Tag)
                        Case 2
                            IsAddRec = DoEditOperation(date1bycondition, "", "", "", txtApplication.TBox.Text, 2, "", 0, "", cborepeat.Tag)
                        Case 3
                            IsAddRec = DoEditOperation(date1bycondition, "", "", "", txtWebsite.TBox.Text, 3, "", 0, "", cborepeat.Tag)
                        Case 4
                            IsAddRec = DoEditOperation(date1bycondition, "", "", "", "", 4, "", 0, "", cborepeat.Tag)
                        Case 5
                            IsAddRec = DoEditOperation(date1bycondition, "", "", "", "", 5, "", 0, "", cborepeat.Tag)
                        Case 6
                            IsAddRec = DoEditOperation(date1bycondition, "", "", "", "", 6, "", 0, "", cborepeat.Tag)
                    End Select

            End Select

            ' Errorflag is set only by DoEditOperation, when a date change would overwrite a
            ' repeating reminder.
            If Not Errorflag Then
                ' Fetches the list form again from the host when the stored one is missing or
                ' disposed, and accepts it only when it is a frmReminder.
                If _fReminder Is Nothing OrElse _fReminder.IsDisposed Then
                    Dim item As PlugIn.List = ModRemind.PHost.GetListForm()
                    If (Not item Is Nothing) AndAlso item.GetType.Equals(GetType(frmReminder)) Then
                        _fReminder = DirectCast(item, frmReminder)
                    End If
                End If

                ' Normally the calendar redraws from this form. After a repeating reminder was
                ' changed (MbolReferesh), its entry is cleared by ID instead. A failed operation
                ' still triggers a redraw.
                If (Not BolExist) AndAlso (Not _fReminder Is Nothing) AndAlso (Not _fReminder.IsDisposed) Then

                    If IsAddRec Then

                        If Not MbolReferesh Then
                            _fReminder.CalendarInterface.UpdateReminder(Me)
                        ElseIf _reminderID > 0 AndAlso Not (_fReminder Is Nothing) Then
                            _fReminder.ClearReminderByReminderID(_reminderID, ToDateTime(date1bycondition), cboAction.SelectedIndex, False)
                        End If
                    Else
                        _fReminder.CalendarInterface.UpdateReminder(Me)
                    End If
                End If
            Else
                MsgBox(ModRemind.ChangeLanguageForText("You can't overwrite! Because a repeated action already exist in the time you specified!"), MsgBoxStyle.Information, Modcommon.PRODUCT_NAME)
                If remindershortcut Then
                    Me.Close()
                    Dispose(True)
                    CloseTab()
                End If
                Return
            End If

            ' Runs after every save that gets past the overwrite check.
            ReminderScheduler.StartTimer()

            If Not (_fReminder Is Nothing) AndAlso Not _fReminder.IsDisposed Then
                Try
                    ' Restoring the saved index can fail when the refreshed list has fewer rows;
                    ' the failure is only logged.
                    _fReminder.dgvReminder.FirstDisplayedScrollingRowIndex = _fReminder.ScrollRowIndex
                Catch ex As Exception
                    Func.LogData(ex)
                End Try
            End If

            ' Syncs only with servers the host reports as recent enough. Recipient reminders use
            ' the shared-notes sync and all other actions use the normal one.
            If (PHost.IsAbove1_9_33Server()) Then
                If (cboAction.SelectedIndex = 1 OrElse cboAction.SelectedIndex = 7) Then
                    ISYNC_SERVER.ThreadSynchronizeShareNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, False)
                Else
                    ISYNC_SERVER.ThreadSynchronizeNormalNotesWithServer(PHost, PLUGIN_ID, OM_DB_PATH, False)
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

        ' Reached after a normal save and after a logged exception alike, so the form and its tab
        ' always close here.
        Me.Close()
        Me.Dispose(True)
        CloseTab()
    End Sub

    ''' <summary>
    ''' Scans column 2 tags of the list grid for a time equal to the picker's time to the minute and
    ''' returns that tag, or Nothing when no row matches or no list form is known.
    ''' </summary>
    Private Function GetRepeatedAction() As String
        Dim RpDate As String

        Dim pDate As String = ConvertFullDateWithoutSecond(dtpAddReminder.Value)

        Try

            If _fReminder Is Nothing Then Return RpDate
            For i As Integer = 0 To _fReminder.dgvReminder.RowCount - 1

                _fReminder.dgvReminder.FirstDisplayedScrollingRowIndex = 0

                If _fReminder.dgvReminder(2, i).Tag <> Nothing Then
                    Dim CurDate As String = ConvertFullDateWithoutSecond(ToDateTime(_fReminder.dgvReminder(2, i).Tag.ToString))

                    If CurDate <> pDate Then Continue For

                    'Match with current date
                    If CurDate = pDate Then
                        RpDate = _fReminder.dgvReminder(2, i).Tag
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return RpDate
    End Function

    'To do operation of add 
    Private Function DoAddOperation(ByVal pDate As String, ByVal pTitle As String, ByVal pDetails As String, _
                           ByVal pUserNames As String, ByVal pApplication As String, ByVal pType As String, ByVal pUsers As String, _
                           Optional ByVal pClear As String = "", Optional ByVal repeatoption As String = "") As Boolean

        ' Builds a Reminder from the arguments and writes it with OMDB.AddReminder. Repeat and
        ' repeat option are read straight from the checkbox and from cborepeat.Tag rather than
        ' from the parameters. Returns True on success; an exception is logged and the function
        ' returns False.
        Dim R As Reminder

        Try
            R = New Reminder

            ' An empty details value is replaced by pApplication, which is how the application
            ' path or website URL is stored for actions 2 and 3.
            If pDetails.Equals("") Then
                pDetails = pApplication
            End If

            R.ReminderID = _reminderID

            R.Title = pTitle
            R.Details = pDetails
            R.Type = pType
            R.Users = pUsers
            ' CheckState converts to 0 for unchecked and 1 for checked.
            R.Repeat = CInt(chkRepeat.CheckState)
            R.Repeat_option = cborepeat.Tag
            R.ReminderTime = ToDateTime(pDate)
            R.Key = _messageID

            ' The ID returned here replaces _reminderID, so later list updates from this form
            ' refer to the stored record.
            _reminderID = OMDB.AddReminder(UserServices.GetCurrentUserID(), R)

            R = Nothing

            Return True

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    'To do operation of Edit
    Private Function DoEditOperation(ByVal pDate As String, ByVal pTitle As String, ByVal pDetails As String, _
                            ByVal pUserNames As String, ByVal pApplication As String, ByVal pType As String, ByVal pUsers As String, _
                            Optional ByVal pItemIndex As Integer = 0, Optional ByVal pClear As String = "", Optional ByVal repeatoption As String = "") As Boolean

        ' Saves changes to an existing reminder. With the picker visible, an unchanged date
        ' updates in place. A changed date deletes the old record and adds a new one, unless the
        ' old one repeats, which sets Errorflag. With the picker hidden, the repeat state decides
        ' between deleting, flagging a refresh and updating. A missing record is always added.
        Dim eDate As String = String.Empty, rType As String
        Dim r As Reminder
        Dim recordExists As Boolean
        Dim currentUserId As Long = UserServices.GetCurrentUserID()
        Try

            If String.IsNullOrEmpty(pUsers) Then
                pUsers = String.Empty
            End If

            r = OMDB.GetReminder(_reminderID)

            ' Only here does comparing the date with Mdate decide whether the record can be
            ' updated in place.
            If dtpAddReminder.Visible Then

                'If Date has not changed
                If pDate = Mdate Then
                    recordExists = True
                    'If Date has changed and new date already exist
                ElseIf Not r Is Nothing Then
                    ' A repeating reminder cannot be moved to another date here. The flag makes
                    ' Okreminder show the overwrite message.
                    If r.Repeat = "1" Then
                        Errorflag = True
                        Return False
                    End If

                    ' The old record is deleted so that the new date is stored as a new record
                    ' with the same ID and key.
                    OMDB.DeleteReminder(currentUserId, r.Key, r.ReminderID)
                    r = Nothing

                    recordExists = False
                    rType = IIf(CDate(pDate) <= Now, "1", "0")


                    'If Date has changed and new date doesnt exists
                Else
                    ' Deletes the stored record, if any, before the date-changed record is added
                    ' below.
                    If Not r Is Nothing Then OMDB.DeleteReminder(currentUserId, r.Key, r.ReminderID)
                    r = Nothing
                    recordExists = False
                    rType = IIf(CDate(pDate) <= Now, "1", "0")
                End If

            Else

                ' Label-date path. Turning off repeat on a repeating reminder either deletes it,
                ' when its date is already past, or updates it and flags a refresh when the date
                ' moved. Every other existing record is updated in place. When no record exists,
                ' recordExists stays False and a new one is added.
                If Not r Is Nothing Then
                    If r.Repeat = "1" Then

                        If CInt(chkRepeat.CheckState) = 0 Then

                            ' This is a string comparison, so the result follows the text order of
                            ' the two formatted dates.
                            If pDate < ConvertDate(Now) Then

                                OMDB.DeleteReminder(currentUserId, r.Key, r.ReminderID)

                                MbolReferesh = True
                                Return True
                            Else

                                If ConvertDate(ToDateTime(MSourceDate)) <> ToDateTime(ConvertDate(dtpAddReminder.Value)) Then
                                    MbolReferesh = True
                                    ' Sets the return value early; the method still goes on to
                                    ' update the record below.
                                    DoEditOperation = True
                                End If
                                recordExists = True
                            End If
                        Else
                            recordExists = True
                        End If
                    Else
                        recordExists = True
                        MbolReferesh = False
                    End If
                End If
            End If

            ' The new record keeps the current _reminderID and _messageID.
            If Not recordExists Then
                If pDetails.Equals("") Then
                    pDetails = pApplication
                End If

                r = New Reminder

                r.ReminderID = _reminderID

                r.Title = pTitle
                r.Details = pDetails
                r.Type = pType
                r.Users = pUsers
                r.Repeat = CInt(chkRepeat.CheckState)
                r.Repeat_option = cborepeat.Tag
                r.ReminderTime = ToDateTime(pDate)
                r.Key = _messageID

                OMDB.AddReminder(currentUserId, r)

            Else
                If pDetails.Equals("") Then
                    pDetails = pApplication
                End If

                ' Overwrites every field of the loaded record, then updates it by its key.
                With r

                    .ReminderID = _reminderID

                    .ReminderTime = ToDateTime(pDate)
                    .Key = _messageID
                    .Title = pTitle
                    .Details = pDetails
                    .Type = pType
                    .Users = pUsers
                    .Repeat = CInt(chkRepeat.CheckState)
                    .Repeat_option = cborepeat.Tag
                    OMDB.UpdateReminder(currentUserId, .Key, r)

                End With

            End If

            r = Nothing
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text stored as the description: the trimmed application path for action 2, the
    ''' trimmed URL for action 3, and the details text for every other action.
    ''' </summary>
    Private Function GetDescription() As String

        Dim stemp As String

        Try

            stemp = txtDetails.TBox.Text
            Select Case cboAction.SelectedIndex
                Case 2
                    stemp = Trim(txtApplication.TBox.Text)
                Case 3
                    stemp = Trim(txtWebsite.TBox.Text)
            End Select

            Return stemp
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the list display text from the action index, the title and the description; all other
    ''' arguments are fixed values. An exception is logged and the function returns Nothing.
    ''' </summary>
    Private Function GetDisplay() As String
        Try
            Return ReminderActions.GetEventDisplayTitle(cboAction.SelectedIndex, txtTitle.TBox.Text, GetDescription, Nothing, 0, 0, 0, "")

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Finds the list row whose column 0 tag equals MRmdRowData and redraws its icon and text from
    ''' the current form values. Only the first match is updated.
    ''' </summary>
    Private Sub ModifyReminders(ByVal pDate As Date)
        Try
            If _fReminder Is Nothing Then Return
            For i As Integer = 0 To _fReminder.dgvReminder.RowCount - 1
                If _fReminder.dgvReminder(0, i).Tag = MRmdRowData Then

                    _fReminder.DisplayIconAndText(i, cboAction.SelectedIndex, GetDisplay, pDate, False, Nothing, chkRepeat.Checked, _reminderID, GetSendUsers, False, 0)

                    Exit For
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes a single event to the list form, with start, end and sort time all equal to the
    ''' reminder time. Title and details both carry the display text.
    ''' </summary>
    Public Sub UpdateReminderInWeeklyCalendar()
        Try
            Dim list As New List(Of Reminder)

            Dim re As New Reminder

            re.ReminderID = _reminderID
            re.ReminderTime = GetReminderDate()
            re.StartTime = re.ReminderTime
            re.EndTime = re.ReminderTime
            re.SortTime = re.ReminderTime
            re.Title = GetDisplay()
            re.Details = re.Title
            re.Type = cboAction.SelectedIndex
            re.Repeat = Func.CBit(chkRepeat.Checked)
            re.Repeat_option = cborepeat.Tag

            list.Add(re)
            _fReminder.AddEvents(list)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same single-event list as the weekly update and passes it to the list form's
    ''' AddEvents.
    ''' </summary>
    Public Sub UpdateReminderInMonthlyCalendar()
        Try
            Dim list As New List(Of Reminder)

            Dim re As New Reminder

            re.ReminderID = _reminderID
            re.ReminderTime = GetReminderDate()
            re.StartTime = re.ReminderTime
            re.EndTime = re.ReminderTime
            re.SortTime = re.ReminderTime
            re.Title = GetDisplay()
            re.Details = re.Title
            re.Type = cboAction.SelectedIndex
            re.Repeat = Func.CBit(chkRepeat.Checked)
            re.Repeat_option = cborepeat.Tag
            list.Add(re)

            _fReminder.AddEvents(list)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the picker when it is visible, otherwise the parsed label date. A parse failure is
    ''' logged and returns the default Date, midnight of 1 January of year 1.
    ''' </summary>
    Private Function GetReminderDate() As DateTime
        Dim iDate As DateTime

        Try
            If dtpAddReminder.Visible Then
                iDate = dtpAddReminder.Value
            Else
                iDate = ToDateTime(lblDate.Text)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return iDate
    End Function

    ''' <summary>
    ''' Updates this reminder's entry in the list's daily view by ID, using the current fields and
    ''' recipients.
    ''' </summary>
    Public Sub UpdateReminder()
        Dim rDate As DateTime = GetReminderDate()

        Try


            _fReminder.UpdateEventInDailyView(_reminderID, rDate, txtTitle.TBox.Text, GetDescription, cboAction.SelectedIndex, chkRepeat.Checked, GetSendUsers, False, "", 0, 0, 0, 0, 0)


        Catch ex As System.Exception
            Func.LogData(ex)
        End Try
    End Sub

    'Insert new row and selecting index
    Private Sub AddNewRow(ByVal row As Short, ByVal dt As Date)
        ' Inserts a list row at the given index. Column 1 holds the minute as two digits, and the
        ' column 0 tag holds minutes since midnight: 14:35 gives "35" and 875. The row also
        ' becomes the list's current row, and the cell priority is copied from column 1.
        Try
            _fReminder.dgvReminder.Rows.Insert(row, "")
            _fReminder.dgvReminder(1, row).Value = Format(Minute(dt), "00")
            _fReminder.CurrentRowIndex = row

            'refreshing some changes made
            _fReminder.dgvReminder(0, row).Tag = (Hour(dt) * 60) + Minute(dt)
            DirectCast(_fReminder.dgvReminder(2, row), ReminderTextAndImageCell).priority = _fReminder.dgvReminder(1, row).Value
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSave.Click
        Okreminder()
    End Sub

    ''' <summary>
    ''' Keeps one selection dialog at a time. The first click builds it, choosing the alternative
    ''' dialog when the host reports the max-users case, and passes the current recipient names.
    ''' Later clicks only show it again and bring it to the front.
    ''' </summary>
    Private Sub btnUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUser.Click
        Try
            'Sending data to form
            If fSelectUsers Is Nothing Then
                If _host.IsMaxUsers() Then
                    fSelectUsers = New Common.frmSelectUsersNew(GetSendUsers(), _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), True)
                Else
                    fSelectUsers = New Common.frmSelectUsers(GetSendUsers(), _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), True)
                End If
                AddHandler fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                AddHandler fSelectUsers.OnClose, AddressOf OnClose
                fSelectUsers.Show()
            Else
                fSelectUsers.Show()
                fSelectUsers.BringToFront()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the chosen file's full path into the application box. Cancelling leaves the box
    ''' unchanged, and the "All files" filter comes first so it is the default.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        With ofdBrowse
            .Filter = "All files(*.*)|*.*|Executable files(*.exe)|*.exe"
            .Title = ModRemind.ChangeLanguageForText("Select file to send")
            .RestoreDirectory = True

            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtApplication.TBox.Text = .FileName
            End If
        End With
    End Sub

    ''' <summary>
    ''' Draws a 1 px separator along the bottom edge of each row panel, at Height - 1 so it stays
    ''' inside the client area.
    ''' </summary>
    Private Sub pnlTitle_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlTitle.Paint, PnlSendTo.Paint, _
            pnlRDate.Paint, pnlAction.Paint, pnlUser.Paint

        Dim P As Panel = DirectCast(sender, Panel)
        Using Pen = New Pen(CONTROL_SEP_COLOR2, 1)
            e.Graphics.DrawLine(Pen, 0, P.Height - 1, P.Width, P.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' cboAction.Tag holds the last applied index. A repeat commit of the same index returns early;
    ''' otherwise the layout of the nested panels is suspended while ShowOptions toggles rows, so
    ''' they are laid out once.
    ''' </summary>
    Private Sub cboAction_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        If cboAction.Tag = CStr(cboAction.SelectedIndex) Then
            Return
        End If

        Me.SuspendLayout()
        pnlCenter.SuspendLayout()
        pnlReminder.SuspendLayout()
        pnlUser.SuspendLayout()
        PnlSendTo.SuspendLayout()
        pnlTitle.SuspendLayout()

        ShowOptions(cboAction.SelectedIndex)
        ' The index is stored as an Integer and compared above through CStr, which is why the
        ' initial "E" never matches.
        cboAction.Tag = cboAction.SelectedIndex

        Me.ResumeLayout()
        pnlCenter.ResumeLayout()
        pnlReminder.ResumeLayout()
        pnlUser.ResumeLayout()
        PnlSendTo.ResumeLayout()
        pnlTitle.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Stores the committed repeat index in the Tag, which DoAddOperation and DoEditOperation save
    ''' as Repeat_option.
    ''' </summary>
    Private Sub cboRepeat_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        If cborepeat.Tag = cborepeat.SelectedIndex Then
            Return
        End If

        cborepeat.Tag = cborepeat.SelectedIndex
    End Sub

    Private Sub frmAddReminder_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    Private Sub frmAddReminder_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        txtUser.Size = New Size(150, 22)
        cboAction.Invalidate()
    End Sub

    ''' <summary>
    ''' Re-applies the fixed panel sizes each time visibility changes. These sizes differ from
    ''' Initiate's for the date and reminder panels, so whichever runs last decides them.
    ''' </summary>
    Private Sub frmAddReminder_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        pnlAction.Size = New Size(369, 30)
        pnlApplication.Size = New Size(369, 30)
        pnlWebsite.Size = New Size(369, 30)
        pnlTitle.Size = New Size(369, 34)
        PnlSendTo.Size = New Size(369, 34)
        pnlRDate.Size = New Size(369, 34)
        pnlReminder.Size = New Size(369, 300)

        cboAction.Refresh()
        cborepeat.Refresh()

        If (_defaultView) Then
            pnlAction.Padding = New Padding(0, 2, 0, 2)
        Else
            Me.Refresh()
        End If

        ' Uses the same grow rule as AddReminderUserBox, so a form shown with several chips opens
        ' tall enough to show them.
        If (FLPanelTo.VerticalScroll.Visible) Then
            If (PnlSendTo.Size.Height < 55 AndAlso FLPanelTo.Controls.Count > 2) Then
                PnlSendTo.Size = New Size(PnlSendTo.Size.Width, 55)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws a 1 px border around the send-to box. The padding of 1 keeps child controls from
    ''' covering the border.
    ''' </summary>
    Private Sub pnltxtSendTo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnltxtSendTo.Paint
        Using Pen = New Pen(CONTROL_BG_COLOR, 1)

            e.Graphics.DrawRectangle(Pen, pnltxtSendTo.ClientRectangle.X, pnltxtSendTo.ClientRectangle.Y, _
                                     pnltxtSendTo.ClientRectangle.Width - 1, pnltxtSendTo.ClientRectangle.Height - 1)

            pnltxtSendTo.Padding = New Padding(1)
        End Using
    End Sub

    ''' <summary>
    ''' Enter inside the suggestion grid commits the current row the same way as the entry box, then
    ''' empties the box and returns focus to it.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvUsers.KeyDown
        If e.KeyCode = Keys.Enter Then
            AddSendUsers(dgvUsers(0, dgvUsers.CurrentRow.Index).Value)
            AppendUserToTBoxTag(CStr((DirectCast(dgvUsers(0, dgvUsers.CurrentRow.Index), PlainTextAndImageCell).Tag)))
            AddReminderUserBox(dgvUsers(0, dgvUsers.CurrentRow.Index).Value)

            dgvUsers.Visible = False
            txtUser.TBox.Text = ""
            txtUser.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Appends one ID and a trailing ";", adding a separator first when needed. "12;34" plus "56"
    ''' gives "12;34;56;"; a Nothing tag plus "56" gives "56;".
    ''' </summary>
    Private Sub AppendUserToTBoxTag(ByVal userID As String)
        Try


            If (txtUser.TBox.Tag Is Nothing) Then
                txtUser.TBox.Tag = String.Empty
            End If

            Dim temp As String = txtUser.TBox.Tag.ToString()
            If (Not String.IsNullOrEmpty(temp) AndAlso Not temp.EndsWith(";")) Then
                temp = temp & ";"
            End If
            txtUser.TBox.Tag = temp & userID & ";"
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the reading direction of both the details box and the title box from their current
    ''' text.
    ''' </summary>
    Private Sub CheckReminderRTL(Optional ByVal isFullRTL As Boolean = False)

        CheckReminderDetailsRTL(isFullRTL)

        CheckReminderTitleRTL(isFullRTL)

    End Sub

    ''' <summary>
    ''' Maps text to a RightToLeft value. Empty text falls back to the no-argument Func.IsRTL. When
    ''' isFullRTL is set, Func.IsFullRTL is used instead of Func.IsRTL. An exception is logged and
    ''' leaves the default No.
    ''' </summary>
    Private Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As RightToLeft
        Dim rtl As Boolean
        Dim flowRTL As RightToLeft = RightToLeft.No
        Try

            If String.IsNullOrEmpty(content) Then
                rtl = Func.IsRTL()
            Else
                If isFullRTL Then
                    rtl = Func.IsFullRTL(content)
                Else
                    rtl = Func.IsRTL(content)
                End If

            End If

            If rtl Then
                flowRTL = RightToLeft.Yes
            Else
                flowRTL = RightToLeft.No
            End If
        Catch ex As Exception
            Func.LogData(ex.Message)
        End Try

        Return flowRTL
    End Function

    Private Sub CheckReminderTitleRTL(Optional ByVal isFullRTL As Boolean = False)
        Dim flowRTL As RightToLeft = CheckRTL(txtTitle.TBox.Text, isFullRTL)
        ' Assigns only when the direction differs, so typing does not reset the property on every
        ' keystroke.
        If txtTitle.TBox.RightToLeft <> flowRTL Then
            txtTitle.TBox.RightToLeft = flowRTL
        End If
    End Sub


    Private Sub CheckReminderDetailsRTL(Optional ByVal isFullRTL As Boolean = False)
        Dim flowRTL As RightToLeft = CheckRTL(txtDetails.TBox.Text, isFullRTL)
        If txtDetails.TBox.RightToLeft <> flowRTL Then
            txtDetails.TBox.RightToLeft = flowRTL
        End If
    End Sub

    ''' <summary>
    ''' A keyboard layout switch re-checks both boxes with the full-RTL test.
    ''' </summary>
    Private Sub frmAddReminder_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        CheckReminderRTL(True)
    End Sub

    Private Sub txtDetailTBox_TextChanged(sender As Object, e As EventArgs)
        CheckReminderDetailsRTL()
    End Sub

    Private Sub txtTitleTBox_TextChanged(sender As Object, e As EventArgs)
        CheckReminderTitleRTL()
    End Sub

    ''' <summary>
    ''' Case-sensitive exact match on display names. An exception is logged and the function returns
    ''' False.
    ''' </summary>
    Public Function CheckSendUsersExists(ByVal user As String) As Boolean
        Try
            Return _sendUsersList.Contains(user)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes the name, then that user's ID from the tag. For "12;34;56;", removing 34 leaves
    ''' "12;56;". Only the first matching ID is removed, and an unknown name leaves the tag
    ''' unchanged.
    ''' </summary>
    Public Sub RemoveSendUsers(ByVal user As String)
        Try
            _sendUsersList.Remove(user)

            Dim userinfo As UserInfo = UserServices.GetUserByName(user)
            If Not userinfo Is Nothing Then
                Dim ids = Split(CStr((txtUser.TBox.Tag)), ";").ToList()
                ids.Remove(CStr(userinfo.UserId))
                txtUser.TBox.Tag = String.Join(";", ids)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the name only when it is not already present, so the list holds no duplicates.
    ''' </summary>
    Public Sub AddSendUsers(ByVal user As String)
        Try
            If Not CheckSendUsersExists(user) Then
                _sendUsersList.Add(user)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the names of the users whose IDs are listed. "12;;34" yields the IDs 12 and 34, and
    ''' unknown IDs are skipped. Existing names are kept, which is why OnSelectedUsers clears the
    ''' list first.
    ''' </summary>
    Public Sub SetSendUsers(ByVal users As String)

        If Not String.IsNullOrEmpty(users) Then
            _sendipList = users.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()

            For Each userID As String In _sendipList
                Dim theUser As UserInfo = UserServices.GetUser(userID)
                If Not theUser Is Nothing Then
                    _sendUsersList.Add(theUser.Name)
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Joins the names with ";", for example "Sales Desk;Front Sales", or returns an empty string
    ''' when nobody is chosen.
    ''' </summary>
    Public Function GetSendUsers() As String
        Return String.Join(";", _sendUsersList.ToArray())
    End Function

    Public Function GetSendUsersByArray() As String()
        Return _sendUsersList.ToArray()
    End Function

    ''' <summary>
    ''' CheckValidity treats 0 as no recipients.
    ''' </summary>
    Public Function GetSendUsersCount() As Short
        Return CShort(_sendUsersList.Count)
    End Function

    ''' <summary>
    ''' frmAddReminder_KeyDown is attached to the form, the combos and several text boxes so that
    ''' Alt+S and Escape work from any of them. The Ctrl+Backspace handlers on the other boxes
    ''' forward to it themselves. RemoveHandlers undoes these subscriptions on close; the theme
    ''' subscription would otherwise keep this form referenced by the theme source.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtUser.TBox.TextChanged, AddressOf txtUser_TextChanged
            AddHandler txtUser.TBox.GotFocus, AddressOf txtUser_GotFocus
            AddHandler txtUser.TBox.KeyDown, AddressOf txtUser_KeyDown

            AddHandler cboAction.SelectionChangeCommitted, AddressOf cboAction_SelectionChangeCommitted
            AddHandler cborepeat.SelectionChangeCommitted, AddressOf cboRepeat_SelectionChangeCommitted
            AddHandler txtApplication.TBox.KeyDown, AddressOf txtApplication_KeyDown
            AddHandler Me.KeyDown, AddressOf frmAddReminder_KeyDown
            AddHandler txtDetails.TBox.KeyDown, AddressOf txtDetails_KeyDown
            AddHandler txtDetails.TBox.TextChanged, AddressOf txtDetailTBox_TextChanged
            AddHandler txtTitle.TBox.KeyDown, AddressOf txtTitle_KeyDown
            AddHandler txtTitle.TBox.KeyDown, AddressOf frmAddReminder_KeyDown
            AddHandler txtTitle.TBox.TextChanged, AddressOf txtTitleTBox_TextChanged
            AddHandler txtUser.TBox.KeyDown, AddressOf frmAddReminder_KeyDown
            AddHandler txtWebsite.TBox.KeyDown, AddressOf txtWebsite_KeyDown
            AddHandler cboAction.KeyDown, AddressOf frmAddReminder_KeyDown
            AddHandler cborepeat.KeyDown, AddressOf frmAddReminder_KeyDown

            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler txtUser.TBox.TextChanged, AddressOf txtUser_TextChanged
            RemoveHandler txtUser.TBox.GotFocus, AddressOf txtUser_GotFocus
            RemoveHandler txtUser.TBox.KeyDown, AddressOf txtUser_KeyDown

            RemoveHandler txtApplication.TBox.KeyDown, AddressOf txtApplication_KeyDown
            RemoveHandler Me.KeyDown, AddressOf frmAddReminder_KeyDown
            RemoveHandler txtDetails.TBox.KeyDown, AddressOf txtDetails_KeyDown
            RemoveHandler txtDetails.TBox.TextChanged, AddressOf txtDetailTBox_TextChanged
            RemoveHandler txtTitle.TBox.KeyDown, AddressOf txtTitle_KeyDown
            RemoveHandler txtTitle.TBox.TextChanged, AddressOf txtTitleTBox_TextChanged
            RemoveHandler txtUser.TBox.KeyDown, AddressOf frmAddReminder_KeyDown
            RemoveHandler txtWebsite.TBox.KeyDown, AddressOf txtWebsite_KeyDown
            RemoveHandler cboAction.KeyDown, AddressOf frmAddReminder_KeyDown

            RemoveHandler cboAction.SelectionChangeCommitted, AddressOf cboAction_SelectionChangeCommitted

            RemoveHandler cborepeat.KeyDown, AddressOf frmAddReminder_KeyDown
            RemoveHandler cborepeat.SelectionChangeCommitted, AddressOf cboRepeat_SelectionChangeCommitted

            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-applies the popup background and all control colours when the theme changes.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            SetTemplateColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Colours every panel, box, label and combo from the current theme constants. In the dark
    ''' theme the picker and its label take the host's left-panel colour. Layout stays suspended
    ''' throughout and resumes even after a logged exception.
    ''' </summary>
    Private Sub SetTemplateColor()
        SuspendLayout()
        Try

            pnlCenter.BackColor = BACKGROUND_COLOR
            pnlAction.BackColor = BACKGROUND_COLOR
            pnlApplication.BackColor = BACKGROUND_COLOR
            pnlbtnuser.BackColor = BACKGROUND_COLOR
            pnlCboAction.BackColor = BACKGROUND_COLOR
            pnlDetails.BackColor = BACKGROUND_COLOR
            pnlDTPReminder.BackColor = BACKGROUND_COLOR
            pnlDTPReminder2.BackColor = BACKGROUND_COLOR
            pnlRDate.BackColor = BACKGROUND_COLOR
            pnlReminder.BackColor = BACKGROUND_COLOR
            PnlSendTo.BackColor = BACKGROUND_COLOR
            pnlTitle.BackColor = BACKGROUND_COLOR
            pnltxtApplication.BackColor = BACKGROUND_COLOR
            pnltxtDetails.BackColor = BACKGROUND_COLOR
            pnltxtSendTo.BackColor = BACKGROUND_COLOR
            pnltxtTitle.BackColor = BACKGROUND_COLOR
            pnltxtWebsite.BackColor = BACKGROUND_COLOR
            pnlUser.BackColor = BACKGROUND_COLOR
            pnlWebsite.BackColor = BACKGROUND_COLOR

            FLPanelTo.BackColor = BACKGROUND_COLOR

            cboAction.BackColor = BACKGROUND_COLOR
            cboAction.ForeColor = HEADER_FORE_COLOR2
            cborepeat.BackColor = BACKGROUND_COLOR
            cborepeat.ForeColor = HEADER_FORE_COLOR2


            txtApplication.BackColor = CONTROL_BG_COLOR
            txtApplication.TPanel.BackColor = BACKGROUND_COLOR
            txtApplication.TBox.BackColor = BACKGROUND_COLOR
            txtApplication.TBox.ForeColor = HEADER_FORE_COLOR2

            txtDetails.BackColor = CONTROL_BG_COLOR
            txtDetails.TPanel.BackColor = BACKGROUND_COLOR
            txtDetails.TBox.BackColor = BACKGROUND_COLOR
            txtDetails.TBox.ForeColor = HEADER_FORE_COLOR2

            txtTitle.BackColor = CONTROL_BG_COLOR
            txtTitle.TPanel.BackColor = BACKGROUND_COLOR
            txtTitle.TBox.BackColor = BACKGROUND_COLOR
            txtTitle.TBox.ForeColor = HEADER_FORE_COLOR2

            txtUser.BackColor = BACKGROUND_COLOR
            txtUser.TPanel.BackColor = BACKGROUND_COLOR
            txtUser.TBox.BackColor = BACKGROUND_COLOR
            txtUser.TBox.ForeColor = HEADER_FORE_COLOR2

            txtWebsite.BackColor = CONTROL_BG_COLOR
            txtWebsite.TPanel.BackColor = BACKGROUND_COLOR
            txtWebsite.TBox.BackColor = BACKGROUND_COLOR
            txtWebsite.TBox.ForeColor = HEADER_FORE_COLOR2

            lblAction.ForeColor = CONTROL_CAPTION_COLOR
            lblApplication.ForeColor = CONTROL_CAPTION_COLOR
            lblDate1.ForeColor = CONTROL_CAPTION_COLOR
            lblDetails.ForeColor = CONTROL_CAPTION_COLOR
            lblsend.ForeColor = CONTROL_CAPTION_COLOR
            lblShutdown.ForeColor = CONTROL_CAPTION_COLOR
            lblRTitle.ForeColor = CONTROL_CAPTION_COLOR
            lblwebsite.ForeColor = CONTROL_CAPTION_COLOR
            chkRepeat.ForeColor = CONTROL_CAPTION_COLOR

            cboAction.FlatStyle = FlatStyle.Flat
            cborepeat.FlatStyle = FlatStyle.Flat

            If (IS_DARK_THEME) Then
                pnlDTPReminder.BackColor = _host.GetLeftPanelBgColor()
                lbldtpReminder.BackColor = _host.GetLeftPanelBgColor()
                lbldtpReminder.ForeColor = CONTROL_CAPTION_COLOR
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Passes the theme flag and the popup active and inactive colours to the base form's
    ''' colouring.
    ''' </summary>
    Public Sub SetBGColor()
        MyBase.SetBGColor(IS_DARK_THEME, POPUP_BG_COLOR, POPUP_INACTIVE_BG_COLOR, "")

    End Sub

    ''' <summary>
    ''' Draws the picker border only in the dark theme. Width and height are reduced by 2 so the
    ''' right and bottom edges fall inside the panel.
    ''' </summary>
    Private Sub pnldtpReminder_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlDTPReminder.Paint

        Try
            If (IS_DARK_THEME) Then
                Using Pen = New Pen(CONTROL_BG_COLOR, 1)

                    e.Graphics.DrawRectangle(Pen, pnlDTPReminder.ClientRectangle.X, pnlDTPReminder.ClientRectangle.Y, _
                                             pnlDTPReminder.ClientRectangle.Width - 2, pnlDTPReminder.ClientRectangle.Height - 2)
                End Using
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps in the highlighted save image while the pointer rests on the label; MouseLeave
    ''' restores the normal one.
    ''' </summary>
    Private Sub lblSave_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSave.MouseHover
        lblSave.Image = My.Resources.save3_blue
    End Sub

    Private Sub lblSave_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSave.MouseLeave
        lblSave.Image = My.Resources.save3
    End Sub

    ''' <summary>
    ''' Ctrl+Backspace deletes the word before the caret and stops there. Every other key is
    ''' forwarded to the form handler for Alt+S and Escape.
    ''' </summary>
    Private Sub txtApplication_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            'Ctrl + Bcksp to Clear Word In from cursor to backward
            If (e.Control) Then
                Select Case e.KeyCode
                    Case Keys.Back
                        e.SuppressKeyPress = True
                        RemoveWord(txtApplication)
                        Return
                End Select
            End If

            frmAddReminder_KeyDown(sender, e)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the application box: Ctrl+Backspace removes the previous word and other keys go to
    ''' the form handler.
    ''' </summary>
    Private Sub txtWebsite_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            'Ctrl + Bcksp to Clear Word In from cursor to backward
            If (e.Control) Then
                Select Case e.KeyCode
                    Case Keys.Back
                        e.SuppressKeyPress = True
                        RemoveWord(txtWebsite)
                        Return
                End Select
            End If

            frmAddReminder_KeyDown(sender, e)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+Backspace removes the previous word in the title box; other keys go to the form
    ''' handler.
    ''' </summary>
    Private Sub txtTitle_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            'Ctrl + Bcksp to Clear Word In from cursor to backward
            If (e.Control) Then
                Select Case e.KeyCode
                    Case Keys.Back
                        e.SuppressKeyPress = True
                        RemoveWord(txtTitle)
                        Return
                End Select
            End If

            frmAddReminder_KeyDown(sender, e)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+Backspace removes the previous word in the details box; other keys go to the form
    ''' handler.
    ''' </summary>
    Private Sub txtDetails_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            'Ctrl + Bcksp to Clear Word In from cursor to backward
            If (e.Control) Then
                Select Case e.KeyCode
                    Case Keys.Back
                        e.SuppressKeyPress = True
                        RemoveWord(txtDetails)
                        Return
                End Select
            End If

            frmAddReminder_KeyDown(sender, e)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub chkRepeat_CheckedChanged(sender As Object, e As EventArgs) Handles chkRepeat.CheckedChanged
        ToggleRepeatOption()
    End Sub

    ''' <summary>
    ''' Enables the repeat combo only while Repeat is checked. The saved option is still read from
    ''' cborepeat.Tag either way.
    ''' </summary>
    Private Sub ToggleRepeatOption()
        Try
            cborepeat.Enabled = chkRepeat.Checked
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
