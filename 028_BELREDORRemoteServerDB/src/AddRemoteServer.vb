' Windows Forms dialog that creates or edits one remote server entry in the SQLite store, chooses
' which local messenger users are shared with it, and edits the users the plug-in host already
' holds for that server. On load it fills the server fields and the shared-user grid from the
' database and the second grid from the plug-in host, then wires the search box and the shared
' refresh event, which are unwired when the form closes. Text typed in the search box drives a
' popup grid, and the picked user is added as a Pending row to the DataTable bound to the
' shared-user grid. Save writes the server, then its users, then the host-side user edits, and
' finally reconnects or resends details through PluginActions. A test button opens a trial XMPP
' connection and reports the outcome in the status label.
Imports BELREDOR
Imports BELREDOR.Plugin
Imports OM.Packet.protocol
Imports BELREDOR.RemoteServer
Imports System.Linq

Public Class AddRemoteServer
    ''' <summary>
    ''' Zero means the server has not been saved yet. Load, Save and Delete all key off this value,
    ''' and Save replaces it with the ID that AddServer returns.
    ''' </summary>
    Dim _remoteServerID As Long
    ''' <summary>
    ''' Comes from the stored record on load, or is set to True when Save creates a new entry. It is
    ''' passed on to every reconnect, send and refresh call.
    ''' </summary>
    Dim _isOwner As Boolean
    ''' <summary>
    ''' Both fonts are built once and reused for every search row and every paint pass, so no Font
    ''' object is created per row or per repaint.
    ''' </summary>
    Private ReadOnly _searchRowFont As New Font("Segoe UI", 11, FontStyle.Regular)
    Private ReadOnly _searchPaintFont As New Font("Segoe UI", 9, FontStyle.Regular)

    ''' <summary>
    ''' A serverID of 0 opens the form for a new server; any positive ID loads that record in
    ''' LoadRemoteServerDetails.
    ''' </summary>
    Sub New(ByVal serverID As Long)
        InitializeComponent()
        _remoteServerID = serverID
    End Sub

    ''' <summary>As the server's plug-in configuration creates it (027 ConfigurationClassName): a new remote server.</summary>
    Sub New()
        Me.New(0)
    End Sub

    ''' <summary>
    ''' The order matters. LoadRemoteServerDetails calls LoadGrid, which fills _usersInfo, and the
    ''' search code reads that list. InitiateSearchGrid adds the single column without which
    ''' TtextChanged exits early, and the handlers are attached only after the grids exist.
    ''' </summary>
    Private Sub AddRemoteServer_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ChangeStatus(String.Empty, Color.Black)
            LoadRemoteServerDetails()
            LoadRSGrid()
            AddHandlers()
            InitiateSearchGrid()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' RSEventHandlers.RefreshServer is an event outside this form, so its subscription must be
    ''' undone in RemoveHandlers. Otherwise a closed form would keep receiving refresh callbacks.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler RSEventHandlers.RefreshServer, AddressOf OnRefreshServer
            AddHandler txtUser.TBox.PreviewKeyDown, AddressOf TextBox_KeyPress
            AddHandler txtUser.TBox.TextChanged, AddressOf TextBox_TextChanged
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler RSEventHandlers.RefreshServer, AddressOf OnRefreshServer
            RemoveHandler txtUser.TBox.PreviewKeyDown, AddressOf TextBox_KeyPress
            RemoveHandler txtUser.TBox.TextChanged, AddressOf TextBox_TextChanged
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The refresh event can arrive on another thread, so BeginInvoke queues the work on the form's
    ''' thread. It re-enables the refresh icons disabled in picRefresh_Click and rebuilds both grids
    ''' from fresh data.
    ''' </summary>
    Private Sub OnRefreshServer()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ToggleEnabledRefresh(True)
                                                 LoadGrid()
                                                 LoadRSGrid()
                                             End Sub))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub AddRemoteServer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#Region "Methods"

    ''' <summary>
    ''' The Tag of each text box keeps the value as it was loaded (empty for a new server). Save
    ''' compares Text against Tag to decide between reconnecting and only resending details.
    ''' </summary>
    Private Sub LoadRemoteServerDetails()
        Try
            ClearError()
            Dim objRS As New DB.SQLite.RSServer

            txtRSServerIP.Text = String.Empty
            txtRSIdentificationName.Text = String.Empty
            txtRSAccessKey.Text = String.Empty

            txtRSServerIP.Tag = String.Empty
            txtRSIdentificationName.Tag = String.Empty
            txtRSAccessKey.Tag = String.Empty

            picRefresh.Visible = False
            picRefresh2.Visible = False

            ' The refresh icons become visible only when a stored record is found. A positive ID
            ' with no record leaves the fields blank.
            If _remoteServerID > 0 Then
                Dim rsServerInfo = objRS.GetServer(_remoteServerID)
                If Not rsServerInfo Is Nothing Then
                    txtRSServerIP.Text = rsServerInfo.ServerIP
                    txtRSIdentificationName.Text = rsServerInfo.IdentificationName
                    txtRSAccessKey.Text = rsServerInfo.AccessKey

                    txtRSServerIP.Tag = rsServerInfo.ServerIP
                    txtRSIdentificationName.Tag = rsServerInfo.IdentificationName
                    txtRSAccessKey.Tag = rsServerInfo.AccessKey

                    ' IsOwner is nullable here; .Value assumes the stored record always carries
                    ' it.
                    _isOwner = rsServerInfo.IsOwner.Value
                    picRefresh.Visible = True
                    picRefresh2.Visible = True
                End If

                ' Reset IsNew status as records is already Save on Remote Server
                objRS.UpdateIsNew(_remoteServerID, False)
            End If

            ' A new server has nothing to test or delete yet. The Test button reappears in
            ' txtRSServerIP_LostFocus once an address has been typed.
            If _remoteServerID = 0 Then
                btnTestConnection.Visible = False
                lnkDelete.Visible = False
            End If

            AssignValueForDisplayMode()

            ' The double negation reduces to IsNullOrEmpty, so an empty address (new server) opens
            ' in edit mode with text boxes, while a stored address opens in read-only label mode
            ' until Edit is clicked.
            ToggleEditMode(Not Not String.IsNullOrEmpty(txtRSServerIP.Text))

            LoadGrid() ' Load Remote Server Users Grid

            If _remoteServerID > 0 Then
                ' Load Version Info
                ModCommon.PLUGIN_HOST.RaiseNewVersionNotification()

                ' Ping OM Client About Existing Remote Server
                BELREDOR.Plugin.EventHandlers.RaiseNotificationChange(System.Reflection.Assembly.GetExecutingAssembly.Location)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#Region "Display Methods"
    ''' <summary>
    ''' Copies the text box values into the read-only labels that ToggleEditMode shows when edit
    ''' mode is off.
    ''' </summary>
    Private Sub AssignValueForDisplayMode()
        Try
            lblRSServerIP.Text = txtRSServerIP.Text
            lblRSIdentificationName.Text = txtRSIdentificationName.Text
            lblRSAccessKey.Text = txtRSAccessKey.Text
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True shows the three text boxes and hides the label panel and labels; False does the
    ''' opposite. The IP label sits inside tlpRSIPEdit, so that panel is toggled instead of the
    ''' label itself.
    ''' </summary>
    Private Sub ToggleEditMode(ByVal val As Boolean)
        Try
            txtRSServerIP.Visible = val
            txtRSIdentificationName.Visible = val
            txtRSAccessKey.Visible = val

            val = Not val
            tlpRSIPEdit.Visible = val
            lblRSIdentificationName.Visible = val
            lblRSAccessKey.Visible = val
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub lnkEdit_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkEdit.LinkClicked
        Try
            ToggleEditMode(True)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the Test button as soon as a non-empty address loses focus, for a new server where it
    ''' was hidden on load.
    ''' </summary>
    Private Sub txtRSServerIP_LostFocus(sender As Object, e As EventArgs) Handles txtRSServerIP.LostFocus
        Try
            If Not String.IsNullOrEmpty(txtRSServerIP.Text) AndAlso Not btnTestConnection.Visible Then
                btnTestConnection.Visible = True
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Remote Server Grid"
    ''' <summary>
    ''' Plug-in host users sorted by DisplayName. It is refreshed on every AddColumns call and used
    ''' for name lookup, filtering and search.
    ''' </summary>
    Private _usersInfo As List(Of Plugin.UserInfo)
    ''' <summary>
    ''' Rebuilds every column from scratch on each call. The column Names ("ServerUserID", "Delete",
    ''' "Information", "ErrorMessage") are the keys that later code uses to find cells.
    ''' </summary>
    Private Function AddColumns() As List(Of Plugin.UserInfo)
        Try
            _usersInfo = ModCommon.PLUGIN_HOST.GetUsers.OrderBy(Function(u) u.DisplayName).ToList

            dgvUsers.Columns.Clear()

            ' Add server user id column
            Dim dgvColServerUserID = New Windows.Forms.DataGridViewTextBoxColumn
            With dgvColServerUserID
                .DataPropertyName = "om_user_id"
                .Name = "ServerUserID"
                .Visible = False
            End With
            dgvUsers.Columns.Add(dgvColServerUserID)


            ' Add username column
            Dim dgvColServerUserName = New Windows.Forms.DataGridViewTextBoxColumn
            With dgvColServerUserName
                .DataPropertyName = "om_user_name"
                .HeaderText = "Messenger User"
                .Name = "ServerUserName"
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                .ReadOnly = True
                .DefaultCellStyle.NullValue = "" ' Initially Blank Username column should not be null
            End With
            dgvUsers.Columns.Add(dgvColServerUserName)

            ' Add delete column
            Dim dgvColDelete = New Windows.Forms.DataGridViewImageColumn
            With dgvColDelete
                .Image = My.Resources.trash_16
                .Width = 50
                .HeaderText = ""
                .Name = "Delete"
            End With
            dgvUsers.Columns.Add(dgvColDelete)

            ' Add status column
            Dim dgvColStatus = New Windows.Forms.DataGridViewTextBoxColumn
            With dgvColStatus
                .DataPropertyName = "status_description"
                .Width = 100
                .HeaderText = "Status"
                .Name = "Status"
                .ReadOnly = True
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With
            dgvUsers.Columns.Add(dgvColStatus)

            ' Add Information column
            Dim dgvColInformation = New Windows.Forms.DataGridViewImageColumn
            With dgvColInformation
                .Image = My.Resources.blank_16
                .Width = 50
                .HeaderText = ""
                .Name = "Information"
            End With
            dgvUsers.Columns.Add(dgvColInformation)

            ' Add Error message column
            Dim dgvColErrorMessage = New Windows.Forms.DataGridViewImageColumn
            With dgvColErrorMessage
                .DataPropertyName = "error_message"
                .Visible = False
                .HeaderText = ""
                .Name = "ErrorMessage"
            End With
            dgvUsers.Columns.Add(dgvColErrorMessage)

            dgvUsers.AutoGenerateColumns = False
            dgvUsers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
            dgvUsers.ColumnHeadersHeight = 31

            dgvUsers.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function


    ''' <summary>
    ''' Keeps only stored users whose om_user_id still exists in the plug-in host. For example, with
    ''' host IDs 3 and 7 the filter becomes "om_user_id in (3,7)". When no row matches, Clone gives
    ''' an empty table with the same columns, so later code can still bind and add rows.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            AddColumns()

            Dim rsUser = New DB.SQLite.RSUser
            Dim dt = rsUser.GetUserList(_remoteServerID)

            If _usersInfo.Count > 0 AndAlso dt.Rows.Count > 0 Then
                Dim usersIDWithComma = String.Join(",", _usersInfo.Where(Function(u) u.UserID > 0).Select(Function(u) u.UserID).ToArray)
                Dim rs As DataRow()
                Dim filter = String.Format("om_user_id in ({0})", usersIDWithComma)
                rs = dt.Select(filter)
                If rs.Any Then
                    dt = rs.CopyToDataTable
                Else
                    dt = dt.Clone
                End If
            End If

            If dt.Rows.Count > 0 Then

                ' Replace Id with UserName
                For Each dr As DataRow In dt.Rows
                    ' Fills the display column from the host list, so names follow the host rather
                    ' than whatever text was stored.
                    dr("om_user_name") = _usersInfo.Where(Function(u) u.UserID = dr("om_user_id")).Select(Function(u) u.DisplayName).FirstOrDefault
                Next
            End If

            dgvUsers.Columns("ServerUserID").Visible = False

            ' Sorts by status and then name. ToTable creates a new table in that order and binds
            ' it, so grid row n is DataTable row n; the Delete and Save handlers depend on this.
            dt.DefaultView.Sort = " status_description asc, om_user_name asc"

            dgvUsers.AllowUserToAddRows = False
            dgvUsers.DataSource = dt.DefaultView.ToTable

            ResetInfoColumn()

            txtRSServerIP.Focus()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' DBNull error messages become empty strings, so the string checks in UpdateInfoCell and the
    ''' tooltip handler treat them as "no error".
    ''' </summary>
    Private Sub ResetInfoColumn()
        Try
            For r As Int16 = 0 To dgvUsers.RowCount - 1
                If IsDBNull(dgvUsers.Rows(r).Cells("ErrorMessage").Value) Then dgvUsers.Rows(r).Cells("ErrorMessage").Value = String.Empty
                UpdateInfoCell(dgvUsers.Rows(r))
            Next r
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub UpdateInfoCell(row As DataGridViewRow)
        UpdateInfoCell(row, False)
    End Sub

    ''' <summary>
    ''' An error message takes priority and shows the info icon. Otherwise tick chooses between the
    ''' tick icon and a blank image.
    ''' </summary>
    Private Sub UpdateInfoCell(row As DataGridViewRow, tick As Boolean)
        Try
            If Not String.IsNullOrEmpty(row.Cells("ErrorMessage").Value) Then
                row.Cells("Information").Value = My.Resources.info_20
            Else
                If tick Then
                    row.Cells("Information").Value = My.Resources.tick_16
                Else
                    row.Cells("Information").Value = My.Resources.blank_16
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' om_user_id comes from TBox.Tag, which AssignSelectedUser sets for the picked name and any
    ''' change of the text clears; a name typed in full is looked up by its text.
    ''' </summary>
    Private Sub AddNewRow(dt As DataTable)
        Try
            Dim dr As DataRow = dt.NewRow
            ' Add New User
            Dim pickedID As Object = txtUser.TBox.Tag
            If pickedID Is Nothing Then
                ' If no host user has exactly this display name, FirstOrDefault yields 0. Save
                ' skips rows with om_user_id 0, so such a row is shown but never stored.
                pickedID = _usersInfo.Where(Function(u) u.DisplayName.Equals(txtUser.TBox.Text)).Select(Function(u) u.UserID).FirstOrDefault
            End If
            dr("om_user_id") = pickedID
            dr("om_user_name") = txtUser.TBox.Text
            dr("error_message") = String.Empty
            ' New rows start as Pending with an empty error, so their info cell stays blank until
            ' a later load brings back a status.
            dr("status_description") = "Pending"
            dt.Rows.Add(dr)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the row to the table already bound to the grid and rebinds it, so the new row appears
    ''' without reloading from the database.
    ''' </summary>
    Private Sub AddNewRow()
        Try
            Dim dt As DataTable = CType(dgvUsers.DataSource, DataTable)
            AddNewRow(dt)
            dgvUsers.DataSource = dt
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub ClearError()
        Try
            errP.SetError(txtRSServerIP, "")
            errP.SetError(txtRSIdentificationName, "")
            errP.SetError(txtRSAccessKey, "")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each of the three fields is checked even after a failure, so every empty one gets its own
    ''' error mark. Because the checks run in order, focus ends on the last empty field checked:
    ''' access key, then name, then address.
    ''' </summary>
    Private Function IsValidRSInputValues() As Boolean
        IsValidRSInputValues = True
        If Trim(txtRSServerIP.Text).Length = 0 Then
            errP.SetError(txtRSServerIP, "Required!")
            txtRSServerIP.Focus()
            IsValidRSInputValues = False
        Else
            errP.SetError(txtRSServerIP, "")
        End If

        If Trim(txtRSIdentificationName.Text).Length = 0 Then
            errP.SetError(txtRSIdentificationName, "Required!")
            txtRSIdentificationName.Focus()
            IsValidRSInputValues = False
        Else
            errP.SetError(txtRSIdentificationName, "")
        End If

        If Trim(txtRSAccessKey.Text).Length = 0 Then
            errP.SetError(txtRSAccessKey, "Required!")
            txtRSAccessKey.Focus()
            IsValidRSInputValues = False
        Else
            errP.SetError(txtRSAccessKey, "")
        End If
    End Function

    Private Sub dgvUsers_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUsers.CellContentClick
        Try
            Dim senderGrid = DirectCast(sender, DataGridView)
            ' A click on the header row (index -1) is ignored.
            If e.RowIndex >= 0 Then
                Dim dgvColumnName = senderGrid.Columns(e.ColumnIndex).Name
                Select Case dgvColumnName
                    Case "Delete"
                        ' The row leaves the bound DataTable (the grid follows), so Save no longer
                        ' shares that user; its index in dt matches the grid row (see Save).
                        CType(senderGrid.DataSource, DataTable).Rows.RemoveAt(e.RowIndex)
                End Select
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tooltip on the Information cell is set only when the hidden ErrorMessage cell holds
    ''' text; rows without an error keep no tooltip.
    ''' </summary>
    Private Sub dgvUsers_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUsers.CellMouseEnter
        Try
            If e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then Exit Sub

            Dim senderGrid = DirectCast(sender, DataGridView)

            If senderGrid.Columns(e.ColumnIndex).Name = "Information" Then
                Dim senderCell = senderGrid.Rows(e.RowIndex).Cells("Information")
                Dim val As String = senderGrid.Rows(e.RowIndex).Cells("ErrorMessage").Value.ToString
                If Not String.IsNullOrEmpty(val) Then
                    senderCell.ToolTipText = val
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

