Namespace Packet.protocol.client
    ''' <summary>Message types; the wire value is the (first-declared) name without a leading "_".</summary>
    Public Enum MessageType
        normal = -1
        [error]
        chat
        groupchat
        headline
        offline
        admin
        cfile
        mucchat
        PluginMST
        tag_system_notification
        chatconfirm
        Chatroom
        ChatWithInternalUsers
        Conference
        custom
        [Event]
        groupchannel
        groupchatconfirm
        groupchat_request
        info
        local
        Login
        MessageStar
        none
        NormalMessage
        normal_message
        OfflineMessage
        OpenMobile
        PHOTO
        Plugin
        PluginRequest
        raw
        ReceiptRequest
        Response
        S
        SecureMessage
        secure_chat
        [set]
        SetExpireNotification
        System
        XMPP
        ' The same types under the names the log-server and server-role files give them (the older
        ' peer server's log server reads chat, groupchat, custom and offline where LSActions reads these).
        Signal = chat
        GroupMessage = groupchat
        CustomMessage = custom
        chatlog = custom
        iq = custom
        data = custom
        Undefined = offline
        _ipacket = offline
    End Enum

    ''' <summary>Values of the cmd attribute.</summary>
    Public Enum CommandType
        Plugin = 134 ' the plug-ins' requests the server routes to its leave actions (as 028's Commands.Leave)
    End Enum

    ''' <summary>Values of the mt attribute of data messages: a logical request is one the server answers itself (its CTF.OtherProcess).</summary>
    Public Enum DataPacketType
        logical = 5
    End Enum

    Public Enum IqType
        [get]
        [set]
        result
        [error]
    End Enum

    Public Enum PresenceType
        available = -1
        subscribe
        subscribed
        unsubscribe
        unsubscribed
        unavailable
        invisible
        [error]
        probe
        offline
        newsfeed
    End Enum

    ''' <summary>Presence show values; NONE sends no show element.</summary>
    Public Enum ShowType
        NONE = -1
        away
        chat
        dnd
        xa
        offline
        available
        delete
        undefined
    End Enum

    Partial Public Class Message
        Inherits Packet

        Public Sub New()
            MyBase.New("message")
            [Namespace] = "jabber:client"
        End Sub

        Public Sub New([to] As Jid)
            Me.New()
            Me.To = [to]
        End Sub

        Public Sub New([to] As Jid, body As String)
            Me.New([to])
            Me.Body = body
        End Sub

        Public Sub New([to] As Jid, type As MessageType, body As String)
            Me.New([to], body)
            Me.Type = type
        End Sub

        Public Sub New([to] As Jid, from As Jid, body As String)
            Me.New([to], body)
            Me.From = from
        End Sub

        Public Sub New([to] As Jid, from As Jid, type As MessageType, body As String)
            Me.New([to], from, body)
            Me.Type = type
        End Sub

        Public Property Type As MessageType
            Get
                Return CType(GetTypeAttribute(GetType(MessageType), MessageType.normal), MessageType)
            End Get
            Set(value As MessageType)
                SetTypeAttribute(value, MessageType.normal)
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetTag("body")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("body") Else SetTag("body", value)
            End Set
        End Property

        Public Property Subject As String
            Get
                Return GetTag("subject")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("subject") Else SetTag("subject", value)
            End Set
        End Property

        Public Property Thread As String
            Get
                Return GetTag("thread")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("thread") Else SetTag("thread", value)
            End Set
        End Property
    End Class

    Public Class IQ
        Inherits Packet

        Public Sub New()
            MyBase.New("iq")
            [Namespace] = "jabber:client"
        End Sub

        ''' <summary>An IQ of this type with a new id, ready to send.</summary>
        Public Sub New(type As IqType)
            Me.New()
            Me.Type = type
            GenerateId()
        End Sub

        Public Sub New(type As IqType, [to] As Jid)
            Me.New(type)
            Me.To = [to]
        End Sub

        Public Sub New(type As IqType, from As Jid, [to] As Jid)
            Me.New(type, [to])
            Me.From = from
        End Sub

        ''' <summary>A typed copy of a parsed IQ.</summary>
        Public Sub New(iq As IQ)
            Me.New()
            CopyFrom(iq, Me)
        End Sub

        Public Property Type As IqType
            Get
                Return CType(GetTypeAttribute(GetType(IqType), IqType.get), IqType)
            End Get
            Set(value As IqType)
                SetTypeAttribute(value, Nothing)
            End Set
        End Property

        ''' <summary>The payload: the first child element that is not an error.</summary>
        Public Property Query As Element
            Get
                For Each e As Element In ChildNodes.OfType(Of Element)()
                    If Not TypeOf e Is [Error] Then Return e
                Next
                Return Nothing
            End Get
            Set(value As Element)
                Dim q As Element = Query
                If q IsNot Nothing Then q.Remove()
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        ''' <summary>This IQ made the result reply: to and from exchanged; id, attributes and the payload its callers set are kept.</summary>
        Public Function ToResult() As IQ
            Swap()
            Type = IqType.result
            Return Me
        End Function
    End Class

    Public Class Presence
        Inherits Packet

        Public Sub New()
            MyBase.New("presence")
            [Namespace] = "jabber:client"
        End Sub

        Public Sub New(show As ShowType, status As String)
            Me.New()
            Me.Show = show
            Me.Status = status
        End Sub

        Public Sub New(show As ShowType, status As String, priority As Integer)
            Me.New(show, status)
            Me.Priority = priority
        End Sub

        Public Property Type As PresenceType
            Get
                Return CType(GetTypeAttribute(GetType(PresenceType), PresenceType.available), PresenceType)
            End Get
            Set(value As PresenceType)
                SetTypeAttribute(value, PresenceType.available)
            End Set
        End Property

        Public Property Show As ShowType
            Get
                Dim s As String = GetTag("show")
                If String.IsNullOrEmpty(s) Then Return ShowType.NONE
                Try
                    Return CType([Enum].Parse(GetType(ShowType), s, True), ShowType)
                Catch ex As ArgumentException
                    Return ShowType.NONE
                End Try
            End Get
            Set(value As ShowType)
                If value = ShowType.NONE Then RemoveTag("show") Else SetTag("show", value.ToString())
            End Set
        End Property

        Public Property Status As String
            Get
                Return GetTag("status")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("status") Else SetTag("status", value)
            End Set
        End Property

        Public Property Priority As Integer
            Get
                Dim p As Integer
                Integer.TryParse(GetTag("priority"), p)
                Return p
            End Get
            Set(value As Integer)
                SetTag("priority", value.ToString())
            End Set
        End Property
    End Class

    Public Enum ErrorType
        cancel
        [continue]
        modify
        auth
        wait
    End Enum

    ''' <summary>Legacy numeric error codes.</summary>
    Public Enum ErrorCode
        Forbidden = 403
        ItemNotFound = 404
        NotAcceptable = 406
    End Enum

    ''' <summary>Error conditions; the element name is the member name with "_" as "-".</summary>
    Public Enum ErrorCondition
        bad_request
        conflict
        forbidden
        item_not_found
        not_acceptable
        not_allowed
        not_authorized
        internal_server_error
        service_unavailable
        NotAcceptable = not_acceptable
    End Enum

    ''' <summary>The error child of a stanza.</summary>
    Public Class [Error]
        Inherits Element

        Public Sub New()
            MyBase.New("error")
        End Sub

        Public Sub New(condition As ErrorCondition)
            Me.New()
            Me.Condition = condition
        End Sub

        Public Sub New(code As ErrorCode)
            Me.New()
            Me.Code = code
        End Sub

        Public Sub New(type As ErrorType, condition As ErrorCondition)
            Me.New(condition)
            Me.Type = type
        End Sub

        Public Property Type As ErrorType
            Get
                Return CType(GetAttributeEnum("type", GetType(ErrorType)), ErrorType)
            End Get
            Set(value As ErrorType)
                SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Property Code As ErrorCode
            Get
                Return CType(GetAttributeInt("code"), ErrorCode)
            End Get
            Set(value As ErrorCode)
                SetAttribute("code", CInt(value))
            End Set
        End Property

        Public Property Condition As ErrorCondition
            Get
                For Each e As Element In ChildNodes.OfType(Of Element)()
                    Dim c As ErrorCondition
                    If [Enum].TryParse(e.TagName.Replace("-", "_"), c) Then Return c
                Next
                Return ErrorCondition.bad_request
            End Get
            Set(value As ErrorCondition)
                For Each e As Element In ChildNodes.OfType(Of Element)().ToList()
                    If e.Namespace = "urn:ietf:params:xml:ns:xmpp-stanzas" Then e.Remove()
                Next
                AddChild(New Element([Enum].GetName(GetType(ErrorCondition), value).Replace("_", "-"), Nothing, "urn:ietf:params:xml:ns:xmpp-stanzas"))
            End Set
        End Property

        Public Property Message As String
            Get
                Return GetTag("text")
            End Get
            Set(value As String)
                SetTag("text", value)
            End Set
        End Property
    End Class
End Namespace

Namespace Packet.protocol
    Public Enum ServiceType
        UserLeaves
    End Enum

    ''' <summary>cmd values of system notifications; a plug-in command is the client's CommandType.Plugin.</summary>
    Public Enum SYSTEM_NOTIFICATIONS
        PLUGIN_COMMAND = client.CommandType.Plugin
    End Enum
End Namespace
