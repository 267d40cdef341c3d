' Handles server responses for the ticket list form and applies them to its two grids: the main
' grid dgvTicket and the search result grid dgvFilterTicket. Each parser reads response fields
' with GetVal and GetVals and turns entries into ServerTicket or TicketReply objects. It stores
' tickets through AddTicket. It then adds, removes, re-sorts or relabels rows only when a ticket
' fits the selected tab (CURRENT_SELECTED_TAB) and the My Tickets, All or department filter shown
' in lblDepartment. Status codes O, P, H, C, S and T name the tabs, and for contact users statuses
' pass through ToContactTicketType before being compared with the tab. Every handler catches its
' own exceptions and hands them to LogData.
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports Newtonsoft.Json.Linq

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

#Region "Parsing Data"
    ''' <summary>
    ''' Routes a ticket response. When loadmore is true, the first element of data is treated as the
    ''' next page of tickets. Otherwise, including when the response is null, the list and all tab
    ''' counts are reloaded and the new ticket notification check runs.
    ''' </summary>
    Private Sub ParseTicket(response As Object)
        Try
            If (Not response Is Nothing AndAlso CBool(GetVal(response, "loadmore", False))) Then  'Entering client load more
                ' data is indexed at 0, so the page of tickets is expected as a nested list inside
                ' data.
                Dim tickets = GetVals(response, "data")(0) 'To Handle list parsing
                ParseMoreTickets(tickets)
            Else
                ToggleLoadIcon(False)
                LoadTickets()
                LoadTicketCounts()
                DCLIENT.CheckNewTicketNotification()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a screen share event into a reply through ParseTicketScreen. A start event updates the
    ''' ticket's message in the list, while a stop event (screenstop True) is parsed but changes no
    ''' row. A null reply ends the handler early.
    ''' </summary>
    Private Sub ParseScreenShare(response As Object, Optional screenstop As Boolean = False)
        Try
            Dim ticketid As String = GetVal(response, "ticketid")
            Dim reply As TicketReply = ParseTicketScreen(response, screenstop)
            If (reply Is Nothing) Then Return
            If screenstop = False Then
                UpdateMessageInList(ticketid, reply, Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the view to the search grid only when it is hidden. The row clear and the reset of
    ''' DCLIENT.SearchPageCount to zero happen just on that switch, so later pages of the same
    ''' search keep their rows.
    ''' </summary>
    Private Sub ShowFilterGrid()
        Try
            If (Not dgvFilterTicket.Visible) Then
                DCLIENT.SearchPageCount = 0
                dgvFilterTicket.Rows.Clear()
                dgvTicket.Visible = False
                PnlDeskTop.Visible = False
                lblNoTicket.Visible = False
                dgvFilterTicket.Visible = True
                dgvFilterTicket.BringToFront()
                SyncSlimScrollBars()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the search grid from one page of results. searchtotalcount comes from ticketcnt and
    ''' controls the More label: after two pages of 20 rows against a ticketcnt of 45, 40 rows are
    ''' below 45 and More is shown again, while at 45 rows it stays hidden.
    ''' </summary>
    Private Sub ParseSearchTicket(response As Object)
        Dim sTicket As ServerTicket

        Try
            Dim tickets As Object = GetVals(response, "data")
            searchtotalcount = CInt(GetVal(response, "ticketcnt"))
            ' Rows are cleared only for the first page, when both the form's page number and the
            ' client's search page count are zero; later pages append to the grid.
            If (Me.searchpageno = 0 AndAlso DCLIENT.SearchPageCount = 0) Then 'First query executing
                dgvFilterTicket.Rows.Clear()
            End If
            ShowFilterGrid()
            For Each ticket In tickets
                sTicket = ParseTicketList(ticket)
                ' Search results are stored through AddTicket as well as being shown in the filter
                ' grid.
                AddTicket(sTicket) 'Filter tickets added in global collection
                AddFilterTicketToGrid(sTicket)
            Next
            ' Every loading indicator is switched off before the row count decides between the
            ' empty message and a sorted grid.
            ToggleMoreLabel(False)
            ToggleLoadingLabel(False)
            ToggleLoadIcon(False)
            ToggleSearchingLabel(False)
            If (dgvFilterTicket.Rows.Count > 0) Then
                HideNoTicket()
                SortGrid()
            Else
                ShowNoTicket()
            End If
            If (dgvFilterTicket.Rows.Count < searchtotalcount) Then
                ToggleMoreLabel(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one batch of mention tickets, marking each with IsMentions before storing it. Tickets
    ''' are stored either way, but rows go into the main grid only while the mentions tab is
    ''' selected. A null data field returns after the loading label has already been hidden.
    ''' </summary>
    Private Sub ParseMentionsTicket(response As Object)
        Try
            Dim sTicket As ServerTicket
            ToggleLoadingLabel(False)
            Dim tickets As Object = GetVals(response, "data")
            ' Only tickets in this response are counted for the label. For example, a batch of 20 out
            ' of a total of 45 shows "@mentions(20)"; More stays while fewer rows are loaded.
            Dim mentionsCount As Integer = 0
            If tickets Is Nothing Then
                Return
            End If
            For Each ticket In tickets
                sTicket = ParseTicketList(ticket)
                sTicket.IsMentions = True
                AddTicket(sTicket)
                mentionsCount += 1
                If (IsMentionsTabSelected()) Then
                    AddTicketToGrid(sTicket, False)
                End If
            Next
            ' An empty batch leaves the label text and the grid order unchanged.
            If (mentionsCount > 0) Then
                lblMentions.Text = "@mentions" & "(" & mentionsCount & ")"
                lblMentions.Refresh()
                SortGrid()
            End If
            ' More compares the rows now in the main grid with DCLIENT.MentionsTotalCount; 20 rows
            ' against a total of 45 shows it.
            If dgvTicket.Rows.Count < DCLIENT.MentionsTotalCount AndAlso IsMentionsTabSelected() Then
                ToggleMoreLabel(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes each stored total from DCLIENT to its tab label, one status code per tab plus M for
    ''' mentions. Only the final trash call passes True as the third argument.
    ''' </summary>
    Private Sub LoadTicketCounts()
        Try
            ChangeTicketTypeCount("O", DCLIENT.OpenTotalCount, False)
            ChangeTicketTypeCount("P", DCLIENT.ProgressTotalCount, False)
            ChangeTicketTypeCount("H", DCLIENT.PendingTotalCount, False)
            ChangeTicketTypeCount("M", DCLIENT.MentionsTotalCount, False)
            ChangeTicketTypeCount("C", DCLIENT.ClosedTotalCount, False)
            ChangeTicketTypeCount("S", DCLIENT.SpamTotalCount, False)
            ChangeTicketTypeCount("T", DCLIENT.TrashTotalCount, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the next page of tickets to the main grid. Every ticket is stored, but only those
    ''' whose status matches the selected tab and that have no row yet (GetTicketPosition returns
    ''' -1) are collected. These are then added newest first by CUpdateOn. A null page returns
    ''' before the load icon is hidden.
    ''' </summary>
    Private Sub ParseMoreTickets(tickets As Object)
        Try
            If (tickets Is Nothing) Then Return
            Dim sTicket As ServerTicket
            Dim addToList As Boolean
            Dim unAddedTicket As New List(Of ServerTicket)
            ToggleLoadIcon(False)

            For Each ticket In tickets
                sTicket = ParseTicketList(ticket)
                AddTicket(sTicket)
                addToList = False
                ' A status outside these six codes leaves addToList False, so that ticket is
                ' stored but gets no row.
                Select Case sTicket.Status
                    Case "O"
                        If (IsOpenTabSelected()) Then
                            addToList = True
                        End If
                    Case "P"
                        If (IsProgressTabSelected()) Then
                            addToList = True
                        End If
                    Case "H"
                        If (IsPendingTabSelected()) Then
                            addToList = True
                        End If
                    Case "C"
                        If (IsClosedTabSelected()) Then
                            addToList = True
                        End If
                    Case "S"
                        If (IsSpamTabSelected()) Then
                            addToList = True
                        End If
                    Case "T"
                        If (IsTrashTabSelected()) Then
                            addToList = True
                        End If
                End Select
                If (addToList) Then
                    If (GetTicketPosition(sTicket.ID) = -1) Then
                        unAddedTicket.Add(sTicket)
                    End If
                    ' _lastUpdatedOnDate takes the UpdatedOn of the last matching ticket in
                    ' response order, including one that already has a row. ParseNewTicketDetails
                    ' compares new tickets against it.
                    _lastUpdatedOnDate = sTicket.UpdatedOn
                End If
            Next

            If (unAddedTicket.Count > 0) Then
                ' Rows are added with sorting off, so this ordering sets their sequence: tickets
                ' with CUpdateOn values 5, 3 and 9 are added as 9, 5, 3.
                unAddedTicket = (From t In unAddedTicket Order By t.CUpdateOn Descending).ToList()
                For Each ticket In unAddedTicket
                    AddTicketToGrid(ticket, False)
                Next
            End If

            ToggleLoadingLabel(False)
            ToggleMoreLabel(False)
            ' The More label comes back while the grid holds fewer rows than the selected tab's
            ' total, for example 40 rows of 55.
            Dim count As Int16 = GetSelectedTabTicketCount()
            If dgvTicket.Rows.Count < count Then
                ToggleMoreLabel(True)
            End If
            SelectTicket()

            AvoidBlackScreen()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the details of a newly created ticket, using the first entry of data. The ticket
    ''' must already be stored under its _id, or nothing happens. Its status, mapped for contact
    ''' users, picks the tab count to change. A row is added only when none exists, the status
    ''' equals the selected tab and the filter passes.
    ''' </summary>
    Private Sub ParseNewTicketDetails(response As Object)
        Try
            Dim tickets As Object = GetVals(response, "data")
            If (tickets Is Nothing) Then Return
            tickets = tickets(0)
            Dim id As String = GetVal(tickets, "_id")
            Dim ticket As ServerTicket = GetTicket(id)
            Dim status As String
            If (Not ticket Is Nothing) Then
                status = ticket.Status
                If (DCLIENT.IsContactUser()) Then
                    status = ToContactTicketType(status)
                End If
                If (GetTicketPosition(id) = -1) Then
                    Dim sortTicket As Boolean = True
                    ' A ticket updated before the last ticket loaded by ParseMoreTickets is added
                    ' with sorting off; a newer one is sorted into place.
                    If (ticket.UpdatedOn < Me._lastUpdatedOnDate) Then
                        sortTicket = False
                    End If
                    If CURRENT_SELECTED_TAB = status Then
                        ' lblDepartment.Text is compared with translated labels. My Tickets keeps
                        ' only tickets assigned to the current user, All keeps everything, and any
                        ' other text means a department whose id is held in the label's Tag.
                        Select Case lblDepartment.Text
                            Case ChangeLanguageForText("My Tickets")
                                If (Not ticket.Assignee = DCLIENT.UserID) Then Return
                            Case ChangeLanguageForText("All")
                                'Do not compare department
                            Case Else
                                If (ticket.DepartmentId <> lblDepartment.Tag) Then Return
                        End Select
                        AddTicketToGrid(ticket, sortTicket)
                    End If
                End If
                ChangeTicketTypeCount(status) 'Add of ticket from contact and operator
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a reply event that comes in two shapes. When data is a single JValue, the event is a
    ''' forward that may move the ticket to another department. Otherwise data holds the reply
    ''' itself, which is parsed and written into the ticket's list entry.
    ''' </summary>
    Private Sub ProcessReply(response As Object)
        Try
            Dim tickets As Object = GetVals(response, "data")
            Dim id As String
            Dim reply As TicketReply
            If tickets.GetType.Equals(GetType(JValue)) Then
                'Forward reply notification
                id = GetVal(response, "ticketid")
                Dim ticket As ServerTicket = GetTicket(id)
                If (ticket Is Nothing) Then Return
                Dim deptid As String = GetVal(response, "deptid")
                ' On a department change, the stored ticket takes the new id first. Under My
                ' Tickets or All the view is left as it is. Under a department view, the ticket is
                ' added when it now belongs to the shown department and tab, and removed
                ' otherwise; a move from the shown department to another one removes its row.
                If Not ticket.DepartmentId = deptid Then
                    ticket.DepartmentId = deptid
                    Select Case lblDepartment.Text
                        Case ChangeLanguageForText("My Tickets"), ChangeLanguageForText("All")
                            Return
                        Case Else
                            Dim status As String = ticket.Status
                            If (DCLIENT.IsContactUser()) Then status = ToContactTicketType(status)
                            If (deptid = lblDepartment.Tag AndAlso CURRENT_SELECTED_TAB = status) Then
                                AddTicketToGrid(ticket, True)
                                Return
                            End If
                            RemoveTicket(id)
                    End Select
                End If
                Return
            End If
            id = GetVal(tickets, "ticket_id")
            reply = ParseTicketReply(tickets)
            If (reply Is Nothing) Then Return
            UpdateMessageInList(id, reply)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a chat reply from replydata to the ticket named in ticketid. When the sender is not
    ''' an operator, a ticket whose row is below the first position is removed and re-added with
    ''' sorting on. Position 0 and -1 (no row) are left alone.
    ''' </summary>
    Private Sub ProcessChatReply(response As Object)
        Try
            Dim id As String = GetVal(response, "ticketid")
            Dim tickets As Object = GetVals(response, "replydata")
            Dim reply As TicketReply = ParseTicketReply(tickets)
            If (reply Is Nothing) Then Return
            Dim sTicket As ServerTicket = GetTicket(id)
            UpdateMessageInList(id, reply, sTicket)
            If reply.From IsNot Nothing AndAlso Not reply.From.IsOP Then
                If GetTicketPosition(id) > 0 AndAlso sTicket IsNot Nothing Then
                    RemoveTicket(id)
                    AddTicketToGrid(sTicket, True)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps ChangeTicketMessage so that every reply handler shares its logging; sTicket may be
    ''' Nothing.
    ''' </summary>
    Private Sub UpdateMessageInList(ticketId As String, tReply As TicketReply, Optional sTicket As ServerTicket = Nothing)
        Try
            ChangeTicketMessage(ticketId, tReply, sTicket)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a status change from fromstatus to tostatus. ChangeTicketTypeCount runs for both raw
    ''' statuses before they are mapped for contact users. So when a contact's two statuses map to
    ''' the same tab, the counts change but no row moves.
    ''' </summary>
    Private Sub ParseTicketStatusNotification(response As Object)
        Try
            Dim id As String = GetVal(response, "ticketid")
            Dim fromStatus As String = GetVal(response, "fromstatus")
            Dim toStatus As String = GetVal(response, "tostatus")
            If fromStatus = toStatus Then Return
            ChangeTicketTypeCount(fromStatus)
            ChangeTicketTypeCount(toStatus)
            If (DCLIENT.IsContactUser()) Then
                fromStatus = ToContactTicketType(fromStatus)
                toStatus = ToContactTicketType(toStatus)
                If fromStatus = toStatus Then Return
            End If
            ' A ticket leaving the selected tab is removed. One entering it is added only if it is
            ' already in the ticket collection and passes the department or My Tickets filter.
            If (CURRENT_SELECTED_TAB.Equals(fromStatus)) Then
                RemoveTicket(id)
            ElseIf (CURRENT_SELECTED_TAB.Equals(toStatus)) Then
                Dim sTicket As ServerTicket = GetTicket(id)
                If (sTicket Is Nothing) Then Return
                Select Case lblDepartment.Text
                    Case ChangeLanguageForText("My Tickets")
                        If (Not sTicket.Assignee = DCLIENT.UserID) Then Return
                    Case ChangeLanguageForText("All")
                    Case Else
                        If (sTicket.DepartmentId <> lblDepartment.Tag) Then Return
                End Select
                AddTicketToGrid(sTicket, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The data field carries the outcome of a subject edit rather than subject text, and only the
    ''' value "Success" applies the change.
    ''' </summary>
    Public Sub ParseSubject(response As Object)
        Try
            Dim tSubject As New DeskSubject
            tSubject.ID = GetVal(response, "ticketid")
            tSubject.Subject = GetVal(response, "data")
            If (tSubject.Subject = "Success") Then
                ChangeTicketSubject(tSubject.ID, tSubject.Subject)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the row whose Tag equals the ticket id and writes EDIT_SUBJECT into its first cell and
    ''' into the stored ticket. When no row has that Tag, the stored ticket is not touched either.
    ''' </summary>
    Private Sub ChangeTicketSubject(ticketid As String, subject As String)
        Try
            Dim row = dgvTicket.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Tag = ticketid).FirstOrDefault()
            If (Not row Is Nothing) Then
                CType(dgvTicket.Item(0, row.Index), DeskTextAndImageCell).TicketSubject = EDIT_SUBJECT
                Dim ticket As ServerTicket = GetTicket(ticketid)
                If Not ticket Is Nothing Then
                    ticket.Subject = EDIT_SUBJECT
                End If
                dgvTicket.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The new assignee id is read from replydata.from.toid. The change is applied only with a
    ''' non-empty ticket id and an operator found by OperatorCollections.
    ''' </summary>
    Private Sub ParseAssigneeTicketNotification(response As Object)
        Try
            Dim id As String = GetVal(response, "ticketid")
            Dim opid As String = GetVal(GetVals(GetVals(response, "replydata"), "from"), "toid")
            Dim transferTicket As DeskOperator = OperatorCollections.GetOperator(opid)
            If (String.IsNullOrEmpty(id)) Then Return
            If Not transferTicket Is Nothing Then
                ChangeAssigneeName(id, transferTicket)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any operator response reloads the whole ticket list without reading the response content.
    ''' </summary>
    Private Sub ParseOperator(response As Object)
        Try
            LoadTickets()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessTicketSeenNotification(response As Object)
        Try
            Dim id As String = GetVal(response, "ticketid")
            Dim opid As String = GetVal(response, "opid")
            If String.IsNullOrEmpty(id) OrElse Not opid = DCLIENT.UserID Then Return
            Dim sTicket As ServerTicket = GetTicket(id)
            If (sTicket Is Nothing) Then
                Dim task As String = String.Format("TSEN_ " & id)
                ToDoTask.Add(task, id, "", Nothing)
                Return
            End If
            ChangeNewTicketNotification(id, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Removes the message handler and ends the scrollbar timer, then detaches and disposes both
    ''' slim scroll bars. Setting each field to Nothing makes the checks skip them if this runs
    ''' again.
    ''' </summary>
    Private Sub TicketList_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveMessageHandler()
            EndScrollbarTimer()
            If _slimScrollTicket IsNot Nothing Then
                _slimScrollTicket.Detach()
                _slimScrollTicket.Dispose()
                _slimScrollTicket = Nothing
            End If
            If _slimScrollFilterTicket IsNot Nothing Then
                _slimScrollFilterTicket.Detach()
                _slimScrollFilterTicket.Dispose()
                _slimScrollFilterTicket = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts the search grid with a comparer built on column 0 and False as its second argument,
    ''' the same comparer SortGrid uses for the main grid.
    ''' </summary>
    Public Sub SortFilterGrid()
        Try
            dgvFilterTicket.Sort(New CDataGridViewComparer(0, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SortGrid()
        Try
            dgvTicket.Sort(New CDataGridViewComparer(0, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each resize lays out the tab panel again, passing False.
    ''' </summary>
    Private Sub TicketList_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Try
            ResizeTabPanel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Repaints every tab label and the three header images, then restores the header icons and
    ''' count colors for the current theme.
    ''' </summary>
    Private Sub ResetTicketTabs()
        Try
            lblOpen.Refresh()
            lblProgress.Refresh()
            lblTrash.Refresh()
            lblSpam.Refresh()
            lblMentions.Refresh()
            lblClosed.Refresh()
            lblPending.Refresh()
            himgOpen.Refresh()
            himgPending.Refresh()
            himgProgress.Refresh()
            ResetHeaderTabImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ResetHeaderTabImage()
        ' The dark theme takes the plain icons and the light theme takes the _w variants. The
        ' counts return to gray in both themes.
        If Template.IS_DARK_THEME Then
            himgOpen.lblImg.Image = My.Resources.open
            himgProgress.lblImg.Image = My.Resources.progress
            himgPending.lblImg.Image = My.Resources.pending
        Else
            himgOpen.lblImg.Image = My.Resources.open_w
            himgProgress.lblImg.Image = My.Resources.progress_w
            himgPending.lblImg.Image = My.Resources.pending_w
        End If
        himgOpen.lblCount.ForeColor = Color.Gray
        himgPending.lblCount.ForeColor = Color.Gray
        himgProgress.lblCount.ForeColor = Color.Gray
    End Sub

End Class