#Region "OM Users Search Grid"

    ''' <summary>
    ''' TtextChanged leaves when the search grid has no columns, so this single fill-width,
    ''' read-only column must exist before any search can show results.
    ''' </summary>
    Private Sub InitiateSearchGrid()
        Try
            ''Add empty column to empty grid

            dgvSearchUsers.AllowUserToAddRows = False
            Dim empty As New DataGridViewTextBoxColumn
            empty.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            empty.ReadOnly = True
            empty.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            dgvSearchUsers.Columns.Insert(0, empty)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any edit, whether typed or set by AssignSelectedUser, clears the picked UserID first. A
    ''' stale ID therefore cannot outlive a change of the name.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs)
        txtUser.TBox.Tag = Nothing
        TtextChanged(txtUser.TBox.Text.Trim)
    End Sub

    ''' <summary>
    ''' Only the text after the last ";" is searched; for example "Ann; bo" searches "bo". Users
    ''' already in the shared grid are left out. A name matches when it starts with the term in any
    ''' case, or when the term begins a later word. For example, "jo" finds "Mary Jones" because "
    ''' JO" occurs in "MARY JONES".
    ''' </summary>
    Private Sub TtextChanged(searchVal As String)
        Try
            Dim numRows As Integer = 0

            searchVal = Trim(searchVal)
            If searchVal.IndexOf(";") > -1 Then
                Dim startIndex As Int16 = searchVal.LastIndexOf(";")
                searchVal = Trim(searchVal.Substring(startIndex + 1))
            End If

            ' An empty term hides and clears the popup instead of listing every user.
            If (String.IsNullOrEmpty(searchVal)) Then
                dgvSearchUsers.Rows.Clear()
                dgvSearchUsers.Visible = False
                Exit Sub
            End If

            If dgvSearchUsers.ColumnCount = 0 Then
                Exit Sub
            End If

            Dim searchText As String
            searchText = " " + UCase(searchVal)

            Dim dt As DataTable = CType(dgvUsers.DataSource, DataTable)
            ' UserIDs already in the bound table, including unsaved Pending rows, so a user cannot
            ' be suggested twice.
            Dim accepted As List(Of Long) = (From u In dt.AsEnumerable
                                             Where u.RowState <> DataRowState.Deleted
                                             Select u.Field(Of Long)("om_user_id")).ToList

            Dim omUsers As IEnumerable(Of Plugin.UserInfo)
            omUsers = From c In _usersInfo Where Not accepted.Contains(c.UserID) AndAlso (c.DisplayName.StartsWith(searchVal, StringComparison.OrdinalIgnoreCase) OrElse UCase(c.DisplayName).Contains(searchText)) Select c Order By c.DisplayName

            dgvSearchUsers.AllowUserToAddRows = False

            dgvSearchUsers.Rows.Clear()
            numRows = dgvSearchUsers.RowCount
            For Each u As Plugin.UserInfo In omUsers
                Dim row As String() = New String() {u.DisplayName}
                dgvSearchUsers.Rows.Add(row)
                Dim prefFont As Font = _searchRowFont

                dgvSearchUsers.Rows.Item(numRows).Height = 20
                dgvSearchUsers.Item(0, numRows).ReadOnly = True
                dgvSearchUsers.Item(0, numRows).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvSearchUsers.Item(0, numRows).Style.Font = prefFont
                ' The cell Tag carries the UserID that AssignSelectedUser copies to the text box
                ' and AddNewRow stores.
                dgvSearchUsers.Item(0, numRows).Tag = u.UserID
                numRows = numRows + 1
            Next

            If dgvSearchUsers.RowCount > 0 Then
                dgvSearchUsers.Visible = True
            Else
                dgvSearchUsers.Visible = False
            End If

            ' Places the popup below the add-user panel at the width of the search box. Height is
            ' 25 pixels per row up to four rows; for example, 3 rows give 75. Five or more rows
            ' are capped at 110 and scroll.
            If dgvSearchUsers.RowCount > 0 Then
                Dim _pointstart As Point = txtUser.PointToScreen(txtUser.Location)
                dgvSearchUsers.Location = New Point(txtUser.Location.X + 2, PnlAddUser.Location.Y + 32)
                dgvSearchUsers.Width = txtUser.Width - 5

                If dgvSearchUsers.RowCount < 5 Then
                    dgvSearchUsers.Height = dgvSearchUsers.RowCount * 25
                Else
                    dgvSearchUsers.Height = 110
                End If

                ' The first match is preselected, so Enter in the text box picks it without using
                ' the arrow keys.
                dgvSearchUsers.Item(0, 0).Selected = True
                dgvSearchUsers.BringToFront()
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub TextBox_KeyPress(sender As Object, e As PreviewKeyDownEventArgs)
        Try

            ' Down moves the selection into the popup and gives it focus, but only when there are
            ' at least two rows. If the popup already has focus, its own KeyDown handler deals
            ' with the key.
            If e.KeyCode = Keys.Down Then

                If Not dgvSearchUsers.Visible OrElse dgvSearchUsers.Focused Then Exit Sub

                If dgvSearchUsers.Rows.Count < 2 Then
                    Exit Sub
                End If

                If dgvSearchUsers.CurrentRow.Index < (dgvSearchUsers.Rows.Count - 1) Then
                    dgvSearchUsers.Item(0, dgvSearchUsers.CurrentCell.RowIndex + 1).Selected = True
                    dgvSearchUsers.Focus()
                End If

            ElseIf e.KeyCode = Keys.Enter Then
                If dgvSearchUsers.Visible Then
                    AssignSelectedUser(dgvSearchUsers.Item(0, dgvSearchUsers.CurrentRow.Index))
                    dgvSearchUsers.Visible = False
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter or Tab accepts the highlighted row and SuppressKeyPress keeps the key from acting
    ''' further. Up and Down are handled here only when there are more than two rows, and the key is
    ''' suppressed then.
    ''' </summary>
    Private Sub dgvSearchUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvSearchUsers.KeyDown
        Try

            Select Case e.KeyCode
                Case Keys.Enter, Keys.Tab
                    AssignSelectedUser(dgvSearchUsers.Item(0, dgvSearchUsers.CurrentCell.RowIndex))
                    dgvSearchUsers.Visible = False
                    e.SuppressKeyPress = True
                Case Keys.Up
                    If dgvSearchUsers.Rows.Count > 2 Then
                        If dgvSearchUsers.CurrentRow.Index - 1 >= 0 Then
                            dgvSearchUsers.Item(0, dgvSearchUsers.CurrentCell.RowIndex - 1).Selected = True
                            dgvSearchUsers.Focus()
                        End If
                        e.SuppressKeyPress = True
                    End If
                Case Keys.Down
                    If dgvSearchUsers.Rows.Count > 2 Then
                        If dgvSearchUsers.CurrentRow.Index < (dgvSearchUsers.Rows.Count - 1) Then
                            dgvSearchUsers.Item(0, dgvSearchUsers.CurrentCell.RowIndex + 1).Selected = True
                            dgvSearchUsers.Focus()
                        End If
                        e.SuppressKeyPress = True
                    End If

            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A mouse click on any data row picks it, just as Enter does.
    ''' </summary>
    Private Sub dgvSearchUsers_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvSearchUsers.CellMouseClick
        Try

            If e.RowIndex < dgvSearchUsers.RowCount Then
                AssignSelectedUser(dgvSearchUsers.Item(0, e.RowIndex))
                dgvSearchUsers.Visible = False
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


    'This method assigns the selected value from datagridview user search grid to the search textbox
    Private Sub AssignSelectedUser(dgvCell As DataGridViewCell)

        Try
            ' The Tag carries the UserID that AddNewRow later stores as om_user_id. It is set after
            ' the text, whose change clears it.
            txtUser.TBox.Text = dgvCell.Value
            txtUser.TBox.Tag = dgvCell.Tag
            txtUser.TBox.SelectionStart = txtUser.TBox.Text.Length
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paints everything except the text, draws the text itself, then sets Handled so the default
    ''' text is not drawn over it.
    ''' </summary>
    Private Sub dgvSearchUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvSearchUsers.CellPainting
        Try
            e.Paint(e.CellBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
            RenderCellText(e, dgvSearchUsers)
            e.Handled = True
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Text is drawn with the 9-point font at a 4,3 offset inside the cell: white on selected cells
    ''' so it shows on the highlight, black otherwise.
    ''' </summary>
    Private Sub RenderCellText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Try
            Dim mTextMember As String

            mTextMember = e.FormattedValue.ToString
            Dim cnt As New Integer
            cnt = mTextMember.Length


            Dim pt As New Point(e.CellBounds.X + 4, e.CellBounds.Y + 3)
            Dim prefFont As Font = _searchPaintFont
            Dim IsSelected As Boolean

            IsSelected = dgv(e.ColumnIndex, e.RowIndex).Selected
            If IsSelected = True Then

                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString, prefFont, pt, Color.White)
            Else
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString, prefFont, pt, Color.Black)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The typed name must match a host display name exactly, case included. Any other text is
    ''' refused with a message, so only known users reach AddNewRow.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Try


            If txtUser.TBox.Text.Trim.Equals("") Then
                Exit Sub
            End If

            Dim txtSearchUser As IEnumerable(Of String)
            txtSearchUser = From c In _usersInfo Where c.DisplayName.Equals(txtUser.TBox.Text) Select c.DisplayName

            If txtSearchUser.Count = 0 Then
                MessageBox.Show("User does not Exists!", "Remote Output Messenger")
                txtUser.TBox.Focus()
                Exit Sub
            End If

            AddNewRow()

            ' Clearing the text also clears the picked ID, because the TextChanged handler runs
            ' again.
            txtUser.TBox.Clear()
            txtUser.TBox.Focus()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

