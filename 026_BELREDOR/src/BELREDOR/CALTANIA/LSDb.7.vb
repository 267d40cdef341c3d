' Builds an array of user DTOs from the server database by composing LINQ-to-Entities queries in
' stages. Users are narrowed by company membership when a company ID is given, then by online
' state, then joined to their group and limited to requested, active users before projection into
' DTO.User. Each stage only extends the query, so the database is read once, when ToArray runs
' inside the context's Using block.
Imports System.Data.Entity
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model
Imports MySql.Data.MySqlClient
Imports System.Data.Entity.Infrastructure
Imports BELREDOR.CALTANIA.DTO.Config
Imports System.Data.SQLite
Imports Newtonsoft.Json

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

    ''' <summary>
    ''' Any exception is logged and the function ends without a Return, so callers get Nothing
    ''' rather than an error.
    ''' </summary>
    Public Function GetSelectedUserList(companyID As Long, aUserIDs As Long(), onlineUserIDs As Long()) As DTO.User()
        Try
            Using oEntity As New ServerDbContext(_connectionString)
                'GENERATE QUERYABLE COMPANY USERS
                Dim oCompanyUsersQueryable As DbQuery(Of om_user_master)

                'CHECK IF CUSTOMER COMPANY ID PARENT
                If companyID > 0 Then
                    Dim oUserCompanyPairQueryable = From u In oEntity.om_user_master
                                        Join cu In oEntity.om_company_user On u.user_id Equals cu.user_id
                                    Where cu.company_id = companyID
                                     Select u, cu

                    ' Only the user half of each pair is kept, so later stages filter a plain user
                    ' query whichever branch ran.
                    oCompanyUsersQueryable = From oPair In oUserCompanyPairQueryable Select oPair.u
                Else
                    ' A zero or negative companyID applies no company filter, so users from every
                    ' company are candidates.
                    oCompanyUsersQueryable = oEntity.om_user_master
                End If

                'CHECK FOR ONLINE LIST IS NOTHING
                If onlineUserIDs Is Nothing Then
                    ' A Nothing list falls back to the stored is_online flag, while an empty array
                    ' matches no users at all.
                    oCompanyUsersQueryable = From u In oCompanyUsersQueryable
                                             Where u.is_online = True
                Else
                    ' The caller's list replaces the stored flag, so a user counts as online here
                    ' even if is_online is false.
                    oCompanyUsersQueryable = From u In oCompanyUsersQueryable
                                             Where onlineUserIDs.Contains(u.user_id)
                End If

                'QUERY ALL ONLINE USERS OF CUSTOMER GROUP
                Dim oUserGroupPairQueryable = From u In oCompanyUsersQueryable
                                              Join g In oEntity.om_group_master
                                              On u.group_id Equals g.group_id
                                              Select u, g

                ' Users outside aUserIDs are dropped even when online. The inner join above also
                ' drops users whose group_id has no om_group_master row.
                Dim oCustomerOnlineUserGroupQueryable = From o In oUserGroupPairQueryable
                                                        Where aUserIDs.Contains(o.u.user_id) And
                                                        o.u.active = True

                Dim userList = From o In oCustomerOnlineUserGroupQueryable
                               Select New DTO.User With {
                                    .UserID = o.u.user_id,
                                    .UserKey = o.u.user_key,
                                    .DisplayName = o.u.display_name,
                                    .GroupName = o.g.name,
                                    .Status = o.u.status,
                                    .PersonalMessage = o.u.personal_message,
                                    .Resource = o.u.resource,
                                    .Gender = o.u.gender,
                                    .LoginName = o.u.login_name,
                                    .IUserPhoto = o.u.UserPhoto
                               }

                ' The query must run here, before Using disposes the context, or enumerating it
                ' later would fail.
                Return userList.ToArray()

            End Using
        Catch ex As Exception
            DebugLog.Write("GetSelectedUserList", ex)
        End Try
    End Function


End Class
End Namespace
