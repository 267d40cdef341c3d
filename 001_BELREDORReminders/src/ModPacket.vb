''' <summary>
''' Packet attribute values the calendar sends: "mt" 5 is a plug-in message, "cmd" 138 the user calendars
''' request (answered with cmd 138, ReminderModule.ProcessMessage) and 147 the events-as-file request.
''' </summary>
Public NotInheritable Class ModPacket
    Public Enum MessageType
        OutMessage = 5
    End Enum

    Public Enum OutMessageType
        CustomAppMessage = 138
        EventsFileRequest = 147
    End Enum
End Class
