' Shows and edits the list of users a note is shared with, each holding a role code of R (Read), W
' (Read & Write) or O (Owner). On load, LoadSharedUsers calls AddColumns, which fills _Emails with
' every user except the current one, builds the dgvShareNotes columns and the dgvRole popup. It
' then binds a DataTable made from the passed list, from the repository by NoteID, or from a
' single Owner row for the current user. Typing in txtUser filters _Emails into the dgvUsers
' suggestion popup, lblAdd appends a row from txtUser and cboRole, and clicking a Role cell opens
' dgvRole, whose row Tags are written back as the role code. Cells of all three grids are
' owner-drawn in CellPainting handlers. lblSaveNotes requires at least one Owner, rebuilds
' SharedUserList from the table and closes with DialogResult OK; AddColumns and ShareNotes_Load
' lay the form out differently depending on lblSaveNotes.Visible.
Imports System.Drawing.Drawing2D
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User

Public Class ShareNotes
    Inherits BELREDOR.Plugin.frmBorder
    ''' <summary>
    ''' Holds the shares passed to the constructor, or Nothing. When it is Nothing, LoadSharedUsers
    ''' reads the shares from the repository. lblSaveNotes_Click clears and refills this same list
    ''' object, or creates one when it is Nothing, so a list passed in is changed in place.
    ''' </summary>
    Public SharedUserList As List(Of NotesUser)

    ''' <summary>
    ''' keyy is stored as text and parsed only through NoteID. Any exception from designer
    ''' initialisation or the assignments is passed to LogData and not rethrown.
    ''' </summary>
    Public Sub New(keyy As String, sharenotesuser As List(Of NotesUser))
        Try
            ' This call is required by the designer.
            InitializeComponent()
            key = keyy
            SharedUserList = sharenotesuser
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private key As String
    ''' <summary>
    ''' Val reads the leading number of the key, so "42" gives 42, "12x" gives 12 and text with no
    ''' leading digits gives 0. LoadSharedUsers treats 0 or less as a note with no stored shares.
    ''' </summary>
    Public ReadOnly Property NoteID As Long
        Get
            Return Val(key)
        End Get
    End Property
    ''' <summary>
    ''' Candidate users for the suggestion popup and for lblAdd's validation. AddColumns appends to
    ''' it without clearing it first, and it never holds the current user. Names are compared with
    ''' Equals, so the match is exact and case-sensitive.
    ''' </summary>
    Private _Emails As New List(Of NoteUser)
    ''' <summary>
    ''' A value of -1 means no row. ShowRolegrid inspects the row only when the value is 0 or more,
    ''' and then resets it to -1.
    ''' </summary>
    Private _editindex As Integer = -1
    ' #Region "Sub"  '
    Private Function GetRoles() As List(Of UserListItem)
        ' Builds a new list on each call, always in the order Read, Read & Write, Owner. RoleName
        ' is the translated display text and RoleValue is the one-letter code stored in the Role
        ' column. The grid combo column, cboRole and dgvRole all draw from this, so all three show
        ' the same order.
        Return New List(Of UserListItem) From {New UserListItem() With {.RoleName = ChangeLanguageForText("Read"), .RoleValue = "R"}, New UserListItem() With {.RoleName = ChangeLanguageForText("Read & Write"), .RoleValue = "W"}, New UserListItem() With {.RoleName = ChangeLanguageForText("Owner"), .RoleValue = "O"}}
    End Function
    ''' <summary>
    ''' Refreshes the dgvUsers suggestion popup for the term in searchVal. Each change of txtUser's
    ''' text calls this through TextBox_TextChanged.
    ''' </summary>
    Private Sub TtextChanged(searchVal As String)
        Try
            Dim matchedCount As Integer = 0
            searchVal = Trim(searchVal)
            ' Only the text after the last semicolon is searched. For example, "ann; bo" searches
            ' for "bo".
            If searchVal.IndexOf(";") > -1 Then
                Dim cindex As Int16 = searchVal.LastIndexOf(";")
                searchVal = Trim(searchVal.Substring(cindex + 1))
            End If
            ' An empty term clears and hides the popup instead of listing every user.
            If String.IsNullOrEmpty(searchVal) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Return
            End If
            ' The single dgvUsers column is inserted in ShareNotes_Load after the TextChanged
            ' handler is attached, so any text change before that point returns here.
            If dgvUsers.ColumnCount = 0 Then Return
            ' The leading space lets Contains match the start of any later word. For example, "bo"
            ' matches "ANN BOYD" through " BO", while StartsWith covers the first word, so a user
            ' matches when any word of the name begins with the term.
            Dim searchValU As String = " " & UCase(searchVal)

            Dim foundedte As IEnumerable(Of NoteUser) = _Emails.Where(Function(u) u.Name.StartsWith(searchVal, StringComparison.OrdinalIgnoreCase) OrElse UCase(u.Name).Contains(searchValU))
            ' Matches are ordered by highest Rank first and cut to at most 50 rows.
            Dim founded As IEnumerable(Of NoteUser) = foundedte.[Select](Function(c) c).OrderByDescending(Function(c) c.Rank).Take(50)
            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' With AllowUserToAddRows off and the rows just cleared, RowCount is 0 here, so
            ' matchedCount always indexes the row that Rows.Add has just created.
            matchedCount = dgvUsers.RowCount
            For Each item As NoteUser In founded
                dgvUsers.Rows.Add(item.Name)
                Dim cell0Font As New Font("Segoe UI", 11, FontStyle.Regular)

                dgvUsers.Rows(matchedCount).Height = 20
                dgvUsers.Item(0, matchedCount).ReadOnly = True
                dgvUsers.Item(0, matchedCount).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers.Item(0, matchedCount).Style.Font = cell0Font
                ' The UserId is kept in the cell Tag. The cast requires the column's cells to be
                ' PlainTextAndImageCell.
                CType(dgvUsers.Item(0, matchedCount), PlainTextAndImageCell).Tag = item.UserId
                matchedCount += 1
            Next
            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If

            If dgvUsers.RowCount > 0 Then
                txtUser.PointToScreen(txtUser.Location)
                ' The popup is aligned with txtUser's left edge and placed 32 px below the top of
                ' PnlAddUser.
                dgvUsers.Location = New Point(txtUser.Location.X + 2, PnlAddUser.Location.Y + 32)
                dgvUsers.Width = txtUser.Width - 5
                ' Each row is given 25 px of height, up to 4 rows, so 3 matches give 75 px. From 5
                ' rows on, the height is fixed at 110 and the grid scrolls.
                If dgvUsers.RowCount < 5 Then
                    dgvUsers.Height = dgvUsers.RowCount * 25
                Else
                    dgvUsers.Height = 110

                End If
                ' The first match is preselected, so Enter in txtUser picks it and the first Down
                ' moves to the second row.
                dgvUsers.Item(0, 0).Selected = True
                dgvUsers.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hides the add-user panel and the OK label. AddColumns and ShareNotes_Load branch on
    ''' lblSaveNotes.Visible to choose the editable or read-only layout.
    ''' </summary>
    Sub HideAddOkbutton()
        PnlAddUser.Visible = False
        lblSaveNotes.Visible = False
    End Sub
    Sub ShowAddOkbutton()
        PnlAddUser.Visible = True
        lblSaveNotes.Visible = True
    End Sub
    ''' <summary>
    ''' Fills _Emails and builds the dgvShareNotes columns. Column 0 is always UserName, bound to
    ''' UserDisplayName. In the editable layout, column 1 is the Role combo and column 2 the Delete
    ''' image. Otherwise column 1 is the read-only RoleLabel text. The painting and key handlers
    ''' address columns by index 1 and 2, so this order must be kept.
    ''' </summary>
    Private Sub AddColumns()
        Try
            Dim userinfos As List(Of UserInfo) = UserServices.GetUserList()
            Dim sortedUsers As List(Of UserInfo) = userinfos.OrderBy(Function(u) u.Name).ToList()
            Dim allUsers As List(Of UserInfo) = UserServices.GetUserList()
            Dim default1 As List(Of UserInfo) = allUsers.OrderBy(Function(u) u.Name).ToList()
            default1.Insert(0, New UserInfo() With {.UserId = 0, .Name = "-- Select --"})
            Dim user1 As UserInfo = UserServices.GetCurrentUser()
            For Each _user As UserInfo In sortedUsers
                ' The current user is excluded by Key comparison, so lblAdd rejects the current
                ' user's own name as unknown.
                If Not _user.Key.Equals(user1.Key) Then
                    _Emails.Add(New NoteUser() With {.Name = _user.Name, .UserId = _user.UserId, .Rank = _user.Rank})
                End If

            Next
            dgvShareNotes.Columns.Clear()
            dgvShareNotes.Tag = "S"
            dgvShareNotes.RowTemplate.Height = 46
            Dim txtcolumn2 As New TextAndImageColumn(TextAndImageType.Plain)
            txtcolumn2.HeaderText = "User"
            txtcolumn2.Name = "UserName"
            txtcolumn2.Width = 310
            txtcolumn2.ReadOnly = True
            txtcolumn2.DefaultCellStyle.SelectionBackColor = Color.White
            txtcolumn2.DataPropertyName = "UserDisplayName"
            txtcolumn2.DefaultCellStyle.NullValue = ""
            dgvShareNotes.Columns.Add(txtcolumn2)
            ' In the read-only layout the user column widens from 310 to 385 px, since no Role
            ' combo or Delete column follows it.
            If lblSaveNotes.Visible = False Then
                txtcolumn2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                txtcolumn2.Width = 385
            End If
            If lblSaveNotes.Visible Then
                Dim role As DataGridViewComboBoxColumn = New DataGridViewComboBoxColumn()
                role.HeaderText = "Role"
                role.Name = "Role"

                role.DefaultCellStyle.SelectionBackColor = Color.White
                role.DefaultCellStyle.Font = cboRole.Font
                role.DefaultCellStyle.Padding = New Padding(0, 10, 4, 10)
                role.DataPropertyName = "Role"
                If (lblSaveNotes.Visible) Then
                    role.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If
                role.FlatStyle = FlatStyle.Flat
                ' ValueMember makes the cell store the code R, W or O, which matches the Role
                ' column of the bound DataTable, while the cell shows RoleName.
                role.ValueMember = "RoleValue"
                role.DisplayMember = "RoleName"
                role.DataSource = GetRoles()
                dgvShareNotes.Columns.Add(role)
                dgvShareNotes.AllowUserToResizeColumns = False
                Dim dgvimg As New DataGridViewImageColumn
                ' Clicking this column removes the row; see dgvShareNotes_CellContentClick.
                dgvimg.Image = My.Resources.clear
                dgvimg.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgvimg.Width = 50
                dgvimg.HeaderText = ""
                dgvimg.DefaultCellStyle.SelectionBackColor = Color.White
                dgvimg.Name = "Delete"
                dgvShareNotes.Columns.Add(dgvimg)
            Else

                Dim txtcolumn As New TextAndImageColumn(TextAndImageType.Plain)
                txtcolumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                txtcolumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                txtcolumn.HeaderText = ""
                txtcolumn.ReadOnly = True
                txtcolumn.DataPropertyName = "Role"
                txtcolumn.DefaultCellStyle.SelectionBackColor = Color.White

                txtcolumn.Name = "RoleLabel"
                txtcolumn.DefaultCellStyle.NullValue = ""
                dgvShareNotes.Columns.Add(txtcolumn)
            End If
            dgvShareNotes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
            dgvShareNotes.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

            ' The role popup is built here, after the main grid's columns exist.
            InitDgvRole()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the dgvRole popup once. The column-count guard keeps repeated calls from adding a
    ''' second Paint handler and a second set of role rows.
    ''' </summary>
    Private Sub InitDgvRole()
        Try
            If dgvRole.Columns.Count > 0 Then
                Return
            End If

            dgvRole.RowTemplate.Height = 22
            dgvRole.BorderStyle = BorderStyle.None
            AddHandler dgvRole.Paint, AddressOf DgvRole_Paint

            Dim txtcolumn As New TextAndImageColumn(TextAndImageType.Plain)
            txtcolumn.Name = "RoleName"
            txtcolumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            txtcolumn.ReadOnly = True
            txtcolumn.DefaultCellStyle.SelectionBackColor = Color.FromArgb(229, 231, 235)
            txtcolumn.DefaultCellStyle.SelectionForeColor = Color.Black
            txtcolumn.DefaultCellStyle.Font = cboRole.Font
            txtcolumn.DefaultCellStyle.Padding = New Padding(8, 0, 0, 0)
            txtcolumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dgvRole.Columns.Add(txtcolumn)
            For Each role In GetRoles()
                Dim i As Integer = dgvRole.Rows.Add(New Object() {role.RoleName})
                ' The role code is kept in the Tag. dgvRole_CellMouseClick and dgvRole_KeyDown
                ' copy it into the Role cell, and dgvShareNotes_CellMouseClick compares it with
                ' the cell's current code to preselect a row.
                CType(dgvRole.Item(0, i), PlainTextAndImageCell).Tag = role.RoleValue
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a 1 px frame around the popup. A rectangle drawn with DrawRectangle covers width + 1
    ''' pixels, so the -1 keeps the right and bottom edges inside the control.
    ''' </summary>
    Private Sub DgvRole_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Try

            Using borderPen As New Pen(Color.FromArgb(209, 213, 219), 1)
                e.Graphics.DrawRectangle(borderPen, 0, 0, dgvRole.Width - 1, dgvRole.Height - 1)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a role code to its translated name. Any other input, including an empty string, matches
    ''' no Case and returns Nothing.
    ''' </summary>
    Private Function GetRoleName(role As String) As String
        Select Case role
            Case "O"
                Return ChangeLanguageForText("Owner")
            Case "R"
                Return ChangeLanguageForText("Read")
            Case "W"
                Return ChangeLanguageForText("Read & Write")
        End Select

    End Function
    ''' <summary>
    ''' Builds the new row from txtUser's text and cboRole's selected item, leaving UserID as
    ''' DBNull; lblSaveNotes_Click later resolves the user by display name. If cboRole has no
    ''' selected item, reading RoleValue throws, the error goes to LogData and no row is added.
    ''' </summary>
    Private Sub AddNewRow(dt As DataTable)
        Try
            Dim dr As DataRow = dt.NewRow()
            dr("UserDisplayName") = txtUser.TBox.Text
            dr("Role") = CType(cboRole.CBox.SelectedItem, UserListItem).RoleValue
            dt.Rows.Add(dr)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the two txtUser handlers that ShareNotes_Load attached.
    ''' </summary>
    Private Sub ShareNotes_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler txtUser.TBox.PreviewKeyDown, AddressOf TextBox_KeyPress
        RemoveHandler txtUser.TBox.TextChanged, AddressOf TextBox_TextChanged
    End Sub
    ''' <summary>
    ''' Escape reaches the form's own KeyDown even when a child control has focus, because
    ''' ShareNotes_Load sets KeyPreview.
    ''' </summary>
    Private Sub ShareNotes_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub


    ' #End Region

    ' #Region "Events"   '
    Private Sub ShareNotes_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' LoadSharedUsers runs first, so the grid columns and data exist before anything else is
        ' set up. The Cancel or Close caption depends on lblSaveNotes.Visible, like the layout
        ' chosen in AddColumns.
        Try
            lblTitle.Text = ChangeLanguageForText("Share with Users") & " - " & PRODUCT_NAME
            Me.KeyPreview = True
            LoadSharedUsers()


            AddHandler txtUser.TBox.PreviewKeyDown, AddressOf TextBox_KeyPress
            AddHandler txtUser.TBox.TextChanged, AddressOf TextBox_TextChanged

            txtUser.WaterMarkText = ChangeLanguageForText("Add User")
            lblSaveNotes.Text = ChangeLanguageForText("Ok")
            If lblSaveNotes.Visible Then
                lblCancelNotes.Text = ChangeLanguageForText("Cancel")
            Else
                lblCancelNotes.Text = ChangeLanguageForText("Close")
            End If

            lblAdd.Text = ChangeLanguageForText("Add")
            dgvUsers.AllowUserToAddRows = False
            Dim txtcolumn2 As New TextAndImageColumn(TextAndImageType.Plain)
            txtcolumn2.Image = My.Resources.useronline1
            txtcolumn2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            txtcolumn2.ReadOnly = True
            txtcolumn2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' This single fill column is the one that TtextChanged waits for and whose cells it
            ' casts to PlainTextAndImageCell.
            dgvUsers.Columns.Insert(0, txtcolumn2)
            dgvShareNotes.CellBorderStyle = DataGridViewCellBorderStyle.None
            ' cboRole gets its own new roles list through a BindingSource. The Display and Value
            ' members name properties of UserListItem.
            cboRole.CBox.DataSource = New BindingSource(GetRoles(), Nothing)
            cboRole.CBox.DisplayMember = "RoleName"

            cboRole.CBox.ValueMember = "RoleValue"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the rows to show. If NoteID &gt; 0 and a list was passed in, that list is used; if
    ''' NoteID &gt; 0 and none was passed, the repository is queried; otherwise an empty list is
    ''' used. An empty result receives the current user as Owner, so a new share starts out passing
    ''' the owner check in lblSaveNotes_Click. When the passed-in list is used, that row is added to
    ''' the caller's list itself.
    ''' </summary>
    Private Sub LoadSharedUsers()
        Try
            AddColumns()
            Dim dtSharedUsers As DataTable
            Dim repo = New OMRepository(OM_DB_PATH)
            Dim sharedUsers As List(Of NotesUser)
            If (NoteID > 0) Then

                If (SharedUserList Is Nothing) Then
                    sharedUsers = repo.GetNotesUserList(NoteID)
                Else
                    sharedUsers = SharedUserList
                End If
            Else
                sharedUsers = New List(Of NotesUser)()
            End If
            If (sharedUsers.Count = 0) Then
                sharedUsers.Add(New NotesUser() With {.UserID = BELREDOR.User.UserServices.GetCurrentUser.UserId, .UserDisplayName = BELREDOR.User.UserServices.GetCurrentUser.Name, .Role = "O"})
            End If
            ' Other methods read the columns UserDisplayName, Role and UserID from this table by
            ' name, so the table must carry NotesUser's properties under those names.
            dtSharedUsers = ListDatatable.ToDataTable(sharedUsers)
            ' With automatic columns off, only the columns built in AddColumns are shown, and they
            ' bind to the table through DataPropertyName.
            dgvShareNotes.AutoGenerateColumns = False
            dgvShareNotes.AllowUserToAddRows = False
            dgvShareNotes.DefaultCellStyle.SelectionBackColor = Color.White
            dgvShareNotes.DataSource = dtSharedUsers
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clicking a role row writes its Tag code into the Role cell of the main grid's current row,
    ''' then hides the popup. Clicks on the header row, index -1, are ignored.
    ''' </summary>
    Private Sub dgvRole_CellMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvRole.CellMouseClick
        If e.RowIndex >= 0 Then
            dgvShareNotes.Rows(dgvShareNotes.CurrentRow.Index).Cells("Role").Value = dgvRole.Item(0, e.RowIndex).Tag
            dgvShareNotes.Focus()
            dgvRole.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Copies the clicked suggestion into txtUser. This sets the text and so runs TtextChanged
    ''' again, then the popup is hidden.
    ''' </summary>
    Private Sub dgvUsers_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseClick
        Try
            If e.RowIndex >= dgvUsers.RowCount Then Return
            txtUser.TBox.Text = dgvUsers.Item(0, e.RowIndex).Value
            dgvUsers.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a dgvRole cell's text 10 px in from the left, cut with an ellipsis when too wide.
    ''' NoPrefix keeps the "&amp;" in "Read &amp; Write" as a literal character.
    ''' </summary>
    Private Sub RenderCellRoleText(e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Using cellFont As New System.Drawing.Font("Segoe UI", 9, FontStyle.Regular)
            Dim fgcolor As Color = If(dgv.Item(e.ColumnIndex, e.RowIndex).Selected, Color.Black, Color.Black)
            Dim s As String = If((dgv.Item(e.ColumnIndex, e.RowIndex).Value), "").ToString()
            Dim rect As New Rectangle(e.CellBounds.X + 10, e.CellBounds.Y, e.CellBounds.Width - 14, e.CellBounds.Height)
            TextRenderer.DrawText(e.Graphics, s, cellFont, rect, fgcolor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            End Using


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the content of dgvShareNotes cells that dgvShareNotes_CellPainting does not route
    ''' elsewhere, which in the shown layout means column 0 data rows. Text equal to a role name or
    ''' code gets a tinted colour and is drawn at the cell's left edge. The text
    ''' "System.Drawing.Bitmap" draws the clear icon. Any other text is treated as a user name and
    ''' drawn beside a round photo.
    ''' </summary>
    Private Sub RenderCellShareNotesText(e As DataGridViewCellPaintingEventArgs, dgv As DataGridView)
        Try


            If e.RowIndex >= 0 Then
                Dim cellText As String = e.FormattedValue.ToString()

                Dim rect As Rectangle = e.CellBounds
                If cellText IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellText.ToString()) Then

                    Using cellFont As New Font("Segoe UI", 10, FontStyle.Regular), textFormat As StringFormat = New StringFormat()
                    textFormat.Alignment = StringAlignment.Center
                    Dim rectFb As RectangleF = New RectangleF(0, 0, rect.Width, rect.Height)
                    Dim rectf1 As RectangleF = New RectangleF(rect.Width / 2, 1, rect.Width, rect.Height)
                    Dim Color1 As Color = ColorTranslator.FromHtml("#e5f1fe")

                    ' Default text position: centred on a point 25 px right of the cell's middle.
                    ' For a 310 px cell and text 80 px wide, cellW = 180 and X = 140. Every text
                    ' branch below except the Bitmap case replaces X.
                    Dim cellW As Double = (rect.Width / 2) + 25
                    Dim stringsize As Size = TextRenderer.MeasureText(cellText, cellFont)
                    Dim drawPoint As New Point(cellW - (stringsize.Width / 2), rect.Y + 13)
                    Select Case cellText
                        Case ChangeLanguageForText("Read")
                            cellText = ChangeLanguageForText("Read")
                            Color1 = ColorTranslator.FromHtml("#f2dede")
                            drawPoint.X = rect.X
                        Case ChangeLanguageForText("Read & Write")
                            cellText = ChangeLanguageForText("Read & Write").Replace("&", "&&")
                            Color1 = ColorTranslator.FromHtml("#fcf8e3")
                            drawPoint.X = rect.X
                        Case ChangeLanguageForText("Owner")
                            cellText = ChangeLanguageForText("Owner")
                            Color1 = ColorTranslator.FromHtml("#dff0d8")
                            drawPoint.X = rect.X
                        Case "O"
                            cellText = ChangeLanguageForText("Owner")
                            Color1 = ColorTranslator.FromHtml("#dff0d8")
                            drawPoint.X = rect.X
                        Case "W"
                            cellText = ChangeLanguageForText("Read && Write")
                            Color1 = ColorTranslator.FromHtml("#fcf8e3")
                            drawPoint.X = rect.X
                        Case "R"
                            cellText = ChangeLanguageForText("Read")
                            Color1 = ColorTranslator.FromHtml("#f2dede")
                            drawPoint.X = rect.X
                        ' A Bitmap value's ToString returns its type name, so this case catches a
                        ' cell whose value is an image object.
                        Case "System.Drawing.Bitmap"
                            e.Graphics.DrawImageUnscaled(My.Resources.clear, e.CellBounds.X + 10, e.CellBounds.Y + 20)

                        Case Else
                            ' Only in the editable layout, the current user's own row gets a 1×1
                            ' bitmap in column 2, which replaces the clear icon in that row's
                            ' Delete cell.
                            If (lblSaveNotes.Visible) Then

                                If cellText.Equals(BELREDOR.User.UserServices.GetCurrentUser.Name) Then
                                    dgvShareNotes.Item(2, e.RowIndex).Value = New Bitmap(1, 1)
                                End If
                            End If
                            ' The name starts 45 px in, leaving room for the photo drawn at X + 4.
                            drawPoint.X = rect.X + 45
                            ' If no user has this display name, uid stays 0 and GetUsersPhoto
                            ' receives the name as well.
                            Dim uinfo = UserServices.GetUserByName(cellText)
                            Dim uid As Long
                            If (uinfo IsNot Nothing) Then
                                uid = uinfo.UserId
                            End If
                            Dim img As Image = PLUGIN_HOST.GetUsersPhoto(uid, cellText)
                            If (img IsNot Nothing) Then
                                ' The photo is drawn at its own size and clipped to an ellipse.
                                ' The brush is moved to the ellipse's top-left corner, so the
                                ' image is not tiled from the Graphics origin.
                                Dim photoBounds As New Rectangle(e.CellBounds.X + 4, e.CellBounds.Y + 4, img.Width, img.Height)
                                Dim level As SmoothingMode = e.Graphics.SmoothingMode
                                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

                                Using path As GraphicsPath = New GraphicsPath()
                                    path.AddEllipse(photoBounds)
                                    Using photoBrush As TextureBrush = New TextureBrush(img)
                                        photoBrush.TranslateTransform(photoBounds.X, photoBounds.Y)
                                        e.Graphics.FillPath(photoBrush, path)
                                    End Using
                                End Using

                                ' The previous smoothing mode is restored, so the rest of the
                                ' painting on this Graphics is not anti-aliased.
                                e.Graphics.SmoothingMode = level
                            End If

                    End Select

                    Using myBrush As New LinearGradientBrush(rectFb, Color1, Color1, LinearGradientMode.Vertical), myPen As New Pen(Color.LightYellow, 1)

                        Using font1 As New Font("Segoe UI", 10, FontStyle.Regular), myBrush1 As New SolidBrush(Color.Black)
                        Dim font2 As Font = cboRole.Font
                        ' Column 0 text uses 10 pt Segoe UI. Column 1 uses cboRole's font, 1 px
                        ' lower.
                        If e.ColumnIndex = 0 Then

                            TextRenderer.DrawText(e.Graphics, cellText, font1, drawPoint, Color.Black)
                        ElseIf e.ColumnIndex = 1 Then
                            drawPoint.Y += 1
                            TextRenderer.DrawText(e.Graphics, cellText, font2, drawPoint, Color.Black)
                        End If
                        End Using


                    End Using
                    End Using
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws dgvUsers suggestion text at 4,3 inside the cell: white on a selected row, black
    ''' otherwise.
    ''' </summary>
    Private Sub RenderCellText(e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try

            Dim cellText As String = e.FormattedValue.ToString()
            Dim cellW As Integer = cellText.Length
            Dim textLocation As Point = New Point(e.CellBounds.X + 4, e.CellBounds.Y + 3)
            Using font2 As New Font("Segoe UI", 9, FontStyle.Regular)
            If dgv.Item(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString(), font2, textLocation, Color.White)

            Else
                TextRenderer.DrawText(e.Graphics, dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString(), font2, textLocation, Color.Black)

            End If
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paints every part of the cell except ContentForeground, then draws the text itself. Handled
    ''' stops the grid's default painting from drawing the text a second time.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvUsers)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Uses the same part-painting pattern as dgvUsers, with the role text drawn by
    ''' RenderCellRoleText.
    ''' </summary>
    Private Sub dgvRole_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvRole.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        RenderCellRoleText(e, dgvRole)

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Tab or Enter applies the highlighted role, just like a click. Up and Down move the highlight
    ''' one row. When the popup has two rows or fewer, the method exits before SuppressKeyPress, so
    ''' the arrow keys are left to the grid's own handling.
    ''' </summary>
    Private Sub dgvRole_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvRole.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    dgvShareNotes.Rows(dgvShareNotes.CurrentRow.Index).Cells("Role").Value = dgvRole.Item(0, dgvRole.CurrentCell.RowIndex).Tag
                    dgvRole.Visible = False
                    e.SuppressKeyPress = True
                Case Keys.Up
                    If dgvRole.Rows.Count <= 2 Then Exit Sub
                    If dgvRole.CurrentRow.Index - 1 >= 0 Then
                        ' Selecting the neighbour cell moves the highlight. At the first row the
                        ' index check stops the move, but the key is still suppressed.
                        CType(dgvRole(0, dgvRole.CurrentCell.RowIndex - 1), PlainTextAndImageCell).Selected = True
                        dgvRole.Focus()
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvRole.Rows.Count <= 2 Then Exit Sub
                    If dgvRole.CurrentRow.Index < dgvRole.Rows.Count - 1 Then
                        CType(dgvRole(0, dgvRole.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvRole.Focus()
                    End If
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors dgvRole_KeyDown for the suggestion popup. Tab or Enter copies the highlighted name
    ''' into txtUser and hides the popup.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvUsers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Enter
                    txtUser.TBox.Text = dgvUsers.Item(0, dgvUsers.CurrentCell.RowIndex).Value
                    dgvUsers.Visible = False
                    e.SuppressKeyPress = True
                Case Keys.Up
                    If dgvUsers.Rows.Count <= 2 Then Exit Sub
                    If dgvUsers.CurrentRow.Index - 1 >= 0 Then
                        CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex - 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvUsers.Rows.Count <= 2 Then Exit Sub
                    If dgvUsers.CurrentRow.Index < dgvUsers.Rows.Count - 1 Then
                        CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates before changing anything. If no row has role O, for example a table with only R
    ''' and W rows, a message is shown and the method returns with SharedUserList and the dialog
    ''' left as they were.
    ''' </summary>
    Private Sub lblSaveNotes_Click(sender As System.Object, e As System.EventArgs) Handles lblSaveNotes.Click
        Try
            Dim uinfo As UserInfo
            Me.Cursor = Cursors.WaitCursor
            Dim dt As DataTable = dgvShareNotes.DataSource
            Dim hasOwner As Boolean = False
            For Each dr As DataRow In dt.Rows
                ' The DBNull check comes first because comparing DBNull with "O" would throw.
                If Not (IsDBNull(dr("Role"))) Then
                    If dr("Role") = "O" Then
                        hasOwner = True
                        Exit For
                    End If
                End If
            Next
            If (Not hasOwner) Then
                MessageBox.Show("Atleast One Owner must Exists!", PRODUCT_NAME)
                txtUser.TBox.Focus()
                Exit Sub
            End If
            ' Rebuilding in place keeps the list object that was passed to the constructor.
            If (SharedUserList Is Nothing) Then
                SharedUserList = New List(Of NotesUser)()
            Else
                SharedUserList.Clear()
            End If
            For Each dr As DataRow In dt.Rows
                ' Rows whose user name is DBNull or empty are skipped.
                If (Not (IsDBNull(dr("UserDisplayName"))) AndAlso Not (dr("UserDisplayName") = "")) Then

                    ' Users are resolved by display name. A row whose name matches no user is left
                    ' out of the result without any message.
                    uinfo = UserServices.GetUserByName(dr("UserDisplayName"))
                    If (uinfo IsNot Nothing) Then
                        ' A missing role defaults to R, and the default is also written back into
                        ' the DataTable row.
                        If IsDBNull(dr("Role")) OrElse String.IsNullOrEmpty(dr("Role")) Then
                            dr("Role") = "R"
                        End If
                        ' Entries are de-duplicated by UserID, and the first row wins. A user
                        ' added once as W and again as R is saved as W.
                        If (SharedUserList.Where(Function(u) u.UserID = uinfo.UserId).Count = 0) Then

                            ' NoteID is 0 for a key with no leading number, and that value is
                            ' stored as is.
                            SharedUserList.Add(New NotesUser() With {.NoteID = NoteID, .UserDisplayName = dr("UserDisplayName"), .UserID = uinfo.UserId, .Role = dr("Role"), .IsActive = True})
                        End If

                    End If
                End If
            Next
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Finally also runs on the early Exit Sub after the missing-owner message, so the
            ' cursor is always restored.
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub lblCancelNotes_Click(sender As System.Object, e As System.EventArgs) Handles lblCancelNotes.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Adds a row to the bound table and assigns the same table back as DataSource.
    ''' </summary>
    Private Sub AddNewRow()
        Dim dt As DataTable = dgvShareNotes.DataSource
        AddNewRow(dt)
        dgvShareNotes.DataSource = dt
    End Sub

    ''' <summary>
    ''' Starting any edit hides both popups. Edits in the Role column are cancelled, so the role
    ''' changes only through the dgvRole popup.
    ''' </summary>
    Private Sub dgvShareNotes_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvShareNotes.CellBeginEdit
        dgvUsers.Visible = False
        dgvRole.Visible = False
        If e.ColumnIndex = 1 Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' A click on a Delete cell removes the row, and with it the bound DataTable row. A click on an
    ''' empty Role cell sets it to R.
    ''' </summary>
    Private Sub dgvShareNotes_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvShareNotes.CellContentClick
        Try
            Dim dgv As DataGridView = DirectCast(sender, DataGridView)

            If e.RowIndex >= 0 Then
                Select Case dgv.Columns(e.ColumnIndex).Name
                    Case "Delete"
                        dgv.Rows.Remove(dgv.Rows(e.RowIndex))
                    Case "Role"
                        If (dgv.Rows(e.RowIndex).Cells("Role").Value = "") Then

                            dgv.Rows(e.RowIndex).Cells("Role").Value = "R"
                        End If
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' After an edit of the user column ends while the suggestion popup is closed, text that is not
    ''' an exact name in _Emails is put back to the name of the row's UserID, if there is one. For
    ''' example, "Jo" typed on the row of user 7 reverts to user 7's name.
    ''' </summary>
    Private Sub dgvShareNotes_CellEndEdit(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvShareNotes.CellEndEdit
        Try


            If e.ColumnIndex = 0 AndAlso Not dgvUsers.Visible Then

                Dim dr As DataRow = CType(dgvShareNotes.CurrentRow.DataBoundItem, DataRowView).Row
                If _Emails.Where(Function(c) c.Name.Equals(dgvShareNotes.CurrentRow.Cells(0).Value.ToString())).[Select](Function(c) c).Count = 0 Then
                    If Not IsDBNull(dr("UserID")) Then
                        dgvShareNotes.CurrentRow.Cells(0).Value = (BELREDOR.User.UserServices.GetUser(dr("UserID"))).Name
                    End If
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the dgvRole popup under the current row's Role cell. If the suggestion popup was open,
    ''' it is closed first, and the user name of a row with an unknown name and no UserID is
    ''' cleared.
    ''' </summary>
    Private Sub ShowRolegrid()
        Dim rowIndex As Integer
        Dim cellbounds As Rectangle
        Dim y As Integer
        Try
            If dgvUsers.Visible Then
                dgvUsers.Visible = False
                If _editindex >= 0 Then
                    Dim dr As DataRow = CType(dgvShareNotes.Rows(_editindex).DataBoundItem, DataRowView).Row
                    If _Emails.Where(Function(c) c.Name.Equals(dgvShareNotes.Item(0, _editindex).Value.ToString())).[Select](Function(c) c).Count = 0 Then
                        If IsDBNull(dr("UserID")) Then
                            dgvShareNotes.Rows(dgvShareNotes.CurrentRow.Index).Cells("UserName").Value = ""
                        End If
                    End If
                End If
                _editindex = -1
            End If
            rowIndex = dgvShareNotes.CurrentRow.Index
            ' The cell rectangle is relative to the grid. It is converted to screen coordinates
            ' and then to dgvRole's parent, so the popup lines up whatever containers lie between
            ' the two.
            cellbounds = dgvShareNotes.GetCellDisplayRectangle(1, rowIndex, True)
            ' Starting 8 px above the cell's bottom makes the popup overlap the lower edge of the
            ' rounded box.
            y = cellbounds.Bottom - 8
            Dim cl As Point = dgvShareNotes.PointToScreen(New Point(cellbounds.X, y))
            Dim cliclient As Point = dgvRole.Parent.PointToClient(cl)
            dgvRole.Location = New Point(cliclient.X + 2, cliclient.Y)
            dgvRole.Width = Math.Max(120, cellbounds.Width - 5)
            ' The popup is sized to fit every row: 3 roles × 22 px + 4 = 70 px. Its width is at
            ' least 120 px.
            dgvRole.Height = dgvRole.RowTemplate.Height * dgvRole.Rows.Count + 4
            dgvRole.Visible = True
            dgvRole.BringToFront()
            dgvRole.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Only clicks on Role data cells open the popup. Before it is shown, the role row whose Tag
    ''' equals the cell's code is selected. An empty or unknown code matches no row and leaves the
    ''' selection as it was.
    ''' </summary>
    Private Sub dgvShareNotes_CellMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvShareNotes.CellMouseClick
        Try
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            If dgvShareNotes.Columns(e.ColumnIndex).Name <> "Role" Then Return
            Dim role As String = If(dgvShareNotes.Rows(e.RowIndex).Cells("Role").Value, "").ToString()
            For index = 0 To dgvRole.Rows.Count - 1
                Dim tagVal = CType(dgvRole.Item(0, index), PlainTextAndImageCell).Tag
                If tagVal IsNot Nothing Then
                    If (tagVal.ToString() = role) Then
                        dgvRole(0, index).Selected = True
                        Exit For
                    End If

                End If
            Next
            ShowRolegrid()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The popup closes when it loses focus, for example when the user clicks elsewhere, and focus
    ''' returns to the main grid.
    ''' </summary>
    Private Sub dgvRole_LostFocus(sender As Object, e As System.EventArgs) Handles dgvRole.LostFocus
        dgvRole.Visible = False
        If dgvShareNotes.CanFocus Then
            dgvShareNotes.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Routes cell painting. Column 2, the Delete image, keeps the default content. Column 1 data
    ''' rows draw a rounded combo box. All other cells use RenderCellShareNotesText. Every path then
    ''' draws the row separator and sets Handled.
    ''' </summary>
    Private Sub dgvShareNotes_CellPainting(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvShareNotes.CellPainting
        If (e.ColumnIndex = 2) Then
            e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ContentForeground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.SelectionBackground)
            DrawRowSeparator(e)
            e.Handled = True
            Return
        End If

        Dim paintParts As DataGridViewPaintParts =
                DataGridViewPaintParts.Background Or
                DataGridViewPaintParts.Border Or
                DataGridViewPaintParts.ContentBackground Or
                DataGridViewPaintParts.ErrorIcon Or
                DataGridViewPaintParts.SelectionBackground

        If (e.ColumnIndex = 1 AndAlso e.RowIndex >= 0) Then
            ' Dropping the content and selection backgrounds keeps the row highlight from showing
            ' behind the rounded box. ContentForeground was never included, so the combo's own
            ' text is not drawn.
            paintParts = paintParts And Not (DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.SelectionBackground)
            e.Paint(e.CellBounds, paintParts)
            RenderRoleAsRoundedCombo(e)
            DrawRowSeparator(e)
            e.Handled = True
            Return
        End If

        e.Paint(e.CellBounds, paintParts)
        RenderCellShareNotesText(e, dgvUsers)
        DrawRowSeparator(e)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The line is drawn on the top edge only for rows after the first, so separators appear only
    ''' between rows and never above row 0 or on the header.
    ''' </summary>
    Private Sub DrawRowSeparator(e As DataGridViewCellPaintingEventArgs)
        If (e.RowIndex > 0) Then
            Using separatorPen As New Pen(Color.FromArgb(229, 231, 235), 1)
                e.Graphics.DrawLine(separatorPen, e.CellBounds.Left, e.CellBounds.Top, e.CellBounds.Right, e.CellBounds.Top)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Accepts either a role code, which GetRoleName translates, or a value that is already a name,
    ''' which is shown unchanged when GetRoleName returns Nothing.
    ''' </summary>
    Private Sub RenderRoleAsRoundedCombo(e As DataGridViewCellPaintingEventArgs)
        Try
            Dim selectedValue As String = If(e.FormattedValue Is Nothing, String.Empty, e.FormattedValue.ToString())
            Dim roleName As String = GetRoleName(selectedValue)

            If String.IsNullOrEmpty(roleName) Then
                roleName = selectedValue
            End If

            ' The box sits 2 px in from the left, 12 px in from the top and bottom, and is 12 px
            ' narrower than the cell. A 200 × 46 cell gives a 188 × 22 box at X + 2, Y + 12.
            Dim boxBounds As Rectangle = New Rectangle(e.CellBounds.X + 2, e.CellBounds.Y + 12, e.CellBounds.Width - 12, e.CellBounds.Height - 24)
            ' Cells too small for the box, for example rows under 25 px high, draw nothing.
            If boxBounds.Width <= 0 OrElse boxBounds.Height <= 0 Then Exit Sub
            Dim previousSmoothingMode As System.Drawing.Drawing2D.SmoothingMode = e.Graphics.SmoothingMode
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            Using path As New GraphicsPath()
                ' Four 5 × 5 arcs joined clockwise from the top-left corner give corners of 2.5 px
                ' radius. ApplyRoundedRegion uses the same shape.
                path.AddArc(boxBounds.X, boxBounds.Y, 5, 5, 180, 90)
                path.AddArc(boxBounds.Right - 5, boxBounds.Y, 5, 5, 270, 90)
                path.AddArc(boxBounds.Right - 5, boxBounds.Bottom - 5, 5, 5, 0, 90)
                path.AddArc(boxBounds.X, boxBounds.Bottom - 5, 5, 5, 90, 90)
                path.CloseFigure()

                Using fillBrush As New SolidBrush(Color.White)
                    e.Graphics.FillPath(fillBrush, path)
                End Using

                Using borderPen As New Pen(Color.FromArgb(209, 213, 219), 1)
                    e.Graphics.DrawPath(borderPen, path)
                End Using
            End Using

            ' The text area leaves 16 px on the right for the arrow.
            Dim textBounds As Rectangle = New Rectangle(boxBounds.X + 8, boxBounds.Y, boxBounds.Width - 24, boxBounds.Height)
            TextRenderer.DrawText(e.Graphics, roleName, cboRole.Font, textBounds, Color.Black, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)

            ' The chevron is centred 10 px from the box's right edge. It is two strokes forming a
            ' V 6 px wide and 3 px tall.
            Dim arrowCenterY As Single = boxBounds.Y + (boxBounds.Height / 2)
            Dim arrowCenterX As Single = boxBounds.Right - 10

            Using arrowPen As New Pen(Color.FromArgb(100, 100, 110), 1.3F)
                arrowPen.StartCap = System.Drawing.Drawing2D.LineCap.Round
                arrowPen.EndCap = System.Drawing.Drawing2D.LineCap.Round
                e.Graphics.DrawLine(arrowPen, arrowCenterX - 3, arrowCenterY - 1.5F, arrowCenterX, arrowCenterY + 1.5F)
                e.Graphics.DrawLine(arrowPen, arrowCenterX, arrowCenterY + 1.5F, arrowCenterX + 3, arrowCenterY - 1.5F)
            End Using

            e.Graphics.SmoothingMode = previousSmoothingMode
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvShareNotes_CellValueChanged(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvShareNotes.CellValueChanged
    End Sub

    ''' <summary>
    ''' Committing as soon as the cell becomes dirty pushes a combo selection into the DataTable
    ''' without waiting for the cell to lose focus.
    ''' </summary>
    Private Sub dgvShareNotes_CurrentCellDirtyStateChanged(sender As System.Object, e As System.EventArgs) Handles dgvShareNotes.CurrentCellDirtyStateChanged
        If dgvShareNotes.IsCurrentCellDirty Then
            dgvShareNotes.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub
    Private Sub TextBox_TextChanged(sender As System.Object, e As System.EventArgs)
        TtextChanged(txtUser.TBox.Text.Trim())
    End Sub
    ''' <summary>
    ''' Runs on PreviewKeyDown of txtUser and of column-0 edit boxes. Down moves the suggestion
    ''' highlight one row, needing at least two rows; since row 0 is preselected, the first press
    ''' lands on row 1. Enter copies the highlighted suggestion into txtUser and moves focus to
    ''' cboRole.
    ''' </summary>
    Private Sub TextBox_KeyPress(sender As System.Object, e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try

            If e.KeyCode = Keys.Down Then
                If Not dgvUsers.Visible OrElse dgvUsers.Focused Then Exit Sub
                If dgvUsers.Rows.Count < 2 Then Exit Sub
                If dgvUsers.CurrentRow.Index < dgvUsers.Rows.Count - 1 Then
                    CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                    dgvUsers.Focus()
                End If
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Enter Then
                If dgvUsers.Visible Then
                    txtUser.TBox.Text = dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Value
                    dgvUsers.Visible = False
                    cboRole.Focus()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub TextBox_KeyPressRole(sender As System.Object, e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try
            If e.KeyCode = Keys.Down Then
                If Not dgvRole.Visible Then Exit Sub
                If dgvRole.Rows.Count < 2 Then Exit Sub
                If dgvRole.CurrentRow.Index < dgvRole.Rows.Count - 1 Then
                    CType(dgvRole(0, dgvRole.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                    dgvRole.Focus()
                    e.IsInputKey = False
                End If
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Enter Then

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Column-0 text editors get the same key handling as txtUser. For combo editors, each handler
    ''' is removed before it is added, so an editing control that the grid reuses does not collect
    ''' duplicate handlers.
    ''' </summary>
    Private Sub dgvShareNotes_EditingControlShowing(sender As System.Object, e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgvShareNotes.EditingControlShowing
        If dgvShareNotes.CurrentCell.ColumnIndex = 0 And e.Control IsNot Nothing Then
            AddHandler CType(e.Control, TextBox).PreviewKeyDown, AddressOf TextBox_KeyPress
        End If

        If TypeOf e.Control Is ComboBox Then
            Dim roleCombo As ComboBox = CType(e.Control, ComboBox)
            roleCombo.FlatStyle = FlatStyle.Flat
            roleCombo.BackColor = Color.White
            roleCombo.ForeColor = Color.Black
            roleCombo.DropDownStyle = ComboBoxStyle.DropDownList
            roleCombo.DrawMode = DrawMode.OwnerDrawFixed
            RemoveHandler roleCombo.DrawItem, AddressOf RoleCombo_DrawItem
            AddHandler roleCombo.DrawItem, AddressOf RoleCombo_DrawItem
            ApplyRoundedRegion(roleCombo)
            RemoveHandler roleCombo.SizeChanged, AddressOf RoleCombo_SizeChanged
            AddHandler roleCombo.SizeChanged, AddressOf RoleCombo_SizeChanged
            RemoveHandler roleCombo.GotFocus, AddressOf RoleCombo_GotFocus
            AddHandler roleCombo.GotFocus, AddressOf RoleCombo_GotFocus

            roleCombo.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The dropdown opens as soon as the combo gets focus, and any text selection is cleared.
    ''' </summary>
    Private Sub RoleCombo_GotFocus(sender As Object, e As EventArgs)
        Try
            Dim roleCombo As ComboBox = DirectCast(sender, ComboBox)
            roleCombo.SelectionLength = 0

            roleCombo.Invalidate()
            If Not roleCombo.DroppedDown Then
                roleCombo.DroppedDown = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RoleCombo_SizeChanged(sender As Object, e As EventArgs)
        ApplyRoundedRegion(DirectCast(sender, ComboBox))
    End Sub

    ''' <summary>
    ''' Clips the combo to the same rounded shape that RenderRoleAsRoundedCombo draws. The region
    ''' has a fixed size, so RoleCombo_SizeChanged calls this again after each resize. A zero-size
    ''' control is skipped.
    ''' </summary>
    Private Sub ApplyRoundedRegion(cb As ComboBox)
        Try
            If cb.Width <= 0 OrElse cb.Height <= 0 Then Exit Sub
            Using path As New GraphicsPath()
                Dim boxBounds As Rectangle = New Rectangle(0, 0, cb.Width, cb.Height)
                path.AddArc(boxBounds.X, boxBounds.Y, 5, 5, 180, 90)
                path.AddArc(boxBounds.Right - 5, boxBounds.Y, 5, 5, 270, 90)
                path.AddArc(boxBounds.Right - 5, boxBounds.Bottom - 5, 5, 5, 0, 90)
                path.AddArc(boxBounds.X, boxBounds.Bottom - 5, 5, 5, 90, 90)
                path.CloseFigure()
                cb.Region = New Region(path)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RoleCombo_DrawItem(sender As Object, e As DrawItemEventArgs)
        Try
            Dim cb As ComboBox = DirectCast(sender, ComboBox)
            Dim itemBackColor As Color

            ' Only a selected item in the open list gets the grey background. The edit portion
            ' always stays white.
            itemBackColor = If(((e.State And DrawItemState.ComboBoxEdit) <> DrawItemState.ComboBoxEdit AndAlso (e.State And DrawItemState.Selected) = DrawItemState.Selected), Color.FromArgb(229, 231, 235), Color.White)
            Using backBrush As New SolidBrush(itemBackColor)
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using

            ' An index of -1, meaning no item to draw, fills only the background.
            If e.Index >= 0 Then
                Dim itemText As String = cb.GetItemText(cb.Items(e.Index))
                TextRenderer.DrawText(e.Graphics, itemText, e.Font, New Rectangle(e.Bounds.X + 2, e.Bounds.Y, e.Bounds.Width - 4, e.Bounds.Height), Color.Black, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Down in the user column moves into the suggestion popup when it is shown, and Down in the
    ''' Role column moves into the role popup. Space on a Role cell opens the role popup.
    ''' </summary>
    Private Sub dgvShareNotes_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvShareNotes.KeyDown
        Try


            If e.KeyCode = Keys.Down Then
                If dgvShareNotes.CurrentCell.ColumnIndex = 0 Then
                    If Not dgvUsers.Visible Then Exit Sub
                    If dgvUsers.Rows.Count < 2 Then Exit Sub
                    If dgvUsers.CurrentRow.Index < dgvUsers.Rows.Count - 1 Then
                        CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvUsers.Focus()
                    End If
                    e.SuppressKeyPress = True

                End If




                If dgvShareNotes.CurrentCell.ColumnIndex = 1 Then
                    If Not dgvRole.Visible Then Exit Sub
                    If dgvRole.Rows.Count < 2 Then Exit Sub
                    If dgvRole.CurrentRow.Index < dgvRole.Rows.Count - 1 Then
                        CType(dgvRole(0, dgvRole.CurrentCell.RowIndex + 1), PlainTextAndImageCell).Selected = True
                        dgvRole.Focus()
                    End If
                    e.SuppressKeyPress = True

                End If
            ElseIf e.KeyCode = Keys.Space Then



                If dgvShareNotes.CurrentCell.ColumnIndex = 1 Then
                    ShowRolegrid()
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Blank input is ignored. Any other text must equal a name in _Emails exactly, so "ann smith"
    ''' is rejected when the list holds "Ann Smith". After the row is added, txtUser is cleared and
    ''' refocused and cboRole's text is set to "Read".
    ''' </summary>
    Private Sub lblAdd_Click(sender As Object, e As EventArgs) Handles lblAdd.Click

        Try


            If txtUser.TBox.Text.Trim().Equals("") Then Exit Sub
            If _Emails.Where(Function(c) c.Name.Equals(txtUser.TBox.Text)).[Select](Function(c) c).Count = 0 Then
                MessageBox.Show(ChangeLanguageForText("User does not Exists!"), PRODUCT_NAME)
                txtUser.TBox.Focus()

                Exit Sub
            End If
            AddNewRow()
            txtUser.TBox.Clear()
            txtUser.TBox.Focus()
            cboRole.CBox.Text = "Read"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' One entry of _Emails. TtextChanged matches on Name, stores UserId in the cell Tag and orders
    ''' by Rank.
    ''' </summary>
    Public Class NoteUser
        Public Property Name As String
        Public Property UserId As Integer
        Public Property Rank As Long
    End Class
    ' #End Region
End Class
