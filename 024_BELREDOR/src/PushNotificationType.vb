''' <summary>
''' Push notification kinds numbered from 1, which leaves zero unnamed.
''' </summary>
Public Enum PushNotificationType
    Chat = 1
    GroupChat = 2
    GroupChatInvite = 3
    File = 4
    Announcement = 5
    VoiceChat = 6
    Reminder = 7
    SeenReminder = 8
End Enum
