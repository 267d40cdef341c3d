' Defines the Entity Framework context for the local SQLite database and also supplies the SQL
' used to create or upgrade that database's tables. Each DbSet property exposes one table, and the
' Map configurations registered when the model is built bind each model type to its columns. The
' AddTo… helpers only queue inserts until SaveChanges is called. Every time the underlying
' connection opens, a handler switches SQLite to write-ahead logging; both constructors attach
' that handler and disposal detaches it. GetSqlChanges returns an ordered list of CREATE TABLE,
' ALTER TABLE and backfill UPDATE statements, whose column lists must stay in step with the Map
' classes.
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports System.Data.Entity.Infrastructure
Imports BELREDOR.OMDB.Provider
Imports System.Xml.Linq

Namespace OMDB.Entity
''' <summary>
''' Acts both as the EF unit of work over the local tables and, through INewSQL, as the source of
''' the schema statements for those same tables. Schema work is therefore split between the Map
''' classes, which tell EF how to read and write rows, and the SQL text in GetSqlChanges, which
''' creates the tables that EF expects.
''' </summary>
Public Class OMEntities : Inherits DbContext : Implements INewSQL, IDisposable
#Region " Constructor "

    Public Sub New()
        AddHandler Me.Database.Connection.StateChange, AddressOf ConnectionStateChange
    End Sub

    ''' <summary>
    ''' The connection string is handed to the base DbContext unchanged. The same StateChange
    ''' handler is attached as in the parameterless constructor, so both construction paths give the
    ''' connection identical open-time behaviour.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
        AddHandler Me.Database.Connection.StateChange, AddressOf ConnectionStateChange
    End Sub

#End Region
#Region " Property "

    ''' <summary>
    ''' DbContext fills these auto-properties with live sets when it is constructed, so they are
    ''' never Nothing on a new context. Each property name matches a table name used in
    ''' GetSqlChanges.
    ''' </summary>
    Public Property om_user_master() As DbSet(Of Model.om_user_master)
    Public Property om_user_photo() As DbSet(Of Model.om_user_photo)
    Public Property om_notes() As DbSet(Of Model.om_notes)
    Public Property om_notes_user() As DbSet(Of Model.om_notes_user)
    Public Property om_chatroom() As DbSet(Of Model.om_chatroom)
    Public Property om_chatroom_user() As DbSet(Of Model.om_chatroom_user)
    Public Property om_custom_group_new() As DbSet(Of Model.om_custom_group_new)
    Public Property om_custom_group_user_new() As DbSet(Of Model.om_custom_group_user_new)
    Public Property om_settings() As DbSet(Of Model.om_settings)
    Public Property om_hide_usergroup() As DbSet(Of Model.om_hide_usergroup)
    Public Property om_custom_status() As DbSet(Of Model.om_custom_status)
    Public Property om_preset_message() As DbSet(Of Model.om_preset_message)
    Public Property om_escape_message() As DbSet(Of Model.om_escape_message)
    Public Property om_reminder() As DbSet(Of Model.om_reminder)
    Public Property om_drive_files() As DbSet(Of Model.om_drive_files)
    Public Property om_ai_chat() As DbSet(Of Model.om_ai_chat)

#End Region
#Region " Modal Creating "

    ''' <summary>
    ''' EF calls this once per context type, when the model is first built, and caches the result.
    ''' Changes to the mappings therefore take effect only in a new process, not in a context that
    ''' is already in use.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Each Map class configures one model type. om_custom_group_new and
        ' om_custom_group_user_new are configured by the classes named without the _new suffix.
        modelBuilder.Configurations.Add(New Map.om_user_master_map)
        modelBuilder.Configurations.Add(New Map.om_user_photo_map)
        modelBuilder.Configurations.Add(New Map.om_notes_map)
        modelBuilder.Configurations.Add(New Map.om_notes_user_map)
        modelBuilder.Configurations.Add(New Map.om_chatroom_map)
        modelBuilder.Configurations.Add(New Map.om_chatroom_user_map)
        modelBuilder.Configurations.Add(New Map.om_custom_group_map)
        modelBuilder.Configurations.Add(New Map.om_custom_group_user_map)
        modelBuilder.Configurations.Add(New Map.om_settings_map)
        modelBuilder.Configurations.Add(New Map.om_preset_message_map)
        modelBuilder.Configurations.Add(New Map.om_hide_usergroup_map)
        modelBuilder.Configurations.Add(New Map.om_custom_status_map)
        modelBuilder.Configurations.Add(New Map.om_escape_message_map)
        modelBuilder.Configurations.Add(New Map.om_reminder_map)
        modelBuilder.Configurations.Add(New Map.om_drive_files_map)
        modelBuilder.Configurations.Add(New Map.om_ai_chat_map)
        ' With this convention removed, EF does not look for its model-metadata table. The tables
        ' are instead created by the SQL that GetSqlChanges returns.
        modelBuilder.Conventions.Remove(Of IncludeMetadataConvention)()
    End Sub

#End Region
#Region " Connection State Change "

    ''' <summary>
    ''' Runs on every state transition of the shared connection. EF opens and closes that connection
    ''' around many of its operations, so this handler can fire many times in the lifetime of one
    ''' context.
    ''' </summary>
    Private Sub ConnectionStateChange(sender As Object, e As System.Data.StateChangeEventArgs)
        ' Only the transition into Open is acted on, because a command can only run on an open
        ' connection. Closing or broken transitions fall through and do nothing.
        If e.CurrentState = Data.ConnectionState.Open Then
            Using command = Me.Database.Connection.CreateCommand
                ' WAL journal mode is stored in the SQLite file itself, so issuing it again on
                ' every open is harmless. It lets readers keep working while another connection
                ' writes.
                command.CommandText = "PRAGMA journal_mode = WAL"
                command.ExecuteNonQuery()
            End Using
        End If
    End Sub

