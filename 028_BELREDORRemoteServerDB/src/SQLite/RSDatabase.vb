Imports System.Data.SQLite
Imports System.Data.SqlClient
Namespace SQLite

''' <summary>
''' Wraps one SQLite database file. Every query method opens its own connection from the stored
''' connection string, runs the query through SQLiteHelper and closes it, so no connection is shared
''' between calls.
''' </summary>
Public Class RSDatabase
    Private _connectionString As String
    Friend ReadOnly Property ConnectionString As String
        Get
            Return _connectionString
        End Get
    End Property


    Private ReadOnly _lock As New Object

    Sub New(dbPath As String)
        ' The connection string must be set before Init, which opens a connection with it and then
        ' hands this instance to SQLiteManager.
        _connectionString = SQLiteConnectionString(dbPath)
        Init()
    End Sub

    Private Function SQLiteConnectionString(dbPath As String) As String
        ' With only DataSource set, the builder yields text of the form 'Data Source=<path>',
        ' which SQLiteConnection accepts.
        Dim sb As New SqlConnectionStringBuilder
        sb.DataSource = dbPath
        Return sb.ToString
    End Function

    Private Sub Init()
        TestConnection()
        Dim ModManager As New SQLiteManager
        ' Runs once per construction, after the connection test, and passes this instance to
        ' ExecuteSqlChanges.
        ModManager.ExecuteSqlChanges(Me)
    End Sub

    ''' <summary>
    ''' Opens and closes a connection once; any exception during open yields False instead of
    ''' propagating.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Try
            Using conn As New SQLiteConnection(_connectionString)
                conn.Open()
                conn.Close()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function Execute(query As String) As Boolean
        ' Uses a new connection for each call, and the Using blocks dispose the connection and
        ' command even when the helper throws. Exceptions reach the caller, so the return value is
        ' only ever True.
        Using conn As New SQLiteConnection(_connectionString)
            Using cmd As New SQLiteCommand
                cmd.Connection = conn
                conn.Open()
                Dim tool As New SQLiteHelper(cmd)
                tool.Execute(query)
                conn.Close()
                Return True
            End Using
        End Using
    End Function

    Public Function [Select](query As String) As DataTable
        ' Stays Nothing only if the helper's Select returns Nothing; GetSettingValue checks for
        ' that case.
        Dim dt As DataTable = Nothing
        Using conn As New SQLiteConnection(_connectionString)
            Using cmd As New SQLiteCommand
                conn.Open()
                cmd.Connection = conn

                Dim tool As New SQLiteHelper(cmd)
                Try
                    dt = tool.Select(query)
                Catch ex As Exception
                    Throw
                End Try
                conn.Close()
            End Using
        End Using
        Return dt
    End Function

    Public Function ExecuteScalar(query As String, t As DataType) As Object
        Dim obj As Object = Nothing
        Using conn As New SQLiteConnection(_connectionString)
            Using cmd As New SQLiteCommand
                conn.Open()
                cmd.Connection = conn

                Dim tool As New SQLiteHelper(cmd)

                ' Picks the helper's generic ExecuteScalar type from t. For example,
                ' DataType.integer returns a boxed Integer that callers compare with 0, and a t
                ' outside these five cases leaves obj as Nothing.
                Select Case t
                    Case DataType.text
                        obj = tool.ExecuteScalar(Of String)(query)

                    Case DataType.integer
                        obj = tool.ExecuteScalar(Of Integer)(query)

                    Case DataType.datetime
                        obj = tool.ExecuteScalar(Of Date)(query)

                    Case DataType.dec
                        obj = tool.ExecuteScalar(Of Decimal)(query)

                    Case DataType.blob
                        obj = tool.ExecuteScalar(Of Byte())(query)
                End Select

                conn.Close()
            End Using
        End Using
        Return obj
    End Function

    ''' <summary>
    ''' Doubles each single quote so text can sit inside a '...' SQL literal: it's becomes it''s.
    ''' Callers below escape string inputs this way before String.Format, while Long ids are
    ''' formatted directly. An exception yields an empty string.
    ''' </summary>
    Public Function ToSQL(message As String) As String
        Try
            Return Replace(message, "'", "''")
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class

''' <summary>
''' Key/value store in table om_remoteserver_settings, reached through DDB.
''' </summary>
Public Class RSSettings
    Public Sub AddSetting(type As String, value As String)
        value = DDB.ToSQL(value)
        type = DDB.ToSQL(type)
        Dim query As String = String.Format("select count(*) from om_remoteserver_settings where type='{0}'", type)
        ' Upsert: counts rows for the escaped type, inserts when there are none, and otherwise
        ' overwrites value on every row with that type.
        If DDB.ExecuteScalar(query, DataType.integer) = 0 Then
            query = String.Format("INSERT INTO om_remoteserver_settings (type, value) VALUES  ('{0}','{1}') ", type, value)
        Else
            query = String.Format("update om_remoteserver_settings set value='{0}' where type='{1}'", value, type)
        End If
        DDB.Execute(query)
    End Sub

    Public Sub DeleteSetting(type As String)
        Dim query As String = String.Format("DELETE FROM om_remoteserver_settings where type='{0}'", DDB.ToSQL(type))
        DDB.Execute(query)
    End Sub

    Public Function GetSettingValue(type As String) As String
        ' Delegates with an empty default; a one-argument call binds here rather than to the
        ' Optional overload.
        Return GetSettingValue(type, "")
    End Function

    Public Function GetSettingValue(type As String, Optional defaultValue As String = "") As String
        Dim query As String = String.Format("select * from om_remoteserver_settings where type='{0}'", DDB.ToSQL(type))
        Dim rTable As DataTable = DDB.Select(query)
        ' Returns the value column of the first matching row; with no row, or a Nothing table, the
        ' caller's default comes back.
        If rTable IsNot Nothing AndAlso rTable.Rows.Count > 0 Then
            Return rTable.Rows(0).Item("value")
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetServerSettings() As DeskServerSettings
        Return New DeskServerSettings
    End Function

