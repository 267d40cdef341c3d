Imports System.Drawing.Drawing2D

''' <summary>
''' A Label styled as a rounded "pill" chip that acts as a dropdown anchor
''' and displays the currently selected mode as the chip text. The chip color
''' is set through <see cref="PillColor"/>.
''' </summary>
Public Class PillDropDownLabel
    Inherits Label

    ''' <summary>Horizontal gap between the pill's left edge and the label's left edge.</summary>
    Private Const PILL_LEFT_GAP As Integer = 6

    ''' <summary>Rendered pill height.</summary>
    Private Const PILL_HEIGHT As Integer = 22

    ''' <summary>Minimum vertical gap required between the pill and its neighbors.</summary>
    Private Const PILL_MIN_V_GAP As Integer = 2

    ''' <summary>Text left inset.</summary>
    Private Const TEXT_LEFT_PAD As Integer = 10

    ''' <summary>Text right inset. Matched to TEXT_LEFT_PAD.</summary>
    Private Const TEXT_RIGHT_PAD As Integer = 10

    ''' <summary>Horizontal gap between the text area and the optional trailing image.</summary>
    Private Const ARROW_GAP As Integer = 5

    ''' <summary>
    ''' Vertical nudge applied to the text draw rect so the text visually sits
    ''' centered within (or just above centered within) the pill.
    ''' </summary>
    Private Const TEXT_TOP_NUDGE As Integer = 1

    Private _pillColor As Color = Color.FromArgb(0, 122, 204)
    Private _image As Image = Nothing

    ''' <summary>
    ''' Creates a new pill label with hand cursor, transparent background and
    ''' double-buffered painting. <see cref="Control.AutoSize"/> is disabled
    ''' because this control is sized directly by the owning layout.
    ''' </summary>
    Public Sub New()
        Me.AutoSize = False
        Me.ForeColor = Color.White
        Me.Cursor = Cursors.Hand
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        Me.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Gets or sets the fill color of the pill. Setting this property
    ''' automatically repaints the control.
    ''' </summary>
    Public Property PillColor() As Color
        Get
            Return _pillColor
        End Get
        Set(value As Color)
            _pillColor = value
            MyBase.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets an optional image painted just left of the pill's right
    ''' edge. Setting this property automatically repaints the control.
    ''' </summary>
    Public Property Image() As Image
        Get
            Return _image
        End Get
        Set(value As Image)
            _image = value
            MyBase.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns the origin at which the mode dropdown popup should be
    ''' shown so it appears directly below the pill. Coordinates are relative
    ''' to this label's client area, suitable for use with
    ''' <see cref="ContextMenuStrip.Show(Control, Point)"/>.
    ''' </summary>
    Public ReadOnly Property DropDownOrigin() As Point
        Get
            Dim pill As Rectangle = GetPillBounds()
            ' X lines the popup up with the pill's left edge rather than the label's. For a 30 px
            ' tall label the pill spans Y 4 to 26, so the popup opens at (6, 26).
            Return New Point(PILL_LEFT_GAP, pill.Bottom)
        End Get
    End Property

    ''' <summary>
    ''' Returns the preferred width of this control content: left gap +
    ''' text left pad + rendered text width + image reserve + right pad.
    ''' </summary>
    Public Function GetPreferredWidth() As Integer
        ' This uses the same TextRenderer that OnPaint draws with, so the measured width matches
        ' the drawn text. Example: 40 px of text with a 12 px image gives 6+10+40+17+10 = 83.
        Dim textWidth As Integer = TextRenderer.MeasureText(Me.Text, Me.Font).Width
        Dim imageReserve As Integer = If(_image Is Nothing, 0, _image.Width + ARROW_GAP)
        Return PILL_LEFT_GAP + TEXT_LEFT_PAD + textWidth + imageReserve + TEXT_RIGHT_PAD
    End Function

    ''' <summary>
    ''' Computes the pill rectangle. Width spans to the control's right edge.
    ''' Height is clamped to fit the control and centered vertically.
    ''' </summary>
    Private Function GetPillBounds() As Rectangle
        ' A 30 px label gets a 22 px pill at Y 4, and a 20 px label shrinks it to 16 px at Y 2.
        ' Labels 4 px or shorter give a height of zero or less, which OnPaint skips.
        Dim pillHeight As Integer = Math.Min(PILL_HEIGHT, Me.Height - PILL_MIN_V_GAP * 2)
        Dim pillY As Integer = (Me.Height - pillHeight) \ 2
        Return New Rectangle(PILL_LEFT_GAP, pillY, Me.Width - PILL_LEFT_GAP, pillHeight)
    End Function

    ''' <summary>
    ''' Paints the pill (with smoothing for antialiased fill), the optional
    ''' right-aligned image, and the left-aligned text.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim bounds As Rectangle = GetPillBounds()
        ' Nothing is drawn when the control is too short or no wider than PILL_LEFT_GAP.
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return

        ' Shrink the path rect by 1 px so the antialiased edge stays
        ' within the control's painted area.
        Dim pathRect As New Rectangle(bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1)

        g.SmoothingMode = SmoothingMode.AntiAlias
        Using pillPath As GraphicsPath = BuildPillPath(pathRect), fillBrush As New SolidBrush(_pillColor)
            g.FillPath(fillBrush, pillPath)
        End Using
        ' Restoring the default keeps the antialias setting from carrying over to later drawing on
        ' this Graphics.
        g.SmoothingMode = SmoothingMode.Default

        Dim imageReserve As Integer = 0
        If _image IsNot Nothing Then
            imageReserve = _image.Width + ARROW_GAP
            ' The image sits inside TEXT_RIGHT_PAD at the pill's right end, so the text area loses
            ' the image width plus ARROW_GAP.
            Dim imageX As Integer = bounds.Right - TEXT_RIGHT_PAD - _image.Width
            Dim imageY As Integer = bounds.Y + (bounds.Height - _image.Height) \ 2
            g.DrawImageUnscaled(_image, imageX, imageY)
        End If

        ' Draw the label text in the text area between the left pad and the
        ' optional image reservation. The draw rect is nudged up by
        ' TEXT_TOP_NUDGE so the text visually sits in (or just above) the
        ' center of the pill.
        If Not String.IsNullOrEmpty(Me.Text) Then
            ' For a 100 px pill with a 12 px image, 100-10-10-17 = 63 px remain for text. Longer
            ' text is cut with an ellipsis.
            Dim textRect As New Rectangle(bounds.X + TEXT_LEFT_PAD, bounds.Y - TEXT_TOP_NUDGE, bounds.Width - TEXT_LEFT_PAD - TEXT_RIGHT_PAD - imageReserve, bounds.Height)
            If textRect.Width > 0 Then
                ' NoPrefix keeps an "&" in the text from becoming a mnemonic underline.
                TextRenderer.DrawText(g, Me.Text, Me.Font, textRect, Me.ForeColor, TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a rounded-pill (stadium) path: half-circle left + right edges,
    ''' straight top+bottom edges, path kept fully within <paramref name="rect"/>.
    ''' For degenerate cases with no positive diameter, falls back to a plain
    ''' rectangle. The caller must dispose the returned GraphicsPath.
    ''' </summary>
    Private Function BuildPillPath(rect As Rectangle) As GraphicsPath
        Dim path As New GraphicsPath()
        ' Taking the smaller side keeps both arcs inside rect. A 93x21 rect gives 21 px end caps.
        Dim diameter As Integer = Math.Min(rect.Height, rect.Width)
        If diameter <= 0 Then
            path.AddRectangle(rect)
            path.CloseFigure()
            Return path
        End If
        ' The left arc sweeps from the bottom (90) to the top (270). AddArc joins the right arc
        ' with a straight top edge, and CloseFigure draws the bottom edge.
        path.AddArc(rect.X, rect.Y, diameter, diameter, 90, 180)
        path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 180)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Repaints when the parent's background color changes.
    ''' </summary>
    Protected Overrides Sub OnParentBackColorChanged(e As EventArgs)
        MyBase.OnParentBackColorChanged(e)
        ' With a transparent BackColor the parent shows through, so a change in its color needs a
        ' repaint.
        MyBase.Invalidate()
    End Sub

End Class
