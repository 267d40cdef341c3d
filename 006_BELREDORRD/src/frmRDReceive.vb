''' <summary>The window that shows a remote desktop: the latest desktop frame of the user it views (through the call
''' session); labelmax is "Max" while it is maximised, when frmRDResize neither moves nor resizes it.</summary>
Public Class frmRDReceive
    Inherits frmRDResize

    Public Shared labelmax As String = String.Empty
    Private ReadOnly _session As BearWare.TeamTalkBase, _userID As Integer
    Private _desktop As Bitmap

    Public Sub New(Optional session As BearWare.TeamTalkBase = Nothing, Optional userID As Integer = 0)
        _session = session
        _userID = userID
        If session IsNot Nothing Then AddHandler session.OnUserDesktopWindow, AddressOf OnUserDesktopWindow
    End Sub

    Private Sub OnUserDesktopWindow(nUserID As Integer, nStreamID As Integer)
        If nUserID <> _userID Then Return
        Dim w = _session.AcquireUserDesktopWindow(nUserID)
        If w.nFrameBufferSize = 0 Then Return
        Using frame As New Bitmap(w.nWidth, w.nHeight, w.nBytesPerLine, Imaging.PixelFormat.Format32bppRgb, w.frameBuffer)
            _desktop?.Dispose()
            _desktop = New Bitmap(frame)
        End Using
        _session.ReleaseUserDesktopWindow(w)
        Invalidate()
    End Sub

    Private Sub frmRDReceive_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If _desktop IsNot Nothing Then e.Graphics.DrawImage(_desktop, ClientRectangle)
    End Sub

    Private Sub frmRDReceive_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _session IsNot Nothing Then RemoveHandler _session.OnUserDesktopWindow, AddressOf OnUserDesktopWindow
    End Sub

    Private Sub frmRDReceive_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        labelmax = If(WindowState = FormWindowState.Maximized, "Max", String.Empty)
    End Sub
End Class
