Imports System.Threading
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.advanced
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Commands
Imports BELREDOR.Plugin

''' <summary>
''' This is one link to a remote server. The incoming elements it receives are forwarded to plugins
''' or to the SS side, or answered directly.
''' </summary>
Public Class RemoteServer
    Inherits BELREDOR.OMUser.XUser

    ''' <summary>
    ''' IPAddress is stamped as hostip4 on forwarded plugin messages. AccessKey becomes the Id of
    ''' the removal notice sent on disconnect.
    ''' </summary>
    Protected Friend IPAddress As String
    Protected Friend IdenticationName As String
    Protected Friend AccessKey As String
    Protected Friend RemoteServerID As Long

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnStreamStart(ByVal sender As OMConnection, ByVal e As Node)
        Try
            e = MyBase.CorrectType(sender, e)
            ' The node is converted to its concrete type, and the handler registered for that
            ' exact type is invoked if one exists.
            Dim p As ProcessElement = HandlerStorage.GetInvokers(e.GetType())
            If p IsNot Nothing Then
                p(Me, sender, e)
            End If
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Overrides Sub OnStreamError(ByVal sender As OMConnection, ByVal ex As Exception)
    End Sub

    Protected Overrides Sub OnStreamEnd(ByVal sender As OMConnection, ByVal e As Node)
    End Sub

    ''' <summary>A link's elements are handled one after another, in the order they came (a partner's user lists).</summary>
    Protected Overrides Sub OnStreamElement(ByVal sender As OMConnection, ByVal e As Node)
        Try
            ' Exceptions are dropped here without logging; ProcessData logs its own.
            ProcessData(e)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ProcessData(ByVal e As Node)
        Try
            e = MyBase.CorrectType(_userConnection, e)
            Dim command As CAD
            Dim rscmd As RemoteServerCmd

            ' Matching uses Type equality, so only the exact runtime type selects a case; a
            ' subclass does not fall into its base type's case.
            Select Case e.GetType()
                Case GetType(BELREDOR.Packet.protocol.client.Message)
                    Dim m As BELREDOR.Packet.protocol.client.Message = CType(e, BELREDOR.Packet.protocol.client.Message)
                    ' A missing cmd or rscmd leaves the enum's default value. Convert.ToInt32
                    ' throws on non-numeric text, and the outer Catch logs that.
                    If m.HasAttribute("cmd") Then command = CType(Convert.ToInt32(m.GetAttribute("cmd")), CAD)
                    If m.HasAttribute("rscmd") Then rscmd = CType(Convert.ToInt32(m.GetAttribute("rscmd")), RemoteServerCmd)
                    If command <> CAD.rscmd Then Exit Select
                    Select Case rscmd
                        ' These five commands get the link's IP added. If the message carries a
                        ' photo reference, the profile is zipped and sent to the sender. The
                        ' message then goes to the plugin named by pluginid; every other rscmd is
                        ' dropped.
                        Case RemoteServerCmd.Create_chat, RemoteServerCmd.Invite_user, RemoteServerCmd.check_file_exists, RemoteServerCmd.SyncLocalUsers, RemoteServerCmd.RemoteServerDetails
                            m.SetAttribute("hostip4", IPAddress)
                            If m.HasAttribute("uphoto") Then
                                Dim zipFilename As String = UserProfileHelper.MakeZipFile(modCommon.gCOMPANYID, String.Empty, m.GetAttribute("uphoto"))
                                If Not String.IsNullOrEmpty(zipFilename) Then
                                    UserProfileHelper.SendRemoteServerUserProfile(Me, m.From, modCommon.CreateJID(Me.Key, modCommon.gASKEY, "om"), zipFilename)
                                End If
                            End If
                            PluginAction.SendInternalMessage(m.GetAttribute("pluginid"), m)
                        Case Else
                    End Select
                Case GetType(BELREDOR.Packet.protocol.client.IQ), GetType(SIIq), GetType(ByteStreamIq)
                    Dim ciq As BELREDOR.Packet.protocol.client.IQ = TryCast(e, BELREDOR.Packet.protocol.client.IQ)
                    ' A missing From is replaced with this server's own JID, built from Key and
                    ' gASKEY.
                    If ciq.From Is Nothing Then
                        ciq.From = modCommon.CreateJID(Me.Key, modCommon.gASKEY, "om")
                    End If
                    ciq.SetAttribute("cid", modCommon.gCOMPANYID)
                    ' SI offers are forwarded with rsmain=1 only for set or result; get and error
                    ' are dropped.
                    If ciq.SelectSingleElement(Of SI)() IsNot Nothing Then
                        If ciq.Type = BELREDOR.Packet.protocol.client.IqType.set OrElse ciq.Type = BELREDOR.Packet.protocol.client.IqType.result Then
                            ciq.SetAttribute("rsmain", 1)
                            ASActions.SendToSS(ciq)
                        End If
                    Else
                        ' For a bytestream, a request to the streamer service is answered here
                        ' with a stream host. Other addressed set, get or result requests go to
                        ' SS. What remains goes to the switching-server handler: anything without
                        ' To, or an error addressed to a server.
                        If ciq.Query IsNot Nothing AndAlso ciq.Query.GetType() Is GetType(ByteStream) Then
                            If ciq.HasTo AndAlso ciq.To.Bare.ToLower() = ServiceDiscoItems.Streamer Then
                                SSActions.SendStreamHost(MyBase.GetConnection(), ciq)
                                Exit Select
                            End If
                            If ciq.HasTo Then
                                If ciq.Type = BELREDOR.Packet.protocol.client.IqType.set OrElse ciq.Type = BELREDOR.Packet.protocol.client.IqType.result OrElse ciq.Type = BELREDOR.Packet.protocol.client.IqType.get Then
                                    ciq.SetAttribute("rsmain", 1)
                                    ASActions.SendToSS(ciq)
                                    Exit Select
                                End If
                            End If
                            'No To, so this is IQ, complete transfer file
                            If Not ciq.HasTo OrElse ciq.To.IsServer Then
                                IQHandler.ProcessSwitchingServerElement(Me, MyBase.GetConnection(), ciq, ciq.From)
                            End If
                        End If
                    End If
                Case GetType(BELREDOR.Packet.protocol.iq.BindIq)
                    Dim bbiq As BELREDOR.Packet.protocol.iq.BindIq = TryCast(e, BELREDOR.Packet.protocol.iq.BindIq)
                    ' Bind replies with this server's JID; Session and Roster receive empty
                    ' results.
                    CType(bbiq, BELREDOR.Packet.protocol.client.IQ).Query = New BELREDOR.Packet.protocol.iq.Bind(modCommon.CreateJID(Me.Key, modCommon.gASKEY, "om"))
                    Me.Send(CType(bbiq, BELREDOR.Packet.protocol.client.IQ).ToResult())
                Case GetType(BELREDOR.Packet.protocol.iq.SessionIq)
                    Dim siq As BELREDOR.Packet.protocol.iq.SessionIq = TryCast(e, BELREDOR.Packet.protocol.iq.SessionIq)
                    Me.Send(CType(siq, BELREDOR.Packet.protocol.client.IQ).ToResult())
                Case GetType(BELREDOR.Packet.protocol.iq.RosterIq)
                    Me.Send(CType(e, BELREDOR.Packet.protocol.client.IQ).ToResult())
                    'disco from rs here
                Case GetType(BELREDOR.Packet.protocol.iq.DiscoItemsIq)
                    ServiceDiscoItemsHandler.ProcessElement(Me, MyBase.GetConnection(), CType(e, BELREDOR.Packet.protocol.iq.DiscoItemsIq))
                Case GetType(BELREDOR.Packet.protocol.iq.DiscoInfoIq)
                    ServiceDiscoInfoHandler.ProcessElement(Me, MyBase.GetConnection(), CType(e, BELREDOR.Packet.protocol.iq.DiscoInfoIq))
            End Select
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b As Byte())
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        Try
            ' The link is removed from RSCollection and closed before the RS plugin is told. The
            ' notice is an error-typed system message with Remove_from_collection, and its Id is
            ' the AccessKey.
            RSCollection.Remove(Key)
            MyBase.RemoveConnection(s)
            s.CloseConnection()
            '/////////////////Enqueue call to RS plugin//////////
            Dim rspluginid As String = RSActions.GetRSPluginID()
            Dim bMessage As BELREDOR.Packet.protocol.client.Message = New BELREDOR.Packet.protocol.client.Message()
            bMessage.Id = Me.AccessKey
            bMessage.Type = BELREDOR.Packet.protocol.client.MessageType.error
            bMessage.SetAttribute("mt", MessageType.System)
            bMessage.SetAttribute("cmd", CAD.rscmd)
            bMessage.SetAttribute("rscmd", RemoteServerCmd.Remove_from_collection)
            bMessage.SetAttribute("pluginid", rspluginid)
            PluginAction.SendInternalMessage(rspluginid, bMessage)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send(Element) becomes a string, then bytes, then goes to _userConnection. Each layer logs
    ''' and swallows its own exception, so callers never see a failed send.
    ''' </summary>
    Public Overloads Overrides Sub Send(ByVal b As Byte())
        Try
            Me._userConnection.Send(b)
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        Try
            Send(Func.StringToBytes(s))
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub

    Public Overloads Overrides Sub Send(ByVal el As Element)
        Try
            Send(el.ToString())
        Catch ex As Exception
            Func.AppendFile(ex)
        End Try
    End Sub
End Class
