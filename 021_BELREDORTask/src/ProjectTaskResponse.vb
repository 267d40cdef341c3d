''' <summary>
''' Defines plain data shapes for projects, task types, statuses, tasks and deleted-task results,
''' using snake_case member names. Response classes start their collections as empty lists or
''' zero-length arrays, so code reading a fresh instance can loop over them without a null check.
''' ProjectsResponse groups four lists, and ProjectTaskResponse wraps a list of ProjectTasks, each
''' holding an array of ProjectTaskUserResponse followers.
''' </summary>
Public Class ProjectsResponse
    Public Property projects As List(Of Projects) = New List(Of Projects)
    Public Property pro_task_type As List(Of ProjectTaskTypes) = New List(Of ProjectTaskTypes)
    Public Property task_types As List(Of TaskTypes) = New List(Of TaskTypes)
    Public Property task_status As List(Of TaskStatus) = New List(Of TaskStatus)
End Class
''' <summary>
''' Adds no members, so it carries exactly project_id, project_name and modified_date from Projects.
''' </summary>
Public Class ProjectsOnlyResponse
    Inherits Projects
End Class
Public Class Projects
    Public Property project_id As Long
    Public Property project_name As String
    Public Property modified_date As String
End Class
Public Class ProjectTaskTypes
    Public Property project_id As Long
    Public Property task_type_id As Long
    Public Property is_billable As Boolean
End Class
Public Class TaskTypes
    Public Property task_type_id As Long
    Public Property name As String
    ''' <summary>
    ''' Unlike ProjectTaskTypes.is_billable, which is Boolean, this one is a String, so the two
    ''' cannot be compared directly.
    ''' </summary>
    Public Property is_billable As String
End Class
Public Class TaskStatus
    Public Property task_status_id As Long
    Public Property name As String
    Public Property text_color As String
    Public Property bg_color As String
    Public Property is_closed As Short
    Public Property system_defined As String
    Public Property modified_date As String
End Class
Public Class ProjectTaskResponse
    Public Property tasks As List(Of ProjectTasks) = New List(Of ProjectTasks)
End Class
''' <summary>
''' Uses public fields instead of properties, and project_id here is a String while
''' Projects.project_id is a Long.
''' </summary>
Public Class ProjectTasks
    Public task_id As Long
    Public project_id As String
    Public task_type_id As Long
    Public task_number As Long
    Public name As String
    Public chatroom_key As String
    Public groupchat_key As String
    Public description As String
    Public duration As Long
    Public task_status_id As Long
    Public task_status As String
    Public start_date As String
    Public finish_date As String
    Public estimated_hours As Decimal
    Public is_closed As Short
    Public parent_task_id As Long
    Public notes As String
    Public worked_hours As Decimal
    Public is_parent As Short
    Public has_comments As Short
    Public has_attachments As Short
    Public created_by As Long
    Public created_date As String
    Public last_updated_by As Long
    Public last_updated_date As String
    Public task_priority As Long
    Public assignee_id As Long
    Public repeat As String
    Public order_id As Long
    Public followers As ProjectTaskUserResponse()
    Public percentage_complete As Short
    Public source As String
End Class
Public Class ProjectTaskUserResponse
    Public user_id As Long
    Public type As String
    Public [key] As String
End Class
Public Class ProjectTaskDeletedResponse
    ''' <summary>
    ''' New Long(-1) {} creates a zero-length array, so task_ids and available_tasks are empty
    ''' rather than Nothing until assigned.
    ''' </summary>
    Public task_ids As Long() = New Long(-1) {}
    Public available_tasks As AvailableTaskAttibutes() = New AvailableTaskAttibutes(-1) {}
    Public sync_date As String = String.Empty
    Public source As String = String.Empty
End Class

Public Class AvailableTaskAttibutes
    Public task_id As Long
    Public assignee_id As Long
End Class

''' <summary>
''' The two constants hold the same text as the task_ids member of ProjectTaskDeletedResponse and
''' the followers member of ProjectTasks.
''' </summary>
Public Class TaskResponseAttributes
    Public Const task_ids As String = "task_ids"
    Public Const followers As String = "followers"
End Class
