''' <summary>CAD.ClientScreenshot: a client's screenshot packet goes on to the user it is addressed to.</summary>
Public NotInheritable Class ClientScreenshot

    Public Shared Sub ProcessClientScreenshot(e As BELREDOR.Packet.protocol.client.Message)
        Try
            If e.To Is Nothing Then Return
            Dim tu As MultiUser = LSUserCollection.GetUserByID(e.To.User)
            If tu IsNot Nothing Then tu.Send(e)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub
End Class
