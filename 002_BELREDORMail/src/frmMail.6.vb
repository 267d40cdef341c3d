' Drives the mail list's interaction. Context-menu actions, row selection and the "more" label all
' work on whichever of the three grids is visible, checked in the order sent, filter, inbox. Host
' tab events keep the highlighted row in step with the active tab. A cover label fades over the
' grid's scrollbar while the cursor is outside the grid, unless slim overlay scrollbars are
' attached. Shared fields tie the steps together: _rowindex names the target row, _scrollbarTimer
' and _scrollbarToggleValue hold the fade's progress, and _parentPluginKey with
' _parentPluginKeyTime remember a Ctrl+M press for a later Ctrl+N. AddHandlers and RemoveHandlers
' must be used as a pair.
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.File
Imports NHunspell
Imports System.Threading

Partial Public Class frmMail
    Inherits List
#Region "declaration"
    
#End Region

#Region "Show More Labels"
    ''' <summary>
    ''' Decides whether older mail should be fetched without the user asking. The month limit comes
    ''' from the list being shown: the filter count when the filter is visible, otherwise the sent
    ''' or inbox count chosen by _mailsent.
    ''' </summary>
    Private Sub CheckRowsAndShowMoreLabel()
        Try
            Dim dgv As DataGridView = GetActiveGrid()
            Dim maxMonth As Int16 = If(IsFilterVisible, _filterMonthCount, If(_mailsent, _sentMonthCount, _inboxMonthCount))
            ' Older months load on their own when the list shows no scrollbar and the month
            ' limit has not been reached, including when the list is empty. Both
            ' branches hide the "more" label.
            If CheckScrollbarShowing(dgv) = False AndAlso CheckMonthExceed(maxMonth) = False Then
                ' The labels switch before the load starts, so the loading label is already up
                ' while earlier mail is being fetched.
                ToggleMoreLabel(False)
                ToggleLoadingLabel(True)
                StartPreviousMailTimer()
            Else
                ToggleMoreLabel(False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same three steps as the automatic branch of CheckRowsAndShowMoreLabel, but skips
    ''' the scrollbar and month-limit checks, so a click always asks for more.
    ''' </summary>
    Private Sub lblMore_Click(sender As Object, e As EventArgs) Handles lblMore.Click
        Try
            ToggleMoreLabel(False)
            ToggleLoadingLabel(True)
            StartPreviousMailTimer()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' One handler serves all three grids, because a resize can add or remove the scrollbar.
    ''' Resizes raised before the form is created are skipped, so the check only runs on a built
    ''' form.
    ''' </summary>
    Private Sub dgvMailInbox_SizeChanged(sender As Object, e As EventArgs) Handles dgvMailInbox.SizeChanged, dgvMailSent.SizeChanged, dgvFilterMail.SizeChanged
        Try
            If Not Me.Created Then Return
            CheckRowsAndShowMoreLabel()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Each of the five menu handlers follows the same pattern. It passes the row stored in
    ''' _rowindex and the visible grid to ClickMailToView, followed by five flags in the order open
    ''' in new tab, reply, reply all, forward, print. Exactly one flag is True in each handler; here
    ''' it is the first.
    ''' </summary>
    Private Sub mnuOpeninnewtab_Click(sender As Object, e As EventArgs) Handles mnuOpeninnewtab.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, True, False, False, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, True, False, False, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, True, False, False, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the second flag, reply, is True.
    ''' </summary>
    Private Sub mnuReplymail_Click(sender As Object, e As EventArgs) Handles mnuReplymail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, True, False, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, True, False, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, True, False, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the third flag, reply all, is True.
    ''' </summary>
    Private Sub mnuReplyAllMail_Click(sender As Object, e As EventArgs) Handles mnuReplyAllMail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, False, True, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, True, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, True, False, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the fourth flag, forward, is True.
    ''' </summary>
    Private Sub mnuForwardMail_Click(sender As Object, e As EventArgs) Handles mnuForwardMail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, False, False, True, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, False, True, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, False, True, False)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the fifth flag, print, is True.
    ''' </summary>
    Private Sub mnuPrintMail_Click(sender As Object, e As EventArgs) Handles mnuPrintMail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, False, False, False, True)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, False, False, True)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, False, False, True)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Private methods"
    ''' <summary>
    ''' Scans the rows in order and returns the index of the first row whose first-column cell Tag
    ''' equals fName. It returns -1 when no row matches or when the scan throws. Callers test for
    ''' "index &gt; -1" before touching the row.
    ''' </summary>
    Private Function GetRowIndex(fName As String, dgv As DataGridView) As Int16
        Try
            For Each r As DataGridViewRow In dgv.Rows
                ' A row whose first cell has no Tag throws here. The exception is logged and the
                ' method returns -1, even if a later row would have matched.
                If dgv(0, r.Index).Tag.Equals(fName) Then
                    Return r.Index
                End If
            Next
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Uses the same order as the menu handlers. The inbox grid is the fallback whenever neither of
    ''' the other two grids is visible.
    ''' </summary>
    Private Function GetActiveGridView() As DataGridView
        Try
            Return If(dgvMailSent.Visible, dgvMailSent, If(dgvFilterMail.Visible, dgvFilterMail, dgvMailInbox))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function
#End Region

#Region "handlers"
    ''' <summary>
    ''' Reads the host's active window key, normalises it with TrimKey and passes it to the overload
    ''' below. Nothing happens while PLUGIN_HOST is not set.
    ''' </summary>
    Private Sub SelectRow()
        Try
            If PLUGIN_HOST Is Nothing Then Return
            SelectRow(TrimKey(PLUGIN_HOST.GetActiveWindowKey()))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears every other selection first, so only the row matching the key stays highlighted. A
    ''' null or empty key, or a key with no matching row, leaves the selection as it was.
    ''' </summary>
    Private Sub SelectRow(key As String)
        Try
            If String.IsNullOrEmpty(key) Then Return
            Dim dgv As DataGridView = GetActiveGridView()
            Dim index As Int16 = GetRowIndex(key, dgv)
            If index > -1 Then
                dgv.ClearSelection()
                dgv.Rows(index).Selected = True
                dgv.Refresh()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Deselects only the matching row and leaves any other selected rows alone. The Selected check
    ''' skips the repaint when the row was not selected.
    ''' </summary>
    Private Sub UnselectRow(key As String)
        Try
            Dim dgv As DataGridView = GetActiveGridView()
            Dim index As Int16 = GetRowIndex(key, dgv)
            If index > -1 AndAlso dgv.Rows(index).Selected Then
                dgv.Rows(index).Selected = False
                dgv.Refresh()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Subscribes the form to the search box's inner TBox, its own search and focus events, the
    ''' host's tab events and theme changes. It also subscribes to the VisibleChanged event of each
    ''' grid's Controls(1), the child whose visibility CheckMouseInsideGrid treats as the
    ''' scrollbar's state.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            AddHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            AddHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            AddHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            AddHandler SearchOpen, AddressOf OnSearchOpen
            AddHandler SearchKey, AddressOf OnsearchKey
            AddHandler FocusList, AddressOf OnFocusList
            AddHandler HideTitle, AddressOf OnHideTitle
            ' A closed tab and an unselected tab are handled the same way: the row loses its
            ' highlight.
            AddHandler EventHandlers.ClosedTab, AddressOf UnselectRow
            AddHandler EventHandlers.SelectTab, AddressOf SelectRow
            AddHandler EventHandlers.UnselectTab, AddressOf UnselectRow
            AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler dgvMailInbox.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvMailSent.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterMail.Controls(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors AddHandlers event for event. A grid with fewer than two child controls is skipped,
    ''' so Controls(1) is never indexed when it does not exist.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            RemoveHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            RemoveHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            RemoveHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            RemoveHandler SearchOpen, AddressOf OnSearchOpen
            RemoveHandler SearchKey, AddressOf OnsearchKey
            RemoveHandler FocusList, AddressOf OnFocusList
            RemoveHandler HideTitle, AddressOf OnHideTitle
            RemoveHandler EventHandlers.ClosedTab, AddressOf UnselectRow
            RemoveHandler EventHandlers.SelectTab, AddressOf SelectRow
            RemoveHandler EventHandlers.UnselectTab, AddressOf UnselectRow
            RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            If dgvMailInbox.Controls.Count > 1 Then RemoveHandler dgvMailInbox.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvMailSent.Controls.Count > 1 Then RemoveHandler dgvMailSent.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvFilterMail.Controls.Count > 1 Then RemoveHandler dgvFilterMail.Controls(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The template colours are set first, then the search border, whose colour depends on whether
    ''' the search box has focus right now.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
            SetSearchBorderColor()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' pnlSearch sits behind the search box and acts as its border. It takes the active colour only
    ''' while the inner TBox has focus.
    ''' </summary>
    Private Sub SetSearchBorderColor()
        Try
            If txtSearch.TBox.Focused Then
                pnlSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
            Else
                pnlSearch.BackColor = BELREDOR.Common.Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Hide Scroll Bar"
    ''' <summary>
    ''' Hovering over any grid or over the cover label itself fades the cover out, so the scrollbar
    ''' shows.
    ''' </summary>
    Private Sub dgvMailInbox_MouseHover(sender As Object, e As EventArgs) Handles dgvMailInbox.MouseHover, dgvMailSent.MouseHover, dgvFilterMail.MouseHover, lblHideScrollbar.MouseHover
        Try
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' MouseLeave also fires when the cursor moves onto a child control, so the cover is only
    ''' brought back when the cursor is truly outside the active grid. Edges count as outside: in a
    ''' 300 by 500 grid, a client point of (300, 40) has X &gt;= w, so the label is shown.
    ''' </summary>
    Private Sub dgvMailInbox_MouseLeave(sender As Object, e As EventArgs) Handles dgvMailInbox.MouseLeave, dgvMailSent.MouseLeave, dgvFilterMail.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim dgv As DataGridView = GetActiveGrid()
            Dim p As Point = dgv.PointToClient(System.Windows.Forms.Cursor.Position)
            Dim w As Integer = dgv.Width
            Dim h As Integer = dgv.Height
            If p.X <= 0 OrElse p.X >= w OrElse p.Y <= 0 OrElse p.Y >= h Then
                ToggleHideScrollbarControl(True)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts or redirects the fade. Each step normally takes 50 ms. A hide that starts from rest
    ''' (counter at -1) waits 150 ms before its first step. A show request while the label is
    ''' already visible does not fade: the label is set straight to the opaque background colour and
    ''' any running fade is stopped.
    ''' </summary>
    Public Sub StartScrollbarTimer(isShow As Boolean)
        Try
            Dim interval As Int16 = 50
            If isShow = False AndAlso _scrollbarToggleValue = -1 Then
                interval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = BELREDOR.Common.Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Return
            End If
            ' A running timer only gets its direction changed, and the step counter carries on.
            ' For example, after one show step (counter 0, alpha 0) a switch to hide makes the
            ' next tick counter 1, alpha transitionArrays(2) = 170, and the fade then runs on
            ' down.
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Return
            End If
            ' Each start creates a new timer and attaches the tick handler to that new instance.
            _scrollbarTimer = New System.Windows.Forms.Timer
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = interval
            AddHandler _scrollbarTimer.Tick, New EventHandler(AddressOf ScrollbarTimerElapsed)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the counter back to -1, so the first tick of the next fade raises it to 0 and uses the
    ''' first table entry. It also disables the timer and clears the field, which
    ''' StartScrollbarTimer reads as "not running".
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Return
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs ScrollbarTimerElapsed on the form's UI thread through BeginInvoke. Any exception from
    ''' the call, for example when the form has no handle, is ignored.
    ''' </summary>
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(CType(Sub()
                                     ScrollbarTimerElapsed()
                                 End Sub, MethodInvoker))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Each tick moves one step through the alpha table. Showing uses 0, 85, 170, 255 and hiding
    ''' uses the reverse, always over LEFT_BG_COLOR. Setting the interval back to 50 means the 150
    ''' ms delay only applies to the first tick. The Tag holds the direction as a Boolean.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try
            _scrollbarTimer.Interval = 50
            Dim isShow As Boolean = _scrollbarTimer.Tag
            Dim transitionArrays() As Int16 = {0, 85, 170, 255}
            Dim transitionArraysLen As Int16 = transitionArrays.Length
            _scrollbarToggleValue += 1
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(transitionArrays(_scrollbarToggleValue), BELREDOR.Common.Template.LEFT_BG_COLOR)
            Else
                ' The index is mirrored for hiding: counter 0 reads entry 3 (255) and counter 3
                ' reads entry 0 (0).
                lblHideScrollbar.BackColor = Color.FromArgb(transitionArrays(transitionArraysLen - _scrollbarToggleValue - 1), BELREDOR.Common.Template.LEFT_BG_COLOR)
            End If
            ' The fade ends after the fourth tick (counter 3). The label is then left visible or
            ' hidden to match the direction. A fresh hide takes about 150 + 3 × 50 = 300 ms in
            ' all.
            If _scrollbarToggleValue >= transitionArraysLen - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches an overlay scrollbar to each grid and hides the cover label. Once _slimScrollInbox
    ''' is set, ToggleHideScrollbarControl and CheckMouseInsideGrid stop using the label.
    ''' </summary>
    Private Sub InitSlimScrollBars()
        Try
            _slimScrollInbox = NewSlimScrollBar(dgvMailInbox)
            _slimScrollSent = NewSlimScrollBar(dgvMailSent)
            _slimScrollFilter = NewSlimScrollBar(dgvFilterMail)
            lblHideScrollbar.Visible = False
        Catch ex As Exception
            Common.Func.LogData("InitSlimScrollBars", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a themed, auto-hiding bar that overlays the grid's content with width
    ''' CARD_INSET_RIGHT. Exceptions pass up to InitSlimScrollBars, so if one grid fails, that grid
    ''' and the grids after it get no bar.
    ''' </summary>
    Private Function NewSlimScrollBar(dgv As System.Windows.Forms.DataGridView) As BELREDOR.Common.SlimGridScrollBar
        Dim sb As New BELREDOR.Common.SlimGridScrollBar() With {.UseTheme = True, .AutoHide = True, .OverlayContent = True, .BarWidth = CARD_INSET_RIGHT}
        sb.Attach(dgv)
        Return sb
    End Function
    ''' <summary>
    ''' The null checks let this run before InitSlimScrollBars or after it stopped part way.
    ''' </summary>
    Private Sub ApplySlimScrollBarTheme()
        Try
            If _slimScrollInbox IsNot Nothing Then _slimScrollInbox.ApplyTheme()
            If _slimScrollSent IsNot Nothing Then _slimScrollSent.ApplyTheme()
            If _slimScrollFilter IsNot Nothing Then _slimScrollFilter.ApplyTheme()
        Catch ex As Exception
            Common.Func.LogData("ApplySlimScrollBarTheme", ex)
        End Try
    End Sub
    ''' <summary>
    ''' val True means the cover label should be shown over the scrollbar. With slim scrollbars the
    ''' label is only ever hidden. When asked to cover a grid whose scrollbar child is not visible,
    ''' the label is hidden at once. useTimer False sets visibility at once instead of fading.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(val As Boolean, Optional useTimer As Boolean = True)
        Try
            If _slimScrollInbox IsNot Nothing Then
                If lblHideScrollbar.Visible Then lblHideScrollbar.Visible = False
                Return
            End If
            Dim dgv As DataGridView = GetActiveGrid()
            If val AndAlso dgv.Controls(1).Visible = False Then
                lblHideScrollbar.Visible = False
            Else
                If Not useTimer Then
                    lblHideScrollbar.Visible = val
                    Return
                End If
                Me.StartScrollbarTimer(val)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called when a grid's scrollbar child shows or hides. It re-checks the cover against the
    ''' cursor position.
    ''' </summary>
    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            Dim dgv As DataGridView = GetActiveGrid()
            CheckMouseInsideGrid()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' With the cursor outside the grid, the cover follows the scrollbar: it appears when the
    ''' scrollbar appears and disappears when the scrollbar goes. With the cursor inside, any
    ''' visible cover is removed so the scrollbar can be used. None of these changes fade.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            If _slimScrollInbox IsNot Nothing Then Return
            Dim dgv As DataGridView = GetActiveGrid()
            Dim p As Point = dgv.PointToClient(System.Windows.Forms.Cursor.Position)
            Dim w As Integer = dgv.Width
            Dim h As Integer = dgv.Height
            If p.X <= 0 OrElse p.X >= w OrElse p.Y <= 0 OrElse p.Y >= h Then
                If dgv.Controls(1).Visible AndAlso lblHideScrollbar.Visible = False Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf dgv.Controls(1).Visible = False AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            Else
                If lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Mail Settings "
    ''' <summary>
    ''' Opens the MailSettings popup without blocking and places it relative to the host's main
    ''' window. With the right-side plugin layout it is aligned to the window's right edge, 70 px
    ''' below the label. Otherwise it is centred on the label's X, 100 px below.
    ''' </summary>
    Private Sub lblSettings_Click(sender As Object, e As EventArgs) Handles lblSettings.Click
        Try
            Dim frm As New MailSettings
            Dim r As Rectangle = Screen.FromHandle(Handle).WorkingArea
            Dim pluginLocation As Point = PLUGIN_HOST.GetMainWindowLocation()
            Dim loc As Point
            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                loc = New Point(pluginLocation.X + PLUGIN_HOST.GetMainWindowWidth() - frm.Width, pluginLocation.Y + lblSettings.Location.Y + lblSettings.Height + 70)
            Else
                ' For example, a popup 400 wide, a label at X 50 and a window at X 100 give 100 +
                ' 50 − 200 = −50. Only the right edge is corrected afterwards.
                loc = New Point(pluginLocation.X + lblSettings.Location.X - CInt(frm.Width / 2), pluginLocation.Y + lblSettings.Location.Y + lblSettings.Height + 100)
            End If
            ' Keeps the popup inside the working area. For example, right edge 1920, popup 400
            ' and X 1700 moves X to 1510.
            If (loc.X + frm.Width) > r.Right Then
                loc.X = r.Right - frm.Width - 10
            End If
            frm.Location = loc
            frm.Show()
            frm.BringToFront()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
    Private Sub mnuReplyAllMail_DisplayStyleChanged(sender As Object, e As EventArgs) Handles mnuReplyAllMail.DisplayStyleChanged

    End Sub

#Region "Images Change"
    ''' <summary>
    ''' Each hover and leave pair switches an icon to its blue variant and back.
    ''' </summary>
    Private Sub lblAddMail_MouseHover(sender As Object, e As EventArgs) Handles lblAddMail.MouseHover
        lblAddMail.Image = My.Resources.add2_blue
    End Sub

    Private Sub lblAddMail_MouseLeave(sender As Object, e As EventArgs) Handles lblAddMail.MouseLeave
        lblAddMail.Image = My.Resources.add2
    End Sub

    ''' <summary>
    ''' The delete icon changes only when opacitydeletemail is True; otherwise its current image
    ''' stays.
    ''' </summary>
    Private Sub lblDeleteMail_MouseHover(sender As Object, e As EventArgs) Handles lblDeleteMail.MouseHover
        If opacitydeletemail = True Then
            lblDeleteMail.Image = My.Resources.delete2_blue
        End If
    End Sub

    Private Sub lblDeleteMail_MouseLeave(sender As Object, e As EventArgs) Handles lblDeleteMail.MouseLeave
        If opacitydeletemail = True Then
            lblDeleteMail.Image = My.Resources.delete2
        End If
    End Sub

    Private Sub lblSearchMail_MouseHover(sender As Object, e As EventArgs) Handles lblSearchMail.MouseHover
        lblSearchMail.Image = My.Resources.search2_blue
    End Sub

    Private Sub lblSearchMail_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchMail.MouseLeave
        lblSearchMail.Image = My.Resources.search2
    End Sub

    Private Sub lblSettings_MouseHover(sender As Object, e As EventArgs) Handles lblSettings.MouseHover
        lblSettings.Image = My.Resources.dot_v_b
    End Sub

    Private Sub lblSettings_MouseLeave(sender As Object, e As EventArgs) Handles lblSettings.MouseLeave
        lblSettings.Image = My.Resources.dot_v
    End Sub
#End Region


    ''' <summary>
    ''' Handles Ctrl shortcuts that do not include Alt. Most of them switch the host to another list
    ''' or open a host dialog, and block the key press. Ctrl+M only records the key and the time,
    ''' and leaves the key press alone.
    ''' </summary>
    Private Sub frmMail_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.M
                        Me._parentPluginKey = Keys.M
                        Me._parentPluginKeyTime = Now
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
                        ModCommon.PLUGIN_HOST.ChangeReportListTab()
                        e.SuppressKeyPress = True
                    Case Keys.R
                        ModCommon.PLUGIN_HOST.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                    Case Keys.D
                        ModCommon.PLUGIN_HOST.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.E
                        ModCommon.PLUGIN_HOST.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                    Case Keys.W
                        ModCommon.PLUGIN_HOST.ChangeWallListTab()
                        e.SuppressKeyPress = True
                    Case Keys.T
                        ModCommon.PLUGIN_HOST.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.N
                        ' Ctrl+N within 600 ms of Ctrl+M creates a mail; otherwise it opens the
                        ' notes list. For example, Ctrl+M then Ctrl+N 400 ms later calls AddMail,
                        ' while a gap of 700 ms switches to notes.
                        Dim ts As New TimeSpan()
                        ts = Now - _parentPluginKeyTime
                        If ts.TotalMilliseconds < 600 AndAlso Me._parentPluginKey = Keys.M Then
                            AddMail()
                        Else
                            ModCommon.PLUGIN_HOST.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                End Select
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An IComparer for sorting grid rows by the mdate of each row's first cell, a
    ''' MailTextAndImageCell.
    ''' </summary>
    Public Class CDataGridViewComparer
        Implements System.Collections.IComparer
        Private m_Col As Integer

        Public Sub New(ByVal column As Integer)
            m_Col = column
        End Sub

        ''' <summary>
        ''' Returns -1 when x's date is later, so newer mail sorts first. Rows are treated as equal
        ''' when either value fails IsDate or when the cast or the conversion throws; the exception
        ''' is logged in that case.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim lhs As DataGridViewRow = CType(x, DataGridViewRow)
            Dim rhs As DataGridViewRow = CType(y, DataGridViewRow)

            Try
                If IsDate(CType(lhs.Cells(0), BELREDOR.Common.MailTextAndImageCell).mdate) AndAlso IsDate(CType(rhs.Cells(0), BELREDOR.Common.MailTextAndImageCell).mdate) Then
                    If BELREDOR.Common.Modcommon.ToDateTime(CType(lhs.Cells(0), BELREDOR.Common.MailTextAndImageCell).mdate) > BELREDOR.Common.Modcommon.ToDateTime(CType(rhs.Cells(0), BELREDOR.Common.MailTextAndImageCell).mdate) Then
                        Return -1
                    ElseIf BELREDOR.Common.Modcommon.ToDateTime(CType(lhs.Cells(0), BELREDOR.Common.MailTextAndImageCell).mdate) < BELREDOR.Common.Modcommon.ToDateTime(CType(rhs.Cells(0), BELREDOR.Common.MailTextAndImageCell).mdate) Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Catch ex As Exception
                Common.Func.LogData(ex)
            End Try
            Return 0
        End Function
    End Class
End Class
