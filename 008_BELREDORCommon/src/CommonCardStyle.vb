' Supplies the shared theme colors, cached fonts, text-format flag sets and rounded-shape helpers
' used for card-style owner-drawn UI. Each color property is recomputed on every read from
' Template's current values, so a theme change shows up without any reset. Most colors derive from
' LEFT_BG_COLOR through Shade (a uniform channel offset) or Blend (a linear mix toward
' SELECT_BLUE_COLOR), with the offset chosen by IS_DARK_THEME. BuildRoundedPath and PillPath
' return new GraphicsPath objects that the caller owns and must dispose, and RoundMenu uses
' BuildRoundedPath to clip a drop-down to rounded corners.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Public NotInheritable Class CommonCardStyle
    ''' <summary>
    ''' The private constructor stops instantiation, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Const ROW_RADIUS As Integer = 5
    Public Const MENU_RADIUS As Integer = 6
    ''' <summary>
    ''' Draws text on a single line, vertically centered, without padding, with an ellipsis when
    ''' truncated and with ampersands drawn literally; FLAGS_RIGHT adds right alignment.
    ''' </summary>
    Public Const FLAGS As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding
    Public Const FLAGS_RIGHT As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.Right Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding

    Public Shared ReadOnly Property CardBackColor As Color
        Get
            ' Positive offsets lighten in the dark theme and negative ones darken in the light
            ' theme, so the card contrasts with the background either way; for example, a dark
            ' background of (30,30,30) gives (42,42,42).
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 12, -8))
        End Get
    End Property

    Public Shared ReadOnly Property CardBorderColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 22, -20))
        End Get
    End Property

    Public Shared ReadOnly Property CardHoverBackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 20, -14))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBackColor As Color
        Get
            ' Worked example: from (240,240,240) toward (0,120,215) at 0.12 gives R
            ' 240−28.8=211.2→211, G 240−14.4=225.6→226, B 240−3.0=237.
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.26F, 0.12F))
        End Get
    End Property

    Public Shared ReadOnly Property RowHoverBackColor As Color
        Get
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.14F, 0.06F))
        End Get
    End Property

    Public Shared ReadOnly Property RowRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 13, -13))
        End Get
    End Property

    Public Shared ReadOnly Property HeadRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 24, -24))
        End Get
    End Property

    Public Shared ReadOnly Property ChipBackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 20, -16))
        End Get
    End Property

    Public Shared ReadOnly Property RailColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 26, -26))
        End Get
    End Property

    Public Shared ReadOnly Property TrackColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 26, -22))
        End Get
    End Property

    Public Shared ReadOnly Property TitleColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property SubColor As Color
        Get
            ' Only the light theme darkens this color by 30, while the dark theme uses it
            ' unchanged.
            Return If(Template.IS_DARK_THEME, Template.PLUGIN_FORE_COLOR3, Shade(Template.PLUGIN_FORE_COLOR3, -30))
        End Get
    End Property

    Public Shared ReadOnly Property FigureColor As Color
        Get
            Return Template.PLUGIN_FORE_COLOR2
        End Get
    End Property

    Public Shared ReadOnly Property CaptionColor As Color
        Get
            Return Shade(Template.PLUGIN_FORE_COLOR3, If(Template.IS_DARK_THEME, -18, -6))
        End Get
    End Property

    Public Shared ReadOnly Property TabColor As Color
        Get
            Return Template.PLUGIN_FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TabHoverColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TabSelectedColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property TabRuleColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 22, -18))
        End Get
    End Property

    ''' <summary>
    ''' Created on first read and then shared by every caller for the life of the process, so no
    ''' caller may dispose it. The other font properties follow the same pattern.
    ''' </summary>
    Private Shared _title As Font
    Public Shared ReadOnly Property TitleFont As Font
        Get
            If _title Is Nothing Then _title = New Font("Segoe UI", 9.75F, FontStyle.Bold)
            Return _title
        End Get
    End Property

    Private Shared _pageTitle As Font
    Public Shared ReadOnly Property PageTitleFont As Font
        Get
            If _pageTitle Is Nothing Then _pageTitle = New Font("Segoe UI", 11.25F, FontStyle.Bold)
            Return _pageTitle
        End Get
    End Property

    Private Shared _sub As Font
    Public Shared ReadOnly Property SubFont As Font
        Get
            If _sub Is Nothing Then _sub = New Font("Segoe UI", 8.25F)
            Return _sub
        End Get
    End Property

    Private Shared _row As Font
    Public Shared ReadOnly Property RowFont As Font
        Get
            If _row Is Nothing Then _row = New Font("Segoe UI", 9.0F)
            Return _row
        End Get
    End Property

    Private Shared _caption As Font
    Public Shared ReadOnly Property CaptionFont As Font
        Get
            If _caption Is Nothing Then _caption = New Font("Segoe UI", 8.25F, FontStyle.Bold)
            Return _caption
        End Get
    End Property

    Private Shared _chip As Font
    Public Shared ReadOnly Property ChipFont As Font
        Get
            If _chip Is Nothing Then _chip = New Font("Segoe UI", 8.25F)
            Return _chip
        End Get
    End Property

    ''' <summary>
    ''' Adds the same amount to R, G and B and keeps alpha, clamping each channel; (250,10,10)
    ''' shaded by +12 gives (255,22,22), so the hue shifts once a channel saturates.
    ''' </summary>
    Public Shared Function Shade(c As Color, amount As Integer) As Color
        Return Color.FromArgb(c.A, Clamp(c.R + amount), Clamp(c.G + amount), Clamp(c.B + amount))
    End Function

    ''' <summary>
    ''' Clamps the ratio to 0–1, so 0 yields the channels of from and 1 those of towards, while
    ''' alpha always comes from from.
    ''' </summary>
    Public Shared Function Blend(from As Color, towards As Color, ratio As Single) As Color
        If ratio < 0.0F Then ratio = 0.0F
        If ratio > 1.0F Then ratio = 1.0F
        ' The CInt conversions keep the channel subtraction out of Byte arithmetic, which would
        ' overflow when towards is lower than from. Math.Round sends .5 midpoints to the even
        ' integer.
        Return Color.FromArgb(from.A,
                              Clamp(CInt(Math.Round(from.R + (CInt(towards.R) - CInt(from.R)) * ratio))),
                              Clamp(CInt(Math.Round(from.G + (CInt(towards.G) - CInt(from.G)) * ratio))),
                              Clamp(CInt(Math.Round(from.B + (CInt(towards.B) - CInt(from.B)) * ratio))))
    End Function

    ''' <summary>
    ''' Keeps channels in 0–255, since Color.FromArgb throws for values outside that range.
    ''' </summary>
    Private Shared Function Clamp(value As Integer) As Integer
        If value < 0 Then Return 0
        If value > 255 Then Return 255
        Return value
    End Function

    ''' <summary>
    ''' Builds the region from the menu's current size, so it must be applied again whenever that
    ''' size changes. Any exception is logged through Func.LogData rather than thrown to the caller.
    ''' </summary>
    Public Shared Sub RoundMenu(menu As ToolStripDropDown)
        Try
            ' A zero-size menu or a Nothing menu is left unchanged.
            If menu Is Nothing OrElse menu.Width <= 0 OrElse menu.Height <= 0 Then Return
            Using p = BuildRoundedPath(New Rectangle(0, 0, menu.Width, menu.Height), MENU_RADIUS)
                menu.Region = New Region(p)
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function BuildRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim p As New GraphicsPath()
        ' d is the corner diameter, capped by the shorter side; radius 6 on a 100×8 rectangle
        ' gives d=8, which makes the ends full semicircles. A zero radius or empty rectangle gives
        ' d≤0 and falls back to a plain rectangle.
        Dim d = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))
        If d <= 0 Then
            p.AddRectangle(rect)
            p.CloseFigure()
            Return p
        End If
        ' The corners are added clockwise from the top-left, and GraphicsPath joins consecutive
        ' arcs with straight lines that form the edges.
        p.AddArc(rect.X, rect.Y, d, d, 180.0F, 90.0F)
        p.AddArc(rect.Right - d, rect.Y, d, d, 270.0F, 90.0F)
        p.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0.0F, 90.0F)
        p.AddArc(rect.X, rect.Bottom - d, d, d, 90.0F, 90.0F)
        p.CloseFigure()
        Return p
    End Function

    Public Shared Function PillPath(r As RectangleF) As GraphicsPath
        Dim p As New GraphicsPath()
        ' The diameter equals the height, so both ends are full semicircles; a width smaller than
        ' the height cannot fit them and falls back to a rectangle.
        Dim d = r.Height
        If d <= 0.0F OrElse r.Width < d Then
            p.AddRectangle(r)
            p.CloseFigure()
            Return p
        End If
        ' The left arc sweeps from bottom through left to top and the right arc from top through
        ' right to bottom, and the joining lines plus CloseFigure supply the flat top and bottom.
        p.AddArc(r.X, r.Y, d, d, 90.0F, 180.0F)
        p.AddArc(r.Right - d, r.Y, d, d, 270.0F, 180.0F)
        p.CloseFigure()
        Return p
    End Function

End Class
