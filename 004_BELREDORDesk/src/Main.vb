' Hosts one embedded child form at a time, either a login screen or a ticket list, and switches
' between them based on the state of the shared DCLIENT connection. On load it creates or reuses
' that client, subscribes to its events and picks the first child form. Each client event handler
' checks that the window exists and uses BeginInvoke to queue a UI-thread counterpart, which then
' reloads or updates the child form. _currentForm records which child is shown, so status and
' alert calls reach only a Login form. On close the handlers are detached and the embedded
' children are closed and disposed.
Imports System.Data
Imports BELREDOR.Common
Imports BELREDOR.Plugin
Imports BELREDOR.User.Common


Public Class Main

#Region "Declarations"

    ''' <summary>
    ''' Set by LoadForm before the old children are disposed; IsLoginForm reads it to decide whether
    ''' status calls apply.
    ''' </summary>
    Private _currentForm As Form

#End Region

#Region "Constructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = My.Resources.desk_unsel_light
        Me.DarkIcon = My.Resources.desk_unsel3
        Me.SelectedIcon = My.Resources.desk_sel3
        Me.Name = "OutputDesk"
        ' PluginName copies Name after Name is assigned, so both carry "OutputDesk".
        Me.PluginName = Me.Name
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

#End Region

#Region "Form Events"

    Private Sub Main_Load(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Any failure here is logged, so the host form still shows even without a child form.
            InitSocket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Methods"

    Private Sub InitSocket()
        Try
            ' DCLIENT is shared and is created only once; later loads reuse it with its existing
            ' Authenticated state and server address.
            If DCLIENT Is Nothing Then
                DCLIENT = New DeskClient
                DCLIENT.ServerIP = DeskModule.HOST_IP
            End If
            ' These subscriptions are made on every load and are paired with RemoveHandlers in
            ' FormClosed, so a reopened form does not collect extra calls.
            AddHandler DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            AddHandler DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
            AddHandler DCLIENT.ClientSignout, AddressOf OnThreadClientSignout
            AddHandler DCLIENT.ClientSigin, AddressOf OnThreadClientSignin
            AddHandler DCLIENT.ShowList, AddressOf OnThreadShowList
            ' Already authenticated shows the list. With internal ticketing enabled, the list is
            ' shown and then the token is reset and the client reconnects. Otherwise the login
            ' form is shown.
            If (DCLIENT.Authenticated = True) Then 'show list
                LoadForm(FrmType.List)
            ElseIf IS_ENABLED_INTERNAL_TICKETING_SYSTEM Then
                LoadForm(FrmType.List)
                DCLIENT.TokenResetAndConnect()
            Else
                LoadForm(FrmType.Login)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadForm(ByVal formType As FrmType)
        Try
            Dim FormObj As Form = Nothing
            Select Case formType
                Case FrmType.Login
                    FormObj = New Login
                Case FrmType.List
                    FormObj = New TicketList(Me._defaultView)
                    Dim listForm As TicketList = CType(FormObj, TicketList)
            End Select
            ' Old children are disposed before the new form is added to Controls, so the new form
            ' is not caught by that disposal.
            Me._currentForm = FormObj
            DisposePluginListControls()
            With FormObj
                ' A Form must be non-top-level before it can be placed inside another control;
                ' Dock Fill sizes it to the host.
                .TopLevel = False
                .Dock = DockStyle.Fill
                Me.Controls.Add(FormObj)
                .Show()
            End With

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Closes each child that is a TicketList or Login and then disposes every child control,
    ''' leaving the host empty for the next form.
    ''' </summary>
    Private Sub DisposePluginListControls()
        Try
            If Me.Controls.Count > 0 Then
                For Each Ctrl As Control In Me.Controls
                    Dim ctrlType As Type = Ctrl.GetType()
                    If ctrlType Is GetType(TicketList) OrElse ctrlType Is GetType(Login) Then
                        CType(Ctrl, Form).Close()
                    End If
                    Ctrl.Dispose()
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function IsLoginForm() As Boolean
        ' Uses an exact type match, so a subclass of Login would not count.
        Return (Not Me._currentForm Is Nothing AndAlso Me._currentForm.GetType().Equals(GetType(Login)))
    End Function

#End Region

#Region "Delegates & Event Handlers"

#Region "Server Status Change"

    Private Sub OnServerStatusChange(ByVal sender As DeskClient, ByVal socket As WinClientSocket, ByVal s As ConnectionState, ByVal details As String)
        Try
            ' BeginInvoke needs a created window handle, so any event that arrives before creation
            ' is dropped.
            If Not Me.Created Then Exit Sub
            ' Queued asynchronously, so the client's thread returns at once while the UI thread
            ' does the work.
            BeginInvoke(New MethodInvoker(Sub() ServerStatusChange(sender, socket, s, details)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ServerStatusChange(ByVal sender As DeskClient, ByVal socket As WinClientSocket, ByVal s As ConnectionState, ByVal details As String)
        Try
            ' Connecting re-enables the login controls, Broken is handled as a lost connection,
            ' Open and Fetching update the status text, and other states are ignored.
            Select Case s
                Case ConnectionState.Connecting
                    EnableLoginControls(True, details)
                Case ConnectionState.Broken
                    ConnectionBroken(details)
                Case ConnectionState.Open, ConnectionState.Fetching
                    ChangeLoginStatus(s, details)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLoginStatus(ByVal s As ConnectionState, ByVal status As String)
        Try
            If Not IsLoginForm() Then Exit Sub
            ' Fetching shows the text as an alert, while Open shows it as a plain status.
            Select Case s
                Case ConnectionState.Fetching
                    CType(Me._currentForm, Login).ChangeAlertStatus(status)
                Case Else
                    CType(Me._currentForm, Login).ChangeStatus(status)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ConnectionBroken(ByVal status As String)
        Try
            ' The flag is cleared before the check, so it is reset even when authentication
            ' failed. In that case the login controls and the ping timer are left as they are.
            DCLIENT.Authenticated = False
            If (DCLIENT.IsAuthenticationFailed) Then
                Exit Sub
            End If
            EnableLoginControls(True, status, True)
            PingTimer.StopTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether a Login form received the call; when any other child is shown, nothing
    ''' happens.
    ''' </summary>
    Private Function EnableLoginControls(ByVal isEnable As Boolean, ByVal msg As String, Optional ByVal isAlertColor As Boolean = False) As Boolean
        If (IsLoginForm()) Then
            CType(Me._currentForm, Login).EnableControls(isEnable, msg, isAlertColor)
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Message Recieve"

    Private Sub OnThreadMessageReceived(ByVal response As Object)
        Try
            If Not Me.Created Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(response)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnMessageReceived(ByVal response As Object)
        Try
            ' Upper-casing makes the match case-insensitive, so "auth_success" also counts as
            ' AUTH_SUCCESS; other types are ignored.
            Dim msgType As Object = GetVal(response, "type").ToUpper
            If (msgType = "AUTH_SUCCESS") Then
                AuthSuccess(response)
            ElseIf (msgType = "ERROR") Then
                AuthFail(response)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AuthSuccess(ByVal response As Object)
        Try
            LoadForm(FrmType.List)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AuthFail(ByVal response As Object)
        Try
            ' Shows the response's "msg" value in alert colour and re-enables the controls so the
            ' user can try again.
            EnableLoginControls(True, GetVal(response, "msg"), True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Client Signout"

    Private Sub OnThreadClientSignout()
        Try
            If Not Me.Created Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() OnClientSignout()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnClientSignout()
        Try
            ' Mirrors the choice in InitSocket: with internal ticketing enabled, the list stays
            ' shown and the client reconnects; otherwise the user returns to the login form.
            If IS_ENABLED_INTERNAL_TICKETING_SYSTEM Then
                LoadForm(FrmType.List)
                DCLIENT.Connect()
            Else
                LoadForm(FrmType.Login)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Client Signin"

    Private Sub OnThreadClientSignin()
        Try
            If Not Me.Created Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() OnClientSignin()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnClientSignin()
        Try
            ' Replaces whatever child is shown with a new Login form.
            LoadForm(FrmType.Login)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Remove Handlers"

    ''' <summary>
    ''' Must list the same events and methods as InitSocket, because RemoveHandler matches on the
    ''' method.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            If DCLIENT Is Nothing Then Exit Sub
            RemoveHandler DCLIENT.ServerStatusChange, AddressOf OnServerStatusChange
            RemoveHandler DCLIENT.MessageReceived, AddressOf OnThreadMessageReceived
            RemoveHandler DCLIENT.ClientSignout, AddressOf OnThreadClientSignout
            RemoveHandler DCLIENT.ClientSigin, AddressOf OnThreadClientSignin
            RemoveHandler DCLIENT.ShowList, AddressOf OnThreadShowList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Main_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Detaches from the shared client first so it stops calling into this closing form,
            ' then disposes the embedded child.
            RemoveHandlers()
            DisposePluginListControls()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Show List"

    Private Sub OnThreadShowList()
        Try
            If Not Me.Created Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() OnShowList()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnShowList()
        Try
            ' Builds a new TicketList each time, discarding the previous child form.
            LoadForm(FrmType.List)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region

End Class
