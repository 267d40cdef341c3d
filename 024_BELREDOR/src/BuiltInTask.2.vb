' Builds the task list for one user. It loads project tasks filtered by sync date, chatrooms and
' department, then the task-user rows for those task IDs. On a remote server it also fetches user
' names for every referenced user ID. Each task is then paired with its assignee, creator,
' modifier and originator, and gets its followers from the same loaded data.
Imports BELREDOR.CALTANIA.DTO
Imports OutputCalendar

Partial Public Class BuiltInTask
    Implements ITask

    Public Function GetTasksResponse(userID As Long, Optional syncDate As DateTime = #1/1/1900#, Optional chatrooms() As String = Nothing, Optional departmentname As String = "", Optional isRemoteServer As Boolean = False) As ProjectTaskResponse
        Dim response As New ProjectTaskResponse
        Dim projectTask As New OTProjectTask
        Dim projectTaskUsers As New OTProjectTaskUsers
        Dim lstProjectTasks = projectTask.GetProjectTaskList(userID, syncDate, chatrooms, departmentname)
        Dim lstProjectTaskUsers = projectTaskUsers.GetProjectTaskUserList(lstProjectTasks.Select(Function(t) t.TaskID).ToArray)
        ' Starts empty so that, when not on a remote server, every join below finds no match and
        ' passes Nothing for all four users.
        Dim lstUsers() As User = New User() {}
        If isRemoteServer Then
            Dim lstUserIDs = lstProjectTasks.Select(Function(t) t.AssigneeID).ToList
            lstUserIDs.AddRange(lstProjectTasks.Select(Function(t) t.CreatedBy).ToList)
            lstUserIDs.AddRange(lstProjectTasks.Select(Function(t) t.ModifiedBy).ToList)
            lstUserIDs.AddRange(lstProjectTasks.Select(Function(t) t.OriginatedBy).ToList)
            lstUserIDs.AddRange(lstProjectTaskUsers.Where(Function(tu) tu.Type = "").Select(Function(tu) tu.UserID).ToList)
            ' Distinct collapses repeats; for example, a user who both created and is assigned a
            ' task is requested once.
            lstUserIDs = lstUserIDs.Distinct.ToList
            lstUsers = gLS.GetUserNameList(lstUserIDs.ToArray)
        End If
        ' Each Group Join with DefaultIfEmpty acts as a left join, so a task whose user ID has no
        ' match still yields one row, with Nothing for that user.
        response.tasks = (From t In lstProjectTasks
                          Group Join u In lstUsers On t.AssigneeID Equals u.UserID Into userGroup = Group
                          From u2 In userGroup.DefaultIfEmpty
                          Group Join u In lstUsers On t.CreatedBy Equals u.UserID Into userGroup3 = Group
                          From u3 In userGroup3.DefaultIfEmpty
                          Group Join u In lstUsers On t.ModifiedBy Equals u.UserID Into userGroup4 = Group
                          From u4 In userGroup4.DefaultIfEmpty
                          Group Join u In lstUsers On t.OriginatedBy Equals u.UserID Into userGroup5 = Group
                          From u5 In userGroup5.DefaultIfEmpty
                          Select New ProjectTasks().FromProjectTask(t, u2, u3, u4, u5)).ToList
        For Each pt In response.tasks
            ' Followers come from the already-loaded task users and names, so no further lookup is
            ' made per task.
            pt.followers = GetFollowers(pt.task_id, lstProjectTaskUsers, lstUsers)
        Next
        Return response

    End Function

End Class