End Class

''' <summary>
''' VALUE equals the column name that GetSettingValue reads, and the other two equal column names in
''' om_remoteserver.
''' </summary>
Public Class RSSettingsType
    Public Const VALUE As String = "value"
    Public Const IDENTIFICATION_NAME As String = "identification_name"
    Public Const ACCESS_KEY As String = "access_key"
End Class

Public Class DeskServerSettings
    Public Property Server_IP As String

    Public Property Server_Port As String
End Class

Public Class RSServer
    Public Function GetServer(serverID As Long) As RSServerArgs
        ' serverID is a Long, so it goes into the SQL unquoted and needs no escaping.
        Dim sql As String = String.Format("select * from om_remoteserver where remoteserver_id={0}", serverID)
        Return AssignArg(DDB.Select(sql))
    End Function

    Public Function GetServer(serverIP As String, accessKey As String) As RSServerArgs
        ' A row matching either the IP or the access key qualifies, and AssignArg keeps only the
        ' first row returned.
        Dim sql As String = String.Format("select * from om_remoteserver where server_ip='{0}' or access_key='{1}'", DDB.ToSQL(serverIP), DDB.ToSQL(accessKey))
        Return AssignArg(DDB.Select(sql))
    End Function

    Public Function GetServerByAccessKey(accessKey As String) As RSServerArgs
        Dim sql As String = String.Format("select * from om_remoteserver where access_key='{0}'", DDB.ToSQL(accessKey))
        Return AssignArg(DDB.Select(sql))
    End Function

    Public Function GetServers() As List(Of RSServerArgs)
        Dim sql As String = "select * from om_remoteserver"
        Return AssignArgList(DDB.Select(sql))
    End Function

    Public Function GetServerList() As DataTable
        Dim sql As String = "select * from om_remoteserver"
        Return DDB.Select(sql)
    End Function

    Private Function AssignArg(dt As DataTable) As RSServerArgs
        ' Maps the first row, or returns Nothing when the table has no rows.
        Return dt.AsEnumerable.Select(Function(r) AssignArg(r)).FirstOrDefault
    End Function

    Private Function AssignArg(r As DataRow) As RSServerArgs
        Dim args As New RSServerArgs
        args.RemoteServerID = r.Item(RSServerProperty.RemoteServerID)
        args.ServerIP = r.Item(RSServerProperty.ServerIP)
        args.IdentificationName = r.Item(RSServerProperty.IdentificationName)
        args.AccessKey = r.Item(RSServerProperty.AccessKey)
        ' is_owner and is_new are read by literal column name because RSServerProperty has no
        ' constants for them, and the values convert implicitly into the Boolean? fields.
        args.IsOwner = r.Item("is_owner")
        args.IsNew = r.Item("is_new")
        args.ErrorMessage = r.Item(RSServerProperty.ErrorMessage)
        Return args
    End Function

    Private Function AssignArgList(dt As DataTable) As List(Of RSServerArgs)
        Return dt.AsEnumerable.Select(Function(r) AssignArg(r)).ToList
    End Function

    Public Function AddServer(serverID As Long, serverIP As String, identificationName As String, accessKey As String, isOwner As Boolean, isNew As Boolean) As Long
        ' Stores an empty error message and also updates server_ip when the row already exists.
        Return AddServer(serverID, serverIP, identificationName, accessKey, isOwner, isNew, "", True)
    End Function

    Public Function AddServer(rsArgs As RSServerArgs) As Long
        ' Reads IsOwner and IsNew through .Value, which throws if either was set to Nothing, and
        ' leaves server_ip unchanged for an existing row.
        Return AddServer(rsArgs.RemoteServerID, rsArgs.ServerIP, rsArgs.IdentificationName, rsArgs.AccessKey, rsArgs.IsOwner.Value, rsArgs.IsNew.Value, "", False)
    End Function

    Public Function AddServer(serverID As Long, serverIP As String, identificationName As String, accessKey As String, isOwner As Boolean, isNew As Boolean, errorMessage As String, Optional updateServerIP As Boolean = False) As Long
        ' Each string is escaped first and then cut to 100 characters; errorMessage is escaped but
        ' not cut.
        serverIP = Left(DDB.ToSQL(serverIP), 100)
        identificationName = Left(DDB.ToSQL(identificationName), 100)
        accessKey = Left(DDB.ToSQL(accessKey), 100)

        errorMessage = DDB.ToSQL(errorMessage)

        Dim is_new As Boolean
        Dim query As String = String.Format("select count(*) from om_remoteserver where remoteserver_id={0}", serverID)
        ' No row with serverID means insert. The insert omits remoteserver_id, so the database
        ' assigns it, and it writes is_owner and is_new, which the update branch leaves untouched.
        If DDB.ExecuteScalar(query, DataType.integer) = 0 Then
            is_new = True
            query = String.Format("INSERT INTO om_remoteserver (server_ip, identification_name, access_key, is_owner, is_new, error_message) VALUES  ('{0}','{1}','{2}',{3},{4},'{5}') ", serverIP, identificationName, accessKey, CBit(isOwner), CBit(isNew), errorMessage)
        Else
            Dim serverIP_SQL As String = String.Empty
            If updateServerIP Then serverIP_SQL = String.Format(",server_ip='{0}'", serverIP)
            ' {4} is either empty or ',server_ip=...', so with updateServerIP False the IP column
            ' keeps its stored value; serverID 3 changes only the row with remoteserver_id=3.
            query = String.Format("update om_remoteserver set identification_name='{1}', access_key='{2}', error_message='{3}' {4} where remoteserver_id={0}", serverID, identificationName, accessKey, errorMessage, serverIP_SQL)
        End If
        DDB.Execute(query)
        If is_new Then
            query = String.Format("select max(remoteserver_id) from om_remoteserver")
            ' For an insert, the caller's serverID is replaced by the highest remoteserver_id read
            ' right after it, which is returned as the new row's id. For an update, the given
            ' serverID comes back unchanged.
            serverID = DDB.ExecuteScalar(query, DataType.integer)
        End If
        Return serverID
    End Function

    Public Sub UpdateErrorMessage(serverID As Long, errorMessage As String)
        errorMessage = DDB.ToSQL(errorMessage)
        Dim query As String = String.Format("update om_remoteserver set error_message='{1}' where remoteserver_id={0}", serverID, errorMessage)
        DDB.Execute(query)
    End Sub

    Public Sub UpdateErrorMessageByAccessKey(accessKey As String, errorMessage As String)
        errorMessage = DDB.ToSQL(errorMessage)
        ' Updates every row with that access key, not just one.
        Dim query As String = String.Format("update om_remoteserver set error_message='{1}' where access_key='{0}'", DDB.ToSQL(accessKey), errorMessage)
        DDB.Execute(query)
    End Sub

    Public Sub UpdateIsNew(serverID As Long, isNew As Boolean)
        Dim query As String = String.Format("update om_remoteserver set is_new={1} where remoteserver_id={0}", serverID, CBit(isNew))
        DDB.Execute(query)
    End Sub

    Public Sub DeleteServer(serverID As Long)
        Dim query As String = String.Format("DELETE FROM om_remoteserver where remoteserver_id={0};", serverID)
        ' Both deletes go out in one Execute call, removing the server row and its
        ' om_remoteserver_user rows.
        query &= String.Format("DELETE FROM om_remoteserver_user where remoteserver_id={0};", serverID)
        DDB.Execute(query)
    End Sub

    Public Function CheckNewServerAvailable() As Boolean
        Dim count As Integer
        ' True when any row has is_new=1.
        Dim query As String = "select count(*) FROM om_remoteserver where is_new=1"
        count = DDB.ExecuteScalar(query, DataType.integer)
        Return count > 0
    End Function

End Class

Public Class RSServerArgs
    Public RemoteServerID As Long
    Public ServerIP As String
    Public IdentificationName As String
    Public AccessKey As String
    ''' <summary>
    ''' Nullable flags that default to False; AddServer(RSServerArgs) reads them through .Value.
    ''' </summary>
    Public IsOwner As Boolean? = False
    Public IsNew As Boolean? = False
    Public ErrorMessage As String
End Class

Public Class RSServerProperty
    ''' <summary>
    ''' Column names of om_remoteserver that AssignArg uses when reading rows.
    ''' </summary>
    Public Const RemoteServerID As String = "remoteserver_id"
    Public Const ServerIP As String = "server_ip"
    Public Const IdentificationName As String = "identification_name"
    Public Const AccessKey As String = "access_key"
    Public Const ErrorMessage As String = "error_message"
End Class

End Namespace
