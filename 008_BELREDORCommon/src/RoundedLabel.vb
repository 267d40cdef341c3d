' A label that paints itself entirely. Under the UserPaint style, OnPaint fills a rounded or
' pill-shaped path with FillColor, draws an inset border when one is configured, draws the
' optional Image placed by the inherited ImageAlign, then draws Text centered on a single line
' with ellipsis trimming. BuildRoundedPath supplies the shape and CalcImageX/CalcImageY the image
' position. The styling setters call Invalidate so changes show on the next paint, and parent
' changes repaint as well, so the transparent corners pick up the new surroundings.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class RoundedLabel
    Inherits Label

    ' --- Styling fields ---
    Private Const FIXED_CORNER_RADIUS As Integer = 5
    ''' <summary>
    ''' When true, OnPaint uses half the shorter side as the radius, so the ends become full
    ''' semicircles.
    ''' </summary>
    Private _pillShape As Boolean = False
    Private _fillColor As Color = Color.Transparent
    Private _borderColor As Color = Color.Transparent
    ''' <summary>
    ''' A width of 0 suppresses the border, as a transparent border color does.
    ''' </summary>
    Private _borderWidth As Single = 0.0F
    ''' <summary>
    ''' Drawn only by OnPaint below, after the background and before the text.
    ''' </summary>
    Private _image As Image = Nothing

#Region "Public Properties"

    Public Property CornerRadius As Integer
        Get
            Return FIXED_CORNER_RADIUS
        End Get
        Set(ByVal value As Integer)
            Invalidate()
        End Set
    End Property
    ' Shape control for pill/circle look
    Public Property PillShape As Boolean
        Get
            Return _pillShape
        End Get
        Set(ByVal value As Boolean)
            _pillShape = value
            Invalidate()
        End Set
    End Property

    Public Property FillColor As Color
        Get
            Return _fillColor
        End Get
        Set(ByVal value As Color)
            _fillColor = value
            Invalidate()
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal value As Color)
            _borderColor = value
            Invalidate()
        End Set
    End Property

    Public Property BorderWidth As Single
        Get
            Return _borderWidth
        End Get
        Set(ByVal value As Single)
            _borderWidth = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Optional image drawn inside the label. Position follows ImageAlign.
    ''' </summary>
    Public Property Image As Image
        Get
            Return _image
        End Get
        Set(ByVal value As Image)
            _image = value
            Invalidate()
        End Set
    End Property

#End Region

    Public Sub New()
        ' AutoSize is turned off so the fixed 120x34 default size below is kept.
        Me.AutoSize = False
        Me.Size = New Size(120, 34)
        Me.ForeColor = Color.White
        Me.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        ' SupportsTransparentBackColor must be set before BackColor is set to Transparent below;
        ' WinForms rejects a transparent back color on controls without it.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent

    End Sub

    ''' <summary>
    ''' The rectangle is shrunk by one pixel so the right and bottom edges of the path and border
    ''' stay inside the client area.
    ''' </summary>
    Protected Overloads Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' full label area
        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)

        ' determine corner radius
        Dim radius As Integer = Math.Min(5, Math.Min(rect.Width, rect.Height) \ 2)
        ' At the default 120x34 size, rect is 119x33: the normal radius is Min(5, 16) = 5, while
        ' pill mode gives 16, a 32-pixel arc at each end.
        If _pillShape Then radius = Math.Min(rect.Width, rect.Height) \ 2

        Using path As GraphicsPath = BuildRoundedPath(rect, radius)

            ' --- fill background ---
            Using fillBrush As New SolidBrush(_fillColor)
                g.FillPath(fillBrush, path)
            End Using

            ' --- draw border ---
            If _borderWidth > 0 AndAlso _borderColor <> Color.Transparent Then
                Using pen As New Pen(_borderColor, _borderWidth)
                    ' Inset alignment keeps the whole stroke inside the path, so wide borders are
                    ' not clipped at the control's edges.
                    pen.Alignment = PenAlignment.Inset
                    g.DrawPath(pen, path)
                End Using
            End If
        End Using

        ' --- draw image if set ---
        If _image IsNot Nothing Then
            ' position using ContentAlignment logic
            Dim imgRect As New Rectangle(CalcImageX(_image.Width), CalcImageY(_image.Height), _image.Width, _image.Height)
            ' Drawn at its natural size. For example, a 16-pixel image in a 120-wide label gets x
            ' = 52 when centered and x = 104 when right-aligned.
            g.DrawImage(_image, imgRect)
        End If

        ' --- draw text ---
        If Not String.IsNullOrEmpty(Text) Then
            ' The text always fills the full client rectangle and is centered both ways,
            ' regardless of TextAlign. NoWrap plus EllipsisCharacter keep it to one line, cut with
            ' an ellipsis.
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                sf.Trimming = StringTrimming.EllipsisCharacter
                sf.FormatFlags = StringFormatFlags.NoWrap

                Using textBrush As New SolidBrush(ForeColor)
                    g.DrawString(Text, Font, textBrush,
                                 New RectangleF(0, 0, Me.Width, Me.Height), sf)
                End Using
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Left alignments pin the image to x = 0, right alignments to its right edge, and the center
    ''' ones, the default branch, split the spare width evenly using integer division.
    ''' </summary>
    Private Function CalcImageX(imgWidth As Integer) As Integer
        Select Case ImageAlign
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                Return 0
            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                Return Width - imgWidth
            Case Else
                Return (Width - imgWidth) \ 2
        End Select
    End Function

    ''' <summary>
    ''' The vertical counterpart of CalcImageX: top rows give 0, bottom rows give Height -
    ''' imgHeight, and the middle row centers.
    ''' </summary>
    Private Function CalcImageY(imgHeight As Integer) As Integer
        Select Case ImageAlign
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                Return 0
            Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                Return Height - imgHeight
            Case Else
                Return (Height - imgHeight) \ 2
        End Select
    End Function

    ''' <summary>
    ''' Transparent areas show the parent's background, so a change in the parent's color needs a
    ''' repaint here.
    ''' </summary>
    Protected Overrides Sub OnParentBackColorChanged(e As EventArgs)
        MyBase.OnParentBackColorChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        Invalidate()
    End Sub

    ''' <summary>
    ''' The diameter is capped at the shorter side, so an oversized radius never makes arcs overlap.
    ''' A zero or negative radius yields a plain rectangle.
    ''' </summary>
    Private Function BuildRoundedPath(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Single = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))

        If d <= 0 Then
            path.AddRectangle(rect)
            path.CloseFigure()
            Return path
        End If

        ' Four 90-degree arcs run clockwise from the top-left corner. GraphicsPath joins
        ' consecutive arcs with straight segments, and those segments form the edges. With a
        ' 119x33 rect and d = 10, the top-right arc box starts at x = 109.
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()

        Return path
    End Function

End Class
