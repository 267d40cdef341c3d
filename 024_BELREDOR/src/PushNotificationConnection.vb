' Decides on which timer ticks queued push notifications may go out, and turns caret-delimited
' chat messages into push text for Android and iOS devices. Three IMessageElapsedTime classes
' accept or reject a tick count, and can rewrite the caller's counter through ByRef. On each tick,
' a connection's MessageTimerElapsed increments _messageInterval and checks
' IsValidMessageElapsedTime. It then walks _messageList from the end backwards, joins the message
' text and blanks each item it visits, and hands the result to SendPushMessage. SendPushMessage
' passes it to the connection's IPushNotification sender along with the device key. ConvertMessage
' and AdditionalConvertMessage reshape raw messages whose first "^" field is a numeric type code.
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet
Imports System.Text

Public Class DefaultMessageElapsedTime : Implements IMessageElapsedTime

    ''' <summary>
    ''' Accepts 45, 105, 180 and any multiple of 180 (including 0). Anything else falls through and
    ''' returns the Boolean default False. For a multiple above 900 it also resets the caller's
    ''' counter to 181. For example, 1080 returns True and the counter becomes 181, so the next
    ''' accepted ticks are 360, 540, 720, 900 and then 1080 again.
    ''' </summary>
    Public Function ValidMessageTime(ByRef messageInterval As Int16) As Boolean Implements IMessageElapsedTime.ValidMessageTime
        Select Case messageInterval
            Case 45, 105, 180
                Return True
            Case Else
                If (messageInterval Mod 180 = 0) Then
                    ValidMessageTime = True
                    If (messageInterval > 900) Then
                        ' 181 rather than 180, so the reset value is not itself a match and
                        ' counting resumes past the 180 step.
                        messageInterval = 181
                    End If
                End If
        End Select
    End Function

End Class

Public Class NoConnectionMessageElapsedTime : Implements IMessageElapsedTime

    ''' <summary>
    ''' Same rules as the default timing, plus every tick from 10 through 15. Early ticks therefore
    ''' pass six times in a row before the schedule spaces out to 45, 105 and multiples of 180.
    ''' </summary>
    Public Function ValidMessageTime(ByRef messageInterval As Int16) As Boolean Implements IMessageElapsedTime.ValidMessageTime
        Select Case messageInterval
            Case 10, 11, 12, 13, 14, 15, 45, 105, 180
                Return True
            Case Else
                If (messageInterval Mod 180 = 0) Then
                    ValidMessageTime = True
                    If (messageInterval > 900) Then
                        messageInterval = 181
                    End If
                End If
        End Select
    End Function

End Class

Public Class CustomMessageElapsedTime : Implements IMessageElapsedTime

    Public Function ValidMessageTime(ByRef messageInterval As Int16) As Boolean Implements IMessageElapsedTime.ValidMessageTime
        ' Only the exact value of gCustomPushNotificationInterval passes. Resetting the ByRef
        ' counter to 0 makes the caller count the full interval again before the next match.
        If (messageInterval = gCustomPushNotificationInterval) Then
            ValidMessageTime = True
            messageInterval = 0
        End If
    End Function

End Class


