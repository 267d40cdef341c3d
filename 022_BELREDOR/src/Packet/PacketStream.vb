Imports System.Text.RegularExpressions

Namespace Packet.protocol
    ''' <summary>Creates the typed element for a tag name in a namespace.</summary>
    Public Class ElementFactory
        Private Shared ReadOnly _types As New Dictionary(Of String, Type)

        Shared Sub New()
            Const STREAMS As String = BaseStream.STREAM_NS
            Const SASL As String = stream.SaslNs.SASL
            Const TLS As String = "urn:ietf:params:xml:ns:xmpp-tls"
            For Each ns As String In {"jabber:client", "jabber:server", "jabber:component:accept", ""}
                Add("message", ns, GetType(client.Message))
                Add("iq", ns, GetType(client.IQ))
                Add("presence", ns, GetType(client.Presence))
                Add("error", ns, GetType(client.Error))
            Next
            Add("features", STREAMS, GetType(stream.Features))
            Add("error", STREAMS, GetType([Error]))
            Add("mechanisms", SASL, GetType(stream.Mechanisms))
            Add("mechanism", SASL, GetType(stream.Mechanism))
            Add("auth", SASL, GetType(stream.Auth))
            Add("challenge", SASL, GetType(stream.Challenge))
            Add("response", SASL, GetType(stream.Response))
            Add("success", SASL, GetType(stream.Success))
            Add("failure", SASL, GetType(stream.SASLFailure))
            Add("starttls", TLS, GetType(stream.StartTls))
            Add("proceed", TLS, GetType(stream.Proceed))
            Add("register", "http://jabber.org/features/iq-register", GetType(stream.Register))
            Add("query", iq.Uri.ROSTER, GetType(iq.Roster))
            Add("item", iq.Uri.ROSTER, GetType(iq.RosterItem))
            Add("bind", iq.Uri.BIND, GetType(iq.Bind))
            Add("session", iq.Uri.SESSION, GetType(iq.Session))
            Add("query", iq.Uri.DISCO_INFO, GetType(iq.DiscoInfo))
            Add("feature", iq.Uri.DISCO_INFO, GetType(iq.DiscoFeature))
            Add("identity", iq.Uri.DISCO_INFO, GetType(iq.DiscoIdentity))
            Add("query", iq.Uri.DISCO_ITEMS, GetType(iq.DiscoItems))
            Add("item", iq.Uri.DISCO_ITEMS, GetType(iq.DiscoItem))
            Add("vCard", iq.Uri.VCARD, GetType(iq.Vcard))
            Add("PHOTO", iq.Uri.VCARD, GetType(iq.Photo))
            Add("pubsub", iq.Uri.PUBSUB, GetType(iq.Pubsub))
            Add("query", iq.Uri.VERSION, GetType(iq.Version))
            Add("query", iq.Uri.PRIVATE, GetType(iq.Private))
            Add("query", iq.Uri.MUC_ADMIN, GetType(iq.Admin))
            Add("item", iq.Uri.MUC_ADMIN, GetType(iq.AdminItem))
            Add("actor", iq.Uri.MUC_ADMIN, GetType(iq.RoomActor))
            Add("si", advanced.Uri.SI, GetType(advanced.SI))
            Add("file", advanced.Uri.SI_FILE, GetType(advanced.File))
            Add("range", advanced.Uri.SI_FILE, GetType(advanced.Range))
            Add("feature", advanced.Uri.FEATURE_NEG, GetType(advanced.FeatureNeg))
            Add("query", advanced.Uri.BYTESTREAMS, GetType(advanced.ByteStream))
            Add("streamhost", advanced.Uri.BYTESTREAMS, GetType(advanced.StreamHost))
            Add("streamhost-used", advanced.Uri.BYTESTREAMS, GetType(advanced.StreamHostUsed))
            Add("ping", advanced.Uri.PING, GetType(advanced.Ping))
            Add("replace", "urn:xmpp:message-correct:0", GetType(advanced.MessageReplace))
            Add("x", "jabber:x:data", GetType(x.Data))
            Add("field", "jabber:x:data", GetType(x.Field))
            Add("option", "jabber:x:data", GetType(x.Option))
            Add("value", "jabber:x:data", GetType(x.Value))
            Add("x", "jabber:x:event", GetType(x.Event))
            Add("x", "vcard-temp:x:update", GetType(x.VcardUpdate))
        End Sub

        Public Shared Sub Add(tagName As String, ns As String, type As Type)
            _types(tagName & "|" & ns) = type
        End Sub

        Public Shared Function GetElement(prefix As String, tagName As String, ns As String) As Element
            Dim t As Type = Nothing
            Dim e As Element
            If _types.TryGetValue(tagName & "|" & If(ns, ""), t) Then
                e = CType(Activator.CreateInstance(t), Element)
                e.Attributes.Clear()
            Else
                e = New Element()
            End If
            e.TagName = tagName
            e.Prefix = prefix
            Return e
        End Function
    End Class

    ''' <summary>
    ''' Push parser: bytes of an XML stream go in, OnStreamStart/OnStreamElement/OnStreamEnd come out, one
    ''' OnStreamElement per complete top-level element, typed by the ElementFactory.
    ''' </summary>
    Public Class PacketStream
        Public Event OnStreamStart As Action(Of Object, Node)
        Public Event OnStreamElement As Action(Of Object, Node)
        Public Event OnStreamEnd As Action(Of Object, Node)
        Public Event OnStreamError As Action(Of Object, Exception)

        ''' <summary>The xmlns of the last stream header.</summary>
        Public Property DefaultNamespace As String

        Private Shared ReadOnly _attrRegex As New Regex("([^\s=/]+)\s*=\s*(?:""([^""]*)""|'([^']*)')", RegexOptions.Compiled)
        Private _decoder As Decoder = New UTF8Encoding(False).GetDecoder()
        Private _buf As New StringBuilder
        Private _root As Element
        Private ReadOnly _open As New Stack(Of Element)
        Private ReadOnly _openNs As New Stack(Of String)

        ''' <summary>Drops a half-read element and the stream header, ready for a new stream.</summary>
        Public Sub Clear()
            SyncLock Me
                _decoder = New UTF8Encoding(False).GetDecoder()
                _buf.Clear()
                _root = Nothing
                _open.Clear()
                _openNs.Clear()
            End SyncLock
        End Sub

        Public Sub Reset()
            Clear()
        End Sub

        Public Sub Push(buf As Byte(), offset As Integer, length As Integer)
            SyncLock Me
                Dim chars(_decoder.GetCharCount(buf, offset, length) - 1) As Char
                _decoder.GetChars(buf, offset, length, chars, 0)
                _buf.Append(chars)
                Try
                    Parse()
                Catch ex As Exception
                    _buf.Clear()
                    _open.Clear()
                    _openNs.Clear()
                    Raise(OnStreamErrorEvent, ex)
                End Try
            End SyncLock
        End Sub

        Private Sub Parse()
            Dim s As String = _buf.ToString()
            Dim pos As Integer = 0
            Do
                Dim lt As Integer = s.IndexOf("<"c, pos)
                If lt < 0 Then Exit Do
                If lt > pos Then
                    If _open.Count > 0 Then _open.Peek().AddChild(New Node With {.Value = Net.WebUtility.HtmlDecode(s.Substring(pos, lt - pos))})
                    pos = lt
                End If
                Dim rest As String = s.Substring(lt, Math.Min(9, s.Length - lt))
                Dim endMark As String = Nothing
                If rest.StartsWith("<?") Then
                    endMark = "?>"
                ElseIf rest.StartsWith("<!--") Then
                    endMark = "-->"
                ElseIf rest.StartsWith("<![CDATA[") Then
                    endMark = "]]>"
                ElseIf rest.StartsWith("<!") AndAlso rest.Length < 9 Then
                    Exit Do
                End If
                If endMark IsNot Nothing Then
                    Dim e As Integer = s.IndexOf(endMark, lt, StringComparison.Ordinal)
                    If e < 0 Then Exit Do
                    If endMark = "]]>" AndAlso _open.Count > 0 Then _open.Peek().AddChild(New Node With {.NodeType = NodeType.Cdata, .Value = s.Substring(lt + 9, e - lt - 9)})
                    pos = e + endMark.Length
                    Continue Do
                End If
                Dim gt As Integer = FindTagEnd(s, lt)
                If gt < 0 Then Exit Do
                Dim tag As String = s.Substring(lt + 1, gt - lt - 1)
                pos = gt + 1
                If tag.StartsWith("/") Then
                    EndTag()
                Else
                    StartTag(tag)
                End If
            Loop
            _buf.Clear()
            _buf.Append(s, pos, s.Length - pos)
        End Sub

        Private Shared Function FindTagEnd(s As String, lt As Integer) As Integer
            Dim quote As Char = Nothing
            For i As Integer = lt + 1 To s.Length - 1
                Dim c As Char = s(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = """"c OrElse c = "'"c Then
                    quote = c
                ElseIf c = ">"c Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Private Sub StartTag(tag As String)
            Dim selfClosing As Boolean = tag.EndsWith("/")
            If selfClosing Then tag = tag.Substring(0, tag.Length - 1)
            Dim nameEnd As Integer = 0
            While nameEnd < tag.Length AndAlso Not Char.IsWhiteSpace(tag(nameEnd))
                nameEnd += 1
            End While
            Dim qname As String = tag.Substring(0, nameEnd)
            Dim prefix As String = Nothing
            Dim local As String = qname
            Dim colon As Integer = qname.IndexOf(":"c)
            If colon > 0 Then
                prefix = qname.Substring(0, colon)
                local = qname.Substring(colon + 1)
            End If
            Dim attrs As New List(Of KeyValuePair(Of String, String))
            For Each m As Match In _attrRegex.Matches(tag.Substring(nameEnd))
                Dim v As String = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
                attrs.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, Net.WebUtility.HtmlDecode(v)))
            Next

            Dim ns As String = attrs.Where(Function(a) a.Key = "xmlns").Select(Function(a) a.Value).FirstOrDefault()
            If prefix IsNot Nothing Then
                ns = LookupPrefix(prefix, attrs)
            ElseIf ns Is Nothing Then
                ns = If(_openNs.Count > 0, _openNs.Peek(), DefaultNamespace)
            End If

            If local = "stream" AndAlso ns = BaseStream.STREAM_NS AndAlso _open.Count = 0 Then
                _root = New BaseStream()
                _root.Attributes.Clear()
                _root.Prefix = prefix
                For Each a In attrs
                    _root.SetAttribute(a.Key, a.Value)
                Next
                DefaultNamespace = _root.GetAttribute("xmlns")
                Raise(OnStreamStartEvent, _root)
                Return
            End If

            Dim el As Element = ElementFactory.GetElement(prefix, local, ns)
            For Each a In attrs
                el.SetAttribute(a.Key, a.Value)
            Next
            If _open.Count > 0 Then _open.Peek().AddChild(el)
            If selfClosing Then
                If _open.Count = 0 Then Raise(OnStreamElementEvent, el)
            Else
                _open.Push(el)
                _openNs.Push(ns)
            End If
        End Sub

        Private Function LookupPrefix(prefix As String, attrs As List(Of KeyValuePair(Of String, String))) As String
            Dim key As String = "xmlns:" & prefix
            For Each a In attrs
                If a.Key = key Then Return a.Value
            Next
            For Each e As Element In _open
                If e.HasAttribute(key) Then Return e.GetAttribute(key)
            Next
            If _root IsNot Nothing AndAlso _root.HasAttribute(key) Then Return _root.GetAttribute(key)
            If prefix = "stream" Then Return BaseStream.STREAM_NS
            Return Nothing
        End Function

        Private Sub EndTag()
            If _open.Count = 0 Then
                Dim root As Element = _root
                _root = Nothing
                Raise(OnStreamEndEvent, root)
                Return
            End If
            Dim el As Element = _open.Pop()
            _openNs.Pop()
            If _open.Count = 0 Then Raise(OnStreamElementEvent, el)
        End Sub

        ''' <summary>A handler that throws is reported through OnStreamError and does not stop the parser.</summary>
        Private Sub Raise(Of T)(handler As Action(Of Object, T), arg As T)
            If handler Is Nothing Then Return
            For Each d As Action(Of Object, T) In handler.GetInvocationList()
                Try
                    d(Me, arg)
                Catch ex As Exception
                    If TypeOf arg Is Exception Then Continue For
                    Raise(OnStreamErrorEvent, ex)
                End Try
            Next
        End Sub
    End Class
End Namespace
