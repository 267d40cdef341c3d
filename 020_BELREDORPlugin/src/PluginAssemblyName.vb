' Assembly names of the plugin modules; each type name in PluginDetailClassNames begins with the
' matching value here, such as BELREDOR.Obo.
Namespace BELREDOR.Plugin
Public Class PluginAssemblyName
    Public Const TASK As String = "BELREDOR.Task"
    Public Const REMINDER As String = "BELREDOR.Reminders"
    Public Const DRIVE As String = "BELREDOR.Drive"
    Public Const LEAVE_ADMIN As String = "BELREDOR.Leave.Admin"
    Public Const NOTES As String = "BELREDOR.Notes"
    Public Const REPORT As String = "BELREDOR.Report"
    Public Const MAIL As String = "BELREDOR.Mail"
    Public Const OBO As String = "BELREDOR.Obo"
    Public Const DESK As String = "BELREDOR.Desk"
End Class
End Namespace
