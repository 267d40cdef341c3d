''' <summary>
''' The cmd values of the chat-room, profile-picture and output-action messages the server sends, and the attribute
''' names of the iPhone voice-message hash (CAD.MessageHashValueForIphone). No client in this repo reads them, so
''' each takes the matching server command of 019 where there is one, else its own value.
''' </summary>
Public Enum CHAT_ROOM_COMMAND
    DELETE_ROOM = 1
End Enum

Public Enum CommandValue
    cvPROFILE_PICTURE = CAD.UPDATE_PROFILE_PIC
End Enum

Public Enum OUTPUT_ACTION_COMMANDS
    STATUS_HISTORY = 1
End Enum

Public Module PushNotificationConstants
    Public Const ConstMessageHashValueForIphoneAttributeR As String = "r"
    Public Const ConstMessageHashValueForIphoneAttributeK As String = "k"
End Module
