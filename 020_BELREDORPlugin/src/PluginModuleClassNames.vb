Namespace BELREDOR.Plugin
''' <summary>
''' Type names of module classes. MEETING lives under BELREDOR.Reminders, the same prefix as
''' PluginAssemblyName.REMINDER.
''' </summary>
Public Class PluginModuleClassNames
    Public Const DESK As String = "BELREDOR.Desk.DeskModule"
    Public Const OUTPUT_TIME As String = "BELREDOR.OutputTime.OutputTimeModule"
    Public Const TASK As String = "BELREDOR.Task.TaskModule"
    Public Const MEETING As String = "BELREDOR.Reminders.ReminderModule"
    Public Const DRIVE As String = "BELREDOR.Drive.DriveFilesModule"
    Public Const MAIL As String = "BELREDOR.Mail.MailModule"
    Public Const REPORT As String = "BELREDOR.Report.ReportModule"
    Public Const WORKFLOW As String = "BELREDOR.Workflow.WorkflowModule"
    Public Const OBO As String = "BELREDOR.Obo.OboModule"

End Class
End Namespace
