' Loads tickets for the selected status tab into the main ticket grid and handles paging, the
' sliding search panel, custom cell painting and sign-out for the ticket list form. LoadTickets is
' the central path: the Show methods call it with a status code and its server-side total, and it
' filters GetTickets by department scope, fills the grid and decides between the "more" label, the
' no-ticket label or a server request. It also records _lastUpdatedOnDate, which MoreClick later
' passes to RequestMoreTicket together with the current row count as the paging position. Search
' and filter state (SEARCH_FIELD, searchpageno, DCLIENT.SearchPageCount) decides which request
' MoreClick sends.
Imports System.Linq.Expressions
Imports Newtonsoft.Json
Imports BELREDOR.Common

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

#Region "Ticket Display"

    ''' <summary>
    ''' status is a one-letter tab code (O, P, H, C, S, T or M), and totalTicketsCount is the
    ''' server's total for that tab, used below to decide whether more rows exist than were loaded.
    ''' </summary>
    Private Sub LoadTickets(ByVal status As String, ByVal totalTicketsCount As Int64)

        Try
            'Summary: Standardizes process of loading the tickets
            'Changed the way that the tickets are loading, makes clicking faster.
            CURRENT_SELECTED_TAB = status
            CURRENT_SELECTED_TAB_COUNT = totalTicketsCount
            ResetTicketTabs()
            ' The grid's columns are created only on the first load; later loads just clear its
            ' rows.
            If dgvTicket.ColumnCount = 0 Then
                InitializeTicketGrid()
            End If
            dgvTicket.Rows.Clear()
            ToggleLoadingLabel(False)
            ToggleMoreLabel(False)

            Dim tkts As List(Of ServerTicket)
            ' For contact users the tab code is widened to a status group: "C" loads closed, trash
            ' and spam together, and any other code loads open, progress and pending together. The
            ' "M" branches below ignore this group and pass status itself.
            Dim uStatus() As String = {}
            If DCLIENT.IsContactUser Then
                Select Case status
                    Case "C"
                        uStatus = {"C", "T", "S"}
                    Case Else
                        uStatus = {"O", "P", "H"}
                End Select
            End If

            ' Three scopes, chosen by the department label's translated text: "My Tickets" keeps
            ' tickets assigned to the current user, any other value except "All" keeps tickets
            ' whose DepartmentId equals lblDepartment.Tag, and "All" keeps every department.
            If lblDepartment.Text.Equals(ChangeLanguageForText("My Tickets")) Then

                Select Case status
                    Case "C"
                        'loads my closed tickets
                        If DCLIENT.IsContactUser Then
                            tkts = GetTickets(uStatus)
                            tkts = tkts.Where(Function(t) t.IsMentions = False AndAlso t.Assignee = DCLIENT.UserID).ToList
                        Else
                            tkts = GetTickets(status)
                            tkts = tkts.Where(Function(t) t.IsMentions = False AndAlso t.Assignee = DCLIENT.UserID).ToList
                        End If
                    Case "M" : 'loads my mentions tickets
                        tkts = GetTickets(status).Where(Function(t) t.IsMentions = True AndAlso t.Assignee = DCLIENT.UserID).ToList
                    Case Else
                        'loads assigned open, progress, pending, trash
                        If DCLIENT.IsContactUser Then
                            tkts = GetTickets(uStatus).Where(Function(t) t.Assignee = DCLIENT.UserID).ToList
                        Else
                            tkts = GetTickets(status).Where(Function(t) t.Assignee = DCLIENT.UserID).ToList
                        End If
                End Select
            ElseIf Not lblDepartment.Text.Equals(ChangeLanguageForText("All")) Then
                Select Case status
                    Case "C"
                        If DCLIENT.IsContactUser Then
                            tkts = (From t In GetTickets(uStatus) Where t.IsMentions = False AndAlso t.DepartmentId = lblDepartment.Tag).OrderBy(Function(t) t.UpdatedOn).ToList
                        Else
                            tkts = (From t In GetTickets(status) Where t.IsMentions = False AndAlso t.DepartmentId = lblDepartment.Tag).OrderBy(Function(t) t.UpdatedOn).ToList
                        End If

                    Case "M"
                        tkts = (From t In GetTickets(status) Where t.IsMentions = True AndAlso t.DepartmentId = lblDepartment.Tag).OrderBy(Function(t) t.UpdatedOn).ToList
                    Case Else
                        If DCLIENT.IsContactUser Then
                            tkts = (From t In GetTickets(uStatus) Where t.DepartmentId = lblDepartment.Tag).OrderByDescending(Function(t) t.UpdatedOn).ToList

                        Else
                            tkts = (From t In GetTickets(status) Where t.DepartmentId = lblDepartment.Tag).OrderByDescending(Function(t) t.UpdatedOn).ToList
                        End If
                End Select
            Else
                Select Case status
                    Case "C"
                        If DCLIENT.IsContactUser Then
                            tkts = GetTickets(uStatus).Where(Function(t) t.IsMentions = False).OrderBy(Function(t) t.UpdatedOn).ToList
                        Else
                            tkts = GetTickets(status).Where(Function(t) t.IsMentions = False).OrderBy(Function(t) t.UpdatedOn).ToList
                        End If
                    Case "M"
                        tkts = GetTickets().Where(Function(t) t.IsMentions = True).OrderBy(Function(t) t.UpdatedOn).ToList
                    Case Else
                        If DCLIENT.IsContactUser Then
                            tkts = GetTickets(uStatus).OrderBy(Function(t) t.UpdatedOn).ToList
                        Else
                            tkts = GetTickets(status).OrderBy(Function(t) t.UpdatedOn).ToList
                        End If
                End Select
            End If

            ' The year 1900 works as an "unset" marker, so only the first ticket in list order
            ' sets the date. It is the earliest UpdatedOn after an ascending sort and the latest
            ' after the descending sort; MoreClick sends it as the paging point.
            _lastUpdatedOnDate = New DateTime(1900, 1, 1)

            For Each t As ServerTicket In tkts
                AddTicketToGrid(t, False)

                If _lastUpdatedOnDate.Year = 1900 Then
                    _lastUpdatedOnDate = t.UpdatedOn
                End If
            Next
            ' The grid is sorted after filling no matter how the list was ordered, so the LINQ
            ' order mainly decides which ticket sets _lastUpdatedOnDate.
            If dgvTicket.Rows.Count > 0 Then
                SortGrid()
            End If
            ' CShort would overflow above 32767, so larger totals skip it and compare directly.
            ' For example, 40000 total with 120 rows shown still shows the "more" label.
            If totalTicketsCount <= Int16.MaxValue Then
                CheckAndShowMoreLabel(CShort(totalTicketsCount))
            ElseIf dgvTicket.Rows.Count < totalTicketsCount Then
                ToggleMoreLabel(True)
            End If
            If dgvTicket.Rows.Count = 0 AndAlso totalTicketsCount = 0 Then
                ShowNoTicket()

            Else
                ' No local rows but a nonzero server total means the tickets are not cached yet.
                ' Mentions, closed, trash and spam are then requested from the server starting at
                ' offset 0; other tabs are left empty here.
                If dgvTicket.Rows.Count = 0 Then
                    Select Case status
                        Case "M" : 'select mentions
                            ToggleMoreLabel(False)
                            ToggleLoadIcon(True)
                            RequestMentionsTicket(dgvTicket.Rows.Count, GetSelectionDepartmentValue())
                        Case "C", "S", "T" : 'close, trash, spam
                            ToggleMoreLabel(False)
                            ToggleLoadIcon(True)
                            RequestMoreTicket(status, "", dgvTicket.Rows.Count, GetSelectionDepartmentValue())
                    End Select
                End If
                HideNoTicket()
            End If
            DCLIENT.CheckNewTicketNotification()
            SelectTicket()

            ' Only the open, progress and pending tabs have a selected image and count color to
            ' apply.
            Select Case CURRENT_SELECTED_TAB
                Case "O"
                    himgOpen.lblImg.Image = My.Resources.open_sel
                    himgOpen.lblCount.ForeColor = Template.ROW_GROUP_FORE_COLOR
                Case "P"
                    himgProgress.lblImg.Image = My.Resources.progress_sel : himgProgress.lblCount.ForeColor = Template.ROW_GROUP_FORE_COLOR
                Case "H"
                    himgPending.lblImg.Image = My.Resources.pending_sel : himgPending.lblCount.ForeColor = Template.ROW_GROUP_FORE_COLOR
            End Select
            AvoidBlackScreen()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub HideNoTicket()
        lblNoTicket.Visible = False
    End Sub
    Private Sub ShowNoTicket()
        Try
            lblNoTicket.Visible = True
            lblNoTicket.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the "more" label only while fewer rows are displayed than the server reports; it never
    ''' hides the label itself.
    ''' </summary>
    Private Sub CheckAndShowMoreLabel(ByVal totalTicketsCount As Int16)
        Try
            If dgvTicket.Rows.Count < totalTicketsCount Then
                ToggleMoreLabel(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each Show method passes its tab code and the matching DCLIENT total to LoadTickets, then
    ''' repaints that tab's controls.
    ''' </summary>
    Public Sub ShowProgressTicket()

        Try
            LoadTickets("P", DCLIENT.ProgressTotalCount)
            lblProgress.Refresh()
            himgProgress.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowPendingTicket()

        Try

            'load pending
            LoadTickets("H", DCLIENT.PendingTotalCount)
            lblPending.Refresh()
            himgPending.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSpamTicket()
        'load spam
        Try
            LoadTickets("S", DCLIENT.SpamTotalCount)
            lblSpam.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowTrashTicket()
        Try
            'load trash
            LoadTickets("T", DCLIENT.TrashTotalCount)
            lblTrash.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowCloseTicket()
        Try
            'load closed 
            LoadTickets("C", DCLIENT.ClosedTotalCount)
            lblClosed.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowMentionsTicket()
        Try
            'load mentions
            LoadTickets("M", DCLIENT.MentionsTotalCount)
            lblMentions.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Ticket Display Functions"

    ''' <summary>
    ''' Does nothing if no row matches. A first cell whose TicketId is not numeric makes CInt throw,
    ''' which ends the search and is logged.
    ''' </summary>
    Private Sub ChangeAssigneeName(ByVal ticketid As String, ByVal dOperator As DeskOperator)
        Try
            Dim r As DataGridViewRow
            ' The cell's TicketId goes through CInt before it is compared with the string
            ' ticketid, so the comparison is numeric.
            r = (From row As DataGridViewRow In dgvTicket.Rows _
                             Where CInt(DirectCast(row.Cells.Item(0), DeskTextAndImageCell).TicketId) = ticketid).FirstOrDefault
            If r IsNot Nothing Then
                ' Only the first cell's assignee data is updated; the Refresh makes the custom
                ' painting draw the new name.
                DirectCast((r.Cells(0)), DeskTextAndImageCell).TicketAssigneeID = dOperator.ID
                DirectCast((r.Cells(0)), DeskTextAndImageCell).TicketAssignee = dOperator.UserName
                dgvTicket.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "More Click"
    ''' <summary>
    ''' Loads the next page for whichever view is active, checked in order: ticket history, field
    ''' search, filter grid, then the normal tab list.
    ''' </summary>
    Private Sub MoreClick()
        Try

            ToggleMoreLabel(False)
            ToggleLoadingLabel(True)
            ' In history mode, none of the search or tab paging below runs.
            If _isShowingTicketHistory Then
                RequestTicketHistory()
                Exit Sub
            End If
            If SEARCH_FIELD Then
                ' Field search pages by incrementing the client's page counter before repeating
                ' the same field query.
                DCLIENT.SearchPageCount += 1
                RequestSearchFieldTicket(SEARCH_FIELD_TYPE, SEARCH_FIELD_VAL)
            ElseIf dgvFilterTicket.Visible = True Then
                SEARCH_FIELD = False
                searchpageno = searchpageno + 1
                RequestSearchTicket()
            Else

                ' The normal list pages by the last-updated date and the current row count. If
                ' RequestMoreTicket returns False, no response will clear the loading label, so it
                ' is cleared here.
                If Not RequestMoreTicket(ModCommon.CURRENT_SELECTED_TAB, ToFullDate(_lastUpdatedOnDate), Me.dgvTicket.Rows.Count, GetSelectionDepartmentValue()) Then
                    ToggleLoadingLabel(False)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMore_Click(sender As Object, e As System.EventArgs) Handles lblMore.Click

        MoreClick()

    End Sub

#End Region

#Region "Search Ticket And Contact Timer"

    ''' <summary>
    ''' Grows the search panel 5 pixels per tick and stops once it reaches at least 40, so opening
    ''' from 0 takes 8 ticks.
    ''' </summary>
    Private Sub TmrIncrease_Tick(sender As Object, e As System.EventArgs) Handles TmrIncrease.Tick
        Try
            Me.pnlSearchTicket.Height += 5
            If pnlSearchTicket.Height >= 40 Then
                Me.TmrIncrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub HideSearchBox()
        Try
            ' The panel is collapsed only when it is fully open and the right-side plugin is off;
            ' the filter results are cleared in every case.
            If Not PLUGIN_HOST.IsRightSidePluginEnabled() AndAlso pnlSearchTicket.Height >= 40 Then
                Me.TmrDecrease.Enabled = True
            End If

            HideFilterTickets()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the search text always happens. Leaving filter mode also resets the search flag and
    ''' page count to 1 and reloads the current tab, so the next "more" click pages the normal list
    ''' again.
    ''' </summary>
    Private Sub HideFilterTickets()
        Try
            _newSearchValue = String.Empty
            txtSearch.TBox.Text = String.Empty
            If Me.dgvFilterTicket.Visible = True Then
                Me.dgvFilterTicket.Rows.Clear()
                Me.dgvFilterTicket.Visible = False
                PnlDeskTop.Visible = True
                dgvTicket.Visible = True
                SEARCH_FIELD = False
                DCLIENT.SearchPageCount = 1
                LoadTickets(CURRENT_SELECTED_TAB, GetSelectedTabTicketCount())

            End If
            dgvTicket.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblSearchMail_Click(sender As Object, e As System.EventArgs) Handles lblSearchMail.Click
        Try
            ' Works as a toggle: an open panel is hidden, otherwise it is reset to 0 and the grow
            ' timer starts.
            If pnlSearchTicket.Height >= 40 Then
                HideSearchBox()
            Else
                pnlSearchTicket.Height = 0
                txtSearch.Focus()
                Me.TmrIncrease.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TmrDecrease_Tick(sender As Object, e As System.EventArgs) Handles TmrDecrease.Tick
        Try
            Me.pnlSearchTicket.Height -= 5
            ' The timer stops only at exactly 0. This depends on the height shrinking in steps of
            ' 5 from a multiple of 5, such as 40.
            If Me.pnlSearchTicket.Height = 0 Then
                Me.TmrDecrease.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Painting Ticket Based Controls"

    Private Sub dgvTicket_CellPainting(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvTicket.CellPainting
        Try
            ' Every part except the cell's content foreground is drawn by the grid; RenderCellText
            ' then draws the text itself.
            e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
            RenderCellText(e, sender)
            ' Marking the event handled stops the default painting from drawing over the custom
            ' text.
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSignout_Click(sender As Object, e As EventArgs) Handles mnuSignout.Click, mnuTicketSignout.Click
        Try
            ' Both sign-out menu items share this handler, which does nothing when no client
            ' exists.
            If DCLIENT Is Nothing Then Return

            DCLIENT.Signout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
