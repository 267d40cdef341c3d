Namespace Packet.protocol.x
    Public Enum XDataFormType
        form
        submit
        cancel
        result
    End Enum

    Public Enum FieldType
        Unknown = -1
        [boolean]
        fixed
        hidden
        jid_multi
        jid_single
        list_multi
        list_single
        text_multi
        text_private
        text_single
    End Enum

    ''' <summary>A data form (jabber:x:data).</summary>
    Public Class Data
        Inherits Element
        Public Sub New()
            MyBase.New("x")
            [Namespace] = "jabber:x:data"
        End Sub
        Public Sub New(type As XDataFormType)
            Me.New()
            Me.Type = type
        End Sub
        Public Property Type As XDataFormType
            Get
                Return CType(Math.Max(0, CInt(GetAttributeEnum("type", GetType(XDataFormType)))), XDataFormType)
            End Get
            Set(value As XDataFormType)
                SetAttribute("type", value.ToString())
            End Set
        End Property
        Public Function GetFields() As Field()
            Return SelectElements(Of Field)().ToArray()
        End Function
        Public Function AddField(f As Field) As Field
            AddChild(f)
            Return f
        End Function
        Public Function GetField(var As String) As Field
            Return GetFields().FirstOrDefault(Function(f) f.Var = var)
        End Function
    End Class

    Public Class Field
        Inherits Element
        Public Sub New()
            MyBase.New("field")
        End Sub
        Public Sub New(type As FieldType)
            Me.New()
            Me.Type = type
        End Sub
        Public Property Var As String
            Get
                Return GetAttribute("var")
            End Get
            Set(value As String)
                SetAttribute("var", value)
            End Set
        End Property
        Public Property Label As String
            Get
                Return GetAttribute("label")
            End Get
            Set(value As String)
                SetAttribute("label", value)
            End Set
        End Property
        ''' <summary>The field type; the wire name has "-" where the member has "_".</summary>
        Public Property Type As FieldType
            Get
                Dim t As FieldType
                Dim v As String = GetAttribute("type")
                If v IsNot Nothing AndAlso [Enum].TryParse(v.Replace("-", "_"), t) Then Return t
                Return FieldType.Unknown
            End Get
            Set(value As FieldType)
                If value = FieldType.Unknown Then RemoveAttribute("type") Else SetAttribute("type", value.ToString().Replace("_", "-"))
            End Set
        End Property
        ''' <summary>The first value.</summary>
        Public Function GetValue() As String
            Return GetTag("value")
        End Function
        Public Sub SetValue(value As String)
            SetTag("value", value)
        End Sub
        Public Property FieldValue As String
            Get
                Return GetValue()
            End Get
            Set(value As String)
                SetValue(value)
            End Set
        End Property
        Public Sub AddValue(value As String)
            AddTag("value", value)
        End Sub
        Public Function GetValues() As String()
            Return SelectElements("value").Select(Function(v) v.Value).ToArray()
        End Function
        Public Function GetOptions() As [Option]()
            Return SelectElements(Of [Option])().ToArray()
        End Function
        Public Function AddOption() As [Option]
            Dim o As New [Option]
            AddChild(o)
            Return o
        End Function
    End Class

    Public Class [Option]
        Inherits Element
        Public Sub New()
            MyBase.New("option")
        End Sub
        Public Property Label As String
            Get
                Return GetAttribute("label")
            End Get
            Set(value As String)
                SetAttribute("label", value)
            End Set
        End Property
        Public Function GetValue() As String
            Return GetTag("value")
        End Function
        Public Sub SetValue(value As String)
            SetTag("value", value)
        End Sub
    End Class

    ''' <summary>A value of a data-form field; its text is the value.</summary>
    Public Class Value
        Inherits Element
        Public Sub New()
            MyBase.New("value")
        End Sub
    End Class

    ''' <summary>Message events (jabber:x:event): delivery, display and the product's own flags.</summary>
    Public Class [Event]
        Inherits Element
        Public Sub New()
            MyBase.New("x")
            [Namespace] = "jabber:x:event"
        End Sub
        Public Property Id As String
            Get
                Return GetTag("id")
            End Get
            Set(value As String)
                SetTag("id", value)
            End Set
        End Property
        Private Function GetFlag(name As String) As Boolean
            Return HasTag(name)
        End Function
        Private Sub SetFlag(name As String, value As Boolean)
            RemoveTag(name)
            If value Then AddChild(New Element(name))
        End Sub
        Public Property Delivered As Boolean
            Get
                Return GetFlag("delivered")
            End Get
            Set(value As Boolean)
                SetFlag("delivered", value)
            End Set
        End Property
        Public Property Displayed As Boolean
            Get
                Return GetFlag("displayed")
            End Get
            Set(value As Boolean)
                SetFlag("displayed", value)
            End Set
        End Property
        Public Property Offline As Boolean
            Get
                Return GetFlag("offline")
            End Get
            Set(value As Boolean)
                SetFlag("offline", value)
            End Set
        End Property
        Public Property ServerDelivered As Boolean
            Get
                Return GetFlag("serverdelivered")
            End Get
            Set(value As Boolean)
                SetFlag("serverdelivered", value)
            End Set
        End Property
        Public Property Acknowledge As Boolean
            Get
                Return GetFlag("acknowledge")
            End Get
            Set(value As Boolean)
                SetFlag("acknowledge", value)
            End Set
        End Property
        Public Property Acknowledged As Boolean
            Get
                Return GetFlag("acknowledged")
            End Get
            Set(value As Boolean)
                SetFlag("acknowledged", value)
            End Set
        End Property
        Public Property Voted As Boolean
            Get
                Return GetFlag("voted")
            End Get
            Set(value As Boolean)
                SetFlag("voted", value)
            End Set
        End Property
        Public Property Reacted As Boolean
            Get
                Return GetFlag("reacted")
            End Get
            Set(value As Boolean)
                SetFlag("reacted", value)
            End Set
        End Property
    End Class

    ''' <summary>The photo hash sent with presence (vcard-temp:x:update).</summary>
    Public Class VcardUpdate
        Inherits Element
        Public Sub New()
            MyBase.New("x")
            [Namespace] = "vcard-temp:x:update"
        End Sub
        Public Property Photo As String
            Get
                Return GetTag("photo")
            End Get
            Set(value As String)
                SetTag("photo", value)
            End Set
        End Property
    End Class
