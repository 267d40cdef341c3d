''' <summary>
''' Field sets for a leave task: LimitedLeaveArgs holds the id, name, duration, creator and dates
''' kept as strings. LimitedLeaveDetailArgs adds status, assignee and audit fields.
''' </summary>
Public Class LimitedLeaveArgs

    Public task_id As Long
    Public name As String
    Public duration As Long
    Public start_date As String
    Public finish_date As String
    Public created_by As Long

End Class

''' <summary>
''' Inherits every base field, so a detail instance can be passed wherever LimitedLeaveArgs is
''' expected.
''' </summary>
Public Class LimitedLeaveDetailArgs
    Inherits LimitedLeaveArgs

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

End Class
