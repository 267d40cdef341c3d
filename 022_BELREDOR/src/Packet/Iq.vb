Imports BELREDOR.Packet.protocol.client

Namespace Packet.protocol.iq
    Public Module Uri
        Public Const ROSTER As String = "jabber:iq:roster"
        Public Const BIND As String = "urn:ietf:params:xml:ns:xmpp-bind"
        Public Const SESSION As String = "urn:ietf:params:xml:ns:xmpp-session"
        Public Const DISCO_INFO As String = "http://jabber.org/protocol/disco#info"
        Public Const DISCO_ITEMS As String = "http://jabber.org/protocol/disco#items"
        Public Const VCARD As String = "vcard-temp"
        Public Const PUBSUB As String = "http://jabber.org/protocol/pubsub"
        Public Const VERSION As String = "jabber:iq:version"
        Public Const [PRIVATE] As String = "jabber:iq:private"
        Public Const MUC_ADMIN As String = "http://jabber.org/protocol/muc#admin"
    End Module

    ''' <summary>An IQ whose payload is a typed child created on demand.</summary>
    Public Class PayloadIq(Of T As {Element, New})
        Inherits client.IQ

        Public Sub New()
        End Sub

        Public Sub New(type As IqType)
            MyBase.New(type)
            Query = New T()
        End Sub

        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub

        Protected Function GetPayload() As T
            Dim p As T = SelectSingleElement(Of T)()
            If p Is Nothing Then
                p = New T()
                AddChild(p)
            End If
            Return p
        End Function
    End Class

    Public Class Roster
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.ROSTER
        End Sub

        Public Function GetRoster() As RosterItem()
            Return SelectElements(Of RosterItem)().ToArray()
        End Function

        Public ReadOnly Property Items As RosterItem()
            Get
                Return GetRoster()
            End Get
        End Property

    End Class

    Public Class RosterItem
        Inherits protocol.RosterItem
    End Class

    Public Class RosterIq
        Inherits PayloadIq(Of Roster)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property Roster As Roster
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Bind
        Inherits Element
        Public Sub New()
            MyBase.New("bind")
            [Namespace] = Uri.BIND
        End Sub
        Public Sub New(resource As String)
            Me.New()
            Me.Resource = resource
        End Sub
        Public Sub New(jid As Jid)
            Me.New()
            Me.Jid = jid
        End Sub
        Public Property Resource As String
            Get
                Return GetTag("resource")
            End Get
            Set(value As String)
                SetTag("resource", value)
            End Set
        End Property
        Public Property Jid As Jid
            Get
                Dim j As String = GetTag("jid")
                If j Is Nothing Then Return Nothing
                Return New Jid(j)
            End Get
            Set(value As Jid)
                SetTag("jid", If(value Is Nothing, Nothing, value.ToString()))
            End Set
        End Property
    End Class

    Public Class BindIq
        Inherits PayloadIq(Of Bind)
        Public Sub New()
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(type As IqType, resource As String)
            MyBase.New(type)
            MyBase.Query = New Bind(resource)
        End Sub
        Public Sub New(type As IqType, [to] As Jid, resource As String)
            Me.New(type, resource)
            Me.To = [to]
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property Bind As Bind
            Get
                Return GetPayload()
            End Get
        End Property
        Public Shadows ReadOnly Property Query As Bind
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Session
        Inherits Element
        Public Sub New()
            MyBase.New("session")
            [Namespace] = Uri.SESSION
        End Sub
    End Class

    Public Class SessionIq
        Inherits PayloadIq(Of Session)
        Public Sub New()
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(type As IqType, [to] As Jid)
            MyBase.New(type)
            Me.To = [to]
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
    End Class

    Public Class DiscoInfo
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.DISCO_INFO
        End Sub
        Public Property Node As String
            Get
                Return GetAttribute("node")
            End Get
            Set(value As String)
                SetAttribute("node", value)
            End Set
        End Property
        Public Function GetFeatures() As DiscoFeature()
            Return SelectElements(Of DiscoFeature)().ToArray()
        End Function
    End Class

    Public Class DiscoFeature
        Inherits Element
        Public Sub New()
            MyBase.New("feature")
            [Namespace] = Uri.DISCO_INFO
        End Sub
        Public Property Var As String
            Get
                Return GetAttribute("var")
            End Get
            Set(value As String)
                SetAttribute("var", value)
            End Set
        End Property
    End Class

    Public Class DiscoIdentity
        Inherits Element
        Public Sub New()
            MyBase.New("identity")
            [Namespace] = Uri.DISCO_INFO
        End Sub
        Public Property Category As String
            Get
                Return GetAttribute("category")
            End Get
            Set(value As String)
                SetAttribute("category", value)
            End Set
        End Property
        Public Property Type As String
            Get
                Return GetAttribute("type")
            End Get
            Set(value As String)
                SetAttribute("type", value)
            End Set
        End Property
        Public Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property
    End Class

    Public Class DiscoInfoIq
        Inherits PayloadIq(Of DiscoInfo)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property DiscoInfo As DiscoInfo
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class DiscoItems
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.DISCO_ITEMS
        End Sub
        Public Property Node As String
            Get
                Return GetAttribute("node")
            End Get
            Set(value As String)
                SetAttribute("node", value)
            End Set
        End Property
        Public Function GetDiscoItems() As DiscoItem()
            Return SelectElements(Of DiscoItem)().ToArray()
        End Function
    End Class

    Public Class DiscoItem
        Inherits Element
        Public Sub New()
            MyBase.New("item")
            [Namespace] = Uri.DISCO_ITEMS
        End Sub
        Public Property Jid As Jid
            Get
                Return GetAttributeJid("jid")
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property
        Public Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property
        Public Property Node As String
            Get
                Return GetAttribute("node")
            End Get
            Set(value As String)
                SetAttribute("node", value)
            End Set
        End Property
    End Class

    Public Class DiscoItemsIq
        Inherits PayloadIq(Of DiscoItems)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property DiscoItems As DiscoItems
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Vcard
        Inherits Element
        Public Sub New()
            MyBase.New("vCard")
            [Namespace] = Uri.VCARD
        End Sub
        Public Property Photo As Photo
            Get
                Return SelectSingleElement(Of Photo)()
            End Get
            Set(value As Photo)
                RemoveTag("PHOTO")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
    End Class

    Public Class Photo
        Inherits Element
        Public Sub New()
            MyBase.New("PHOTO")
        End Sub

        ''' <summary>The picture's format by its TYPE (image/jpeg, image/png, image/gif, image/bmp), else Nothing.</summary>
        Public ReadOnly Property ImageFormat As Drawing.Imaging.ImageFormat
            Get
                Select Case LCase(GetTag("TYPE"))
                    Case "image/jpeg", "image/jpg" : Return Drawing.Imaging.ImageFormat.Jpeg
                    Case "image/png" : Return Drawing.Imaging.ImageFormat.Png
                    Case "image/gif" : Return Drawing.Imaging.ImageFormat.Gif
                    Case "image/bmp" : Return Drawing.Imaging.ImageFormat.Bmp
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>The picture of BINVAL (base64), or Nothing when there is none.</summary>
        Public ReadOnly Property Image As Drawing.Image
            Get
                Dim b64 As String = GetTag("BINVAL")
                If String.IsNullOrEmpty(b64) Then Return Nothing
                Return Drawing.Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(b64)))
            End Get
        End Property

        ''' <summary>Stores the picture in the format given as BINVAL and its TYPE.</summary>
        Public Sub SetImage(img As Drawing.Image, format As Drawing.Imaging.ImageFormat)
            Dim ms As New IO.MemoryStream
            img.Save(ms, format)
            SetTag("TYPE", "image/" & format.ToString().ToLowerInvariant())
            SetTag("BINVAL", Convert.ToBase64String(ms.ToArray()))
        End Sub
    End Class

    Public Class VcardIq
        Inherits PayloadIq(Of Vcard)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property Vcard As Vcard
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Pubsub
        Inherits Element
        Public Sub New()
            MyBase.New("pubsub")
            [Namespace] = Uri.PUBSUB
        End Sub
        Public ReadOnly Property Subscriptions As Subscriptions
            Get
                Dim s As Subscriptions = SelectSingleElement(Of Subscriptions)()
                If s Is Nothing Then
                    s = New Subscriptions()
                    AddChild(s)
                End If
                Return s
            End Get
        End Property
    End Class

    Public Class Subscriptions
        Inherits Element
        Public Sub New()
            MyBase.New("subscriptions")
        End Sub
        Public Sub AddSubscription(s As Subscriber)
            AddChild(s)
        End Sub
    End Class

    Public Class Subscriber
        Inherits Element
        Public Sub New()
            MyBase.New("subscription")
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

    Public Class PubsubIq
        Inherits PayloadIq(Of Pubsub)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property PubSub As Pubsub
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class Version
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.VERSION
        End Sub
        Public Property Name As String
            Get
                Return GetTag("name")
            End Get
            Set(value As String)
                SetTag("name", value)
            End Set
        End Property
        Public Property Ver As String
            Get
                Return GetTag("version")
            End Get
            Set(value As String)
                SetTag("version", value)
            End Set
        End Property
    End Class

    Public Class VersionIq
        Inherits PayloadIq(Of Version)
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property Version As Version
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Class [Private]
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.PRIVATE
        End Sub
    End Class

    Public Class PrivateIq
        Inherits PayloadIq(Of [Private])
        Public Sub New()
            MyBase.New(IqType.get)
        End Sub
        Public Sub New(type As IqType)
            MyBase.New(type)
        End Sub
        Public Sub New(iq As client.IQ)
            MyBase.New(iq)
        End Sub
        Public ReadOnly Property [Private] As [Private]
            Get
                Return GetPayload()
            End Get
        End Property
    End Class

    Public Enum SubscriptionType
        none
        [to]
        from
        both
        remove
    End Enum

    ''' <summary>MUC status codes.</summary>
    Public Enum RoomStatus
        SelfPresence = 110
    End Enum

    Public Enum RoomRole
        none
        visitor
        participant
        moderator
    End Enum

    Public Enum RoomAffiliation
        none
        outcast
        member
        admin
        owner
    End Enum

    Public Class Admin
        Inherits Element
        Public Sub New()
            MyBase.New("query")
            [Namespace] = Uri.MUC_ADMIN
        End Sub
        Public Function GetItems() As AdminItem()
            Return SelectElements(Of AdminItem)().ToArray()
        End Function
        Public Sub AddItem(item As AdminItem)
            AddChild(item)
        End Sub
    End Class

    ''' <summary>Who did a room action (actor).</summary>
    Public Class RoomActor
        Inherits Element
        Public Sub New()
            MyBase.New("actor")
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

    ''' <summary>A room member: jid, nick, role, affiliation and the actor.</summary>
    Public Class AdminItem
        Inherits Element
        Public Sub New()
            MyBase.New("item")
        End Sub
        Public Property Actor As RoomActor
            Get
                Return SelectSingleElement(Of RoomActor)()
            End Get
            Set(value As RoomActor)
                RemoveTag("actor")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
        Public Property Jid As Jid
            Get
                Return GetAttributeJid("jid")
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property
        Public Property Role As RoomRole
            Get
                Return CType(Math.Max(0, CInt(GetAttributeEnum("role", GetType(RoomRole)))), RoomRole)
            End Get
            Set(value As RoomRole)
                SetAttribute("role", value.ToString())
            End Set
        End Property
        Public Property Affiliation As RoomAffiliation
            Get
                Return CType(Math.Max(0, CInt(GetAttributeEnum("affiliation", GetType(RoomAffiliation)))), RoomAffiliation)
            End Get
            Set(value As RoomAffiliation)
                SetAttribute("affiliation", value.ToString())
            End Set
        End Property
        Public Property Reason As String
            Get
                Return GetTag("reason")
            End Get
            Set(value As String)
                SetTag("reason", value)
            End Set
        End Property
    End Class


    Public Class Invite
        Inherits Element
        Public Sub New()
            MyBase.New("invite")
        End Sub
        Public Property [To] As Jid
            Get
                Return GetAttributeJid("to")
            End Get
            Set(value As Jid)
                SetAttribute("to", value)
            End Set
        End Property
        Public Property From As Jid
            Get
                Return GetAttributeJid("from")
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property
        Public Property Reason As String
            Get
                Return GetTag("reason")
            End Get
            Set(value As String)
                SetTag("reason", value)
            End Set
        End Property
    End Class

    Public Class Status
        Inherits Element
        Public Sub New()
            MyBase.New("status")
        End Sub
        Public Property Code As Integer
            Get
                Return GetAttributeInt("code")
            End Get
            Set(value As Integer)
                SetAttribute("code", value)
            End Set
        End Property
    End Class
End Namespace

Namespace Packet.protocol

    ''' <summary>An entry of the roster.</summary>
    Public Class RosterItem
        Inherits Element
        Public Sub New()
            MyBase.New("item")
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
        Public Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property
        Public Property Subscription As iq.SubscriptionType
            Get
                Return CType(Math.Max(0, CInt(GetAttributeEnum("subscription", GetType(iq.SubscriptionType)))), iq.SubscriptionType)
            End Get
            Set(value As iq.SubscriptionType)
                SetAttribute("subscription", value.ToString())
            End Set
        End Property
        Public Function GetGroups() As String()
            Return SelectElements("group").Select(Function(g) g.Value).ToArray()
        End Function
        Public Sub AddGroup(name As String)
            AddTag("group", name)
        End Sub
    End Class
End Namespace
