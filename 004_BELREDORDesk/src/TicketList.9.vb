' TicketList members that no version of the form holds (written from their callers in TicketList.2-.7.vb),
' and the handlers of the form's own events that nothing joined.
Partial Public Class TicketList

#Region "Form"
    Private Sub TicketList_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            AddMessageHandler()
            ChangeLanguage()
            OnThemeChange()
            LoadDepartments()
            ' The cached tickets are the department's asked for last (DeskActions.RequestTicket): a list made anew shows it.
            For Each itm In mnuDepartments.Items.OfType(Of ToolStripMenuItem)().Where(Function(m) m.Tag IsNot Nothing AndAlso m.Tag.ToString() = CURRENT_SELECTED_DEPARTMENT)
                itm.Checked = True
                lblDepartment.Text = ChangeLanguageForText(If(itm Is mnuMyTickets, "My Tickets", itm.Text))
                lblDepartment.Tag = itm.Tag
            Next
            InitSlimScrollBars()
            OnHideTitle()
            LoadTicketCounts()
            If DCLIENT IsNot Nothing AndAlso DCLIENT.Authenticated Then LoadTickets(CURRENT_SELECTED_TAB, GetSelectedTabTicketCount())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketList_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ApplyPnlSearchRegion()
        SyncSlimScrollBars()
        dgvTicket.Focus()
    End Sub

    Private Sub pnlSearch_Resize(sender As Object, e As EventArgs) Handles pnlSearch.Resize
        ApplyPnlSearchRegion()
    End Sub

    Private Sub pnlSearch_Paint(sender As Object, e As PaintEventArgs) Handles pnlSearch.Paint
        ' The border is the panel's BackColor (SetSearchBorderColor); the rounded inner area takes the box colour.
        Using b As New SolidBrush(txtSearch.BackColor)
            FillRoundedRectangle(e.Graphics, New Rectangle(1, 1, pnlSearch.Width - 2, pnlSearch.Height - 2), b, 6)
        End Using
    End Sub

    Private Sub SetTemplateColor()
        Try
            Me.BackColor = Template.LEFT_BG_COLOR
            dgvTicket.BackgroundColor = Template.LEFT_BG_COLOR
            dgvFilterTicket.BackgroundColor = Template.LEFT_BG_COLOR
            lblTitle.ForeColor = Template.HEADER_FORE_COLOR3
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Moved from TicketList.2.2.vb (the older version, left out of the build).</summary>
    Private Sub ChangeLanguage()
        Try

            ' With no languages loaded, every label keeps its designer text.
            If DeskModule.PLUGIN_HOST.LanguageCount() = 0 Then
                Exit Sub
            End If
            lblOpen.Text = ChangeLanguageForText("Open")
            lblPending.Text = ChangeLanguageForText("Pending")
            lblProgress.Text = ChangeLanguageForText("Progress")
            ' The "@" prefix is added outside the translated text.
            lblMentions.Text = "@" + ChangeLanguageForText("@mentions")
            lblClosed.Text = ChangeLanguageForText("Closed")
            lblSpam.Text = ChangeLanguageForText("Spam")
            lblTrash.Text = ChangeLanguageForText("Trash")
            lblDepartment.Text = ChangeLanguageForText("All")
            mnuOpenInNewTab.Text = ChangeLanguageForText("Open In new Tab")
            mnuOpenInBrowser.Text = ChangeLanguageForText("Open In Browser")
            mnuNewTicket.Text = ChangeLanguageForText("New Ticket")
            mnuNewTicketInList.Text = ChangeLanguageForText("New Ticket")
            mnuRefresh.Text = ChangeLanguageForText("Refresh")
            mnuTicketSignout.Text = ChangeLanguageForText("Signout")
            mnuTicketSignin.Text = ChangeLanguageForText("Login as Operator")
            mnuPending.Text = ChangeLanguageForText("Pending")
            mnuProgress.Text = ChangeLanguageForText("Progress")
            mnuAll.Text = ChangeLanguageForText("All")
            mnuMyTickets.Text = ChangeLanguageForText("My Ticket")
            mnuMentions.Text = "@" + ChangeLanguageForText("mentions")
            mnuClosed.Text = ChangeLanguageForText("Closed")
            mnuSpam.Text = ChangeLanguageForText("Spam")
            mnuTrash.Text = ChangeLanguageForText("Trash")
            lblTitle.Text = ChangeLanguageForText("Desk")
            mnuSignout.Text = ChangeLanguageForText("Signout")
            lblSubTitle.Text = ChangeLanguageForText("Ticket History")
            ' " !" is appended after translation.
            lblNoTicket.Text = ChangeLanguageForText("Empty") + " !"
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
#End Region

