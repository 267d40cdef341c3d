Imports BELREDOR.Packet
Imports System.Text.RegularExpressions
Imports BELREDOR.Plugin

''' <summary>
''' One sign-in attempt per instance. It opens a socket and sends the login. On AUTH_SUCCESS it
''' hands the socket to a new Operator kept in OperatorCollection.
''' </summary>
Public Class AnonymousOperator
    Public Username As String
    Public Password As String
    Public TempConnection As Boolean
    Public TempUserAccountConnection As Boolean
    Public ServerUserID As Long

    Public Argument1 As String
    Public Event ServerStatusChange(ByVal sender As AnonymousOperator, ByVal socket As WinClientSocket, ByVal s As ConnectionState, ByVal details As String)
    ''' <summary>
    ''' Holds the text of a message that was cut off at the end of one read. It is put in front of
    ''' the first piece of the next read.
    ''' </summary>
    Private _remainingData As String

    ''' <summary>
    ''' Any failure here is reported as Broken with no socket. This includes a port outside Integer
    ''' range in CInt.
    ''' </summary>
    Public Sub Connect(ByVal serverUserID As Long, ByVal username As String, ByVal password As String, Optional ByVal serverIP As String = "", Optional ByVal serverPort As Long = 0)
        Try
            Me.ServerUserID = serverUserID
            Me.Username = username
            Me.Password = password
            Dim client As New WinClientSocket

            ' Handlers are attached before Connect so that events raised while connecting reach
            ' this instance.
            AddHandler client.Connected, AddressOf ServerConnected
            AddHandler client.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler client.ErrorConnection, AddressOf OnServerErrorConnecttion
            AddHandler client.Disconnected, AddressOf OnServerDisconnected

            TraceLog.Write(String.Format("Send >> Login: {0}", username))
            ' An empty serverIP or a port of 0 falls back to SERVER_IP and SERVER_PORT.
            If String.IsNullOrEmpty(serverIP) Then serverIP = SERVER_IP
            If serverPort = 0 Then serverPort = SERVER_PORT
            client.Connect(serverIP, CInt(serverPort))
        Catch ex As Exception
            TraceLog.Write(String.Format("Send >> Connection Error - {0}-{1}", Me.Username, ex.Message))
            RaiseEvent ServerStatusChange(Me, Nothing, ConnectionState.Broken, "")
            DebugLog.Write(ex)
        End Try
    End Sub

    Public Sub TempConnect(ByVal serverUserID As Long, ByVal username As String, ByVal password As String, ByVal isTempUserAccountConnection As Boolean, ByVal argument1 As String)
        Try
            Me.Argument1 = argument1
            ' With this flag set, the first server reply is reported and the connection is closed,
            ' whatever its type.
            Me.TempUserAccountConnection = isTempUserAccountConnection
            Connect(serverUserID, username, password, "")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Sub Connect()
        Try
            ' In probe mode, ServerConnected closes the socket as soon as it opens and sends no
            ' login. Nothing here resets TempConnection.
            Me.TempConnection = True
            Connect(0, "TestConnection", "")
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Public Sub Connect(ByVal serverIP As String, ByVal serverPort As Long)
        Try
            Me.TempConnection = True
            Connect(0, "TestConnection", "", serverIP, serverPort)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Protected Sub ServerConnected(ByVal sender As WinClientSocket)
        Try
            TraceLog.Write(String.Format("Recv << Connected: {0}-{1}", Username, Me.TempConnection))
            RaiseEvent ServerStatusChange(Me, sender, ConnectionState.Open, "")

            If TempConnection Then
                sender.CloseConnection()
            Else
                Dim mLoginDetail As New LoginDetails
                ' TESTCONN goes with test logins, whose connection closes after the first reply.
                If TempUserAccountConnection Then
                    mLoginDetail.type = "TESTCONN"
                Else
                    mLoginDetail.type = "AUTH"
                End If
                mLoginDetail.username = Me.Username
                TraceLog.Write(String.Format("Send >> Auth: {0}", Func.BytesToString(mLoginDetail.ToJsonByte)))
                'Inject password after logging so it is not written to the log
                mLoginDetail.password = Me.Password
                sender.Send(mLoginDetail.ToJsonByte)
            End If

        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    Protected Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
        Try
            ProcessMessage(s, b)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    Private Sub ProcessMessage(ByVal s As OMConnection, ByVal b() As Byte)
        Try
            Dim message As String = Func.BytesToString(b)

            Dim detail As String = String.Empty
            TraceLog.Write(String.Format("Recv AnonymousUser << {0} - {1}", Me.Username, message))
            ' A "}" ends a message when it ends the chunk or is followed by a character other than
            ' a quote, "]" or ",". So braces closing nested objects are not split on. Split keeps
            ' the captured delimiters as entries. For example, {"a":1}{"b": gives {"a":1, }{ and
            ' "b":.
            Dim messages() As String = Regex.Split(message, "(}$)|(}[^""\],])")
            Dim i As Int16 = 0
            ' The last entry is the text after the final delimiter and stays out of the loop.
            ' Int16 caps a chunk at 32769 entries, and more raises an overflow that the outer
            ' Catch logs.
            Dim maxFor As Int16 = messages.Length - 2
            For i = 0 To maxFor
                ' A piece that fails to parse is logged and skipped, and later pieces still run.
                Try
                    If messages(i) = "}" Then
                        Continue For
                    ElseIf messages(i) = "}{" Then
                        _remainingData = "{"
                        Continue For
                    End If
                    ' Pieces lack their closing "}", so it is added back.
                    detail = _remainingData & messages(i) & "}"
                    _remainingData = Nothing
                    ProcessMessage(s, ToClassObject(Of Object)(detail))
                Catch ex As Exception
                    TraceLog.Write(String.Format("{0} => {1}", detail, ex.Message))
                End Try
            Next
            ' After the loop, i is the last index. A non-empty tail is an incomplete message kept
            ' for the next read. An empty tail equals Nothing in VB and is not appended. With no
            ' delimiter at all, the whole chunk is buffered.
            If messages.Length > 1 OrElse maxFor < 0 Then
                If messages(i) <> Nothing Then _remainingData &= messages(i)
            End If
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises Fetching with the server's "msg" for every reply before acting on it.
    ''' </summary>
    Private Sub ProcessMessage(ByVal s As OMConnection, ByVal response As Object)
        Try
            RaiseEvent ServerStatusChange(Me, s, ConnectionState.Fetching, GetVal(response, "msg"))

            If TempUserAccountConnection Then
                s.CloseConnection()
                Return
            End If

            Select Case GetVal(response, "type").ToUpper
                Case "AUTH_SUCCESS"
                    s.Authenticated = True
                    Dim user As New [Operator]
                    ' A partial message still buffered passes to the Operator, so the stream
                    ' continues there.
                    If Not String.IsNullOrEmpty(_remainingData) Then user.RemainingData = _remainingData
                    user.setConnection(s)
                    user.Username = Me.Username
                    user.Password = Me.Password
                    user.AccessToken = CType(GetVal(response, "accesstoken"), String)
                    user.DisplayName = GetVal(response, "username")
                    user.UserID = GetVal(response, "user_id")
                    user.ServerUserID = Me.ServerUserID
                    OperatorCollection.Add(user.ServerUserID, user)

                    'Remove error message after successfull connection
                    Dim mDBUser As New BELREDOR.Desk.DB.SQLite.DeskUser()
                    mDBUser.UpdateErrorMessage(Me.ServerUserID, "")

                    Dim visitorStatus As ServerUserStatusType = PLUGIN_SERVICE_HOST.GetUserStatus(Me.ServerUserID)
                    Actions.SendAppearAsOffline(user, visitorStatus)
                    TraceLog.Write(String.Format("AUTH_SUCCESS {0} << {1}", user.UserID, Me.Username))
                Case "ERROR", "LOCK"
                    Dim mDBUser As New BELREDOR.Desk.DB.SQLite.DeskUser()
                    ' Stored as this account's login error and cleared on the next AUTH_SUCCESS.
                    mDBUser.UpdateErrorMessage(Me.ServerUserID, GetVal(response, "msg"))
                Case Else
                    ' Probe connections use ID 0 and never forward. Other messages reach only an
                    ' operator already registered under this ID.
                    If Me.ServerUserID > 0 Then
                        Dim user As [Operator] = OperatorCollection.GetUser(Me.ServerUserID)
                        If user IsNot Nothing Then
                            Actions.ProcessMessage(user, response)
                        End If
                    End If
            End Select
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Socket errors and disconnects both report Broken, and only the trace line tells them apart.
    ''' </summary>
    Protected Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
        TraceLog.Write(String.Format("Recv << Server Error - {0}", Me.Username))
        RaiseEvent ServerStatusChange(Me, s, ConnectionState.Broken, "")
    End Sub
    Protected Sub OnServerDisconnected(ByVal s As Object, ByVal e As EventArgs)
        TraceLog.Write(String.Format("Recv << Server Disconnected Error - {0}", Me.Username))
        RaiseEvent ServerStatusChange(Me, s, ConnectionState.Broken, "")
    End Sub

    Public Sub OperatorSignout(ByVal s As OMConnection, ByVal accessToken As String)
        Try
            Dim response As New DeskResponseToServer With {.from = "O", .type = "OT", .accesstoken = accessToken, .msg = "User Ended"}
            s.Send(response.ToJsonByte)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
End Class
