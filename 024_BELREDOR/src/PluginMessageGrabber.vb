' Keeps a registry that maps each plugin ID to the delegate receiving that plugin's elements,
' guarded by locking the shared table. PluginUser calls OnElement for each message, presence or IQ
' it accepts, and OnElement invokes the delegate registered under that plugin ID, if there is one.
Imports BELREDOR

Friend NotInheritable Class PluginMessageGrabber

    <CLSCompliant(False)>
    Friend Shared m_grabbing As New Hashtable

    <CLSCompliant(False)>
    Public Shared Sub Add(key As String, funDelegate As PluginService.ReceivedMessageDelegate)
        SyncLock m_grabbing
            ' The first delegate stored for a key wins; later Add calls with the same key are
            ' ignored while it stays registered.
            If m_grabbing.ContainsKey(key) Then Exit Sub
        End SyncLock
        SyncLock m_grabbing
            m_grabbing.Add(key, funDelegate)
        End SyncLock
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub Remove(key As String)
        If m_grabbing Is Nothing Then Exit Sub
        SyncLock m_grabbing
            If m_grabbing.ContainsKey(key) Then m_grabbing.Remove(key)
        End SyncLock
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub RemoveAll()
        If m_grabbing Is Nothing Then Exit Sub
        SyncLock m_grabbing
            m_grabbing.Clear()
        End SyncLock
    End Sub

    <CLSCompliant(False)>
    Public Shared Sub OnElement(pluginID As String, groupChatKey As String, serverUserID As Long, parentServerUserID As Long, serverID As Long, ele As Packet.protocol.Element)
        If ele Is Nothing OrElse m_grabbing Is Nothing Then Exit Sub
        SyncLock m_grabbing
            If Not String.IsNullOrEmpty(pluginID) Then
                ' Hashtable returns Nothing for an unknown key, so elements for unregistered
                ' plugins are dropped. The delegate runs inside the lock, so Add or Remove from
                ' another thread waits until it returns.
                Dim func As PluginService.ReceivedMessageDelegate = m_grabbing(pluginID)
                If func IsNot Nothing Then func(pluginID, groupChatKey, serverUserID, parentServerUserID, serverID, ele)
            End If
        End SyncLock
    End Sub

End Class