#Region "Related Server Grid"
    ''' <summary>
    ''' Rebuilds the columns for users that the plug-in host already links to this server. The
    ''' Department combo binds GroupID to the host's group list and shows GroupName; an empty cell
    ''' defaults to 0.
    ''' </summary>
    Private Sub AddRSColumns()
        Try
            ' Get imported users from om client plugin
            Dim plugUsers As New List(Of Plugin.UserInfo)
            plugUsers = ModCommon.PLUGIN_HOST.GetUsers.OrderBy(Function(u) u.DisplayName).ToList
            plugUsers.Insert(0, New Plugin.UserInfo With {.UserID = 0, .DisplayName = "-- Select --"})

            ' Get available Groups
            Dim groupList As New List(Of Plugin.GroupInfo)
            groupList = ModCommon.PLUGIN_HOST.GetGroups.OrderBy(Function(g) g.GroupName).ToList

            dgvRSUsers.Columns.Clear()

            ' Add accept checkbox column
            Dim dgvColAccept = New Windows.Forms.DataGridViewCheckBoxColumn
            With dgvColAccept
                .DataPropertyName = "IsActive"
                .Name = "Accept"
                .HeaderText = "Accept"
                .Visible = True
                .Width = 50
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            dgvRSUsers.Columns.Add(dgvColAccept)


            ' Add username(non editable) column
            Dim dgvColLoginName = New Windows.Forms.DataGridViewTextBoxColumn
            With dgvColLoginName
                .DataPropertyName = "LoginName"
                .HeaderText = "Login Name"
                .Name = "LoginName"
                .ReadOnly = True
                .Width = 170
                .SortMode = DataGridViewColumnSortMode.Automatic
            End With
            dgvRSUsers.Columns.Add(dgvColLoginName)

            ' Add display name (editable) column
            Dim dgvColDisplayName = New Windows.Forms.DataGridViewTextBoxColumn
            With dgvColDisplayName
                .DataPropertyName = "DisplayName"
                .HeaderText = "Display Name"
                .Name = "DisplayName"
                .Width = 170
                .ReadOnly = False
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            dgvRSUsers.Columns.Add(dgvColDisplayName)

            ' Add department (editable) column
            Dim dgvColDepartment = New Windows.Forms.DataGridViewComboBoxColumn
            With dgvColDepartment
                .DataPropertyName = "GroupID"
                .HeaderText = "Department"
                .Name = "Department"
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                .FlatStyle = FlatStyle.Flat
                .ValueMember = "GroupID"
                .DisplayMember = "GroupName"
                .DataSource = groupList
                .DefaultCellStyle.NullValue = 0
            End With
            dgvRSUsers.Columns.Add(dgvColDepartment)

            dgvRSUsers.AutoGenerateColumns = False
            dgvRSUsers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
            dgvRSUsers.ColumnHeadersHeight = 31

            dgvRSUsers.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The grid is bound straight to the host's UserInfo array, so edits in the grid change those
    ''' objects, and Save hands the same array back to UpdateUsers.
    ''' </summary>
    Private Sub LoadRSGrid()
        Try
            AddRSColumns()

            dgvRSUsers.AllowUserToAddRows = False

            Dim arrUserInfo As Plugin.UserInfo() = ModCommon.PLUGIN_HOST.GetUsersByRemoteServerID(_remoteServerID)

            dgvRSUsers.DataSource = arrUserInfo

            ' With no linked users the second tab is removed. It is added back only when exactly
            ' one tab remains, that is, after an earlier removal, so it is never added twice.
            If arrUserInfo.Count = 0 Then
                tabUsers.TabPages.Remove(TabPage2)
            ElseIf tabUsers.TabPages.Count = 1 Then
                tabUsers.TabPages.Add(TabPage2)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shades the read-only LoginName column so it looks different from the editable ones.
    ''' </summary>
    Private Sub dgvRSUsers_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgvRSUsers.CellFormatting
        Try
            Dim columnName = sender.Columns(e.ColumnIndex).Name
            If columnName = "LoginName" Then
                e.CellStyle.BackColor = Color.FromKnownColor(KnownColor.ControlLight)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region

