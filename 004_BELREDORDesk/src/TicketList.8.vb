' Designer half of the TicketList form: it releases designer-created components when the form is
' disposed, and declares the user32 functions ShowWindow and SetWindowPos for showing and
' positioning windows by handle.
Imports BELREDOR.Desk.Common
Imports BELREDOR.Common.Extension
Imports BELREDOR.Common.UI
Imports OM.Packet
Imports Newtonsoft.Json

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on explicit disposal, not when called from the
            ' finalizer.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so base form cleanup happens even if component disposal throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

#Region " API"
    Protected Overloads Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal flags As Integer) As Boolean
    ' Declare Function to SetWindowPos
    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Protected Overloads Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean

    End Function
#End Region




End Class
