''' <summary>
''' A dialog for picking users in a SearchUserBox. It can be preloaded from a semicolon-separated
''' list of user names, group names or special entries, and can hide users by numeric ID. The
''' constructors store their arguments and call Init after InitializeComponent, because Init touches
''' the search box. The Load handler wires the box's events, preselects users, centres the form and
''' shows the count. OK joins the chosen names and keys with semicolons and passes them to
''' RaiseOnSelectedUsers. Every way of closing ends in RaiseOnclose.
''' </summary>
Public Class frmSelectUsersNew
    Private _currentUser As User.UserInfo
    Private _selectedusers As String
    Private _hideusers As String
    Private _sorttype As Integer
    Private _displayMobileStatusOnline As Boolean
    Private _reminder As Boolean

    Sub New(ByVal selusers As String)
        MyBase.New()

        InitializeComponent()

        _selectedusers = selusers

        ' A trailing ";" is added when missing, so "Ann;Bob" becomes "Ann;Bob;". The empty last
        ' piece after Split is then skipped in LoadUsers.
        If Not Strings.Right(_selectedusers, 1).Equals(";") Then
            _selectedusers += ";"
        End If
        Init()
    End Sub

    Sub New(ByVal selusers As String, ByVal sorttype As Integer, ByVal hideusers As String, ByVal displayMobileStatusOnline As Boolean, Optional ByVal reminder As Boolean = False)
        MyBase.New()

        InitializeComponent()

        _selectedusers = selusers
        _sorttype = sorttype
        _hideusers = hideusers
        _reminder = reminder
        _displayMobileStatusOnline = displayMobileStatusOnline
        If Not Strings.Right(_selectedusers, 1).Equals(";") Then
            _selectedusers += ";"
        End If

        Init()
    End Sub

    ''' <summary>
    ''' With no selection string, _selectedusers stays Nothing. LoadUsers then applies only the hide
    ''' filter and preselects nobody.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        InitializeComponent()

        Init()
    End Sub

    Private Sub Init()
        Try

            SearchUserBox.ShowGroupInSearch = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetCaption(ByVal caption As String)
        ' The caption is put in front of the current title, so "Task" with "Select Users" gives
        ' "Task - Select Users". Each further call adds another prefix.
        lblTitle.Text = caption & " - " & lblTitle.Text
    End Sub

    Private Sub frmSelectUsers_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' This runs for OK, Cancel and Escape alike, since all three end in Close.
        RaiseOnclose()
    End Sub

    Private Sub frmSelectUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            _currentUser = User.UserServices.GetCurrentUser
            AddHandler SearchUserBox.UsersCount, AddressOf SetUsersCount
            AddHandler SearchUserBox.HightChanged, AddressOf OnHeightChanged
            SearchUserBox.ParentXLocation = lblTitle.Height + lblSelectedUsers.Height + pnlSelectedUsers.Padding.Top - 8
            LoadUsers()
            ' Integer division centres the form on the virtual screen: a height of 1080 and a form
            ' of 400 give a Top of 340.
            Me.Top = SystemVirtualScreenHeight() \ 2 - Me.Height \ 2
            Me.Left = SystemVirtualScreenWidth() \ 2 - Me.Width \ 2
            Me.Visible = True
            Me.Show()
            ' This is called after LoadUsers, so the label counts the preselected users.
            SetUsersCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnHeightChanged()
        Try
            ' Each height change grows the form by 30 pixels while it is below its maximum height.
            ' If the maximum height is 0, the comparison fails and the form does not grow.
            If Me.MaximumSize.Height < 0 Then Return
            If Me.Size.Height < Me.MaximumSize.Height Then
                Me.Size = New Size(Me.Width, Me.Height + 30)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetUsersCount()
        SetUsersCount(SearchUserBox.SelectedUsers.Count)
    End Sub

    Private Sub SetUsersCount(ByVal count As Short)
        ' A count of 3 shows "( 3 )". A count of 0 clears the label.
        lblUsersCount.Text = IIf(count > 0, String.Format("( {0} )", count), "")
    End Sub

    Private Sub AddUserToGrid(ByVal userID As Long)
        Try
            Dim userInfo As User.UserInfo = User.UserServices.GetUser(userID)
            AddUserToGrid(userInfo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddUserToGrid(ByVal U As User.UserInfo)
        Try
            If U Is Nothing Then Return
            SearchUserBox.AddUserBox(U.Name, U.Key, False, False, "", True, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadUsers()
        Try
            Dim hideusers As String() = Nothing
            If Not String.IsNullOrEmpty(_hideusers) Then
                hideusers = _hideusers.ToString.Split(";")
                ' The hidden IDs go to the search box as longs, and the box is refiltered before
                ' any preselection.
                SearchUserBox.AddFilterUsers(hideusers.Select(Function(u) CLng(u)).ToList)

                SearchUserBox.RefilterUser()
            End If
            If String.IsNullOrEmpty(_selectedusers) Then Return
            Dim users As List(Of User.UserInfo) = User.UserServices.GetUserList.OrderBy(Function(u) u.Name).ToList
            If hideusers IsNot Nothing Then
                users = users.Where(Function(u) Not hideusers.Contains(u.UserId)).ToList
            End If
            Dim selUsers As String() = _selectedusers.Split(";")
            Dim groups As New List(Of String)
            ' "all users" or "all departments", in any case, adds every visible user only when
            ' there are fewer than 50. With 50 or more, the loop below treats these entries as
            ' ordinary names or groups.
            If selUsers.Where(Function(u) u.ToLower = "all users" OrElse u.ToLower = "all departments").Count > 0 AndAlso users.Count < 50 Then
                For Each u As User.UserInfo In users
                    AddUserToGrid(u)
                Next
                Return
            End If
            For Each selUser As String In selUsers

                If String.IsNullOrEmpty(selUser) Then Continue For
                ' Names must match exactly, including case, and the first match wins.
                Dim u As User.UserInfo = users.Where(Function(user) user.Name = selUser).FirstOrDefault

                If u IsNot Nothing Then
                    AddUserToGrid(u)
                Else
                    ' An entry that matches no user is taken as a group name, cut before any "(".
                    ' "Sales (12)" gives Mid of 6 characters, "Sales ", which is then trimmed to
                    ' "Sales".
                    If selUser.Contains("(") Then
                        selUser = Mid(selUser, 1, selUser.IndexOf("(")).Trim
                    End If
                    groups.Add(selUser)
                End If

            Next

            If groups.Count > 0 Then
                Dim groupsUsers As List(Of User.UserInfo) = users.Where(Function(u) groups.Contains(u.Groupname)).ToList

                If groupsUsers IsNot Nothing Then
                    For Each u As User.UserInfo In groupsUsers
                        AddUserToGrid(u)
                    Next
                End If
                ' "online users" is a pseudo-group. Online users are added only when there are
                ' fewer than 50 of them.
                If groups.Where(Function(u) u.ToLower = "online users").Count > 0 Then
                    Dim onlineUsers As List(Of User.UserInfo) = users.Where(Function(u) u.UserStatus = User.UserStatus.Online).ToList

                    If onlineUsers IsNot Nothing AndAlso onlineUsers.Count < 50 Then
                        For Each u As User.UserInfo In onlineUsers
                            AddUserToGrid(u)
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CancelClick()
        Me.Close()
    End Sub

    Private Sub OkClick()
        Try
            ' OK is disabled and a wait cursor is shown while the result is built, and both are
            ' restored before closing.
            lblOk.Enabled = False

            Me.Cursor = Cursors.WaitCursor

            Dim usernames As New Text.StringBuilder
            Dim keys As New Text.StringBuilder

            Try
                ' Names and keys are built in the same order, for example "Ann;Bob" and "k1;k2",
                ' so positions match. The final ";" is removed afterwards.
                For i As Integer = 0 To SearchUserBox.SelectedUsers.Count - 1
                    Dim U As SearchUser = SearchUserBox.SelectedUsers(i)
                    usernames.AppendFormat("{0};", U.Name)
                    keys.AppendFormat("{0};", U.UserKey)
                Next
                If usernames.Length > 0 Then usernames.Remove(usernames.Length - 1, 1)
                If keys.Length > 0 Then keys.Remove(keys.Length - 1, 1)
                ' Errors here are ignored so that the cursor and the button are still restored and
                ' the form still closes.
                RaiseOnSelectedUsers(usernames.ToString, keys.ToString)
            Catch ex As Exception

            End Try
            Me.Cursor = Cursors.Default
            lblOk.Enabled = True
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblSaveSettings_Click(sender As Object, e As System.EventArgs) Handles lblOk.Click
        OkClick()
    End Sub

    Private Sub lblCancel_Click(sender As Object, e As System.EventArgs) Handles lblCancel.Click
        CancelClick()
    End Sub


    Private Sub frmSelectUsers_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                ' Escape closes the form just as Cancel does, so nothing is passed to
                ' RaiseOnSelectedUsers.
                Case Keys.Escape
                    Me.Close()

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
