' A label that paints everything itself: a rounded fill, an optional inset border, an optional
' image placed by ImageAlign, then single-line centred text. Each appearance setter calls
' Invalidate, so changes show on the next paint. The corner radius is the fixed constant, shrunk
' in OnPaint for small controls. The control starts with a transparent background, so the parent
' shows through outside the rounded corners.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class RoundedLabel
    Inherits Label

    Private Const FIXED_CORNER_RADIUS As Integer = 5

    Private _fillColor As Color = Color.Transparent
    Private _borderColor As Color = Color.Transparent
    Private _borderWidth As Single = 0.0F
    Private _image As Image = Nothing

    Public Property CornerRadius As Integer
        Get
            Return FIXED_CORNER_RADIUS
        End Get
        Set(value As Integer)
            Invalidate()
        End Set
    End Property
    Public Property FillColor As Color
        Get
            Return _fillColor
        End Get
        Set(value As Color)
            _fillColor = value
            Invalidate()
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(value As Color)
            _borderColor = value
            Invalidate()
        End Set
    End Property

    Public Property BorderWidth As Single
        Get
            Return _borderWidth
        End Get
        Set(value As Single)
            _borderWidth = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Hides Label.Image with a separate field. Only this class's OnPaint draws it, and the base
    ''' Label image stays unset.
    ''' </summary>
    Public Overloads Property Image As Image
        Get
            Return _image
        End Get
        Set(value As Image)
            _image = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        AutoSize = False
        Size = New Size(120, 34)
        ForeColor = Color.White
        Font = New Font("Segoe UI", 9, FontStyle.Regular)
        ' SupportsTransparentBackColor has to be on before BackColor is set to Transparent below,
        ' or WinForms rejects that colour.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' One pixel is taken off each size so the right and bottom edges of the shape fall inside
        ' the client area.
        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)

        ' The radius is limited to half the shorter side. At 120x34 the radius stays 5; at a
        ' height of 6 the rectangle is 5 high and the radius becomes 5 \ 2 = 2.
        Dim radius As Integer = Math.Min(FIXED_CORNER_RADIUS, Math.Min(rect.Width, rect.Height) \ 2)

        Using path As GraphicsPath = BuildRoundedPath(rect, radius)
            Using fill As New SolidBrush(_fillColor)
                g.FillPath(fill, path)
            End Using

            If _borderWidth > 0 AndAlso _borderColor <> Color.Transparent Then
                Using border As New Pen(_borderColor, _borderWidth)
                    ' Inset keeps the whole stroke inside the filled shape, so wide borders are
                    ' not clipped at the control edge.
                    border.Alignment = PenAlignment.Inset
                    g.DrawPath(border, path)
                End Using
            End If
        End Using

        ' The image is drawn at its natural size after the fill and border, so it sits on top of
        ' them and under the text.
        If _image IsNot Nothing Then
            Dim imgX As Integer = CalcImageX(_image.Width)
            Dim imgY As Integer = CalcImageY(_image.Height)
            Dim imgRect As New Rectangle(imgX, imgY, _image.Width, _image.Height)
            g.DrawImage(_image, imgRect)
        End If

        If Not String.IsNullOrEmpty(Text) Then
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                sf.Trimming = StringTrimming.EllipsisCharacter
                sf.FormatFlags = StringFormatFlags.NoWrap

                Using textBrush As New SolidBrush(ForeColor)
                    ' The text uses the full client rectangle, not the inset one. NoWrap plus
                    ' ellipsis trimming keeps it to one line, cut with "..." when too long.
                    g.DrawString(Text, Font, textBrush, New RectangleF(0, 0, Width, Height), sf)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Left alignments give 0, right alignments give Width - imgWidth, and centre alignments split
    ''' the spare space. For example, Width 120 with a 16 px image gives 52. An image wider than the
    ''' control gets a negative offset and is clipped equally on both sides.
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
    ''' Same rule as CalcImageX on the vertical axis: top, bottom or centred, where Height 34 with a
    ''' 16 px image gives 9.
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
    ''' Repainting when the parent's colour or the parent itself changes lets the transparent
    ''' corners pick up the new background.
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
    ''' d is the corner diameter, capped by the shorter side. Zero or a negative value falls back to
    ''' a plain rectangle. Otherwise four quarter arcs are added clockwise from the top-left corner,
    ''' and CloseFigure joins them with straight edges.
    ''' </summary>
    Private Function BuildRoundedPath(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Single = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))
        If d <= 0 Then
            path.AddRectangle(rect)
            path.CloseFigure()
            Return path
        End If
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Class
