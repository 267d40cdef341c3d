' Fully qualified type names of list classes, whose constant names all also appear in PluginNames.
' INFORMATION is the bare word "Information" with no namespace, and OUTPUT_REPORT and OUTPUT_OBO
' share the class name TempList in different namespaces.
Namespace BELREDOR.Plugin
Public Class PluginListClassNames
    Public Const INFORMATION As String = "Information"
    Public Const OUTPUT_DESK As String = "BELREDOR.Desk.Main"
    Public Const OUTPUT_TIME As String = "BELREDOR.OutputTime.Main"
    Public Const OUTPUT_TASK As String = "BELREDOR.Task.TaskList"
    Public Const NOTES As String = "BELREDOR.Notes.frmNotes"
    Public Const MAIL As String = "BELREDOR.Mail.frmMail"
    Public Const REMINDER As String = "BELREDOR.Reminders.frmReminder"
    Public Const OUTPUT_DRIVE As String = "BELREDOR.Drive.DriveFilesList"
    Public Const OUTPUT_REPORT As String = "BELREDOR.Report.TempList"
    Public Const OUTPUT_OBO As String = "BELREDOR.Obo.TempList"
End Class
End Namespace
