' Shows a dialog where the user picks other users from a three-state tree grouped by group, and
' reports the choice as two ";"-joined strings of display names and ids. LoadUsers fills the main
' tree once and pre-ticks it from the incoming selection string. Typing opens a second tree that
' holds at most 50 matching users. Check states are copied by node Name between the two trees each
' time the search text changes, and again when search closes, so ticks made in either tree
' survive. OkClick closes any open search first, so the main tree is the only source it reads.
Imports BELREDOR.User

Public Class frmSelectUsers
    Inherits SelectedUsersMaster

    Public Enum UserTreeEnum
        Down = 0
        Left = 1
        Offline_Down = 2
        Offline_Left = 3
        Idle = 4
        Offline = 5
        Online = 6
        Down_S = 7
        Left_S = 8
        Offline_Down_S = 9
        Offline_Left_S = 10
        Offline_Mobile = 11
        Mobile = 12
    End Enum

    Private _currentUser As UserInfo
    ''' <summary>
    ''' Selection text passed in by the caller: user names, and group or "all" entries, separated by
    ''' ";". The constructors that take it always end it with ";".
    ''' </summary>
    Private _selectedusers As String
    ''' <summary>
    ''' User ids, separated by ";", that are left out of the list entirely.
    ''' </summary>
    Private _hideusers As String
    Private _sorttype As Integer
    ''' <summary>
    ''' Chooses which image index an offline user gets in both trees.
    ''' </summary>
    Private _displayMobileStatusOnline As Boolean
    Private tvwSelectUsers, tvwSearchSelectUsers As TriStateTreeView
    Private _users As List(Of UserInfo)
    ''' <summary>
    ''' In reminder mode the current user is also listed, and OkClick reports only the part of each
    ''' node Name before "@".
    ''' </summary>
    Private _reminder As Boolean

    Public Sub New(ByVal selusers As String)
        InitializeComponent()
        Me._selectedusers = selusers
        ' Ends the selection with ";" so that its last entry is split and matched the same way as
        ' the others.
        If Not Microsoft.VisualBasic.Right(_selectedusers, 1).Equals(";") Then _selectedusers &= ";"
    End Sub

    Public Sub New(ByVal selusers As String, ByVal sorttype As Integer, ByVal hideusers As String, ByVal displayMobileStatusOnline As Boolean, Optional reminder As Boolean = False)
        InitializeComponent()
        Me._selectedusers = selusers
        Me._sorttype = sorttype
        Me._hideusers = hideusers
        Me._reminder = reminder
        Me._displayMobileStatusOnline = displayMobileStatusOnline
        If Not Microsoft.VisualBasic.Right(_selectedusers, 1).Equals(";") Then _selectedusers &= ";"
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetCaption(ByVal caption As String)
        ' Adds the caption in front of the existing title, so "Reminder" gives "Reminder - "
        ' followed by the old title; calling this twice adds two prefixes.
        lblTitle.Text = caption & " - " & lblTitle.Text
    End Sub

    Private Sub frmSelectUsers_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Raises the close notification before unhooking the service events that were subscribed
        ' at the end of Load.
        RaiseOnclose()
        RemoveHandler UserServices.OnStatusChange, AddressOf OnUserStatusChange
        RemoveHandler UserServices.OnSignOff, AddressOf OnUserSignOff
    End Sub

    Private Sub frmSelectUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The current user must be known before LoadUsers, which uses its Key to leave that
            ' user out.
            _currentUser = UserServices.GetCurrentUser()
            tvwSelectUsers = New TriStateTreeView(StateImageList)
            AddTreeViewControl(tvwSelectUsers)
            AddHandler tvwSelectUsers.MouseDown, AddressOf OnTreeMouseDown
            AddHandler tvwSelectUsers.AfterExpand, AddressOf tvwSelectUsers_AfterExpand
            AddHandler tvwSelectUsers.AfterCollapse, AddressOf tvwSelectUsers_AfterCollapse

            ' Created hidden and added after the main tree, so it is stacked above it;
            ' ToggleSearchUserControl only switches which of the two is visible.
            tvwSearchSelectUsers = New TriStateTreeView(StateImageList)
            tvwSearchSelectUsers.Visible = False
            AddTreeViewControl(tvwSearchSelectUsers)
            LoadUsers()

            ' Centres the form on the virtual screen using integer division: for a 1920-wide
            ' screen and a 400-wide form, Left = 960 - 200 = 760.
            Top = CInt(SystemVirtualScreenHeight() \ 2 - Height \ 2)
            Left = CInt(SystemVirtualScreenWidth() \ 2 - Width \ 2)
            Visible = True
            Show()

            ' Status events are subscribed only after the list has been built; FormClosed removes
            ' them.
            AddHandler UserServices.OnStatusChange, AddressOf OnUserStatusChange
            AddHandler UserServices.OnSignOff, AddressOf OnUserSignOff

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub tvwSelectUsers_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            Dim node As TreeNode = e.Node
            If node IsNot Nothing Then
                ' Image 1 marks a collapsed group and image 0 an expanded one; nodes are added
                ' with image 0 because ExpandAll opens every group.
                node.ImageIndex = 1
                node.SelectedImageIndex = 1
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub tvwSelectUsers_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            Dim node As TreeNode = e.Node
            If node IsNot Nothing Then
                node.ImageIndex = 0
                node.SelectedImageIndex = 0
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadUsers()
        Try
            _selectedusers = _selectedusers.Trim
            Dim defaultBoldFont As New Font("Segoe UI", 9, FontStyle.Bold)
            Dim defaultFont As New Font("Segoe UI", 9, FontStyle.Regular)

            Dim isNodeSelectedUsers As Boolean = Not String.IsNullOrEmpty(_selectedusers)
            Dim isContainsAllUsers As Boolean = Me.IsContainsAllUsers(_selectedusers)
            ' Any "online users (" entry ticks every user who is online at the moment the form
            ' loads.
            Dim isOnlyOnlineUsersSelected = _selectedusers.trim.tolower.Contains("online users (")
            ' Sorted by name, so groups and their members appear in name order, and the search's
            ' 50-user cut also follows name order.
            _users = UserServices.GetUserList().OrderBy(Function(u) u.Name).ToList()

            ' A Nothing value counts as an empty list; entries are compared against UserId, not
            ' name.
            Dim hu As String() = If(_hideusers, String.Empty).Split(";")
            _users = _users.Where(Function(u) Not hu.Contains(u.UserId)).ToList

            Dim statusNo As Int16
            Dim groupNodeCheckState As CheckBoxState
            Dim userNodeCheckState As CheckBoxState

            tvwSelectUsers.BeginUpdate()
            For Each u As UserInfo In _users
                ' Leaves out the signed-in user, except in reminder mode.
                If Not u.Key.Equals(_currentUser.Key) OrElse _reminder Then
                    ' Picks the status image index. Offline uses 12 or 11 depending on the
                    ' mobile-status flag, and any status not listed here uses 4. LoadSearchedUsers
                    ' repeats this mapping, so the two must change together.
                    Select Case u.UserStatus
                        Case UserStatus.Online
                            statusNo = 6
                        Case UserStatus.Idle
                            statusNo = 5
                        Case UserStatus.Offline
                            If _displayMobileStatusOnline Then
                                statusNo = 12
                            Else
                                statusNo = 11
                            End If
                        Case Else
                            statusNo = 4
                    End Select

                    groupNodeCheckState = CheckBoxState.Unchecked
                    userNodeCheckState = CheckBoxState.Unchecked
                    If isNodeSelectedUsers Then
                        ' A group is ticked when the selection has an entry such as "Sales (" for
                        ' it, or any "all users"/"all departments" entry. For example, "Sales
                        ' (3);Ann;" ticks the Sales group, every member of Sales, and Ann.
                        If _selectedusers.Trim.Contains(u.Groupname & " (") OrElse isContainsAllUsers Then
                            groupNodeCheckState = CheckBoxState.Checked
                        End If
                        ' The name must equal a whole ";"-separated entry, so "JoAnn;" does not tick
                        ' "Ann".
                        If _selectedusers.Split(";"c).Select(Function(s) s.Trim).Contains(u.Name) OrElse
                                _selectedusers.Trim.Contains(u.Groupname & " (") OrElse
                                isContainsAllUsers Then
                            userNodeCheckState = CheckBoxState.Checked

                        ElseIf isOnlyOnlineUsersSelected AndAlso u.UserStatus = UserStatus.Online Then
                            userNodeCheckState = CheckBoxState.Checked
                        End If
                    End If

                    ' Adds the user under its group node, creating the group on first use; the
                    ' fourth argument, u.Key, is passed next to UserId.
                    tvwSelectUsers.AddTreeNode(u.Groupname, u.Name, u.UserId, u.Key, 0, statusNo,
                                               groupNodeCheckState, userNodeCheckState, defaultBoldFont, defaultFont)
                End If
            Next
            tvwSelectUsers.ExpandAll()
            tvwSelectUsers.EndUpdate()
            ' Scrolls back to the first group after ExpandAll; an empty tree raises an error here,
            ' which the Catch logs.
            tvwSelectUsers.Nodes(0).EnsureVisible()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnUserStatusChange(ByVal u As UserInfo)

    End Sub

    Private Sub OnUserSignOff(ByVal u As UserInfo)

    End Sub

    Private Sub CancelClick()
        Close()
    End Sub

    Private Sub OkClick()
        Try
            lblOk.Enabled = False
            ' The button is disabled and a wait cursor shown while the strings are built; both are
            ' restored before the form closes.
            Cursor = Windows.Forms.Cursors.WaitCursor

            ' Closing the search first copies any ticks made in the search tree back into the main
            ' tree, which is the only tree read below.
            If txtSearch.Visible Then
                HideSearch()
            End If

            Dim ParentNode As TreeNode
            Dim childnode As TreeNode
            Dim strbuildusers As New System.Text.StringBuilder
            Dim strbuilduserid As New System.Text.StringBuilder

            Try
                ' Only user nodes, one level under each group, are read. Group nodes add nothing
                ' by themselves, so a ticked group counts only through its ticked members.
                For Each ParentNode In tvwSelectUsers.Nodes
                    For Each childnode In ParentNode.Nodes
                        If tvwSelectUsers.GetTreeNodeState(childnode) = CheckBoxState.Checked Then
                            strbuildusers.AppendFormat("{0};", childnode.Text)
                            If _reminder Then
                                ' In reminder mode only the part before the first "@" is kept, so
                                ' "u17@x" becomes "u17".
                                strbuilduserid.AppendFormat("{0};", Split(childnode.Name, "@")(0))
                            Else
                                strbuilduserid.AppendFormat("{0};", childnode.Name)
                            End If
                        End If
                    Next
                Next
                ' Removes the trailing ";" so that, for example, "Ann;Bob;" becomes "Ann;Bob".
                If strbuildusers.Length > 0 Then
                    strbuildusers.Remove(strbuildusers.Length - 1, 1)
                End If
                If strbuilduserid.Length > 0 Then
                    strbuilduserid.Remove(strbuilduserid.Length - 1, 1)
                End If
                RaiseOnSelectedUsers(strbuildusers.ToString, strbuilduserid.ToString)
            Catch ex As Exception
            End Try

            Cursor = Cursors.Default
            lblOk.Enabled = True
            Close()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOk.Click
        OkClick()
    End Sub

    Private Sub lblCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancel.Click
        CancelClick()
    End Sub

    Private Sub frmSelectUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    If txtSearch.Visible Then
                        HideSearch()
                    Else
                        Close()
                    End If
                ' Typing a letter while the tree has focus opens the search with that letter. Key
                ' codes A to Z match the upper-case character codes, so ChrW gives "A", which is
                ' then lowered to "a".
                Case Keys.A To Keys.Z
                    If txtSearch.Visible Then Return
                    ShowSearch()
                    ' ShowSearch has just cleared the box, so setting the text here fires
                    ' TextChanged and runs the first search.
                    txtSearch.Text = Char.ToLower(ChrW(e.KeyCode))
                    ' Puts the caret after the seeded letter so that further typing adds to it.
                    txtSearch.Select(txtSearch.Text.Length, 0)

            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddTreeViewControl(treeView As TriStateTreeView)
        Try
            treeView.BeginUpdate()
            treeView.Dock = DockStyle.Fill
            treeView.BorderStyle = BorderStyle.None
            ' Both trees share this setup and the ImageTree list, whose indexes 0 and 1 the expand
            ' and collapse handlers swap.
            treeView.ShowRootLines = False
            treeView.ShowPlusMinus = True
            treeView.ShowLines = False
            treeView.ImageList = ImageTree
            treeView.Dock = DockStyle.Fill
            pnlUsers.Controls.Add(treeView)
            treeView.BringToFront()
            treeView.EndUpdate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Search"

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            ' An empty box ends the search: ticks from the result tree are copied to the main
            ' tree, which is then shown again.
            If String.IsNullOrEmpty(txtSearch.Text) Then
                AssignSelectedUsers(tvwSearchSelectUsers, tvwSelectUsers)
                ToggleSearchUserControl(False)
                Return
            End If

            ' Before the result tree is rebuilt, its current ticks are saved to the main tree so
            ' they are not lost; on the first keystroke it is still hidden and holds nothing to
            ' save.
            If tvwSearchSelectUsers.Visible Then
                AssignSelectedUsers(tvwSearchSelectUsers, tvwSelectUsers)
            End If
            ToggleSearchUserControl(True)
            LoadSearchedUsers(txtSearch.Text)
            ' The fresh results start unchecked, so they take their ticks from the main tree.
            AssignSelectedUsers(tvwSelectUsers, tvwSearchSelectUsers)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ToggleSearchUserControl(bol As Boolean)
        tvwSelectUsers.Visible = Not bol
        tvwSearchSelectUsers.Visible = bol
    End Sub

    Private Sub LoadSearchedUsers(searchText As String)
        Try
            searchText = searchText.ToLower
            ' Case-insensitive substring match on user or group name, limited to the first 50
            ' matches in name order; users hidden by _hideusers are already gone from _users.
            Dim seachedUsers = _users.Where(Function(u) u.Name.ToLower.Contains(searchText) OrElse u.Groupname.ToLower.Contains(searchText)).Take(50).ToList()

            Dim defaultBoldFont As New Font("Segoe UI", 9, FontStyle.Bold)
            Dim defaultFont As New Font("Segoe UI", 9, FontStyle.Regular)
            Dim statusNo As Short

            Dim groupNodeCheckState = CheckBoxState.Unchecked
            Dim userNodeCheckState = CheckBoxState.Unchecked

            tvwSearchSelectUsers.BeginUpdate()
            tvwSearchSelectUsers.ClearNotes()
            For Each u As UserInfo In seachedUsers
                ' Applies the same current-user rule as LoadUsers, so both trees hold the same set
                ' of users and node Names.
                If u.Key.Equals(_currentUser.Key) AndAlso Not _reminder Then Continue For
                Select Case u.UserStatus
                    Case UserStatus.Online
                        statusNo = 6
                    Case UserStatus.Idle
                        statusNo = 5
                    Case UserStatus.Offline
                        If _displayMobileStatusOnline Then
                            statusNo = 12
                        Else
                            statusNo = 11
                        End If
                    Case Else
                        statusNo = 4
                End Select
                tvwSearchSelectUsers.AddTreeNode(u.Groupname, u.Name, u.UserId, u.Key, 0, statusNo,
                                       groupNodeCheckState, userNodeCheckState, defaultBoldFont, defaultFont)
            Next

            tvwSearchSelectUsers.ExpandAll()
            If tvwSearchSelectUsers.Nodes.Count > 0 Then
                tvwSearchSelectUsers.Nodes(0).EnsureVisible()
            End If
            tvwSearchSelectUsers.EndUpdate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the state of every user node in the source to the destination, matched by node Name.
    ''' Destination users that are missing from the source keep their state, so the 50-user search
    ''' tree only overwrites the users it shows.
    ''' </summary>
    Private Sub AssignSelectedUsers(sourceTree As TriStateTreeView, destinationTree As TriStateTreeView)
        Try
            Dim selectedUsers As New Text.StringBuilder
            Dim unSelectedUsers As New Text.StringBuilder

            For Each RootNode In sourceTree.Nodes
                For Each childnode In RootNode.nodes
                    If sourceTree.GetTreeNodeState(childnode) = CheckBoxState.Checked Then
                        selectedUsers.AppendFormat("{0};", childnode.name)
                    Else
                        unSelectedUsers.AppendFormat("{0};", childnode.name)
                    End If
                Next
            Next

            If selectedUsers.Length > 0 Then
                selectedUsers.Remove(selectedUsers.Length - 1, 1)
            End If
            If unSelectedUsers.Length > 0 Then
                unSelectedUsers.Remove(unSelectedUsers.Length - 1, 1)
            End If
            ' Both lists are joined with ";" and split again by SetUsersAsSelected.
            SetUsersAsSelected(destinationTree, selectedUsers.ToString, unSelectedUsers.ToString)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetUsersAsSelected(treeView As TriStateTreeView, selectedUsers As String, unselectedUsers As String)
        Try
            Dim arrSelectedUsers = selectedUsers.Split(";")
            Dim arrUnselectedUsers = unselectedUsers.Split(";")
            For Each rootNode In treeView.Nodes
                Dim hasChild As Boolean = False
                For Each childNode In rootNode.nodes
                    ' A name found in both lists ends up unchecked, because the unselected test
                    ' runs second.
                    If arrSelectedUsers.Contains(childNode.name.ToString) Then
                        treeView.SetTreeNodeState(childNode, CheckBoxState.Checked)
                        hasChild = True
                    End If
                    If arrUnselectedUsers.Contains(childNode.name.ToString) Then
                        treeView.SetTreeNodeState(childNode, CheckBoxState.Unchecked)
                    End If
                Next
                ' A group with no child ticked from the selected list is set to unchecked. Groups
                ' are never explicitly ticked here.
                If Not hasChild Then
                    treeView.SetTreeNodeState(rootNode, CheckBoxState.Unchecked)
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the search box without seeding any text.
    ''' </summary>
    Private Sub lblSearch_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearch.MouseClick
        ShowSearch()
    End Sub

    Sub ShowSearch()
        Try
            lblSearch.SendToBack()
            lblSearch.Tag = "B"
            txtSearch.Visible = True
            txtSearch.BringToFront()
            lblCloseSearch.Visible = True
            ' Clearing the box here means a letter seeded by KeyDown always starts a new search.
            txtSearch.Clear()
            txtSearch.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        HideSearch()
    End Sub

    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs) Handles txtSearch.LostFocus
        ' Closes the search only when the box is still empty and no results are showing, so
        ' leaving the box after typing keeps the results open.
        If tvwSelectUsers.Visible AndAlso txtSearch.Visible AndAlso String.IsNullOrEmpty(txtSearch.Text) Then
            HideSearch()
        End If
    End Sub

    Public Sub HideSearch()
        Try
            lblCloseSearch.Visible = False
            txtSearch.SendToBack()
            txtSearch.Visible = False
            lblSearch.BringToFront()
            ' Runs TextChanged while the text is still set, which saves the result tree's ticks to
            ' the main tree. Clearing the text next fires TextChanged again with an empty box,
            ' which saves once more and shows the main tree again.
            txtSearch_TextChanged(Nothing, Nothing)
            txtSearch.Text = ""
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "All Users"

    ''' <summary>
    ''' Sets every user and every group in the main tree to the same state; the search tree is left
    ''' unchanged.
    ''' </summary>
    Private Sub ToggleAllUsers(val As Boolean)
        Try
            Dim cv As CheckBoxState = CheckBoxState.Checked
            If val = False Then cv = CheckBoxState.Unchecked
            For Each ParentNode In tvwSelectUsers.Nodes
                For Each childnode In ParentNode.Nodes
                    tvwSelectUsers.SetTreeNodeState(childnode, cv)
                Next
                tvwSelectUsers.SetTreeNodeState(ParentNode, cv)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when no user node in the main tree is Unchecked; a tree with no users also
    ''' gives True, and an error gives False.
    ''' </summary>
    Private Function IsAllUsersSelected() As Boolean
        Try
            Dim all As Boolean = True
            For Each ParentNode In tvwSelectUsers.Nodes
                For Each childnode In ParentNode.nodes
                    If tvwSelectUsers.GetTreeNodeState(childnode) = CheckBoxState.Unchecked Then
                        all = False
                        Exit For
                    End If
                Next
                If all = False Then
                    Exit For
                End If
            Next
            Return all
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the main tree is hooked to this handler. A right-click refreshes the menu's tick before
    ''' the menu is shown.
    ''' </summary>
    Private Sub OnTreeMouseDown(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                mnuAllUsers.Checked = IsAllUsersSelected()
                mnuSelectUsers.Show(tvwSelectUsers, e.X, e.Y)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuAllUsers_Click(sender As Object, e As EventArgs) Handles mnuAllUsers.Click
        Try
            ' Flips the menu tick first, then applies the new value to the whole tree.
            mnuAllUsers.Checked = Not mnuAllUsers.Checked
            ToggleAllUsers(mnuAllUsers.Checked)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test against the whole selection text, not against single
    ''' entries. An error gives False.
    ''' </summary>
    Private Function IsContainsAllUsers(users As String) As Boolean
        Try
            users = users.ToLower
            If users.Contains("all users") Then
                Return True
            ElseIf users.Contains("all departments") Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

End Class
