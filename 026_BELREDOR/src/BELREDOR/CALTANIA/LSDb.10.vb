' Loads the users whose ids appear in a given list, pairing each with its group's name and filter
' type, and returns them as an array. Each user then passes through AssignPhoto. Failures are
' logged and reported as Nothing instead of being thrown.
Imports BELREDOR.CALTANIA.Model
Imports BELREDOR.CALTANIA.Entity
Imports System.Data.SqlClient
Imports BELREDOR.CALTANIA.DTO
Imports System.Collections.Concurrent

Namespace BELREDOR.CALTANIA
Partial Public Class LSDb

#Region "account"


    Public Function GetUserList(aUserIds As String()) As User()
        Try
            Using context As New ServerDbContext(_connectionString)
                ' This is an inner join, so users whose group_id has no matching group row are
                ' left out. Ids are compared as text through CStr, so a user_id of 42 matches only
                ' the string "42".
                Dim lsUser As User() = (From u In context.om_user_master Join g In context.om_group_master On u.group_id Equals g.group_id
                                        Where aUserIds.Contains(CStr(u.user_id))
                                        Select New User With {.UserID = u.user_id,
                                      .DisplayName = u.display_name,
                                      .GroupId = u.group_id,
                                      .GroupName = g.name,
                                      .LoginName = u.login_name,
                                      .Gender = u.gender,
                                      .Role = u.role,
                                      .FilterType = g.filter_type,
                                      .Email = u.email,
                                      .Photo = u.photo,
                                      .MobilePhone = u.mobile_phone,
                                      .PersonalMessage = u.personal_message,
                                      .Status = u.status,
                                      .Active = u.active,
                                      .UserKey = u.user_key,
                                      .IUserPhoto = u.UserPhoto
                                      }).ToArray()
                ' No matches gives an empty array, which skips the loop and is returned as is.
                If (Not lsUser Is Nothing AndAlso lsUser.Count > 0) Then
                    For Each usr In lsUser
                        AssignPhoto(usr)
                    Next
                End If
                Return lsUser
            End Using
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
        ' Reached only after an exception, so Nothing means failure, while an empty array means no
        ' matches.
        Return Nothing
    End Function

#End Region

End Class

End Namespace
