' Plain data carriers for the task plugin's exchange with an external task service and its own
' notification step. They cover request and response shapes that Newtonsoft.Json serializes field
' by field, argument bundles passed between sync routines, and a table of JSON key names. The
' classes hold no logic. Public fields and properties are emitted under their own lower-case or
' snake_case names, so renaming a member changes the wire format. Several collections and strings
' are created or set to empty at construction, so a freshly built object serializes them as empty
' values rather than null.
Imports BELREDOR.OMDB
Imports Newtonsoft.Json
Imports System.Data.SQLite

Namespace BELREDOR.Plugin

''' <summary>
''' Per-recipient accumulator for a notification: identity and routing keys, plus one StringBuilder
''' per kind of message section. Each builder is created empty with the instance, so callers can
''' Append to it without a null check.
''' </summary>
Public Class NotificationUser
    Public UserID As Long
    Public RoomKey As String
    Public GroupChatKey As String
    Public ServerTaskID As Long
    Public oTaskArg As OTProjectTaskArgs
    Public RemoteServerID As Long
    Public CreatedByName As String
    Public StatusSystemDefined As String
    Public NewTasksHtml As New System.Text.StringBuilder
    Public NewTaskAddedHtml As New System.Text.StringBuilder
    Public NewTaskAssignedHtml As New System.Text.StringBuilder
    Public NewTaskFollowerHtml As New System.Text.StringBuilder
    Public StatusTaskHtml As New System.Text.StringBuilder
    Public AssigneeHtml As New System.Text.StringBuilder
    Public AssigneeAndTaskNotAvailableHtml As New System.Text.StringBuilder
    Public ProgressHtml As New System.Text.StringBuilder
End Class
''' <summary>
''' Declared without Public, so the class is Friend and usable only inside this assembly. Its three
''' fields have no initializers and stay 0 or Nothing until set.
''' </summary>
Class PostOTAuthentication
    Public userid As Long
    Public username As String
    Public password As String
End Class

''' <summary>
''' Uses auto-properties rather than fields; Newtonsoft.Json serializes both the same way, producing
''' email and password keys.
''' </summary>
Public Class AuthorizePostRequest
    Public Property email As String
    Public Property password As String
End Class

''' <summary>
''' Flat task record in which dates stay strings and followers is a single string. In OTTaskArg, by
''' contrast, followers is a list of numeric ids, so moving data between the two shapes needs the
''' string split and parsed.
''' </summary>
Public Class PostTaskArg
    
    Public userid As Long
    Public taskid As Long
    Public source As String
    Public taskname As String
    Public startdate As String
    Public enddate As String
    Public taskstatusid As Long
    Public assigneeid As Long
    Public followers As String
    Public projectid As Long
    Public projectname As String
    ''' <summary>
    ''' Short fields such as percentagecomplete, taskpriority and isclosed carry small numbers, so a
    ''' closed flag travels as an integer rather than a boolean.
    ''' </summary>
    Public percentagecomplete As Short
    Public taskpriority As Short
    Public description As String
    Public isclosed As Short
    Public assigneename As String
    Public groupchatkey As String
    Public repeat As String
    Public duration As Long
    Public reminderdate As String
    Public notifymsg As String
    Public notes As String
    Public createdby As Long

End Class

''' <summary>
''' Bundles a task, its user rows, a project id and the database, host and sync objects into one
''' argument, so a routine receives all of them through a single parameter. No reference is created
''' here, so each stays Nothing until the caller assigns it.
''' </summary>
Public Class AddDeleteUserInGroupArgs
    Public PTaskArg As PostTaskArg
    Public ProjectTaskUserArg As List(Of OTProjectTaskUserArgs)
    Public ProjectID As Long
    Public OTDB As OTDatabase
    Public PluginHost As IPluginHost
    Public ISyncTask As ITaskSync
End Class

Public Class PutTaskStatusArg
    Public userid As Long
    Public taskid As Long
    Public source As String
    Public taskstatusid As Long
    Public isclosed As Short
    Public projectid As Long
    Public notes As String
    Public RemoteServerID As Long
End Class

Public Class TaskDeleteArg
    Public userid As Long
    Public taskid As Long
    Public source As String
    Public projectid As Long
    Public groupchatKey As String
End Class



Public Class PutTaskSortOrderArg
    Public userid As Long
    Public taskid As Long
    Public source As String
    Public arg1 As String
    Public projectid As Long
    Public RemoteServerID As Long
End Class

Public Class TaskAcknowledgedArg
    Public userid As Long
    Public taskid As Long
    Public source As String
    Public projectid As Long
End Class

Public Class SyncFinalTaskArg
    ''' <summary>
    ''' Every string member starts as String.Empty, so members left unset serialize as empty strings
    ''' instead of null.
    ''' </summary>
    Public syncdate As String = String.Empty
    Public source As String = String.Empty
    Public userid As Long
    Public arg1 As String = String.Empty
    Public arg2 As String = String.Empty
    Public followers As String = String.Empty

End Class

Public Class SyncTaskArg
    Public TaskLastModifiedDate As DateTime
    Public Source As String
    Public OTDB As OTDatabase
    Public RemoteServerID As Long
End Class

Public Class TaskDeletedResponse
    ''' <summary>
    ''' Has no initializer, so task_ids stays Nothing until it is assigned or deserialized.
    ''' ProjectTaskDeletedResponse, in contrast, starts with an empty array.
    ''' </summary>
    Public task_ids() As Long
    Public sync_date As String
End Class


Public Class ProjectUserArg
    Public user_id As Long
    Public assignee_name As String
End Class

Public Class LoginRequestArg
    Public userid As Long
    Public username As String
    Public password As String
End Class


Public Class OTTaskArg
    Public task_id As Long
    Public project_id As Long
    Public name As String
    Public start_date As String
    Public finish_date As String
    Public task_status_id As Long
    Public assignee_id As Long
    ''' <summary>
    ''' Created empty, so a task with no followers serializes as an empty JSON array rather than
    ''' null.
    ''' </summary>
    Public followers As New List(Of Long) 
    Public task_priority As Int16
    Public percentage_complete As Int16
    Public description As String
    Public is_closed As Int16
End Class

''' <summary>
''' Also Friend by default. Its deletedItems list starts empty, so Add can be called immediately.
''' </summary>
Class OTDeletedTaskArg 
    Public deletedItems As New List(Of Long)
    Public project_id As Long
