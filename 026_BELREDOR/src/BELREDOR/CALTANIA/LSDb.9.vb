' Reads the active users whose role is "A" or "M" from the server database and returns them as
' User objects carrying their group name, optionally limited to one company. A first query picks
' the candidate users, either every user or only those linked to the company. A second query joins
' that query with the group table, filters it and projects each row. Each call opens its own
' context on _connectionString and disposes it before returning.
#Region "Imports"

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports MySql.Data.MySqlClient
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Enum
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.BSO

Imports BELREDOR

Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Linq
Imports Newtonsoft.Json

#End Region

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

    ''' <summary>
    ''' Returns the list of Administrator users for the company.
    ''' If companyID is not available, call with 0 as company ID to return all administrators
    ''' in the remote client database
    ''' </summary>
    Public Function GetAdminUserList(companyID As Long) As User()

        Dim response As User()

        ' Any exception is logged, and the function then returns Nothing.
        Try
            ' The Using block disposes the context on every exit path, including the Return inside
            ' it.
            Using db As New ServerDbContext(_connectionString)

                ' This query is only composed here and runs when ToArray is reached.
                Dim userList As DbQuery(Of om_user_master)

                ' A companyID of 0 or below takes the Else branch, so users of all companies are
                ' returned; for 5, only users with an om_company_user row for company 5 remain.
                If companyID > 0 Then
                    ' The cast lets both branches assign the same DbQuery type to userList.
                    userList = CType((From u In db.om_user_master
                                      Join cu In db.om_company_user On u.user_id Equals cu.user_id
                                      Where cu.company_id = companyID
                                      Select u), DbQuery(Of om_user_master))
                Else
                    userList = db.om_user_master
                End If

                ' The inner join drops any user whose group_id has no row in om_group_master.
                response = (From u In userList
                            Join g In db.om_group_master On u.group_id Equals g.group_id
                            Where (u.role = "A" Or u.role = "M") And
                                u.active = True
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
                                    .Role = u.role,
                                    .IsManagerForAll = u.central_log_all_users,
                                    .IUserPhoto = CType(u.UserPhoto, IEnumerable(Of om_user_photo)),
                                    .CustomDepartments = u.custom_departments
                                }).ToArray

                Return response
            End Using

        Catch ex As Exception
            DebugLog.Write("GetAdminUserList", ex)
        End Try

    End Function


End Class
End Namespace
