Imports BELREDOR.Packet.protocol.client

Public Class TMessageGrabber
    Inherits TPacketGrabber

    Private Class TrackerData
        Public cb As TMessageCB
        Public data As Object
    End Class

    Public Sub New(ByVal conn As TXMPPClient)
        m_connection = conn
        AddHandler conn.OnMessage, AddressOf m_connection_OnMessage
    End Sub

    ''' <summary>
    ''' Registers a callback for messages from one bare address. A key already present keeps its
    ''' first callback.
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal cb As TMessageCB, ByVal cbArg As Object)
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
    ''' Messages carrying a cmd attribute are never routed here. Lookup uses the sender's bare
    ''' address. For chat or groupchat sent from this user's own key, the recipient's bare address
    ''' is tried instead.
    ''' </summary>
    Private Sub m_connection_OnMessage(ByVal sender As Object, ByVal msg As Message)
        Try

            If msg Is Nothing Then Return

            SyncLock m_grabbing
                If msg.HasAttribute("cmd") Then Return
                Dim key As String = msg.From.Bare
                Dim t As TrackerData = CType(m_grabbing(key), TrackerData)

                If t Is Nothing Then
                    If msg.Type = MessageType.chat OrElse msg.Type = MessageType.groupchat Then
                        If CType(sender, TXMPPClient).UserKey.Equals(key) Then
                            t = CType(m_grabbing(msg.To.Bare), TrackerData)
                        End If
                    End If
                End If

                If t IsNot Nothing Then
                    ' The callback runs while the lock is held, so it must not wait on another
                    ' thread that adds or removes entries.
                    t.cb(Me, msg, t.data)
                Else
                    msg.SetAttribute("received", "0")
                End If
            End SyncLock
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile("m_connection_OnMessage", ex)
        End Try
    End Sub

End Class
