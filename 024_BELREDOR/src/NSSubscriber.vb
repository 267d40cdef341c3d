Imports BELREDOR.ValvaTec.Func

Public Class NSSubscriber

    ' delegate and event type
    Public Delegate Sub UserSubscribeEventHandler(aUserID As Long(), b As Byte())
    Public Delegate Sub GroupSubscribeEventHandler(key As String, postedBy As Long, b As Byte())

    ' events used to broadcast information
    Public Shared Event UserSubscribe As UserSubscribeEventHandler
    Public Shared Event GroupSubscribe As GroupSubscribeEventHandler

    ' method to send update
    Public Shared Sub SendMessageToSubscribedUsers(aUserID As Long(),
                                                   msg As String)
        Try
            Dim buff As Byte() = StringToBytes(msg)
            ' Each subscriber (NSConnection) catches and logs its own send errors, so one closed
            ' socket stops no other subscriber.
            RaiseEvent UserSubscribe(aUserID, buff)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendMessageToGroupUsers(key As String, postedBy As Long, msg As String)
        Try
            Dim buff As Byte() = StringToBytes(msg)
            RaiseEvent GroupSubscribe(key, postedBy, buff)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

End Class
