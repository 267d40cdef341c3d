' Delivers incoming chat messages to callbacks registered per bare JID, using the Hashtable and
' lock shared through PacketGrabber. The constructor routes the connection's message event into
' the handler. The handler looks a message up by its sender's bare JID. For chat or offline
' messages sent from this client's own user key, it falls back to the recipient's bare JID.
Imports OM.Packet.protocol.client

Public Delegate Sub MessageCB(ByVal sender As Object, ByVal msg As Packet.protocol.client.Message, ByVal data As Object)

Public Class MessageGrabber
    Inherits PacketGrabber

    Private Class TrackerData
        Public cb As MessageCB
        Public data As Object
    End Class

    Public Sub New(ByVal conn As XMPPClient)
        m_connection = conn
        AddHandler conn.OnMessage, New MessageHandler(AddressOf m_connection_OnMessage)
    End Sub

    ''' <summary>
    ''' An existing key is kept: a second Add with the same key is ignored, not replaced.
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal cb As MessageCB, ByVal cbArg As Object)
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

    Private Sub m_connection_OnMessage(ByVal sender As Object, ByVal msg As Packet.protocol.client.Message)
        Try
            If msg Is Nothing Then Return
            SyncLock m_grabbing
                ' Messages carrying a cmd attribute are never delivered to callbacks.
                If msg.HasAttribute("cmd") Then
                    Return
                End If
                Dim td As TrackerData = CType(m_grabbing(msg.From.Bare), TrackerData)
                If td Is Nothing Then
                    If (msg.Type = MessageType.Chat) OrElse (msg.Type = MessageType.OfflineMessage) Then
                        If CType(sender, XMPPClient).UserKey.Equals(msg.From.Bare) Then
                            td = CType(m_grabbing(msg.To.Bare), TrackerData)
                        End If
                    End If
                End If

                If td IsNot Nothing Then
                    ' The callback runs inside the lock, so Add and Remove on other threads wait
                    ' until it returns.
                    td.cb.Invoke(Me, msg, td.data)
                Else
                    ' A message that no callback claimed is tagged received=0.
                    msg.SetAttribute("received", "0")
                End If
            End SyncLock
        Catch ex As Exception
            AppendFile("m_connection_OnMessage", ex)
        End Try

    End Sub

End Class
