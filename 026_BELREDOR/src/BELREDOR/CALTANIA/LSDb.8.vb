' Builds the online-user list a given user can see, as User DTOs. A positive userID swaps the
' passed companyID for the company of that user's first company link, and the query is then
' narrowed to that company's members, or covers all users when no company is known. Online status
' comes from the database flag unless the caller supplies its own ID list. Each user is joined to
' their group, the caller and inactive users are dropped, and the rows are read into an array
' before the context is disposed.
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.DTO
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb


    Public Function GetOnlineUserList(ByVal companyID As Long, ByVal userID As Long, ByVal onlineUserIDs As Long()) As User()
        Try
            Using dbContext As New ServerDbContext(_connectionString)
                Dim objQuery As DbQuery(Of om_user_master)

                ' A user with company links overrides the companyID argument; with none it is
                ' kept, so companyID 5 stays 5 for a user with no CompanyUser rows.
                If userID > 0 Then
                    Dim userDetails = dbContext.om_user_master.Include("CompanyUser").Where(Function(u) u.user_id = userID).FirstOrDefault
                    If Not userDetails Is Nothing Then
                        If Not userDetails.CompanyUser Is Nothing AndAlso userDetails.CompanyUser.Count > 0 Then
                            companyID = userDetails.CompanyUser.FirstOrDefault.company_id
                        End If
                    End If
                End If

                If companyID > 0 Then
                    objQuery = (From u In dbContext.om_user_master
                                Join cu In dbContext.om_company_user On u.user_id Equals cu.user_id
                                Where cu.company_id = companyID Select u)
                Else
                    objQuery = dbContext.om_user_master
                End If

                If onlineUserIDs Is Nothing Then
                    ' is_online is nullable: a null flag makes the comparison Nothing, which this
                    ' If coalesces to False, so only users flagged True pass.
                    objQuery = objQuery.Where(Function(u) If(u.is_online = True, False))
                Else
                    ' A supplied list, even an empty one, replaces the database flag; an empty
                    ' array yields no users.
                    objQuery = objQuery.Where(Function(u) onlineUserIDs.Contains(u.user_id))
                End If

                ' The inner join drops users whose group_id matches no group; ToArray runs the
                ' query while the context is still open.
                Return (From u In objQuery
                        Join g In dbContext.om_group_master On u.group_id Equals g.group_id
                        Where u.user_id <> userID And u.active = True
                        Select New User With {
                            .UserID = u.user_id,
                            .UserKey = u.user_key,
                            .DisplayName = u.display_name,
                            .GroupName = g.name,
                            .Status = u.status,
                            .PersonalMessage = u.personal_message,
                            .Resource = u.resource,
                            .Gender = u.gender,
                            .LoginName = u.login_name,
                            .RemoteServerID = u.remote_server_id,
                            .IUserPhoto = u.UserPhoto
                        }).ToArray
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
