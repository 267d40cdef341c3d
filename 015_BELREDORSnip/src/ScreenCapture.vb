''' <summary>Copies part of the screen (GrabScreen's region) into a bitmap.</summary>
Public Class ScreenCapture
    ''' <summary>rect is in the coordinates of a form whose top-left corner is at screen (left, top).</summary>
    Public Function CaptureDeskTopRectangle(ByVal rect As Rectangle, ByVal left As Integer, ByVal top As Integer) As Bitmap
        Dim bmp As New Bitmap(rect.Width, rect.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(rect.X + left, rect.Y + top, 0, 0, rect.Size)
        End Using
        Return bmp
    End Function
End Class
