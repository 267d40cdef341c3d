Namespace BELREDOR.Plugin
''' <summary>
''' Each value is a namespace-qualified type name except INFORMATION, which is bare, so matching
''' code must accept both forms.
''' </summary>
Public Class PluginListClassNames
    Public Const INFORMATION As String = "Information"
    Public Const OUTPUT_DESK As String = "OM.Desk.Main"
    Public Const OUTPUT_TIME As String = "OM.OutputTime.Main"
    Public Const OUTPUT_TASK As String = "OM.Task.TaskList"
    Public Const NOTES As String = "OM.Notes.frmNotes"
    Public Const MAIL As String = "OM.Mail.frmMail"
    Public Const REMINDER As String = "OM.Reminders.frmReminder"
    Public Const OUTPUT_DRIVE As String = "OM.Drive.DriveFilesList"
    Public Const OUTPUT_REPORT As String = "OM.Report.TempList"
    Public Const OUTPUT_OBO As String = "OM.Obo.TempList"
End Class
End Namespace
