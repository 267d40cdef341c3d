' Acts as an in-process connection with no socket. Elements the server sends to it are raised as
' OnMessage, OnPresence or OnIq events instead of being transmitted, and PluginUser subscribes to
' these events. The other send overloads and CloseConnection have empty bodies.
Imports BELREDOR
Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports OM.Packet
Imports BELREDOR.ValvaTec

Public Class PluginXmppConnection
    Inherits XmppConnection

    Public Event OnMessage(sender As PluginXmppConnection, msg As protocol.client.Message)
    Public Event OnPresence(sender As PluginXmppConnection, pres As protocol.client.Presence)
    Public Event OnIq(sender As PluginXmppConnection, iq As protocol.client.IQ)

    Public Sub New()
        MyBase.New()
        ' Both flags are set at creation, so the connection counts as valid and logged in, and
        ' Send dispatches events from the start.
        ValidConnection = True
        Authenticated = True
    End Sub

    Public Overrides Sub CloseConnection()

    End Sub

    Public Overrides Function isConnected() As Boolean

    End Function

    Public Overrides Function RemoteEndPoint() As Net.IPEndPoint

    End Function

    Public Overrides Sub Send(b() As Byte)

    End Sub

    Public Overrides Sub Send(m As ValvaTec.Message)

    End Sub

    Public Overrides Sub Send(e As protocol.Element)
        Try
            If Not Authenticated Then
                Console.WriteLine("PluginXmppConnection << " & e.ToString)
                Exit Sub
            Else
                Dim t As Type = e.GetType
                ' Select Case compares exact runtime types. A subclass of Message, Presence or IQ,
                ' other than SIIq, falls to Case Else and is only written to the console.
                Select Case t
                    Case GetType(protocol.client.Message)
                        RaiseEvent OnMessage(Me, e)
                    Case GetType(protocol.client.Presence)
                        RaiseEvent OnPresence(Me, e)
                    Case GetType(protocol.client.IQ),
                     GetType(protocol.advanced.SIIq)
                        RaiseEvent OnIq(Me, e)
                    Case Else
                        Console.WriteLine(e.ToString)
                End Select
            End If
        Catch ex As Exception
            AppendFile("PluginXmppConnection-Send", ex)
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub Send(s As String)

    End Sub

End Class
