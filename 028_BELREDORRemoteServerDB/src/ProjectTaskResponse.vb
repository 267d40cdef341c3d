''' <summary>
''' Data shapes for project tasks: ProjectTaskResponse holds a list of ProjectTasks. Each task
''' carries ids, status, hours, dates kept as strings, creator, updater, assignee and originator
''' details, plus its followers as ProjectTaskUserResponse entries.
''' </summary>
Public Class ProjectTaskResponse


    ''' <summary>
    ''' The list starts empty rather than Nothing, so callers can add to it or loop over it without
    ''' a null check.
    ''' </summary>
    Property tasks As List(Of ProjectTasks) = New List(Of ProjectTasks)

End Class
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
    ''' <summary>
    ''' is_closed, is_parent, has_comments, has_attachments and percentage_complete are held as
    ''' Short numbers, not Boolean.
    ''' </summary>
    Public is_closed As Short
    Public parent_task_id As Long
    Public notes As String
    Public worked_hours As Decimal
    Public is_parent As Short
    Public has_comments As Short
    Public has_attachments As Short
    Public created_by As Long
    Public created_by_name As String
    Public created_by_username As String
    Public created_date As String
    Public last_updated_by As Long
    Public last_updated_by_name As String
    Public last_updated_by_username As String
    Public last_updated_date As String
    Public task_priority As Long
    Public assignee_id As Long
    Public assignee_name As String
    Public assignee_username As String
    ''' <summary>
    ''' The brackets let the reserved word Repeat serve as a field name.
    ''' </summary>
    Public [repeat] As String
    Public order_id As Long
    ''' <summary>
    ''' followers is an array that stays Nothing until assigned.
    ''' </summary>
    Public followers As ProjectTaskUserResponse()
    Public percentage_complete As Short
    Public source As String
    Public attachment_files As String
    Public originated_by As Long
    Public originated_by_name As String
    Public originated_by_username As String

End Class

Public Class ProjectTaskUserResponse

    Public user_id As Long
    Public type As String
    Public key As String
    Public user_name As String

End Class
