' Web browser control whose constructor enables user painting, double buffering, resize redraw and
' transparent back colors.
Imports System.Windows.Forms
Public Class WebBrowserEx
    Inherits WebBrowser
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or _
            ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or _
            ControlStyles.UserPaint, True)
    End Sub
End Class
