' Data shapes for a calendar and task service: plain classes holding rows for projects, task
' types, statuses, tasks, followers, leave settings and workflows, plus classes of short string
' codes. Response classes create their list members up front, so callers can add to them at once.
' Limited and fuller variants form inheritance pairs, with the derived class adding audit and
' display-name fields to the limited one. Most dates are carried as strings, while ids are Long.
Namespace OutputCalendar
'Projects table
Public Class Projects
    Public Property project_id As Long
    Public Property project_name As String
    Public Property modified_date As String
    Public Property source As String
End Class

''' <summary>
''' Link row pairing a project with a task type. Its is_billable is Boolean, whereas TaskTypes keeps
''' its own is_billable as String.
''' </summary>
Public Class ProjectTaskTypes
    Public Property project_id As Long
    Public Property task_type_id As Long
    Public Property is_billable As Boolean
End Class

Public Class TaskTypes
    Public Property task_type_id As Long
    Public Property name As String
    Public Property is_billable As String
End Class

Public Class TaskStatus
    Public Property task_status_id As Long
    Public Property name As String
    Public Property text_color As String
    Public Property bg_color As String
    ''' <summary>
    ''' is_closed is a Short rather than a Boolean, like the Short flags on the task classes.
    ''' </summary>
    Public Property is_closed As Short
    Public Property system_defined As String
    Public Property modified_date As String
End Class

Public Class Task_Types
    Public Const MyTask As String = "M"
    Public Const AllTask As String = "A"
    Public Const SearchTask As String = "S"
End Class

Public Class TaskModes
    Public Const [DEFAULT] As String = "D" 'Display Both User or Project Priority Task
    Public Const PROJECT As String = "C" 'Display Project Priority Task
    Public Const USER As String = "U" 'Display User as Priority Task
    Public Const BOTH_PROJECT As String = "B" 'Display Both Project Tasks And  User Task

End Class
Public Class Task_Status
    Public Const Open As String = "O"
    Public Const Closed As String = "C"
    Public Const Hold As String = "H"
End Class
''' <summary>
''' Short source codes; each value is distinct, so a single comparison identifies the kind of
''' calendar entry.
''' </summary>
Public Class TaskSource
    Public Const Task As String = ""
    Public Const OutputTime As String = "ot"
    Public Const Meeting As String = "mt"
    Public Const Leave As String = "le"
    Public Const TimeOff As String = "to"
    Public Const Reminder As String = "r"
    Public Const Holiday As String = "hl"
End Class
Public Class DeleteEventType
    Public Const Task As String = ""
    ''' <summary>
    ''' Workflow deletes are marked with the code WF.
    ''' </summary>
    Public Const Workflow As String = "WF"
End Class
''' <summary>
''' Bundle for a calendar view: counts, task entries and statuses, plus leave data. Every list
''' starts empty, but NonWorkingDays is an array that stays Nothing until assigned. Holidays and
''' NonWorkingDays are public fields, while the other members are properties.
''' </summary>
Public Class CalendarTaskResponse

    Public Property TasksCount As New List(Of TasksCount)

    Public Property Calendartasks As New List(Of CalendarTasks)
    Public Property taskstatus As New List(Of TaskStatus)

    'leave
    Public NonWorkingDays() As String
    Public Holidays As List(Of HolidaysArgs) = New List(Of HolidaysArgs)()
    Public Property LeaveTypes As List(Of LeaveTypeArgs) = New List(Of LeaveTypeArgs)()
    Public Property Approvers As List(Of LeaveApproverArgs) = New List(Of LeaveApproverArgs)()

End Class
Public Class ProjectTaskResponse
    Public Property tasks As List(Of ProjectTasks) = New List(Of ProjectTasks)
End Class

''' <summary>
''' Full task row carrying display names and usernames for the creator, updater, assignee and
''' originator. project_id is a String while the other ids are Long.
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
    Public repeat As String
    Public order_id As Long
    ''' <summary>
    ''' followers holds the lighter ProjectTaskUserResponse entries (user id, type, key, name), not
    ''' the full ProjectTaskUser rows.
    ''' </summary>
    Public followers() As ProjectTaskUserResponse
    Public percentage_complete As Short
    Public source As String
    Public attachment_files As String
    Public originated_by As Long
    Public originated_by_name As String
    Public originated_by_username As String
    Public notify_message As String
    Public is_workflow As String
