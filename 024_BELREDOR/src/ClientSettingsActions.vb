''' <summary>CAD.ClientSettings: answers a client with its company's client settings (the "^" list of CatchFile).</summary>
Public NotInheritable Class ClientSettingsActions

    Public Shared Sub Process(CUser As BELREDOR.OMUser.User, c As BELREDOR.OMSockets.XmppConnection, msg As BELREDOR.Packet.protocol.client.Message)
        Try
            Dim settings As New BELREDOR.CALTANIA.DTO.ClientSettings
            msg.Body = CatchFile.ReadClientSettings(CUser.C_Id, gLS.GetUser(CUser.User_Id), settings)
            msg.Swap()
            c.Send(msg)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
