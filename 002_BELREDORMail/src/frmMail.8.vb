' Drives the mail list's user interface: picking which of the sent, filter and inbox grids is
' active by their visibility, routing context-menu commands for the remembered row to
' ClickMailToView, keeping row selection in step with the host's tab events, fading a label over
' the grid's scroll bar on a timer, deciding when the load-more label shows, placing the settings
' popup, and handling keyboard shortcuts. The fade shares _scrollbarTimer and
' _scrollbarToggleValue between StartScrollbarTimer, ScrollbarTimerElapsed and EndScrollbarTimer,
' and the Ctrl+M then Ctrl+N chord shares _parentPluginKey and _parentPluginKeyTime across two key
' presses. AddHandlers and RemoveHandlers wire and unwire the same method references and are meant
' to be called as a pair.
Imports System.Runtime.InteropServices
Imports BELREDOR.Common
Imports BELREDOR.PacketHandler
Imports BELREDOR.Plugin

Partial Public Class frmMail
    Inherits List

    ''' <summary>
    ''' Orders grid rows newest first by the mdate of each row's first cell, which must be a
    ''' MailTextAndImageCell: a later x gives -1 so it sorts ahead, e.g. x one day after y returns
    ''' -1. If either date fails IsDate the rows count as equal, and if a cast throws the error is
    ''' logged and the function ends with no Return, so it yields the Integer default 0.
    ''' </summary>
    Public Class CDataGridViewComparer
        Implements IComparer

        Private m_Col As Integer

        Public Sub New(ByVal column As Integer)
            Me.m_Col = column
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim DGXRow As DataGridViewRow = CType(x, DataGridViewRow)
            Dim DGYRow As DataGridViewRow = CType(y, DataGridViewRow)

            Try
                ' Both dates must parse before either is converted; one unreadable date makes the
                ' pair compare as equal rather than raising.
                If IsDate(CType(DGXRow.Cells(0), MailTextAndImageCell).mdate) AndAlso IsDate(CType(DGYRow.Cells(0), MailTextAndImageCell).mdate) = True Then
                    If ToDateTime(CType(DGXRow.Cells(0), MailTextAndImageCell).mdate) > ToDateTime(CType(DGYRow.Cells(0), MailTextAndImageCell).mdate) Then
                        Return -1
                    ElseIf ToDateTime(CType(DGXRow.Cells(0), MailTextAndImageCell).mdate) < ToDateTime(CType(DGYRow.Cells(0), MailTextAndImageCell).mdate) Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Catch ex As Exception
				Call LogData(ex)
			End Try
        End Function
    End Class
#Region " Declaration "
#End Region


