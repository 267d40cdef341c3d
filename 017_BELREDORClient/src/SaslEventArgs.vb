''' <summary>
''' Carries the server's offered SASL mechanisms to OnSaslStart handlers and returns their choice.
''' Auto is True by default, and then SaslHandler overwrites Mechanism with its own pick. Setting
''' Auto to False keeps whatever Mechanism the handler set, and a Nothing Mechanism means no Auth is
''' sent.
''' </summary>
Public Class SaslEventArgs
    Private _auto As Boolean = True
    Private _mechanism As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal mechanisms As Packet.protocol.stream.Mechanisms)
        _mechanisms = mechanisms
    End Sub

    Public Property Auto() As Boolean
        Get
            Return _auto
        End Get
        Set(ByVal value As Boolean)
            _auto = value
        End Set
    End Property

    Public Property Mechanism() As String
        Get
            Return _mechanism
        End Get
        Set(ByVal value As String)
            _mechanism = value
        End Set
    End Property

    Private _mechanisms As Packet.protocol.stream.Mechanisms

    Public Property Mechanisms() As Packet.protocol.stream.Mechanisms
        Get
            Return _mechanisms
        End Get
        Set(ByVal value As Packet.protocol.stream.Mechanisms)
            _mechanisms = value
        End Set
    End Property

End Class
