' Builds one page of user records for display, optionally limited to a company, a group and a
' display-name fragment. The query is composed step by step, with each filter narrowing the
' previous one, before a left join adds group names and the rows are projected into User objects.
' Sorting is applied next, then paging. PaginatedList reports the total row count, which goes back
' through totalRows.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Text.RegularExpressions
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.extension
Imports BELREDOR.CALTANIA.Utilities
Imports BELREDOR.CALTANIA.Helpers
Imports System.Linq.Expressions
Imports System.Security.AccessControl

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

    ''' <summary>
    ''' Get User List of specific company
    ''' </summary>
    Public Function GetUserList(ByVal companyId As Long, ByVal pageIndex As Integer, ByVal pageSize As Integer,
                            ByVal sortName As String, ByVal sortOrder As String, ByRef totalRows As Integer, ByVal groupID As Integer, ByVal displayName As String) As List(Of User)

        ' Each optional filter below is composed onto this query in turn.
        Dim omUsers As DbQuery(Of om_user_master)
        Try

            Using dataContext = New ServerDbContext(_connectionString)
                ' A companyId of zero or less applies no company restriction, so every user is
                ' included.
                If companyId > 0 Then
                    omUsers = (From u In dataContext.om_user_master
                                   Join cu In dataContext.om_company_user On u.user_id Equals cu.user_id
                                   Where cu.company_id = companyId
                                   Select u)
                Else
                    omUsers = dataContext.om_user_master
                End If

                ' A groupID of zero or less skips the group filter.
                If (groupID > 0) Then
                    omUsers = (From u In omUsers
                               Where u.group_id = CType(groupID, Long?))
                End If
                ' Lowercasing both sides makes this a case-insensitive substring match; a null or
                ' empty displayName adds no filter.
                If (Not String.IsNullOrEmpty(displayName)) Then
                    omUsers = (From u In omUsers
                               Where u.display_name.ToLower.Contains(displayName.ToLower))
                End If

                ' Group Join with DefaultIfEmpty is a left outer join, so users whose group_id has
                ' no matching group still appear, with fu.name as the GroupName.
                Dim users = From u In omUsers
                            Group Join g In dataContext.om_group_master On u.group_id Equals g.group_id
                            Into fg = Group
                            From fu In fg.DefaultIfEmpty()
                            Select New User With {
                                .UserID = u.user_id,
                                .DisplayName = u.display_name,
                                .GroupId = u.group_id,
                                .GroupName = fu.name,
                                .LoginName = u.login_name,
                                .MobilePhone = u.mobile_phone,
                                .Title = u.notes,
                                .Gender = u.gender,
                                .Role = u.role,
                                .PersonalMessage = u.personal_message,
                                .Status = u.status,
                                .Active = u.active,
                                .Email = u.email,
                                .LastLoggedIn = CType(u.last_logged_in, DateTime),
                                .RemoteUserID = u.remote_user_id,
                                .IsManagerForAll = u.central_log_all_users,
                                .CustomDepartments = u.custom_departments
                            }

                ' The Boolean passed to OrderBy is True only when sortOrder equals "asc".
                users = users.OrderBy(sortName, sortOrder = "asc")
                Dim paginatedUsers = New PaginatedList(Of User)(users, pageIndex, pageSize)
                ' Callers receive the count through this ByRef argument.
                totalRows = paginatedUsers.TotalCount
                Return paginatedUsers

            End Using
        Catch ex As System.Exception
            ' The exception is logged and not rethrown; the function then ends without a Return,
            ' so it yields Nothing and totalRows keeps the caller's value.
            DebugLog.Write(ex)
        End Try
    End Function

End Class
End Namespace
