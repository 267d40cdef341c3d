''' <summary>
''' The mt (MESSAGE_TYPE) and cmd (CAD) values of the server's packets and the kinds of
''' connection (CTF) a packet came in on. Names the client's BELREDOR.Common.Commands (008) or
''' the interlink plug-in (028) also has keep their numbers; the others are numbered from 1000, clear
''' of the literal numbers the files compare cmd and mt with. Where the files write a literal for a
''' name (mt 5 for Information, cmd 10 for OfflineMessage, flag 17 for Process_OfflineMessage), the name
''' has that number; the log server's (LSActions) names for what the other roles send under another
''' name (MT_UPDATECLIENT, MT_OFFLINE, CMD_FINDUSER) are the same values.
''' </summary>
Public Class Commands
    Public Enum CAD As Integer
        ADD_CONTACT = 1000
        ADD_CREDIT = 1001
        ADD_CREDIT_REPLY = 1002
        API_NOTIFICATION_CHATROOM = 1003
        API_SEND_E_INVITATION = 1004
        API_UPDATE_ROOM_INVITATION = 1005
        API_UPDATE_ROOM_PROFILE = 1006
        APPSHARE = 1007
        AS_UNKNOW_SFUSER = 1008
        AddUsersToMUC = 1009
        AfterSendMessage = 1010
        AllowShareDrive = 1011
        AllowShareFile = 129
        CHANGE_ONLINE_STATUS = 1013
        CHATROOM_CALL = 1014
        CHATROOM_INVITE_R = 1015
        CHAT_REQUEST = 1016
        CMD_ACTIVITYLOGMESSAGE = 1017
        CMD_CHECKUNREADIMS = 1018
        CMD_DELETECHATROOMLOG = 1019
        CMD_FINDUSER = OfflineMessage
        CMD_GETLOG = 1021
        CMD_GETLOGPATH = 1022
        CMD_NEWMESSAGE = 1023
        CMD_NOOP = 1024
        CMD_READLOGMESSAGE = 1025
        CMD_SAVENOTES = 1026
        CMD_SENTMESSAGE = 1027
        CMD_SYNC_SINGLE_SENT_MESSAGE = 1028
        CMD_UPDATECOMPANY = 1029
        CMD_UPDATE_ACTION_HISTORY = 1030
        CMD_UPDATE_USER_CATEGORY = 1031
        CMD_VOTED_GROUP_TEAM = 1032
        CONTACT_PHOTO = 1033
        CS_RE_SEND_TASK = 1034
        CUSTOM_ALERT = 1035
        ChatroomNotify = 1036
        ClearDeviceAccessKey = 1037
        ClientScreenshot = 1038
        ClientSettings = 1039
        RequestChatRoom = 44
        ContactRequest = 1040
        DeleteGroup = 1041
        DeviceHistory = 1042
        DriveFolders = 1043
        EXPAnswerBroadcast = 1044
        FORWARD_DATA_OTHER_USER = 1045
        GROUPCHAT = 1046
        GROUPCHAT_INVITE_USER = 1047
        GetAllDriveFileVersions = 128
        GetDriveFiles = 125
        GetLatestVersionKey = 131
        GetTrash = 132
        GetWorkflowJson = 1052
        GroupPresenceUpdate = 1053
        GroupVoiceCallAccepted = 1054
        INSERT_USER_INFO = 1055
        IQBlock = 1056
        IQCreateGroup = 1057
        IQGroups = 1058
        DOWNLOAD_FILE = 66
        IQPresence = 1059
        IQPrivacy = 1060
        IQRoster = 1061
        IQSignup = 1062
        IQVcard = 1063
        ' The contact-server role answers a login with (IQ_RESULT, LOGIN_RESPONSE) or
        ' (IQ_RESULT, IQ_ERROR), which the client listener reads as (Information, UserLoginSucceed)
        ' or (Information, UserLoginFail): the same values under two names.
        IQ_ERROR = UserLoginFail
        InviteUsersToMUC = 1064
        JoinGroup = 1065
        JoinTo = 1066
        JoinedGroup = 1067
        JsonData = 118 ' the plug-ins' task sync requests (020 CAD.SyncTask, 028 SyncTask)
        KEEP_ALIVE = 1069
        KICKUSER_CHATROOM = 1070
        LOGIN = 1071
        LOGIN_DIRECT_OK = 1072
        LOGIN_FAILED = 1073
        LOGIN_RESPONSE = UserLoginSucceed
        LOGOUT_ALL_DEVICES = 1074
        LOGOUT_OK = 1075
        LastSeenRoomUsers = 1076
        LeaveGroupChat = 1077
        LoginSuccessToUser = 1078
        MESSAGEGROUP = 1079
        MessageHashValueForIphone = 1080
        MessageUnRegisterKey = 1081
        NEW_CHAT_ROOM = 1082
        NOOP = 1083
        NOTIFY_ACC = 1084
        RequestDeviceInfo = 100
        ResponseDeviceInfo = 101
        NO_OPERATION = 1085
        OFFLINE_MSG = 1086
        OFFLINE_MSG_REQUEST = 1087
        OfflineMessage = 10
        PING_MAIN = 1089
        PLUGIN_DATA = 1090
        PRIMARY_MESSAGE = 1091
        PUSH_MESSAGE_SILENT = 1092
        PUSH_USERDATA = 1093
        PresenceUpdate = 1094
        PresenceUserLogin = 1095
        PushConnectionState = 1096
        RDMUC = 1097
        RDOTR = 1098
        REGISTER_EVENT_USER = 1099
        DriveFileAction = 124
        ' A remote server's test sign-in ("RST") is answered with REMOTE_SCREEN_REQUEST_ACCEPT, which the client
        ' listener reads as LoginSuccessToUser; a server link ("RS") with REMOTE_SCREEN_RESPONSE, read as
        ' ServerSwitchOver (CSConnection.RemoteServerLogin): the same values under two names.
        REMOTE_SCREEN_REQUEST_ACCEPT = LoginSuccessToUser
        DeleteDriveFile = 127
        DriveFileMove = 130
        REMOTE_SCREEN_RESPONSE = ServerSwitchOver
        REMOVE_USER_CHATROOM = 1102
        REQUEST_CHAT_STATUS = 1103
        ' The notes plug-in's steps, history and star (020 NotesActions.CAD, 011 NotesModule): 109, 110, 111, 145.
        REQUEST_SYNC_NOTES = 110
        RES_SYNC_USER = 1105
        ReceiveSMSPrivateNumber = 1106
        RegisterAbsenceMessage = 134 ' the leave requests: the clients' cmd 134 (028 Commands.Leave, 001, 005 CommandType.Plugin)
        RegisterDepartment = 1108
        Report = 1109
        RequestActiveVoiceCalls = 1110
        RequestNotesHistory = 111
        RequestNotesSteps = 109
        RequestTag = 1113
        MESSAGE = 172
        UserCalendar = 138 ' the other calendars: the calendar client's cmd 138 (001 ReminderModule, ModPacket.CustomAppMessage)
        RequestTempGroupChats = 1114
        Request_Offline_Message = 1115
        SAVE_CHAT_MESSAGE = 1116
        SEARCH_USER = 34
        SENDTEXTTOMOBILE = 1118
        SEND_E_INVITATION = 1119
        SET_DND = 1120
        STOVOICE = 1121
        STOW = 8 ' a mail (the mail plug-in's cmd 8): a copy to the sender's other sessions, and its log with the recipients' statuses
        SYNC_USER = 1123
        SYS_HELLO = 1124
        SYS_QUIT = 1125
        SendCancelFile = 1126
        SendFileComplete = 1127
        SendLeavesToAll = 1128
        ServerSwitchOver = 1129
        SetStarNotes = 145
        ShutDown = 1131
        SignoutAllDevices = 1132
        SignoutOtherDevice = 1133
        StatusUpdate = 1134
        TerminalClient = 1135
        ThirdPartyVideoConference = 1136
        TwitterRequest = 1137
        UPDATE_COLLEAGUES_GROUPS = 1138
        UPDATE_JDOMAIN_PUSH_TOKEN = 1139
        UPDATE_PROFILE_PIC = 1140
        UnsendChatMessage = 1141
        UpdateConfig = 1142
        UserLoginFail = 1143
        UserLoginSucceed = 1144
        UserOffline = 1145
        UserOnline = 1146
        VideoSpeaker = 1147
        VideoSpeakerTrack = 1148
        VoiceCallAccepted = 1149
        VoiceCodecSettings = 1150
        WhatsappMessage = 1151
        login_ok = 1152
        register_key = 1153
        ' 028's RemoteServerActions, the command of the interlink's rscmd messages (UserProfileHelper sends it as 258).
        rscmd = 258
    End Enum

    Public Enum MESSAGE_TYPE As UShort
        MESSAGE = 36
        NOTIFICATION = 39
        ALERT = 1000
        AUTHFAIL = 1001
        Binding = 1002
        CHATROOM_CALL = 1003
        CHATROOM_CONTROLLER = 1004
        CHAT_ROOM = 1005
        COMMAND_RESULT = 1006
        ' The contact-server role's answers come back under the mt of the request the client listener sent it
        ' (CTF.cs), which the client listener hands to the user in dest; its user lists, statuses and profiles
        ' (USERS, STATUS, CAM.CONTACT_PROFILE) go there under the same value.
        ChatWithInternalUsers = 3
        ChatWithMultiInternalUsers = 1008
        ChatWithMultiInternalUsersWithActivityLog = 1009
        ChatWithMultiInternalUsersWithDestAttribute = 1010
        ChatWithMultiInternalUsersWithLogFile = 1011
        DB_Process_Offline = 1012
        IQROSTER = 1013
        IQ_RESULT = Information
        Information = 5
        Login = 1015
        MESSAGE_NORMAL = 1016
        MT_OFFLINE = DB_Process_Offline
        MT_TEAM = 1018
        MT_UPDATECLIENT = Information
        MULTI_USERS = 1020
        NOTIFY_MAIL = 1021
        OFFLINE_MSG = 1022
        OFFLINE_MSG_PLUGIN = 1023
        OTHERS = 1024
        OUTPUT_ACTIONS = 1025
        PLUGIN_MESSAGE = 1026
        PRE_DEFINE = 1027
        PROTOCOL_IQ_ADMIN = 1028
        PROTOCOL_IQ_BULK = 1029
        SERVER = 1030
        SINGLE_USER = 1031
        STATUS = ChatWithInternalUsers
        SYSTEM_COMMAND = 1033
        SYSTEM_MESSAGE = 1034
        UPDATE_ROSTER = 1035
        USERS = ChatWithInternalUsers
        USER_CONFIG_UPDATED = 1037
        cmd_direct = 1038
    End Enum

    ''' <summary>The mt of the contact-server role's profile answer.</summary>
    Public Class CAM
        Public Const CONTACT_PROFILE As MESSAGE_TYPE = MESSAGE_TYPE.ChatWithInternalUsers
    End Class

    ''' <summary>The cmd values of the presence and status requests that ask for no sign-off / no recovery.</summary>
    Public Const NO_SIGNOFF_INACTIVE_USER As Integer = 1001
    Public Const NO_RECOVER_LAST_STATUS As Integer = 1002

    ''' <summary>The kinds of packet by their mt: 5 the plug-ins' requests (028's MESSAGE_TYPE.Others), 13 a notice to the
    ''' users in dest (WorkflowActions.SyncPlugin).</summary>
    Public Enum CTF As UShort
        [AS] = 1
        MultiUsers = 13
        OtherProcess = 5
        Process_OfflineMessage = 17
        cs = 3
        cs_MultiUsers = 6
        cs_logger = 7
        logger = 8
        ls = 9
        ss = 10
    End Enum
End Class
