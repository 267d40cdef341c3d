Namespace Packet.protocol
    ''' <summary>An element addressed with to, from and id.</summary>
    Public Class XElement
        Inherits Element

        Public Sub New()
        End Sub

        Public Sub New(tagName As String)
            MyBase.New(tagName)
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

        Public ReadOnly Property HasTo As Boolean
            Get
                Return HasAttribute("to")
            End Get
        End Property


        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property

        Public Property Language As String
            Get
                Return GetAttribute("xml:lang")
            End Get
            Set(value As String)
                SetAttribute("xml:lang", value)
            End Set
        End Property

        ''' <summary>Exchanges to and from, for a reply.</summary>
        Public Sub Swap()
            Dim t As String = GetAttribute("to")
            SetAttribute("to", GetAttribute("from"))
            SetAttribute("from", t)
        End Sub
    End Class

    ''' <summary>Base of the stanzas message, iq and presence.</summary>
    Public Class Packet
        Inherits XElement

        Friend Shared _idCounter As Long

        Public Sub New()
        End Sub

        Public Sub New(tagName As String)
            MyBase.New(tagName)
        End Sub

        ''' <summary>A new unique id, set on the stanza and returned.</summary>
        Public Function GenerateId() As String
            Dim n As Long = Threading.Interlocked.Increment(_idCounter)
            Id = "om_" & n.ToString()
            Return Id
        End Function

        ''' <summary>The stanza's error child, or Nothing.</summary>
        Public Property [Error] As client.Error
            Get
                Return SelectSingleElement(Of client.Error)()
            End Get
            Set(value As client.Error)
                RemoveTag("error")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

        ''' <summary>Reads the type attribute as a member of enumType (also accepting a leading "_").</summary>
        Protected Function GetTypeAttribute(enumType As Type, defaultValue As Object) As Object
            Dim v As String = GetAttribute("type")
            If String.IsNullOrEmpty(v) Then Return defaultValue
            For Each name As String In {v, "_" & v, v.Replace("-", "_")}
                Try
                    If [Enum].IsDefined(enumType, name) Then Return [Enum].Parse(enumType, name)
                Catch ex As ArgumentException
                End Try
            Next
            Try
                Return [Enum].Parse(enumType, v, True)
            Catch ex As ArgumentException
                Return defaultValue
            End Try
        End Function

        ''' <summary>The wire name of each type value: of a value with several names, the one declared first.</summary>
        Private Shared ReadOnly _typeNames As New Concurrent.ConcurrentDictionary(Of Object, String)

        Protected Sub SetTypeAttribute(value As Object, omitValue As Object)
            If value Is Nothing OrElse (omitValue IsNot Nothing AndAlso value.Equals(omitValue)) OrElse Not [Enum].IsDefined(value.GetType(), value) Then
                RemoveAttribute("type")
            Else
                Dim name As String = _typeNames.GetOrAdd(value, Function(v) v.GetType().GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).First(Function(f) f.GetValue(Nothing).Equals(v)).Name)
                SetAttribute("type", name.TrimStart("_"c))
            End If
        End Sub
    End Class
End Namespace
