' Finds users by semicolon-separated login names or emails, or by department (group) names,
' optionally limited to one company, and returns them as User objects. A user matches if either
' list contains it. The query runs in one ServerDbContext opened on _connectionString. Each user
' is then passed to AssignCompany and AssignPhoto and given its group details while that context
' is still open.
#Region "Imports"

Imports System.Data.Entity
Imports System.Data.Entity.SqlServer
Imports System.Data.SqlClient
Imports System.Data.EntityClient
Imports BELREDOR.CALTANIA.Helpers
Imports BELREDOR.CALTANIA.DataEntity
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA
Imports System.Environment
Imports BELREDOR.CALTANIA.CUtility
Imports System.IO.File
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.Entity

#End Region


Namespace BELREDOR.CALTANIA
Partial Public Class LSDb


    Public Function GetUsers(ByVal companyID As Long, usernames As String, Optional departments As String = "") As User()
        Try
            Using _db As New ServerDbContext(_connectionString)
                Dim selectedUsernames() As String = {}
                Dim selectedDepartments() As String = {}
                If Not String.IsNullOrEmpty(usernames) Then
                    ' Names are lowercased and split on semicolons, so "Ann;BOB" becomes
                    ' {"ann","bob"}. An empty or null argument leaves the list empty.
                    selectedUsernames = usernames.ToLower.Split(CChar(";"))
                End If
                If Not String.IsNullOrEmpty(departments) Then
                    selectedDepartments = departments.ToLower.Split(CChar(";"))
                End If


                ' A positive companyID limits users to those linked in om_company_user; zero or a
                ' negative value searches all users. The inner join on om_group_master drops users
                ' whose group_id has no group row. With both lists empty the filter matches
                ' nothing, and the result is an empty array.
                Dim users =
                    (From uu In (If(companyID > 0,
                                    (From u In _db.om_user_master Join cu In _db.om_company_user On u.user_id Equals cu.user_id Where cu.company_id = companyID Select u),
                                    _db.om_user_master)
                                 )
                     Join g In _db.om_group_master On uu.group_id Equals g.group_id
                     Where (selectedUsernames.Count > 0 AndAlso (selectedUsernames.Contains(uu.login_name.ToLower) OrElse selectedUsernames.Contains(uu.email))) OrElse (selectedDepartments.Count > 0 AndAlso selectedDepartments.Contains(g.name.ToLower))
                     Select New User() With
                          {
                              .UserID = uu.user_id, .ICompanyUser = uu.CompanyUser, .DisplayName = uu.display_name, .GroupId = uu.group_id, .LoginName = uu.login_name, .Password = uu.password,
                              .Gender = uu.gender,
                              .Role = uu.role, .Email = uu.email,
                              .SystemUserName = uu.system_user_name, .HostName = uu.host_name, .HostIP = uu.host_ip,
                              .HostIP6 = uu.host_ip6,
                              .Photo = uu.photo, .MobilePhone = uu.mobile_phone, .PersonalMessage = uu.personal_message, .Status = uu.status,
                              .UserKey = uu.user_key, .Active = uu.active, .IUserPhoto = uu.UserPhoto
                          }).ToArray

                If users IsNot Nothing Then
                    For Each _u In users
                        AssignCompany(_u)
                        AssignPhoto(_u)
                        ' Group name and filter type are read with one extra query for each user
                        ' that has a positive GroupId.
                        If _u.GroupId > 0 Then
                            Dim _g = (From g In _db.om_group_master Where g.group_id = _u.GroupId).FirstOrDefault
                            If _g IsNot Nothing Then
                                _u.GroupName = _g.name
                                _u.FilterType = _g.filter_type
                            End If
                        End If
                    Next
                End If

                GetUsers = users
            End Using


        Catch ex As Exception
            ' On any failure the error is logged and the function returns Nothing, because
            ' GetUsers is only assigned after the whole lookup succeeds.
            DebugLog.Write(ex)
        End Try
    End Function
End Class
End Namespace
