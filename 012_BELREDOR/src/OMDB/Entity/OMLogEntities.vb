' Defines the Entity Framework context for a SQLite log database holding group chats, group chat
' users, offline messages, offline read-message ids and starred messages. Each constructor hooks
' the connection's StateChange event so that every open switches the database to WAL journaling,
' and Dispose unhooks it. OnModelCreating takes column rules, keys and table names from the
' matching map classes. GetSqlChanges builds an ordered list of schema change descriptions: a
' CREATE TABLE for each table, ALTER TABLE entries for columns that older database files may lack,
' and data backfills. It also adds column additions for every table whose name starts with M,
' found by querying sqlite_master through a second context on the same connection string.
Imports System.Data.Entity
Imports System.ComponentModel.DataAnnotations.Schema
Imports BELREDOR.OMDB.Map
Imports BELREDOR.OMDB.Provider
Imports BELREDOR.OMDB.Model
Namespace OMDB.Entity
''' <summary>
''' Implements INewSQL through GetSqlChanges, so the type that maps the tables also describes how to
''' create or extend them.
''' </summary>
Public Class OMLogEntities
    Inherits DbContext
    Implements BELREDOR.OMDB.Provider.INewSQL, IDisposable

    Public Sub New()
        MyBase.New()
        AddHandler Database.Connection.StateChange, AddressOf ConnectionStateChange
    End Sub

    ''' <summary>
    ''' Passes the argument straight to DbContext, which accepts either a connection string or a
    ''' connection name. GetSqlChanges uses this overload to open a second context on the same
    ''' database.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
        AddHandler Database.Connection.StateChange, AddressOf ConnectionStateChange
    End Sub

#Region "table declartion"
    ''' <summary>
    ''' Entity Framework fills each DbSet property that has a public setter when the context is
    ''' constructed. These backing fields are therefore set before any query or Add call runs.
    ''' </summary>
    Public Property om_groupchat() As DbSet(Of om_groupchat)
        Get
            Return _om_groupchat
        End Get
        Set(ByVal value As DbSet(Of om_groupchat))
            _om_groupchat = value
        End Set
    End Property
    Private _om_groupchat As DbSet(Of om_groupchat)

    Public Property om_groupchat_user() As DbSet(Of om_groupchat_user)
        Get
            Return _om_groupchat_user
        End Get
        Set(ByVal value As DbSet(Of om_groupchat_user))
            _om_groupchat_user = value
        End Set
    End Property
    Private _om_groupchat_user As DbSet(Of om_groupchat_user)

    Public Property om_offline_message() As DbSet(Of om_offline_message)
        Get
            Return _om_offline_message
        End Get
        Set(ByVal value As DbSet(Of om_offline_message))
            _om_offline_message = value
        End Set
    End Property
    Private _om_offline_message As DbSet(Of om_offline_message)

    Public Property om_offline_read_message_ids() As DbSet(Of om_offline_read_message_ids)
        Get
            Return _om_offline_read_message_ids
        End Get
        Set(ByVal value As DbSet(Of om_offline_read_message_ids))
            _om_offline_read_message_ids = value
        End Set
    End Property
    Private _om_offline_read_message_ids As DbSet(Of om_offline_read_message_ids)

    Public Property om_starred_messages() As DbSet(Of om_starred_messages)
        Get
            Return _om_starred_messages
        End Get
        Set(ByVal value As DbSet(Of om_starred_messages))
            _om_starred_messages = value
        End Set
    End Property
    Private _om_starred_messages As DbSet(Of om_starred_messages)

