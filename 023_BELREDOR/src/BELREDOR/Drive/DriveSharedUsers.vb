' Runs a window for choosing who a drive file is shared with and with which role. On load it
' builds a candidate list of users and groups, or of room members when a room key is given. It
' then attaches its handlers and asks for the current sharing list. The reply arrives on the drive
' message event and is moved onto the UI thread. There it is matched against the candidates and
' bound to the shared-users grid as a DataTable. Typing in the add box filters the candidates into
' a suggestion grid, and _finalUsers and _finalDepartments mirror the grid's rows after each
' change so suggestions leave out anyone already listed; Save serializes the rows to JSON and
' sends them back with the file key.
Imports BELREDOR
Imports BELREDOR.Common
Imports OM.Packet
Imports BELREDOR.Common.Commands
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Drawing.Drawing2D
Namespace BELREDOR.Drive
Public Class DriveSharedUsers
    ''' <summary>
    ''' Candidates for sharing, filled by LoadUsers and searched by the suggestion box, Add and the
    ''' reply handler. UserId -1 marks the "All" entry, 0 marks a group whose group name is kept in
    ''' Department, and any other value is a real user.
    ''' </summary>
    Private _allUsers As List(Of LocalUser) = New List(Of LocalUser)
    Private _editIndex As Integer = -1
    Private _fileID As Long
    Private _fileKey As String
    Private _userKey As String
    ''' <summary>
    ''' An empty room key means plain file sharing. A non-empty one switches to room mode: it adds
    ''' the Owner role, loads room members instead of all users, hides Clear Users and keeps owners
    ''' and managers in the list.
    ''' </summary>
    Private _roomKey As String
    ''' <summary>
    ''' User ID of the file's creator; in room mode the reply handler adds this user as an owner
    ''' when missing, and painting locks that row.
    ''' </summary>
    Private _createdBy As Long
    ''' <summary>
    ''' Zero means names and users can be resolved locally through UserServices. Any other value
    ''' makes painting skip those lookups and makes the reply handler take the creator from the
    ''' candidate list.
    ''' </summary>
    Private _remoteServerID As Long
    ''' <summary>
    ''' IDs already in the grid (real users plus -1 for All), rebuilt by SetFinalUsers and read by
    ''' the suggestion filter to leave those entries out.
    ''' </summary>
    Private _finalUsers As List(Of Long)
    ''' <summary>
    ''' Group names already in the grid, rebuilt alongside _finalUsers; every group has UserId 0, so
    ''' groups are excluded by name instead of by ID.
    ''' </summary>
    Private _finalDepartments As List(Of String)
    ''' <summary>
    ''' Room members whose role is "O" or "A". It is filled only in room mode, where their rows lose
    ''' the delete image and they are added as owners when the reply leaves them out.
    ''' </summary>
    Private _roomManagers As List(Of Long)
    ''' <summary>
    ''' Font for suggestion rows, created once with the form so each search reuses the same
    ''' instance.
    ''' </summary>
    Private ReadOnly _suggestionFont As New Font("Segoe UI", 11, FontStyle.Regular)
    ' The blank that replaces the Delete image on rows that cannot be removed, shared so painting makes none.
    Private Shared ReadOnly _noDeleteImage As New Bitmap(1, 1)
    ''' <summary>
    ''' Only stores the arguments; nothing is loaded until the Load event, and the Save label's
    ''' visibility at that point decides between edit and view layouts.
    ''' </summary>
    Public Sub New(ByVal fID As Long, ByVal fKey As String, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal createdBy As Long = 0, Optional ByVal remoteServerID As Long = 0)
        Try
            InitializeComponent()
            _fileID = fID
            _fileKey = fKey
            _userKey = userKey
            _roomKey = roomKey
            _createdBy = createdBy
            _remoteServerID = remoteServerID
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Exposes the file ID passed to the constructor.
    ''' </summary>
    Public ReadOnly Property NoteID() As Long
        Get
            Return _fileID
        End Get
    End Property
    ''' <summary>
    ''' Role choices for both the add combo and the grid's Role column: Read ("R") and Read &amp;
    ''' Write ("W") in every case, and Owner ("O") only in room mode. Returns Nothing if building
    ''' the list throws.
    ''' </summary>
    Private Function GetRoles() As List(Of UserListItem)
        Try
            Dim ret As List(Of UserListItem) = New List(Of UserListItem)
            ret.Add(New UserListItem With {.RoleName = ChangeLanguageForText("Read"), .RoleValue = "R"})
            ret.Add(New UserListItem With {.RoleName = ChangeLanguageForText("Read & Write"), .RoleValue = "W"})
            If Not String.IsNullOrEmpty(_roomKey) Then
                ret.Add(New UserListItem With {.RoleName = ChangeLanguageForText("Owner"), .RoleValue = "O"})
            End If
            Return ret
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Filters the candidates for the suggestion grid, fills it with name, icon and ID per row, and
    ''' places it under the add box.
    ''' </summary>
    Private Sub TtextChanged(ByVal searchVal As String)
        Try
            searchVal = Trim(searchVal)
            ' Only the text after the last semicolon is searched, so "Ann; bo" looks for "bo".
            If (searchVal.IndexOf(";") > -1) Then
                Dim i As Int16 = searchVal.LastIndexOf(";")
                searchVal = Trim(searchVal.Substring(i + 1))
            End If
            Dim intCount As Int32 = 0
            ' An empty search hides the suggestions instead of listing everyone.
            If String.IsNullOrEmpty(searchVal) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Exit Sub
            End If
            ' The single suggestion column is inserted during Load; a text change before that
            ' finds no column and does nothing.
            If dgvUsers.ColumnCount = 0 Then
                Exit Sub
            End If
            ' The leading space lets the Contains test match the start of any later word: "bo"
            ' matches "Bob Lane" through StartsWith and "Ann Bolton" through " BO", but not
            ' "Abbot".
            Dim wordLook As String = " " & UCase(searchVal)
            ' These lists stay null until the shared-users reply has been loaded, so empty ones
            ' are created here for the filter.
            If _finalUsers Is Nothing Then
                _finalUsers = New List(Of Long)
            End If
            If _finalDepartments Is Nothing Then
                _finalDepartments = New List(Of String)
            End If
            ' Leaves out users and groups already in the grid, puts the highest Rank first and
            ' keeps at most 50; ties keep the name order LoadUsers gave them, since the LINQ
            ' ordering is stable.
            Dim olst = (From c In _allUsers Where (Not _finalUsers.Contains(c.UserId.ToString())) AndAlso Not _finalDepartments.Contains(c.Department) AndAlso (c.Name.StartsWith(searchVal, StringComparison.OrdinalIgnoreCase) OrElse UCase(c.Name).Contains(wordLook))).Select(Function(c) c).OrderByDescending(Function(c) c.Rank).Take(50).ToList
            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' With AllowUserToAddRows off and the rows cleared, the count starts at 0 and then
            ' tracks the index of each added row.
            intCount = dgvUsers.RowCount
            For Each pc In olst
                Dim row = New String() {pc.Name}
                dgvUsers.Rows.Add(row)

                Dim linkFont As Font = _suggestionFont
                dgvUsers.Rows(intCount).Height = 20
                dgvUsers(0, intCount).ReadOnly = True
                dgvUsers(0, intCount).Style.ForeColor = System.Drawing.Color.FromArgb(64, 108, 191)
                dgvUsers(0, intCount).Style.Font = linkFont
                ' The Tag carries the ID that AssignSelectedUser copies into the add box.
                CType(dgvUsers(0, intCount), PlainTextAndImageCell).Tag = pc.UserId
                ' Icon by kind: -1 gets the all-users icon, 0 (a group) the group icon, and a real
                ' user their photo cropped to a 21-pixel circle.
                Select Case pc.UserId
                    Case -1
                        CType(dgvUsers(0, intCount), PlainTextAndImageCell).Image = My.Resources.allusers_38
                    Case 0
                        CType(dgvUsers(0, intCount), PlainTextAndImageCell).Image = My.Resources.c_gc
                    Case Else
                        CType(dgvUsers(0, intCount), PlainTextAndImageCell).Image = BELREDOR.Common.Modcommon.CropToCircle(PLUGIN_HOST.GetUsersPhoto(pc.UserId, pc.Name), 21)
                End Select

                intCount += 1
            Next
            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If

            If dgvUsers.RowCount > 0 Then
                Me.txtUser.PointToScreen(txtUser.Location)
                dgvUsers.Location = New Point(txtUser.Location.X + 2, PnlAddUser.Location.Y + 32)

                dgvUsers.Width = (txtUser.Width - 5)
                ' Height grows by 25 per row for up to four rows (three rows give 75) and is fixed
                ' at 110 from five rows on.
                If dgvUsers.RowCount < 5 Then
                    dgvUsers.Height = (dgvUsers.RowCount * 25)
                Else
                    dgvUsers.Height = 110
                End If
                ' The first suggestion starts highlighted so Enter or Tab has a row to pick.
                dgvUsers.Item(0, 0).Selected = True
                ' Brought to front because the list is positioned over the controls below the add
                ' panel.
                dgvUsers.BringToFront()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Switches to view mode by hiding the add panel and the Save label; Load and AddColumns read
    ''' that label's visibility to choose the layout.
    ''' </summary>
    Public Sub HideAddOkbutton()
        PnlAddUser.Visible = False
        lblSaveUsers.Visible = False
    End Sub
    ''' <summary>
    ''' Restores edit mode by showing what HideAddOkbutton hid.
    ''' </summary>
    Public Sub ShowAddOkbutton()
        PnlAddUser.Visible = True
        lblSaveUsers.Visible = True
    End Sub
    ''' <summary>
    ''' Fills _allUsers. In room mode the candidates are the room's members read from OMDB, sorted
    ''' by name with Rank 0, plus an " All " entry with ID -1 at the top, and the managers are
    ''' recorded at the same time. Otherwise every user but the signed-in one is listed with their
    ''' Rank, and groups follow.
    ''' </summary>
    Private Sub LoadUsers()
        Try
            Dim loginUser As UserInfo = UserServices.GetCurrentUser()
            If Not String.IsNullOrEmpty(_roomKey) Then
                Dim roomUsersList As List(Of OMDB.DTO.ChatRoomUser) = OMDB.GetChatRoomUsersByKey(_roomKey)
                _roomManagers = (From u In roomUsersList Where u.Role = "O" OrElse u.Role = "A" Select u.ServerUserID).ToList()
                _allUsers = (From u In roomUsersList Select New LocalUser With {.Name = u.UserDisplayName, .UserId = u.ServerUserID, .Rank = 0}).OrderBy(Function(u) u.Name).ToList

                _allUsers.Insert(0, New LocalUser With {.Name = " All ", .UserId = -1, .Rank = 0})
            Else
                Dim userList As List(Of UserInfo) = UserServices.GetUserList()
                _allUsers = (From u In userList Where u.UserId <> loginUser.UserId Select New LocalUser With {.Name = u.Name, .UserId = u.UserId, .Rank = u.Rank}).OrderBy(Function(u) u.Name).ToList

            End If
            If String.IsNullOrEmpty(_roomKey) Then
                ' Built-in list names are left out so only real groups are offered.
                Dim exceptList = New String() {"Offline Users", "Offline UsersF", "Online UsersF", "Online Users", "Chat Rooms", "Chat RoomsF", "GroupsF"}
                ' Each group becomes a candidate with ID 0 and its name in Department. A group
                ' "Sales" with 4 users shows as "Sales (4)", which is the text later used for name
                ' lookups, while "Sales" is what gets saved.
                _allUsers.AddRange((From g In UserServices.GetGroupList Where Not exceptList.Contains(g.Groupname) Select New LocalUser With {.UserId = 0, .Name = IIf(g.UsersCount > 0, g.Groupname & " (" & g.UsersCount & ")", g.Groupname), .Department = g.Groupname}).ToList())
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the shared-users grid's columns, so it must run before the DataTable is bound,
    ''' because it clears whatever columns exist. In edit mode the columns are name, Role combo,
    ''' Delete image at index 2 and a hidden UserID; painting and the Delete click depend on that
    ''' index and those names. View mode has the name column and a read-only role label.
    ''' </summary>
    Private Sub AddColumns()
        Try
            dgvSharedUsers.Columns.Clear()
            dgvSharedUsers.Tag = "S"
            dgvSharedUsers.RowTemplate.Height = 46
            Dim textAndImageCellCol = New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Text)
            textAndImageCellCol.HeaderText = "User"
            textAndImageCellCol.Name = "UserName"
            textAndImageCellCol.Width = 310
            textAndImageCellCol.ReadOnly = True
            textAndImageCellCol.DefaultCellStyle.SelectionBackColor = Color.White
            textAndImageCellCol.DataPropertyName = "UserName"
            textAndImageCellCol.DefaultCellStyle.NullValue = ""
            dgvSharedUsers.Columns.Add(textAndImageCellCol)
            ' Without the Save label the name column is widened, since no Role combo or Delete
            ' column follows.
            If Not lblSaveUsers.Visible Then
                textAndImageCellCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                textAndImageCellCol.Width = 385
            End If
            If lblSaveUsers.Visible Then
                Dim rolesComboCol = New DataGridViewComboBoxColumn
                rolesComboCol.HeaderText = "Role"
                rolesComboCol.Name = "Role"
                rolesComboCol.DefaultCellStyle.SelectionBackColor = Color.White
                rolesComboCol.DefaultCellStyle.Font = cboRole.Font
                rolesComboCol.DefaultCellStyle.Padding = New Padding(0, 10, 4, 10)
                rolesComboCol.DataPropertyName = "Role"
                If lblSaveUsers.Visible Then
                    rolesComboCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
                rolesComboCol.FlatStyle = FlatStyle.Flat
                rolesComboCol.ValueMember = "RoleValue"
                rolesComboCol.DisplayMember = "RoleName"
                ' Role cells store the code "R", "W" or "O" and show its label, through RoleValue
                ' and RoleName.
                rolesComboCol.DataSource = GetRoles()
                dgvSharedUsers.Columns.Add(rolesComboCol)
                dgvSharedUsers.AllowUserToResizeColumns = False
                Dim deleteCol = New DataGridViewImageColumn
                deleteCol.Image = My.Resources.clear
                deleteCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                deleteCol.Width = 50
                deleteCol.HeaderText = ""
                deleteCol.DefaultCellStyle.SelectionBackColor = Color.White
                deleteCol.Name = "Delete"
                dgvSharedUsers.Columns.Add(deleteCol)

                ' The hidden UserID column lets painting read each row's ID by column name.
                Dim idCol = New DataGridViewTextBoxColumn
                idCol.Name = "UserID"
                idCol.DataPropertyName = "UserID"
                idCol.Visible = False
                dgvSharedUsers.Columns.Add(idCol)
            Else
                Dim textAndImageCellCol1 = New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Text)
                textAndImageCellCol1.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                textAndImageCellCol1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                textAndImageCellCol1.HeaderText = ""
                textAndImageCellCol1.ReadOnly = True
                textAndImageCellCol1.DataPropertyName = "Role"
                textAndImageCellCol1.DefaultCellStyle.SelectionBackColor = Color.White
                textAndImageCellCol1.Name = "RoleLabel"
                textAndImageCellCol1.DefaultCellStyle.NullValue = ""
                dgvSharedUsers.Columns.Add(textAndImageCellCol1)

            End If
            dgvSharedUsers.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
            dgvSharedUsers.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a role code to its localized label; any code other than "O" or "W", null included,
    ''' reads as Read.
    ''' </summary>
    Private Function GetRoleName(ByVal role As String) As String
        Select Case role
            Case "O"
                Return ChangeLanguageForText("Owner")
            Case "W"
                Return ChangeLanguageForText("Write")
            Case Else
                Return ChangeLanguageForText("Read")
        End Select

    End Function
    ''' <summary>
    ''' Builds one row from the add box and the role combo and appends it to the given table.
    ''' </summary>
    Private Sub AddNewRow(ByVal dt As DataTable)
        Try
            Dim dr As DataRow = dt.NewRow
            ' The ID comes from the Tag set when a suggestion was picked; a name typed in full is
            ' looked up by its text.
            Dim pickedID As Object = txtUser.TBox.Tag
            If pickedID Is Nothing Then
                ' A name that matches no candidate gives the default 0, the same ID groups carry.
                pickedID = (From u In _allUsers Where u.Name = txtUser.TBox.Text Select u.UserId).FirstOrDefault
            End If
            dr("UserID") = pickedID
            dr("UserName") = txtUser.TBox.Text
            ' The role code comes from the combo's selected item, so a selection has to exist.
            dr("Role") = CType(cboRole.CBox.SelectedItem, UserListItem).RoleValue
            ' ID 0 marks a group, so Department takes the group name, which Save and SetFinalUsers
            ' use to tell it apart from an empty row. Picking "Sales (4)" stores ID 0 and
            ' Department "Sales".
            If dr("UserID") = 0 Then
                Dim localUser As LocalUser = (From u In _allUsers Where u.Name = txtUser.TBox.Text).FirstOrDefault
                If localUser IsNot Nothing Then
                    dr("Department") = localUser.Department
                End If
            End If
            dt.Rows.Add(dr)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the handlers on close; the message event is reached through a type name, so a
    ''' closed form would otherwise stay subscribed to it.
    ''' </summary>
    Private Sub ShareNotes_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandlers()
    End Sub

    ''' <summary>
    ''' KeyPreview, set during Load, lets Escape reach the form from any child control and close it.
    ''' </summary>
    Private Sub ShareNotes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets texts, builds the suggestion column, fills candidates and roles, then requests the
    ''' current shared list. Handlers are attached before the request so the reply finds a
    ''' subscriber. The shared grid gets its columns only when that reply arrives.
    ''' </summary>
    Private Sub ShareNotes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.lblTitle.Text = ChangeLanguageForText("Share with Users") & " - " & PRODUCT_NAME
            Me.KeyPreview = True
            AddHandlers()
            LoadUsers()
            txtUser.WaterMarkText = ChangeLanguageForText("Add User")
            lblSaveUsers.Text = ChangeLanguageForText("Save")
            lblClearUsers.Text = ChangeLanguageForText("Clear Users")
            ' Edit mode labels the dismiss button Cancel, view mode Close.
            If lblSaveUsers.Visible Then
                lblCancelUsers.Text = ChangeLanguageForText("Cancel")
            Else
                lblCancelUsers.Text = ChangeLanguageForText("Close")
            End If
            lblAdd.Text = ChangeLanguageForText("Add")
            dgvUsers.AllowUserToAddRows = False
            ' The suggestion grid's single column; TtextChanged does nothing until it exists.
            Dim textAndImageCellCol = New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Text)
            textAndImageCellCol.Image = My.Resources.useronline1
            textAndImageCellCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            textAndImageCellCol.ReadOnly = True
            textAndImageCellCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvUsers.Columns.Insert(0, textAndImageCellCol)

            dgvSharedUsers.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
            ' The BindingSource binds the role list to the combo, showing RoleName and using
            ' RoleValue as the value.
            cboRole.CBox.DataSource = New BindingSource(GetRoles(), Nothing)
            cboRole.CBox.DisplayMember = "RoleName"
            cboRole.CBox.ValueMember = "RoleValue"

            ' The reply comes back through the drive message event and is handled by
            ' ProcessFileAlreadyExists.
            Actions.GetDriveAddSharedUsers(_fileKey, _userKey, _roomKey, _remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Subscribes the add box's key and text events and the drive message event; RemoveHandlers
    ''' detaches the same three.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtUser.TBox.PreviewKeyDown, AddressOf TextBox_KeyPress
            AddHandler txtUser.TBox.TextChanged, AddressOf TextBox_TextChanged
            AddHandler DriveFilesEventHandlers.MessageReceived, AddressOf Me.OnThreadMessageReceived
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler txtUser.TBox.PreviewKeyDown, AddressOf TextBox_KeyPress
            RemoveHandler txtUser.TBox.TextChanged, AddressOf TextBox_TextChanged
            RemoveHandler DriveFilesEventHandlers.MessageReceived, AddressOf Me.OnThreadMessageReceived
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Binds a reply's list to the grid. Columns are rebuilt first, then a DataTable made from the
    ''' list is bound. Turning AutoGenerateColumns off keeps fields without a defined column, such
    ''' as Department, out of view. Finally the mirror lists are rebuilt.
    ''' </summary>
    Private Sub LoadSharedUsers(ByVal sharedUsersList As List(Of GridSharedUser))
        Try
            AddColumns()
            Dim dataTaable As DataTable = ListDatatable.ToDataTable(sharedUsersList)
            dgvSharedUsers.AutoGenerateColumns = False
            dgvSharedUsers.AllowUserToAddRows = False
            dgvSharedUsers.DefaultCellStyle.SelectionBackColor = Color.White
            dgvSharedUsers.DataSource = dataTaable
            If _finalUsers Is Nothing Then
                _finalUsers = New List(Of Long)
            End If
            If _finalDepartments Is Nothing Then
                _finalDepartments = New List(Of String)
            End If
            SetFinalUsers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' In room mode Clear Users stays hidden; otherwise it shows only while the grid has rows.
    ''' </summary>
    Private Sub ShowClearUsersButton()
        Try
            If Not String.IsNullOrEmpty(_roomKey) Then
                lblClearUsers.Visible = False
                Exit Sub
            End If
            lblClearUsers.Visible = dgvSharedUsers.RowCount > 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clicking a suggestion copies it into the add box; the index check ignores clicks past the
    ''' last row.
    ''' </summary>
    Private Sub dgvUsers_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseClick
        Try
            If e.RowIndex >= dgvUsers.RowCount Then
                Exit Sub
            End If

            AssignSelectedUser(dgvUsers.Item(0, e.RowIndex))
            ' Hidden afterwards because setting the box text re-runs the search and would show the
            ' list again.
            dgvUsers.Visible = False

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The Tag is read before the text is set and written after it. Changing the text fires
    ''' TextBox_TextChanged, which clears the box's Tag, so the reverse order would lose the picked
    ''' ID.
    ''' </summary>
    Private Sub AssignSelectedUser(dgvCell As DataGridViewCell)
        Try
            Dim pickedTag As Object = dgvCell.Tag
            txtUser.TBox.Text = CStr(dgvCell.Value)
            txtUser.TBox.Tag = pickedTag
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the shared-users grid's name and role cells. Role cells show a localized label whether
    ''' they hold a code or a label. Name cells get a 21-pixel icon at the left and the name 45
    ''' pixels in. In edit mode within a room, painting a name cell also locks the creator's row and
    ''' blanks the delete image for the creator and room managers.
    ''' </summary>
    Private Sub RenderCellShareUsersText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Dim usrID As Int64
        Try
            If e.RowIndex >= 0 Then
                Dim value As String = e.FormattedValue.ToString()
                Dim cellrect As Rectangle = e.CellBounds
                If Not value Is Nothing AndAlso Not String.IsNullOrEmpty(value.ToString()) Then
                    Dim linkFont = New Font("Segoe UI", 10, FontStyle.Regular)
                    Dim stringFormat2 As New StringFormat()
                    stringFormat2.Alignment = StringAlignment.Center

                    Dim rect = New RectangleF(0, 0, cellrect.Width, cellrect.Height)
                    Dim rect1 = New RectangleF(6, 1, cellrect.Width, cellrect.Height)
                    Dim mygradientb As Brush
                    Dim myColor = ColorTranslator.FromHtml("#e5f1fe")

                    Dim ptCenter As Point
                    ' A centred start point, replaced below by the cell's left edge for role
                    ' values and by a 45-pixel indent for names.
                    ptCenter = New Point(CInt(cellrect.Width / 2 + 25 - (TextRenderer.MeasureText(value, linkFont).Width / 2)), cellrect.Y + 13)
                    linkFont.Dispose()
                    stringFormat2.Dispose()

                    ' A role cell's formatted value may be either the code or the label the combo
                    ' shows, so both forms map to one label.
                    Select Case value
                        Case ChangeLanguageForText("Read"), "R"
                            value = ChangeLanguageForText("Read")
                            myColor = ColorTranslator.FromHtml("#f2dede")
                            ptCenter.X = cellrect.X
                        Case ChangeLanguageForText("Write"), "W"
                            value = ChangeLanguageForText("Write")
                            myColor = ColorTranslator.FromHtml("#fcf8e3")
                            ptCenter.X = cellrect.X
                        Case ChangeLanguageForText("Read & Write")
                            value = ChangeLanguageForText("Read & Write")
                            myColor = ColorTranslator.FromHtml("#fcf8e3")
                            ptCenter.X = cellrect.X
                        Case ChangeLanguageForText("Owner"), "O"
                            value = ChangeLanguageForText("Owner")
                            ptCenter.X = cellrect.X
                        Case "System.Drawing.Bitmap"
                            e.Graphics.DrawImageUnscaled(My.Resources.clear, e.CellBounds.X + 10, e.CellBounds.Y + 20)
                        Case Else
                            ' Locks apply only in edit mode within a room: the creator's delete
                            ' image is blanked and the role combo is made read-only and drawn
                            ' without a button, while managers only lose the delete image.
                            If lblSaveUsers.Visible AndAlso Not String.IsNullOrEmpty(_roomKey) Then
                                If _createdBy = dgvSharedUsers.Rows(e.RowIndex).Cells("UserID").Value Then
                                    dgvSharedUsers.Item(2, e.RowIndex).Value = _noDeleteImage
                                    Dim roleCombo As DataGridViewComboBoxCell = CType(dgvSharedUsers.Rows(e.RowIndex).Cells("Role"), DataGridViewComboBoxCell)
                                    roleCombo.ReadOnly = True
                                    roleCombo.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                                Else
                                    If _roomManagers.Contains(CLng(dgvSharedUsers.Rows(e.RowIndex).Cells("UserID").Value)) Then
                                        dgvSharedUsers.Item(2, e.RowIndex).Value = _noDeleteImage
                                    End If
                                End If
                            End If

                            ptCenter.X = cellrect.X + 45
                            ' The " All " entry, trimmed and lowered to "all", gets the all-users
                            ' icon.
                            If value.Trim.ToLower() = "all" Then
                                e.Graphics.DrawImageUnscaled(My.Resources.allusers_38, e.CellBounds.X + 4, e.CellBounds.Y + 4)

                            Else
                                ' Names are resolved to IDs only when no remote server is set;
                                ' otherwise usrID stays 0 and the photo is requested with ID 0 and
                                ' the name.
                                If _remoteServerID = 0 Then
                                    Dim uInfo As UserInfo = UserServices.GetUserByName(value)
                                    If uInfo IsNot Nothing Then
                                        usrID = uInfo.UserId
                                    End If
                                End If

                                ' A local name with no matching user is taken to be a group, so
                                ' the group icon is drawn.
                                If usrID = 0 AndAlso _remoteServerID = 0 Then
                                    e.Graphics.DrawImageUnscaled(My.Resources.c_gc, e.CellBounds.X + 4, e.CellBounds.Y + 4)
                                Else
                                    e.Graphics.DrawImageUnscaled(BELREDOR.Common.Modcommon.CropToCircle(PLUGIN_HOST.GetUsersPhoto(usrID, value), 21), e.CellBounds.X + 4, e.CellBounds.Y + 4)
                                End If
                            End If
                    End Select

                    mygradientb = New LinearGradientBrush(rect, myColor, myColor, LinearGradientMode.Vertical)
                    Using myPen As New Pen(Color.LightYellow, 1), linkFontBig As New Font("Segoe UI", 10, FontStyle.Regular), myTextBrush As New SolidBrush(Color.Black)
                        Dim linkFontCombo As Font = cboRole.Font
                        ' Name text uses a 10-point font; role text uses the combo's font, one
                        ' pixel lower.
                        If e.ColumnIndex = 0 Then
                            TextRenderer.DrawText(e.Graphics, value, linkFontBig, ptCenter, Color.Black, TextFormatFlags.NoPrefix)
                        ElseIf e.ColumnIndex = 1 Then
                            ptCenter.Y = ptCenter.Y + 1
                            TextRenderer.DrawText(e.Graphics, value, linkFontCombo, ptCenter, Color.Black, TextFormatFlags.NoPrefix)

                        End If
                    End Using
                    mygradientb.Dispose()
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Paints a suggestion row: its image scaled to 18 pixels at the left and the text 23 pixels
    ''' in, white on a selected row and black otherwise.
    ''' </summary>
    Private Sub RenderCellText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Try
            Dim intCount As Integer = e.FormattedValue.ToString.Length
            Dim pointContentVar As Point = New Point(e.CellBounds.X + 23, e.CellBounds.Y + 3)

            Using linkFont As New Font("Segoe UI", 9, FontStyle.Regular)
                e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 1, 18, 18)

                If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                    TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), linkFont, pointContentVar, Color.White)
                Else
                    TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), linkFont, pointContentVar, Color.Black)
                End If
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        ' Default painting for everything except the content; Handled then stops the grid drawing
        ' the text a second time over the custom one.
        e.Paint(e.CellBounds, DataGridViewPaintParts.All Xor DataGridViewPaintParts.ContentForeground)
        RenderCellText(e, dgvUsers)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Keys while the suggestion list has focus: Enter or Tab picks the current row, and Up and
    ''' Down move the selection by one. With two rows or fewer the arrows are not suppressed.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    AssignSelectedUser(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex))
                    dgvUsers.Visible = False
                    ' Suppressing the key stops Enter or Tab from also moving the grid's own
                    ' current cell.
                    e.SuppressKeyPress = True
                Case Keys.Up
                    If dgvUsers.Rows.Count <= 2 Then
                        Exit Sub
                    End If
                    If ((dgvUsers.CurrentRow.Index - 1 >= 0)) Then
                        CType(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex - 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvUsers.Rows.Count <= 2 Then
                        Exit Sub
                    End If
                    If dgvUsers.CurrentRow.Index < dgvUsers.Rows.Count - 1 Then
                        CType(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True

            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the grid's rows as the new share list and closes with OK.
    ''' </summary>
    Private Sub lblSaveUsers_Click(sender As Object, e As EventArgs) Handles lblSaveUsers.Click
        Try
            Dim shredUser As SharedUser
            Dim addUserlist As List(Of SharedUser) = New List(Of SharedUser)
            Me.Cursor = Cursors.WaitCursor
            Dim dt As DataTable = CType(dgvSharedUsers.DataSource, DataTable)
            Dim duplicates = (From row In dt.AsEnumerable Select row.Field(Of Int64)("UserID")).ToList
            For Each gridRow As DataRow In dt.Rows
                ' A null department becomes empty so the skip test and the serializer see a
                ' string.
                If IsDBNull(gridRow("Department")) Then
                    gridRow("Department") = String.Empty
                End If
                ' Rows with no ID or ID 0 and no department are skipped; a group (ID 0, Department
                ' "Sales") and All (-1) are kept.
                If Not ((IsDBNull(gridRow("UserID")) OrElse gridRow("UserID") = 0) AndAlso String.IsNullOrEmpty(gridRow("Department"))) Then
                    shredUser = New SharedUser With {.UserID = gridRow("UserID"), .Role = gridRow("Role"), .Department = gridRow("Department")}
                    addUserlist.Add(shredUser)
                End If

            Next
            ' The JSON list goes with the file, user and room keys and the server ID; the form
            ' then closes with OK.
            Actions.SendDriveAddSharedUsers(_fileID, _fileKey, Newtonsoft.Json.JsonConvert.SerializeObject(addUserlist), _userKey, _roomKey, _remoteServerID)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' The wait cursor is reset even when sending throws.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the mirror lists from the bound table after each change. IDs above 0 plus -1 for
    ''' All go to _finalUsers, and non-empty departments go to _finalDepartments, so groups (ID 0)
    ''' are excluded from suggestions by name. It then updates the Clear Users button.
    ''' </summary>
    Private Sub SetFinalUsers()
        Try
            Dim dt As DataTable = CType(dgvSharedUsers.DataSource, DataTable)
            _finalUsers = (From row In dt.AsEnumerable
                           Where row.Field(Of Int64)("UserID") > 0 OrElse row.Field(Of Int64)("UserID") = -1
                           Select row.Field(Of Int64)("UserID")).ToList
            _finalDepartments = (From row In dt.AsEnumerable
                                 Where row.Field(Of String)("Department") <> ""
                                 Select row.Field(Of String)("Department")).ToList

            ShowClearUsersButton()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Closes without sending anything.
    ''' </summary>
    Private Sub lblCancelUsers_Click(sender As Object, e As EventArgs) Handles lblCancelUsers.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Adds to the bound table and rebuilds the mirror lists, so the new entry drops out of later
    ''' suggestions.
    ''' </summary>
    Private Sub AddNewRow()
        Try
            Dim dt As DataTable = CType(dgvSharedUsers.DataSource, DataTable)
            AddNewRow(dt)
            dgvSharedUsers.DataSource = dt
            SetFinalUsers()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the suggestions once a grid cell starts editing.
    ''' </summary>
    Private Sub dgvSharedUsers_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvSharedUsers.CellBeginEdit
        dgvUsers.Visible = False
    End Sub

    ''' <summary>
    ''' Delete removes the row and refreshes the mirror lists; a click on an empty Role cell sets it
    ''' to "R" (Read).
    ''' </summary>
    Private Sub dgvSharedUsers_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSharedUsers.CellContentClick
        Try
            Dim senderGrid As DataGridView = CType(sender, DataGridView)
            If e.RowIndex >= 0 Then
                Select Case senderGrid.Columns(e.ColumnIndex).Name
                    Case "Delete"
                        senderGrid.Rows.Remove(senderGrid.Rows(e.RowIndex))
                        SetFinalUsers()
                    Case "Role"
                        If String.IsNullOrEmpty(CType(senderGrid.Rows(e.RowIndex).Cells("Role").Value, String)) Then
                            senderGrid.Rows(e.RowIndex).Cells("Role").Value = "R"
                        End If

                End Select
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When a name cell finishes editing with no suggestion list open, a name matching no candidate
    ''' is replaced by the stored user's name, looked up by the row's UserID.
    ''' </summary>
    Private Sub dgvSharedUsers_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvSharedUsers.CellEndEdit
        Try
            If e.ColumnIndex = 0 Then
                If Not dgvUsers.Visible Then
                    Dim drv = TryCast(dgvSharedUsers.CurrentRow.DataBoundItem, DataRowView)
                    Dim dataRow = drv.Row
                    Dim usrList = (From c In _allUsers Where c.Name.Equals(dgvSharedUsers.CurrentRow.Cells(0).Value.ToString) Select c).Count()
                    If usrList = 0 AndAlso Not IsDBNull(dataRow("UserID")) Then
                        dgvSharedUsers.CurrentRow.Cells(0).Value = UserServices.GetUser(dataRow("UserID")).Name()
                    End If
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvSharedUsers_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvSharedUsers.CellPainting
        Try
            ' The Delete column (index 2) keeps default image painting; other cells get the
            ' default background and then the custom text and icons.
            If e.ColumnIndex = 2 Then
                Exit Sub
            End If
            e.Paint(e.CellBounds, DataGridViewPaintParts.All Xor DataGridViewPaintParts.ContentForeground)
            RenderCellShareUsersText(e, dgvUsers)
            e.Handled = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits each change at once so a role picked in the combo reaches the DataTable without
    ''' leaving the cell; Save reads only the table.
    ''' </summary>
    Private Sub dgvSharedUsers_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles dgvSharedUsers.CurrentCellDirtyStateChanged
        If dgvSharedUsers.IsCurrentCellDirty Then
            dgvSharedUsers.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If

    End Sub
    ''' <summary>
    ''' Any edit drops the picked ID, so text typed after a pick is looked up by name in AddNewRow
    ''' instead of keeping the old ID.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs)
        txtUser.TBox.Tag = Nothing
        TtextChanged(txtUser.TBox.Text.Trim)
    End Sub

    ''' <summary>
    ''' Preview key handler for the add box, also attached to the grid's name editors. Enter or Tab
    ''' with suggestions open picks the current one and moves focus to the role combo. Down moves
    ''' into the list when it has at least two rows.
    ''' </summary>
    Private Sub TextBox_KeyPress(sender As Object, e As PreviewKeyDownEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    If dgvUsers.Visible Then
                        AssignSelectedUser(dgvUsers.Item(0, dgvUsers.CurrentRow.Index))
                        dgvUsers.Visible = False
                        cboRole.Focus()
                    End If
                Case Keys.Down
                    If dgvUsers.Visible AndAlso Not dgvUsers.Focused Then
                        If dgvUsers.Rows.Count < 2 Then
                            Exit Sub
                        End If
                        If dgvUsers.CurrentRow.Index < dgvUsers.Rows.Count - 1 Then
                            CType(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                            dgvUsers.Focus()
                        End If
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the grid's name editor the same suggestion keys as the add box.
    ''' </summary>
    Private Sub dgvSharedUsers_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles dgvSharedUsers.EditingControlShowing
        If dgvSharedUsers.CurrentCell.ColumnIndex = 0 And e.Control IsNot Nothing Then
            AddHandler CType(e.Control, TextBox).PreviewKeyDown, AddressOf TextBox_KeyPress
        End If

    End Sub
    ''' <summary>
    ''' Down in the name column while suggestions are open moves into the list instead of to the
    ''' grid's next row.
    ''' </summary>
    Private Sub dgvSharedUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvSharedUsers.KeyDown
        Try
            If e.KeyCode = Keys.Down AndAlso dgvSharedUsers.CurrentCell.ColumnIndex = 0 Then
                If dgvUsers.Visible Then
                    If dgvUsers.Rows.Count < 2 Then
                        Exit Sub
                    End If
                    If dgvUsers.CurrentRow.Index < dgvUsers.Rows.Count - 1 Then
                        CType(dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds only names that exactly match a candidate, case included, so "sales (4)" would not
    ''' match "Sales (4)". Afterwards the box is cleared, the role returns to Read and the Clear
    ''' button is updated.
    ''' </summary>
    Private Sub lblAdd_Click(sender As Object, e As EventArgs) Handles lblAdd.Click
        Try
            If txtUser.TBox.Text.Trim.Equals("") Then
                Exit Sub
            End If
            If (From c In _allUsers Where c.Name.Equals(txtUser.TBox.Text) Select c).Count = 0 Then

                MessageBox.Show(ChangeLanguageForText("User does not Exists!"), PRODUCT_NAME)
                txtUser.TBox.Focus()
            Else
                AddNewRow()
                ' Clearing the text fires TextChanged, which hides the suggestions and drops the
                ' Tag.
                txtUser.TBox.Clear()
                txtUser.TBox.Focus()
                cboRole.CBox.SelectedValue = "R"
                ShowClearUsersButton()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Binds an empty table built from an empty list, so the columns keep the same fields while the
    ''' mirror lists empty and Clear Users hides.
    ''' </summary>
    Private Sub lblClearUsers_Click(sender As Object, e As EventArgs) Handles lblClearUsers.Click
        Try
            Dim addUserlist As List(Of GridSharedUser) = New List(Of GridSharedUser)
            dgvSharedUsers.DataSource = ListDatatable.ToDataTable(addUserlist)
            SetFinalUsers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The event may be raised on another thread, so BeginInvoke queues the handling onto the UI
    ''' thread without waiting; messages arriving before the form is created are dropped.
    ''' </summary>
    Private Sub OnThreadMessageReceived(msg As BELREDOR.Packet.protocol.client.Message)
        Try
            If Not Me.Created Then
                Exit Sub
            End If
            Me.BeginInvoke(New MethodInvoker(Sub() Me.OnMessageReceived(msg)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the numeric cmd attribute as a CAD value; only the filealreadyexists command is passed
    ''' on.
    ''' </summary>
    Public Sub OnMessageReceived(ByVal msg As Packet.protocol.client.Message)
        Try
            Dim cmd As CAD = Nothing
            If (msg.HasAttribute("cmd")) Then cmd = CInt(msg.GetAttribute("cmd"))
            If (cmd = CAD.filealreadyexists) Then
                ProcessFileAlreadyExists(msg, cmd)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the reply to the shared-users request; messages carrying drivemodifyfile, or with a
    ''' dtype other than "sharedusers", are ignored.
    ''' </summary>
    Public Sub ProcessFileAlreadyExists(ByVal msg As Packet.protocol.client.Message, ByVal cmd As CAD)
        Try
            If msg.HasAttribute("drivemodifyfile") Then
                Exit Sub
            End If
            Dim dType As String = msg.GetAttribute("dtype")
            Dim err As String = msg.GetAttribute("err")

            If dType = "sharedusers" Then

                ' The body is a JSON array of SharedUser entries with ID, role and department.
                Dim usrs As SharedUser() = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SharedUser())(msg.Body)
                ' Each entry joins a candidate by ID, so IDs missing from _allUsers drop out.
                ' Groups all carry ID 0 and join every group candidate, and the Department test
                ' keeps only the pair whose group name matches: {UserID 0, Department "Sales"}
                ' becomes a row named "Sales (4)".
                Dim gridUsers As List(Of GridSharedUser) = (From u In usrs Join localU In _allUsers On u.UserID Equals localU.UserId Where u.UserID > 0 OrElse u.Department = localU.Department Order By localU.Name Select New GridSharedUser With {.UserID = u.UserID, .Role = u.Role, .UserName = localU.Name, .Department = u.Department}).ToList

                ' Room mode: an empty list is filled with the room's admins from OMDB as owners;
                ' otherwise any manager not yet listed is added as an owner.
                If Not String.IsNullOrEmpty(_roomKey) Then
                    If gridUsers.Count = 0 Then
                        gridUsers = (From u In OMDB.GetChatRoomAdminUsersByKey(_roomKey) Select New GridSharedUser With {.UserName = u.UserDisplayName, .UserID = u.ServerUserID, .Role = "O"}).OrderBy(Function(u) u.UserName).ToList
                    Else
                        Dim gridUserIDs As Long() = gridUsers.Select(Function(a) a.UserID).ToArray
                        Dim roomManagerUsersArr = (From u In _roomManagers Where Not gridUserIDs.Contains(u)).ToArray()
                        If roomManagerUsersArr.Count > 0 Then
                            gridUsers.AddRange((From a In roomManagerUsersArr Join localU In _allUsers On a Equals localU.UserId Order By localU.Name Select New GridSharedUser With {.UserID = localU.UserId, .Role = "O", .UserName = localU.Name, .Department = localU.Department}).ToList())
                        End If
                    End If
                    ' The creator is added as owner when missing, taken from the candidates on a
                    ' remote server and from UserServices locally; if neither knows the ID, no row
                    ' is added.
                    If (From u In gridUsers Where u.UserID = _createdBy).Count = 0 Then
                        If _remoteServerID > 0 Then
                            Dim u = (From localU In _allUsers Where localU.UserId = _createdBy).FirstOrDefault
                            If u IsNot Nothing Then
                                gridUsers.Add(New GridSharedUser With {.UserName = u.Name, .UserID = u.UserId, .Role = "O", .Department = String.Empty})
                            End If
                        Else
                            Dim u = UserServices.GetUser(_createdBy)
                            If u IsNot Nothing Then
                                gridUsers.Add(New GridSharedUser With {.UserName = u.Name, .UserID = u.UserId, .Role = "O", .Department = String.Empty})
                            End If
                        End If
                    End If
                End If
                ' Binds the finished list and rebuilds the mirror lists.
                LoadSharedUsers(gridUsers)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
End Namespace