End Class
Public Class ProjectTaskDeletedResponse
    Public task_ids() As Long = {}
    Public sync_date As String = String.Empty
    Public source As String = String.Empty
End Class

Public Class OTTaskStatusArg
    Public task_id As Long
    Public task_status_id As Long
    Public is_closed As Int16
End Class

''' <summary>A save request to the external task service: the tasks of one project (OTTaskSync.AddTask).</summary>
Public Class OTPostTaskArg
    Public project_id As Long
    Public items As New List(Of OTTaskArg)
End Class

''' <summary>A status change sent through the same save request (OTTaskSync.UpdateTaskStatus).</summary>
Public Class PostTaskStatusArg
    Public project_id As Long
    Public items As New List(Of OTTaskStatusArg)
End Class

''' <summary>
''' Key names used to read the service's JSON. Each constant's value equals its name, so code can
''' write TaskResponseAttributes.task_id instead of a literal, and a misspelled key fails at compile
''' time.
''' </summary>
Public Class TaskResponseAttributes
    Public Const task_id As String = "task_id"
    Public Const success As String = "success"
    Public Const message As String = "message"
    Public Const task_number As String = "task_number"
    Public Const name As String = "name"
    Public Const project_id As String = "project_id"
    Public Const project_name As String = "project_name"
    Public Const task_type_id As String = "task_type_id"
    Public Const task_status_id As String = "task_status_id"
    Public Const task_status As String = "task_status"
    Public Const chatroom_key As String = "chatroom_key"
    Public Const groupchat_key As String = "groupchat_key"
    Public Const description As String = "description"
    Public Const duration As String = "duration"
    Public Const start_date As String = "start_date"
    Public Const finish_date As String = "finish_date"
    Public Const estimated_hours As String = "estimated_hours"
    Public Const is_closed As String = "is_closed"
    Public Const parent_task_id As String = "parent_task_id"
    Public Const is_parent As String = "is_parent"
    Public Const created_by As String = "created_by"
    Public Const created_date As String = "created_date"
    Public Const modified_date As String = "modified_date"
    Public Const assignee_id As String = "assignee_id"
    Public Const assignee_name As String = "assignee_name"
    Public Const followers As String = "followers"
    Public Const sync_date As String = "sync_date"
    Public Const task_ids As String = "task_ids"
    Public Const percentage_complete As String = "percentage_complete"
    Public Const task_priority As String = "task_priority"
    Public Const user_id As String = "user_id"
    Public Const type As String = "type"
    Public Const key As String = "key"
    Public Const projects As String = "projects"
    Public Const text_color As String = "text_color"
    Public Const bg_color As String = "bg_color"
    Public Const system_defined As String = "system_defined"
    Public Const email As String = "email"
    Public Const first_name As String = "first_name"
    Public Const last_name As String = "last_name"
    Public Const source As String = "source"
    Public Const tasks As String = "tasks"
    Public Const last_updated_by As String = "last_updated_by"
    Public Const last_updated_date As String = "last_updated_date"
    Public Const followers_name As String = "followers_name"
    ''' <summary>
    ''' The brackets escape the Visual Basic keyword Error, so the constant can still be named error
    ''' like its value.
    ''' </summary>
    Public Const [error] As String = "error"
    Public Const token As String = "token"
    Public Const order_id As String = "order_id"
    Public Const available_tasks As String = "available_tasks"
End Class
End Namespace
