' Handles the department filter menu, the header width, event wiring and server messages for the
' ticket list form. The current department is kept in two places that must agree: the Tag of
' lblDepartment and the checked item in mnuDepartments. SelectDepartments copies the label's Tag
' to the menu before it opens, and the click handlers copy the chosen item back to the label
' before refreshing. DCLIENT callbacks are moved onto the UI thread with BeginInvoke, and
' OnMessageReceived sends each response to a parser according to its "type" field. Search requests
' and replies share searchpageno, DCLIENT.SearchPageCount and searchtotalcount to page results
' into dgvFilterTicket.
Imports BELREDOR.Common

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears all check marks, then checks the first menu item whose Tag text equals the label's
    ''' Tag. The loop exits on that match, so at most one item is checked. A null or empty label Tag
    ''' becomes an empty string, and items with no Tag get an empty Tag, so "All" matches the first
    ''' such item.
    ''' </summary>
    Private Sub SelectDepartments()
        Try
            Dim tag As String
            Call DeselectDepartments()
            ' lblDepartment.Tag is an Object, and assigning it to a String converts it, so the
            ' integer 0 set by mnuMyTickets_Click becomes "0".
            tag = lblDepartment.Tag
            If String.IsNullOrEmpty(tag) Then tag = String.Empty
            For Each c As ToolStripItem In mnuDepartments.Items
                ' The exact type comparison skips separators and any subclass of
                ' ToolStripMenuItem.
                If c.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    Dim mitem = DirectCast(c, ToolStripMenuItem)
                    If mitem.Tag Is Nothing Then mitem.Tag = String.Empty
                    ' The match is by text, so an item Tag of integer 0 and a label Tag of 0 both
                    ' give "0" and match.
                    If mitem.Tag.ToString = tag Then
                        mitem.Checked = True
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Tag of the first checked menu item, converted to String on return. It returns
    ''' Nothing when no item is checked or when an exception is logged.
    ''' </summary>
    Private Function GetSelectionDepartmentValue() As String

        Try
            For Each c As ToolStripItem In mnuDepartments.Items
                If c.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    Dim mitem = DirectCast(c, ToolStripMenuItem)
                    If mitem.Checked Then
                        Return c.Tag
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sizes the department panel to the label's preferred width, capped by the room left in pnlTop
    ''' after the panel's left offset, any visible title and settings labels, and a 6-pixel margin.
    ''' Example: a client width of 500, Left 10, a visible title of 120 and settings of 30 give a
    ''' cap of 334. A preferred width of 400 is clipped to 334, and a negative cap yields 0.
    ''' </summary>
    Private Sub SetDepartmentWidth()
        Try
            ' Returns early while either panel reference is Nothing, so layout events never touch
            ' a missing panel.
            If pnlTicketbtn Is Nothing OrElse pnlTop Is Nothing Then Return
            Dim extraLeft As Integer = pnlTicketbtn.Left
            If lblTitle.Visible Then extraLeft += lblTitle.Width
            If lblSettings.Visible Then extraLeft += lblSettings.Width
            Dim maxWidth As Integer = pnlTop.ClientSize.Width - extraLeft - 6
            pnlTicketbtn.Width = Math.Max(0, Math.Min(lblDepartment.GetPreferredWidth(), maxWidth))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A new department name changes the label's preferred width, so the panel is resized.
    ''' </summary>
    Private Sub lblDepartment_TextChanged(sender As Object, e As EventArgs) Handles lblDepartment.TextChanged
        Call SetDepartmentWidth()
    End Sub

    ''' <summary>
    ''' Resizing the top panel changes the available cap.
    ''' </summary>
    Private Sub pnlTop_SizeChanged(sender As Object, e As EventArgs) Handles pnlTop.SizeChanged
        Call SetDepartmentWidth()
    End Sub

    ''' <summary>
    ''' Syncs the check marks from the label's Tag before the menu appears, so the dropdown shows
    ''' the current filter. The menu opens at the label's DropDownOrigin.
    ''' </summary>
    Private Sub lblDepartment_MouseDown(sender As Object, e As EventArgs) Handles lblDepartment.MouseDown
        Try
            Call SelectDepartments()
            mnuDepartments.Show(lblDepartment, lblDepartment.DropDownOrigin)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' "All" stores an empty Tag on both the menu item and the label, the value SelectDepartments
    ''' matches against an empty label Tag.
    ''' </summary>
    Private Sub mnuAll_Click(sender As Object, e As EventArgs) Handles mnuAll.Click
        Try
            Call DeselectDepartments()
            mnuAll.Checked = True
            mnuAll.Tag = String.Empty
            lblDepartment.Text = ChangeLanguageForText("All")
            lblDepartment.Tag = String.Empty
            Call RefreshTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' "My Tickets" stores the integer 0 on both the item and the label. SelectDepartments later
    ''' compares it by its text "0".
    ''' </summary>
    Private Sub mnuMyTickets_Click(sender As Object, e As EventArgs) Handles mnuMyTickets.Click
        Try
            Call DeselectDepartments()
            mnuMyTickets.Checked = True
            mnuMyTickets.Tag = 0
            lblDepartment.Text = ChangeLanguageForText("My Tickets")
            lblDepartment.Tag = 0
            Call RefreshTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This method has no Handles clause, so it runs only for items whose Click is attached to it
    ''' with AddHandler. The displayed text is translated, but the Tag is copied unchanged, so the
    ''' filter follows the Tag, not the label text.
    ''' </summary>
    Private Sub Department_click(sender As Object, e As EventArgs)
        Try
            Call DeselectDepartments()
            ' The cast throws if sender is not a ToolStripMenuItem. The exception is then logged
            ' and no refresh runs.
            Dim mitem = DirectCast(sender, ToolStripMenuItem)
            lblDepartment.Text = ChangeLanguageForText(mitem.Text)
            lblDepartment.Tag = mitem.Tag
            mitem.Checked = True
            Call RefreshTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Subscribes this form to its own controls, to the inner TBox of the search box, and to shared
    ''' sources: Template, DCLIENT, EventHandlers and the plugin list. An exception stops the
    ''' remaining subscriptions, because all of them share one Try block.
    ''' </summary>
    Private Sub AddMessageHandler()
        Try
            AddHandler Me.Activated, AddressOf OnFocusList
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            AddHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            AddHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            AddHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            AddHandler himgOpen.lblImg.Click, AddressOf lblOpen_Click
            AddHandler himgOpen.lblCount.Click, AddressOf lblOpen_Click
            AddHandler himgPending.lblImg.Click, AddressOf lblPending_Click
            AddHandler himgPending.lblCount.Click, AddressOf lblPending_Click
            AddHandler himgProgress.lblImg.Click, AddressOf lblProgress_Click
            AddHandler himgProgress.lblCount.Click, AddressOf lblProgress_Click
            ' Watches the second child control of each grid with ShowScrollBars. This throws if a
            ' grid has fewer than two child controls.
            AddHandler dgvTicket.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterTicket.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars

            ' These shared sources keep references to this form's handlers until
            ' RemoveMessageHandler detaches them.
            AddHandler DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            AddHandler DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
            AddHandler DCLIENT.NewMessageNotification, AddressOf ChangeNewTicketNotification
            AddHandler EventHandlers.ChangeNewTicketNotification, AddressOf ChangeNewTicketNotification
            AddHandler EventHandlers.ClosedTicket, AddressOf OnClosedTicket

            AddHandler EventHandlers.UnselectTicket, AddressOf OnUnselectTicket
            AddHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bound to Activated, so the main grid takes focus each time the form is activated.
    ''' </summary>
    Private Sub OnFocusList()
        dgvTicket.Focus()
    End Sub

    ''' <summary>
    ''' With the right-side plugin enabled, the title and mail-search labels are hidden and the
    ''' search panel is set to height 40. Otherwise both labels are shown again, and the height is
    ''' left as it is.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If PLUGIN_HOST.IsRightSidePluginEnabled Then
                lblTitle.Visible = False
                lblSearchMail.Visible = False
                pnlSearchTicket.Height = 40
            Else
                lblSearchMail.Visible = True
                lblTitle.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the handlers attached in AddMessageHandler and then disposes both grids, so nothing
    ''' may use the grids after this call.
    ''' </summary>
    Private Sub RemoveMessageHandler()
        Try
            RemoveHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            RemoveHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            RemoveHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            RemoveHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus

            RemoveHandler DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            RemoveHandler DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
            RemoveHandler DCLIENT.NewMessageNotification, AddressOf ChangeNewTicketNotification
            RemoveHandler EventHandlers.ChangeNewTicketNotification, AddressOf ChangeNewTicketNotification
            RemoveHandler EventHandlers.ClosedTicket, AddressOf OnClosedTicket
            RemoveHandler EventHandlers.UnselectTicket, AddressOf OnUnselectTicket
            RemoveHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle

            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler himgOpen.lblImg.Click, AddressOf lblOpen_Click
            RemoveHandler himgOpen.lblCount.Click, AddressOf lblOpen_Click
            RemoveHandler himgPending.lblImg.Click, AddressOf lblPending_Click
            RemoveHandler himgPending.lblCount.Click, AddressOf lblPending_Click
            RemoveHandler himgProgress.lblImg.Click, AddressOf lblProgress_Click
            RemoveHandler himgProgress.lblCount.Click, AddressOf lblProgress_Click
            ' The count checks guard the Item(1) access.
            If dgvTicket.Controls.Count > 1 Then
                RemoveHandler dgvTicket.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            End If
            If dgvFilterTicket.Controls.Count > 1 Then
                RemoveHandler dgvFilterTicket.Controls.Item(1).VisibleChanged, AddressOf ShowScrollBars
            End If
            ' Disposal comes after the RemoveHandler calls because those calls still read each
            ' grid's Controls.
            dgvFilterTicket.Dispose()
            dgvTicket.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the response to run on the form's UI thread with BeginInvoke, which returns at once.
    ''' The Created check skips calls before the form is created, since BeginInvoke needs a window
    ''' handle.
    ''' </summary>
    Private Sub OnThreadMessageReceived(response As Object)
        Try
            If Not Me.Created Then Return
            Me.BeginInvoke(CType(
                Sub()
                    Call OnMessageReceived(response)
                End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same queuing onto the UI thread as OnThreadMessageReceived for connection state
    ''' changes.
    ''' </summary>
    Private Sub OnServerStatusChange(sender As DeskClient, socket As WinClientSocket, s As ConnectionState, details As String)
        Try
            If Not Me.Created Then Return
            Me.BeginInvoke(CType(
                Sub()
                    Call ServerStatusChange(sender, socket, s, details)
                End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open and Connecting show the details in the theme's fore color, while Fetching and Broken
    ''' show them in red. Any other state leaves the status label unchanged.
    ''' </summary>
    Private Sub ServerStatusChange(sender As DeskClient, socket As WinClientSocket, s As ConnectionState, details As String)
        Try
            Select Case s
                Case ConnectionState.Open, ConnectionState.Connecting
                    DisplayConnectionStatus(details, Template.FORE_COLOR)
                Case ConnectionState.Fetching, ConnectionState.Broken
                    DisplayConnectionStatus(details, Color.Red)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The type is uppercased, so matching ignores case. The first matching branch wins, and
    ''' unknown types are ignored.
    ''' </summary>
    Public Sub OnMessageReceived(response As Object)
        Try
            Dim type = GetVal(response, "type").ToUpper
            If type = "STD" Then
                Call ParseSubject(response)
            ElseIf type = "SNOTT" Then
                Call ParseScreenShare(response, True)
            ElseIf type = "SNOTS" Then
                Call ParseScreenShare(response)
            ElseIf type = "GTL" OrElse type = "GCONTL" Then
                Call ParseTicket(response)
            ElseIf type = "GDL" Then
                Call LoadDepartments()
            ElseIf type = "GOL" Then
                Call ParseOperator(response)
            ElseIf type = "GMENTL" Then
                Call ParseMentionsTicket(response)
            ElseIf type = "GLMT" Then
                ' GLMT passes the whole "data" array to ParseMoreTickets. ParseTicket passes only
                ' its first element.
                Dim markread = GetVals(response, "data")
                Call ParseMoreTickets(markread)
            ElseIf type = "GTC" Then
                Call LoadTicketCounts()
            ElseIf type = "GTD" OrElse type = "GCONTLREP" Then
                Call ParseNewTicketDetails(response)
            ElseIf type = "SEARTIC" Then
                Call ParseSearchTicket(response)
            ElseIf type = "SAVREP" OrElse type = "STD" Then
                Call ProcessReply(response)
            ElseIf type = "RTN" Then
                Call ProcessChatReply(response)
            ElseIf type = "TSN" Then
                Call ParseTicketStatusNotification(response)
            ElseIf type = "ASN" Then
                Call ParseAssigneeTicketNotification(response)
            ElseIf type = "TSEN" Then
                Call ProcessTicketSeenNotification(response)
            ElseIf type = "DCALLHIS" Then
                Call ParseTicketHistory(response)
            ElseIf type = "ERROR" Then
                ' ERROR shows the server's "msg" in red. AUTH_SUCCESS passes an empty message,
                ' which hides the label.
                DisplayConnectionStatus(GetVal(response, "msg"), Color.Red)
            ElseIf type = "AUTH_SUCCESS" Then
                DisplayConnectionStatus("", Template.FORE_COLOR)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The label is visible only when msg is non-empty, so an empty string both clears and hides
    ''' it.
    ''' </summary>
    Private Sub DisplayConnectionStatus(msg As String, clr As System.Drawing.Color)
        Try
            If IsNothing(clr) Then clr = Template.FORE_COLOR
            lblConnectionStatus.ForeColor = clr
            lblConnectionStatus.Text = msg
            lblConnectionStatus.Visible = Not String.IsNullOrEmpty(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pages by the form's searchpageno and _newSearchValue with no search field, unlike
    ''' RequestSearchFieldTicket. The reply comes back as type "SEARTIC" and is handled by
    ''' ParseSearchTicket.
    ''' </summary>
    Private Sub RequestSearchTicket()
        Try
            Dim stJson As New SearchTicketList
            stJson.type = "SEARTIC"
            stJson.token = DCLIENT.Token
            stJson.pageno = searchpageno
            stJson.searchval = _newSearchValue
            DCLIENT.Send(ToJsonByte(stJson))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a wait indicator before sending: the inline loading label if the filter grid already
    ''' has rows, otherwise the load icon.
    ''' </summary>
    Public Sub RequestSearchFieldTicket(searchfield As String, searchval As String)
        Try
            Call ToggleMoreLabel(False)
            If dgvFilterTicket.Rows.Count > 0 Then
                Call ToggleLoadingLabel(True)
            Else
                Call ToggleLoadIcon(True)
            End If
            Call HideNoTicket()
            ' When the filter grid is first shown, ShowFilterGrid resets SearchPageCount to 0, so
            ' a new search asks for page 0.
            Call ShowFilterGrid()
            ' DoEvents lets the indicator paint before the send. It also runs any queued handlers
            ' at this point.
            Application.DoEvents()
            Dim stJson As New SearchTicketList
            stJson.type = "SEARTIC"
            stJson.token = DCLIENT.Token
            stJson.pageno = DCLIENT.SearchPageCount
            stJson.searchval = Trim(searchval)
            stJson.searchfield = searchfield
            DCLIENT.Send(ToJsonByte(stJson))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When "loadmore" is true, only the first "data" element is appended through ParseMoreTickets.
    ''' Otherwise, including a null response, this is a full reload: the icon is hidden, then
    ''' tickets, counts and the new-ticket notification check run in that order.
    ''' </summary>
    Private Sub ParseTicket(response As Object)
        Try
            If response IsNot Nothing AndAlso GetVal(response, "loadmore", False) Then
                Dim data = GetVals(response, "data")(0)
                Call ParseMoreTickets(data)
            Else
                Call ToggleLoadIcon(False)
                Call LoadTickets()
                Call LoadTicketCounts()
                Call DCLIENT.CheckNewTicketNotification()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' screenstop is True for SNOTT. A start notice updates the ticket's row with the parsed reply,
    ''' a stop notice does not, and a Nothing result is ignored.
    ''' </summary>
    Private Sub ParseScreenShare(response As Object, Optional screenstop As Boolean = False)
        Try
            Dim ticketid As String = GetVal(response, "ticketid")
            Dim dvalue As TicketReply = DeskActions.ParseTicketScreen(response, screenstop)
            If dvalue Is Nothing Then Return
            If Not screenstop Then UpdateMessageInList(ticketid, dvalue, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while the filter grid is hidden. It resets the page count, clears the rows and
    ''' hides the main grid, desktop panel and no-ticket label. Later calls while the grid is
    ''' visible keep the rows, so further pages append.
    ''' </summary>
    Private Sub ShowFilterGrid()
        Try
            If Not dgvFilterTicket.Visible Then
                DCLIENT.SearchPageCount = 0
                dgvFilterTicket.Rows.Clear()
                dgvTicket.Visible = False
                PnlDeskTop.Visible = False
                lblNoTicket.Visible = False
                dgvFilterTicket.Visible = True
                dgvFilterTicket.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rows are cleared only when both page counters are 0. Each parsed ticket is also stored in
    ''' TicketCollections before being added to the grid.
    ''' </summary>
    Private Sub ParseSearchTicket(response As Object)
        Try
            Dim jdata = GetVals(response, "data")
            searchtotalcount = GetVal(response, "ticketcnt")
            If searchpageno = 0 AndAlso DCLIENT.SearchPageCount = 0 Then dgvFilterTicket.Rows.Clear()
            Call ShowFilterGrid()
            For Each j In jdata
                Dim serticket As ServerTicket = DeskActions.ParseTicketList(j)
                TicketCollections.AddTicket(serticket)
                Call AddFilterTicketToGrid(serticket)
            Next
            Call ToggleMoreLabel(False)
            Call ToggleLoadingLabel(False)
            Call ToggleLoadIcon(False)
            Call ToggleSearchingLabel(False)
            If dgvFilterTicket.Rows.Count > 0 Then
                Call HideNoTicket()
                Call SortGrid()
            Else
                Call ShowNoTicket()
            End If
            ' "More" shows while there are fewer rows than the server total: 50 rows of 120 shows
            ' it, and 120 of 120 leaves it hidden.
            If dgvFilterTicket.Rows.Count < searchtotalcount Then ToggleMoreLabel(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each ticket is marked as a mention and stored, but it is added to the grid only while the
    ''' mentions tab is selected. The label shows this reply's count, not the overall total.
    ''' </summary>
    Private Sub ParseMentionsTicket(response As Object)
        Try
            Call ToggleLoadingLabel(False)
            Dim jdata = GetVals(response, "data")
            Dim cnt As Integer = 0
            ' The loading label has already been hidden, even when "data" is missing.
            If jdata Is Nothing Then Exit Sub
            For Each j In jdata
                Dim serticket As ServerTicket = DeskActions.ParseTicketList(j)
                serticket.IsMentions = True
                TicketCollections.AddTicket(serticket)
                cnt += 1
                If IsMentionsTabSelected Then AddTicketToGrid(serticket, False)
            Next
            If cnt > 0 Then
                lblMentions.Text = "@mentions(" & cnt & ")"
                lblMentions.Refresh()
                SortGrid()
            End If
            ' The rows loaded in the grid so far are compared with the overall total.
            ' For example, 20 loaded of 35 shows "more" on the mentions tab.
            If dgvTicket.Rows.Count < DCLIENT.MentionsTotalCount Then
                If IsMentionsTabSelected Then
                    ToggleMoreLabel(True)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes DCLIENT's totals into the per-status counters by their letter codes. Only the last
    ''' call passes True.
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

End Class
