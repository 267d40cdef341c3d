' Configuration dialog that links messenger users from the plugin host to email and password
' logins in an editable grid, and chooses between the built-in cloud server and a self-hosted
' address. On load, the grid columns are built from the plugin's user list. Stored users are then
' read, decrypted and padded with blank rows, and the appear-offline and server settings are
' shown. Save refuses rows that repeat a user or email and marks them red; otherwise it replaces
' the stored users with the grid's selected rows, writes the settings and asks the plugin host to
' reconnect. Test Connection first opens an anonymous connection to the server, then tries each
' account, writing results into hidden error cells shown as icons and tooltips. A user ID of 0
' marks an unused row throughout.
Imports System.Drawing.Drawing2D
Imports BELREDOR.Desk.DB.SQLite
Imports BELREDOR.Plugin

Public Class DeskConfiguration

    Private _defaultColumnValues() As String = {"", "Username", "Password"} '0 = om_user_id, 1 = username, 2 = password
    ''' <summary>
    ''' Equals the number of columns AddColumns creates, so the paint and mouse-enter handlers do
    ''' nothing until the grid is fully built.
    ''' </summary>
    Private _columnCunt As Int16 = 6
    ''' <summary>
    ''' User IDs in the same order as the combo list, with the placeholder ID 0 first; it is filled
    ''' by AddColumns, so it must run before LoadGrid reads this array.
    ''' </summary>
    Private _omUsers() As Long

    Private Sub DeskConfiguration_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadGrid()
        LoadSettings()
    End Sub

    Private Sub DeskConfiguration_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub LoadSettings()
        Try
            Dim db As New DeskSettings
            ' The setting is stored as the text of a Boolean, and "False" is the fallback when no
            ' value exists yet.
            chkAppearOffline.Checked = CBool(db.GetSettingValue("appear_offline", CStr(False)))


            Dim server As String = ConfigOpt.GetOption("Server", "cp.service.example:8088")

            ' Element 0 is the host part; an empty server string still splits into one empty
            ' element, so indexing is safe, and the empty case is also caught by the first test
            ' below.
            Dim appData() As String = server.Split(":")

            ' A server whose host matches one of the default addresses counts as the cloud option,
            ' even if its port differs.
            If String.IsNullOrEmpty(server) OrElse DEFAULT_SERVER_IPS.Contains(appData(0)) Then
                rdoCloud.Checked = True
                txtSelfHostUrl.Text = String.Empty
            Else
                rdoSelfHosted.Checked = True
                txtSelfHostUrl.Text = server
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: columns, and with them _omUsers, must exist before the store call, and
    ''' rows must be bound before ResetInfoColumn can set icons on them.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            AddColumns()
            Dim db As New DeskUser
            db.DeleteUsserByOMUserID(_omUsers)

            Dim dt = db.GetUserList
            DecryptPassw(dt)
            AddNewRow(dt)
            dgvUsers.DataSource = dt
            ' Turning off the grid's own new-row line means the only blank rows are those from
            ' AddNewRow, which keeps grid row indexes equal to table row indexes.
            dgvUsers.AllowUserToAddRows = False

            ResetInfoColumn()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each non-empty Password value with its decrypted text in place. If DecryptStr
    ''' returns nothing, the stored value is kept as it is. An exception ends the loop and leaves
    ''' the remaining rows untouched.
    ''' </summary>
    Private Sub DecryptPassw(dt As DataTable)
        Try
            Dim sPasswd As String
            For Each r As DataRow In dt.Rows
                sPasswd = String.Empty
                If Not String.IsNullOrEmpty(r.Item("Password")) Then
                    sPasswd = DecryptStr(r.Item("Password"))
                    If String.IsNullOrEmpty(sPasswd) Then
                        sPasswd = r.Item("Password")
                    End If
                    r.Item("Password") = sPasswd
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts DBNull error messages to empty strings so the string checks in UpdateInfoCell and
    ''' the tooltip handler see text, then sets every row's icon without a tick.
    ''' </summary>
    Private Sub ResetInfoColumn()

        Try
            For i As Int16 = 0 To dgvUsers.RowCount - 1
                If IsDBNull(dgvUsers.Rows(i).Cells("ErrorMessage").Value) Then
                    dgvUsers.Rows(i).Cells("ErrorMessage").Value = String.Empty
                End If
                UpdateInfoCell(dgvUsers.Rows(i))
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub UpdateInfoCell(row As DataGridViewRow)
        UpdateInfoCell(row, False)
    End Sub

    ''' <summary>
    ''' An error message always wins and shows the info icon. The tick is shown only when the caller
    ''' asks for it, as after an account test; otherwise the cell is blank.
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
    ''' Builds the six grid columns and the user list for the combo column. The list is sorted by
    ''' display name with a placeholder of ID 0 on top, so 0 means that no messenger user is
    ''' selected.
    ''' </summary>
    Private Sub AddColumns()
        Try
            Dim omUsers() As BELREDOR.Plugin.UserInfo

            omUsers = PLUGIN_HOST.GetUsers()

            Dim lst = omUsers.OrderBy(Function(u As UserInfo) u.DisplayName).ToList
            lst.Insert(0, New BELREDOR.Plugin.UserInfo With {.UserID = 0,
                                                       .DisplayName = "-- Select --"})
            If Not lst Is Nothing Then
                _omUsers = lst.Select(Function(u) u.UserID).ToArray
            End If

            dgvUsers.SuspendLayout()
            dgvUsers.Columns.Clear()

            Dim comboBoxColumn As New DataGridViewComboBoxColumn
            comboBoxColumn.DataPropertyName = "om_user_id"
            comboBoxColumn.HeaderText = "Messenger User"
            comboBoxColumn.Name = "ServerUserID"
            comboBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            comboBoxColumn.FlatStyle = FlatStyle.Flat
            comboBoxColumn.ValueMember = "UserID"
            comboBoxColumn.DisplayMember = "DisplayName"
            comboBoxColumn.DataSource = lst

            ' A null combo value displays as ID 0, the placeholder, instead of an empty cell.
            comboBoxColumn.DefaultCellStyle.NullValue = 0
            dgvUsers.Columns.Add(comboBoxColumn)

            Dim textColum1 As New DataGridViewTextBoxColumn
            textColum1.DataPropertyName = "username"
            textColum1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            textColum1.HeaderText = "Email"
            textColum1.Name = "Username"
            textColum1.SortMode = DataGridViewColumnSortMode.NotSortable
            dgvUsers.Columns.Add(textColum1)

            Dim pwdColumn As New DataGridViewPasswordTextBoxColumn
            pwdColumn.DataPropertyName = "password"
            pwdColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            pwdColumn.HeaderText = "Password"
            pwdColumn.Name = "Password"
            pwdColumn.PasswordChar = "*"
            dgvUsers.Columns.Add(pwdColumn)

            dgvUsers.AllowUserToOrderColumns = False

            Dim removeIcon As New DataGridViewImageColumn()
            removeIcon.Image = My.Resources.delete_16
            removeIcon.Width = 50
            removeIcon.HeaderText = ""
            removeIcon.Name = "Delete"
            dgvUsers.Columns.Add(removeIcon)

            Dim infoIcon As New DataGridViewImageColumn()
            infoIcon.Image = Nothing
            infoIcon.Width = 50
            infoIcon.HeaderText = ""
            infoIcon.Name = "Information"
            dgvUsers.Columns.Add(infoIcon)

            ' This hidden column holds the error text bound to error_message; it is never shown
            ' directly, only through the Information icon and its tooltip.
            Dim errMsgCol As New DataGridViewImageColumn
            errMsgCol.DataPropertyName = "error_message"
            errMsgCol.Visible = False
            errMsgCol.HeaderText = ""
            errMsgCol.Name = "ErrorMessage"
            dgvUsers.Columns.Add(errMsgCol)

            dgvUsers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
            ' The header is doubled in height: the Paint handler draws a group caption in the top
            ' half and CellPainting draws the normal headers in the bottom half.
            dgvUsers.ColumnHeadersHeight = dgvUsers.ColumnHeadersHeight * 2
            dgvUsers.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

            dgvUsers.ResumeLayout()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pads the table to five rows, or adds a single row if it already has five or more. For
    ''' example, 2 stored users get 3 blank rows, and 7 users get 1.
    ''' </summary>
    Private Sub AddNewRow(dt As DataTable)

        Dim totalUser As Int16 = dt.Rows.Count
        Dim addRows As Int16 = 5 - totalUser
        If addRows <= 0 Then addRows = 1
        For i As Int16 = 1 To addRows
            Dim drData As DataRow
            drData = dt.NewRow()
            drData("om_user_id") = 0
            drData("username") = String.Empty
            drData("password") = String.Empty
            dt.Rows.Add(drData)
        Next
    End Sub

    ''' <summary>
    ''' Used while the grid is live, so it rebinds the table and refreshes icons for the new rows.
    ''' </summary>
    Private Sub AddNewRow()

        Dim dt As DataTable = DirectCast(dgvUsers.DataSource, DataTable)
        AddNewRow(dt)

        dgvUsers.DataSource = dt
        ResetInfoColumn()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Me.Cursor = Cursors.WaitCursor
        btnSave.Enabled = False
        Dim hasError As Boolean

        Try
            Dim dtUsers As DataTable = DirectCast(dgvUsers.DataSource, DataTable)

            Dim db As New DB.SQLite.DeskUser

            ' Restores alternating row colours first, which clears any red marks from an earlier
            ' failed save.
            For i As Int16 = 0 To dgvUsers.Rows.Count - 1
                If i Mod 2 = 0 Then
                    dgvUsers.Rows.Item(i).DefaultCellStyle.BackColor = Color.White
                Else
                    dgvUsers.Rows.Item(i).DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            ' Duplicate check. For each selected row, the filter finds every selected row with the
            ' same user ID or the same username; more than one match flags them all. For example,
            ' rows (5, "a") and (5, "b") both match the filter for user 5, so both turn red.
            For Each r As DataRow In dtUsers.Rows
                If r.Item("om_user_id") = 0 Then
                Else
                    Dim dr() As DataRow = Nothing
                    ' Single quotes are doubled so a username containing a quote stays a valid
                    ' filter literal.
                    Dim f As String = String.Format("{0} > 0 and ({0}={1} or {2}='{3}')", "om_user_id", r("om_user_id"), "username", r("username").ToString().Replace("'", "''"))
                    dr = dtUsers.Select(f).ToArray
                    If dr IsNot Nothing AndAlso dr.Count > 1 Then
                        For Each d As DataRow In dr
                            ' Assumes grid row n shows table row n, which holds because rows are
                            ' only appended and the grid cannot add its own.
                            Dim index As Int16 = dtUsers.Rows.IndexOf(d)
                            dgvUsers.Rows(index).DefaultCellStyle.BackColor = Color.Red
                            hasError = True
                        Next
                    End If
                End If
            Next

            ' Returning here still runs the Finally block; hasError keeps the dialog open so the
            ' user can correct the red rows.
            If hasError Then Return

            ' Every stored user is deleted and then rebuilt from the grid; rows with ID 0 are
            ' dropped and passwords are encrypted before storage.
            db.DeleteUsser()

            For Each r As DataRow In dtUsers.Rows
                If Not r.Item("om_user_id") = 0 Then
                    db.AddUser(r.Item("om_user_id"), r.Item("username"), EncryptStr(r.Item("password")), r.Item("error_message"))
                End If
            Next

            'save setting
            Dim ds As New DeskSettings
            ds.AddSetting("appear_offline", CStr(chkAppearOffline.Checked))

            ' The cloud choice always stores the default server; the self-hosted text is stored
            ' exactly as typed, so a missing port is not filled in here.
            Dim strServer As String = "cp.service.example:8088"
            If rdoSelfHosted.Checked Then
                strServer = txtSelfHostUrl.Text
            End If

            ConfigOpt.SetOption("Server", strServer)
            ConfigOpt.Store()
            ' Reconnects the plugin so the new server and accounts take effect.
            PLUGIN_HOST.ReConnect(PLUGIN_ID)

        Catch ex As Exception
            DebugLog.Write(ex)
            hasError = True
        Finally
            Me.Cursor = Cursors.Default
            btnSave.Enabled = True

            ' The duplicate check and an exception both set hasError, so the dialog closes with
            ' OK only after a complete save.
            If Not hasError Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Delete clears the row in place instead of removing it; resetting the user to 0 makes save
    ''' and test skip it, and the row count stays the same.
    ''' </summary>
    Private Sub dgvUsers_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUsers.CellContentClick
        Try
            Dim grd As DataGridView = DirectCast(sender, DataGridView)
            ' A row index of -1 is the header row.
            If e.RowIndex < 0 Then Return

            Dim colName As String = grd.Columns.Item(e.ColumnIndex).Name

            If colName = "Delete" Then
                ''clear
                ''reset infomation column
                grd.Rows.Item(e.RowIndex).Cells("ServerUserID").Value = 0
                grd.Rows.Item(e.RowIndex).Cells("Username").Value = String.Empty
                grd.Rows.Item(e.RowIndex).Cells("Password").Value = String.Empty
                grd.Rows.Item(e.RowIndex).Cells("ErrorMessage").Value = String.Empty
                UpdateInfoCell(grd.Rows.Item(e.RowIndex))
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the stored error text as the tooltip of the Information cell; only string values are
    ''' used, so other cell values are left without a tooltip.
    ''' </summary>
    Private Sub dgvUsers_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUsers.CellMouseEnter
        Dim errMsg As String

        Try
            If dgvUsers.Columns.Count < _columnCunt Then Return

            If e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then Return

            Dim grd As DataGridView = DirectCast(sender, DataGridView)

            If grd.Columns.Item(e.ColumnIndex).Name = "Information" Then
                Dim cell As DataGridViewCell = grd.Rows.Item(e.RowIndex).Cells("Information")
                Dim cellErrMsg As DataGridViewCell = grd.Rows.Item(e.RowIndex).Cells("ErrorMessage")

                If cellErrMsg.Value.GetType.Equals(GetType(String)) Then
                    errMsg = CStr(cellErrMsg.Value)
                    If Not String.IsNullOrEmpty(errMsg) Then cell.ToolTipText = errMsg
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Choosing a real user in the last row appends blank rows, so the grid always keeps a free row
    ''' at the end.
    ''' </summary>
    Private Sub dgvUsers_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUsers.CellValueChanged

        Try
            Dim grd As DataGridView = DirectCast(sender, DataGridView)

            If grd.Columns.Item(e.ColumnIndex).Name = "ServerUserID" AndAlso e.RowIndex = grd.RowCount - 1 Then
                If grd.Rows.Item(e.RowIndex).Cells("ServerUserID").Value > 0 Then
                    AddNewRow()
                End If
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears any password mask on the editing TextBox when the Username column is edited, so the
    ''' email is shown in plain text.
    ''' </summary>
    Private Sub dgvUsers_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles dgvUsers.EditingControlShowing
        Dim grd As DataGridView = DirectCast(sender, DataGridView)

        If grd.Columns(grd.CurrentCell.ColumnIndex).Name = "Username" Then
            Dim txt = TryCast(e.Control, TextBox)
            If txt IsNot Nothing AndAlso Not String.IsNullOrEmpty(txt.PasswordChar) Then
                txt.PasswordChar = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the host and port from the default server, or from the self-hosted text if given. For
    ''' example, "host:9000" connects to host on port 9000, and "host" alone keeps the default port.
    ''' The result arrives in OnTestServerStatusChange, which re-enables the button.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            btnTestConnection.Enabled = False

            Dim op As New AnonymousOperator
            AddHandler op.ServerStatusChange, AddressOf OnTestServerStatusChange

            Dim ipPort() As String = "cp.service.example:8088".Split(":")
            Dim ip As String = ipPort(0)
            Dim port As Int64 = ipPort(1)

            If rdoSelfHosted.Checked AndAlso Not String.IsNullOrEmpty(txtSelfHostUrl.Text) Then
                ipPort = txtSelfHostUrl.Text.Split(":")
                ip = ipPort(0)
                If ipPort.Length > 1 Then port = ipPort(1)
            End If

            op.Connect(ip, port)
        Catch ex As Exception
            ' No status callback can follow an exception, so the cursor and button are restored
            ' here.
            DebugLog.Write(ex)
            Me.Cursor = Cursors.Default
            btnTestConnection.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' The handler unhooks itself first, so only the first status change is handled. BeginInvoke
    ''' runs the UI work on the form's thread.
    ''' </summary>
    Private Sub OnTestServerStatusChange(sender As AnonymousOperator, socket As WinClientSocket, s As ConnectionState, details As String)
        Try
            RemoveHandler sender.ServerStatusChange, AddressOf OnTestServerStatusChange
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim info As New DeskInformation
                                                 Select Case s
                                                     Case ConnectionState.Open
                                                         ' The accounts are tested only after the server is
                                                         ' reached.
                                                         TestUserAccounts()
                                                     Case Else
                                                         MsgBox("Unable to connect server!", vbOKOnly + vbInformation, info.Title)
                                                 End Select

                                                 Me.Cursor = Cursors.Default
                                                 btnTestConnection.Enabled = True
                                             End Sub))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts one temporary connection per selected row. The row index i is handed to TempConnect,
    ''' and UpdateErrorMessageToRow later matches it against sender.Argument1, together with the
    ''' user ID, to find the row.
    ''' </summary>
    Private Sub TestUserAccounts()
        Try
            Dim dtUsers As DataTable = DirectCast(dgvUsers.DataSource, DataTable)

            For i As Int16 = 0 To dtUsers.Rows.Count - 1
                Dim r As DataRow = dtUsers.Rows(i)
                If r.Item("om_user_id") = 0 Then
                Else
                    dgvUsers.Rows(i).Cells("Information").Value = My.Resources.blank_16

                    Dim op As New AnonymousOperator
                    AddHandler op.ServerStatusChange, AddressOf OnTestUserAccountStatusChange

                    op.TempConnect(r.Item("om_user_id"), r.Item("username"), r.Item("password"), True, i)
                End If
            Next

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An Open state records nothing and keeps the handler for a later state. Fetching and every
    ''' other state write the details into the row, where an empty message gives a tick and any text
    ''' gives the info icon. The handler is removed after that first non-Open state.
    ''' </summary>
    Private Sub OnTestUserAccountStatusChange(sender As AnonymousOperator, socket As WinClientSocket, s As ConnectionState, details As String)

        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim info As New DeskInformation
                                                 Select Case s
                                                     Case ConnectionState.Open
                                                     Case ConnectionState.Fetching
                                                         If details Is Nothing Then details = String.Empty
                                                         UpdateErrorMessageToRow(sender, details)
                                                     Case Else
                                                         UpdateErrorMessageToRow(sender, details)
                                                 End Select
                                                 If Not s = ConnectionState.Open Then
                                                     RemoveHandler sender.ServerStatusChange, AddressOf OnTestUserAccountStatusChange
                                                 End If


                                             End Sub))
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Private Sub UpdateErrorMessageToRow(sender As AnonymousOperator, message As String)
        Try
            For i As Int16 = 0 To dgvUsers.RowCount - 1

                ' Matching both the user ID and the row index means a row whose user was changed
                ' during the test does not receive the result.
                If dgvUsers.Rows(i).Cells("ServerUserID").Value = sender.ServerUserID AndAlso sender.Argument1 = i Then
                    dgvUsers.Rows(i).Cells("ErrorMessage").Value = message
                    UpdateInfoCell(dgvUsers.Rows(i), True)
                End If
            Next
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws only the top half of the header so the group caption follows the new column widths.
    ''' </summary>
    Private Sub dgvUsers_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles dgvUsers.ColumnWidthChanged
        Dim rtheader As Rectangle = dgvUsers.DisplayRectangle
        rtheader.Height = dgvUsers.ColumnHeadersHeight / 2
        dgvUsers.Invalidate(rtheader)
    End Sub

    ''' <summary>
    ''' Scrolling moves the columns, so the caption area is invalidated for the same reason as a
    ''' width change.
    ''' </summary>
    Private Sub dgvUsers_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvUsers.Scroll
        Dim rtheader As Rectangle = dgvUsers.DisplayRectangle
        rtheader.Height = dgvUsers.ColumnHeadersHeight / 2
        dgvUsers.Invalidate(rtheader)
    End Sub

    ''' <summary>
    ''' Draws the group caption in the top half of the header, starting at the Username column. The
    ''' background spans the Username column plus every column from Password onward, and the text is
    ''' centred over Username and Password.
    ''' </summary>
    Private Sub dgvUsers_Paint(sender As Object, e As PaintEventArgs) Handles dgvUsers.Paint
        If dgvUsers.Columns.Count < _columnCunt Then Return

        Dim strHeader As String = "Output Desk Login Details"
        Dim ts As Size = MeasureString(strHeader)
        Dim w0ndPos As Int16
        Dim wLogin As Int16

        Dim beginHeaderPos As Int16 = dgvUsers.Columns("Username").Index
        Dim endHeaderpos As Int16 = dgvUsers.ColumnCount

        Dim r As Rectangle = dgvUsers.GetCellDisplayRectangle(beginHeaderPos, -1, True)

        For i As Int16 = 0 To endHeaderpos - 1
            Dim colName As String = dgvUsers.Columns(i).Name
            If colName = "ServerUserID" Then
                Continue For
            End If
            If colName = "Username" Then
                wLogin += dgvUsers.Columns(i).Width
                Continue For
            End If
            If colName = "Password" Then
                wLogin += dgvUsers.Columns(i).Width
                ' Password is counted in both sums: wLogin covers the caption's centring span and
                ' w0ndPos covers how far the background reaches.
                w0ndPos += dgvUsers.Columns(i).Width
                Continue For
            End If
            w0ndPos += dgvUsers.Columns(i).Width
        Next

        r.X += 1
        r.Y += 1
        r.Width += w0ndPos - 2
        r.Height = (r.Height / 2) - 2

        Using backBrush As New SolidBrush(dgvUsers.ColumnHeadersDefaultCellStyle.BackColor)
            e.Graphics.FillRectangle(backBrush, r)
        End Using
        Using verticalCenter As New StringFormat, foreBrush As New SolidBrush(dgvUsers.ColumnHeadersDefaultCellStyle.ForeColor)
        ' Centres the text over the two login columns. For example, Username 200 and Password 150
        ' with text 140 wide gives an offset of (350 - 140) / 2 = 105.
        r.X += (wLogin - ts.Width) / 2
        verticalCenter.LineAlignment = StringAlignment.Center
        e.Graphics.DrawString(strHeader, dgvUsers.ColumnHeadersDefaultCellStyle.Font, _
                              foreBrush, _
                              r, verticalCenter)
        End Using
    End Sub

    ''' <summary>
    ''' Header cells are painted only in their lower half, and Handled stops the default paint that
    ''' would cover the caption. For example, a 46-pixel header cell is drawn from 23 pixels down
    ''' with a height of 23.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        If e.RowIndex = -1 AndAlso e.ColumnIndex > -1 Then
            Dim r As Rectangle = e.CellBounds
            r.Y = r.Y + e.CellBounds.Height / 2
            r.Height = e.CellBounds.Height / 2
            e.PaintBackground(r, True)
            e.PaintContent(r)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Measures with the grid font and a wrap width of 495, rounding up to whole pixels. If
    ''' measuring fails, the function returns the default empty Size.
    ''' </summary>
    Private Function MeasureString(s As String) As Size
        Try
            Using g As Graphics = CreateGraphics()
                Dim staSize As SizeF = g.MeasureString(s, dgvUsers.Font, 495)
                Return New Size(CInt(Math.Ceiling(staSize.Width)), CInt(Math.Ceiling(staSize.Height)))
            End Using
        Catch ex As Exception

        End Try

    End Function

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        pnlAdvance.Visible = Not pnlAdvance.Visible
    End Sub

    ''' <summary>
    ''' Handles both radio buttons, so the address box is enabled exactly when self-hosted is
    ''' chosen.
    ''' </summary>
    Private Sub rdoSelfHosted_CheckedChanged(sender As Object, e As EventArgs) Handles rdoSelfHosted.CheckedChanged, rdoCloud.CheckedChanged
        txtSelfHostUrl.Enabled = rdoSelfHosted.Checked
    End Sub
End Class
