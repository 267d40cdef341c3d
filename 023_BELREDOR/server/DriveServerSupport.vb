' What the server side of 023 calls and no file of the first commit holds, written from its callers
' (MainModule, ServiceModule, ConfigModule, PluginActions).
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Module ModCommon
    Public PLUGIN_HOST As IPluginHost
    Public PLUGIN_SERVICE_HOST As IPluginServiceHost
    Public PLUGIN_ID As String

    ''' <summary>Finds drive.cfg beside this assembly.</summary>
    Public Sub Init()
        DriveConfigHelper.Init()
    End Sub

    ''' <summary>Has every client fetch the plug-in list again (IPluginHost names no such member; called late bound, as 014 and 016 do).</summary>
    Public Sub UpdatePluginToAll()
        If PLUGIN_HOST IsNot Nothing Then CObj(PLUGIN_HOST).UpdatePluginToAll(PLUGIN_ID)
    End Sub
End Module

''' <summary>The drive's settings dialog: the folder the server keeps the drive files in (drive.cfg).</summary>
Public Class DriveConfig
    Inherits Configuration

    Private ReadOnly txtDrivePath As New TextBox With {.Left = 12, .Top = 32, .Width = 300}
    Private WithEvents btnBrowse As New Button With {.Left = 318, .Top = 30, .Width = 70, .Text = "Browse"}
    Private WithEvents btnSave As New Button With {.Left = 318, .Top = 64, .Width = 70, .Text = "Save"}

    Public Sub New()
        Text = New DriveInformation().Title
        ClientSize = New Size(400, 100)
        Controls.AddRange({New Label With {.Left = 12, .Top = 10, .AutoSize = True, .Text = "Drive path"}, txtDrivePath, btnBrowse, btnSave})
        txtDrivePath.Text = DriveConfigHelper.GetDrivePath()
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using dlg As New FolderBrowserDialog With {.SelectedPath = txtDrivePath.Text}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtDrivePath.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        DriveConfigHelper.Save(New DriveConfigArgs With {.DrivePath = txtDrivePath.Text.Trim()})
        Close()
    End Sub
End Class
End Namespace
