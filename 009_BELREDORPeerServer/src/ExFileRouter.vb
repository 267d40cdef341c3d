' The peer server's entry of FileCollection: one running transfer around 009's own FileRouter.
' (024's ExFileRouter wraps the link server's OMUser.FileRouter and answers through its application
' servers, so it does not fit here.) Only the members SSActions uses.
Friend Class ExFileRouter
    Public ID As String
    Public FleRouter As FileRouter
    Public FileType As File_TYPE
    Public ClientUpdate As Boolean
    Public IsCancelFile As Boolean = False
    Public IsCompleted As Boolean = False
    Public IsLogFile As Boolean
    Public IsDownloadFile As Boolean
    Public LateSend As Boolean
    Public SessionID As String
    Public ResponseMessage As BELREDOR.Packet.protocol.client.IQ
    Public RequestSent As Boolean
    Public ToRequestCount As Short
End Class
