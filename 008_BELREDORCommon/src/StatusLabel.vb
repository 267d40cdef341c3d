' A label that shows itself for five seconds. StartStatusTimer makes it visible and starts a
' System.Timers.Timer, whose Elapsed event runs on a worker thread. ThreadStatusTimerElapsed posts
' StatusTimerElapsed to the UI thread with BeginInvoke, and that method stops and releases the
' timer and hides the label. A non-Nothing _statusTimer marks a run in progress, so further starts
' are ignored until it is cleared. The Paint handler draws a rounded background and the text in
' Template colors.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Public Class StatusLabel
    Inherits Label

    Private _statusTimer As Timers.Timer

    Private Sub StatusLabel_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            '' Draw and fill our rectangle
            Me.BackColor = Template.BACKGROUND_COLOR
            ' A transparent ForeColor hides the base label's own text rendering; the text is drawn
            ' again below with PLUGIN_FORE_COLOR.
            Me.ForeColor = Color.Transparent
            ' The text is offset 5 pixels from the top-left corner.
            Dim theTextBounds As New RectangleF(5, 5, Me.Width, Me.Height)
            Dim backgroundBrush As New SolidBrush(Template.ROW_SEL_BG_COLOR)
            Dim foreBrush As New SolidBrush(Template.PLUGIN_FORE_COLOR)
            'Create our format object
            Dim format As New StringFormat()
            format.Alignment = StringAlignment.Near
            Dim someFont As New Font(Font.Name, Font.Size, FontStyle.Regular)
            'Create our outline pen in case we need it
            Using outlinePen As New Pen(Color.LightYellow, 1)
                GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width, Me.ClientRectangle.Height), backgroundBrush, 10)

                e.Graphics.DrawString(Text, Me.Font, foreBrush, theTextBounds, format)


            End Using

            backgroundBrush.Dispose()
            foreBrush.Dispose()
            format.Dispose()
            someFont.Dispose()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub StartStatusTimer()
        Try
            ' A timer already exists, so the label is mid-display and the current five-second run
            ' is left untouched.
            If _statusTimer Is Nothing = False Then Exit Sub

            ToggleSearchStatus(True)

            _statusTimer = New Timers.Timer()
            _statusTimer.Enabled = True
            _statusTimer.Interval = 5000 'Hide after 5 seconds
            AddHandler _statusTimer.Elapsed, AddressOf ThreadStatusTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub StopStatusTimer()
        Try
            If _statusTimer Is Nothing Then Exit Sub
            ' A disposed label is left alone, and the timer reference is kept.
            If Me.IsDisposed = True Then Exit Sub

            _statusTimer.Stop()
            _statusTimer.Enabled = False
            RemoveHandler _statusTimer.Elapsed, AddressOf ThreadStatusTimerElapsed
            _statusTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadStatusTimerElapsed()
        Try
            If Me.IsDisposed = True Then
                ' BeginInvoke cannot be used on a disposed control, so the timer is stopped and
                ' disposed here on the worker thread instead.
                Dim pendingTimer As Timers.Timer = _statusTimer
                If pendingTimer Is Nothing = False Then
                    pendingTimer.Stop()
                    pendingTimer.Dispose()
                End If
                Exit Sub
            End If
            ' The call is queued on the UI thread without waiting, so the timer thread never
            ' touches the control directly.
            Me.BeginInvoke(New MethodInvoker(Sub() StatusTimerElapsed()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub StatusTimerElapsed()
        Try
            ' The timer is released first, which clears _statusTimer so a later StartStatusTimer
            ' can begin a new run.
            StopStatusTimer()

            ToggleSearchStatus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ToggleSearchStatus(val As Boolean)
        Try
            Me.Visible = val
            ' Pending messages are processed so the visibility change is painted immediately.
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
