''' <summary>Switches shared by the server libraries.</summary>
Public Module Constants
    ''' <summary>Writes connection traces to the log when True.</summary>
    Public TRACE_LOG As Boolean = False
    ''' <summary>Writes the server's timer and packet traces (TraceLog) when True.</summary>
    Public gTrace As Boolean = False

    ''' <summary>Port of the plug-in web server (WebServerListener) that clients load plug-in pages from.</summary>
    Public Const COMET_SERVER_PORT As Integer = 14130
    ''' <summary>Client port of a link server (ASListener's plain listener); cluster link servers reach each other on it.</summary>
    Public Const LINK_SERVER_PORT As Integer = 14120

    ''' <summary>The cmd values of the messages a server plug-in user handles (PluginUser).</summary>
    Public Enum Cmd As Integer
        SendOfflineFileReq = 1
        MessageDeliveryReceipt = 2
        CreateChatroom = 3
        TypingNotifictionOnMessage = 4
    End Enum
End Module
