' Client connection base (BELREDOR.Client.OMConnection, as 018 names it). Built from 004 OMConnection.vb, the copy left out there.


Public MustInherit Class OMConnection

#Region "Events Declarations"
Public Event Received(ByVal sender As OMConnection, ByVal b As Byte())
Public Event onSuccessAuthentication(ByVal sender As OMConnection, ByVal e As EventArgs)
Public Event Disconnected(ByVal sender As OMConnection, ByVal e As EventArgs)
Public Event ErrorConnection(ByVal sender As Object, ByVal e As EventArgs)
#End Region

Private _SessionId As String
Public Property SessionId() As String
    Get
        Return _SessionId
    End Get
    Set(ByVal value As String)
        _SessionId = value
    End Set
End Property

Public Sub New()
    _authenticated = False
    _tag = ""
End Sub

Private _anonymousConnectionId As Long
Public Property AnonymousConnectionId() As Long
    Get
        Return _anonymousConnectionId
    End Get
    Set(ByVal value As Long)
        _anonymousConnectionId = value
    End Set
End Property


''' <summary>
''' Shared, so every connection instance serializes its queue work on this one lock, not just its
''' own.
''' </summary>
Private Shared ReadOnly _lock As New Object()


Private _writeQueue As New Queue(Of Message)

Private _authenticated As Boolean = False
Public Property Authenticated() As Boolean
    Get
        Return _authenticated
    End Get
    Set(ByVal value As Boolean)
        ' Every assignment of True raises onSuccessAuthentication, even when already
        ' authenticated; assigning False raises nothing.
        _authenticated = value
        If _authenticated Then
            RaiseEvent onSuccessAuthentication(Me, Nothing)
        End If
    End Set
End Property

Private _tag As String = ""
Public Property Tag() As String
    Get
        Return _tag
    End Get
    Set(ByVal value As String)
        _tag = value
    End Set
End Property

Public MustOverride Function RemoteEndPoint() As System.Net.IPEndPoint
Public MustOverride Sub Send(ByVal s As String)
Public MustOverride Sub Send(ByVal m As Message)
Public MustOverride Sub Send(ByVal b As Byte())
Public MustOverride Sub CloseConnection()
Public MustOverride Function isConnected() As Boolean


''' <summary>
''' Exceptions thrown by Received handlers are logged here so they never reach the receive loop.
''' </summary>
Protected Sub RaiseEvent_Received(ByVal b As Byte())
    Try
        RaiseEvent Received(Me, b)
    Catch ex As Exception
        Func.AppendFile(ex)
    End Try
End Sub

Protected Sub RaiseEvent_ErrorConnection(ByVal e As EventArgs)
    Try
        RaiseEvent ErrorConnection(Me, e)
        ' After Dispose the queue is Nothing, so later adds are discarded, pulls return Nothing
        ' and WriteQueueCount returns 0.
        Dispose()
    Catch ex As Exception
        Func.AppendFile(ex)
    End Try
End Sub

Protected Sub RaiseEvent_Disconnected(ByVal e As EventArgs)
    Try
        ' Handlers run before Dispose, so they can still read WriteQueueCount and Authenticated.
        RaiseEvent Disconnected(Me, e)
        Dispose()
    Catch ex As Exception
        Func.AppendFile(ex)
    End Try
End Sub


Public Function WriteQueueCount() As Integer
    SyncLock _lock
        Try
            Return _writeQueue.Count
        Catch ex As Exception

        End Try
    End SyncLock
    Return 0
End Function

Protected Sub WriteQueueAdd(ByVal m As Message, Optional ByVal splitBufferSize As Integer = 0)
    Try

        SyncLock _lock
            Try
                _writeQueue.Enqueue(m)
            Catch ex As Exception
            End Try
        End SyncLock
    Catch ex As Exception
        Func.AppendFile(ex)
    End Try
End Sub

''' <summary>
''' Returns Nothing when the queue is empty or gone; callers take Nothing to mean there is nothing
''' to send.
''' </summary>
Protected Function WriteQueuePull() As Message
    SyncLock _lock
        Try
            If _writeQueue.Count > 0 Then
                Return _writeQueue.Dequeue
            Else
                Return Nothing
            End If

        Catch ex As Exception
        End Try
    End SyncLock
    Return Nothing
End Function


Private Sub Dispose()

    Try
        ' Sets the field, not the property, so no authentication event is raised here.
        _authenticated = False
        If _writeQueue IsNot Nothing Then
            _writeQueue.Clear()
            _writeQueue = Nothing
        End If
    Catch ex As Exception
        Func.AppendFile(ex)
    End Try

End Sub


Public Delegate Sub ProcessAnonymousDataDeligate(ByVal c As OMConnection, ByVal b As Byte())

End Class
