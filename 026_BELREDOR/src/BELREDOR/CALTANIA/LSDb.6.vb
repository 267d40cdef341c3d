' Returns the users flagged as Active Directory users, optionally limited to one company, each
' paired with its group name and sorted by display name. Each call opens its own ServerDbContext
' from the class's _connectionString and builds a single deferred query before materializing it.
Imports System
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Data.SQLite
Imports System.Linq
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports Newtonsoft.Json
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.Exceptions
Imports BELREDOR.CALTANIA.Enums
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Utils
Imports BELREDOR.CALTANIA.DTO
Imports System.DirectoryServices.AccountManagement

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb


#Region "User Methods"

    Public Function GetADUserList(companyID As Long) As User()
        Try
            Using context As New ServerDbContext(_connectionString)
                Dim lst As DbQuery(Of om_user_master)
                ' A companyID of zero or below skips the company filter, so users from every
                ' company are returned.
                If companyID > 0 Then
                    ' The cast lets both branches share one variable type, so the filter is
                    ' composed into the later query rather than run on its own.
                    lst = CType((From u In context.om_user_master
                                Join cu In context.om_company_user On u.user_id Equals cu.user_id
                                Where cu.company_id = companyID
                                Select u), DbQuery(Of om_user_master))
                Else
                    lst = context.om_user_master
                End If

                ' The inner join drops users whose group_id has no matching group. ToArray runs
                ' the query while the context is still open.
                Return (From u In lst
                       Join g In context.om_group_master On u.group_id Equals g.group_id
                       Where u.is_activedirectoryuser = True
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
                                    .GroupId = u.group_id
                           }).ToArray()
            End Using
        Catch ex As Exception
            DebugLog.Write("GetADUserList", ex)
        End Try
        ' This is reached only after a logged exception, so callers get Nothing, not an empty
        ' array.
        Return Nothing
    End Function

#End Region

End Class
End Namespace
