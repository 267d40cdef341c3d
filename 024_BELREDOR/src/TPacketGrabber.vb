Public Class TPacketGrabber
    ''' <summary>
    ''' Maps each key to the tracker entry its subclass stores. Each subclass chooses its own key.
    ''' </summary>
    Friend m_grabbing As Hashtable = New Hashtable()
    Friend m_connection As TXMPPClient = Nothing

    Public Sub New()
    End Sub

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
