' Holds a connection to another link server in a cluster and relays LS messages to it. A message
' enters through SendToLS. SplitData(cmd, bytes) then unpacks it by command flag: it decodes with
' LSActions.DecToByte and, for some flags, splits off a length-prefixed destination name.
' SplitData(LSMessage) routes it on the code of its first character, and SendUserKeyMessage
' rewrites it where a key position applies. SendMessage encodes and frames it onto
' _userConnection. On disconnect the link goes offline; if this side opened it, a one-shot 60 s
' timer reconnects unless the remote user is already registered.
Imports BELREDOR.OMSockets
Imports BELREDOR.ValvaTec
Imports BELREDOR.OMLS.OMServerSockets
Imports System.Timers

Public Class ClusterLS
    Inherits LSConnection

    Public ServerIP As String
    Public ServerPort As String
    Public ConnectFromMe As Boolean

    Private _lsTimer As Timers.Timer
    Private _lsNoOperationTimer As Timers.Timer

    Private Class LSMessage
        Public flag As UInt16
        Public dest As String = String.Empty
        Public data() As Byte
        Public decryptData() As Byte 'the decrypted data
    End Class

    Public Sub New()

    End Sub

    ''' <summary>
    ''' linkserverIP is "host" or "host:port": "host:9000" gives port 9000, and a bare host uses
    ''' Constants.LINK_SERVER_PORT. CInt throws if the port or identificationID is not numeric.
    ''' </summary>
    Public Sub New(ByVal linkserverIP As String, ByVal clusterLinkserverID As Integer, ByVal identificationName As String, ByVal identificationID As String)
        Dim parts As String() = Split(linkserverIP, ":")
        _serverIP = parts(0)
        If parts.Length > 1 Then
            _serverPort = CInt(parts(1))
        Else
            _serverPort = BELREDOR.ValvaTec.Constants.LINK_SERVER_PORT
        End If
        ServerIP = _serverIP
        ServerPort = _serverPort
        _clusterLinkserverID = clusterLinkserverID
        _identificationName = identificationName
        _identificationID = CInt(identificationID)
        AddHandler LinkServer_StatusChange, AddressOf StatusChange
    End Sub

    Public Overrides ReadOnly Property isConnected As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Send(ByVal bSend() As Byte)
        _userConnection.Send(bSend)
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        _userConnection.Send(s)
    End Sub

    ''' <summary>
    ''' Only cluster links (_clusterLinkserverID &gt; 0) react. The reconnect timer is armed only
    ''' when ConnectFromMe is set.
    ''' </summary>
    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        If _clusterLinkserverID > 0 Then
            OfflineLS(False)
            If ConnectFromMe Then
                LSTimerStart()
            End If
        End If
    End Sub

    Public Sub SendToLS(ByVal cmd As Int16, ByVal msg() As Byte)
        SplitData(cmd, msg)
    End Sub

    ''' <summary>
    ''' For commands 8 and 23 msg goes through DecToByte first, and no destination is parsed from
    ''' the bytes, unlike the two-argument overload.
    ''' </summary>
    Public Sub SendToLS(ByVal cmd As Int16, ByVal dest As String, ByVal msg() As Byte)
        Dim mLSMsg As New LSMessage
        With mLSMsg
            .flag = cmd
            .dest = dest
            .data = msg
        End With

        Select Case cmd
            Case 8, 23
                mLSMsg.data = LSActions.DecToByte(msg)
        End Select
        SplitData(mLSMsg)
    End Sub

    ''' <summary>
    ''' For flags 8, 23, 2, 9 and 10, the buffer is a two-byte big-endian name length, then the name
    ''' in ISO-8859-1, then the payload.
    ''' </summary>
    Private Sub SplitData(ByVal cmd As Int16, ByVal bData() As Byte)
        Dim mLSMsg As New LSMessage
        Try
            Dim length As Int16 = bData.Length
            mLSMsg.flag = cmd
            Dim data() As Byte = bData

            mLSMsg.data = data
            Dim indx As Int16 = 0
            Dim sizeByte As Int16 'size Byte length
            Select Case mLSMsg.flag
                ' The decoded copy goes to decryptData while data stays raw. A one-byte DecToByte
                ' result ends processing without sending anything.
                Case 1, 3, 15, 19
                    mLSMsg.data = data
                    mLSMsg.decryptData = LSActions.DecToByte(data)
                    If mLSMsg.decryptData.Length = 1 Then Exit Sub
                Case 8, 23 'UserdefID,User length
                    Dim arr() As Byte = data
                    ' Example: a 10-byte buffer 00 03 'abc' plus 5 payload bytes gives sizeByte 3,
                    ' dest "abc" and indx 5. sizeByte then becomes 5, so length is 10 - 5 = 5
                    ' payload bytes copied from index 5.
                    sizeByte = arr(indx) * 256 Or arr(indx + 1)
                    indx += 2
                    mLSMsg.dest = Text.Encoding.GetEncoding("ISO-8859-1").GetString(arr, indx, sizeByte)
                    indx += sizeByte 'index += name len
                    sizeByte += 2 'size +2
                    length = length - sizeByte
                    Dim data1(length - 1) As Byte
                    Buffer.BlockCopy(arr, indx, data1, 0, length)
                    mLSMsg.data = LSActions.DecToByte(data1)
                    If mLSMsg.data.Length = 1 Then Exit Sub
                Case 2, 9, 10
                    Dim arr() As Byte
                    ' Flag 2 decodes the whole buffer before parsing the name, while 9 and 10
                    ' parse the raw bytes. That is why length below is taken from arr rather than
                    ' bData.
                    If mLSMsg.flag = 2 Then
                        arr = LSActions.DecToByte(data)
                        If arr.Length = 1 Then Exit Sub
                    Else
                        arr = data
                    End If
                    sizeByte = arr(indx) * 256 Or arr(indx + 1)
                    indx += 2
                    mLSMsg.dest = Text.Encoding.GetEncoding("ISO-8859-1").GetString(arr, indx, sizeByte)
                    indx += sizeByte 'index += name len
                    sizeByte += 2 'size +2
                    length = UBound(arr) + 1 - sizeByte
                    Dim data2(length - 1) As Byte
                    Buffer.BlockCopy(arr, indx, data2, 0, length)
                    mLSMsg.data = data2
            End Select
            SplitData(mLSMsg)
        Catch ex As Exception
            ' On any parse error, such as a name length past the buffer end, the flag is logged
            ' and nothing is sent.
            AppendFile(String.Format("*** Error in ClusterLS-SplitData ({0}): {1}", mLSMsg.flag, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The text comes from decryptData when it is set, otherwise from data. For flags 4–6 and for
    ''' the default branch, the code of the first character picks the key positions; for example,
    ''' flag 1 with a leading code 64 is rewritten with positions 1 and 2. An empty text makes
    ''' Convert.ToChar throw, which is logged here.
    ''' </summary>
    Private Sub SplitData(ByVal lsMessage As LSMessage)
        Dim msg As String = String.Empty
        Try
            msg = BytesToString(IIf(IsNothing(lsMessage.decryptData), lsMessage.data, lsMessage.decryptData))
            Select Case lsMessage.flag
                Case 4, 5, 6
                    Dim pos1 As Integer = Convert.ToInt32(Convert.ToChar(Microsoft.VisualBasic.Left(msg, 1)))
                    Select Case pos1
                        Case 6, 7, 54, 55, 8, 9, 82
                            SendUserKeyMessage(lsMessage, msg, 1)
                        Case 2, 61
                            ' Messages that CheckShareUser rejects are dropped.
                            If CheckShareUser(msg) Then
                                SendUserKeyMessage(lsMessage, msg, 13)
                            End If
                        Case Else
                            SendMessage(lsMessage)
                    End Select
                Case 15
                    SendUserKeyMessage(lsMessage, msg, 4)
                Case 19
                    SendUserKeyMessage(lsMessage, msg, 6)
                Case Else
                    Dim pos1 As Integer = Convert.ToInt32(Convert.ToChar(Microsoft.VisualBasic.Left(msg, 1)))
                    Select Case pos1
                        Case 3, 20, 36, 39, 50, 56, 79, 81, 83, 90, 91
                            SendUserKeyMessage(lsMessage, msg, 1)
                        Case 64, 97
                            SendUserKeyMessage(lsMessage, msg, 1, 2)
                        Case 1, 29, 31, 33, 51, 58, 60, 63, 67, 77, 78, 84, 85, 96
                            SendUserKeyMessage(lsMessage, msg, 2)
                        Case 23, 26, 52
                            SendUserKeyMessage(lsMessage, msg, 3)
                        Case 53
                            SendUserKeyMessage(lsMessage, msg, 4)
                        Case Else
                            ' For flags 1 and 3, the decoded bytes replace the raw ones before
                            ' sending.
                            If Not IsNothing(lsMessage.decryptData) Then lsMessage.data = lsMessage.decryptData
                            SendMessage(lsMessage)
                    End Select
            End Select
        Catch ex As Exception
            AppendFile(String.Format("*** Error in ClusterLS-SplitData-LSMessage ({0}): {1}", msg, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' ConvertMessage is given keyPos, keyPos2 (0 when omitted) and False. Its result plus ";"
    ''' replaces data, so SendMessage sends the rewritten text rather than the original bytes.
    ''' </summary>
    Private Sub SendUserKeyMessage(ByVal lsMessage As LSMessage, ByVal msg As String, ByVal keyPos As Short, Optional ByVal keyPos2 As Short = 0)
        Try
            msg = ConvertMessage(msg, keyPos, keyPos2, False)
            Dim data() As Byte = StringToBytes(msg & ";")
            lsMessage.data = data
            SendMessage(lsMessage)
        Catch ex As Exception
            AppendFile(String.Format("*** Error in ClusterLS-SendUserKeyMessage ({0}): {1}", msg, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Encoding comes first. Flags 4, 5, 6, 7, 9 and 11 keep data as is, flag 2 packs dest with the
    ''' data through LSPack before EncToByte, and all others go through EncToByte alone.
    ''' </summary>
    Private Sub SendMessage(ByVal lsMessage As LSMessage)
        Try
            Select Case lsMessage.flag
                Case 4, 5, 6, 7, 9, 11
                    lsMessage.data = lsMessage.data
                Case 2
                    lsMessage.data = LSActions.EncToByte(LSActions.LSPack(lsMessage.dest, lsMessage.data))
                Case Else
                    lsMessage.data = LSActions.EncToByte(lsMessage.data)
            End Select

            Select Case lsMessage.flag
                ' These flags carry a destination, so they are framed with MUPack including dest;
                ' every other flag uses SUPack without one.
                Case 8, 9, 10, 23 'send msg to user ID
                    _userConnection.Send(MUPack(lsMessage.flag, lsMessage.dest, lsMessage.data))
                Case Else
                    _userConnection.Send(SUPack(lsMessage.flag, lsMessage.data))
            End Select
        Catch ex As Exception
            AppendFile(String.Format("*** Error in ClusterLS-SendMessage ({0}): {1}", lsMessage.flag, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Each call creates a new one-shot timer that calls LSTimerElapsed once after 60 s.
    ''' </summary>
    Private Sub LSTimerStart()
        _lsTimer = New Timers.Timer
        _lsTimer.Enabled = True
        _lsTimer.AutoReset = False
        _lsTimer.Interval = 60000 '60s
        AddHandler _lsTimer.Elapsed, AddressOf LSTimerElapsed
    End Sub

    ''' <summary>
    ''' The timer is stopped first. The base reconnects only if no remote user with
    ''' _identificationID is registered; otherwise this link is disposed. Exceptions here are
    ''' swallowed.
    ''' </summary>
    Private Sub LSTimerElapsed()
        Try
            LSTimerStop()
            If Not LSUserCollection.CheckRemoteUserExists(_identificationID) Then
                MyBase.Connect()
            Else
                Me.Dispose()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Public so that ClusterLSCollection can cancel a pending reconnect before dropping a link.
    ''' </summary>
    Public Sub LSTimerStop()
        Try
            If Not _lsTimer Is Nothing Then
                _lsTimer.Stop()
                _lsTimer.Enabled = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Repeats every 300000 ms, each time calling LSNoOperationTimerElapsed.
    ''' </summary>
    Private Sub LSNoOperationTimerStart()
        _lsNoOperationTimer = New Timers.Timer
        _lsNoOperationTimer.Enabled = True
        _lsNoOperationTimer.AutoReset = True
        _lsNoOperationTimer.Interval = 300000 '5 phut gui 1 lan
        Console.WriteLine(String.Format("LS No Operation Start ({0}): {1}", _serverIP, Now()))
        AddHandler _lsNoOperationTimer.Elapsed, AddressOf LSNoOperationTimerElapsed
    End Sub

    Private Sub LSNoOperationTimerStop()
        Try
            If Not _lsNoOperationTimer Is Nothing Then
                _lsNoOperationTimer.Stop()
                _lsNoOperationTimer.Enabled = False
                Console.WriteLine(String.Format("No Operation Stopped ({0}): {1}", _serverIP, Now()))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LSNoOperationTimerElapsed()
        Console.WriteLine(String.Format("Send NOOperation {0}: {1}", _serverIP, Now()))
        ' Sends flag 5 with the character of code &H79 through the base SendToLS.
        MyBase.SendToLS(5, Convert.ToChar(&H79))
    End Sub

End Class
