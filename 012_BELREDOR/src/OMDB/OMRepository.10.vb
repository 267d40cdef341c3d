' Reads and writes custom statuses and custom chat groups through the Entity Framework context
' OMEntities, opening a new context from the shared _connectionString on every call. Read methods
' project rows into CustomStatus and CustomGroup objects and swallow any exception, returning
' Nothing, or 0 for the sort order. Write and delete methods let exceptions propagate. Statuses
' are matched by their status text, and groups by server_custom_group_id or name. The array
' overload of DeleteCustomGroup removes groups first and then passes their local IDs to
' DeleteCustomGroupUsers.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SQLite
Imports System.Linq
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports System.Data.Entity

Namespace OMDB
Partial Public Class OMRepository


    ''' <summary>
    ''' Returns the first group flagged is_default, or Nothing when there is none or the query
    ''' fails; IsDefault is not copied into the result.
    ''' </summary>
    Public Function GetDefaultCustomChatGroup() As CustomGroup
        Try
            Using oE As New OMEntities(_connectionString)
                Return oE.om_custom_group_new.Where(Function(s) s.is_default = True).Select(Function(s) New CustomGroup() With {.CustomGroupName = s.custom_group_name, .CustomGroupID = s.custom_group_id, .SortOrder = s.sort_order, .ServerCustomGroupID = s.server_custom_group_id}).FirstOrDefault()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' If several rows share the same status text, only the first is returned.
    ''' </summary>
    Public Function GetCustomStatus(status As String) As CustomStatus
        Try
            Using oE As New OMEntities(_connectionString)
                Return oE.om_custom_status.Where(Function(s) s.status = status).Select(Function(s) New CustomStatus() With {.CusStatusId = s.cusstatus_id, .ReplyMessage = s.replymsg, .ChatWindow = s.chatwindow, .Status = s.status}).FirstOrDefault()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetReplyMsgforStatus(status As String) As String
        Try
            Using oE As New OMEntities(_connectionString)
                Dim replymsg As String = String.Empty
                ' FirstOrDefault yields Nothing when no row matches, so callers get Nothing rather
                ' than the String.Empty initial value for an unknown status.
                replymsg = oE.om_custom_status.Where(Function(s) s.status = status).Select(Function(s) s.replymsg).FirstOrDefault()
                Return replymsg
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetChatWindowforStatus(status As String) As String
        Try
            Using oE As New OMEntities(_connectionString)
                Dim chatwsindow As String = String.Empty
                chatwsindow = oE.om_custom_status.Where(Function(s) s.status = status).Select(Function(s) s.chatwindow).FirstOrDefault()
                Return chatwsindow
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts without checking for an existing row with the same status, so repeated calls can
    ''' create duplicates that the getters resolve by taking the first.
    ''' </summary>
    Public Sub AddCustomStatus(cu As CustomStatus)

        Dim customStatus As om_custom_status
        Using db As New OMEntities(_connectionString)

            customStatus = New om_custom_status() With {
                .status = cu.Status,
                .chatwindow = cu.ChatWindow,
                .replymsg = cu.ReplyMessage
            }
            db.AddToom_custom_status(customStatus)
            db.SaveChanges()
        End Using


    End Sub

    ''' <summary>
    ''' All rows are queued and committed in a single SaveChanges, so a failure on commit saves none
    ''' of the batch; an empty list commits nothing.
    ''' </summary>
    Public Sub AddCustomStatuses(cStatuses As List(Of CustomStatus))
        Dim customStatus As om_custom_status
        Using oE As New OMEntities(_connectionString)
            For Each cu As CustomStatus In cStatuses
                customStatus = New om_custom_status() With {
                    .status = cu.Status,
                    .chatwindow = cu.ChatWindow,
                    .replymsg = cu.ReplyMessage
                }
                oE.AddToom_custom_status(customStatus)
            Next
            oE.SaveChanges()
        End Using
    End Sub


    Public Sub DeleteCustomStatus(stat As String)
        Using oE As New OMEntities(_connectionString)
            ' Only the first matching row is removed; any other rows with the same status stay.
            Dim customStatus As om_custom_status = oE.om_custom_status.Where(Function(n) n.status = stat).FirstOrDefault()
            If customStatus IsNot Nothing Then
                oE.om_custom_status.Remove(customStatus)
                oE.SaveChanges()
            End If
        End Using
    End Sub

    Public Function GetMaxSortOrder() As Long
        Try
            Using oE As New OMEntities(_connectionString)
                ' Any failure of the query or the conversion yields 0, which callers cannot tell
                ' apart from a stored maximum of 0.
                Return CInt(oE.om_custom_group_new.Max(Function(n) n.sort_order))
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function AddCustomGroup(cgroup As CustomGroup) As Integer
        Using oE As New OMEntities(_connectionString)
            ' A group counts as existing if either its name or its server ID matches, so an
            ' incoming group that shares only a name with a stored group updates that group
            ' instead of being added.
            Dim customGroup As om_custom_group_new = oE.om_custom_group_new.Where(Function(g) g.custom_group_name = cgroup.CustomGroupName OrElse g.server_custom_group_id = cgroup.ServerCustomGroupID).FirstOrDefault()
            If customGroup Is Nothing Then
                customGroup = New om_custom_group_new() With {
                    .server_custom_group_id = cgroup.ServerCustomGroupID,
                    .custom_group_name = Left(cgroup.CustomGroupName, 100),
                    .sort_order = cgroup.SortOrder,
                    .is_default = cgroup.IsDefault
                }
                oE.AddToom_custom_group_new(customGroup)
                oE.SaveChanges()
                ' SaveChanges fills in the generated key on the entity, and that key is copied
                ' back into the caller's CustomGroup.
                cgroup.CustomGroupID = customGroup.custom_group_id
            Else
                'update
                customGroup.custom_group_name = Left(cgroup.CustomGroupName, 100)
                ' On the update path only the name changes; the stored sort order, server ID and
                ' default flag keep their values.
                oE.Entry(customGroup).State = EntityState.Modified
                oE.SaveChanges()
            End If
            ' A zero sort order falls back to the server group ID. For example, a group with
            ' server ID 42 and SortOrder 0 is saved, then given sort_order 42 by a second
            ' SaveChanges.
            If customGroup.sort_order = 0 Then
                'update
                customGroup.sort_order = customGroup.server_custom_group_id
                oE.Entry(customGroup).State = EntityState.Modified
                oE.SaveChanges()

            End If

            ' Returns the local key of either the new or the existing row.
            Return customGroup.custom_group_id
        End Using
    End Function

    Public Sub DeleteCustomGroup(customGroupID As Long)
        Using oE As New OMEntities(_connectionString)
            ' Matches on server_custom_group_id, not the local key, and unlike the array overload
            ' it leaves the group's users untouched.
            Dim customGroup As om_custom_group_new = oE.om_custom_group_new.Where(Function(u) u.server_custom_group_id = customGroupID).FirstOrDefault()
            If customGroup IsNot Nothing Then
                oE.om_custom_group_new.Remove(customGroup)
                oE.SaveChanges()
            End If
        End Using
    End Sub

    Public Sub DeleteCustomGroup(customGroupIDs As Long())
        Using oE As New OMEntities(_connectionString)
            ' Selects groups whose server ID is not in the array, so every stored group missing
            ' from the list is removed. An empty array removes all groups, including the default
            ' one.
            Dim customGroups As List(Of om_custom_group_new) = oE.om_custom_group_new.Where(Function(u) customGroupIDs.Contains(u.server_custom_group_id) = False).ToList()
            If customGroups IsNot Nothing AndAlso customGroups.Count > 0 Then
                Dim customGroupIDsList As New List(Of Long)()
                For Each customGroup As om_custom_group_new In customGroups
                    customGroupIDsList.Add(customGroup.custom_group_id)
                    oE.om_custom_group_new.Remove(customGroup)
                Next
                oE.SaveChanges()
                ' Runs only after SaveChanges succeeds, and receives local custom_group_id values
                ' rather than server IDs.
                DeleteCustomGroupUsers(customGroupIDsList.ToArray())
            End If
        End Using
    End Sub

    Public Function GetCustomGroup() As List(Of CustomGroup)
        Try
            Using oE As New OMEntities(_connectionString)
                ' Excludes the default group and orders by name; SortOrder is not filled in.
                Return oE.om_custom_group_new.Where(Function(cgu) Not cgu.is_default).OrderBy(Function(cgu) cgu.custom_group_name).Select(Function(cgu) New CustomGroup() With {.CustomGroupID = cgu.custom_group_id, .ServerCustomGroupID = cgu.server_custom_group_id, .CustomGroupName = cgu.custom_group_name, .IsDefault = cgu.is_default}).ToList
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetCustomGroups() As List(Of CustomGroup)
        Try
            Using oE As New OMEntities(_connectionString)
                ' Uses the same filter as GetCustomGroup but orders by sort_order and includes
                ' SortOrder in each result.
                Return oE.om_custom_group_new.Where(Function(cgu) Not cgu.is_default).OrderBy(Function(cgu) cgu.sort_order).Select(Function(cgu) New CustomGroup() With {.CustomGroupID = cgu.custom_group_id, .ServerCustomGroupID = cgu.server_custom_group_id, .CustomGroupName = cgu.custom_group_name, .SortOrder = cgu.sort_order, .IsDefault = cgu.is_default}).ToList
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
