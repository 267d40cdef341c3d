' A panel drawn as a filled rounded rectangle with an optional border. OnPaintBackground first
' clears the whole client area to the nearest ancestor's non-transparent back color, so the area
' outside the rounded corners blends in. OnPaint then fills the path with FillColor and strokes
' the border, either as the closed outline or, with HideBottomBorder, as an open path with no
' bottom edge. It then calls the base OnPaint, so Paint handlers draw on top. The styling setters
' invalidate, so changes repaint immediately.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

<ToolboxItem(True)>
Public Class RoundedPanel
    Inherits Panel

    ' Feel free to tweak border thickness and color
    ' or pad/margin values.

    Private _cornerRadius As Integer = 5
    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(ByVal value As Integer)
            _cornerRadius = value
            Invalidate()
        End Set
    End Property

    Private _borderColor As Color = Color.LightGray
    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal value As Color)
            _borderColor = value
            Invalidate()
        End Set
    End Property

    Private _borderWidth As Single = 1.5F
    Public Property BorderWidth() As Single
        Get
            Return _borderWidth
        End Get
        Set(ByVal value As Single)
            _borderWidth = value
            Invalidate()
        End Set
    End Property

    Private _fillColor As Color = Color.White
    Public Property FillColor As Color
        Get
            Return _fillColor
        End Get
        Set(ByVal value As Color)
            _fillColor = value
            Invalidate()
        End Set
    End Property

    Private _hideBottomBorder As Boolean = False
    Public Property HideBottomBorder() As Boolean
        Get
            Return _hideBottomBorder
        End Get
        Set(ByVal value As Boolean)
            _hideBottomBorder = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        'Force repaint on any resize
        Invalidate()
    End Sub

    ''' <summary>
    ''' Refresh repaints synchronously, so the panel is drawn as soon as it becomes visible instead
    ''' of waiting for the next queued paint.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        Invalidate()
        Refresh()
    End Sub

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        ' The visible background comes from OnPaintBackground and FillColor, not from this
        ' BackColor.
        BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Walks up the parent chain and returns the first color that is not Transparent. For a panel
    ''' inside a transparent panel on a white form, that is White. With no opaque ancestor, or no
    ''' parent at all, it falls back to SystemColors.Control.
    ''' </summary>
    Private Function ResolveParentBackColor() As Color
        Dim c As Control = Me.Parent
        Do While c IsNot Nothing
            If c.BackColor <> Color.Transparent Then
                Return c.BackColor
            End If
            c = c.Parent
        Loop

        Return SystemColors.Control
    End Function

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' The whole client area is cleared to the parent's background, so the corners outside
        ' the rounded path show it.
        e.Graphics.Clear(ResolveParentBackColor())
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)
        ' The radius is capped at half the shorter side. A 200x50 panel gives rect 199x49: a
        ' radius of 5 stays 5, and a radius of 40 becomes 24.
        Dim radius As Integer = Math.Min(_cornerRadius, Math.Min(rect.Width, rect.Height) \ 2)

        Using path As GraphicsPath = GetRoundedPath(rect, radius)

            ' Fill rounded area
            Using b As New SolidBrush(_fillColor)
                g.FillPath(b, path)
            End Using

            ' Draw border inside the path
            If _borderWidth > 0 AndAlso _borderColor <> Color.Transparent Then
                Using p As New Pen(_borderColor, _borderWidth)
                    p.Alignment = PenAlignment.Inset

                    ' The closed path is still used for the fill, so only the outline loses its
                    ' bottom edge.
                    If _hideBottomBorder Then
                        Using openPath As GraphicsPath = GetTopOpenPath(rect, radius)
                            g.DrawPath(p, openPath)
                        End Using
                    Else
                        g.DrawPath(p, path)
                    End If
                End Using
            End If
        End Using

        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' This method does not clamp the radius itself and relies on OnPaint having capped it. A
    ''' radius of 0 yields a plain rectangle.
    ''' </summary>
    Private Function GetRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Integer = radius * 2
        If d <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If

        path.AddArc(rect.X, rect.Y, d, d, 180, 90) ' top-left
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90) ' top-right
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90) ' bottom-right
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90) ' bottom-left
        path.CloseFigure()

        Return path
    End Function
    ''' <summary>
    ''' The path runs from the bottom-left corner up the left side, around the top-left arc, across
    ''' the top, around the top-right arc, and down the right side. The figure is never closed, so
    ''' no line joins the bottom corners. When the radius is 0, the arcs are skipped and the lines
    ''' meet at square corners.
    ''' </summary>
    Private Function GetTopOpenPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Integer = radius * 2

        ' Start at bottom-left, up to the top-left corner
        path.AddLine(rect.X, rect.Bottom, rect.X, rect.Y + radius)

        If d > 0 Then path.AddArc(rect.X, rect.Y, d, d, 180, 90) ' top-left corner
        path.AddLine(rect.X + radius, rect.Y, rect.Right - radius, rect.Y) ' top edge
        If d > 0 Then path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90) ' top-right corner

        path.AddLine(rect.Right, rect.Y + radius, rect.Right, rect.Bottom) ' right side

        ' DO NOT draw bottom edge
        Return path
    End Function
End Class
