' Builds the autocomplete list of user ids and display names, optionally narrowed to one company's
' users. The query is composed lazily and runs once inside the context's lifetime. Any exception
' is logged and the method returns Nothing.
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Helpers
Imports BELREDOR.CALTANIA.Model

Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Linq

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

#Region "customer"

    Public Function GetAutocompleteUserList(companyId As Long) As List(Of AutocompleList)
        Dim result As List(Of AutocompleList) = Nothing

        Try
            Using db As New ServerDbContext(_connectionString)
                Dim users As DbQuery(Of om_user_master)
                ' A companyId of zero or less applies no company filter, so every user row is the
                ' starting set.
                If companyId > 0 Then
                    users = (From u In db.om_user_master
                             Join cu In db.om_company_user On u.user_id Equals cu.user_id
                             Where cu.company_id = companyId
                             Select u)
                Else
                    users = db.om_user_master
                End If

                ' Grouped users count only when active and their group_id matches a group row.
                ' Union then adds the group-zero users and drops duplicate id/value pairs.
                Dim list = (From u In users
                            Join g In db.om_group_master On u.group_id Equals g.group_id
                            Where u.active = True And u.group_id > 0
                            Select New AutocompleList With {
                                .id = u.user_id,
                                .value = u.display_name}) _
                                    .Union(From uu In db.om_user_master Where uu.group_id = 0 Select New AutocompleList With {
                                    .id = uu.user_id,
                                    .value = uu.display_name}) _
                                    .OrderBy("value", True)

                ' The database query executes here, before the context is disposed.
                result = list.ToList
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        ' This is still Nothing if any step threw, so callers see Nothing rather than an empty
        ' list.
        Return result
    End Function

#End Region

End Class
End Namespace
