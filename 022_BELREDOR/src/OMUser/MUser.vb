' Tracks each live connection of one user, keyed by session id, and routes outgoing data across
' them. Connections enter through setConnection, which also hands each one to the base class. They
' are read back by session id or as the first non-temporary one. The Send overloads target one
' session, skip one session, or broadcast to every valid connection, and pass each element through
' that connection's MessageTuner when it has one. Mobile status and push availability both depend
' on a non-empty RegisterKey.
Imports BELREDOR.ValvaTec.Common
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol

Namespace OMUser
    Public MustInherit Class MUser
        Inherits XUser
        ''' <summary>
        ''' Keyed by SessionId. The Send overloads iterate the snapshot returned by Copy rather than
        ''' this dictionary. Dispose sets it to Nothing, which every overload checks before use.
        ''' </summary>
        Public UserConnections As New SafeDictionary(Of String, XmppConnection)
        Public Property Display_Name As String
        Public Property Jid As Jid
        Public Property RegisterKey As String
        Public Property HaveMobileConnection As Boolean
        Public Property SingoutAllDevices As Boolean
        Public Property LeaveGroupChat As Boolean
        Public Property DisplayMobileStatusOnline As Boolean
        Public Property GroupChats As New List(Of String)
        Public Property NetworkID As Int16
        Public Property DeviceID As String
        Public Property IsMobileClient As Boolean
        Public Property RemoteServerID As Int64
        Public Property IsTerminalClient As Boolean
        ''' <summary>
        ''' Registers with the base class first, then records c under its SessionId. Any exception
        ''' from either step is swallowed, so if the base call or Add fails, the caller gets no sign
        ''' that the connection was not recorded.
        ''' </summary>
        Public Sub setConnection(c As XmppConnection)
            Try
                MyBase.setConnection(c)
                ' Recreates the dictionary if Dispose has already set it to Nothing.
                If Me.UserConnections Is Nothing Then Me.UserConnections = New SafeDictionary(Of String, XmppConnection)
                UserConnections.Add(c.SessionId, c)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing instead of throwing when the lookup fails, including when the dictionary
        ''' is Nothing.
        ''' </summary>
        Public Overloads Function GetConnection(sessionId As String) As XmppConnection
            Try
                Return UserConnections.Item(sessionId)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' True exactly when RegisterKey is non-empty; the connections themselves are not
        ''' consulted.
        ''' </summary>
        Public Function AvailablePushNotification() As Boolean
            AvailablePushNotification = False
            Try
                If Not String.IsNullOrEmpty(Me.RegisterKey) Then
                    AvailablePushNotification = True
                End If
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' The flag is reset to False first. It becomes True only when RegisterKey is non-empty and
        ''' at least one connection reports IsMobileClient, so a user with a mobile connection but
        ''' no key ends with False.
        ''' </summary>
        Public Sub CheckMobileConnection()
            Try
                HaveMobileConnection = False
                If String.IsNullOrEmpty(Me.RegisterKey) Then
                    Return
                End If
                For Each c As XmppConnection In Me.UserConnections.Copy
                    If c.IsMobileClient Then
                        HaveMobileConnection = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Returns the first non-temporary connection in snapshot order. It returns Nothing, the
        ''' function's default, when there is none, when the dictionary is Nothing, or when
        ''' enumeration throws.
        ''' </summary>
        Public Function GetNextConnection() As XmppConnection
            Try
                If Me.UserConnections IsNot Nothing Then
                    For Each c As XmppConnection In Me.UserConnections.Copy
                        If Not c.IsTempConnection Then
                            Return c
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        End Function
        ''' <summary>
        ''' Routes by attribute, and esid is checked before sid. With esid, every valid connection
        ''' except that session gets the element and the method returns. With sid, only the matching
        ''' session gets it; if none matches, control falls through to the broadcast below. Without
        ''' either, every valid connection gets it. Example: with connections A and B, esid=A
        ''' reaches only B.
        ''' </summary>
        Public Overrides Sub Send(ByVal el As Element)
            Try
                If Me.UserConnections Is Nothing Then Return
                If (el.HasAttribute("esid")) Then
                    Try
                        Dim SID As String = el.GetAttribute("esid")
                        For Each c As XmppConnection In Me.UserConnections.Copy
                            Try
                                If c Is Nothing Then Continue For
                                If c.SessionId = SID Then
                                    Continue For
                                ElseIf Not c.ValidConnection Then
                                    Continue For
                                End If
                                ' A tuner can reshape or withhold the element. Only a TuneArgument
                                ' with Valid set is sent, and its Element replaces el for this
                                ' connection alone.
                                If (c.MessageTuner IsNot Nothing) Then
                                    Dim ta As OMSockets.TuneArgument = c.MessageTuner.Tune(el)
                                    If (ta.Valid) Then
                                        c.Send(ta.Element)
                                    End If
                                Else
                                    c.Send(el)
                                End If
                            Catch ex As Exception
                                If ValvaTec.Constants.TRACE_LOG Then ValvaTec.Func.AppendFile("Send1: ", ex)
                            End Try
                        Next
                        Return
                    Catch ex As Exception
                    End Try
                End If
                ' Reached when there is no esid attribute, or when the esid block threw outside
                ' its per-connection handler.
                If (el.HasAttribute("sid")) Then
                    Try
                        Dim SID As String = el.GetAttribute("sid")
                        For Each c As XmppConnection In Me.UserConnections.Copy
                            Try
                                If c Is Nothing Then Continue For
                                ' The sid target gets the raw element, with no tuning and no
                                ' ValidConnection check.
                                If c.SessionId = SID Then
                                    c.Send(el)
                                    Return
                                End If
                            Catch ex As Exception
                                If ValvaTec.Constants.TRACE_LOG Then ValvaTec.Func.AppendFile("Send2: ", ex)
                            End Try
                        Next
                    Catch ex As Exception
                    End Try
                End If
                ' The per-connection Try keeps one failing connection from stopping delivery to
                ' the rest.
                For Each c As XmppConnection In Me.UserConnections.Copy
                    Try
                        If c Is Nothing Then Continue For
                        If Not c.ValidConnection Then Continue For
                        If (c.MessageTuner IsNot Nothing) Then
                            Dim ta As OMSockets.TuneArgument = c.MessageTuner.Tune(el)
                            If (ta.Valid) Then
                                c.Send(ta.Element)
                            End If
                        Else
                            c.Send(el)
                        End If
                    Catch ex As Exception
                        If ValvaTec.Constants.TRACE_LOG Then ValvaTec.Func.AppendFile("Send3: ", ex)
                    End Try
                Next
            Catch ex As Exception
                ValvaTec.Func.AppendFile("Send: ", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Sends el as text, untuned, to every valid connection except curConn's own session. If
        ''' curConn is temporary, the condition skips every connection, so nothing is sent. A
        ''' Nothing curConn reaches all valid connections.
        ''' </summary>
        Public Overloads Sub Send(ByVal curConn As XmppConnection, ByVal el As Element)
            Try
                If Me.UserConnections Is Nothing Then Return
                For Each c As XmppConnection In Me.UserConnections.Copy
                    Try
                        If c Is Nothing OrElse Not c.ValidConnection Then Continue For
                        If curConn IsNot Nothing AndAlso (curConn.SessionId.Equals(c.SessionId) OrElse curConn.IsTempConnection) Then Continue For
                        c.Send(el.ToString)
                    Catch ex As Exception
                        If ValvaTec.Constants.TRACE_LOG Then ValvaTec.Func.AppendFile("Send2: ", ex)
                    End Try
                Next
            Catch ex As Exception
                ValvaTec.Func.AppendFile("Send: ", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Sends el as text to the connection whose SessionId equals sessionID, then stops. A
        ''' Nothing or empty id, or no match, falls back to Send(el), which then routes by the
        ''' element's esid and sid attributes.
        ''' </summary>
        Public Overloads Sub Send(ByVal sessionID As String, ByVal el As Element)
            Try
                If Me.UserConnections Is Nothing Then Return
                If sessionID Is Nothing Then sessionID = String.Empty
                For Each c As OMConnection In Me.UserConnections.Copy
                    Try
                        If c Is Nothing Then Continue For
                        If Not String.IsNullOrEmpty(sessionID) AndAlso sessionID.Equals(c.SessionId) Then
                            c.Send(el.ToString)
                            Return
                        End If
                    Catch ex As Exception
                        If ValvaTec.Constants.TRACE_LOG Then ValvaTec.Func.AppendFile("Send2: ", ex)
                    End Try
                Next
                Me.Send(el)
            Catch ex As Exception
                ValvaTec.Func.AppendFile("Send: ", ex)
            End Try
        End Sub


        ''' <summary>
        ''' Sends the bytes to every connection in the snapshot, with no ValidConnection filter and
        ''' no tuning.
        ''' </summary>
        Public Overrides Sub Send(ByVal b As Byte())
            Try
                If Me.UserConnections Is Nothing Then Return
                For Each c As OMConnection In Me.UserConnections.Copy
                    Try
                        c.Send(b)
                    Catch ex As Exception
                        If ValvaTec.Constants.TRACE_LOG Then ValvaTec.Func.AppendFile("Send2: ", ex)
                    End Try
                Next
            Catch ex As Exception
                ValvaTec.Func.AppendFile("Send: ", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Converts the text with StringToBytes and reuses the byte overload, so the data reaches
        ''' every connection; conversion errors are swallowed.
        ''' </summary>
        Public Overloads Sub Send(ByVal s As String)
            Try
                Send(ValvaTec.Func.StringToBytes(s))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Lets the base class dispose first, then clears the connection dictionary and identity
        ''' fields on the managed path. After that, the Send overloads return at once because
        ''' UserConnections is Nothing.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Try
                MyBase.Dispose(disposing)
                If disposing Then
                    Me.UserConnections = Nothing
                    Me.Display_Name = String.Empty
                    Me.Jid = Nothing
                    Me.RegisterKey = String.Empty
                End If
            Catch ex As Exception

            End Try
        End Sub

    End Class

End Namespace
