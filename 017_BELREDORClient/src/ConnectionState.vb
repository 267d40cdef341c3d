' Sign-in states of XMPPClient. Built from 028 Globals.ConnectionState.vb, with AuthenticateCode that SaslHandler uses; 028 reaches it through XMPPClient.
''' <summary>
''' Disconnected is 0 and so the default; inserting members renumbers later ones.
''' </summary>
Public Enum ConnectionState
    Disconnected
    Connecting
    ConnectionFailed
    Connected
    Authenticating
    Authenticated
    Binding
    Binded
    StartSession
    StartCompression
    Compressed
    SessionStarted
    Securing
    Registering
    Registered
    RequestDiscoItems
    ResponseDiscoItems
    RequestStreamer
    ResponseStreamer
    RequestByteStream
    ResponseByteStream
    None
    AuthenticateCode
End Enum

Public Delegate Sub SaslEventHandler(sender As Object, args As SaslEventArgs)
Public Delegate Sub IqCB(sender As Object, iq As IQ, data As Object)
