Imports Newtonsoft.Json

Namespace BELREDOR.CALTANIA
''' <summary>
''' Sign-in, users, status, devices, push keys, favourites and offline messages, written from the
''' server's callers (024).
''' </summary>
Partial Public Class LSDb

#Region "Sign-in"

    Private Shared ReadOnly NewUserLock As New Object()

    ''' <summary>
    ''' True when the stored password is the password's hash (SaltMd5AddSecret, or Md5AddSecret as
    ''' the initializer stores the default admin's).
    ''' </summary>
    Private Shared Function PasswordMatches(stored As String, password As String) As Boolean
        Return Not String.IsNullOrEmpty(password) AndAlso (stored = SaltMd5AddSecret(password) OrElse stored = Crypto.CryptoService.Md5AddSecret(password))
    End Function

    ''' <summary>
    ''' The active user signing in with this password, or with the access key stored for the device
    ''' (keep me signed in; the device's previous key until it expires sets isOldAccessKeyValidation),
    ''' or through Active Directory, or by id after a two-way code; with isUpdate the login is stored
    ''' (server key, host addresses, online).
    ''' </summary>
    Public Function GetValidateUser(loginName As String, password As String, serverKey As String, hostIP4 As String, hostIP As String, isUpdate As Boolean,
                                    company As String, department As String, email As String, isSaveToDB As Boolean, ipID As Long, isSaveOnline As Boolean,
                                    isTwoWayAuthCode As Boolean, userID As Long, deviceID As String, ByRef isOldAccessKeyValidation As Boolean, isSSO As Boolean) As User
        Dim row As Model.om_user_master
        If isTwoWayAuthCode AndAlso userID > 0 Then
            Using db As New Entity.ServerDbContext(_connectionString)
                row = db.om_user_master.FirstOrDefault(Function(u) u.user_id = userID)
            End Using
        Else
            row = Get_OM_USER_MASTER(loginName)
            If row Is Nothing Then
                ' An unknown user signs in through Active Directory: made in the company and
                ' department sent, else from the directory's entry; one at a time, so a sign-in
                ' that waited finds him (and his department) made and signs in as a known user.
                SyncLock NewUserLock
                    row = Get_OM_USER_MASTER(loginName)
                    If row Is Nothing Then
                        Dim adValid As Boolean
                        If Not String.IsNullOrEmpty(company) AndAlso Not String.IsNullOrEmpty(department) Then
                            adValid = ValidateActiveDirectory(loginName, password, False, False, False, False, isSSO) AndAlso CreateCompanyAndUser(loginName, company, department, email)
                        Else
                            adValid = ValidateActiveDirectory(loginName, password, True, False, False, False, isSSO)
                        End If
                        If Not adValid Then Return Nothing
                        Return GetValidateUser(loginName, password, serverKey, hostIP4, hostIP, isUpdate, String.Empty, String.Empty, email, isSaveToDB, ipID, isSaveOnline, True, GetUserID(loginName), deviceID, isOldAccessKeyValidation, isSSO)
                    End If
                End SyncLock
            End If
            Dim valid = PasswordMatches(row.password, password)
            If Not valid AndAlso Not String.IsNullOrEmpty(deviceID) AndAlso Not String.IsNullOrEmpty(password) Then
                Dim id = row.user_id
                Using db As New Entity.ServerDbContext(_connectionString)
                    Dim device = db.om_device_info.FirstOrDefault(Function(d) d.user_id = id AndAlso d.device_id = deviceID)
                    If device IsNot Nothing Then
                        valid = (device.access_key = password)
                        If Not valid AndAlso device.old_accesskey = password AndAlso device.old_accesskey_expiry_date > Now Then
                            valid = True
                            isOldAccessKeyValidation = True
                        End If
                    End If
                End Using
            End If
            If Not valid AndAlso row.is_activedirectoryuser.GetValueOrDefault() Then valid = ValidateActiveDirectory(loginName, password, False, False, False, False, isSSO)
            If Not valid Then Return Nothing
        End If
        If row Is Nothing OrElse row.active = False Then Return Nothing
        If isUpdate AndAlso isSaveToDB Then
            Dim id = row.user_id
            Using db As New Entity.ServerDbContext(_connectionString)
                Dim u = db.om_user_master.First(Function(x) x.user_id = id)
                u.user_key = String.Format("{0}@{1}", id, serverKey)
                u.host_ip = hostIP4
                u.host_ip6 = hostIP
                If isSaveOnline Then u.is_online = True
                db.SaveChanges()
            End Using
            DelayFile.Append("LastLoggedIn", String.Format("{0}|{1:o}", id, Now))
        End If
        Return GetUser(row.user_id)
    End Function

    ''' <summary>
    ''' The Obo server's sign-in: True for an active user with this password.
    ''' </summary>
    Public Function ValidateLogin(loginName As String, password As String, hostIP4 As String, hostIP As String, serverKey As String, isUpdate As Boolean, isSSO As Boolean,
                                  isWindowsLogin As Boolean, isAuthenticatedToken As Boolean, pcName As String) As Boolean
        Dim row = Get_OM_USER_MASTER(loginName)
        If row Is Nothing OrElse row.active = False Then Return False
        If isWindowsLogin Then Return ValidateActiveDirectory(loginName, password, False, True, False, isAuthenticatedToken, isSSO)
        Return PasswordMatches(row.password, password)
    End Function

    Public Function IsUserPasswordMatched(userID As Long, password As String) As Boolean
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim stored = db.om_user_master.Where(Function(u) u.user_id = userID).Select(Function(u) u.password).FirstOrDefault()
            Return PasswordMatches(stored, password)
        End Using
    End Function

    Public Sub UpdatePassword(userID As Long, password As String)
        UpdateUserRow(userID, Sub(u) u.password = SaltMd5AddSecret(password))
    End Sub

    Public Function IsValidUserByUserID(userID As Long) As Boolean
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_master.Any(Function(u) u.user_id = userID AndAlso If(u.active, True))
        End Using
    End Function

    ''' <summary>
    ''' True for an administrator or manager.
    ''' </summary>
    Public Function IsValidManagerUser(userID As Long) As Boolean
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_master.Any(Function(u) u.user_id = userID AndAlso (u.role = "A" OrElse u.role = "M"))
        End Using
    End Function

