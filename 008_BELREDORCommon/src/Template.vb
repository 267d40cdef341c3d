''' <summary>
''' The colours of the current theme that every screen reads. The values are those of the light
''' theme; the client sets the fields when it loads a theme file (TEMPLATE_FILE_NAME).
''' </summary>
Public Module Template

    Public Event OnThemeChange()

    Public IS_DARK_THEME As Boolean
    Public TEMPLATE_FILE_NAME As String = String.Empty
    Public TEMPLATE_COLOR_INDEX As Integer

    ''' <summary> One row per colour scheme: (index, 0) the main colour, 1 its light and 2 its dark shade. </summary>
    Public TEMPLATE_COLORS(,) As Color = {
        {Color.FromArgb(0, 120, 212), Color.FromArgb(222, 236, 249), Color.FromArgb(0, 90, 158)},
        {Color.FromArgb(16, 124, 16), Color.FromArgb(223, 246, 221), Color.FromArgb(11, 90, 11)},
        {Color.FromArgb(135, 100, 184), Color.FromArgb(237, 230, 246), Color.FromArgb(92, 46, 145)},
        {Color.FromArgb(202, 80, 16), Color.FromArgb(253, 231, 218), Color.FromArgb(142, 56, 11)}}

    Public BACKGROUND_COLOR As Color = Color.White
    Public CHAT_BG_COLOR As Color = Color.White
    Public LEFT_BG_COLOR As Color = Color.FromArgb(245, 246, 248)
    Public LEFT_MENU_COLOR As Color = Color.FromArgb(238, 240, 243)
    Public FORE_COLOR As Color = Color.FromArgb(33, 33, 33)
    Public LIGHT_COLOR As Color = Color.Gray
    Public LINK_FORE_COLOR As Color = Color.FromArgb(0, 102, 204)
    Public ALERT_COLOR As Color = Color.FromArgb(220, 53, 69)
    Public STATUS_COLOR As Color = Color.FromArgb(40, 167, 69)
    Public DISABLED_COLOR As Color = Color.FromArgb(160, 160, 160)
    Public SELECT_BLUE_COLOR As Color = Color.FromArgb(0, 120, 212)

    Public HEADER_COLOR As Color = Color.FromArgb(245, 246, 248)
    Public HEADER_COLOR2 As Color = Color.White
    Public HEADER_FORE_COLOR As Color = Color.FromArgb(33, 33, 33)
    Public HEADER_FORE_COLOR2 As Color = Color.FromArgb(64, 64, 64)
    Public HEADER_FORE_COLOR3 As Color = Color.FromArgb(96, 96, 96)
    Public RIGHT_HEADER_COLOR As Color = Color.FromArgb(245, 246, 248)
    Public DATE_HEADER_COLOR As Color = Color.FromArgb(238, 240, 243)

    Public ACTIVE_BG_COLOR As Color = Color.White
    Public ACTIVE_BG_COLOR2 As Color = Color.White
    Public ACTIVE_BORDER_COLOR As Color = Color.FromArgb(0, 120, 212)
    Public INACTIVE_BG_COLOR As Color = Color.FromArgb(240, 240, 240)
    Public POPUP_INACTIVE_BG_COLOR As Color = Color.FromArgb(240, 240, 240)
    Public POPUP_BG_COLOR As Color = Color.White

    Public CONTROL_BG_COLOR As Color = Color.FromArgb(224, 224, 224)
    Public CONTROL_CAPTION_COLOR As Color = Color.FromArgb(96, 96, 96)
    Public CONTROL_CAPTION_MOUSE_OVER_COLOR As Color = Color.FromArgb(33, 33, 33)
    Public CONTROL_SEP_COLOR As Color = Color.FromArgb(224, 224, 224)
    Public CONTROL_SEP_COLOR2 As Color = Color.FromArgb(235, 235, 235)
    Public STYLE_CONTROL_LEFT_BG_COLOR As Color = Color.FromArgb(245, 246, 248)
    Public EDIT_BG_COLOR As Color = Color.White
    Public EDIT_BORDER_COLOR As Color = Color.FromArgb(204, 204, 204)

    Public DETAIL_BG_COLOR As Color = Color.White
    Public DETAIL_BG_COLOR2 As Color = Color.FromArgb(248, 249, 250)
    Public DETAIL_FORE_COLOR As Color = Color.FromArgb(33, 33, 33)
    Public DETAIL_SELECTION_COLOR As Color = Color.FromArgb(222, 236, 249)
    Public DETAIL_SEP_COLOR As Color = Color.FromArgb(230, 230, 230)
    Public DETAIL_SEP_COLOR2 As Color = Color.FromArgb(240, 240, 240)

    Public ROW_SEL_BG_COLOR As Color = Color.FromArgb(222, 236, 249)
    Public ROW_SEL_FORE_COLOR As Color = Color.FromArgb(33, 33, 33)
    Public ROW_DISABLED_BG_COLOR As Color = Color.FromArgb(245, 245, 245)
    Public ROW_GROUP_FORE_COLOR As Color = Color.FromArgb(96, 96, 96)

    Public PANEL_SPLIT_COLOR As Color = Color.FromArgb(230, 230, 230)
    Public LINE_SEP_COLOR As Color = Color.FromArgb(230, 230, 230)
    Public CHAT_TAB_SEP As Color = Color.FromArgb(230, 230, 230)
    Public CHAT_NAME_HEADER As Color = Color.FromArgb(0, 90, 158)
    Public CHAT_TOOLBAR_COLOR As Color = Color.FromArgb(245, 246, 248)
    Public PERSONAL_MESSAGE_FORE_COLOR As Color = Color.Gray
    Public SCROLLBAR_SCROLL_COLOR As Color = Color.FromArgb(193, 193, 193)

    Public PLUGIN_FORE_COLOR As Color = Color.FromArgb(33, 33, 33)
    Public PLUGIN_FORE_COLOR2 As Color = Color.FromArgb(64, 64, 64)
    Public PLUGIN_FORE_COLOR3 As Color = Color.FromArgb(96, 96, 96)
    Public PLUGIN_FORE_COLOR4 As Color = Color.FromArgb(128, 128, 128)
    Public PLUGIN_SEP_COLOR As Color = Color.FromArgb(230, 230, 230)
    Public PLUGIN_SEARCH_BOX_COLOR As Color = Color.FromArgb(240, 241, 243)
    Public PLUGIN_SEARCH_BOX_FORE_COLOR As Color = Color.FromArgb(64, 64, 64)
    Public PLUGIN_SEARCH_BOX_BORDER_COLOR As Color = Color.FromArgb(224, 224, 224)
    Public PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR As Color = Color.FromArgb(0, 120, 212)

    ''' <summary>
    ''' A text colour saved as the default black ("Black", "#000000" ...) is shown in the theme's
    ''' fore colour, so default text stays readable on a dark background; any other colour is kept.
    ''' </summary>
    Public Function ConvertTemplateForeColor(ByVal color As String) As String
        Dim c As String = color.Trim().ToLowerInvariant()
        If c = "" OrElse c = "black" OrElse c = "#000000" OrElse c = "#000" Then
            Return Modcommon.FromColor(FORE_COLOR)
        End If
        Return color
    End Function

    ''' <summary> In a "font|size|color|flags" text format, the colour goes through ConvertTemplateForeColor. </summary>
    Public Function ReplaceTemplateForeColor(ByVal format As String) As String
        If String.IsNullOrEmpty(format) Then Return String.Empty
        Dim tokens As String() = format.Split("|"c)
        If tokens.Length > 2 Then tokens(2) = ConvertTemplateForeColor(tokens(2))
        Return String.Join("|", tokens)
    End Function

End Module
