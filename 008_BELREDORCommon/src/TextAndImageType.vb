''' <summary>
''' Content kinds numbered from one, so Plain is 1 and Text is 7.
''' </summary>
Public Enum TextAndImageType
    Plain = 1
    Notes
    Reminder
    Mail
    Desk
    Groups
    Text
End Enum
