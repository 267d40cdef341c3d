Partial Public Class Func
    ''' <summary>The running program's file name without extension; GetSetting/SaveSetting of the plug-ins use it as application name.</summary>
    Public Shared Function GetExeName() As String
        Return IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
    End Function
End Class
