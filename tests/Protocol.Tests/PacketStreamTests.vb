Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports Xunit

Public Class PacketStreamTests
    ''' <summary>Pushes the text to a new parser in pieces of the given size and returns the top-level elements.</summary>
    Private Shared Function Parse(xml As String, pieceSize As Integer, Optional started As List(Of Node) = Nothing) As List(Of Node)
        Dim found As New List(Of Node)
        Dim ps As New PacketStream()
        AddHandler ps.OnStreamElement, Sub(s, e) found.Add(e)
        If started IsNot Nothing Then AddHandler ps.OnStreamStart, Sub(s, e) started.Add(e)
        Dim b As Byte() = Encoding.UTF8.GetBytes(xml)
        For i As Integer = 0 To b.Length - 1 Step pieceSize
            ps.Push(b, i, Math.Min(pieceSize, b.Length - i))
        Next
        Return found
    End Function

    <Fact>
    Public Sub StanzasWrittenAndParsedBackAreTheSame()
        Dim msg As New Message(New Jid("7@srv/om"), New Jid("9@srv"), MessageType.chat, "Grüße <b> & 'quotes'")
        msg.GenerateId()
        msg.SetAttribute("mt", 5)
        msg.XEvent = New protocol.x.Event With {.Delivered = True, .Id = "m1"}
        Dim roster As New protocol.iq.RosterIq(IqType.result)
        roster.Roster.AddChild(New protocol.iq.RosterItem With {.Jid = New Jid("3@srv"), .Name = "Ann"})
        Dim pres As New Presence(ShowType.dnd, "busy", 5) With {.Type = PresenceType.unavailable}

        Dim started As New List(Of Node)
        Dim header As New Stream With {.To = New Jid("srv")}
        ' One byte at a time, so tags, entities and the two-byte ü are all split across pushes.
        Dim found = Parse(header.ToString() & msg.ToString() & " " & roster.ToString() & pres.ToString() & "</stream:stream>", 1, started)

        Assert.Equal(1, started.Count)
        Assert.Equal(3, found.Count)
        Dim m = Assert.IsType(Of Message)(found(0))
        Assert.Equal(msg.ToString(), m.ToString())
        Assert.Equal(MessageType.chat, m.Type)
        Assert.Equal("Grüße <b> & 'quotes'", m.Body)
        Assert.Equal("7@srv", m.To.Bare)
        Assert.Equal("om", m.To.Resource)
        Assert.Equal("m1", m.XEvent.Id)
        Assert.True(m.XEvent.Delivered)
        Dim r = Assert.IsType(Of IQ)(found(1))
        Assert.Equal(roster.ToString(), r.ToString())
        Assert.Equal(IqType.result, r.Type)
        Dim item = Assert.IsType(Of protocol.iq.RosterItem)(Assert.IsType(Of protocol.iq.Roster)(r.Query).GetRoster().Single())
        Assert.Equal("Ann", item.Name)
        Dim p = Assert.IsType(Of Presence)(found(2))
        Assert.Equal(pres.ToString(), p.ToString())
        Assert.Equal(ShowType.dnd, p.Show)
        Assert.Equal(PresenceType.unavailable, p.Type)
        Assert.Equal(5, p.Priority)
    End Sub

    <Fact>
    Public Sub SaslAndStreamElementsGetTheirTypes()
        Dim found = Parse("<stream:features xmlns:stream='http://etherx.jabber.org/streams'><mechanisms xmlns='urn:ietf:params:xml:ns:xmpp-sasl'><mechanism>CUSTOM-AUTH</mechanism></mechanisms><bind xmlns='urn:ietf:params:xml:ns:xmpp-bind'/></stream:features>" &
                          "<failure xmlns='urn:ietf:params:xml:ns:xmpp-sasl'><not-authorized/>Required Two Way Authentication</failure>", 7)
        Dim f = Assert.IsType(Of protocol.stream.Features)(found(0))
        Assert.True(f.Mechanisms.SupportsMechanism(protocol.stream.MechanismType.CUSTOM_AUTH))
        Assert.True(f.SupportsBind)
        Assert.False(f.SupportsStartTls)
        Dim fail = Assert.IsType(Of protocol.stream.SASLFailure)(found(1))
        Assert.Equal(protocol.stream.SASLFailureType.not_authorized, fail.Condition)
        Assert.Equal("Required Two Way Authentication", fail.Value)
    End Sub

    <Fact>
    Public Sub EnumAttributesAreWrittenAsNumbers()
        Dim m As New Message()
        m.SetAttribute("cmd", CommandType.Plugin)
        m.SetAttribute("mt", MessageType.chat)
        Assert.Equal(CInt(CommandType.Plugin).ToString(), m.GetAttribute("cmd"))
        Assert.Equal(CInt(MessageType.chat).ToString(), m.GetAttribute("mt"))
    End Sub
End Class