#End Region

#Region "Delayed writes"

    ''' <summary>
    ''' Lines kept in a file of the server's Temp folder until the delayed-write timer stores them.
    ''' </summary>
    Private NotInheritable Class DelayFile
        Private Shared ReadOnly _lock As New Object()

        Private Shared Function FilePath(name As String) As String
            Dim dir = IO.Path.Combine(Environment.CurrentDirectory, "Temp")
            IO.Directory.CreateDirectory(dir)
            Return IO.Path.Combine(dir, name & ".dat")
        End Function

        Public Shared Sub Append(name As String, line As String)
            SyncLock _lock
                IO.File.AppendAllText(FilePath(name), line & Environment.NewLine)
            End SyncLock
        End Sub

        Public Shared Function Take(name As String) As String()
            SyncLock _lock
                Dim p = FilePath(name)
                If Not IO.File.Exists(p) Then Return New String() {}
                Dim lines = IO.File.ReadAllLines(p).Where(Function(l) l.Length > 0).ToArray()
                IO.File.Delete(p)
                Return lines
            End SyncLock
        End Function
    End Class

    Public Sub UpdateLastLoggedInFromFile()
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each line In DelayFile.Take("LastLoggedIn")
                Dim f = line.Split("|"c)
                Dim id = CLng(f(0))
                Dim u = db.om_user_master.FirstOrDefault(Function(x) x.user_id = id)
                If u IsNot Nothing Then u.last_logged_in = Date.Parse(f(1), Nothing, Globalization.DateTimeStyles.RoundtripKind)
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Keeps the status change for AddUserStatusFromFile.
    ''' </summary>
    Public Sub AddUserStatus(status As UserStatus)
        DelayFile.Append("UserStatus", JsonConvert.SerializeObject(status))
    End Sub

    Public Sub AddUserStatusFromFile()
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each line In DelayFile.Take("UserStatus")
                Dim s = JsonConvert.DeserializeObject(Of UserStatus)(line)
                db.AddToom_user_status(New Model.om_user_status With {.user_id = s.UserID, .status = s.Status, .status_date = s.StatusDate,
                                       .network_id = s.NetworkID, .device_id = s.DeviceID, .is_mobile = s.IsMobile})
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Empties the status history table (daily), so its ids start again.
    ''' </summary>
    Public Sub ResetAutoIncrmentUserStatusTable()
        Using db As New Entity.ServerDbContext(_connectionString)
            If db.om_user_status.Any() Then Return
            Try
                db.ExecuteSqlCommand("DELETE FROM sqlite_sequence WHERE name = 'om_user_status'")
            Catch ex As Exception
                DebugLog.Write(ex)
            End Try
        End Using
    End Sub

#End Region

#Region "Status"

    Private Shared Function ToUserStatus(s As Model.om_user_status) As UserStatus
        Return New UserStatus With {.UserStatusId = s.user_status_id, .UserID = s.user_id, .Status = s.status, .StatusDate = s.status_date, .NetworkID = s.network_id, .DeviceID = s.device_id, .IsMobile = s.is_mobile}
    End Function

    Public Function GetUserStatus(userID As Long, startDate As Date, endDate As Date) As List(Of UserStatus)
        Return GetUserStatusHistory({userID}, String.Empty, startDate, endDate)
    End Function

    ''' <summary>
    ''' The status history (stored in UTC) of the users between the dates, which are in the client's
    ''' time zone when one is given, else in UTC.
    ''' </summary>
    Public Function GetUserStatusHistory(userIDs As Long(), clientTimeZone As String, startDate As Date, endDate As Date) As List(Of UserStatus)
        If Not String.IsNullOrEmpty(clientTimeZone) Then
            Dim zone = TimeZoneInfo.FindSystemTimeZoneById(clientTimeZone)
            startDate = TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(startDate, DateTimeKind.Unspecified), zone)
            endDate = TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(endDate, DateTimeKind.Unspecified), zone)
        End If
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_status.Where(Function(s) userIDs.Contains(s.user_id) AndAlso s.status_date >= startDate AndAlso s.status_date <= endDate).
                ToList().Select(AddressOf ToUserStatus).ToList()
        End Using
    End Function

    Public Function GetUserLastStatus(userID As Long) As UserStatus
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_status.Where(Function(s) s.user_id = userID).OrderByDescending(Function(s) s.status_date).ThenByDescending(Function(s) s.user_status_id).
                Take(1).ToList().Select(AddressOf ToUserStatus).FirstOrDefault()
        End Using
    End Function

    ''' <summary>
    ''' The users (ids as text) with their status and personal message.
    ''' </summary>
    Public Function GetUserStatusList(userIDs As String()) As User()
        Dim ids = userIDs.Where(Function(i) IsNumeric(i)).Select(Function(i) CLng(i)).ToArray()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where ids.Contains(u.user_id)
                    Select New User With {.UserID = u.user_id, .UserKey = u.user_key, .Status = u.status, .PersonalMessage = u.personal_message, .IsOnline = If(u.is_online, False)}).ToArray()
        End Using
    End Function

    Public Sub UpdateUserStatus(userID As Long, status As String)
        UpdateUserRow(userID, Sub(u) u.status = status)
    End Sub

    Public Sub UpdatePersonalMessage(userID As Long, personalMessage As String)
        UpdateUserRow(userID, Sub(u) u.personal_message = personalMessage)
    End Sub

    Public Function UpdateNetworkID(userID As Long, networkID As Short) As Boolean
        Return UpdateUserRow(userID, Sub(u) u.network_id = networkID)
    End Function

    Public Sub UpdateOnline(userID As Long, userKey As String, isOnline As Boolean)
        UpdateUserRow(userID, Sub(u)
                                  u.is_online = isOnline
                                  If Not String.IsNullOrEmpty(userKey) Then u.user_key = userKey
                              End Sub)
    End Sub

    ''' <summary>
    ''' Sets online or offline every user signed in through the application server with this key.
    ''' </summary>
    Public Sub UpdateOnline(serverKey As String, isOnline As Boolean)
        Dim suffix = "@" & serverKey
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each u In db.om_user_master.Where(Function(x) x.user_key.EndsWith(suffix)).ToList()
                u.is_online = isOnline
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Sub UpdateClientKey(userID As Long, clientKey As String)
        UpdateUserRow(userID, Sub(u) u.client_key = clientKey)
    End Sub

    ''' <summary>
    ''' Changes one user row; False when there is no such user.
    ''' </summary>
    Private Function UpdateUserRow(userID As Long, change As Action(Of Model.om_user_master)) As Boolean
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim u = db.om_user_master.FirstOrDefault(Function(x) x.user_id = userID)
            If u Is Nothing Then Return False
            change(u)
            db.SaveChanges()
            Return True
        End Using
    End Function

