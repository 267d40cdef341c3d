' Data holder for a reminder entry with its timing, users, module link and ownership details. The
' constructor clears the sent and deleted flags, sets StartTime and EndTime to a 1900 date, sets
' SortOrder to 5 and empties ProjectName. Every other member keeps the language default, such as
' Nothing for strings and nullables and zero for numbers.
Imports BELREDOR
Namespace OMDB.DTO
Public Class Reminder

    Public Sub New()
        IsSent = False
        IsDeleted = False
        ' StartTime and EndTime are not nullable, so without these lines they would default to
        ' DateTime.MinValue, in year 1, rather than 1900.
        StartTime = #1/1/1900#
        EndTime = #1/1/1900#
        SortOrder = 5
        ProjectName = String.Empty
    End Sub

#Region "Property"

    Public Property ReminderID As Long
    Public Property ReminderTime As Date
    Public Property Key As String
    Public Property Title As String
    Public Property Details As String
    Public Property Users As String
    Public Property Application As String
    Public Property Type As String
    Public Property HostIp As String
    Public Property Repeat As String
    Public Property Clear As String
    Public Property Rdate As String
    Public Property Repeat_option As String
    Public Property IsSent As Boolean?
    Public Property IsDeleted As Boolean?
    Public Property ModuleType As String
    Public Property ModuleID As Long?

    Public Property SnoozeTime As DateTime?
    Public Property StartTime As DateTime
    Public Property EndTime As DateTime
    Public Property SortOrder As Short
    Public Property SortTime As DateTime
    Public Property ReminderUserName As String
    Public Property Organizer As Long
    Public Property CreatedBy As Long
    Public Property ProjectName As String
    Public Property IsAllDay As Boolean
    Public Property TaskStatusID As Long
    Public Property Duration As Long
    Public Property LastModifiedBy As Long
    Public Property UserRole As String
    Public Property RemoteServerID As Long
    Public Property CreatedName As String
    Public Property AssigneeName As String

    ''' <summary>
    ''' These are public fields, not properties, even though they sit inside the property region, so
    ''' reflection over properties does not list them.
    ''' </summary>
    Public OriginatedBy As Long
    Public OriginatedByName As String

#End Region
    Public IsApprovalRequested As Boolean

End Class
End Namespace