''' <summary>
''' A queued notification. The timer handlers blank Message (and, in one subclass,
''' AdditionalMessage) after visiting an item, so an empty Message marks where the previous batch
''' ended.
''' </summary>
Public Class PushNotificationArg
    Public MessageID As String
    Public Message As String
    Public AdditionalMessage As String
End Class

''' <summary>
''' Android connection using the AndroidNotificationNew2 sender. It sends both the joined message
''' text and a parallel additional text.
''' </summary>
Public Class AndroidPushNotificationConnectionNew : Inherits PushNotificationConnection
    Private _pushNotification As IPushNotification

    Public Sub New(ByVal displayName As String, ByVal jid As Jid, ByVal os As String, ByVal key As String, ByVal updatedDate As Date)
        MyBase.New(displayName, jid, os, key, updatedDate)
        _pushNotification = New AndroidNotificationNew2
    End Sub

    ''' <summary>
    ''' UpdateMessageDelieverd runs only for a positive count. The isVoiceMessage argument is not
    ''' forwarded: False is always passed. Exceptions are logged through AppendFile and not
    ''' rethrown.
    ''' </summary>
    Public Overrides Sub SendPushMessage(ByVal message As String, ByVal count As Integer, Optional ByVal additionalMessage As String = "", Optional ByVal isVoiceMessage As Boolean = False)
        Try
            If (count > 0) Then
                UpdateMessageDelieverd()
            End If
            _pushNotification.SendMessage(MyBase.MobileKey, "", message, count, additionalMessage, False)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Overrides Sub MessageTimerElapsed()
        Dim index As Int16
        Dim i As Int16
        Dim item As PushNotificationArg
        Dim msg As StringBuilder
        Dim additionalMsg As StringBuilder
        Try

            ' The counter advances before the validity check, so every tick counts toward the
            ' schedule even when nothing is sent.
            _messageInterval += 1
            If (Not IsValidMessageElapsedTime()) Then
                Exit Sub
            End If
            ' With no list there is nothing to drain, so the timer is stopped instead of ticking
            ' on.
            If (_messageList Is Nothing) Then
                StopMessageTimer()
                Exit Sub
            End If

            msg = New StringBuilder
            additionalMsg = New StringBuilder
            ' Walks from the last item backwards and stops at the first already-blanked item.
            ' index and i are Int16, so a list longer than 32767 items would overflow and end in
            ' the Catch.
            For index = _messageList.Count - 1 To 0 Step -1
                i += 1
                item = _messageList(index)
                If (String.IsNullOrEmpty(item.Message)) Then
                    Exit For
                End If
                ' Only the five items nearest the end go into the text, but every visited item is
                ' blanked. For example, with 7 pending items, items 7 down to 3 are joined and all
                ' 7 are cleared, so the two oldest are never sent.
                If (i <= 5) Then
                    msg.Append(item.Message).Append(vbCrLf)
                    additionalMsg.Append(item.AdditionalMessage).Append(vbCrLf)
                End If
                item.Message = String.Empty
                item.AdditionalMessage = String.Empty
            Next
            If (msg.Length > 0) Then
                ' Drops the final vbCrLf (2 chars). additionalMsg is appended in step with msg, so
                ' it holds at least those 2 chars whenever msg does.
                msg.Remove(msg.Length - 2, 2)
                If (additionalMsg.Length > 0) Then additionalMsg.Remove(additionalMsg.Length - 2, 2)
                SendPushMessage(msg.ToString, Me.MessageCount(), additionalMsg.ToString, False)
            End If
            ' Runs whether or not anything was sent.
            ClearMessage()
        Catch ex As Exception
            AppendLog("PushNotificationConnection-TimerElapsed", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reduces a raw "type^…^…" message to the form this sender expects. Empty input becomes "1",
    ''' and messages with fewer than three fields are returned unchanged. Types 1, 2 and 5 keep the
    ''' first two fields ("1^k^hi" gives "1^k"). Type 4 becomes "1", and types 6 and 7 are left as
    ''' is. Any other type keeps only its type field. Val gives 0 for non-numeric text, so such
    ''' input takes the last branch.
    ''' </summary>
    Public Overrides Function ConvertMessage(fromName As String, fromKey As String, message As String, messageID As String) As String
        Try
            If (String.IsNullOrEmpty(message)) Then
                message = "1"
            End If
            Dim rawMessageTypes As String() = message.Split("^")
            If (rawMessageTypes.Length > 2) Then
                Dim messageType As Double
                messageType = Val(rawMessageTypes(0))
                If (messageType = 1 OrElse messageType = 2 OrElse messageType = 5) Then
                    message = String.Join("^", rawMessageTypes, 0, 2)
                ElseIf (messageType = 4) Then
                    message = "1"
                ElseIf (messageType = 6 OrElse messageType = 7) Then
                Else
                    message = rawMessageTypes(0)
                End If
            End If
            Return message
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the human-readable line. The body comes from the third field. When there are fewer
    ''' than three fields and MessageCount() is 0, the body is blank; otherwise the whole raw
    ''' message is the body. A failed Int16.TryParse leaves msgType 0, which takes Case Else. For
    ''' example, fromName "N" with "1^k^hello" yields "N says: hello".
    ''' </summary>
    Public Overrides Function AdditionalConvertMessage(fromName As String, fromKey As String, message As String, messageID As String) As String
        Try
            If (String.IsNullOrEmpty(message)) Then
                message = "1"
            End If
            Dim rawMessageTypes As String() = message.Split("^")
            If (MessageCount() = 0) Then
                message = String.Empty
            End If

            If (rawMessageTypes.Length > 2) Then
                message = rawMessageTypes(2)
            End If

            Dim externalMessage As String
            Dim msgType As Int16
            Int16.TryParse(rawMessageTypes(0), msgType)
            If (msgType = 1) Then
                fromKey = UserID(fromKey)
            End If
            Select Case msgType
                Case 3
                    externalMessage = "A Groupchat arrived!"
                Case 4
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("{0} Sent a file", fromName)
                    Else
                        externalMessage = "Sent a file"
                    End If
                Case 5
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("Announcement from {0}: {1}", fromName, message)
                    Else
                        externalMessage = String.Format("Announcement: {0}", message)
                    End If
                Case 7
                    externalMessage = message
                Case Else
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("{0} says: {1}", fromName, message)
                    Else
                        externalMessage = message
                    End If
            End Select
            ' Left caps the result at 100 characters; shorter text passes through whole.
            externalMessage = Left(externalMessage, 100)
            Return externalMessage
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Voice messages on this connection carry the message itself, not the voice key.
    ''' </summary>
    Public Overrides Function GetAdditionalVoiceMessage(message As String, voiceKey As String) As String
        Return message
    End Function

End Class

Public Class IOSNotification : Implements IPushNotification

    ''' <summary>
    ''' Thin wrapper around Send. Errors are logged and swallowed, and no value is returned, so
    ''' callers get Nothing.
    ''' </summary>
    Public Function SendMessage(ByVal registrationID As String, ByVal fromKey As String, ByVal message As String, ByVal messageCount As Integer, Optional ByVal additionalMessage As String = "", Optional isVoiceMessage As Boolean = False) As String Implements IPushNotification.SendMessage
        Try
            Send(registrationID, fromKey, message, messageCount, additionalMessage, isVoiceMessage)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    Public Function Send(ByVal registrationID As String, ByVal fromKey As String, ByVal message As String, ByVal messageCount As Integer, Optional ByVal additionalMessage As String = "", Optional isVoiceMessage As Boolean = False) As String
        Try
            ' The sound is "default" only when messageCount is positive, so a zero-count payload
            ' is delivered without sound.
            Dim par As New BELREDOR.IOSPushNotification.NotificationPayload(registrationID, message,
                                                                   messageCount, IIf(messageCount > 0, "default", ""), "ACTIONABLE", False)
            par.AddCustom("RegionID", "IDQ10150")
            ' CID is added only for a non-empty fromKey. The connection classes here always pass
            ' "", so it is omitted on their path.
            If (Not String.IsNullOrEmpty(fromKey)) Then
                par.AddCustom("CID", fromKey) 'CID
            End If
            par.ExpireMinutes = gPushNotificationExpireMinutes
            par.IsVoiceCall = isVoiceMessage
            ' The vk field is attached only to voice payloads, and only when there is additional
            ' text to carry.
            If (isVoiceMessage AndAlso Not String.IsNullOrEmpty(additionalMessage)) Then
                par.AddCustom("vk", additionalMessage)
            End If
            Dim list As New List(Of BELREDOR.IOSPushNotification.NotificationPayload)
            list.Add(par)
            Dim push As New BELREDOR.IOSPushNotification.PushNotification2()
            ' The certificate file depends on the voice flag, so voice and ordinary pushes are
            ' signed with different credentials.
            push.sendMsg2(IIf(isVoiceMessage, "appleclient_v.p12", "appleclient.p12"), "<certificate-password>", par)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

End Class

Public Class IOSPushNotificationConnection : Inherits PushNotificationConnection
    Private _pushNotification As IPushNotification

    ''' <summary>
    ''' The optional voiceKey goes to the base class, which supplies MobileVoiceKey for voice sends.
    ''' </summary>
    Public Sub New(ByVal displayName As String, ByVal jid As Jid, ByVal os As String, ByVal key As String, ByVal updatedDate As Date, Optional ByVal voiceKey As String = "")
        MyBase.New(displayName, jid, os, key, updatedDate, voiceKey)
        _pushNotification = New IOSNotification
    End Sub

    Public Overrides Sub SendPushMessage(ByVal message As String, ByVal count As Integer, Optional ByVal additionalMessage As String = "", Optional isVoiceMessage As Boolean = False)
        Try
            If (count > 0) Then
                UpdateMessageDelieverd()
            End If
            ' Voice messages go to MobileVoiceKey and all others to MobileKey. The voice flag is
            ' forwarded so the sender picks the matching certificate.
            _pushNotification.SendMessage(IIf(isVoiceMessage, MobileVoiceKey, MobileKey), "", message, count, additionalMessage, isVoiceMessage)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Produces the final iOS alert text directly. It uses the same field and type rules as the
    ''' Android AdditionalConvertMessage, plus type 6, which becomes a "Calling" line. It is capped
    ''' at 100 characters.
    ''' </summary>
    Public Overrides Function ConvertMessage(fromName As String, fromKey As String, message As String, messageID As String) As String
        Try
            If (String.IsNullOrEmpty(message)) Then
                message = "1"
            End If
            Dim rawMessageTypes As String() = message.Split("^")
            ' With no pending count and fewer than three fields, the alert body is blank;
            ' otherwise it is the whole raw message.
            If (MessageCount() = 0) Then
                message = String.Empty
            End If

            If (rawMessageTypes.Length > 2) Then
                message = rawMessageTypes(2)
            End If

            Dim externalMessage As String
            Dim msgType As Int16
            Int16.TryParse(rawMessageTypes(0), msgType)
            If (msgType = 1) Then
                fromKey = UserID(fromKey)
            End If
            Select Case msgType
                Case 3
                    externalMessage = "A Groupchat arrived!"
                Case 4
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("{0} Sent a file", fromName)
                    Else
                        externalMessage = "Sent a file"
                    End If
                Case 5
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("Announcement from {0}: {1}", fromName, message)
                    Else
                        externalMessage = String.Format("Announcement: {0}", message)
                    End If
                Case 6
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("Calling from {0}", fromName)
                    Else
                        externalMessage = "Calling ..."
                    End If
                Case 7
                    externalMessage = message
                Case Else
                    If (Not String.IsNullOrEmpty(fromName)) Then
                        externalMessage = String.Format("{0} says: {1}", fromName, message)
                    Else
                        externalMessage = message
                    End If
            End Select
            externalMessage = Left(externalMessage, 100)
            Return externalMessage
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' iOS carries all display text in ConvertMessage, so no additional text is produced.
    ''' </summary>
    Public Overrides Function AdditionalConvertMessage(fromName As String, fromKey As String, message As String, messageID As String) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same draining as the Android handler: up to five items nearest the end are joined and every
    ''' visited item is blanked. No additional text is built, and ClearMessage is not called
    ''' afterwards.
    ''' </summary>
    Public Overrides Sub MessageTimerElapsed()
        Dim index As Int16
        Dim i As Int16
        Dim item As PushNotificationArg
        Dim msg As StringBuilder
        Try

            _messageInterval += 1
            If (Not IsValidMessageElapsedTime()) Then
                Exit Sub
            End If
            If (_messageList Is Nothing) Then
                StopMessageTimer()
                Exit Sub
            End If
            Console.WriteLine("MessageInterval: " & _messageInterval)
            msg = New StringBuilder
            For index = _messageList.Count - 1 To 0 Step -1
                i += 1
                item = _messageList(index)
                If (String.IsNullOrEmpty(item.Message)) Then
                    Exit For
                End If
                If (i <= 5) Then
                    msg.Append(item.Message).Append(vbCrLf)
                End If
                item.Message = String.Empty
            Next
            If (msg.Length > 0) Then
                msg.Remove(msg.Length - 2, 2)
                ' Sent with the default empty additional text and as a non-voice message.
                SendPushMessage(msg.ToString, Me.MessageCount())
            End If


        Catch ex As Exception
            AppendLog("PushNotificationConnection-TimerElapsed", ex)
        End Try

    End Sub

    ''' <summary>
    ''' For iOS the voice key itself becomes the additional payload, which Send attaches as "vk".
    ''' </summary>
    Public Overrides Function GetAdditionalVoiceMessage(message As String, voiceKey As String) As String
        Return voiceKey
    End Function

End Class

''' <summary>
''' Android connection using the AndroidNotification sender. Only one message per tick is delivered,
''' and no additional text is sent.
''' </summary>
Public Class AndroidPushNotificationConnection : Inherits PushNotificationConnection
    Private _pushNotification As IPushNotification

    Public Sub New(ByVal displayName As String, ByVal jid As Jid, ByVal os As String, ByVal key As String, ByVal updatedDate As Date)
        MyBase.New(displayName, jid, os, key, updatedDate)
        _pushNotification = New AndroidNotification
    End Sub

    Public Overrides Sub SendPushMessage(ByVal message As String, ByVal count As Integer, Optional ByVal additionalMessage As String = "", Optional isVoiceMessage As Boolean = False)
        Try
            ' Empty text is dropped before any delivery update or send happens.
            If (String.IsNullOrEmpty(message)) Then Exit Sub
            If (count > 0) Then
                UpdateMessageDelieverd()
            End If
            ' Only the key, message and count are passed, so the sender's optional parameters take
            ' their defaults.
            _pushNotification.SendMessage(MyBase.MobileKey, "", message, count)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Overrides Sub MessageTimerElapsed()
        Dim index As Int16
        Dim i As Int16
        Dim item As PushNotificationArg
        Dim msg As String
        Try

            _messageInterval += 1
            If (Not IsValidMessageElapsedTime()) Then
                Exit Sub
            End If
            If (_messageList Is Nothing) Then
                StopMessageTimer()
                Exit Sub
            End If
            Console.WriteLine("MessageInterval: " & _messageInterval)
            msg = String.Empty
            For index = _messageList.Count - 1 To 0 Step -1
                i += 1
                item = _messageList(index)
                If (String.IsNullOrEmpty(item.Message)) Then
                    Exit For
                End If
                ' Only the first item visited (the one nearest the end) is sent. The rest are
                ' blanked unsent.
                If (i = 1) Then
                    msg = item.Message
                End If
                item.Message = String.Empty
            Next
            If (Not String.IsNullOrEmpty(msg)) Then
                SendPushMessage(msg, Me.MessageCount())
            End If
            ' Called whether or not a message went out.
            ClearMessage()

        Catch ex As Exception
            AppendLog("PushNotificationConnection-TimerElapsed", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same reduction rules as the AndroidPushNotificationConnectionNew version: "1" for empty
    ''' input, and the first two fields kept for types 1, 2 and 5.
    ''' </summary>
    Public Overrides Function ConvertMessage(fromName As String, fromKey As String, message As String, messageID As String) As String
        Try
            If (String.IsNullOrEmpty(message)) Then
                message = "1"
            End If
            Dim rawMessageTypes As String() = message.Split("^")
            If (rawMessageTypes.Length > 2) Then
                Dim messageType As Double
                messageType = Val(rawMessageTypes(0))
                If (messageType = 1 OrElse messageType = 2 OrElse messageType = 5) Then
                    message = String.Join("^", rawMessageTypes, 0, 2)
                ElseIf (messageType = 4) Then
                    message = "1"
                ElseIf (messageType = 6 OrElse messageType = 7) Then
                Else
                    message = rawMessageTypes(0)
                End If
            End If
            Return message
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' This sender takes no additional text, so none is produced.
    ''' </summary>
    Public Overrides Function AdditionalConvertMessage(fromName As String, fromKey As String, message As String, messageID As String) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the message unchanged and ignores voiceKey.
    ''' </summary>
    Public Overrides Function GetAdditionalVoiceMessage(message As String, voiceKey As String) As String
        Return message
    End Function

End Class
