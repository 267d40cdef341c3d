Imports BELREDOR.Plugin
Imports BELREDOR.Common
Public Class DeskModule
    Implements IModule

    ''' <summary>
    ''' Identifier handed in by the host on Init; it is shared so code without an instance of this
    ''' class can reach it.
    ''' </summary>
    Public Shared PLUGIN_ID As String
    ''' <summary>
    ''' current plugin host
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared PLUGIN_HOST As IPluginHost
    ''' <summary>
    ''' Raw first host argument as last passed to AssignValues; its previous value is how a server
    ''' change is detected.
    ''' </summary>
    Public Shared HOST_IP As String

    ''' <summary>
    ''' Set from the host's detail string; while False, OnUserStatusChange sends nothing.
    ''' </summary>
    Public Shared IS_APPEAR_OFFLINE As Boolean

    Public Sub Close() Implements IModule.Close

    End Sub

    ''' <summary>
    ''' Order matters: the host and ID are stored before AssignValues, and the task store is
    ''' initialised before the callback handler that reads it is attached.
    ''' </summary>
    Public Sub Init(ByVal pluginHost As BELREDOR.Plugin.IPluginHost, ByVal pluginID As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements IModule.Init
        Try
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
            AssignValues(arg1, arg2)
            Call ToDoTask.Init()
            Call AddHandlers()
            Call LetterImage.Init()
            ' Tracing is switched on by the "DeskDebug" app setting, read after the rest of the
            ' setup.
            TRACE = Common.CBoolean(System.Configuration.ConfigurationManager.AppSettings("DeskDebug"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    'On Giving values
    Private Sub AssignValues(Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "")
        Try
            Dim isServerIpChanged As Boolean
            ' A change counts only when an address was already held, so the first call, with
            ' HOST_IP empty, never signs the client out.
            If Not String.IsNullOrEmpty(HOST_IP) AndAlso HOST_IP <> arg1 Then
                isServerIpChanged = True
            End If
            HOST_IP = arg1

            ' arg2 is a "||"-separated list whose positions are named by ServerDeskMoreDetatils.
            Dim values As String() = Split(arg2, "||")
            Dim valuesCount As Int16 = values.Length

            Dim serverIP As String = ModCommon.ServerIP(HOST_IP)
            IS_APPEAR_OFFLINE = values(ServerDeskMoreDetatils.IsAppearOffline).Equals("1")
            ' Default web URL built from the resolved server address; a non-empty WebServerURL
            ' field below replaces it.
            WEB_SERVER_URL = String.Format("http://{0}:{1}", serverIP, SERVER_HTTP_PORT)

            ' Reset on every call so that a shorter detail string cannot leave a token or the
            ' ticketing flag from an earlier call.
            APP_TOKEN = String.Empty
            IS_ENABLED_INTERNAL_TICKETING_SYSTEM = False

            ' Fields are read in tiers gated by how many parts the split produced. With six parts
            ' the three URLs and the canned-response URL are taken, but APP_TOKEN stays empty and
            ' internal ticketing stays False. Empty URL fields keep whatever value the setting
            ' already had.
            If valuesCount > 4 Then
                If Not String.IsNullOrEmpty(values(ServerDeskMoreDetatils.WebServerURL)) Then
                    WEB_SERVER_URL = values(ServerDeskMoreDetatils.WebServerURL)
                End If
                If Not String.IsNullOrEmpty(values(ServerDeskMoreDetatils.EmailFileUploadURL)) Then
                    EMAIL_FILE_UPLOAD_URL = values(ServerDeskMoreDetatils.EmailFileUploadURL)
                End If
                If Not String.IsNullOrEmpty(values(ServerDeskMoreDetatils.ChatFileUploadURL)) Then
                    CHAT_FILE_UPLOAD_URL = values(ServerDeskMoreDetatils.ChatFileUploadURL)
                End If
                If valuesCount > 5 Then
                    If Not String.IsNullOrEmpty(values(ServerDeskMoreDetatils.CannedResponseFileUrl)) Then
                        CANNED_RESPONSE_FILE_URL = values(ServerDeskMoreDetatils.CannedResponseFileUrl)
                    End If
                    If valuesCount > 6 Then
                        APP_TOKEN = values(ServerDeskMoreDetatils.AppToken)
                        If valuesCount > 7 Then
                            IS_ENABLED_INTERNAL_TICKETING_SYSTEM = CBool(values(ServerDeskMoreDetatils.InternalTicketingSystem))
                        End If
                    End If
                End If
            End If

            ' The existing client is repointed at the new host before any sign-out, so a later
            ' Connect uses the new address.
            If Not DCLIENT Is Nothing Then DCLIENT.ServerIP = HOST_IP
            If isServerIpChanged AndAlso Not DCLIENT Is Nothing Then
                DCLIENT.Signout()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AddHandlers()
        Try
            ' Detaching first keeps a repeated Init from subscribing the same handlers twice.
            Call RemoveHandlers()
            AddHandler Plugin.PluginServices.OnPluginBeignInvokeCallBack, AddressOf OnPluginBeignInvokeCallBack
            AddHandler User.UserServices.OnStatusChange, AddressOf OnUserStatusChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try
            RemoveHandler Plugin.PluginServices.OnPluginBeignInvokeCallBack, AddressOf OnPluginBeignInvokeCallBack
            RemoveHandler User.UserServices.OnStatusChange, AddressOf OnUserStatusChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "IModule Members"

    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements IModule.Init
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnReceived(ByVal msg As Packet.protocol.Element) Implements IModule.OnReceived
        Try
            Dim packetType As Type = msg.GetType
            ' Matching is on the exact runtime type, so only these two packet types are
            ' considered.
            Select Case packetType
                Case GetType(Packet.protocol.client.Message)
                    Dim msgPacket As Packet.protocol.client.Message = TryCast(msg, Packet.protocol.client.Message)
                    ProcessMessage(msgPacket)
                Case GetType(Packet.protocol.client.IQ)

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ProcessMessage(ByVal msg As Packet.protocol.client.Message)
        Try
            ' Select Case True takes the first branch whose test holds, so a message carrying both
            ' a reply attribute and "emailimprove" is handled as a reply.
            Select Case True
                Case msg.HasAttribute("suggestreply"), msg.HasAttribute("improvereply")
                    ' The message Id is the key of the open ticket desk; replies for desks that
                    ' are no longer open are dropped.
                    If CollectionHelper.CheckDeskExists(msg.Id) Then
                        Dim ticketDesk As TicketDetail = CollectionHelper.GetDesk(msg.Id)
                        If Not ticketDesk Is Nothing Then
                            If msg.HasAttribute("error") Then
                                Call ticketDesk.ShowOboReplyError(msg.Body)
                            Else
                                Dim isStream As Boolean = CBitToBoolean(msg.GetAttribute("stream"))
                                ' A missing "done" attribute counts as finished. For example, a
                                ' streamed chunk with no "done" is treated as the last chunk.
                                Dim isDone As Boolean = True
                                If msg.HasAttribute("done") Then
                                    isDone = CBitToBoolean(msg.GetAttribute("done"))
                                End If
                                Call ticketDesk.InsertReplyBox(msg.Body, isStream, isDone)
                            End If
                        End If
                    End If
                Case msg.HasAttribute("emailimprove")
                    If CollectionHelper.CheckDeskExists(msg.Id) Then
                        Dim ticketDesk As TicketDetail = CollectionHelper.GetDesk(msg.Id)
                        If Not ticketDesk Is Nothing Then
                            If msg.HasAttribute("error") Then
                                Call ticketDesk.OnEmailImproveError(msg.Body)
                            Else
                                Dim isStream As Boolean = CBitToBoolean(msg.GetAttribute("stream"))
                                Dim isDone As Boolean = True
                                If msg.HasAttribute("done") Then
                                    isDone = CBitToBoolean(msg.GetAttribute("done"))
                                End If
                                Call ticketDesk.OnEmailImproveReply(msg.Body, isStream, isDone)
                            End If
                        End If
                    End If
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SignIn() Implements IModule.SignIn
        Try
            If Not DCLIENT Is Nothing Then DCLIENT.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SignOff() Implements IModule.SignOff
        Try
            If DCLIENT Is Nothing Then Exit Sub
            DCLIENT.CloseConnection()
            DCLIENT.ClearPrivateValues()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub Disconnect() Implements IModule.Disconnect

    End Sub
    'Plugin CallBack Response
    Private Shared Sub OnPluginBeignInvokeCallBack(ByVal invokeKey As String)
        Try
            ' invokeKey is the key under which the pending ticket-open task was queued.
            If Not ToDoTask.CheckTaskExists(invokeKey) Then Exit Sub
            Dim pendingTask As TaskInfo = ToDoTask.GetTask(invokeKey)
            If pendingTask Is Nothing Then Exit Sub

            Dim isPreLoadOver As Boolean = True
            Dim msgObj As Object = Nothing
            ' A task that carries both a second key and a message object is in preload: the
            ' companion task under Arg2 is dropped, and the message is passed on with
            ' isPreLoadOver False.
            If Not String.IsNullOrEmpty(pendingTask.Arg2) AndAlso Not pendingTask.Arg3 Is Nothing Then
                isPreLoadOver = False
                msgObj = pendingTask.Arg3
                ToDoTask.Remove(pendingTask.Arg2)
            End If
            OpenTicketDetail(pendingTask.Arg1, msgObj, isPreLoadOver)
            ' The task is removed only after the ticket has been opened, so it is still there
            ' during OpenTicketDetail.
            ToDoTask.Remove(pendingTask)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub FirstLogin()
        Try
            ' Runs once per client: after DCLIENT exists, reconnects go through DelayExecute or
            ' Enabled instead.
            If Not DCLIENT Is Nothing Then Exit Sub
            Dim token As String = GetFromRegistry(RegistryKeyword.TOKEN, String.Empty)
            ' The contact token is a fallback used only when internal ticketing is enabled and no
            ' normal token is stored.
            If IS_ENABLED_INTERNAL_TICKETING_SYSTEM AndAlso String.IsNullOrEmpty(token) Then
                token = GetFromRegistry(RegistryKeyword.CONTACT_TOKEN, String.Empty)
            End If
            ' Without any token no client is created, and every DelayExecute call will try again.
            If String.IsNullOrEmpty(token) Then Exit Sub
            DCLIENT = New DeskClient()
            DCLIENT.ServerIP = HOST_IP
            DCLIENT.Token = token
            DCLIENT.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub Enabled(ByVal appDataPath As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements IModule.Enabled
        Try
            APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            Dim deskTempPath As String = IO.Path.Combine(APP_TEMP_PATH, "Desk")

            DESK_TEMP_PROFILE_PATH = IO.Path.Combine(deskTempPath, "Profile")
            Common.CreateDir(DESK_TEMP_PROFILE_PATH)

            DESK_TEMP_FILE_PATH = IO.Path.Combine(deskTempPath, "Files")
            ' The Files folder is emptied on every enable, while Profile is only created, so
            ' profile data survives.
            Common.DeleteDir(DESK_TEMP_FILE_PATH)
            Common.CreateDir(DESK_TEMP_FILE_PATH)
            Call Desk.TicketConfigHelper.Init(appDataPath)
            ' Settings are parsed again here because the host may pass new arguments on enable,
            ' and the branch below depends on the refreshed ticketing flag.
            AssignValues(arg1, arg2)
            If Not DCLIENT Is Nothing Then
                DCLIENT.RestSuccessIpIndex()
                ' A client that is not signed out connects, unless it is a contact user and
                ' internal ticketing is now off, in which case it is signed out. A client that is
                ' signed out reconnects only when internal ticketing is on.
                If Not DCLIENT.IsSignout Then
                    If Not IS_ENABLED_INTERNAL_TICKETING_SYSTEM AndAlso DCLIENT.IsContactUser Then
                        DCLIENT.Signout()
                    Else
                        DCLIENT.Connect()
                    End If
                Else
                    If IS_ENABLED_INTERNAL_TICKETING_SYSTEM Then
                        DCLIENT.Connect()
                    End If
                End If
            End If
            User.UserServices.GetCurrentUserFullDetails()
            ' Registers the pattern OD# followed by digits; each match is passed to OpenTicket.
            ' For example, "OD#1234" yields the code "1234".
            PLUGIN_HOST.AddPluginReplaceMessage("TicketOpen", "OD\#(?<TCode>\d*)", AddressOf OpenTicket)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Disabled() Implements IModule.Disabled
        Try
            ' With no client, the method returns here and does no further teardown.
            If DCLIENT Is Nothing Then Exit Sub
            DCLIENT.CloseConnection()
            CloseAllTabs()
            PLUGIN_HOST.RemovePluginReplaceMessage("TicketOpen")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Shared Sub OnUserStatusChange(ByVal u As User.UserInfo)
        Try
            ' Status is forwarded only over an authenticated connection.
            If DCLIENT Is Nothing OrElse Not DCLIENT.Authenticated Then
                Exit Sub
            End If
            ' Nothing is sent when the host disabled appear-offline, when the client always
            ' appears offline, or when the change belongs to another user.
            If Not IS_APPEAR_OFFLINE OrElse DCLIENT.IsAppearOfflineAlways OrElse u.UserId <> User.UserServices.GetCurrentUserID Then
                Exit Sub
            End If
            Dim appearOffline As String = String.Empty
            ' Offline (010's UserStatus has no NotAvailable) sends "A" (not available). Every other status sends "1".
            Select Case u.UserStatus
                Case BELREDOR.User.UserStatus.Offline
                    appearOffline = "A"
                    ' IsNotAvailable records the state that was just sent, so the client knows it
                    ' announced itself as not available.
                    DCLIENT.IsNotAvailable = True
                Case Else
                    appearOffline = "1"
                    DCLIENT.IsNotAvailable = False
            End Select
            SendAppearOffline(appearOffline)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenTicket(ByVal matchedMessage As String)
        Try
            Dim ticketCode As String = matchedMessage.Replace("OD#", "")
            ' The pattern's \d* also matches a bare "OD#", which leaves an empty code and is
            ' ignored here.
            If String.IsNullOrEmpty(ticketCode) Then Exit Sub
            Dim ticketId As String = TicketCollections.GetTicketIdByCode(ticketCode)
            If Not String.IsNullOrEmpty(ticketId) Then
                OpenTicketDetailIfNotExists(ticketId, True)
            Else
                ToDoTask.Add(ticketCode, ticketCode, String.Empty, Nothing)
                RequestTicketDetail(String.Empty, ticketCode)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DelayExecute() Implements IModule.DelayExecute
        Try
            ' This is the periodic retry point: it creates the first client when a token exists,
            ' or reconnects one that lost authentication.
            If DCLIENT Is Nothing Then
                FirstLogin()
                Exit Sub
            End If
            If Not DCLIENT.Authenticated Then
                DCLIENT.Connect()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MoreDelayExecute() Implements IModule.MoreDelayExecute

    End Sub

    Public Sub LongDelayExecute() Implements IModule.LongDelayExecute

    End Sub

    Public Function GetTabInfo(ByVal key As String, Optional ByVal includeUsers As Boolean = False) As PluginTabInfo Implements IModule.GetTabInfo
        ' A blank info object is always returned; any failure is logged and only ChatSubject is
        ' left unset.
        GetTabInfo = New PluginTabInfo
        Try
            If CollectionHelper.CheckDeskExists(key) Then
                Dim ticketDesk As TicketDetail = CollectionHelper.GetDesk(key)
                If Not ticketDesk Is Nothing Then
                    ' ChatSubject is filled from whatever the ticket page's "havemessageinbox"
                    ' script returns.
                    GetTabInfo.ChatSubject = ticketDesk.webTicket.Document.InvokeScript("havemessageinbox").ToString
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements IModule.GetNotificationCount

    End Function

    Public Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo

    End Function
#End Region
End Class
