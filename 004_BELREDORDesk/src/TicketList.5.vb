' Fills the ticket grid for the selected status tab and handles the paging, assignee and
' search-panel actions around it. The parameterless LoadTickets looks up the tab's server total.
' LoadTickets(status, count) then stores the tab and count in shared state, filters the in-memory
' TicketCollections by department label and contact-user mode, and fills dgvTicket. It then either
' shows the "more" label, shows the empty message or asks the server for tickets. The Show*Ticket
' methods are per-tab entry points, and MoreClick pages further results using _lastUpdatedOnDate
' and the current row count. Most methods catch exceptions and pass them to LogData.
Imports BELREDOR.Common

Partial Public Class TicketList
	Inherits System.Windows.Forms.Form

#Region "Variable"

#End Region


	''' <summary>
	''' Maps the one-letter tab code to the matching total on DCLIENT. An unmatched code, or an
	''' exception that is logged, falls through to the end and returns the Integer default of 0.
	''' </summary>
	Private Function GetSelectedTabTicketCount() As Integer
		Try

			Select Case CURRENT_SELECTED_TAB
				Case "O"
					Return DCLIENT.OpenTotalCount
				Case "P"
					Return DCLIENT.ProgressTotalCount
				Case "H"
					Return DCLIENT.PendingTotalCount
				Case "S"
					Return DCLIENT.SpamTotalCount
				Case "T"
					Return DCLIENT.TrashTotalCount
				Case "C"
					Return DCLIENT.ClosedTotalCount
				Case "M"
					Return DCLIENT.MentionsTotalCount
			End Select
		Catch ex As Exception
			LogData(ex)
		End Try
	End Function

	Private Sub LoadTickets()
		Try
			LoadTickets(CURRENT_SELECTED_TAB, GetSelectedTabTicketCount)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub LoadTickets(status As String, totalTicketsCount As Long)
		Try

			' Stored first so that MoreClick's paging and the header styling at the end read the
			' same tab and count.
			CURRENT_SELECTED_TAB = status
			CURRENT_SELECTED_TAB_COUNT = totalTicketsCount
			ResetTicketTabs()

			' Columns are built once, the first time the grid has none.
			If dgvTicket.ColumnCount = 0 Then
				InitializeTicketGrid()
			End If

			dgvTicket.Rows.Clear()
			ToggleLoadingLabel(False)
			ToggleMoreLabel(False)

			Dim ticketList As List(Of ServerTicket)

			Dim isContactUserTickets = DCLIENT.IsContactUser
			Dim contactstatus As String() = {}

			' Contact users see grouped statuses: the "C" tab covers C, T and S, and every other
			' tab covers O, P and H.
			If isContactUserTickets Then
				Select Case status
					Case "C" : contactstatus = {"C", "T", "S"}
					Case Else : contactstatus = {"O", "P", "H"}
				End Select
			End If

			' The scope comes from the translated department label. "My Tickets" keeps tickets
			' assigned to DCLIENT.UserID, any label other than "All" keeps tickets whose
			' DepartmentId equals lblDepartment.Tag, and "All" applies neither filter.
			If lblDepartment.Text.Equals(ChangeLanguageForText("My Tickets")) Then
				Select Case status
					Case "C"
						If isContactUserTickets Then
							ticketList = TicketCollections.GetTickets(contactstatus).Where(Function(t) t.IsMentions = False AndAlso t.Assignee = DCLIENT.UserID).ToList()
						Else
							ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.IsMentions = False AndAlso t.Assignee = DCLIENT.UserID).ToList()
						End If
					Case "M"
						ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.IsMentions AndAlso t.Assignee = DCLIENT.UserID).ToList()
					Case Else
						If isContactUserTickets Then
							ticketList = TicketCollections.GetTickets(contactstatus).Where(Function(t) t.Assignee = DCLIENT.UserID).ToList()
						Else
							ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.Assignee = DCLIENT.UserID).ToList()
						End If
				End Select

			ElseIf Not lblDepartment.Text.Equals(ChangeLanguageForText("All")) Then
				Select Case status
					Case "C"
						If isContactUserTickets Then
							ticketList = TicketCollections.GetTickets(contactstatus).Where(Function(t) t.IsMentions = False AndAlso t.DepartmentId = lblDepartment.Tag).OrderBy(Function(t) t.UpdatedOn).ToList()
						Else
							ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.IsMentions = False AndAlso t.DepartmentId = lblDepartment.Tag).OrderBy(Function(t) t.UpdatedOn).ToList()
						End If
					Case "M"
						ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.IsMentions = True AndAlso t.DepartmentId = lblDepartment.Tag).OrderBy(Function(t) t.UpdatedOn).ToList()
					Case Else
						If isContactUserTickets Then
							' Only these two branches order newest first, and that order decides
							' which UpdatedOn becomes _lastUpdatedOnDate below.
							ticketList = TicketCollections.GetTickets(contactstatus).Where(Function(t) t.DepartmentId = lblDepartment.Tag).OrderByDescending(Function(t) t.UpdatedOn).ToList()
						Else
							ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.DepartmentId = lblDepartment.Tag).OrderByDescending(Function(t) t.UpdatedOn).ToList()
						End If
				End Select

			Else
				Select Case status
					Case "C"
						If isContactUserTickets Then
							ticketList = TicketCollections.GetTickets(contactstatus).Where(Function(t) t.IsMentions = False).OrderBy(Function(t) t.UpdatedOn).ToList()
						Else
							ticketList = TicketCollections.GetTickets(status).Where(Function(t) t.IsMentions = False).OrderBy(Function(t) t.UpdatedOn).ToList()
						End If
					Case "M"
						' The unrestricted mentions case reads tickets of every status and keeps
						' only those flagged IsMentions.
						ticketList = TicketCollections.GetTickets.Where(Function(t) t.IsMentions).OrderBy(Function(t) t.UpdatedOn).ToList()
					Case Else
						If isContactUserTickets Then
							ticketList = TicketCollections.GetTickets(contactstatus).OrderBy(Function(t) t.UpdatedOn).ToList()
						Else
							ticketList = TicketCollections.GetTickets(status).OrderBy(Function(t) t.UpdatedOn).ToList()
						End If
				End Select
			End If

			' Year 1900 marks the date as unset, so the loop copies the UpdatedOn of the first
			' ticket added. With ascending order that is the oldest ticket, and with descending
			' order the newest. On an empty list the date stays 1900-01-01.
			_lastUpdatedOnDate = New Date(1900, 1, 1)

			For Each ticket As ServerTicket In ticketList
				AddTicketToGrid(ticket, False)
				If _lastUpdatedOnDate.Year = 1900 Then
					_lastUpdatedOnDate = ticket.UpdatedOn
				End If
			Next

			If dgvTicket.Rows.Count > 0 Then
				SortGrid()
			End If

			' Clamped because the callee takes Int16; a total of 40000 becomes 32767 instead of
			' overflowing CShort.
			CheckAndShowMoreLabel(CShort(Math.Min(totalTicketsCount, Short.MaxValue)))

			' The empty message appears only when both the grid and the server total are zero. If
			' the grid is empty but the total is not, the mentions and C/S/T tabs request the
			' first page at offset 0 with an empty date, while O/P/H request nothing here.
			If dgvTicket.Rows.Count = 0 AndAlso totalTicketsCount = 0 Then
				ShowNoTicket()
			Else
				If dgvTicket.Rows.Count = 0 Then
					Select Case status
						Case "M"
							ToggleMoreLabel(False)
							ToggleLoadIcon(True)
							RequestMentionsTicket(dgvTicket.Rows.Count, GetSelectionDepartmentValue())

						Case "C", "S", "T"
							ToggleMoreLabel(False)
							ToggleLoadIcon(True)
							RequestMoreTicket(status, "", dgvTicket.Rows.Count, GetSelectionDepartmentValue())
					End Select

				End If
				HideNoTicket()
			End If

			DCLIENT.CheckNewTicketNotification()
			SelectTicket()

			' Only the open, progress and pending tabs get a selected image and a coloured count.
			Select Case CURRENT_SELECTED_TAB
				Case "O" : himgOpen.lblImg.Image = My.Resources.open_sel : himgOpen.lblCount.ForeColor = Template.ROW_GROUP_FORE_COLOR
				Case "P" : himgProgress.lblImg.Image = My.Resources.progress_sel : himgProgress.lblCount.ForeColor = Template.ROW_GROUP_FORE_COLOR
				Case "H" : himgPending.lblImg.Image = My.Resources.pending_sel : himgPending.lblCount.ForeColor = Template.ROW_GROUP_FORE_COLOR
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
	''' Only ever shows the label, for example 20 rows of 45; hiding is left to callers, which turn
	''' it off beforehand.
	''' </summary>
	Private Sub CheckAndShowMoreLabel(totalTicketsCount As Int16)
		Try
			If dgvTicket.Rows.Count < totalTicketsCount Then
				ToggleMoreLabel(True)
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Passes the tab's own total explicitly, then repaints that tab's label and image.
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
			LoadTickets("H", DCLIENT.PendingTotalCount)
			lblPending.Refresh()
			himgPending.Refresh()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Public Sub ShowSpamTicket()
		Try
			LoadTickets("S", DCLIENT.SpamTotalCount)
			lblSpam.Refresh()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Public Sub ShowTrashTicket()
		Try
			LoadTickets("T", DCLIENT.TrashTotalCount)
			lblTrash.Refresh()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Public Sub ShowCloseTicket()
		Try
			LoadTickets("C", DCLIENT.ClosedTotalCount)
			lblClosed.Refresh()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Public Sub ShowMentionsTicket()
		Try
			LoadTickets("M", DCLIENT.MentionsTotalCount)
			lblMentions.Refresh()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub ChangeAssigneeName(ticketid As String, dOperator As DeskOperator)
		Try

			' The ticket id is read from the cell at index 5. If no row matches, nothing changes.
			Dim row = dgvTicket.Rows.Cast(Of DataGridViewRow).Where(Function(dr_) CStr(dr_.Cells(5).Value) = ticketid).FirstOrDefault()
			If row IsNot Nothing Then
				CType(row.Cells(0), DeskTextAndImageCell).TicketAssigneeID = dOperator.ID
				CType(row.Cells(0), DeskTextAndImageCell).TicketAssignee = dOperator.UserName
				dgvTicket.Refresh()
			End If

		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

#Region "Control Event"

	''' <summary>
	''' Paging follows a fixed priority: ticket history, then field search, then the filter grid,
	''' and otherwise the current status tab.
	''' </summary>
	Private Sub MoreClick()
		Try
			ToggleMoreLabel(False)
			ToggleLoadingLabel(True)

			If _isShowingTicketHistory Then

				DeskActions.RequestTicketHistory()

			ElseIf SEARCH_FIELD Then
				' Each search mode keeps its own page counter, which is advanced before the
				' request.
				DCLIENT.SearchPageCount += 1
				RequestSearchFieldTicket(SEARCH_FIELD_TYPE, SEARCH_FIELD_VAL)

			ElseIf dgvFilterTicket.Visible Then
				SEARCH_FIELD = False
				searchpageno += 1
				RequestSearchTicket()
			Else

				' The tab request continues from the stored date and the current row count. The
				' loading label is turned back off when RequestMoreTicket returns False.
				If Not RequestMoreTicket(CURRENT_SELECTED_TAB, ToFullDate(_lastUpdatedOnDate), dgvTicket.Rows.Count, GetSelectionDepartmentValue()) Then
					ToggleLoadingLabel(False)
				End If
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub lblMore_Click(sender As Object, e As EventArgs) Handles lblMore.Click
		MoreClick()
	End Sub

	''' <summary>
	''' Grows the search panel 5 pixels per tick and stops the timer at 40 or more; starting from 0
	''' takes 8 ticks.
	''' </summary>
	Private Sub TmrIncrease_Tick(sender As Object, e As EventArgs) Handles TmrIncrease.Tick
		Try
			pnlSearchTicket.Height += 5
			If pnlSearchTicket.Height >= 40 Then
				TmrIncrease.Enabled = False
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub HideSearchBox()
		Try
			' Shrinking starts only when no right-side plugin is enabled and the panel is fully
			' open, but filter tickets are hidden in every case.
			If Not PLUGIN_HOST.IsRightSidePluginEnabled() AndAlso pnlSearchTicket.Height >= 40 Then
				TmrDecrease.Enabled = True
			End If
			HideFilterTickets()

		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

#End Region

End Class
