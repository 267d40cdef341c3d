Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports MySql.Data.MySqlClient
Imports BELREDOR.CALTANIA.DTO

Namespace BELREDOR.CALTANIA
''' <summary>
''' LSDb members its callers (the other LSDb parts, MailHelper, the server) use but no file held.
''' </summary>
Partial Public Class LSDb

    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _adPrincipalContext = New ADPrincipalContextWithoutLogin()
    End Sub

#Region "Connection"

    Public Shared Function SQLiteConnectionString(dbPath As String) As String
        Return New SQLiteConnectionStringBuilder With {.DataSource = dbPath}.ConnectionString
    End Function

    Public Shared Function SqlCEConnectionString(dbPath As String) As String
        Return "Data Source=" & dbPath
    End Function

    Public Shared Function MySQLServerConnectionString(server As String, port As String, database As String, userName As String, password As String) As String
        Dim b As New MySqlConnectionStringBuilder With {.Server = server, .Database = database, .UserID = userName, .Password = password, .SslMode = MySqlSslMode.Disabled}
        If Not String.IsNullOrEmpty(port) Then b.Port = CUInt(port)
        Return b.ConnectionString
    End Function

    Public Shared Function SqlServerConnectionString(server As String, database As String, userName As String, password As String) As String
        Dim b As New SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database}
        If String.IsNullOrEmpty(userName) Then
            b.IntegratedSecurity = True
        Else
            b.UserID = userName
            b.Password = password
        End If
        Return b.ConnectionString
    End Function

    ''' <summary>
    ''' Opens and closes one connection of the given type (D, M or S); any other type or any failure
    ''' gives False.
    ''' </summary>
    Public Shared Function TestConnection(dbType As String, connectionString As String) As Boolean
        Try
            Dim conn As System.Data.Common.DbConnection
            Select Case dbType
                Case ServerDatabaseType.SQLITE : conn = New SQLiteConnection(connectionString)
                Case ServerDatabaseType.MYSQL : conn = New MySqlConnection(connectionString)
                Case ServerDatabaseType.SQL_SERVER : conn = New SqlConnection(connectionString)
                Case Else : Return False
            End Select
            Using conn
                conn.Open()
            End Using
            Return True
        Catch ex As Exception
            DebugLog.Write(ex)
            Return False
        End Try
    End Function

#End Region

#Region "Company/Settings"

    ''' <summary>
    ''' The lowest company id, or 0 when there is no company.
    ''' </summary>
    Public Function GetFirstCompanyID() As Long
        Using db As New ServerDbContext(_connectionString)
            Return (From c In db.om_company_master Order By c.company_id Select c.company_id).FirstOrDefault()
        End Using
    End Function

    Public Function GetCompany(companyID As Long) As Company
        Using db As New ServerDbContext(_connectionString)
            Return (From c In db.om_company_master Where c.company_id = companyID
                    Select New Company With {.CompanyID = c.company_id, .CompanyName = c.company_name, .CompanyCode = c.company_code, .CreatedDate = c.created_date, .LinkserverRegistrationID = c.linkserver_registration_id, .NoOfLicense = c.no_of_license}).FirstOrDefault()
        End Using
    End Function

    Public Function GetSettings(companyID As Long, type As String) As Settings
        Return GetSettings(companyID, New String() {type}).FirstOrDefault()
    End Function

    Public Function GetSettings(companyID As Long, types As String()) As List(Of Settings)
        Using db As New ServerDbContext(_connectionString)
            Return (From s In db.om_settings Where s.company_id = companyID AndAlso types.Contains(s.type)
                    Select New Settings With {.SettingId = s.setting_id, .CompanyID = s.company_id, .Type = s.type, .Value = s.value, .BigType = s.big_type, .BigValue = s.big_value}).ToList()
        End Using
    End Function

    Public Function GetSettingsByBigType(companyID As Long, bigType As String) As Settings
        Using db As New ServerDbContext(_connectionString)
            Return (From s In db.om_settings Where s.company_id = companyID AndAlso s.big_type = bigType
                    Select New Settings With {.SettingId = s.setting_id, .CompanyID = s.company_id, .Type = s.type, .Value = s.value, .BigType = s.big_type, .BigValue = s.big_value}).FirstOrDefault()
        End Using
    End Function

    ''' <summary>
    ''' Updates the company's row of the same big type (or, without one, of the same type), else adds
    ''' a row.
    ''' </summary>
    Public Sub SaveSettings(setting As Settings)
        SaveSettings(New List(Of Settings) From {setting})
    End Sub

    Public Sub SaveSettings(companyID As Long, type As String, value As String, bigType As String, bigValue As String)
        SaveSettings(New Settings With {.CompanyID = companyID, .Type = type, .Value = value, .BigType = bigType, .BigValue = bigValue})
    End Sub

    Public Sub SaveSettings(settings As List(Of Settings))
        Using db As New ServerDbContext(_connectionString)
            For Each setting In settings
                Dim companyID = setting.CompanyID, type = setting.Type, bigType = setting.BigType
                Dim row = If(String.IsNullOrEmpty(bigType),
                             db.om_settings.FirstOrDefault(Function(s) s.company_id = companyID AndAlso s.type = type),
                             db.om_settings.FirstOrDefault(Function(s) s.company_id = companyID AndAlso s.big_type = bigType))
                If row Is Nothing Then
                    row = New Model.om_settings With {.company_id = companyID}
                    db.om_settings.Add(row)
                End If
                row.type = setting.Type
                row.value = setting.Value
                row.big_type = setting.BigType
                row.big_value = setting.BigValue
            Next
            db.SaveChanges()
        End Using
    End Sub

    Public Function GetAPICount() As Long
        Using db As New ServerDbContext(_connectionString)
            Return db.om_api.Count()
        End Using
    End Function

    Public Function CheckPluginExists(titles As String()) As Boolean
        Using db As New ServerDbContext(_connectionString)
            Return db.om_plugins.Any(Function(p) titles.Contains(p.title))
        End Using
    End Function

