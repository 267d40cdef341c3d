Imports BELREDOR.User

' The AddHandlers/RemoveHandlers that the task windows call on load and on close (their On... handlers are in
' the forms' own files), and the few members their callers name that no piece holds.

Partial Public Class TaskList
    Private Sub AddHandlers()
        RemoveHandlers()
        AddHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        AddHandler TaskEventHandlers.RefreshTasks, AddressOf OnRefreshTasks
        AddHandler TaskEventHandlers.BeforeDeletedTasks, AddressOf OnBeforeDeletedTasks
        AddHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        AddHandler TaskEventHandlers.OTSignout, AddressOf OnOTSignout
        AddHandler TaskEventHandlers.EnabledPlugin, AddressOf OnEnabledPlugin
        AddHandler TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
        AddHandler TaskEventHandlers.ChangeTaskType, AddressOf OnChangeTaskType
        AddHandler TaskEventHandlers.ChangeServerConnectionState, AddressOf OnChangeServerConnectionState
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler FocusList, AddressOf OnFocusList
        AddHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        RemoveHandler TaskEventHandlers.RefreshTasks, AddressOf OnRefreshTasks
        RemoveHandler TaskEventHandlers.BeforeDeletedTasks, AddressOf OnBeforeDeletedTasks
        RemoveHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        RemoveHandler TaskEventHandlers.OTSignout, AddressOf OnOTSignout
        RemoveHandler TaskEventHandlers.EnabledPlugin, AddressOf OnEnabledPlugin
        RemoveHandler TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
        RemoveHandler TaskEventHandlers.ChangeTaskType, AddressOf OnChangeTaskType
        RemoveHandler TaskEventHandlers.ChangeServerConnectionState, AddressOf OnChangeServerConnectionState
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler FocusList, AddressOf OnFocusList
        RemoveHandler BELREDOR.Plugin.List.HideTitle, AddressOf OnHideTitle
    End Sub

    ''' <summary>A chat room's own project: the built-in one named by the room's key.</summary>
    Private Function CompareProjects(source As String, projectName As String, roomName As String, roomKey As String) As Boolean
        Return String.IsNullOrEmpty(source) AndAlso projectName = roomKey
    End Function

    ''' <summary>An OutputTime project merges with a room's project of the same name unless it names another room.</summary>
    Private Function CompareProjectWithKey(source As String, projectName As String, roomKey As String) As Boolean
        Return String.IsNullOrEmpty(roomKey) OrElse roomKey = projectName
    End Function
End Class

Partial Public Class TaskBoard
    Private Sub AddHandlers()
        RemoveHandlers()
        AddHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        AddHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        AddHandler TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
        AddHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler UserServices.OnSignOff, AddressOf OnUserSignOff
        AddHandler webTaskBoard.DocumentCompleted, AddressOf OnWebTaskBoardDocumentCompleted
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler TaskEventHandlers.ReloadTasks, AddressOf OnReloadTasks
        RemoveHandler TaskEventHandlers.DeletedTasks, AddressOf OnDeletedTasks
        RemoveHandler TaskEventHandlers.UpdateSyncStatus, AddressOf OnUpdateSyncStatus
        RemoveHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler UserServices.OnSignOff, AddressOf OnUserSignOff
        RemoveHandler webTaskBoard.DocumentCompleted, AddressOf OnWebTaskBoardDocumentCompleted
    End Sub
End Class

Partial Public Class TaskDetail
    ' The detail window's handlers take fewer arguments than the events carry.
    Private _onReloadTasks As TaskEventHandlers.ReloadTasksEventHandler
    Private _onBeforeDeletedTasks As TaskEventHandlers.BeforeDeletedTasksEventHandler
    Private _onDeletedTasks As TaskEventHandlers.DeletedTasksEventHandler

    Private Sub AddHandlers()
        RemoveHandlers()
        _onReloadTasks = Sub(tasks, noNeedSorting, remoteServerID) OnReloadTasks(tasks, noNeedSorting)
        _onBeforeDeletedTasks = Sub(ids, source, remoteServerID) OnBeforeDeletedTasks(ids, source)
        _onDeletedTasks = Sub(ids, source, remoteServerID) OnDeletedTasks(ids, source)
        AddHandler TaskEventHandlers.ReloadTasks, _onReloadTasks
        AddHandler TaskEventHandlers.BeforeDeletedTasks, _onBeforeDeletedTasks
        AddHandler TaskEventHandlers.DeletedTasks, _onDeletedTasks
        AddHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
    End Sub

    Private Sub RemoveHandlers()
        If _onReloadTasks IsNot Nothing Then RemoveHandler TaskEventHandlers.ReloadTasks, _onReloadTasks
        If _onBeforeDeletedTasks IsNot Nothing Then RemoveHandler TaskEventHandlers.BeforeDeletedTasks, _onBeforeDeletedTasks
        If _onDeletedTasks IsNot Nothing Then RemoveHandler TaskEventHandlers.DeletedTasks, _onDeletedTasks
        RemoveHandler TaskEventHandlers.AddResponse, AddressOf OnAddResponse
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
    End Sub
End Class

Partial Public Class TaskSubmitForApproval
    Private Sub AddHandlers()
        RemoveHandlers()
        AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        AddHandler EventHandlers.UpdateTaskStatus, AddressOf OnUpdateTaskStatus
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        RemoveHandler EventHandlers.UpdateTaskStatus, AddressOf OnUpdateTaskStatus
    End Sub
End Class

Partial Public Class Actions
    ''' <summary>Reloads the task list when it is the list the client shows.</summary>
    Public Shared Sub UpdateMainForm(reload As Boolean)
        Dim list = TryCast(PLUGIN_HOST.GetListForm(), TaskList)
        If reload AndAlso list IsNot Nothing Then list.OnRefreshTasks()
    End Sub
End Class
