' Bridges the host's configuration calls to the drive settings dialog. Enabling refreshes the
' plugin for all through ModCommon and opens the dialog only when no drive path is stored. Opening
' the config always shows the dialog. After each dialog closes, the stored path is read again, and
' OnDisablePlugin is raised if it is still empty.
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Class ConfigModule
    Implements IConfigModule
    Public Sub EnablePlugin() Implements IConfigModule.EnablePlugin
        Try
            ModCommon.UpdatePluginToAll()
            Dim DrivePath = DriveConfigHelper.GetDrivePath()
            If String.IsNullOrEmpty(DrivePath) = True Then
                ShowConfigScreen()
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub OpenConfig() Implements IConfigModule.OpenConfig
        Try
            ShowConfigScreen()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub DisablePlugin() Implements IConfigModule.DisablePlugin

    End Sub

    Public Event OnEnablePlugin As IConfigModule.OnEnablePluginEventHandler Implements IConfigModule.OnEnablePlugin
    Public Event OnDisablePlugin As IConfigModule.OnDisablePluginEventHandler Implements IConfigModule.OnDisablePlugin
    Private Sub RaiseOnEnablePlugin()
        RaiseEvent OnEnablePlugin(Me)
    End Sub

    Private Sub RaiseOnDisablePlugin()
        ' The path is re-read from the file rather than taken from the dialog, so only a non-empty
        ' saved path prevents the event.
        If String.IsNullOrEmpty(DriveConfigHelper.GetDrivePath()) = True Then
            RaiseEvent OnDisablePlugin(Me)
        End If
    End Sub

    Private Sub ShowConfigScreen()
        Try
            Dim frm As New DriveConfig
            frm.StartPosition = FormStartPosition.CenterParent
            frm.ShowInTaskbar = False
            frm.ShowDialog()
            ' The form is disposed explicitly because ShowDialog does not dispose a modal form
            ' when it closes.
            frm.Dispose()

            RaiseOnDisablePlugin()

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
End Namespace
