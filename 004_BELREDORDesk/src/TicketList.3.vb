' Handles the ticket list form's search box shape and border color, theme switching, the
' department filter menu and the form's event subscriptions, and routes server messages to their
' parsers. Events from ModCommon.DCLIENT arrive off the UI thread and are queued with BeginInvoke,
' then OnMessageReceived chooses a parser by the message's type code. The chosen department lives
' in lblDepartment.Tag: an empty string for All, 0 for My Tickets, otherwise the department ID.
' RefreshTicket then reloads the list. AddMessageHandler and RemoveMessageHandler work as a pair,
' and RemoveMessageHandler also disposes both grids.
Imports BELREDOR.Common
Imports Newtonsoft.Json
Imports BELREDOR.Packet
Imports BELREDOR.User
Imports BELREDOR.Plugin

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The panel's BackColor shows as a thin rounded border around the text box. pnlSearch gets 8px
    ''' corner arcs, and txtSearch gets 6px arcs on a shape 2px smaller. Example: a 200x30 panel
    ''' puts its right and bottom arcs at x=192 and y=22. The text box shape is 198x28, so its arcs
    ''' land at 192 and 22.
    ''' </summary>
    Private Sub ApplyPnlSearchRegion()
        Try
            ' With a zero or negative size the arcs would overlap into a broken shape, so both
            ' regions keep their current value.
            If pnlSearch.Width <= 0 OrElse pnlSearch.Height <= 0 Then Return
            Using gp As New System.Drawing.Drawing2D.GraphicsPath()
                gp.AddArc(0, 0, 8, 8, 180, 90)
                gp.AddArc(pnlSearch.Width - 8, 0, 8, 8, 270, 90)
                gp.AddArc(pnlSearch.Width - 8, pnlSearch.Height - 8, 8, 8, 0, 90)
                gp.AddArc(0, pnlSearch.Height - 8, 8, 8, 90, 90)
                gp.CloseFigure()
                pnlSearch.Region = New Region(gp)
            End Using
            ' txtSearch: slightly smaller rounding to fit
            Dim iw = pnlSearch.Width - 2
            Dim ih = pnlSearch.Height - 2
            ' A panel only 1 or 2 pixels wide or tall gets its own region but leaves the text box
            ' unchanged.
            If iw <= 0 OrElse ih <= 0 Then Return
            Using gp As New System.Drawing.Drawing2D.GraphicsPath()
                gp.AddArc(0, 0, 6, 6, 180, 90)
                gp.AddArc(iw - 6, 0, 6, 6, 270, 90)
                gp.AddArc(iw - 6, ih - 6, 6, 6, 0, 90)
                gp.AddArc(0, ih - 6, 6, 6, 90, 90)
                gp.CloseFigure()
                txtSearch.Region = New Region(gp)
                ' Each child control gets the same shape, in its own coordinates, so its corners
                ' are clipped like the text box's.
                For Each ctrl As Control In txtSearch.Controls
                    ctrl.Region = New Region(gp)
                Next
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The panel behind the text box is what shows as the border, so its BackColor switches to the
    ''' active color while the inner TBox has focus.
    ''' </summary>
    Private Sub SetSearchBorderColor()
        Try
            If txtSearch.TBox.Focused Then
                pnlSearch.BackColor = PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
            Else
                pnlSearch.BackColor = PLUGIN_SEARCH_BOX_BORDER_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All four steps share one Try, so an exception in one step skips the steps after it.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetSearchBorderColor()
            SetTemplateColor()
            LoadLoadingImages()
            SetTicketHistoryImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps in the dark-theme resources so the icons match the current theme.
    ''' </summary>
    Private Sub LoadLoadingImages()
        Try
            If IS_DARK_THEME Then
                lblMore.Image = My.Resources.more2_18_g
                picBottomLoading.Image = My.Resources.dots_loading_g3
            Else
                lblMore.Image = My.Resources.more2_18
                picBottomLoading.Image = My.Resources.dots_loading
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the department entries of the menu and then asks an open NewTicket form to refresh
    ''' its own department list.
    ''' </summary>
    Private Sub LoadDepartments()
        Try
            ' Removing from the end keeps the remaining indices valid. Items at index 0 and 1 are
            ' kept. With two or fewer items the loop does not run.
            For i As Short = mnuDepartments.Items.Count - 1 To 2 Step -1
                mnuDepartments.Items.RemoveAt(i)
            Next
            For Each dep As DeskDepartment In DepartmentCollections.GetDepartments
                ' Departments whose name equals the localized All or My Tickets text are skipped
                ' so those entries are not listed twice.
                If Not dep.DepartmentName.Equals(ChangeLanguageForText("All")) AndAlso Not dep.DepartmentName.Equals(ChangeLanguageForText("My Tickets")) Then
                    Dim mnu As New ToolStripMenuItem
                    mnu.Name = dep.DepartmentName
                    mnu.Text = dep.DepartmentName
                    ' The department ID in Tag is what SelectDepartments and Department_click
                    ' later read back.
                    mnu.Tag = dep.ID
                    mnu.ForeColor = Color.Black
                    mnu.Enabled = True
                    AddHandler mnu.Click, AddressOf Department_click
                    mnuDepartments.Items.Add(mnu)
                End If
            Next
            If CollectionHelper.CheckNewDeskExists Then
                Dim ncl As NewTicket = CollectionHelper.GetNewDesk
                ' Exit Sub here only ends this method; the menu has already been rebuilt.
                If ncl Is Nothing Then Exit Sub
                ncl.RefreshDepartments()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The exact type test skips separators and also any subclass of ToolStripMenuItem.
    ''' </summary>
    Private Sub DeselectDepartments()
        Try
            For Each item As ToolStripItem In mnuDepartments.Items
                If item.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    CType(item, ToolStripMenuItem).Checked = False
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the first menu item whose Tag text equals lblDepartment.Tag. Items with no Tag get an
    ''' empty string, so with no department chosen an untagged item can match. Example: after My
    ''' Tickets the label Tag is 0, DeptVal becomes "0", and it matches the item whose Tag is 0.
    ''' </summary>
    Private Sub SelectDepartments()
        Try
            DeselectDepartments()
            ' Tag is an Object. Assigning it to a String converts it, so an Integer 0 becomes "0".
            Dim DeptVal As String = lblDepartment.Tag
            If String.IsNullOrEmpty(DeptVal) Then
                DeptVal = String.Empty
            End If
            For Each item As ToolStripItem In mnuDepartments.Items
                If item.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    Dim dept As ToolStripMenuItem = CType(item, ToolStripMenuItem)
                    If dept.Tag Is Nothing Then
                        dept.Tag = String.Empty
                    End If
                    If dept.Tag.ToString = DeptVal Then
                        dept.Checked = True
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Tag of the first checked menu item as a String, or Nothing when no item is
    ''' checked or an error is logged.
    ''' </summary>
    Private Function GetSelectionDepartmentValue() As String
        Try
            For Each item As ToolStripItem In mnuDepartments.Items
                If item.GetType.Equals(GetType(ToolStripMenuItem)) Then
                    If CType(item, ToolStripMenuItem).Checked Then
                        Return item.Tag
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Limits the department button to the space left in pnlTop. Example: Left 10, a visible 80px
    ''' title, hidden settings and a client width of 300 give maxWidth = 300 - 90 - 6 = 204. A
    ''' preferred width of 250 is cut to 204, and a negative maxWidth gives 0.
    ''' </summary>
    Private Sub SetDepartmentWidth()
        Try
            If pnlTicketbtn Is Nothing OrElse pnlTop Is Nothing Then Exit Sub
            Dim rightBoundary As Integer = pnlTicketbtn.Left
            If lblTitle.Visible Then rightBoundary += lblTitle.Width
            If lblSettings.Visible Then rightBoundary += lblSettings.Width
            Dim maxWidth As Integer = pnlTop.ClientSize.Width - rightBoundary - 6
            pnlTicketbtn.Width = Math.Max(0, Math.Min(lblDepartment.GetPreferredWidth, maxWidth))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A new label text changes the preferred width, so the limit is worked out again.
    ''' </summary>
    Private Sub lblDepartment_TextChanged(sender As System.Object, e As System.EventArgs) Handles lblDepartment.TextChanged
        SetDepartmentWidth()
    End Sub

    Private Sub pnlTop_SizeChanged(sender As System.Object, e As System.EventArgs) Handles pnlTop.SizeChanged
        SetDepartmentWidth()
    End Sub

    ''' <summary>
    ''' Check marks are brought in line with the current choice before the menu opens beside the
    ''' label.
    ''' </summary>
    Private Sub lblDepartment_MouseDown(sender As Object, e As System.EventArgs) Handles lblDepartment.MouseDown
        Try
            SelectDepartments()
            mnuDepartments.Show(lblDepartment, lblDepartment.DropDownOrigin)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The empty string stored in both the item and the label is what SelectDepartments compares to
    ''' mark All again.
    ''' </summary>
    Private Sub mnuAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuAll.Click
        Try
            DeselectDepartments()
            mnuAll.Checked = True
            mnuAll.Tag = String.Empty
            lblDepartment.Text = ChangeLanguageForText("All")
            lblDepartment.Tag = String.Empty
            RefreshTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores 0 in both the item and the label so that their string forms match ("0") in
    ''' SelectDepartments.
    ''' </summary>
    Private Sub mnuMyTickets_Click(sender As System.Object, e As System.EventArgs) Handles mnuMyTickets.Click
        Try
            DeselectDepartments()
            mnuMyTickets.Checked = True
            mnuMyTickets.Tag = 0
            lblDepartment.Text = ChangeLanguageForText("My Tickets")
            lblDepartment.Tag = 0
            RefreshTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared click handler for every department item added in LoadDepartments. The item's Tag, the
    ''' department ID, becomes the label's Tag for later matching.
    ''' </summary>
    Private Sub Department_click(sender As System.Object, e As System.EventArgs)
        Try
            DeselectDepartments()
            Dim itm As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            lblDepartment.Text = ChangeLanguageForText(itm.Text)
            lblDepartment.Tag = itm.Tag
            itm.Checked = True
            RefreshTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Many of these publishers belong to long-lived objects. They keep this form reachable until
    ''' RemoveMessageHandler takes the handlers off. An exception partway through skips the later
    ''' subscriptions.
    ''' </summary>
    Private Sub AddMessageHandler()
        Try
            AddHandler Activated, AddressOf OnFocusList
            AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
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
            ' Uses the grid's second child control. The grid must already have at least two child
            ' controls here.
            AddHandler dgvTicket.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterTicket.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler ModCommon.DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            AddHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
            AddHandler ModCommon.DCLIENT.NewMessageNotification, AddressOf ChangeNewTicketNotification
            AddHandler EventHandlers.ChangeNewTicketNotification, AddressOf ChangeNewTicketNotification
            AddHandler EventHandlers.ClosedTicket, AddressOf OnClosedTicket
            AddHandler EventHandlers.UnselectTicket, AddressOf OnUnselectTicket
            AddHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on Activated, so activating the form puts keyboard focus on the ticket grid.
    ''' </summary>
    Private Sub OnFocusList()
        dgvTicket.Focus()
    End Sub

    ''' <summary>
    ''' With the right-side plugin on, the title and search label are hidden and the search panel is
    ''' set to 40px. The other branch shows them again but leaves the height as it is.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If DeskModule.PLUGIN_HOST.IsRightSidePluginEnabled Then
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
    ''' Teardown counterpart of AddMessageHandler; the Activated subscription is not removed here.
    ''' The grids are disposed at the end, so the form's lists cannot be used after this call.
    ''' </summary>
    Private Sub RemoveMessageHandler()
        Try
            RemoveHandler txtSearch.TBox.TextChanged, AddressOf txtSearch_TextChanged
            RemoveHandler txtSearch.TBox.KeyDown, AddressOf txtSearch_KeyDown
            RemoveHandler txtSearch.TBox.GotFocus, AddressOf txtSearch_GotFocus
            RemoveHandler txtSearch.TBox.LostFocus, AddressOf txtSearch_LostFocus
            RemoveHandler ModCommon.DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            RemoveHandler ModCommon.DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
            RemoveHandler ModCommon.DCLIENT.NewMessageNotification, AddressOf ChangeNewTicketNotification
            RemoveHandler EventHandlers.ChangeNewTicketNotification, AddressOf ChangeNewTicketNotification
            RemoveHandler EventHandlers.ClosedTicket, AddressOf OnClosedTicket
            RemoveHandler EventHandlers.UnselectTicket, AddressOf OnUnselectTicket
            RemoveHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle
            RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler himgOpen.lblImg.Click, AddressOf lblOpen_Click
            RemoveHandler himgOpen.lblCount.Click, AddressOf lblOpen_Click
            RemoveHandler himgPending.lblImg.Click, AddressOf lblPending_Click
            RemoveHandler himgPending.lblCount.Click, AddressOf lblPending_Click
            RemoveHandler himgProgress.lblImg.Click, AddressOf lblProgress_Click
            RemoveHandler himgProgress.lblCount.Click, AddressOf lblProgress_Click
            ' The count check keeps the index from going out of range when the grid has fewer than
            ' two child controls.
            If dgvTicket.Controls.Count > 1 Then RemoveHandler dgvTicket.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvFilterTicket.Controls.Count > 1 Then RemoveHandler dgvFilterTicket.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            dgvFilterTicket.Dispose()
            dgvTicket.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called on the client's thread. Without a window handle, BeginInvoke would throw, so messages
    ''' that arrive before creation are dropped. BeginInvoke queues the call on the UI thread
    ''' without waiting for it to finish.
    ''' </summary>
    Private Sub OnThreadMessageReceived(ByVal response As Object)
        Try
            If Me.Created = False Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(response)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same marshaling as OnThreadMessageReceived, for connection state changes.
    ''' </summary>
    Private Sub OnServerStatusChange(sender As DeskClient, socket As WinClientSocket, s As System.Data.ConnectionState, details As String)
        Try
            If Me.Created = False Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub() ServerStatusChange(sender, socket, s, details)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open and Connecting show the details in the normal color. Fetching and Broken show them in
    ''' red. Other states leave the label unchanged.
    ''' </summary>
    Private Sub ServerStatusChange(sender As DeskClient, socket As WinClientSocket, s As System.Data.ConnectionState, details As String)
        Try
            Select Case s
                Case System.Data.ConnectionState.Open, System.Data.ConnectionState.Connecting
                    DisplayConnectionStatus(details, FORE_COLOR)
                Case System.Data.ConnectionState.Fetching, System.Data.ConnectionState.Broken
                    DisplayConnectionStatus(details, Color.Red)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses a handler by the type field, compared in upper case, so "gtl" reaches ParseTicket.
    ''' Unknown types are ignored. Because STD is tested first, the later SAVREP branch is reached
    ''' only by SAVREP. If GetVal returns Nothing, ToUpper throws and the error is logged.
    ''' </summary>
    Public Sub OnMessageReceived(ByVal response As Object)
        Try
            Dim typ As Object = GetVal(response, "type").ToUpper
            If typ = "STD" Then
                ParseSubject(response)
            ElseIf typ = "SNOTT" Then
                ParseScreenShare(response, True)
            ElseIf typ = "SNOTS" Then
                ParseScreenShare(response, False)
            ElseIf typ = "GTL" OrElse typ = "GCONTL" Then
                ParseTicket(response)
            ElseIf typ = "GDL" Then
                LoadDepartments()
            ElseIf typ = "GOL" Then
                ParseOperator(response)
            ElseIf typ = "GMENTL" Then
                ParseMentionsTicket(response)
            ElseIf typ = "GLMT" Then
                ' GLMT passes only the message's data part, not the whole response.
                Dim dataVal As Object = GetVals(response, "data")
                ParseMoreTickets(dataVal)
            ElseIf typ = "GTC" Then
                LoadTicketCounts()
            ElseIf typ = "GTD" OrElse typ = "GCONTLREP" Then
                ParseNewTicketDetails(response)
            ElseIf typ = "SEARTIC" Then
                ParseSearchTicket(response)
            ElseIf typ = "SAVREP" OrElse typ = "STD" Then
                ProcessReply(response)
            ElseIf typ = "RTN" Then
                ProcessChatReply(response)
            ElseIf typ = "TSN" Then
                ParseTicketStatusNotification(response)
            ElseIf typ = "ASN" Then
                ParseAssigneeTicketNotification(response)
            ElseIf typ = "TSEN" Then
                ProcessTicketSeenNotification(response)
            ElseIf typ = "DCALLHIS" Then
                ParseTicketHistory(response)
            ElseIf typ = "ERROR" Then
                ' ERROR shows the server's msg in red. AUTH_SUCCESS passes an empty string, which
                ' hides the label.
                DisplayConnectionStatus(GetVal(response, "msg"), Color.Red)
            ElseIf typ = "AUTH_SUCCESS" Then
                DisplayConnectionStatus("", FORE_COLOR)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The label is visible only while msg has text, so an empty or Nothing msg clears and hides
    ''' it.
    ''' </summary>
    Private Sub DisplayConnectionStatus(ByVal msg As String, ByVal clr As Color)
        Try
            If IsNothing(clr) Then clr = FORE_COLOR
            lblConnectionStatus.ForeColor = clr
            lblConnectionStatus.Text = msg
            lblConnectionStatus.Visible = Not String.IsNullOrEmpty(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the page number and search text from form fields, which must be set before this call.
    ''' The request goes out as JSON bytes.
    ''' </summary>
    Private Sub RequestSearchTicket()
        Try
            Dim shdr As New SearchTicketList()
            shdr.type = "SEARTIC"
            shdr.token = ModCommon.DCLIENT.Token
            shdr.pageno = searchpageno
            shdr.searchval = _newSearchValue
            ModCommon.DCLIENT.Send(ModCommon.ToJsonByte(Of SearchTicketList)(shdr))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the small loading label when the filter grid already has rows and the large icon when
    ''' it is empty. DoEvents lets these changes paint before the send. The page number comes from
    ''' DCLIENT.SearchPageCount, and the search text is trimmed.
    ''' </summary>
    Public Sub RequestSearchFieldTicket(ByVal searchfield As String, ByVal searchval As String)
        Try
            ToggleMoreLabel(False)
            If dgvFilterTicket.Rows.Count > 0 Then
                ToggleLoadingLabel(True)
            Else
                ToggleLoadIcon(True)
            End If
            HideNoTicket()
            ShowFilterGrid()
            Application.DoEvents()
            Dim shdr As New SearchTicketList()
            shdr.type = "SEARTIC"
            shdr.token = ModCommon.DCLIENT.Token
            shdr.pageno = ModCommon.DCLIENT.SearchPageCount
            shdr.searchval = Trim(searchval)
            shdr.searchfield = searchfield
            ModCommon.DCLIENT.Send(ModCommon.ToJsonByte(Of SearchTicketList)(shdr))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