#End Region

#Region "Groups"

    Public Function GetGroup(companyID As Integer, groupName As String) As Group
        Using db As New ServerDbContext(_connectionString)
            Return (From g In db.om_group_master Where g.company_id = companyID AndAlso g.name.ToLower() = groupName.ToLower()
                    Select New Group With {.GroupID = g.group_id, .GroupName = g.name, .FilterType = g.filter_type, .CompanyID = g.company_id}).FirstOrDefault()
        End Using
    End Function

    Public Function GetGroupName(groupID As Long) As String
        Using db As New ServerDbContext(_connectionString)
            Return (From g In db.om_group_master Where g.group_id = groupID Select g.name).FirstOrDefault()
        End Using
    End Function

    Public Function GetGroupNameByUserID(userID As Long) As String
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Join g In db.om_group_master On u.group_id Equals g.group_id
                    Where u.user_id = userID Select g.name).FirstOrDefault()
        End Using
    End Function

    Public Function GetUserDepartmentName(userID As Long) As String
        Return GetGroupNameByUserID(userID)
    End Function

    ''' <summary>
    ''' The ids of the company's users in the named departments (names compared without case).
    ''' </summary>
    Public Function GetUsersID(companyID As Long, departments As String()) As Long()
        Dim names = departments.Select(Function(d) d.ToLower()).ToArray()
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Join g In db.om_group_master On u.group_id Equals g.group_id
                    Where g.company_id = companyID AndAlso names.Contains(g.name.ToLower()) Select u.user_id).ToArray()
        End Using
    End Function

    Private Sub DeleteGroupRestriction(groupID As Long)
        Using db As New ServerDbContext(_connectionString)
            For Each r In (From x In db.om_group_restriction Where x.group_id = groupID).ToList()
                db.om_group_restriction.Remove(r)
            Next
            db.SaveChanges()
        End Using
    End Sub

    Private Sub CreateGroupRestriction(groupID As Long, restrictions As List(Of GroupRestriction))
        If restrictions Is Nothing Then Return
        Using db As New ServerDbContext(_connectionString)
            For Each r In restrictions
                db.AddToom_group_restriction(New Model.om_group_restriction With {.group_id = groupID, .restriction_group_id = r.RestrictionGroupID, .temp_id = r.TempID, .type = r.Type})
            Next
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Marks the groups of the company as changed, so clients reload them.
    ''' </summary>
    Private Sub SaveGroupUpdatedDate(companyID As Long)
        Using db As New ServerDbContext(_connectionString)
            For Each g In (From x In db.om_group_master Where x.company_id = companyID).ToList()
                g.updated_date = Now
            Next
            db.SaveChanges()
        End Using
    End Sub

