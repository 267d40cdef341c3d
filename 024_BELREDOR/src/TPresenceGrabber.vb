Imports BELREDOR.Packet.protocol.client

Public Class TPresenceGrabber
    Inherits TPacketGrabber

    Private Class TrackerData
        Public cb As TPresenceCB
        Public data As Object
    End Class

    Public Sub New(ByVal conn As TXMPPClient)
        m_connection = conn
        AddHandler conn.OnPresence, AddressOf m_connection_OnPresence
    End Sub

    ''' <summary>
    ''' The key must equal the id of the expected presence, because lookup uses pres.Id.
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal cb As TPresenceCB, ByVal cbArg As Object)
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then Return
        End SyncLock

        Dim t As New TrackerData()
        t.cb = cb
        t.data = cbArg

        SyncLock m_grabbing
            m_grabbing.Add(key, t)
        End SyncLock
    End Sub

    Public Sub Remove(ByVal key As String)
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then
                m_grabbing.Remove(key)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Presences without an id are ignored. Entries are not removed on delivery, so a callback
    ''' fires for every presence with that id until Remove is called.
    ''' </summary>
    Private Sub m_connection_OnPresence(ByVal sender As Object, ByVal pres As Presence)
        If pres IsNot Nothing Then
            Dim t As TrackerData = Nothing
            SyncLock m_grabbing
                If Not String.IsNullOrEmpty(pres.Id) Then
                    t = CType(m_grabbing(pres.Id), TrackerData)
                End If
                If t IsNot Nothing Then
                    t.cb(Me, pres, t.data)
                End If
            End SyncLock
        End If
    End Sub

End Class
