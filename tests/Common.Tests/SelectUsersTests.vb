Imports System.Reflection
Imports BELREDOR.Common
Imports BELREDOR.Packet.protocol
Imports BELREDOR.User
Imports Xunit

Public Class SelectUsersTests

    ''' <summary>
    ''' The user picker lists the host's users by department (leaving out the current user), ticks
    ''' the users and departments it was given, and OK reports the ticked names and keys.
    ''' </summary>
    <Fact>
    Public Sub SelectUsers_TicksGivenUsersAndDepartmentsAndReportsThem()
        UserServices.Init(New TestUserHost())
        Dim names As String = Nothing, keys As String = Nothing
        Using f As New frmSelectUsers("Ann;Support (2)", 0, "", False)
            AddHandler f.OnSelectedUsers, Sub(s, n, k)
                                              names = n
                                              keys = k
                                          End Sub
            f.Show()
            Application.DoEvents()
            GetType(frmSelectUsers).GetMethod("OkClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
        End Using
        Assert.Equal("Ann;Bob;Carl", names)
        Assert.Equal("ann@srv;bob@srv;carl@srv", keys)
    End Sub

    ''' <summary> A given name ticks only the user of that very name, not one whose name ends in it. </summary>
    <Fact>
    Public Sub SelectUsers_TicksOnlyTheUserOfTheWholeName()
        UserServices.Init(New TestUserHost())
        Dim names As String = Nothing
        Using f As New frmSelectUsers("JoAnn", 0, "", False)
            AddHandler f.OnSelectedUsers, Sub(s, n, k) names = n
            f.Show()
            Application.DoEvents()
            GetType(frmSelectUsers).GetMethod("OkClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
        End Using
        Assert.Equal("JoAnn", names)
    End Sub

    ''' <summary> In the search box, Down moves to the second match and Enter adds that one, not the first. </summary>
    <Fact>
    Public Sub UserSelectionTextBox_EnterAddsTheMatchMovedToWithDown()
        UserServices.Init(New TestUserHost())
        Using f As New Form With {.Size = New Size(400, 300)}
            Dim box As New UserSelectionTextBox With {.Dock = DockStyle.Top}
            f.Controls.Add(box)
            f.Show()
            Application.DoEvents()
            box.txtUser.Text = "b"
            Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
            GetType(UserSelectionTextBox).GetMethod("txtUser_KeyDown", flags).Invoke(box, {box.txtUser, New KeyEventArgs(Keys.Down)})
            GetType(UserSelectionTextBox).GetMethod("dgvUsers_KeyDown", flags).Invoke(box, {Nothing, New KeyEventArgs(Keys.Enter)})
            Assert.Equal({"Bea"}, box.SelectedUsers.Select(Function(u) u.Name))
        End Using
    End Sub

    ''' <summary> The short user list draws each user's photo at the left of the row, whether added alone or in a list. </summary>
    <Fact>
    Public Sub CustomDataGridView_DrawsTheUsersPhotos()
        UserServices.Init(New TestUserHost())
        Using f As New Form With {.Size = New Size(300, 200)}, photo As New Bitmap(24, 24)
            Using g = Graphics.FromImage(photo)
                g.Clear(Color.Red)
            End Using
            Dim grid As New CustomDataGridView With {.Dock = DockStyle.Fill}
            f.Controls.Add(grid)
            grid.Init()
            grid.AddUsers(New List(Of CustomDataGridViewDetail) From {New CustomDataGridViewDetail With {.Key = "bob@srv", .Name = "Bob", .Photo = photo}})
            grid.AddUser(New CustomDataGridViewDetail With {.Key = "carl@srv", .Name = "Carl", .Photo = photo})
            grid.ShowMe()
            f.Show()
            Application.DoEvents()
            Using bmp As New Bitmap(grid.Width, grid.Height)
                grid.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                For Each i In {0, 1}
                    Dim r = grid.GetRowDisplayRectangle(i, False)
                    Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(r.X + 14, r.Y + 18).ToArgb())
                Next
            End Using
        End Using
    End Sub

    Private Class TestUserHost
        Implements IUserHost

        Private ReadOnly _users As New List(Of UserInfo) From {
            New UserInfo With {.UserId = 1, .Key = "zed@srv", .Name = "Zed", .Groupname = "Sales", .UserStatus = UserStatus.Online},
            New UserInfo With {.UserId = 2, .Key = "ann@srv", .Name = "Ann", .Groupname = "Sales", .UserStatus = UserStatus.Online},
            New UserInfo With {.UserId = 3, .Key = "bob@srv", .Name = "Bob", .Groupname = "Support", .UserStatus = UserStatus.Offline},
            New UserInfo With {.UserId = 4, .Key = "carl@srv", .Name = "Carl", .Groupname = "Support", .UserStatus = UserStatus.Idle},
            New UserInfo With {.UserId = 5, .Key = "dan@srv", .Name = "Dan", .Groupname = "Sales", .UserStatus = UserStatus.Offline},
            New UserInfo With {.UserId = 6, .Key = "joann@srv", .Name = "JoAnn", .Groupname = "Sales", .UserStatus = UserStatus.Online},
            New UserInfo With {.UserId = 7, .Key = "bea@srv", .Name = "Bea", .Groupname = "Sales", .UserStatus = UserStatus.Online}}

        Public Function GetUserList() As List(Of UserInfo) Implements IUserHost.GetUserList, IUserHost.GetAllUsers
            Return _users
        End Function
        Public Function GetCurrentUser() As UserInfo Implements IUserHost.GetCurrentUser
            Return _users(0)
        End Function
        Public Function GetUser(userID As Long) As UserInfo Implements IUserHost.GetUser
            Return _users.Find(Function(u) u.UserId = userID)
        End Function

        ' The picker reads nothing else of the host.
        Public Function GetLanguageList() As Hashtable Implements IUserHost.GetLanguageList
            Return Nothing
        End Function
        Public Function GetUserByName(usern As String) As UserInfo Implements IUserHost.GetUserByName
            Return Nothing
        End Function
        Public Function GetCurrentUserFullDetails() As UserFullInfo Implements IUserHost.GetCurrentUserFullDetails
            Return Nothing
        End Function
        Public Function IsFalse() As Boolean Implements IUserHost.IsAmAdmin, IUserHost.IsAmManager, IUserHost.IsAmManagerForAll, IUserHost.IsServerConnected, IUserHost.IsEnabledIPRange, IUserHost.IsMobileStatusOnline
            Return False
        End Function
        Public Function NoGroups() As List(Of GroupInfo) Implements IUserHost.GetGroupList, IUserHost.GetUserGroupsOnly, IUserHost.GetManagerUserGroupsOnly, IUserHost.GetCustomGroups
            Return New List(Of GroupInfo)
        End Function
        Public Function GetGroup(gname As String) As GroupInfo Implements IUserHost.GetGroup
            Return Nothing
        End Function
        Public Function GetUserBigPhoto(userID As Integer, stat As UserStatus, Optional loadPhoto As Boolean = True, Optional isBigPhoto As Boolean = False, Optional displayName As String = "") As Image Implements IUserHost.GetUserBigPhoto
            Return Nothing
        End Function
        Public Function GetUserPhoto(user As UserInfo, Optional displayName As String = "") As Image Implements IUserHost.GetUserPhoto
            Return Nothing
        End Function
        Public Function GetUserPhotoPath(user As UserInfo, Optional displayName As String = "") As String Implements IUserHost.GetUserPhotoPath
            Return ""
        End Function
        Public Function GetMobileStatusImageCommon() As Image Implements IUserHost.GetMobileStatusImageCommon
            Return Nothing
        End Function
        Public Function UserID() As Long Implements IUserHost.UserID
            Return 1
        End Function
        Public Function NoText() As String Implements IUserHost.UserServer, IUserHost.UserDisplayName, IUserHost.GetDepartmentImagePath
            Return ""
        End Function
        Public Sub SendMessage(e As Element) Implements IUserHost.SendMessage
        End Sub
        Public Function GetChatRoomList() As List(Of ChatRoomInfo) Implements IUserHost.GetChatRoomList
            Return New List(Of ChatRoomInfo)
        End Function
        Public Function GetAdminChatRoomKeys(keys As String()) As String() Implements IUserHost.GetAdminChatRoomKeys
            Return New String() {}
        End Function
        Public Function GetChatRoomName(key As String) As String Implements IUserHost.GetChatRoomName
            Return ""
        End Function
        Public Function IsCurrentUserChatroomAdmin(key As String) As Boolean Implements IUserHost.IsCurrentUserChatroomAdmin
            Return False
        End Function
        Public Function GetChatRoomUserList(roomIDs As Long()) As List(Of Long) Implements IUserHost.GetChatRoomUserList
            Return New List(Of Long)
        End Function
        Public Function GetChatRoomFullUserList(roomIDs As Long()) As List(Of ChatRoomUserInfo) Implements IUserHost.GetChatRoomFullUserList
            Return New List(Of ChatRoomUserInfo)
        End Function
        Public Function GetChatRoomFullUserList(roomKey As String) As List(Of ChatRoomUserInfo) Implements IUserHost.GetChatRoomFullUserList
            Return New List(Of ChatRoomUserInfo)
        End Function
    End Class

End Class
