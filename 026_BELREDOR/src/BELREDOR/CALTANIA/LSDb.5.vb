' Lists users as User objects, either all users or only those linked to one company, each paired
' with its group's name and sorted case-insensitively by display name. Each call opens its own
' ServerDbContext from _connectionString and disposes it before returning, so no context is shared
' between calls.
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

    ''' <summary>
    ''' A companyID of zero or less returns every user. Any exception is logged, and the caller
    ''' gets Nothing rather than a partial list.
    ''' </summary>
    Public Function GetUserList(companyID As Long) As User()
        Try
            Using _dbContext As ServerDbContext = New ServerDbContext(_connectionString)
                ' Typing both branches as DbQuery lets the second query build on either one, and
                ' nothing is sent to the database until ToArray.
                Dim userList As DbQuery(Of om_user_master)
                If companyID > 0 Then
                    ' Only users with a matching om_company_user row for this company pass this
                    ' inner join.
                    Dim _userList = _
                             From u In _dbContext.om_user_master
                             Join cu In _dbContext.om_company_user On u.user_id Equals cu.user_id
                             Where cu.company_id = companyID
                             Select u
                    userList = _userList
                Else
                    userList = _dbContext.om_user_master
                End If
                ' This is an inner join, so users whose group_id matches no om_group_master row
                ' are left out of the result.
                Dim result = From u In userList
                             Join g In _dbContext.om_group_master On u.group_id Equals g.group_id
                             Order By u.display_name.ToLower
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
                                .Active = u.active,
                                .Role = u.role,
                                .Email = u.email,
                                .GroupId = u.group_id,
                                .RemoteServerID = u.remote_server_id,
                                .RemoteUserID = u.remote_user_id,
                                .IUserPhoto = u.UserPhoto
                                }

                ' ToArray runs the query here, while the context is still open.
                Return result.ToArray()
            End Using
        Catch ex As Exception
            ' After logging, control reaches End Function, so the function returns Nothing.
            DebugLog.Write("GetUserList", ex)
        End Try
    End Function

End Class

End Namespace
