Imports BELREDOR.OMSockets
Imports BELREDOR.OMUser
Imports BELREDOR.Packet.protocol

''' <summary>
''' File offers (SI) of a signed-in user go to the switching-server role, which passes them to the receiver
''' (SSActions.ProcessData); WriteFileLog puts a sent file into the chat log as a message naming it.
''' </summary>
Public Class SIHandler
    Public Shared Sub ProcessElement(u As XUser, c As XmppConnection, e As advanced.SIIq)
        Try
            If c IsNot Nothing AndAlso c.Jid IsNot Nothing Then e.From = c.Jid
            gSSCon.SendToSS(e)
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("SIHandler", ex)
        End Try
    End Sub

    Public Shared Sub WriteFileLog(companyID As Long, fromConnection As XmppConnection, fromUser As BELREDOR.OMUser.User, toObj As Object, siIQ As advanced.SIIq, isToChatRoom As Boolean, isConference As Boolean,
                                   isOffline As Boolean, fileDescription As String, toServerIsNothing As Boolean, isRetry As Boolean, userID As Long, fromDisplayName As String)
        Try
            If siIQ Is Nothing OrElse siIQ.SI Is Nothing OrElse siIQ.SI.File Is Nothing Then Return
            Dim m As New client.Message With {.Type = If(isToChatRoom, client.MessageType.groupchat, client.MessageType.chat), .From = siIQ.From, .To = siIQ.To, .Body = siIQ.SI.File.Name}
            m.SetAttribute("cid", companyID)
            m.SetAttribute("hash", siIQ.GetAttribute("hash"))
            m.SetAttribute("filesize", siIQ.SI.File.Size)
            If Not String.IsNullOrEmpty(fromDisplayName) Then m.SetAttribute("dname", fromDisplayName)
            If Not String.IsNullOrEmpty(fileDescription) Then m.SetAttribute("desc", fileDescription)
            If toServerIsNothing Then m.SetAttribute("ur", "1")
            MessageHandler.LogData(New LogUserMessage(fromUser, m, If(isToChatRoom, CAD.GROUPCHAT, CAD.MESSAGE)))
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("SIHandler-WriteFileLog", ex)
        End Try
    End Sub
End Class

''' <summary>
''' Changes made through the Web API (user, group, chat room), and those the contact server passes on as
''' command 254, reach every signed-in user of the company as a headline with the change (process), its key
''' and the users concerned.
''' </summary>
Public Class APICSRouter
    Public Shared Sub Process(processType As String, companyID As Long, key As String, users As String)
        Try
            Dim m As New client.Message With {.Type = client.MessageType.headline, .Body = users}
            m.SetAttribute("cmd", 254)
            m.SetAttribute("process", processType)
            m.SetAttribute("cid", companyID)
            m.SetAttribute("key", key)
            For Each u In LSUserCollection.GetUsers()
                If u IsNot Nothing AndAlso (companyID = 0 OrElse u.C_Id = companyID) Then u.Send(m)
            Next
        Catch ex As Exception
            Global.BELREDOR.ValvaTec.Func.AppendFile("APICSRouter", ex)
        End Try
    End Sub
End Class

''' <summary>An IQ a remote server addresses to this server (no To) finishes a file transfer in the switching-server role.</summary>
Partial Public Class IQHandler
    Public Shared Sub ProcessSwitchingServerElement(u As XUser, c As OMConnection, e As client.IQ, fromJid As Jid)
        If e.From Is Nothing Then e.From = fromJid
        gSSCon.SendToSS(e)
    End Sub
End Class