#Region "Tabs"
    Private Sub lblOpen_Click(sender As Object, e As EventArgs) Handles lblOpen.Click
        LoadTickets("O", DCLIENT.OpenTotalCount)
    End Sub

    Private Sub lblPending_Click(sender As Object, e As EventArgs) Handles lblPending.Click, mnuPending.Click
        ShowPendingTicket()
    End Sub

    Private Sub lblProgress_Click(sender As Object, e As EventArgs) Handles lblProgress.Click, mnuProgress.Click
        ShowProgressTicket()
    End Sub

    Private Sub lblSpam_Click(sender As Object, e As EventArgs) Handles lblSpam.Click, mnuSpam.Click
        ShowSpamTicket()
    End Sub

    Private Sub lblTrash_Click(sender As Object, e As EventArgs) Handles lblTrash.Click, mnuTrash.Click
        ShowTrashTicket()
    End Sub

    Private Sub lblClosed_Click(sender As Object, e As EventArgs) Handles lblClosed.Click, mnuClosed.Click
        ShowCloseTicket()
    End Sub

    Private Sub lblMentions_Click(sender As Object, e As EventArgs) Handles lblMentions.Click, mnuMentions.Click
        ShowMentionsTicket()
    End Sub

    Private Sub lblMoreTabs_Click(sender As Object, e As EventArgs) Handles lblMoreTabs.Click
        mnuTabs.Show(lblMoreTabs, 0, lblMoreTabs.Height)
    End Sub

    ''' <summary>The selected tab gets a bar under its text (ResetTicketTabs only refreshes the labels).</summary>
    Private Sub TabLabel_Paint(sender As Object, e As PaintEventArgs) Handles lblOpen.Paint, lblPending.Paint, lblProgress.Paint, lblClosed.Paint, lblMentions.Paint, lblSpam.Paint, lblTrash.Paint
        Dim lbl As Label = DirectCast(sender, Label)
        Dim selected As Boolean = (lbl Is lblOpen AndAlso IsOpenTabSelected()) OrElse (lbl Is lblPending AndAlso IsPendingTabSelected()) OrElse
            (lbl Is lblProgress AndAlso IsProgressTabSelected()) OrElse (lbl Is lblClosed AndAlso IsClosedTabSelected()) OrElse
            (lbl Is lblMentions AndAlso IsMentionsTabSelected()) OrElse (lbl Is lblSpam AndAlso IsSpamTabSelected()) OrElse (lbl Is lblTrash AndAlso IsTrashTabSelected())
        If selected Then
            Using b As New SolidBrush(Template.HEADER_FORE_COLOR3)
                e.Graphics.FillRectangle(b, 0, lbl.Height - 3, lbl.Width, 3)
            End Using
        End If
    End Sub

    ''' <summary>Writes the count into the tab text ("Open(12)"); count -1 takes the client's total for the type.</summary>
    Private Sub ChangeTicketTypeCount(type As String, Optional count As Integer = -1, Optional resize As Boolean = True)
        Try
            Dim lbl As Label = Nothing, name As String = ""
            Select Case type
                Case "O" : lbl = lblOpen : name = "Open" : If count < 0 Then count = DCLIENT.OpenTotalCount
                Case "P" : lbl = lblProgress : name = "Progress" : If count < 0 Then count = DCLIENT.ProgressTotalCount
                Case "H" : lbl = lblPending : name = "Pending" : If count < 0 Then count = DCLIENT.PendingTotalCount
                Case "M" : lbl = lblMentions : name = "@mentions" : If count < 0 Then count = DCLIENT.MentionsTotalCount
                Case "C" : lbl = lblClosed : name = "Closed" : If count < 0 Then count = DCLIENT.ClosedTotalCount
                Case "S" : lbl = lblSpam : name = "Spam" : If count < 0 Then count = DCLIENT.SpamTotalCount
                Case "T" : lbl = lblTrash : name = "Trash" : If count < 0 Then count = DCLIENT.TrashTotalCount
            End Select
            If lbl Is Nothing Then Return
            lbl.Text = String.Format("{0}({1})", ChangeLanguageForText(name), count)
            Select Case type
                Case "O" : himgOpen.lblCount.Text = count
                Case "P" : himgProgress.lblCount.Text = count
                Case "H" : himgPending.lblCount.Text = count
            End Select
            If resize Then ResizeTabPanel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Tabs that do not fit in the tab row are hidden and offered in mnuTabs behind lblMoreTabs.</summary>
    Private Sub ResizeTabPanel(ByVal isLoad As Boolean)
        Try
            Dim tabs As New Dictionary(Of Label, ToolStripMenuItem) From {{lblProgress, mnuProgress}, {lblPending, mnuPending}, {lblMentions, mnuMentions}, {lblClosed, mnuClosed}, {lblSpam, mnuSpam}, {lblTrash, mnuTrash}}
            Dim room As Integer = flpDeskTab.ClientSize.Width - lblOpen.Width - lblMoreTabs.Width
            Dim hidden As Integer = 0
            For Each t In tabs
                Dim fits As Boolean = room >= t.Key.PreferredWidth
                If fits Then room -= t.Key.PreferredWidth
                t.Key.Visible = fits
                t.Value.Visible = Not fits
                If Not fits Then hidden += 1
            Next
            lblMoreTabs.Visible = hidden > 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Labels"
    Private Sub ToggleMoreLabel(ByVal show As Boolean)
        lblMore.Visible = show
    End Sub

    Private Sub ToggleLoadingLabel(ByVal show As Boolean)
        picBottomLoading.Visible = show
    End Sub

    Private Sub ToggleSearchingLabel(ByVal show As Boolean)
        lblSearching.Visible = show
        If show Then lblSearching.BringToFront()
    End Sub
