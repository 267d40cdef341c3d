Imports BELREDOR.ValvaTec
Imports BELREDOR.ValvaTec.Func
Imports System.Net.Sockets

Public Class LSUser
    Inherits BELREDOR.OMUser.User

    Private _lId As Long
    Private _userId As Long
    Private _userName As String
    Private _hostName As String
    Private _displayName As String
    Private _groupID As Long
    Private _groupName As String
    Private _fileKey As String
    Private _bolFile As Boolean
    Private _toConnection As NetworkStream
    Private _files As New Hashtable
    Private _details As String
    Private _received() As Byte
    Private _userChatType As String
    Private _filterType As String
    Private _filterUsers As String
    Private _filterGroups As String
    Private _filterGroupsInWords As String
    Private _accessToken As String
    Private _photo As String = String.Empty
    Private _role As String = String.Empty
    Public Property User_Name() As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
        End Set
    End Property

    Public Property Host_Name() As String
        Get
            Return _hostName
        End Get
        Set(ByVal value As String)
            _hostName = value
        End Set
    End Property

    Public Property Display_Name() As String
        Get
            Return _displayName
        End Get
        Set(ByVal value As String)
            _displayName = value
        End Set
    End Property

    Public Property Group_ID() As Long
        Get
            Return _groupID
        End Get
        Set(ByVal value As Long)
            _groupID = value
        End Set
    End Property

    Public Property Group_Name() As String
        Get
            Return _groupName
        End Get
        Set(ByVal value As String)
            _groupName = value
        End Set
    End Property

    Public Property FileKey() As String
        Get
            Return _fileKey
        End Get
        Set(ByVal value As String)
            _fileKey = value
        End Set
    End Property

    Public Property bolFile() As Boolean
        Get
            Return _bolFile
        End Get
        Set(ByVal value As Boolean)
            _bolFile = value
        End Set
    End Property

    Public Property Files() As Hashtable
        Get
            Return _files
        End Get
        Set(ByVal value As Hashtable)
            _files = value
        End Set
    End Property
    Public Property ToConnection() As NetworkStream
        Get
            Return _toConnection
        End Get
        Set(ByVal value As NetworkStream)
            _toConnection = value
        End Set
    End Property

    Public Property Details() As String
        Get
            Return _details
        End Get
        Set(ByVal value As String)
            _details = value
        End Set
    End Property

    Public Property User_Chat_Type() As String
        Get
            Return _userChatType
        End Get
        Set(ByVal value As String)
            _userChatType = value
        End Set
    End Property

    Public Property FilterType() As String
        Get
            Return _filterType
        End Get
        Set(ByVal value As String)
            _filterType = value
        End Set
    End Property

    Public Property FilterGroups() As String
        Get
            Return _filterGroups
        End Get
        Set(ByVal value As String)
            _filterGroups = value
        End Set
    End Property

    Public Property FilterGroupsInWords() As String
        Get
            Return _filterGroupsInWords
        End Get
        Set(ByVal value As String)
            _filterGroupsInWords = value
        End Set
    End Property

    Public Property AccessToken() As String
        Get
            Return _accessToken
        End Get
        Set(ByVal value As String)
            _accessToken = value
        End Set
    End Property

    Public Property Photo() As String
        Get
            Return _photo
        End Get
        Set(ByVal value As String)
            _photo = value
        End Set
    End Property
    Public Property Role() As String
        Get
            Return _role
        End Get
        Set(ByVal value As String)
            _role = value
        End Set
    End Property

    Private Class LSMessage
        Public lUser As LSUser
        Public flag As UInt16
        Public dest As String
        Public data As Byte()
        Public decryptData As Byte()
    End Class
    ''' <summary>
    ''' Every chunk of bytes the connection delivers goes to SplitData, which may hold it until
    ''' later chunks complete a frame.
    ''' </summary>
    Protected Overrides Sub OnReceived(ByVal s As BELREDOR.OMSockets.OMConnection, ByVal b() As Byte)
        SplitData(b)
    End Sub
    ''' <summary>
    ''' Offline processing runs only when FileKey is empty; in Visual Basic an unset (Nothing)
    ''' string also compares equal to "", so connections that never got a FileKey are treated the
    ''' same as ones with an empty key.
    ''' </summary>
    Protected Overrides Sub onDisconnected(ByVal s As BELREDOR.OMSockets.OMConnection, ByVal e As EventArgs)
        If FileKey = "" Then
            Console.WriteLine("Fire LSUser onDisconnected : " & User_Id)
            Call LSActions.Offline_Process(Me, False)
        End If

    End Sub
    ''' <summary>
    ''' Passes the bytes through to the connection unchanged, with no terminator added.
    ''' </summary>
    Public Overrides Sub Send(ByVal b() As Byte)
        _userConnection.Send(b)
        If gTrace Then
        End If
    End Sub
    ''' <summary>
    ''' Text messages are terminated with ";" before conversion, so callers must not add their own
    ''' terminator.
    ''' </summary>
    Public Overloads Sub Send(ByVal s As String)
        _userConnection.Send(StringToBytes(s & ";"))
        If gTrace Then
        End If
    End Sub
    ''' <summary>
    ''' Each frame is a 2-byte big-endian destination length, the destination text, a 2-byte
    ''' big-endian length that counts the flag byte plus the data, one flag byte, and then the data.
    ''' For example, destination "K12" with 4 data bytes is 00 03 'K' '1' '2' 00 05 flag d1 d2 d3
    ''' d4, 12 bytes in all.
    ''' </summary>
    Private Sub SplitData(ByVal bData() As Byte)
        Try
            Dim intI As UInt16
            Dim intU As UInt16
            Dim intP As UInt16
            Dim lngData As UInt16 = 0 ' dest length
            Dim intL As UInt16 = 0 ' data length
            Dim t As UInt16 = 0
            Dim lm As LSMessage = Nothing
            ' Bytes not yet parsed stay in _received between calls, and new bytes are appended
            ' after them, so a frame may arrive split across several reads.
            If _received Is Nothing Then
                _received = bData
            Else
                Dim intOL As Integer = _received.Length
                ReDim Preserve _received(_received.Length + bData.Length - 1)
                Buffer.BlockCopy(bData, LBound(bData), _received, intOL, bData.Length)
            End If
            ' Loops until the buffer is exactly used up. If the buffer ends in the middle of a
            ' frame, an index or copy call throws before that frame is queued, and the outer Catch
            ' keeps the remaining bytes for the next read.
            While True
                lm = New LSMessage
                intI = LBound(_received)
                ' High byte times 256 plus low byte: bytes 00 03 give a destination length of 3.
                lngData = _received(intI) * 256 + _received(intI + 1)
                intI = intI + 2
                ' ISO-8859-1 maps each byte to one character, so the destination is exactly
                ' lngData characters long.
                lm.dest = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(_received, intI, lngData)
                intI = intI + lngData
                ' The stored length includes the flag byte, so 1 is subtracted to get the data
                ' length: 00 05 means 4 data bytes.
                intL = (_received(intI) * 256 + _received(intI + 1)) - 1
                intI = intI + 2
                lm.flag = _received(intI)
                intI = intI + 1
                Dim theDataArray() As Byte = New Byte(intL - 1) {}
                Buffer.BlockCopy(_received, intI, theDataArray, 0, intL)
                intI = intI + intL
                lm.data = theDataArray

                lm.lUser = Me

                ' Every complete frame goes to ProcessData on a thread-pool thread. Pool work
                ' items are not guaranteed to run in arrival order.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessData, lm)
                Try
                    ' Flags 2, 3, 12 and 13 are also decrypted here so that certain chat types can
                    ' be logged separately. A failure in this step is logged and does not stop the
                    ' remaining frames from being parsed.
                    Select Case lm.flag
                        Case 2, 3, 12, 13 '2 = chat message, 3 = chat message to offline user
                            lm.decryptData = LSActions.DecToByte(lm.data)
                            ' For "L" destinations, the decrypted data starts with a 2-byte length
                            ' and a name string, and the chat type byte comes after them. For
                            ' example, a length of 5 puts the chat type at index 7.
                            If Left(lm.dest, 1) = "L" Then
                                intU = 0
                                t = lm.decryptData(intU) * 256 + lm.decryptData(intU + 1)
                                intU = t + 2
                                Select Case lm.decryptData(intU) ' chat type
                                    Case 1, 58, 52, 60, 53
                                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf LogData, lm)
                                End Select
                            Else
                                ' For other destinations, the chat type is the first decrypted
                                ' byte.
                                Select Case lm.decryptData(0) ' chat type
                                    Case 1, 58, 52, 60, 53
                                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf LogData, lm)
                                End Select
                            End If
                    End Select
                Catch ex As Exception
                    AppendFile("LSUser.SplitData():" & ex.Message)
                End Try
                ' intI is one past the last index only when the frame ended exactly at the end of
                ' the buffer, so nothing is left to keep.
                If intI = UBound(_received) + 1 Then
                    _received = Nothing
                    Exit While
                Else
                    ' Copies the unread tail into a new array that starts at index 0, because the
                    ' next pass reads its lengths from the start of _received.
                    Dim tempArray(UBound(_received) - intI) As Byte
                    System.Buffer.BlockCopy(_received, intI, tempArray, 0, _received.Length - intI)
                    _received = tempArray
                End If
            End While
        Catch ex As Exception
            ' Reached on an incomplete frame or on any other parse failure. The buffer is kept
            ' unless ValidData decides to discard it.
            ValidData()

        End Try
    End Sub
    ''' <summary>
    ''' Decides whether a buffer that failed to parse should be dropped. It acts only once 2048 or
    ''' more bytes have built up, so smaller partial frames are always kept.
    ''' </summary>
    Private Sub ValidData()
        Try
            If _received.Length >= 2048 Then
                ' intNeed is the offset of the second length field: 2 bytes for the first length
                ' plus the destination length.
                Dim intNeed As Integer = 2 + _received(0) * 256 + _received(1)
                ' If the first frame is still incomplete, the buffer is kept. For example, a
                ' destination length of 3 gives intNeed 5, and a second length of 1024 needs 1031
                ' bytes, so a 2048-byte buffer holds the whole frame.
                If _received.Length < intNeed + 2 OrElse _received.Length < intNeed + 2 + _received(intNeed) * 256 + _received(intNeed + 1) Then Exit Sub
                AppendFile("LSUser.ValidData():" & _received.Length)
                ' The first frame is complete yet parsing still failed, so the whole buffer,
                ' including any later bytes, is discarded. Any exception here is swallowed.
                _received = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a pool thread for queued frames, or on the caller's thread when the offline helpers
    ''' call it. Exceptions are logged, not rethrown.
    ''' </summary>
    Private Sub ProcessData(ByVal m As LSMessage)
        Try

            LSActions.ProcessData(m.lUser, m.flag, m.dest, m.data)

        Catch ex As Exception
            AppendFile("LSUser.ProcessData():" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes chat logs for chat types 1, 60 and 53, and for invites and mail (58 and 52). Messages
    ''' whose recipient is not found become offline messages or offline mail.
    ''' </summary>
    Private Sub LogData(ByVal m As LSMessage)
        Dim tmpStrs() As String, aData As String, intI, intT, intR As UInt16, strGI, strGName As String, lId As Int32, ogU As LSUser, rU As RUser
        Try
            Dim strFrom As String = ""
            Dim sb As System.Text.StringBuilder
            ' These defaults apply to destinations that do not start with "L": the chat type is
            ' byte 0, the text starts at byte 1, and strFrom stays empty unless the destination
            ' starts with "K".
            intI = 1
            intT = 0
            strGName = ""
            intR = m.decryptData(0)
            Select Case Left(m.dest, 1)
                Case "L"
                    intI = 0
                    intT = m.decryptData(intI) * 256 + m.decryptData(intI + 1)
                    intI = intI + 2
                    strGName = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(m.decryptData, intI, intT)
                    intI = intI + intT
                    intR = m.decryptData(intI)
                    ' The digits after "L" give the link id. CInt throws on non-numeric text, and
                    ' the Catch below logs the error.
                    lId = CInt(Mid(m.dest, 2))
                    ' For example, link id 4 and name text "bob" give "4_bob".
                    strFrom = lId & "_" & strGName
                    intI = intI + 1
                Case "K"
                    ' "K" destinations address remote users with link id 0, so "K77" gives "0_77".
                    strFrom = "0_" & Mid(m.dest, 2)
            End Select
            Select Case intR ' chat type
                Case 1, 60, 53 ' normal chat or chat request
                    ' Only the text before the first "^" is logged or forwarded.
                    aData = Split(BytesToString(m.decryptData, intI, m.decryptData.Length - intI), "^")(0)
                    ' Val returns 0 for text that starts with a letter, so only destinations
                    ' beginning with digits take the local-user branch.
                    If Val(m.dest) > 0 Then ' linkchat
                        ogU = DirectCast(LSUserCollection.GetUser(Val(m.dest)), LSUser)
                        If ogU Is Nothing Then
                            If intR = 1 Then
                                ' Only chat type 1 becomes an offline message. Types 60 and 53 to
                                ' a user who is not found are dropped.
                                ChatToOfflineMessage(String.Format("{0}_{1}", gLINKSERVERID, m.dest), aData)
                                Exit Sub
                            End If
                        Else
                            ' Both local users get an entry in their own chat log.
                            ChatLog(Me.User_Name, Me.Display_Name, ogU.Display_Name, aData)
                            ChatLog(ogU.User_Name, Me.Display_Name, ogU.Display_Name, aData)
                        End If
                    Else
                        rU = DirectCast(LSUserCollection.GetRemoteUser(strFrom), RUser)
                        If rU Is Nothing Then
                            If intR = 1 Then
                                ChatToOfflineMessage(strFrom, aData)
                                Exit Sub
                            End If
                        Else
                            ' Only the sender is logged for remote recipients.
                            ChatLog(Me.User_Name, Me.Display_Name, rU.Display_Name, aData)
                            Exit Sub
                        End If

                    End If
                Case 58, 52  ' 58 = chat invite ; 52 = mail
                    Dim t() As String
                    t = Split(m.dest, ";")
                    Dim strD As String
                    sb = New System.Text.StringBuilder
                    Dim intU As String
                    Dim intO As String
                    Dim intA As String
                    ' The fields of the payload, separated by "^", are kept, because offline mail
                    ' reads fields 0, 3 and 5.
                    tmpStrs = Split(BytesToString(m.decryptData, intI, m.decryptData.Length - intI), "^")
                    aData = tmpStrs(0)
                    ' Flags 2 and 3 address remote recipients. Other flags (12 and 13) treat the
                    ' destination as a ";"-separated list of local user ids.
                    If m.flag = 2 Or m.flag = 3 Then ' chat notify and chat msg to offline user
                        If Left(m.dest, "1") = "L" Then
                            ' For "L" destinations, the name text decoded earlier holds the
                            ' recipient ids separated by ";", and each id is looked up under this
                            ' link id.
                            t = Split(strGName, ";")
                            If intR = 52 Then ' mail
                                For Each intU In t
                                    rU = DirectCast(LSUserCollection.GetRemoteUser(CStr(lId) & "_" & intU), RUser)
                                    If rU Is Nothing Then
                                        MailToOfflineMail(CStr(lId) & "_" & intU, tmpStrs)
                                    Else
                                        sb.Append(";" & rU.Display_Name)
                                    End If
                                Next
                            Else
                                For Each intA In t
                                    rU = DirectCast(LSUserCollection.GetRemoteUser(CStr(lId) & "_" & intA), RUser)
                                    If rU IsNot Nothing Then sb.Append(";" & rU.Display_Name)
                                Next
                            End If
                        ElseIf strFrom <> "" Then
                            ' "K" destinations name exactly one remote recipient.
                            rU = DirectCast(LSUserCollection.GetRemoteUser(strFrom), RUser)
                            If rU Is Nothing Then
                                If intR = 52 Then
                                    MailToOfflineMail(strFrom, tmpStrs)
                                    Exit Sub
                                End If
                            Else
                                sb.Append(";" & rU.Display_Name)
                            End If
                        Else
                            ' Otherwise the destination itself is the ";"-separated recipient
                            ' list, and each recipient is looked up under link id 0.
                            If intR = 52 Then
                                For Each intA In t
                                    rU = DirectCast(LSUserCollection.GetRemoteUser("0_" & intA), RUser)
                                    If rU Is Nothing Then
                                        MailToOfflineMail("0_" & intA, tmpStrs)
                                    Else
                                        sb.Append(";" & rU.Display_Name)
                                    End If
                                Next
                            Else
                                For Each intA In t
                                    rU = DirectCast(LSUserCollection.GetRemoteUser("0_" & intA), RUser)
                                    If rU IsNot Nothing Then sb.Append(";" & rU.Display_Name)
                                Next
                            End If
                        End If
                    Else ' linkserver chat invite
                        ' Mail to local users who are not online becomes offline mail under this
                        ' server's link id. Online recipients are logged and added to the name
                        ' list.
                        If intR = 52 Then
                            For Each intO In t
                                ogU = DirectCast(LSUserCollection.GetUser(Val(intO)), LSUser)
                                If ogU Is Nothing Then
                                    MailToOfflineMail(String.Format("{0}_{1}", gLINKSERVERID, intO), tmpStrs)
                                Else
                                    sb.Append(";" & ogU.Display_Name)
                                    ChatLog(ogU.User_Name, Me.Display_Name, ogU.Display_Name, aData)
                                End If
                            Next
                        Else
                            For Each intO In t
                                ogU = DirectCast(LSUserCollection.GetUser(Val(intO)), LSUser)
                                If ogU IsNot Nothing Then
                                    sb.Append(";" & ogU.Display_Name)
                                    ChatLog(ogU.User_Name, Me.Display_Name, ogU.Display_Name, aData)
                                End If
                            Next
                        End If
                    End If
                    ' Every name was added with a leading ";", so Substring(1) removes the first
                    ' one: ";Ann;Bob" becomes "Ann;Bob".
                    ChatLog(Me.User_Name, Me.Display_Name, If(sb.Length > 0, sb.ToString.Substring(1), ""), aData)
            End Select
        Catch ex As Exception
            AppendFile("LSUser.LogData():" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a flag-17 offline message from the sender to toU and hands it to ProcessData
    ''' synchronously, on the current thread.
    ''' </summary>
    Private Sub ChatToOfflineMessage(ByVal toU As String, ByVal m As String)
        Dim lsMessage2 As String = ""
        Dim strTargetPara As String() = toU.Split("_"c)

        ' The body is a text header with the sender's details and the time, followed by the
        ' original message text.
        lsMessage2 = String.Format("Offline Message from : {0}<{1}@{2}>{3}", Me.Display_Name, Me.User_Name, Me.Host_Name, vbNewLine)
        lsMessage2 += String.Format("Posted Date: {0}{1}{2}", Now.ToString("MMM dd,yyyy hh:mm:ss tt"), vbNewLine, m)
        Dim byteData As Byte() = Nothing
        Dim strData As String = String.Empty
        ' The record starts with character code 60, which is one of the chat type codes handled
        ' above. Its fields are separated by "^" and it ends with ";". Empty fields between "^^"
        ' keep the later fields at fixed positions.
        strData += _
       Convert.ToChar(60).ToString() + lsMessage2 _
       + "^" + String.Format("{0}_{1}", Me.L_Id, Me.User_Id) _
       + "^" + Me.User_Name _
       + "^^" + Me.Display_Name _
       + "^^" + Me.Group_Name _
       + "^" + Me.Host_Name + _
       ";"

        ' The record is encrypted with EncToByte, matching the DecToByte used when frames are
        ' read.
        byteData = LSActions.EncToByte(StringToBytes(strData))
        ProcessData(New LSMessage() With {.lUser = Me, .flag = 17, .dest = toU, .data = byteData})
    End Sub
    ''' <summary>
    ''' aMessage must have at least six elements, because fields 0, 3 and 5 are read. A shorter
    ''' array throws, and the calling LogData logs the exception.
    ''' </summary>
    Private Sub MailToOfflineMail(ByVal toU As String, ByVal aMessage() As String)
        Dim lsMessage2 As String = ""
        Dim strTargetPara As String() = toU.Split("_"c)
        Dim byteData As Byte() = Nothing
        Dim strData As String = String.Empty
        ' The record starts with character code 53. The empty slots made by "^^" and "^^^" keep
        ' each field at a fixed position in the "^"-separated layout.
        strData += _
       Convert.ToChar(53).ToString + aMessage(0) _
       + "^" + toU _
       + "^" + Me.Host_Name _
       + "^" + String.Format("{0}_{1}", Me.L_Id, Me.User_Id) _
       + "^" + aMessage(3) _
       + "^^" + Me.User_Name _
       + "^" + Me.Display_Name _
       + "^^^" + Now.ToString("MM/dd/yyyy hh:mm:ss tt") _
       + "^" + aMessage(5) _
       + ";"

        byteData = LSActions.EncToByte(StringToBytes(strData))
        ' Like offline chat, the mail record is sent as flag 17 to toU and handled synchronously.
        ProcessData(New LSMessage() With {.lUser = Me, .flag = 17, .dest = toU, .data = byteData})
    End Sub
End Class