#End Region

#Region "Users"

    ''' <summary>
    ''' The active user (a room member is looked up the same way).
    ''' </summary>
    Public Function GetActiveUser(userID As Long, groupName As String) As User
        Return GetUsers(Function(u) u.user_id = userID AndAlso If(u.active, True)).FirstOrDefault()
    End Function

    Public Function CheckUserNameExists(loginName As String) As Boolean
        Return GetUserID(loginName) > 0
    End Function

    Public Function GetUserIDByDisplayName(displayName As String) As Long
        Dim name = displayName.ToLower()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_master.Where(Function(u) u.display_name.ToLower() = name).Select(Function(u) u.user_id).FirstOrDefault()
        End Using
    End Function

    Public Function GetUserListByGroup(groupID As Long) As User()
        Return GetUsers(Function(u) u.group_id = groupID AndAlso If(u.active, True))
    End Function

    ''' <summary>
    ''' The active users of the departments named (";"-separated, without case).
    ''' </summary>
    Public Function GetUserListByGroup(departments As String) As User()
        Dim names = departments.ToLower().Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim ids = db.om_group_master.Where(Function(g) names.Contains(g.name.ToLower())).Select(Function(g) g.group_id).ToArray()
            Return GetUsers(Function(u) ids.Contains(u.group_id.Value) AndAlso If(u.active, True))
        End Using
    End Function

    Public Function GetUserListByRemoteServerID(remoteServerID As Long) As User()
        Return GetUsers(Function(u) u.remote_server_id = remoteServerID)
    End Function

    ''' <summary>
    ''' A partner server's shared users kept as accounts of the company (remote_server_id, remote_user_id); the partner's
    ''' accounts no longer listed are deleted.
    ''' </summary>
    Public Sub SaveRemoteServerUsers(companyID As Long, remoteServerID As Long, remoteUserIDs As Long(), loginNames As String(), displayNames As String(), passwords As String())
        Dim gone As Long()
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim own = db.om_user_master.Where(Function(u) u.remote_server_id = remoteServerID).ToList()
            For i = 0 To remoteUserIDs.Length - 1
                Dim remoteUserID = remoteUserIDs(i)
                Dim row = own.FirstOrDefault(Function(u) u.remote_user_id = remoteUserID)
                If row Is Nothing Then
                    row = New Model.om_user_master With {.remote_server_id = remoteServerID, .remote_user_id = remoteUserID, .role = "U", .gender = String.Empty, .active = True, .created_date = Now}
                    db.AddToom_user_master(row)
                End If
                row.login_name = loginNames(i)
                row.display_name = displayNames(i)
                row.password = SaltMd5AddSecret(passwords(i))
                row.updated_date = Now
                db.SaveChanges()
                Dim id = row.user_id
                If companyID > 0 AndAlso Not db.om_company_user.Any(Function(c) c.user_id = id) Then
                    db.om_company_user.Add(New Model.om_company_user With {.company_id = companyID, .user_id = id})
                    db.SaveChanges()
                End If
            Next
            gone = own.Where(Function(u) Not remoteUserIDs.Contains(u.remote_user_id.GetValueOrDefault())).Select(Function(u) u.user_id).ToArray()
        End Using
        For Each id In gone
            DeleteUser(id)
        Next
    End Sub

    Public Function GetUserListByRemoteServerID(remoteServerID As Long, remoteUserIDs As Long()) As User()
        Return GetUsers(Function(u) u.remote_server_id = remoteServerID AndAlso remoteUserIDs.Contains(u.remote_user_id.Value))
    End Function

    Public Function GetUserListWithPhoto(companyID As Long) As User()
        Return GetUsers(Function(u) u.CompanyUser.Any(Function(c) c.company_id = companyID))
    End Function

    ''' <summary>
    ''' The company's active users signed in with a mobile push key.
    ''' </summary>
    Public Function GetMobileUserList(companyID As Long) As User()
        Dim users = GetUsers(Function(u) If(u.active, True) AndAlso u.CompanyUser.Any(Function(c) c.company_id = companyID) AndAlso u.PushNotifications.Any())
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each user In users
                Dim id = user.UserID
                user.PushNotifications = db.om_push_notification.Where(Function(p) p.user_id = id).ToList().Select(AddressOf ToPushNotification).ToList()
            Next
        End Using
        Return users
    End Function

    ''' <summary>
    ''' Active users whose login or display name contains the text (other than the searching user).
    ''' </summary>
    Public Function SearchUser(userID As Long, text As String) As List(Of User)
        Dim t = text.ToLower()
        Return GetUsers(Function(u) u.user_id <> userID AndAlso If(u.active, True) AndAlso (u.login_name.ToLower().Contains(t) OrElse u.display_name.ToLower().Contains(t))).ToList()
    End Function

    ''' <summary>
    ''' The ids of the active users in these departments (ids as text).
    ''' </summary>
    Public Function GetUserIdsByDepartment(groupIDs As String()) As Long()
        Dim ids = groupIDs.Where(Function(i) IsNumeric(i)).Select(Function(i) CLng(i)).ToArray()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_master.Where(Function(u) ids.Contains(u.group_id.Value) AndAlso If(u.active, True)).Select(Function(u) u.user_id).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The users a manager may see: all users of the company for one who manages all, else those of
    ''' the user's own and custom departments.
    ''' </summary>
    Public Function GetGrantUsers(userID As Long) As Long()
        Dim user = GetUser(userID)
        If user Is Nothing Then Return New Long() {}
        Using db As New Entity.ServerDbContext(_connectionString)
            If user.IsManagerForAll.GetValueOrDefault() Then Return db.om_user_master.Select(Function(u) u.user_id).ToArray()
            Dim groups = (If(user.CustomDepartments, String.Empty)).Split(","c).Where(Function(g) IsNumeric(g)).Select(Function(g) CLng(g)).ToList()
            If user.GroupId.HasValue Then groups.Add(user.GroupId.Value)
            Return db.om_user_master.Where(Function(u) groups.Contains(u.group_id.Value)).Select(Function(u) u.user_id).ToArray()
        End Using
    End Function

    Public Function GetRemoteUserName(displayName As String) As String
        Return GetUserName(GetUserIDByDisplayName(displayName))
    End Function

    Public Function GetRemoteUserNameByUserID(userID As Long) As String
        Return GetUserName(userID)
    End Function

    ''' <summary>
    ''' Saves the user's fields (not the password, see UpdatePassword).
    ''' </summary>
    Public Function UpdateUser(user As User, isUpdatePhoto As Boolean) As Boolean
        Return UpdateUserRow(user.UserID, Sub(u)
                                              u.login_name = user.LoginName : u.display_name = user.DisplayName : u.email = user.Email
                                              u.gender = user.Gender : u.role = user.Role : u.group_id = user.GroupId : u.mobile_phone = user.MobilePhone
                                              u.notes = user.Notes : u.active = user.Active : u.updated_date = Now
                                          End Sub)
    End Function

    ''' <summary>
    ''' Saves the profile fields the user sent; an e-mail already used by another user is refused
    ''' with updateError.
    ''' </summary>
    Public Sub UpdateUserDetails(details As UserDetails, ByRef updateError As String)
        Dim email = If(details.Email, String.Empty).ToLower()
        Using db As New Entity.ServerDbContext(_connectionString)
            If details.AvailableEmail AndAlso email <> "" AndAlso db.om_user_master.Any(Function(u) u.user_id <> details.UserID AndAlso u.email.ToLower() = email) Then
                updateError = "Email already exists"
                details.AvailableEmail = False
            End If
        End Using
        UpdateUserRow(details.UserID, Sub(u)
                                          If details.AvailableEmail Then u.email = details.Email
                                          If details.AvailableMobilePhone Then u.mobile_phone = details.MobilePhone
                                          If details.AvailableTitle Then u.notes = details.Title
                                          If details.AvailableSystemUserName Then u.system_user_name = details.SystemUserName
                                          If details.AvailableHostName Then u.host_name = details.HostName
                                          If details.AvailableHostIP Then u.host_ip = details.HostIP
                                          u.updated_date = Now
                                      End Sub)
    End Sub

    ''' <summary>
    ''' Removes the user with its company link, photo, favourites, devices and push keys.
    ''' </summary>
    Public Sub DeleteUser(userID As Long)
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_company_user.RemoveRange(db.om_company_user.Where(Function(x) x.user_id = userID))
            db.om_user_photo.RemoveRange(db.om_user_photo.Where(Function(x) x.user_id = userID))
            db.om_user_favorite.RemoveRange(db.om_user_favorite.Where(Function(x) x.user_id = userID OrElse x.favorite_user_id = userID))
            db.om_device_info.RemoveRange(db.om_device_info.Where(Function(x) x.user_id = userID))
            db.om_push_notification.RemoveRange(db.om_push_notification.Where(Function(x) x.user_id = userID))
            db.om_chat_room_user.RemoveRange(db.om_chat_room_user.Where(Function(x) x.user_id = userID))
            db.om_user_master.RemoveRange(db.om_user_master.Where(Function(x) x.user_id = userID))
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetCompanyUser(companyID As Long, userID As Long) As CompanyUser
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From c In db.om_company_user Where c.company_id = companyID AndAlso c.user_id = userID
                    Select New CompanyUser With {.CompanyUserID = c.company_user_id, .CompanyID = c.company_id, .UserID = c.user_id, .CustomGroupUpdatedDate = c.custom_group_updated_date,
                        .CustomGroupRefreshDate = c.custom_group_refresh_date, .ClientSetttings = c.client_setttings}).FirstOrDefault()
        End Using
    End Function

#End Region

#Region "Favourites"

    Public Sub AddUserFavorite(userID As Long, favoriteUserID As Long)
        Using db As New Entity.ServerDbContext(_connectionString)
            If db.om_user_favorite.Any(Function(f) f.user_id = userID AndAlso f.favorite_user_id = favoriteUserID) Then Return
            db.AddToom_user_favorite(New Model.om_user_favorite With {.user_id = userID, .favorite_user_id = favoriteUserID})
            db.SaveChanges()
        End Using
    End Sub

    Public Sub RemoveUserFavorite(userID As Long, favoriteUserID As Long)
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_user_favorite.RemoveRange(db.om_user_favorite.Where(Function(f) f.user_id = userID AndAlso f.favorite_user_id = favoriteUserID))
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetFavoriteUsers(userID As Long) As List(Of User)
        Dim ids = FavoriteIDs(userID)
        Return GetUsers(Function(u) If(u.active, True) AndAlso ids.Contains(u.user_id)).ToList()
    End Function

    Private Function FavoriteIDs(userID As Long) As Long()
        Using db As New Entity.ServerDbContext(_connectionString)
            Return db.om_user_favorite.Where(Function(f) f.user_id = userID).Select(Function(f) f.favorite_user_id).ToArray()
        End Using
    End Function

    Public Function GetClientFavoriteUsers(userID As Long) As List(Of User)
        Return GetFavoriteUsers(userID)
    End Function

    Public Sub GetUserAndFavoriteUsers(userID As Long, ByRef user As User, ByRef favoriteUsers As List(Of User))
        user = GetUser(userID)
        favoriteUsers = GetFavoriteUsers(userID)
    End Sub

    ''' <summary>
    ''' The user's favourites among these (online) users.
    ''' </summary>
    Public Function GetUsersByFavoriteUser(userID As Long, userIDs As Long()) As List(Of User)
        Dim ids = FavoriteIDs(userID).Intersect(userIDs).ToArray()
        Return GetUsers(Function(u) ids.Contains(u.user_id)).ToList()
    End Function

    ''' <summary>
    ''' These (online) users other than the user's favourites.
    ''' </summary>
    Public Function GetUsersByDeniedUser(userID As Long, userIDs As Long()) As List(Of User)
        Dim ids = userIDs.Except(FavoriteIDs(userID)).ToArray()
        Return GetUsers(Function(u) ids.Contains(u.user_id)).ToList()
    End Function

#End Region

#Region "Devices"

    ''' <summary>
    ''' Stores a sign-in of the device: a new device is added (isNewDevice), a known one gets the new
    ''' details, access key (the replaced key stays valid a day as the old key), the attempt count
    ''' (failed attempts add up, a success resets it); the device object gets the stored values.
    ''' </summary>
    Public Sub AddDeviceInfo(device As DeviceInfo, isOldAccessKeyValidation As Boolean, ByRef isNewDevice As Boolean)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim userID = device.UserID, deviceID = device.DeviceID
            Dim row = db.om_device_info.FirstOrDefault(Function(d) d.user_id = userID AndAlso d.device_id = deviceID)
            isNewDevice = (row Is Nothing)
            If isNewDevice Then
                row = New Model.om_device_info With {.user_id = userID, .device_id = deviceID, .created_date = Now, .old_accesskey_expiry_date = Now, .is_mobile = device.IsMobile}
                db.AddToom_device_info(row)
            ElseIf device.LoginAttemptCount > 0 Then
                row.login_attempt_count += device.LoginAttemptCount
            Else
                row.login_attempt_count = 0
            End If
            If isNewDevice Then row.login_attempt_count = device.LoginAttemptCount
            If Not String.IsNullOrEmpty(device.DeviceInfo) Then row.device_info = device.DeviceInfo
            If Not isOldAccessKeyValidation AndAlso device.LoginAttemptCount = 0 AndAlso row.access_key <> device.AccessKey Then
                row.old_accesskey = row.access_key
                row.old_accesskey_expiry_date = Now.AddDays(1)
                row.access_key = device.AccessKey
            End If
            If device.LoginAttemptCount = 0 Then row.last_login_date = Now
            db.SaveChanges()
            device.DeviceInfoID = row.device_info_id
            device.DeviceInfo = row.device_info
            device.IsMobile = row.is_mobile
            device.LoginAttemptCount = row.login_attempt_count
            device.CreatedDate = row.created_date
            device.LastLoginDate = row.last_login_date
        End Using
    End Sub

    Public Sub UpdateIsMobileDevice(userID As Long, deviceID As String, isMobile As Boolean?)
        UpdateDevices(Function(d) d.user_id = userID AndAlso d.device_id = deviceID, Sub(d) d.is_mobile = isMobile)
    End Sub

    Public Function GetDeviceInfos(userID As Long) As List(Of DeviceInfo)
        Using db As New Entity.ServerDbContext(_connectionString)
            Return (From d In db.om_device_info Where d.user_id = userID
                    Select New DeviceInfo With {.DeviceInfoID = d.device_info_id, .UserID = d.user_id, .DeviceID = d.device_id, .AccessKey = d.access_key, .DeviceInfo = d.device_info,
                        .CreatedDate = d.created_date, .LastLoginDate = d.last_login_date, .LoginAttemptCount = d.login_attempt_count, .IsMobile = d.is_mobile}).ToList()
        End Using
    End Function

    Public Sub ClearDevicesAccessKeyMeOnly(userID As Long, deviceID As String)
        UpdateDevices(Function(d) d.user_id = userID AndAlso d.device_id = deviceID, AddressOf ClearAccessKey)
    End Sub

    Public Sub ClearDevicesAccessKeyExceptMe(userID As Long, deviceID As String)
        UpdateDevices(Function(d) d.user_id = userID AndAlso d.device_id <> deviceID, AddressOf ClearAccessKey)
    End Sub

    Public Sub ClearDeviceAccessKeyByInfoID(userID As Long, deviceInfoID As Long)
        UpdateDevices(Function(d) d.user_id = userID AndAlso d.device_info_id = deviceInfoID, AddressOf ClearAccessKey)
    End Sub

    Private Shared Sub ClearAccessKey(d As Model.om_device_info)
        d.access_key = String.Empty
        d.old_accesskey = String.Empty
    End Sub

    ''' <summary>
    ''' Removes devices not signed in from for 90 days.
    ''' </summary>
    Public Sub DeleteOldDevicesInfo()
        Dim before = Now.AddDays(-90)
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_device_info.RemoveRange(db.om_device_info.Where(Function(d) d.last_login_date < before))
            db.SaveChanges()
        End Using
    End Sub

    Private Sub UpdateDevices(match As System.Linq.Expressions.Expression(Of Func(Of Model.om_device_info, Boolean)), change As Action(Of Model.om_device_info))
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each d In db.om_device_info.Where(match).ToList()
                change(d)
            Next
            db.SaveChanges()
        End Using
    End Sub

#End Region

#Region "Push notification"

    Private Shared Function ToPushNotification(p As Model.om_push_notification) As PushNotification
        Return New PushNotification With {.PushNotificationID = p.push_notification_id, .UserID = p.user_id, .RegisterKey = p.register_key, .VoiceRegisterKey = p.voice_register_key,
            .OperatingSystem = p.operating_system, .UpdatedDate = p.updated_date, .IsOnline = p.is_online}
    End Function

    ''' <summary>
    ''' Stores the device's push key for the user (one row per key).
    ''' </summary>
    Public Sub AddPushNotification(push As PushNotification)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim userID = push.UserID, key = push.RegisterKey
            Dim row = db.om_push_notification.FirstOrDefault(Function(p) p.register_key = key)
            If row Is Nothing Then
                row = New Model.om_push_notification With {.register_key = key}
                db.AddToom_push_notification(row)
            End If
            row.user_id = userID
            row.operating_system = push.OperatingSystem
            row.voice_register_key = push.VoiceRegisterKey
            row.is_online = push.IsOnline
            row.updated_date = Now
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Sets the key's online flag.
    ''' </summary>
    Public Sub UpdateOnlinePushNotification(push As PushNotification)
        UpdatePushNotifications(Function(p) p.user_id = push.UserID AndAlso p.register_key = push.RegisterKey, push.IsOnline)
    End Sub

    ''' <summary>
    ''' Marks all the user's keys offline (signed out).
    ''' </summary>
    Public Sub UpdateOnlinePushNotification(userID As Long)
        UpdatePushNotifications(Function(p) p.user_id = userID, False)
    End Sub

    Private Sub UpdatePushNotifications(match As System.Linq.Expressions.Expression(Of Func(Of Model.om_push_notification, Boolean)), isOnline As Boolean)
        Using db As New Entity.ServerDbContext(_connectionString)
            For Each p In db.om_push_notification.Where(match).ToList()
                p.is_online = isOnline
                p.updated_date = Now
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Sub DeletePushNotification(userID As Long)
        Using db As New Entity.ServerDbContext(_connectionString)
            db.om_push_notification.RemoveRange(db.om_push_notification.Where(Function(p) p.user_id = userID))
            db.SaveChanges()
        End Using
    End Sub

