Namespace Packet.protocol
    ''' <summary>The stream header element; ToString writes only its start tag.</summary>
    Public Class BaseStream
        Inherits XElement

        Public Const STREAM_NS As String = "http://etherx.jabber.org/streams"

        Public Sub New()
            MyBase.New("stream")
            Prefix = "stream"
            SetAttribute("xmlns:stream", STREAM_NS)
            SetAttribute("version", "1.0")
        End Sub

        ''' <summary>A typed copy of a parsed stream header, read in the given default namespace.</summary>
        Public Sub New(src As Element, defaultNamespace As String)
            Me.New()
            CopyFrom(src, Me)
            Me.DefaultNamespace = defaultNamespace
        End Sub

        Public Property DefaultNamespace As String
            Get
                Return [Namespace]
            End Get
            Set(value As String)
                [Namespace] = value
            End Set
        End Property

        Public Property Version As String
            Get
                Return GetAttribute("version")
            End Get
            Set(value As String)
                SetAttribute("version", value)
            End Set
        End Property


        Public Property Features As stream.Features
            Get
                Return SelectSingleElement(Of stream.Features)()
            End Get
            Set(value As stream.Features)
                RemoveTag("features")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        ''' <summary>The XML declaration and the open start tag, then any children (the features sent with it).</summary>
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>")
            sb.Append(StartTag(False))
            For Each n As Node In ChildNodes
                sb.Append(n.ToString())
            Next
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>A stream-level error (stream:error).</summary>
    Public Class [Error]
        Inherits Element

        Public Sub New()
            MyBase.New("error")
            Prefix = "stream"
        End Sub

        Public Sub New(condition As String)
            Me.New()
            AddChild(New Element(condition, Nothing, "urn:ietf:params:xml:ns:xmpp-streams"))
        End Sub
    End Class

    ''' <summary>A SASL mechanism at work: builds the auth request from the credentials.</summary>
    Public Class Mechanism
        Public Property Username As String
        Public Property Password As String
        Public Property Server As String
        Public Property MechanismType As stream.MechanismType

        ''' <summary>The auth element, as XML, with base64 of NUL, user name, NUL, password.</summary>
        Public Overridable Function AuthMessage() As String
            Dim b As Byte() = Encoding.UTF8.GetBytes(ControlChars.NullChar & Username & ControlChars.NullChar & Password)
            Return New stream.Auth(MechanismType, Convert.ToBase64String(b)).ToString()
        End Function

        ''' <summary>Handles a server challenge; these mechanisms send everything at once, so nothing is answered.</summary>
        Public Overridable Sub Parse(e As Node)
        End Sub
    End Class
End Namespace

Namespace Packet.protocol
    Public Class PlainMechanism
        Inherits Mechanism
        Public Sub New()
            MechanismType = stream.MechanismType.PLAIN
        End Sub
    End Class
End Namespace

Namespace Packet.protocol.client
    Public Class Stream
        Inherits BaseStream

        Public Sub New()
            DefaultNamespace = "jabber:client"
        End Sub

        Public Sub New(src As Element, defaultNamespace As String)
            MyBase.New(src, defaultNamespace)
        End Sub
    End Class
End Namespace

Namespace Packet.protocol.accept
    Public Class Stream
        Inherits BaseStream

        Public Sub New()
            DefaultNamespace = "jabber:component:accept"
        End Sub

        Public Sub New(src As Element, defaultNamespace As String)
            MyBase.New(src, defaultNamespace)
        End Sub
    End Class
End Namespace

