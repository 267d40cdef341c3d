Namespace BELREDOR.Plugin
''' <summary>
''' Type names of module classes. MEETING lives under OM.Reminders, the same prefix as
''' PluginAssemblyName.REMINDER.
''' </summary>
Public Class PluginModuleClassNames
    Public Const DESK As String = "OM.Desk.DeskModule"
    Public Const OUTPUT_TIME As String = "OM.OutputTime.OutputTimeModule"
    Public Const TASK As String = "OM.Task.TaskModule"
    Public Const MEETING As String = "OM.Reminders.ReminderModule"
    Public Const DRIVE As String = "OM.Drive.DriveFilesModule"
    Public Const MAIL As String = "OM.Mail.MailModule"
    Public Const REPORT As String = "OM.Report.ReportModule"
    Public Const WORKFLOW As String = "OM.Workflow.WorkflowModule"
    Public Const OBO As String = "OM.Obo.OboModule"

End Class
End Namespace
