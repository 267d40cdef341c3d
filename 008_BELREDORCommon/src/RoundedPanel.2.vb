Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' RoundedPanel is a type of panel that allows you to have borders around a rounded corner panel
''' </summary>
Public Class RoundedPanel
    Inherits Panel

    ''' <summary>
    ''' Gets or sets the corner radius of the roundedpanel.
    ''' </summary>
    ''' <value><c>CornerRadius</c> is a <c>integer</c>.</value>
    ''' <returns>A <c>integer</c> value</returns>
    Public Property CornerRadius As Integer
        Set(value As Integer)
            _cornerRadius = value
            Invalidate()
        End Set
        Get
            Return _cornerRadius
        End Get
    End Property
    Private _cornerRadius As Integer = 5

    ''' <summary>
    ''' Gets or sets the corner's border color of the rounded panel.
    ''' </summary>
    ''' <value><c>BorderColor</c> is a <c>Color</c>.</value>
    ''' <returns>A <c>Color</c> value</returns>
    Public Property BorderColor As Color
        Set(value As Color)
            _borderColor = value
            Invalidate()
        End Set
        Get
            Return _borderColor
        End Get
    End Property
    Private _borderColor As Color = Color.LightGray

    ''' <summary>
    ''' Gets or sets the corner's border width of the rounded panel.
    ''' </summary>
    ''' <value><c>BorderWidth</c> is a <c>Single</c>.</value>
    ''' <returns>A <c>Single</c> value</returns>
    Public Property BorderWidth As Single
        Set(value As Single)
            _borderWidth = value
            Invalidate()
        End Set
        Get
            Return _borderWidth
        End Get
    End Property
    Private _borderWidth As Single = 1.5

    ''' <summary>
    ''' Gets or sets the internal color of the rounded panel.
    ''' </summary>
    ''' <value><c>FillColor</c> is a <c>Color</c>.</value>
    ''' <returns>A <c>Color</c> value</returns>
    Public Property FillColor As Color
        Set(value As Color)
            _fillColor = value
            Invalidate()
        End Set
        Get
            Return _fillColor
        End Get
    End Property
    Private _fillColor As Color = Color.White

    ''' <summary>
    ''' Gets or sets if the bottomside border of the rounded panel should be hidden.
    ''' </summary>
    ''' <value><c>HideBottomBorder</c> is a <c>Boolean</c>.</value>
    ''' <returns>A <c>Boolean</c> value</returns>
    Public Property HideBottomBorder As Boolean
        Set(value As Boolean)
            _hideBottomBorder = value
            Invalidate()
        End Set
        Get
            Return _hideBottomBorder
        End Get
    End Property
    Private _hideBottomBorder As Boolean = False

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        Invalidate()
        ' Refresh repaints immediately instead of waiting for the queued invalidation.
        Refresh()
    End Sub

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.Transparent
    End Sub

    Private Function ResolveParentBackColor() As Color
        Dim c As Control = Parent
        While c IsNot Nothing
            If c.BackColor <> Color.Transparent Then Return c.BackColor
            c = c.Parent
        End While
        Return SystemColors.Control
    End Function

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' The entire area is cleared with the parent's color, so the corners outside the
        ' rounded path match the parent and BackColor is never painted here.
        e.Graphics.Clear(ResolveParentBackColor())
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The rectangle is one pixel smaller than the control because a drawn path covers its
        ' Right and Bottom coordinates; at full size the right and bottom edges would fall outside
        ' the control.
        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)
        ' The radius is capped at half the shorter side so opposite arcs never overlap. For
        ' example, a 40x20 panel gives a 39x19 rectangle, so a radius of 30 becomes 19 \ 2 = 9 and
        ' a radius of 5 stays 5.
        Dim cornerRadius As Integer = Math.Min(_cornerRadius, Math.Min(rect.Width, rect.Height) \ 2)

        Using path As GraphicsPath = GetRoundedPath(rect, cornerRadius)

            Using brush As New SolidBrush(_fillColor)
                g.FillPath(brush, path) 'fill inside
            End Using

            If _borderWidth > 0 AndAlso _borderColor <> Color.Transparent Then
                Using pen As New Pen(_borderColor, _borderWidth)
                    ' Inset keeps the whole stroke inside the path, so wide borders are not
                    ' clipped at the control edges.
                    pen.Alignment = PenAlignment.Inset

                    ' With the bottom border hidden, the fill still uses the fully rounded path,
                    ' but the side borders run straight to the bottom edge.
                    If _hideBottomBorder Then
                        'Draw only top/left/right
                        Using openPath As GraphicsPath = GetTopOpenPath(rect, cornerRadius)
                            g.DrawPath(pen, openPath)
                        End Using
                    Else
                        g.DrawPath(pen, path)
                    End If
                End Using
            End If
        End Using


        ' The base call comes last so that Paint event handlers draw on top of the fill and
        ' border.
        MyBase.OnPaint(e)
    End Sub

    Private Function GetRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim gp As New GraphicsPath()
        Dim d As Integer = radius * 2
        If d <= 0 Then
            gp.AddRectangle(rect)
            Return gp
        End If

        ' Top Left Corner
        gp.AddArc(rect.X, rect.Y, d, d, 180, 90)
        ' Top Right Corner
        gp.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        ' Bottom Right Corner
        gp.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        ' Bottom Left Corner
        gp.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)

        ' AddArc links consecutive arcs with straight edges, and CloseFigure adds the final left
        ' edge from the bottom-left arc back to the top-left arc.
        gp.CloseFigure()
        Return gp
    End Function

    ''' <summary>
    ''' This figure is left open (no CloseFigure), so no segment is drawn along the bottom.
    ''' </summary>
    Private Function GetTopOpenPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim gp As New GraphicsPath()
        Dim d As Integer = radius * 2

        ' Left vertical line (rounded)
        gp.AddLine(rect.X, rect.Bottom, rect.X, rect.Y + radius)
        ' Top Left Corner
        If d > 0 Then gp.AddArc(rect.X, rect.Y, d, d, 180, 90)
        ' Top line
        gp.AddLine(rect.X + radius, rect.Y, rect.Right - radius, rect.Y)
        ' Top Right Corner
        If d > 0 Then gp.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        ' Right vertical line (rounded)
        gp.AddLine(rect.Right, rect.Y + radius, rect.Right, rect.Bottom)

        Return gp
    End Function
End Class
