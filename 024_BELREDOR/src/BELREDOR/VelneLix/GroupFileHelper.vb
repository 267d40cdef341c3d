Namespace BELREDOR.VelneLix
    Friend NotInheritable Class GroupFileHelper
        ''' <summary>
        ''' Relays one IQ to every recipient named in its semicolon-separated "dest" attribute,
        ''' sending the same IQ instance each time.
        ''' </summary>
        Public Shared Sub SendMessageToOccupants(ByVal iq As BELREDOR.Packet.protocol.client.IQ)
            Try
                '<iq type = 'set' to = 'room@conference.xmppadress/resourcename' id="msg_1_2" xmlns="jabber:client">
                Dim s() As String = iq.GetAttribute("dest").Split(";"c)
                ' The attribute is split first and then removed, so recipients never see the
                ' routing list.
                iq.RemoveAttribute("dest")
                Dim xUser As BELREDOR.OMUser.XUser
                For Each item As String In s
                    Try
                        xUser = ASActions.GetXUser(item, False)
                        ' Recipients with no XUser are skipped without logging.
                        If xUser IsNot Nothing Then
                            ' To is overwritten on the shared instance before each send, so every
                            ' copy goes out addressed to the current recipient.
                            iq.To = modCommon.CreateJID(item)
                            xUser.Send(iq)
                        End If
                    Catch ex As Exception
                        ' A failure for one recipient is logged and the loop carries on with the
                        ' rest.
                        modCommon.AppendLog("*** Error in SendMessageToOccupants for " & item, ex)
                    End Try
                Next
            Catch ex As Exception
                modCommon.AppendLog("*** Error in SendStreamHostToOccupants", ex)
            End Try
        End Sub
    End Class
End Namespace
