' Keeps the ticket list form in step with server responses and push notifications: batches of
' tickets, new ticket details, replies, status moves, subject, assignee and seen changes. Each
' handler reads fields with GetVal or GetVals and looks the ticket up in the shared
' TicketCollections store. It then uses GetTicketPosition to decide whether a row in dgvTicket is
' added, moved or removed. Whether a ticket is shown depends on CURRENT_SELECTED_TAB and on the
' department label, which can read My Tickets, All or a department whose ID is in
' lblDepartment.Tag. Most methods wrap their work in Try and pass any exception to LogData instead
' of raising it.
Imports BELREDOR.Common
Imports OM.Packet.Http
Imports BELREDOR.Plugin
Imports Newtonsoft.Json.Linq

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Parses the data received
    ''' </summary>
    Private Sub ParseMoreTickets(tickets As Object)
        ' Every parsed ticket is stored in TicketCollections, but only those whose status matches
        ' the selected tab and that are not already in the grid are queued for display.
        Try
            If tickets Is Nothing Then Exit Sub
            Dim messages As List(Of ServerTicket) = New List(Of ServerTicket)
            Dim ticketID As String
            Dim sTicket As ServerTicket
            Dim addTicketInCurrentTab As Boolean
            ToggleLoadIcon(False)

            ' tickets is iterated late-bound, so any enumerable response works; each element goes
            ' through ParseTicketList.
            For Each tk In tickets
                sTicket = ParseTicketList(tk)
                'update tickets
                TicketCollections.AddTicket(sTicket)
                addTicketInCurrentTab = False
                ' Status codes map to tabs as O Open, P Progress, H Pending, C Closed, S Spam and
                ' T Trash. There is no case for M or any other code, so such tickets are stored
                ' but never queued here.
                Select Case sTicket.Status
                    Case "O"
                        If IsOpenTabSelected() Then addTicketInCurrentTab = True
                    Case "P"
                        If IsProgressTabSelected() Then addTicketInCurrentTab = True
                    Case "H"
                        If IsPendingTabSelected() Then addTicketInCurrentTab = True
                    Case "C"
                        If IsClosedTabSelected() Then addTicketInCurrentTab = True
                    Case "S"
                        If IsSpamTabSelected() Then addTicketInCurrentTab = True
                    Case "T"
                        If IsTrashTabSelected() Then addTicketInCurrentTab = True
                End Select
                If addTicketInCurrentTab Then
                    ticketID = sTicket.ID
                    If GetTicketPosition(ticketID) = -1 Then messages.Add(sTicket)
                    ' This is set for every ticket that matches the tab, even one already in the
                    ' grid, so it ends as the UpdatedOn of the last such ticket in input order.
                    ' ParseNewTicketDetails compares against it.
                    _lastUpdatedOnDate = sTicket.UpdatedOn
                End If
            Next
            If messages.Count > 0 Then
                ' New rows are appended newest first. For example, queued tickets with CUpdateOn
                ' 10:05, 09:00 and 11:30 are added in the order 11:30, 10:05, 09:00.
                messages = (From t In messages
                                Order By t.CUpdateOn Descending).ToList()
                For Each msg In messages
                    'Add tickets in current tab
                    AddTicketToGrid(msg, False)
                Next


            End If
            ToggleLoadingLabel(False)
            ToggleMoreLabel(False)
            Dim ticketCount As Int16 = GetSelectedTabTicketCount()
            ' The More label stays visible while the grid holds fewer rows than the tab's server
            ' total. For example, 20 rows against a total of 35 shows it, and 35 rows hides it.
            If dgvTicket.Rows.Count < ticketCount Then
                ToggleMoreLabel(True)
            End If
            SelectTicket()
            AvoidBlackScreen()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the data received
    ''' </summary>
    Private Sub ParseNewTicketDetails(response As Object)
        ' Only the first element of data is read, and the ticket must already be in
        ' TicketCollections. A ticket in neither the store nor the response list is ignored.
        Try
            Dim respData = GetVals(response, "data")
            If respData Is Nothing Then Exit Sub
            Dim ticket = respData(0)
            Dim ticketID As String = GetVal(ticket, "_id")
            Dim foundTicket = TicketCollections.GetTicket(ticketID)
            If foundTicket IsNot Nothing Then
                Dim ticketType As String = foundTicket.Status
                ' For contact users the stored status is mapped through ToContactTicketType before
                ' it is compared with the selected tab and passed to ChangeTicketTypeCount.
                If DCLIENT.IsContactUser Then
                    ticketType = ToContactTicketType(ticketType)
                End If
                If GetTicketPosition(ticketID) = -1 Then
                    ' The flag is True unless the ticket is older than the last ticket placed by
                    ' ParseMoreTickets, and it is passed on to AddTicketToGrid.
                    Dim isMaxDateUpdateDate = True
                    If foundTicket.UpdatedOn < _lastUpdatedOnDate Then
                        isMaxDateUpdateDate = False
                    End If
                    'check if adding ticket in current tab otherwise discard
                    Select Case CURRENT_SELECTED_TAB
                        ' The only case is the selected tab itself, so a ticket belonging to
                        ' another tab is not added. Its count is still updated below.
                        Case ticketType
                            'add ticket in current tab
                            Dim lblDeptText = lblDepartment.Text()
                            If lblDeptText Is Nothing Then lblDeptText = String.Empty
                            ' Under My Tickets only tickets assigned to the current user pass.
                            ' Under a specific department the ticket's DepartmentId must equal
                            ' lblDepartment.Tag. Under All every ticket passes. Exiting here also
                            ' skips ChangeTicketTypeCount.
                            If lblDeptText.Equals(ChangeLanguageForText("My Tickets")) Then
                                If foundTicket.Assignee <> DCLIENT.UserID Then
                                    Exit Sub
                                End If
                            ElseIf Not lblDeptText.Equals(ChangeLanguageForText("All")) Then
                                If foundTicket.DepartmentId <> lblDepartment.Tag Then Exit Sub
                            End If
                            AddTicketToGrid(foundTicket, isMaxDateUpdateDate)
                    End Select
                End If
                ChangeTicketTypeCount(ticketType)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the data received
    ''' </summary>
    Private Sub ProcessReply(response As Object)
        Try
            Dim respData = GetVals(response, "data")

            ' A scalar data value marks a department change, read from the top-level ticketid and
            ' deptid. Any other shape is treated as a reply object carrying its own ticket_id.
            If respData.GetType().Equals(GetType(JValue)) Then
                Dim ticketID As String = GetVal(response, "ticketid")
                Dim sTicket As ServerTicket = TicketCollections.GetTicket(ticketID)
                If sTicket Is Nothing Then Exit Sub
                Dim deptId As String = GetVal(response, "deptid")
                If sTicket.DepartmentId <> deptId Then
                    sTicket.DepartmentId = deptId
                    Dim lblDeptText = lblDepartment.Text
                    ' In My Tickets or All views a department change does not affect which rows
                    ' are shown, so only the stored DepartmentId is updated.
                    If lblDeptText = ChangeLanguageForText("My Tickets") OrElse _
                        lblDeptText = ChangeLanguageForText("All") Then
                    Else
                        Dim ticketType As String = sTicket.Status
                        If DCLIENT.IsContactUser Then ticketType = ToContactTicketType(ticketType)
                        ' In a department view the ticket is added when it moved into the shown
                        ' department and still belongs to the selected tab. Otherwise it is
                        ' removed.
                        If deptId = lblDepartment.Tag AndAlso CURRENT_SELECTED_TAB.Equals(ticketType) Then
                            AddTicketToGrid(sTicket, True)
                        Else
                            RemoveTicket(ticketID)
                        End If
                    End If
                End If
            Else
                Dim ticketid As String = GetVal(respData, "ticket_id")
                Dim tReply As TicketReply = ParseTicketReply(respData)
                If tReply Is Nothing Then Exit Sub
                UpdateMessageInList(ticketid, tReply, Nothing)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Parses the data received
    ''' </summary>
    Private Sub ProcessChatReply(response As Object)
        Try
            Dim ticketid As String = GetVal(response, "ticketid")
            ' The reply is read from replydata. sTicket may be Nothing, and it is passed to
            ' ChangeTicketMessage as is.
            Dim tReply As TicketReply = ParseTicketReply(GetVals(response, "replydata"))
            If tReply Is Nothing Then Exit Sub
            Dim sTicket As ServerTicket = TicketCollections.GetTicket(ticketid)
            UpdateMessageInList(ticketid, tReply, sTicket)

            ' A reply not from an operator (IsOP False) moves the ticket's row to the grid by
            ' removing it and adding it again. A row already at position 0, or absent (-1), is
            ' left where it is.
            If tReply.From IsNot Nothing AndAlso Not tReply.From.IsOP Then
                If GetTicketPosition(ticketid) > 0 AndAlso sTicket IsNot Nothing Then
                    RemoveTicket(ticketid)
                    AddTicketToGrid(sTicket, True)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Thin wrapper that lets ProcessReply pass Nothing for the ticket while logging any failure of
    ''' ChangeTicketMessage.
    ''' </summary>
    Private Sub UpdateMessageInList(ticketId As String, tReply As TicketReply, Optional sTicket As ServerTicket = Nothing)
        Try
            ChangeTicketMessage(ticketId, tReply, sTicket)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates ticket in the tickets grid
    ''' </summary>
    Private Sub ParseTicketStatusNotification(response As Object)
        ' Counts are updated with the raw server statuses, before any contact mapping.
        Try
            Dim ticketID As String = GetVal(response, "ticketid")
            Dim fromStatus As String = GetVal(response, "fromstatus")
            Dim toStatus As String = GetVal(response, "tostatus")
            If fromStatus = toStatus Then Return

            'change count
            ChangeTicketTypeCount(fromStatus)
            ChangeTicketTypeCount(toStatus)

            If DCLIENT.IsContactUser Then
                fromStatus = ToContactTicketType(fromStatus)
                toStatus = ToContactTicketType(toStatus)
                ' After mapping, two server statuses can fall into the same contact tab, and then
                ' the visible list does not change.
                If fromStatus = toStatus Then Return
            End If

            ' A ticket leaving the shown tab is removed. A ticket entering it is added only if it
            ' is already in TicketCollections and passes the department or My Tickets filter.
            If CURRENT_SELECTED_TAB.Equals(fromStatus) Then
                RemoveTicket(ticketID)
            ElseIf CURRENT_SELECTED_TAB.Equals(toStatus) Then
                Dim sTicket = TicketCollections.GetTicket(ticketID)
                Dim lblDeptText = lblDepartment.Text()
                If lblDeptText Is Nothing Then lblDeptText = String.Empty
                If lblDeptText.Equals(ChangeLanguageForText("My Tickets")) Then
                    If sTicket IsNot Nothing AndAlso sTicket.Assignee <> DCLIENT.UserID Then Exit Sub
                ElseIf Not lblDeptText.Equals(ChangeLanguageForText("All")) Then
                    If sTicket IsNot Nothing AndAlso sTicket.DepartmentId <> lblDepartment.Tag Then Exit Sub
                End If
                ' A ticket missing from TicketCollections passes both filters but is still not
                ' added, since there is nothing to draw.
                If sTicket IsNot Nothing Then AddTicketToGrid(sTicket, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates subject in the tickets grid
    ''' </summary>
    Public Sub ParseSubject(response As Object)
        Try
            Dim subject As New DeskSubject
            subject.ID = GetVal(response, "ticketid")
            subject.Subject = GetVal(response, "data")
            ' The grid is changed only when data is exactly "Success". ChangeTicketSubject then
            ' writes ModCommon.EDIT_SUBJECT, not the received value.
            If subject.Subject = "Success" Then ChangeTicketSubject(subject.ID, subject.Subject)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates subject in the grid
    ''' </summary>
    Private Sub ChangeTicketSubject(ticketid As String, subject As String)
        Try
            ' Rows are matched on the ID of the DeskTextAndImageCell in column 0. The first match
            ' wins, and no match leaves the grid and the store untouched.
            Dim row As DataGridViewRow = dgvTicket.Rows.Cast(Of DataGridViewRow)().Where(Function(r) String.Compare(DirectCast(dgvTicket.Rows(r.Index).Cells(0), DeskTextAndImageCell).ID, ticketid) = 0).FirstOrDefault()
            If row IsNot Nothing Then
                DirectCast(dgvTicket(0, row.Index), DeskTextAndImageCell).TicketSubject = ModCommon.EDIT_SUBJECT
                Dim ticket = TicketCollections.GetTicket(ticketid)
                If ticket IsNot Nothing Then ticket.Subject = ModCommon.EDIT_SUBJECT
                ' The cell property change alone does not trigger a repaint, hence the explicit
                ' Refresh.
                dgvTicket.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates assignee in the tickets grid
    ''' </summary>
    Private Sub ParseAssigneeTicketNotification(response As Object)
        Try
            Dim ticketid As String = GetVal(response, "ticketid")
            ' The new assignee's ID is read from replydata.from.toid. An ID not found by
            ' OperatorCollections leaves the grid unchanged.
            Dim opid As String = GetVal(GetVals(GetVals(response, "replydata"), "from"), "toid")
            Dim op As DeskOperator = OperatorCollections.GetOperator(opid)
            If String.IsNullOrEmpty(ticketid) Then Exit Sub
            If op IsNot Nothing Then
                ChangeAssigneeName(ticketid, op)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates tickets in grid
    ''' </summary>
    ''' <param name="response">User details data</param>
    ''' <remarks>Called as a call-back. Called when teamunassigned</remarks>
    Private Sub ParseOperator(response As Object)
        Try
            ' Any operator update reloads the whole selected tab, using its current server total
            ' as the count.
            LoadTickets()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates new notification to existing ticket
    ''' </summary>
    Private Sub ProcessTicketSeenNotification(response As Object)
        Try
            Dim ticketid As String = GetVal(response, "ticketid")
            Dim opid As String = GetVal(response, "opid")
            If String.IsNullOrEmpty(ticketid) Then Exit Sub
            If opid = DCLIENT.UserID Then
                'Check for ticket in list
                Dim ticket = TicketCollections.GetTicket(ticketid)
                If ticket Is Nothing Then
                    ToDoTask.Add(String.Format("TSEN_ " & ticketid), ticketid, "", Nothing)
                Else
                    ChangeNewTicketNotification(ticketid, False)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles form close
    ''' </summary>
    ''' <param name="sender">Form</param>
    ''' <param name="e">closing type</param>
    Private Sub TicketList_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' If RemoveMessageHandler throws, EndScrollbarTimer is skipped, because both share one
            ' Try.
            RemoveMessageHandler()
            EndScrollbarTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Orders grid rows by the CheckCellColor value of the DeskTextAndImageCell in the chosen
    ''' column, using that value's CompareTo. The direction flag is stored but Compare does not read
    ''' it.
    ''' </summary>
    Class CDataGridViewComparer
        Implements IComparer
        Private pColumn As Integer
        Private pDirection As Boolean

        Public Sub New(ByVal col As Integer, ByVal dir As Boolean)
            pColumn = col
            pDirection = dir
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                            Implements System.Collections.IComparer.Compare
            Return DirectCast(CType(x, DataGridViewRow).Cells(pColumn), DeskTextAndImageCell).CheckCellColor.CompareTo(DirectCast(CType(y, DataGridViewRow).Cells(pColumn), DeskTextAndImageCell).CheckCellColor)
        End Function
    End Class

    Public Sub SortFilterGrid()
        Try
            ' DataGridView.Sort with a comparer requires an unbound grid. Otherwise the exception
            ' it throws is logged and the order is kept.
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
    ''' Handles form resize
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The event arguments.</param>
    Private Sub TicketList_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            ResizeTabPanel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' resets the ticket tabs
    ''' </summary>
    Private Sub ResetTicketTabs()
        ' Repaints every tab label and header image, then restores the header icons and count
        ' colours through ResetHeaderTabImage.
        Try
            'Reset tabs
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

    ''' <summary>
    ''' Resets the image
    ''' </summary>
    Private Sub ResetHeaderTabImage()
        ' The dark theme uses the plain open, progress and pending images, and the light theme
        ' uses the _w variants. Counts are reset to gray in both cases.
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

    ''' <summary>
    ''' Get the ticket selected count in the tab
    ''' </summary>
    ''' <returns>total tickets in the selected tab</returns>
    Private Function GetSelectedTabTicketCount() As Int16
        ' Starts at 0, so an unrecognised tab code or a logged exception returns 0. For example,
        ' tab M returns MentionsTotalCount.
        Dim totalTickets As Int16
        Try
            Select Case CURRENT_SELECTED_TAB
                Case "O"
                    totalTickets = DCLIENT.OpenTotalCount
                Case "P"
                    totalTickets = DCLIENT.ProgressTotalCount
                Case "H"
                    totalTickets = DCLIENT.PendingTotalCount
                Case "S"
                    totalTickets = DCLIENT.SpamTotalCount
                Case "T"
                    totalTickets = DCLIENT.TrashTotalCount
                Case "C"
                    totalTickets = DCLIENT.ClosedTotalCount
                Case "M"
                    totalTickets = DCLIENT.MentionsTotalCount
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return totalTickets
    End Function

    ''' <summary>
    ''' Load tickets from the current tab
    ''' </summary>
    Private Sub LoadTickets()
        Try
            ' Passes the selected tab and its server total to the two-argument LoadTickets
            ' overload.
            LoadTickets(CURRENT_SELECTED_TAB, GetSelectedTabTicketCount())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
