' Reads and writes application settings in the om_settings table, where rows are looked up by
' their type string, and also handles the hidden user/group list and custom status records. Each
' method opens its own OMEntities context on _connectionString and disposes it before returning.
' Settings reads can use an in-memory copy instead of the database when checkMemory is passed and
' CheckMemorySettingsExists agrees. SaveSettings refreshes that copy only after the database
' commit succeeds. Most methods log exceptions and return Nothing, False, 0 or the caller's
' default instead of throwing.
Imports BELREDOR.OMDB.Entity
Imports System.Data.Entity
Imports System.Linq.Expressions
Imports System.Web

Namespace OMDB
Partial Public Class OMRepository

    ''' <summary>
    ''' Upserts each setting by Type and returns True only if the whole batch commits. Any exception
    ''' is logged and yields False, and then the in-memory copy is left untouched.
    ''' </summary>
    Public Function SaveSettings(settingList As List(Of DTO.Settings)) As Boolean
        Try
            Dim model As Model.om_settings
            Dim modelDic As Dictionary(Of String, Model.om_settings)
            Using db As New Entity.OMEntities(_connectionString)
                ' Change detection is turned off so that adding or attaching many entities doesn't
                ' rescan the context each time. The explicit DetectChanges before SaveChanges
                ' makes up for that.
                db.Configuration.AutoDetectChangesEnabled = False
                ' Every existing row is loaded once and grouped by type, keeping the first row of
                ' each group. Because of the grouping, duplicate type rows in the table don't make
                ' ToDictionary throw.
                modelDic = db.om_settings.ToList().GroupBy(Function(x) x.type).ToDictionary(Function(g) g.Key, Function(g) g.First())

                For Each settings In settingList
                    model = Nothing
                    ' A Nothing Type makes TryGetValue throw. That lands in the Catch, so the
                    ' method returns False.
                    modelDic.TryGetValue(settings.Type, model)
                    If model Is Nothing Then
                        ' With no stored row for this type, a new entity is built. The value is
                        ' cut to its first 100 characters, so a 150-character value is stored as
                        ' characters 1 to 100, while big_value is stored whole.
                        model = New Model.om_settings With {
                          .settings_id = settings.SettingsID,
                          .type = settings.Type,
                          .value = Left(settings.Value, 100),
                          .big_value = settings.BigValue
                      }
                        db.AddToom_settings(model)
                    Else
                        model.value = Left(settings.Value, 100)
                        model.big_value = settings.BigValue
                        ' The entity was already loaded by this context, and marking it Modified
                        ' ensures its row is written even though automatic change detection is
                        ' off.
                        db.Entry(model).State = EntityState.Modified
                    End If
                Next
                db.ChangeTracker.DetectChanges()
                db.SaveChanges()
                db.Configuration.AutoDetectChangesEnabled = True
            End Using
            ' This runs only after SaveChanges has succeeded, so memory never holds values the
            ' database rejected.
            UpdateSettingsInMemory(settingList)
            Return True
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
        Return False
    End Function

    Public Sub ClearSyncMessageIDs()
        Try
            ' Blanks the value of the sync message ID settings with one raw SQL statement instead
            ' of going through the entities. Errors are logged and swallowed.
            ExecuteSqlCommand("update om_settings set value='' where type ='LastSyncMessageID ' or type ='LastSyncActivityMessageID ';")
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first row whose type matches, or Nothing when there is no match or when an error
    ''' occurs. Errors are passed to CheckMachineConfigIssue before they are logged.
    ''' </summary>
    Public Function GetSettings(type As String, Optional checkMemory As Boolean = False) As DTO.Settings
        Try
            If checkMemory AndAlso CheckMemorySettingsExists() Then
                Return GetSettingsFromMemory(New String() {type}).FirstOrDefault()
            Else
                Using db As New Entity.OMEntities(_connectionString)
                    Return (From s In db.om_settings
                            Where s.type = type
                            Select New DTO.Settings With {
                               .Type = s.type,
                               .Value = s.value,
                               .BigValue = s.big_value,
                               .SettingsID = s.settings_id}).FirstOrDefault
                End Using
            End If
        Catch ex As Exception
            CheckMachineConfigIssue(ex)
            DebugLog.LogData(ex)
        End Try
        Return Nothing
    End Function

    'Get the settings from db
    Public Function GetSettingsValue(type As String, Optional v As String = "", Optional checkMemory As Boolean = False) As String
        ' The database path uses the default v when no row exists, or when the stored value is
        ' empty and v isn't. For example, a stored "" with v = "5" gives "5", and a stored "" with
        ' v = "" gives "". The memory path doesn't apply v.
        Try
            If checkMemory AndAlso CheckMemorySettingsExists() Then
                Return GetSettingsValueFromMemory(type)
            Else
                Using db As New Entity.OMEntities(_connectionString)
                    Dim result As String = String.Empty
                    result = (From s In db.om_settings
                              Where s.type = type
                              Select s.value).FirstOrDefault
                    If result Is Nothing OrElse (String.IsNullOrEmpty(result) AndAlso Not String.IsNullOrEmpty(v)) Then
                        result = v
                    End If
                    Return result
                End Using
            End If
        Catch ex As Exception
            CheckMachineConfigIssue(ex)
            DebugLog.LogData(ex)
            ' On failure the caller's default is returned instead of Nothing.
            Return v
        End Try
    End Function

    ''' <summary>
    ''' Always reads from the database. Unlike GetSettingsValue, only a missing row or a Nothing
    ''' big_value falls back to v, so a stored empty string is returned as it is.
    ''' </summary>
    Public Function GetSettingsBigValue(type As String, Optional v As String = "") As String
        Try
            Using db As New Entity.OMEntities(_connectionString)
                Dim result As String = String.Empty
                result = (From s In db.om_settings
                          Where s.type = type
                          Select s.big_value).FirstOrDefault
                If result Is Nothing Then
                    result = v
                End If
                Return result
            End Using
        Catch ex As Exception
            CheckMachineConfigIssue(ex)
            DebugLog.LogData(ex)
            Return v
        End Try
    End Function

    ''' <summary>
    ''' Contains on the array becomes an IN filter over the given types. Types with no row are
    ''' simply absent, and SettingsID isn't filled in on the database path. An error returns Nothing
    ''' rather than an empty list.
    ''' </summary>
    Public Function GetSettingsValue(type As String(), Optional checkMemory As Boolean = False) As List(Of DTO.Settings)
        Try
            If checkMemory AndAlso CheckMemorySettingsExists() Then
                Return GetSettingsFromMemory(type)
            Else
                Using db As New Entity.OMEntities(_connectionString)
                    Return (From s In db.om_settings
                            Where type.Contains(s.type)
                            Select New DTO.Settings With {.Type = s.type, .Value = s.value, .BigValue = s.big_value}).ToList
                End Using
            End If

        Catch ex As Exception
            CheckMachineConfigIssue(ex)
            DebugLog.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps every settings row without SettingsID. Returns Nothing on error.
    ''' </summary>
    Public Function GetAllSettingsValue() As List(Of DTO.Settings)
        Try
            Using db As New Entity.OMEntities(_connectionString)
                Return (From s In db.om_settings
                        Select New DTO.Settings With {
                                   .Type = s.type,
                                   .Value = s.value,
                                   .BigValue = s.big_value}).ToList
            End Using
        Catch ex As Exception
            CheckMachineConfigIssue(ex)
            DebugLog.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetSettingsCount() As Int16
        Try
            Using db As New Entity.OMEntities(_connectionString)
                Return db.om_settings.Count
            End Using
        Catch ex As Exception
            CheckMachineConfigIssue(ex)
            DebugLog.LogData(ex)
        End Try

        ' An error also yields 0, so callers can't tell a failure from an empty table.
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing after logging if the query fails, and doesn't call CheckMachineConfigIssue.
    ''' </summary>
    Public Function GetHideUserGroup() As List(Of DTO.HideUserGroup)
        Try
            Using db As New Entity.OMEntities(_connectionString)
                Return (From s In db.om_hide_usergroup
                        Select New DTO.HideUserGroup With {
                            .FilterId = s.filter_id,
                            .UserId = s.user_id,
                            .GroupName = s.groupname
                            }).ToList
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' There is no Try block here, so database errors reach the caller. The group name is cut to
    ''' 100 characters and filter_id is left unset.
    ''' </summary>
    Public Sub AddHideUserGroup(huser As DTO.HideUserGroup)
        Dim model As Model.om_hide_usergroup
        Using db As New Entity.OMEntities(_connectionString)
            model = New Model.om_hide_usergroup With {
                                .user_id = huser.UserId,
                                 .groupname = Left(huser.GroupName, 100)
                                }
            db.AddToom_hide_usergroup(model)
            db.SaveChanges()
        End Using
    End Sub

    Public Sub AddHideUserGroups(hUserGroups As List(Of DTO.HideUserGroup))
        Dim model As Model.om_hide_usergroup
        Using db As New Entity.OMEntities(_connectionString)
            For Each hug In hUserGroups
                model = New Model.om_hide_usergroup With {
                           .user_id = hug.UserId,
                           .groupname = Left(hug.GroupName, 100)
                          }
                db.AddToom_hide_usergroup(model)
            Next
            ' A single SaveChanges commits the whole list together instead of one row per call.
            db.SaveChanges()
        End Using
    End Sub

    Public Sub DeleteHideUserGroup()
        Try
            ' Removes every hidden user/group row without a filter.
            Dim sql = String.Format("delete from om_hide_usergroup")
            ExecuteSqlCommand(sql)
        Catch ex As Exception
            DebugLog.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if the group is hidden for this user, or hidden for user_id 0, which the second
    ''' query treats as matching any user. Any exception yields False without being logged.
    ''' </summary>
    Public Function CheckHideUser(userid As Integer, gname As String)
        Try
            Using db As New Entity.OMEntities(_connectionString)
                If (From u In db.om_hide_usergroup Where u.user_id = userid And u.groupname = gname).FirstOrDefault IsNot Nothing Then
                    Return True
                End If
                If (From u In db.om_hide_usergroup Where u.user_id = 0 And u.groupname = gname).FirstOrDefault IsNot Nothing Then
                    Return True
                End If
                Return False
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Projects every custom status row into a DTO, and returns Nothing after logging if the query
    ''' fails.
    ''' </summary>
    Public Function GetCustomStatus() As List(Of DTO.CustomStatus)
        Try
            Using db As New Entity.OMEntities(_connectionString)
                Return (From s In db.om_custom_status
                        Select New DTO.CustomStatus With {
                     .CusStatusId = s.cusstatus_id,
                     .ReplyMessage = s.replymsg,
                     .ChatWindow = s.chatwindow,
                     .Status = s.status}).ToList
            End Using
        Catch ex As Exception
            DebugLog.LogData(ex)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
