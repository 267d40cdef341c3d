' Builds anonymous export records for project tasks, either for every exportable task or for a
' single task ID. Each record combines the task's own fields with its assignee's display name, its
' follower list and the name of the chat room whose key matches the task's project name. The list
' path loads projects, rooms, users and task users in batches and stitches them together with left
' joins. The single-task path looks each piece up one at a time. Both paths end in the same record
' builder, so the output shape is the same.
Imports BELREDOR.CALTANIA.DTO

Partial Public Class BuiltInTask
    Implements ITask


#Region "ExportTask"
    ''' <summary>
    ''' Returns one record per task from GetExportProjectTaskList; a task with no matching assignee,
    ''' project or room still appears, with those fields left Nothing or empty.
    ''' </summary>
    Public Function GetExportTaskList() As Object() Implements ITask.GetExportTaskList
        Dim oTaskMain As New OutputCalendar.ProjectTaskResponse
        Dim oTask As New OutputCalendar.OTProjectTask
        Dim oTaskUsers As New OutputCalendar.OTProjectTaskUsers
        Dim oTaskArgList As List(Of OutputCalendar.OTProjectTaskArgs) = oTask.GetExportProjectTaskList

        Dim oProject As New OutputCalendar.OTProject
        Dim oProjectArgList As New List(Of OutputCalendar.OTProjectArgs)

        ' Only positive project IDs are kept and duplicates are dropped, so five tasks in project
        ' 7 lead to a single lookup for 7.
        Dim projectIDList() As Long = oTaskArgList.Where(Function(t) t.ProjectID > 0).Select(Function(t) t.ProjectID).Distinct.ToArray
        Dim projectNameList() As String
        Dim dtoProjectRooms() As BELREDOR.CALTANIA.DTO.ChatRoom = {}
        If projectIDList IsNot Nothing AndAlso projectIDList.Count > 0 Then
            ' A Nothing result is replaced by an empty list so that the later Add and the join
            ' still have a list to work on.
            oProjectArgList = If(oProject.GetProjects(projectIDList), New List(Of OutputCalendar.OTProjectArgs))
            If oProjectArgList IsNot Nothing AndAlso oProjectArgList.Count > 0 Then
                projectNameList = oProjectArgList.Select(Function(p) p.ProjectName).ToArray

                ' Rooms are fetched by project name, and that name is matched against the room key
                ' in the join below.
                If projectNameList IsNot Nothing AndAlso projectNameList.Count > 0 Then dtoProjectRooms = gLS.GetChatRoomList(gCOMPANYID, projectNameList)
            End If
            oProjectArgList.Add(New OutputCalendar.OTProjectArgs)
        End If

        Dim userIDList() As Long = oTaskArgList.Select(Function(t) t.AssigneeID).ToArray
        Dim userArgList() As User = gLS.GetUserNameList(userIDList)


        ' Task users for all tasks are loaded in one call, then filtered per task inside the
        ' query.
        Dim oTaskUserArgList = oTaskUsers.GetProjectTaskUserList(oTaskArgList.Select(Function(t) t.TaskID).ToArray)

        ' Each Group Join followed by DefaultIfEmpty acts as a left join; a task without a matched
        ' project uses Nothing as its room key.
        Dim oTaskArgUserArgList = From t In oTaskArgList
                                  Group Join u In userArgList On t.AssigneeID Equals u.UserID Into userGroup = Group
                                  From u2 In userGroup.DefaultIfEmpty()
                                  Group Join p In oProjectArgList On t.ProjectID Equals p.ProjectID Into projectGroup = Group
                                  From p2 In projectGroup.DefaultIfEmpty()
                                  Group Join c In dtoProjectRooms On If(p2 Is Nothing, Nothing, p2.ProjectName) Equals c.RoomKey Into roomGroup = Group
                                  From r In roomGroup.DefaultIfEmpty()
                                  Select AssignExportTaskArg(t, If(u2 Is Nothing, Nothing, u2.DisplayName), oTaskUserArgList.Where(Function(tu) tu.TaskID = t.TaskID).ToList, r)

        Return oTaskArgUserArgList.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing when no task with that ID is found.
    ''' </summary>
    Public Function GetExportTask(ByVal taskID As Long) As Object Implements ITask.GetExportTask
        Dim oTaskMain As New OutputCalendar.ProjectTaskResponse
        Dim oTask As New OutputCalendar.OTProjectTask
        Dim oTaskUsers As New OutputCalendar.OTProjectTaskUsers
        Dim oTaskArg As OutputCalendar.OTProjectTaskArgs
        Dim oTaskUserArgList As List(Of OutputCalendar.OTProjectTaskUserArgs)
        Dim assigneeName As String = String.Empty

        Dim oProject As New OutputCalendar.OTProject
        Dim oProjectArg As OutputCalendar.OTProjectArgs
        Dim dtoRoom As BELREDOR.CALTANIA.DTO.ChatRoom
        ' Despite its name, this ends up holding the chat room's name. It stays empty when the
        ' task has no project, the project is not found or no room matches.
        Dim projectName = String.Empty

        oTaskArg = oTask.GetExportProjectTask(taskID)

        If oTaskArg IsNot Nothing Then
            ' An assignee ID of zero or below skips the name lookup and leaves the name empty.
            If oTaskArg.AssigneeID > 0 Then
                assigneeName = gLS.GetUserName(oTaskArg.AssigneeID)
            End If

            If oTaskArg.ProjectID > 0 Then
                oProjectArg = oProject.GetProject(oTaskArg.ProjectID)
                If oProjectArg IsNot Nothing Then
                    dtoRoom = gLS.GetChatRoomByRoomKey(oProjectArg.ProjectName)
                    If dtoRoom IsNot Nothing Then
                        projectName = dtoRoom.RoomName
                    End If
                End If
            End If

            oTaskUserArgList = oTaskUsers.GetProjectTaskUserList(oTaskArg.TaskID)

            ' projectName is a String, so this call resolves to the overload that takes a room
            ' name.
            Return AssignExportTaskArg(oTaskArg, assigneeName, oTaskUserArgList, projectName)

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' This overload is used by the list query, where the joined room may be Nothing. It reduces
    ''' the room to its name, or to an empty string when there is no room.
    ''' </summary>
    Private Function AssignExportTaskArg(ByVal t As OutputCalendar.OTProjectTaskArgs, ByVal assignee As String, ByVal oTaskUserArgs As List(Of OutputCalendar.OTProjectTaskUserArgs), ByVal dtoRoom As BELREDOR.CALTANIA.DTO.ChatRoom) As Object
        Dim roomName As String = String.Empty
        If dtoRoom IsNot Nothing Then
            roomName = dtoRoom.RoomName
        End If

        Return AssignExportTaskArg(t, assignee, oTaskUserArgs, roomName)
    End Function

    ''' <summary>
    ''' The lowercase property names become the keys of the exported record; dates, priority and
    ''' followers pass through helpers rather than being copied directly.
    ''' </summary>
    Private Function AssignExportTaskArg(ByVal t As OutputCalendar.OTProjectTaskArgs, ByVal assignee As String, ByVal oTaskUserArgs As List(Of OutputCalendar.OTProjectTaskUserArgs), ByVal roomName As String) As Object
        Return New With {.taskid = t.TaskID,
                            .taskname = t.TaskName,
                            .startdate = UTCFormatDate4(t.StartDate),
                            .duedate = UTCFormatDate4(t.FinishDate),
                            .assignee = assignee,
                            .status = t.StatusName,
                            .percentage = t.PercentageComplete,
                            .priority = ConvertPriority(t.TaskPriority),
                            .description = t.Description,
                            .followers = GetExportFollowers(t.TaskID, oTaskUserArgs),
                            .chatroomname = roomName
                            }
    End Function

#End Region

End Class
