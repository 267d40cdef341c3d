' Provides a recipient picker that shows chosen people, groups, custom groups and chat rooms as
' chips in a flow panel, followed by a search text box. LoadUsers builds a candidate pool once, at
' Load or on demand, and drops filtered ids and reserved group names. Each keystroke filters that
' pool into a grid that floats in a host control, positioned under the text box. Picking a row
' adds a chip and a SearchUser to SelectedUsers. A chip's RemoveUser event undoes both. Filters
' and the group, chat room and count flags are only read by LoadUsers, so they must be set before
' Load or be followed by LoadUsers or RefilterUser.
Imports BELREDOR.User
Public Class UserSelectionTextBox
    ''' <summary>
    ''' Raised after a selection or a removal with SelectedUsers.Count; the count is narrowed to
    ''' Short.
    ''' </summary>
    Public Event UsersCount(ByVal count As Short)
    ''' <summary>
    ''' Raised only by AddUserBox, when adding a chip leaves the flow panel with a vertical
    ''' scrollbar.
    ''' </summary>
    Public Event HightChanged()

    <System.ComponentModel.Category("Appearance")>
    Private _parentXLocation As Short
    ''' <summary>
    ''' Added to this control's Location.Y to get the top of the dropdown grid, so it acts as a
    ''' vertical offset.
    ''' </summary>
    Public Property ParentXLocation As Short
        Get
            Return _parentXLocation
        End Get
        Set(ByVal value As Short)
            _parentXLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Host that receives the dropdown grid at Load and whose height limits the grid's height; Load
    ''' uses Parent when this is still unset.
    ''' </summary>
    Public Property ParentControl As Control
        Get
            Return _parentControl
        End Get
        Set(ByVal value As Control)
            _parentControl = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    Private _customGroup As Boolean
    ''' <summary>
    ''' When True, LoadUsers also adds custom groups, but only while ShowGroupInSearch is True.
    ''' </summary>
    Public Property CustomGroup As Boolean
        Get
            Return _customGroup
        End Get
        Set(ByVal value As Boolean)
            _customGroup = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    Private _isIncludeChatRoom As Boolean
    ''' <summary>
    ''' When True, LoadUsers also adds chat rooms, nested under ShowGroupInSearch like custom
    ''' groups.
    ''' </summary>
    Public Property IsIncludeChatRoom As Boolean
        Get
            Return _isIncludeChatRoom
        End Get
        Set(ByVal value As Boolean)
            _isIncludeChatRoom = value
        End Set
    End Property

    ''' <summary>
    ''' Control whose height SetHeightToParentControl changes as chips wrap; when set, the dropdown
    ''' is placed below the whole control instead of below the text box.
    ''' </summary>
    Public Property ParentHeightIncreaseControl As Control
        Get
            Return _parentHeightIncreaseControl
        End Get
        Set(ByVal value As Control)
            _parentHeightIncreaseControl = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    Private _waterMarkText As String
    ''' <summary>
    ''' Setting this also overwrites any typed text and grays it; the GotFocus and LostFocus
    ''' handlers swap it in and out by comparing the text with this value.
    ''' </summary>
    Public Property WaterMarkText As String
        Get
            Return _waterMarkText
        End Get
        Set(ByVal value As String)
            txtUser.Text = value
            _waterMarkText = value
            If Not String.IsNullOrEmpty(value) Then
                txtUser.ForeColor = Color.Gray
            End If
        End Set
    End Property

    ''' <summary>
    ''' Chosen entries in selection order; AddUserBox keeps names unique, and entries carry key,
    ''' name, flags and role but no UserId.
    ''' </summary>
    Public SelectedUsers As New List(Of SearchUser)

    ''' <summary>
    ''' When True, group and custom group names get a member count suffix, e.g. "Sales (12)"; read
    ''' only when LoadUsers runs.
    ''' </summary>
    Public ShowUsersCountInGroup As Boolean = True

    ''' <summary>
    ''' Gates groups, custom groups and chat rooms in LoadUsers; when False only individual users
    ''' are offered.
    ''' </summary>
    Public ShowGroupInSearch As Boolean = True

    ''' <summary>
    ''' Names whose chips were removed, tracked only while WantRemovedUsers is True; selecting a
    ''' name again takes it back out.
    ''' </summary>
    Public RemovedUsers As New List(Of String)
    ''' <summary>
    ''' Copied to each new chip, and makes SelectUser pass "M" as the initial role instead of an
    ''' empty one.
    ''' </summary>
    Public IsShowRole As Boolean
    Public WantRemovedUsers As Boolean

    ''' <summary>
    ''' User ids left out of the pool; LoadUsers appends the signed-in user's id on every call, so
    ''' the list can hold repeats, which Contains tolerates.
    ''' </summary>
    Private _filterUsers As New List(Of Long)
    ''' <summary>
    ''' Group names compared with Groupname in LoadUsers and with OriginalName in RefilterUser.
    ''' </summary>
    Private _filterGroups As New List(Of String)

    ''' <summary>
    ''' Candidate pool searched on every text change; rebuilt by LoadUsers and pruned by
    ''' RefilterUser.
    ''' </summary>
    Private _searchUserList As New List(Of SearchUser)

    ''' <summary>
    ''' Set by SetThemeColor; chips added later get the themed back color, and GotFocus picks the
    ''' themed text color.
    ''' </summary>
    Private _isAppliedTheme As Boolean

    ''' <summary>
    ''' Shared by all instances and never disposed per instance, so every grid row draws with the
    ''' same Font objects.
    ''' </summary>
    Private Shared ReadOnly _rowFont As New Font("Segoe UI", 11, FontStyle.Regular)
    Private Shared ReadOnly _cellTextFont As New Font("Segoe UI", 9, FontStyle.Regular)

    ''' <summary>
    ''' A new control has no parent yet, so this usually stores Nothing, and Load falls back to
    ''' Parent once the control is sited.
    ''' </summary>
    Public Sub New()
        _parentControl = Parent
        InitializeComponent()
        DoubleBuffered = True
    End Sub
    Public Sub SetFocus()
        txtUser.Focus()
    End Sub

    ''' <summary>
    ''' Order matters: the pool and the grid column must exist before the first search, and the grid
    ''' is moved into the host so it can overlap controls outside this one. The text box is added to
    ''' FLPUser last so that chips can be inserted in front of it. If there is neither a
    ''' ParentControl nor a Parent, Controls.Add throws, and the error is logged with the panel
    ''' setup skipped.
    ''' </summary>
    Private Sub UserSelectionTextBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            If String.IsNullOrEmpty(WaterMarkText) Then
                WaterMarkText = "Search People"
            End If
            LoadUsers()
            InitializeGrid()
            ' Tab is consumed by PreviewKeyDown and KeyDown to commit a selection, so the box is
            ' kept out of the tab order.
            txtUser.TabStop = False
            If (_parentControl Is Nothing) Then
                _parentControl = Parent
            End If
            _parentControl.Controls.Add(dgvUsers)

            FLPUser.SuspendLayout()
            FLPUser.HorizontalScroll.Enabled = False
            FLPUser.HorizontalScroll.Visible = False
            FLPUser.Controls.Add(txtUser)
            txtUser.Width = FLPUser.Width - 10
            FLPUser.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the grid's only column; UserTextChanged does nothing while ColumnCount is 0, so no
    ''' search results appear before this runs. The 200 by 90 size is only a starting value, because
    ''' each search recomputes the height.
    ''' </summary>
    Private Sub InitializeGrid()
        Try
            Dim FirstColumn As New TextAndImageColumn(TextAndImageType.Plain)
            FirstColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            FirstColumn.ReadOnly = True
            FirstColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvUsers.SuspendLayout()
            dgvUsers.Columns.Insert(0, FirstColumn)
            dgvUsers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            dgvUsers.BorderStyle = BorderStyle.Fixed3D
            dgvUsers.GridColor = System.Drawing.ColorTranslator.FromHtml("#D3D3D3")

            dgvUsers.Size = New Size(200, 90)
            dgvUsers.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only affects the pool after the next LoadUsers or RefilterUser.
    ''' </summary>
    Public Sub AddFilterUser(ByVal userID As Long)
        Try
            _filterUsers.Add(userID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A Nothing list is ignored; other ids take effect the same way as AddFilterUser.
    ''' </summary>
    Public Sub AddFilterUsers(ByVal userIDs As List(Of Long))
        Try
            If userIDs Is Nothing Then
                Exit Sub
            End If
            _filterUsers.AddRange(userIDs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the pool in this order: users, groups, custom groups, chat rooms. Only users get a
    ''' Rank; other entries keep the default, which matters for the Rank-descending sort in
    ''' UserTextChanged. Any failure is logged and leaves whatever was added before it.
    ''' </summary>
    Public Sub LoadUsers()
        Try
            Dim users = UserServices.GetUserList()
            Dim loginUser = UserServices.GetCurrentUser()
            _searchUserList.Clear()
            ' Adding the signed-in user to the filter keeps them out of their own search results.
            _filterUsers.Add(loginUser.UserId)
            _searchUserList.AddRange((From u In users
                                   Where Not _filterUsers.Contains(u.UserId)
                                   Select New SearchUser With {.UserId = u.UserId, .Name = u.Name, .UserKey = u.Key, .IsGroup = False, .Rank = u.Rank}).ToList())
            ' Built-in online, offline and chat room list names, with and without the trailing F,
            ' are never offered. Name may carry the count suffix while OriginalName keeps the
            ' plain group name, which RefilterUser relies on.
            If ShowGroupInSearch Then
                Dim groups = UserServices.GetGroupList()
                _searchUserList.AddRange((From g In groups
                                      Where Not _filterGroups.Contains(g.Groupname) AndAlso Not g.Groupname.Equals("Offline Users") AndAlso Not g.Groupname.Equals("Offline UsersF") _
                                    AndAlso Not g.Groupname.Equals("Online UsersF") AndAlso Not g.Groupname.Equals("Online Users") AndAlso Not g.Groupname.Equals("Chat Rooms") AndAlso Not g.Groupname.Equals("Chat RoomsF")
                                      Select New SearchUser With {.UserId = 0, .Name = IIf(ShowUsersCountInGroup, g.Groupname + " (" & g.UsersCount & ")", g.Groupname), .OriginalName = g.Groupname, .UserKey = "G", .IsGroup = True}).ToList())
                ' Custom groups use key "CG" and IsCustomGroup with IsGroup False; they skip the
                ' _filterGroups check here, but RefilterUser can still remove them by
                ' OriginalName.
                If _customGroup Then
                    groups = UserServices.GetCustomGroups()
                    If Not (groups Is Nothing OrElse groups.Count <= 0) Then
                        _searchUserList.AddRange((From g In groups
                                              Select New SearchUser With {.UserId = 0, .Name = IIf(ShowUsersCountInGroup, g.Groupname + " (" & g.UsersCount & ")", g.Groupname), .OriginalName = g.Groupname, .UserKey = "CG", .IsGroup = False, .IsCustomGroup = True}).ToList())
                    End If
                End If
                If _isIncludeChatRoom Then
                    ' The list copy is what lets RemoveAll drop rooms below.
                    Dim chatRooms = UserServices.GetChatRooms().ToList()
                    If Not (chatRooms Is Nothing OrElse chatRooms.Count <= 0) Then
                        ' Non-admins lose every room whose key GetAdminChatRoomKeys returns;
                        ' admins see all rooms.
                        If Not UserServices.IsAmAdmin() Then
                            'visible chatrooms
                            Dim adminChatRoom = UserServices.GetAdminChatRoomKeys((From c In chatRooms Select c.ChatRoomKey).ToArray())
                            If adminChatRoom IsNot Nothing AndAlso adminChatRoom.Count > 0 Then
                                chatRooms.RemoveAll(Function(c) adminChatRoom.Contains(c.ChatRoomKey))
                            End If
                        End If
                        ' Chat rooms use their room key as UserKey, and that key ends up in the
                        ' grid cell's Tag.
                        _searchUserList.AddRange((From c In chatRooms
                                             Select New SearchUser With {.UserId = 0, .Name = c.ChatRoomName, .OriginalName = c.ChatRoomName, .UserKey = c.ChatRoomKey, .IsChatRoom = True}).ToList())
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Prunes the pool without reloading: entries with a positive UserId are removed by id, and
    ''' entries with UserId 0 (groups, custom groups, chat rooms) by OriginalName.
    ''' </summary>
    Public Sub RefilterUser()
        Try
            _searchUserList.RemoveAll(Function(u) (u.UserId > 0 AndAlso _filterUsers.Contains(u.UserId)))
            _searchUserList.RemoveAll(Function(u) (u.UserId = 0 AndAlso _filterGroups.Contains(u.OriginalName)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub txtUser_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUser.TextChanged
        UserTextChanged()
    End Sub
#Region "User TextChanged"
    ''' <summary>
    ''' Searches only the part after the last ";", so "anna; bo" searches "bo". A candidate matches
    ''' if its name starts with the text, or contains a space followed by the text, ignoring case.
    ''' Entries already in SelectedUsers are skipped. At most 50 matches are kept, sorted by Rank
    ''' descending, and each becomes one grid row with an icon and a status.
    ''' </summary>
    Private Sub UserTextChanged()
        Try
            Dim index As Integer = 0

            Dim userText = Trim(txtUser.Text)
            If userText.IndexOf(";") > -1 Then
                Dim userIndex As Short = userText.LastIndexOf(";")
                userText = Trim(userText.Substring(userIndex + 1))
            End If
            ' Empty text, including a query of only ";" and spaces, hides and clears the dropdown.
            If String.IsNullOrEmpty(userText) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Exit Sub
            End If
            If dgvUsers.ColumnCount = 0 Then
                Exit Sub
            End If
            ' The leading space limits Contains to word starts: "BO" matches "Anna Bolt" via " BO"
            ' but not "Jacob".
            Dim searchText As String = " " & UCase(userText)
            Dim selected = New HashSet(Of String)(SelectedUsers.[Select](Function(u) u.Name), StringComparer.OrdinalIgnoreCase)

            Dim matchingUsers = (From c In _searchUserList
            Where (c.Name.StartsWith(UCase(userText), StringComparison.OrdinalIgnoreCase) OrElse UCase(c.Name).Contains(searchText)) AndAlso Not selected.Contains(c.Name)
            Order By c.Rank Descending Select c Take 50).ToList()

            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' With AllowUserToAddRows off, the cleared grid has 0 rows, so index always points at
            ' the row just added.
            index = dgvUsers.RowCount

            ' Row height in pixels, reused below to size the grid.
            Dim height As Short = 30
            For Each ru As SearchUser In matchingUsers

                dgvUsers.Rows.Add(ru.Name)
                Dim columnFont As Font = _rowFont
                dgvUsers.Rows.Item(index).Height = height
                dgvUsers(0, index).ReadOnly = True
                dgvUsers(0, index).Style.Font = columnFont

                ' Column 0 is created by TextAndImageColumn, so every cell is cast to
                ' PlainTextAndImageCell to store the icon, key, flags and status that
                ' RenderCellText and SelectUser read.
                If (ru.IsChatRoom) Then
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Tag = ru.UserKey
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Image = My.Resources.c_hash_g
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).IsChatRoom = ru.IsChatRoom
                ElseIf (ru.IsGroup OrElse ru.IsCustomGroup) Then
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Tag = ru.UserKey
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Image = My.Resources.GC1
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).IsGroup = ru.IsGroup
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).IsCustomGroup = ru.IsCustomGroup
                Else
                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Tag = ru.UserKey
                    Dim userInfo = UserServices.GetUser(ru.UserId)
                    ' AndAlso binds tighter than OrElse, so OFFLINE users are always faded, while
                    ' INACTIVE users are faded only when IsMobileStatusOnline is False.
                    If userInfo.UserStatus = User.UserStatus.OFFLINE OrElse userInfo.UserStatus = User.UserStatus.INACTIVE AndAlso Not UserServices.IsMobileStatusOnline() Then
                        DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Image = CropToCircle(ChangeOpacity(UserServices.GetUserPhoto(userInfo, ""), 0.7), 21)
                        ' Stored as OFFLINE even for faded INACTIVE users, so RenderCellText draws
                        ' their name in gray.
                        DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Status = User.UserStatus.OFFLINE
                    Else
                        DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Image = CropToCircle(UserServices.GetUserPhoto(userInfo, ""), 21)
                        DirectCast(dgvUsers(0, index), PlainTextAndImageCell).Status = userInfo.UserStatus
                    End If

                    DirectCast(dgvUsers(0, index), PlainTextAndImageCell).IsGroup = False
                End If
                index += 1
            Next

            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If

            If dgvUsers.RowCount > 0 Then
                ' The grid is placed and sized only if the text box accepts focus.
                If (txtUser.Focus()) Then
                    ' Example: ParentXLocation 0, Location.Y 40, and a text box at Y 5 with height
                    ' 20 and no height control give 40 + 5 + 20 + 10 = 75.
                    Dim xLocForCurve As Integer = ParentXLocation + Me.Location.Y

                    If Not ParentHeightIncreaseControl Is Nothing Then
                        xLocForCurve += Me.Height
                    Else
                        xLocForCurve += (txtUser.Location.Y + txtUser.Height + 10)
                    End If

                    ' X adds up the parent's and this control's positions, their margins and the
                    ' text box's X, so the grid lines up with the text box in host coordinates.
                    dgvUsers.Location = New Point(Me.Parent.Location.X + Me.Location.X + Me.Parent.Margin.Left + Me.Margin.Left + Me.Margin.Right + txtUser.Location.X, xLocForCurve)
                    ' Shows up to five rows without scrolling: 3 matches give 90 px, and 8 matches
                    ' give 150 px.
                    If (dgvUsers.RowCount < 5) Then
                        dgvUsers.Height = dgvUsers.RowCount * height
                    Else
                        dgvUsers.Height = height * 5
                    End If
                    ' If the grid would extend past the host's bottom edge, SetGridHeight
                    ' recomputes its height from the space left.
                    If Not _parentControl Is Nothing Then
                        If ((dgvUsers.Location.Y + dgvUsers.Height) > _parentControl.Height) Then
                            SetGridHeight(height)
                        End If
                    End If
                    ' Preselects the first row so that Enter, Space or Tab in the text box picks
                    ' it.
                    dgvUsers(0, 0).Selected = True
                    dgvUsers.BringToFront()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Grows from two rows while the grid bottom stays above the host's height, then steps back one
    ''' row. Example: row 30, grid top 100, host 200: 2 rows reach 160, 3 reach 190, 4 reach 220 and
    ''' stop, so 3 rows (90 px) are used. On a tall host the loop exits at count 6 and keeps 180 px.
    ''' If even two rows do not fit, 60 px is used anyway.
    ''' </summary>
    Private Sub SetGridHeight(ByVal rowHeight As Short)
        Try
            Dim count As Short = 2
            Dim gridHeight As Short = rowHeight * count
            Dim isRowMenu As Boolean

            While (dgvUsers.Location.Y + gridHeight) < _parentControl.Height
                count += 1
                gridHeight = rowHeight * count

                If count > 5 Then
                    isRowMenu = True
                    Exit While
                End If
            End While

            If Not isRowMenu AndAlso count > 2 Then
                gridHeight = rowHeight * (count - 1)
            End If

            dgvUsers.Height = gridHeight
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Backing field of ParentControl, assigned in the constructor, Load and the property setter.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    Private _parentControl As Control
#End Region

    ''' <summary>
    ''' Paints the cell background, borders and selection but no content, then draws the icon and
    ''' text itself; Handled stops the default painting.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or _
                                          DataGridViewPaintParts.Border Or _
                                          DataGridViewPaintParts.ContentBackground Or _
                                          DataGridViewPaintParts.ErrorIcon Or _
                                          DataGridViewPaintParts.Focus Or _
                                          DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvUsers)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Draws the cell's icon at 24 by 24 in the left margin and the text 30 px in. Text is white on
    ''' a selected row, gray when the cell status is OFFLINE, and black otherwise. Errors are logged
    ''' and the cell is left partly drawn.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Dim length2 As Integer = e.FormattedValue.ToString().Length
            Dim loc As Point = New Point(e.CellBounds.X + 30, e.CellBounds.Y + 9)
            Dim of2 As Font = _cellTextFont
            Dim textSize As Size = TextRenderer.MeasureText(dgv(e.ColumnIndex, e.RowIndex).Value, of2)
            e.Graphics.DrawImage(DirectCast(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 2, 24, 24)
            If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), of2, loc, Color.[White])
            Else
                If DirectCast(dgv(0, e.RowIndex), PlainTextAndImageCell).Status = UserStatus.OFFLINE Then
                    TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), of2, loc, Color.Gray)
                Else
                    TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), of2, loc, Color.Black)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Escape hides and clears. Enter, Space and Tab commit the current row, so a typed space never
    ''' reaches the text. Backspace in an empty box removes the last chip. Down moves to the second
    ''' row, since the first row is already preselected, and needs at least two rows. Exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub txtUser_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUser.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    dgvUsers.Visible = False
                    txtUser.Text = String.Empty
                    txtUser.Focus()
                    Exit Select
                Case Keys.Enter, Keys.Space, Keys.Tab
                    SelectUser()
                    e.SuppressKeyPress = True
                    Exit Select
                Case Keys.Back
                    If String.IsNullOrEmpty(txtUser.Text) Then
                        UserRemovedOnBackSpace()
                        e.SuppressKeyPress = True
                    End If
                    Exit Select
                Case Keys.Down
                    If Not dgvUsers.Visible Then
                        Exit Select
                    End If
                    If (dgvUsers.Rows.Count < 2) Then
                        Exit Select
                    End If
                    dgvUsers.CurrentCell = dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1)
                    dgvUsers.Focus()
                    e.SuppressKeyPress = True
                    Exit Select
            End Select
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Keeps typing live while the grid has focus: letters are appended lowercased to the text box,
    ''' which triggers a new search, and Backspace trims the last character or removes the last
    ''' chip. Up and Down move one row only when there are more than two rows.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    dgvUsers.Visible = False
                    txtUser.Text = String.Empty
                    txtUser.Focus()
                    Exit Select
                Case Keys.Enter, Keys.Tab, Keys.Space
                    SelectUser()
                    e.SuppressKeyPress = True
                    Exit Select
                Case Keys.Up
                    ' With two rows or fewer, Up does nothing and the key is not suppressed.
                    If (dgvUsers.Rows.Count <= 2) Then Exit Select
                    If (dgvUsers.CurrentRow.Index - 1 > -1) Then
                        dgvUsers.CurrentCell = dgvUsers(0, dgvUsers.CurrentCell.RowIndex - 1)
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                    Exit Select
                Case Keys.A To Keys.Z
                    txtUser.Text += Char.ToLower(ChrW(e.KeyCode))
                    txtUser.Focus()
                    txtUser.[Select](txtUser.Text.Length, 0)
                    Exit Select
                Case Keys.Back
                    If String.IsNullOrEmpty(txtUser.Text) Then
                        UserRemovedOnBackSpace()
                        e.SuppressKeyPress = True
                    Else
                        txtUser.Text = txtUser.Text.Substring(0, txtUser.Text.Length - 1)
                        txtUser.[Select](txtUser.Text.Length, 0)
                        e.SuppressKeyPress = True
                    End If
                    Exit Select
                Case Keys.Down
                    If (dgvUsers.Rows.Count <= 2) Then Exit Select
                    If (dgvUsers.CurrentCell.RowIndex + 1 < dgvUsers.RowCount) Then
                        dgvUsers.CurrentCell = dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1)
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                    Exit Select
            End Select
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' A click selects the clicked cell's row first, then commits it like Enter.
    ''' </summary>
    Private Sub dgvUsers_CellMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseClick
        SelectUser()
    End Sub
    ''' <summary>
    ''' The text box is always last in FLPUser, so the control just before it is treated as the last
    ''' chip. If that chip cannot be deleted, no earlier chip is tried, because only the text box
    ''' index triggers the check.
    ''' </summary>
    Private Sub UserRemovedOnBackSpace()
        Try
            For i = FLPUser.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPUser.Controls(i) Is TextBox Then
                    If (i - 1 < 0) Then
                        Exit Sub
                    End If
                    Dim cu = DirectCast(FLPUser.Controls(i - 1), CurveUser)
                    If cu.CanDelete Then
                        cu.CloseUser()
                        Exit For
                    End If
                End If
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Closes the chip in front of the text box without checking CanDelete. The loop reaches the
    ''' text box again only if each CloseUser call removes its chip from FLPUser before returning.
    ''' In that case the box slides down one index per pass and every chip in front of it is closed
    ''' in turn; otherwise only the last chip is closed.
    ''' </summary>
    Public Sub ClearAllSelectedUsers()
        Try
            For i = FLPUser.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPUser.Controls(i) Is TextBox Then
                    If (i - 1 < 0) Then
                        Exit Sub
                    End If
                    Dim cu = DirectCast(FLPUser.Controls(i - 1), CurveUser)
                    cu.CloseUser()
                End If
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Empties the list only; chips stay on screen.
    ''' </summary>
    Public Sub ClearUsers()
        SelectedUsers.Clear()
    End Sub
    Private Sub AddSelectedUser(ByVal displayName As String, ByVal userKey As String, ByVal isGroup As Boolean, ByVal isCustomGroup As Boolean, ByVal role As String, Optional ByVal isChatRoom As Boolean = False)
        SelectedUsers.Add(New SearchUser With {.UserKey = userKey, .Name = displayName, .IsGroup = isGroup, .IsCustomGroup = isCustomGroup, .Role = role, .IsChatRoom = isChatRoom})
    End Sub
    ''' <summary>
    ''' Removes the first entry with this exact name; an unknown name makes Remove receive Nothing
    ''' and change nothing.
    ''' </summary>
    Private Sub RemoveSelectedUser(ByVal displayName As String)
        SelectedUsers.Remove(SelectedUsers.Where(Function(s) s.Name = displayName).FirstOrDefault)
    End Sub
    ''' <summary>
    ''' Exact, case-sensitive match, while the search exclusion in UserTextChanged ignores case.
    ''' </summary>
    Public Function CheckSelectedUserExists(ByVal displayName As String) As Boolean
        Return SelectedUsers.Where(Function(s) s.Name = displayName).Count > 0
    End Function
    ''' <summary>
    ''' Handler for a chip's UpdateRole event; an unknown name is ignored.
    ''' </summary>
    Private Sub UpdateRoleInSelectedUser(ByVal displayName As String, ByVal role As String)
        Try
            Dim user = SelectedUsers.Where(Function(s) s.Name = displayName).FirstOrDefault
            If user Is Nothing Then Exit Sub

            user.Role = role
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Joins names in selection order, e.g. "Anna;Bob".
    ''' </summary>
    Public Function GetSelectedDisplaynames() As String
        Return String.Join(";", SelectedUsers.Select(Function(u) u.Name).ToArray)
    End Function
    ''' <summary>
    ''' Ignores a name that is already selected. Otherwise it builds a chip, wires its events, puts
    ''' it just before the text box and records the entry in SelectedUsers. It then resizes the text
    ''' box to the space left on its row and grows the host when the panel starts scrolling.
    ''' Exceptions are swallowed.
    ''' </summary>
    Public Sub AddUserBox(ByVal displayname As String, Optional ByVal userKey As String = "", Optional ByVal isGroup As Boolean = False, Optional ByVal isCustomGroup As Boolean = False, Optional ByVal role As String = "", Optional ByVal canDelete As Boolean = True, Optional ByVal isChatRoom As Boolean = False)
        Try
            If CheckSelectedUserExists(displayname) Then
                Exit Sub
            End If

            FLPUser.SuspendLayout()
            Dim cu As New CurveUser(displayname)
            If (_isAppliedTheme) Then
                cu.SetBackColor()
            End If


            cu.IsShowRole = IsShowRole
            ' CanDelete is only written when False; otherwise the chip keeps its own default.
            If Not canDelete Then cu.CanDelete = canDelete
            cu.SetRole(role)
            ' These handlers are detached again in RemoveUserBox before the chip is dropped.
            AddHandler cu.RemoveUser, AddressOf RemoveUserBox
            AddHandler cu.UpdateRole, AddressOf UpdateRoleInSelectedUser

            cu.Dock = DockStyle.None
            ' Removing and re-adding the text box keeps it last, which the Backspace and clear
            ' logic depend on.
            FLPUser.Controls.Remove(txtUser)
            FLPUser.Controls.Add(cu)
            FLPUser.Controls.Add(txtUser)
            AddSelectedUser(displayname, userKey, isGroup, isCustomGroup, role, isChatRoom)
            FLPUser.ResumeLayout()

            For Each ctrl As Control In FLPUser.Controls
                If TypeOf ctrl Is TextBox Then
                    ' Example: panel 400 wide, text box Left 150, chip 80 wide: 400 - (150 + 80 +
                    ' 50) = 120. Any result under 50 becomes 100.
                    ctrl.Width = FLPUser.Width - (ctrl.Left + cu.Size.Width + 50)
                    If ctrl.Width < 50 Then
                        ctrl.Width = 100
                    End If
                    Exit For
                End If
            Next

            If FLPUser.VerticalScroll.Visible Then
                ' Grows the host by 30 px only while this control is under 55 px tall, so later
                ' wraps rely on the scrollbar.
                If Me.Size.Height < 55 Then
                    SetHeightToParentControl(Me.Height + 30)
                End If
                RaiseEvent HightChanged()
            End If

            txtUser.Focus()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Disposes every chip directly without detaching handlers or touching SelectedUsers, so
    ''' ClearUsers is the counterpart for the list. The text box is reset to 100 by 24, then the
    ''' height is rechecked.
    ''' </summary>
    Public Sub RemoveAllUserBoxes()
        Try
            FLPUser.SuspendLayout()
            For i = FLPUser.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPUser.Controls(i) Is CurveUser Then
                    Dim cu = DirectCast(FLPUser.Controls(i), CurveUser)
                    FLPUser.Controls.Remove(cu)
                    cu.Dispose()
                End If
            Next

            For Each ctrl As Control In FLPUser.Controls
                If TypeOf ctrl Is TextBox Then
                    ctrl.Size = New Drawing.Size(100, 24)
                    Exit For
                End If
            Next

            FLPUser.ResumeLayout()
            CheckVerticalScrollbarExists()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Finds the chip by its label text, detaches its handlers and removes its entry and control.
    ''' The text box is then reset to 100 px, the name is recorded in RemovedUsers (even if it was
    ''' never selected), the height is rechecked and the count is raised.
    ''' </summary>
    Public Sub RemoveUserBox(ByVal displayname As String)
        Try
            FLPUser.SuspendLayout()
            If CheckSelectedUserExists(displayname) Then
                For i = FLPUser.Controls.Count - 1 To 0 Step -1
                    If TypeOf FLPUser.Controls(i) Is CurveUser Then
                        Dim cu = DirectCast(FLPUser.Controls(i), CurveUser)
                        If cu.lblDisplayname.Text.Equals(displayname) Then
                            RemoveHandler cu.RemoveUser, AddressOf RemoveUserBox
                            RemoveHandler cu.UpdateRole, AddressOf UpdateRoleInSelectedUser
                            RemoveSelectedUser(displayname)
                            FLPUser.Controls.Remove(cu)
                            ' The chip raised this call, so it is disposed once its handler has returned.
                            If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf cu.Dispose)) Else cu.Dispose()
                            Exit For
                        End If
                    End If
                Next
            End If

            For Each ctrl As Control In FLPUser.Controls
                If TypeOf ctrl Is TextBox Then
                    ctrl.Size = New Drawing.Size(100, 24)
                    Exit For
                End If
            Next

            AddUserInRUser(displayname)
            FLPUser.ResumeLayout()
            CheckVerticalScrollbarExists()
            RaiseUsersCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' When no scrollbar shows and the control is at least 50 px tall, the host shrinks by 30 px.
    ''' If that brings a scrollbar back, Me.Height is read again and 30 px are added to it. Example:
    ''' at 80 px the host is set to 50; if a scrollbar appears and the control is now 50, the host
    ''' returns to 80.
    ''' </summary>
    Private Sub CheckVerticalScrollbarExists()
        Try
            If Not FLPUser.VerticalScroll.Visible Then
                Dim height As Short
                If Me.Size.Height >= 50 Then
                    height = Me.Height - 30
                    SetHeightToParentControl(height)
                    If FLPUser.VerticalScroll.Visible Then
                        height = Me.Height + 30
                        SetHeightToParentControl(height)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when no height control is set.
    ''' </summary>
    Private Sub SetHeightToParentControl(ByVal h As Short)
        If Not _parentHeightIncreaseControl Is Nothing Then
            _parentHeightIncreaseControl.Height = h
        End If
    End Sub
    ''' <summary>
    ''' Backing field of ParentHeightIncreaseControl, read by SetHeightToParentControl.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    Private _parentHeightIncreaseControl As Control
    ''' <summary>
    ''' Commits the grid's current row. An already selected name just clears the search. Otherwise a
    ''' chip is added with the cell's key and flags, and the name leaves RemovedUsers. Clearing the
    ''' text hides the grid through UserTextChanged, and the panel scrolls to keep the text box
    ''' visible.
    ''' </summary>
    Private Sub SelectUser()

        Try
            If dgvUsers.CurrentRow Is Nothing Then
                Exit Sub
            End If
            Dim userCell = dgvUsers.Item(0, dgvUsers.CurrentRow.Index)
            If CheckSelectedUserExists(userCell.Value) Then
                txtUser.Clear()
                dgvUsers.Visible = False
                txtUser.Focus()
                Exit Sub
            End If
            If dgvUsers.RowCount = 0 Then Exit Sub
            Dim user As PlainTextAndImageCell = DirectCast(userCell, PlainTextAndImageCell)
            AddUserBox(userCell.Value, userCell.Tag, user.IsGroup, user.IsCustomGroup, IIf(IsShowRole, "M", ""), True, user.IsChatRoom)
            RemoveUserInRUser(userCell.Value)
            txtUser.Clear()
            txtUser.Focus()
            dgvUsers.Visible = False
            RaiseUsersCount()

            FLPUser.ScrollControlIntoView(txtUser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by SelectUser and RemoveUserBox so that both report the count after the list changes.
    ''' </summary>
    Private Sub RaiseUsersCount()
        RaiseEvent UsersCount(SelectedUsers.Count)
    End Sub
    ''' <summary>
    ''' Clears the box only when its text equals the watermark exactly, so typed text identical to
    ''' it is cleared too.
    ''' </summary>
    Private Sub txtUser_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUser.GotFocus
        If Not String.IsNullOrEmpty(WaterMarkText) Then
            If txtUser.Text.Equals(WaterMarkText) Then
                txtUser.Text = String.Empty
                txtUser.ForeColor = IIf(_isAppliedTheme, Template.HEADER_FORE_COLOR2, Color.Black)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Restores the gray watermark whenever the box is left empty.
    ''' </summary>
    Private Sub txtUser_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUser.LostFocus
        If Not String.IsNullOrEmpty(WaterMarkText) Then
            If String.IsNullOrEmpty(txtUser.Text) Then
                txtUser.Text = WaterMarkText
                txtUser.ForeColor = Color.Gray
            End If
        End If
    End Sub
    ''' <summary>
    ''' Records each name once, and only while WantRemovedUsers is True.
    ''' </summary>
    Private Sub AddUserInRUser(ByVal name As String)
        Try
            If WantRemovedUsers AndAlso Not RemovedUsers.Contains(name) Then
                RemovedUsers.Add(name)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Undoes AddUserInRUser when a name is picked again.
    ''' </summary>
    Private Sub RemoveUserInRUser(ByVal name As String)
        Try
            If WantRemovedUsers Then
                RemovedUsers.Remove(name)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clicking empty panel space focuses the search box, so the whole panel behaves as one input
    ''' field.
    ''' </summary>
    Private Sub FLPUser_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FLPUser.MouseClick
        txtUser.Focus()
    End Sub
    ''' <summary>
    ''' Sets the flag first so that chips added later are themed, then restyles the panel, the text
    ''' box and every existing chip.
    ''' </summary>
    Public Sub SetThemeColor()
        Try
            _isAppliedTheme = True
            FLPUser.BackColor = Template.BACKGROUND_COLOR
            txtUser.BackColor = Template.BACKGROUND_COLOR
            txtUser.ForeColor = Template.HEADER_FORE_COLOR2
            SetBgToFlowLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetBgToFlowLayout()
        Try
            For i As Int16 = FLPUser.Controls.Count - 1 To 0 Step -1
                If TypeOf FLPUser.Controls(i) Is CurveUser Then
                    DirectCast(FLPUser.Controls(i), CurveUser).SetBackColor()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Tab is normally used for focus navigation before KeyDown sees it, so the selection is
    ''' committed here; IsInputKey False then lets focus move on.
    ''' </summary>
    Private Sub txtUser_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles txtUser.PreviewKeyDown
        Select Case e.KeyCode
            Case Keys.Tab
                SelectUser()
                e.IsInputKey = False
        End Select
    End Sub
End Class
