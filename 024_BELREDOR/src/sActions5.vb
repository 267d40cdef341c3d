''' <summary>
''' Three TuneMessage implementations each take an outgoing protocol element and return it in a
''' TuneArgument with a Boolean flag, clearing the namespace on selected chat messages. The rules
''' differ by class, and any exception falls back to the original element with a fixed flag.
''' ExFileRouter wraps one FileRouter transfer and holds back ResponseMessage until recipients have
''' requested the file, sending it exactly once either when all have asked or when a 12-second wait
''' has run out. An inactivity timer path can close the transfer, remove it from FileCollection and
''' dispose the wrapper.
''' </summary>
Public Class PushNotifyTuneMessage
    Implements BELREDOR.OMSockets.TuneMessage

    ''' <summary>
    ''' Returns True only for chat or mucchat messages that have a body, after clearing the
    ''' namespace of the message and of its first child. Every other element, and any exception,
    ''' gets False.
    ''' </summary>
    Public Function Tune(e As BELREDOR.Packet.protocol.Element) As BELREDOR.OMSockets.TuneArgument Implements BELREDOR.OMSockets.TuneMessage.Tune
        Try
            If e.GetType Is GetType(BELREDOR.Packet.protocol.client.Message) Then
                Dim msg As BELREDOR.Packet.protocol.client.Message = e

                Select Case msg.Type
                    Case BELREDOR.Packet.protocol.client.MessageType.chat, BELREDOR.Packet.protocol.client.MessageType.mucchat
                        If msg.Body Is Nothing Then Return New BELREDOR.OMSockets.TuneArgument(msg, False)

                        With msg
                            .Namespace = String.Empty
                            If Not .FirstChild Is Nothing Then .FirstChild.Namespace = String.Empty
                        End With

                        Return New BELREDOR.OMSockets.TuneArgument(msg, True)
                End Select
            End If
        Catch ex As Exception
        End Try
        Return New BELREDOR.OMSockets.TuneArgument(e, False)
    End Function
End Class

Public Class MobileTuneMessage
    Implements BELREDOR.OMSockets.TuneMessage

    ''' <summary>
    ''' Every Message gets True except a mucchat message with no Event element, no body and no se
    ''' attribute, which gets False. Namespaces are cleared only on chat or mucchat messages without
    ''' an Event element. Elements that are not Messages, and any exception, also get True.
    ''' </summary>
    Public Function Tune(e As BELREDOR.Packet.protocol.Element) As BELREDOR.OMSockets.TuneArgument Implements BELREDOR.OMSockets.TuneMessage.Tune
        Try
            If e.GetType Is GetType(BELREDOR.Packet.protocol.client.Message) Then
                Dim msg As BELREDOR.Packet.protocol.client.Message = e

                Select Case msg.Type
                    Case BELREDOR.Packet.protocol.client.MessageType.chat
                        If msg.SelectSingleElement(GetType(BELREDOR.Packet.protocol.x.Event)) Is Nothing Then
                            With msg
                                .Namespace = String.Empty
                                If Not .FirstChild Is Nothing Then .FirstChild.Namespace = String.Empty
                            End With
                        End If
                    Case BELREDOR.Packet.protocol.client.MessageType.mucchat
                        If msg.SelectSingleElement(GetType(BELREDOR.Packet.protocol.x.Event)) Is Nothing Then
                            If msg.Body Is Nothing AndAlso Not msg.HasAttribute("se") Then Return New BELREDOR.OMSockets.TuneArgument(msg, False)
                            With msg
                                .Namespace = String.Empty
                                If Not .FirstChild Is Nothing Then .FirstChild.Namespace = String.Empty
                            End With
                        End If
                End Select

                Return New BELREDOR.OMSockets.TuneArgument(msg, True)
            End If
        Catch ex As Exception
        End Try
        Return New BELREDOR.OMSockets.TuneArgument(e, True)
    End Function
End Class

Public Class OMTuneMessage
    Implements BELREDOR.OMSockets.TuneMessage

    ''' <summary>
    ''' Every element gets True and is returned unchanged.
    ''' </summary>
    Public Function Tune(e As BELREDOR.Packet.protocol.Element) As BELREDOR.OMSockets.TuneArgument Implements BELREDOR.OMSockets.TuneMessage.Tune
        Try
            If e.GetType Is GetType(BELREDOR.Packet.protocol.client.Message) Then
                Dim msg As BELREDOR.Packet.protocol.client.Message = e

                Return New BELREDOR.OMSockets.TuneArgument(msg, True)
            End If
        Catch ex As Exception
        End Try
        Return New BELREDOR.OMSockets.TuneArgument(e, True)
    End Function
End Class