End Namespace

Namespace Packet.protocol.client
    Partial Public Class Message
        Public Property XEvent As x.Event
            Get
                Return SelectSingleElement(Of x.Event)()
            End Get
            Set(value As x.Event)
                Dim old As x.Event = XEvent
                If old IsNot Nothing Then old.Remove()
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        ''' <summary>The chat state child (active, composing ...), None when absent.</summary>
        Public Property Chatstate As Extensions.chatstates.Chatstate
            Get
                For Each e As Element In ChildNodes.OfType(Of Element)()
                    Dim c As Extensions.chatstates.Chatstate
                    If e.Namespace = Extensions.chatstates.CHATSTATES AndAlso [Enum].TryParse(e.TagName, c) Then Return c
                Next
                Return Extensions.chatstates.Chatstate.None
            End Get
            Set(value As Extensions.chatstates.Chatstate)
                For Each e As Element In ChildNodes.OfType(Of Element)().Where(Function(c) c.Namespace = Extensions.chatstates.CHATSTATES).ToList()
                    e.Remove()
                Next
                If value <> Extensions.chatstates.Chatstate.None Then AddChild(New Element(value.ToString(), Nothing, Extensions.chatstates.CHATSTATES))
            End Set
        End Property

        Public Property XReplace As advanced.MessageReplace
            Get
                Return SelectSingleElement(Of advanced.MessageReplace)()
            End Get
            Set(value As advanced.MessageReplace)
                Dim old As advanced.MessageReplace = XReplace
                If old IsNot Nothing Then old.Remove()
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property
    End Class
End Namespace

Namespace Packet.protocol.Extensions.chatstates
    Public Module Uri
        Public Const CHATSTATES As String = "http://jabber.org/protocol/chatstates"
    End Module

    Public Enum Chatstate
        None
        active
        composing
        paused
        inactive
        gone
    End Enum
End Namespace