Namespace Packet.Store
    Public Class SaslStore
        ''' <summary>The mechanism for a name such as PLAIN or CUSTOM-AUTH, or Nothing for an unknown name.</summary>
        Public Shared Function GetMechanism(name As String) As protocol.Mechanism
            Dim t As protocol.stream.MechanismType = protocol.stream.Mechanism.GetMechanismType(name)
            If t = protocol.stream.MechanismType.NONE Then Return Nothing
            If t = protocol.stream.MechanismType.PLAIN Then Return New protocol.PlainMechanism()
            Return New protocol.Mechanism With {.MechanismType = t}
        End Function
    End Class
End Namespace

Namespace Packet.protocol.stream
    Public Enum MechanismType
        NONE = -1
        PLAIN
        ANONYMOUS
        DIGEST_MD5
        CUSTOM_AUTH
        SECURID
    End Enum

    Public Enum SASLFailureType
        UNKNOWN_CONDITION = -1
        aborted
        account_disabled
        conflict
        connection_error
        credentials_expired
        encryption_required
        forbidden
        incorrect_encoding
        invalid_authcid
        invalid_authzid
        invalid_mechanism
        malformed_request
        mechanism_too_weak
        not_authorized
        not_permitted
        resource_limit_exceeded
        temporary_auth_failure
    End Enum

    Public Module SaslNs
        Public Const SASL As String = "urn:ietf:params:xml:ns:xmpp-sasl"
    End Module

    Public Class Features
        Inherits Element

        Public Sub New()
            MyBase.New("features")
            Prefix = "stream"
        End Sub

        Public Property Mechanisms As Mechanisms
            Get
                Return SelectSingleElement(Of Mechanisms)()
            End Get
            Set(value As Mechanisms)
                RemoveTag("mechanisms")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        Public Property SupportsBind As Boolean
            Get
                Return HasTag("bind")
            End Get
            Set(value As Boolean)
                RemoveTag("bind")
                If value Then AddChild(New iq.Bind())
            End Set
        End Property


        Public Property SupportsStartTls As Boolean
            Get
                Return HasTag("starttls")
            End Get
            Set(value As Boolean)
                RemoveTag("starttls")
                If value Then AddChild(New StartTls())
            End Set
        End Property

        Public Property StartTls As StartTls
            Get
                Return SelectSingleElement(Of StartTls)()
            End Get
            Set(value As StartTls)
                RemoveTag("starttls")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        Public Property Register As Register
            Get
                Return SelectSingleElement(Of Register)()
            End Get
            Set(value As Register)
                RemoveTag("register")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        Public Property SupportsRegistration As Boolean
            Get
                Return HasTag("register")
            End Get
            Set(value As Boolean)
                RemoveTag("register")
                If value Then AddChild(New Register())
            End Set
        End Property
    End Class

    Public Class Mechanisms
        Inherits Element

        Public Sub New()
            MyBase.New("mechanisms")
            [Namespace] = SASL
        End Sub

        Public Function GetMechanisms() As Mechanism()
            Return SelectElements(Of Mechanism)().ToArray()
        End Function

        Public Function SupportsMechanism(type As MechanismType) As Boolean
            Return GetMechanisms().Any(Function(m) m.MechanismType = type)
        End Function
    End Class

    Public Class Mechanism
        Inherits Element

        Public Sub New()
            MyBase.New("mechanism")
        End Sub

        Public Sub New(type As MechanismType)
            Me.New()
            MechanismType = type
        End Sub

        Public Property MechanismType As MechanismType
            Get
                Return GetMechanismType(Value)
            End Get
            Set(value As MechanismType)
                Me.Value = GetMechanismName(value)
            End Set
        End Property

        ''' <summary>The wire name: the member name with "_" as "-" (CUSTOM_AUTH is CUSTOM-AUTH).</summary>
        Public Shared Function GetMechanismName(type As MechanismType) As String
            If type = MechanismType.NONE Then Return Nothing
            Return type.ToString().Replace("_", "-")
        End Function

        Public Shared Function GetMechanismType(name As String) As MechanismType
            Dim t As MechanismType
            If name IsNot Nothing AndAlso [Enum].TryParse(name.Replace("-", "_"), True, t) Then Return t
            Return MechanismType.NONE
        End Function
    End Class

    Public Class Auth
        Inherits Element

        Public Sub New()
            MyBase.New("auth")
            [Namespace] = SASL
        End Sub

        Public Sub New(type As MechanismType, text As String)
            Me.New()
            MechanismType = type
            Value = text
        End Sub

        Public Property MechanismType As MechanismType
            Get
                Return Mechanism.GetMechanismType(GetAttribute("mechanism"))
            End Get
            Set(value As MechanismType)
                SetAttribute("mechanism", Mechanism.GetMechanismName(value))
            End Set
        End Property
    End Class

    Public Class Challenge
        Inherits Element
        Public Sub New()
            MyBase.New("challenge")
            [Namespace] = SASL
        End Sub
    End Class

    Public Class Response
        Inherits Element
        Public Sub New()
            MyBase.New("response")
            [Namespace] = SASL
        End Sub
    End Class

    Public Class Success
        Inherits Element
        Public Sub New()
            MyBase.New("success")
            [Namespace] = SASL
        End Sub
    End Class

    Public Class SASLFailure
        Inherits Element

        Public Sub New()
            MyBase.New("failure")
            [Namespace] = SASL
        End Sub

        Public Sub New(condition As SASLFailureType)
            Me.New()
            Me.Condition = condition
        End Sub

        ''' <summary>The failure condition, the child element named like the member with "_" as "-".</summary>
        Public Property Condition As SASLFailureType
            Get
                For Each e As Element In ChildNodes.OfType(Of Element)()
                    Dim t As SASLFailureType
                    If [Enum].TryParse(e.TagName.Replace("-", "_"), True, t) Then Return t
                Next
                Return SASLFailureType.UNKNOWN_CONDITION
            End Get
            Set(value As SASLFailureType)
                For Each e As Element In ChildNodes.OfType(Of Element)().ToList()
                    e.Remove()
                Next
                If value <> SASLFailureType.UNKNOWN_CONDITION Then AddChild(New Element(value.ToString().Replace("_", "-")))
            End Set
        End Property
    End Class

    Public Class StartTls
        Inherits Element
        Public Sub New()
            MyBase.New("starttls")
            [Namespace] = "urn:ietf:params:xml:ns:xmpp-tls"
        End Sub
    End Class

    Public Class Proceed
        Inherits Element
        Public Sub New()
            MyBase.New("proceed")
            [Namespace] = "urn:ietf:params:xml:ns:xmpp-tls"
        End Sub
    End Class

    Public Class Register
        Inherits Element
        Public Sub New()
            MyBase.New("register")
            [Namespace] = "http://jabber.org/features/iq-register"
        End Sub
    End Class
End Namespace
