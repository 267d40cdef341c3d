Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' The mt and cmd values of the server's plug-in messages (TaskActions, LeaveActions). Where a client in this repo
''' reads the message, its value is used: the task sync notice goes out as cmd 116 (WorkflowActions.SyncPlugin's, 001's
''' and 021's sync notice) in mt 13 (a notice to the users in dest), notes steps as cmd 75 (011 NotesModule's "sync notes"),
''' leave messages as cmd 134 (005 LeaveManagement's CAD.LEAVE); the rest take the matching server commands of 019.
''' </summary>
Public Enum PacketMessageType
    syncdata = CTF.MultiUsers
    notes = 5
    messageroom = MESSAGE_TYPE.CHAT_ROOM
End Enum

Public Enum PacketCommand
    SynchronizeTask = 116
    FetchNotesStep = 75
    CreateChatRoom = CAD.NEW_CHAT_ROOM
    GenericPushNotification = CAD.PUSH_USERDATA
End Enum

Public Class MsgAttrs
    Public Enum MessageType
        cmd = MESSAGE_TYPE.cmd_direct
    End Enum

    Public Enum Command
        userleavesall = 134
        getsettings = 134
    End Enum
End Class