#End Region

#Region "Users"

    Public Function GetUser(userID As Long) As User
        Return GetUser(Function(u) u.user_id = userID)
    End Function

    Public Function GetUser(loginName As String) As User
        Dim name = loginName.ToLower()
        Return GetUser(Function(u) u.login_name.ToLower() = name)
    End Function

    Private Function GetUser(match As Linq.Expressions.Expression(Of Func(Of Model.om_user_master, Boolean))) As User
        Return GetUsers(match).FirstOrDefault()
    End Function

    ''' <summary>
    ''' The users that match, with group, company and photo.
    ''' </summary>
    Private Function GetUsers(match As Linq.Expressions.Expression(Of Func(Of Model.om_user_master, Boolean))) As User()
        Using db As New ServerDbContext(_connectionString)
            Dim users = (From u In db.om_user_master.Where(match)
                        Group Join g In db.om_group_master On u.group_id Equals g.group_id Into gs = Group
                        From g In gs.DefaultIfEmpty()
                        Select New User With {
                            .UserID = u.user_id, .UserKey = u.user_key, .LoginName = u.login_name, .DisplayName = u.display_name,
                            .Password = u.password, .Role = u.role, .Gender = u.gender, .Email = u.email, .MobilePhone = u.mobile_phone,
                            .BusinessPhone = u.business_phone, .Notes = u.notes, .Active = u.active, .GroupId = u.group_id,
                            .GroupName = g.name, .FilterType = g.filter_type,
                            .Status = u.status, .PersonalMessage = u.personal_message, .Photo = u.photo, .HideOffline = u.hideoffline,
                            .IsActiveDirectoryUser = u.is_activedirectoryuser, .ADDomainName = u.ad_domain_name,
                            .RemoteServerID = u.remote_server_id, .RemoteUserID = u.remote_user_id,
                            .ICompanyUser = u.CompanyUser, .IUserPhoto = u.UserPhoto,
                            .UpdatedDate = u.updated_date, .NetworkID = u.network_id, .ClientKey = u.client_key, .LastLoggedIn = If(u.last_logged_in, New Date(1900, 1, 1)),
                            .IsManagerForAll = u.central_log_all_users, .CustomDepartments = u.custom_departments, .Title = u.notes}).ToArray()
            For Each user In users
                AssignCompany(user)
                AssignPhoto(user)
            Next
            Return users
        End Using
    End Function

    Public Function GetUserID(loginName As String) As Long
        Dim name = loginName.ToLower()
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where u.login_name.ToLower() = name Select u.user_id).FirstOrDefault()
        End Using
    End Function

    Public Function GetUserName(userID As Long) As String
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where u.user_id = userID Select u.login_name).FirstOrDefault()
        End Using
    End Function

    Public Function GetUserDisplayName(userID As Long) As String
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where u.user_id = userID Select u.display_name).FirstOrDefault()
        End Using
    End Function

    Public Function GetUserKey(userID As Long) As String
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where u.user_id = userID Select u.user_key).FirstOrDefault()
        End Using
    End Function

    Public Function GetUserNameList(userIDs As Long()) As User()
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where userIDs.Contains(u.user_id)
                    Select New User With {.UserID = u.user_id, .LoginName = u.login_name, .DisplayName = u.display_name, .Email = u.email}).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The display names of these users of the company.
    ''' </summary>
    Public Function GetUsersName(companyID As Long, userIDs As Long()) As String()
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Join cu In db.om_company_user On u.user_id Equals cu.user_id
                    Where cu.company_id = companyID AndAlso userIDs.Contains(u.user_id) Select u.display_name).ToArray()
        End Using
    End Function

    Public Function GetUserIDsByName(loginNames As IEnumerable(Of String)) As Long()
        Dim names = loginNames.Select(Function(n) n.ToLower()).ToArray()
        Using db As New ServerDbContext(_connectionString)
            Return (From u In db.om_user_master Where names.Contains(u.login_name.ToLower()) Select u.user_id).ToArray()
        End Using
    End Function

    Public Function CheckEmailExists(email As String) As Boolean
        If String.IsNullOrEmpty(email) Then Return False
        Using db As New ServerDbContext(_connectionString)
            Return db.om_user_master.Any(Function(u) u.email.ToLower() = email.ToLower())
        End Using
    End Function

    ''' <summary>True when another user than loginName has this email.</summary>
    Public Function CheckEmailExists(loginName As String, email As String) As Boolean
        If String.IsNullOrEmpty(email) Then Return False
        Using db As New ServerDbContext(_connectionString)
            Return db.om_user_master.Any(Function(u) u.email.ToLower() = email.ToLower() AndAlso u.login_name.ToLower() <> loginName.ToLower())
        End Using
    End Function

    ''' <summary>
    ''' Saves the user and links it to its company; returns and sets the new UserID.
    ''' </summary>
    Public Function AddUser(user As User) As Long
        Using db As New ServerDbContext(_connectionString)
            Dim u As New Model.om_user_master With {
                .login_name = user.LoginName, .display_name = user.DisplayName, .password = user.Password,
                .email = user.Email, .gender = user.Gender, .role = user.Role, .group_id = user.GroupId,
                .mobile_phone = user.MobilePhone, .notes = user.Notes, .active = user.Active,
                .created_date = user.CreatedDate, .is_activedirectoryuser = user.IsActiveDirectoryUser,
                .ad_domain_name = user.ADDomainName, .user_key = user.UserKey, .updated_date = Now}
            db.AddToom_user_master(u)
            ' The user and his company row are saved together: no sign-in finds him without a company.
            If user.CompanyID.HasValue Then
                db.om_company_user.Add(New Model.om_company_user With {.company_id = user.CompanyID.Value, .User = u})
            End If
            db.SaveChanges()
            user.UserID = u.user_id
            Return u.user_id
        End Using
    End Function

    Private Sub AssignCompany(user As User)
        If user.ICompanyUser IsNot Nothing AndAlso user.ICompanyUser.Any() Then user.CompanyID = user.ICompanyUser.First().company_id
    End Sub

    Private Sub AssignPhoto(user As User)
        If user.IUserPhoto Is Nothing OrElse Not user.IUserPhoto.Any() Then Return
        Dim p = user.IUserPhoto.First()
        user.UserPhoto = New Photo With {.PhotoID = p.photo_id, .UserID = p.user_id, .PhotoKey = p.photo_key, .PhotoFormat = p.photo_format, .UpdatedDate = p.updated_date}
    End Sub

    Private Shared Function SaltMd5AddSecret(password As String) As String
        Return Crypto.CryptoService.SaltMd5AddSecret(password)
    End Function

