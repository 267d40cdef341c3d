' Handles enable and disable actions from the host. Both first push the plugin update through
' ModCommon.UpdatePluginToAll. Enabling then opens the modal DriveConfig dialog only if no drive
' path is saved, and disposes it afterwards. Unlike ConfigModule, no event is raised once the
' dialog closes.
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Class PluginActions
    Implements IPluginAction

    Public Sub EnablePlugin() Implements IPluginAction.EnablePlugin
        Try
            ModCommon.UpdatePluginToAll()
            Dim DrivePath = DriveConfigHelper.GetDrivePath()
            If String.IsNullOrEmpty(DrivePath) = True Then
                Dim frm As New DriveConfig
                frm.StartPosition = FormStartPosition.CenterParent
                frm.ShowInTaskbar = False
                frm.ShowDialog()
                frm.Dispose()
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub DisablePlugin() Implements IPluginAction.DisablePlugin
        Try
            ModCommon.UpdatePluginToAll()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
End Namespace
