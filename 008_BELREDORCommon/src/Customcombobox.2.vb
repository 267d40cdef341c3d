' After each native paint, outlines the ComboBox with a one-pixel Template.CONTROL_BG_COLOR frame
' drawn over its outermost pixels.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Public Class Customcombobox
    Inherits ComboBox
    Private Const WM_PAINT As Integer = &HF
    Sub New()
        MyBase.New()
    End Sub
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        MyBase.WndProc(m)

        ' Drawing only after MyBase.WndProc returns keeps the frame above the native rendering.
        If m.Msg = WM_PAINT Then
            Dim g As Graphics = Graphics.FromHwnd(Me.Handle)
            Dim p As New Pen(Template.CONTROL_BG_COLOR)
            Dim b As New SolidBrush(Template.BACKGROUND_COLOR) ' BG Brush
            ' DrawRectangle covers width plus one pixel, so subtracting one keeps the right and
            ' bottom edges visible.
            g.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
            b.Dispose()
            p.Dispose()
            g.Dispose()

        End If


    End Sub
End Class
