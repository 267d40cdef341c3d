Imports System.Data.SQLite
Imports BELREDOR.OMDB
Imports BELREDOR.Task.DB.SQLite
Imports Xunit

''' <summary>The client's task database OT.db3 (021 Data): each test works on a new file in the temp folder.</summary>
Public Class TaskDataTests
    Implements IDisposable

    Private ReadOnly _path As String = Path.Combine(Path.GetTempPath(), "ot-" & Guid.NewGuid().ToString("N") & ".db3")
    Private ReadOnly _db As OTDatabase
    Private Const Me_ As Long = 7

    Public Sub New()
        _db = New OTDatabase(_path)
        Call New OTTaskStatus().AddTaskStatus(_db, New List(Of OTTaskStatusArgs) From {
            New OTTaskStatusArgs With {.TaskStatusId = 1, .TaskStatusName = "Open", .SystemDefined = "O", .Source = ""},
            New OTTaskStatusArgs With {.TaskStatusId = 2, .TaskStatusName = "Pending approval", .SystemDefined = "P", .Source = ""},
            New OTTaskStatusArgs With {.TaskStatusId = 3, .TaskStatusName = "Closed", .SystemDefined = "C", .IsClosed = True, .Source = ""}}, "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        IO.File.Delete(_path)
    End Sub

    Private Sub Sync(ParamArray tasks() As OTProjectTaskArgs)
        Dim oldJson As String = Nothing
        Call New OTProjectTask().AddProjectTask(_db, tasks.ToList(), "", oldJson, Me_)
        Call New OTProjectTaskUsers().AddProjectTaskUsers(_db, tasks.ToList(), "")
    End Sub

    Private Shared Function NewTask(id As Long, name As String, assignee As Long) As OTProjectTaskArgs
        Return New OTProjectTaskArgs With {.ServerTaskID = id, .TaskName = name, .AssigneeID = assignee, .CreatedBy = 9, .ModifiedBy = 9,
            .TaskStatusID = 1, .StartDate = Today.AddDays(-1), .FinishDate = Today.AddDays(2).AddHours(15), .ModifiedDate = Now, .CreatedDate = Now,
            .Followers = New List(Of OTProjectTaskUserArgs)}
    End Function

    Private Function List(key As String, Optional search As String = "") As List(Of OTProjectTaskArgs)
        Return New OTProjectTask().GetProjectTaskList(_db, 0, "D", key, Me_, 0, 20, search, 0, False, False, 0, "", "", False, False, True)
    End Function

    <Fact>
    Public Sub NewDatabaseHasItsTablesAndKeepsOneSettingPerType()
        Dim settings As New OTSettings()
        settings.AddSetting(_db, "ot_url", "http://127.0.0.1:1")
        settings.AddSetting(_db, "ot_url", "http://127.0.0.1:2")
        Assert.Equal("http://127.0.0.1:2", settings.GetSettingValue(_db, "ot_url"))
        Assert.Equal(1, _db.ExecuteScalar("select count(*) from om_task_settings", DataType.integer))
        Assert.Equal(1, _db.ExecuteScalar("select count(*) from sqlite_master where name='om_workflow'", DataType.integer))
    End Sub

    <Fact>
    Public Sub SyncedTaskWithAssigneesDueDateAndRepeatIsListed()
        Dim t = NewTask(41, "Write report", Me_)
        t.Repeat = "W"
        t.Followers.Add(New OTProjectTaskUserArgs With {.UserID = 12, .Type = "U"})
        t.Followers.Add(New OTProjectTaskUserArgs With {.Key = "room1", .Type = "C"})
        Sync(t, NewTask(42, "Someone else's", 12))

        Assert.Equal({"Write report"}, List("M").Select(Function(x) x.TaskName))
        Assert.Equal(2, List("A").Count)
        Dim stored = New OTProjectTask().GetProjectTask(_db, 41, "")
        Assert.Equal("W", stored.Repeat)
        Assert.Equal(t.FinishDate, stored.FinishDate)
        Assert.Equal({"12", "room1"}, New OTProjectTaskUsers().GetProjectTaskUsers(_db, {41L}, "").Select(Function(u) If(u.UserID > 0, CStr(u.UserID), u.Key)))
        Dim counts = New OTProjectTask().GetProjectTaskCount(_db, 0, Me_, False, False)
        Assert.Equal(1, counts.First(Function(c) c.Type = "M").Count)
    End Sub

    <Fact>
    Public Sub EditedTaskReplacesTheOldOneAndSearchFindsIt()
        Sync(NewTask(41, "Draft", Me_))
        Dim edited = NewTask(41, "Final text", Me_)
        edited.Followers.Add(New OTProjectTaskUserArgs With {.UserID = 15, .Type = "U"})
        Sync(edited)

        Assert.Equal({"Final text"}, List("A").Select(Function(x) x.TaskName))
        Assert.Equal({"Final text"}, List("A", "final").Select(Function(x) x.TaskName))
        Assert.Empty(List("A", "draft"))
        Assert.Equal({15L}, New OTProjectTaskUsers().GetProjectTaskUsers(_db, {41L}, "").Select(Function(u) u.UserID))
    End Sub

    <Fact>
    Public Sub SubmitForApprovalThenApproveClosesTheTask()
        Sync(NewTask(41, "Approve me", Me_))
        Dim tasks As New OTProjectTask()

        tasks.UpdateTaskStatus(_db, 41, "", 2, 0, "please check", True)
        Dim pending = tasks.GetProjectTask(_db, 41, "")
        Assert.True(pending.IsApprovalRequested)
        Assert.Equal("please check", pending.Notes)
        Assert.False(pending.IsClosed)

        tasks.UpdateTaskStatus(_db, 41, "", 3)
        Dim closed = tasks.GetProjectTask(_db, 41, "")
        Assert.True(closed.IsClosed)
        Assert.False(closed.IsApprovalRequested)
        ' Closed today: still in the list with the closed tasks, gone from "except closed".
        Assert.Single(List("A"))
        Assert.Empty(List("A", "EXCEPT_CLOSED_TASKS"))
    End Sub
    <Fact>
    Public Sub StatusSyncOfOutputTimeLeavesTheServersStatusesOfTheSameIds()
        Dim statuses As New OTTaskStatus()
        statuses.AddTaskStatus(_db, New List(Of OTTaskStatusArgs) From {
            New OTTaskStatusArgs With {.TaskStatusId = 1, .TaskStatusName = "To do", .Source = "ot"},
            New OTTaskStatusArgs With {.TaskStatusId = 3, .TaskStatusName = "Done", .Source = "ot"}}, "ot")
        ' OutputTime renames its status 1 and drops its status 3.
        statuses.AddTaskStatus(_db, New List(Of OTTaskStatusArgs) From {
            New OTTaskStatusArgs With {.TaskStatusId = 1, .TaskStatusName = "Doing", .Source = "ot"}}, "ot")

        Assert.Equal({"Open", "Pending approval", "Closed"}, statuses.GetTaskStatusList(_db, "").Select(Function(s) s.TaskStatusName))
        Assert.Equal({"Doing"}, statuses.GetTaskStatusList(_db, "ot").Select(Function(s) s.TaskStatusName))
    End Sub
    <Fact>
    Public Sub TaskBoardColumnsByDueDate()
        Dim overdue = NewTask(1, "Late", Me_) : overdue.FinishDate = Now.AddHours(-2) : overdue.StartDate = Today.AddDays(-3)
        Dim tomorrow = NewTask(2, "Tomorrow", Me_) : tomorrow.FinishDate = Today.AddDays(1).AddHours(10)
        Dim later = NewTask(3, "Later", Me_) : later.FinishDate = Today.AddDays(9)
        Sync(overdue, tomorrow, later)
        Dim tasks As New OTProjectTask()

        Dim counts = tasks.GetTaskDueDateCount(_db, 0, Me_, 0, "D", "A", False, False, False, "", "", 0, "EXCEPT_CLOSED_TASKS", False)
        Assert.Equal({1L, 0L, 1L, 1L}, {counts.OverDueCount, counts.TodayCount, counts.TomorrowCount, counts.LaterCount})
        Dim column = tasks.GetProjectTaskListFilter(_db, 0, "D", "A", Me_, 0, 20, "EXCEPT_CLOSED_TASKS", 0, False, False, 0, "", "", False, "Tomorrow", False, 0, False)
        Assert.Equal({"Tomorrow"}, column.Select(Function(x) x.TaskName))
        Assert.Equal(1, tasks.GetTaskOverdueCount(_db, 0, Me_))
    End Sub
End Class
