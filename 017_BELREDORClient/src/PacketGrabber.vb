''' <summary>
''' Base for the grabbers: holds the key-to-callback Hashtable, which is also the lock object, and
''' the connection, with locked Clear and Remove.
''' </summary>
Public Class PacketGrabber
    Friend m_grabbing As New Hashtable
    Friend m_connection As XMPPClient = Nothing

    Public Sub Clear()
        SyncLock m_grabbing
            m_grabbing.Clear()
        End SyncLock
    End Sub

    Public Sub Remove(ByVal id As String)
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(id) Then
                m_grabbing.Remove(id)
            End If
        End SyncLock
    End Sub
End Class
