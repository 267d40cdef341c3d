' Short plugin names as plain strings. Several OUTPUT_ constants drop the prefix in their value:
' OUTPUT_TASK is "Task", OUTPUT_DRIVE "Drive", OUTPUT_REPORT "Report" and OUTPUT_OBO "Obo", while
' OUTPUT_WALL, OUTPUT_DESK and OUTPUT_TIME keep "Output".
Namespace BELREDOR.Plugin
Public Class PluginNames
    Public Const USER As String = "User"
    Public Const MAIL As String = "Mail"
    Public Const ANNOUNCEMENT As String = "Announcement"
    Public Const NOTES As String = "Notes"
    Public Const REMINDER As String = "Reminder"
    Public Const CALENDAR As String = "Calendar"
    Public Const LEAVE_ADMIN As String = "LeaveAdmin"
    Public Const OUTPUT_WALL As String = "OutputWall"
    Public Const OUTPUT_DESK As String = "OutputDesk"
    Public Const OUTPUT_TIME As String = "OutputTime"
    Public Const OUTPUT_TASK As String = "Task"
    Public Const OUTPUT_DRIVE As String = "Drive"
    Public Const OUTPUT_REPORT As String = "Report"
    Public Const OUTPUT_OBO As String = "Obo"
    Public Const INFORMATION As String = "Information"
    Public Const SETTINGS As String = "Settings"
    Public Const MEETING As String = "Meeting"
    Public Const POLL As String = "Poll"
    Public Const WORKFLOW As String = "Workflow"
End Class
End Namespace
