''' <summary>
''' Declares file direction values, numbered from zero, and an ordered list of file detail fields.
''' </summary>
Enum File_TYPE
    None
    FromUser ' 1=From User
    ToUser
End Enum
Enum FILE_DETAIL
    FromKey
    FromResource
    FromDisplayname
    SilentMode
    CustomFoler
    MessageID
    ChatRoom
    EncKey
    OrgHash
    RetryFile
    CreatedTime
End Enum
