''' <summary>
''' A chat message to log, with its sender and command (written from MessageHandler.LogData and its
''' callers; the peer server's copy in 009 takes the client's command enum).
''' </summary>
Public Class LogUserMessage
    Public user As BELREDOR.OMUser.XUser
    Public msg As BELREDOR.Packet.protocol.client.Message
    Public cmd As BELREDOR.ValvaTec.Commands.CAD
    Public dest As String
    Public IsReactedMessage As Boolean
    Public IsVoteMessage As Boolean

    Public Sub New(ByVal u As BELREDOR.OMUser.User, ByVal m As BELREDOR.Packet.protocol.client.Message, ByVal c As BELREDOR.ValvaTec.Commands.CAD,
                   Optional ByVal d As String = "", Optional ByVal isReact As Boolean = False, Optional ByVal isVote As Boolean = False)
        user = CType(u, BELREDOR.OMUser.XUser)
        msg = m
        cmd = c
        dest = d
        IsReactedMessage = isReact
        IsVoteMessage = isVote
    End Sub
End Class

''' <summary>A read receipt to log, with its reader (written from MessageHandler.LogReadData).</summary>
Public Class LogReadMessage
    Public user As BELREDOR.OMUser.XUser
    Public msg As BELREDOR.Packet.protocol.client.Message

    Public Sub New(ByVal u As BELREDOR.OMUser.User, ByVal m As BELREDOR.Packet.protocol.client.Message)
        user = CType(u, BELREDOR.OMUser.XUser)
        msg = m
    End Sub
End Class