#Region " frmMain Functions "
    ''' <summary>
    ''' Show the load more label according to the grid state
    ''' </summary>
    Private Sub CheckRowsAndShowMoreLabel()
        Try
            Dim activegrid As DataGridView = GetActiveGrid()
            Dim monthcount As Int16

            ' Each view keeps its own count of loaded months; the filter view is checked first, so
            ' it wins even when the sent flag is set.
            If IsFilterVisible() Then
                monthcount = _filterMonthCount
            Else
                If _mailsent Then
                    monthcount = _sentMonthCount
                Else
                    monthcount = _inboxMonthCount
                End If
            End If

            ' The load-more label appears when every row fits without a scrollbar and the month
            ' limit has not been reached, also when the grid is empty.
            If Not CheckScrollbarShowing(activegrid) AndAlso Not CheckMonthExceed(monthcount) Then
                ToggleMoreLabel(True)
            Else
                ToggleMoreLabel(False)
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub
#End Region
#Region " Events Handler "
    ''' <summary>
    ''' Load the previous month mails
    ''' </summary>
    Private Sub lblMore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblMore.Click
        Try
            ' The more label is hidden and the loading label shown before the timer starts, so the
            ' link cannot be clicked again while the earlier months are being fetched.
            ToggleMoreLabel(False)
            ToggleLoadingLabel(True)
            StartPreviousMailTimer()
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    ''' <summary>
    ''' Datagrid sizes changed
    ''' </summary>
    Private Sub dgvMailInbox_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvMailInbox.SizeChanged
        Try
            ' Created is False until the window handle exists, and size changes also fire while
            ' the form is being laid out; the label check is skipped until then.
            If Not Created Then Exit Sub
            CheckRowsAndShowMoreLabel()
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    ''' <summary>
    ''' The five menu handlers differ only in which Boolean flag is True, in the order open in new
    ''' tab, reply, reply all, forward and print; each acts on _rowindex in the grid chosen by the
    ''' same visibility order as GetActiveGridView.
    ''' </summary>
    Private Sub mnuOpeninnewtab_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpeninnewtab.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, True, False, False, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, True, False, False, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, True, False, False, False, False)
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    Private Sub mnuReplymail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReplymail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, True, False, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, True, False, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, True, False, False, False)
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    Private Sub mnuReplyAllMail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReplyAllMail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, False, True, False, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, True, False, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, True, False, False)
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    Private Sub mnuForwardMail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuForwardMail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, False, False, True, False)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, False, True, False)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, False, True, False)
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    Private Sub mnuPrintMail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrintMail.Click
        Try
            If dgvMailSent.Visible Then
                ClickMailToView(_rowindex, dgvMailSent, False, False, False, False, True)
            ElseIf dgvFilterMail.Visible Then
                ClickMailToView(_rowindex, dgvFilterMail, False, False, False, False, True)
            Else
                ClickMailToView(_rowindex, dgvMailInbox, False, False, False, False, True)
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    ''' <summary>
    ''' Scans the rows in order and returns the index of the first whose column-0 Tag equals fName,
    ''' or -1 when none match; a row whose Tag is Nothing throws on Equals, which is logged, and the
    ''' scan stops with -1.
    ''' </summary>
    Private Function GetRowIndex(ByVal fName As String, ByVal dgv As DataGridView) As Int16
		Try
			For Each r2 As DataGridViewRow In dgv.Rows
				If dgv.Item(0, r2.Index).Tag.Equals(fName) Then
					Return r2.Index
				End If
			Next
		Catch ex As Exception
			Call LogData(ex)
		End Try
		Return -1
    End Function

    ''' <summary>
    ''' Sent takes precedence over filter, and the inbox is returned whenever neither is visible; if
    ''' an exception is caught the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function GetActiveGridView() As DataGridView
        Try
            Dim activegrid As DataGridView
            If dgvMailSent.Visible Then
                activegrid = dgvMailSent
            ElseIf dgvFilterMail.Visible Then
                activegrid = dgvFilterMail
            Else
                activegrid = dgvMailInbox
            End If

            Return activegrid
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

    Private Sub SelectRow()
        Try
            ' Without a host there is no active window key to match, so nothing is selected.
            If PLUGIN_HOST Is Nothing Then Exit Sub

            ' The host's active window key is passed through TrimKey so that it matches the form
            ' in which keys are stored in the rows' Tag values.
            SelectRow(TrimKey(PLUGIN_HOST.GetActiveWindowKey))
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub SelectRow(ByVal key As String)
        Try
            ' An empty key can match no row's Tag, so it is ignored before any grid lookup.
            If String.IsNullOrEmpty(key) Then Exit Sub

            Dim activegrid As DataGridView = GetActiveGridView()
            Dim row As Short = GetRowIndex(key, activegrid)

            If (row > -1) Then
                ' Existing selection is cleared first so that only the row belonging to the active
                ' tab stays highlighted; Refresh repaints at once.
                activegrid.ClearSelection()
                activegrid.Rows.Item(row).Selected = True
                activegrid.Refresh()
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    ''' <summary>
    ''' Only the matching row is deselected and other selections are left alone; the grid is
    ''' repainted only when that row was actually selected.
    ''' </summary>
    Private Sub UnselectRow(ByVal key As String)
        Try
            Dim activegrid As DataGridView = GetActiveGridView()
            Dim row As Short = GetRowIndex(key, activegrid)

            If row > -1 Then
                If activegrid.Rows.Item(row).Selected Then
                    activegrid.Rows.Item(row).Selected = False
                    activegrid.Refresh()
                End If
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
    End Sub

    ''' <summary>
    ''' ClosedTab and UnselectTab both lead to UnselectRow, and SelectTab to the key-taking
    ''' SelectRow. The grid child at index 1 is the control whose Visible state the scroll bar logic
    ''' treats as the scroll bar, so its VisibleChanged re-runs the mouse-position check.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            AddHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            AddHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            AddHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            AddHandler Me.SearchOpen, AddressOf OnSearchOpen
            AddHandler Me.SearchKey, AddressOf OnsearchKey
            AddHandler Me.FocusList, AddressOf OnFocusList
            AddHandler Me.HideTitle, AddressOf OnHideTitle
            AddHandler ClosedTab, AddressOf UnselectRow
            AddHandler SelectTab, AddressOf SelectRow
            AddHandler UnselectTab, AddressOf UnselectRow
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler dgvMailInbox.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvMailSent.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterMail.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
			Call LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Each RemoveHandler must name the same method as in AddHandlers to detach it; the Count
	''' guards keep Item(1) from being read when a grid has no second child.
	''' </summary>
	Private Sub RemoveHandlers()
		Try
			RemoveHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
			RemoveHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
			RemoveHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
			RemoveHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
			RemoveHandler Me.SearchOpen, AddressOf OnSearchOpen
			RemoveHandler Me.SearchKey, AddressOf OnsearchKey
			RemoveHandler Me.FocusList, AddressOf OnFocusList
			RemoveHandler Me.HideTitle, AddressOf OnHideTitle
			RemoveHandler ClosedTab, AddressOf UnselectRow
			RemoveHandler SelectTab, AddressOf SelectRow
			RemoveHandler UnselectTab, AddressOf UnselectRow
			RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            If dgvMailInbox.Controls.Count > 1 Then RemoveHandler dgvMailInbox.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvMailSent.Controls.Count > 1 Then RemoveHandler dgvMailSent.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvFilterMail.Controls.Count > 1 Then RemoveHandler dgvFilterMail.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
		Catch ex As Exception
			Call LogData(ex)
		End Try
	End Sub
    ''' <summary>
    ''' The search border is recomputed here as well, because its color depends on focus and would
    ''' otherwise keep the old theme's value.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
            SetSearchBorderColor()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A focused search box gets the active border color; any other state gets the plain border
    ''' color.
    ''' </summary>
    Private Sub SetSearchBorderColor()
        Try
            If txtSearch.TBox.Focused Then
                pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
            Else
                pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hovering over any of the three grids or over the label itself fades the label out,
    ''' uncovering the scroll bar.
    ''' </summary>
    Private Sub dgvMailInbox_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvMailInbox.MouseHover, dgvMailSent.MouseHover, dgvFilterMail.MouseHover, lblHideScrollbar.MouseHover
        Try
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MouseLeave also fires when the cursor moves onto a child such as the scroll bar, so the
    ''' position test below keeps the label hidden while the cursor is still within the grid.
    ''' </summary>
    Private Sub dgvMailInbox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvMailInbox.MouseLeave, dgvMailSent.MouseLeave, dgvFilterMail.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim activegrid As DataGridView = GetActiveGrid()
            Dim mousePos As Point = activegrid.PointToClient(Cursor.Position)

            Dim scrollWidth As Integer = activegrid.Width
            Dim scrollHeight As Integer = activegrid.Height

            ' The bounds are strict: a cursor exactly on x = 0 or y = 0 counts as outside and lets
            ' the label fade back in.
            If mousePos.X > 0 AndAlso mousePos.X < scrollWidth AndAlso mousePos.Y > 0 AndAlso mousePos.Y < scrollHeight Then Exit Sub

            ToggleHideScrollbarControl(True)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Steps are 50 ms apart, but a fade-out starting from the reset counter of -1 waits 150 ms for
    ''' its first tick. Showing while the label is already visible just restores full color and
    ''' stops any fade. A running timer only has its direction switched through Tag, keeping its
    ''' step count.
    ''' </summary>
    Public Sub StartScrollbarTimer(ByVal isShow As Boolean)
        Try
            Dim scrollbarinterval As Short = 50
            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                scrollbarinterval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Exit Sub
            End If

            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Tag = isShow
                Exit Sub
            End If
            _scrollbarTimer = New Timer
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = scrollbarinterval
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resetting the counter to -1 makes the next tick start at step 0; it is reset even when there
    ''' is no timer.
    ''' </summary>
    Public Sub EndScrollbarTimer()
        Try
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Exit Sub

            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' BeginInvoke moves the tick onto the form's UI thread; any error from queueing it is ignored.
    ''' </summary>
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            BeginInvoke(DirectCast(Sub() ScrollbarTimerElapsed(), MethodInvoker))
        Catch
        End Try
    End Sub

    Private Sub ScrollbarTimerElapsed()
        Try
            ' Restores the 50 ms step after a possible 150 ms first delay.
            _scrollbarTimer.Interval = 50
            Dim isShow As Boolean = CBool(_scrollbarTimer.Tag)
            ' Four alpha steps. A fade-in uses them in order, 0, 85, 170, 255, on ticks at 50,
            ' 100, 150 and 200 ms. A fade-out reads index maxLen - counter - 1, giving 255, 170,
            ' 85, 0 on ticks at 150, 200, 250 and 300 ms.
            Dim toggleValue As Int16() = New Int16() {0, 85, 170, 255}

            Dim maxLen As Int16 = toggleValue.Length
            _scrollbarToggleValue += 1

            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(toggleValue(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor = Color.FromArgb(toggleValue(maxLen - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If

            ' After the fourth step (counter 3) the label is left visible only for a fade-in and
            ' the timer is stopped, which also resets the counter.
            If _scrollbarToggleValue >= maxLen - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A request to show the label while the grid's scroll bar child is hidden hides the label
    ''' instead; otherwise useTimer chooses between a fade and an immediate change of Visible.
    ''' </summary>
    Private Sub ToggleHideScrollbarControl(ByVal val As Boolean, Optional ByVal useTimer As Boolean = True)
        Try
            Dim activegrid As DataGridView = GetActiveGrid()
            If val AndAlso Not activegrid.Controls.Item(1).Visible Then
                lblHideScrollbar.Visible = False
            Else
                If Not useTimer Then
                    lblHideScrollbar.Visible = val
                    Exit Sub
                End If
                StartScrollbarTimer(val)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub ShowScrollBars(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim activegrid As DataGridView = GetActiveGrid()
            ' The grid is re-read here, but only the cursor-position check acts on it.
            CheckMouseInsideGrid()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With the cursor outside the grid, the label follows the scroll bar child: it shows when the
    ''' bar is visible and hides when the bar is gone. With the cursor inside, a visible label
    ''' hides. All of these changes are immediate, without the fade timer.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            Dim activegrid As DataGridView = GetActiveGrid()
            Dim mousePos As Point = activegrid.PointToClient(Cursor.Position)

            Dim scrollWidth As Integer = activegrid.Width
            Dim scrollHeight As Integer = activegrid.Height

            If mousePos.X <= 0 OrElse mousePos.X >= scrollWidth OrElse mousePos.Y <= 0 OrElse mousePos.Y >= scrollHeight Then
                If activegrid.Controls.Item(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not activegrid.Controls.Item(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            Else
                If lblHideScrollbar.Visible Then ToggleHideScrollbarControl(False, False)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub lblSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblSettings.Click
        Try
            Dim mailSettings As New MailSettings()

            ' The working area of the screen holding this form bounds the popup's right edge
            ' below.
            Dim usableArea As Rectangle = Screen.FromHandle(Me.Handle).WorkingArea
            Dim windowLocation As Point = PLUGIN_HOST.GetMainWindowLocation

            Dim popupLeftCorner As Point
            ' With the right-side plugin layout the popup sits 460 px left of the main window's
            ' right edge and 70 px below the label. Otherwise it is centred on the label's X and
            ' 100 px below; for example, a window at X 1000 with the label at X 200 and a 300 px
            ' popup gives X 1050.
            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                popupLeftCorner = New Point(windowLocation.X + PLUGIN_HOST.GetMainWindowWidth - 460, windowLocation.Y + lblSettings.Location.Y + lblSettings.Height + 70)
            Else
                popupLeftCorner = New Point(windowLocation.X + lblSettings.Location.X - (mailSettings.Width / 2), windowLocation.Y + lblSettings.Location.Y + lblSettings.Height + 100)
            End If

            ' If the popup would run past the working area's right edge, it is pulled back so its right
            ' edge sits 10 px inside.
            If popupLeftCorner.X + mailSettings.Width > usableArea.Right Then popupLeftCorner.X = usableArea.Right - mailSettings.Width - 10

            mailSettings.Location = popupLeftCorner
            mailSettings.Show()
            mailSettings.BringToFront()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub mnuReplyAllMail_DisplayStyleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReplyAllMail.DisplayStyleChanged

    End Sub

    ''' <summary>
    ''' The hover handlers swap each icon to its blue variant while the pointer is over it and back
    ''' when it leaves.
    ''' </summary>
    Private Sub lblAddMail_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblAddMail.MouseHover
        lblAddMail.Image = My.Resources.add2_blue
    End Sub

    Private Sub lblAddMail_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblAddMail.MouseLeave
        lblAddMail.Image = My.Resources.add2
    End Sub

    Private Sub lblDeleteMail_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblDeleteMail.MouseHover
        ' The delete icon is swapped only while opacitydeletemail is True; otherwise whatever
        ' image it already has is kept.
        If opacitydeletemail = True Then
            lblDeleteMail.Image = My.Resources.delete2_blue
        End If
    End Sub

    Private Sub lblDeleteMail_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblDeleteMail.MouseLeave
        If opacitydeletemail = True Then
            lblDeleteMail.Image = My.Resources.delete2
        End If
    End Sub

    Private Sub lblSearchMail_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblSearchMail.MouseHover
        lblSearchMail.Image = My.Resources.search2_blue
    End Sub

    Private Sub lblSearchMail_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblSearchMail.MouseLeave
        lblSearchMail.Image = My.Resources.search2
    End Sub

    Private Sub lblSettings_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblSettings.MouseHover
        lblSettings.Image = My.Resources.dot_v_b
    End Sub

    Private Sub lblSettings_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblSettings.MouseLeave
        lblSettings.Image = My.Resources.dot_v
    End Sub

    ''' <summary>
    ''' Only Ctrl without Alt is handled. Most letters switch the host to another list or open a
    ''' host dialog and suppress the key. Ctrl+M only records the key and the time, so that a Ctrl+N
    ''' less than 600 ms later adds a mail, e.g. 400 ms after, while a later Ctrl+N, e.g. 700 ms
    ''' after, opens the notes list.
    ''' </summary>
    Private Sub frmMail_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.Control = True And e.Alt = False Then

                Select Case e.KeyCode

                    Case Keys.M
                        _parentPluginKey = Keys.M
                        _parentPluginKeyTime = Now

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
                        Dim combineTime As TimeSpan = Now - _parentPluginKeyTime
                        ' A negative elapsed time fails the >= 0 test, so a Ctrl+N timed before
                        ' the recorded Ctrl+M falls through to the notes list rather than adding a
                        ' mail.
                        If combineTime.TotalMilliseconds >= 0 AndAlso combineTime.TotalMilliseconds < 600 AndAlso _parentPluginKey = Keys.M Then
                            AddMail()
                        Else
                            PLUGIN_HOST.ChangeNotesListTab()
                            e.SuppressKeyPress = True
                        End If
                End Select
            End If
        Catch ex As Exception
			Call LogData(ex)
		End Try
	End Sub
#End Region

End Class
