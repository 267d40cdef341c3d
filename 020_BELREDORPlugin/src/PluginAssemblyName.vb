Namespace BELREDOR.Plugin
''' <summary>
''' These also serve as the namespace prefixes of the class-name constants. LEAVE_ADMIN contains a
''' dot.
''' </summary>
Public Class PluginAssemblyName
    Public Const TASK As String = "OM.Task"
    Public Const REMINDER As String = "OM.Reminders"
    Public Const DRIVE As String = "OM.Drive"
    Public Const LEAVE_ADMIN As String = "OM.Leave.Admin"
    Public Const NOTES As String = "OM.Notes"
    Public Const REPORT As String = "OM.Report"
    Public Const MAIL As String = "OM.Mail"
    Public Const OBO As String = "OM.Obo"
    Public Const DESK As String = "OM.Desk"
End Class
End Namespace
