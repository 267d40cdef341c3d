' A flow layout panel tuned to cut flicker. It turns on double-buffered painting that redraws on
' resize, and adds the WS_EX_COMPOSITED extended window style. That style makes Windows paint the
' panel and all its child controls bottom-to-top in one double-buffered pass. CornerRadius and
' BorderColor only store their values here.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Public Class RoundedFlowLayoutPanel
    Inherits FlowLayoutPanel

    Private Const WS_EX_COMPOSITED As Integer = &H2000000

    Private _cornerRadius As Integer = 5
    Private _borderColor As Color = Color.FromArgb(220, 220, 225)
    Private _borderWidth As Single = 1.0F

    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(value As Integer)
            _cornerRadius = value
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(value As Color)
            _borderColor = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' With AllPaintingInWmPaint, background and foreground are painted in the single WM_PAINT
        ' pass, so OptimizedDoubleBuffer can buffer both together.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.ResizeRedraw, True)
        Me.UpdateStyles()
    End Sub

    ''' <summary>
    ''' The style is added each time CreateParams is read, so it is kept whenever the window handle
    ''' is recreated.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_COMPOSITED
            Return cp
        End Get
    End Property
End Class