#End Region

#Region "Notes"

    ''' <summary>
    ''' The server's daily clean-up of old deleted notes (SyncNotes is Friend to this assembly).
    ''' </summary>
    Public Sub DeleteUnwantedNotes()
        Call New SyncNotes(_connectionString).DeleteUnwantedNotes()
    End Sub

#End Region

#Region "Photo"

    Public Function GetPhotoKey(userID As Long) As String
        Using db As New ServerDbContext(_connectionString)
            Return (From p In db.om_user_photo Where p.user_id = userID Select p.photo_key).FirstOrDefault()
        End Using
    End Function

    Public Function GeneratePhotoKey(userID As Integer) As String
        Return String.Format("{0}_{1}", userID, Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' Replaces the user's photo row.
    ''' </summary>
    Public Function AddPhoto(photo As Photo) As Boolean
        Using db As New ServerDbContext(_connectionString)
            For Each p In (From x In db.om_user_photo Where x.user_id = photo.UserID).ToList()
                db.om_user_photo.Remove(p)
            Next
            db.om_user_photo.Add(New Model.om_user_photo With {.user_id = photo.UserID, .photo_key = photo.PhotoKey, .photo_format = photo.PhotoFormat, .updated_date = Now})
            db.SaveChanges()
            Return True
        End Using
    End Function

#End Region

End Class
End Namespace
