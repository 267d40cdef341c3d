Imports BELREDOR.OMLS

Public Class RSActions
    ''' <summary>
    ''' Chuyen Message tu RS vao Client
    ''' </summary>
    ''' <param name="accessKey">access key cua RS client</param>
    ''' <param name="m">message muon gui den Client</param>
    ''' <remarks></remarks>
    Public Shared Sub SendMessageToRemoteServer(ByVal accessKey As String, ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            RSActions.SendElementToRemoteServer(accessKey, m)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chuyen Element xuong RS client
    ''' </summary>
    ''' <param name="accessKey">access key cua RS client</param>
    ''' <param name="e">Element muon gui den rs client</param>
    ''' <remarks></remarks>
    Public Shared Sub SendElementToRemoteServer(ByVal accessKey As String, ByVal e As BELREDOR.Packet.protocol.Element)
        Try
            Dim rs As RemoteServer = RSCollection.GetRemoteServer(accessKey)
            If rs IsNot Nothing Then rs.Send(e)
        Catch ex As Exception
            BELREDOR.ValvaTec.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lay PluginID cua RemoteServer Plugin
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRSPluginID() As String
        Return modCommon.GetPluginID("BELREDOR.RemoteServer")
    End Function
End Class
