''' <summary>Lets the user drag a control inside its parent, or resize it from its right and bottom edges.</summary>
Public Class ControlMoverOrResizer
    ''' <summary>True once the user has resized a control.</summary>
    Public Shared isresized As Boolean

    Private Const EDGE As Integer = 6
    Private Shared _grip As Point, _resizing As Boolean

    Public Shared Sub Init(ByVal ctrl As Control)
        AddHandler ctrl.MouseDown, Sub(s, e)
                                       _grip = e.Location
                                       _resizing = e.X >= ctrl.Width - EDGE OrElse e.Y >= ctrl.Height - EDGE
                                   End Sub
        AddHandler ctrl.MouseMove, Sub(s, e)
                                       If e.Button <> MouseButtons.Left Then Return
                                       If _resizing Then
                                           ctrl.Size = New Size(Math.Max(EDGE * 2, e.X), Math.Max(EDGE * 2, e.Y))
                                           isresized = True
                                       Else
                                           ctrl.Location = New Point(ctrl.Left + e.X - _grip.X, ctrl.Top + e.Y - _grip.Y)
                                       End If
                                   End Sub
    End Sub
End Class
