Imports Newtonsoft.Json
Imports BELREDOR.Plugin
Imports BELREDOR.ValvaTec.Func

Public Class OboActions

    ''' <summary>
    ''' Closes any existing client before checking the plugin. If the plugin is disabled, it stops
    ''' the reconnect timer and returns, leaving gOboCon closed but not Nothing. Otherwise it
    ''' replaces gOboCon with a new client and starts connecting.
    ''' </summary>
    Public Shared Sub ConnectToOboServer()
        Try
            If (gOboCon IsNot Nothing) Then
                gOboCon.CloseConnection()
            End If
            If PluginAction.IsPluginEnabled(PluginAction.GetPluginID("OM.Obo")) = False Then
                OboReconnectTimer.EndTimer()
                Exit Sub
            End If
            gOboCon = New OboClient
            gOboCon.Connect()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub UpdatePlugin()
        Try
            ' Settings can only go out on an authenticated link. Otherwise the code reconnects,
            ' and the new client sends settings after its first server message.
            If (gOboCon IsNot Nothing) AndAlso (gOboCon.Authenticated) Then
                gOboCon.SendSettings()
            Else
                ConnectToOboServer()
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendOUMUsers(msg As String)
        Try
            ' If msg is empty, the date stays 1900-01-01, so any other stored date counts as
            ' changed and the full list is sent.
            Dim ServerUpdatedDate As New Date(1900, 1, 1)
            Dim UserDTO As Object = Nothing
            If Not String.IsNullOrEmpty(msg) Then
                ServerUpdatedDate = FromStandardDateString(msg)
            End If
            ' The user list is attached only when the dates differ. When they match, users stays
            ' Nothing and only the date is sent back.
            If CSActions.ServerUserUpdatedDate <> ServerUpdatedDate Then
                UserDTO = (From u In gLS.GetUserList(gCOMPANYID) Select id = u.UserID, name = u.DisplayName).ToArray()
            End If
            Dim res As New OboUsersResponse()
            res.users = UserDTO
            ' The reply always carries the stored date in UTC, so the server can send it back on
            ' its next request.
            res.users_last_updated_date = ToStandardDateString(CSActions.ServerUserUpdatedDate.ToUniversalTime())
            gOboCon.SendMessageToOboServer(Command.SEND_OUM_USERS, ToObjectToString(res))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub SendOUMChatRooms(msg As String)
        Try
            Dim updateDate As Date = gLS.GetChatRoomsLastUpdateDate
            Dim ChatRoomsLastUpdatetd As String = ToStandardDateString(updateDate.ToUniversalTime())
            Dim ChatRoomData As Object = Nothing
            ' The comparison is plain string equality against the UTC formatted date. Any
            ' difference in format, including an empty msg, makes the code send the full room list
            ' with each room's user IDs.
            If ChatRoomsLastUpdatetd <> msg Then
                ChatRoomData = (From r In gLS.GetChatRoomLimitedFieldsListWithUsers(gCOMPANYID) Select [key] = r.RoomKey, name = r.RoomName, users = (From ru In r.ChatRoomUserList Select ru.UserID).ToArray()).ToArray()
            End If
            Dim res As New OboRoomsResponse()
            res.rooms = ChatRoomData
            res.chatrooms_last_updated_date = ChatRoomsLastUpdatetd
            gOboCon.SendMessageToOboServer(Command.SEND_OUM_CHATROOMS, ToObjectToString(res))
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Sub AuthenticateClient(details As OboDataDetails)
        Dim IsWindowsLogin As Boolean
        Dim PCName As String = Nothing
        Try
            ' The decoded text is split on NUL characters. Field 0 is skipped, fields 1 and 2 are
            ' the user name and password, and fields 3 and 4 are optional. With fewer than three
            ' fields the index throws, and the error is logged with no reply sent.
            Dim ares = Split(TextBase64(details.message), Chr(0))
            Dim username As String = ares(1)
            Dim pwd As String = ares(2)
            If ares.Length > 3 Then
                IsWindowsLogin = CBitToBoolean(ares(3))
                If ares.Length > 4 Then
                    PCName = ares(4)
                End If
            End If
            If gLS.ValidateLogin(username, pwd, "", "", "", False, False, IsWindowsLogin, True, PCName) Then
                Dim uu = gLS.GetUser(username)
                Dim userkey = uu.UserKey

                ' If the user has no stored key, a fallback of UserID@gASKEY is built. For
                ' example, user 7 with gASKEY "K" gives "7@K".
                If String.IsNullOrEmpty(userkey) Then
                    userkey = $"{uu.UserID}@{gASKEY}"
                End If
                ' details.arg1 is echoed back on both outcomes, so the server can match this reply
                ' to its request.
                gOboCon.SendMessageToOboServer(Command.VALIDATE_USERKEY, userkey, details.arg1)
            Else
                gOboCon.SendMessageToOboServer(Command.INVALID_CREDENTIAL, String.Empty, details.arg1)
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    Public Shared Function ToJsonByte(Of T)(obj As T) As Byte()
        Dim jsonText As String = JsonConvert.SerializeObject(obj)
        ' The ";EOL;" terminator is appended after every serialized object before it is turned
        ' into bytes.
        Return StringToBytes($"{jsonText};EOL;")
    End Function


    Public Shared Function TextBase64(value As String) As String
        Try
            Dim data() As Byte
            data = Convert.FromBase64String(value)
            Return System.Text.Encoding.UTF8.GetString(data, 0, data.Length)
        Catch ex As Exception
            AppendFile(ex)
        End Try
        ' Invalid Base64 is logged and yields Nothing instead of throwing to the caller.
        Return Nothing
    End Function


End Class