End Class
''' <summary>
''' All three counts are held as strings, not numbers.
''' </summary>
Public Class TasksCount

    Public allcount As String
    Public mycount As String
    Public remindercount As String

End Class

''' <summary>
''' Calendar-side task entry: it has most ProjectTasks fields but none of the display names. It adds
''' the sort fields, repeat_option, both follower shapes, an IsSent flag and a Key.
''' </summary>
Public Class CalendarTasks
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

    Public SortOrder As Long

    Public SortTime As String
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
    ''' <summary>
    ''' Unlike repeat, repeat_option is initialised, so it is not Nothing on a new entry.
    ''' </summary>
    Public repeat_option As String = ""

    Public order_id As Long
    ''' <summary>
    ''' Two follower arrays coexist: followers uses the response shape and taskfollowers the stored
    ''' row shape with its ids and modified date.
    ''' </summary>
    Public followers() As ProjectTaskUserResponse
    Public taskfollowers() As ProjectTaskUser
    Public percentage_complete As Short
    Public source As String
    Public attachment_files As String 'comma separated file id
    ''' <summary>
    ''' IsSent defaults to True, so a new entry counts as sent until code sets it otherwise.
    ''' </summary>
    Public IsSent As Boolean = True
    Public [Key] As String
    Public notify_message As String

End Class
Public Class LimitedProjectTasks
    Public task_id As Long
    Public name As String
    Public duration As Long
    Public start_date As String
    Public finish_date As String
    Public created_by As Long
    Public originated_by As Long
End Class


''' <summary>
''' Adds status, assignee, audit fields and display names to the limited task row. Code typed for
''' LimitedProjectTasks can receive either class.
''' </summary>
Public Class LimitedProjectTaskDetails
    Inherits LimitedProjectTasks
    Public created_date As String
    Public task_status_id As Long

    Public assignee_id As Long
    Public last_updated_by As Long
    Public last_updated_date As String
    Public created_by_name As String
    Public created_by_username As String
    Public assignee_name As String
    Public assignee_username As String
    Public last_updated_by_name As String
    Public last_updated_by_username As String
    Public originated_by_name As String
    Public originated_by_username As String
    Public notify_message As String
End Class

Public Class ProjectTaskUserResponse
    Public user_id As Long
    Public type As String
    Public key As String
    Public user_name As String
End Class

''' <summary>
''' Stored follower row with its own id plus entity and task ids. modifieddate is a real Date,
''' unlike the string dates elsewhere.
''' </summary>
Public Class ProjectTaskUser
    Public projecttaskuserid As Long
    Public entityid As Long
    Public taskid As Long
    Public user_id As Long
    Public type As String
    Public [key] As String
    Public modifieddate As Date
End Class

''' <summary>
''' Arrays start as zero-length arrays and strings as String.Empty, so a response reporting no
''' deletions still has non-Nothing members.
''' </summary>
Public Class ProjectTaskDeletedResponse
    Public task_ids() As Long = {}
    Public available_tasks() As AvailableTaskAttibutes = {}
    Public sync_date As String = String.Empty
    Public source As String = String.Empty
End Class
Public Class EventDeletedResponse
    Public ids() As Long = {}
    Public sync_date As String = String.Empty
End Class
''' <summary>
''' Pairs a task id with its assignee id.
''' </summary>
Public Class AvailableTaskAttibutes
    Public task_id As Long
    Public assignee_id As Long
End Class

