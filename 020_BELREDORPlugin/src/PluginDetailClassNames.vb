' Fully qualified type names of detail classes, each the matching PluginAssemblyName value plus a
' class name, e.g. BELREDOR.Obo plus OboChat.
Namespace BELREDOR.Plugin
Public Class PluginDetailClassNames
    Public Const NOTES As String = "BELREDOR.Notes.frmAddNote"
    Public Const MAIL As String = "BELREDOR.Mail.frmMailCompose"
    Public Const DESK As String = "BELREDOR.Desk.TicketDetail"
    Public Const TASK As String = "BELREDOR.Task.TaskDetail"
    Public Const REMINDER As String = "BELREDOR.Reminders.AddMeeting"
    Public Const OBO As String = "BELREDOR.Obo.OboChat"
End Class
End Namespace
