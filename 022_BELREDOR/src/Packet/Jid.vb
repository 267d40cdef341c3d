' BELREDOR.Packet: the protocol object model shared by the client, the plug-ins and the servers.
Namespace Packet
    ''' <summary>An address user@server/resource.</summary>
    Public Class Jid
        Public Property User As String
        Public Property Server As String
        Public Property Resource As String

        Public Sub New()
        End Sub

        Public Sub New(jid As String)
            If jid Is Nothing Then Return
            Dim s As String = jid
            Dim slash As Integer = s.IndexOf("/"c)
            If slash >= 0 Then
                Resource = s.Substring(slash + 1)
                s = s.Substring(0, slash)
            End If
            Dim at As Integer = s.IndexOf("@"c)
            If at >= 0 Then
                User = s.Substring(0, at)
                Server = s.Substring(at + 1)
            Else
                Server = s
            End If
        End Sub

        Public Sub New(user As String, server As String, resource As String)
            Me.User = user
            Me.Server = server
            Me.Resource = resource
        End Sub

        ''' <summary>user@server, without the resource.</summary>
        Public ReadOnly Property Bare As String
            Get
                If String.IsNullOrEmpty(User) Then Return Server
                Return User & "@" & Server
            End Get
        End Property

        Public ReadOnly Property BareJid As Jid
            Get
                Return New Jid(User, Server, Nothing)
            End Get
        End Property

        Public ReadOnly Property HasResource As Boolean
            Get
                Return Not String.IsNullOrEmpty(Resource)
            End Get
        End Property

        ''' <summary>A server address: no user part.</summary>
        Public ReadOnly Property IsServer As Boolean
            Get
                Return String.IsNullOrEmpty(User)
            End Get
        End Property

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Resource) Then Return Bare
            Return Bare & "/" & Resource
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            Return String.Equals(ToString(), obj.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().ToLowerInvariant().GetHashCode()
        End Function

        Public Shared Widening Operator CType(jid As String) As Jid
            If jid Is Nothing Then Return Nothing
            Return New Jid(jid)
        End Operator

        Public Shared Operator =(a As Jid, b As Jid) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As Jid, b As Jid) As Boolean
            Return Not a = b
        End Operator
    End Class
End Namespace

Namespace Packet
    ''' <summary>Ids for stanzas built apart from a Packet; one series with Packet.GenerateId.</summary>
    Public Class Id
        Public Shared Function GetNextId() As String
            Return "om_" & Threading.Interlocked.Increment(protocol.Packet._idCounter).ToString()
        End Function
    End Class
End Namespace
