Imports System.Threading
Imports BELREDOR
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.File
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even when disposing the component container
        ' throws, so the form's own handles are still released.
        Try
            ' components stays Nothing when the designer added no components. When disposing is
            ' False the call comes from the finalizer, and managed objects must not be touched
            ' then.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

#Region "Declaration"
#End Region

End Class