'variablen to return in the arg and to syncfields in entites
Public Class TaskResponseAttributes
    ''' <summary>
    ''' The constant values spell the field names task_ids and followers used on the classes above.
    ''' </summary>
    Public Const task_ids As String = "task_ids"
    Public Const followers As String = "followers"
End Class

#Region "Leave"
Public Class LeaveResponse
    ''' <summary>
    ''' Approvers here are full LeaveApproverArgs entries, whereas UserLeaveResponse keeps only bare
    ''' user ids.
    ''' </summary>
    Public Property Approvers As List(Of LeaveApproverArgs) = New List(Of LeaveApproverArgs)
    Public Property LeaveTypes As List(Of LeaveTypeArgs) = New List(Of LeaveTypeArgs)
    Public Property Calendar As CalendarSettings = New CalendarSettings
End Class

Public Class UserLeaveResponse
    Public Property Approvers As List(Of Long) = New List(Of Long)
    ''' <summary>
    ''' ApprovedUsers is one string, not a list.
    ''' </summary>
    Public Property ApprovedUsers As String
    Public Property NotifyUsers As List(Of NotifyUsersArgs) = New List(Of NotifyUsersArgs)
    Public Property LeaveTypes As List(Of LeaveTypeArgs) = New List(Of LeaveTypeArgs)
    Public Property Calendar As CalendarSettings = New CalendarSettings
End Class

Public Class CalendarSettings
    Public OfficeStartTime As String
    Public NonWorkingDays() As String
    Public IsViewDepartmentLeaveOnly As Boolean
    ''' <summary>
    ''' DeleteLeave is a Short rather than a Boolean.
    ''' </summary>
    Public DeleteLeave As Short
    Public Holidays As List(Of HolidaysArgs) = New List(Of HolidaysArgs)()

End Class
Public Class LeaveTypeArgs
    Public Id As Long
    Public Name As String
    ''' <summary>
    ''' Color is initialised, so it is never Nothing on a new entry.
    ''' </summary>
    Public Color As String = String.Empty
    Public IsDefault As Boolean
End Class

Public Class HolidaysArgs
    Public HolidayDate As String
    Public Name As String
    Public IsEveryYear As Boolean
End Class

''' <summary>
''' Users and NotifyUsers are single strings initialised to String.Empty, and ModifiedDate is text.
''' </summary>
Public Class LeaveApproverArgs
    Public ApproverID As Long
    Public UserID As Long
    Public Users As String = String.Empty
    Public NotifyUsers As String = String.Empty
    Public IsDefault As Boolean
    Public ModifiedDate As String
End Class

''' <summary>
''' ICal is created with the object and CalendarType defaults to "persian", so neither is Nothing on
''' a new instance. Departments starts unassigned.
''' </summary>
Public Class UserCalendarMySettings
    Public Departments() As String
    Public ICal As CalendarICalArgs = New CalendarICalArgs
    Public CalendarType As String = "persian"
End Class

''' <summary>
''' Adds the list of calendars to the personal settings. Code typed for UserCalendarMySettings can
''' take either class.
''' </summary>
Public Class UserCalendarSettings
    Inherits UserCalendarMySettings
    Public Calendars As List(Of UserCalendarDetailArgs) = New List(Of UserCalendarDetailArgs)()

End Class
Public Class UserCalendarDetailArgs
    Public Name As String
    Public Key As String
    Public URL As String
    Public IsActive As Boolean
    Public Color As String
End Class
''' <summary>
''' LeaveAcceptNotify defaults to True and URL to String.Empty, while Events stays Nothing until
''' assigned.
''' </summary>
Public Class CalendarICalArgs
    Public URL As String = String.Empty
    Public Events() As String
    Public LeaveAcceptNotify As Boolean = True
End Class

Public Class NotifyUsersArgs
    Public ID As Long
    Public Users As String
End Class
#End Region

#Region "Workflows"
Public Class WorkflowResponse
    Public Property workflows As List(Of WorkflowArgs) = New List(Of WorkflowArgs)
End Class
Public Class LimitedWorkflowArgs
    Public workflow_id As Long
    Public workflow_name As String
    Public description As String
    Public condition_type As String
    Public when_type As String
    Public action_type As String
    Public action_message As String
    Public start_date As String
    Public repeat As String
    Public is_active As Short
    Public error_message As String
    Public user_name As String
End Class
''' <summary>
''' Adds the condition message and audit fields to the limited workflow. is_active there is a Short,
''' not a Boolean.
''' </summary>
Public Class WorkflowArgs
    Inherits LimitedWorkflowArgs
    Public condition_message As String
    Public created_by As Long
    Public created_date As String
    Public last_updated_by As Long
    Public last_updated_date As String
End Class
#End Region

End Namespace
