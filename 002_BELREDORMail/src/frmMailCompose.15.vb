' Disposes the form's designer components and declares Win32 imports for a file's associated icon
' and for window data.
Imports System.Runtime.InteropServices
Imports OM.Chat.Emoticons
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports mshtml
Imports BELREDOR.User
Imports System.Threading


Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only when disposing is True, not during finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so base disposal happens even if releasing components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    <System.Runtime.InteropServices.DllImport("shell32.dll", CharSet:= CharSet.Auto)> _
    Public Shared Function ExtractAssociatedIcon(ByVal hInst As IntPtr, ByVal iconPath As System.Text.StringBuilder, ByRef index As Short) As IntPtr
    End Function

    ''' <summary>
    ''' Binds to the ANSI entry point; handle and result are 32-bit Integers.
    ''' </summary>
    Private Declare Ansi Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal Hwnd As Integer, ByVal nIndex As Integer) As Integer


End Class
