''' <summary>
''' Font size steps one to five, stored as unsigned 16-bit values.
''' </summary>
Public Enum DEFAULT_FONT_INC_SIZE As UInt16
    One = 1
    Two
    Three
    Four
    Five
End Enum
