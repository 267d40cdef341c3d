' Delivers incoming presence stanzas to callbacks registered under the presence Id, using the
' Hashtable and lock shared through PacketGrabber. The constructor routes the connection's
' presence event into the handler, which looks up the Id and invokes the matching callback with
' its stored argument.
Imports OM.Packet.protocol.client

Public Delegate Sub PresenceCB(ByVal sender As Object, ByVal pres As Presence, ByVal data As Object)

Public Class PresenceGrabber
    Inherits PacketGrabber

    Private Class TrackerData
        Public cb As PresenceCB
        Public data As Object
    End Class

    Public Sub New(ByVal conn As XMPPClient)
        m_connection = conn
        AddHandler conn.OnPresence, New PresenceHandler(AddressOf m_connection_OnPresence)
    End Sub

    ''' <summary>
    ''' The first registration for a key wins; a repeated Add with the same key is ignored.
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal cb As PresenceCB, ByVal cbArg As Object)
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then
                Return
            End If

            Dim td As New TrackerData
            td.cb = cb
            td.data = cbArg
            m_grabbing.Add(key, td)
        End SyncLock
    End Sub

    Public Overloads Sub Remove(ByVal key As String)
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then
                m_grabbing.Remove(key)
            End If
        End SyncLock
    End Sub

    Private Sub m_connection_OnPresence(ByVal sender As Object, ByVal pres As Presence)
        If pres Is Nothing Then Return
        Dim td As TrackerData = Nothing

        SyncLock m_grabbing
            ' Presences without an Id never match. The entry is not removed after firing, so every
            ' presence with that Id invokes the callback until Remove is called.
            If Not String.IsNullOrEmpty(pres.Id) Then
                td = CType(m_grabbing(pres.Id), TrackerData)
            End If
            If td IsNot Nothing Then
                td.cb.Invoke(Me, pres, td.data)
            End If
        End SyncLock
    End Sub

End Class
