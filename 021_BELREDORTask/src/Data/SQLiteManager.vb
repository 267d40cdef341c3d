' Provides the SQLite schema-migration steps and the existence checks that run against SQLite's
' sqlite_master catalog. GetSqlChanges builds a new, ordered list of OTNewSqlChanges records on
' each call. For each table the list holds a CREATE TABLE statement, usually followed by pairs
' that add a column with ALTER TABLE and then fill its NULLs with UPDATE. CheckTable and
' CheckIndex count matching catalog rows through the OTDatabase they are given. CheckColumn runs a
' statement supplied by the caller and ignores any failure. The class keeps no state of its own
' between calls.
Namespace Global.BELREDOR.OMDB.SqlManagers
''' <summary>
''' SQLite form of SqlManager; each override below uses SQLite syntax and SQLite's own catalog
''' table.
''' </summary>
Public Class SQLiteManager
    Inherits SqlManager
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Builds the list in a fixed order: a table's CREATE TABLE entry comes before its column
    ''' entries, and each AddColumn entry comes just before the Update that fills that column. Each
    ''' CREATE TABLE text already lists every column that a later ALTER adds. A newly created table
    ''' therefore has the full column set at once, and the AddColumn/Update pairs bring an existing
    ''' table that lacks a column to the same shape.
    ''' </summary>
    Public Overrides Function GetSqlChanges() As System.Collections.Generic.List(Of OTNewSqlChanges)

        Dim changeset As New List(Of OTNewSqlChanges)


        '1. Create table
        Dim createTableSql As XElement
        ' The XML literal holds the multi-line SQL without string concatenation. Square brackets
        ' are an identifier quoting style that SQLite accepts. project_id is declared NOT NULL but
        ' is not a primary key, so SQLite does not stop duplicate ids here.
        createTableSql = <sql>
            CREATE TABLE [om_project] (
              [project_id] INTEGER NOT NULL, 
              [project_name] nvarchar(100),
              [bg_color] NVARCHAR(7),
              [modified_date] DATETIME,
              [source] NVARCHAR(2),
              [remote_server_id] INTEGER
            )
            </sql>
        ' Value returns the element's text content, including the leading and trailing whitespace
        ' and newlines, which SQLite ignores around the statement.
        Dim sqlText As String = createTableSql.Value
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        ''======== new sql Changes
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project", .ColumnName = "remote_server_id", .Sql = "ALTER TABLE om_project add remote_server_id INTEGER null", .SqlType = SQLType.AddColumn})
        ' A column added with ALTER is NULL in every existing row. This Update runs right after
        ' the ALTER and sets those rows to 0, so later reads see a number. Rows that already have
        ' a value are left alone because of the "is null" filter.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project", .ColumnName = "remote_server_id", .Sql = "update om_project set remote_server_id=0 where remote_server_id is null", .SqlType = SQLType.Update})
        '2. create table
        Dim createTableSql1 As XElement
        ' task_id is a local AUTOINCREMENT key, while server_task_id is a separate plain column
        ' with no uniqueness rule. [reminder_date] is indented with tabs, but only the text
        ' matters to SQLite.
        createTableSql1 = <sql>
            CREATE TABLE [om_project_task] ( 
              [task_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL,
              [server_task_id] INTEGER,
              [project_id] INTEGER, 
              [task_type_id] INTEGER, 
              [task_number] INTEGER, 
              [task_name] nvarchar(255), 
              [chatroom_key] nvarchar(100),
              [groupchat_key] nvarchar(100),
              [description] TEXT, 
              [duration] INTEGER, 
              [task_status_id] INTEGER,
              [task_status] nvarchar(1),
              [start_date] DATETIME,
              [finish_date] DATETIME,
              [estimated_hours] FLOAT,
              [is_closed] BOOLEAN,
              [parent_task_id] INTEGER,
              [percentage_complete] INTEGER,
              [notes] TEXT,
              [worked_hours] FLOAT,
              [is_parent] BOOLEAN,
              [has_comments] BOOLEAN,
              [has_attachments] BOOLEAN,
              [created_by] INTEGER,
              [created_by_name] nvarchar(100),
              [created_date] DATETIME,
              [modified_by] INTEGER,
              [modified_by_name] nvarchar(100),
              [modified_date] DATETIME,
              [task_priority] INTEGER,
              [assignee_id] INTEGER,
              [assignee_name] nvarchar(100),
              [map_assignee_id] INTEGER,
              [repeat] nvarchar(3),
              [is_new] BOOLEAN,
              [source] NVARCHAR(2),
              [sort_order] INTEGER,
							[reminder_date] DATETIME,
              [attachment_files] TEXT,
              [remote_server_id] INTEGER,
              [originated_by] INTEGER,
              [originated_by_name] nvarchar(100),
              [notify_message] TEXT,
              [is_workflow] BOOLEAN,
              [is_approval_requested] BOOLEAN
             )
            </sql>
        ' sqlText is reused for each table's statement; it is overwritten before every Add, so
        ' each entry keeps its own text.
        sqlText = createTableSql1.Value
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        ' sort_order gets its values from two Updates that depend on source; the two filters never
        ' match the same row, so their order does not matter.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "sort_order", .Sql = "ALTER TABLE om_project_task add sort_order INTEGER null", .SqlType = SQLType.AddColumn})
        ' For rows whose source is the empty string, sort_order is copied from server_task_id. For
        ' example, a row with source '' and server_task_id 42 gets sort_order 42.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "sort_order", .Sql = "update om_project_task set sort_order=server_task_id where sort_order is null and source=''", .SqlType = SQLType.Update})
        ' Rows with source 'ot' get 0. A row with any other source value, or a NULL source,
        ' matches neither Update and keeps a NULL sort_order.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "sort_order", .Sql = "update om_project_task set sort_order=0 where sort_order is null and source='ot'", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "reminder_date", .Sql = "ALTER TABLE om_project_task add reminder_date DATETIME null", .SqlType = SQLType.AddColumn})
        ' Missing reminder dates are filled with the text literal '1900-01-01' instead of NULL, so
        ' code reading the column must treat that value as "no reminder".
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "reminder_date", .Sql = "update om_project_task set reminder_date='1900-01-01' where reminder_date is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "attachment_files", .Sql = "ALTER TABLE om_project_task add attachment_files TEXT null", .SqlType = SQLType.AddColumn})
        ' Text columns follow the same add-then-fill pattern but are filled with the empty string,
        ' as in the name columns below.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "attachment_files", .Sql = "update om_project_task set attachment_files='' where attachment_files is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "remote_server_id", .Sql = "ALTER TABLE om_project_task add remote_server_id INTEGER null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "remote_server_id", .Sql = "update om_project_task set remote_server_id=0 where remote_server_id is null", .SqlType = SQLType.Update})

        ' The two name columns are already in the CREATE TABLE text above, so these pairs only
        ' change a table that was created without them.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "created_by_name", .Sql = "ALTER TABLE om_project_task add created_by_name nvarchar(100) null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "created_by_name", .Sql = "update om_project_task set created_by_name='' where created_by_name is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "modified_by_name", .Sql = "ALTER TABLE om_project_task add modified_by_name nvarchar(100) null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "modified_by_name", .Sql = "update om_project_task set modified_by_name='' where modified_by_name is null", .SqlType = SQLType.Update})

        ''Implementing originated_by,notify_message,is_approval_requested,is_workflow
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "originated_by", .Sql = "ALTER TABLE om_project_task add originated_by INTEGER null", .SqlType = SQLType.AddColumn})
        ' originated_by is an id column, so it is filled with 0; its companion originated_by_name,
        ' added next, is filled with ''.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "originated_by", .Sql = "update om_project_task set originated_by=0 where originated_by is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "originated_by_name", .Sql = "ALTER TABLE om_project_task add originated_by_name nvarchar(100) null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "originated_by_name", .Sql = "update om_project_task set originated_by_name='' where originated_by_name is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "notify_message", .Sql = "ALTER TABLE om_project_task add notify_message TEXT null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "notify_message", .Sql = "update om_project_task set notify_message='' where notify_message is null", .SqlType = SQLType.Update})
        ' SQLite has no separate boolean storage class; BOOLEAN columns hold numbers, so 0 is
        ' written as the false value for rows added before the flag existed.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "is_workflow", .Sql = "ALTER TABLE om_project_task add is_workflow BOOLEAN null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "is_workflow", .Sql = "update om_project_task set is_workflow=0 where is_workflow is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "is_approval_requested", .Sql = "ALTER TABLE om_project_task add is_approval_requested BOOLEAN null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task", .ColumnName = "is_approval_requested", .Sql = "update om_project_task set is_approval_requested=0 where is_approval_requested is null", .SqlType = SQLType.Update})

        '3. Create Table ''task users
        Dim createTableSql2 As XElement
        ' [type] and [key] are bracket-quoted; KEY is an SQLite keyword, and the quoting lets it
        ' be used as a column name. Rows link to tasks by server_task_id, not by the local
        ' task_id.
        createTableSql2 = <sql>
            CREATE TABLE [om_project_task_users] (
              [project_task_user_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [server_task_id] INTEGER, 
              [user_id] INTEGER,
              [type] nvarchar(2),
              [key] nvarchar(100),
              [is_active] BOOLEAN,
              [source] NVARCHAR(2),
              [remote_server_id] INTEGER
              )
            </sql>
        sqlText = createTableSql2.Value
        ' The table's remote_server_id column is also covered by the add-then-fill pair that
        ' follows.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task_users", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task_users", .ColumnName = "remote_server_id", .Sql = "ALTER TABLE om_project_task_users add remote_server_id INTEGER null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_project_task_users", .ColumnName = "remote_server_id", .Sql = "update om_project_task_users set remote_server_id=0 where remote_server_id is null", .SqlType = SQLType.Update})
        ''4. Create Table om_task_settings
        Dim createTableSql3 As XElement
        ' Holds plain type/value pairs with no key column, so nothing stops one type from
        ' appearing more than once. NTEXT gets text affinity in SQLite because the type name
        ' contains "TEXT".
        createTableSql3 = <sql>
                CREATE TABLE [om_task_settings] (
                  [type] nvarchar(100) NULL,
                  [value] NTEXT NULL
                )
            </sql>
        sqlText = createTableSql3.Value
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_task_settings", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        '5. Create Table ''om_task_status
        Dim createtatusTableSql As XElement
        ' Like om_project, status_id is NOT NULL but not a primary key; only remote_server_id has
        ' a later add-then-fill pair.
        createtatusTableSql = <sql>
            CREATE TABLE [om_task_status] (
              [status_id] INTEGER NOT NULL, 
              [status_name] nvarchar(100),
              [text_color] NVARCHAR(7),
              [bg_color] NVARCHAR(7),
              [is_closed] BOOLEAN,
              [system_defined] NVARCHAR(1),
              [modified_date] DATETIME,
              [source] NVARCHAR(2),
              [remote_server_id] INTEGER
            )
            </sql>
        sqlText = createtatusTableSql.Value
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_task_status", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        changeset.Add(New OTNewSqlChanges With {.TableName = "om_task_status", .ColumnName = "remote_server_id", .Sql = "ALTER TABLE om_task_status add remote_server_id INTEGER null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_task_status", .ColumnName = "remote_server_id", .Sql = "update om_task_status set remote_server_id=0 where remote_server_id is null", .SqlType = SQLType.Update})
        ''6. Create Table om_task_type
        Dim createTasktypeTableSql As XElement
        ' Has no follow-up column changes, so an existing om_task_type table is never altered by
        ' this list.
        createTasktypeTableSql = <sql>
            CREATE TABLE [om_task_type] (
              [task_type_id] INTEGER NOT NULL, 
              [task_type_name] nvarchar(100),
              [modified_date] DATETIME
            )
            </sql>
        sqlText = createTasktypeTableSql.Value
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_task_type", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        Dim createWorkflowTableSql As XElement
        ' workflow_id is the local AUTOINCREMENT key and server_workflow_id is a separate plain
        ' column.
        createWorkflowTableSql = <sql>
            CREATE TABLE [om_workflow] ( 
              [workflow_id] INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, 
              [server_workflow_id] INTEGER, 
              [workflow_name] nvarchar(255), 
              [description] TEXT,
              [condition_type] nvarchar(50),
              [condition_message] TEXT,
              [when_type] nvarchar(50),
              [action_type] nvarchar(50),
              [action_message] TEXT,
              [start_date] DATETIME, 
              [repeat] nvarchar(3),
              [is_active] BOOLEAN,
              [created_by] INTEGER,
              [created_date] DATETIME,
              [modified_by] INTEGER,
              [modified_date] DATETIME,
              [error_message] TEXT
             )
            </sql>
        sqlText = createWorkflowTableSql.Value
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .Sql = sqlText, .SqlType = SQLType.CreateTable})

        ' The four pairs below each add a text column and fill its NULLs with '', in the same
        ' order as the other tables.
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_type", .Sql = "ALTER TABLE om_workflow add condition_type nvarchar(50) null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_type", .Sql = "update om_workflow set condition_type='' where condition_type is null", .SqlType = SQLType.Update})

        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_message", .Sql = "ALTER TABLE om_workflow add condition_message TEXT null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "condition_message", .Sql = "update om_workflow set condition_message='' where condition_message is null", .SqlType = SQLType.Update})

        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "error_message", .Sql = "ALTER TABLE om_workflow add error_message TEXT null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "error_message", .Sql = "update om_workflow set error_message='' where error_message is null", .SqlType = SQLType.Update})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "action_message", .Sql = "ALTER TABLE om_workflow add action_message TEXT null", .SqlType = SQLType.AddColumn})
        changeset.Add(New OTNewSqlChanges With {.TableName = "om_workflow", .ColumnName = "action_message", .Sql = "update om_workflow set action_message='' where action_message is null", .SqlType = SQLType.Update})

        ' The caller gets the whole list at once; nothing is executed here.
        Return changeset
    End Function
    ''' <summary>
    ''' Reports whether a table with this exact name exists. SQLite compares with "=" using binary
    ''' collation, so the match is case-sensitive: "OM_Project" does not match "om_project".
    ''' </summary>
    Protected Friend Overrides Function CheckTable(db As OTDatabase, tableName As String) As Boolean
        Dim exists As Boolean
        Try
            ' A null name is treated as empty and single quotes are doubled, so a name such as o'x
            ' still matches as a literal. An error is passed on to the caller.
            Dim sqlQuery As String = String.Format("SELECT count(*) from sqlite_master where type = 'table' and tbl_name= '{0}'", If(tableName, "").Replace("'", "''"))
            ' count(*) returns 0 when no catalog row matches, so a missing table gives False, not
            ' an error.
            exists = db.ExecuteScalar(sqlQuery, DataType.integer) > 0
        Catch ex As Exception
            ' A bare Throw passes the original exception on to the caller with its stack trace
            ' unchanged.
            Throw
        End Try
        Return exists
    End Function
    ''' <summary>
    ''' In sqlite_master, an index row's tbl_name is the table it is built on, so both the table and
    ''' the index name must match. Quotes are escaped as in CheckTable. There is no Try here, so any
    ''' database error goes straight to the caller.
    ''' </summary>
    Protected Friend Overrides Function CheckIndex(db As OTDatabase, tableName As String, indexName As String) As Boolean

        ' Null names become empty strings before escaping, so a Nothing argument produces a query
        ' that matches no rows instead of raising an error.
        Dim sqlQuery As String = String.Format("SELECT count(*) from sqlite_master where type = 'index' and tbl_name= '{0}' and name ='{1}'", If(tableName, "").Replace("'", "''"), If(indexName, "").Replace("'", "''"))

        Return db.ExecuteScalar(sqlQuery, DataType.integer) > 0

    End Function
    ''' <summary>
    ''' Does not read the schema. It runs the statement it is given and returns True whether or not
    ''' the statement succeeded. For example, an ALTER that adds a column that already exists fails
    ''' inside the Try, and the method still returns True. tableName and columnName do not affect
    ''' the result.
    ''' </summary>
    Protected Friend Overrides Function CheckColumn(db As OTDatabase, tableName As String, columnName As String, sqlQuery As String) As Boolean

        Try
            ' Any exception from Execute is caught and dropped, so the caller cannot tell a
            ' successful run from a failed one.
            db.Execute(sqlQuery)
        Catch ex As Exception
        End Try
        ' The result is fixed; callers that branch on it always take the "column present" path.
        Return True
    End Function
End Class
End Namespace
