' Handles mouse, keyboard and painting for the mail grids, runs the slide-open search panel, and
' loads older mail when a grid is scrolled to the bottom. dgvMail_MouseClick stores the click
' point in _point, which cellmouseclick tests against a cell's close rectangle. Ctrl+M stores a
' key and a time in _parentPluginKey and _parentPluginKeyTime, which a following Ctrl+N reads to
' choose its action. Scroll-to-bottom picks a month counter, checks it against the month tables,
' and starts a one-shot timer. That timer's callback moves onto the UI thread, calls LoadMails and
' then clears _tmrPrevMail, so only one load waits at a time.
Imports Microsoft.VisualBasic.FileIO
Imports NHunspellExtender
Imports BELREDOR.Common
Imports OM.MailPacket
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

#Region "Controls"

#End Region

#Region "Variables"

#End Region

#Region "DataGridView Events"

    ''' <summary>
    ''' Reads _point, the last click location stored by dgvMail_MouseClick. A click inside the
    ''' cell's _closerect flips its Checked state. With Ctrl held the row is only marked Checked and
    ''' is not opened. Otherwise the mail opens in the reading view, or in a new tab when newtab is
    ''' True. Any exception is logged and otherwise ignored.
    ''' </summary>
    Private Sub cellmouseclick(ByVal rowindex As Integer, Optional ByVal newtab As Boolean = False)

        Try

            If DirectCast(dgvMailInbox(0, rowindex), MailTextAndImageCell)._closerect.Contains(_point) Then

                DirectCast(dgvMailInbox(0, rowindex), MailTextAndImageCell).Checked = Not DirectCast(dgvMailInbox(0, rowindex), MailTextAndImageCell).Checked
                dgvMailInbox.Refresh()

            End If

            If Control.ModifierKeys = Keys.Control Then

                DirectCast(dgvMailInbox(0, rowindex), MailTextAndImageCell).Checked = True

            Else

                ' filtermail is a one-shot flag: the first click after it is set is swallowed and
                ' the flag cleared, so the next click opens mail normally.
                If filtermail = True Then
                    filtermail = False
                    Return
                End If
                If rowindex >= 0 AndAlso rowindex < dgvMailInbox.Rows.Count Then ClickMailToView(rowindex, dgvMailInbox, newtab, False, False, False, False)
            End If

        Catch ex As Exception
            Func.LogData(ex)

            'It happens when viewing the filter result and when scrolling
        End Try
    End Sub

    ''' <summary>
    ''' mrow marks the hovered row; invalidating the cell makes it repaint at once with the hover
    ''' state, and CellMouseLeave below clears it the same way.
    ''' </summary>
    Private Sub dgvMail_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvMailInbox.CellMouseEnter
        DirectCast(dgvMailInbox(0, e.RowIndex), MailTextAndImageCell).mrow = True
        dgvMailInbox.InvalidateCell(DirectCast(dgvMailInbox(0, e.RowIndex), MailTextAndImageCell))
    End Sub

    Private Sub dgvMail_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvMailInbox.CellMouseLeave
        DirectCast(dgvMailInbox(0, e.RowIndex), MailTextAndImageCell).mrow = False
        dgvMailInbox.InvalidateCell(DirectCast(dgvMailInbox(0, e.RowIndex), MailTextAndImageCell))
    End Sub

    ''' <summary>
    ''' The grid paints background, border, focus, selection and error icon itself, then
    ''' RenderCellText draws the content. Handled = True stops the grid from also drawing its
    ''' default text. Exceptions are silently dropped.
    ''' </summary>
    Private Sub dgvMail_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvMailInbox.CellPainting
        Try
            e.Paint(e.CellBounds, DataGridViewPaintParts.Border Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.Background Or DataGridViewPaintParts.SelectionBackground Or DataGridViewPaintParts.ErrorIcon)
            RenderCellText(e, dgvMailInbox)
            e.Handled = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: Alt+N, then Ctrl combinations, Delete, letters and digits that
    ''' start a search, and finally Enter, Up and Down. Every Ctrl chord without Alt leaves at the
    ''' Exit Sub after its Select, so Ctrl+letter never reaches the search typing below.
    ''' </summary>
    Private Sub dgvMail_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvMailInbox.KeyDown
        Try
            If e.Alt = True Then
                Select Case e.KeyCode
                    Case Keys.N
                        AddMail()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            If e.Control = True And e.Alt = False Then
                Select Case e.KeyCode
                    Case Keys.M

                        ' Records Ctrl+M without suppressing it; the Ctrl+N case below reads this
                        ' key and time to tell the chord from a lone Ctrl+N.
                        _parentPluginKey = Keys.M
                        _parentPluginKeyTime = Now

                    Case Keys.U
                        _host.ShowUserList()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.I
                        _host.ShowPluginInformation()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.S
                        _host.ShowSettings()
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.P
                        PLUGIN_HOST.ChangeReportListTab()

                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()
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
                    Case Keys.N

                        ' Ctrl+M followed by Ctrl+N within 600 ms opens a new mail. A lone Ctrl+N
                        ' switches to the notes tab. TotalMilliseconds covers the whole span, so
                        ' a 0.4 s gap gives 400.
                        Dim dtAfter = Now - _parentPluginKeyTime
                        If (dtAfter.TotalMilliseconds < 600) AndAlso _parentPluginKey = Keys.M Then
                            AddMail()
                        Else
                            PLUGIN_HOST.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                        Exit Sub
                End Select
                ' Unmatched Ctrl combinations such as Ctrl+A also stop here.
                Exit Sub
            End If

            Select Case e.KeyCode
                Case Keys.Delete
                    DeleteMail(dgvMailInbox, _mailInboxPath)

                    e.SuppressKeyPress = True
                    Exit Sub
            End Select

            ' Keys.A–Keys.Z and Keys.D0–Keys.D9 have the same values as the uppercase letter and
            ' digit characters, so ChrW gives the character: Keys.K (75) becomes "K" and Keys.D5
            ' (53) becomes "5". The numpad Decimal key maps to the current culture's decimal
            ' separator instead.
            If (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z) OrElse (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) OrElse e.KeyCode = Keys.Decimal Then
                Dim key As String = If(e.KeyCode = Keys.Decimal, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, ChrW(e.KeyCode).ToString())
                ' A panel height of 40 or more means it is fully open, so the key goes straight
                ' into the search box and the search runs. Otherwise the host opens its own search
                ' box with the key.
                If pnlSearchMail.Height >= 40 Then
                    txtSearch.TBox.Text = key.ToLower()
                    txtSearch.TBox.SelectionStart = Len(txtSearch.TBox.Text)
                    txtSearch.TBox.SelectionLength = 0
                    OnSearchMails(key)
                Else
                    _host.ShowSearchBox(key)
                End If
            Else

                Select Case e.KeyCode
                    Case Keys.Enter

                        ClickMailToView(dgvMailInbox.CurrentRow.Index, dgvMailInbox, False, False, False, False, False)

                        HideSearchBox()

                    Case Keys.Up

                        ' sender is late-bound, so Rows, CurrentRow and mrow are resolved at run
                        ' time. Grids with two rows or fewer ignore the arrow keys, and so does the
                        ' first row, which has nothing above it.
                        If sender.Rows.Count <= 2 OrElse sender.CurrentRow.Index - 1 < 0 Then Exit Sub

                        ' Clears the selected and hover state on the current row, then marks the
                        ' row above. Moving CurrentCell is what moves CurrentRow. SuppressKeyPress
                        ' stops the grid's own arrow handling from moving a second row.
                        Dim _rowindex As Integer = sender.CurrentRow.Index
                        sender(0, _rowindex).Selected = False
                        sender(0, _rowindex).mrow = False

                        If sender.CurrentRow.Index - 1 >= 0 Then
                            sender(0, sender.CurrentRow.Index - 1).mrow = True
                            sender(0, sender.CurrentRow.Index - 1).Selected = True
                            CType(sender, DataGridView).CurrentCell = CType(sender, DataGridView)(0, sender.CurrentRow.Index - 1)
                        End If

                        sender.Focus()
                        e.SuppressKeyPress = True

                    Case Keys.Down

                        ' Same as Up but downward: nothing happens on the last row or in grids
                        ' with two rows or fewer.
                        If sender.Rows.Count <= 2 OrElse sender.CurrentRow.Index + 1 >= sender.Rows.Count Then Exit Sub

                        Dim _rowindex As Integer = sender.CurrentRow.Index


                        sender(0, _rowindex).Selected = False
                        sender(0, _rowindex).mrow = False

                        sender(0, sender.CurrentRow.Index + 1).mrow = True
                        sender(0, sender.CurrentRow.Index + 1).Selected = True
                        CType(sender, DataGridView).CurrentCell = CType(sender, DataGridView)(0, sender.CurrentRow.Index + 1)

                        sender.Focus()
                        e.SuppressKeyPress = True
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub dgvMail_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvMailInbox.MouseClick

        Try
            ' Stored for cellmouseclick, which compares it with a cell's close rectangle.
            _point = New Point(e.Location.X, e.Location.Y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvMail_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvMailInbox.MouseDown

        Try
            ' HitTest gives -1 when the click is outside any row; selection is then left alone,
            ' but the menu still opens. While the Select All item reads the localized "Unselect
            ' All", the current selection is kept. Otherwise the clicked row becomes the only
            ' selection, and the delete icon gets full opacity.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                _rindex = dgvMailInbox.HitTest(e.X, e.Y).RowIndex
                If mnuSelectAll.Text.Equals(ChangeLanguageForText("Unselect All")) Then
                Else
                    _rowindex = _rindex
                    If _rindex >= 0 AndAlso Not DirectCast(dgvMailInbox(0, _rindex), MailTextAndImageCell).Selected Then
                        dgvMailInbox.ClearSelection()
                        DirectCast(dgvMailInbox(0, _rindex), MailTextAndImageCell).mrow = False
                        DirectCast(dgvMailInbox(0, _rindex), MailTextAndImageCell).Selected = True
                        opacitydeletemail = True
                        lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 1)
                        dgvMailInbox.CurrentCell = dgvMailInbox(0, _rindex)
                    End If
                End If

                ' _rowindex keeps the clicked row for the menu's actions, while _rindex is reset
                ' to -1 once the menu is shown.
                HideMailMenu(_rindex)

                mnuMail.Show(dgvMailInbox, New Point(e.X, e.Y))

                _rindex = -1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Search Mails"

    ''' <summary>
    ''' Sets the box direction from CheckRTL on its text. Changing RightToLeft can leave text
    ''' selected, so when nothing was selected before, the selection length is put back to 0. All
    ''' errors are swallowed.
    ''' </summary>
    Private Sub ChecktextboxRTL(ByVal txtbox As FlatTextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim rightToLeftForTextbox As RightToLeft = CheckRTL(txtbox.TBox.Text, isFullRTL)
            If txtbox.TBox.RightToLeft <> rightToLeftForTextbox Then
                Dim selectionLength As Short = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = rightToLeftForTextbox
                If selectionLength = 0 AndAlso txtbox.TBox.SelectionLength > 0 Then
                    txtbox.TBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lblSearchMail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchMail.Click
        Try
            ' An open panel closes. A closed one restarts from height 0, takes focus, and grows
            ' through TmrIncrease.
            If pnlSearchMail.Height >= 40 Then
                HideSearchBox()
            Else
                pnlSearchMail.Height = 0
                txtSearch.Focus()
                TmrIncrease.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TmrIncrease_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrIncrease.Tick
        Try
            ' Grows 5 pixels per tick, so from 0 the panel reaches the 40 open threshold after 8
            ' ticks.
            pnlSearchMail.Height += 5

            If pnlSearchMail.Height >= 40 Then
                TmrIncrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TmrDecrease_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrDecrease.Tick
        Try
            pnlSearchMail.Height -= 5

            ' Stops only when the height is exactly 0, so from 40 that takes 8 ticks.
            If pnlSearchMail.Height = 0 Then
                TmrDecrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            ' The watermark placeholder is not a query and must not trigger a search.
            If txtSearch.TBox.Text.Trim().Equals(txtSearch.WaterMarkText) Then Exit Sub

            ' Direction is re-checked only when the box is empty or holds one character, so the
            ' first character typed sets it.
            If txtSearch.TBox.Text = "" OrElse txtSearch.TBox.Text.Length = 1 Then
                ChecktextboxRTL(txtSearch, False)
            End If

            OnSearchMails(txtSearch.TBox.Text)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                HideSearchBox()
            ElseIf e.KeyCode = Keys.Down Then
                ' Down hands the key to the filter grid's own handler, and suppressing it keeps
                ' the caret in place.
                dgvFilterMail_KeyDown(dgvFilterMail, e)
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Enter Then
                Dim newTabPath As String = String.Empty
                ' Enter opens the current row of whichever grid is visible, checking the sent grid
                ' first, then the filter grid, then the inbox.
                If dgvMailSent.Visible Then
                    If dgvMailSent.CurrentRow IsNot Nothing Then
                        newTabPath = CType(dgvMailSent(0, dgvMailSent.CurrentRow.Index).Tag, String)
                        ClickMailToView(dgvMailSent.CurrentRow.Index, dgvMailSent, False, False, False, False, False)
                    End If
                ElseIf dgvFilterMail.Visible Then
                    If dgvFilterMail.CurrentRow IsNot Nothing Then
                        newTabPath = CType(dgvFilterMail(0, dgvFilterMail.CurrentRow.Index).Tag, String)
                        ClickMailToView(dgvFilterMail.CurrentRow.Index, dgvFilterMail, False, False, False, False, False)
                    End If
                ElseIf dgvMailInbox.CurrentRow IsNot Nothing Then
                    newTabPath = CType(dgvMailInbox(0, dgvMailInbox.CurrentRow.Index).Tag, String)
                    ClickMailToView(dgvMailInbox.CurrentRow.Index, dgvMailInbox, False, False, False, False, False)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearch_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        lblCloseSearch.Visible = True
        SetSearchBorderColor()
    End Sub

    Private Sub txtSearch_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' After focus leaves, the close button stays visible only while real text, not the
        ' watermark, is in the box.
        lblCloseSearch.Visible = Not txtSearch.TBox.Text.Trim.Equals(txtSearch.WaterMarkText)
        SetSearchBorderColor()
    End Sub

    Private Sub lblCloseSearch_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc
    End Sub

    Private Sub lblCloseSearch_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub

    Private Sub lblCloseSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblCloseSearch.Click
        HideSearchBox()
    End Sub

#End Region

#Region "Load More Mails on Scrolling"

    ''' <summary>
    ''' Shared by the inbox, sent and filter grids, and assumes every row has the template height.
    ''' Content height is rows × template height. With 50 rows of 22 pixels (1100) in a 400-pixel
    ''' grid, an offset above 700 counts as the bottom. The month counter of the visible view
    ''' decides whether an older month table exists; only then are the loading image and load timer
    ''' started.
    ''' </summary>
    Private Sub dgvMailInbox_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgvMailInbox.Scroll, dgvMailSent.Scroll, dgvFilterMail.Scroll
        Try
            Dim dgv As DataGridView = CType(sender, DataGridView)
            Dim rowHeight As Long = dgv.RowCount

            If rowHeight > 0 Then
                rowHeight = rowHeight * dgv.RowTemplate.Height
                If (rowHeight - sender.Height) < sender.VerticalScrollingOffset Then
                    Dim monthCnt As Short
                    If IsFilterVisible() Then
                        monthCnt = _filterMonthCount
                    ElseIf _mailsent Then
                        monthCnt = _sentMonthCount
                    Else
                        monthCnt = _inboxMonthCount
                    End If
                    If CheckMonthExceed(monthCnt) Then Exit Sub
                    ToggleLoadingLabel(True)
                    StartPreviousMailTimer()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub StartPreviousMailTimer()
        Try
            ' A non-null timer means a load is already pending, so repeated scroll events while it
            ' waits add no further loads.
            If _tmrPrevMail IsNot Nothing Then Return

            ' A one-shot System.Timers.Timer: AutoReset False fires Elapsed once after 1000 ms on
            ' a thread-pool thread, not the UI thread.
            _tmrPrevMail = New Timers.Timer
            _tmrPrevMail.AutoReset = False
            _tmrPrevMail.Enabled = True
            _tmrPrevMail.Interval = 1000
            AddHandler _tmrPrevMail.Elapsed, AddressOf ThreadPreviousMailTimerElapsed

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadPreviousMailTimerElapsed()
        Try
            ' BeginInvoke needs a window handle, so a form not yet created or already disposed
            ' skips the load. The call then moves the work onto the UI thread, where the grids may
            ' be touched.
            If Not Created OrElse IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 PreviousMailTimerElapsed()
                                             End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The filter view passes the current search text so older months are searched with the same
    ''' query; sent and inbox pass an empty one. Clearing the timer afterwards lets the next scroll
    ''' to the bottom schedule another load. On failure the loading image is hidden and the timer
    ''' cleared, so a single error does not block loading for good.
    ''' </summary>
    Private Sub PreviousMailTimerElapsed()
        Try
            If Not Created Then Return

            If IsFilterVisible() Then
                LoadMails(_filterMonthCount, 0, txtSearch.TBox.Text)
            ElseIf _mailsent Then
                LoadMails(_sentMonthCount, 0, "")
            Else
                LoadMails(_inboxMonthCount, 0, "")
            End If

            EndPreviousMailTimer()

        Catch ex As Exception
            LogData(ex)
            ToggleLoadingLabel(False)
            EndPreviousMailTimer()
        End Try
    End Sub

    Private Sub EndPreviousMailTimer()
        Try
            ' Disables the timer and drops the reference; the null check is what
            ' StartPreviousMailTimer tests.
            If _tmrPrevMail Is Nothing Then Return
            _tmrPrevMail.Enabled = False
            _tmrPrevMail = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ToggleLoadingLabel(ByVal val As Boolean)
        Try
            picBottomLoading.Visible = val
            picBottomLoading.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleMoreLabel(ByVal val As Boolean)
        Try
            lblMore.Visible = val
            lblMore.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function CheckScrollbarShowing(ByVal dgv As DataGridView) As Boolean
        ' True when the visible rows' total height reaches the grid height.
        Return dgv.Height <= dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible)
    End Function

    ''' <summary>
    ''' Hides the "more" label, then compares the month counter with the number of month tables.
    ''' With 3 tables, counters 0 to 2 return False and 3 returns True. A null table list or any
    ''' exception also returns True, so no load is started.
    ''' </summary>
    Private Function CheckMonthExceed(ByVal monthCnt As Short) As Boolean
        Try
            ToggleMoreLabel(False)
            Dim tables As List(Of TableLog) = DBHelper.OMLOGDB.GetAllMonthTablesDescendingOrder()
            If tables IsNot Nothing Then
                Return monthCnt > tables.Count - 1
            Else
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
            Return True
        End Try
    End Function

#End Region


End Class
