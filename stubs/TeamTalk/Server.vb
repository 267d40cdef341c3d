' Stand-in for the BearWare TeamTalk 5 server (an outside server program; not served): the server the sessions of all
' client programs on this machine reach on 127.0.0.1. The first session that finds no server on its port starts this
' one in its own process. It keeps the users (unique ids), their channels and subscriptions, and hands video frames,
' desktop frames and desktop input from one session to another. One line per message, fields split by tabs:
'   session -> server  "cmd<TAB>VERB<TAB>args"   (LOGIN nick user, JOIN channel, SUB/UNSUB user flags, USER user,
'                                                  VIDEO png-base64, DESKTOP png-base64, INPUT user x y)
'   server -> session  "R<TAB>cmd<TAB>1|0<TAB>data", and unasked "V<TAB>from<TAB>png-base64", "D<TAB>from<TAB>png-base64",
'                      "I<TAB>from<TAB>x<TAB>y"
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace BearWare

    Friend Class Server
        Private Class Session
            Public ID As Integer, Nickname As String = "", Username As String = "", ChannelID As Integer
            Public ReadOnly Subscriptions As New Dictionary(Of Integer, Subscription)
            Public Writer As StreamWriter

            ''' <summary>A session whose program has gone takes nothing; its own thread removes it.</summary>
            Public Sub Send(line As String)
                SyncLock Writer
                    Try
                        Writer.WriteLine(line)
                    Catch ex As IOException
                    End Try
                End SyncLock
            End Sub

            Public Function Subscribes(other As Session, s As Subscription) As Boolean
                Dim mine As Subscription
                Return other.ChannelID = ChannelID AndAlso Subscriptions.TryGetValue(other.ID, mine) AndAlso (mine And s) = s
            End Function
        End Class

        Private Shared ReadOnly Sessions As New List(Of Session)
        Private Shared _lastUserID As Integer

        ''' <summary>Listens on 127.0.0.1:port in this process; False if another program already does.</summary>
        Public Shared Function Start(port As Integer) As Boolean
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            Try
                listener.Start()
            Catch ex As SocketException
                Return False
            End Try
            Dim t As New Thread(Sub()
                                    Do
                                        Dim c = listener.AcceptTcpClient()
                                        Dim s As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                                        s.Start()
                                    Loop
                                End Sub) With {.IsBackground = True, .Name = "TeamTalk server"}
            t.Start()
            Return True
        End Function

        Private Shared Function Find(id As String) As Session
            Return Sessions.FirstOrDefault(Function(x) x.ID.ToString() = id)
        End Function

        Private Shared Sub Serve(c As TcpClient)
            Dim me_ As New Session
            Using c
                Dim reader As New StreamReader(c.GetStream())
                me_.Writer = New StreamWriter(c.GetStream()) With {.AutoFlush = True}
                Try
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        Dim f = line.Split(ControlChars.Tab)
                        Dim ok As Boolean, data = ""
                        SyncLock Sessions
                            ok = Handle(me_, f, data)
                        End SyncLock
                        me_.Send(String.Join(ControlChars.Tab, "R", f(0), If(ok, "1", "0"), data))
                    Loop
                Catch ex As IOException
                End Try
                SyncLock Sessions
                    Sessions.Remove(me_)
                End SyncLock
            End Using
        End Sub

        Private Shared Function Handle(me_ As Session, f As String(), ByRef data As String) As Boolean
            Dim other = If(f.Length > 2, Find(f(2)), Nothing)
            Select Case f(1)
                Case "LOGIN"
                    _lastUserID += 1
                    me_.ID = _lastUserID : me_.Nickname = f(2) : me_.Username = f(3)
                    Sessions.Add(me_)
                    data = me_.ID.ToString()
                    Return True
                Case "JOIN"
                    me_.ChannelID = CInt(f(2))
                    Return me_.ID > 0
                Case "SUB", "UNSUB"
                    If other Is Nothing Then Return False
                    Dim s As Subscription
                    me_.Subscriptions.TryGetValue(other.ID, s)
                    me_.Subscriptions(other.ID) = If(f(1) = "SUB", s Or CType(CInt(f(3)), Subscription), s And Not CType(CInt(f(3)), Subscription))
                    Return True
                Case "USER"
                    If other Is Nothing Then Return False
                    Dim s As Subscription
                    me_.Subscriptions.TryGetValue(other.ID, s)
                    data = String.Join(ControlChars.Tab, other.Nickname, other.Username, other.ChannelID, CInt(s))
                    Return True
                Case "VIDEO", "DESKTOP"
                    ' To those in the sender's channel who subscribe to its video (its desktop).
                    Dim kind = If(f(1) = "VIDEO", Subscription.SUBSCRIBE_VIDEOCAPTURE, Subscription.SUBSCRIBE_DESKTOP)
                    For Each t In Sessions.Where(Function(x) x IsNot me_ AndAlso x.Subscribes(me_, kind))
                        t.Send(String.Join(ControlChars.Tab, f(1)(0), me_.ID, f(2)))
                    Next
                    Return True
                Case "INPUT"
                    ' Only to a user whose desktop the sender views and who takes the sender's input.
                    If other Is Nothing OrElse Not me_.Subscribes(other, Subscription.SUBSCRIBE_DESKTOP) OrElse Not other.Subscribes(me_, Subscription.SUBSCRIBE_DESKTOPINPUT) Then Return False
                    other.Send(String.Join(ControlChars.Tab, "I", me_.ID, f(3), f(4)))
                    Return True
            End Select
            Return False
        End Function
    End Class

End Namespace
