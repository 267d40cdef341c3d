' Reads active users from the server database, optionally limited to those updated since a given
' date, and maps each user with its group name into User objects.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

#Region "items"

    Public Function GetUserList(ByVal updatedDate As Date) As User()
        Try
            Using lx As New ServerDbContext(_connectionString)
                Dim d As Date = updatedDate
                Dim queryLogs As DbQuery(Of om_user_master)
                ' A date in year 1900 or earlier, such as the default Date in year 1, turns off
                ' the date filter so every user row is considered.
                If d.Year > 1900 Then
                    ' Rows whose updated_date equals Nothing are also kept.
                    queryLogs = lx.om_user_master.Where(Function(u) (u.updated_date = Nothing) OrElse (u.updated_date >= d)).Select(Function(u) u)
                Else
                    queryLogs = lx.om_user_master
                End If

                Dim queryGroup = lx.om_group_master
                ' Because this is an inner join, users whose group_id has no matching group row
                ' are dropped.
                Dim query = queryLogs.Join(queryGroup, Function(u) u.group_id, Function(g) g.group_id, Function(u, g) New With {.u = u, .g = g}).Where(Function(x) x.u.active = True)
                Return query.Select(Function(x) New User With {.UserID = x.u.user_id, .DisplayName = x.u.display_name,
                                               .GroupName = x.g.name,
                                               .Email = x.u.email,
                                               .MobilePhone = x.u.mobile_phone,
                                               .LoginName = x.u.login_name,
                                               .Password = x.u.password}).ToArray
            End Using
        Catch ex As Exception
            DebugLog.Write("GetUserList", ex)
            ' Callers must check for Nothing, since any failure yields Nothing rather than an
            ' empty array.
            Return Nothing
        End Try

    End Function

#End Region

End Class

End Namespace