#End Region

#Region "Grid"
    Private Sub InitializeTicketGrid()
        For Each dgv As DataGridView In {dgvTicket, dgvFilterTicket}
            If dgv.ColumnCount > 0 Then Continue For
            dgv.Columns.Add(New TextAndImageColumn(TextAndImageType.Desk) With {.Name = "Ticket", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            For Each n In {"Subject", "Status", "Assignee", "Updated", "ID"}
                dgv.Columns.Add(n, n)
                dgv.Columns(n).Visible = False
            Next
            dgv.RowTemplate.Height = 64
            dgv.AllowUserToAddRows = False
        Next
    End Sub

    ''' <summary>One row per ticket: cell 0 draws it, cell 5 holds its ID (the row Tag too).</summary>
    Private Function NewTicketRow(dgv As DataGridView, ticket As ServerTicket) As DataGridViewRow
        InitializeTicketGrid()
        Dim row As New DataGridViewRow()
        row.CreateCells(dgv, "", ticket.Subject, ticket.Status, ticket.Assignee, ticket.UpdatedOn, ticket.ID)
        row.Tag = ticket.ID
        row.Height = dgv.RowTemplate.Height
        Dim cell As DeskTextAndImageCell = DirectCast(row.Cells(0), DeskTextAndImageCell)
        cell.Tag = ticket.ID
        cell.TicketId = ticket.ID
        cell.TicketCode = ticket.TicketCode
        cell.TicketSubject = ticket.Subject
        cell.TicketStatus = ticket.Status
        cell.TicketUpdatedDate = ticket.UpdatedOn
        cell.TicketClientUpdatedDate = ticket.CUpdateOn
        cell.TicketReplyCount = ticket.ReplyCount
        cell.TicketDifferTime = ticket.DiffTime
        cell.IsNewTicket = ticket.IsNewTicket
        cell.IsMyNewTicket = ticket.IsMyNewTicket
        cell.FromName = If(ticket.Name, "")
        cell.TicketAssigneeID = If(ticket.Assignee, "")
        Dim op As DeskOperator = If(String.IsNullOrEmpty(ticket.Assignee), Nothing, OperatorCollections.GetOperator(ticket.Assignee))
        If op IsNot Nothing Then cell.TicketAssignee = op.UserName
        If ticket.LastReplied IsNot Nothing Then
            cell.TicketLastReply = ticket.LastReplied.Content
            cell.LastRepliedID = ticket.LastReplied.ID
            If Not String.IsNullOrEmpty(ticket.LastReplied.Name) Then cell.FromName = ticket.LastReplied.Name
        Else
            cell.TicketLastReply = ticket.Content
        End If
        Return row
    End Function

    Private Sub AddTicketToGrid(ByVal ticket As ServerTicket, ByVal sortTicket As Boolean)
        Try
            If ticket Is Nothing OrElse GetTicketPosition(ticket.ID) > -1 Then Return
            dgvTicket.Rows.Add(NewTicketRow(dgvTicket, ticket))
            If sortTicket Then SortGrid()
            lblNoTicket.Visible = False
            dgvTicket.Visible = Not dgvFilterTicket.Visible
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddFilterTicketToGrid(ByVal ticket As ServerTicket)
        Try
            dgvFilterTicket.Rows.Add(NewTicketRow(dgvFilterTicket, ticket))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Takes the ticket's row out of the list (the ticket stays in TicketCollections).</summary>
    Private Sub RemoveTicket(ByVal ticketID As String)
        Dim pos As Integer = GetTicketPosition(ticketID)
        If pos > -1 Then dgvTicket.Rows.RemoveAt(pos)
        If dgvTicket.Rows.Count = 0 Then ShowNoTicket()
    End Sub

    Private Function GetTicketPosition(ByVal ticketID As String) As Integer
        For Each row As DataGridViewRow In dgvTicket.Rows
            If CStr(row.Tag) = ticketID Then Return row.Index
        Next
        Return -1
    End Function

    ''' <summary>Selects the row of the ticket open in the details pane, else none.</summary>
    Private Sub SelectTicket(ByVal dgv As DataGridView, ByVal index As Short)
        dgv.ClearSelection()
        If index > -1 AndAlso index < dgv.Rows.Count Then dgv.Rows(index).Selected = True
    End Sub

    Private Sub SelectTicket()
        Try
            dgvTicket.ClearSelection()
            If DeskModule.PLUGIN_HOST Is Nothing Then Return
            For Each row As DataGridViewRow In dgvTicket.Rows
                If DeskModule.PLUGIN_HOST.IsActivePluginInDetail(CStr(row.Tag)) Then row.Selected = True : Exit For
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Draws the ticket the cell holds: sender and date, code and subject, last reply (the caller painted background and borders).</summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Dim cell As DeskTextAndImageCell = If(e.RowIndex >= 0 AndAlso e.ColumnIndex = 0, TryCast(dgv(0, e.RowIndex), DeskTextAndImageCell), Nothing)
        If cell Is Nothing Then Return
        Dim r As Rectangle = e.CellBounds, lh As Integer = r.Height \ 3
        Dim flags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
        Using bold As New Font(e.CellStyle.Font, If(cell.IsNewTicket, FontStyle.Bold, FontStyle.Regular))
            Dim updated As String = cell.TicketUpdatedDate.ToString(If(cell.TicketUpdatedDate.Date = Now.Date, "t", "d"))
            TextRenderer.DrawText(e.Graphics, updated, e.CellStyle.Font, New Rectangle(r.X, r.Y, r.Width - 6, lh), Template.PLUGIN_FORE_COLOR3, flags Or TextFormatFlags.Right)
            TextRenderer.DrawText(e.Graphics, cell.FromName, bold, New Rectangle(r.X + 6, r.Y, r.Width - 90, lh), Template.PLUGIN_FORE_COLOR, flags)
            TextRenderer.DrawText(e.Graphics, "#" & cell.TicketCode & "  " & cell.TicketSubject, bold, New Rectangle(r.X + 6, r.Y + lh, r.Width - 12, lh), Template.PLUGIN_FORE_COLOR2, flags)
            TextRenderer.DrawText(e.Graphics, cell.TicketLastReply, e.CellStyle.Font, New Rectangle(r.X + 6, r.Y + 2 * lh, r.Width - 12, lh), Template.PLUGIN_FORE_COLOR4, flags)
        End Using
    End Sub

    Private Sub ChangeTicketMessage(ByVal ticketId As String, ByVal tReply As TicketReply, Optional ByVal sTicket As ServerTicket = Nothing)
        Dim pos As Integer = GetTicketPosition(ticketId)
        If pos = -1 Then
            If sTicket IsNot Nothing Then AddTicketToGrid(sTicket, True)
            Return
        End If
        Dim cell As DeskTextAndImageCell = DirectCast(dgvTicket.Rows(pos).Cells(0), DeskTextAndImageCell)
        If tReply IsNot Nothing Then
            cell.TicketLastReply = If(tReply.StripMessage, tReply.Content)
            cell.LastRepliedID = tReply.Id
            If tReply.From IsNot Nothing Then cell.FromName = tReply.From.Name
            cell.TicketUpdatedDate = tReply.PostedOn
        End If
        If sTicket IsNot Nothing Then cell.TicketReplyCount = sTicket.ReplyCount
        dgvTicket.InvalidateRow(pos)
        SortGrid()
    End Sub

    Private Sub ChangeNewTicketNotification(ByVal ticketID As String, ByVal isNewTicket As Boolean)
        Try
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(Sub() ChangeNewTicketNotification(ticketID, isNewTicket)))
                Return
            End If
            Dim sTicket As ServerTicket = GetTicket(ticketID)
            If sTicket IsNot Nothing Then sTicket.IsNewTicket = isNewTicket
            Dim pos As Integer = GetTicketPosition(ticketID)
            If pos = -1 Then Return
            DirectCast(dgvTicket.Rows(pos).Cells(0), DeskTextAndImageCell).IsNewTicket = isNewTicket
            dgvTicket.InvalidateRow(pos)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnClosedTicket(ByVal ticketID As String)
        OnUnselectTicket(ticketID)
    End Sub

    Private Sub OnUnselectTicket(ByVal ticketID As String)
        Try
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(Sub() OnUnselectTicket(ticketID)))
                Return
            End If
            Dim pos As Integer = GetTicketPosition(ticketID)
            If pos > -1 Then dgvTicket.Rows(pos).Selected = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
