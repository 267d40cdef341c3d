' Service-side counterpart of MainModule: Init stores the service host and plugin ID in ModCommon
' before ModCommon.Init runs. GetDetails reports the plugin title as Name and the saved drive path
' as URL.
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Class ServiceModule
    Implements IDisplayModule

    Public Sub Init(pluginHost As IPluginServiceHost, pluginID As String) Implements IDisplayModule.Init
        Try
            ModCommon.PLUGIN_SERVICE_HOST = pluginHost
            ModCommon.PLUGIN_ID = pluginID

            ModCommon.Init()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub Reset() Implements IDisplayModule.Reset

    End Sub

    Public Function GetDetails() As PluginDetails Implements IDisplayModule.GetDetails
        Dim tDetail As New PluginDetails

        ' Any failure is logged and the partly filled details are still returned, so a missing or
        ' unreadable config leaves URL unset.
        Try
            tDetail.Name = New DriveInformation().Title

            Dim tConfig = DriveConfigHelper.Load()
            If tConfig IsNot Nothing Then
                tDetail.URL = tConfig.DrivePath

            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return tDetail
    End Function
End Class
End Namespace
