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
        Return String.Format("{0}@{1}", userid, serverKey)
    End Function

    Public Function UserID(ByVal data As String) As Long
        Dim IntValue As Long = 0
        Long.TryParse(data.Split("@"c)(0), IntValue)
        Return IntValue
    End Function

    Public Function SUserID(ByVal data As String) As String
        Dim v As String = data.Split("@"c)(0)
        If String.IsNullOrEmpty(v) Then v = "0"
        Return v
    End Function
#End Region

    Public Function ToStandardDateString(ByVal dt As Date) As String
        Return dt.ToString("s", CultureInfo.InvariantCulture)
    End Function

#Region " JIDs "
    Public Function CreateJID(ByVal uKey As String, ByVal resource As String) As Jid
        If (String.IsNullOrEmpty(resource) = False) Then
            resource = "/" & resource
        End If

        If uKey.Contains("@") Then
            Return New Jid(uKey & resource)
        Else
            Return New Jid(String.Format("{0}@{1}{2}", uKey, " ", resource))
        End If
    End Function

    Public Function CreateJID(ByVal uKey As String) As Jid
        Return CreateJID(uKey, "")
    End Function

    Public Function CreateJID(ByVal uID As String, ByVal serverId As String, ByVal resource As String) As jid
        Return CreateJID(String.Format("{0}@{1}", uID, serverId), resource)
    End Function
#End Region

End Module

Friend Class AnonymousConnections

    Private Shared _anonymousConnections As SafeDictionary(Of Integer, OMConnection)
    Private Shared _anonymousConnectionId As Integer

    Public Shared Sub Init()
        _anonymousConnectionId = 0
        _anonymousConnections = New SafeDictionary(Of Integer, OMConnection)()
    End Sub

    Public Shared Sub Add(ByVal c As OMConnection)
        Try
            Interlocked.CompareExchange(_anonymousConnectionId, 0, 35000)
            c.AnonymousConnectionId = Interlocked.Increment(_anonymousConnectionId)
            _anonymousConnections.Add(c.AnonymousConnectionId, c)
        Catch ex As Exception
            LogData("*** Error in Add AnonymousConnections: " & ex.Message)
        End Try
    End Sub

    Public Shared Function Item(ByVal anonymousConnectionId As Long) As OMConnection
        Return _anonymousConnections(CInt(anonymousConnectionId))
    End Function

    Public Shared Sub Remove(ByVal anonymousConnectionId As Long)
        If anonymousConnectionId <> 0 AndAlso _anonymousConnections.ContainsKey(CInt(anonymousConnectionId)) Then
            _anonymousConnections.Remove(CInt(anonymousConnectionId))
        End If
    End Sub

    Public Shared Function Count() As Integer
        Return _anonymousConnections.Count()
    End Function

    Public Shared Sub Dispose()
        Dim c As OMConnection = Nothing
        For Each c In _anonymousConnections.Copy()
            Try
                If c IsNot Nothing Then
                    c.CloseConnection()
                    c = Nothing
                End If
            Catch
            End Try
        Next
        _anonymousConnections.Clear()
    End Sub

End Class

Module Constants
    Public LOCAL_IP_ADDRESS As String
    Public PEER_SERVER_PORT As Integer = 15222
    Public PEER_FILE_SERVER_PORT As Integer = 15223

    'Server
    Public Const SERVER_BUFFER_SEND_SIZE As Integer = 1024
    Public Const SERVER_BUFFER_REC_SIZE As Integer = 1024

    Public Const UNAUTHENTICATED_TIMEOUT As Long = 300000
    Public Const GROUPFILE As String = "groupfile." 'Default name to assign to a Groups XML File on HDD

    Public Const EOM As String = ";" 'Delimeter sent after each Message Protocol
    Public Const LF As String = ControlChars.Lf 'Delimeter within the Message Protocol
    Public Const FSEP As String = "|"
End Module
