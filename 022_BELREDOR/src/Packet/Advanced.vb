Imports BELREDOR.Packet.protocol.client

Namespace Packet.protocol.advanced
    Public Module Uri
        Public Const SI As String = "http://jabber.org/protocol/si"
        Public Const SI_FILE As String = "http://jabber.org/protocol/si/profile/file-transfer"
        Public Const FEATURE_NEG As String = "http://jabber.org/protocol/feature-neg"
        Public Const BYTESTREAMS As String = "http://jabber.org/protocol/bytestreams"
        Public Const PING As String = "urn:xmpp:ping"
    End Module

    ''' <summary>A stream-initiation offer (file transfer).</summary>
    Public Class SI
        Inherits Element
        Public Sub New()
            MyBase.New("si")
            [Namespace] = Uri.SI
        End Sub
        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property
        Public Property Profile As String
            Get
                Return GetAttribute("profile")
            End Get
            Set(value As String)
                SetAttribute("profile", value)
            End Set
        End Property
        Public Property File As File
            Get
                Return SelectSingleElement(Of File)()
            End Get
            Set(value As File)
                RemoveTag("file")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
        Public Property FeatureNeg As FeatureNeg
            Get
                Return SelectSingleElement(Of FeatureNeg)()
            End Get
            Set(value As FeatureNeg)
                RemoveTag("feature")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
    End Class

    Public Class SIIq
        Inherits iq.PayloadIq(Of SI)
        Public Sub New()
            MyBase.New(IqType.set)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property SI As SI
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Range
        Inherits Element
        Public Sub New()
            MyBase.New("range")
        End Sub
        Public Property Offset As Long
            Get
                Return GetAttributeLong("offset")
            End Get
            Set(value As Long)
                SetAttribute("offset", value)
            End Set
        End Property
        Public Property Length As Long
            Get
                Return GetAttributeLong("length")
            End Get
            Set(value As Long)
                SetAttribute("length", value)
            End Set
        End Property
    End Class

    ''' <summary>The file offered: name, size, hash, date and description.</summary>
    Public Class File
        Inherits Element
        Public Sub New()
            MyBase.New("file")
            [Namespace] = Uri.SI_FILE
        End Sub
        Public Sub New(name As String, size As Long)
            Me.New()
            Me.Name = name
            Me.Size = size
        End Sub
        Public Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property
        Public Property Size As Long
            Get
                Return GetAttributeLong("size")
            End Get
            Set(value As Long)
                SetAttribute("size", value)
            End Set
        End Property
        Public Property Hash As String
            Get
                Return GetAttribute("hash")
            End Get
            Set(value As String)
                SetAttribute("hash", value)
            End Set
        End Property
        Public Property [Date] As String
            Get
                Return GetAttribute("date")
            End Get
            Set(value As String)
                SetAttribute("date", value)
            End Set
        End Property
        Public Property Description As String
            Get
                Return GetTag("desc")
            End Get
            Set(value As String)
                SetTag("desc", value)
            End Set
        End Property
        Public Property Range As Range
            Get
                Return SelectSingleElement(Of Range)()
            End Get
            Set(value As Range)
                RemoveTag("range")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
    End Class

    ''' <summary>Feature negotiation carrying a data form.</summary>
    Public Class FeatureNeg
        Inherits Element
        Public Sub New()
            MyBase.New("feature")
            [Namespace] = Uri.FEATURE_NEG
        End Sub
        Public Property Data As x.Data
            Get
                Return SelectSingleElement(Of x.Data)()
            End Get
            Set(value As x.Data)
                RemoveTag("x")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
    End Class

    Public Class StreamHost
        Inherits Element
        Public Sub New()
            MyBase.New("streamhost")
        End Sub
        Public Sub New(jid As Jid, host As String, port As Integer)
            Me.New()
            Me.Jid = jid
            Me.Host = host
            Me.Port = port
        End Sub
        Public Property Jid As Jid
            Get
                Return GetAttributeJid("jid")
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property
        Public Property Host As String
            Get
                Return GetAttribute("host")
            End Get
            Set(value As String)
                SetAttribute("host", value)
            End Set
        End Property
        Public Property Port As Integer
            Get
                Return GetAttributeInt("port")
            End Get
            Set(value As Integer)
                SetAttribute("port", value)
            End Set
        End Property
    End Class

    Public Class StreamHostUsed
        Inherits Element
        Public Sub New()
            MyBase.New("streamhost-used")
        End Sub
        Public Sub New(jid As Jid)
            Me.New()
            Me.Jid = jid
        End Sub
        Public Property Jid As Jid
            Get
                Return GetAttributeJid("jid")
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property
    End Class

    ''' <summary>The bytestreams query: session id, stream hosts, the host used.</summary>
    Public Class ByteStream
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.BYTESTREAMS
        End Sub
        Public Property Sid As String
            Get
                Return GetAttribute("sid")
            End Get
            Set(value As String)
                SetAttribute("sid", value)
            End Set
        End Property
        Public Function GetStreamHosts() As StreamHost()
            Return SelectElements(Of StreamHost)().ToArray()
        End Function
        Public Function AddStreamHost(jid As Jid, host As String, port As Integer) As StreamHost
            Dim sh As New StreamHost(jid, host, port)
            AddChild(sh)
            Return sh
        End Function
        Public Sub AddStreamHost(sh As StreamHost)
            AddChild(sh)
        End Sub
        Public Property StreamHostUsed As StreamHostUsed
            Get
                Return SelectSingleElement(Of StreamHostUsed)()
            End Get
            Set(value As StreamHostUsed)
                RemoveTag("streamhost-used")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
        Public Property Activate As Jid
            Get
                Dim a As String = GetTag("activate")
                If a Is Nothing Then Return Nothing
                Return New Jid(a)
            End Get
            Set(value As Jid)
                If value Is Nothing Then RemoveTag("activate") Else SetTag("activate", value.ToString())
            End Set
        End Property
    End Class

    Public Class ByteStreamIq
        Inherits iq.PayloadIq(Of ByteStream)
        Public Sub New()
            MyBase.New(IqType.set)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public Shadows ReadOnly Property Query As ByteStream
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Ping
        Inherits Element
        Public Sub New()
            MyBase.New("ping")
            [Namespace] = Uri.PING
        End Sub
    End Class

    Public Class PingIq
        Inherits iq.PayloadIq(Of Ping)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
    End Class

    ''' <summary>Marks a message as the correction of an earlier one (replace id).</summary>
    Public Class MessageReplace
        Inherits Element
        Public Sub New()
            MyBase.New("replace")
            [Namespace] = "urn:xmpp:message-correct:0"
        End Sub
        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property
    End Class
End Namespace
