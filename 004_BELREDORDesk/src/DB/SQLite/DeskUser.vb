Imports BELREDOR.Desk.DB
Imports BELREDOR.Packet

Namespace DB.SQLite
    ''' <summary>
    ''' Reads and writes om_desk_user through DDB. Numeric IDs are formatted straight into the SQL,
    ''' while string values first pass through DbCommon.ToSQL.
    ''' </summary>
    Public Class DeskUser

        Public Function GetUserByOMUserID(ByVal userID As Long) As DataTable
            Dim sql As String

            sql = String.Format("select * from om_desk_user where om_user_id={0}", userID)

            Dim t As DataTable = DDB.[Select](sql)
            Return t
        End Function

        Public Function GetUser(ByVal userID As Long) As DataTable
            Dim sql As String

            sql = String.Format("select * from om_desk_user where user_id={0}", userID)

            Dim t As DataTable = DDB.[Select](sql)
            Return t
        End Function

        ''' <summary>
        ''' Returns four columns and leaves out last_message_date.
        ''' </summary>
        Public Function GetUserList() As DataTable
            Dim sql As String

            sql = "select om_user_id, username, password, error_message from om_desk_user"

            Dim t As DataTable = DDB.[Select](sql)
            Return t
        End Function

        ''' <summary>
        ''' Passes "" as the error message, so on an existing user the update branch clears
        ''' error_message.
        ''' </summary>
        Public Sub AddUser(ByVal omUserID As Long, ByVal username As String, ByVal password As String)
            AddUser(omUserID, username, password, "")
        End Sub

        ''' <summary>
        ''' Upsert keyed by om_user_id. A new row is stamped with the current time in
        ''' last_message_date through DbCommon.ConvertDate. An existing row gets new username,
        ''' password and error_message values, and its last_message_date is left unchanged.
        ''' </summary>
        Public Sub AddUser(ByVal omUserID As Long, ByVal username As String, ByVal password As String, errorMessage As String)
            Dim sql As String

            username = DbCommon.ToSQL(username)
            password = DbCommon.ToSQL(password)
            errorMessage = DbCommon.ToSQL(errorMessage)

            sql = String.Format("select count(*) from om_desk_user where om_user_id={0}", omUserID)

            If DDB.ExecuteScalar(sql, DataType.integer) = 0 Then
                sql = String.Format("INSERT INTO om_desk_user (om_user_id,username, password, error_message, last_message_date) VALUES  ({0},'{1}','{2}', '{3}', '{4}') ", omUserID, username, password, errorMessage, DbCommon.ConvertDate(Now))
            Else
                sql = String.Format("update om_desk_user set username='{0}', password='{1}', error_message='{2}' where om_user_id={3} ", username, password, errorMessage, omUserID)
            End If

            DDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Changes only error_message; if no row has that om_user_id, nothing is affected.
        ''' </summary>
        Public Sub UpdateErrorMessage(ByVal omUserID As Long, ByVal errorMessage As String)
            errorMessage = DbCommon.ToSQL(errorMessage)

            Dim sql As String = String.Format("update om_desk_user set error_message='{0}' where om_user_id={1} ", errorMessage, omUserID)
            DDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Stamps last_message_date with the current time, formatted by DbCommon.ConvertDate like
        ''' the insert in AddUser.
        ''' </summary>
        Public Sub UpdateMessageDate(ByVal omUserID As Long)
            Dim sql As String = String.Format("update om_desk_user set last_message_date='{0}' where om_user_id={1} ", DbCommon.ConvertDate(Now), omUserID)
            DDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' True when at least one row carries this om_user_id; duplicate rows still give True.
        ''' </summary>
        Public Function CheckUserExistsByOMUserID(ByVal omUserID As Long) As Boolean
            Dim sql As String = String.Format("select count(*) FROM om_desk_user where om_user_id={0} ", omUserID)

            Return DDB.ExecuteScalar(sql, DataType.integer) > 0
        End Function

        Public Sub DeleteUsserByOMUserID(ByVal omUserID As Long)
            Dim sql As String = String.Format("DELETE FROM om_desk_user where om_user_id={0} ", omUserID)

            DDB.Execute(sql)
        End Sub

        ''' <summary>
        ''' Keeps only the listed users and deletes all others; the IDs {5,7} produce "not in
        ''' (5,7)".
        ''' </summary>
        Public Sub DeleteUsserByOMUserID(ByVal oumUsers As Long())
            Dim sql As String = String.Format("DELETE FROM om_desk_user where om_user_id not in ({0})", String.Join(",", oumUsers))

            DDB.Execute(sql)
        End Sub


        ''' <summary>
        ''' Removes every row in om_desk_user.
        ''' </summary>
        Public Sub DeleteUsser()
            Dim sql As String = "DELETE FROM om_desk_user"

            DDB.Execute(sql)
        End Sub
    End Class

    ''' <summary>
    ''' Column names of om_desk_user, matching those selected in GetUserList.
    ''' </summary>
    Public Class DeskUserProperty
        Public Const OMUserID As String = "om_user_id"
        Public Const Username As String = "username"
        Public Const Password As String = "password"
        Public Const ErrorMessage As String = "error_message"
    End Class

End Namespace
