' Built from 024 TIqGrabber.vb (that copy serves 024's TXMPPClient).
Imports BELREDOR.Packet.protocol.client

''' <summary>
''' Matches IQ replies to the callback registered under the request id, so each callback fires at
''' most once.
''' </summary>
Public Class IqGrabber
    Inherits PacketGrabber

    Private Class TrackerData
        Public cb As IqCB
        Public data As Object
    End Class

    Public Sub New(ByVal conn As XMPPClient)
        m_connection = conn
        AddHandler m_connection.OnIq, AddressOf OnIq
    End Sub

    ''' <summary>
    ''' The entry is removed under the lock before the callback runs, so a repeated reply with the
    ''' same id is ignored.
    ''' </summary>
    Public Sub OnIq(ByVal sender As Object, ByVal iq As IQ)
        If iq Is Nothing Then Return

        Dim id As String = iq.Id
        If id Is Nothing Then Return

        Dim tData As TrackerData
        SyncLock m_grabbing
            tData = CType(m_grabbing(id), TrackerData)
            If tData Is Nothing Then Return
            m_grabbing.Remove(id)
        End SyncLock

        tData.cb(Me, iq, tData.data)
    End Sub

    ''' <summary>
    ''' Without a callback the IQ is sent untracked. Any exception while registering or sending is
    ''' caught and not reported to the caller.
    ''' </summary>
    Public Sub SendIq(ByVal iq As IQ, ByVal cb As IqCB, ByVal cbArg As Object)
        Try
            If cb IsNot Nothing Then
                Dim t As New TrackerData()
                t.cb = cb
                t.data = cbArg
                SyncLock m_grabbing
                    m_grabbing(iq.Id) = t
                End SyncLock
            End If
            m_connection.Send(iq)
        Catch ex As Exception
        End Try
    End Sub

End Class
