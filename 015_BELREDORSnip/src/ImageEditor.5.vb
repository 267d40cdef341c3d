' Holds the designer-side part of the image editor form: per-instance state fields, a Win32 import
' that loads a cursor from a file, and disposal that frees designer components before the base
' form cleans up.
Imports BELREDOR.Common
Imports BELREDOR.Common.Imaging
Imports BELREDOR.Common.ProjectGeneral
Imports BELREDOR.Common.Script
Imports BELREDOR.Common.Snip
Imports BELREDOR.Plugin
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ImageEditor
    Inherits frmBorder

    'Required by the Windows Form Designer

    Public UserNote As String

    Private _hasUnsavedChanges As Boolean
    Private ResizeWidth As Integer
    Private ResizeHeight As Integer

    ''' <summary>
    ''' The user32 function returns a cursor handle, or IntPtr.Zero when the file cannot be loaded.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="LoadCursorFromFile")> _
    Private Shared Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
    End Function

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally ensures the base form still disposes even if releasing components throws.
        Try
            ' Components are released only on explicit disposal, not during finalization, and only
            ' if the designer created the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
