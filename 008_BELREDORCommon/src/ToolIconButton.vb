''' <summary>
''' Draws a round icon button whose glyphs are built from pen strokes rather than images. OnPaint
''' works out a background circle and a tone from Enabled, hover and IsOn, and builds a pen whose
''' width grows with GlyphSize. It then dispatches on Kind to a shared Draw routine, which maps
''' points from a 16-unit design grid into the centered glyph square. Interactive makes the control
''' mouse-transparent through WndProc while leaving Enabled unchanged. Shown remembers the last
''' visibility that was requested. Each property setter repaints the button only when its value
''' actually changes.
''' </summary>
Public Class ToolIconButton
    Inherits Control

    ' The line glyph a button draws.
    Public Enum IconKind
        Download
        Refresh
        Back
        Close
        Files
        Search
        ChevronDown
        ChevronUp
        Filter
        Print
        Trash
        Announcement
        GroupChat
        Poll
        Star
    End Enum

    Public Const BUTTON_SIZE As Integer = 28
    Private Const DEFAULT_GLYPH_SIZE As Integer = 15
    ''' <summary>
    ''' This stroke width applies at DEFAULT_GLYPH_SIZE, and OnPaint scales it proportionally; at
    ''' GlyphSize 20 the width is 1.4 × 20 / 15 ≈ 1.87.
    ''' </summary>
    Private Const DEFAULT_STROKE As Single = 1.4F

    Private _kind As IconKind = IconKind.Download
    Private _hover As Boolean = False
    Private _isOn As Boolean = False
    Private _shown As Boolean = True
    Private _interactive As Boolean = True
    ''' <summary>
    ''' The glyph square is centered in the control; with the defaults it is (28 − 15) \ 2 = 6 px in
    ''' from each edge.
    ''' </summary>
    Private _glyphSize As Integer = DEFAULT_GLYPH_SIZE

    Public Sub New()
        Me.Size = New Size(BUTTON_SIZE, BUTTON_SIZE)
        Me.Cursor = Cursors.Hand
        Me.TabStop = False
        Me.SetStyle(ControlStyles.UserPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.SupportsTransparentBackColor Or
                    ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.OptimizedDoubleBuffer, True)
        Me.BackColor = Color.Transparent
    End Sub

    Public Property Kind As IconKind
        Get
            Return _kind
        End Get
        Set(value As IconKind)
            If _kind <> value Then
                _kind = value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property GlyphSize As Integer
        Get
            Return _glyphSize
        End Get
        Set(value As Integer)
            ' Values below 8 are raised to 8 before the comparison, so asking for 5 after 8 is
            ' already set causes no repaint.
            If value < 8 Then value = 8
            If _glyphSize <> value Then
                _glyphSize = value
                Me.Invalidate()
            End If
        End Set
    End Property

    ' A toggle held on: keeps the selected circle and the accent glyph tone.
    Public Property IsOn As Boolean
        Get
            Return _isOn
        End Get
        Set(value As Boolean)
            If _isOn <> value Then
                _isOn = value
                Me.Invalidate()
            End If
        End Set
    End Property

    ' Tracks the requested visibility.
    Public ReadOnly Property Shown As Boolean
        Get
            Return _shown
        End Get
    End Property

    ''' <summary>
    ''' Visible reports False while an ancestor is hidden, whereas _shown keeps exactly the value
    ''' last passed here.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(value As Boolean)
        _shown = value
        MyBase.SetVisibleCore(value)
    End Sub

    Public Sub ApplyTheme()
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' The hand cursor needs the button to be both enabled and interactive; either one being
        ' false gives the default cursor.
        Me.Cursor = If(Me.Enabled AndAlso _interactive, Cursors.Hand, Cursors.Default)
        Me.Invalidate()
    End Sub

    ' Interactive = False is mouse-transparent: WM_NCHITTEST answers HTTRANSPARENT so input
    ' falls to whatever lies beneath, while Enabled stays True so the glyph keeps its resting tone.
    Public Property Interactive As Boolean
        Get
            Return _interactive
        End Get
        Set(value As Boolean)
            If _interactive <> value Then
                _interactive = value
                Me.Cursor = If(value AndAlso Me.Enabled, Cursors.Hand, Cursors.Default)
                ' Hover is cleared so a highlight drawn before the change does not stay after the
                ' button stops handling the mouse.
                _hover = False
                Me.Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H84 AndAlso Not _interactive Then ' WM_NCHITTEST
            m.Result = New IntPtr(-1) ' HTTRANSPARENT
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' A non-interactive button ignores hover, although MouseLeave below still clears hover in
        ' every case.
        If _interactive Then
            _hover = True
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            Dim g As Graphics = e.Graphics
            ' One pixel is taken off so the anti-aliased edge stays inside the control; a 28 × 28
            ' button gives a circle of 27 px at (0, 0).
            Dim diameter As Integer = Math.Min(Me.Width, Me.Height) - 1
            If diameter <= 0 Then Return
            Dim circle As New Rectangle((Me.Width - diameter) \ 2, (Me.Height - diameter) \ 2, diameter, diameter)

            ' The round hover / toggled-on circle.
            If Me.Enabled Then
                If _hover OrElse _isOn Then
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Using circleBrush As New SolidBrush(If(_isOn, CommonCardStyle.CardSelectedBackColor, CommonCardStyle.RowHoverBackColor))
                        g.FillEllipse(circleBrush, circle)
                    End Using
                    g.SmoothingMode = Drawing2D.SmoothingMode.Default
                End If
            End If

            ' The tone is chosen in this order: disabled gives RailColor, then on gives the
            ' accent, then hover gives the foreground, and otherwise CaptionColor is used.
            Dim toneColor As Color = If(Me.Enabled,
                If(_isOn, Template.SELECT_BLUE_COLOR, If(_hover, Template.FORE_COLOR, CommonCardStyle.CaptionColor)),
                CommonCardStyle.RailColor)

            Dim glyphRect As New Rectangle(
                (Me.Width - _glyphSize) \ 2, (Me.Height - _glyphSize) \ 2, _glyphSize, _glyphSize)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using pen As New Pen(toneColor, DEFAULT_STROKE * _glyphSize / DEFAULT_GLYPH_SIZE)
                ' Round caps and joins let the separately drawn segments of one glyph overlap
                ' smoothly where their endpoints meet.
                pen.StartCap = Drawing2D.LineCap.Round
                pen.EndCap = Drawing2D.LineCap.Round
                pen.LineJoin = Drawing2D.LineJoin.Round
                Select Case _kind
                    Case IconKind.Refresh
                        DrawRefresh(g, pen, glyphRect)
                    Case IconKind.Back
                        DrawBack(g, pen, glyphRect)
                    Case IconKind.Close
                        DrawClose(g, pen, glyphRect)
                    Case IconKind.Files
                        DrawFiles(g, pen, glyphRect)
                    Case IconKind.Search
                        DrawSearch(g, pen, glyphRect)
                    Case IconKind.ChevronDown
                        DrawChevron(g, pen, glyphRect, True)
                    Case IconKind.ChevronUp
                        DrawChevron(g, pen, glyphRect, False)
                    Case IconKind.Filter
                        DrawFilter(g, pen, glyphRect)
                    Case IconKind.Print
                        DrawPrint(g, pen, glyphRect)
                    Case IconKind.Trash
                        DrawTrash(g, pen, glyphRect)
                    Case IconKind.Announcement
                        DrawAnnouncement(g, pen, glyphRect)
                    Case IconKind.GroupChat
                        DrawGroupChat(g, pen, glyphRect)
                    Case IconKind.Poll
                        DrawPoll(g, pen, glyphRect)
                    Case IconKind.Star
                        DrawStar(g, pen, glyphRect)
                    ' This branch draws Download and also covers any value outside the listed
                    ' kinds.
                    Case Else
                        DrawDownload(g, pen, glyphRect)
                End Select
            End Using
            g.SmoothingMode = Drawing2D.SmoothingMode.Default
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ' Each glyph maps its geometry onto a virtual 16 x 16 design grid, scaled independently on
    ' each axis so the mark fills the glyph square.

    Private Shared Sub DrawDownload(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' Stem with a V-arrowhead and a tray beneath it.
        g.DrawLine(pen, ox + 8.0F * scaleX, oy + 2.0F * scaleY, ox + 8.0F * scaleX, oy + 10.0F * scaleY)
        ' Both arrowhead strokes meet at y 10.4, just below where the stem ends at 10, so the tip
        ' covers the stem's end.
        g.DrawLine(pen, ox + 5.0F * scaleX, oy + 7.4F * scaleY, ox + 8.0F * scaleX, oy + 10.4F * scaleY)
        g.DrawLine(pen, ox + 8.0F * scaleX, oy + 10.4F * scaleY, ox + 11.0F * scaleX, oy + 7.4F * scaleY)
        ' The tray is an open U: two 2-unit uprights joined by a base at y 13.4.
        g.DrawLine(pen, ox + 2.6F * scaleX, oy + 11.4F * scaleY, ox + 2.6F * scaleX, oy + 13.4F * scaleY)
        g.DrawLine(pen, ox + 2.6F * scaleX, oy + 13.4F * scaleY, ox + 13.4F * scaleX, oy + 13.4F * scaleY)
        g.DrawLine(pen, ox + 13.4F * scaleX, oy + 13.4F * scaleY, ox + 13.4F * scaleX, oy + 11.4F * scaleY)
    End Sub

    Private Shared Sub DrawBack(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' A shaft with an arrowhead pointing left.
        g.DrawLine(pen, ox + 13.0F * scaleX, oy + 8.0F * scaleY, ox + 3.4F * scaleX, oy + 8.0F * scaleY)
        ' The two head strokes run ±4.2 units on both axes from the tip at (3.4, 8), which makes
        ' them 45° diagonals in a square box.
        g.DrawLine(pen, ox + 7.6F * scaleX, oy + 3.8F * scaleY, ox + 3.4F * scaleX, oy + 8.0F * scaleY)
        g.DrawLine(pen, ox + 3.4F * scaleX, oy + 8.0F * scaleY, ox + 7.6F * scaleX, oy + 12.2F * scaleY)
    End Sub

    Private Shared Sub DrawClose(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' The two diagonals span the same 4.2–11.8 square and cross at the grid center (8, 8).
        g.DrawLine(pen, ox + 4.2F * scaleX, oy + 4.2F * scaleY, ox + 11.8F * scaleX, oy + 11.8F * scaleY)
        g.DrawLine(pen, ox + 11.8F * scaleX, oy + 4.2F * scaleY, ox + 4.2F * scaleX, oy + 11.8F * scaleY)
    End Sub

    Private Shared Sub DrawFiles(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' Page with a small folded corner.
        g.DrawLine(pen, ox + 9.6F * scaleX, oy + 2.4F * scaleY, ox + 4.0F * scaleX, oy + 2.4F * scaleY)
        g.DrawLine(pen, ox + 4.0F * scaleX, oy + 2.4F * scaleY, ox + 4.0F * scaleX, oy + 13.6F * scaleY)
        g.DrawLine(pen, ox + 4.0F * scaleX, oy + 13.6F * scaleY, ox + 12.0F * scaleX, oy + 13.6F * scaleY)
        g.DrawLine(pen, ox + 12.0F * scaleX, oy + 13.6F * scaleY, ox + 12.0F * scaleX, oy + 4.8F * scaleY)
        g.DrawLine(pen, ox + 9.6F * scaleX, oy + 2.4F * scaleY, ox + 12.0F * scaleX, oy + 4.8F * scaleY)
        g.DrawLine(pen, ox + 9.6F * scaleX, oy + 2.4F * scaleY, ox + 9.6F * scaleX, oy + 4.8F * scaleY)
        g.DrawLine(pen, ox + 9.6F * scaleX, oy + 4.8F * scaleY, ox + 12.0F * scaleX, oy + 4.8F * scaleY)
        ' The two short lines at y 8.4 and 10.8 stand for lines of text on the page.
        g.DrawLine(pen, ox + 6.2F * scaleX, oy + 8.4F * scaleY, ox + 9.8F * scaleX, oy + 8.4F * scaleY)
        g.DrawLine(pen, ox + 6.2F * scaleX, oy + 10.8F * scaleY, ox + 9.8F * scaleX, oy + 10.8F * scaleY)
    End Sub

    Private Shared Sub DrawRefresh(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        ' The ring is 10 units across and centered on (8, 8).
        Dim ring As New RectangleF(box.X + 3.0F * scaleX, box.Y + 3.0F * scaleY, 10.0F * scaleX, 10.0F * scaleY)
        ' The arc starts at 325° and ends at −35 + 300 = 265°, so the open gap spans the 60°
        ' between them.
        g.DrawArc(pen, ring, -35.0F, 300.0F) ' gap at the top-right
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' The two strokes form an L whose corner at (13.2, 5.4) sits beside the gap and acts as
        ' the arrowhead.
        g.DrawLine(pen, ox + 13.2F * scaleX, oy + 2.4F * scaleY, ox + 13.2F * scaleX, oy + 5.4F * scaleY)
        g.DrawLine(pen, ox + 13.2F * scaleX, oy + 5.4F * scaleY, ox + 10.2F * scaleX, oy + 5.4F * scaleY)
    End Sub

    Private Shared Sub DrawSearch(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        ' The lens has a diameter of 8.4 and is centered on (6.8, 6.8).
        g.DrawEllipse(pen, New RectangleF(box.X + 2.6F * scaleX, box.Y + 2.6F * scaleY, 8.4F * scaleX, 8.4F * scaleY))
        ' The lens edge crosses the diagonal near 9.8, so this handle starting at 10.6 leaves a
        ' small gap in front of the lens.
        g.DrawLine(pen, box.X + 10.6F * scaleX, box.Y + 10.6F * scaleY, box.X + 13.6F * scaleX, box.Y + 13.6F * scaleY)
    End Sub

    Private Shared Sub DrawChevron(g As Graphics, pen As Pen, box As Rectangle, pointsDown As Boolean)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' The two shapes are mirror images about y = 8: 6.2 pairs with 9.8 and 10.2 pairs with
        ' 5.8, and each V is 4 units tall.
        If pointsDown Then
            g.DrawLine(pen, ox + 4.0F * scaleX, oy + 6.2F * scaleY, ox + 8.0F * scaleX, oy + 10.2F * scaleY)
            g.DrawLine(pen, ox + 8.0F * scaleX, oy + 10.2F * scaleY, ox + 12.0F * scaleX, oy + 6.2F * scaleY)
        Else
            g.DrawLine(pen, ox + 4.0F * scaleX, oy + 9.8F * scaleY, ox + 8.0F * scaleX, oy + 5.8F * scaleY)
            g.DrawLine(pen, ox + 8.0F * scaleX, oy + 5.8F * scaleY, ox + 12.0F * scaleX, oy + 9.8F * scaleY)
        End If
    End Sub

    ' A funnel: a wide top bar then a tapering stem.
    Private Shared Sub DrawFilter(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        g.DrawLine(pen, ox + 2.4F * scaleX, oy + 3.4F * scaleY, ox + 13.6F * scaleX, oy + 3.4F * scaleY)

        ' The sides narrow from the 11.2-unit top bar to a 2.4-unit neck at y 8.4.
        g.DrawLine(pen, ox + 2.4F * scaleX, oy + 3.4F * scaleY, ox + 6.8F * scaleX, oy + 8.4F * scaleY)
        g.DrawLine(pen, ox + 13.6F * scaleX, oy + 3.4F * scaleY, ox + 9.2F * scaleX, oy + 8.4F * scaleY)
        ' The left stem reaches 13.2 and the right stem stops at 11.2, and the slanted closing
        ' line gives the stem's bottom its taper.
        g.DrawLine(pen, ox + 6.8F * scaleX, oy + 8.4F * scaleY, ox + 6.8F * scaleX, oy + 13.2F * scaleY)
        g.DrawLine(pen, ox + 9.2F * scaleX, oy + 8.4F * scaleY, ox + 9.2F * scaleX, oy + 11.2F * scaleY)
        g.DrawLine(pen, ox + 6.8F * scaleX, oy + 13.2F * scaleY, ox + 9.2F * scaleX, oy + 11.2F * scaleY)
    End Sub

    ' A printer: the paper feed on top, the body, and the output sheet below.
    Private Shared Sub DrawPrint(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' Paper feed on top.
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 5.6F * scaleY, ox + 4.6F * scaleX, oy + 2.4F * scaleY)
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 2.4F * scaleY, ox + 11.4F * scaleX, oy + 2.4F * scaleY)
        g.DrawLine(pen, ox + 11.4F * scaleX, oy + 2.4F * scaleY, ox + 11.4F * scaleX, oy + 5.6F * scaleY)
        ' Body.
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 5.6F * scaleY, ox + 2.8F * scaleX, oy + 5.6F * scaleY)
        g.DrawLine(pen, ox + 2.8F * scaleX, oy + 5.6F * scaleY, ox + 2.8F * scaleX, oy + 11.0F * scaleY)
        ' The body's bottom edge is only short stubs from 2.8 to 4.6 and from 11.4 to 13.2, which
        ' leaves room for the output sheet between them.
        g.DrawLine(pen, ox + 2.8F * scaleX, oy + 11.0F * scaleY, ox + 4.6F * scaleX, oy + 11.0F * scaleY)
        g.DrawLine(pen, ox + 11.4F * scaleX, oy + 5.6F * scaleY, ox + 13.2F * scaleX, oy + 5.6F * scaleY)
        g.DrawLine(pen, ox + 13.2F * scaleX, oy + 5.6F * scaleY, ox + 13.2F * scaleX, oy + 11.0F * scaleY)
        g.DrawLine(pen, ox + 13.2F * scaleX, oy + 11.0F * scaleY, ox + 11.4F * scaleX, oy + 11.0F * scaleY)
        ' Output sheet.
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 9.0F * scaleY, ox + 11.4F * scaleX, oy + 9.0F * scaleY)
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 9.0F * scaleY, ox + 4.6F * scaleX, oy + 13.6F * scaleY)
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 13.6F * scaleY, ox + 11.4F * scaleX, oy + 13.6F * scaleY)
        g.DrawLine(pen, ox + 11.4F * scaleX, oy + 13.6F * scaleY, ox + 11.4F * scaleX, oy + 9.0F * scaleY)
    End Sub

    ' A bin: lid with a handle, tapered sides and two inner ribs.
    Private Shared Sub DrawTrash(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' The lid spans 2.8–13.2 at y 4.4, and the handle is the 3.6 × 1.8 open box above it.
        g.DrawLine(pen, ox + 2.8F * scaleX, oy + 4.4F * scaleY, ox + 13.2F * scaleX, oy + 4.4F * scaleY)
        g.DrawLine(pen, ox + 6.2F * scaleX, oy + 4.4F * scaleY, ox + 6.2F * scaleX, oy + 2.6F * scaleY)
        g.DrawLine(pen, ox + 6.2F * scaleX, oy + 2.6F * scaleY, ox + 9.8F * scaleX, oy + 2.6F * scaleY)
        g.DrawLine(pen, ox + 9.8F * scaleX, oy + 2.6F * scaleY, ox + 9.8F * scaleX, oy + 4.4F * scaleY)
        ' The sides taper from 4.2/11.8 at the lid to 5.0/11.0 at the base.
        g.DrawLine(pen, ox + 4.2F * scaleX, oy + 4.4F * scaleY, ox + 5.0F * scaleX, oy + 13.4F * scaleY)
        g.DrawLine(pen, ox + 5.0F * scaleX, oy + 13.4F * scaleY, ox + 11.0F * scaleX, oy + 13.4F * scaleY)
        g.DrawLine(pen, ox + 11.0F * scaleX, oy + 13.4F * scaleY, ox + 11.8F * scaleX, oy + 4.4F * scaleY)
        ' Each rib leans 0.2 units inward toward the bottom, following the taper of the sides.
        g.DrawLine(pen, ox + 6.8F * scaleX, oy + 6.8F * scaleY, ox + 7.0F * scaleX, oy + 11.2F * scaleY)
        g.DrawLine(pen, ox + 9.2F * scaleX, oy + 6.8F * scaleY, ox + 9.0F * scaleX, oy + 11.2F * scaleY)
    End Sub

    ' A megaphone: a flaring cone, a handle and a sound line in front of the mouth.
    Private Shared Sub DrawAnnouncement(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' Cone.
        g.DrawLine(pen, ox + 2.4F * scaleX, oy + 6.4F * scaleY, ox + 6.4F * scaleX, oy + 6.4F * scaleY)
        g.DrawLine(pen, ox + 6.4F * scaleX, oy + 6.4F * scaleY, ox + 11.4F * scaleX, oy + 2.6F * scaleY)
        g.DrawLine(pen, ox + 11.4F * scaleX, oy + 2.6F * scaleY, ox + 11.4F * scaleX, oy + 13.0F * scaleY)
        g.DrawLine(pen, ox + 11.4F * scaleX, oy + 13.0F * scaleY, ox + 6.4F * scaleX, oy + 9.6F * scaleY)
        g.DrawLine(pen, ox + 6.4F * scaleX, oy + 9.6F * scaleY, ox + 2.4F * scaleX, oy + 9.6F * scaleY)
        g.DrawLine(pen, ox + 2.4F * scaleX, oy + 6.4F * scaleY, ox + 2.4F * scaleX, oy + 9.6F * scaleY)
        ' Handle.
        g.DrawLine(pen, ox + 5.0F * scaleX, oy + 9.6F * scaleY, ox + 5.8F * scaleX, oy + 13.4F * scaleY)
        ' Sound line.
        g.DrawLine(pen, ox + 13.6F * scaleX, oy + 6.0F * scaleY, ox + 13.6F * scaleX, oy + 10.0F * scaleY)
    End Sub

    ' Two people: a head and shoulders in front, a partial one behind to the right.
    Private Shared Sub DrawGroupChat(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' The front head is 5.4 units across and centered near (5.7, 5.3).
        g.DrawEllipse(pen, New RectangleF(ox + 3.0F * scaleX, oy + 2.6F * scaleY, 5.4F * scaleX, 5.4F * scaleY))
        ' Starting at 180° and sweeping 180° clockwise draws the top half of the ellipse, from its
        ' left end over the top to its right end, and this forms the shoulders.
        g.DrawArc(pen, New RectangleF(ox + 1.4F * scaleX, oy + 8.8F * scaleY, 8.6F * scaleX, 9.6F * scaleY), 180.0F, 180.0F)
        ' The sweep runs from 250° to 450°, which is 90°, so only the right-hand part of the rear
        ' head is drawn, and the side that the front head would cover is left out.
        g.DrawArc(pen, New RectangleF(ox + 8.6F * scaleX, oy + 3.4F * scaleY, 4.4F * scaleX, 4.4F * scaleY), 250.0F, 200.0F)
        ' The sweep runs from 285° to 360°, so only the upper-right part of the rear shoulder
        ' appears.
        g.DrawArc(pen, New RectangleF(ox + 8.4F * scaleX, oy + 9.4F * scaleY, 5.6F * scaleX, 8.4F * scaleY), 285.0F, 75.0F)
    End Sub

    ' A bar chart: a baseline and three bars of different heights.
    Private Shared Sub DrawPoll(g As Graphics, pen As Pen, box As Rectangle)
        Dim scaleX As Single = box.Width / 16.0F
        Dim scaleY As Single = box.Height / 16.0F
        Dim ox As Single = box.X
        Dim oy As Single = box.Y
        ' All three bars stand on the baseline at y 13.4, with heights of 4.6, 10.8 and 7.6 units.
        g.DrawLine(pen, ox + 2.6F * scaleX, oy + 13.4F * scaleY, ox + 13.4F * scaleX, oy + 13.4F * scaleY)
        g.DrawLine(pen, ox + 4.6F * scaleX, oy + 13.4F * scaleY, ox + 4.6F * scaleX, oy + 8.8F * scaleY)
        g.DrawLine(pen, ox + 8.0F * scaleX, oy + 13.4F * scaleY, ox + 8.0F * scaleX, oy + 2.6F * scaleY)
        g.DrawLine(pen, ox + 11.4F * scaleX, oy + 13.4F * scaleY, ox + 11.4F * scaleX, oy + 5.8F * scaleY)
    End Sub

    ' A five-pointed star: ten points alternating between the outer and inner radius.
    Private Shared Sub DrawStar(g As Graphics, pen As Pen, box As Rectangle)
        Dim centerX As Single = box.X + box.Width / 2.0F
        ' The center sits at 54% of the height because the top point reaches R above it while the
        ' lowest points reach only sin 54° × R ≈ 0.81R below it. For a 15 px box, R = 5.85 and the
        ' star runs from y 2.25 to 12.83 inside the box, with its midpoint near the middle.
        Dim centerY As Single = box.Y + box.Height * 0.54F
        ' The radius comes from the width only, so a non-square box does not stretch the star.
        Dim outerRadius As Single = box.Width * 0.39F
        Dim innerRadius As Single = outerRadius * 0.42F
        Dim points(9) As PointF
        For i As Integer = 0 To 9
            Dim radius As Single = If(i Mod 2 = 0, outerRadius, innerRadius)
            ' Point 0 is straight up, and each step adds 36°, so even indices land on the five
            ' outer tips and odd indices on the inner corners.
            Dim angle As Double = -Math.PI / 2 + i * Math.PI / 5.0
            points(i) = New PointF(centerX + CSng(Math.Cos(angle)) * radius, centerY + CSng(Math.Sin(angle)) * radius)
        Next
        Using path As New Drawing2D.GraphicsPath()
            path.AddPolygon(points)
            path.CloseFigure()
            g.DrawPath(pen, path)
        End Using
    End Sub

End Class
