' Reads a company's security groups from the database through Entity Framework and returns them as
' Group objects. GetGroups loads the group rows with their restriction rows, sorts them by name,
' and fills any unset feature flags through ReplaceGroupNullValues. It then resolves each
' restriction to the name of the group it points to. Errors are written to DebugLog and are not
' rethrown.
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports System.Linq
Imports BELREDOR.CALTANIA.DTO
Imports BELREDOR.CALTANIA.Entity
Imports BELREDOR.CALTANIA.Model
Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

    ''' <summary>
    ''' Each call opens its own ServerDbContext with this string, so no context is kept between
    ''' calls.
    ''' </summary>
    Private _connectionString As String

#Region "Security/Groups"

    Public Function GetGroups(ByVal companyID As Integer) As List(Of Group)
        Try

            Using context = New ServerDbContext(_connectionString)


                ' Group Join works as a left join: a group with no matching restriction rows still
                ' appears, with an empty IRestrictionGroups. Only restrictions of one type are
                ' included.
                Dim groups = (From g In context.om_group_master
                              Group Join r In (From r In context.om_group_restriction Where r.type = "") On r.group_id Equals g.group_id _
                                    Into Group
                              Where (g.company_id = companyID)
                              Select New Group With {
                                  .GroupID = g.group_id,
                                  .GroupName = g.name,
                                  .FilterType = g.filter_type,
                                  .IRestrictionGroups = Group,
                                  .HideOffline = g.hideoffline,
                                  .BlockFile = g.block_file,
                                  .CompanyID = g.company_id,
                                  .RemoteDesktop = g.remote_desktop,
                                  .VoiceChat = g.voice_chat,
                                  .VideoChat = g.video_chat}).OrderBy(Function(g) g.GroupName).ToList
                If Not groups Is Nothing Then
                    For Each group In groups
                        ReplaceGroupNullValues(group)
                        With group
                            ' Runs against the context that is still open, once for each group.
                            ' The inner join drops any restriction whose restriction_group_id
                            ' matches no group row, and takes DisplayName from that target group.
                            .RestrictionGroups = (From r In .IRestrictionGroups
                                                  Join g In context.om_group_master On r.restriction_group_id Equals g.group_id
                                                  Select New GroupRestriction With {
                                                      .RestrictionID = r.restriction_id,
                                                      .GroupID = r.group_id,
                                                      .RestrictionGroupID = r.restriction_group_id,
                                                      .TempID = r.temp_id,
                                                      .DisplayName = g.name}).ToList
                        End With
                    Next group
                End If
                Return groups
            End Using
        Catch ex As Exception
            ' No Return follows, so on any failure the caller gets Nothing rather than an empty
            ' list.
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' A missing BlockFile becomes False, and missing RemoteDesktop, VoiceChat and VideoChat become
    ''' True, so features are allowed unless they are explicitly turned off.
    ''' </summary>
    Private Sub ReplaceGroupNullValues(group As Group)
        Try
            If Not group.BlockFile.HasValue Then
                group.BlockFile = False
            End If
            If Not group.RemoteDesktop.HasValue Then
                group.RemoteDesktop = True
            End If
            If Not group.VoiceChat.HasValue Then
                group.VoiceChat = True
            End If
            If Not group.VideoChat.HasValue Then
                group.VideoChat = True
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
