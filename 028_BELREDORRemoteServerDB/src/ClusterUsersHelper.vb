Imports System.Runtime.CompilerServices
Imports OM.Packet
Imports BELREDOR.Plugin

Public Class ClusterUsersHelper
    ''' <summary>
    ''' Shared cache read by both lookups; each treats Nothing or an empty list as "no match"
    ''' instead of throwing.
    ''' </summary>
    Public Shared _allClusterUsers As List(Of CluseterUserDetail)
    Public Shared Sub CollectClusterUsers()
        Try
            Dim dbUser As New BELREDOR.RemoteServer.DB.SQLite.RSUser
            Dim dt = dbUser.GetUserList()
            _allClusterUsers = New List(Of CluseterUserDetail)
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub
    ''' <summary>
    ''' True when any cached entry matches both serverIP and userID; an exception is logged and the
    ''' function falls through to its default, False.
    ''' </summary>
    Public Shared Function CheckServerUserExists(ByVal serverIP As String, ByVal userID As Long) As Boolean
        Try
            If _allClusterUsers Is Nothing OrElse _allClusterUsers.Count = 0 Then Return False
            Return _allClusterUsers.Where(Function(cu) cu.RemoteServerIP = serverIP And cu.ServerUserId = userID).Count > 0
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ServerUserId of the first entry matching both serverIP and username, or 0 when
    ''' nothing matches, the cache is empty, or an exception was logged.
    ''' </summary>
    Public Shared Function GetServerUserID(ByVal serverIP As String, ByVal username As String) As Long
        Try
            If _allClusterUsers Is Nothing OrElse _allClusterUsers.Count = 0 Then Return 0
            Return _allClusterUsers.Where(Function(cu) cu.RemoteServerIP = serverIP And cu.RemoteUserName = username).Select(Function(cu) cu.ServerUserId).FirstOrDefault
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function

End Class

Public Class CluseterUserDetail
    Public ServerUserId As Long
    Public RemoteServerIP As String
    Public RemoteUserName As String
End Class
