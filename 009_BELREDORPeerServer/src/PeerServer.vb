''' <summary>
''' Lists the fields of a CSV log record in declaration order, so each member's default value counts
''' up from zero: CreatedTime is 0, UserID is 1 and MessageID is 4.
''' </summary>
Enum CsvLogEnum
    CreatedTime
    UserID
    Type
    DisplayName
    MessageID
    Message
    IsUnread
    GroupChatKey
    IsGroupChat
    IsFile
    IsCustomMessage
    MailType
    MailSubject
    FilesAttached
    PluginID
    FromServerKey
    IsEdit
    IsDelete
    IsSecure
    AutoClose
    IsApiNotify
    ApiColor
    IsApiAlert
    IsDelivered
    IsGroupChatSubject
    MailToUsers
    MailCCUsers
    IsRightsideNotify
    IsVoiceCall
    IsPluginFile
    ReplyMessageID
    IsAcknowledgementMessage
    ApiTitle
    AtNotificationUser
    IsAtNotification
    FileDescription
    IsHTML
    IsPeer
    MailToNames
    MailCCNames
    RemoteServerID
    IsReactedMessage
    TableName
    IsVotedMessage
End Enum
''' <summary>
''' A separate two-member order in which MessageID is 0 and CreatedTime is 1, the reverse of their
''' order in CsvLogEnum.
''' </summary>
Enum CsvReadLogEnum
    MessageID
    CreatedTime
End Enum