#End Region

    ''' <summary>
    ''' Registers the five map classes, so only these five entity types belong to this context's
    ''' model. Removing IncludeMetadataConvention stops Entity Framework from adding its EdmMetadata
    ''' table for model-change checks.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        modelBuilder.Configurations.Add(Activator.CreateInstance(GetType(om_groupchat_map)))
        modelBuilder.Configurations.Add(Activator.CreateInstance(GetType(om_groupchat_user_map)))
        modelBuilder.Configurations.Add(Activator.CreateInstance(GetType(om_offline_message_map)))
        modelBuilder.Configurations.Add(Activator.CreateInstance(GetType(om_offline_read_message_ids_map)))
        modelBuilder.Configurations.Add(Activator.CreateInstance(GetType(om_starred_messages_map)))
        modelBuilder.Conventions.Remove(Of Infrastructure.IncludeMetadataConvention)()
    End Sub
    Private Sub ConnectionStateChange(sender As Object, e As System.Data.StateChangeEventArgs)
        If e.CurrentState = ConnectionState.Open Then
            ' The command is created on the connection that has just opened and is disposed
            ' straight after, which leaves the connection open for Entity Framework's own work.
            Using command = Database.Connection.CreateCommand()
                command.CommandText = "PRAGMA journal_mode = WAL"
                command.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Each AddTo helper only forwards to DbSet.Add, which marks the entity as Added. Nothing is
    ''' written until SaveChanges is called on this context.
    ''' </summary>
    Sub AddToom_groupchat(ByVal om_groupchat As om_groupchat)
        Me.om_groupchat.Add(om_groupchat)
    End Sub
    Sub AddToom_groupchat_user(ByVal om_groupchat_user As om_groupchat_user)
        Me.om_groupchat_user.Add(om_groupchat_user)
    End Sub
    Sub AddToom_Offline_Message(ByVal om_Offline_Message As om_Offline_Message)
        Me.om_offline_message.Add(om_Offline_Message)
    End Sub
    Sub AddToom_offline_read_message_ids(ByVal om_offline_read_message_ids As om_offline_read_message_ids)
        Me.om_offline_read_message_ids.Add(om_offline_read_message_ids)
    End Sub
    Sub AddToom_starred_messages(ByVal om_starred_messages As om_starred_messages)
        Me.om_starred_messages.Add(om_starred_messages)
    End Sub