#End Region

#Region "Offline messages"

    Public Sub AddOfflineMessage(message As OfflineMessage)
        Using db As New Entity.ServerDbContext(_connectionString)
            db.AddToom_offline_message(New Model.om_offline_message With {.from_id = message.FromID, .to_id = message.ToID, .message = message.Message,
                .message_date = If(String.IsNullOrEmpty(message.MessageDate), Now.ToUniversalTime(), CDate(message.MessageDate)), .is_update_client = message.IsUpdateClient, .client_key = message.ClientKey})
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Takes the user's stored messages (client-update ones or the others), oldest first: they are
    ''' removed as they are handed out.
    ''' </summary>
    Public Function GetOfflineMessage(toID As Long, isUpdateClient As Boolean) As List(Of OfflineMessage)
        Using db As New Entity.ServerDbContext(_connectionString)
            Dim rows = db.om_offline_message.Where(Function(m) m.to_id = toID AndAlso If(m.is_update_client, False) = isUpdateClient).
                OrderBy(Function(m) m.message_date).ThenBy(Function(m) m.offline_message_id).ToList()
            db.om_offline_message.RemoveRange(rows)
            db.SaveChanges()
            Return rows.Select(Function(m) New OfflineMessage With {.OfflineMessageID = m.offline_message_id, .FromID = m.from_id, .ToID = m.to_id, .Message = m.message,
                .MessageDate = If(m.message_date.HasValue, m.message_date.Value.ToString("yyyy-MM-dd HH:mm:ss"), String.Empty), .IsUpdateClient = m.is_update_client, .ClientKey = m.client_key}).ToList()
        End Using
    End Function

#End Region

End Class
End Namespace
