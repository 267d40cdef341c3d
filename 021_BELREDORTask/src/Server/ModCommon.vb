' Server side globals of the task plug-in that ServiceModule and PluginActions use.
Module ModCommon
    Public PLUGIN_SERVICE_HOST As IPluginServiceHost
    Public PLUGIN_ID As String

    ''' <summary>Keeps the delete-closed-tasks setting in the plug-in's TaskConfig.xml beside the assembly.</summary>
    Public Sub Init()
        TaskConfigHelper.Init(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ModCommon).Assembly.Location), "TaskConfig.xml"))
    End Sub

    ''' <summary>Sends the plug-in's details (name, URL, granted users) to every user after it is enabled or disabled.</summary>
    Public Sub UpdatePluginToAll()
        ' IPluginServiceHost names no such member yet; the server host's public UpdatePluginToAll is called late bound.
        If PLUGIN_SERVICE_HOST Is Nothing Then Return
        CObj(PLUGIN_SERVICE_HOST).UpdatePluginToAll(PLUGIN_ID)
    End Sub
End Module

''' <summary>The users the plug-in is granted to when its user type is "S" (table om_task_user).</summary>
Public Class OTUser
    Public Function GetUserList() As Long()
        Return (From r As DataRow In OTDB.Select("select om_user_id from om_task_user").Rows Select CLng(r("om_user_id"))).ToArray()
    End Function
End Class