#End Region

#Region "Button Click Events"

    Private Sub lblRSBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblRSBack.Click
        Try
            CloseMe()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub btnRSCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRSCancel.Click
        Try
            CloseMe()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is saved unless all three server fields are filled. The button is disabled while
    ''' saving and re-enabled in Finally.
    ''' </summary>
    Private Sub btnRSSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRSSave.Click

        If Not IsValidRSInputValues() Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        btnRSSave.Enabled = False

        Dim duplicateRec As Boolean
        Dim saveFailed As Boolean

        Try
            Dim objRS As New DB.SQLite.RSServer
            Dim isNew As Boolean = _remoteServerID = 0

            ' For an existing server the same ID comes back. For a new one, the returned ID
            ' replaces 0 so the users below are stored under it.
            _remoteServerID = objRS.AddServer(_remoteServerID, txtRSServerIP.Text, txtRSIdentificationName.Text, txtRSAccessKey.Text, isNew, False)
            If isNew Then
                ' Assume yourself owner of remote server when you create remote server entry
                _isOwner = True
            End If

            ' Save users in RS
            Dim dt = CType(dgvUsers.DataSource, DataTable)

            Dim objRSUser = New DB.SQLite.RSUser

            ' Repaints every row in alternating white and light grey, which also clears red marks
            ' left by an earlier failed save.
            For r As Int16 = 0 To dgvUsers.Rows.Count - 1
                If r Mod 2 = 0 Then
                    dgvUsers.Rows(r).DefaultCellStyle.BackColor = Color.White
                Else
                    dgvUsers.Rows(r).DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            ' A user that appears more than once in the table is marked red on every row where it
            ' appears; for example, two rows with om_user_id 7 both turn red. The save then stops
            ' before any user is written. Row indexes match because the grid is bound to this
            ' table in the same order.
            For Each dr As DataRow In dt.Rows
                If dr("om_user_id") = 0 Then Continue For
                Dim dataRows As DataRow() = Nothing ' copy to tmp var
                Dim filter = String.Format("{0} > 0 and {0}={1}", "om_user_id", dr("om_user_id"))
                dataRows = dt.Select(filter).ToArray

                If Not dataRows Is Nothing AndAlso dataRows.Count > 1 Then
                    For Each tmp In dataRows
                        Dim rowIndx As Int16 = dt.Rows.IndexOf(tmp)
                        dgvUsers.Rows(rowIndx).DefaultCellStyle.BackColor = Color.Red
                        duplicateRec = True
                    Next
                End If
            Next

            If duplicateRec Then Exit Sub

            Dim dgvUsr As DB.SQLite.RSUserArgs
            Dim dgvUsrCol As New List(Of DB.SQLite.RSUserArgs)
            ' Builds one record per real user (ID above 0), each active, with status None and a
            ' new access key from GetNewGuid on every save. The whole list is then passed to
            ' AddUsers in one call.
            For Each dr As DataRow In dt.Rows
                If dr("om_user_id") = 0 Then Continue For
                If IsDBNull(dr("error_message")) Then dr("error_message") = String.Empty

                dgvUsr = New DB.SQLite.RSUserArgs
                dgvUsr.OMUserID = dr("om_user_id")
                dgvUsr.RemoteServerID = _remoteServerID
                dgvUsr.AccessKey = GetNewGuid()
                dgvUsr.IsActive = True
                dgvUsr.Status = Packet.ItemInfo.StatusType.None

                dgvUsrCol.Add(dgvUsr)
            Next
            objRSUser.AddUsers(_remoteServerID, dgvUsrCol)

            ' Import Remote Server Shared User to OM Plugin
            Dim plugUserArgs As Plugin.UserInfo() = DirectCast(dgvRSUsers.DataSource, Plugin.UserInfo())
            If Not plugUserArgs Is Nothing AndAlso plugUserArgs.Count > 0 Then
                ' Save RS user to plugin host
                ModCommon.PLUGIN_HOST.UpdateUsers(plugUserArgs)
            End If

            ' A new server, a changed address or name, or a changed access key leads to a
            ' reconnect that receives both the new key and the key as loaded. Otherwise only the
            ' shared-user list has changed, and the server details are resent.
            If isNew OrElse Not isNew AndAlso (Not (txtRSServerIP.Text = txtRSServerIP.Tag AndAlso txtRSIdentificationName.Text = txtRSIdentificationName.Tag) OrElse txtRSAccessKey.Text <> txtRSAccessKey.Tag) Then
                ' Remote Server settings updated, reconnect to server
                PluginActions.ReConnectRemoteServer(_remoteServerID, txtRSAccessKey.Text, txtRSAccessKey.Tag, _isOwner)
            Else
                ' Only shared users is modified. Send shared user info to remote server
                PluginActions.SendRemoteServerDetails(_remoteServerID, _isOwner)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
            saveFailed = True
            MsgBox("Unable to save remote server settings.")
        Finally
            Me.Cursor = Cursors.Default
            btnRSSave.Enabled = True

            ' The form closes on every outcome except duplicates or an exception, which keep it
            ' open.
            If Not duplicateRec AndAlso Not saveFailed Then
                CloseMe()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Single close path used by Back, Cancel, Save and Delete. Closing triggers FormClosed, which
    ''' unhooks the event handlers.
    ''' </summary>
    Private Sub CloseMe()
        Try
            Me.Close()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#Region "Test User Account Details"
    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        TestAccount()
    End Sub

    Private Sub TestAccount()
        Try
            btnTestConnection.Enabled = False
            Dim ser = txtRSServerIP.Text.Split(":")
            Dim serverHost = ser(0)
            Dim serverPort As Integer = SERVER_PORT ' default server port
            If ser.Length > 1 Then serverPort = CInt(ser(1))
            Dim xmppClient As New XMPPClient
            xmppClient.ServerIP = serverHost
            xmppClient.ServerPort = serverPort
            xmppClient.RemoteIdentificationName = txtRSIdentificationName.Text
            xmppClient.RemoteAccessKey = txtRSAccessKey.Text
            ' Marks this as a test connection. The button stays disabled until a status or
            ' auth-error handler re-enables it.
            xmppClient.LoginType = "RST"
            xmppClient.IsAuthTestConnection = True
            AddHandler xmppClient.ServerStatusChange, AddressOf OnTestUserAccountStatusChange
            AddHandler xmppClient.OnAuthError, AddressOf OnAuthError
            ChangeStatus("Connecting...", Color.Black)
            xmppClient.Connect()
        Catch ex As Exception
            DebugLog.Write(ex)
            btnTestConnection.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Starts one test connection per stored user with a non-zero ID, using that row's server, name
    ''' and credentials. Each client carries its table row index in Args, and the row's info icon is
    ''' cleared first.
    ''' </summary>
    Private Sub TestUserAccounts()
        Try
            Dim dt As DataTable = CType(dgvUsers.DataSource, DataTable)

            For index As Int16 = 0 To dt.Rows.Count - 1
                Dim dr As DataRow = dt.Rows(index)
                If dr("om_user_id") = 0 Then Continue For
                dgvUsers.Rows(index).Cells("Information").Value = My.Resources.blank_16

                Dim xmppClient As New XMPPClient
                xmppClient.ServerIP = dr("server_ip").ToString
                xmppClient.RemoteIdentificationName = dr("identification_name").ToString
                xmppClient.ServerPort = SERVER_PORT
                xmppClient.Username = dr("username").ToString
                xmppClient.Password = dr("password").ToString
                xmppClient.Args = New String() {index}
                xmppClient.IsAuthTestConnection = True
                AddHandler xmppClient.ServerStatusChange, AddressOf OnTestUserAccountStatusChange
                AddHandler xmppClient.OnAuthError, AddressOf OnAuthError

                xmppClient.Connect()
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Function ConvertDBNull(ByVal val As String) As String
        If IsDBNull(val) Then val = String.Empty
        Return val
    End Function

    ''' <summary>
    ''' Intermediate states are ignored. The first final state unhooks both handlers, so each client
    ''' reports only once. The label update runs through BeginInvoke on the form's thread; an
    ''' authenticated state shows "Success" in black, and any other state shows the client's details
    ''' in red.
    ''' </summary>
    Private Sub OnTestUserAccountStatusChange(sender As Object, s As ConnectionState, details As String)
        Try
            Select Case s
                Case ConnectionState.Connecting, ConnectionState.Connected, ConnectionState.Authenticating, ConnectionState.Binded, ConnectionState.Securing
                    Exit Sub
            End Select

            Dim client As XMPPClient = DirectCast(sender, XMPPClient)

            RemoveHandler client.ServerStatusChange, AddressOf OnTestUserAccountStatusChange
            RemoveHandler client.OnAuthError, AddressOf OnAuthError

            Me.BeginInvoke(New MethodInvoker(Sub()

                                                 Select Case s
                                                     Case ConnectionState.Authenticated
                                                         details = "Success"
                                                 End Select

                                                 If s = ConnectionState.Authenticated Then
                                                     ChangeStatus(details, Color.Black)
                                                 Else
                                                     ChangeStatus(details, Color.Red)
                                                 End If
                                                 btnTestConnection.Enabled = True
                                             End Sub))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unhooks both handlers first, so a later status change from the same client does not
    ''' overwrite this message. Each SASL failure condition maps to its own message; not_permitted
    ''' shows the text sent by the server.
    ''' </summary>
    Private Sub OnAuthError(sender As Object, e As Node)
        Try
            Dim client As XMPPClient = DirectCast(sender, XMPPClient)
            RemoveHandler client.ServerStatusChange, AddressOf OnTestUserAccountStatusChange
            RemoveHandler client.OnAuthError, AddressOf OnAuthError

            Dim sf As protocol.stream.SASLFailure = TryCast(e, protocol.stream.SASLFailure)
            Dim errorMessage As String = String.Empty
            Select Case sf.Condition
                Case protocol.stream.SASLFailureType.conflict
                    errorMessage = "Signed in from another location!"
                Case protocol.stream.SASLFailureType.not_authorized
                    errorMessage = "Contact Server is not connected!"
                Case protocol.stream.SASLFailureType.resource_limit_exceeded
                    errorMessage = "User Limit Exceeded!"
                Case protocol.stream.SASLFailureType.not_permitted
                    errorMessage = sf.Value
                Case Else
                    errorMessage = "Authentication Failed!"
            End Select

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ChangeStatus(errorMessage, Color.Red)
                                                 btnTestConnection.Enabled = True
                                             End Sub))

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public, so code outside this form can also set the status text and colour.
    ''' </summary>
    Public Sub ChangeStatus(ByVal status As String, ByVal clr As Color)
        Try
            lblStatus.Text = status
            lblStatus.ForeColor = clr
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The refresh icons stay disabled until the RefreshServer event brings OnRefreshServer back.
    ''' The request key is the server ID and the access key joined by "^"; for server 12 this is
    ''' "12^" followed by the key.
    ''' </summary>
    Private Sub picRefresh_Click(sender As Object, e As EventArgs) Handles picRefresh.Click, picRefresh2.Click
        Try
            ToggleEnabledRefresh(False)
            PluginActions.RefreshRemoteServerDetails($"{_remoteServerID}^{txtRSAccessKey.Text}", _isOwner)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A disabled state shows the refresh image at 0.7 opacity. The second icon shares the same
    ''' image object.
    ''' </summary>
    Private Sub ToggleEnabledRefresh(val As Boolean)
        Try
            picRefresh.Enabled = val
            picRefresh2.Enabled = val

            picRefresh.Image = IIf(val, My.Resources.refresh_18, Func.ChangeOpacity(My.Resources.refresh_18, 0.7F))
            picRefresh2.Image = picRefresh.Image
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub


