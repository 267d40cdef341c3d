Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol


''' <summary>
''' Wraps one OMConnection for a connected user and relays its traffic outward. setConnection hooks
''' the connection's Received and Disconnected events to the subclass's OnReceived and
''' onDisconnected, which pass data on through RaiseEvent_Received and RaiseEvent_Disconnected. Send
''' and BindSend are left to subclasses. Setting JID derives User_Id and Key from it.
''' CloseConnection closes the connection before Dispose unhooks it, while the IDisposable path also
''' drops the connection and resets User_Id and Key, once.
''' </summary>
MustInherit Class User
    Implements IDisposable

    Private _received As Byte()
    Private _pooling As Boolean
    Private _jid As Jid
    Protected _userConnection As OMConnection

    Private _User_Id As Integer
    Private _Key As String
    Private _IsTempUser As Boolean
    Private _Display_Name As String
    Private _GroupName As String


    Public Event Received(ByVal u As User, ByVal b As Byte())
    Public Event Disconnected(ByVal u As User, ByVal e As EventArgs)

    Public Property User_Id As Integer
        Get
            Return _User_Id
        End Get
        Set(value As Integer)
            _User_Id = value
        End Set
    End Property

    Public Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            _Key = value
        End Set
    End Property

    Public Property IsTempUser As Boolean
        Get
            Return _IsTempUser
        End Get
        Set(value As Boolean)
            _IsTempUser = value
        End Set
    End Property

    Public Property Display_Name As String
        Get
            Return _Display_Name
        End Get
        Set(value As String)
            _Display_Name = value
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
        End Set
    End Property

    Public Property JID As Jid
        Get
            Return _jid
        End Get
        Set(value As Jid)
            _jid = value
            ' The user part of the JID must be numeric text: "42" gives User_Id 42. Anything else
            ' makes CInt throw after _jid has already been replaced, so User_Id and Key keep the
            ' values from the previous JID.
            User_Id = CInt(_jid.User)
            Key = _jid.Bare
        End Set
    End Property

    ''' <summary>
    ''' False whenever no connection has been attached, or it was dropped by CloseConnection or
    ''' Dispose(True).
    ''' </summary>
    Public Overridable ReadOnly Property isConnected As Boolean
        Get
            If _userConnection IsNot Nothing Then
                Return _userConnection.isConnected
            End If
            Return False
        End Get
    End Property

    Public Property Pooling() As Boolean
        Get
            Return _pooling
        End Get
        Set(ByVal value As Boolean)
            _pooling = value
        End Set
    End Property


    Public Property ReceivedBuffer() As Byte()
        Get
            Return _received
        End Get
        Set(ByVal value As Byte())
            _received = value
        End Set
    End Property


    Public Sub setConnection(ByVal c As OMConnection)
        _userConnection = c
        ' Each call adds another subscription. Call RemoveConnection before attaching a different
        ' connection or calling this again, or the old connection keeps delivering events to this
        ' user.
        AddHandler _userConnection.Received, New OMConnection.ReceivedEventHandler(AddressOf OnReceived)
        AddHandler _userConnection.Disconnected, New OMConnection.DisconnectedEventHandler(AddressOf onDisconnected)
    End Sub

    Public Sub RemoveConnection()
        ' RemoveHandler matches a new delegate to the same method on the same instance, so this
        ' undoes setConnection. The connection reference itself is kept.
        RemoveHandler _userConnection.Received, New OMConnection.ReceivedEventHandler(AddressOf OnReceived)
        RemoveHandler _userConnection.Disconnected, New OMConnection.DisconnectedEventHandler(AddressOf onDisconnected)
    End Sub

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The connection is closed first, then Dispose clears its Authenticated flag and unhooks the
    ''' handlers, and only then is the reference dropped. Any exception is swallowed, so a failed
    ''' close leaves _userConnection set.
    ''' </summary>
    Public Overridable Sub CloseConnection()
        Try
            If _userConnection IsNot Nothing Then
                _userConnection.CloseConnection()
            End If
            Me.Dispose()
            _userConnection = Nothing
        Catch
        End Try
    End Sub

    Protected MustOverride Sub OnReceived(ByVal s As OMConnection, ByVal b As Byte())
    Protected MustOverride Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)

    Public MustOverride Sub Send(ByVal b As Byte())
    Public MustOverride Sub Send(ByVal el As protocol.Element)
    Public MustOverride Sub BindSend(el As protocol.Element)

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise its events, so subclasses fire Received and
    ''' Disconnected through these helpers.
    ''' </summary>
    Protected Sub RaiseEvent_Received(ByVal s As User, ByVal b As Byte())
        RaiseEvent Received(s, b)
    End Sub

    Protected Sub RaiseEvent_Disconnected(ByVal s As User, ByVal e As EventArgs)
        RaiseEvent Disconnected(s, e)
    End Sub

    ''' <summary>
    ''' Unlike Dispose(True), this keeps _userConnection, User_Id and Key, so the object can still
    ''' be closed afterwards.
    ''' </summary>
    Public Overridable Sub Dispose()
        Try
            If _userConnection IsNot Nothing Then
                _userConnection.Authenticated = False
                RemoveHandler _userConnection.Received, New OMConnection.ReceivedEventHandler(AddressOf OnReceived)
                RemoveHandler _userConnection.Disconnected, New OMConnection.DisconnectedEventHandler(AddressOf onDisconnected)
            End If
        Catch
        End Try
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes the reset run only once. It is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                '' dispose managed state (managed objects).
                Me.Dispose()
                _userConnection = Nothing
                User_Id = 0
                Key = String.Empty
            End If
        End If
        Me.disposedValue = True
    End Sub

    'This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub FinalizeDispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
