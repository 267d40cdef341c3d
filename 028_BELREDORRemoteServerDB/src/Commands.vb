Imports OM.Packet

Public Class Commands
    ''' <summary>
    ''' UInt16-backed message types; the explicit numbers keep each value fixed regardless of member
    ''' order.
    ''' </summary>
    Enum MESSAGE_TYPE As UInt16
        Others = 5
        ViewLog_Request = 15
    End Enum

    ''' <summary>
    ''' Command codes with explicit, non-contiguous values, so adding or moving a member never
    ''' shifts an existing code; a new member needs its own unused number.
    ''' </summary>
    Enum CAD As Integer

        Mail = 8
        ViewLog = 11
        NOOperation = 27
        RequestChatRoom = 44
        MailRead = 48
        EndLogSearch = 61
        DownloadFile = 66
        DownloadFileResponse = 67
        PluginUserFile = 73
        SyncNotes = 75
        AddGroupChatUsers = 80
        ActivityLog = 89
        RequestDeviceInfo = 100
        ResponseDeviceInfo = 101
        SyncSharedNotes = 110
        GroupChatUsers = 112
        ChatRoomProfile = 114
        DownloadRoomProfile = 115
        SyncPlugin = 116
        SyncTask = 118
        DownloadCalendarFile = 123
        DriveFileAction = 124
        DriveFiles = 125
        DeleteDriveFile = 127
        DriveFileVersions = 128
        DriveFileAllowedShare = 129
        DriveFileMove = 130
        DriveFileVersionKey = 131
        DriveTrashFiles = 132
        Leave = 134
        WhoLeave = 139
        RemoteServerConnected = 141
        PinMessage = 142

        ''' <summary>
        ''' From here the codes exceed 255, so they no longer fit in a single byte.
        ''' </summary>
        RemoteServerActions = 258 '0x00000102
        UserLoggedInAnotherDevice = 259 '0x00000103
        ' Custom commands RSChatModule relays; their numbers are given nowhere in the repo.
        Send_G_File_FILE = 260
        GroupChat = 261
        SingleChat = 262
        CreateRoom = 263

    End Enum
End Class
