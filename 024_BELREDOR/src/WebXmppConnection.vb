' Turns everything written to this connection into local events and handler calls rather than
' network output. Bytes become a string, the string is parsed into an Element, and that Element
' goes to a type switch. The switch drives sign-in in stages: a stream success raises
' OnAuthSuccess and runs a bind request through BindHandler, and a bind reply runs a roster get
' through RosterHandler. Roster replies are then raised item by item, followed by OnRosterEnd.
' RemoteEndPoint depends on NetworkIP holding a parseable address before it is called.
#Region " Imports "

Imports BELREDOR
Imports BELREDOR.OMLS
Imports BELREDOR.OMSockets
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.Packet.protocol.iq

Imports System.Net


#End Region

Public Class WebXmppConnection : Inherits XmppConnection

#Region " Properties "

    ''' <summary>
    ''' RemoteEndPoint parses this text on every call, so it must hold a valid IPv4 or IPv6 literal
    ''' and not a host name.
    ''' </summary>
    Public NetworkIP As String


#End Region

#Region " Methods "

    Public Overrides Sub CloseConnection()
    End Sub

    Public Overrides Function isConnected() As Boolean
    End Function

    Public Overrides Function RemoteEndPoint() As IPEndPoint
        ' The port is fixed at 14123 whatever NetworkIP holds, and IPAddress.Parse throws if
        ' NetworkIP is Nothing or malformed.
        Return New IPEndPoint(IPAddress.Parse(NetworkIP), 14123)
    End Function

    Public Overrides Sub Send(ByVal b() As Byte)
        ' Bytes go to the string overload, which parses them into an Element, so raw bytes end up
        ' in the same type switch.
        Send(ValvaTec.Func.BytesToString(b))
    End Sub

    Public Overrides Sub Send(ByVal m As ValvaTec.Message)

    End Sub

    ''' <summary>
    ''' Matching is on the exact runtime type, so a subclass of a listed type falls to Case Else and
    ''' is only written to the console. An exception from any event handler stops here, is written to
    ''' the console and is reported through OnError.
    ''' </summary>
    Public Overrides Sub Send(e As Element)
        Try
            Select Case e.GetType
                Case GetType(BELREDOR.Packet.protocol.stream.Success)
                    RaiseEvent OnAuthSuccess(Me, e)

                    ' The user for the handler is looked up by the bare JID, so Me.Jid must
                    ' already be set when the success element arrives.
                    Dim biq As New BindIq(IqType.set, "om")
                    BindHandler.ProcessElement(LSUserCollection.GetUser(Me.Jid.Bare), Me, biq)

                Case GetType(BindIq)
                    ' A bind reply is answered with a get-type roster request, the next stage
                    ' after auth success and bind.
                    Dim c As New RosterIq
                    c.Type = protocol.client.IqType.get
                    RosterHandler.ProcessElement(LSUserCollection.GetUser(Me.Jid.Bare), Me, c)

                Case GetType(BELREDOR.Packet.protocol.stream.SASLFailure)
                    RaiseEvent OnAuthError(Me, e)
                Case GetType(IQ), GetType(RosterIq)
                    Dim iqElement As IQ = TryCast(e, IQ)

                    ' The exact-type match guarantees the TryCast succeeds, so the outer Else
                    ' branch is reached only when Query is Nothing.
                    If iqElement IsNot Nothing AndAlso iqElement.Query IsNot Nothing Then
                        If TypeOf (iqElement.Query) Is Roster Then
                            Dim r As Roster = TryCast(iqElement.Query, Roster)

                            If r IsNot Nothing Then
                                For Each item In r.Items
                                    RaiseEvent OnRosterItem(Me, item)
                                Next
                            End If

                            ' The IQ's To address is passed in the parameter the event declares as
                            ' from, after every roster item has been raised.
                            RaiseEvent OnRosterEnd(Me, iqElement.To)
                        ElseIf iqElement.Query.Namespace = "http://jabber.org/protocol/muc#owner" Then
                            ' Queries that are neither a Roster nor this namespace are ignored
                            ' without any event.
                            RaiseEvent OnChatRoom(Me, iqElement)
                        End If
                    ElseIf iqElement.HasTag(GetType(advanced.SI)) Then
                        ' Only set-type SI IQs reach OnIq, and other types are dropped, unlike
                        ' SIIq below, which is raised whatever its type.
                        If iqElement.Type = client.IqType.set Then
                            RaiseEvent OnIq(Me, e)
                        End If
                    End If
                Case GetType(advanced.SIIq)
                    RaiseEvent OnIq(Me, e)
                Case GetType(Message)
                    RaiseEvent OnMessage(Me, e)

                Case GetType(BELREDOR.Packet.protocol.client.Presence)
                    RaiseEvent OnPresence(Me, e)
                Case Else
                    Console.WriteLine(e.ToString)
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            ' Handlers of OnError receive the element being dispatched, not the exception, which
            ' is only printed.
            RaiseEvent OnError(Me, e)
        End Try
    End Sub

    Public Overrides Sub Send(s As String)
        ' Every string and byte Send ends in the Element dispatch above once the text is parsed.
        Send(DeSerializeElement(s))
    End Sub

#End Region

#Region " Events "

    Public Event OnAuthSuccess(sender As WebXmppConnection, e As Element)
    Public Event OnAuthError(sender As WebXmppConnection, e As Element)
    Public Event OnSaslEnd(sender As WebXmppConnection)
    Public Event OnIq(sender As WebXmppConnection, iq As IQ)
    Public Event OnRosterStart(sender As WebXmppConnection)
    Public Event OnRosterItem(sender As WebXmppConnection, item As protocol.RosterItem)
    ''' <summary>
    ''' Raised once per roster reply, after all its OnRosterItem events.
    ''' </summary>
    Public Event OnRosterEnd(sender As WebXmppConnection, from As Jid)
    Public Event OnMessage(sender As WebXmppConnection, msg As Message)
    Public Event OnPresence(sender As WebXmppConnection, pres As Presence)
    Public Event OnChatRoom(sender As WebXmppConnection, iq As client.IQ)
    Public Event OnError(sender As WebXmppConnection, e As Element)

#End Region

End Class
