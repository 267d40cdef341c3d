Imports System.Web.Script.Serialization
Imports BELREDOR.Client

''' <summary>
''' 018's shared state: the connection, paths and switches that Settings fills, and the small helpers
''' the transfer and log code call unqualified.
''' </summary>
Public Module ModCommon
    Public XMPPCON As XMPPClient
    Public FILE_SERVER_IP As String
    Public FILE_SERVER_PORT As Integer
    Public RECEIVED_PATH As String
    Public OM_DB_PATH As String
    Public OM_LOG_DB_PATH As String
    Public TEMP_PATH As String
    Public TEMP_APPDATA_PATH As String
    Public TEMP_DRIVE_PATH As String
    Public SERVER_VERSION As Version
    Public SAVE_FILE_ON_SERVER As Boolean
    Public SAVE_MONTHWISE As Boolean = True
    Public CHATLOG_SAVE As Boolean = True
    Public ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL As Boolean = True
    Public IS_DONOT_FILE_AUTO_DOWNLOAD As Boolean

    ''' <summary>
    ''' A newer server lets the sender go on after each block it writes, an older one after data it sends back
    ''' (FileTransfer.ConnectToServer). Newer means above 1.9.33, the version 012's Common names.
    ''' </summary>
    Public Function IsLatestServer() As Boolean
        Return OMDB.Common.Is_Above_1_9_33_Server(SERVER_VERSION)
    End Function

    ''' <summary>The number before the first "@": "42@srv/om" gives 42, anything else 0.</summary>
    Public Function UserID(ByVal data As String) As Long
        Dim result As Long
        Long.TryParse(data.Split("@"c)(0), result)
        Return result
    End Function

    Public Function IsPluginUser(ByVal data As String) As Boolean
        If data Is Nothing Then Return False
        Return data.Split("@"c)(0).StartsWith("T")
    End Function

    Public Function CBit(ByVal val As Boolean) As Integer
        Return ValvaTec.Func.CBit(val)
    End Function

    Public Function ToStandardDateString(ByVal dt As Date) As String
        Return dt.ToString("s", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function UTCFormatDate(ByVal dt As Date) As String
        Return Packet.util.Time.ISO_8601Date(dt)
    End Function

    Public Function UTCFormatDate(ByVal dt As String) As Date
        Return Packet.util.Time.ISO_8601Date(dt)
    End Function

    Public Function ObjectToJson(Of T)(ByVal obj As T) As String
        Return New JavaScriptSerializer().Serialize(obj)
    End Function

    Public Function JsonToObject(Of T)(ByVal json As String) As T
        Return New JavaScriptSerializer().Deserialize(Of T)(json)
    End Function

    ''' <summary>The attachments received with a message (their old and new names), or Nothing.</summary>
    Public Function GetMessageFiles(ByVal messageID As String) As List(Of MessageFileInfo)
        Dim mf As MessageFile = MessageFileCollection.GetMessageFile(messageID)
        Return If(mf Is Nothing, Nothing, mf.MessageFileInfoList)
    End Function

    ''' <summary>As GetMessageFiles; the message's entry is then dropped.</summary>
    Public Function DequeueMessageFiles(ByVal messageID As String) As List(Of MessageFileInfo)
        Dim files = GetMessageFiles(messageID)
        MessageFileCollection.Remove(messageID)
        Return files
    End Function
End Module
