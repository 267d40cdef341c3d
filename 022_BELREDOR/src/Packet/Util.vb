Namespace Packet.util
    Public Class Hash
        ''' <summary>The SHA-1 of the UTF-8 text, as lower-case hex.</summary>
        Public Shared Function Sha1Hash(s As String) As String
            Using sha As New Security.Cryptography.SHA1Managed()
                Dim h As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(If(s, "")))
                Return String.Concat(h.Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class

    Public Class Time
        ''' <summary>The date in UTC as ISO 8601 text (2024-01-31T12:00:00Z).</summary>
        Public Shared Function ISO_8601Date(dt As DateTime) As String
            Return dt.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>ISO 8601 text read back as a local date.</summary>
        Public Shared Function ISO_8601Date(s As String) As DateTime
            Return DateTime.Parse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal).ToLocalTime()
        End Function
    End Class

    Public Class ElementSerializer
        ''' <summary>Parses XML text into an element tree of the matching packet types.</summary>
        Public Shared Function DeSerializeElement(Of T As protocol.Element)(xml As String) As T
            Dim result As protocol.Element = Nothing
            Dim ps As New protocol.PacketStream()
            AddHandler ps.OnStreamElement, Sub(sender As Object, e As protocol.Node)
                                               If result Is Nothing Then result = TryCast(e, protocol.Element)
                                           End Sub
            Dim b As Byte() = Encoding.UTF8.GetBytes(xml)
            ps.Push(b, 0, b.Length)
            Return TryCast(result, T)
        End Function
    End Class
End Namespace

Namespace Packet
    Public Delegate Sub ObjectHandler(sender As Object)
    Public Delegate Sub XmppElementHandler(sender As Object, e As protocol.Element)
    Public Delegate Sub IqHandler(sender As Object, iq As protocol.client.IQ)
    Public Delegate Sub MessageHandler(sender As Object, msg As protocol.client.Message)
    Public Delegate Sub PresenceHandler(sender As Object, pres As protocol.client.Presence)
End Namespace
