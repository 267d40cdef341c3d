' Routes each task operation to one of two back ends: a built-in task store or a cloud task
' service. Every method that takes a source string calls IsOTTask(source) and forwards all of its
' arguments unchanged to _cloudTask when that returns True, and to _builtInTask otherwise. Methods
' without a source, such as authorization, project users, user mapping and sign-in/sign-out,
' always go to _cloudTask. No result is altered on the way back, so return values, exceptions and
' defaults come straight from the chosen back end.
Imports BELREDOR.Plugin

Public Class BothTasks
    Implements ITask

    ''' <summary>
    ''' Both back ends are created with the instance and kept for its lifetime, so any state they
    ''' hold persists across calls made through this object.
    ''' </summary>
    Private _builtInTask As New BuiltInTask
    Private _cloudTask As New CloudTask


    ''' <summary>
    ''' There is no source to dispatch on, so authorization is handled by the cloud back end only
    ''' and its result is returned as is.
    ''' </summary>
    Public Function Authorize(ByVal userID As Long, ByVal username As String, ByVal password As String) As String Implements ITask.Authorize
        Return _cloudTask.Authorize(userID, username, password)
    End Function

    Public Function AddTask(ByVal userid As Long, ByVal taskid As Long, ByVal taskname As String, ByVal startdate As Date, ByVal enddate As Date, ByVal taskstatusid As Long, ByVal assigneeid As Long, ByVal followers As String, ByVal estimatedhours As Decimal, ByVal projectid As Long, ByVal projectname As String, ByVal percentage As Short, ByVal priority As Short, ByVal description As String, ByVal isclosed As Short, ByVal source As String, Optional ByVal followingUsers As List(Of Long) = Nothing, Optional ByVal oldFollowingUsers As List(Of Long) = Nothing) As String Implements ITask.AddTask
        ' The routing test is applied to the source argument alone, so the same task ID can be
        ' sent to a different back end if the caller passes a different source.
        If IsOTTask(source) Then
            ' Both optional follower lists are passed through even when Nothing, so how a missing
            ' list is treated is up to the receiving back end.
            Return _cloudTask.AddTask(userid, taskid, taskname, startdate, enddate, taskstatusid, assigneeid, followers, estimatedhours, projectid, projectname, percentage, priority, description, isclosed, source, followingUsers, oldFollowingUsers)
        Else
            Return _builtInTask.AddTask(userid, taskid, taskname, startdate, enddate, taskstatusid, assigneeid, followers, estimatedhours, projectid, projectname, percentage, priority, description, isclosed, source, followingUsers, oldFollowingUsers)
        End If
    End Function

    ''' <summary>
    ''' Status changes follow the same routing as AddTask, so a task should be updated with the
    ''' source it was added under for the call to reach the same store.
    ''' </summary>
    Public Sub UpdateTaskStatus(ByVal userid As Long, ByVal taskid As Long, ByVal source As String, ByVal taskstatusid As Long, ByVal isclosed As Short, ByVal projectid As Long) Implements ITask.UpdateTaskStatus
        If IsOTTask(source) Then
            _cloudTask.UpdateTaskStatus(userid, taskid, source, taskstatusid, isclosed, projectid)
        Else
            _builtInTask.UpdateTaskStatus(userid, taskid, source, taskstatusid, isclosed, projectid)
        End If
    End Sub

    ''' <summary>
    ''' The sort order is passed through as a single string; this class does not parse or check it.
    ''' </summary>
    Public Sub UpdateTaskSortOrder(ByVal userid As Long, ByVal taskidsortorder As String, ByVal source As String) Implements ITask.UpdateTaskSortOrder
        If IsOTTask(source) Then
            _cloudTask.UpdateTaskSortOrder(userid, taskidsortorder, source)
        Else
            _builtInTask.UpdateTaskSortOrder(userid, taskidsortorder, source)
        End If
    End Sub

    ''' <summary>
    ''' Task IDs arrive as one string, not a list, and an omitted followers array reaches the back
    ''' end as Nothing.
    ''' </summary>
    Public Sub DeleteTask(ByVal userid As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long, Optional ByVal followers As String() = Nothing) Implements ITask.DeleteTask
        If IsOTTask(source) Then
            _cloudTask.DeleteTask(userid, taskids, source, projectid, followers)
        Else
            _builtInTask.DeleteTask(userid, taskids, source, projectid, followers)
        End If
    End Sub

    ''' <summary>
    ''' When syncDate is omitted it arrives as 1 January 1900, and that date is forwarded to the
    ''' chosen back end.
    ''' </summary>
    Public Function GetDeletedTasks(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#) As String Implements ITask.GetDeletedTasks
        If IsOTTask(source) Then
            Return _cloudTask.GetDeletedTasks(userID, source, syncDate)
        Else
            Return _builtInTask.GetDeletedTasks(userID, source, syncDate)
        End If
    End Function

    ''' <summary>
    ''' Returns the chosen back end's list directly, so whether it can be Nothing or empty depends
    ''' on that back end.
    ''' </summary>
    Public Function GetDeletedTaskUsers(ByVal taskID As Long, ByVal source As String, ByVal whichDate As Date) As List(Of Long) Implements ITask.GetDeletedTaskUsers
        If IsOTTask(source) Then
            Return _cloudTask.GetDeletedTaskUsers(taskID, source, whichDate)
        Else
            Return _builtInTask.GetDeletedTaskUsers(taskID, source, whichDate)
        End If
    End Function

    ''' <summary>
    ''' This method and the WithTaskID variant below take the same arguments and are routed the same
    ''' way; they differ only in which back-end method is called.
    ''' </summary>
    Public Function GetTaskAssigneeAndFollowers(ByVal userID As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowers
        If IsOTTask(source) Then
            Return _cloudTask.GetTaskAssigneeAndFollowers(userID, taskids, source, projectid)
        Else
            Return _builtInTask.GetTaskAssigneeAndFollowers(userID, taskids, source, projectid)
        End If
    End Function

    Public Function GetTaskAssigneeAndFollowersWithTaskID(ByVal userID As Long, ByVal taskids As String, ByVal source As String, ByVal projectid As Long) As List(Of String) Implements ITask.GetTaskAssigneeAndFollowersWithTaskID
        If IsOTTask(source) Then
            Return _cloudTask.GetTaskAssigneeAndFollowersWithTaskID(userID, taskids, source, projectid)
        Else
            Return _builtInTask.GetTaskAssigneeAndFollowersWithTaskID(userID, taskids, source, projectid)
        End If
    End Function

    ''' <summary>
    ''' All three optional values, including a Nothing chatrooms array and an empty department name,
    ''' are forwarded unchanged.
    ''' </summary>
    Public Function GetTasks(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#, Optional ByVal chatrooms As String() = Nothing, Optional ByVal departmentname As String = "") As String Implements ITask.GetTasks
        If IsOTTask(source) Then
            Return _cloudTask.GetTasks(userID, source, syncDate, chatrooms, departmentname)
        Else
            Return _builtInTask.GetTasks(userID, source, syncDate, chatrooms, departmentname)
        End If
    End Function

    ''' <summary>
    ''' Project lists are routed by source, while GetProjectUsers below ignores source and always
    ''' uses the cloud back end.
    ''' </summary>
    Public Function GetProjects(ByVal userID As Long, ByVal source As String, Optional ByVal syncDate As Date = #1/1/1900#) As String Implements ITask.GetProjects
        If IsOTTask(source) Then
            Return _cloudTask.GetProjects(userID, source, syncDate)
        Else
            Return _builtInTask.GetProjects(userID, source, syncDate)
        End If
    End Function

    Public Function GetProjectUsers(ByVal userID As Long, ByVal projectID As Long) As String Implements ITask.GetProjectUsers
        Return _cloudTask.GetProjectUsers(userID, projectID)
    End Function

    ''' <summary>
    ''' Returns a TaskInfo object built by the chosen back end rather than a string like most other
    ''' methods here.
    ''' </summary>
    Public Function GetTaskDetails(ByVal userID As Long, ByVal taskID As Long, ByVal source As String, ByVal projectID As Long, ByVal statusid As Long) As TaskInfo Implements ITask.GetTaskDetails
        If IsOTTask(source) Then
            Return _cloudTask.GetTaskDetails(userID, taskID, source, projectID, statusid)
        Else
            Return _builtInTask.GetTaskDetails(userID, taskID, source, projectID, statusid)
        End If
    End Function

    ''' <summary>
    ''' This and the three mapping methods after it have no source argument, so user mapping exists
    ''' only through the cloud back end.
    ''' </summary>
    Public Function GetOTMapUsers(ByVal userID As Long, ByVal users As String) As String Implements ITask.GetOTMapUsers
        Return _cloudTask.GetOTMapUsers(userID, users)
    End Function

    Public Function GetOTOMMapUsers(ByVal userID As Long, ByVal users As String) As String Implements ITask.GetOTOMMapUsers
        Return _cloudTask.GetOTOMMapUsers(userID, users)
    End Function

    Public Function GetOMToOTMapUsers(ByVal userID As Long, ByVal users As String) As String Implements ITask.GetOMToOTMapUsers
        Return _cloudTask.GetOMToOTMapUsers(userID, users)
    End Function

    Public Function GetOTMapUsersAsArray(ByVal userID As Long, ByVal users As String) As List(Of Long) Implements ITask.GetOTMapUsersAsArray
        Return _cloudTask.GetOTMapUsersAsArray(userID, users)
    End Function

    ''' <summary>
    ''' Takes two separate user IDs plus a token and hands all three to the cloud back end.
    ''' </summary>
    Public Function SigninOTUser(ByVal omUserID As Long, ByVal otUserID As Long, ByVal token As String) As String Implements ITask.SigninOTUser
        Return _cloudTask.SigninOTUser(omUserID, otUserID, token)
    End Function

    ''' <summary>
    ''' Sign-out needs only the user ID and is, like sign-in, handled only by the cloud back end.
    ''' </summary>
    Public Function SignoutOTUser(ByVal userID As Long) As String Implements ITask.SignoutOTUser
        Return _cloudTask.SignoutOTUser(userID)
    End Function
End Class