#Region "Data Base Changes"

    ''' <summary>
    ''' Builds the list of schema changes but does not run any of them. For each fixed table the
    ''' CREATE TABLE entry comes first, then the AddColumn entry pairing each later column with its
    ''' ALTER statement, then any data update. A caller that works through the list in order
    ''' therefore meets the table, then its columns, then the backfill.
    ''' </summary>
    Function GetSqlChanges() As List(Of BELREDOR.OMDB.Provider.NewSqlChanges) Implements INewSQL.GetSqlChanges
        Dim l = New List(Of NewSqlChanges)
        Dim uc As NewSqlChanges
        ' The CREATE statement already contains every column that the AddColumn entry below lists.
        ' A freshly created table and an extended old table therefore end up with the same column
        ' names.
        Dim sql = "CREATE TABLE [om_groupchat] (  groupchat_id Integer PRIMARY KEY AUTOINCREMENT Not NULL,  groupchat_key nvarchar(50), groupchat_new_key nvarchar(100), created_date Date,  is_notification Boolean, is_exit Boolean, is_rs_single_chat Boolean, remoteserver_id Integer,  title nvarchar(100) );"
        l.Add(New NewSqlChanges With {.TableName = "om_groupchat", .Sql = sql, .SqlType = SQLType.CreateTable})
        uc = New NewSqlChanges
        uc.TableName = "om_groupchat"
        uc.SqlType = SQLType.AddColumn
        uc.AddColumn("is_notification", "ALTER TABLE om_groupchat add is_notification Boolean")
        uc.AddColumn("is_exit", "ALTER TABLE om_groupchat add is_exit Boolean")
        uc.AddColumn("is_rs_single_chat", "ALTER TABLE om_groupchat add is_rs_single_chat Boolean")
        uc.AddColumn("remoteserver_id", "ALTER TABLE om_groupchat add remoteserver_id Integer")
        uc.AddColumn("groupchat_new_key", "ALTER TABLE om_groupchat add groupchat_new_key NVARCHAR(100)")
        uc.AddColumn("title", "ALTER TABLE om_groupchat add title NVARCHAR(100)")
        l.Add(uc)
        uc = New NewSqlChanges
        uc.TableName = "om_groupchat"
        uc.SqlType = SQLType.Update
        ' Copies the old key into groupchat_new_key only for rows where that column is still null.
        ' For example, a row with groupchat_key k1 and no new key ends with both columns set to
        ' k1, while rows that already have a new key are left alone. This entry sits after the
        ' AddColumn entry because it reads groupchat_new_key.
        uc.UpdateQueries.Append("update om_groupchat set groupchat_new_key=groupchat_key where groupchat_new_key is null;")
        l.Add(uc)
        '**********************************************
        sql = "CREATE TABLE [om_groupchat_user] ( [groupchat_user_id] Integer PRIMARY KEY AUTOINCREMENT Not NULL,  [groupchat_key] NVARCHAR(50),  [groupchat_new_key] nvarchar(100), [display_name] NVARCHAR(50),  [created_date] Date,  [am_owner] Integer  );"
        l.Add(New NewSqlChanges With {.TableName = "om_groupchat_user", .Sql = sql, .SqlType = SQLType.CreateTable})
        uc = New NewSqlChanges
        uc.TableName = "om_groupchat_user"
        uc.SqlType = SQLType.AddColumn
        uc.AddColumn("groupchat_new_key", "ALTER TABLE om_groupchat_user add groupchat_new_key NVARCHAR(100)")
        uc.AddColumn("am_owner", "ALTER TABLE om_groupchat_user add am_owner Boolean")
        l.Add(uc)
        uc = New NewSqlChanges
        uc.TableName = "om_groupchat_user"
        uc.SqlType = SQLType.Update
        ' Same backfill for group chat users, again listed after the column that it fills is
        ' added.
        uc.UpdateQueries.Append("update om_groupchat_user set groupchat_new_key=groupchat_key where groupchat_new_key is null;")
        l.Add(uc)
        '**********************************************
        sql = "CREATE TABLE [om_offline_message] ( [createdtime] DATETIME,  [fromid] Integer,  [userid] Integer,  [pluginid] Integer,  [fromname] NTEXT,  [toname] NTEXT,  [ccusers] NTEXT,  [messageid] NVARCHAR(100),  [format] NVARCHAR(100),  [message] NTEXT,  [subject] NTEXT,  [priority] NTEXT,  [readusers] NTEXT,  [isunread] Boolean,  [isedit] Boolean,  [isannouncement] Boolean, [mtype] Boolean,  [ismail] Boolean,  [isfile] Boolean,  [filesattached] NTEXT,  [filename] NTEXT,  [filepath] NTEXT,  [filesize] NVARCHAR(20),  [autoclose] NVARCHAR(20),  [filemode] NVARCHAR(50),  [sid] NVARCHAR(100),  [plugin] String,  [serverkey] String,  [ischatroom] Boolean,  [isretryfile] Boolean,  [reply_message_id] NVARCHAR(50),  [is_acknowledgement] Boolean,  [is_react_message] Boolean,  [action_type] NVARCHAR(25)  );"
        ' Unlike the other four tables, the offline message table declares no primary key in this
        ' statement.
        l.Add(New NewSqlChanges With {.TableName = "om_offline_message", .Sql = sql, .SqlType = SQLType.CreateTable})
        uc = New NewSqlChanges
        uc.TableName = "om_offline_message"
        uc.SqlType = SQLType.AddColumn
        uc.AddColumn("isedit", "ALTER TABLE om_offline_message add isedit Boolean")
        uc.AddColumn("fromid", "ALTER TABLE om_offline_message add fromid Integer")
        uc.AddColumn("plugin", "ALTER TABLE om_offline_message add plugin String")
        uc.AddColumn("serverkey", "ALTER TABLE om_offline_message add serverkey String")
        uc.AddColumn("ischatroom", "ALTER TABLE om_offline_message add ischatroom Boolean")
        uc.AddColumn("sid", "ALTER TABLE om_offline_message add sid NVARCHAR(100)")
        uc.AddColumn("isretryfile", "ALTER TABLE om_offline_message add isretryfile Boolean")
        uc.AddColumn("reply_message_id", "ALTER TABLE om_offline_message add reply_message_id NVARCHAR(50)")
        uc.AddColumn("is_acknowledgement", "ALTER TABLE om_offline_message add is_acknowledgement Boolean")
        uc.AddColumn("is_react_message", "ALTER TABLE om_offline_message add is_react_message Boolean")
        uc.AddColumn("action_type", "ALTER TABLE om_offline_message add action_type NVARCHAR(25)")
        l.Add(uc)
        '**********************************************
        sql = "CREATE TABLE [om_offline_read_message_ids] (  read_message_id Integer PRIMARY KEY AUTOINCREMENT Not NULL,  user_id Integer,  message_id NVARCHAR(50), message_read_date DATETIME,  table_name NVARCHAR(50),  is_acknowledge Boolean NULL,  is_acknowledged Boolean NULL,  groupchat_key NVARCHAR(50),  is_chatroom Boolean NULL, type NVARCHAR(50)  );"
        ' is_acknowledge, is_acknowledged and is_chatroom are declared nullable both in this
        ' CREATE statement and in their ALTER statements below.
        l.Add(New NewSqlChanges With {.TableName = "om_offline_read_message_ids", .Sql = sql, .SqlType = SQLType.CreateTable})
        uc = New NewSqlChanges
        uc.TableName = "om_offline_read_message_ids"
        uc.SqlType = SQLType.AddColumn
        uc.AddColumn("is_acknowledge", "ALTER TABLE om_offline_read_message_ids add is_acknowledge Boolean NULL")
        uc.AddColumn("is_acknowledged", "ALTER TABLE om_offline_read_message_ids add is_acknowledged Boolean NULL")
        uc.AddColumn("groupchat_key", "ALTER TABLE om_offline_read_message_ids add groupchat_key  NVARCHAR(50)")
        uc.AddColumn("is_chatroom", "ALTER TABLE om_offline_read_message_ids add is_chatroom Boolean NULL")
        uc.AddColumn("type", "ALTER TABLE om_offline_read_message_ids add type NVARCHAR(50)")
        l.Add(uc)
        '**********************************************
        sql = "CREATE TABLE [om_starred_messages] ( [log_id] Integer PRIMARY KEY AUTOINCREMENT Not NULL,  [created_time] DATETIME,  [user_id] Integer,  [type] Char(1),  [message_id] NVARCHAR(50),  [message] NTEXT,  [is_file] Boolean,  [file_name] NTEXT,  [file_path] NTEXT,  [is_groupchat] Boolean,  [is_chatroom] Boolean,  [groupchat_key] NVARCHAR(50),  [updated_time] DATETIME,  [from_name] NTEXT,  [is_offline] Boolean );"
        l.Add(New NewSqlChanges With {.TableName = "om_starred_messages", .Sql = sql, .SqlType = SQLType.CreateTable})
        ' Starred messages use one entry per column, with ColumnName and Sql set directly, rather
        ' than one AddColumn entry that collects several columns.
        l.Add(New NewSqlChanges With {.TableName = "om_starred_messages", .ColumnName = "from_name", .Sql = "ALTER TABLE om_starred_messages add from_name NTEXT", .SqlType = SQLType.AddColumn})
        l.Add(New NewSqlChanges With {.TableName = "om_starred_messages", .ColumnName = "is_offline", .Sql = "ALTER TABLE om_starred_messages add is_offline Boolean", .SqlType = SQLType.AddColumn})

        'updating column for monthtable
        Using omLog = New OMLogEntities(Database.Connection.ConnectionString)
            Dim monthTables = omLog.Database.SqlQuery(Of BELREDOR.OMDB.DTO.TableLog)(String.Format("Select name As MonthTableName FROM sqlite_master WHERE type='table' AND name LIKE 'M%' ORDER BY name")).ToList()
            ' Each table found gets one AddColumn entry. For a table named MA, the entry gets
            ' TableName MA and statements such as ALTER TABLE MA add api_color NVARCHAR(20). With
            ' no matching tables the loop adds nothing, and the list ends with the starred message
            ' entries.
            For Each monthTable In monthTables
                uc = New NewSqlChanges
                uc.TableName = monthTable.MonthTableName
                uc.SqlType = SQLType.AddColumn
                uc.AddColumn("is_api_notify", String.Format("ALTER TABLE {0} add is_api_notify BOOLEAN", monthTable.MonthTableName))
                uc.AddColumn("is_api_notify", String.Format("ALTER TABLE {0} add is_api_notify BOOLEAN", monthTable.MonthTableName))
                uc.AddColumn("api_color", String.Format("ALTER TABLE {0} add api_color NVARCHAR(20)", monthTable.MonthTableName))
                uc.AddColumn("api_title", String.Format("ALTER TABLE {0} add api_title NVARCHAR(100)", monthTable.MonthTableName))
                uc.AddColumn("img_width", String.Format("ALTER TABLE {0} add img_width INTEGER", monthTable.MonthTableName))
                uc.AddColumn("img_height", String.Format("ALTER TABLE {0} add img_height INTEGER", monthTable.MonthTableName))
                uc.AddColumn("is_delivered", String.Format("ALTER TABLE {0} add is_delivered Boolean", monthTable.MonthTableName))
                uc.AddColumn("is_server_delivered", String.Format("ALTER TABLE {0} add is_server_delivered Boolean", monthTable.MonthTableName))
                uc.AddColumn("files_attached_path", String.Format("ALTER TABLE {0} add files_attached_path NTEXT", monthTable.MonthTableName))
                uc.AddColumn("min_file_name", String.Format("ALTER TABLE {0} add min_file_name TEXT", monthTable.MonthTableName))
                uc.AddColumn("is_groupchat_subject", String.Format("ALTER TABLE {0} add is_groupchat_subject Boolean", monthTable.MonthTableName))
                uc.AddColumn("is_rightside_notify", String.Format("ALTER TABLE {0} add is_rightside_notify Boolean", monthTable.MonthTableName))
                uc.AddColumn("message_read_date", String.Format("ALTER TABLE {0} add message_read_date DATETIME", monthTable.MonthTableName))
                uc.AddColumn("is_voicecall", String.Format("ALTER TABLE {0} add is_voicecall Boolean", monthTable.MonthTableName))
                uc.AddColumn("is_plugin_file", String.Format("ALTER TABLE {0} add is_plugin_file Boolean", monthTable.MonthTableName))
                uc.AddColumn("updated_date", String.Format("ALTER TABLE {0} add updated_date DATETIME", monthTable.MonthTableName))
                uc.AddColumn("msg_format", String.Format("ALTER TABLE {0} add msg_format NVARCHAR(250)", monthTable.MonthTableName))
                uc.AddColumn("reply_message_id", String.Format("ALTER TABLE {0} add reply_message_id NVARCHAR(50)", monthTable.MonthTableName))
                uc.AddColumn("is_peer", String.Format("ALTER TABLE {0} add is_peer Boolean", monthTable.MonthTableName))
                uc.AddColumn("is_acknowledgement", String.Format("ALTER TABLE {0} add is_acknowledgement Boolean", monthTable.MonthTableName))
                uc.AddColumn("is_acknowledged", String.Format("ALTER TABLE {0} add is_acknowledged Boolean", monthTable.MonthTableName))
                uc.AddColumn("acknowledged_users", String.Format("ALTER TABLE {0} add acknowledged_users TEXT", monthTable.MonthTableName))
                uc.AddColumn("file_description", String.Format("ALTER TABLE {0} add file_description TEXT", monthTable.MonthTableName))
                uc.AddColumn("readusers", String.Format("ALTER TABLE {0} add readusers TEXT", monthTable.MonthTableName))
                uc.AddColumn("is_viewed_acknowledge", String.Format("ALTER TABLE {0} add is_viewed_acknowledge Boolean", monthTable.MonthTableName))
                uc.AddColumn("is_html", String.Format("ALTER TABLE {0} add is_html Boolean", monthTable.MonthTableName))
                uc.AddColumn("seen_date", String.Format("ALTER TABLE {0} add seen_date DATETIME", monthTable.MonthTableName))
                uc.AddColumn("remoteserver_id", String.Format("ALTER TABLE {0} add remoteserver_id INTEGER", monthTable.MonthTableName))
                uc.AddColumn("reacted_users", String.Format("ALTER TABLE {0} add reacted_users TEXT", monthTable.MonthTableName))
                uc.AddColumn("is_multiple_ans", String.Format("ALTER TABLE {0} add is_multiple_ans Boolean", monthTable.MonthTableName))
                uc.AddColumn("voted_users", String.Format("ALTER TABLE {0} add voted_users TEXT", monthTable.MonthTableName))
                l.Add(uc)
            Next
        End Using

        ' The Using block disposes the nested context before the list is returned, so its
        ' connection does not outlive the call.
        Return l

    End Function

#End Region


#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call, so later calls skip both the handler removal and the base
    ''' dispose.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' The handler is removed before MyBase.Dispose, while the context and its connection are still
    ''' usable. Afterwards the connection no longer holds a reference back to this context.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
            RemoveHandler Database.Connection.StateChange, AddressOf ConnectionStateChange
            MyBase.Dispose(disposing)
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