#End Region

#Region "Delete Remote Server"
    ''' <summary>
    ''' The link is disabled during the delete to stop a second click, and the dialog closes
    ''' afterwards whether or not a record was found.
    ''' </summary>
    Private Sub lnkDelete_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkDelete.LinkClicked
        Try
            If MsgBox("Are you sure to delete this remote server?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                lnkDelete.Enabled = False
                DeleteRemoteServer(_remoteServerID)
                lnkDelete.Enabled = True

                ' Close AddRemoteServer Dialog
                CloseMe()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the record is already gone, the method stops before either delete. Otherwise the local
    ''' row is removed first, then the host is told using the access key read beforehand, since that
    ''' key is no longer in the store after the local delete.
    ''' </summary>
    Private Sub DeleteRemoteServer(serverID As Long)
        Try ' check if item already deleted
            Dim rs As New DB.SQLite.RSServer
            Dim rsInfo As DB.SQLite.RSServerArgs = rs.GetServer(serverID)

            ' Item already deleted
            If rsInfo Is Nothing Then Exit Sub
            rs.DeleteServer(serverID)
            ' Delete from host server
            ModCommon.PLUGIN_HOST.DeleteRemoteServer(ModCommon.PLUGIN_ID, serverID, rsInfo.AccessKey)

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
#End Region


#End Region
End Class
