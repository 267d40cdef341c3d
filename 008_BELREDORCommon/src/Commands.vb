''' <summary>
''' The mt (MESSAGE_TYPE) and cmd (CAD, CMDS) attribute values of the client's messages. The values
''' that the interlink plug-in (028 Commands) also uses are the same numbers.
''' </summary>
Public Class Commands
    Public Enum MESSAGE_TYPE As UShort
        Others = 5
        ViewLog_Request = 15
        ADMIN = 20
        ADMINANNOUNCEMENT = 21
        APP_DATA = 22
        CAD = 23
        CHAT_GROUP_MAIL = 24
        CONFERENCE = 25
        CROSS_INSTANCE = 26
        LARGE_STORAGE = 27
        Log = 28
        LOG_OFFLINE_MESSAGE = 29
        MAIL = 30
        MAIL_MESSAGE_SERVER_TO_SERVER = 31
        MAIL_MESSAGE_TO_USER = 32
        MAIL_SERVER_SERVER = 33
        MAILREAD = 34
        ' A mail to users of the sender's server (dest) and to another server: the server's routes (019 CTF) MultiUsers and AS.
        MailTo = 13
        MESSAGE = 1
        MT_EMAIL_GROUP = 37
        MT_EMAIL_GROUP_REMOTE = 38
        NOTIFICATION = 39
        OFFLINE_MESSAGE = 40
        OTHER_MESSAGE = 41
        POLL_SEND_USERS = 42
        ReplyTo = 1
        SEND_LOG_MESSAGE = 44
        SERVER_MESSAGE = 13
        SYSTEM = 46
    End Enum
    Public Enum CAD As Integer
        ADD_USER_TO_MUC = 150
        CAD_CHECK_OFFLINE_MSG_FOR_LU = 151
        CAD_DOWNLOADFILE = 152
        CAD_OFFLINEFILECANCEL = 153
        CAD_SIIQ = 154
        CALL_REQUEST = 155
        CANCEL_FILE = 156
        CHANGE_INFORMATION = 157
        CHAT_CONFERENCE = 158
        CreateExistingFile = 159
        DOWNLOAD_AVATAR = 160
        DOWNLOAD_FILE = 66
        drive_file_allowtoshare = 129
        drive_file_data = 124
        drive_file_delete = 127
        drive_file_folder_list = 130
        drive_file_latest_version_key = 131
        drive_file_versions_list = 128
        drive_files_list = 125
        drive_trash_files = 132
        FILE_CONFERENCE = 162
        ' A drive file's download request: the server's DOWNLOAD_FILE with the drivefile attribute.
        file_transfer_request = 66
        ' The share window reads the answer to its drive_file_data request under this name (the list under 124).
        filealreadyexists = drive_file_data
        FORWARD = 116
        GET_OTHER_USER_INFORMATION = 166
        GetUserCalendars = 138 ' the other calendars (001 ReminderModule's cmd 138)
        LEAVE = 134
        LEAVE_GROUP_CHAT = 168
        LEAVE_REQUEST = 169
        LeaveCalendar = 170
        LEAVEUPDATE = 171
        MESSAGE = 172
        NONE = 173
        NoOperation = 27
        OTTASK_SYNC = 118
        PING_HISTORY = 175
        REMOVE_USER = 176
        REQUEST_STREAM_HOST_PORT = 177
        REQUEST_STREAM_HOSTS_TO_OCCUPANTS = 178
        RESPONSE_STREAM_HOST_PORT = 179
        SaveExistingFile = 180
        SIMPLE_PUSH = 181
        UPLOAD_AVATAR = 182
        UPLOAD_FILE = 183
        UPLOAD_OFFLINE_MESSAGE = 184
        UPLOAD_STREAM_HOSTS = 185
        UserCalendar = 186
    End Enum
    Public Enum CMDS As Integer
        MAIL_READ_INFO = 300
    End Enum

    Public Enum LeaveManagementStatus As Short
        LEAVE_PENDING = 0
        LEAVE_APPROVE = 1
        LEAVE_DECLINE = 2
        LEAVE_CANCEL = 3
    End Enum

    ''' <summary> Drive folder actions go as drive_file_data; a shared file that may not be shared is refused as filealreadyexists. </summary>
    Public Const CreateFolder As CAD = CAD.drive_file_data
    Public Const UnShareableFile As CAD = CAD.filealreadyexists
End Class
