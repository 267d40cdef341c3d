Imports BELREDOR.PeerServer.Protocol
Imports BELREDOR
Imports BELREDOR.Common.Commands
Imports OM.FileReader
Friend Class LogUserMessage
    Public user As XUser
    Public msg As BELREDOR.Packet.protocol.client.Message
    Public cmd As BELREDOR.Common.Commands.CAD
    Public dest As String
    ''' <summary>
    ''' Both flags stay False unless the caller passes them.
    ''' </summary>
    Public IsReactedMessage As Boolean
    Public IsVoteMessage As Boolean
    ''' <summary>
    ''' keep user messages in this format
    ''' </summary>
    ''' <param name="u">user object</param>
    ''' <param name="m">message object</param>
    ''' <param name="c">command CAD</param>
    ''' <param name="d">destination user name</param>
    ''' <param name="isReact">
    '''     True if the message is a reaction to other user. 
    ''' </param>
    ''' <param name="isVote">
    '''     True if the message is a vote.
    ''' </param>
    Public Sub New(ByVal u As User, ByVal m As BELREDOR.Packet.protocol.client.Message,
                   ByVal c As Common.Commands.CAD,
                   Optional ByVal d As String = "",
                   Optional ByVal isReact As Boolean = False,
                   Optional ByVal isVote As Boolean = False)
        ' Narrowing cast: a User that is not an XUser throws InvalidCastException here, and
        ' Nothing passes through as Nothing.
        user = CType(u, XUser)
        msg = m
        cmd = c
        ' Holds an empty string when the caller gives no destination user.
        dest = d
        IsReactedMessage = isReact
        IsVoteMessage = isVote
    End Sub
End Class
