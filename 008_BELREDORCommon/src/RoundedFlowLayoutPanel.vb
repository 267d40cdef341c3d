' A flow layout panel set up to reduce flicker. The constructor turns on buffered painting with a
' full repaint on resize, and CreateParams adds a composited extended window style. It also stores
' a corner radius, border color and border width, with defaults of 5, a light gray-blue and 1.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Public Class RoundedFlowLayoutPanel
    Inherits FlowLayoutPanel

    ' Feel free to tweak border thickness and color
    ' or pad/margin values.

    Private _cornerRadius As Integer = 5
    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(ByVal value As Integer)
            _cornerRadius = value
        End Set
    End Property

    Private _borderColor As Color = Color.FromArgb(220, 220, 225)
    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal value As Color)
            _borderColor = value
        End Set
    End Property

    Private _borderWidth As Single = 1.0F

    Public Sub New()
        ' Double-buffered painting
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or _
         ControlStyles.ResizeRedraw, True)
        ' UpdateStyles pushes the changed style bits to the window; without it, they might not
        ' apply to a handle that already exists.
        Me.UpdateStyles()
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' WS_EX_COMPOSITED removes flicker in some cases
            Dim cp As CreateParams = MyBase.CreateParams
            ' &H2000000 is WS_EX_COMPOSITED, and OR-ing it in keeps every extended style the base
            ' class already set.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
End Class
