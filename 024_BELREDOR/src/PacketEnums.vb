Imports BELREDOR.ValvaTec.Commands

''' <summary>
''' The mt and cmd values of the server's plug-in messages (TaskActions, LeaveActions). Where a client in this repo
''' reads the message, its value is used: task sync goes out as cmd 165 (021 TaskModule's CAD.FORWARD) in mt 5 (the
''' mt of 020's task-sync messages), notes steps as cmd 75 (011 NotesModule's "sync notes"), leave messages as
''' cmd 134 (005 LeaveManagement's CAD.LEAVE); the rest take the matching server commands of 019.
''' </summary>
Public Enum PacketMessageType
    syncdata = 5
    notes = 5
    messageroom = MESSAGE_TYPE.CHAT_ROOM
End Enum

Public Enum PacketCommand
    SynchronizeTask = 165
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
