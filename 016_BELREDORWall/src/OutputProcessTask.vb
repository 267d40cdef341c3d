''' <summary>One step of the deployment queue (DownloadModule.DoTask): its status text and the step with its arguments.</summary>
Public Class OutputProcessTask
    Public Property StatusMessage As String
    Public Property OutputTask As OutputProcessTaskDelegate
    Public Property Arg1 As String
    Public Property Arg2 As String
    Public Property Arg3 As String
End Class