Public Class ExFileRouter : Implements IDisposable
    Public ID As String
    Public FleRouter As BELREDOR.OMUser.FileRouter
    Public FileType As File_TYPE
    Public ClientUpdate As Boolean
    Public IsCancelFile As Boolean = False
    Public IsCompleted As Boolean = False
    Public IsLogFile As Boolean
    Public IsServerFirst As Boolean
    Public ResponseMessage As BELREDOR.Packet.protocol.client.IQ
    Public LateSend As Boolean
    Public SessionID As String
    Public IsDownloadFile As Boolean
    Public IsOfflineFile As Boolean
    Public IsDownloadLog As Boolean
    Public IsDownloadOfflineFile As Boolean
    Public IsDownloadProfile As Boolean
    Public IsDeleteFileAfterSent As Boolean
    Public IsDriveFile As Boolean
    Public FailedFiles As List(Of String)
    Public CreatedTime As Date

    Private _timer As Timers.Timer
    Private _activeTimer As Timers.Timer
    ''' <summary>
    ''' The wait is in milliseconds: 12 seconds.
    ''' </summary>
    Private _waitInterval As Short = 12000
    Private _requestSent As Boolean
    Private ReadOnly _sendLock As New Object
    ''' <summary>
    ''' The number of recipients whose requests for the file have arrived.
    ''' </summary>
    Private _toRequestCount As Short

    ''' <summary>
    ''' The setter calls InvokeCheck, which reads FleRouter, so set this only after FleRouter is
    ''' assigned; otherwise the error is logged and nothing is sent.
    ''' </summary>
    Public Property ToRequestCount As Short
        Get
            Return Me._toRequestCount
        End Get
        Set(value As Short)
            Me._toRequestCount = value

            ' File is ready to send immediately if the requests has been received from recipients
            Me.InvokeCheck()
        End Set
    End Property

    Public ReadOnly Property RequestSent As Boolean
        Get
            Return Me._requestSent
        End Get
    End Property

    Public Sub New()
        Me.CreatedTime = Now
    End Sub

    ''' <summary>
    ''' Sends at once when every recipient has requested. Otherwise, with more than one recipient,
    ''' it starts a single 12-second timer on the first request. For example, with 3 recipients,
    ''' count 1 starts the timer, and reaching 3 before it fires sends early. With one recipient,
    ''' count 1 already matches and sends immediately.
    ''' </summary>
    Private Sub InvokeCheck()
        Try
            Me.StopActiveTimer()

            If Me._toRequestCount = Me.FleRouter.RecipientCount Then
                Me.InvokeRequestSender()

                Return
            ElseIf Me._timer Is Nothing AndAlso Me._toRequestCount > 0 AndAlso FleRouter.RecipientCount > 1 Then
                Me._timer = New System.Timers.Timer
                Me._timer.Enabled = True
                Me._timer.Interval = Me._waitInterval
                ' Elapsed can fire repeatedly, but InvokeRequestSender stops the timer on its
                ' first run.
                AddHandler Me._timer.Elapsed, AddressOf Me.InvokeRequestSender
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The lock guarantees a single send when the timer and the setter race. The message is cloned
    ''' and the field cleared before sending, and the target server comes from the message's To
    ''' address.
    ''' </summary>
    Private Sub InvokeRequestSender()
        Try
            SyncLock Me._sendLock
                If Me._requestSent Then
                    Me.StopTimer()

                    Return
                Else
                    Me._requestSent = True

                    Me.StopTimer()
                End If
            End SyncLock

            If Me.ResponseMessage IsNot Nothing Then
                Dim msg As BELREDOR.Packet.protocol.Element = Me.ResponseMessage.Clone
                Dim serverName As String = Me.ResponseMessage.To.Server

                Me.ResponseMessage = Nothing

                SASCollection.GetApplicationServer(serverName).Send(msg)
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Sub StopTimer()
        Try
            If Me._timer IsNot Nothing Then
                Me._timer.Stop()
                Me._timer.Enabled = False
                Me._timer = Nothing
            End If
        Catch ex As Exception
            AppendLog(ex)
        End Try
    End Sub

    Private Sub StartActiveTimer()
        Try
            If Not Me._activeTimer Is Nothing Then Return

            Me._activeTimer = New System.Timers.Timer
            Me._activeTimer.Enabled = True
            Me._activeTimer.AutoReset = False
            ' 180000 ms is three minutes, and with AutoReset False it fires once.
            Me._activeTimer.Interval = 180000#
            AddHandler Me._activeTimer.Elapsed, AddressOf Me.ElapsedActiveTimer
        Catch ex As Exception
            AppendLog("StartActiveTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the transfer, removes it from FileCollection using the key read before closing, and
    ''' disposes this wrapper.
    ''' </summary>
    Public Sub ElapsedActiveTimer()
        Try
            Me.StopActiveTimer()

            Dim fileKey As String = Me.FleRouter.FileKey

            Me.FleRouter.CloseTransfer(True)

            FileCollection.Remove(fileKey)

            Me.Dispose()
        Catch ex As Exception
            AppendLog("ElapsedActiveTimer", ex)
        End Try
    End Sub

    Public Sub StopActiveTimer()
        Try
            ' CreatedTime is overwritten with a fixed 1900 date whenever this runs, which
            ' InvokeCheck triggers on every ToRequestCount change.
            Me.CreatedTime = #1/1/1900#

            If Not Me._activeTimer Is Nothing Then
                Me._activeTimer.Stop()
                Me._activeTimer.Enabled = False
                Me._activeTimer = Nothing
            End If
        Catch ex As Exception
            AppendLog("StopActiveTimer", ex)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call does any work: it stops the request timer, drops any unsent
        ' ResponseMessage and disposes the wrapped FleRouter.
        If Not Me.disposedValue Then
            If disposing Then
                Me.StopTimer()

                Me.ResponseMessage = Nothing

                If Me.FleRouter IsNot Nothing Then Me.FleRouter.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
