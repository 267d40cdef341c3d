Public Class RemoteDesktopSettings

    Public Shared PLUGIN_HOST As BELREDOR.Plugin.IPluginHost

    ''' <summary>
    ''' Must run before any SettingsOptions call, since those read ModRD.OMDB. A failure is only
    ''' logged and can leave PLUGIN_HOST set without a repository.
    ''' </summary>
    Public Shared Sub Init(ByVal pluginHost As BELREDOR.Plugin.IPluginHost, ByVal dbPath As String, ByVal temppath As String)
        Try
            RemoteDesktopSettings.PLUGIN_HOST = pluginHost

            ModRD.OMDB = New OMDB.OMRepository(dbPath)
            ModRD.TEMP_PATH = temppath


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
