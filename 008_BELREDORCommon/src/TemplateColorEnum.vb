''' <summary>
''' Names three template colors: chat background, separator and top.
''' </summary>
Public Enum TemplateColorEnum
    CHAT_BG_COLOR
    CHAT_SEP_COLOR
    CHAT_TOP_COLOR
End Enum
