Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports BELREDOR.Common.Func
Imports OM.Packet
Imports OM.Packet.protocol

Module ModCommon
    Public OFFLINE_PATH As String
    Public LOG_PATH As String

#Region " Init Functions "
    ''' <summary>
    ''' Builds rootPath\PeerServer with OfflineMessages and ClientLogs below it, then runs the
    ''' component Init calls in this order. Any exception is logged, and the remaining steps are
    ''' skipped.
    ''' </summary>
    Public Sub Init(ByVal rootPath As String)
        Try
            rootPath = IO.Path.Combine(rootPath, "PeerServer")
            OFFLINE_PATH = IO.Path.Combine(rootPath, "OfflineMessages")
            CreateDir(OFFLINE_PATH)
            LOG_PATH = IO.Path.Combine(rootPath, "ClientLogs")
            CreateDir(LOG_PATH)

            PeerActions.SetLocalIP()
            AnonymousConnections.Init()
            PeerUserCollection.Init()
            ServiceDiscoItems.Init()
            MUCCollection.Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CreateDir(ByVal path As String)
        Try
            If IO.Directory.Exists(path) = False Then
                ' CreateDirectory also creates missing parent folders, so the PeerServer folder
                ' need not exist beforehand.
                IO.Directory.CreateDirectory(path)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Public Function UTCFormatDate(ByVal dt As Date) As String
        Return Packet.util.Time.ISO_8601Date(dt)
    End Function

    Public Function UTCFormatDate(ByVal dt As String) As Date
        Return Packet.util.Time.ISO_8601Date(dt)
    End Function

#Region " Formatting Userkeys"
    Public Function FormatUserKey(ByVal serverKey As String, ByVal userid As Int16) As String
        ' Produces userid@serverKey. For example, ("srv", 12) gives "12@srv".
        Return String.Format("{0}@{1}", userid, serverKey)
    End Function

    Public Function UserID(ByVal data As String) As Long
        Dim IntValue As Long = 0
        ' Parses the text before the first @, or the whole text when there is none. For example,
        ' "12@srv" gives 12, and "abc@srv" gives 0 because TryParse fails.
        Long.TryParse(data.Split("@"c)(0), IntValue)
        Return IntValue
    End Function

    Public Function SUserID(ByVal data As String) As String
        Dim v As String = data.Split("@"c)(0)
        ' Unlike UserID, the part is not checked as a number. Only an empty part, as in "@srv",
        ' becomes "0".
        If String.IsNullOrEmpty(v) Then v = "0"
        Return v
    End Function
#End Region

    ''' <summary>yyyy-MM-dd HH:m:s text to a date (as 024's modCommon); dt stays unchanged when the text is no date.</summary>
    Public Sub ConvertDateTimeStringAndAssign(ByVal sdt As String, ByRef dt As DateTime)
        ' Parses with InvariantCulture and no styles. A failed TryParse writes DateTime.MinValue
        ' into dt through the ByRef argument.
        DateTime.TryParse(sdt, CultureInfo.InvariantCulture, DateTimeStyles.None, dt)
    End Sub

    Public Function ToStandardDateString(ByVal dt As Date) As String
        ' "s" is the sortable pattern yyyy-MM-ddTHH:mm:ss with no offset, and it is the same in
        ' every culture.
        Return dt.ToString("s", CultureInfo.InvariantCulture)
    End Function

#Region " JIDs "
    Public Function CreateJID(ByVal uKey As String, ByVal resource As String) As Jid
        ' The resource gets its leading / only when it is non-empty, so CreateJID(uKey) yields a
        ' bare JID.
        If (String.IsNullOrEmpty(resource) = False) Then
            resource = "/" & resource
        End If

        If uKey.Contains("@") Then
            ' For example, ("12@srv", "home") gives 12@srv/home.
            Return New Jid(uKey & resource)
        Else
            Return New Jid(String.Format("{0}@{1}{2}", uKey, " ", resource))
        End If
    End Function

    Public Function CreateJID(ByVal uKey As String) As Jid
        Return CreateJID(uKey, "")
    End Function

    Public Function CreateJID(ByVal uID As String, ByVal serverId As String, ByVal resource As String) As jid
        ' This overload always passes a key containing @, so the two-argument overload takes its
        ' first branch.
        Return CreateJID(String.Format("{0}@{1}", uID, serverId), resource)
    End Function
#End Region

End Module

Module Constants
    Public LOCAL_IP_ADDRESS As String
    ''' <summary>
    ''' The ports are Public fields rather than Const, so they can be reassigned at run time.
    ''' </summary>
    Public PEER_SERVER_PORT As Integer = 15222
    Public PEER_FILE_SERVER_PORT As Integer = 15223

    'Server
    Public Const SERVER_BUFFER_SEND_SIZE As Integer = 1024
    ''' <summary>
    ''' SERVER_BUFFER_SEND_SIZE sizes FileSocket's handshake buffer and caps each send chunk. This
    ''' constant sizes each data-phase receive.
    ''' </summary>
    Public Const SERVER_BUFFER_REC_SIZE As Integer = 1024

    Public Const UNAUTHENTICATED_TIMEOUT As Long = 300000
    Public Const GROUPFILE As String = "groupfile." 'Default name to assign to a Groups XML File on HDD

    Public Const EOM As String = ";" 'Delimeter sent after each Message Protocol
    Public Const LF As String = ControlChars.Lf 'Delimeter within the Message Protocol
    Public Const FSEP As String = "|"
End Module
