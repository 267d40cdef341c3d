Imports System.Reflection

Namespace Packet.protocol
    Public Enum NodeType
        Element
        Text
        Cdata
    End Enum

    ''' <summary>A node of the element tree: an element or a piece of text.</summary>
    Public Class Node
        Public Property Parent As Node
        Public Property NodeType As NodeType = NodeType.Text
        Private _value As String
        Public ReadOnly Property ChildNodes As New NodeList()

        Public Overridable Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = value
            End Set
        End Property

        Public Overridable Property [Namespace] As String

        Public Sub AddChild(e As Node)
            If e Is Nothing Then Return
            If e.Parent IsNot Nothing Then e.Parent.ChildNodes.Remove(e)
            e.Parent = Me
            ChildNodes.Add(e)
        End Sub

        Public Sub RemoveChild(e As Node)
            If ChildNodes.Remove(e) Then e.Parent = Nothing
        End Sub

        ''' <summary>Takes the node out of its parent.</summary>
        Public Sub Remove()
            If Parent IsNot Nothing Then Parent.RemoveChild(Me)
        End Sub

        Public Sub RemoveAllChildNodes()
            For Each n As Node In ChildNodes
                n.Parent = Nothing
            Next
            ChildNodes.Clear()
        End Sub

        Public Overrides Function ToString() As String
            Return Escape(_value, False)
        End Function

        Friend Shared Function Escape(s As String, attr As Boolean) As String
            If s Is Nothing Then Return ""
            s = s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
            If attr Then s = s.Replace("""", "&quot;").Replace("'", "&apos;")
            Return s
        End Function
    End Class

    Public Class NodeList
        Inherits List(Of Node)
    End Class

    ''' <summary>Elements found by SelectElements; an index past the end gives Nothing.</summary>
    Public Class ElementList
        Inherits List(Of Element)

        Default Public Shadows Property Item(index As Integer) As Element
            Get
                If index < 0 OrElse index >= Count Then Return Nothing
                Return MyBase.Item(index)
            End Get
            Set(value As Element)
                MyBase.Item(index) = value
            End Set
        End Property
    End Class

    ''' <summary>An XML element: tag, attributes in the order set, child elements and text.</summary>
    Public Class Element
        Inherits Node

        Private ReadOnly _attributes As New Dictionary(Of String, String)

        Public Property TagName As String
        Public Property Prefix As String

        Public Sub New()
            NodeType = NodeType.Element
        End Sub

        Public Sub New(tagName As String)
            Me.New()
            Me.TagName = tagName
        End Sub

        Public Sub New(tagName As String, tagText As String)
            Me.New(tagName)
            Value = tagText
        End Sub

        Public Sub New(tagName As String, tagText As String, ns As String)
            Me.New(tagName, tagText)
            [Namespace] = ns
        End Sub

        Public ReadOnly Property Attributes As Dictionary(Of String, String)
            Get
                Return _attributes
            End Get
        End Property

        Public Overrides Property [Namespace] As String
            Get
                Return GetAttribute("xmlns")
            End Get
            Set(value As String)
                SetAttribute("xmlns", value)
            End Set
        End Property

        ''' <summary>The text children joined; setting it replaces them.</summary>
        Public Overrides Property Value As String
            Get
                Dim sb As New StringBuilder
                For Each n As Node In ChildNodes
                    If n.NodeType = NodeType.Text OrElse n.NodeType = NodeType.Cdata Then sb.Append(n.Value)
                Next
                Return sb.ToString()
            End Get
            Set(value As String)
                ChildNodes.RemoveAll(Function(n) n.NodeType = NodeType.Text OrElse n.NodeType = NodeType.Cdata)
                If value IsNot Nothing Then AddChild(New Node With {.Value = value})
            End Set
        End Property

#Region "Attributes"
        Public Function HasAttribute(name As String) As Boolean
            Return _attributes.ContainsKey(name)
        End Function

        Public Function GetAttribute(name As String) As String
            Dim v As String = Nothing
            _attributes.TryGetValue(name, v)
            Return v
        End Function

        ''' <summary>Nothing removes the attribute; True/False are written lower case, an enum as its number.</summary>
        Public Sub SetAttribute(name As String, value As Object)
            If value Is Nothing Then
                _attributes.Remove(name)
            ElseIf TypeOf value Is [Enum] Then
                _attributes(name) = Convert.ToInt64(value).ToString()
            ElseIf TypeOf value Is Boolean Then
                _attributes(name) = If(CBool(value), "true", "false")
            ElseIf TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                _attributes(name) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Else
                _attributes(name) = value.ToString()
            End If
        End Sub

        Public Sub RemoveAttribute(name As String)
            _attributes.Remove(name)
        End Sub

        Public Function GetAttributeInt(name As String) As Integer
            Dim i As Integer
            Integer.TryParse(GetAttribute(name), i)
            Return i
        End Function

        Public Function GetAttributeLong(name As String) As Long
            Dim i As Long
            Long.TryParse(GetAttribute(name), i)
            Return i
        End Function


        Public Function GetAttributeJid(name As String) As Jid
            Dim v As String = GetAttribute(name)
            If v Is Nothing Then Return Nothing
            Return New Jid(v)
        End Function

        ''' <summary>The enum member named by the attribute, or -1 when it names none.</summary>
        Public Function GetAttributeEnum(name As String, enumType As Type) As Object
            Dim v As String = GetAttribute(name)
            Try
                If Not String.IsNullOrEmpty(v) Then Return [Enum].Parse(enumType, v, True)
            Catch ex As ArgumentException
            End Try
            Return -1
        End Function
#End Region

#Region "Children"
        Public Function HasTag(tagName As String) As Boolean
            Return SelectSingleElement(tagName) IsNot Nothing
        End Function

        Public Function HasTag(type As Type) As Boolean
            Return SelectSingleElement(type) IsNot Nothing
        End Function

        Public Function HasTag(Of T As Element)() As Boolean
            Return SelectSingleElement(GetType(T)) IsNot Nothing
        End Function

        Public Function GetTag(tagName As String) As String
            Dim e As Element = SelectSingleElement(tagName)
            If e Is Nothing Then Return Nothing
            Return e.Value
        End Function

        ''' <summary>Sets the text of the child tagName, adding the child when missing.</summary>
        Public Function SetTag(tagName As String, tagText As String) As Element
            Dim e As Element = SelectSingleElement(tagName)
            If e Is Nothing Then
                e = New Element(tagName)
                AddChild(e)
            End If
            e.Value = tagText
            Return e
        End Function

        Public Sub AddTag(tagName As String, tagText As String)
            AddChild(New Element(tagName, tagText))
        End Sub

        Public Sub RemoveTag(tagName As String)
            Dim e As Element = SelectSingleElement(tagName)
            If e IsNot Nothing Then e.Remove()
        End Sub

        Public Function HasChildElements() As Boolean
            Return ChildNodes.Any(Function(n) TypeOf n Is Element)
        End Function

        Public ReadOnly Property FirstChild As Element
            Get
                Return ChildNodes.OfType(Of Element)().FirstOrDefault()
            End Get
        End Property

        ''' <summary>The text read as base64 of UTF-8; setting it stores the text base64-encoded.</summary>
        Public Property TextBase64 As String
            Get
                Try
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(Value))
                Catch ex As FormatException
                    Return ""
                End Try
            End Get
            Set(value As String)
                Me.Value = Convert.ToBase64String(Encoding.UTF8.GetBytes(If(value, "")))
            End Set
        End Property

        Public Function SelectSingleElement(tagName As String) As Element
            Return SelectSingleElement(tagName, False)
        End Function

        ''' <summary>The first child with this tag; with traverseChildren the whole subtree is searched.</summary>
        Public Function SelectSingleElement(tagName As String, traverseChildren As Boolean) As Element
            For Each n As Node In ChildNodes
                Dim e As Element = TryCast(n, Element)
                If e Is Nothing Then Continue For
                If e.TagName = tagName Then Return e
                If traverseChildren Then
                    Dim f As Element = e.SelectSingleElement(tagName, True)
                    If f IsNot Nothing Then Return f
                End If
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(tagName As String, ns As String) As Element
            For Each e As Element In ChildNodes.OfType(Of Element)()
                If e.TagName = tagName AndAlso e.Namespace = ns Then Return e
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(type As Type) As Element
            Return SelectSingleElement(type, False)
        End Function

        Public Function SelectSingleElement(type As Type, traverseChildren As Boolean) As Element
            For Each e As Element In ChildNodes.OfType(Of Element)()
                If e.GetType() Is type Then Return e
                If traverseChildren Then
                    Dim f As Element = e.SelectSingleElement(type, True)
                    If f IsNot Nothing Then Return f
                End If
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(Of T As Element)() As T
            Return CType(SelectSingleElement(GetType(T)), T)
        End Function

        Public Function SelectElements(tagName As String) As ElementList
            Dim l As New ElementList
            l.AddRange(ChildNodes.OfType(Of Element)().Where(Function(e) e.TagName = tagName))
            Return l
        End Function

        Public Function SelectElements(type As Type) As ElementList
            Dim l As New ElementList
            l.AddRange(ChildNodes.OfType(Of Element)().Where(Function(e) e.GetType() Is type))
            Return l
        End Function

        Public Function SelectElements(Of T As Element)() As List(Of T)
            Return ChildNodes.OfType(Of T)().ToList()
        End Function
#End Region

        ''' <summary>A deep copy of the same type.</summary>
        Public Overridable Function Clone() As Element
            Dim c As Element = CType(Activator.CreateInstance(Me.GetType(), True), Element)
            CopyFrom(Me, c)
            Return c
        End Function

        ''' <summary>Copies tag, prefix, attributes and a deep copy of the children.</summary>
        Protected Friend Shared Sub CopyFrom(src As Element, dest As Element)
            dest.TagName = src.TagName
            dest.Prefix = src.Prefix
            dest._attributes.Clear()
            For Each kv In src._attributes
                dest._attributes(kv.Key) = kv.Value
            Next
            dest.RemoveAllChildNodes()
            For Each n As Node In src.ChildNodes
                Dim e As Element = TryCast(n, Element)
                If e Is Nothing Then
                    dest.AddChild(New Node With {.Value = n.Value, .NodeType = n.NodeType})
                Else
                    dest.AddChild(e.Clone())
                End If
            Next
        End Sub

        Protected Function StartTag(close As Boolean) As String
            Dim sb As New StringBuilder("<")
            sb.Append(QualifiedName)
            For Each kv In _attributes
                sb.Append(" ").Append(kv.Key).Append("=""").Append(Escape(kv.Value, True)).Append("""")
            Next
            sb.Append(If(close, "/>", ">"))
            Return sb.ToString()
        End Function

        Protected ReadOnly Property QualifiedName As String
            Get
                If String.IsNullOrEmpty(Prefix) Then Return TagName
                Return Prefix & ":" & TagName
            End Get
        End Property

        ''' <summary>The element as XML text.</summary>
        Public Overrides Function ToString() As String
            If ChildNodes.Count = 0 Then Return StartTag(True)
            Dim sb As New StringBuilder(StartTag(False))
            For Each n As Node In ChildNodes
                sb.Append(n.ToString())
            Next
            sb.Append("</").Append(QualifiedName).Append(">")
            Return sb.ToString()
        End Function
    End Class
End Namespace
