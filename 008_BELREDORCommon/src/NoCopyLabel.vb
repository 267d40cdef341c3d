' Left-button double-click messages never reach the base label; all other messages pass through.
Imports System.Windows.Forms
Public Class NoCopyLabel
    Inherits Label

    Private Const WM_LBUTTONDBLCLK As Integer = 515
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg <> WM_LBUTTONDBLCLK Then MyBase.WndProc(m)
    End Sub
End Class
