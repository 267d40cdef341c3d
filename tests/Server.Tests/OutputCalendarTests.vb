Imports OutputCalendar
Imports Xunit

''' <summary>
''' The server's task database (026 OutputCalendar) as 024 uses it: leaves, task statuses, workflows, deletes.
''' </summary>
Public Class OutputCalendarTests

    Public Sub New()
        OpenCalendarDBConnection(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db3"))
    End Sub

    Private Shared Function AddLeave(userID As Long, day As Date) As Long
        Return New OTProjectTask().AddProjectTask(New OTProjectTaskArgs With {.Source = "le", .TaskName = "Leave", .CreatedBy = userID, .CreatedDate = Now,
                                                                              .StartDate = day, .FinishDate = day.AddHours(23), .Duration = 2, .TaskStatusID = 5})
    End Function

    <Fact>
    Public Sub Leave_CountsForTheDayOnlyOnceAccepted()
        Dim id = AddLeave(7, Today)
        Dim task As New OTProjectTask
        Assert.DoesNotContain(task.GetLeaveListByTodayTomorrow(Nothing, Today.AddDays(1)), Function(l) l.UserID = 7)
        task.UpdateLeaveStatus(2, id, 1)
        Dim onLeave = task.GetLeaveListByTodayTomorrow(Nothing, Today.AddDays(1))
        Assert.Contains(onLeave, Function(l) l.UserID = 7 AndAlso l.Type = "D1")
        Assert.DoesNotContain(onLeave, Function(l) l.Type = "D2")
        Dim leave = task.GetProjectTask(id)
        Assert.Equal(5L, leave.Flag)
        Assert.Equal(2L, task.GetLastLeaveApprover(7))
        Assert.True(task.CheckAlreadyLeaveExists(7, Today.AddHours(9), Today.AddHours(10), 2))
        Assert.False(task.CheckAlreadyLeaveExists(7, Today.AddDays(1), Today.AddDays(1).AddHours(5), 2))
    End Sub

    <Fact>
    Public Sub TaskStatus_ListOfASourceIsReplaced()
        Dim status As New OTTaskStatus
        status.AddTaskStatus(New List(Of OTTaskStatusArgs) From {New OTTaskStatusArgs With {.TaskStatusName = "Casual", .Source = "le"},
                                                                New OTTaskStatusArgs With {.TaskStatusName = "Sick", .Source = "le"}})
        Dim casual = status.GetTaskStatusList("le").First(Function(s) s.TaskStatusName = "Casual")
        status.AddTaskStatus(New List(Of OTTaskStatusArgs) From {New OTTaskStatusArgs With {.TaskStatusId = casual.TaskStatusId, .TaskStatusName = "Annual", .Source = "le"},
                                                                New OTTaskStatusArgs With {.TaskStatusName = "Unpaid", .Source = "le"}})
        Dim names = status.GetTaskStatusList("le").Select(Function(s) s.TaskStatusName).ToList()
        Assert.Equal({"Annual", "Unpaid"}, names)
        Assert.Equal(casual.TaskStatusId, status.GetTaskStatusList("le").First().TaskStatusId)
        Assert.Empty(status.GetTaskStatusList(""))
    End Sub

    <Fact>
    Public Sub Workflow_SavedUpdatedAndSwitchedOff()
        Dim wf As New OTWorkflow
        Dim id = wf.AddWorkflow(New OTWorkflowArgs With {.WorkflowName = "Report", .ActionType = "M", .StartDate = Now.AddDays(1), .CreatedBy = 3, .ModifiedBy = 3})
        Assert.Equal(id, wf.AddWorkflow(New OTWorkflowArgs With {.WorkflowID = id, .WorkflowName = "Weekly report", .StartDate = Now.AddDays(1), .ModifiedBy = 3}))
        Assert.Equal("Weekly report", wf.GetWorkflow(id).WorkflowName)
        Assert.Equal(3L, wf.GetCreatedBy(id))
        Assert.Contains(wf.GetUpcomingWorkflows(Now), Function(w) w.WorkflowID = id)
        wf.UpdateWorkflowActive(3, id, False)
        Assert.DoesNotContain(wf.GetUpcomingWorkflows(Now), Function(w) w.WorkflowID = id)
    End Sub

    <Fact>
    Public Sub DeleteProjectTask_IsRecordedForItsUsers()
        Dim task As New OTProjectTask
        Dim id = task.AddProjectTask(New OTProjectTaskArgs With {.TaskName = "Write", .Source = "", .CreatedBy = 1, .AssigneeID = 4, .CreatedDate = Now})
        Assert.Equal({id & "||1,4"}, task.GetTaskAssigneeAndFollowersWithTaskID(CStr(id)))
        Assert.Contains(task.GetProjectTaskList(4, #1/1/1900#, {"room1"}), Function(t) t.TaskID = id)
        Assert.Empty(task.GetProjectTaskList(9))
        task.DeleteProjectTask(1, {id})
        Assert.False(task.CheckTaskExists(id))
        Assert.Contains(id, New OTDeletedTask().GetDeletedTasks(4))
    End Sub
End Class
