Imports System.Windows.Forms
Public Class PanelEx
    Inherits Panel

    ''' <summary>
    ''' Painting happens only in WM_PAINT, into an off-screen buffer, with no separate background
    ''' erase.
    ''' </summary>
    Public Sub New() 'reduce flicker
        Me.DoubleBuffered = True
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

End Class
