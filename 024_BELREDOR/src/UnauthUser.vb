Imports System
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMUser
Imports System.Timers
Imports System.IO
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.stream

''' <summary>
''' Represents a connection that has not yet authenticated. It routes each incoming stream element,
''' including the stream start, to the handler that HandlerStorage registers for the element's type,
''' and sends SASL failures when login fails. Disconnecting removes it from UnauthUserCollection and
''' closes the socket. A timer can close and dispose the user once AUTHENTICATED_TIMEOUT elapses.
''' </summary>
Public Class UnauthUser
    Inherits XUser

    Private _authenticateTimer As Timer

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        Try
            ' The user is removed from the collection first so no other lookup reaches it while
            ' the connection is closing.
            UnauthUserCollection.Remove(s.SessionId)
            RemoveConnection(s)
            s.CloseConnection()
        Catch ex As Exception
            AppendFile("UnauthUser-onDisconnected", ex)
        End Try
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)

    End Sub

    Protected Overrides Sub OnStreamElement(ByVal sender As OMConnection, ByVal e As protocol.Node)
        Try
            ' The generic node is converted to its specific packet type, because handler lookup is
            ' keyed by the exact runtime type.
            e = CorrectType(sender, DirectCast(e, Element))

            ' Elements with no registered handler are ignored.
            Dim invoker As ProcessElement = HandlerStorage.GetInvokers(e.GetType)
            If invoker IsNot Nothing Then
                invoker.Invoke(Me, sender, e)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Protected Overrides Sub OnStreamEnd(ByVal sender As OMConnection, ByVal e As protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamError(ByVal sender As OMConnection, ByVal ex As Exception)

    End Sub

    Protected Overrides Sub OnStreamStart(ByVal sender As OMConnection, ByVal e As protocol.Node)
        ' The stream header is dispatched like any other element, so its handler can reply with
        ' stream features.
        OnStreamElement(sender, e)
    End Sub

    ''' <summary>
    ''' Maps a failure code from data, in the form "CODE||detail", to a SASL failure and sends it on
    ''' this user's connection.
    ''' </summary>
    Public Overloads Sub UserAuthenticatedFail(ByVal data As String, Optional ByVal arg1 As String = "", Optional arg2 As String = "", Optional ByVal arg3 As String = "")
        Authenticated = False
        _userConnection.Authenticated = False

        Dim era() As String = Split(data, "||")
        Dim e As BELREDOR.Packet.protocol.stream.SASLFailure
        Dim c As XmppConnection = _userConnection
        Select Case era(0)
            Case "CE"
                ''External Error Catch
                e = New SASLFailure(SASLFailureType.connection_error)
                If era.Length > 1 Then
                    e.Value = era(1)
                    ' This detail is sent as a failure, but it leaves the user and connection
                    ' marked authenticated, because a second factor is still required.
                    If era(1) = "Required Two Way Authentication" Then
                        Authenticated = True
                        _userConnection.Authenticated = True
                    End If
                End If
                If Not String.IsNullOrEmpty(arg1) Then
                    e.SetAttribute("arg1", arg1)
                End If
            Case "IP"
                e = New SASLFailure(SASLFailureType.connection_error)
                ' The client's own address is included in the denial text.
                Dim ip As String = _userConnection.RemoteEndPoint.Address.ToString
                e.Value = String.Format("Access denied from this ip address {0}. If you feel this is an error, please contact your Administrator.", ip)
            Case "E"
                e = New SASLFailure(SASLFailureType.forbidden)
            Case Else
                'Unknown Error
                e = New SASLFailure(SASLFailureType.not_authorized)
        End Select

        ' A non-empty arg2 starts a two-way login: it stores the code, its issue time and arg3's
        ' device details, and assigns a JID from arg3's leading number, so "42||..." gives id 42.
        If Not String.IsNullOrEmpty(arg2) Then
            c.TwoWayAuthCode = arg2
            c.TwoWayAuthTime = Now
            c.TempDeviceDetails = arg3
            Dim parts() As String = Split(arg3, "||")
            c.Jid = CreateJID(Val(parts(0)), gASKEY, "om")
        End If
        c.Send(e)
    End Sub

    Private Sub EnableTimer()
        Try
            _authenticateTimer = New Timer
            _authenticateTimer.Enabled = True
            ' The interval is in milliseconds, so with AUTHENTICATED_TIMEOUT at 1000 the
            ' connection closes after about one second.
            _authenticateTimer.Interval = AUTHENTICATED_TIMEOUT
            AddHandler _authenticateTimer.Elapsed, New ElapsedEventHandler(AddressOf AnonymousTimerElapsed)
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Sub AnonymousTimerElapsed()
        Try
            ' The timer is stopped first so the close runs only once.
            _authenticateTimer.Stop()
            _authenticateTimer.Enabled = False
            ' Close and dispose errors are ignored because the connection may already be gone.
            Try
                CloseConnection()
                Me.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Const AUTHENTICATED_TIMEOUT As Integer = 1000
End Class
