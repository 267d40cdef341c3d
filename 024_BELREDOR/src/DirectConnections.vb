Imports BELREDOR.Packet.protocol
Imports BELREDOR.ValvaTec

' The in-process links the client listener uses when ls.cfg names no outside contact, switching
' or log server (written from ASListener and the Direct*ApplicationServer classes, which carry the
' other direction): each logs in to this process's server role with frame 49 (the port and key),
' and hands every element it sends to the application server that login made, on a pool thread
' (the log role's one after another, in the order sent).

Public Class DirectCSConnection
    Inherits CSConnection

    Public Overrides ReadOnly Property IsDirectConnection As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>No socket: connected while the contact role's login holds (a sign-out then reaches it).</summary>
    Public Overrides ReadOnly Property isConnected As Boolean
        Get
            Return gCSCONNECTED
        End Get
    End Property

    Public Overrides Function Connect() As Boolean
        RaiseContactServerStatusChange(ConnectionStatus.CONNECTING, "")
        CSActions.ProcessAnonymousData(Nothing, Func.StringToBytes(Convert.ToChar(49) & LSConfigure.ListenApplicationServerPort & "^" & gASKEY))
        Return True
    End Function

    Public Overrides Sub Send(b() As Byte)
        Send(DeSerializeElement(Func.BytesToString(b)))
    End Sub

    Public Overrides Sub Send(el As Element)
        Dim aServer = ASCollection.GetApplicationServer(gASKEY)
        If aServer IsNot Nothing AndAlso el IsNot Nothing Then Threading.ThreadPool.QueueUserWorkItem(Sub() CSActions.ProcessData(aServer, el))
    End Sub
End Class

Public Class DirectSSConnection
    Inherits SSConnection

    Public Overrides ReadOnly Property IsDirectConnection As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function Connect() As Boolean
        RaiseSwithcingServerStatusChange(ConnectionStatus.CONNECTING, "")
        SSActions.ProcessAnonymousData(Nothing, Func.StringToBytes(Convert.ToChar(49) & gASKEY))
        Return True
    End Function

    Public Overrides Sub Send(b() As Byte)
        Send(DeSerializeElement(Func.BytesToString(b)))
    End Sub

    Public Overrides Sub Send(el As Element)
        Dim aServer = SASCollection.GetApplicationServer(gASKEY)
        If aServer IsNot Nothing AndAlso el IsNot Nothing Then Threading.ThreadPool.QueueUserWorkItem(Sub() SSActions.ProcessData(aServer, el))
    End Sub
End Class

Public Class DirectLSConnection
    Inherits LSConnection

    Public Overrides ReadOnly Property IsDirectConnection As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function Connect() As Boolean
        RaiseLogServerStatusChange(ConnectionStatus.CONNECTING, "")
        LSActions.ProcessAnonymousData(Nothing, Func.StringToBytes(Convert.ToChar(49) & gASKEY))
        Return True
    End Function

    Public Overloads Overrides Sub Send(b() As Byte)
        Send(DeSerializeElement(Func.BytesToString(b)))
    End Sub

    ''' <summary>The last element handed on: each next one runs after it, so the log role keeps their order.</summary>
    Private _last As Threading.Tasks.Task = Threading.Tasks.Task.CompletedTask

    Public Overloads Overrides Sub Send(el As Element)
        Dim aServer = LASCollection.GetApplicationServer(gASKEY)
        If aServer Is Nothing OrElse el Is Nothing Then Return
        SyncLock Me
            _last = _last.ContinueWith(Sub(t) LSActions.ProcessData(aServer, el))
        End SyncLock
    End Sub
End Class