#End Region
#Region " Public Add Function "

    ''' <summary>
    ''' Every AddTo… helper only marks the entity as Added in this context. Nothing is written until
    ''' SaveChanges is called, and after the insert the AUTOINCREMENT key is filled in on the
    ''' entity.
    ''' </summary>
    Public Sub AddToom_custom_status(om_custom_status As Model.om_custom_status)
        Me.om_custom_status.Add(om_custom_status)
    End Sub
    Public Sub AddToom_hide_usergroup(om_hide_usergroup As Model.om_hide_usergroup)
        Me.om_hide_usergroup.Add(om_hide_usergroup)
    End Sub
    Public Sub AddToom_settings(om_settings As Model.om_settings)
        Me.om_settings.Add(om_settings)
    End Sub
    Public Sub AddToom_user_master(om_user_master As Model.om_user_master)
        Me.om_user_master.Add(om_user_master)
    End Sub
    Public Sub AddToom_user_photo(om_user_photo As Model.om_user_photo)
        Me.om_user_photo.Add(om_user_photo)
    End Sub
    Public Sub AddToom_preset_message(om_preset_message As Model.om_preset_message)
        Me.om_preset_message.Add(om_preset_message)
    End Sub
    Public Sub AddToom_reminder(om_reminder As Model.om_reminder)
        Me.om_reminder.Add(om_reminder)
    End Sub
    Public Sub AddToom_escape_message(om_escape_message As Model.om_escape_message)
        Me.om_escape_message.Add(om_escape_message)
    End Sub
    Public Sub AddToom_notes(om_notes As Model.om_notes)
        Me.om_notes.Add(om_notes)
    End Sub
    Public Sub AddToom_notes_user(om_notes_user As Model.om_notes_user)
        Me.om_notes_user.Add(om_notes_user)
    End Sub
    Public Sub AddToom_chatroom(om_chatroom As Model.om_chatroom)
        Me.om_chatroom.Add(om_chatroom)
    End Sub
    Public Sub AddToom_chatroom_user(om_chatroom_user As Model.om_chatroom_user)
        Me.om_chatroom_user.Add(om_chatroom_user)
    End Sub
    Public Sub AddToom_custom_group_new(om_custom_group_new As Model.om_custom_group_new)
        Me.om_custom_group_new.Add(om_custom_group_new)
    End Sub
    Public Sub AddToom_custom_group_user_new(om_custom_group_user_new As Model.om_custom_group_user_new)
        Me.om_custom_group_user_new.Add(om_custom_group_user_new)
    End Sub
    Public Sub AddToom_drive_files(om_drive_files As Model.om_drive_files)
        Me.om_drive_files.Add(om_drive_files)
    End Sub
    Public Sub AddToom_ai_chat(om_ai_chat As Model.om_ai_chat)
        Me.om_ai_chat.Add(om_ai_chat)
    End Sub
#End Region
#Region " GetSqlChanges "

    ''' <summary>
    ''' Builds a new list on every call and returns it without running anything. Three kinds of
    ''' entry are produced: CreateTable entries that hold a full CREATE TABLE script, AddColumn
    ''' entries that pair a column name with its ALTER statement, and Update entries that backfill
    ''' values. Within each table, the order is create, then add columns, then backfill.
    ''' </summary>
    Public Function GetSqlChanges() As System.Collections.Generic.List(Of NewSqlChanges) Implements INewSQL.GetSqlChanges
        Dim l As New List(Of NewSqlChanges)
        Dim nsqlchange As NewSqlChanges

#Region " 2"

        ' An Update entry with no table, column or SQL set is always placed at index 0 of the
        ' list.
        Dim a2 As New NewSqlChanges With {.SqlType = SQLType.Update}
        l.Add(a2)

#End Region
#Region "Modal Changes"
#Region "User and user photo modal change"

        'user Table new filed add for email
        Dim xelement0 As New XElement(XName.Get("sql", ""))
        ' The CREATE script already lists every column that the AddColumn entries below add,
        ' including api_personal_message, rank and pin_message. A new column therefore has to be
        ' added both here and as an ALTER entry.
        xelement0.Add("CREATE TABLE [om_user_master] (
                  [user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [server_user_id] INTEGER,
                  [user_key] NVARCHAR(20),
                  [updated_date] DATETIME,
                  [display_name] NVARCHAR(50),
                  [gender] CHAR(1),
                  [group_name] NVARCHAR(50),
                  [new_group_name] NVARCHAR(100),
                  [email] NVARCHAR(100),
                  [phone] NVARCHAR(20),
                  [personal_message] NVARCHAR(150),
                  [status] NVARCHAR(50),
                  [is_active] BOOLEAN,
                  [chatformat] NVARCHAR(100),
                  [api_personal_message] NVARCHAR(150),
                  [rank] INTEGER,
                  [draft_message] NTEXT,
                  [is_hidden] BOOLEAN,
                  [pin_message] NTEXT
                  );")
        ' XElement.Value returns the text content that was just added, so sql holds the multi-line
        ' literal exactly as written, with its indentation and line breaks kept.
        Dim sql As String = xelement0.Value
        ' The one sql variable is reassigned for each table further down. The value captured here
        ' is read into this entry's Sql before the variable changes.
        l.Add(New NewSqlChanges With {.TableName = "om_user_master", .Sql = sql, .SqlType = SQLType.CreateTable})

        ' These entries use the single-column form, with ColumnName set directly on the entry
        ' rather than through AddColumn. The later grouped entries show the other form for adding
        ' several columns at once.
        l.Add(New NewSqlChanges() With {.TableName = "om_user_master", .ColumnName = "api_personal_message", .Sql = "ALTER TABLE om_user_master add api_personal_message NVARCHAR(150) null", .SqlType = SQLType.AddColumn})
        l.Add(New NewSqlChanges() With {.TableName = "om_user_master", .ColumnName = "new_group_name", .Sql = "ALTER TABLE om_user_master add new_group_name NVARCHAR(100) null", .SqlType = SQLType.AddColumn})
        l.Add(New NewSqlChanges() With {.TableName = "om_user_master", .ColumnName = "rank", .Sql = "ALTER TABLE om_user_master add rank INTEGER null", .SqlType = SQLType.AddColumn})
        l.Add(New NewSqlChanges() With {.TableName = "om_user_master", .ColumnName = "draft_message", .Sql = "ALTER TABLE om_user_master add draft_message NTEXT null", .SqlType = SQLType.AddColumn})

        ' is_hidden and pin_message are added with NULL allowed, so rows that existed before these
        ' columns came in read back as NULL, not false or empty.
        l.Add(New NewSqlChanges() With {.TableName = "om_user_master", .ColumnName = "is_hidden", .Sql = "ALTER TABLE om_user_master add is_hidden BOOLEAN null", .SqlType = SQLType.AddColumn})
        l.Add(New NewSqlChanges() With {.TableName = "om_user_master", .ColumnName = "pin_message", .Sql = "ALTER TABLE om_user_master add pin_message NTEXT null", .SqlType = SQLType.AddColumn})

        'user photo table foregin key added to store on sqlitedatabase
        Dim xelement1 As New XElement(XName.Get("sql", ""))
        ' user_id references om_user_master with ON DELETE CASCADE, so deleting a user row also
        ' removes its photo rows. For that reason om_user_photo is listed after om_user_master.
        xelement1.Add("CREATE TABLE [om_user_photo] (
                  [photo_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [user_id] INTEGER CONSTRAINT [UserPhoto_foreignkey] REFERENCES [om_user_master]([user_id]) ON DELETE CASCADE ON UPDATE NO ACTION,
                  [server_user_id] INTEGER,
                  [photo_key] NVARCHAR(100),
                  [photo_format] NVARCHAR(20)
                  );")
        sql = xelement1.Value
        l.Add(New NewSqlChanges With {.TableName = "om_user_photo", .Sql = sql, .SqlType = SQLType.CreateTable})

#End Region

#Region "Notes and notes usermodal change"

        'notes and notesuser modal change
        Dim xelement2 As New XElement(XName.Get("sql", ""))
        ' The later columns use tab indentation inside the literal. Because Value keeps the text
        ' verbatim, that whitespace reaches SQLite, which ignores it.
        xelement2.Add("CREATE TABLE [om_notes] (
                 note_id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                 title nvarchar(200) NOT NULL,
                 description NTEXT,
                 is_deleted BOOLEAN,
                 revision INTEGER,
                 lastmodifieddate DATETIME,
                 last_modifiedby INTEGER,
                 is_stickynotes BOOLEAN,
                 is_star BOOLEAN NULL,
                 is_lockedstickynotes BOOLEAN,
                 xlocation INTEGER,
                 ylocation INTEGER,
                 user_id INTEGER,
                 message_id NVARCHAR(20),
                 stickycolor NVARCHAR(30),
                 stickywidth INTEGER,
                 stickyheight INTEGER,
                 msg_format NVARCHAR(60),
                 [created_date] datetime NULL,
                 [type] nvarchar(2) NULL,
                 [arg1] nvarchar(200) NULL,
                 [arg2] nvarchar(200) NULL,
								 [server_note_id] INTEGER,
								 [module_type] nvarchar(2) NULL,
								 [module_id] INTEGER,
								 [snooze_time] datetime NULL,
                 [remote_server_id] INTEGER NULL
                 );")
        sql = xelement2.Value
        l.Add(New NewSqlChanges With {.TableName = "om_notes", .Sql = sql, .SqlType = SQLType.CreateTable})

        'for create alter query on this modal
        nsqlchange = New NewSqlChanges
        ' A single AddColumn entry here carries every om_notes column that older files may lack.
        ' TableName and SqlType are set once, and each AddColumn call adds a column-name and
        ' statement pair to it.
        nsqlchange.TableName = "om_notes"
        nsqlchange.SqlType = SQLType.AddColumn

        ' Each pair repeats a column that the CREATE script above already declares, so the two
        ' lists stay aligned.
        nsqlchange.AddColumn("is_star", "ALTER TABLE om_notes add is_star BOOLEAN NULL")
        nsqlchange.AddColumn("is_deleted", "ALTER TABLE om_notes add is_deleted BOOLEAN")
        nsqlchange.AddColumn("revision", "ALTER TABLE om_notes add revision INTEGER")
        nsqlchange.AddColumn("lastmodifieddate", "ALTER TABLE om_notes add lastmodifieddate DATE")
        nsqlchange.AddColumn("last_modifiedby", "ALTER TABLE om_notes add last_modifiedby INTEGER")
        nsqlchange.AddColumn("is_stickynotes", "ALTER TABLE om_notes add is_stickynotes BOOLEAN")
        nsqlchange.AddColumn("is_lockedstickynotes", "ALTER TABLE om_notes add is_lockedstickynotes BOOLEAN")
        nsqlchange.AddColumn("xlocation", "ALTER TABLE om_notes add xlocation INTEGER")
        nsqlchange.AddColumn("ylocation", "ALTER TABLE om_notes add ylocation INTEGER")
        nsqlchange.AddColumn("user_id", "ALTER TABLE om_notes add user_id INTEGER")
        nsqlchange.AddColumn("message_id", "ALTER TABLE om_notes add message_id NVARCHAR(20)")
        nsqlchange.AddColumn("stickycolor", "ALTER TABLE om_notes add stickycolor NVARCHAR(30)")
        nsqlchange.AddColumn("stickywidth", "ALTER TABLE om_notes add stickywidth INTEGER")
        nsqlchange.AddColumn("stickyheight", "ALTER TABLE om_notes add stickyheight INTEGER")
        nsqlchange.AddColumn("msg_format", "ALTER TABLE om_notes add msg_format NVARCHAR(60)")
        nsqlchange.AddColumn("created_date", "ALTER TABLE om_notes add created_date datetime")
        nsqlchange.AddColumn("type", "ALTER TABLE om_notes add type NVARCHAR(2)")
        nsqlchange.AddColumn("arg1", "ALTER TABLE om_notes add arg1 NVARCHAR(200)")
        nsqlchange.AddColumn("arg2", "ALTER TABLE om_notes add arg2 NVARCHAR(200)")
        nsqlchange.AddColumn("server_note_id", "ALTER TABLE om_notes add server_note_id INTEGER")
        nsqlchange.AddColumn("module_type", "ALTER TABLE om_notes add module_type NVARCHAR(2)")
        nsqlchange.AddColumn("module_id", "ALTER TABLE om_notes add module_id INTEGER")
        nsqlchange.AddColumn("snooze_time", "ALTER TABLE om_notes add snooze_time datetime")
        ' remote_server_id is added as nullable, which leaves it NULL on every existing row until
        ' the Update entry that follows sets those rows to 0.
        nsqlchange.AddColumn("remote_server_id", "ALTER TABLE om_notes add remote_server_id INTEGER null")
        ' The backfill UPDATE on the next line refers to remote_server_id, so it is queued after
        ' this entry; placed earlier, it would hit a column that does not yet exist.
        l.Add(nsqlchange)

        'for old database record update remote server id is null
        l.Add(New NewSqlChanges() With {.TableName = "om_notes", .ColumnName = "remote_server_id", .Sql = "Update om_notes set remote_server_id = 0 where remote_server_id is null", .SqlType = SQLType.Update})

        Dim xelement3 As New XElement(XName.Get("sql", ""))
        ' om_notes_user cascades from om_notes on note_id, so deleting a note removes its user
        ' rows, and this table is created after om_notes.
        xelement3.Add("CREATE TABLE [om_notes_user] (
                  [note_user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [note_id] Integer CONSTRAINT [om_notes_user_fk] REFERENCES [om_notes]([note_id]) ON DELETE CASCADE ON UPDATE NO ACTION,
                  [user_id] Integer,
                  [role]  nvarchar(1),
                  [is_active] BOOLEAN,
                  [is_star] BOOLEAN,
                  [user_display_name] NVARCHAR(50) NULL
                  );")
        sql = xelement3.Value
        l.Add(New NewSqlChanges With {.TableName = "om_notes_user", .Sql = sql, .SqlType = SQLType.CreateTable})

        'for create alter query on this modal
        nsqlchange = New NewSqlChanges
        nsqlchange.TableName = "om_notes_user"
        nsqlchange.SqlType = SQLType.AddColumn
        ' default 0 means existing rows read is_star as 0 once the column is added. By contrast,
        ' user_display_name stays NULL on old rows.
        nsqlchange.AddColumn("is_star", "ALTER TABLE om_notes_user add is_star BOOLEAN NULL default 0")
        nsqlchange.AddColumn("user_display_name", "ALTER TABLE om_notes_user add user_display_name NVARCHAR(50) null")
        l.Add(nsqlchange)

#End Region
#Region "Reminder modal change"

        Dim xelement4 As New XElement(XName.Get("sql", ""))
        ' The column named key holds NTEXT data. repeat_option, reminder_time and snooze_time are
        ' tab-indented in the literal, and they also appear as AddColumn entries below.
        xelement4.Add("CREATE TABLE [om_reminder] (
                 reminder_id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                 title nvarchar(200) NOT NULL,
                 key NTEXT,
                 details NTEXT,
                 users NTEXT,
                 application NTEXT,
                 type nvarchar(200),
                 hostip NTEXT,
                 repeat nvarchar(200),
                 clear nvarchar(200),
                 rdate nvarchar(30),
                 is_sent BOOLEAN,
								 repeat_option nvarchar(50),
								 [reminder_time] datetime NULL,
								 [snooze_time] datetime NULL
                 );")
        sql = xelement4.Value
        l.Add(New NewSqlChanges With {.TableName = "om_reminder", .Sql = sql, .SqlType = SQLType.CreateTable})

        nsqlchange = New NewSqlChanges
        nsqlchange.TableName = "om_reminder"
        nsqlchange.SqlType = SQLType.AddColumn
        ' reminder_time is added with no default, so rows created before it existed hold NULL
        ' until the backfill below runs.
        nsqlchange.AddColumn("repeat_option", "ALTER TABLE om_reminder add repeat_option NVARCHAR(50) null")
        nsqlchange.AddColumn("is_sent", "ALTER TABLE om_reminder add is_sent Boolean null")
        nsqlchange.AddColumn("reminder_time", "ALTER TABLE om_reminder add reminder_time datetime")
        nsqlchange.AddColumn("snooze_time", "ALTER TABLE om_reminder add snooze_time datetime")
        ' The UPDATE on the next line replaces NULL reminder_time with a fixed sentinel date
        ' literal. Rows that already have a time are left alone, so running it again changes
        ' nothing.
        l.Add(nsqlchange)

        'for old database record update reminder time is null
        l.Add(New NewSqlChanges() With {.TableName = "om_reminder", .ColumnName = "reminder_time", .Sql = "Update om_reminder Set reminder_time = '1900-01-01' where reminder_time is null", .SqlType = SQLType.Update})

#End Region
#Region "New table for custom status and escape message"

        'custom status modal
        Dim xelement5 As New XElement(XName.Get("sql", ""))
        ' status and chatwindow are NOT NULL, so an insert from the om_custom_status set must
        ' supply both, or SQLite rejects it.
        xelement5.Add("CREATE TABLE [om_custom_status] (
              cusstatus_id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
              status nvarchar(200) NOT NULL,
              replymsg NTEXT,
              chatwindow nvarchar(30) NOT NULL
              );")
        sql = xelement5.Value
        l.Add(New NewSqlChanges With {.TableName = "om_custom_status", .Sql = sql, .SqlType = SQLType.CreateTable})

        'ecscape message modal
        Dim xelement6 As New XElement(XName.Get("sql", ""))
        xelement6.Add("CREATE TABLE [om_escape_message] (
              escapemsg_id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
              escapemsg NTEXT
              );")
        sql = xelement6.Value
        l.Add(New NewSqlChanges With {.TableName = "om_escape_message", .Sql = sql, .SqlType = SQLType.CreateTable})

#End Region
#Region "New table for user hide group"

        ' Command for creating hide usergroup table
        Dim xelement7 As New XElement(XName.Get("sql", ""))
        ' om_hide_usergroup has no foreign key to om_user_master, so deleting a user leaves its
        ' rows here in place.
        xelement7.Add("CREATE TABLE [om_hide_usergroup] (
                filter_id INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                user_id INTEGER,
                groupname NVARCHAR(100)
                );")
        sql = xelement7.Value
        l.Add(New NewSqlChanges With {.TableName = "om_hide_usergroup", .Sql = sql, .SqlType = SQLType.CreateTable})

#End Region
#Region " 0"

        Dim xelement8 As New XElement(XName.Get("sql", ""))
        ' Unlike the tables above, om_custom_group_new carries no grouped AddColumn entry; its one
        ' later column is handled by the single entries below.
        xelement8.Add("CREATE TABLE [om_custom_group_new] (
          [custom_group_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
          [custom_group_name] NVARCHAR(100),
          [server_custom_group_id] INTEGER,
          [sort_order] INTEGER,
          [is_default] BOOLEAN
          );")
        sql = xelement8.Value
        l.Add(New NewSqlChanges With {.TableName = "om_custom_group_new", .Sql = sql, .SqlType = SQLType.CreateTable})
        ' sort_order is added as nullable, so rows created before it existed have no order until
        ' the next entry fills one in.
        l.Add(New NewSqlChanges() With {.TableName = "om_custom_group_new", .ColumnName = "sort_order", .Sql = "ALTER TABLE om_custom_group_new add sort_order INTEGER null", .SqlType = SQLType.AddColumn})
        ' Seeds the order from the server id; for example, a row with server_custom_group_id 7 and
        ' a NULL sort_order ends with sort_order 7. Rows that already have an order are not
        ' touched.
        l.Add(New NewSqlChanges() With {.TableName = "om_custom_group_new", .ColumnName = "sort_order", .Sql = "Update om_custom_group_new set sort_order = server_custom_group_id where sort_order is null", .SqlType = SQLType.Update})


        Dim xelement9 As New XElement(XName.Get("sql", ""))
        ' custom_group_id cascades from om_custom_group_new, so removing a group also removes its
        ' member rows.
        xelement9.Add("CREATE TABLE [om_custom_group_user_new] (
                [custom_group_user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                [custom_group_id] INTEGER CONSTRAINT [groupusers_foreignkey] REFERENCES [om_custom_group_new]([custom_group_id]) ON DELETE CASCADE ON UPDATE NO ACTION,
                [server_user_id] INTEGER,
                [group_name] NVARCHAR(100),
                [chatroom_key] NVARCHAR(100),
                [is_active] BOOLEAN
                );")
        sql = xelement9.Value
        l.Add(New NewSqlChanges With {.TableName = "om_custom_group_user_new", .Sql = sql, .SqlType = SQLType.CreateTable})

#End Region
#Region " 1 "

        Dim xelement10 As New XElement(XName.Get("sql", ""))
        ' The CREATE lists all thirteen columns that the grouped AddColumn entry below can add,
        ' and a new column must be added in both places.
        xelement10.Add("CREATE TABLE [om_chatroom] (
                  [chatroom_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [chatroom_name] NVARCHAR(50),
                  [chatroom_key] NVARCHAR(50),
                  [chatroom_new_name] NVARCHAR(100),
                  [photo_key] NVARCHAR(100),
                  [chatroom_new_key] NVARCHAR(100),
                  [chatroom_notification] BOOLEAN,
                  [updated_date] DATETIME,
                  [leave_room] BOOLEAN,
                  [admin_only_chat] BOOLEAN,
									         [last_message_date] DATETIME,
                  [is_remote_server] BOOLEAN,
                  [remote_server_id] INTEGER,
                  [is_active] BOOLEAN,
									         [last_message_id] NVARCHAR(50),
                  [pin_message] NTEXT,
                  [draft_message] NTEXT
                  );")
        sql = xelement10.Value
        l.Add(New NewSqlChanges With {.TableName = "om_chatroom", .Sql = sql, .SqlType = SQLType.CreateTable})

        nsqlchange = New NewSqlChanges
        nsqlchange.TableName = "om_chatroom"
        nsqlchange.SqlType = SQLType.AddColumn
        ' All of these chatroom columns are nullable, so existing rooms read NULL for the
        ' notification, leave and admin-only flags until they are written.
        nsqlchange.AddColumn("chatroom_notification", "ALTER TABLE om_chatroom add chatroom_notification BOOLEAN null")
        nsqlchange.AddColumn("leave_room", "ALTER TABLE om_chatroom add leave_room BOOLEAN null")
        nsqlchange.AddColumn("admin_only_chat", "ALTER TABLE om_chatroom add admin_only_chat BOOLEAN null")
        nsqlchange.AddColumn("chatroom_new_name", "ALTER TABLE om_chatroom add chatroom_new_name NVARCHAR(100) null")
        nsqlchange.AddColumn("chatroom_new_key", "ALTER TABLE om_chatroom add chatroom_new_key NVARCHAR(100) null")
        nsqlchange.AddColumn("photo_key", "ALTER TABLE om_chatroom add photo_key NVARCHAR(100) null")
        nsqlchange.AddColumn("last_message_date", "ALTER TABLE om_chatroom add last_message_date DATETIME null")
        nsqlchange.AddColumn("is_remote_server", "ALTER TABLE om_chatroom add is_remote_server BOOLEAN null")
        nsqlchange.AddColumn("remote_server_id", "ALTER TABLE om_chatroom add remote_server_id INTEGER null")
        nsqlchange.AddColumn("is_active", "ALTER TABLE om_chatroom add is_active BOOLEAN null")
        nsqlchange.AddColumn("last_message_id", "ALTER TABLE om_chatroom add last_message_id NVARCHAR(50) null")
        nsqlchange.AddColumn("pin_message", "ALTER TABLE om_chatroom add pin_message NTEXT null")
        nsqlchange.AddColumn("draft_message", "ALTER TABLE om_chatroom add draft_message NTEXT null")
        ' The remote_server_id backfill on the next line depends on that column, so it follows
        ' this entry in the list.
        l.Add(nsqlchange)

        'for old database record update remote server id is null
        l.Add(New NewSqlChanges() With {.TableName = "om_chatroom", .ColumnName = "remote_server_id", .Sql = "Update om_chatroom set remote_server_id = 0 where remote_server_id is null", .SqlType = SQLType.Update})

        Dim xelement11 As New XElement(XName.Get("sql", ""))
        ' Each member row cascades from om_chatroom on chatroom_id. The role column is declared as
        ' text, unlike the nvarchar(1) used for role in om_notes_user.
        xelement11.Add("CREATE TABLE [om_chatroom_user] (
                [chatroom_user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                [chatroom_id] INTEGER CONSTRAINT [chatroomusers_foreignkey] REFERENCES [om_chatroom]([chatroom_id]) ON DELETE CASCADE ON UPDATE NO ACTION,
                [server_user_id] INTEGER,
                [role] text,
                [is_active] BOOLEAN,
                [user_display_name] NVARCHAR(50)
                );")
        sql = xelement11.Value
        l.Add(New NewSqlChanges With {.TableName = "om_chatroom_user", .Sql = sql, .SqlType = SQLType.CreateTable})
        ' user_display_name is the only chatroom-member column added after creation, so the
        ' single-entry form is used rather than a grouped entry.
        l.Add(New NewSqlChanges() With {.TableName = "om_chatroom_user", .ColumnName = "user_display_name", .Sql = "ALTER TABLE om_chatroom_user add user_display_name NVARCHAR(50) null", .SqlType = SQLType.AddColumn})

#End Region
#Region "Table new for settings"

        Dim xelement12 As New XElement(XName.Get("sql", ""))
        ' Settings are stored as type and value pairs. big_value holds text that may be too long
        ' for the NVARCHAR(100) value column.
        xelement12.Add("CREATE TABLE [om_settings] (
                [settings_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                [type] NVARCHAR(100),
                [value] NVARCHAR(100),
                [big_value] NTEXT
                );")
        sql = xelement12.Value
        l.Add(New NewSqlChanges With {.TableName = "om_settings", .Sql = sql, .SqlType = SQLType.CreateTable})
        ' big_value is added as nullable; existing settings rows keep their value and read NULL
        ' for big_value.
        l.Add(New NewSqlChanges() With {.TableName = "om_settings", .ColumnName = "big_value", .Sql = "ALTER TABLE om_settings add big_value NTEXT null", .SqlType = SQLType.AddColumn})

#End Region
#Region "Old bug fix Search replace BugID: TSK-22"

        Dim xelement13 As New XElement(XName.Get("sql", ""))
        ' presetmsg, shortcut and instantsend are all sized NVARCHAR columns, and no ALTER entries
        ' follow for this table, so its CREATE script is its full schema.
        xelement13.Add("CREATE TABLE [om_preset_message] (
                  [presetmsg_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                  [presetmsg] NVARCHAR(200),
                  [shortcut] NVARCHAR(10),
                  [instantsend] NVARCHAR(5)
                  );")
        sql = xelement13.Value
        l.Add(New NewSqlChanges With {.TableName = "om_preset_message", .Sql = sql, .SqlType = SQLType.CreateTable})

#End Region
#Region "om_drive_files table created"

        Dim xelement14 As New XElement(XName.Get("sql", ""))
        ' file_size is explicitly NULL-able and file_path allows up to 600 characters. The five
        ' columns after file_size also appear as AddColumn entries below.
        xelement14.Add("CREATE TABLE [om_drive_files] (
          [file_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
          [user_id] INTEGER,
          [room_key] NVARCHAR(100),
          [file_key] NVARCHAR(100),
          [file_name] NVARCHAR(200),
          [file_path] NVARCHAR(600),
          [modified_date] datetime,
          [file_size] INTEGER NULL,
          [version_key] NVARCHAR(100),
          [created_by] INTEGER,
          [last_access_date] datetime,
          [role] nvarchar(1) NULL,
          [remote_server_id] INTEGER,
          [created_by_name] NVARCHAR(100)
          )")
        sql = xelement14.Value
        l.Add(New NewSqlChanges With {.TableName = "om_drive_files", .Sql = sql, .SqlType = SQLType.CreateTable})

        nsqlchange = New NewSqlChanges
        nsqlchange.TableName = "om_drive_files"
        nsqlchange.SqlType = SQLType.AddColumn
        ' created_by, last_access_date and remote_server_id gain values from the Update entries
        ' further down. role and created_by_name stay NULL on old rows.
        nsqlchange.AddColumn("created_by", "ALTER TABLE om_drive_files add created_by INTEGER null")
        nsqlchange.AddColumn("last_access_date", "ALTER TABLE om_drive_files add last_access_date datetime null")
        nsqlchange.AddColumn("role", "ALTER TABLE om_drive_files add role NVARCHAR(1) null")
        nsqlchange.AddColumn("remote_server_id", "ALTER TABLE om_drive_files add remote_server_id INTEGER null")
        nsqlchange.AddColumn("created_by_name", "ALTER TABLE om_drive_files add created_by_name NVARCHAR(100) null")
        l.Add(nsqlchange)

        'for old database records update columns that are null
        l.Add(New NewSqlChanges() With {.TableName = "om_drive_files", .ColumnName = "created_by", .Sql = "Update om_drive_files set created_by = 0 where created_by is null", .SqlType = SQLType.Update})

        ' Backfills the access date from the row's own modified_date. For example, a file last
        ' modified at time T with no access date ends with last_access_date T.
        l.Add(New NewSqlChanges() With {.TableName = "om_drive_files", .ColumnName = "last_access_date", .Sql = "Update om_drive_files set last_access_date = modified_date where last_access_date is null", .SqlType = SQLType.Update})

        ' Runs after the AddColumn entry above, like the other backfills. Only NULL values are
        ' changed, so a second run has nothing left to update.
        l.Add(New NewSqlChanges() With {.TableName = "om_drive_files", .ColumnName = "remote_server_id", .Sql = "Update om_drive_files set remote_server_id = 0 where remote_server_id is null", .SqlType = SQLType.Update})

#End Region
#Region "om_ai_chat table created"

        Dim xelement15 As New XElement(XName.Get("sql", ""))
        ' temperature is stored as REAL, while max_history_messages and max_tokens are INTEGER
        ' counts. api_key and server_url allow up to 500 characters.
        xelement15.Add("CREATE TABLE [om_ai_chat] (
                [aichat_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
                [aichat_name] NVARCHAR(100),
                [server_url] NVARCHAR(500),
                [api_key] NVARCHAR(500),
                [model_name] NVARCHAR(100),
                [system_prompt] NTEXT,
                [max_history_messages] INTEGER,
                [temperature] REAL,
                [max_tokens] INTEGER,
                [provider_name] NVARCHAR(100),
                [is_active] BOOLEAN,
                [created_date] DATETIME,
                [modified_date] DATETIME
                )")
        sql = xelement15.Value
        l.Add(New NewSqlChanges With {.TableName = "om_ai_chat", .Sql = sql, .SqlType = SQLType.CreateTable})

        ' provider_name is already in the CREATE script above. This entry covers files whose
        ' om_ai_chat table was created before that column existed.
        l.Add(New NewSqlChanges() With {.TableName = "om_ai_chat", .ColumnName = "provider_name", .Sql = "ALTER TABLE om_ai_chat ADD COLUMN [provider_name] NVARCHAR(100)", .SqlType = SQLType.AddColumn})

#End Region
#End Region

        ' The caller receives this list exactly as built, and the order within each table (create,
        ' then add columns, then backfill) is significant.
        Return l

    End Function

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Set once Dispose(Boolean) has run, so later calls skip both the handler removal and the base
    ''' disposal.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes repeated Dispose calls do nothing after the first, which is the only
        ' call that detaches the handler and disposes the base context.
        If Not disposedValue Then
            ' The handler is removed while the context and its connection can still be reached,
            ' which is before the base disposal on the next line.
            RemoveHandler Me.Database.Connection.StateChange, AddressOf ConnectionStateChange
            MyBase.Dispose(disposing)
        End If
        ' Set outside the If block, so the flag is true after any call, whether or not cleanup ran
        ' in that call.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Cleanup has already run through Dispose(True), so the garbage collector is told it need
        ' not finalize this object.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class

End Namespace
