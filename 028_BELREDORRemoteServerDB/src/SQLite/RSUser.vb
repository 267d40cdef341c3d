' Written from its callers (RSChatModule, AddRemoteServer, ClusterUsersHelper): the users shared with a remote server.
Imports System.Data.SQLite
Namespace SQLite

    Public Class RSUser
        Private Const LIST_SQL As String = "SELECT u.remoteserver_id, u.om_user_id, '' AS om_user_name, CASE u.status WHEN 0 THEN '' ELSE CAST(u.status AS TEXT) END AS status_description, u.error_message, " &
            "s.server_ip, s.identification_name, u.om_user_id AS username, u.access_key AS password " &
            "FROM om_remoteserver_user u JOIN om_remoteserver s ON s.remoteserver_id = u.remoteserver_id"

        Public Function GetUserList() As DataTable
            Return Query(DDB, LIST_SQL)
        End Function

        Public Function GetUserList(serverID As Long) As DataTable
            Return Query(DDB, LIST_SQL & " WHERE u.remoteserver_id=@p0", serverID)
        End Function

        Public Function GetUsers(serverID As Long) As List(Of RSUserArgs)
            Return Query(DDB, "SELECT * FROM om_remoteserver_user WHERE remoteserver_id=@p0", serverID).AsEnumerable.Select(
                Function(r) New RSUserArgs With {.RemoteServerID = r("remoteserver_id"), .OMUserID = r("om_user_id"), .AccessKey = r("access_key"),
                                                 .IsActive = CBool(r("is_active")), .Status = r("status"), .ErrorMessage = r("error_message")}).ToList
        End Function

        ''' <summary>Replaces the users shared with the server by the given list.</summary>
        Public Sub AddUsers(serverID As Long, users As List(Of RSUserArgs))
            Execute(DDB, "DELETE FROM om_remoteserver_user WHERE remoteserver_id=@p0", serverID)
            For Each u In users
                Execute(DDB, "INSERT INTO om_remoteserver_user (remoteserver_id, om_user_id, access_key, is_active, status, error_message) VALUES (@p0,@p1,@p2,@p3,@p4,@p5)",
                        serverID, u.OMUserID, If(u.AccessKey, ""), Func.CBit(u.IsActive), CInt(u.Status), If(u.ErrorMessage, ""))
            Next
        End Sub

        Public Function CheckUserExistsByOMUserID(omUserID As Long) As Boolean
            Return CLng(Query(DDB, "SELECT count(*) FROM om_remoteserver_user WHERE om_user_id=@p0", omUserID).Rows(0)(0)) > 0
        End Function

        Public Function CheckUserExistsByIdentificationName(identificationName As String, omUserID As Long) As Boolean
            Return CLng(Query(DDB, "SELECT count(*) FROM om_remoteserver_user u JOIN om_remoteserver s ON s.remoteserver_id = u.remoteserver_id " &
                                   "WHERE s.identification_name=@p0 AND u.om_user_id=@p1", identificationName, omUserID).Rows(0)(0)) > 0
        End Function

        Friend Shared Function Query(db As RSDatabase, sql As String, ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using conn As New SQLiteConnection(db.ConnectionString), cmd As New SQLiteCommand(sql, conn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                conn.Open()
                Using a As New SQLiteDataAdapter(cmd)
                    a.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Private Shared Sub Execute(db As RSDatabase, sql As String, ParamArray values() As Object)
            Using conn As New SQLiteConnection(db.ConnectionString), cmd As New SQLiteCommand(sql, conn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class RSUserArgs
        Public RemoteServerID As Long
        Public OMUserID As Long
        Public AccessKey As String
        Public IsActive As Boolean
        Public Status As Packet.ItemInfo.StatusType
        Public ErrorMessage As String
    End Class

End Namespace
