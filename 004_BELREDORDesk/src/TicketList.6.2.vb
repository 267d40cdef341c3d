' Handles the ticket list form's user interactions: the right-click menu on whichever ticket grid
' is visible, delayed search, refresh and infinite scrolling, a fading label that covers the
' grid's scrollbar, placement of the settings window, Ctrl shortcuts forwarded to the plugin host,
' and switching into and out of ticket history mode. A right-click stores the hit row in
' _beforeSelIndex, and the "open in new tab" and "open in browser" handlers read that value
' afterwards, so the menu actions depend on the mouse-down having run first. The scrollbar cover
' is driven by one WinForms timer, with _scrollbarToggleValue counting fade steps and the timer's
' Tag holding the fade direction. History mode is tracked by _isShowingTicketHistory: the history
' label's click sends a request, ParseTicketHistory fills the grid from the reply, and
' CloseTicketHistory restores the normal list.
Imports BELREDOR.Desk.My.Resources
Imports BELREDOR.Plugin

Partial Public Class TicketList
    Inherits Form

#Region "Private Methods"

    Private Sub mnuTicketSignin_Click(sender As Object, e As System.EventArgs) Handles mnuTicketSignin.Click
        Try
            ' Without a client object there is nothing to sign in, so the click is ignored rather
            ' than logged as an error.
            If DCLIENT Is Nothing Then
                Return
            End If

            DCLIENT.RaiseClientSignin()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblTitle_Click(sender As Object, e As EventArgs) Handles lblTitle.Click
        Try
            ' The desk menu under the title is only offered once the client is authenticated.
            If DCLIENT.Authenticated = False Then Return

            ' Contact users get no sign-out item, and the separator follows the item's visibility
            ' so the menu never shows a separator with nothing after it.
            mnuSignout.Visible = Not DCLIENT.IsContactUser
            tssNewTicketSep.Visible = mnuSignout.Visible
            ' The Y offset of Height - 3 makes the menu overlap the bottom of the title label by
            ' three pixels.
            Me.mnuDesk.Show(Me.lblTitle, New Point(0, Me.lblTitle.Height - 3))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub TmrSearch_Tick(sender As Object, e As EventArgs) Handles TmrSearch.Tick
        ' Each tick reads the current text again, so a search always uses the latest value typed;
        ' the timer itself is not stopped here.
        Try
            'set  new value to search value
            _newSearchValue = txtSearch.TBox.Text
            ' Fewer than three characters never starts a search; for example "ab" returns here,
            ' while "abc" shows the searching label and sends a request.
            If _newSearchValue.Length < 3 Then Return

            ToggleSearchingLabel(True)
            RequestSearchTicket()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' show ticket context menu if right click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dgvTicket_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvTicket.MouseDown,
        lblNoTicket.MouseDown, dgvFilterTicket.MouseDown
        Try
            ' Context menus are blocked until the client is authenticated; this handler is shared
            ' by both grids and the "no ticket" label.
            If DCLIENT.Authenticated = False Then Return

            ' The target grid is whichever of the two grids is visible, whatever the sender was,
            ' so a click on the "no ticket" label still acts on a grid.
            Dim dgv As DataGridView = Nothing
            If dgvTicket.Visible Then
                dgv = dgvTicket
            ElseIf dgvFilterTicket.Visible Then
                dgv = dgvFilterTicket
            End If

            ' Only the right button opens the menu. The open items are hidden first and shown
            ' again only when the hit test finds a row, so a click on empty space (RowIndex -1)
            ' gives a menu without them.
            If e.Button = MouseButtons.Right Then
                'reset menu
                ResetTicketMenus()
                'get ticket row index on mouse cursor position
                _beforeSelIndex = dgv.HitTest(e.X, e.Y).RowIndex
                'show "open in new tab" and "open in browser" menu
                If dgv.CurrentRow IsNot Nothing AndAlso _beforeSelIndex > -1 Then
                    ' The row under the cursor is highlighted as well, so the user can see which
                    ' ticket the menu applies to.
                    ToggleOpenNewMenu(True)
                    'select ticket if mouse hover
                    MouseOverSelectTicket(dgv, _beforeSelIndex)
                End If

                'show "sign out" or "sign in" in the context menu
                mnuTicketSignout.Visible = Not DCLIENT.IsContactUser
                ' Exactly one of sign-in and sign-out is visible, chosen by whether the user is a
                ' contact user.
                mnuTicketSignin.Visible = DCLIENT.IsContactUser
                ' The menu opens at the click point, in the grid's own coordinates.
                mnuTicket.Show(dgv, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''  if both dgv clicked and menu only "open in new tab" reset to show  both menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetTicketMenus()
        Try
            ' Hiding both open items is the reset state; the mouse-down handler shows them again
            ' when a row is hit.
            ToggleOpenNewMenu(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' toggle 'Open in New Tab' and 'open in browser' menu
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Private Sub ToggleOpenNewMenu(val As Boolean)
        Try
            'toggle "open in new tab" and "open in browser" menu
            mnuOpenInNewTab.Visible = val
            mnuOpenInBrowser.Visible = val
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' open detail stab from context menu event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuOpenInNewTab_Click(sender As System.Object, e As System.EventArgs) Handles mnuOpenInNewTab.Click
        Try
            ' The row comes from _beforeSelIndex, which the right-click stored. It is read from
            ' column 0, whose cell must be a DeskTextAndImageCell carrying the ticket id.
            Dim dgv As DataGridView = Nothing
            'get current views ticket grid
            If dgvTicket.Visible Then
                dgv = dgvTicket
            ElseIf dgvFilterTicket.Visible Then
                dgv = dgvFilterTicket
            End If
            ' The detail view is opened only if one is not open already; the row is then selected
            ' and its first cell repainted. The index is then reset to -1 so the stored row is not
            ' used again.
            If dgv IsNot Nothing Then
                'open detail if not exists
                DeskActions.OpenTicketDetailIfNotExists(DirectCast(dgv(0, _beforeSelIndex), Common.DeskTextAndImageCell).TicketId, True)
                'select ticket on ticket grid
                SelectTicket(dgv, _beforeSelIndex)
                'invalidate current row 
                dgv.InvalidateCell(DirectCast(dgv(0, _beforeSelIndex), Common.DeskTextAndImageCell))
            End If

            'reset index
            _beforeSelIndex = -1
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' open ticket in browser
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuOpenInBrowser_Click(sender As System.Object, e As System.EventArgs) Handles mnuOpenInBrowser.Click
        Try
            ' The ticket code comes from the row the right-click stored; an empty code means no
            ' grid was visible, and the click does nothing.
            Dim ticketCode As String = GetTicketCodeOfSelectedRow()
            If String.IsNullOrEmpty(ticketCode) Then Return

            ' The URL has the form server/ticket/#code; for example, code T100 gives
            ' WEB_SERVER_URL + "/ticket/#T100", which Process.Start hands to the system's default
            ' handler.
            Process.Start(String.Format("{0}/ticket/#{1}", WEB_SERVER_URL, ticketCode))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' refresh menuclick event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuRefresh_Click(sender As System.Object, e As System.EventArgs) Handles mnuRefresh.Click
        ' Menu clicks go through RefreshTicket so the reset steps run in one place.
        RefreshTicket()
    End Sub

    ''' <summary>
    ''' refresh ticket on this ticket list
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshTicket()
        Try
            ' Cached tickets and total counts are cleared first, so the next server reply is
            ' treated as a fresh first page rather than appended to old data.
            TicketCollections.ClearTickets()
            DCLIENT.ClearTotalCounts()
            ToggleMoreLabel(False)
            lblNoTicket.Visible = False
            'set IsGotTicketGount flag false and request
            DCLIENT.IsGotTicketGount = False
            DCLIENT.IsRequestedTicket = False
            'clears all rows and show load icon
            dgvTicket.Rows.Clear()
            ' Rows are cleared and the load icon shown before Application.DoEvents, so the empty
            ' grid and spinner are painted before the request runs on this thread.
            ToggleLoadIcon(True)
            'refresh GUI
            Application.DoEvents()
            'request ticket list
            DeskActions.RequestTicket(GetSelectionDepartmentValue)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' get selected rows ticket code
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTicketCodeOfSelectedRow() As String
        Try
            ' Code starts empty, so when neither grid is visible the caller gets an empty string
            ' and does nothing.
            Dim dgv As DataGridView = Nothing, code As String = String.Empty
            'check ticket grid visibility
            If dgvTicket.Visible Then
                dgv = dgvTicket
            ElseIf dgvFilterTicket.Visible Then
                dgv = dgvFilterTicket
            End If

            If dgv IsNot Nothing Then
                'get ticket code fromticket grid 
                code = DirectCast(dgv(0, _beforeSelIndex), Common.DeskTextAndImageCell).TicketCode
            End If
            Return code
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' toggle load icon visibility
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Private Sub ToggleLoadIcon(val As Boolean)
        'show load icon
        Me.picLoading.Visible = val
        ' The icon is raised only when shown, so it draws above the grid; hiding needs no change
        ' to the z-order.
        If val Then
            Me.picLoading.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' get ticket grid displayed rows count
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDisplayedRowsCount(dgv As DataGridView) As Integer
        ' The row count is estimated as the grid height divided by the height of the first visible
        ' row, so it assumes every row has the same height.
        Dim singleRowHeight As Integer =
                dgv.Rows(dgv.FirstDisplayedScrollingRowIndex).Height
        ' The Double quotient is rounded to Integer with banker's rounding: a height of 300 with
        ' 40-pixel rows gives 7.5, which becomes 8, while 260 / 40 = 6.5 becomes 6.
        Return dgv.Height / singleRowHeight
    End Function

    Private Sub dgvTicket_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvTicket.Scroll
        Try
            'if picture loading is visible ignore
            If picBottomLoading.Visible OrElse lblMore.Visible = False Then Return
            Dim dgv As DataGridView = DirectCast(sender, DataGridView),
                columnCount As Integer = dgv.Rows.Count - dgv.DisplayedRowCount(False)
            ' Only downward scroll steps are checked. For example, with 50 rows and 10 fully shown
            ' starting at row 40, the last visible index is 40 + 10 - 1 = 49, which equals the
            ' last row, so the view is pinned at row 40 and more tickets are requested.
            If e.Type = ScrollEventType.SmallIncrement OrElse
                e.Type = ScrollEventType.LargeIncrement Then
                'get current last cell row index
                Dim cRowIndex As Integer = dgv.FirstDisplayedScrollingRowIndex +
                    dgv.DisplayedRowCount(False) - 1
                'get total rows count
                Dim totalRows As Integer = dgv.Rows.Count - 1
                'check scroll index and total row count
                If cRowIndex >= totalRows Then
                    dgv.FirstDisplayedScrollingRowIndex = columnCount
                    'loads more ticket
                    MoreClick()
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub MouseOverSelectTicket(dgv As DataGridView, rindex As Integer)
        Try
            ' The old highlight is cleared only when it differs from the new row and its index is
            ' still in range, since the grid may have been cleared or shrunk since it was set.
            If _mrow > -1 AndAlso _mrow <> rindex AndAlso _mrow < dgv.Rows.Count Then
                DirectCast(dgv(0, _mrow), Common.DeskTextAndImageCell).mrow = False
                dgv.InvalidateCell(DirectCast(dgv(0, _mrow), Common.DeskTextAndImageCell))
            End If

            ' _mrow always records the last row passed in. A value of -1 clears the highlight
            ' without marking any row.
            _mrow = rindex
            If rindex > -1 Then
                ' The mrow flag on the first cell is set and the cell is repainted, so its paint
                ' code can draw the highlight.
                DirectCast(dgv(0, rindex), Common.DeskTextAndImageCell).mrow = True
                dgv.InvalidateCell(DirectCast(dgv(0, rindex), Common.DeskTextAndImageCell))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuTicket_Opened(sender As Object, e As EventArgs) Handles mnuTicket.Opened
        ' shownewtab is true exactly while the ticket menu is open.
        shownewtab = True
    End Sub

    Private Sub mnuTicket_Closed(sender As Object, e As EventArgs) Handles mnuTicket.Closed
        shownewtab = False
    End Sub

    Private Sub lblSettings_Click(sender As Object, e As EventArgs) Handles lblSettings.Click
        Try 'showsetting screen
            ' The settings window is placed relative to the host's main window, not this form, and
            ' then clamped to the working area of the screen that holds this form.
            Dim setting As New TicketSettings(),
                tba As Rectangle = Screen.FromHandle(Me.Handle).WorkingArea,
                p As Point = PLUGIN_HOST.GetMainWindowLocation(),
                lp As Point
            ' With the right-side layout the window sits 460 pixels to the left of the main
            ' window's right edge and 70 pixels below the settings label. Otherwise it is centred
            ' on the label's X position and placed 100 pixels below it.
            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                lp = New Point(p.X + PLUGIN_HOST.GetMainWindowWidth - 460, p.Y + Me.lblSettings.Location.Y + Me.lblSettings.Height + 70)
            Else
                lp = New Point(p.X + Me.lblSettings.Location.X - CInt(setting.Width / 2), p.Y + Me.lblSettings.Location.Y + Me.lblSettings.Height + 100)
            End If
            ' If the window would go past the working area's width it is moved left with a
            ' 10-pixel margin; for example, width 1920, window width 400 and X 1700 give 2100, so
            ' X becomes 1510.
            If lp.X + setting.Width > tba.Width Then
                lp.X = tba.Width - setting.Width - 10
            End If
            setting.Location = lp
            setting.Show()
            setting.BringToFront()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvTicket_PreviewKeyDown(sender As Object,
                                         e As System.Windows.Forms.PreviewKeyDownEventArgs
                                         ) Handles dgvTicket.PreviewKeyDown, dgvFilterTicket.PreviewKeyDown
        Try
            ' Only Ctrl combinations without Alt are handled; each letter forwards to a plugin
            ' host action such as switching the list tab.
            If e.Control AndAlso e.Alt = False Then
                Select Case e.KeyCode
                    Case Keys.U
                        PLUGIN_HOST.ShowUserList()
                        ' Marking the key as an input key lets the grid receive it as a normal key
                        ' press rather than having it preprocessed, and only the keys listed here
                        ' are marked.
                        e.IsInputKey = True
                    Case Keys.I
                        PLUGIN_HOST.ShowPluginInformation()
                        e.IsInputKey = True
                    Case Keys.S
                        PLUGIN_HOST.ShowSettings()
                        e.IsInputKey = True
                    Case Keys.P
                        PLUGIN_HOST.ChangeReportListTab()
                        e.IsInputKey = True
                    Case Keys.M
                        PLUGIN_HOST.ChangeMailListTab()
                        e.IsInputKey = True
                    Case Keys.R
                        PLUGIN_HOST.ChangeReminderListTab()
                        e.IsInputKey = True
                    Case Keys.D
                        PLUGIN_HOST.ChangeDeskListTab()
                        e.IsInputKey = True
                    Case Keys.E
                        PLUGIN_HOST.ChangeDriveListTab()
                        e.IsInputKey = True
                    Case Keys.W
                        PLUGIN_HOST.ChangeWallListTab()
                        e.IsInputKey = True
                    Case Keys.T
                        PLUGIN_HOST.ChangeTaskListTab()
                        e.IsInputKey = True
                    Case Keys.N
                        PLUGIN_HOST.ChangeNotesListTab()
                        e.IsInputKey = True
                End Select
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvTicket_ClientSizeChanged(sender As Object, e As EventArgs) Handles dgvTicket.ClientSizeChanged,
        dgvFilterTicket.ClientSizeChanged
        Try
            ' BeginInvoke needs a window handle, so resizes that happen before the form is created
            ' are skipped.
            If Me.Created = False Then Return
            ' The redock and focus are deferred with BeginInvoke so they run after the current
            ' resize has finished.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 AvoidBlackScreen()
                                             End Sub))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseHover(sender As Object, e As EventArgs) Handles dgvTicket.MouseHover,
        lblHideScrollbar.MouseHover, dgvFilterTicket.MouseHover
        Try
            ' Hovering over a grid or the cover label fades the cover out, which reveals the
            ' scrollbar.
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseLeave(sender As Object, e As EventArgs) Handles dgvTicket.MouseLeave,
        dgvFilterTicket.MouseLeave, lblHideScrollbar.MouseLeave
        ' Leave also fires when the cursor moves onto a child control such as the cover label, so
        ' the cover fades in only when the cursor is really outside the grid. A point on the edge
        ' (0, or equal to the width or height) counts as outside.
        Try
            'get cursor location
            Dim dgv As DataGridView = GetVisibleGrid(),
                cpoint As Point = dgv.PointToClient(Cursor.Position),
                ucWidth As Integer = dgv.Width,
                ucHeight As Integer = dgv.Height
            If cpoint.X <= 0 OrElse cpoint.X >= ucWidth OrElse
                cpoint.Y <= 0 OrElse cpoint.Y >= ucHeight Then
                ToggleHideScrollbarControl(True)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub StartScrollbarTimer(isShow As Boolean)
        Try
            ' Fades step every 50 ms. Starting a hide with no fade in progress (-1) delays the
            ' first step to 150 ms, so a quick pass of the cursor does not flicker.
            Dim interval As Int16 = 50
            If isShow = False AndAlso _scrollbarToggleValue = -1 Then
                interval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = Common.Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Return
            End If

            ' While a fade is running, only its direction is changed through the Tag, and it
            ' carries on from its current step rather than restarting.
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Return
            End If

            ' A fresh timer is created for each fade, with the direction stored in Tag for the
            ' tick handler to read.
            _scrollbarTimer = New System.Windows.Forms.Timer()
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = interval
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub EndScrollbarTimer()
        Try
            ' The step counter goes back to -1, so the next fade starts at step 0; dropping the
            ' timer reference lets StartScrollbarTimer create a new one.
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Return
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadScrollbarTimerElapsed()
        Try
            ' BeginInvoke marshals the fade step onto the UI thread, where the label's colour and
            ' visibility can be changed.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ScrollbarTimerElapsed()
                                             End Sub))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ScrollbarTimerElapsed()
        Try
            ' After the first tick, which may have used 150 ms, every later step runs at 50 ms.
            _scrollbarTimer.Interval = 50
            ' Four alpha levels mean every fade takes exactly four ticks, with the counter going
            ' from 0 to 3.
            Dim isShow As Boolean = CBool(_scrollbarTimer.Tag),
                colorCodes As Short() = {0, 85, 170, 255},
                maxValue As Int16 = CShort(colorCodes.Length)

            _scrollbarToggleValue += 1

            ' Showing uses alphas 0, 85, 170, 255 (fading in over the left background colour);
            ' hiding reads the table backwards as 255, 170, 85, 0.
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(colorCodes(_scrollbarToggleValue),
                                                            Common.Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor =
                    Color.FromArgb(colorCodes(maxValue - _scrollbarToggleValue - 1),
                                   Common.Template.LEFT_BG_COLOR)
            End If

            ' At step 3 the final visibility is set to match the direction and the timer is ended,
            ' which also resets the counter.
            If _scrollbarToggleValue >= maxValue - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' get current visible grid
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetVisibleGrid() As DataGridView
        ' Unlike the other grid lookups in this form, this one never returns Nothing: when the
        ' main grid is hidden, the filter grid is returned.
        Dim dgv As DataGridView
        'check ticket grid visibility
        If dgvTicket.Visible Then
            dgv = dgvTicket
        Else
            dgv = dgvFilterTicket
        End If
        Return dgv
    End Function

    Private Sub ToggleHideScrollbarControl(val As Boolean, Optional useTimer As Boolean = True)
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            ' The grid's second child control (index 1) decides whether there is anything to
            ' cover; if it is hidden, the cover is hidden at once instead of fading in.
            If val AndAlso Not dgv.Controls(1).Visible Then
                lblHideScrollbar.Visible = False
            ElseIf Not useTimer Then
                lblHideScrollbar.Visible = val
            Else
                StartScrollbarTimer(val)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            ' Its signature fits an event handler; the work is done in CheckMouseInsideGrid.
            Dim dgv As DataGridView = GetVisibleGrid()
            CheckMouseInsideGrid()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub CheckMouseInsideGrid()
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            'get cursor location
            Dim cpoint As Point = dgv.PointToClient(Cursor.Position),
                ucWidth As Integer = dgv.Width,
                ucHeight As Integer = dgv.Height
            ' When the cursor is outside the grid, the cover's visibility is made to match the
            ' grid's second child control. When the cursor is inside, any visible cover is hidden.
            ' All changes here are immediate, without fading.
            If cpoint.X <= 0 OrElse cpoint.X >= ucWidth OrElse
                cpoint.Y <= 0 OrElse cpoint.Y >= ucHeight Then
                If dgv.Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not dgv.Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            ElseIf lblHideScrollbar.Visible Then
                ToggleHideScrollbarControl(False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AvoidBlackScreen()
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            ' Re-applying Fill docking and focusing the grid makes it take the whole client area
            ' again after a size change.
            dgv.Dock = DockStyle.Fill
            dgv.Focus()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' new ticket menuclick event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuNewTicket_Click(sender As Object, e As EventArgs) Handles mnuNewTicket.Click,
        mnuNewTicketInList.Click
        Try
            'if detail not default view then bring active window
            If PLUGIN_HOST.GetDefaultView = False AndAlso CollectionHelper.CheckNewDeskExists Then
                DeskActions.SetActiveNewTicketWindow()
            Else
                Dim newTicket As NewTicket
                'check new ticket instance
                If CollectionHelper.CheckNewDeskExists Then
                    newTicket = CollectionHelper.GetNewDesk
                    PLUGIN_HOST.SetDetailActiveWindow(NEW_DESK_KEY)
                    Return
                Else 'show new ticket detail form if not exists
                    newTicket = New NewTicket
                End If
                PLUGIN_HOST.ShowDetailForm(newTicket, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        Finally
            ' Finally runs even after the early Return, so the new-ticket notification check
            ' happens on every click.
            DCLIENT.CheckNewTicketNotification()
        End Try
    End Sub

    Private Sub CloseTicketHistory()
        Try
            ' The history flag is cleared and the header restored before reloading, and the page
            ' count is reset to 0 so the next history request starts from the first page.
            _isShowingTicketHistory = False
            ToggleHeaderControls(True)
            DCLIENT.TicketHistoryPageCount = 0
            LoadTickets()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ToggleHeaderControls(val As Boolean)
        Try
            ' True shows the normal list header with its search, department and history controls.
            ' False shows only the back label and the subtitle used in history mode.
            lblSearchMail.Visible = val
            lblDepartment.Visible = val
            PnlDeskTop.Visible = val
            lblTicketHistoryBack.Visible = Not val
            lblSubTitle.Visible = Not val
            pnlSearchTicket.Visible = val
            lblTicketHistory.Visible = val
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Events"

    Private Sub lblTicketHistory_Click(sender As Object, e As EventArgs) Handles lblTicketHistory.Click
        Try
            ' The history label works as a toggle: a second click leaves history mode instead of
            ' sending another request.
            If _isShowingTicketHistory Then
                CloseTicketHistory()
                Return
            End If

            ' The header switches to history mode and a loading label is shown; ParseTicketHistory
            ' handles the reply.
            ToggleHeaderControls(False)
            ToggleLoadingLabel(True)
            DeskActions.RequestTicketHistory()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblTicketHistoryBack_Click(sender As Object, e As EventArgs) Handles lblTicketHistoryBack.Click
        Try
            CloseTicketHistory()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Callbacks"

    Private Sub ParseTicketHistory(response As Object)
        Try
            ' The history flag is set as soon as a reply arrives, even if it has no data, so the
            ' next history click closes history mode.
            _isShowingTicketHistory = True
            Dim data As Object = GetVals(response, "data"),
                totalCount As Integer = CInt(GetVal(response, "count"))

            ToggleLoadingLabel(False)
            ' With no data the loading label is already hidden, and the grid keeps whatever rows
            ' it had.
            If data Is Nothing Then Return

            ToggleMoreLabel(False)

            ' Only page 1 clears the grid; later pages append to it, so the page count must
            ' already be updated before this callback runs.
            If DCLIENT.TicketHistoryPageCount = 1 Then
                'clear rows
                dgvTicket.Rows.Clear()
            End If

            For Each tik In data
                Dim tickets As ServerTicket = DeskActions.ParseTicketList(tik)
                AddTicketToGrid(tickets, False)
            Next

            ' The "more" label is hidden first and shown again only if rows remain; for example, a
            ' count of 45 with 20 rows loaded shows it, while 45 of 45 does not.
            If dgvTicket.Rows.Count < totalCount Then
                ToggleMoreLabel(True)
            End If

            SelectTicket()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' search email
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblSearchMail_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearchMail.MouseHover
        Me.lblSearchMail.Image = search2_blue
        ' The tooltip joins the translations of "Search" and "Desk" directly, with nothing between
        ' them.
        Me.TicketToolTip.SetToolTip(Me.lblSearchMail, ModCommon.ChangeLanguageForText("Search") + ModCommon.ChangeLanguageForText("Desk"))
    End Sub

    Private Sub lblSearchMail_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearchMail.MouseLeave
        Me.lblSearchMail.Image = search2
    End Sub

    Private Sub lblTicketHistoryBack_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTicketHistoryBack.MouseHover
        Me.lblTicketHistoryBack.Image = arrow_back3_blue
        Me.TicketToolTip.SetToolTip(Me.lblTicketHistoryBack, ModCommon.ChangeLanguageForText("Ticket History Back"))
    End Sub

    Private Sub lblTicketHistoryBack_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTicketHistoryBack.MouseLeave
        Me.lblTicketHistoryBack.Image = arrow_back3
    End Sub

    Private Sub lblTicketHistory_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistory.MouseHover
        Me.lblTicketHistory.Image = ticket_history_blue
        Me.TicketToolTip.SetToolTip(Me.lblTicketHistory, ModCommon.ChangeLanguageForText("Ticket History"))
    End Sub

    Private Sub lblTicketHistory_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistory.MouseLeave
        ' Leaving restores the image through SetTicketHistoryImage instead of assigning a fixed
        ' resource, unlike the other leave handlers.
        SetTicketHistoryImage()
    End Sub

    Private Sub SetTicketHistoryImage()
        ' Common.Func.GetResourceImage receives both the light and the normal history image and
        ' returns the one that is used.
        Me.lblTicketHistory.Image = Common.Func.GetResourceImage(ticket_history_light, ticket_history)
    End Sub

    Private Sub lblSettings_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSettings.MouseHover
        Me.lblSettings.Image = dot_v_b
    End Sub

    Private Sub lblSettings_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSettings.MouseLeave
        Me.lblSettings.Image = dot_vertical
    End Sub

    Private Sub lblMoreTabs_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMoreTabs.MouseHover
        Me.lblMoreTabs.Image = My.Resources.Resources.dot_blue
    End Sub

    Private Sub lblMoreTabs_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMoreTabs.MouseLeave
        Me.lblMoreTabs.Image = My.Resources.Resources.dot
    End Sub

    Private Sub OpenSearchWindow()
        Try
            ' An open search form is reused: its menu selection is cleared through the
            ' "unselectmenu" script in its web document, and it is given the current search text.
            If _tSearch IsNot Nothing Then
                _tSearch.webSearch.Document.InvokeScript("unselectmenu")
                _tSearch.searchvalue(Me.txtSearch.TBox.Text)
            Else
                Dim w As New Point
                ' On first use the search form is embedded as a non-top-level child that fills
                ' pnlTicketSearchBox. The panel is placed 8 pixels up into the search panel's
                ' bottom edge and 7 pixels to the right of its left edge.
                _tSearch = New TicketSearch(Me)
                _tSearch.TopLevel = False
                _tSearch.Dock = DockStyle.Fill
                w.Y = pnlSearchTicket.Location.Y + pnlSearchTicket.Height - 8
                w.X = pnlSearchTicket.Location.X + 7
                pnlTicketSearchBox.Location = w
                Me.Controls.Add(pnlTicketSearchBox)
                AddHandler _tSearch.FormClosed, AddressOf OnTicketSearchClosed
                ' The form is shown and given the search text before GetHeight is called, so the
                ' panel (198 wide, content height + 2) is sized to the loaded results.
                _tSearch.Show()
                _tSearch.searchvalue(Me.txtSearch.TBox.Text)
                pnlTicketSearchBox.Size = New Size(198, _tSearch.GetHeight() + 2)
                pnlTicketSearchBox.Controls.Add(_tSearch)
                pnlTicketSearchBox.BringToFront()
                pnlTicketSearchBox.Visible = True
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
