' Each color is recomputed from the current Template theme values on every property read, so cards
' follow a theme change the next time they are painted, and no state is kept. Most properties
' offset a theme color through Shade, or mix two theme colors through Blend. Both helpers pass
' each channel through Clamp, so results stay within 0 to 255. Only the priority colors are fixed
' values.
Imports System.Drawing
Imports BELREDOR.Common

''' <summary>
''' Shared colors, theme-aware, so mail cards inherit the user's style.
''' </summary>
Public Class MailCardStyle
    ' *** Card chrome ***
    Public Shared ReadOnly Property CardBackColor As Color
        Get
            ' Dark themes lighten the left background by 12 per channel and light themes darken it
            ' by 8, e.g. (30,30,30) becomes (42,42,42) on dark.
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

    Public Shared ReadOnly Property CardHoverBorderColor As Color
        Get
            Return Shade(Template.LEFT_BG_COLOR, If(Template.IS_DARK_THEME, 34, -34))
        End Get
    End Property

    Public Shared ReadOnly Property CardSelectedBackColor As Color
        Get
            ' Moves 26% of the way to the blue on dark themes and 12% on light ones.
            Return Blend(Template.LEFT_BG_COLOR, Template.SELECT_BLUE_COLOR, If(Template.IS_DARK_THEME, 0.26F, 0.12F))
        End Get
    End Property

    ' Selected border lights up to the blue when the card is selected.
    Public Shared ReadOnly Property CardSelectedBorderColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    ' Unread meta accent.
    Public Shared ReadOnly Property UnreadAccentColor As Color
        Get
            Return Template.SELECT_BLUE_COLOR
        End Get
    End Property

    ' *** Type / text ***
    Public Shared ReadOnly Property SenderColor As Color
        Get
            Return Blend(Template.PLUGIN_FORE_COLOR2, Template.PLUGIN_FORE_COLOR3, 0.45F)
        End Get
    End Property

    Public Shared ReadOnly Property SenderUnreadColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    Public Shared ReadOnly Property SubjectColor As Color
        Get
            Return Template.PLUGIN_FORE_COLOR2
        End Get
    End Property

    Public Shared ReadOnly Property SubjectUnreadColor As Color
        Get
            Return Template.FORE_COLOR
        End Get
    End Property

    ' Preview text - slightly more readable than meta on dark themes.
    Public Shared ReadOnly Property PreviewColor As Color
        Get
            If Template.IS_DARK_THEME Then
                Return Template.PLUGIN_FORE_COLOR3
            End If

            ' On light themes the preview is darkened by 30 per channel for contrast.
            Return Shade(Template.PLUGIN_FORE_COLOR3, -30)
        End Get
    End Property

    Public Shared ReadOnly Property PriorityColor As Color
        Get
            ' Fixed reds that do not come from the theme; the dark-theme red is the brighter one.
            If Template.IS_DARK_THEME Then Return Color.FromArgb(229, 72, 77)
            Return Color.FromArgb(211, 47, 47)
        End Get
    End Property

    Public Shared ReadOnly Property PriorityGlyphColor As Color
        Get
            Return Color.White
        End Get
    End Property

    Public Shared ReadOnly Property MetaColor As Color
        Get
            ' Meta text is darker than PLUGIN_FORE_COLOR3 by 18 on dark themes and by 6 on light
            ' ones.
            Return Shade(Template.PLUGIN_FORE_COLOR3, If(Template.IS_DARK_THEME, -18, -6))
        End Get
    End Property

    ' *** Helpers ***
    Public Shared Function Shade(ByVal c As Color, ByVal amount As Integer) As Color
        ' Alpha is kept. Each channel gets the same offset and is clamped, e.g. (250,10,100)
        ' shaded by 12 gives (255,22,112).
        Return Color.FromArgb(c.A, Clamp(c.R + amount), Clamp(c.G + amount), Clamp(c.B + amount))
    End Function

    ''' <summary>
    ''' Ratio is limited to 0..1. At 0 the result is from, and at 1 it is the towards RGB with
    ''' from's alpha.
    ''' </summary>
    Public Shared Function Blend(ByVal from As Color, ByVal towards As Color, ByVal ratio As Single) As Color
        If ratio < 0F Then ratio = 0F
        If ratio > 1F Then ratio = 1F

        ' CInt makes the channel difference an Integer, so a negative difference does not overflow
        ' Byte. Example: R 40 toward 200 at 0.25 gives 40+160*0.25=80.
        Return Color.FromArgb(
            from.A,
            Clamp(CInt(from.R + (CInt(towards.R) - from.R) * ratio)),
            Clamp(CInt(from.G + (CInt(towards.G) - from.G) * ratio)),
            Clamp(CInt(from.B + (CInt(towards.B) - from.B) * ratio)))
    End Function

    Private Shared Function Clamp(ByVal value As Integer) As Integer
        If value < 0 Then Return 0
        If value > 255 Then Return 255
        Return value
    End Function
End Class
