Namespace BELREDOR.Plugin
''' <summary>
''' Each value starts with the matching PluginAssemblyName value followed by a type name.
''' </summary>
Public Class PluginDetailClassNames
    Public Const NOTES As String = "OM.Notes.frmAddNote"
    Public Const MAIL As String = "OM.Mail.frmMailCompose"
    Public Const DESK As String = "OM.Desk.TicketDetail"
    Public Const TASK As String = "OM.Task.TaskDetail"
    Public Const REMINDER As String = "OM.Reminders.AddMeeting"
    Public Const OBO As String = "OM.Obo.OboChat"
End Class
End Namespace
