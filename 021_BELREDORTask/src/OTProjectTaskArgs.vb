' Defines plain data holders for project tasks, each made only of public fields or constants with
' no logic of its own. OTProjectTaskArgs carries one task, and its Followers field links to a list
' of OTProjectTaskUserArgs. OTTaskCountArgs pairs a type string with a count. The constant classes
' supply the short codes and captions that callers compare against task fields, such as
' single-letter status and mode codes and two separate priority numberings.
Namespace Global.BELREDOR
Public Class OTProjectTaskArgs
    Public TaskID As Long
    Public ServerTaskID As Long
    Public ProjectID As Long
    Public ProjectName As String
    Public TaskTypeID As Long
    Public TaskNumber As Long
    Public TaskName As String
    Public Description As String
    Public Duration As Long
    Public TaskStatusID As Long
    Public TaskStatus As String
    Public StartDate As DateTime
    Public FinishDate As DateTime
    Public EstimatedHours As Decimal
    Public IsClosed As Boolean
    Public ParentTaskID As Long
    Public PercentageComplete As Long
    Public Notes As String
    Public WorkedHours As Decimal
    Public IsParent As Boolean
    Public HasComments As Boolean
    Public HasAttachments As Boolean
    Public CreatedBy As Long
    Public CreatedDate As DateTime
    Public ModifiedBy As Long
    Public ModifiedDate As DateTime
    Public TaskPriority As Long
    Public AssigneeID As Long
    Public MapAssigneeID As Long
    ''' <summary>
    ''' AssigneeName and Source start as empty strings, while every other String field here starts
    ''' as Nothing, so a caller may need a null check on the others.
    ''' </summary>
    Public AssigneeName As String = String.Empty
    ''' <summary>
    ''' The list is not created here, so Followers is Nothing until a caller assigns a list, and
    ''' adding to it before that throws.
    ''' </summary>
    Public Followers As List(Of OTProjectTaskUserArgs)
    Public Repeat As String
    Public ChatRoomKey As String
    Public GroupChatKey As String
    Public IsNew As Boolean

    Public Source As String = String.Empty

    Public SortOrder As Long
    Public IsNewTask As Boolean
    Public IsAssigneeChanged As Boolean
    Public IsAssigneeChangedAndTaskNotAvailable As Boolean
    Public IsStatusChagned As Boolean
    Public OldStatus As String
    Public OldStatusType As String
    ' Columns of the newer schema (Data\SQLiteManager.vb) and the values the callers carry with a task.
    Public CreatedByName As String
    Public ModifiedByName As String
    Public ReminderDate As DateTime
    Public AttachmentFiles As String
    Public RemoteServerID As Long
    Public OriginatedBy As Long
    Public OriginatedByName As String
    Public NotifyMessage As String
    Public IsWorkflow As Boolean
    Public IsApprovalRequested As Boolean
    Public TempFollowers As String
    Public DuplicateGroupChatKey As String
    ' What the calendar (001) carries with an event.
    Public LeaveTypeID As Long
    Public StatusType As String
    Public UserRole As String
    Public IsModified As Boolean
    Public IsPercentageChanged As Boolean

End Class

Public Class OTTaskCountArgs
    Public Type As String
    Public Count As Long

End Class

Public Class TaskTypes
    Public Const MyTask As String = "M"
    Public Const AllTask As String = "A"
    Public Const SearchTask As String = "S"
End Class

Public Class TaskModes
    ''' <summary>
    ''' The brackets are required because Default is a Visual Basic keyword, and callers still refer
    ''' to it as TaskModes.DEFAULT.
    ''' </summary>
    Public Const [DEFAULT] As String = "D"
    Public Const PROJECT As String = "C"
    Public Const USER As String = "U"
    Public Const BOTH_PROJECT As String = "B"
End Class

''' <summary>
''' The codes are single characters, and string comparison is exact, so "o" does not match Open.
''' </summary>
Public Class TaskStatus
    Public Const Open As String = "O"
    Public Const Closed As String = "C"
    Public Const Hold As String = "H"
End Class

Public Class TaskSearchCaption
    Public Const ClosedTasks As String = "Closed Tasks"

    Public Const ExceptClosedTasks As String = "Except Closed Tasks"
End Class

''' <summary>
''' Its numbering starts at 0, but OTTaskPriority below starts at 1 for the same three names, so
''' converting between the two adds or subtracts one (High 0 to 1, Low 2 to 3).
''' </summary>
Public Class TaskPriority
    Public Const High As Short = 0
    Public Const Normal As Short = 1
    Public Const Low As Short = 2
End Class

Public Class OTTaskPriority
    Public Const High As Short = 1
    Public Const Normal As Short = 2
    Public Const Low As Short = 3
End Class

Public Class TaskSource
    ''' <summary>
    ''' Source on a task defaults to empty rather than to this value.
    ''' </summary>
    Public Const OutputTime = "ot"
End Class
End Namespace
