' Handles the ticket list form's interaction: search box open/close, filtered results, custom cell
' painting, the right-click ticket menu, refresh, loading more rows on scroll, Ctrl shortcuts
' passed to the plugin host, and fading of the scroll bar overlay. Two grids share most handlers:
' dgvTicket holds the normal list and dgvFilterTicket holds search results, and handlers pick
' whichever one is Visible. A right-click stores the hit row in _beforeSelIndex, and the menu
' actions read it later. _mrow tracks the single highlighted row, and _scrollbarTimer with
' _scrollbarToggleValue drives the overlay fade. Exceptions go to Func.LogData instead of reaching
' the UI thread.
Imports BELREDOR.Plugin
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Threading
Imports BELREDOR.Common
Imports Newtonsoft

Partial Public Class TicketList
    Inherits Form

#Region "Declarations"

    ''' <summary>
    ''' Hide filter tickets
    ''' </summary>
    Private Sub HideFilterTickets()
        Try
            ' The pending search value and the search text are cleared on every call; the grid
            ' swap and reload below happen only when filter results are on screen.
            _newSearchValue = String.Empty
            txtSearch.TBox.Text = String.Empty

            ' Leaving search mode empties the result grid, shows the top panel and the normal grid
            ' again, and resets the search flag and page counters so the next search starts from
            ' the beginning.
            If dgvFilterTicket.Visible Then
                dgvFilterTicket.Rows.Clear()
                dgvFilterTicket.Visible = False
                PnlDeskTop.Visible = True
                dgvTicket.Visible = True
                ' The scroll bars are re-synced after the visibility swap so the slim bar matches
                ' the grid now in view.
                SyncSlimScrollBars()
                SEARCH_FIELD = False
                searchpageno = 0

                'previous pageno
                DCLIENT.SearchPageCount = 1

                'reload tickets
                LoadTickets(CURRENT_SELECTED_TAB, GetSelectedTabTicketCount)
            End If

            'set focus
            dgvTicket.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' lblSearchMail click
    ''' </summary>
    Private Sub lblSearchMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearchMail.Click
        Try
            ' A height of 40 or more counts as open, so a click closes the box; otherwise the
            ' panel restarts from height 0 before TmrIncrease is enabled and focus moves to the
            ' text box.
            If pnlSearchTicket.Height >= 40 Then
                HideSearchBox()
            Else
                pnlSearchTicket.Height = 0
                txtSearch.Focus()
                TmrIncrease.Enabled = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hide Search-text-box
    ''' </summary>
    Private Sub TmrDecrease_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrDecrease.Tick
        Try
            ' Each tick shrinks the panel by 5 pixels and the timer stops when the height reaches
            ' 0; for example, a 40-pixel panel closes after 8 ticks.
            pnlSearchTicket.Height = pnlSearchTicket.Height - 5
            If pnlSearchTicket.Height = 0 Then
                TmrDecrease.Enabled = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paint cell
    ''' </summary>
    Private Sub dgvTicket_CellPainting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvTicket.CellPainting, dgvFilterTicket.CellPainting
        Try
            ' Xor removes Focus and ContentForeground from All, so the grid draws background,
            ' borders and selection but no text or focus rectangle; RenderCellText then draws the
            ' text, and Handled stops the default painting from drawing over it.
            e.Paint(e.CellBounds, DataGridViewPaintParts.All Xor DataGridViewPaintParts.Focus Xor DataGridViewPaintParts.ContentForeground)
            RenderCellText(e, DirectCast(sender, DataGridView))
            e.Handled = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Menu sign-out
    ''' </summary>
    Private Sub mnuSignout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSignout.Click, mnuTicketSignout.Click
        Try
            ' Sign-out is skipped when no client object exists yet.
            If DCLIENT Is Nothing Then
                Return
            End If

            'signout
            DCLIENT.Signout()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Menu ticket sign-in
    ''' </summary>
    Private Sub mnuTicketSignin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTicketSignin.Click
        Try
            If DCLIENT Is Nothing Then
                Return
            End If

            ' Sign-in is delegated to the client, which raises its own sign-in event.
            DCLIENT.RaiseClientSignin()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show menu desk
    ''' </summary>
    Private Sub lblTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTitle.Click
        Try
            ' The desk menu opens only for an authenticated client.
            If Not DCLIENT.Authenticated Then
                Return
            End If

            'set visibility sign-out
            mnuSignout.Visible = Not DCLIENT.IsContactUser
            ' Contact users get no sign-out item, and the separator copies its visibility so it
            ' never shows alone; the menu then opens at the label's bottom-left corner, raised 3
            ' pixels.
            tssNewTicketSep.Visible = mnuSignout.Visible

            'show menu
            mnuDesk.Show(lblTitle, New Point(0, lblTitle.Height - 3))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tmr searc tick
    ''' </summary>
    Private Sub TmrSearch_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrSearch.Tick
        Try
            ' The current text is re-read on each tick, and fewer than 3 characters sends no
            ' request: "ab" is ignored, while "abc" shows the searching label and requests
            ' results.
            _newSearchValue = txtSearch.TBox.Text
            If _newSearchValue.Length < 3 Then
                Return
            End If

            ToggleSearchingLabel(True)

            RequestSearchTicket()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' event mouse down
    ''' </summary>
    Private Sub dgvTicket_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvTicket.MouseDown, lblNoTicket.MouseDown, dgvFilterTicket.MouseDown
        Try
            If Not DCLIENT.Authenticated Then
                Return
            End If

            Dim dgv As DataGridView = Nothing

            ' The normal grid wins when both are visible; the filter grid is used only when the
            ' normal grid is hidden.
            If dgvTicket.Visible Then
                dgv = dgvTicket
            ElseIf dgvFilterTicket.Visible Then
                dgv = dgvFilterTicket
            End If

            ' Only the right button opens the menu. The sign-out and sign-in items always show
            ' opposite each other, depending on whether the user is a contact user.
            If e.Button = MouseButtons.Right Then
                ResetTicketMenus()
                ' HitTest returns -1 outside any row (headers or the empty area below the rows),
                ' and the stored index is read later by the open-in-tab and open-in-browser
                ' handlers.
                _beforeSelIndex = dgv.HitTest(e.X, e.Y).RowIndex

                ' Row actions are shown only when a real row was hit; otherwise they stay hidden
                ' after the reset above.
                If dgv.CurrentRow IsNot Nothing AndAlso _beforeSelIndex > -1 Then
                    ToggleOpenNewMenu(True)
                    ' The row under the pointer is marked as highlighted instead of changing the
                    ' grid's current selection.
                    MouseOverSelectTicket(dgv, _beforeSelIndex)
                End If

                'set signout / signin
                mnuTicketSignout.Visible = Not DCLIENT.IsContactUser
                mnuTicketSignin.Visible = DCLIENT.IsContactUser

                'show menu
                mnuTicket.Show(dgv, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Row-specific menu items are hidden before each right-click so they appear only when a row is
    ''' hit.
    ''' </summary>
    Private Sub ResetTicketMenus()
        Try
            ToggleOpenNewMenu(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both row actions share one visibility flag because they both need a target row.
    ''' </summary>
    Private Sub ToggleOpenNewMenu(val As Boolean)
        Try
            mnuOpenInNewTab.Visible = val
            mnuOpenInBrowser.Visible = val
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open in new tab
    ''' </summary>
    Private Sub mnuOpenInNewTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenInNewTab.Click
        Try
            Dim dgvSender As DataGridView = Nothing
            If dgvTicket.Visible Then
                dgvSender = dgvTicket
            ElseIf dgvFilterTicket.Visible Then
                dgvSender = dgvFilterTicket
            End If

            If dgvSender IsNot Nothing Then
                ' The ticket id comes from column 0 of the right-clicked row; the detail opens
                ' only if it is not already open, and the row is then selected and its cell
                ' repainted.
                DeskActions.OpenTicketDetailIfNotExists(DirectCast(dgvSender(0, _beforeSelIndex), DeskTextAndImageCell).TicketId, True)
                SelectTicket(dgvSender, CShort(_beforeSelIndex))
                dgvSender.InvalidateCell(DirectCast(dgvSender(0, _beforeSelIndex), DeskTextAndImageCell))
            End If

            ' The stored row is cleared once it has been used.
            _beforeSelIndex = -1
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpenInBrowser_Click(sender As Object, e As EventArgs) Handles mnuOpenInBrowser.Click
        Try
            Dim ticketCode As String = GetTicketCodeOfSelectedRow()
            ' No browser is launched when no code could be read.
            If String.IsNullOrEmpty(ticketCode) Then
                Return
            End If

            ' The URL is WEB_SERVER_URL followed by "/ticket/#" and the code, so code "T1" gives
            ' ".../ticket/#T1"; Process.Start hands it to the shell's default handler.
            Diagnostics.Process.Start(String.Format("{0}/ticket/#{1}", WEB_SERVER_URL, ticketCode))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refresh from the menu reuses the same reset-and-request path as RefreshTicket.
    ''' </summary>
    Private Sub mnuRefresh_Click(sender As Object, e As EventArgs) Handles mnuRefresh.Click
        RefreshTicket()
    End Sub

    Private Sub RefreshTicket()
        Try
            ' Cached tickets and counts are dropped so the coming response is treated as a fresh
            ' first load.
            TicketCollections.ClearTickets()
            DCLIENT.ClearTotalCounts()
            ToggleMoreLabel(False)
            lblNoTicket.Visible = False
            ' Both request flags are reset so the count and the tickets are treated as not yet
            ' fetched.
            DCLIENT.IsGotTicketGount = False
            DCLIENT.IsRequestedTicket = False
            dgvTicket.Rows.Clear()
            ToggleLoadIcon(True)
            ' DoEvents lets the emptied grid and the loading icon paint before the
            ' department-filtered request is sent.
            Application.DoEvents()
            DeskActions.RequestTicket(GetSelectionDepartmentValue())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ticket code of the right-clicked row. The result is empty when neither grid is
    ''' visible, and Nothing when the lookup throws, which is logged first, so callers check with
    ''' IsNullOrEmpty.
    ''' </summary>
    Private Function GetTicketCodeOfSelectedRow() As String
        Dim result As String = Nothing

        Try
            Dim dgvSender As DataGridView = Nothing
            Dim retVal As String = String.Empty
            If dgvTicket.Visible Then
                dgvSender = dgvTicket
            ElseIf dgvFilterTicket.Visible Then
                dgvSender = dgvFilterTicket
            End If

            If dgvSender IsNot Nothing Then
                retVal = DirectCast(dgvSender(0, _beforeSelIndex), DeskTextAndImageCell).TicketCode
            End If

            result = retVal
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Toggle load icon
    ''' </summary>
    Private Sub ToggleLoadIcon(ByVal val As Boolean)
        ' The loading icon is brought to the front only when shown, so it draws above the grid.
        picLoading.Visible = val
        If val Then picLoading.BringToFront()
    End Sub

    ''' <summary>
    ''' Get shown record
    ''' </summary>
    Private Function GetDisplayedRowsCount(ByVal dgv As DataGridView) As Integer
        ' Estimates how many rows fit by dividing the grid height by the height of the first
        ' displayed row; CInt rounds, so 300 / 28 = 10.71 gives 11.
        Dim rowheight As Integer = dgv.Rows(dgv.FirstDisplayedScrollingRowIndex).Height
        rowheight = CInt(dgv.Height / rowheight)
        Return rowheight
    End Function

    ''' <summary>
    ''' Walks up from the last row, adding visible row heights until they fill the display, and
    ''' returns the top row of that last full page.
    ''' </summary>
    Private Function GetBottomFirstRowIndex(dgv As DataGridView) As Integer
        Try
            Dim displayHeight As Integer = dgv.DisplayRectangle.Height
            Dim totalHeight As Integer = 0
            Dim firstRowIndex As Integer = 0

            ' Example: with a display height of 100 and 30-pixel rows, the sums 30, 60, 90 and 120
            ' are reached at rows 9, 8, 7 and 6, so 6 is returned. When every row fits, the lowest
            ' visible index reached is returned, and 0 is returned when no rows are visible.
            For i As Integer = dgv.Rows.Count - 1 To 0 Step -1
                If Not dgv.Rows(i).Visible Then Continue For

                totalHeight += dgv.Rows(i).Height
                firstRowIndex = i

                If totalHeight >= displayHeight Then
                    Exit For
                End If
            Next

            Return firstRowIndex
        Catch ex As Exception
            Func.LogData(ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' On scroll dgv
    ''' </summary>
    Private Sub dgvTicket_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles dgvTicket.Scroll, dgvFilterTicket.Scroll
        Try
            ' The flag is set around the programmatic scroll and MoreClick, so any Scroll raised
            ' meanwhile returns here instead of starting a second load.
            If _isAutoLoadingMore Then Return
            ' Nothing loads while the bottom loading icon is showing, or when the "more" label is
            ' hidden, meaning no further page is offered.
            If picBottomLoading.Visible OrElse Not lblMore.Visible Then Return

            'variables
            Dim dgv As DataGridView = DirectCast(sender, DataGridView)
            If Not dgv.Visible OrElse dgv.Rows.Count = 0 Then Return

            'get row-index
            Dim rowidx As Integer = GetBottomFirstRowIndex(dgv)

            'vertical-scroll
            If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
                ' Only downward steps (arrow or page) count; dragging the thumb or scrolling up
                ' never loads more.
                If e.Type = ScrollEventType.SmallIncrement OrElse e.Type = ScrollEventType.LargeIncrement Then
                    ' The last displayed row is the first displayed row plus the fully displayed
                    ' count minus one; for example, first row 40 with 10 full rows gives 49, which
                    ' matches the last of 50 rows and triggers loading.
                    Dim lastScrollingRowIdx As Integer = dgv.FirstDisplayedScrollingRowIndex + dgv.DisplayedRowCount(False) - 1
                    Dim lastRowsIdx As Integer = dgv.Rows.Count - 1

                    If lastScrollingRowIdx >= lastRowsIdx Then
                        _isAutoLoadingMore = True

                        ' The view is pinned to the last full page before MoreClick, and Finally
                        ' clears the guard even when loading throws.
                        Try
                            dgv.FirstDisplayedScrollingRowIndex = rowidx
                            MoreClick()
                        Finally
                            _isAutoLoadingMore = False
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps exactly one highlighted row in _mrow: the previous row's mrow flag is cleared only if
    ''' it is a different row still in range, then the new row is flagged, and each change repaints
    ''' just that cell; passing -1 clears without setting a new row.
    ''' </summary>
    Private Sub MouseOverSelectTicket(ByVal dgv As DataGridView, ByVal rindex As Integer)
        Try
            If _mrow > -1 AndAlso _mrow <> rindex AndAlso _mrow < dgv.Rows.Count Then
                DirectCast(dgv(0, _mrow), DeskTextAndImageCell).mrow = False
                dgv.InvalidateCell(DirectCast(dgv(0, _mrow), DeskTextAndImageCell))
            End If

            _mrow = rindex

            If rindex > -1 Then
                DirectCast(dgv(0, rindex), DeskTextAndImageCell).mrow = True
                dgv.InvalidateCell(DirectCast(dgv(0, rindex), DeskTextAndImageCell))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Menu Ticket"

    ''' <summary>
    ''' Tab opened
    ''' </summary>
    Private Sub mnuTicket_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTicket.Opened
        ' shownewtab is true only while the ticket menu is open.
        shownewtab = True
    End Sub

    ''' <summary>
    ''' Menu closed
    ''' </summary>
    Private Sub mnuTicket_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTicket.Closed
        ' Cleared on close so code reading the flag sees the menu as gone.
        shownewtab = False
    End Sub

#End Region

    ''' <summary>
    ''' Places the settings form relative to the main window, clamped to the screen width, and shows
    ''' it without blocking.
    ''' </summary>
    Private Sub lblSettings_Click(sender As Object, e As EventArgs) Handles lblSettings.Click
        Try
            Dim frm As New TicketSettings

            Dim screenWorkingArea As Rectangle = Screen.FromHandle(Handle).WorkingArea
            Dim mainWindowPoint As Point = PLUGIN_HOST.GetMainWindowLocation
            Dim targetPoint As Point

            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                ' With the right-side plugin layout, the form sits 460 pixels left of the main
                ' window's right edge and 70 pixels below the label.
                targetPoint = New Point(mainWindowPoint.X + PLUGIN_HOST.GetMainWindowWidth - 460, mainWindowPoint.Y + lblSettings.Location.Y + lblSettings.Height + 70)
            Else
                ' Otherwise the form is centred horizontally on the label's X position and placed
                ' 100 pixels below it.
                targetPoint = New Point(mainWindowPoint.X + lblSettings.Location.X - frm.Width / 2, mainWindowPoint.Y + lblSettings.Location.Y + lblSettings.Height + 100)
            End If

            ' The form is pulled back to 10 pixels inside the working-area width; for example,
            ' width 1920 with a 400-pixel form at X 1700 moves it to X 1510.
            If targetPoint.X + frm.Width > screenWorkingArea.Width Then
                targetPoint.X = screenWorkingArea.Width - frm.Width - 10
            End If

            frm.Location = targetPoint
            frm.Show()
            frm.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvTicket_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles dgvTicket.PreviewKeyDown, dgvFilterTicket.PreviewKeyDown
        Try
            ' Ctrl shortcuts without Alt switch host tabs or open host windows. Marking the
            ' handled keys as input keys keeps the grid's key preprocessing from treating them as
            ' command keys.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        PLUGIN_HOST.ShowUserList()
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
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvTicket_ClientSizeChanged(sender As Object, e As EventArgs) Handles dgvTicket.ClientSizeChanged, dgvFilterTicket.ClientSizeChanged
        Try
            ' No handle exists before the form is created, and BeginInvoke needs one.
            If Not Created Then Return

            ' BeginInvoke defers the relayout until the current size change has finished.
            BeginInvoke(DirectCast(Sub()
                                       AvoidBlackScreen()
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Slim scroll-bar"

    ''' <summary>
    ''' Both grids get identically configured slim bars, and the overlay label is hidden because the
    ''' slim-bar checks in ToggleHideScrollbarControl and CheckMouseInsideGrid bypass it from then
    ''' on.
    ''' </summary>
    Private Sub InitSlimScrollBars()
        Try
            _slimScrollTicket = New SlimGridScrollBar
            _slimScrollTicket.UseTheme = True
            _slimScrollTicket.AutoHide = True
            _slimScrollTicket.ShowTrackRail = True
            _slimScrollTicket.OverlayContent = True
            _slimScrollTicket.ThumbWidth = SLIM_BAR_THUMB_WIDTH
            _slimScrollTicket.BarWidth = SLIM_BAR_STRIP_WIDTH
            _slimScrollTicket.Attach(dgvTicket)

            _slimScrollFilterTicket = New SlimGridScrollBar
            _slimScrollFilterTicket.UseTheme = True
            _slimScrollFilterTicket.AutoHide = True
            _slimScrollFilterTicket.ShowTrackRail = True
            _slimScrollFilterTicket.OverlayContent = True
            _slimScrollFilterTicket.ThumbWidth = SLIM_BAR_THUMB_WIDTH
            _slimScrollFilterTicket.BarWidth = SLIM_BAR_STRIP_WIDTH
            _slimScrollFilterTicket.Attach(dgvFilterTicket)

            lblHideScrollbar.Visible = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The null checks let this run before InitSlimScrollBars and skip any grid that has no slim
    ''' bar.
    ''' </summary>
    Private Sub SyncSlimScrollBars()
        Try
            If _slimScrollTicket IsNot Nothing Then
                _slimScrollTicket.SyncBar()
            End If

            If _slimScrollFilterTicket IsNot Nothing Then
                _slimScrollFilterTicket.SyncBar()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Default scroll-bar-control"

    ''' <summary>
    ''' Hovering over either grid or the overlay starts fading the overlay out so the grid's scroll
    ''' bar shows.
    ''' </summary>
    Private Sub dgvUsers_MouseHover(sender As Object, e As EventArgs) Handles dgvTicket.MouseHover, dgvFilterTicket.MouseHover, lblHideScrollbar.MouseHover
        Try
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MouseLeave also fires when the pointer moves onto a child control such as the scroll bar, so
    ''' the cursor is checked against the grid bounds before the bar is covered.
    ''' </summary>
    Private Sub dgvUsers_MouseLeave(sender As Object, e As EventArgs) Handles dgvTicket.MouseLeave, dgvFilterTicket.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            Dim mp As Point = dgv.PointToClient(Cursor.Position)
            Dim w As Integer = dgv.Width
            Dim h As Integer = dgv.Height

            ' The edges count as outside, so X = 0 or X equal to the width covers the bar.
            If mp.X <= 0 OrElse mp.X >= w OrElse mp.Y <= 0 OrElse mp.Y >= h Then
                ToggleHideScrollbarControl(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the overlay fade on a Windows Forms timer whose Tag holds the direction (True fades in
    ''' and covers the bar).
    ''' </summary>
    Public Sub StartScrollbarTimer(isShow As Boolean)
        Try
            ' A fresh fade-out (step -1) waits 150 ms before its first step; a fade-in requested
            ' while the label is already visible snaps it to full colour and stops instead.
            Dim tmrInterval As Int16 = 50

            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                tmrInterval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Return
            End If

            'variables
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                ' A running fade only switches direction and continues from its current step.
                _scrollbarTimer.Tag = isShow
                Return
            End If

            'variable
            _scrollbarTimer = New System.Windows.Forms.Timer() With {.Tag = isShow, .Enabled = True, .Interval = tmrInterval}
            ' Tick runs on the UI thread, so each fade step may touch the label directly.
            AddHandler _scrollbarTimer.Tick, Sub(sender As Object, e As EventArgs)
                                                 ScrollbarTimerElapsed()
                                             End Sub
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The step counter goes back to -1 so the next fade starts at step 0, and the timer is
    ''' disabled and released.
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1

            If _scrollbarTimer Is Nothing Then Return

            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadScrollbarTimerElapsed()
        Try
            ' Marshals one fade step onto the UI thread; any failure, such as a missing handle, is
            ' ignored.
            BeginInvoke(DirectCast(Sub()
                                       ScrollbarTimerElapsed()
                                   End Sub, MethodInvoker))
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Private Sub ScrollbarTimerElapsed()
        Try
            ' Every tick after the first runs at 50 ms, so only the first fade-out step waits 150
            ' ms.
            _scrollbarTimer.Interval = 50

            Dim IsShow As Boolean = CBool(_scrollbarTimer.Tag)
            ' The four alpha steps take 4 ticks, counting from step 0 after the -1 reset.
            Dim arrToggleValue() As Int16 = {0, 85, 170, 255}
            Dim totalToggleValue As Int16 = CShort(arrToggleValue.Length)

            'toggle value
            _scrollbarToggleValue += 1

            ' Fading in uses the alpha at index step (0, 85, 170, 255).
            If IsShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(arrToggleValue(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else
                ' Fading out reads the table backwards: steps 0 to 3 give alpha 255, 170, 85 and
                ' 0.
                lblHideScrollbar.BackColor = Color.FromArgb(arrToggleValue(totalToggleValue - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If

            ' After the last step the label's visibility matches the direction, and the timer is
            ' ended.
            If _scrollbarToggleValue >= totalToggleValue - 1 Then
                lblHideScrollbar.Visible = IsShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Returns the filter grid whenever the normal grid is hidden, even if the filter grid is
    ''' hidden too.
    ''' </summary>
    Private Function GetVisibleGrid() As DataGridView
        If dgvTicket.Visible Then
            Return dgvTicket
        Else
            Return dgvFilterTicket
        End If
    End Function

    ''' <summary>
    ''' Shows or hides the overlay over the grid's second child control, which this code treats as
    ''' its vertical scroll bar.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(val As Boolean, Optional useTimer As Boolean = True)
        Try
            ' With slim bars, the overlay label is never used, so it is forced hidden.
            If _slimScrollTicket IsNot Nothing OrElse _slimScrollFilterTicket IsNot Nothing Then
                If lblHideScrollbar.Visible Then
                    lblHideScrollbar.Visible = False
                End If

                Return
            End If

            Dim dgv As DataGridView = GetVisibleGrid()

            ' Covering is skipped when the bar itself is hidden; useTimer False switches at once,
            ' and any other request fades through the timer.
            If val AndAlso Not dgv.Controls(1).Visible Then
                lblHideScrollbar.Visible = False
            ElseIf useTimer = False Then
                lblHideScrollbar.Visible = val
            Else
                StartScrollbarTimer(val)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            Dim dgv As DataGridView = GetVisibleGrid()
            CheckMouseInsideGrid()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the overlay to the pointer position without fading. With slim bars, this only
    ''' re-syncs them.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            If _slimScrollTicket IsNot Nothing OrElse _slimScrollFilterTicket IsNot Nothing Then
                SyncSlimScrollBars()
                Return
            End If

            Dim dgv As DataGridView = GetVisibleGrid()
            Dim mp As Point = dgv.PointToClient(Cursor.Position)
            Dim w As Integer = dgv.Width
            Dim h As Integer = dgv.Height

            ' Outside the grid, a visible bar that is uncovered gets covered, and an overlay left
            ' over a hidden bar is removed.
            If mp.X <= 0 OrElse mp.X >= w OrElse mp.Y <= 0 OrElse mp.Y >= h Then
                If dgv.Controls(1).Visible AndAlso Not (lblHideScrollbar.Visible) Then
                    'slide-in
                    ToggleHideScrollbarControl(True, False)

                ElseIf Not dgv.Controls(1).Visible AndAlso (lblHideScrollbar.Visible) Then
                    'slide-out
                    ToggleHideScrollbarControl(False, False)
                End If
            Else
                'no need to trigger event
                If lblHideScrollbar.Visible Then
                    ' Inside the grid, the overlay is removed at once so the bar can be used.
                    ToggleHideScrollbarControl(False, False)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Applies Fill docking again and focuses the visible grid so it lays out to its container's
    ''' new size.
    ''' </summary>
    Private Sub AvoidBlackScreen()
        Try
            Dim dgv As DataGridView = GetVisibleGrid()

            dgv.Dock = DockStyle.Fill
            dgv.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuNewTicket_Click(sender As Object, e As EventArgs) Handles mnuNewTicket.Click, mnuNewTicketInList.Click
        Try
            ' When the host is not in its default view and a new-ticket window exists, that window
            ' is activated instead of opening another one.
            If Not PLUGIN_HOST.GetDefaultView() AndAlso CollectionHelper.CheckNewDeskExists() Then
                DeskActions.SetActiveNewTicketWindow()
            Else
                Dim frm As NewTicket

                ' Otherwise an existing new-ticket form is brought forward through the host by
                ' NEW_DESK_KEY, and a new form is created only when none exists.
                If CollectionHelper.CheckNewDeskExists() Then
                    frm = CollectionHelper.GetNewDesk()
                    PLUGIN_HOST.SetDetailActiveWindow(NEW_DESK_KEY)
                    Return
                End If

                frm = New NewTicket
                PLUGIN_HOST.ShowDetailForm(frm, False, False)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' The new-ticket notification is checked on every path, including the early Return and
            ' exceptions.
            DCLIENT.CheckNewTicketNotification()
        End Try
    End Sub

    ''' <summary>
    ''' Leaves ticket history mode: the header controls are restored, the history page count is
    ''' reset so history starts again from its first page, and the normal ticket list is reloaded.
    ''' </summary>
    Private Sub CloseTicketHistory()
        Try
            _isShowingTicketHistory = False
            ToggleHeaderControls(True)
            DCLIENT.TicketHistoryPageCount = 0
            LoadTickets()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One flag shows the normal header controls and sets the history back button and subtitle to
    ''' the opposite, so the two header modes never appear together.
    ''' </summary>
    Private Sub ToggleHeaderControls(val As Boolean)
        Try
            lblSearchMail.Visible = val
            DirectCast(lblDepartment, Control).Visible = val
            PnlDeskTop.Visible = val
            lblTicketHistoryBack.Visible = Not (val)
            lblSubTitle.Visible = Not (val)
            pnlSearchTicket.Visible = val
            lblTicketHistory.Visible = val

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
