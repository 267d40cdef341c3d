Imports BELREDOR.Packet.protocol.stream

''' <summary>
''' Passed to OnSaslStart so that handlers can see the offered mechanisms and pick one.
''' </summary>
Public Class TSaslEventArgs
    Public Sub New()
    End Sub

    Public Sub New(ByVal mechanisms As Mechanisms)
        _m = mechanisms
    End Sub

    ''' <summary>
    ''' Defaults to True. While it is True, any Mechanism a handler set is replaced with PLAIN or
    ''' null.
    ''' </summary>
    Private _auto As Boolean = True
    Public Property Auto() As Boolean
        Get
            Return _auto
        End Get
        Set(ByVal value As Boolean)
            _auto = value
        End Set
    End Property

    Private _mech As String
    Public Property Mechanism() As String
        Get
            Return _mech
        End Get
        Set(ByVal value As String)
            _mech = value
        End Set
    End Property

    Private _m As Mechanisms
    Public Property Mechanisms() As Mechanisms
        Get
            Return _m
        End Get
        Set(ByVal value As Mechanisms)
            _m = value
        End Set
    End Property

End Class
