Imports BELREDOR.OMDB
Imports BELREDOR.User
Imports BELREDOR.Packet.protocol.client

Namespace BELREDOR.Plugin
    ''' <summary>
    ''' Value type: assigning a RECT copies all four edges, so changing the copy leaves the original
    ''' unchanged.
    ''' </summary>
    Public Structure RECT

        ''' <summary>
        ''' Takes the four edge coordinates directly, not a size; FromXYWH is the entry point when
        ''' starting from a width and height.
        ''' </summary>
        Public Sub New(ByVal left As Integer, ByVal top As Integer,
            ByVal right As Integer, ByVal bottom As Integer)
            Me.left = left
            Me.top = top
            Me.right = right
            Me.bottom = bottom
        End Sub

        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer

        ''' <summary>
        ''' For example, FromXYWH(10, 20, 30, 40) gives right 40 and bottom 60.
        ''' </summary>
        Public Shared Function FromXYWH(ByVal x As Integer, ByVal y As Integer,
            ByVal width As Integer, ByVal height As Integer) As RECT
            Return New RECT(x, y, x + width, y + height)
        End Function
    End Structure

    ''' <summary>
    ''' Approvers here are full LeaveApproverArgs records, whereas UserLeaveSettings keeps approvers
    ''' only as Long IDs. The lists and Calendar start as fresh empty instances, so a new object has
    ''' no Nothing collections, though the setters can still assign Nothing later.
    ''' </summary>
    Public Class LeaveSettings
        Public Property Approvers As List(Of LeaveApproverArgs) = New List(Of LeaveApproverArgs)()
        Public Property LeaveTypes As List(Of LeaveTypeArgs) = New List(Of LeaveTypeArgs)()
        Public Property Calendar As CalendarSettings = New CalendarSettings()
    End Class

    Public Class UserLeaveSettings
        Public Property Approvers As List(Of Long) = New List(Of Long)()
        ''' <summary>
        ''' Has no initializer, so it is Nothing until set, unlike the surrounding lists and
        ''' Calendar.
        ''' </summary>
        Public Property ApprovedUsers As String
        Public Property NotifyUsers As List(Of NotifyUsersArgs) = New List(Of NotifyUsersArgs)()
        Public Property LeaveTypes As List(Of LeaveTypeArgs) = New List(Of LeaveTypeArgs)()
        Public Property Calendar As CalendarSettings = New CalendarSettings()
    End Class

    Public Class CalendarSettings
        Public OfficeStartTime As String
        ''' <summary>
        ''' Holds weekday names that Weekdays leaves out of working-day counts.
        ''' </summary>
        Public Property NonWorkingDays As String()
        Public IsViewDepartmentLeaveOnly As Boolean
        Public DeleteLeave As Short
        ''' <summary>
        ''' HolidayDate is parsed with Func.ConvertDateString when days are counted.
        ''' </summary>
        Public Holidays As List(Of HolidaysArgs) = New List(Of HolidaysArgs)()
    End Class

    Public Class LeaveTypeArgs
        Public Id As Long
        Public Name As String
        ''' <summary>
        ''' Color starts as an empty string rather than Nothing, and RemoteServerID explicitly
        ''' starts at zero.
        ''' </summary>
        Public Color As String = String.Empty
        Public IsDefault As Boolean
        Public RemoteServerID As Long = 0
    End Class

    Public Class HolidaysArgs
        Public HolidayDate As String
        Public Name As String
        Public IsEveryYear As Boolean
    End Class

    Public Class LeaveApproverArgs
        Public ApproverID As Long
        Public UserID As Long
        ''' <summary>
        ''' Users and NotifyUsers start as empty strings, while ModifiedDate has no initializer and
        ''' stays Nothing until set.
        ''' </summary>
        Public Users As String = String.Empty
        Public NotifyUsers As String = String.Empty
        Public IsDefault As Boolean
        Public ModifiedDate As String
    End Class

    Public Class NotifyUsersArgs
        Public ID As Long
        ''' <summary>
        ''' Users has no initializer and is Nothing by default, unlike AppliedApprovers, which
        ''' starts as an empty list of Long IDs.
        ''' </summary>
        Public Users As String
        Public ReminderType As Short
        Public AppliedApprovers As List(Of Long) = New List(Of Long)()
    End Class

End Namespace
