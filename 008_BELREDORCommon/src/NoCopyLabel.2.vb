Imports System.Windows.Forms

Public Class NoCopyLabel
    Inherits Label

    ' Windows message to prevent default copy action
    Private Const WM_LBUTTONDBLCLK As Integer = &H203

    ''' <summary>
    ''' Left double-clicks never reach the base label, so its double-click handling and DoubleClick
    ''' event do not occur.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg <> WM_LBUTTONDBLCLK Then
            MyBase.WndProc(m)
        End If
    End Sub
End Class
