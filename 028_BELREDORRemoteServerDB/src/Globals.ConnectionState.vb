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
End Enum
