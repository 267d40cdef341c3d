' Reads custom groups from the om_custom_group_new table and adds custom group user rows. Each
' method opens its own OMEntities context on the shared _connectionString field and disposes it
' before returning. Group rows are copied into CustomGroup objects with the same five fields. The
' read methods catch every exception and return Nothing or 0, the same value a missing row gives.
' The insert method has no handler, so its failures reach the caller.
Imports System.Data.Entity
Imports BELREDOR.OMDB.Entity
Imports BELREDOR.OMDB.Model
Imports BELREDOR.OMDB.DTO
Namespace OMDB
Partial Public Class OMRepository

#Region "Custom Group"

#Region "GET"

    ''' <summary>
    ''' Returns the first row whose custom_group_id matches, or Nothing when no row matches.
    ''' </summary>
    Public Function GetCustomGroup(ByVal customGroupID As Long) As CustomGroup
        Try
            Using ctx As New OMEntities(_connectionString)
                Return (From cgu In ctx.om_custom_group_new
                        Where cgu.custom_group_id = customGroupID
                        Select New CustomGroup With {
                            .CustomGroupID = cgu.custom_group_id,
                            .ServerCustomGroupID = cgu.server_custom_group_id,
                            .CustomGroupName = cgu.custom_group_name,
                            .SortOrder = cgu.sort_order,
                            .IsDefault = cgu.is_default
                            }).FirstOrDefault()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters to rows flagged is_default and sorts them by sort_order ascending. The result is an
    ''' empty list, not Nothing, when no default exists.
    ''' </summary>
    Public Function GetDefaultCustomGroup() As List(Of CustomGroup)
        Try
            Using ctx As New OMEntities(_connectionString)
                Return ctx.om_custom_group_new.Where(Function(cgu) cgu.is_default = True).OrderBy(Function(cgu) cgu.sort_order).Select(
                    Function(cgu) New CustomGroup With {
                        .CustomGroupID = cgu.custom_group_id,
                        .ServerCustomGroupID = cgu.server_custom_group_id,
                        .CustomGroupName = cgu.custom_group_name,
                        .SortOrder = cgu.sort_order,
                        .IsDefault = cgu.is_default
                        }).ToList()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sorts default groups first, because True sorts above False in descending order, then sorts
    ''' by lower-cased name. For example, a default "beta" with non-default "Alpha" and "gamma"
    ''' gives beta, Alpha, gamma.
    ''' </summary>
    Public Function GetAllCustomGroups() As List(Of CustomGroup)
        Try
            Using ctx As New OMEntities(_connectionString)
                Return ctx.om_custom_group_new.Select(
                    Function(cgu) New CustomGroup With {
                        .CustomGroupID = cgu.custom_group_id,
                        .ServerCustomGroupID = cgu.server_custom_group_id,
                        .CustomGroupName = cgu.custom_group_name,
                        .SortOrder = cgu.sort_order,
                        .IsDefault = cgu.is_default
                        }).OrderByDescending(Function(g) g.IsDefault).ThenBy(Function(g) g.CustomGroupName.ToLower()).ToList()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Name matching uses the = comparison in the query. The result is 0 both when no group has
    ''' that name and when the query throws, so callers cannot tell the two apart.
    ''' </summary>
    Public Function GetCustomGroupIDByName(ByVal customGroupName As String) As Long
        Try
            Using ctx As New OMEntities(_connectionString)
                Return ctx.om_custom_group_new.Where(Function(g) g.custom_group_name = customGroupName).Select(Function(g) g.custom_group_id).FirstOrDefault()

            End Using
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as GetCustomGroup, but keyed on custom_group_name instead of the local ID.
    ''' </summary>
    Public Function GetCustomGroupByName(ByVal customGroupName As String) As CustomGroup
        Try
            Using ctx As New OMEntities(_connectionString)
                Return (From cgu In ctx.om_custom_group_new
                        Where cgu.custom_group_name = customGroupName
                        Select New CustomGroup With {
                            .CustomGroupID = cgu.custom_group_id,
                            .ServerCustomGroupID = cgu.server_custom_group_id,
                            .CustomGroupName = cgu.custom_group_name,
                            .SortOrder = cgu.sort_order,
                            .IsDefault = cgu.is_default
                            }).FirstOrDefault()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a server-side group ID to the local custom_group_id, giving 0 when no row matches.
    ''' </summary>
    Public Function GetCustomGroupID(ByVal serverCustomGroupId As Long) As Long
        Try
            Using ctx As New OMEntities(_connectionString)
                Return ctx.om_custom_group_new.Where(Function(g) g.server_custom_group_id = serverCustomGroupId).Select(Function(g) g.custom_group_id).FirstOrDefault
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reverse of GetCustomGroupID: maps a local ID to its server_custom_group_id, or 0 when no row
    ''' matches.
    ''' </summary>
    Public Function GetServerCustomGroupID(ByVal customGroupId As Long) As Long
        Try
            Using ctx As New OMEntities(_connectionString)
                Return ctx.om_custom_group_new.Where(Function(g) g.custom_group_id = customGroupId).Select(Function(g) g.server_custom_group_id).FirstOrDefault
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' If several rows are flagged default, the first one the query returns is used, since no
    ''' ordering is applied.
    ''' </summary>
    Public Function GetServerCustomGroupIDForDefault() As Long
        Try
            Using ctx As New OMEntities(_connectionString)
                Return ctx.om_custom_group_new.Where(Function(g) g.is_default = True).Select(Function(g) g.server_custom_group_id).FirstOrDefault
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region

#End Region

#Region "Custom Group User"

    ''' <summary>
    ''' Inserts one custom group user row and returns its new key, also writing that key back into
    ''' the passed CustomGroupUser.
    ''' </summary>
    Public Function AddCusGroupUsers(ByVal cGroupUser As CustomGroupUser) As Integer
        Using ctx As New OMEntities(_connectionString)
            Dim cgu = New om_custom_group_user_new() With {
                .custom_group_id = cGroupUser.CustomGroupID,
                .server_user_id = cGroupUser.ServerUserID,
                .group_name = cGroupUser.GroupName,
                .chatroom_key = cGroupUser.ChatroomKey,
                .is_active = cGroupUser.IsActive
            }
            ' The row must be added and saved before its custom_group_user_id can be read back as
            ' the store-generated key.
            ctx.AddToom_custom_group_user_new(cgu)
            ctx.SaveChanges()
            cGroupUser.CustomGroupUserID = cgu.custom_group_user_id
            ctx.SaveChanges()
            ' CInt throws OverflowException if the key exceeds Integer.MaxValue.
            Return CInt(cGroupUser.CustomGroupUserID)
        End Using
    End Function
#End Region
End Class
End Namespace 'Namespace BELREDOR.OMDB
