Imports System.Reflection

''' <summary>
''' Turns on the protected DoubleBuffered property of controls that don't expose it, to stop
''' flicker on repaint.
''' </summary>
Public Module Moddoublebuffer

    Public Sub DoubleBuffered(ByVal ctrl As Control)
        GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(ctrl, True, Nothing)
    End Sub

    ''' <summary> The control and every control inside it, at any depth. </summary>
    Public Sub DoubleBufferedToAllControls(ByVal ctrl As Control)
        DoubleBuffered(ctrl)
        For Each c As Control In ctrl.Controls
            DoubleBufferedToAllControls(c)
        Next
    End Sub

End Module
