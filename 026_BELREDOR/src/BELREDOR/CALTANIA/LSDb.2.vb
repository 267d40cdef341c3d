' Creates, updates and deletes a company's department (group) rows, each call inside its own
' short-lived database context, and counts all groups. Add and update both require a name, cut it
' to 100 characters and reject a name that matches another group of the same company when case is
' ignored. After the group row is saved, its restriction rows are rebuilt from scratch: they are
' deleted, then created from the restriction list and then the hidden list. Delete refuses while
' any user still points at the group.
Imports BELREDOR.CALTANIA.DTO

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

    Public Function AddGroup(ByVal group As DTO.Group) As Integer
        Using db = New Entity.ServerDbContext(_connectionString)
            If String.IsNullOrEmpty(group.GroupName) Then Throw New Exception("Department name is required")
            ' Left keeps at most 100 characters, and shorter names are unchanged. This runs after
            ' the empty check, so the name is never null here.
            group.GroupName = Left(group.GroupName, 100)
            Dim record = (From g In db.om_group_master
                          Where g.company_id = group.CompanyID And g.name.ToLower = group.GroupName.ToLower).FirstOrDefault
            If record IsNot Nothing Then Throw New Exception("Department name already exists!")
            Dim dbItem As New Model.om_group_master With {
                .group_id = group.GroupID,
                .name = group.GroupName,
                .filter_type = group.FilterType,
                .hideoffline = group.HideOffline,
                .block_file = group.BlockFile,
                .company_id = group.CompanyID,
                .remote_desktop = group.RemoteDesktop,
                .voice_chat = group.VoiceChat,
                .video_chat = group.VideoChat,
                .updated_date = Now
            }
            db.AddToom_group_master(dbItem)
            db.SaveChanges()
            ' This runs after SaveChanges, so it uses the group_id the saved entity holds.
            ' Clearing first means the two create calls start from an empty set for this id.
            DeleteGroupRestriction(dbItem.group_id)
            CreateGroupRestriction(dbItem.group_id, group.RestrictionGroups)
            CreateGroupRestriction(dbItem.group_id, group.HiddenGroups)
            ' The assigned id is copied back into the caller's DTO as well as returned.
            group.GroupID = dbItem.group_id
            Return dbItem.group_id
        End Using
    End Function

    ''' <summary>
    ''' This returns True only when a row with GroupID exists. Otherwise it ends without a Return,
    ''' so the result is the Boolean default, False.
    ''' </summary>
    Public Function UpdateGroup(ByVal group As DTO.Group) As Boolean
        Using db = New Entity.ServerDbContext(_connectionString)
            If String.IsNullOrEmpty(group.GroupName) Then Throw New Exception("Department name is required")
            group.GroupName = Left(group.GroupName, 100)
            Dim record = (From g In db.om_group_master
                          Where g.company_id = group.CompanyID And g.name.ToLower = group.GroupName.ToLower And g.group_id <> group.GroupID).FirstOrDefault
            If record IsNot Nothing Then Throw New Exception("Department name already exists!")
            Dim dbGroup = (From g In db.om_group_master Where g.group_id = group.GroupID).FirstOrDefault
            If dbGroup IsNot Nothing Then
                dbGroup.name = group.GroupName
                dbGroup.filter_type = group.FilterType
                dbGroup.hideoffline = group.HideOffline
                dbGroup.block_file = group.BlockFile
                dbGroup.remote_desktop = group.RemoteDesktop
                dbGroup.voice_chat = group.VoiceChat
                dbGroup.video_chat = group.VideoChat
                dbGroup.updated_date = Now
                db.Entry(dbGroup).State = System.Data.Entity.EntityState.Modified
                db.SaveChanges()
                ' CompanyID is nullable, so it must hold a value here. Otherwise .Value throws
                ' after the row change is already committed.
                SaveGroupUpdatedDate(group.CompanyID.Value)
                DeleteGroupRestriction(group.GroupID)
                CreateGroupRestriction(group.GroupID, group.RestrictionGroups)
                CreateGroupRestriction(group.GroupID, group.HiddenGroups)
                Return True
            End If
        End Using
    End Function

    Public Function DeleteGroup(ByVal companyId As Integer, ByVal groupId As Integer) As Boolean
        Using db = New Entity.ServerDbContext(_connectionString)
            Dim cntU = (From u In db.om_user_master Where u.group_id = groupId).Count()

            If cntU > 0 Then Throw New Exception("Department cannot be deleted because some users still belong to it.")

            ' This is the id of the company's group named exactly "Others", or 0 if there is none.
            Dim groupIdOther = CInt((From g In db.om_group_master Where g.company_id = companyId And g.name = "Others").Select(Function(g) g.group_id).FirstOrDefault)
            ' A group is never reassigned to itself; 0 is used instead.
            If groupIdOther = groupId Then groupIdOther = 0
            Dim users = (From u In db.om_user_master Where u.group_id = groupId).ToArray()
            For Each user In users
                user.group_id = groupIdOther
                db.Entry(user).State = System.Data.Entity.EntityState.Modified
            Next
            Dim dbGroup = (From g In db.om_group_master Where g.group_id = groupId).FirstOrDefault
            If dbGroup IsNot Nothing Then
                db.om_group_master.Remove(dbGroup)
                ' The group removal and any user reassignments are committed together by the
                ' SaveChanges that follows.
                DeleteGroupRestriction(groupId)
                db.SaveChanges()
            End If
        End Using
        ' True is returned even when no row with groupId existed.
        Return True
    End Function

    Public Function GetGroupsCount() As Long
        Try
            Using db = New Entity.ServerDbContext(_connectionString)
                ' This counts groups across every company, not per company.
                Return (From g In db.om_group_master).Count
            End Using
        Catch ex As Exception
            ' After logging, the function ends without a Return, so callers get 0 on failure.
            DebugLog.Write(ex)
        End Try
    End Function

End Class
End Namespace
