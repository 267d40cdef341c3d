' Keeps the member rows of custom groups in om_custom_group_user_new up to date, opening a new
' OMEntities context from _connectionString in each method. AddCusGroupUsers replaces a group's
' membership in three saved passes: deactivate all rows, reactivate or insert the ones listed,
' then delete what is still inactive. The read methods project rows into DTO.CustomGroupUser or ID
' lists. CheckUserExistsInCustomGroup builds on GetCustomGroupID and GetCustomGroupUsers. Four
' methods swallow exceptions and return False or Nothing; DeleteCustomGroupUsers lets them
' propagate.
Imports BELREDOR.OMDB.Entity
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports BELREDOR.OMDB.Model

Namespace OMDB
Partial Public Class OMRepository

#Region "Custom Group User"

    ''' <summary>
    ''' Example: group 5 holds A and B and the list holds B and C. A and B are set inactive, B is
    ''' reactivated, C is inserted, and A is deleted. An empty list removes every member. Each pass
    ''' commits on its own, so a failure partway leaves the earlier passes saved and returns False.
    ''' </summary>
    Public Function AddCusGroupUsers(
                ByVal customGroupID As Integer,
                ByVal cGroupUsers As List(Of DTO.CustomGroupUser)) As Boolean
        Try
            Using context As New OMEntities(_connectionString)
                'Deactive all current users
                Dim allCurrentUsers = (From g In context.om_custom_group_user_new
                                            Where g.custom_group_id = customGroupID).ToList()
                If allCurrentUsers IsNot Nothing AndAlso allCurrentUsers.Count > 0 Then
                    For Each user In allCurrentUsers
                        'Update status of user
                        user.is_active = False
                        context.Entry(user).State = EntityState.Modified
                    Next
                    context.SaveChanges()
                End If
                'If user is selected then will active again
                For Each user In cGroupUsers
                    ' Names are cut to 100 characters both when stored and when matched, so a long
                    ' name still finds its existing row.
                    Dim storedGroupName As String = Left(user.GroupName, 100)
                    ' A row matches only on all four of group, server user, name and chatroom key.
                    ' The query reads the database, not pending additions, so two identical list
                    ' entries insert two rows.
                    Dim temp = (From g In context.om_custom_group_user_new
                                            Where g.custom_group_id = customGroupID AndAlso
                                            g.server_user_id = user.ServerUserID AndAlso
                                            g.group_name = storedGroupName AndAlso
                                            g.chatroom_key = user.ChatroomKey).FirstOrDefault()
                    If temp Is Nothing Then
                        ' Add new user to DB
                        Dim newUser As New om_custom_group_user_new With {
                            .custom_group_id = customGroupID,
                            .server_user_id = user.ServerUserID,
                            .group_name = storedGroupName,
                            .chatroom_key = user.ChatroomKey,
                            .is_active = True
                        }
                        context.AddToom_custom_group_user_new(newUser)
                    Else
                        'Update status is active
                        temp.is_active = True
                    End If
                Next
                ' Must be saved before the delete query, or reactivated rows would still read as
                ' inactive and be removed.
                context.SaveChanges()
                'Remove all deactive users
                Dim allDeletedUsers = (From g In context.om_custom_group_user_new
                            Where g.custom_group_id = customGroupID And
                            g.is_active = False).ToList()
                ' Only rows deactivated above and not matched in the list remain inactive here.
                If allDeletedUsers IsNot Nothing AndAlso allDeletedUsers.Count > 0 Then
                    For Each x In allDeletedUsers
                        context.om_custom_group_user_new.Remove(x)
                    Next
                    context.SaveChanges()
                End If
                Return True
            End Using
        Catch ex As Exception

        End Try
        Return False
    End Function

    'Get all different users who added to customgroupUser
    Public Function GetDistinctCustomGroupUserIDs() As List(Of Long)
        Try
            Using context As New OMEntities(_connectionString)
                ' Returns each positive server user ID once, in ascending order, across all
                ' groups.
                Return (From cgu In context.om_custom_group_user_new
                        Where cgu.server_user_id > 0
                        Select cgu.server_user_id).Distinct.OrderBy(Function(x) x).ToList
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetFavoriteUsers() As List(Of DTO.CustomGroupUser)
        Try
            Using context As New OMEntities(_connectionString)
                ' The join keeps members of groups whose is_default flag is set. Inactive members
                ' are returned too, with IsActive copied rather than filtered.
                Dim query = From cgu In context.om_custom_group_user_new
                            Join cg In context.om_custom_group_new On cgu.custom_group_id Equals cg.custom_group_id
                            Where cg.is_default = True
                Return (From x In query
                        Select New DTO.CustomGroupUser With {
                               .CustomGroupID = x.cgu.custom_group_id,
                               .CustomGroupUserID = x.cgu.custom_group_user_id,
                               .GroupName = x.cgu.group_name,
                               .ServerUserID = x.cgu.server_user_id,
                               .ChatroomKey = x.cgu.chatroom_key,
                               .IsActive = x.cgu.is_active
                           }).ToList()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function CheckUserExistsInCustomGroup(
        serverCustomGroupID As Integer,
        userID As Long,
        roomKey As String
        ) As Boolean
        Dim allNotesUser As List(Of DTO.CustomGroupUser)
        Dim dbCustomGroupID As Long
        Try
            ' Maps the server-side group ID to the database ID. CInt throws on overflow, which the
            ' catch turns into False.
            dbCustomGroupID = GetCustomGroupID(serverCustomGroupID)
            allNotesUser = GetCustomGroupUsers(CInt(dbCustomGroupID))
            If allNotesUser IsNot Nothing Then
                ' A positive userID takes precedence and roomKey is then ignored. With no userID
                ' and no roomKey, the result is False.
                If userID > 0 Then
                    Return allNotesUser.Where(Function(u) u.ServerUserID = userID).Count > 0
                ElseIf Not String.IsNullOrEmpty(roomKey) Then
                    Return allNotesUser.Where(Function(u) u.ChatroomKey = roomKey).Count > 0
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Removes every member of the given groups in one save. An empty array matches nothing and
    ''' still returns True.
    ''' </summary>
    Public Function DeleteCustomGroupUsers(customGroupIDs As Int64()) As Boolean
        Using context As New OMEntities(_connectionString)
            Dim allUsers = (From g In context.om_custom_group_user_new
                        Where customGroupIDs.Contains(g.custom_group_id)).ToList
            If allUsers IsNot Nothing Then
                For Each user In allUsers
                    context.om_custom_group_user_new.Remove(user)
                Next
                context.SaveChanges()
            End If
            Return True
        End Using
    End Function

#End Region

End Class
End Namespace
