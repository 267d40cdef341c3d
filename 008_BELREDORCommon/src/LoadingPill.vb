''' <summary>
''' Draws a rounded status badge with a spinning arc beside one line of text, and keeps the badge
''' sized to its text and positioned inside its parent. Changes to the text or to scaling run
''' FitToText, which resizes the badge and then calls PlaceInHost. The parent's SizeChanged event is
''' hooked in OnParentChanged and unhooked on re-parenting and in Dispose, so the badge is
''' repositioned whenever the parent is resized. Showing the badge starts a timer whose Tick
''' advances _angle and repaints only the ring, and hiding it stops the timer. Placement and EdgeGap
''' set the vertical position, and every placement centers the badge horizontally.
''' </summary>
Public Class LoadingPill
    Inherits Control

    Public Enum PillPlacement
        BottomCenter
        Center
        TopCenter
    End Enum

    Public Const PILL_HEIGHT As Integer = 32
    Private Const RING_SIZE As Integer = 14
    Private Const RING_WIDTH As Single = 2.0F
    Private Const ARC_SWEEP As Single = 90.0F
    Private Const PAD_LEFT As Integer = 12
    Private Const PAD_RIGHT As Integer = 16
    Private Const RING_GAP As Integer = 8
    Private Const BOTTOM_GAP As Integer = 16
    ''' <summary>
    ''' Together with DEGREES_PER_FRAME this gives 360 / 14.4 = 25 frames per turn, so one full turn
    ''' takes 25 × 40 ms = 1000 ms.
    ''' </summary>
    Private Const FRAME_MS As Integer = 40
    Private Const DEGREES_PER_FRAME As Single = 14.4F
    Private Const MEASURE_FLAGS As TextFormatFlags =
        TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding

    Private WithEvents _timer As Timer
    ''' <summary>
    ''' GDI+ arc angles run clockwise from the positive x-axis, so a start angle of -90 puts the
    ''' arc's leading end at twelve o'clock before the first tick.
    ''' </summary>
    Private _angle As Single = -90.0F
    Private _host As Control
    Private _placement As PillPlacement = PillPlacement.BottomCenter
    ''' <summary>
    ''' This is the distance from the top or bottom edge of the host, and the Center placement
    ''' ignores it.
    ''' </summary>
    Private _edgeGap As Integer = BOTTOM_GAP

    Public Sub New()
        Me.SetStyle(ControlStyles.UserPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.SupportsTransparentBackColor Or
                    ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.Selectable, False)
        Me.BackColor = Color.Transparent
        Me.TabStop = False

        _timer = New Timer()
        _timer.Interval = FRAME_MS

        ' The parent is still unset here, so this call only sizes the badge for empty text and
        ' skips placement.
        FitToText()
    End Sub

    Public Property Placement As PillPlacement
        Get
            Return _placement
        End Get
        Set(value As PillPlacement)
            If _placement <> value Then
                _placement = value
                PlaceInHost()
            End If
        End Set
    End Property

    Public Property EdgeGap As Integer
        Get
            Return _edgeGap
        End Get
        Set(value As Integer)
            If value < 0 Then value = 0
            If _edgeGap <> value Then
                _edgeGap = value
                PlaceInHost()
            End If
        End Set
    End Property

    Public Sub ApplyTheme()
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        FitToText()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The base scaling is not called, so under auto-scaling the size still comes only from the
    ''' text measurement and the fixed constants.
    ''' </summary>
    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        FitToText()
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        ' The old parent is unhooked before _host is replaced, so a former parent's resize cannot
        ' move the badge.
        If _host IsNot Nothing Then
            RemoveHandler _host.SizeChanged, AddressOf OnHostSizeChanged
        End If
        _host = Me.Parent
        If _host IsNot Nothing Then
            AddHandler _host.SizeChanged, AddressOf OnHostSizeChanged
        End If
        PlaceInHost()
    End Sub

    Private Sub OnHostSizeChanged(sender As Object, e As EventArgs)
        PlaceInHost()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' This guard covers a visibility change that arrives before the constructor creates the
        ' timer or after Dispose clears it.
        If _timer Is Nothing Then Return

        If Me.Visible Then
            PlaceInHost()
            If Not _timer.Enabled Then _timer.Start()
        Else
            _timer.Stop()
        End If
    End Sub

    Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        ' After the first tick _angle is -75.6, and Mod keeps the value inside ±360.
        _angle = (_angle + DEGREES_PER_FRAME) Mod 360.0F
        ' The ring is inflated by 2 px so the round caps and anti-aliased edges are repainted,
        ' while the pill and the text are not.
        Me.Invalidate(Rectangle.Inflate(Rectangle.Round(RingBounds()), 2, 2))
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H84 Then ' WM_NCHITTEST
            ' Because of this, the control never receives mouse input, and clicks fall to the
            ' window beneath it.
            m.Result = New IntPtr(-1) ' HTTRANSPARENT: mouse-transparent end to end
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    Private Sub FitToText()
        Try
            ' A null Text is measured as empty, which gives a width of 12 + 14 + 8 + 0 + 16 = 50;
            ' a text 100 px wide gives a badge of 150 × 32.
            Dim textWidth As Integer = TextRenderer.MeasureText(
                If(Me.Text, String.Empty), CommonCardStyle.RowFont, Size.Empty, MEASURE_FLAGS).Width
            Me.Size = New Size(PAD_LEFT + RING_SIZE + RING_GAP + textWidth + PAD_RIGHT, PILL_HEIGHT)
            PlaceInHost()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PlaceInHost()
        Try
            If _host Is Nothing Then Return
            Dim rect As Rectangle = _host.DisplayRectangle
            ' Centered horizontally; vertically at the bottom, the center or the top of the host.
            Dim y As Integer
            Select Case _placement
                Case PillPlacement.Center
                    ' For example, a host 400 px tall gives 184 for a 32 px badge, and Max keeps
                    ' the badge at the top when the host is shorter than the badge.
                    y = rect.Top + Math.Max(0, (rect.Height - Me.Height) \ 2)
                Case PillPlacement.TopCenter
                    ' This position is not clamped, so a gap larger than the host pushes the badge
                    ' below the visible area.
                    y = rect.Top + _edgeGap
                Case Else
                    ' With a bottom at 400 the badge's top is 400 − 32 − 16 = 352, and Max keeps
                    ' it from rising above rect.Top.
                    y = Math.Max(rect.Top, rect.Bottom - Me.Height - _edgeGap)
            End Select
            Me.Location = New Point(rect.Left + Math.Max(0, (rect.Width - Me.Width) \ 2), y)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function RingBounds() As RectangleF
        ' The rectangle is shrunk by half the pen width so a 2 px stroke stays inside the 14 px
        ' square: y = (32 − 1 − 14) / 2 = 8.5, which gives (13, 9.5, 12, 12).
        Dim inset As Single = RING_WIDTH / 2.0F
        Dim y As Single = (Me.Height - 1 - RING_SIZE) / 2.0F
        Return New RectangleF(PAD_LEFT + inset, y + inset, RING_SIZE - 2 * inset, RING_SIZE - 2 * inset)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            Dim g As Graphics = e.Graphics
            ' Below this size the inset pill path would have a zero or negative extent.
            If Me.Width <= 2 OrElse Me.Height <= 2 Then Return

            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' The pill: card fill and border, inset half a pixel so the border stroke lands on the control edge.
            Using path As Drawing2D.GraphicsPath = CommonCardStyle.PillPath(
                    New RectangleF(0.5F, 0.5F, Me.Width - 1.5F, Me.Height - 1.5F))
                Using fill As New SolidBrush(CommonCardStyle.CardBackColor)
                    g.FillPath(fill, path)
                End Using
                Using stroke As New Pen(CommonCardStyle.CardBorderColor, 1.0F)
                    g.DrawPath(stroke, path)
                End Using
            End Using

            ' Muted full track and accent arc; _angle spins the arc each tick.
            Dim ring As RectangleF = RingBounds()
            Using track As New Pen(CommonCardStyle.TrackColor, RING_WIDTH)
                g.DrawEllipse(track, ring)
            End Using
            Using arc As New Pen(Template.SELECT_BLUE_COLOR, RING_WIDTH)
                arc.StartCap = Drawing2D.LineCap.Round
                arc.EndCap = Drawing2D.LineCap.Round
                g.DrawArc(arc, ring, _angle, ARC_SWEEP)
            End Using

            ' Smoothing is reset because the following text is drawn with TextRenderer.
            g.SmoothingMode = Drawing2D.SmoothingMode.Default
            Dim textLeft As Integer = PAD_LEFT + RING_SIZE + RING_GAP
            ' The text box starts right after the ring and its gap, and EndEllipsis trims any text
            ' longer than the box.
            TextRenderer.DrawText(g, Me.Text, CommonCardStyle.RowFont,
                New Rectangle(textLeft, 0, Me.Width - textLeft - PAD_RIGHT + 2, Me.Height - 1),
                CommonCardStyle.FigureColor, Color.Transparent,
                TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
                TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        Catch ex As Exception
            ' A painting failure is passed to Func.LogData and not rethrown, so one bad frame does
            ' not stop the animation.
            Func.LogData(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _timer IsNot Nothing Then
                _timer.Stop()
                _timer.Dispose()
                _timer = Nothing
            End If
            If _host IsNot Nothing Then
                RemoveHandler _host.SizeChanged, AddressOf OnHostSizeChanged
                _host = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
