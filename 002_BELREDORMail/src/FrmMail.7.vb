' Handles mouse and keyboard input on the inbox grid, the sliding search panel, and loading older
' mail when a mail grid is scrolled to its bottom. dgvMail_MouseClick stores the pointer position,
' and cellmouseclick later tests that position against the cell's close rectangle before deciding
' whether to toggle a check or open the mail. Key presses either go to host and plugin-tab
' shortcuts, start a type-to-search, or move the row highlight by hand. The search panel grows and
' shrinks by 5 pixels per timer tick between heights 0 and 40. Scrolling past the end starts a
' single one-second timer; its handler moves back to the UI thread to call LoadMails and then
' clears the timer, so a later scroll can start a new one.
#Region " Imports "

Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO

Imports System.Timers

#End Region

#Region " Frm Mail "

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

#Region " Methods "

#Region " Methods - Private "

#Region " Methods - Private - Cell "

    ''' <summary>
    ''' A click inside the cell's close rectangle flips its checked flag. A Ctrl-click only marks
    ''' the row checked and stops there, without opening it. A pending filtermail flag takes one
    ''' click and is cleared. Any other click opens the row through ClickMailToView, with newtab
    ''' passed through.
    ''' </summary>
    Private Sub cellmouseclick(rowindex As Integer, Optional newtab As Boolean = False)
        Try
            ' _point is the client position last stored by dgvMail_MouseClick, so this test
            ' depends on that handler having run for the same click.
            If DirectCast(dgvMailInbox.Item(0, rowindex), BELREDOR.Common.MailTextAndImageCell)._closerect.Contains(_point) Then
                DirectCast(dgvMailInbox.Item(0, rowindex), BELREDOR.Common.MailTextAndImageCell).checked = Not CBool(DirectCast(dgvMailInbox.Item(0, rowindex), BELREDOR.Common.MailTextAndImageCell).checked)
                dgvMailInbox.Refresh()
            End If

            ' Ctrl sets checked to True rather than toggling it, and returns before the mail
            ' opens, so several rows can be marked in turn.
            If Control.ModifierKeys = Keys.Control Then
                DirectCast(dgvMailInbox.Item(0, rowindex), BELREDOR.Common.MailTextAndImageCell).checked() = True
                Exit Sub
            End If

            ' filtermail works as a one-shot flag: the first click after it is set is consumed and
            ' resets it, and no mail opens.
            If filtermail = True Then
                filtermail = False
                Exit Sub
            End If

            If rowindex < 0 Then Exit Sub
            If rowindex >= dgvMailInbox.Rows.Count Then Exit Sub

            ClickMailToView(rowindex, dgvMailInbox, newtab, False, False, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

#Region " Methods - Private - DataGrid View "

    ''' <summary>
    ''' The mrow flag marks the hovered row for the cell's own drawing. InvalidateCell repaints only
    ''' that one cell, so the hover look appears without redrawing the whole grid.
    ''' </summary>
    Private Sub dgvMail_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvMailInbox.CellMouseEnter

        With DirectCast(dgvMailInbox.Item(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell)
            .mrow = True
            dgvMailInbox.InvalidateCell(DirectCast(dgvMailInbox.Item(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell))
        End With

    End Sub
    ''' <summary>
    ''' Clears the hover flag set on mouse enter and repaints the cell, so the highlight goes away.
    ''' </summary>
    Private Sub dgvMail_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvMailInbox.CellMouseLeave

        With DirectCast(dgvMailInbox.Item(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell)
            .mrow = False
            dgvMailInbox.InvalidateCell(DirectCast(dgvMailInbox.Item(0, e.RowIndex), BELREDOR.Common.MailTextAndImageCell))
        End With

    End Sub
    ''' <summary>
    ''' Draws every standard part except the cell content, then lets RenderCellText draw the text.
    ''' Handled = True stops the grid from painting the default content over it. If anything throws,
    ''' Handled stays False and the grid falls back to its default painting.
    ''' </summary>
    Private Sub dgvMail_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) _
        Handles dgvMailInbox.CellPainting

        Try
            e.Paint(e.CellBounds,
                DataGridViewPaintParts.Background Or
                DataGridViewPaintParts.Border Or
                DataGridViewPaintParts.ErrorIcon Or
                DataGridViewPaintParts.Focus Or
                DataGridViewPaintParts.SelectionBackground)

            RenderCellText(e, dgvMailInbox)
            e.Handled = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Keys are checked in a fixed order: Alt+N first, then Ctrl combinations without Alt, which
    ''' all leave the method, then plain keys. Because of this, no Ctrl+letter ever reaches the
    ''' type-to-search branch.
    ''' </summary>
    Private Sub dgvMail_KeyDown(sender As Object, e As KeyEventArgs) _
        Handles dgvMailInbox.KeyDown

        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.N
                        AddMail()
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            If e.Control And Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.M
                        ' Ctrl+M only records the key and the time and returns without suppressing
                        ' the key press; the Ctrl+N case below reads both values.
                        _parentPluginKey = Keys.M
                        _parentPluginKeyTime = Now
                        Exit Sub

                    Case Keys.U
                        _host.ShowUserList()
                        e.SuppressKeyPress = True

                    Case Keys.I
                        _host.ShowPluginInformation()
                        e.SuppressKeyPress = True

                    Case Keys.S
                        _host.ShowSettings()
                        e.SuppressKeyPress = True

                    Case Keys.P
                        PLUGIN_HOST.ChangeReportListTab()
                        e.SuppressKeyPress = True

                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()
                        e.SuppressKeyPress = True

                    Case Keys.D
                        PLUGIN_HOST.ChangeDeskListTab()
                        e.SuppressKeyPress = True

                    Case Keys.E
                        PLUGIN_HOST.ChangeDriveListTab()
                        e.SuppressKeyPress = True

                    Case Keys.W
                        PLUGIN_HOST.ChangeWallListTab()
                        e.SuppressKeyPress = True

                    Case Keys.T
                        PLUGIN_HOST.ChangeTaskListTab()
                        e.SuppressKeyPress = True

                    Case Keys.N
                        Dim span = Now - _parentPluginKeyTime

                        ' Ctrl+M then Ctrl+N acts as a chord for a new mail. For example, a Ctrl+N
                        ' 450 ms after Ctrl+M gives a total of 450 ms and opens a new
                        ' mail. A slower Ctrl+N, or one without a prior Ctrl+M, switches to the
                        ' notes tab instead.
                        If span.TotalMilliseconds < 600 AndAlso _parentPluginKey = Keys.M Then
                            AddMail()
                        Else
                            PLUGIN_HOST.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                End Select

                ' Every Ctrl combination ends here, whether or not a case matched.
                Exit Sub
            End If

            Select Case e.KeyCode
                Case Keys.Delete
                    DeleteMail(dgvMailInbox, _mailInboxPath)
                    e.SuppressKeyPress = True
                ' For A–Z and D0–D9 the key code equals the character code of the uppercase letter
                ' or digit, so ChrW gives the character, and Keys.Decimal maps to '.'. For
                ' example, Keys.A (65) becomes "A", which is written lowercased as "a". When the
                ' search panel is fully open (height 40 or more), its text is replaced and the
                ' search runs at once; otherwise the host shows its own search box with the
                ' character.
                Case Keys.A To Keys.Z, Keys.D0 To Keys.D9, Keys.Decimal
                    Dim keychar As Char = If(e.KeyCode = Keys.Decimal, "."c, ChrW(e.KeyCode))
                    If pnlSearchMail.Height >= 40 Then
                        Dim tmpchar As String = keychar
                        txtSearch.TBox.Text = tmpchar.ToLower()
                        txtSearch.TBox.SelectionStart = Len(txtSearch.TBox.Text)
                        txtSearch.TBox.SelectionLength = 0
                        OnSearchMails(keychar)
                    Else
                        _host.ShowSearchBox(keychar)
                    End If

                ' Enter opens the current row and then closes the search panel.
                Case Keys.Enter
                    ClickMailToView(dgvMailInbox.CurrentRow.Index, dgvMailInbox, False, False, False, False, False)
                    HideSearchBox()

                Case Keys.Up
                    ' Grids with two rows or fewer keep the default arrow handling, and so does the
                    ' first row, which has nothing above it.
                    If sender.Rows.Count <= 2 OrElse sender.CurrentRow.Index - 1 < 0 Then Exit Sub
                    ' The move is done by hand: the current row loses its selected and hover
                    ' flags, the row above gains both, and CurrentCell follows. sender is an
                    ' Object, so these member calls are late-bound and resolved at run time.
                    Dim rindex As Integer = sender.CurrentRow.Index
                    sender(0, rindex).Selected = False
                    sender(0, rindex).mrow = False

                    If sender.CurrentRow.Index - 1 >= 0 Then
                        sender(0, sender.CurrentRow.Index - 1).mrow = True
                        sender(0, sender.CurrentRow.Index - 1).Selected = True
                        With DirectCast(sender, DataGridView)
                            .CurrentCell = .Item(0, sender.CurrentRow.Index - 1)
                        End With
                    End If

                    sender.Focus()
                    ' Suppressing the key press also marks it handled, so the grid's default arrow
                    ' handling does not move the row a second time.
                    e.SuppressKeyPress = True

                Case Keys.Down
                    ' Mirrors Up: it stops at the last row, and grids with two rows or fewer keep
                    ' the default handling.
                    If sender.Rows.Count <= 2 OrElse
                        sender.CurrentRow.Index + 1 >= sender.Rows.Count Then Exit Sub

                    Dim rindex As Integer = sender.CurrentRow.Index
                    sender(0, rindex).Selected = False
                    sender(0, rindex).mrow = False
                    sender(0, sender.CurrentRow.Index + 1).mrow = True
                    sender(0, sender.CurrentRow.Index + 1).Selected = True
                    With DirectCast(sender, DataGridView)
                        .CurrentCell = .Item(0, sender.CurrentRow.Index + 1)
                    End With
                    sender.Focus()
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only records the click position; cellmouseclick does the work with it.
    ''' </summary>
    Private Sub dgvMail_MouseClick(sender As Object, e As MouseEventArgs) _
        Handles dgvMailInbox.MouseClick

        Try
            _point = New Point(e.Location.X, e.Location.Y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A right-click hit-tests the row under the pointer; HitTest gives -1 when no row is there,
    ''' hence the &gt;= 0 guard. Unless the menu's select-all item currently reads the translated
    ''' "Unselect All", right-clicking an unselected row replaces the selection with that row, makes
    ''' it current and shows the delete icon at full opacity. The menu is then adjusted for that row
    ''' index, which may be -1, and shown at the click point.
    ''' </summary>
    Private Sub dgvMail_MouseDown(sender As Object, e As MouseEventArgs) _
        Handles dgvMailInbox.MouseDown

        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                _rindex = dgvMailInbox.HitTest(e.X, e.Y).RowIndex
                If Not mnuSelectAll.Text.Equals(ChangeLanguageForText("Unselect All")) Then
                    _rowindex = _rindex
                    If _rindex >= 0 AndAlso Not DirectCast(dgvMailInbox.Item(0, _rindex), BELREDOR.Common.MailTextAndImageCell).Selected Then
                        dgvMailInbox.ClearSelection()
                        DirectCast(dgvMailInbox.Item(0, _rindex), BELREDOR.Common.MailTextAndImageCell).mrow = False
                        DirectCast(dgvMailInbox.Item(0, _rindex), BELREDOR.Common.MailTextAndImageCell).Selected = True
                        opacitydeletemail = True
                        lblDeleteMail.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 1.0F)
                        dgvMailInbox.CurrentCell = dgvMailInbox.Item(0, _rindex)
                    End If
                End If
                HideMailMenu(_rindex)
                mnuMail.Show(dgvMailInbox, New Point(e.X, e.Y))
                ' Reset so no later code mistakes this right-click's row for a current one.
                _rindex = -1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Methods - Private - Inbox Search "

    ''' <summary>
    ''' Sets the text box direction from CheckRTL on its current text. If changing RightToLeft
    ''' created a selection where there was none before, the selection is collapsed back to zero
    ''' length so typing does not overwrite text. Any error is ignored.
    ''' </summary>
    Private Sub ChecktextboxRTL(txtbox As FlatTextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim newRtl = CheckRTL(txtbox.TBox.Text, isFullRTL)
            If txtbox.TBox.RightToLeft <> newRtl Then
                Dim oldSelLength As Int16 = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = newRtl

                If oldSelLength = 0 AndAlso txtbox.TBox.SelectionLength > 0 Then
                    txtbox.TBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the panel. When it is fully open it is hidden; otherwise its height is reset to 0,
    ''' the text box takes focus and the grow timer starts.
    ''' </summary>
    Private Sub lblSearchMail_Click(sender As Object, e As EventArgs) _
        Handles lblSearchMail.Click

        Try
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
    ''' <summary>
    ''' Grows by 5 pixels per tick, so going from 0 to 40 takes eight ticks, and then the timer
    ''' stops.
    ''' </summary>
    Private Sub TmrIncrease_Tick(sender As Object, e As EventArgs) _
        Handles TmrIncrease.Tick

        Try
            pnlSearchMail.Height = pnlSearchMail.Height + 5
            If pnlSearchMail.Height >= 40 Then TmrIncrease.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stops only when the height is exactly 0, which stepping down by 5 from 40 reaches after
    ''' eight ticks.
    ''' </summary>
    Private Sub TmrDecrease_Tick(sender As Object, e As EventArgs) _
        Handles TmrDecrease.Tick

        Try
            pnlSearchMail.Height = pnlSearchMail.Height - 5
            If pnlSearchMail.Height = 0 Then TmrDecrease.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Watermark text is ignored so it never runs as a query. The direction is checked again only
    ''' when the text is empty or one character long, so it follows the first character typed. Every
    ''' other change just runs the search on the full text.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)

        Try
            If txtSearch.TBox.Text.Trim().Equals(txtSearch.WaterMarkText) Then Exit Sub

            If txtSearch.TBox.Text = "" OrElse txtSearch.TBox.Text.Length = 1 Then ChecktextboxRTL(txtSearch, False)
            OnSearchMails(txtSearch.TBox.Text)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Escape hides the panel. Down passes the same event to the filter grid's key handler. Enter
    ''' opens the current row of the visible grid, checking the sent grid first, then the filter
    ''' grid, then the inbox.
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                HideSearchBox()
            ElseIf e.KeyCode = Keys.Down Then
                dgvFilterMail_KeyDown(dgvFilterMail, e)
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Enter Then
                Dim AccountId As String = String.Empty

                If dgvMailSent.Visible Then
                    If dgvMailSent.CurrentRow IsNot Nothing Then
                        AccountId = dgvMailSent.Item(0, dgvMailSent.CurrentRow.Index).Tag
                        ClickMailToView(dgvMailSent.CurrentRow.Index, dgvMailSent, False, False, False, False, False)
                    End If
                ElseIf dgvFilterMail.Visible Then
                    If dgvFilterMail.CurrentRow IsNot Nothing Then
                        AccountId = dgvFilterMail.Item(0, dgvFilterMail.CurrentRow.Index).Tag
                        ClickMailToView(dgvFilterMail.CurrentRow.Index, dgvFilterMail, False, False, False, False, False)
                    End If
                Else
                    If dgvMailInbox.CurrentRow IsNot Nothing Then
                        AccountId = dgvMailInbox.Item(0, dgvMailInbox.CurrentRow.Index).Tag
                        ClickMailToView(dgvMailInbox.CurrentRow.Index, dgvMailInbox, False, False, False, False, False)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The close button shows while the box has focus. After focus leaves, it stays visible only if
    ''' real search text remains.
    ''' </summary>
    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = True
        SetSearchBorderColor()
    End Sub
    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs)
        lblCloseSearch.Visible = Not txtSearch.TBox.Text.Trim().Equals(txtSearch.WaterMarkText)
        SetSearchBorderColor()
    End Sub
    ''' <summary>
    ''' Swaps the close icon between its normal image and its hover image.
    ''' </summary>
    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) _
        Handles lblCloseSearch.MouseLeave

        lblCloseSearch.Image = My.Resources.closegc
    End Sub
    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) _
        Handles lblCloseSearch.MouseHover

        lblCloseSearch.Image = My.Resources.closegc1
    End Sub
    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) _
        Handles lblCloseSearch.Click

        HideSearchBox()
    End Sub

#End Region

#Region " Methods - Private - Load Previous Email "

    ''' <summary>
    ''' One handler serves all three grids. Row count times the template row height estimates the
    ''' content height. Subtracting the grid height gives the largest normal scroll offset, and an
    ''' offset beyond it means the end has been reached. For example, 50 rows × 30 px = 1500, minus
    ''' a 400 px grid = 1100, so an offset above 1100 triggers. The month counter used depends on
    ''' which grid is showing.
    ''' </summary>
    Private Sub dgvMailInbox_Scroll(sender As Object, e As ScrollEventArgs) _
        Handles dgvMailSent.Scroll,
                dgvMailInbox.Scroll,
                dgvFilterMail.Scroll

        Try
            Dim dgv = DirectCast(sender, DataGridView)
            Dim rowscount = dgv.RowCount
            ' Held as Long so the row-height product below is computed in 64 bits.
            Dim grosswidth As Long = rowscount

            If grosswidth > 0 Then
                grosswidth *= dgv.RowTemplate.Height

                If (grosswidth - sender.Height) < sender.VerticalScrollingOffset Then
                    Dim monthCnt = If(IsFilterVisible(), _filterMonthCount, If(_mailsent, _sentMonthCount, _inboxMonthCount))

                    ' When no older month table is left, the loading indicator is never shown and
                    ' no timer starts.
                    If CheckMonthExceed(monthCnt) Then Return
                    ToggleLoadingLabel(True)

                    StartPreviousMailTimer()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Allows at most one pending timer; repeated scroll events while one is waiting return here,
    ''' so they do not queue extra loads. The timer fires once (AutoReset False) after 1000 ms.
    ''' </summary>
    Public Sub StartPreviousMailTimer()
        Try
            If _tmrPrevMail IsNot Nothing Then Return

            _tmrPrevMail = New System.Timers.Timer()

            With _tmrPrevMail
                .AutoReset = False
                .Enabled = True
                .Interval = 1000
            End With

            AddHandler _tmrPrevMail.Elapsed, AddressOf ThreadPreviousMailTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Elapsed runs on a thread-pool thread, so the work is posted to the UI thread with
    ''' BeginInvoke. That call needs a live handle, so a form that is not created or is disposed is
    ''' skipped, and any error is ignored.
    ''' </summary>
    Private Sub ThreadPreviousMailTimerElapsed()
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf PreviousMailTimerElapsed))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Picks the month counter and query to match the visible grid; only the filter grid passes the
    ''' current search text. The timer reference is cleared on both success and failure, and on
    ''' failure the loading indicator is also hidden.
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
    ''' <summary>
    ''' Disabling the timer and dropping the reference lets the next StartPreviousMailTimer create a
    ''' fresh one.
    ''' </summary>
    Private Sub EndPreviousMailTimer()
        Try
            If _tmrPrevMail Is Nothing Then Return
            _tmrPrevMail.Enabled = False
            _tmrPrevMail = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' BringToFront keeps the indicator drawn above the grid it overlaps.
    ''' </summary>
    Private Sub ToggleLoadingLabel(val As Boolean)
        Try
            picBottomLoading.Visible = val
            picBottomLoading.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ToggleMoreLabel(val As Boolean)
        Try
            lblMore.Visible = val
            lblMore.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' True when the visible rows together are at least as tall as the grid, meaning the content
    ''' fills it.
    ''' </summary>
    Private Function CheckScrollbarShowing(dgv As DataGridView) As Boolean
        Return dgv.Height <= dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible)
    End Function
    ''' <summary>
    ''' Also hides the "more" label on every call. Returns True, which stops loading, when monthCnt
    ''' passes the last index of the month tables, when no list comes back, or on error. For
    ''' example, with 6 tables (indexes 0–5), monthCnt 5 returns False and loading goes on, while 6
    ''' returns True.
    ''' </summary>
    Private Function CheckMonthExceed(monthCnt As Int16) As Boolean
        Try
            ToggleMoreLabel(False)
            Dim tablelist As List(Of Global.BELREDOR.OMDB.DTO.TableLog) = DBHelper.OMLOGDB.GetAllMonthTablesDescendingOrder()
            If tablelist IsNot Nothing Then Return (monthCnt > tablelist.Count - 1)
            Return True
        Catch ex As Exception
            LogData(ex)
            Return True
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
#End Region
