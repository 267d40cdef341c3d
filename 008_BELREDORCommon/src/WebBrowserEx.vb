' A WebBrowser whose constructor asks for buffered, user-painted, resize-redrawn styles that
' support a transparent back color.
Imports System.Windows.Forms

Public Class WebBrowserEx
    Inherits WebBrowser

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or _
           ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint, True)
    End Sub

End Class
