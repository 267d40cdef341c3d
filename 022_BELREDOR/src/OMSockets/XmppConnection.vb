' Built from 009 XmppConnection.vb (the copy left out there), public in OMSockets so 009, 022 and 024 share it.
Imports System.Net.Sockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client

Namespace OMSockets
''' <summary>
''' Wraps a PacketStream parser and re-raises its events with the connection as sender. It also
''' carries per-connection session state. Subclasses supply the transport through Send.
''' </summary>
Public MustInherit Class XmppConnection
    Inherits OMConnection
    ''' <summary>
    ''' The constructor creates this parser. After ClearStreamParser it is Nothing, and
    ''' PushStreamData then fails and logs until CreateStreamParser runs again.
    ''' </summary>
    Private _PacketStream As BELREDOR.Packet.protocol.PacketStream
    Private _Binded As Boolean
    Private _SslSupport As Boolean
    Private _TLSStarted As Boolean
    Private _AuthData As Object
    Private _Jid As BELREDOR.Packet.Jid
    Private _Resource As String
    Private _MessageTuner As TuneMessage
    Private _ValidConnection As Boolean
    Private _version As String
    Private _IsMobileClient As Boolean
    Private _MobileKey As String

    Public Event OnStreamStart(sender As OMConnection, e As BELREDOR.Packet.protocol.Node)
    Public Event OnStreamElement(sender As OMConnection, e As BELREDOR.Packet.protocol.Node)
    Public Event OnStreamEnd(sender As OMConnection, e As BELREDOR.Packet.protocol.Node)
    Public Event OnStreamError(sender As OMConnection, ex As Exception)

    Public Sub New()
        Try
            Me.CreateStreamParser()
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the header from GetStreamHeader through this connection's own parser instead of the
    ''' socket. Whatever the parser raises for it reaches subscribers through the same OnStream
    ''' events as received data.
    ''' </summary>
    Public Sub StartPushStream()
        Try
            Dim ss As Stream = CType(Me.GetStreamHeader(), Stream)
            Me.PushStreamData(Func.StringToBytes(ss.ToString()))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same header as StartPushStream, but out through the subclass's Send.
    ''' </summary>
    Public Sub SendStreamHeader()
        Try
            Dim ss As Stream = CType(Me.GetStreamHeader(), Stream)
            Send(ss)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The header element uses the "stream" prefix and the jabber:client default namespace. Its
    ''' ToString form is what StartPushStream pushes.
    ''' </summary>
    Private Function GetStreamHeader() As BELREDOR.Packet.protocol.Element
        Dim ss As New Stream()
        ss.Prefix = "stream"
        ss.DefaultNamespace = "jabber:client"
        Return ss
    End Function

    Public MustOverride Overloads Sub Send(m As BELREDOR.Packet.protocol.Element)

    ''' <summary>
    ''' Calling this again replaces _PacketStream with a new parser. The old parser keeps its
    ''' handlers bound to this connection.
    ''' </summary>
    Public Sub CreateStreamParser()
        Try
            Me._PacketStream = New PacketStream()
            AddHandler Me._PacketStream.OnStreamStart, New Action(Of Object, Node)(AddressOf Me.RaiseEvent_StreamStart)
            AddHandler Me._PacketStream.OnStreamElement, New Action(Of Object, Node)(AddressOf Me.RaiseEvent_StreamElement)
            AddHandler Me._PacketStream.OnStreamEnd, New Action(Of Object, Node)(AddressOf Me.RaiseEvent_StreamEnd)
            AddHandler Me._PacketStream.OnStreamError, New Action(Of Object, Exception)(AddressOf Me.RaiseEvent_StreamError)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when no parser exists or when Clear throws. Otherwise it returns True and the
    ''' same parser object stays in use.
    ''' </summary>
    Public Function ResetStreamParser() As Boolean
        Dim ret As Boolean
        Try
            If Me._PacketStream IsNot Nothing Then
                Me._PacketStream.Clear()
                ret = True
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
        Return ret
    End Function

    Public Sub ClearStreamParser()
        Try
            If Me._PacketStream Is Nothing Then
                Exit Sub
            End If
            Me.ResetStreamParser()
            ' Fresh delegates still remove the handlers, because delegate equality compares target
            ' and method. Every failure in this method is swallowed without logging.
            RemoveHandler Me._PacketStream.OnStreamStart, New Action(Of Object, Node)(AddressOf Me.RaiseEvent_StreamStart)
            RemoveHandler Me._PacketStream.OnStreamElement, New Action(Of Object, Node)(AddressOf Me.RaiseEvent_StreamElement)
            RemoveHandler Me._PacketStream.OnStreamEnd, New Action(Of Object, Node)(AddressOf Me.RaiseEvent_StreamEnd)
            RemoveHandler Me._PacketStream.OnStreamError, New Action(Of Object, Exception)(AddressOf Me.RaiseEvent_StreamError)
            Me._PacketStream = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Public Sub PushStreamData(b As Byte())
        Try
            ' The whole array is pushed. A Nothing array or a missing parser throws here and is
            ' only logged.
            Me._PacketStream.Push(b, 0, b.Length)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Re-raising with Me as sender lets subscribers tell which connection the node belongs to. The
    ''' catch keeps a subscriber's exception from propagating back into the parser's Push call.
    ''' </summary>
    Protected Sub RaiseEvent_StreamStart(sender As Object, e As Node)
        Try
            RaiseEvent OnStreamStart(Me, e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Sub RaiseEvent_StreamElement(sender As Object, e As Node)
        Try
            RaiseEvent OnStreamElement(Me, e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Sub RaiseEvent_StreamEnd(sender As Object, e As Node)
        Try
            RaiseEvent OnStreamEnd(Me, e)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Sub RaiseEvent_StreamError(sender As Object, ex As Exception)
        Try
            RaiseEvent OnStreamError(Me, ex)
        Catch ex1 As Exception
            Func.AppendFile(ex1)
        End Try
    End Sub

    ''' <summary>
    ''' The setter swaps the parser without moving handlers. A parser assigned here raises nothing
    ''' through this connection's events unless it is wired separately.
    ''' </summary>
    Public Property PacketStream() As BELREDOR.Packet.protocol.PacketStream
        Get
            Return Me._PacketStream
        End Get
        Set(ByVal value As BELREDOR.Packet.protocol.PacketStream)
            Me._PacketStream = value
        End Set
    End Property

    Public Property Binded() As Boolean
        Get
            Return Me._Binded
        End Get
        Set(ByVal value As Boolean)
            Me._Binded = value
        End Set
    End Property


    Public Property SslSupport() As Boolean
        Get
            Return Me._SslSupport
        End Get
        Set(ByVal value As Boolean)
            Me._SslSupport = value
        End Set
    End Property


    Public Property TLSStarted() As Boolean
        Get
            Return Me._TLSStarted
        End Get
        Set(ByVal value As Boolean)
            Me._TLSStarted = value
        End Set
    End Property

    Public Property AuthData() As Object
        Get
            Return Me._AuthData
        End Get
        Set(ByVal value As Object)
            Me._AuthData = value
        End Set
    End Property

    Public Property Jid() As BELREDOR.Packet.Jid
        Get
            Return Me._Jid
        End Get
        Set(ByVal value As BELREDOR.Packet.Jid)
            Me._Jid = value
        End Set
    End Property

    Public Property Resource() As String
        Get
            Return Me._Resource
        End Get
        Set(ByVal value As String)
            Me._Resource = value
        End Set
    End Property

    Public Property MessageTuner() As TuneMessage
        Get
            Return Me._MessageTuner
        End Get
        Set(ByVal value As TuneMessage)
            Me._MessageTuner = value
        End Set
    End Property

    Public Property ValidConnection() As Boolean
        Get
            Return _ValidConnection
        End Get
        Set(ByVal value As Boolean)
            _ValidConnection = value
        End Set
    End Property

    ''' <summary>A short-lived connection (push or test) that never stands for the user's session.</summary>
    Public Property IsTempConnection As Boolean
    Public Property IsSSLConnection As Boolean
    Public Property IsTerminalClient As Boolean
    Public Property DeviceID As String
    Public Property NetworkID As Short
    Public Property DisplayName As String
    Public Property MobileVoiceKey As String
    Public Property TempDeviceDetails As String
    Public Property TwoWayAuthCode As String
    Public Property TwoWayAuthTime As DateTime
    Public Property LastActiveTime As DateTime

    ''' <summary>
    ''' Now is local time, not UTC.
    ''' </summary>
    Public Sub SetLastActiveTime()
        LastActiveTime = Now
    End Sub

    Public Property IsMobileClient() As Boolean
        Get
            Return _IsMobileClient
        End Get
        Set(ByVal value As Boolean)
            _IsMobileClient = value
        End Set
    End Property

    Public Property MobileKey As String
        Get
            Return _MobileKey
        End Get
        Set(ByVal value As String)
            _MobileKey = value
        End Set
    End Property

    ''' <summary>
    ''' Setting any Version, even Nothing, also marks the connection as a mobile client. Clearing
    ''' IsMobileClient later leaves Version unchanged.
    ''' </summary>
    Public Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
            IsMobileClient = True
        End Set
    End Property

End Class
End Namespace
