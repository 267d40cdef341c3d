Imports BELREDOR.Plugin
Imports BELREDOR.Reminders.Utility


Imports BELREDOR.Plugin.Utility

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmReminder
    Inherits BELREDOR.Plugin.List

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base form's Dispose run even if releasing the component list
        ' throws, so the window handle and inherited resources are still freed.
        Try
            ' Managed components are released only on an explicit Dispose. When disposing is
            ' False the call comes from finalization, where other managed objects may already
            ' have been collected.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

End Class
